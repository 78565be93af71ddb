''' <summary>
''' Starts the SQL Server stand-in on a free loopback port, with a FinIntegrate folder whose instance
''' file points at it, and the directory stand-in on 127.0.0.1:389; stops both after the tests.
''' </summary>
Public Class StandIns
    Implements IDisposable

    Private ReadOnly sqlServer As Process
    Private ReadOnly sDirectoryFolder As String = NewFolder()

    Public Sub New()
        ' Port 0 makes the system choose a free loopback port; the listener is stopped so the SQL
        ' server process can bind that port.
        Dim probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        probe.Start()
        Dim iPort As Integer = CType(probe.LocalEndpoint, Net.IPEndPoint).Port
        probe.Stop()
        sqlServer = Process.Start(New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SqlServer.exe") & """ " & iPort) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        ' Reading one output line blocks until the server has written it, so no test connects
        ' before then.
        sqlServer.StandardOutput.ReadLine()
        FinIntegrateFolder = NewFolder()
        Dim sShipped As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "FinIntegrate")
        File.Copy(Path.Combine(sShipped, "FinIntegrate.exe"), Path.Combine(FinIntegrateFolder, "FinIntegrate.exe"))
        Dim ds As New DataSet
        ds.ReadXml(Path.Combine(sShipped, "LocalSQLInstance.xml"))
        ds.Tables("Instance").Rows(0)("Server") = "127.0.0.1," & iPort
        ds.WriteXml(Path.Combine(FinIntegrateFolder, "LocalSQLInstance.xml"))
        ' The start script writes its pid file into sDirectoryFolder, which Dispose reads to stop
        ' the directory server.
        Process.Start("sh", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ActiveDirectory", "start") & """ " & sDirectoryFolder).WaitForExit()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        sqlServer.Kill()
        Process.Start("kill", File.ReadAllText(Path.Combine(sDirectoryFolder, "slapd.pid"))).WaitForExit()
    End Sub
End Class

<CollectionDefinition("Stand-ins")>
Public Class StandInsCollection
    Implements ICollectionFixture(Of StandIns)
End Class
