''' <summary>
''' Serves the local licensing service on a free loopback port and checks that a refused request
''' returns False and leaves LicenseCount at zero.
''' </summary>
Public Class LicenseActivationContextTests
    <Fact>
    Public Sub RequestLicensesIsRefusedByTheService()
        ' Port 0 lets the OS pick an unused port, freed at once so HttpListener can bind it.
        Dim FreePort As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        FreePort.Start()
        Dim Port As Integer = CType(FreePort.LocalEndpoint, Net.IPEndPoint).Port
        FreePort.Stop()
        Dim Listener As Net.HttpListener = LicensingService.LicensingService.Listen(String.Format("http://127.0.0.1:{0}/licensing/", Port))
        ' Serve never returns, so a background thread keeps it from holding the process open.
        Dim Server As New Threading.Thread(Sub() LicensingService.LicensingService.Serve(Listener)) With {.IsBackground = True}
        Server.Start()

        Dim Context As New LicenseActivationContext With {
            .AccountName = "account", .Password = "secret", .ProductName = "CylaTia Test",
            .Url = String.Format("http://127.0.0.1:{0}/licensing/available.aspx", Port)}
        Assert.Equal(0, Context.LicenseCount)
        Assert.False(Context.RequestLicenses())
        Assert.Equal(0, Context.LicenseCount)
    End Sub
End Class
