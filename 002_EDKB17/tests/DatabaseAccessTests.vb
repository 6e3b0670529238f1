Public Class DatabaseAccessTests

    <Fact>
    Public Sub Documents_and_ZIPs_travel_to_and_from_the_database_byte_for_byte()
        Using env As New TestEnvironment
            ' One pooled connection: a call that leaves its connection open makes the next one fail.
            env.SetSetting("EDOKA_Connection", Global.EDKB17.My.MySettings.Default.EDOKA_Connection & ";Max Pool Size=1;Connect Timeout=2")
            ' This must follow SetSetting, since OnStart copies the settings at the moment it
            ' runs.
            env.StartService()
            Dim db As New clsDBZugriffe

            ' A larger file of the same name from an earlier run is overwritten, not patched.
            File.WriteAllBytes(Path.Combine(env.TempFolder, "Vertrag.pdf"), New Byte(9999) {})
            ' The document id selects the row in doks, and the file name is where it lands in
            ' Temp_Folder. Success comes back as the string "True".
            Assert.Equal("True", db.get_dokument_from_db("DOK-1001-1", "Vertrag.pdf"))
            Dim stored As Byte() = env.Rows("doks").Cast(Of DataRow)().Single(Function(r) r("dokumentid") = "DOK-1001-1")("dokument")
            Assert.Equal(stored, File.ReadAllBytes(Path.Combine(env.TempFolder, "Vertrag.pdf")))
            ' An id with no row gives "False" instead of throwing.
            Assert.Equal("False", db.get_dokument_from_db("DOK-UNBEKANNT", "Unbekannt.pdf"))

            Dim zip As String = Path.Combine(env.TempFolder, "antwort.zip")
            File.WriteAllBytes(zip, {80, 75, 5, 6, 1, 2, 3})
            Assert.True(db.Save_ZipFile(1002, zip))
            Assert.True(db.Save_ZipFile_Edoka_doc_Retrival(5001, zip))
            Assert.Equal(File.ReadAllBytes(zip), env.Rows("Elektr_Dossier_ZIP")(0)("ZipFile"))
            Assert.Equal(File.ReadAllBytes(zip), env.Rows("EDOKA_Doc_Retrival_Job")(0)("ZipFile"))
        End Using
    End Sub

    <Fact>
    Public Sub Reading_pending_dossiers_and_setting_a_status_report_success()
        Using env As New TestEnvironment
            env.StartService()
            Dim db As New clsDBZugriffe

            Assert.True(db.Get_Pendente_Dossiers())
            Assert.True(db.Set_Status_In_Bearbeitung(1000))
            Assert.True(db.Set_Status_Dokumente_angefordert(1000))
            Assert.True(db.Set_Status_Erfolgreich(1000))
            Assert.True(db.Set_Status_Failed(1000))
            ' Each setter overwrites the one before, so only Set_Status_Failed shows: 5, where
            ' erfolgreich would have been 4.
            Assert.Equal(5, env.Status("Elektr_Dossier", 1000))
        End Using
    End Sub

End Class
