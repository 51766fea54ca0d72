''' <summary>
''' Tests client failures that need no working service. SendMailing refuses a contact table before
''' any connection is made. A call to a port where nothing listens fails to connect. A call to a
''' listener that sends part of a reply and then stays silent ends in a time-out rather than
''' hanging. FreePort finds a free port by binding a listener to port 0, reading the port it was
''' given and stopping it again, so nothing is listening there afterwards.
''' </summary>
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

        ' With no Email column, SendMailing returns "failed" at once. After the column is added,
        ' neither "ann@example" nor "not-an-address" counts as usable, so no contacts remain and
        ' the error changes.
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
    Public Sub CallWithoutAFullReplyFails()
        Dim lClient As New AlnedexClient With {.ServerIP = "127.0.0.1", .ServerPort = FreePort()}

        ' Nothing listens on the FreePort port, so the connection is refused and the call returns
        ' False with the connect error.
        Assert.False(lClient.RetryMailing("1"))
        Assert.StartsWith("AlnedexClient.ConnectToServer: Could not connect to 127.0.0.1:", lClient.GetErrorDetails())

        ' A server that sends part of a reply and then falls silent.
        Dim lListener As New TcpListener(IPAddress.Loopback, 0)
        lListener.Start()
        lClient.ServerPort = CType(lListener.LocalEndpoint, IPEndPoint).Port
        lClient.Timeout = 1000
        ' The peer reads the command, writes a fragment with no end to it, then blocks on a second
        ' read. The client can only finish through its 1000 ms Timeout, and the 20 s Wait fails
        ' the test if it never returns.
        Task.Run(Sub()
                     Dim lPeer As TcpClient = lListener.AcceptTcpClient()
                     Dim lBuffer(16000) As Byte
                     lPeer.GetStream().Read(lBuffer, 0, lBuffer.Length)
                     lPeer.GetStream().Write(Encoding.UTF8.GetBytes("<RDXML> 25?"))
                     lPeer.GetStream().Read(lBuffer, 0, lBuffer.Length)
                     lPeer.Close()
                 End Sub)
        Assert.True(Task.Run(Function() lClient.RetryMailing("1")).Wait(20000))
        Assert.Equal(AlnedexClient.ConnectionStatus.TIME_OUT, lClient.GetConnectionStatus())
    End Sub

End Class
