' A stand-in for the remote delivery service, so the library's code can run here. It keeps trial
' accounts and mailing jobs in memory while it runs, answers each command from what it was sent,
' and delivers no mail.

''' <summary>
''' Listens on 127.0.0.1 and serves one command per connection, each on its own thread.
''' </summary>
Public Module Server

    Private Const TrialCredits As Integer = 25
    Private Const TrialMaxSize As Integer = 1000

    Private Class Account
        Public Password As String
        Public EmailsSent As Integer

        Public ReadOnly Property CreditsLeft() As Integer
            Get
                Return TrialCredits - EmailsSent
            End Get
        End Property
    End Class

    Private Class Job
        Public Owner As String
        Public RecipientCount As Integer
        Public From As String
        Public SubmitDate As String
        Public FromIP As String
        Public MailingName As String
        Public Status As String
    End Class

    Private ReadOnly mAccounts As New Dictionary(Of String, Account)
    Private ReadOnly mJobs As New Dictionary(Of String, Job)
    Private ReadOnly mLock As New Object
    Private mLastJobID As Integer = 1000

    Public Sub Main(ByVal args() As String)
        Dim lPort As Integer = Start(CInt(args(0)))
        Console.WriteLine("AlnedexServer listening on 127.0.0.1:" & lPort)
        Thread.Sleep(Timeout.Infinite)
    End Sub

    ''' <summary>
    ''' Starts listening on 127.0.0.1:aPort (0 takes a free port) and returns the port.
    ''' </summary>
    Public Function Start(ByVal aPort As Integer) As Integer
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
        Dim lListener As New TcpListener(IPAddress.Loopback, aPort)
        lListener.Start()
        Dim lAccepter As New Thread(Sub()
                                        Do
                                            Dim lClient As TcpClient = lListener.AcceptTcpClient()
                                            Dim lWorker As New Thread(Sub() Serve(lClient))
                                            lWorker.IsBackground = True
                                            lWorker.Start()
                                        Loop
                                    End Sub)
        lAccepter.IsBackground = True
        lAccepter.Start()
        Return CType(lListener.LocalEndpoint, IPEndPoint).Port
    End Function

    Private Sub Serve(ByVal aClient As TcpClient)
        Using aClient
            ' The client sends its text in its locale's ANSI code page, which is 1252 here.
            Dim lEncoding As Encoding = Encoding.GetEncoding(1252)
            Dim lStream As NetworkStream = aClient.GetStream()
            Dim lBuffer(16000) As Byte
            Dim lFrame As New StringBuilder
            Do While Not lFrame.ToString.Contains("<FinishedXMLStream>")
                Dim lRead As Integer = lStream.Read(lBuffer, 0, lBuffer.Length)
                If lRead = 0 Then Return
                lFrame.Append(lEncoding.GetString(lBuffer, 0, lRead))
            Loop

            Dim lCommand As RDXMLCommand = ReadFrame(lFrame.ToString)
            lCommand.SenderIP = CType(aClient.Client.RemoteEndPoint, IPEndPoint).Address.ToString
            Dim lReply() As Byte = Encoding.UTF8.GetBytes(Answer(lCommand).ToCrudeString())
            lStream.Write(lReply, 0, lReply.Length)
            aClient.Client.Shutdown(SocketShutdown.Send)
        End Using
    End Sub

    ''' <summary>
    ''' Reads the fields of RDXMLCommand.ToCrudeString back, in its order.
    ''' </summary>
    Private Function ReadFrame(ByVal aFrame As String) As RDXMLCommand
        Dim lText As String = aFrame.Substring(aFrame.IndexOf("<RDCMD>") + 7)
        lText = lText.Substring(0, lText.IndexOf("<FinishedXMLStream>"))
        Dim lFields() As String = lText.Split(Chr(176))
        For i As Integer = 0 To lFields.Length - 1
            lFields(i) = Replace(Trim(lFields(i)), "_mychr176_", Chr(176))
        Next
        Dim lCommand As New RDXMLCommand
        With lCommand
            .Command = lFields(0)
            .UserName = lFields(1)
            .Password = lFields(2)
            .UserEmailAddress = lFields(3)
            .Fields = lFields(4)
            .Logfile = lFields(5)
            .Message = lFields(6)
            .MacAddress = lFields(7)
            .Name = lFields(8)
            .NewPassword = lFields(9)
            .JobID = lFields(10)
            .RecipientCount = lFields(11)
            .RecipientList = lFields(12)
            .EUVersion = lFields(13)
        End With
        Return lCommand
    End Function

    Private Function Answer(ByVal aCommand As RDXMLCommand) As RDXMLResponse
        SyncLock mLock
            If aCommand.Command = RD_CREATE_TRIAL Then Return CreateTrial(aCommand)

            Dim lAccount As Account = Nothing
            If Not mAccounts.TryGetValue(aCommand.UserName, lAccount) OrElse lAccount.Password <> aCommand.Password Then
                Return Reply(RD_FAILED, RD_LOGIN_FAILED)
            End If

            Select Case aCommand.Command
                Case RD_RETRIEVE_INFO
                    Dim lResponse As New RDXMLResponse
                    lResponse.ResponseString = RD_HERE_ARE_THE_STATS
                    lResponse.MaxMails = CStr(TrialCredits)
                    lResponse.EmailsSent = CStr(lAccount.EmailsSent)
                    lResponse.RemainingMails = CStr(lAccount.CreditsLeft)
                    lResponse.MaxSize = CStr(TrialMaxSize)
                    Return lResponse
                Case RD_SEND_MAILS
                    Return Send(aCommand, lAccount)
            End Select

            Dim lJob As Job = Nothing
            If Not mJobs.TryGetValue(aCommand.JobID, lJob) OrElse lJob.Owner <> aCommand.UserName Then
                Return Reply(RD_FAILED, "Unknown job " & aCommand.JobID)
            End If

            Select Case aCommand.Command
                Case RD_GET_JOB_INFORMATION
                    Return Reply(RD_GET_JOB_INFORMATION_OK, lJob.RecipientCount & "|" & lJob.Status & "|" & lJob.From & "|" &
                                 lJob.SubmitDate & "|" & lJob.FromIP & "|" & lJob.MailingName & "|")
                Case RD_GET_JOB_STATISTICS
                    ' Nothing is delivered, so every recipient counts as a success.
                    Return Reply(RD_GET_JOB_STATISTICS_OK, lJob.RecipientCount & "|" & lJob.RecipientCount & "|0|0|0|0|0|0|")
                Case RD_TEST_MESSAGE_STATUS
                    Dim lResponse As RDXMLResponse = Reply(RD_TEST_MESSAGE_STATUS_RESULT, DP_STATUS_SUCCESS_DESCR)
                    lResponse.MaxMails = CStr(DP_STATUS_SUCCESS)
                    Return lResponse
                Case RD_PAUSE_MAILING
                    lJob.Status = "Paused"
                    Return Reply(RD_PAUSE_MAILING_OK, "")
                Case RD_RESUME_MAILING
                    lJob.Status = "Queued"
                    Return Reply(RD_RESUME_MAILING_OK, "")
                Case RD_CANCEL_MAILING
                    lJob.Status = "Cancelled"
                    Return Reply(RD_CANCEL_MAILING_OK, "")
                Case RD_RETRY_MAILING
                    lJob.Status = "Queued"
                    Return Reply(RD_RETRY_MAILING_OK, "")
            End Select
            Return Reply(RD_FAILED, "Unknown command " & aCommand.Command)
        End SyncLock
    End Function

    Private Function CreateTrial(ByVal aCommand As RDXMLCommand) As RDXMLResponse
        If aCommand.UserEmailAddress = "" Or aCommand.Password = "" Then
            Return Reply(RD_CREATETRIALFAILED, "An e-mail address and a password are needed")
        End If
        If mAccounts.ContainsKey(aCommand.UserEmailAddress) Then
            Return Reply(RD_CREATETRIALFAILED, "An account already exists for " & aCommand.UserEmailAddress)
        End If
        mAccounts.Add(aCommand.UserEmailAddress, New Account With {.Password = aCommand.Password})
        Dim lResponse As RDXMLResponse = Reply(RD_TRIAL_CREATED, "")
        lResponse.UserName = aCommand.UserEmailAddress
        Return lResponse
    End Function

    Private Function Send(ByVal aCommand As RDXMLCommand, ByVal anAccount As Account) As RDXMLResponse
        ' Each non-empty line of the list is one recipient.
        Dim lRecipients As Integer = 0
        For Each lLine As String In aCommand.RecipientList.Split(New String() {vbCrLf, vbLf}, StringSplitOptions.None)
            If Trim(lLine) <> "" Then lRecipients = lRecipients + 1
        Next
        If lRecipients = 0 Then Return Reply(RD_DELIVERY_FAILED, "No recipients")
        If lRecipients > anAccount.CreditsLeft Then
            Return Reply(RD_DELIVERY_FAILED, lRecipients & " recipients exceed the " & anAccount.CreditsLeft & " mail credits left")
        End If

        Dim lMailingName As String = ""
        For Each lLine As String In aCommand.Message.Split(New String() {vbCrLf, vbLf}, StringSplitOptions.None)
            If lLine = "" Then Exit For
            If lLine.StartsWith("Subject: ") Then lMailingName = lLine.Substring(9)
        Next

        mLastJobID = mLastJobID + 1
        mJobs.Add(CStr(mLastJobID), New Job With {.Owner = aCommand.UserName, .RecipientCount = lRecipients,
                  .From = aCommand.UserEmailAddress, .SubmitDate = Now.ToString("yyyy-MM-dd HH:mm"),
                  .FromIP = aCommand.SenderIP, .MailingName = lMailingName, .Status = "Queued"})
        anAccount.EmailsSent = anAccount.EmailsSent + lRecipients

        Dim lResponse As RDXMLResponse = Reply(RD_DELIVERY_OK, "")
        lResponse.JobID = CStr(mLastJobID)
        Return lResponse
    End Function

    Private Function Reply(ByVal aResponseString As String, ByVal aMessageToUser As String) As RDXMLResponse
        Dim lResponse As New RDXMLResponse
        lResponse.ResponseString = aResponseString
        lResponse.MessageToUser = aMessageToUser
        Return lResponse
    End Function

End Module
