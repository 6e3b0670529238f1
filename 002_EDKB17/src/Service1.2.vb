Imports System.IO
Imports System.Threading
Imports System.Timers
Imports EDKB17.Globals
Public Class Service1

    Private WithEvents fwinput As New System.IO.FileSystemWatcher
    Private WithEvents CheckTimer As New System.Timers.Timer       'Timer erzeugen

    Dim EDOKA_Doc_Retrival As Boolean = False

    Protected Overrides Sub OnStart(ByVal args() As String)
        ' Hinzufügen Ihres Codes, um den Start Ihres Dienstes auszuführen.
        PrintOut("Start EDKB17")

        If Not params.Loadparameters() Then
            PrintOut("Fehler beim Laden der Parameter")
            PrintOut("Verarbeitung abgebrochen")
            Exit Sub
        End If
        CheckTimer.Interval = params.TimeIntervall
        CheckTimer.Start()

        fwinput.Path = My.Settings.ZIP_Folder.ToString
        fwinput.EnableRaisingEvents = True


    End Sub

    Protected Overrides Sub OnStop()
        ' Fügen Sie hier Code zum Ausführen von Herunterfahrvorgängen ein, die zum Anhalten Ihres Dienstes erforderlich sind.
    End Sub

    Private Sub CheckTimer_Elapsed(ByVal sender As System.Object, ByVal e As System.Timers.ElapsedEventArgs) Handles CheckTimer.Elapsed

        CheckTimer.Stop()


        Verarbeiten()

        CheckTimer.Start()

    End Sub
    Sub Verarbeiten()
        Dim Verarbeitung As New clsVerarbeitung
        Verarbeitung.Dossiers_Abarbeteiten()

        Verarbeitung.Pendente_EDOKA_Doc_Retrival_Jobs()

    End Sub
    Private Sub fwInput_Created(ByVal sender As Object, ByVal e As System.IO.FileSystemEventArgs) Handles fwinput.Created
        System.Threading.Thread.Sleep(5000)
        CheckForRetFiles()
    End Sub
    Public Sub CheckForRetFiles()
        Dim ftemp As FileInfo
        Dim DirInf As New DirectoryInfo(fwinput.Path)
        System.Threading.Thread.Sleep(5000)
        For Each ftemp In DirInf.GetFiles
            If ftemp.Extension = ".ret" Then
                If System.IO.File.Exists(ftemp.FullName) Then
                    Dim oldfilename As String
                    Dim newfilename As String
                    oldfilename = ftemp.FullName
                    newfilename = ftemp.FullName
                    Try
                        Rename(oldfilename, newfilename & "_done")
                    Catch ex As Exception

                    End Try

                    Dim Filename_Zip As String = ftemp.Name & "_done"
                    Dim Filename_Zip_ext As String = ftemp.FullName & "_done"
                    Process_files(ftemp.FullName, True)
                End If
            End If
            If ftemp.Extension = ".FAILED" Then
                If System.IO.File.Exists(ftemp.FullName) Then
                    Dim oldfilename As String
                    Dim newfilename As String
                    oldfilename = ftemp.FullName
                    newfilename = ftemp.FullName
                    Try
                        Rename(oldfilename, newfilename & "_done")
                    Catch ex As Exception

                    End Try

                    Dim Filename_Zip As String = ftemp.Name & "_done"
                    Dim Filename_Zip_ext As String = ftemp.FullName & "_done"
                    Process_files(ftemp.FullName, False)
                End If
            End If

        Next

    End Sub
    Sub Process_files(ByVal filename As String, ByVal OK As Boolean)


        If filename.IndexOf("_DR_") > -1 Then
            EDOKA_Doc_Retrival = True
        Else
            EDOKA_Doc_Retrival = False
        End If
        If EDOKA_Doc_Retrival Then
            Process_files_EDOKA_Doc_Retrival(filename, OK)
            Exit Sub
        End If

        Dim DBAccess As New clsDBZugriffe
        Dim dossiernr As String = System.IO.Path.GetFileName(filename.Split("_")(0))

        If OK Then
            If My.Settings.Strukturaufloesen = "True" Then
                Dim Zip As New ZipClass
                If My.Settings.tgz_return = "True" Then
                    Zip.Extract_Zip(Path.GetDirectoryName(filename) & "\" &
                                Path.GetFileNameWithoutExtension(filename) & ".tgz", dossiernr,
                                   My.Settings.Temp_Folder & "\" & dossiernr.ToString,
                                   filename & "_done")
                Else
                    Zip.Extract_Zip(Path.GetDirectoryName(filename) & "\" &
                                Path.GetFileNameWithoutExtension(filename) & ".zip", dossiernr,
                                   My.Settings.Temp_Folder & "\" & dossiernr.ToString,
                                   filename & "_done")
                End If

                DBAccess.Set_Status_Erfolgreich(dossiernr)
                DBAccess.Save_ZipFile(dossiernr, Zip.ZipFileName)
                Delete_tempFiles(dossiernr, Zip.ZipFileName)
            Else
                Dim Zip As New ZipClass
                If My.Settings.tgz_return = "True" Then
                    Zip.Extract_Zip(Path.GetDirectoryName(filename) & "\" &
                                    Path.GetFileNameWithoutExtension(filename) & ".tgz", dossiernr,
                                       My.Settings.Temp_Folder & "\" & dossiernr.ToString,
                                       filename & "_done")

                Else
                    Zip.Extract_Zip(Path.GetDirectoryName(filename) & "\" &
                                    Path.GetFileNameWithoutExtension(filename) & ".zip", dossiernr,
                                       My.Settings.Temp_Folder & "\" & dossiernr.ToString,
                                       filename & "_done")
                End If
                DBAccess.Set_Status_Erfolgreich(dossiernr)
                DBAccess.Save_ZipFile(dossiernr, Zip.ZipFileName)
                Delete_tempFiles(dossiernr, Zip.ZipFileName)
            End If
        Else
            DBAccess.Set_Status_Failed(dossiernr)
        End If

    End Sub
    Sub Process_files_EDOKA_Doc_Retrival(ByVal filename As String, ByVal OK As Boolean)


        Dim DBAccess As New clsDBZugriffe
        Dim JobNr As String = System.IO.Path.GetFileName(filename.Split("_")(0))


        If OK Then
            Dim filename_zip As String
            If My.Settings.Strukturaufloesen = "True" Then

                Dim Zip As New ZipClass
                If My.Settings.tgz_return = "True" Then
                    filename_zip = Path.GetDirectoryName(filename) & "\" & Path.GetFileNameWithoutExtension(filename) & ".tgz"
                    Zip.Extract_Zip_EDOKA_Doc_Retrival(filename_zip, JobNr,
                                               My.Settings.Temp_Folder & "\dr\" & JobNr.ToString,
                                               filename & "_done")
                Else
                    filename_zip = Path.GetDirectoryName(filename) & "\" & Path.GetFileNameWithoutExtension(filename) & ".zip"
                    Zip.Extract_Zip_EDOKA_Doc_Retrival(filename_zip, JobNr,
                                               My.Settings.Temp_Folder & "\dr\" & JobNr.ToString,
                                               filename & "_done")
                End If

                DBAccess.Update_Jobstatus(JobNr, 2)
                DBAccess.Save_ZipFile_Edoka_doc_Retrival(JobNr, Zip.ZipFileName)
                Delete_tempFiles(JobNr, Zip.ZipFileName, True)


            Else
                Dim Zip As New ZipClass
                If My.Settings.tgz_return = "True" Then
                    filename_zip = Path.GetDirectoryName(filename) & "\" & Path.GetFileNameWithoutExtension(filename) & ".tgz"

                    Zip.Extract_Zip_EDOKA_Doc_Retrival(filename_zip, JobNr,
                                       My.Settings.Temp_Folder & "\dr\" & JobNr.ToString,
                                       filename & "_done")

                Else
                    filename_zip = Path.GetDirectoryName(filename) & "\" & Path.GetFileNameWithoutExtension(filename) & ".zip"

                    Zip.Extract_Zip_EDOKA_Doc_Retrival(filename_zip, JobNr,
                                       My.Settings.Temp_Folder & "\dr\" & JobNr.ToString,
                                       filename & "_done")
                End If
                DBAccess.Update_Jobstatus(JobNr, 2)
                DBAccess.Save_ZipFile_Edoka_doc_Retrival(JobNr, Zip.ZipFileName)
                Delete_tempFiles(JobNr, Zip.ZipFileName, True)
                System.IO.File.Delete(filename_zip)
                System.IO.File.Delete(filename & "_done")
            End If
        Else
            DBAccess.Update_Jobstatus(JobNr, 8)
        End If


    End Sub

    Sub Delete_tempFiles(ByVal dossiernr As Integer, ByVal zipfile As String, Optional EDOKA_Dokument_Retrival As Boolean = False)

        If My.Settings.DemoMode <> "True" AndAlso My.Settings.DebugMode <> "True" Then
            Dim delpath As String
            If EDOKA_Doc_Retrival Then
                delpath = My.Settings.Temp_Folder & "\dr\"
            Else
                delpath = My.Settings.Temp_Folder & "\"
            End If

            Try
                System.IO.Directory.Delete(delpath & dossiernr.ToString, True)

            Catch ex As Exception
                PrintOut(ex.Message)

            End Try
            Try
                Dim dir As String = zipfile
                dir = Path.GetFileNameWithoutExtension(dir)
                System.IO.Directory.Delete(delpath & dir, True)
            Catch ex As Exception
                PrintOut(ex.Message)
            End Try

            Try
                System.IO.File.Delete(zipfile)
            Catch ex As Exception
                PrintOut(ex.Message)

            End Try
        End If

    End Sub
End Class
