' A caller's part: sends a mailing through the delivery service at the host and port given as
' arguments, and prints what the service answers.
Module Program

    Sub Main(ByVal args() As String)
        ' args(0) is the host and args(1) the port. With fewer than two arguments, or a port that
        ' is not a number, the program stops with an exception before any call is made.
        Dim lClient As New AlnedexClient With {.ServerIP = args(0), .ServerPort = CInt(args(1))}
        ' The ticks give each run an address not used before, so the trial request never repeats
        ' an address that already has an account.
        Dim lAddress As String = "example" & Now.Ticks & "@example.org"

        Dim lUserName As String = lClient.CreateTrial("Example", lAddress, "secret")
        Show(lClient, "Trial account", lUserName)
        ' Every later call needs the user name that the trial returns, so nothing can go on
        ' without it. Show has already printed the error.
        If lClient.HasError() Then Return
        lClient.UserName = lUserName
        lClient.Password = "secret"

        ' A failure here is only printed, and the run goes on to the mailing.
        Dim lStatus As AccountStatus = lClient.RetrieveAccountStat()
        Show(lClient, "Account", lStatus.EmailCreditsLeft & " of " & lStatus.TotalEmailCredits & " credits left, maximum size " & lStatus.MaximumEmailSize)

        Dim lMessage As New MessageDefinition With {.FromAddress = lAddress, .SubjectLine = "Spring news",
            .PlainText = "Our spring range is out: http://www.example.org/spring",
            .HTMLText = "<html><body><p>Our spring range is out.</p><a href=""http://www.example.org/spring"">See it</a></body></html>"}
        Dim lContacts As New DataTable
        lContacts.Columns.Add("Email")
        lContacts.Columns.Add("Name")
        lContacts.Rows.Add("ann@example.net", "Ann")
        lContacts.Rows.Add("bob@example.net", "Bob")
        lContacts.Rows.Add("cy@example.net", "Cy")
        Dim lJobID As String = lClient.SendMailing(lMessage, lContacts)
        Show(lClient, "Mailing sent, job", lJobID)
        ' Every later call needs the job ID, so a failed send ends the run.
        If lClient.HasError() Then Return

        Dim lInfo As JobInformation = lClient.RetrieveJobInformation(lJobID)
        Show(lClient, "Job", lInfo.MailingName & ": " & lInfo.RecipientCount & " recipients, " & lInfo.Status & ", from " & lInfo.From &
             " at " & lInfo.FromIP & ", submitted " & lInfo.SubmitDate)
        Dim lStatistics As JobStatistics = lClient.RetrieveJobStatistics(lJobID)
        Show(lClient, "Statistics", lStatistics.Success & " of " & lStatistics.TotalRecipients & " delivered, " & lStatistics.UserUnknown &
             " user unknown, " & lStatistics.HostUnknown & " host unknown, " & lStatistics.OtherError & " other errors")
        Dim lTest As TestMessageResult = lClient.RetrieveTestMessageResult(lJobID)
        Show(lClient, "Test message", lTest.ResultCode & " " & lTest.ResultExplanation)
        ' CStr turns the Boolean results into True or False.
        Show(lClient, "Paused", CStr(lClient.PauseMailing(lJobID)))
        Show(lClient, "Resumed", CStr(lClient.ResumeMailing(lJobID)))
    End Sub

    ''' <summary>
    ''' Reports the error of the client's last call in place of aText, so it must be called straight
    ''' after the call it describes.
    ''' </summary>
    Private Sub Show(ByVal aClient As AlnedexClient, ByVal aLabel As String, ByVal aText As String)
        If aClient.HasError() Then
            Console.WriteLine(aLabel & ": failed, " & aClient.GetErrorDetails())
        Else
            Console.WriteLine(aLabel & ": " & aText)
        End If
    End Sub

End Module
