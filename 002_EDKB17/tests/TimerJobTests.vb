''' <summary>
''' Runs the timer-side jobs of clsVerarbeitung against the sample data after StartService has
''' loaded the settings. Pending dossiers have their database documents exported and zipped, and
''' where archived documents are needed, they are requested through a parameter file in Temp_Folder.
''' Retrieval jobs get their own request files. In DemoMode the service also fakes the archive
''' replies, which its watcher pass then stores. Status 3 marks a dossier waiting for the archive,
''' and 4 marks a finished one.
''' </summary>
Public Class TimerJobTests

    ''' <summary>
    ''' Single fails the test unless exactly one file in Temp_Folder matches.
    ''' </summary>
    Private Shared Function ParameterFile(env As TestEnvironment, pattern As String) As String
        Return Directory.GetFiles(env.TempFolder, pattern).Single()
    End Function

    <Fact>
    Public Sub Pending_dossiers_are_exported_zipped_and_requested_from_the_archive()
        Using env As New TestEnvironment
            env.StartService()

            ' VB needs Call to run a method on a New expression as a statement.
            Call New clsVerarbeitung().Dossiers_Abarbeiten()

            ' 1000: only a document from the database, so nothing is requested: erfolgreich.
            Assert.Equal({"OFFERTE.PDF"}, TestEnvironment.ZipEntries(File.ReadAllBytes(Directory.GetFiles(env.ZipFolder, "1000_*.zip").Single())))
            Assert.Equal(4, env.Status("Elektr_Dossier", 1000))
            ' 1001: two documents from the database (a PDF and a Word file turned into PDF), zipped
            ' into ZIP_Folder; two archived documents requested in its parameter file.
            Dim zip As String = Directory.GetFiles(env.ZipFolder, "1001_*.zip").Single()
            Assert.Equal({"VERTRAG.PDF", "BRIEF.PDF"}, TestEnvironment.ZipEntries(File.ReadAllBytes(zip)))
            ' Each request line's -o value is the parameter file's base name plus a running
            ' number, so the second line ends in 2.
            Dim request As String = ParameterFile(env, "1001_C_*.txt")
            Dim baseName As String = Path.GetFileNameWithoutExtension(request)
            ' Documents kept under EDOKA_PARTNER are asked for by NRDOK00, and those under HOST by
            ' NRDOC00.
            Assert.Equal({"[-d EDOKA_PARTNER] [-q NRDOK00 = 'C0000471' ] [-o " & baseName & "1] [-a]",
                          "[-d HOST] [-q NRDOC00 = 'H-0815' ] [-o " & baseName & "2] [-a]"}, File.ReadAllLines(request))
            Assert.Equal(3, env.Status("Elektr_Dossier", 1001))
            ' 1002: one payment document (ZV) requested, nothing from the database.
            Assert.Contains("[-q MAILINGID = 'Z-4711' ]", File.ReadAllText(ParameterFile(env, "1002_C_*.txt")))
            Assert.Equal(3, env.Status("Elektr_Dossier", 1002))
            ' 1003, the last dossier: nothing requested, so erfolgreich; its ZIP goes to the database.
            Assert.Equal(4, env.Status("Elektr_Dossier", 1003))
            ' Single shows that 1003 is the only dossier whose ZIP reached the table here,
            ' although 1000 also ended with status 4.
            Dim stored As DataRow = env.Rows("Elektr_Dossier_ZIP").Cast(Of DataRow)().Single()
            Assert.Equal(1003, stored("elektr_dossiernr"))
            Assert.Equal({"ANTRAG.PDF"}, TestEnvironment.ZipEntries(stored("ZipFile")))
            Assert.Empty(Directory.GetFiles(env.TempFolder, "*.123"))
        End Using
    End Sub

    <Fact>
    Public Sub Pending_retrieval_jobs_request_their_archived_documents()
        Using env As New TestEnvironment
            env.StartService()

            Call New clsVerarbeitung().Pendente_EDOKA_Doc_Retrival_Jobs()

            ' 'D' in the archive and 'M' get a line; the 'D' document held in the database does not.
            Dim request As String = ParameterFile(env, "5001_DR_*.txt")
            Dim baseName As String = Path.GetFileNameWithoutExtension(request)
            Assert.Equal({"[-d EDOKA_PARTNER] [-q NRDOK00 = 'C0000512' ] [-o " & baseName & "1] [-a]",
                          "[-d HOST] [-q NRDOC00 = 'M-7001' ] [-o " & baseName & "2] [-a]"}, File.ReadAllLines(request))
            ' The job waits at 1 until the watcher stores its reply, after which it is 2.
            Assert.Equal(1, env.Status("EDOKA_Doc_Retrival_Job", 5001))
            ' 5002 has no documents: status 1, then 4.
            Assert.Equal(4, env.Status("EDOKA_Doc_Retrival_Job", 5002))
            Assert.Empty(Directory.GetFiles(env.TempFolder, "5002_DR_*"))
        End Using
    End Sub

    <Fact>
    Public Sub In_DemoMode_the_faked_archive_replies_are_handled_by_the_watcher()
        Using env As New TestEnvironment(demoMode:=True)
            Dim service As TestService = env.StartService()

            ' Verarbeiten runs both timer jobs; in DemoMode it also leaves a .ret and a .zip reply
            ' in ZIP_Folder for each request.
            service.Verarbeiten()

            For Each request As String In {"1001_C_*", "1002_C_*", "5001_DR_*"}
                Assert.Single(Directory.GetFiles(env.ZipFolder, request & ".ret"))
                Assert.Single(Directory.GetFiles(env.ZipFolder, request & ".zip"))
            Next
            Assert.Empty(Directory.GetFiles(env.ZipFolder, "5002_DR_*"))

            service.CheckForRetFiles()

            Assert.Equal(4, env.Status("Elektr_Dossier", 1001))
            Assert.Equal(4, env.Status("Elektr_Dossier", 1002))
            Assert.Equal(2, env.Status("EDOKA_Doc_Retrival_Job", 5001))
            Dim stored = env.Rows("Elektr_Dossier_ZIP").Cast(Of DataRow)().ToDictionary(Function(r) CInt(r("elektr_dossiernr")), Function(r) TestEnvironment.ZipEntries(r("ZipFile")))
            ' 1001 and 1002 come from the faked replies, and 1003 from the timer pass itself.
            Assert.Equal({1001, 1002, 1003}, stored.Keys.OrderBy(Function(k) k).ToArray())
            Assert.Contains(stored(1001), Function(n) n.EndsWith("_Auszug 2025_12.pdf"))
            Assert.Contains(stored(1002), Function(n) n.EndsWith("_Zahlungsauftrag.pdf"))
        End Using
    End Sub

End Class
