Imports System.Data.SqlClient
Imports System.Net
Imports System.Net.Sockets

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' One test's world: its own Temp_Folder and ZIP_Folder, the EDOKA database stand-in on a free
''' port with a fresh copy of the sample data, and the settings pointing at both.
''' </summary>
Public Class TestEnvironment
    Implements IDisposable

    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "edkb17tests", Guid.NewGuid().ToString("N"))
    Public ReadOnly TempFolder As String = Path.Combine(Root, "temp")
    Public ReadOnly ZipFolder As String = Path.Combine(Root, "zip")
    Public ReadOnly LogFolder As String = Path.Combine(Root, "log")
    Private ReadOnly database As Process
    Private ReadOnly connectionString As String

    Public Sub New(Optional demoMode As Boolean = False)
        Directory.CreateDirectory(Path.Combine(TempFolder, "dokumente"))
        Directory.CreateDirectory(ZipFolder)
        Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" & LogFolder)
        Dim repo As String = FindRepository()
        File.Copy(Path.Combine(repo, "002_EDKB17", "src", "dokumente", "Demo_OnDemand_Dokument.pdf"), Path.Combine(TempFolder, "dokumente", "Demo_OnDemand_Dokument.pdf"))
        Dim data As String = Path.Combine(Root, "edoka-data.json")
        File.Copy(Path.Combine(repo, "stubs", "EdokaDb", "sample-data.json"), data)

        Dim free As New TcpListener(IPAddress.Loopback, 0)
        free.Start()
        Dim port As Integer = CType(free.LocalEndpoint, IPEndPoint).Port
        free.Stop()
        Dim dll As String = Directory.GetFiles(Path.Combine(repo, "stubs", "EdokaDb", "bin"), "EdokaDb.dll", SearchOption.AllDirectories).OrderByDescending(Function(f) File.GetLastWriteTime(f)).First()
        Dim start As New ProcessStartInfo("dotnet", """" & dll & """ " & port & " """ & data & """") With {.UseShellExecute = False, .RedirectStandardOutput = True}
        database = Process.Start(start)
        database.StandardOutput.ReadLine()
        connectionString = "Data Source=127.0.0.1," & port & ";Initial Catalog=edoka;User ID=edkb17;Password=edkb17;Encrypt=False"

        SetSetting("EDOKA_Connection", connectionString)
        SetSetting("Temp_Folder", TempFolder)
        SetSetting("ZIP_Folder", ZipFolder)
        SetSetting("TimerIntervall_in_Sekunden", "3600")
        SetSetting("Strukturaufloesen", "False")
        SetSetting("tgz_return", "False")
        SetSetting("DemoMode", If(demoMode, "True", "False"))
        SetSetting("DebugMode", "False")
    End Sub

    Private Shared Function FindRepository() As String
        Dim dir As String = AppDomain.CurrentDomain.BaseDirectory
        While Not Directory.Exists(Path.Combine(dir, "stubs", "EdokaDb"))
            dir = Path.GetDirectoryName(dir.TrimEnd(Path.DirectorySeparatorChar))
        End While
        Return dir
    End Function

    Public Sub SetSetting(name As String, value As String)
        Global.EDKB17.My.MySettings.Default.Item(name) = value
    End Sub

    ''' <summary>Starts Service1 the way mono-service does, through OnStart.</summary>
    Public Function StartService() As TestService
        Dim service As New TestService
        service.Start()
        Return service
    End Function

    ''' <summary>The rows of a table of the database stand-in.</summary>
    Public Function Rows(table As String) As DataRowCollection
        Dim result As New DataTable
        Using adapter As New SqlDataAdapter("Select * from " & table, connectionString)
            adapter.Fill(result)
        End Using
        Return result.Rows
    End Function

    Public Function Status(table As String, key As Integer) As Integer
        Return Rows(table).Cast(Of DataRow)().Single(Function(r) CInt(r(0)) = key)("Status")
    End Function

    Public Function LogText() As String
        Dim folder As String = Path.Combine(LogFolder, "EDKB17 Log")
        If Not Directory.Exists(folder) Then Return ""
        Return String.Join(vbLf, Directory.GetFiles(folder, "*.log").Select(Function(f) File.ReadAllText(f)))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not database.HasExited Then database.Kill()
        database.WaitForExit()
        SqlConnection.ClearAllPools()
    End Sub
End Class

Public Class TestService
    Inherits Service1

    Public Sub Start()
        OnStart(Nothing)
    End Sub
End Class
