' Runs as a Windows service that processes returned archives for dossiers and for retrieval jobs
' and records the outcome in the database. Two triggers drive the work. A timer periodically runs
' batch processing through clsVerarbeitung. A FileSystemWatcher on the ZIP folder reacts to new
' files by scanning the whole folder for ".ret" (success) and ".FAILED" marker files. Each marker
' is renamed before processing, then routed by Process_files to the dossier branch or the "_DR_"
' retrieval branch. Those branches extract the matching archive, update the status, store the
' archive and remove temporary files through Delete_tempFiles.
Imports System.Data.SqlClient
Imports System.IO


<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class Service1
    Inherits System.ServiceProcess.ServiceBase

    ''' <summary>
    ''' No Filter is set, so any file created in the watched folder raises Created and triggers a
    ''' full folder scan.
    ''' </summary>
    Private WithEvents fwinput As New IO.FileSystemWatcher
    Private WithEvents CheckTimer As New Timers.Timer
    ''' <summary>
    ''' Set by Process_files for each marker file to pick the retrieval branch.
    ''' </summary>
    Dim EDOKA_Doc_Retrival As Boolean = False

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    ' The main entry point for the process
    <MTAThread()> _
    <System.Diagnostics.DebuggerNonUserCode()> _
    Shared Sub Main()
        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' More than one NT Service may run within the same process. To add
        ' another service to this process, change the following line to
        ' create a second service object. For example,
        '
        '   ServicesToRun = New System.ServiceProcess.ServiceBase () {New Service1, New MySecondUserService}
        '
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New Service1}

        System.ServiceProcess.ServiceBase.Run(ServicesToRun)

    End Sub

    Protected Overrides Sub OnStart(ByVal args() As String)
        ' Add code here to start your service. 
        ' This method should set things in motion so your service can do its work.
        PrintOut("Start EDKB17")
        ' If the parameters fail to load, the method returns before the timer and watcher are
        ' started, so the service keeps running but does no work.
        If params.Loadparameters = False Then
            PrintOut("Fehler beim Laden der Parameter")
            PrintOut("Verarbeitung abgebrochen")
            Exit Sub
        End If

        ' The timer is started before the watcher is enabled, so batch processing can begin before
        ' marker files are picked up.
        CheckTimer.Interval = params.TimeIntervall
        CheckTimer.Start()
        fwinput.Path = My.Settings.ZIP_Folder

        fwinput.EnableRaisingEvents = True
    End Sub

    Protected Overrides Sub OnStop()
        ' Add code here to perform any tear-down necessary to stop your service.
    End Sub
    ''' <summary>
    ''' Stopping the timer for the duration of Verarbeiten keeps a slow run from overlapping the
    ''' next Elapsed event; the next interval counts from the end of the run.
    ''' </summary>
    Private Sub CheckTimer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles CheckTimer.Elapsed
        CheckTimer.Stop()
        Verarbeiten()
        CheckTimer.Start()
    End Sub
    Sub Verarbeiten()
        Dim verarbeitung As New clsVerarbeitung
        ' Dossiers are handled before pending retrieval jobs, each pass using a new
        ' clsVerarbeitung instance.
        verarbeitung.Dossiers_Abarbeiten()
        verarbeitung.Pendente_EDOKA_Doc_Retrival_Jobs()
    End Sub

    ''' <summary>
    ''' The pause gives the file time to finish arriving. The folder scan then handles every marker
    ''' present, not only the created file.
    ''' </summary>
    Private Sub fwInput_Created(ByVal sender As Object, ByVal e As System.IO.FileSystemEventArgs) Handles fwinput.Created
        Threading.Thread.Sleep(5000)
        CheckForRetFiles()
    End Sub


    Sub CheckForRetFiles()
        Dim di As New IO.DirectoryInfo(fwinput.Path)
        Threading.Thread.Sleep(5000)
        Dim files = di.GetFiles()
        Dim droppedFile As FileInfo
        ' Both ".ret" and ".FAILED" checks are exact, case-sensitive comparisons of the extension.
        ' A file whose extension already ends in "_done" matches neither, so markers already
        ' processed are skipped.
        For Each droppedFile In files
            If droppedFile.Extension = ".ret" Then
                If IO.File.Exists(droppedFile.FullName) = True Then
                    Dim fn As String = droppedFile.FullName

                    Try
                        ' Renaming to "_done" changes the extension, so later scans skip this
                        ' marker. A failed rename is logged and the marker is not processed.
                        Rename(fn, fn & "_done")
                    Catch ex As Exception
                        PrintOut(ex.Message)
                        Continue For
                    End Try

                    Process_files(droppedFile.FullName, True)
                End If
            End If

            If droppedFile.Extension = ".FAILED" Then
                If IO.File.Exists(droppedFile.FullName) = True Then

                    Dim fn As String = droppedFile.FullName

                    Try
                        ' As with ".ret", the rename marks the file as handled, and a failed
                        ' rename skips it so it is never processed twice.
                        Rename(fn, fn & "_done")
                    Catch ex As Exception
                        PrintOut(ex.Message)
                        Continue For
                    End Try

                    ' The original name is passed although the file now ends in "_done"; the
                    ' callers derive the archive name and the renamed marker path from it.
                    Process_files(droppedFile.FullName, False)
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' The routing is based on the full path, and the flag field is overwritten for each marker
    ''' before it is read.
    ''' </summary>
    Sub Process_files(ByVal filename As String, ByVal OK As Boolean)

        If filename.IndexOf("_DR_") > -1 Then
            EDOKA_Doc_Retrival = True
        Else
            EDOKA_Doc_Retrival = False
        End If

        If EDOKA_Doc_Retrival = True Then
            Process_files_EDOKA_Doc_Retrival(filename, OK)
            Exit Sub
        End If

        Dim db As New clsDBZugriffe
        ' The number is the text before the first underscore of the full path, reduced to its
        ' file-name part. For example, "C:\zip\12345_x.ret" splits to "C:\zip\12345", giving
        ' "12345". This holds only while the folder path itself contains no underscore.
        Dim filenamewe As String = filename.Split("_")(0)
        Dim dossiernr As String = System.IO.Path.GetFileName(filenamewe)
        If OK = True Then
            'Hier die Zip-File in die DB schreiben.

            If My.Settings.Strukturaufloesen = "True" Then
                Dim zip As New ZipClass
                If My.Settings.tgz_return = "True" Then

                    ' The archive shares the marker's base name and folder. For example,
                    ' "C:\zip\12345_x.ret" leads to "C:\zip\12345_x.tgz", extracted under
                    ' Temp_Folder\12345.
                    zip.Extract_Zip(System.IO.Path.GetDirectoryName(filename) & "\" & System.IO.Path.GetFileNameWithoutExtension(filename) & ".tgz", dossiernr, My.Settings.Temp_Folder & "\" & dossiernr, filename & "_done")
                Else
                    zip.Extract_Zip(System.IO.Path.GetDirectoryName(filename) & "\" & System.IO.Path.GetFileNameWithoutExtension(filename) & ".zip", dossiernr, My.Settings.Temp_Folder & "\" & dossiernr, filename & "_done")
                End If

                ' The status is set, then the archive is saved using the name ZipClass reports,
                ' and only then are temporary files deleted, since Save_ZipFile needs that file.
                db.Set_Status_Erfolgreich(dossiernr)
                db.Save_ZipFile(dossiernr, zip.ZipFileName)
                Delete_tempFiles(dossiernr, zip.ZipFileName)
                Exit Sub
            Else
                Dim zip As New ZipClass
                If My.Settings.tgz_return = "True" Then
                    zip.Extract_Zip(System.IO.Path.GetDirectoryName(filename) & "\" & System.IO.Path.GetFileNameWithoutExtension(filename) & ".tgz", dossiernr, My.Settings.Temp_Folder & "\" & dossiernr, filename & "_done")
                Else

                    zip.Extract_Zip(System.IO.Path.GetDirectoryName(filename) & "\" & System.IO.Path.GetFileNameWithoutExtension(filename) & ".zip", dossiernr, My.Settings.Temp_Folder & "\" & dossiernr, filename & "_done")

                End If

                db.Set_Status_Erfolgreich(dossiernr)
                db.Save_ZipFile(dossiernr, zip.ZipFileName)
                Delete_tempFiles(dossiernr, zip.ZipFileName)
                Exit Sub
            End If
        Else
            ' A ".FAILED" marker only marks the dossier as failed; no archive is read.
            db.Set_Status_Failed(dossiernr)
        End If
    End Sub

    ''' <summary>
    ''' Parses a command-like string with two markers. documentid is the text after "NRDOC00 = '" up
    ''' to three characters before "] [-o". For example, "4711' x] [-o" yields "4711". filenamepart
    ''' is the text after "] [-o " up to one character before "] [-a]". For example, "out ] [-a]"
    ''' yields "out". Both markers must be present for the Left calls to get a valid length.
    ''' </summary>
    Sub extract_data(ByVal idata As String, ByRef documentid As String, ByRef filenamepart As String)
        documentid = ""
        filenamepart = ""
        Dim work_String As String = idata
        Dim pos As Integer = work_String.IndexOf("NRDOC00 = '")
        Dim workstring1 = Right(work_String, Len(work_String) - (pos + 11))
        Dim pos1 As Integer = workstring1.IndexOf("] [-o")
        documentid = Left(workstring1, pos1 - 3)

        pos = work_String.IndexOf("] [-o ")
        Dim workstring3 = Right(work_String, Len(work_String) - (pos + 6))
        Dim pos2 As Integer = workstring3.IndexOf("] [-a]")
        filenamepart = Left(workstring3, pos2 - 1)

    End Sub


    Sub Process_files_EDOKA_Doc_Retrival(ByVal filename As String, ByVal OK As Boolean)
        Dim db As New clsDBZugriffe
        Dim filenamewe As String = filename.Split("_")(0)
        ' The job number is derived from the path the same way as the dossier number in
        ' Process_files.
        Dim jobnr As String = System.IO.Path.GetFileName(filenamewe)

        If OK = True Then

            If My.Settings.Strukturaufloesen = "True" Then
                Dim zip As New ZipClass
                Dim vollerPfad As String
                If My.Settings.tgz_return = "True" Then
                    vollerPfad = System.IO.Path.GetDirectoryName(filename) & "\" & System.IO.Path.GetFileNameWithoutExtension(filename) & ".tgz"
                    ' Retrieval archives are extracted under Temp_Folder\dr\<jobnr>, kept apart
                    ' from the dossier extraction folders.
                    zip.Extract_Zip_EDOKA_Doc_Retrival(vollerPfad, jobnr, My.Settings.Temp_Folder & "\dr\" & jobnr, filename & "_done")
                Else
                    vollerPfad = System.IO.Path.GetDirectoryName(filename) & "\" & System.IO.Path.GetFileNameWithoutExtension(filename) & ".zip"
                    zip.Extract_Zip_EDOKA_Doc_Retrival(vollerPfad, jobnr, My.Settings.Temp_Folder & "\dr\" & jobnr, filename & "_done")
                End If

                ' A successful retrieval sets job status 2, and a ".FAILED" marker sets status 8.
                db.Update_Jobstatus(jobnr, 2)
                db.Save_ZipFile_Edoka_doc_Retrival(jobnr, zip.ZipFileName)
                Delete_tempFiles(jobnr, zip.ZipFileName, True)
                Exit Sub
            Else
                Dim zip As New ZipClass
                Dim vollerPfad As String
                If My.Settings.tgz_return = "True" Then
                    vollerPfad = System.IO.Path.GetDirectoryName(filename) & "\" & System.IO.Path.GetFileNameWithoutExtension(filename) & ".tgz"
                    zip.Extract_Zip_EDOKA_Doc_Retrival(vollerPfad, jobnr, My.Settings.Temp_Folder & "\dr\" & jobnr, filename & "_done")
                Else
                    vollerPfad = System.IO.Path.GetDirectoryName(filename) & "\" & System.IO.Path.GetFileNameWithoutExtension(filename) & ".zip"
                    zip.Extract_Zip_EDOKA_Doc_Retrival(vollerPfad, jobnr, My.Settings.Temp_Folder & "\dr\" & jobnr, filename & "_done")

                End If

                db.Update_Jobstatus(jobnr, 2)
                db.Save_ZipFile_Edoka_doc_Retrival(jobnr, zip.ZipFileName)
                Delete_tempFiles(jobnr, zip.ZipFileName, True)
                ' Only in this branch are the source archive and the renamed "_done" marker also
                ' deleted after saving.
                File.Delete(vollerPfad)
                File.Delete(filename & "_done")
                Exit Sub
            End If
        Else
            db.Update_Jobstatus(jobnr, 8)
        End If

    End Sub

    ''' <summary>
    ''' The dossier or job number arrives as a String and is converted to Integer by the parameter
    ''' type.
    ''' </summary>
    Sub Delete_tempFiles(ByVal dossiernr As Integer, ByVal zipfile As String, Optional ByVal EDOKA_Dokument_Retrival As Boolean = False)

        ' In demo or debug mode the extracted files and archive are kept so they can be inspected.
        If My.Settings.DemoMode = "True" OrElse My.Settings.DebugMode = "True" Then Exit Sub
        Dim extractfileordner As String

        If EDOKA_Dokument_Retrival = True Then
            extractfileordner = My.Settings.Temp_Folder & "\dr\"
        Else
            extractfileordner = My.Settings.Temp_Folder & "\"
        End If


        ''Löschen der Temporären Files
        Try
            ' Each deletion has its own Try, so a missing folder or locked file is logged and the
            ' remaining cleanup still runs.
            System.IO.Directory.Delete(extractfileordner & dossiernr.ToString, True)
        Catch ex As Exception
            PrintOut(ex.Message)
        End Try
        Try
            Dim pfadname As String
            pfadname = zipfile
            pfadname = System.IO.Path.GetFileNameWithoutExtension(pfadname)
            ' This removes a second folder named after the archive's base name, in the same temp
            ' root as the numbered folder.
            System.IO.Directory.Delete(extractfileordner & pfadname, True)
        Catch ex As Exception
            PrintOut(ex.Message)
        End Try

        Try
            System.IO.File.Delete(zipfile)
        Catch ex As Exception
            PrintOut(ex.Message)
        End Try
    End Sub

    'UserService overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ' Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer.  
    ' Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
        Me.ServiceName = "Service1"
    End Sub

End Class
