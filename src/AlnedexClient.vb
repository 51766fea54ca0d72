Imports System.IO
Imports System.Net.Sockets
Imports System.Threading
Imports System.Text
Imports System.Diagnostics
Imports System.Net.NetworkInformation

'----------------------------------------------------------------
Public Class AlnedexClient

    ''' <summary>
    ''' Raised from SendCommand only when the read loop ends without a time-out, read error or
    ''' exception, and carries the parsed ResponseString. Handlers run synchronously on the caller's
    ''' thread, before GetLastServerResponse reflects the new reply.
    ''' </summary>
    Public Event GotResult(ByVal aResult As String)

    ''' <summary>
    ''' A host name or address, handed to Socket.Connect together with mServerPort on an IPv4 TCP
    ''' socket.
    ''' </summary>
    Private mServerIP As String = ""
    Private mServerPort As Integer = 0
    ''' <summary>
    ''' SendCommand clears this at the start of each call, and both SendCommand and the public
    ''' commands set it. mErrorDetails is only ever overwritten, never cleared, so it can still hold
    ''' text from an earlier failure while HasError is False.
    ''' </summary>
    Private mHasError As Boolean = False
    Private mErrorDetails As String = ""
    ''' <summary>
    ''' Stays at its default, INITIALZED, until the first SendCommand. After that it tells how the
    ''' last exchange ended at the transport level, not whether the server accepted the command.
    ''' </summary>
    Private mConnectionStatus As ConnectionStatus
    Private mUserName As String = ""
    Private mPassword As String = ""
    Private mApplicationName As String = "AlnedexConnect.NET"
    ''' <summary>
    ''' Both fields are written at the end of SendCommand. The early returns for a connect failure,
    ''' a read error or a time-out skip that step, so the previous reply's values stay in place.
    ''' </summary>
    Private mLastResponseString As String = ""
    Private mLastResponseComment As String = ""
    ''' <summary>
    ''' Idle budget in milliseconds for the read loop. Each pass that brings no new data adds 300
    ''' and sleeps 300 ms, so 30000 allows about 100 empty passes after the last data arrived.
    ''' </summary>
    Private mTimeout As Integer = 30000

    Shared Sub New()
        ' Chr(176) and Asc use code page 1252, which the framework serves only once registered.
        Encoding.RegisterProvider(CodePagesEncodingProvider.Instance)
    End Sub

    Public Enum ConnectionStatus
        INITIALZED
        SUCCESSFUL
        OTHER_ERROR
        SOCKET_READ_ERROR
        TIME_OUT
    End Enum

    Public Property ServerIP() As String
        Get
            Return mServerIP
        End Get
        Set(ByVal value As String)
            mServerIP = value
        End Set
    End Property
    Public Property ServerPort() As Integer
        Get
            Return mServerPort
        End Get
        Set(ByVal value As Integer)
            mServerPort = value
        End Set
    End Property
    Public Property Timeout() As Integer
        Get
            Return mTimeout
        End Get
        Set(ByVal value As Integer)
            mTimeout = value
        End Set
    End Property

    Public Function GetLastServerResponse() As String
        Return mLastResponseString
    End Function
    Public Function GetLastServerComment() As String
        Return mLastResponseComment
    End Function

    Public Function HasError() As Boolean
        Return mHasError
    End Function
    Public Function GetErrorDetails() As String
        Return mErrorDetails
    End Function
    Public Function GetConnectionStatus() As ConnectionStatus
        Return mConnectionStatus
    End Function


    Public Property UserName() As String
        Get
            Return mUserName
        End Get
        Set(ByVal value As String)
            mUserName = value
        End Set
    End Property
    Public Property Password() As String
        Get
            Return mPassword
        End Get
        Set(ByVal value As String)
            mPassword = value
        End Set
    End Property
    Public Property ApplicationName() As String
        Get
            Return mApplicationName
        End Get
        Set(ByVal value As String)
            ' Longer names are cut to the first 45 characters; a 50-character name, for example,
            ' loses its last 5. A Nothing value throws at value.Length.
            If value.Length > 45 Then
                mApplicationName = value.Substring(0, 45)
            Else
                mApplicationName = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Sends RetrieveInfo with the stored credentials and maps the reply into an AccountStatus.
    ''' Only an exact "Here are the Account Stats" reply fills the result. Every other reply sets
    ''' mHasError and returns lInvalidEnvelope, which is never assigned, so callers must read
    ''' HasError rather than the returned value.
    ''' </summary>
    Public Function RetrieveAccountStat() As AccountStatus
        'Returns AccountStatus which is a structure defined in ServerCommands.vb

        'Alnedex.RetrieveAccountStatus Client commands:
        ' <Command type="RetrieveInfo">
        '      <UserName></UserName>
        '      <Password></Password>
        ' </Command>

        'Alnedex.RetrieveAccountStatus Server response to "RetrieveInfoSuccessful":
        ' <Response command="RetrieveInfo" type="Here are the Accounts Stats">
        '      <info code="000" From="2004-04-23" To="2005-04-22" MaxMail="4095" MaxSize="1000" EmailsLeft="10"></info>
        ' </Response>
        ' -

        'Alnedex.RetrieveAccountStatus Server response to "Error":
        ' <Response command="RetrieveInfo" type="Failed">
        '      <info code="900"> An error occurred while retrieving information </info>
        ' </Response>
        Dim lCommand As New RDXMLCommand
        With lCommand
            .EUVersion = ApplicationName
            .Command = "RetrieveInfo"
            .UserName = UserName
            .Password = Password
        End With

        Dim lResponse As RDXMLResponse
        lResponse = SendCommand(lCommand)

        Dim lEnvelope As AccountStatus
        lEnvelope = New AccountStatus
        Dim lInvalidEnvelope As AccountStatus
        If lResponse.ResponseString = "Here are the Account Stats" Then
            lEnvelope.TotalEmailCredits = lResponse.MaxMails
            lEnvelope.EmailCreditsUsed = lResponse.EmailsSent
            lEnvelope.EmailCreditsLeft = lResponse.RemainingMails
            lEnvelope.MaximumEmailSize = lResponse.MaxSize
            Return lEnvelope
        ElseIf lResponse.ResponseString = "Failed" Then
            ' This is needed because SendCommand clears mHasError after any completed exchange,
            ' including one whose parsed reply is "Failed". mErrorDetails keeps whatever
            ' SendCommand or an earlier call left in it.
            mHasError = True
            Return lInvalidEnvelope
        Else
            mHasError = True
            mErrorDetails = lResponse.MessageToUser
            Return lInvalidEnvelope
        End If
    End Function

    ''' <summary>
    ''' Carries one command over a fresh TCP connection and returns the parsed reply. It connects,
    ''' sends the command text through SubmitData, then polls the socket until the accumulated text
    ''' contains "&lt;FinishedXML&gt;" and parses that text into the returned RDXMLResponse. Every
    ''' failure path returns a response whose ResponseString is "Failed" and records the status,
    ''' flag and details in the fields. Exceptions raised during the exchange are caught here and do
    ''' not reach the caller.
    ''' </summary>
    Private Function SendCommand(ByVal aCommand As RDXMLCommand) As RDXMLResponse
        Dim lResponse As New RDXMLResponse
        ' Preset so that any path that never parses a server reply hands "Failed" to the caller.
        lResponse.ResponseString = "Failed"
        Dim lBytesAvailable As Integer


        ' Reset on each call, so the status and the flag describe only this exchange.
        mConnectionStatus = ConnectionStatus.INITIALZED
        mHasError = False
        Dim lSocket As Socket = Nothing
        'Catchall Try in case of Server Connection Loss
        Try
            Dim lMessageFromServer As String
            Dim lResponseBuffer As String
            LogCall("RDSClient.ConnectToServer")
            Dim lErrorCode As Integer = 0

            ' A new socket is opened for every command and closed before the method returns.
            lSocket = New Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
            Try
                ' On a SocketException the method returns at once with the preset "Failed"
                ' response and skips the last-response update at the end.
                lSocket.Connect(mServerIP, mServerPort)
            Catch ConnectProblem As SocketException
                lErrorCode = ConnectProblem.ErrorCode
                mHasError = True
                mErrorDetails = "AlnedexClient.ConnectToServer: Could not connect to " & Me.ServerIP & ":" & Me.ServerPort
                mConnectionStatus = ConnectionStatus.OTHER_ERROR
                lSocket.Close()
                Return lResponse
            End Try

            lMessageFromServer = ""
            lResponseBuffer = ""
            Dim lTimeOutLimit As Integer = Me.Timeout
            Dim lStartTicks As Integer = 0
            If lErrorCode = 0 And lSocket.Connected Then
                ' VB array bounds are inclusive, so this buffer holds 16001 bytes, and each
                ' Receive takes at most that many.
                Dim lBuffer(16000) As Byte
                ' One decoder for the whole reply keeps a character split between two reads whole.
                Dim lDecoder As Decoder = Encoding.UTF8.GetDecoder()
                LogCall("Alnedex.SendCommand: Begin of transmission to " & Me.ServerIP)
                Dim lSuccess As Boolean
                ' A send failure is raised as an IOException, which the outer Catch turns into
                ' OTHER_ERROR with "Failed" returned.
                lSuccess = SubmitData(aCommand.ToCrudeString, lSocket)
                If Not lSuccess Then Throw New IOException("Could not send the command to " & Me.ServerIP & ":" & Me.ServerPort)
                ' Gives the server half a second before the first poll, so the first pass is less
                ' likely to find nothing and count toward the time-out.
                Thread.Sleep(500)
                lMessageFromServer = ""
                ' Each pass drains every byte already buffered, then either counts an idle pass or
                ' checks the accumulated text for the end marker.
                Do While lSocket.Connected
                    lResponseBuffer = ""
                    ' Available reports the bytes already buffered without blocking; zero skips
                    ' straight to the idle check.
                    lBytesAvailable = lSocket.Available

                    Do While lBytesAvailable > 0
                        lStartTicks = 0
                        lBytesAvailable = lSocket.Available
                        Dim lBytesRead As Integer
                        Try
                            ' Because bytes are already waiting, Receive returns without blocking
                            ' and delivers up to 16001 bytes.
                            lBytesRead = lSocket.Receive(lBuffer)
                        Catch ex As Exception
                            mHasError = True
                            mErrorDetails = "Alnedex.SendCommand.SocketReadError: " & ex.ToString
                            mConnectionStatus = ConnectionStatus.SOCKET_READ_ERROR
                            lBytesRead = 0
                            lSocket.Close()
                            lResponse = New RDXMLResponse
                            lResponse.ResponseString = "Failed"
                            Return lResponse
                        End Try
                        ' Sized to exactly the characters the decoder can complete from these
                        ' bytes. If the chunk ends inside a multi-byte character, those bytes stay
                        ' in the decoder, and a count of zero gives an upper bound of -1, which is
                        ' an empty array.
                        Dim lChars(lDecoder.GetCharCount(lBuffer, 0, lBytesRead) - 1) As Char
                        lDecoder.GetChars(lBuffer, 0, lBytesRead, lChars, 0)
                        ' Holds only the latest chunk's text. Below, it serves only to tell
                        ' whether this pass produced any characters.
                        lResponseBuffer = New String(lChars)
                        lMessageFromServer = lMessageFromServer & lResponseBuffer
                        ' The pause lets the rest of a burst arrive, so it is read in the same
                        ' pass instead of causing an idle count.
                        Thread.Sleep(100)
                        lBytesAvailable = lSocket.Available
                    Loop
                    ' The time-out counts from the last data received, so a reply that stops short of
                    ' its end ends the wait.
                    If lResponseBuffer = "" Then
                        ' Example: with Timeout at 30000, the hundredth empty pass in a row
                        ' reaches 30000 and ends the call with TIME_OUT. Empty passes also sleep
                        ' 300 ms below, so the real wait is roughly 30 seconds plus the polling
                        ' overhead.
                        lStartTicks = lStartTicks + 300
                        If lStartTicks >= lTimeOutLimit Then
                            mHasError = True
                            mErrorDetails = "Timeout connecting to " & Me.ServerIP & ":" & Me.ServerPort
                            mConnectionStatus = ConnectionStatus.TIME_OUT
                            lSocket.Close()
                            lResponse = New RDXMLResponse
                            lResponse.ResponseString = "Failed"
                            Return lResponse
                        End If
                        Thread.Sleep(300)
                    Else
                        lStartTicks = 0
                        ' The marker is searched in the whole accumulated text, so it is found
                        ' even when split across two reads. InStr is 1-based and returns 0 when
                        ' the marker is absent.
                        If InStr(lMessageFromServer, "<FinishedXML>") > 0 Then
                            lResponse = New RDXMLResponse
                            ' The parser receives everything read so far, marker included.
                            lResponse.CreateFromCrudeString(lMessageFromServer)
                            Exit Do
                        End If
                    End If
                Loop
                lSocket.Close()
                lSocket = Nothing

                'We are done with communication
                mHasError = False
                ' SUCCESSFUL means only that the read loop ended normally. The server's verdict is
                ' in lResponse.ResponseString, which is still the preset "Failed" if the loop
                ' ended without seeing the marker.
                mConnectionStatus = ConnectionStatus.SUCCESSFUL
                ' An exception thrown by a handler lands in the outer Catch, which changes the
                ' status to OTHER_ERROR even though the reply was read.
                RaiseEvent GotResult(lResponse.ResponseString)
            End If

        Catch objException As Exception
            mHasError = True
            mErrorDetails = "RDSClient.ConnectToServer.Error: " & objException.ToString
            mConnectionStatus = ConnectionStatus.OTHER_ERROR
            ' lSocket is already Nothing when the failure happens after the close above, for
            ' example inside an event handler.
            If lSocket IsNot Nothing Then lSocket.Close()
        End Try

        ' Reached on success, on a send failure and on other caught exceptions; the early returns
        ' above skip it.
        Me.mLastResponseString = lResponse.ResponseString
        Me.mLastResponseComment = lResponse.MessageToUser
        Return lResponse
    End Function
    ''' <summary>
    ''' Sends aString in slices of 16001 characters, the length of lBuffer, which is used only for
    ''' that length. Each slice is encoded separately and passed to Socket.Send; for example, 40000
    ''' characters go out as slices of 16001, 16001 and 7998. Any exception is logged and reported
    ''' as False, which SendCommand turns into an IOException.
    ''' </summary>
    Private Function SubmitData(ByVal aString As String, ByVal aSocket As Socket) As Boolean
        Try
            Dim lBuffer(16000) As Byte
            Dim lBufferSize As Integer = lBuffer.Length
            Dim lTotalSize As Integer = aString.Length
            Dim lCurrentPosition As Integer = 0
            While lCurrentPosition < lTotalSize
                Dim lCurrentSize As Integer
                If lTotalSize - lCurrentPosition > lBufferSize Then
                    lCurrentSize = lBufferSize
                Else
                    lCurrentSize = lTotalSize - lCurrentPosition
                End If
                Dim lMessageToSend As String = aString.Substring(lCurrentPosition, lCurrentSize)
                ' The locale's ANSI code page, as Chr(176) uses; a double-byte character takes two bytes.
                Dim lSendBuffer() As Byte = Encoding.GetEncoding(Globalization.CultureInfo.CurrentCulture.TextInfo.ANSICodePage).GetBytes(lMessageToSend)
                aSocket.Send(lSendBuffer)
                lCurrentPosition = lCurrentPosition + lCurrentSize
            End While
            Return True
        Catch ex As Exception
            LogCall("SubmitData(" & aString & ") Error: " & ex.ToString)
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Parses a local date-time text and returns it converted to UTC in the form "HH:mm
    ''' yyyy/dd/MM", with the day before the month and the current culture's date separator in place
    ''' of "/". Empty input, and any parse or conversion failure, give "".
    ''' </summary>
    Private Function ConvertTimeDateToUTC(ByVal aDateTime As String) As String
        Try
            If aDateTime = "" Then
                Return ""
            End If
            Dim lResult As String = ""

            Dim lCulture As New System.Globalization.CultureInfo("en-US", True)
            lCulture.DateTimeFormat.ShortDatePattern = "yyyy/MM/dd HH:mm"

            ' NoCurrentDateDefault makes a time-only input fall on the minimum date instead of
            ' today's date.
            Dim lDateTime As DateTime = DateTime.Parse(aDateTime, lCulture, Globalization.DateTimeStyles.NoCurrentDateDefault)
            Dim lTimeZone As TimeZone = System.TimeZone.CurrentTimeZone
            ' The parsed value is treated as local time under the machine's current time zone
            ' rules.
            Dim lUniversalTime As DateTime = lTimeZone.ToUniversalTime(lDateTime)
            Dim lOffset As TimeSpan = lTimeZone.GetUtcOffset(lUniversalTime)
            ' Debug.Print is compiled only into debug builds. It lists the local time, UTC time,
            ' offset and daylight-saving flag in fixed-width columns.
            Debug.Print("{0,-20:yyyy-MM-dd HH:mm}{1,-20:yyyy-MM-dd HH:mm}{2,-12}{3}", lDateTime, lUniversalTime, lOffset, lTimeZone.IsDaylightSavingTime(lUniversalTime))

            lResult = Format(lUniversalTime, "HH:mm yyyy/dd/MM")
            Return lResult
        Catch ex As Exception
            LogCall("RDSClient.ConvertTimeDateToUTC(" & aDateTime & ") CatchAll Exception: " & ex.ToString)
            Return ""
        End Try
    End Function
    ''' <summary>
    ''' Sends RDRetryMailing for the job with the stored credentials. It returns True for any
    ''' ResponseString other than exactly "Failed". A "Failed" reply returns False without setting
    ''' mHasError, which SendCommand may have left False.
    ''' </summary>
    Public Function RetryMailing(ByVal aJobID As String) As Boolean
        Try
            Dim lCommand As New RDXMLCommand
            With lCommand
                .Command = "RDRetryMailing"
                .UserName = UserName
                .Password = Password
                .EUVersion = ApplicationName
                .JobID = aJobID
            End With

            Dim lResponse As RDXMLResponse = SendCommand(lCommand)
            If lResponse.ResponseString = "Failed" Then
                Return False
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' The same exchange as RetryMailing, sent as RDCancelMailing; only an exact "Failed" reply
    ''' returns False.
    ''' </summary>
    Public Function CancelMailing(ByVal aJobID As String) As Boolean
        Try
            'Command
            ' <Command type="RDCancelMailing">
            'Response
            ''<Response command="RDCancelMailing" type="cancelled" />
            'failed
            '<Response command="RDCancelMailing" type="failed" />            

            Dim lCommand As New RDXMLCommand
            With lCommand
                .Command = "RDCancelMailing"
                .UserName = UserName
                .Password = Password
                .EUVersion = ApplicationName
                .JobID = aJobID
            End With

            Dim lResponse As RDXMLResponse = SendCommand(lCommand)
            If lResponse.ResponseString = "Failed" Then
                Return False
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' The same exchange as RetryMailing, sent as RDPauseMailing; only an exact "Failed" reply
    ''' returns False.
    ''' </summary>
    Public Function PauseMailing(ByVal aJobID As String) As Boolean
        Try
            'Command
            ' <Command type="RDPauseMailing">
            'Response
            ''<Response command="RDPauseMailing" type="Mailing Paused" />
            'failed
            '<Response command="RDPauseMailing" type="failed" />            

            Dim lCommand As New RDXMLCommand
            With lCommand
                .Command = "RDPauseMailing"
                .UserName = UserName
                .Password = Password
                .EUVersion = ApplicationName
                .JobID = aJobID
            End With

            Dim lResponse As RDXMLResponse = SendCommand(lCommand)
            If lResponse.ResponseString = "Failed" Then
                Return False
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' The same exchange as RetryMailing, sent as RDResumeMailing; only an exact "Failed" reply
    ''' returns False.
    ''' </summary>
    Public Function ResumeMailing(ByVal aJobID As String) As Boolean
        Try
            'Command
            ' <Command type="RDResumeMailing">
            'Response
            ''<Response command="RDResumeMailing" type="Mailing Resumed" />
            'failed
            '<Response command="RDResumeMailing" type="failed" />            

            Dim lCommand As New RDXMLCommand
            With lCommand
                .Command = "RDResumeMailing"
                .UserName = UserName
                .Password = Password
                .EUVersion = ApplicationName
                .JobID = aJobID
            End With

            Dim lResponse As RDXMLResponse = SendCommand(lCommand)
            If lResponse.ResponseString = "Failed" Then
                Return False
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function


    ''' <summary>
    ''' Turns a DataTable into the semicolon-separated recipient text and header that the string
    ''' overload sends. The header starts with "Email;" and then lists every other column name
    ''' followed by ";", in column order. Each kept row writes its email first, then the other
    ''' columns' values in the same order, and ends with CRLF. Example: columns Name, Email, City
    ''' give the header "Email;Name;City;" and lines of the form
    ''' "&lt;email&gt;;&lt;name&gt;;&lt;city&gt;;".
    ''' </summary>
    Public Function SendMailing(ByVal aMessageDefinition As MessageDefinition, ByVal aContactList As DataTable) As String
        Dim lNames As String = "Email;"
        Dim lValues As String = ""
        Dim lRecipients As Integer = 0
        Dim lEmail As String
        Dim lHasEmail As Boolean = False

        Dim loBuilder As StringBuilder
        loBuilder = New StringBuilder

        For Each lColumn As DataColumn In aContactList.Columns
            ' ToLower lets any casing of the column name match. Rows are then read through
            ' lRow("email"), which the DataTable resolves without regard to case when the name is
            ' unique.
            If lColumn.ColumnName.ToLower = "email" Then
                lHasEmail = True
            Else
                lNames = lNames & lColumn.ColumnName & ";"
            End If
        Next

        If Not lHasEmail Then
            mErrorDetails = "no email field supplied"
            mHasError = True
            Return "failed"
        End If


        Dim lUpdate As Integer = 0
        For Each lRow As DataRow In aContactList.Rows
            ' The check runs on the value with ";" appended. A row passes when its text contains
            ' both "@" and "." anywhere; rows that fail are left out and not counted. DBNull
            ' converts to "" through ToString, so rows with an empty email are skipped.
            lEmail = lRow("email").ToString() & ";"
            If lEmail.Contains("@") And lEmail.Contains(".") Then
                loBuilder.Append(lEmail)
                lRecipients = lRecipients + 1

                For Each lColumn As DataColumn In aContactList.Columns
                    If Not lColumn.ColumnName.ToLower = "email" Then
                        ' Values are written unchanged, so they must contain no ";" or line break
                        ' for each line to stay aligned with the header.
                        loBuilder.Append(lRow(lColumn.ColumnName).ToString & ";")
                    End If
                Next
                loBuilder.Append(vbCrLf)
            End If
            ' Counts every row read, kept or not. Every 50 rows it prints the number kept so far,
            ' in debug builds only.
            lUpdate = lUpdate + 1
            If lUpdate = 50 Then
                Debug.Print("Processing record " & lRecipients)
                lUpdate = 0
            End If
        Next
        ' Also reached for an empty table, or one whose rows all fail the email check.
        If lRecipients = 0 Then
            mErrorDetails = "no contacts supplied"
            mHasError = True
            Return "failed"
        End If
        lValues = loBuilder.ToString

        ' lRecipients equals the number of lines written, and the string overload sends it as
        ' RecipientCount.
        Return SendMailing(aMessageDefinition, lValues, lNames, lRecipients)
    End Function
    ''' <summary>
    ''' Sends the prepared list together with the message's MIME text. It returns the server's job
    ''' ID on "Email delivery successful", "failed" on either failure reply or an exception, and ""
    ''' for any other reply. mErrorDetails is written only for "Email delivery failed" and for
    ''' exceptions.
    ''' </summary>
    Public Function SendMailing(ByVal aMessageDefinition As MessageDefinition, ByVal aContactList As String, ByVal aListOfFields As String, ByVal aRecipientCount As Integer) As String
        'Send Command
        '<Command type="Send" Fields="Email;Name">
        '<Message>Base64Encodedmime</Message>
        '  <RecipientList><![CDATA[Email;Name;
        'email1@x.com;50;
        'email2@y.com;50;]]></RecipientList> <RecipientCount>3</RecipientCount></Command>

        ''Responses:
        '<Response command="Send" type="Email delivery successful">
        '      <info code="000"> 
        '       <Jobid> A Jobid to be used when referring to the particular mailing</Jobid>
        '      </info> 
        '</Response>
        'OR
        '<Response command=”Send” type=”Email delivery failed”>
        '  <info code=”823”> [Explanation] </info> </Response>
        'LocalError
        '<Response command="Send" type="Failed>
        '<info code="900"> [Explanation] </info> </Response>

        Try
            Dim lCommand As New RDXMLCommand
            With lCommand
                .Command = "Send"
                .UserName = UserName
                .Password = Password
                .EUVersion = ApplicationName
                .JobID = ""
                .Fields = aListOfFields
                .Message = aMessageDefinition.GetMimeCode()
                .RecipientList = aContactList
                .RecipientCount = aRecipientCount
                .UserEmailAddress = aMessageDefinition.FromAddress
            End With

            Dim lResponse As RDXMLResponse = SendCommand(lCommand)
            If lResponse.ResponseString = "Failed" Then
                mHasError = True
                Return "failed"
            End If
            If lResponse.ResponseString = "Email delivery failed" Then
                mHasError = True
                mErrorDetails = lResponse.MessageToUser
                Return "failed"
            End If
            If lResponse.ResponseString = "Email delivery successful" Then
                Return lResponse.JobID
            End If

            Return ""
        Catch ex As Exception
            mHasError = True
            mErrorDetails = ex.ToString
            Return "failed"
        End Try

    End Function
    ''' <summary>
    ''' Requests a trial account with the given name, email and password, plus the address from
    ''' GetMACAdr; this command sets no UserName or EUVersion. It returns "failed" on the two
    ''' failure replies or an exception, and otherwise lResponse.UserName, whatever the reply type.
    ''' </summary>
    Public Function CreateTrial(ByVal aName As String, ByVal anEmailAddress As String, ByVal aPassword As String) As String
        ' If the command is successful you will recieve this response:
        '    <Response command="CreateTrial" type="Trial Account Created">
        '  <info code="000"> [User Name] </info>

        ' Possible failure response:
        '<Response command="CreateTrial" type="Failed"> 
        '<info code="915"> [Explanation] </info> 
        '</Response>

        ' Possible failure response:
        '<Response command="CreateTrial" type="Trial Account Creation Failed"> 
        '<info code="896"> [Explanation] </info> 
        '</Response>

        Try
            Dim lCommand As New RDXMLCommand
            With lCommand
                .Command = "CreateTrial"
                .Name = aName
                .UserEmailAddress = anEmailAddress
                .Password = aPassword
                .MacAddress = GetMACAdr()
            End With

            Dim lResponse As RDXMLResponse = SendCommand(lCommand)
            If lResponse.ResponseString = "Trial Account Creation Failed" Then
                mHasError = True
                mErrorDetails = lResponse.MessageToUser
                Return "failed"
            End If
            If lResponse.ResponseString = "Failed" Then
                mHasError = True
                Return "failed"
            End If
            Return lResponse.UserName
        Catch ex As Exception
            mHasError = True
            mErrorDetails = ex.ToString
            Return "failed"
        End Try
    End Function
    ''' <summary>
    ''' Sends RDJobSummary and splits the reply's MessageToUser on "|". Any reply other than
    ''' "Failed" is split, whatever its type. The parts are not trimmed, so spaces around each "|"
    ''' stay in the values.
    ''' </summary>
    Public Function RetrieveJobInformation(ByVal aJobID As String) As JobInformation
        'Returns JobInformation which is a structure defined in ServerCommands.vb

        'RDClient retrieve job information client command
        'Command
        ' <Command type="RDJobSummary">
        '      <UserName></UserName>
        '      <Password></Password>
        '      <JobID></JobID>
        ' </Command>

        'SERVER RESPONSES

        'Possible success server response
        '<Response command="RDJobSummary" type="Job Summary Reply">
        '      <info code="044"> 
        '          500 | Completed | AlnedexAgent | 2007-05-01 11:45 | [IP address] | MyJob</info>
        '      </info> 
        '</Response>

        'Possible Other failure server response
        '<Response command="RDJobSummary" type="Failed">
        '      <info code="915"> [Explanation] </info>
        '</Response>

        ' Other failure server response
        Dim lEnvelope As JobInformation
        lEnvelope = New JobInformation
        ' Returned unassigned on every failure path, so HasError, not the returned value, signals
        ' failure.
        Dim lInvalidEnvelope As JobInformation
        Try


            Dim lCommand As New RDXMLCommand
            With lCommand
                .Command = "RDJobSummary"
                .UserName = UserName
                .Password = Password
                .EUVersion = ApplicationName
                .JobID = aJobID
            End With

            Dim lResponse As RDXMLResponse = SendCommand(lCommand)
            ' Here mErrorDetails is replaced with MessageToUser even when "Failed" came from a
            ' transport failure, so the detail SendCommand wrote is lost.
            If lResponse.ResponseString = "Failed" Then
                mHasError = True
                mErrorDetails = lResponse.MessageToUser
                Return lInvalidEnvelope
            End If

            Dim lArray() As String = lResponse.MessageToUser.Split("|"c)
            ' Seven parts means six separators; the seventh part is never read. Example:
            ' "A|B|C|D|E|F|G" fills the six fields with A through F, and JobID comes from aJobID.
            If lArray.Count = 7 Then
                lEnvelope.RecipientCount = lArray(0)
                lEnvelope.Status = lArray(1)
                lEnvelope.From = lArray(2)
                lEnvelope.SubmitDate = lArray(3)
                lEnvelope.FromIP = lArray(4)
                lEnvelope.MailingName = lArray(5)
                lEnvelope.JobID = aJobID
                Return lEnvelope
            End If
            mHasError = True
            mErrorDetails = "RetrieveJobInformation parse error"
            Return lInvalidEnvelope

        Catch ex As Exception
            mHasError = True
            mErrorDetails = "Exception in RetrieveJobInformation(" & aJobID & "):" & ex.ToString
            Return lInvalidEnvelope
        End Try
    End Function
    ''' <summary>
    ''' Follows RetrieveJobInformation's pattern with RDJobStatistics, except that the split must
    ''' give exactly nine parts and the first eight fill the counters in order.
    ''' </summary>
    Public Function RetrieveJobStatistics(ByVal aJobID As String) As JobStatistics
        'Returns JobStatistics which is a structure defined in ServerCommands.vb

        'RDClient retrieve job information client command
        '<Command type="RDJobStatistics">
        '      <UserName></UserName>
        '      <Password></Password>
        '      <JobID></JobID>
        ' </Command>

        'SERVER RESPONSES

        'Possible success server response
        '<Response command="RDJobStatistics" type="Job Statistics Reply">
        '      <info code="044"> 500 | 400 | 15 | 15 | 0 | 0 | 40 | 30 </info> 
        '</Response>

        'Possible Other failure server response
        '<Response command="RDJobStatistics" type="Failed">
        '      <info code="917">[ Explanation ] </info>
        'This could be returned if the JobID is not associated by the account or if the
        'JobID is invalid.
        '</Response>


        'Alnedex.RDRetrieveJobInformation Client commands:

        ' Other failure server response
        Dim lEnvelope As JobStatistics
        lEnvelope = New JobStatistics
        Dim lInvalidEnvelope As JobStatistics
        Try


            Dim lCommand As New RDXMLCommand
            With lCommand
                .Command = "RDJobStatistics"
                .UserName = UserName
                .Password = Password
                .EUVersion = ApplicationName
                .JobID = aJobID

            End With

            Dim lResponse As RDXMLResponse = SendCommand(lCommand)
            If lResponse.ResponseString = "Failed" Then
                mHasError = True
                mErrorDetails = lResponse.MessageToUser
                Return lInvalidEnvelope
            End If

            Dim lArray() As String = lResponse.MessageToUser.Split("|"c)
            ' Example: "1|2|3|4|5|6|7|8|9" sets TotalRecipients from 1 through Timeout from 8; the
            ' ninth part is ignored.
            If lArray.Count = 9 Then
                lEnvelope.TotalRecipients = lArray(0)
                lEnvelope.Success = lArray(1)
                lEnvelope.UserUnknown = lArray(2)
                lEnvelope.HostUnknown = lArray(3)
                lEnvelope.RelayDenied = lArray(4)
                lEnvelope.OtherError = lArray(5)
                lEnvelope.DoNotEmail = lArray(6)
                lEnvelope.Timeout = lArray(7)

                lEnvelope.JobID = aJobID
                Return lEnvelope
            End If
            mHasError = True
            mErrorDetails = "RetrieveJobStatistics parse error"
            Return lInvalidEnvelope

        Catch ex As Exception
            mHasError = True
            mErrorDetails = "Exception in RetrieveJobStatistics(" & aJobID & "):" & ex.ToString
            Return lInvalidEnvelope
        End Try
    End Function
    ''' <summary>
    ''' Only a "TestMessageStatusResult" reply succeeds; ResultCode is taken from the response's
    ''' MaxMails field and the explanation from MessageToUser. Every other reply, including the
    ''' preset "Failed" from a transport failure, sets mHasError and copies MessageToUser into
    ''' mErrorDetails, replacing any detail SendCommand wrote.
    ''' </summary>
    Public Function RetrieveTestMessageResult(ByVal aJobID As String) As TestMessageResult

        'Command
        ' <Command type="TestMessageStatus">
        '    <UserName></UserName>
        '    <Password></Password>
        '    <JobID></JobID>
        '</Command>

        'Response

        ' Success
        '<Response command="TestMessageStatus" type="TestMessageStatusResult"> 
        '<info code="000"> TestMessageResult</info>
        '</Response>


        ' Fail code
        '<Response command="TestMessageStatus" type="Failed">
        '<info code="990"> An error occurred while retrieving the statuses</info>
        '</Response>                 

        Dim lEnvelope As TestMessageResult
        lEnvelope = New TestMessageResult
        Dim lInvalidEnvelope As TestMessageResult
        Try


            Dim lCommand As New RDXMLCommand
            With lCommand
                .Command = "TestMessageStatus"
                .UserName = UserName
                .Password = Password
                .EUVersion = ApplicationName
                .JobID = aJobID

            End With

            Dim lResponse As RDXMLResponse = SendCommand(lCommand)
            If lResponse.ResponseString = "TestMessageStatusResult" Then
                lEnvelope.ResultCode = lResponse.MaxMails
                lEnvelope.ResultExplanation = lResponse.MessageToUser
                Return lEnvelope
            End If

            mHasError = True
            mErrorDetails = lResponse.MessageToUser
            Return lInvalidEnvelope

        Catch ex As Exception
            mHasError = True
            mErrorDetails = "Exception in RetrieveTestMessageResult(" & aJobID & "):" & ex.ToString
            Return lInvalidEnvelope
        End Try
    End Function
    ''' <summary>
    ''' Returns the physical address of the first interface in the order GetAllNetworkInterfaces
    ''' lists them, as hex digits with no separators. If there are no interfaces, nics(0) throws,
    ''' and CreateTrial's Catch reports that as "failed".
    ''' </summary>
    Private Function GetMACAdr() As String
        Dim nics As NetworkInterface() = NetworkInterface.GetAllNetworkInterfaces()

        Return nics(0).GetPhysicalAddress.ToString()

    End Function


    Private Sub LogCall(ByVal aParameter As String)
    End Sub
End Class
'----------------------------------------------------------------
