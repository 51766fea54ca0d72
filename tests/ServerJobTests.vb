' Each job of AlnedexClient against the stand-in delivery service, started in this process. Every
' test works on a trial account of its own.
Public Class ServerJobTests

    ''' <summary>
    ''' The shared initializer starts the server once, on a port chosen by the system, and keeps the
    ''' port Start returns for all the tests.
    ''' </summary>
    Private Shared ReadOnly mPort As Integer = AlnedexServer.Server.Start(0)

    Private Shared Function NewClient() As AlnedexClient
        Return New AlnedexClient With {.ServerIP = "127.0.0.1", .ServerPort = mPort, .Timeout = 5000}
    End Function

    Private Shared Function NewAccount() As AlnedexClient
        Dim lClient As AlnedexClient = NewClient()
        ' The trial returns the address as the user name. A GUID address keeps the tests from
        ' colliding on one account, as a second trial for the same address fails.
        lClient.UserName = lClient.CreateTrial("Ann", Guid.NewGuid.ToString("N") & "@example.org", "secret")
        lClient.Password = "secret"
        Return lClient
    End Function

    Private Shared Function NewJob(ByVal aClient As AlnedexClient) As String
        ' FromAddress is the user name, which is the account's address. The subject is what
        ' JobInformation later reports as the mailing name.
        Dim lMessage As New MessageDefinition With {.FromAddress = aClient.UserName, .SubjectLine = "Any plans for spring?", .PlainText = "Hello"}
        Dim lContacts As New DataTable
        lContacts.Columns.Add("Email")
        lContacts.Columns.Add("Name")
        lContacts.Rows.Add("ann@example.net", "Ann")
        lContacts.Rows.Add("bob@example.net", "Bob")
        lContacts.Rows.Add("cy@example.net", "Cy")
        ' Three rows make three recipients, so each job uses three credits.
        Return aClient.SendMailing(lMessage, lContacts)
    End Function

    <Fact>
    Public Sub CreateTrialGivesUserNameOnceAnAddress()
        Dim lClient As AlnedexClient = NewClient()
        Dim lAddress As String = Guid.NewGuid.ToString("N") & "@example.org"

        Assert.Equal(lAddress, lClient.CreateTrial("Ann", lAddress, "secret"))
        ' A second trial for the same address fails, whatever the password, and the error names
        ' the address.
        Assert.Equal("failed", lClient.CreateTrial("Ann", lAddress, "other"))
        Assert.True(lClient.HasError())
        Assert.Contains(lAddress, lClient.GetErrorDetails())

        ' A name outside the ASCII range, sent from a double-byte locale.
        Dim lCulture As Globalization.CultureInfo = Globalization.CultureInfo.CurrentCulture
        ' CurrentCulture is set only for this check and restored in Finally, so later code on the
        ' thread keeps its culture.
        Globalization.CultureInfo.CurrentCulture = New Globalization.CultureInfo("ja-JP")
        Try
            lAddress = Guid.NewGuid.ToString("N") & "@example.org"
            Assert.Equal(lAddress, lClient.CreateTrial("日本", lAddress, "secret"))
        Finally
            Globalization.CultureInfo.CurrentCulture = lCulture
        End Try
    End Sub

    <Fact>
    Public Sub AccountStatusCountsSentMails()
        Dim lClient As AlnedexClient = NewAccount()
        NewJob(lClient)

        Dim lStatus As AccountStatus = lClient.RetrieveAccountStat()
        Assert.False(lClient.HasError())
        ' The one job of three recipients accounts for every credit used.
        Assert.Equal(3, lStatus.EmailCreditsUsed)
        Assert.Equal(lStatus.TotalEmailCredits - 3, lStatus.EmailCreditsLeft)
        Assert.True(lStatus.MaximumEmailSize > 0)

        ' A wrong password makes the server refuse the login, so the call reports an error.
        lClient.Password = "wrong"
        lClient.RetrieveAccountStat()
        Assert.True(lClient.HasError())
    End Sub

    <Fact>
    Public Sub SendFromDataTableGivesJobID()
        Dim lClient As AlnedexClient = NewAccount()
        Dim lResult As String = ""
        ' GotResult hands over the text of the send's result, which is checked once the send
        ' returns.
        AddHandler lClient.GotResult, Sub(aResult) lResult = aResult

        Dim lJobID As String = NewJob(lClient)

        Assert.True(IsNumeric(lJobID), lJobID)
        Assert.Equal("Email delivery successful", lResult)
    End Sub

    <Fact>
    Public Sub SendBeyondCreditsFails()
        Dim lClient As AlnedexClient = NewAccount()
        ' One recipient more than the credits left; for a new trial of 25 credits that is 26
        ' lines. Each line holds one address and ";" matching the "Email;" field list, and lCount
        ' is passed as the recipient count.
        Dim lCount As Integer = lClient.RetrieveAccountStat().EmailCreditsLeft + 1
        Dim lList As String = ""
        For i As Integer = 1 To lCount
            lList = lList & "c" & i & "@example.net;" & vbCrLf
        Next

        Assert.Equal("failed", lClient.SendMailing(New MessageDefinition, lList, "Email;", lCount))
        Assert.True(lClient.HasError())
        Assert.Contains("credits", lClient.GetErrorDetails())
    End Sub

    <Fact>
    Public Sub JobInformationDescribesTheMailing()
        Dim lClient As AlnedexClient = NewAccount()
        Dim lJobID As String = NewJob(lClient)

        Dim lInfo As JobInformation = lClient.RetrieveJobInformation(lJobID)

        Assert.False(lClient.HasError())
        Assert.Equal("3", lInfo.RecipientCount)
        Assert.Equal("Queued", lInfo.Status)
        Assert.Equal(lClient.UserName, lInfo.From)
        ' The server records the address the connection came from, which is loopback here.
        Assert.Equal("127.0.0.1", lInfo.FromIP)
        Assert.Equal("Any plans for spring?", lInfo.MailingName)
        Assert.Equal(lJobID, lInfo.JobID)
    End Sub

    <Fact>
    Public Sub JobStatisticsCountTheRecipients()
        Dim lClient As AlnedexClient = NewAccount()
        Dim lJobID As String = NewJob(lClient)

        Dim lStatistics As JobStatistics = lClient.RetrieveJobStatistics(lJobID)

        Assert.False(lClient.HasError())
        Assert.Equal("3", lStatistics.TotalRecipients)
        Assert.Equal("3", lStatistics.Success)
        Assert.Equal("0", lStatistics.UserUnknown)
        ' None of the recipients is counted under an error, so every error count is "0".
        Assert.Equal("0", lStatistics.Timeout)
    End Sub

    <Fact>
    Public Sub TestMessageResultIsSuccess()
        Dim lClient As AlnedexClient = NewAccount()
        Dim lJobID As String = NewJob(lClient)

        Dim lResult As TestMessageResult = lClient.RetrieveTestMessageResult(lJobID)

        Assert.False(lClient.HasError())
        Assert.Equal("0", lResult.ResultCode)
        Assert.Equal("Successfully sent", lResult.ResultExplanation)
    End Sub

    <Fact>
    Public Sub PauseResumeCancelRetryOnlyTheAccountsJob()
        Dim lClient As AlnedexClient = NewAccount()
        Dim lJobID As String = NewJob(lClient)

        ' Pausing shows up as the status that RetrieveJobInformation reads back.
        Assert.True(lClient.PauseMailing(lJobID))
        Assert.Equal("Paused", lClient.RetrieveJobInformation(lJobID).Status)
        Assert.True(lClient.ResumeMailing(lJobID))
        Assert.True(lClient.CancelMailing(lJobID))
        Assert.True(lClient.RetryMailing(lJobID))

        ' Job IDs are counted up from 1000 before use, so the first is 1001 and "0" is never a
        ' job. All four calls return False.
        Assert.False(lClient.PauseMailing("0"))
        Assert.False(lClient.ResumeMailing("0"))
        Assert.False(lClient.CancelMailing("0"))
        Assert.False(lClient.RetryMailing("0"))
        ' A second account cannot touch this job, because the server checks that the job's owner
        ' is the caller.
        Assert.False(NewAccount().PauseMailing(lJobID))
    End Sub

End Class
