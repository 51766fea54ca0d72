''' <summary>
''' Defines the command and reply tokens for talking to a mail server, numeric delivery status and
''' mode codes, and the structures that hold account, job and test-message results. The module holds
''' only constants. Most requests have a reply token, often the request text with "Ok" appended.
''' Delivery statuses are Short codes 0 through 10, and most of them have a matching description
''' string. The structures are plain value types with public fields and no behaviour.
''' </summary>
Module ServerCommands
    ''' <summary>
    ''' These reply texts are readable sentences whose case and punctuation vary, for example only
    ''' RD_TRIAL_CREATED ends with a period, so any exact comparison against them must reproduce
    ''' each value exactly.
    ''' </summary>
    Public Const RD_CREATETRIALFAILED As String = "Trial Account Creation Failed"
    Public Const RD_TRIAL_CREATED As String = "Trial Account Created."
    Public Const RD_OK As String = "OK"
    Public Const RD_LOGIN_FAILED As String = "Login failed"
    Public Const RD_LOGIN_OK As String = "Login successful"
    Public Const RD_PWD_CHANGED As String = "Password changed successfully"
    Public Const RD_PWD_CHANGE_FAILED As String = "Password change failed"
    Public Const RD_PWD_RETRIEVAL_FAILED As String = "Password retrieval failed"
    Public Const RD_PWD_RETRIEVED As String = "Password retrieved successfully"
    Public Const RD_REPORT_RETRIEVAL_FAILED As String = "Report retrieval failed"
    Public Const RD_REPORT_RETRIEVED As String = "Report retrieved successfully"
    Public Const RD_DELIVERY_FAILED As String = "Email delivery failed"
    Public Const RD_DELIVERY_OK As String = "Email delivery successful"
    Public Const RD_HERE_ARE_THE_STATS As String = "Here are the Account Stats"
    Public Const RD_FAILED As String = "Failed"
    Public Const RD_JOB_CANCELED As String = "JobCanceled"
    Public Const RD_JOB_PAUSED As String = "JobPaused"
    Public Const RD_NEW_SUBSCRIBERS As String = "HereAreNewSubscribers"
    Public Const RD_NO_NEW_SUBSCRIBERS As String = "NoNewSubscribers"
    Public Const RD_SPAM_TRIGGER_REPORT As String = "SpamTriggerReport"
    Public Const RD_SPAM_TRIGGER_FAILED As String = "SpamTriggerFailed"
    Public Const RD_TEST_MESSAGE_STATUS_RESULT As String = "TestMessageStatusResult"
    Public Const RD_UPGRADE_ACCOUNT_RESULT As String = "UpgradeAccountResult"

    ''' <summary>
    ''' Each mailing-control request has a partner reply formed by appending "Ok", for example
    ''' "RDPauseMailing" and "RDPauseMailingOk". Renaming one value means renaming its partner to
    ''' keep the pair matching.
    ''' </summary>
    Public Const RD_NOTIFY_MAILING_FINISHED As String = "RDNotifyMailingFinished"
    Public Const RD_NOTIFY_MAILING_FINISHED_OK As String = "RDNotifyMailingFinishedOk"
    Public Const RD_RETRY_MAILING As String = "RDRetryMailing"
    Public Const RD_RETRY_MAILING_OK As String = "RDRetryMailingOk"
    Public Const RD_PAUSE_MAILING As String = "RDPauseMailing"
    Public Const RD_PAUSE_MAILING_OK As String = "RDPauseMailingOk"
    Public Const RD_CANCEL_MAILING As String = "RDCancelMailing"
    Public Const RD_CANCEL_MAILING_OK As String = "RDCancelMailingOk"
    Public Const RD_RESUME_MAILING As String = "RDResumeMailing"
    Public Const RD_RESUME_MAILING_OK As String = "RDResumeMailingOk"

    ''' <summary>
    ''' These request values do not follow the constant names. RD_SEND_MAILS is "Send" and
    ''' RD_LOGIN_OK_USE_SV is "UseDiffServer", so search for usages by name, not by text.
    ''' </summary>
    Public Const RD_CREATE_TRIAL As String = "CreateTrial"
    Public Const RD_RETRIEVE_PWD As String = "RetrievePwd"
    Public Const RD_CHANGE_PWD As String = "ChangePwd"
    Public Const RD_RETRIEVE_INFO As String = "RetrieveInfo"
    Public Const RD_RETRIEVE_REPORT As String = "RetrieveReport"
    Public Const RD_SEND_MAILS As String = "Send"
    Public Const RD_CANCEL_JOB As String = "CancelJob"
    Public Const RD_LOGIN_OK_USE_SV As String = "UseDiffServer"
    Public Const RD_UPDATE_ACCOUNTS As String = "UpdateAccounts"
    Public Const RD_RETRIEVE_SUBSCRIBERS As String = "RetrieveSubscribers"
    Public Const RD_CHECK_SPAM_TRIGGERS As String = "CheckSpamTriggers"

    Public Const RD_TEST_MESSAGE_STATUS As String = "TestMessageStatus"
    Public Const RD_UPGRADE_ACCOUNT As String = "UpgradeAccount"

    ''' <summary>
    ''' The reply here is not simply the request plus "Ok". "RetUserAccounts" answers with the
    ''' singular "RetUserAccountOk", and RD_RETRIEVE_JOB_EXECUTE_TABLE has no reply constant in this
    ''' module.
    ''' </summary>
    Public Const RD_RETRIEVE_USER_ACCOUNTS As String = "RetUserAccounts"
    Public Const RD_RETRIEVE_USER_ACCOUNTS_RETRIEVED As String = "RetUserAccountOk"
    Public Const RD_RETRIEVE_DONOTEMAIL_LIST As String = "RetDoNotEmail"
    Public Const RD_RETRIEVE_DONOTEMAIL_LIST_RETRIEVED As String = "RetDoNotEmailOk"
    Public Const RD_RETRIEVE_JOB_EXECUTE_TABLE As String = "JobExecute"

    Public Const RD_RETRIEVE_LOAD As String = "RetrieveLoad"
    Public Const RD_RETRIEVE_LOAD_RESULT As String = "RetrieveLoadResult"

    ''' <summary>
    ''' The reply inserts an extra "R" before "Ok", giving "RTMacsROk", so it cannot be built from
    ''' the request text.
    ''' </summary>
    Public Const RD_RETRIEVE_MACS As String = "RTMacs"
    Public Const RD_RETRIEVE_MACS_RETRIEVED As String = "RTMacsROk"

    Public Const RD_RETRIEVE_IP_SERVERS As String = "RTTPServers"
    Public Const RD_RETRIEVE_IP_SERVERS_RETRIEVED As String = "RTTPServersOk"

    ''' <summary>
    ''' The requests below use the prefix "RTTP" while their replies use "RTT". For example,
    ''' "RTTPOneTimeUpgrades" pairs with "RTTOneTimeUpgradesOk", so each reply value has to be kept
    ''' as written.
    ''' </summary>
    Public Const RD_RETRIEVE_ONE_TIME_UPGRADES As String = "RTTPOneTimeUpgrades"
    Public Const RD_RETRIEVE_ONE_TIME_UPGRADES_RETRIEVED As String = "RTTOneTimeUpgradesOk"

    Public Const RD_RETRIEVE_BILLING As String = "RTTPBilling"                    '  Retrieve Billing Information
    Public Const RD_RETRIEVE_BILLING_RETRIEVED As String = "RTTBillingOk"
    Public Const RD_RETRIEVE_PLANS As String = "RTTPPlans"                            '  Retrieve Plans
    Public Const RD_RETRIEVE_PLANS_RETRIEVED As String = "RTTPlansOk"

    ''' <summary>
    ''' The job summary and statistics pairs follow the plain request-plus-"Ok" pattern.
    ''' </summary>
    Public Const RD_GET_JOB_INFORMATION As String = "RDJobSummary"
    Public Const RD_GET_JOB_INFORMATION_OK As String = "RDJobSummaryOk"
    Public Const RD_GET_JOB_STATISTICS As String = "RDJobStatistics"
    Public Const RD_GET_JOB_STATISTICS_OK As String = "RDJobStatisticsOk"

    ''' <summary>
    ''' Status codes run from 0 through 10 as Short with no gaps. 0 is success and each other value
    ''' names one delivery outcome.
    ''' </summary>
    Public Const DP_STATUS_SUCCESS As Short = 0
    Public Const DP_STATUS_MAILBOXFULL As Short = 1
    Public Const DP_STATUS_HOSTUNKNOWN As Short = 2
    Public Const DP_STATUS_USERUNKNOWN As Short = 3
    Public Const DP_STATUS_RELAYDENIED As Short = 4
    Public Const DP_STATUS_ERRORUNKNOWN As Short = 5
    Public Const DP_STATUS_DO_NOT_EMAIL As Short = 6
    Public Const DP_STATUS_INVALID_ADDRESS As Short = 7
    Public Const DP_STATUS_COMPLAINT As Short = 8
    Public Const DP_STATUS_REMOVAL As Short = 9
    Public Const DP_STATUS_TIMEOUT As Short = 10

    ''' <summary>
    ''' Descriptions exist for every status code except DP_STATUS_COMPLAINT (8) and
    ''' DP_STATUS_REMOVAL (9).
    ''' </summary>
    Public Const DP_STATUS_SUCCESS_DESCR As String = "Successfully sent"
    Public Const DP_STATUS_MAILBOXFULL_DESCR As String = "Mailbox full"
    Public Const DP_STATUS_HOSTUNKNOWN_DESCR As String = "Host unknown"
    Public Const DP_STATUS_USERUNKNOWN_DESCR As String = "User unknown"
    Public Const DP_STATUS_RELAYDENIED_DESCR As String = "Relay Denied"
    Public Const DP_STATUS_ERRORUNKNOWN_DESCR As String = "Other Error"
    Public Const DP_STATUS_DO_NOT_EMAIL_DESCR As String = "User has requested not to receive any email from you"
    Public Const DP_STATUS_INVALID_ADDRESS_DESCR As String = "Invalid Email Address"
    Public Const DP_STATUS_TIMEOUT_DESCR As String = "Timeout"

    ''' <summary>
    ''' Delivery modes are Integer values 0 to 2, a different type from the Short status codes
    ''' above.
    ''' </summary>
    Public Const DP_DELIVERY_MODE_NOW As Integer = 0
    Public Const DP_DELIVERY_MODE_SCHEDULE As Integer = 1
    Public Const DP_DELIVERY_MODE_SPREAD As Integer = 2
