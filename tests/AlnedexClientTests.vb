Public Class AlnedexClientTests

    Friend Shared Function FreePort() As Integer
        Dim lListener As New TcpListener(IPAddress.Loopback, 0)
        lListener.Start()
        FreePort = CType(lListener.LocalEndpoint, IPEndPoint).Port
        lListener.Stop()
    End Function

    <Fact>
    Public Sub SendMailingRefusesTablesWithoutUsableAddresses()
        Dim lClient As New AlnedexClient With {.ServerIP = "127.0.0.1", .ServerPort = FreePort()}
        Dim lTable As New DataTable
        lTable.Columns.Add("Name")
        lTable.Rows.Add("Ann")

        Assert.Equal("failed", lClient.SendMailing(New MessageDefinition, lTable))
        Assert.True(lClient.HasError())
        Assert.Equal("no email field supplied", lClient.GetErrorDetails())

        lTable.Columns.Add("Email")
        lTable.Rows.Add("Bob", "not-an-address")
        lTable.Rows(0)("Email") = "ann@example"
        Assert.Equal("failed", lClient.SendMailing(New MessageDefinition, lTable))
        Assert.Equal("no contacts supplied", lClient.GetErrorDetails())
    End Sub

    <Fact>
    Public Sub CallWithNothingListeningFails()
        Dim lClient As New AlnedexClient With {.ServerIP = "127.0.0.1", .ServerPort = FreePort()}

        Assert.False(lClient.RetryMailing("1"))
        Assert.StartsWith("AlnedexClient.ConnectToServer: Could not connect to 127.0.0.1:", lClient.GetErrorDetails())
    End Sub

End Class
