' Holds a reply as string fields and offers two separate text forms of it. CreateXMLDoc writes an
' RDC element whose attributes carry the fields, with the report text appended raw after the
' element. ToCrudeString and CreateFromCrudeString write and read a "?"-separated record of the
' same fields, the full report included. Counters default to "0" and text fields to empty, and
' none is parsed as a number.
Imports System.Xml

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

        ' The element is created from the document but never added to it; OuterXml still
        ' serialises it, with attribute values escaped.
        Dim doc As New System.Xml.XmlDocument
        Dim topNode As System.Xml.XmlElement = _
            doc.CreateElement("RDC")

        topNode.SetAttribute("MaxMails", MaxMails)
        topNode.SetAttribute("MaxSize", MaxSize)
        topNode.SetAttribute("EmailsSent", EmailsSent)
        topNode.SetAttribute("RemainingMails", RemainingMails)
        topNode.SetAttribute("ResponseString", ResponseString)
        ' Only the report's length goes into the attribute, e.g. "3" for "abc".
        topNode.SetAttribute("Report", Report.Length.ToString)
        topNode.SetAttribute("MessageToUser", MessageToUser)
        topNode.SetAttribute("UserName", UserName)
        topNode.SetAttribute("JobID", JobID)
        topNode.SetAttribute("IsTrialAccount", IsTrialAccount)
        topNode.SetAttribute("Logfile", Logfile)
        topNode.SetAttribute("UserEmail", UserEmail)
        topNode.SetAttribute("Pwd", Pwd)

        CreateXMLDoc = topNode.OuterXml.Trim
        ' With Logfile "x.log" and Report "abc" the result is <RDC ... Report="3"
        ' .../>abc<FinishedXML>. Without a Logfile the report text is dropped and only its length
        ' remains.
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
        Dim crudeString As String


        ' This 7-character prefix is exactly what CreateFromCrudeString cuts off.
        crudeString = "<RDXML>"
        crudeString = crudeString & " " & MaxMails & "?"
        crudeString = crudeString & " " & MaxSize & "?"
        crudeString = crudeString & " " & EmailsSent & "?"
        crudeString = crudeString & " " & RemainingMails & "?"
        crudeString = crudeString & " " & Replace(ResponseString, "?", "_mychr176_") & "?"
        crudeString = crudeString & " " & Replace(Report, "?", "_mychr176_") & "?"
        crudeString = crudeString & " " & Replace(MessageToUser, "?", "_mychr176_") & "?"
        crudeString = crudeString & " " & Replace(UserName, "?", "_mychr176_") & "?"
        crudeString = crudeString & " " & Replace(JobID, "?", "_mychr176_") & "?"
        crudeString = crudeString & " " & Replace(IsTrialAccount, "?", "_mychr176_") & "?"
        crudeString = crudeString & " " & Replace(Logfile, "?", "_mychr176_") & "?"
        crudeString = crudeString & " " & Replace(UserEmail, "?", "_mychr176_") & "?"
        crudeString = crudeString & " " & Replace(Pwd, "?", "_mychr176_") & "?"
        ' Every field, the last included, ends with "?", so on split the end marker becomes a
        ' fourteenth element that the reader ignores.
        crudeString = crudeString & "<FinishedXML>"

        ToCrudeString = crudeString

    End Function

    Public Sub CreateFromCrudeString(ByVal aString As String)
        Dim fieldArray() As String


        ' An empty string leaves every field as it was. A non-empty string shorter than 7
        ' characters, or with fewer than 12 "?" after its first 7, throws below.
        If aString = "" Then Exit Sub

        Dim myString = Microsoft.VisualBasic.Right(aString, Microsoft.VisualBasic.Len(aString) - 7)

        ' Splitting " 5? 10?..." gives " 5", " 10" and so on. Trim removes the space each field
        ' was written with, and also any spaces the value itself had at either end.
        fieldArray = myString.Split("?"c)

        MaxMails = Trim(fieldArray(0))
        MaxSize = Trim(fieldArray(1))
        EmailsSent = Trim(fieldArray(2))
        RemainingMails = Trim(fieldArray(3))
        ' Text fields get "_mychr176_" turned back into "?", so a value that held that text
        ' literally comes back as "?".
        ResponseString = Trim(Replace(fieldArray(4), "_mychr176_", "?"))
        Report = Trim(Replace(fieldArray(5), "_mychr176_", "?"))
        MessageToUser = Trim(Replace(fieldArray(6), "_mychr176_", "?"))
        UserName = Trim(Replace(fieldArray(7), "_mychr176_", "?"))
        JobID = Trim(Replace(fieldArray(8), "_mychr176_", "?"))
        IsTrialAccount = Trim(Replace(fieldArray(9), "_mychr176_", "?"))
        Logfile = Trim(Replace(fieldArray(10), "_mychr176_", "?"))
        UserEmail = Trim(Replace(fieldArray(11), "_mychr176_", "?"))
        Pwd = Trim(Replace(fieldArray(12), "_mychr176_", "?"))

    End Sub
End Class
