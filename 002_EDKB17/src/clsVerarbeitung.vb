' Collects documents for pending electronic dossiers and pending retrieval jobs. Documents held in
' the database are packed into ZIP archives, and the other documents get a parameter line written
' to a text file. Dossiers_Abarbeiten walks dossier rows and treats each change of
' elektr_dossiernr as the end of one dossier. At that boundary it zips the gathered files,
' finalizes the parameter file and sets the dossier status. Set_Cold_parameter appends to a '.123'
' working file that is renamed to its '.txt' name only once a dossier or job is done. FileNumber,
' ColdParameter_Filename, ZIP_Filename and the ZIP stream are fields, so the helpers rely on their
' callers setting them first.
Imports ICSharpCode.SharpZipLib
Imports Syncfusion.DocIO.DLS
Imports Syncfusion.DocIO
Imports Syncfusion.OfficeChart
Imports Syncfusion.OfficeChartToImageConverter
Imports Syncfusion.DocToPDFConverter
Imports Syncfusion.Pdf


Public Class clsVerarbeitung
    Dim dbconn As New EDKB17.edokadb.DB_Connection()
    Dim dbzugriff As New clsDBZugriffe
    ''' <summary>
    ''' Path of the current parameter file without the '.123' working suffix, set once per dossier
    ''' or per job.
    ''' </summary>
    Dim ColdParameter_Filename As String
    Dim InputFilename As String
    Dim OutputFilename As String
    Dim RetFilename As String
    ''' <summary>
    ''' Shared by every ZIP entry, which is why AddToZip resets it before each checksum.
    ''' </summary>
    Dim objCrc32 As New ICSharpCode.SharpZipLib.Checksum.Crc32()
    ''' <summary>
    ''' Opened by Add_Files_To_Zip or Create_Demo_Cold_ZipFile and written by AddToZip, so it must
    ''' be open before AddToZip runs.
    ''' </summary>
    Dim strmZipOutputStream As ICSharpCode.SharpZipLib.Zip.ZipOutputStream
    Dim Cold_Parameter_Datei As String
    Dim ZIP_Filename As String
    ''' <summary>
    ''' Number of parameter lines for the current dossier or job; 1 makes Set_Cold_parameter create
    ''' the file, higher values append, and 0 at closing time means no parameter file exists.
    ''' </summary>
    Dim FileNumber As Integer
    Dim owriter As IO.StreamWriter = Nothing


    ''' <summary>
    ''' Rows must arrive grouped by elektr_dossiernr, because a dossier is closed whenever the
    ''' number differs from the previous row; DossierNr starts at 0 so the first row opens a dossier
    ''' without closing one.
    ''' </summary>
    Sub Dossiers_Abarbeiten()
        Dim Files_for_ZipFile As New Collection
        Dim DossierNr As Integer

        dbzugriff.Get_Pendente_Dossiers()         'alle Pendenten Dossiers lesen

        DossierNr = 0

        For Each Dosrow As DataRow In dbzugriff.DossierDaten.Rows
            If DossierNr <> Dosrow("elektr_dossiernr") Then

                If Files_for_ZipFile.Count > 0 Then
                    Add_Files_To_Zip(Files_for_ZipFile)                         'alle Dateien einpacken
                    ' Archives of dossiers closed inside the loop are moved to ZipFolder under
                    ' their temporary name.
                    IO.File.Move(ZIP_Filename, params.ZipFolder & "\" & IO.Path.GetFileName(ZIP_Filename))
                    Files_for_ZipFile.Clear()
                End If
                ' A dossier that produced parameter lines has its file published and ends as
                ' 'Dokumente angefordert'; one without lines ends as 'Erfolgreich'.
                If FileNumber > 0 Then
                    Rename(ColdParameter_Filename & ".123", ColdParameter_Filename)     ' Coldparameterfiles zuend erstellen
                Else
                    If DossierNr > 0 Then
                        dbzugriff.Set_Status_Erfolgreich(DossierNr)                       'Status setzen
                    End If
                End If
                ' In demo mode the parameter file is answered at once with a demo archive, and
                ' both the archive and the renamed '.ret' file are moved to ZipFolder.
                If My.Settings.DemoMode = "True" Then
                    If FileNumber > 0 Then
                        Create_Demo_Cold_ZipFile()
                        Rename(ColdParameter_Filename, params.ZipFolder & "\" & IO.Path.GetFileNameWithoutExtension(ColdParameter_Filename) & ".ret")
                        Rename(IO.Path.GetDirectoryName(ColdParameter_Filename) & "\" & IO.Path.GetFileNameWithoutExtension(ColdParameter_Filename) & ".zip", params.ZipFolder & "\" & IO.Path.GetFileNameWithoutExtension(ColdParameter_Filename) & ".zip")
                    End If
                End If
                If DossierNr <> 0 And FileNumber > 0 Then
                    dbzugriff.Set_Status_Dokumente_angefordert(DossierNr)           'Status setzen
                End If
                ' From here the new dossier is opened: status in progress, fresh timestamped names
                ' and a reset line count.
                DossierNr = CInt(Dosrow("elektr_dossiernr"))

                If DossierNr <> 0 Then
                    dbzugriff.Set_Status_In_Bearbeitung(DossierNr)                    'Status
                End If
                ' For dossier 42 this gives '42_<timestamp>.zip' and '42_C_<timestamp>.txt' in
                ' Temp_Folder.
                ZIP_Filename = params.Temp_Folder & "\" & Dosrow("elektr_dossiernr").ToString & "_" & Now.ToString("yyyyMMddhhmmss") & ".zip"
                ColdParameter_Filename = params.Temp_Folder & "\" & Dosrow("elektr_dossiernr").ToString & "_C_" & Now.ToString("yyyyMMddhhmmss") & ".txt"
                FileNumber = 0
            End If
            Select Case Dosrow("Dokumenttyp")
                Case 1              'Datei
                    Dim objcolddokid As String
                    ' 'Office' marks a document stored in the database; any other value becomes
                    ' the id in the parameter line.
                    objcolddokid = dbzugriff.get_colddokumentid(Dosrow("dokumentid"), 0)
                    If objcolddokid = "Office" Then                    ' Datei liegt in der Datenbank
                        ' Any failure in export or conversion is logged and skips this document;
                        ' the dossier continues.
                        Try
                            ' The document is exported into Temp_Folder under Dokumentname, where
                            ' the extension checks and AddToZip expect it.
                            dbzugriff.get_dokument_from_db(Dosrow("Dokumentid"), Dosrow("Dokumentname"))
                            If UCase(IO.Path.GetExtension(params.Temp_Folder + "\" + Dosrow("Dokumentname"))) = ".PDF" Then
                                ' Only the bare name is collected; Add_Files_To_Zip joins it to
                                ' Temp_Folder.
                                Files_for_ZipFile.Add(Dosrow("Dokumentname"))
                            ElseIf UCase(IO.Path.GetExtension(params.Temp_Folder + "\" + Dosrow("Dokumentname"))) = ".DOC" Or
                                        UCase(IO.Path.GetExtension(params.Temp_Folder + "\" + Dosrow("Dokumentname"))) = ".DOCX" Or
                                        UCase(IO.Path.GetExtension(params.Temp_Folder + "\" + Dosrow("Dokumentname"))) = ".DOT" Or
                                        UCase(IO.Path.GetExtension(params.Temp_Folder + "\" + Dosrow("Dokumentname"))) = ".DOTX" Or
                                        UCase(IO.Path.GetExtension(params.Temp_Folder + "\" + Dosrow("Dokumentname"))) = ".DOCM" Or
                                        UCase(IO.Path.GetExtension(params.Temp_Folder + "\" + Dosrow("Dokumentname"))) = ".DOTM" Then
                                'konvertieren in PDF und in Zipfile
                                InputFilename = params.Temp_Folder + "\" + Dosrow("dokumentname")
                                OutputFilename = Convert_word_to_pdf(InputFilename)
                                ' An empty name means the conversion failed and was logged, so the
                                ' document is left out of the archive.
                                If OutputFilename <> "" Then
                                    Files_for_ZipFile.Add(OutputFilename)
                                End If
                            ElseIf UCase(IO.Path.GetExtension(params.Temp_Folder + "\" + Dosrow("Dokumentname"))) = ".XLS" Or
                                        UCase(IO.Path.GetExtension(params.Temp_Folder + "\" + Dosrow("Dokumentname"))) = ".XLM" Or
                                        UCase(IO.Path.GetExtension(params.Temp_Folder + "\" + Dosrow("Dokumentname"))) = ".XLXS" Or
                                        UCase(IO.Path.GetExtension(params.Temp_Folder + "\" + Dosrow("Dokumentname"))) = ".XLSM" Or
                                        UCase(IO.Path.GetExtension(params.Temp_Folder + "\" + Dosrow("Dokumentname"))) = ".XLTX" Or
                                        UCase(IO.Path.GetExtension(params.Temp_Folder + "\" + Dosrow("Dokumentname"))) = ".XLMX" Then

                            End If
                        Catch ex As Exception
                            PrintLog(ex.Message, EventLogEntryType.Information)
                        End Try
                    Else
                        ' The count must rise before Set_Cold_parameter, which creates the file
                        ' when the count is 1.
                        FileNumber = FileNumber + 1
                        Set_Cold_parameter(objcolddokid, Dosrow("Dokumenttyp"))
                    End If

                ' Types 2 and 3 always go to the parameter file, using the row's own Dokumentid.
                Case 2
                    FileNumber = FileNumber + 1
                    Set_Cold_parameter(Dosrow("Dokumentid"), Dosrow("Dokumenttyp"))
                Case 3
                    FileNumber = FileNumber + 1
                    Set_Cold_parameter(Dosrow("Dokumentid"), Dosrow("Dokumenttyp"))
                Case Else
            End Select
        Next
        ' The last dossier's archive is built under the '_EDOKA' name, stored through Save_ZipFile
        ' and then deleted, instead of being moved to ZipFolder as in the loop.
        If Files_for_ZipFile.Count > 0 Then
            Add_Files_To_Zip(Files_for_ZipFile, True)                         'alle Dateien einpacken
            dbzugriff.Save_ZipFile(DossierNr, My.Settings.Temp_Folder & "\" & IO.Path.GetFileNameWithoutExtension(ZIP_Filename) & "_EDOKA.zip")
            IO.File.Delete(My.Settings.Temp_Folder & "\" & IO.Path.GetFileNameWithoutExtension(ZIP_Filename) & "_EDOKA.zip")
        End If
        ' These closing steps repeat the loop's, since the loop closes a dossier only when the
        ' next one starts.
        If FileNumber > 0 Then
            Rename(ColdParameter_Filename & ".123", ColdParameter_Filename)     ' Coldparameterfiles zuend erstellen
        Else
            If DossierNr > 0 Then
                dbzugriff.Set_Status_Erfolgreich(DossierNr)                   'Status setzen
            End If
        End If
        If My.Settings.DemoMode = "True" Then
            If FileNumber > 0 Then
                Create_Demo_Cold_ZipFile()
                Rename(IO.Path.GetDirectoryName(ColdParameter_Filename) & "\" & IO.Path.GetFileNameWithoutExtension(ColdParameter_Filename) & ".zip", params.ZipFolder & "\" & IO.Path.GetFileNameWithoutExtension(ColdParameter_Filename) & ".zip")
                Rename(ColdParameter_Filename, params.ZipFolder & "\" & IO.Path.GetFileNameWithoutExtension(ColdParameter_Filename) & ".ret")
            End If
        End If
        If DossierNr > 0 And FileNumber > 0 Then
            dbzugriff.Set_Status_Dokumente_angefordert(DossierNr)
        End If

    End Sub
    ''' <summary>
    ''' In demo mode, builds a ZIP next to the parameter file. It holds one copy of
    ''' Demo_OnDemand_Dokument.pdf for each parameter line, named after the file name parsed from
    ''' that line.
    ''' </summary>
    Private Sub Create_Demo_Cold_ZipFile()
        strmZipOutputStream = New ICSharpCode.SharpZipLib.Zip.ZipOutputStream(System.IO.File.Create(IO.Path.GetDirectoryName(ColdParameter_Filename) & "\" & IO.Path.GetFileNameWithoutExtension(ColdParameter_Filename) & ".zip"))
        strmZipOutputStream.SetLevel(6)
        FileOpen(1, ColdParameter_Filename, OpenMode.Input)
        Dim Line As String
        While Not EOF(1)
            Line = LineInput(1)
            ' IndexOf gives -1 when the marker is absent, so idx1 becomes 10; idx1 < 11 therefore
            ' means 'NRDOK00' was not found and the 'NRDOC00' spelling is tried.
            Dim idx1 As Integer = Line.IndexOf("NRDOK00 = '") + 11
            If idx1 < 11 Then
                idx1 = Line.IndexOf("NRDOC00 = '") + 11
            End If
            Dim idx2 As Integer = Line.IndexOf("] [-o") - 2 - idx1
            Dim dokumentid As String = Line.Substring(idx1, idx2)

            ' The file name is the text starting three characters past the start of '[-o ' and
            ' ending before '] [-a]'.
            idx1 = Line.IndexOf("[-o ") + 3
            idx2 = Line.IndexOf("] [-a]") - idx1

            Dim filename As String = Line.Substring(idx1, idx2)
            ' Each copy is written to Temp_Folder, zipped and deleted again, so only the archive
            ' remains.
            System.IO.File.Copy(My.Settings.Temp_Folder & "\dokumente\Demo_OnDemand_Dokument.pdf", My.Settings.Temp_Folder & "\" & filename & ".pdf")
            AddToZip(My.Settings.Temp_Folder & "\" & filename & ".pdf")
            System.IO.File.Delete(My.Settings.Temp_Folder & "\" & filename & ".pdf")

        End While
        FileClose(1)

        ' Finish completes the archive before Close releases the file.
        strmZipOutputStream.Finish()
        strmZipOutputStream.Close()

    End Sub
    ''' <summary>
    ''' Writes every collected name into a new archive: EDOKA_Files selects the '_EDOKA' name
    ''' derived from ZIP_Filename, otherwise ZIP_Filename itself is used. Errors are logged, not
    ''' rethrown.
    ''' </summary>
    Sub Add_Files_To_Zip(ByVal filestozip As Collection, Optional ByVal EDOKA_Files As Boolean = False)
        Try
            Dim File As String
            If EDOKA_Files Then
                strmZipOutputStream = New ICSharpCode.SharpZipLib.Zip.ZipOutputStream(System.IO.File.Create(My.Settings.Temp_Folder & "\" & IO.Path.GetFileNameWithoutExtension(ZIP_Filename) & "_EDOKA.zip"))
            Else
                strmZipOutputStream = New ICSharpCode.SharpZipLib.Zip.ZipOutputStream(System.IO.File.Create(ZIP_Filename))
            End If
            strmZipOutputStream.SetLevel(6)
            For Each File In filestozip
                ' Names are upper-cased before being joined to Temp_Folder, so the entry names
                ' inside the archive are upper case.
                AddToZip(params.Temp_Folder & "\" & UCase(File))
            Next

            strmZipOutputStream.Finish()
            strmZipOutputStream.Close()
        Catch ex As Exception
            PrintLog(ex.Message, EventLogEntryType.Information)
        End Try
    End Sub
    ''' <summary>
    ''' Reads the whole file into memory and writes it as one entry named after the file, with size
    ''' and CRC-32 set first; a failure on one file is logged and the caller goes on with the next.
    ''' </summary>
    Private Sub AddToZip(ByVal Filename As String)
        Try
            Dim objInStream As System.IO.FileStream
            Dim bytBuffer() As Byte

            objInStream = System.IO.File.OpenRead(Filename)
            ' ReDim takes the upper bound, so Length - 1 gives a buffer of exactly Length bytes;
            ' an empty file gives an empty buffer.
            ReDim bytBuffer(objInStream.Length - 1)
            objInStream.Read(bytBuffer, 0, bytBuffer.Length)

            Dim objZipEntry As New ICSharpCode.SharpZipLib.Zip.ZipEntry(System.IO.Path.GetFileName(Filename))

            objZipEntry.DateTime = Now
            objZipEntry.Size = objInStream.Length
            objInStream.Close()

            ' Without the reset the shared checksum would carry over the bytes of earlier entries.
            objCrc32.Reset()
            objCrc32.Update(bytBuffer)
            objZipEntry.Crc = objCrc32.Value

            strmZipOutputStream.PutNextEntry(objZipEntry)
            strmZipOutputStream.Write(bytBuffer, 0, bytBuffer.Length)
        Catch ex As Exception
            PrintLog(ex.Message, EventLogEntryType.Information)
        End Try
    End Sub
    ''' <summary>
    ''' Converts a Word file to a PDF with the same base name in the same folder. It returns only
    ''' the PDF's file name, which callers join to Temp_Folder, or an empty string after logging any
    ''' failure. It also overwrites the OutputFilename field.
    ''' </summary>
    Function Convert_word_to_pdf(ByVal Filename As String) As String
        Dim wordDocument As WordDocument = Nothing
        Try
            OutputFilename = System.IO.Path.GetDirectoryName(Filename) & "\" & System.IO.Path.GetFileNameWithoutExtension(Filename) & ".pdf"

            wordDocument = New WordDocument(Filename, FormatType.Automatic)
            ' Gives the PDF converter a way to render charts in the document as images.
            wordDocument.ChartToImageConverter = New Syncfusion.OfficeChartToImageConverter.ChartToImageConverter()
            Dim pdfDocument As PdfDocument = New DocToPDFConverter().ConvertToPDF(wordDocument)
            pdfDocument.Save(OutputFilename)

            pdfDocument.Close(True)
            wordDocument.Close()
            Return System.IO.Path.GetFileName(OutputFilename)
        Catch ex As Exception
            PrintLog(ex.Message, EventLogEntryType.Information)
            ' Releases the loaded document on failure as well.
            If wordDocument IsNot Nothing Then wordDocument.Close()
            Return ""
        End Try
    End Function


    ''' <summary>
    ''' Opens the '.123' working file, creating it when FileNumber is 1 and appending otherwise. It
    ''' writes one line from the template chosen by dokumenttyp: 1 partner, 2 host, 3 ZV; other
    ''' types write nothing. It then closes the file, so each call leaves it complete on disk.
    ''' </summary>
    Sub Set_Cold_parameter(ByVal dokumentid As String, ByVal dokumenttyp As Integer, Optional ByVal zvtyp As String = "", Optional ByVal zvauftrag As String = "")
        If FileNumber = 1 Then
            owriter = IO.File.CreateText(ColdParameter_Filename & ".123")
        Else
            owriter = IO.File.AppendText(ColdParameter_Filename & ".123")
        End If

        Select Case dokumenttyp
            Case 1
                owriter.WriteLine(ParsParamDfg(My.Settings.Cold_Param_EDOKA_Partner, System.IO.Path.GetFileNameWithoutExtension(ColdParameter_Filename), FileNumber.ToString, dokumentid, zvtyp, zvauftrag))
            Case 2
                owriter.WriteLine(ParsParamDfg(My.Settings.Cold_Param_Host, System.IO.Path.GetFileNameWithoutExtension(ColdParameter_Filename), FileNumber.ToString, dokumentid, zvtyp, zvauftrag))
            Case 3
                owriter.WriteLine(ParsParamDfg(My.Settings.Cold_Parameter_ZV, System.IO.Path.GetFileNameWithoutExtension(ColdParameter_Filename), FileNumber.ToString, dokumentid, zvtyp, zvauftrag))
            Case Else
        End Select
        owriter.Close()

    End Sub
    ''' <summary>
    ''' Fills the template placeholders; ##DokID## and ##Paginator## both receive dokumentid, and
    ''' ##FileName## gets the parameter file's base name followed by the line number, so base
    ''' '42_C_T' with number 3 gives '42_C_T3'. On error the text as replaced so far is returned.
    ''' </summary>
    Private Function ParsParamDfg(ByVal sOrgString As String, ByVal sFilename As String, ByVal sDokumentNr As String, ByVal dokumentid As String, Optional ByVal zvtyp As String = "", Optional ByVal ZVAuftrag As String = "") As String
        Dim ret As String = sOrgString
        Try
            ret = ret.Replace("##DokID##", dokumentid)
            ret = ret.Replace("##DokTyp##", zvtyp)
            ret = ret.Replace("##AuftragNr##", ZVAuftrag)
            ret = ret.Replace("##Paginator##", dokumentid)
            ret = ret.Replace("##FileName##", sFilename & sDokumentNr)

        Catch ex As Exception
            PrintOut("Fehler beim Erstellen der Cold-Parameter: " & ex.Message)
        End Try
        Return ret
    End Function

    ''' <summary>
    ''' Starts a new parameter file for one retrieval job, named from JobNr with '_DR_', and resets
    ''' the line count.
    ''' </summary>
    Sub Set_Cold_Param_Filename(ByVal r As DataRow)
        ColdParameter_Filename = params.Temp_Folder & "\" & r("JobNr").ToString & "_DR_" & Now.ToString("yyyyMMddhhmmss") & ".txt"
        FileNumber = 0
    End Sub
    ''' <summary>
    ''' Publishes the job's parameter file only if a line was written; rename errors are ignored.
    ''' </summary>
    Sub Rename_Cold_Param_File()
        If FileNumber > 0 Then
            Try
                Rename(ColdParameter_Filename & ".123", ColdParameter_Filename)
            Catch ex As Exception

            End Try
        End If
    End Sub
    ''' <summary>
    ''' For each pending job, keyed by its first column, every listed document is prepared and the
    ''' parameter file is published. The job status is then set to 1, and to 4 when the job lists no
    ''' documents.
    ''' </summary>
    Public Sub Pendente_EDOKA_Doc_Retrival_Jobs()
        Dim db As New clsDBZugriffe
        Dim jobs As DataTable = db.Get_Pendente_Jobs
        Dim files As DataTable
        For Each r As DataRow In jobs.Rows
            Set_Cold_Param_Filename(r)
            files = db.Get_DokumentIDs_from_Job(r(0))
            For Each fr As DataRow In files.Rows
                EDOKA_Dok_Retrival_Aufbereiten(fr)
            Next
            Rename_Cold_Param_File()
            db.Update_Jobstatus(r(0), 1)
            If files.Rows.Count = 0 Then
                db.Update_Jobstatus(r(0), 4)
            End If
            ' Same demo handling as for dossiers, done per job.
            If My.Settings.DemoMode = "True" And FileNumber > 0 Then
                Create_Demo_Cold_ZipFile()
                Rename(ColdParameter_Filename, params.ZipFolder & "\" & IO.Path.GetFileNameWithoutExtension(ColdParameter_Filename) & ".ret")
                Rename(IO.Path.GetDirectoryName(ColdParameter_Filename) & "\" & IO.Path.GetFileNameWithoutExtension(ColdParameter_Filename) & ".zip", params.ZipFolder & "\" & IO.Path.GetFileNameWithoutExtension(ColdParameter_Filename) & ".zip")
            End If
        Next
    End Sub

    ''' <summary>
    ''' Only 'D' documents whose cold id is not 'Office', and every 'M' document, produce a
    ''' parameter line, with the partner and host templates respectively; other types are ignored.
    ''' </summary>
    Sub EDOKA_Dok_Retrival_Aufbereiten(ByVal r As DataRow)
        Select Case UCase(r("doktype"))
            Case "D"                    ' und kein Mail
                Dim objcolddokid As String

                objcolddokid = dbzugriff.get_colddokumentid(r("dokumentid"), 0)
                If objcolddokid <> "Office" Then                       ' Datei liegt nicht in der Datenbank
                    FileNumber = FileNumber + 1
                    Set_Cold_parameter(objcolddokid, 1)    ' Coldparameter EDOKA Partner setzen
                End If
            Case "M"
                FileNumber = FileNumber + 1
                Set_Cold_parameter(r("Dokumentid"), 2)    ' Coldparameter EDOKA Host setzen
        End Select

    End Sub

End Class
