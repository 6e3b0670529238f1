''' <summary>
''' Starts Service1 through OnStart with the settings TestEnvironment writes and checks what it
''' derives. The 3600 seconds become 3600000 milliseconds in params.TimeIntervall, and
''' EDOKA_Connection is copied to sConnectionString_edoka and to the conn_edoka provider. A timer
''' interval that is no number is logged as a load error and stops processing.
''' </summary>
Public Class ServiceStartTests

    <Fact>
    Public Sub OnStart_loads_the_settings_and_joins_the_connection_string()
        Using env As New TestEnvironment
            env.StartService()

            Assert.Contains("Start EDKB17", env.LogText())
            Assert.DoesNotContain("Fehler beim Laden der Parameter", env.LogText())
            Assert.Equal(3600000, params.TimeIntervall)
            Assert.Equal(env.ZipFolder, params.ZipFolder)
            Assert.Equal(params.EDOKA_Connection, sConnectionString_edoka)
            Assert.Equal(params.EDOKA_Connection, conn_edoka.sConnectionString)
        End Using
    End Sub

    <Fact>
    Public Sub OnStart_with_a_timer_interval_that_is_no_number_stops()
        Using env As New TestEnvironment
            env.SetSetting("TimerIntervall_in_Sekunden", "jede Minute")
            env.StartService()

            Assert.Contains("Fehler beim Laden der Parameter", env.LogText())
            Assert.Contains("Verarbeitung abgebrochen", env.LogText())
        End Using
    End Sub

End Class
