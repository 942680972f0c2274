''' <summary>
''' Tests how the program takes status mails from boards: one sent by the test HTML board, and
''' hand-built ones passed straight to Form.SMTPReceived with a sender address. The Mail helper lays
''' out the body in the line order the program parses, ending with the outputs line, and the checks
''' read the result through Reading and SensorDictionary.
''' </summary>
Public Class MailTests
    Inherits ProgramTests

    Public Sub New(ByVal oFixture As ProgramFixture)
        MyBase.New(oFixture)
    End Sub

    ''' <summary>
    ''' A board's status mail with the given temperature line and outputs line.
    ''' </summary>
    Private Shared Function Mail(ByVal sDate As String, ByVal sTemperatures As String, ByVal sOutputs As String) As String
        ' No CRLF follows the outputs line, so a caller can append one to compare a last line with
        ' and without it.
        Return "Subject: WebControl status" & vbCrLf & vbCrLf & "Sent at: 02:03:04 " & sDate & vbCrLf &
            "I1=0 I2=0 I3=0 I4=0 I5=0 I6=0 I7=0 I8=0" & vbCrLf & "AN1=0 AN2=0 AN3=0" & vbCrLf & sTemperatures & vbCrLf & "H=50" & vbCrLf & sOutputs
    End Function

    <Fact>
    Public Sub StatusMail_UpdatesThatBoardsSensors()
        ' With the mail setting the board is expected to send its status to port 18025 on this
        ' machine; ts8=12.5 arrives as 54.5.
        ProgramFixture.SetBoard(HtmlHost, "ts8=12.5&hs1=66&aip3=1023&ip8=1&op5=1&mail=127.0.0.1:18025")
        Try
            Assert.True(ProgramFixture.WaitUntil(Function() Reading(HtmlKey & "08") = 54.5))
            Assert.Equal(66, Reading(HtmlKey & "11"))
            ' A full-scale count of 1023 reads 9.99, to two places.
            Assert.Equal(9.99, Reading(HtmlKey & "23"), 2)
            Assert.Equal("1", SensorDictionary(HtmlKey & "38").Value(0))
            Assert.Equal("1", SensorDictionary(HtmlKey & "45").Value(0))
            Assert.True(HostDictionary(HtmlHost).Present)
            ' The mail records a change dated today.
            Assert.Equal(Now.Date, HostDictionary(HtmlHost).LastChange(0).Date)
        Finally
            ' Clears the input and output that the mail reported as on.
            ProgramFixture.SetBoard(HtmlHost, "ip8=0&op5=0")
        End Try
    End Sub

    <Fact>
    Public Sub StatusMail_RulesForSenderDateUnitsAndTheLastLine()
        Dim sOutputs As String = "TTL1=0 TTL2=0 TTL3=0 TTL4=0 TTL5=0 TTL6=1 TTL7=0 TTL8=0"
        oProgram.Form.SMTPReceived(Mail("On the 12/16/2026", "T1=59 T2=59 T3=59 T4=59 T5=59 T6=59 T7=59 T8=59", sOutputs), "127.0.0.9")
        oProgram.Form.SMTPReceived(Mail("", "T1=59 T2=59 T3=59 T4=59 T5=59 T6=59 T7=59 T8=59", sOutputs), HtmlHost)
        Assert.NotEqual(59, Reading(HtmlKey & "06"))
        Assert.NotEqual("1", SensorDictionary(HtmlKey & "46").Value(0))
        ' Fahrenheit values, and a last line without CR.
        oProgram.Form.SMTPReceived(Mail("On the 12/16/2026", "T1=59 T2=59 T3=59 T4=59 T5=59 T6=59 T7=59 T8=59", sOutputs), HtmlHost)
        Assert.Equal(59, Reading(HtmlKey & "06"))
        Assert.Equal("1", SensorDictionary(HtmlKey & "46").Value(0))
        ' Celsius values.
        oProgram.Form.SMTPReceived(Mail("On the 12/16/2026", "T1=59C T2=59C T3=59C T4=59C T5=59C T6=59C T7=59C T8=59C", Replace(sOutputs, "TTL6=1", "TTL6=0") & vbCrLf), HtmlHost)
        ' 59 Celsius is 59 × 1.8 + 32 = 138.2; this outputs line ends with CRLF and sets output 6
        ' back to 0.
        Assert.Equal(138.2, Reading(HtmlKey & "06"), 1)
        Assert.Equal("0", SensorDictionary(HtmlKey & "46").Value(0))
    End Sub

End Class
