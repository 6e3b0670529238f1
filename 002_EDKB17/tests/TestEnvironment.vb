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

    ''' <summary>
    ''' A new GUID folder under the system temp folder keeps one test's files out of the next, and
    ''' the temp, ZIP and log folders all live under it.
    ''' </summary>
    Public ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "edkb17tests", Guid.NewGuid().ToString("N"))
    Public ReadOnly TempFolder As String = Path.Combine(Root, "temp")
    Public ReadOnly ZipFolder As String = Path.Combine(Root, "zip")
    Public ReadOnly LogFolder As String = Path.Combine(Root, "log")
    Private ReadOnly database As Process
    Private ReadOnly connectionString As String

    ''' <summary>
    ''' demoMode only changes the DemoMode setting written at the end.
    ''' </summary>
    Public Sub New(Optional demoMode As Boolean = False)
        Directory.CreateDirectory(Path.Combine(TempFolder, "dokumente"))
        Directory.CreateDirectory(ZipFolder)
        ' With the variable set to local:<folder>, Mono's EventLog writes its entries as files
        ' under that folder, and LogText reads them back from there.
        Environment.SetEnvironmentVariable("MONO_EVENTLOG_TYPE", "local:" & LogFolder)
        Dim repo As String = FindRepository()
        File.Copy(Path.Combine(repo, "002_EDKB17", "src", "dokumente", "Demo_OnDemand_Dokument.pdf"), Path.Combine(TempFolder, "dokumente", "Demo_OnDemand_Dokument.pdf"))
        Dim data As String = Path.Combine(Root, "edoka-data.json")
        ' Each environment works on its own copy of the sample data, so rows one test changes are
        ' fresh again for the next.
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

        ' These go into the shared My.Settings instance in memory, which outlives the environment.
        ' Every environment therefore rewrites all of them, and the assembly-wide
        ' DisableTestParallelization keeps two tests from writing them at once.
        SetSetting("EDOKA_Connection", connectionString)
        SetSetting("Temp_Folder", TempFolder)
        SetSetting("ZIP_Folder", ZipFolder)
        ' The value is in seconds: OnStart turns 3600 into the 3600000 milliseconds checked in
        ' ServiceStartTests.
        SetSetting("TimerIntervall_in_Sekunden", "3600")
        SetSetting("Strukturaufloesen", "False")
        SetSetting("tgz_return", "False")
        SetSetting("DemoMode", If(demoMode, "True", "False"))
        SetSetting("DebugMode", "False")
    End Sub

    ''' <summary>
    ''' Walks up from the test binaries until a folder holds stubs\EdokaDb. TrimEnd strips a
    ''' trailing separator, without which GetDirectoryName would return the same folder.
    ''' </summary>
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
        ' Matches the key against the first column of the table; Single throws unless exactly one
        ' row matches.
        Return Rows(table).Cast(Of DataRow)().Single(Function(r) CInt(r(0)) = key)("Status")
    End Function

    Public Function LogText() As String
        Dim folder As String = Path.Combine(LogFolder, "EDKB17 Log")
        ' A missing folder means nothing has been logged yet, which reads as an empty string.
        If Not Directory.Exists(folder) Then Return ""
        Return String.Join(vbLf, Directory.GetFiles(folder, "*.log").Select(Function(f) File.ReadAllText(f)))
    End Function

    ''' <summary>
    ''' Drops an archive reply into ZIP_Folder: the marker name.ret with the parameter lines, and
    ''' name.zip (or name.tgz) holding one PDF per file name.
    ''' </summary>
    Public Sub WriteReply(name As String, tgz As Boolean, lines As String(), files As String())
        File.WriteAllLines(Path.Combine(ZipFolder, name & ".ret"), lines)
        Dim pdf As Byte() = File.ReadAllBytes(Path.Combine(TempFolder, "dokumente", "Demo_OnDemand_Dokument.pdf"))
        If tgz Then
            ' Tar entries need their size set before their data is written, unlike the ZIP entries
            ' below; every entry gets the same demo PDF.
            Using tar As New ICSharpCode.SharpZipLib.Tar.TarOutputStream(New ICSharpCode.SharpZipLib.GZip.GZipOutputStream(File.Create(Path.Combine(ZipFolder, name & ".tgz"))), Text.Encoding.UTF8)
                For Each f As String In files
                    Dim entry As ICSharpCode.SharpZipLib.Tar.TarEntry = ICSharpCode.SharpZipLib.Tar.TarEntry.CreateTarEntry(f & ".pdf")
                    entry.Size = pdf.Length
                    tar.PutNextEntry(entry)
                    tar.Write(pdf, 0, pdf.Length)
                    tar.CloseEntry()
                Next
            End Using
        Else
            Using zip As New ICSharpCode.SharpZipLib.Zip.ZipOutputStream(File.Create(Path.Combine(ZipFolder, name & ".zip")))
                For Each f As String In files
                    zip.PutNextEntry(New ICSharpCode.SharpZipLib.Zip.ZipEntry(f & ".pdf"))
                    zip.Write(pdf, 0, pdf.Length)
                Next
            End Using
        End If
    End Sub

    ''' <summary>The entry names of a ZIP held as bytes, e.g. in a table of the stand-in.</summary>
    Public Shared Function ZipEntries(zip As Byte()) As String()
        Using archive As New ICSharpCode.SharpZipLib.Zip.ZipFile(New MemoryStream(zip))
            Return archive.Cast(Of ICSharpCode.SharpZipLib.Zip.ZipEntry)().Select(Function(e) e.Name).ToArray()
        End Using
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not database.HasExited Then database.Kill()
        database.WaitForExit()
        SqlConnection.ClearAllPools()
    End Sub
End Class

''' <summary>
''' Exposes the protected OnStart as Start; tests also call Verarbeiten and CheckForRetFiles on it
''' directly.
''' </summary>
Public Class TestService
    Inherits Service1

    Public Sub Start()
        OnStart(Nothing)
    End Sub
End Class
