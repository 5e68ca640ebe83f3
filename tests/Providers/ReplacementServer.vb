Imports System.Text.Json.Nodes

''' <summary>
''' The replacement server (stubs/Servers) as a child process on a free port of 127.0.0.1, seeded from JSON
''' written with single quotes for double ones. Finish closes its input, which stops it, and reads what it
''' then holds ("store") and the requests it was sent ("requests").
''' </summary>
Public NotInheritable Class ReplacementServer
    Implements IDisposable

    Public ReadOnly Port As Integer
    Private ReadOnly _process As Process
    Private ReadOnly _out As String

    Public Sub New(seed As String)
        Dim probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        probe.Start()
        Port = DirectCast(probe.LocalEndpoint, Net.IPEndPoint).Port
        probe.Stop()
        Dim folder = Path.Combine(AddinSession.Root, "server-" & Port)
        Directory.CreateDirectory(folder)
        Dim seedPath = Path.Combine(folder, "seed.json")
        File.WriteAllText(seedPath, seed.Replace("'", """"))
        _out = Path.Combine(folder, "out.json")
        ' The test runs from tests/bin/<configuration>/net48; the server is built beside it in stubs/Servers.
        Dim output = New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory.TrimEnd(Path.DirectorySeparatorChar))
        Dim exe = Path.Combine(output.Parent.Parent.Parent.Parent.FullName, "stubs", "Servers", "bin", output.Parent.Name, output.Name, "Servers.exe")
        _process = Process.Start(New ProcessStartInfo("mono", $"""{exe}"" --port {Port} --seed ""{seedPath}"" --out ""{_out}""") With {
                                     .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True})
        Dim ready = _process.StandardOutput.ReadLine()
        If ready Is Nothing OrElse Not ready.StartsWith("Servers ready") Then Throw New InvalidOperationException("The replacement server did not start: " & ready)
    End Sub

    Public ReadOnly Property Url As String
        Get
            Return "http://127.0.0.1:" & Port
        End Get
    End Property

    ''' <summary>Stops the server; its store and request log.</summary>
    Public Function Finish() As JsonObject
        _process.StandardInput.Close()
        _process.WaitForExit(30000)
        Return JsonNode.Parse(File.ReadAllText(_out)).AsObject()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not _process.HasExited Then _process.StandardInput.Close() : _process.WaitForExit(30000)
    End Sub
End Class
