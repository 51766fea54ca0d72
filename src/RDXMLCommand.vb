' Holds one command as string fields, filled from the attributes of an XML node by CreateFromNode
' and flattened by ToCrudeString into a framed text record. Every field starts as an empty string,
' and none is checked or converted. The two methods are independent: CreateFromNode needs every
' attribute present, while ToCrudeString writes whatever the fields hold at the time.
Imports System.Xml

Friend Class RDXMLCommand

    Public Command As String = ""
    Public UserName As String = ""
    Public Password As String = ""
    Public UserEmailAddress As String = ""
    Public Fields As String = ""
    Public Logfile As String = ""
    Public Message As String = ""
    Public MacAddress As String = ""
    Public Name As String = ""
    Public SenderIP As String = ""
    Public NewPassword As String = ""
    Public JobID As String = ""
    Public RecipientCount As String = ""
    Public RecipientList As String = ""
    Public EUVersion As String = ""

    Public Sub CreateFromNode(ByVal aCommand As XmlNode)

        Try

            ' Attributes are read in this order. A missing one makes the read throw, and the
            ' exception goes on to the caller, as the command is then only partly read.
            Command = aCommand.Attributes("CMD").Value.ToString
            UserName = aCommand.Attributes("User").Value.ToString
            Password = aCommand.Attributes("UserPassword").Value.ToString
            UserEmailAddress = aCommand.Attributes("UserAddress").Value.ToString
            Fields = aCommand.Attributes("Fields").Value.ToString
            Logfile = aCommand.Attributes("Log").Value.ToString
            Message = aCommand.Attributes("Message").Value.ToString
            MacAddress = aCommand.Attributes("Mac").Value.ToString
            Name = aCommand.Attributes("Name").Value.ToString
            SenderIP = aCommand.Attributes("SenderIP").Value.ToString
            NewPassword = aCommand.Attributes("NewPassword").Value.ToString
            JobID = aCommand.Attributes("JobID").Value.ToString
            RecipientCount = aCommand.Attributes("RecipientCount").Value.ToString
            RecipientList = aCommand.Attributes("RecipientList").Value.ToString
            EUVersion = aCommand.Attributes("EUVersion").Value.ToString


        Catch ex As Exception
            ' Throw with no argument rethrows the same exception, stack trace intact, once it is
            ' logged.
            LogCall("RDXMLCommand.CreateFromNode CatchAll Exception: " & ex.ToString)
            Throw
        End Try


    End Sub

    ''' <summary>
    ''' Each field is trimmed and followed by Chr(176), and from the second field on a space comes
    ''' first. Any Chr(176) inside a value is first replaced with "_mychr176_" so it cannot be taken
    ''' for a separator. For Command "SEND" and UserName " bob " the record starts
    ''' "&lt;RDCMD&gt;SEND" &amp; Chr(176) &amp; " bob" &amp; Chr(176). Fourteen fields are written,
    ''' and SenderIP is not among them.
    ''' </summary>
    Public Function ToCrudeString() As String


        Try
            Dim myString As String = ""
            myString = Trim(Replace(Command, Chr(176), "_mychr176_")) & Chr(176)
            myString = myString & " " & Trim(Replace(UserName, Chr(176), "_mychr176_")) & Chr(176)
            myString = myString & " " & Trim(Replace(Password, Chr(176), "_mychr176_")) & Chr(176)
            myString = myString & " " & Trim(Replace(UserEmailAddress, Chr(176), "_mychr176_")) & Chr(176)
            myString = myString & " " & Trim(Replace(Fields, Chr(176), "_mychr176_")) & Chr(176)
            myString = myString & " " & Trim(Replace(Logfile, Chr(176), "_mychr176_")) & Chr(176)
            myString = myString & " " & Trim(Replace(Message, Chr(176), "_mychr176_")) & Chr(176)
            myString = myString & " " & Trim(Replace(MacAddress, Chr(176), "_mychr176_")) & Chr(176)
            myString = myString & " " & Trim(Replace(Name, Chr(176), "_mychr176_")) & Chr(176)
            myString = myString & " " & Trim(Replace(NewPassword, Chr(176), "_mychr176_")) & Chr(176)
            myString = myString & " " & Trim(Replace(JobID, Chr(176), "_mychr176_")) & Chr(176)
            myString = myString & " " & Trim(Replace(RecipientCount, Chr(176), "_mychr176_")) & Chr(176)
            myString = myString & " " & Trim(Replace(RecipientList, Chr(176), "_mychr176_")) & Chr(176)
            myString = myString & " " & Trim(Replace(EUVersion, Chr(176), "_mychr176_")) & Chr(176)
            ' The frame markers "<RDCMD>" and "<FinishedXMLStream>" are not escaped inside field
            ' values.
            ToCrudeString = "<RDCMD>" & myString & "<FinishedXMLStream>"

        Catch ex As Exception
            LogCall("RDXMLCommand.ToCrudeString CatchAll Exception: " & ex.ToString)
            ' On any failure the caller gets an empty string instead of an exception.
            ToCrudeString = ""
        End Try

    End Function

    Private Sub LogCall(ByVal aParameter As String)


    End Sub
End Class
