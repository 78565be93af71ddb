''' <summary>
''' Starts the SQL Server stand-in on a free loopback port for the tests of its collection, with a
''' FinIntegrate folder whose instance file points at it, and stops it after them.
''' </summary>
Public Class StandIns
    Implements IDisposable

    Private ReadOnly sqlServer As Process

    Public Sub New()
        Dim probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        probe.Start()
        Dim iPort As Integer = CType(probe.LocalEndpoint, Net.IPEndPoint).Port
        probe.Stop()
        sqlServer = Process.Start(New ProcessStartInfo("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "SqlServer.exe") & """ " & iPort) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        sqlServer.StandardOutput.ReadLine()
        FinIntegrateFolder = NewFolder()
        Dim sShipped As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "FinIntegrate")
        File.Copy(Path.Combine(sShipped, "FinIntegrate.exe"), Path.Combine(FinIntegrateFolder, "FinIntegrate.exe"))
        Dim ds As New DataSet
        ds.ReadXml(Path.Combine(sShipped, "LocalSQLInstance.xml"))
        ds.Tables("Instance").Rows(0)("Server") = "127.0.0.1," & iPort
        ds.WriteXml(Path.Combine(FinIntegrateFolder, "LocalSQLInstance.xml"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        sqlServer.Kill()
    End Sub
End Class

<CollectionDefinition("Stand-ins")>
Public Class StandInsCollection
    Implements ICollectionFixture(Of StandIns)
End Class
