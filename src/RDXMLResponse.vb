Imports System.Xml

''' <summary>
''' Reply from the delivery service with account limits, job id and report. The counters default to
''' "0", so a reply that was never filled in reads as zero.
''' </summary>
Friend Class RDXMLResponse
    Public MaxMails As String = "0"
    Public MaxSize As String = "0"
    Public EmailsSent As String = "0"
    Public RemainingMails As String = "0"
    Public ResponseString As String = ""
    Public Report As String = ""
    Public MessageToUser As String = ""
    Public UserName As String = ""
    Public UserEmail As String = ""
    Public JobID As String = ""
    Public IsTrialAccount As String = ""
    Public Logfile As String = ""
    Public Pwd As String = ""

    Public Function CreateXMLDoc() As String

        CreateXMLDoc = ""

        Dim doc As New System.Xml.XmlDocument
        Dim topNode As System.Xml.XmlElement = _
            doc.CreateElement("RDC")

        topNode.SetAttribute("MaxMails", MaxMails)
        topNode.SetAttribute("MaxSize", MaxSize)
        topNode.SetAttribute("EmailsSent", EmailsSent)
        topNode.SetAttribute("RemainingMails", RemainingMails)
        topNode.SetAttribute("ResponseString", ResponseString)
        ' The attribute holds the report's length, not its text. For a Report of "abc" it is "3".
        topNode.SetAttribute("Report", Report.Length.ToString)
        topNode.SetAttribute("MessageToUser", MessageToUser)
        topNode.SetAttribute("UserName", UserName)
        topNode.SetAttribute("JobID", JobID)
        topNode.SetAttribute("IsTrialAccount", IsTrialAccount)
        topNode.SetAttribute("Logfile", Logfile)
        topNode.SetAttribute("UserEmail", UserEmail)
        topNode.SetAttribute("Pwd", Pwd)

        CreateXMLDoc = topNode.OuterXml.Trim
        ' The report text follows the element only when Logfile is set. The attribute gives its
        ' length either way.
        If Logfile <> "" Then
            CreateXMLDoc = CreateXMLDoc & Report
        End If

        CreateXMLDoc = CreateXMLDoc & "<FinishedXML>"
    End Function

    ''' <summary>
    ''' Fields are joined with "?" in the order CreateFromCrudeString reads them. A "?" inside a
    ''' text field is escaped as "_mychr176_"; the counters are numbers and hold none.
    ''' </summary>
    Public Function ToCrudeString() As String
        Dim anXMLCode As String


        anXMLCode = "<RDXML>"
        anXMLCode = anXMLCode & " " & MaxMails & "?"
        anXMLCode = anXMLCode & " " & MaxSize & "?"
        anXMLCode = anXMLCode & " " & EmailsSent & "?"
        anXMLCode = anXMLCode & " " & RemainingMails & "?"
        anXMLCode = anXMLCode & " " & Replace(ResponseString, "?", "_mychr176_") & "?"
        anXMLCode = anXMLCode & " " & Replace(Report, "?", "_mychr176_") & "?"
        anXMLCode = anXMLCode & " " & Replace(MessageToUser, "?", "_mychr176_") & "?"
        anXMLCode = anXMLCode & " " & Replace(UserName, "?", "_mychr176_") & "?"
        anXMLCode = anXMLCode & " " & Replace(JobID, "?", "_mychr176_") & "?"
        anXMLCode = anXMLCode & " " & Replace(IsTrialAccount, "?", "_mychr176_") & "?"
        anXMLCode = anXMLCode & " " & Replace(Logfile, "?", "_mychr176_") & "?"
        anXMLCode = anXMLCode & " " & Replace(UserEmail, "?", "_mychr176_") & "?"
        anXMLCode = anXMLCode & " " & Replace(Pwd, "?", "_mychr176_") & "?"
        anXMLCode = anXMLCode & "<FinishedXML>"

        ToCrudeString = anXMLCode

    End Function

    Public Sub CreateFromCrudeString(ByVal aString As String)
        Dim DelimiterArray() As String


        ' An empty string leaves all fields as they were.
        If aString = "" Then Exit Sub

        ' Drops the seven characters of "<RDXML>". An input shorter than that makes Right throw.
        Dim myString = Microsoft.VisualBasic.Right(aString, Microsoft.VisualBasic.Len(aString) - 7)

        Dim stringArray(0) As Char
        stringArray(0) = "?"
        ' A full reply splits into 14 parts: 13 fields and the trailing "<FinishedXML>", which is
        ' ignored. Fewer than 13 separators raises an index error. Trim removes the space written
        ' before each field.
        DelimiterArray = myString.Split(stringArray)

        MaxMails = Trim(DelimiterArray(0))
        MaxSize = Trim(DelimiterArray(1))
        EmailsSent = Trim(DelimiterArray(2))
        RemainingMails = Trim(DelimiterArray(3))
        ResponseString = Trim(Replace(DelimiterArray(4), "_mychr176_", "?"))
        Report = Trim(Replace(DelimiterArray(5), "_mychr176_", "?"))
        MessageToUser = Trim(Replace(DelimiterArray(6), "_mychr176_", "?"))
        UserName = Trim(Replace(DelimiterArray(7), "_mychr176_", "?"))
        JobID = Trim(Replace(DelimiterArray(8), "_mychr176_", "?"))
        IsTrialAccount = Trim(Replace(DelimiterArray(9), "_mychr176_", "?"))
        Logfile = Trim(Replace(DelimiterArray(10), "_mychr176_", "?"))
        UserEmail = Trim(Replace(DelimiterArray(11), "_mychr176_", "?"))
        Pwd = Trim(Replace(DelimiterArray(12), "_mychr176_", "?"))

    End Sub
End Class
