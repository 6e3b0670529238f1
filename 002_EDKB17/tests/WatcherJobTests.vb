''' <summary>
''' Feeds CheckForRetFiles replies prepared in ZIP_Folder, each a .ret marker with its .zip or .tgz
''' archive or a bare .FAILED marker, and checks one pass. Archived files are renamed after their
''' documents and zipped into the dossier's row of Elektr_Dossier_ZIP or the retrieval job's own
''' row. Statuses move on, and the working folders are removed. With Strukturaufloesen, dossier
''' files are sorted into folders when the database names them and stored unsorted otherwise, while
''' retrieval jobs stay unrenamed.
''' </summary>
Public Class WatcherJobTests

    ''' <summary>
    ''' These are the request lines for dossier 1001 as the timer pass writes them; their -o values
    ''' link each archived file to its document.
    ''' </summary>
    Private Shared ReadOnly DossierLines As String() = {
        "[-d EDOKA_PARTNER] [-q NRDOK00 = 'C0000471' ] [-o 1001_C_202612011200001] [-a]",
        "[-d HOST] [-q NRDOC00 = 'H-0815' ] [-o 1001_C_202612011200002] [-a]"}
    ' The archive names each file after the text behind "[-o", as DemoMode's faked reply does.
    Private Shared ReadOnly DossierFiles As String() = {" 1001_C_202612011200001", " 1001_C_202612011200002"}

    <Fact>
    Public Sub A_dossier_reply_is_renamed_zipped_and_stored()
        Using env As New TestEnvironment
            ' The reply takes the parameter file's base name, and the archive holds one PDF per -o
            ' value.
            env.WriteReply("1001_C_20261201120000", False, DossierLines, DossierFiles)
            Dim service As TestService = env.StartService()

            service.CheckForRetFiles()

            ' The marker is renamed with _done rather than deleted.
            Assert.True(File.Exists(Path.Combine(env.ZipFolder, "1001_C_20261201120000.ret_done")))
            Assert.Equal(4, env.Status("Elektr_Dossier", 1001))
            Dim stored As DataRow = env.Rows("Elektr_Dossier_ZIP").Cast(Of DataRow)().Single()
            Assert.Equal(1001, stored("elektr_dossiernr"))
            ' Named after the document names, with "/" made "_".
            Assert.Equal({"1001_C_202612011200001_Auszug 2025_12.pdf", "1001_C_202612011200002_Kontoauszug Host.pdf"},
                         TestEnvironment.ZipEntries(stored("ZipFile")).OrderBy(Function(n) n).ToArray())
            ' Neither DemoMode nor DebugMode: the temporary files are gone.
            Assert.False(Directory.Exists(Path.Combine(env.TempFolder, "1001")))
            ' Both the working folder and its ZIP in Temp_Folder are checked to be gone.
            Assert.False(File.Exists(Path.Combine(env.TempFolder, "1001.zip")))
        End Using
    End Sub

    <Fact>
    Public Sub A_retrieval_job_reply_is_renamed_zipped_and_stored_in_the_job()
        Using env As New TestEnvironment
            env.WriteReply("5001_DR_20261201120000", False,
                {"[-d EDOKA_PARTNER] [-q NRDOK00 = 'C0000512' ] [-o 5001_DR_202612011200001] [-a]",
                 "[-d HOST] [-q NRDOC00 = 'M-7001' ] [-o 5001_DR_202612011200002] [-a]"},
                {" 5001_DR_202612011200001", " 5001_DR_202612011200002"})
            Dim service As TestService = env.StartService()

            service.CheckForRetFiles()

            ' Retrieval jobs end at 2, where dossiers end at 4.
            Assert.Equal(2, env.Status("EDOKA_Doc_Retrival_Job", 5001))
            Dim job As DataRow = env.Rows("EDOKA_Doc_Retrival_Job").Cast(Of DataRow)().Single(Function(r) r("Jobnr") = 5001)
            Dim names As String() = TestEnvironment.ZipEntries(job("ZipFile"))
            ' The job's document held in the database joins the archived one in the same ZIP.
            Assert.Contains("P-200_Vertragskopie_DOK-2001-1.pdf", names)
            Assert.Contains(names, Function(n) n.EndsWith("P-200_Mailing_M-7001.pdf"))
            ' The archive and the marker are deleted.
            Assert.Empty(Directory.GetFiles(env.ZipFolder))
            Assert.False(Directory.Exists(Path.Combine(env.TempFolder, "dr", "5001")))
        End Using
    End Sub

    <Fact>
    Public Sub A_failure_marker_sets_the_dossier_to_failed_and_the_job_to_8()
        Using env As New TestEnvironment
            ' Empty files are enough, because the name alone carries the number and C or DR.
            File.WriteAllText(Path.Combine(env.ZipFolder, "1002_C_20261201120000.FAILED"), "")
            File.WriteAllText(Path.Combine(env.ZipFolder, "5001_DR_20261201120000.FAILED"), "")
            Dim service As TestService = env.StartService()

            service.CheckForRetFiles()

            Assert.Equal(5, env.Status("Elektr_Dossier", 1002))
            Assert.Equal(8, env.Status("EDOKA_Doc_Retrival_Job", 5001))
            ' 1001 stays at its starting 0, since no marker names it.
            Assert.Equal(0, env.Status("Elektr_Dossier", 1001))
            Assert.True(File.Exists(Path.Combine(env.ZipFolder, "1002_C_20261201120000.FAILED_done")))
        End Using
    End Sub

    <Fact>
    Public Sub With_Strukturaufloesen_a_tgz_reply_is_sorted_into_folders()
        Using env As New TestEnvironment
            env.SetSetting("Strukturaufloesen", "True")
            env.SetSetting("tgz_return", "True")
            env.WriteReply("1001_C_20261201120000", True, DossierLines, DossierFiles)
            Dim service As TestService = env.StartService()

            service.CheckForRetFiles()

            Assert.Equal(4, env.Status("Elektr_Dossier", 1001))
            ' <Dossierordner> folder zipped, inside it <Ordner>\<Praefix>_<Bezeichnung>.pdf.
            Dim stored As DataRow = env.Rows("Elektr_Dossier_ZIP").Cast(Of DataRow)().Single()
            ' Entry names start below the dossier folder and use "/" as separator. The prefixes 03
            ' and 04 differ from the -o running numbers 1 and 2.
            Assert.Equal({"Auszuege/03_Auszug 2025_12.pdf", "Auszuege/04_Kontoauszug Host.pdf"},
                         TestEnvironment.ZipEntries(stored("ZipFile")).OrderBy(Function(n) n).ToArray())
            ' The working folder, named after the dossier number and a name, is removed
            ' afterwards.
            Assert.False(Directory.Exists(Path.Combine(env.TempFolder, "1001_Mueller")))
        End Using
    End Sub

    <Fact>
    Public Sub With_Strukturaufloesen_a_reply_for_documents_the_database_does_not_name_is_stored_unsorted()
        Using env As New TestEnvironment
            env.SetSetting("Strukturaufloesen", "True")
            env.WriteReply("1002_C_20261201120000", False,
                {"[-d EDOKA_PARTNER] [-q NRDOK00 = 'C9999999' ] [-o 1002_C_202612011200001] [-a]"},
                {" 1002_C_202612011200001"})
            Dim service As TestService = env.StartService()

            service.CheckForRetFiles()

            Assert.Equal(4, env.Status("Elektr_Dossier", 1002))
            Dim stored As DataRow = env.Rows("Elektr_Dossier_ZIP").Cast(Of DataRow)().Single()
            ' The entry keeps the archive's own name, leading space included.
            Assert.Equal({" 1002_C_202612011200001.pdf"}, TestEnvironment.ZipEntries(stored("ZipFile")))
        End Using
    End Sub

    <Fact>
    Public Sub With_Strukturaufloesen_a_retrieval_job_reply_is_zipped_unrenamed_and_stored_in_the_job()
        Using env As New TestEnvironment
            env.SetSetting("Strukturaufloesen", "True")
            env.SetSetting("tgz_return", "True")
            env.WriteReply("5001_DR_20261201120000", True,
                {"[-d EDOKA_PARTNER] [-q NRDOK00 = 'C0000512' ] [-o 5001_DR_202612011200001] [-a]"},
                {" 5001_DR_202612011200001"})
            Dim service As TestService = env.StartService()

            service.CheckForRetFiles()

            Assert.Equal(2, env.Status("EDOKA_Doc_Retrival_Job", 5001))
            Dim job As DataRow = env.Rows("EDOKA_Doc_Retrival_Job").Cast(Of DataRow)().Single(Function(r) r("Jobnr") = 5001)
            ' Even with a tgz reply, the job stores a ZIP whose entry keeps the archive's name.
            Assert.Equal({" 5001_DR_202612011200001.pdf"}, TestEnvironment.ZipEntries(job("ZipFile")))
            Assert.False(Directory.Exists(Path.Combine(env.TempFolder, "dr", "5001")))
        End Using
    End Sub

End Class
