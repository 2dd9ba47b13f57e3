<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Starts the SQL Server stand-in from stubs/ on a free port with a temporary data folder, and stops it.
Public Class StandIn
    Implements IDisposable
    ''' <summary>
    ''' Each instance gets its own GUID-named data folder.
    ''' </summary>
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString())
    Public ReadOnly Server As String
    Private ReadOnly host As Process

    Public Sub New()
        Dim listener As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, Net.IPEndPoint).Port
        listener.Stop()
        Dim exe As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SqlServerStandIn.exe")
        host = Process.Start(New ProcessStartInfo("mono", String.Format("""{0}"" {1} ""{2}""", exe, port, Folder)) With {
                             .UseShellExecute = False, .RedirectStandardOutput = True})
        host.StandardOutput.ReadLine()
        Server = "127.0.0.1," & port
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        host.Kill()
    End Sub
End Class