End Module

''' <summary>
''' In a Structure, Dim fields are public. Assigning an AccountStatus copies all four Integer
''' fields, because it is a value type.
''' </summary>
Public Structure AccountStatus
    Dim TotalEmailCredits As Integer
    Dim EmailCreditsLeft As Integer
    Dim EmailCreditsUsed As Integer
    Dim MaximumEmailSize As Integer
End Structure

''' <summary>
''' Every field is a String, including the count and the submit date, so no number or date
''' conversion happens in this type.
''' </summary>
Public Structure JobInformation
    Dim RecipientCount As String
    Dim Status As String
    Dim From As String
    Dim SubmitDate As String
    Dim FromIP As String
    Dim MailingName As String
    Dim JobID As String
End Structure

''' <summary>
''' The counts are Strings, one for each outcome named here. Both this type and JobInformation carry
''' a JobID field.
''' </summary>
Public Structure JobStatistics
    Dim TotalRecipients As String
    Dim Success As String
    Dim UserUnknown As String
    Dim HostUnknown As String
    Dim RelayDenied As String
    Dim OtherError As String
    Dim DoNotEmail As String
    Dim Timeout As String
    Dim JobID As String
End Structure

''' <summary>
''' Both fields are Strings, so the result code is held as text rather than as one of the numeric
''' status codes.
''' </summary>
Public Structure TestMessageResult
    Dim ResultCode As String
    Dim ResultExplanation As String
End Structure
