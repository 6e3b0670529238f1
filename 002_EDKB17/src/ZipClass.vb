Imports System.IO.Compression
Imports ICSharpCode.SharpZipLib.Zip
Imports EDKB17.Globals
Imports ICSharpCode.SharpZipLib.Core
Imports System.IO
Imports ICSharpCode.SharpZipLib.Tar
Imports ICSharpCode.SharpZipLib.GZip

Public Class ZipClass

    Private m_zipfilename As String

    Property ZipFileName() As String
        Get
            Return m_zipfilename
        End Get
        Set(ByVal value As String)
            m_zipfilename = value

        End Set
    End Property

    ''' <summary>
    ''' Extracts the archive into extractto, then post-processes it with one of two renaming
    ''' strategies; both strategies finish by calling Create_new_zip, so ZipFileName is set once
    ''' this returns normally. The settings are compared to the exact string "True", so any other
    ''' spelling selects the other branch.
    ''' </summary>
    Sub Extract_Zip(ByVal Filename As String, ByVal dossiernr As Integer, ByVal extractto As String, retfilename As String)
        PrintOut("Extract_ZIP::" & Filename & "::" & extractto)
        If My.Settings.tgz_return = "True" Then
            ExtractTGZ(Filename, extractto)
        Else
            Dim fastzip As New FastZip
            Dim ok_filefilter As String
            ok_filefilter = ""
            ' The filter string is empty, so no entries are excluded by name.
            fastzip.ExtractZip(Filename, extractto, ok_filefilter)
        End If
        If My.Settings.Strukturaufloesen = "True" Then
            Create_Structure(dossiernr, retfilename, extractto)
        Else
            Rename_Files(dossiernr, retfilename, extractto)
        End If
    End Sub
    ''' <summary>
    ''' Layers the streams as file, then gzip decompression, then tar reading, and closes them in
    ''' reverse order after extracting every tar entry into destFolder.
    ''' </summary>
    Sub ExtractTGZ(ByVal gzArchiveName As String, destFolder As String)

        Dim inStream As FileStream = File.OpenRead(gzArchiveName)
        Dim gzipStream As Stream = New GZipInputStream(inStream)

        Dim tarArchive As TarArchive = TarArchive.CreateInputTarArchive(gzipStream)
        Try
            tarArchive.ExtractContents(destFolder)
        Finally
            tarArchive.Close()
        End Try

        gzipStream.Close()
        inStream.Close()
    End Sub

    ''' <summary>
    ''' Reads retfilename line by line, and moves each extracted PDF into a folder tree built from
    ''' the document's database row: Temp_Folder\&lt;dossiernr&gt;_&lt;column 3&gt;\&lt;column
    ''' 1&gt;\&lt;column 4&gt;_&lt;column 0&gt;.pdf. Lines that cannot be parsed or looked up are
    ''' logged and skipped.
    ''' </summary>
    Private Sub Create_Structure(ByVal dossiernr As Integer, ByVal retfilename As String, filepath As String)
        Dim line As String
        ' Uses the fixed file number 1, as Rename_Files and Rename_Files_EDOKA_Doc_Retrival do, so
        ' none of them can run while another holds that file open.
        FileOpen(1, retfilename, OpenMode.Input)
        Dim dtDokBez As New DataTable
        Dim DBAccess As New clsDBZugriffe
        ' Ends up holding the top folder of the last processed line; if no line gets that far, the
        ' original extraction folder is zipped instead.
        Dim Directory As String = filepath

        While Not EOF(1)

            line = LineInput(1)
            Try
                Dim iStart As Integer
                Dim laenge As Integer
                Dim dokumentid As String
                ' IndexOf returns -1 when the marker is missing, giving -1 + 11 = 10, so a value
                ' below 11 means "not found" and the next marker is tried. "NRDOK00 = '" and
                ' "NRDOC00 = '" are 11 characters long; "MAILINGID = '" is 13.
                iStart = line.IndexOf("NRDOK00 = '") + 11
                If iStart < 11 Then iStart = line.IndexOf("NRDOC00 = '") + 11
                If iStart < 11 Then iStart = line.IndexOf("MAILINGID = '") + 13
                ' The id must end two characters before "] [-o": the closing quote plus one more
                ' character. For example, if the id starts at index 12 and "] [-o" is at 17, then
                ' laenge = 17 - 2 - 12 = 3.
                laenge = line.IndexOf("] [-o") - 2 - iStart
                dokumentid = line.Substring(iStart, laenge)

                Dim filename As String
                Dim newname As String
                Dim oldrename As String

                newname = ""
                iStart = line.IndexOf("[-o ") + 3
                laenge = line.IndexOf("] [-a]") - iStart
                oldrename = line.Substring(iStart, laenge)
                ' A rejected name throws into the outer Catch, so the line is logged and skipped
                ' before any folder is created.
                If Not IsPlainFileName(oldrename) Then
                    Throw New ArgumentException("Ungültiger Dateiname: " & oldrename)
                End If

                dtDokBez = DBAccess.Get_Dokumentbezeichnung(dokumentid)
                ' Rows(0) throws when the lookup returns no rows; that is caught by the outer
                ' Catch, so the line is skipped.
                Dim DokDirectory As String = My.Settings.Temp_Folder & "\" & dossiernr.ToString & "_" & dtDokBez.Rows(0).Item(3).ToString
                Directory = DokDirectory

                If System.IO.Directory.Exists(DokDirectory) = False Then
                    System.IO.Directory.CreateDirectory(DokDirectory)
                End If

                filename = dtDokBez.Rows(0).Item(1)
                filename = filename.Replace("/", "_")
                DokDirectory = DokDirectory & "\" & filename

                If System.IO.Directory.Exists(DokDirectory) = False Then
                    System.IO.Directory.CreateDirectory(DokDirectory)
                End If

                newname = dtDokBez.Rows(0).Item(0).ToString & ".pdf"
                newname = newname.Replace("/", "_")
                newname = newname.Replace("\", "_")
                newname = newname.Replace(":", "_")

                ' A failed move is logged on its own, and the folders already created for this
                ' line stay in place.
                Try
                    System.IO.File.Move(filepath & "\" & oldrename & ".pdf", DokDirectory & "\" & dtDokBez.Rows(0).Item(4).ToString & "_" & newname)

                Catch ex As Exception
                    PrintLog(ex.Message, EventLogEntryType.Information)
                End Try

            Catch ex As Exception
                PrintLog(ex.Message, EventLogEntryType.Information)
            End Try
        End While
        FileClose(1)
        Create_new_zip(Directory)
    End Sub
    ''' <summary>
    ''' Renames each listed file inside Temp_Folder\&lt;dossiernr&gt; to
    ''' &lt;oldrename&gt;_&lt;name&gt;.pdf, taking the name from column 0 of the document row, then
    ''' zips that folder.
    ''' </summary>
    Private Sub Rename_Files(ByVal dossiernr As Integer, ByVal retfilename As String, filepath As String)
        Dim line As String
        FileOpen(1, retfilename, OpenMode.Input)
        Dim dtDokBez As New DataTable
        Dim Directory As String = filepath
        Dim DBAccess As New clsDBZugriffe
        Dim Filename As String

        While Not EOF(1)

            line = LineInput(1)
            Try
                Dim iStart As Integer
                Dim laenge As Integer
                Dim dokumentid As String
                iStart = line.IndexOf("NRDOK00 = '") + 11
                If iStart < 11 Then iStart = line.IndexOf("NRDOC00 = '") + 11
                If iStart < 11 Then iStart = line.IndexOf("MAILINGID = '") + 13
                laenge = line.IndexOf("] [-o") - 2 - iStart
                dokumentid = line.Substring(iStart, laenge)

                Dim newname As String
                Dim oldrename As String

                iStart = line.IndexOf("[-o ") + 3
                laenge = line.IndexOf("] [-a]") - iStart
                oldrename = line.Substring(iStart, laenge)
                oldrename = Trim(oldrename)
                If Not IsPlainFileName(oldrename) Then
                    Throw New ArgumentException("Ungültiger Dateiname: " & oldrename)
                End If
                Directory = My.Settings.Temp_Folder & "\" & dossiernr.ToString

                Filename = ""
                ' Takes the first file whose full path contains oldrename anywhere, so a shorter
                ' name can also match a longer one. If nothing matches, Filename stays empty and
                ' Rename throws, which is logged.
                For Each Filen As String In IO.Directory.GetFiles(Directory, "*.*")
                    If Filen.IndexOf(oldrename) > -1 Then
                        Filename = Filen
                        Exit For
                    End If
                Next
                dtDokBez = DBAccess.Get_Dokumentbezeichnung(dokumentid)

                ' When the document has no database row, the name part is replaced by oldrename
                ' itself, giving <oldrename>_<oldrename>.pdf.
                If dtDokBez.Rows.Count = 0 Then
                    Rename(Filename, Directory & "\" & oldrename & "_" & oldrename & ".pdf")

                Else
                    newname = dtDokBez.Rows(0).Item(0)
                    newname = newname.Replace("/", "_")
                    newname = newname.Replace("\", "_")
                    newname = newname.Replace(":", "_")
                    Rename(Filename, Directory & "\" & oldrename & "_" & newname & ".pdf")
                End If

            Catch ex As Exception
                PrintLog(ex.Message, EventLogEntryType.Information)
            End Try
        End While
        FileClose(1)
        Create_new_zip(Directory)
    End Sub
    ''' <summary>
    ''' Accepts only a single path segment. Null, empty, whitespace-only, "." and ".." are rejected,
    ''' as is any character invalid in a file name, which includes the path separators. For example,
    ''' " .." trims to ".." and is rejected.
    ''' </summary>
    Private Shared Function IsPlainFileName(ByVal name As String) As Boolean
        If String.IsNullOrEmpty(name) Then Return False
        If name.IndexOfAny(Path.GetInvalidFileNameChars()) >= 0 Then Return False
        Dim trimmed As String = name.Trim()
        Return trimmed.Length > 0 AndAlso trimmed <> "." AndAlso trimmed <> ".."
    End Function

    ''' <summary>
    ''' Writes &lt;Directory&gt;.zip next to the folder, including subfolders and with no name
    ''' filter, and records that path in ZipFileName for the caller.
    ''' </summary>
    Private Sub Create_new_zip(ByVal Directory As String)
        Dim fastzip As New FastZip
        Dim recursive As Boolean = True
        Dim ok_filefilter = ""

        ZipFileName = Directory & ".zip"
        fastzip.CreateZip(ZipFileName, Directory, recursive, ok_filefilter)
    End Sub

    Sub Extract_Zip_EDOKA_Doc_Retrival(ByVal Filename As String, ByVal JobNr As Integer, ByVal extractto As String, retfilename As String)
        PrintOut("Extract_ZIP::" & Filename & "::" & extractto)
        If My.Settings.tgz_return = "True" Then
            ExtractTGZ(Filename, extractto)
        Else
            Dim fastzip As New FastZip
            Dim ok_filefilter As String
            ok_filefilter = ""
            fastzip.ExtractZip(Filename, extractto, ok_filefilter)

        End If
        ' In structure mode the retrieval job is zipped directly from extractto without renaming;
        ' otherwise the files are renamed and the job folder is zipped.
        If My.Settings.Strukturaufloesen <> "True" Then Rename_Files_EDOKA_Doc_Retrival(JobNr, retfilename, extractto) Else Create_new_zip(extractto)
    End Sub
    ''' <summary>
    ''' Loads the job's document rows once, then for each line of retfilename renames the matching
    ''' file in Temp_Folder\dr\&lt;Jobnr&gt; to
    ''' &lt;Konto&gt;_&lt;partnernr&gt;_&lt;Bezeichnung&gt;_&lt;Dokumentid&gt;.pdf.
    ''' </summary>
    Private Sub Rename_Files_EDOKA_Doc_Retrival(ByVal Jobnr As Integer, ByVal retfilename As String, filepath As String)
        Dim line As String
        Dim DBAccess As New clsDBZugriffe
        Dim Filename As String
        Dim Directory1 As String = filepath
        Dim dtDokbez As DataTable = DBAccess.Get_DokumentIDs_from_Job(Jobnr)
        FileOpen(1, retfilename, OpenMode.Input)

        While Not EOF(1)
            line = LineInput(1)
            Try
                Dim iStart As Integer
                Dim laenge As Integer
                Dim dokumentid As String
                iStart = line.IndexOf("NRDOK00 = '") + 11
                If iStart < 11 Then iStart = line.IndexOf("NRDOC00 = '") + 11
                If iStart < 11 Then iStart = line.IndexOf("MAILINGID = '") + 13
                laenge = line.IndexOf("] [-o") - 2 - iStart
                dokumentid = line.Substring(iStart, laenge)


                Dim newname As String = ""
                Dim oldrename As String

                iStart = line.IndexOf("[-o ") + 3
                laenge = line.IndexOf("] [-a]") - iStart
                oldrename = line.Substring(iStart, laenge)
                oldrename = Trim(oldrename)

                Dim Directory As String = My.Settings.Temp_Folder & "\dr\" & Jobnr.ToString

                Directory1 = Directory

                Filename = ""
                For Each Filen As String In IO.Directory.GetFiles(Directory, "*.*")
                    If Filen.IndexOf(oldrename) > -1 Then
                        Filename = Filen
                        Exit For
                    End If
                Next

                ' The loop never exits early, so the last matching row decides the name. If no row
                ' matches, newname stays empty.
                For Each rowdok As DataRow In dtDokbez.Rows
                    If rowdok("dokumentid") = dokumentid Then
                        newname = ""
                        ' If reading or concatenating Konto throws, the Konto prefix is silently
                        ' left out and the rest of the name is still built.
                        Try

                            newname = rowdok("Konto") + "_"
                        Catch ex As Exception

                        End Try
                        newname = newname + rowdok("partnernr").ToString + "_" + rowdok("Bezeichnung") + "_" + rowdok("Dokumentid") + ".pdf"
                    Else
                        ' For rows whose id differs, the parsed id may instead match the row's
                        ' cold document id; such names carry no Konto prefix. This runs one
                        ' database lookup for each non-matching row on every line.
                        If DBAccess.get_colddokumentid(rowdok("dokumentid"), 0) = dokumentid Then
                            newname = rowdok("partnernr").ToString + "_" + rowdok("Bezeichnung") + "_" + rowdok("Dokumentid") + ".pdf"
                        End If
                    End If

                Next
                newname = newname.Replace("/", "_")
                newname = newname.Replace("\", "_")
                newname = newname.Replace(":", "_")
                Rename(Filename, Directory & "\" & newname)


            Catch ex As Exception
                PrintLog(ex.Message, EventLogEntryType.Information)
            End Try
        End While
        FileClose(1)
        ' Directory1 is only updated once a line gets past the parsing step, so if no line does,
        ' the original filepath is zipped.
        Create_new_zip(Directory1)
    End Sub


End Class
