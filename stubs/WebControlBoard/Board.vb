' Plain stand-in for a WebControl board, a device that is not to be had here. It plays one board of
' either kind the program speaks to, on an address and port of its own: the XML kind
' (/api/status.xml, /api/setttloutput.cgi) or the HTML kind (its status page, the settings pages
' and the .cgi commands that set outputs and store settings). Its readings and outputs are state,
' which /standin?name=value&... changes (ts1..ts8 in Celsius, or "unbound" on the XML kind, hs1,
' aip1..aip3 as raw counts, ip1..ip8, op1..op8, var1..var8, unit=F or C); /standin?mail=host:port
' sends the board's status e-mail from its own address to that SMTP listener.
Public Class Board

    Private ReadOnly sAddress As String
    Private ReadOnly iPort As Integer
    Private ReadOnly bXml As Boolean
    Private ReadOnly oState As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
    ' The output whose setup page was opened last; op_parms.cgi stores its settings.
    Private iOutput As Integer = 1

    Public Sub New(ByVal sBoardAddress As String, ByVal iBoardPort As Integer, ByVal sKind As String)
        sAddress = sBoardAddress
        iPort = iBoardPort
        bXml = LCase(sKind) = "xml"
        oState("unit") = "C"
        oState("hs1") = "45"
        oState("hl") = "20"
        oState("hu") = "80"
        For n As Integer = 1 To 8
            oState("ts" & n) = "21.0"
            oState("tl" & n) = "15.0"
            oState("tu" & n) = "30.0"
            oState("romcode" & n) = "28" & Right("0" & Hex(Val(Mid(sAddress, InStrRev(sAddress, ".") + 1))), 2) & "0000000" & n
            oState("ip" & n) = "0"
            oState("op" & n) = "0"
            oState("var" & n) = "0"
            oState("ii" & n) = "0"
        Next
        For n As Integer = 1 To 3
            oState("aip" & n) = "0"
            oState("al" & n) = "0"
            oState("au" & n) = "1023"
        Next
    End Sub

    ''' <summary>
    ''' Serves the board's pages on a background thread, one request at a time.
    ''' </summary>
    Public Sub Start()
        Dim oListener As New HttpListener
        oListener.Prefixes.Add("http://" & sAddress & ":" & iPort & "/")
        oListener.Start()
        Dim oThread As New Threading.Thread(Sub()
                                                Do
                                                    Serve(oListener.GetContext())
                                                Loop
                                            End Sub)
        oThread.IsBackground = True
        oThread.Start()
    End Sub

    ''' <summary>
    ''' Answers and closes the connection, as a board does; a client that has gone away is logged.
    ''' </summary>
    Private Sub Serve(ByVal oContext As HttpListenerContext)
        Dim sPage As String = Nothing
        Try
            sPage = Answer(LCase(oContext.Request.Url.AbsolutePath), Fields(Mid(oContext.Request.Url.Query, 2)))
        Catch ex As Exception
            Console.WriteLine(ex.ToString)
        End Try
        Try
            With oContext.Response
                If sPage Is Nothing Then
                    .StatusCode = 404
                    sPage = "Not Found"
                End If
                Dim b() As Byte = Encoding.ASCII.GetBytes(sPage)
                .ContentType = If(bXml, "text/xml", "text/html")
                .ContentLength64 = b.Length
                .KeepAlive = False
                .OutputStream.Write(b, 0, b.Length)
                .Close()
            End With
        Catch ex As Exception
            Console.WriteLine(ex.Message)
        End Try
    End Sub

    ''' <summary>
    ''' The query's pairs in their order; a name can come more than once.
    ''' </summary>
    Private Shared Function Fields(ByVal sQuery As String) As List(Of KeyValuePair(Of String, String))
        Fields = New List(Of KeyValuePair(Of String, String))
        For Each sPair As String In Split(sQuery, "&")
            Dim sPart() As String = Split(sPair, "=", 2)
            If sPair <> "" Then Fields.Add(New KeyValuePair(Of String, String)(Decode(sPart(0)), If(UBound(sPart) > 0, Decode(sPart(1)), "")))
        Next
    End Function

    Private Shared Function Decode(ByVal s As String) As String
        Return Uri.UnescapeDataString(s.Replace("+", " "))
    End Function

    ''' <summary>
    ''' The last value of the named field, "" when absent.
    ''' </summary>
    Private Shared Function Field(ByVal oFields As List(Of KeyValuePair(Of String, String)), ByVal sName As String) As String
        Field = ""
        For Each kv As KeyValuePair(Of String, String) In oFields
            If kv.Key = sName Then Field = kv.Value
        Next
    End Function

    Private Function Answer(ByVal sPath As String, ByVal oFields As List(Of KeyValuePair(Of String, String))) As String
        If sPath = "/standin" Then
            For Each kv As KeyValuePair(Of String, String) In oFields
                If kv.Key <> "mail" Then oState(kv.Key) = kv.Value
            Next
            If Field(oFields, "mail") <> "" Then SendMail(Field(oFields, "mail"))
            Return "OK"
        ElseIf bXml Then
            Select Case sPath
                Case "/api/status.xml"
                    Return StatusXml()
                Case "/api/setttloutput.cgi"
                    oState("op" & Field(oFields, "output")) = Field(oFields, "state")
                    Return "<response>OK</response>"
            End Select
            Return Nothing
        End If
        Dim sFirst As String = If(oFields.Count > 0, oFields(0).Key, "")
        Select Case sPath
            Case "/", "/index.htm"
                Return StatusPage()
            Case "/setoutps.cgi"
                ' 0000W, the output's number and its new state: "0000W31" turns output 3 on.
                oState("op" & Mid(sFirst, 6, 1)) = Mid(sFirst, 7, 1)
                Return StatusPage()
            Case "/opscfg.cgi"
                iOutput = CInt(Val(Mid(sFirst, 7))) + 1
                Return OutputPage()
            Case "/tempsnrs.cgi"
                Dim n As Integer = CInt(Val(Field(oFields, "0000W"))) + 1
                oState("tu" & n) = Field(oFields, "0001W")
                oState("tl" & n) = Field(oFields, "0002W")
                If Field(oFields, "0003W") <> "" Then oState("romcode" & n) = Field(oFields, "0003W")
                Return TemperaturePage()
            Case "/humsnrs.cgi"
                oState("hl") = Field(oFields, "0000W")
                oState("hu") = Field(oFields, "0001W")
                Return HumidityPage()
            Case "/alogcfg.cgi"
                Dim n As Integer = CInt(Val(Field(oFields, "0000W"))) + 1
                oState("al" & n) = Field(oFields, "0001W")
                oState("au" & n) = Field(oFields, "0002W")
                Return AnalogPage()
            Case "/digipcfg.cgi"
                For n As Integer = 1 To 8
                    oState("ii" & n) = Field(oFields, "000" & Hex(7 + n) & "W")
                Next
                Return InputPage()
            Case "/op_parms.cgi"
                Select Case sFirst
                    Case "0001E" : Return TemperaturePage()
                    Case "0002E" : Return HumidityPage()
                    Case "0003E" : Return AnalogPage()
                    Case "0004E" : Return InputPage()
                End Select
                For Each kv As KeyValuePair(Of String, String) In oFields
                    If kv.Key Like "000[5-9A-C]W" Then oState("out" & iOutput & "." & kv.Key) = kv.Value
                Next
                Return OutputPage()
        End Select
        Return Nothing
    End Function

    Private Function BoardTime() As String
        Return Now.ToString("MM/dd/yyyy HH:mm:ss", Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' A temperature as the board shows it: Celsius, or Fahrenheit for unit F.
    ''' </summary>
    Private Function Temperature(ByVal n As Integer) As String
        Dim sValue As String = oState("ts" & n)
        If oState("unit") = "C" OrElse Not IsNumeric(sValue) Then Return sValue
        Return Format(Val(sValue) * 1.8 + 32, "0.0")
    End Function

    Private Function List(ByVal sName As String, ByVal iCount As Integer, ByVal sSeparator As String) As String
        Dim sValues(iCount - 1) As String
        For n As Integer = 1 To iCount
            sValues(n - 1) = If(sName = "ts", Temperature(n), oState(sName & n))
        Next
        Return Join(sValues, sSeparator)
    End Function

    Private Function StatusXml() As String
        Dim sb As New StringBuilder("<response>" & vbCrLf & "<datetime>" & BoardTime() & "</datetime>" & vbCrLf)
        For Each sName As String In {"op", "var", "ip", "ts", "romcode", "hs", "aip"}
            Dim iCount As Integer = If(sName = "hs", 1, If(sName = "aip", 3, 8))
            For n As Integer = 1 To iCount
                Dim sValue As String = oState(sName & n)
                If sName = "ts" Then sValue = Temperature(n) & If(oState("unit") = "C" AndAlso IsNumeric(sValue), "C", "")
                sb.Append("<" & sName & n & ">" & sValue & "</" & sName & n & ">" & vbCrLf)
            Next
        Next
        Return sb.Append("</response>" & vbCrLf).ToString
    End Function

    Private Function StatusPage() As String
        Dim sOutputs As String = ""
        For n As Integer = 8 To 1 Step -1
            sOutputs = sOutputs & oState("op" & n)
        Next
        Return "<html><head><title>WebControl</title></head><body>" & vbCrLf &
            "<table>" & vbCrLf & "  <tr><td>Firmware</td><td>v03.02.17 </td><td>" & BoardTime() & "</td>" & vbCrLf & "  </tr>" & vbCrLf & "</table>" & vbCrLf &
            "<p>Temperature 1-8 : " & List("ts", 8, " ") & If(oState("unit") = "C", " Cent", "") & "</p>" & vbCrLf &
            "<p>Humidity: " & oState("hs1") & "</p>" & vbCrLf &
            "<p>Input 1-8: " & List("ip", 8, " &nbsp;") & "</p>" & vbCrLf &
            "<p>Analog 1-3: " & List("aip", 3, " &nbsp;") & "</p>" & vbCrLf &
            "<table><tr><td>Current Port State Binary</td><td> " & sOutputs & "</td></tr></table>" & vbCrLf & "</body></html>"
    End Function

    Private Function TemperaturePage() As String
        Dim sb As New StringBuilder("<html><body><h2>Temperature Sensors Configuration</h2><table>" & vbCrLf)
        For n As Integer = 1 To 8
            sb.Append("<tr><td>T" & n & "</td><td>U = " & oState("tu" & n) & " </td><td>L = " & oState("tl" & n) & " </td><td>" & oState("romcode" & n) & "</td></tr>" & vbCrLf)
        Next
        sb.Append("</table><p>Rom Codes</p><table>" & vbCrLf)
        For n As Integer = 1 To 8
            sb.Append("<tr><td align='center'>" & oState("romcode" & n) & "</td></tr>" & vbCrLf)
        Next
        Return sb.Append("</table></body></html>").ToString
    End Function

    Private Function HumidityPage() As String
        Return "<html><body><h2>Humidity Sensor Configuration</h2>" & vbCrLf &
            "Low <input name=""0000W"" value=""" & oState("hl") & """> High <input name=""0001W"" value=""" & oState("hu") & """>" & vbCrLf & "</body></html>"
    End Function

    Private Function AnalogPage() As String
        Dim sb As New StringBuilder("<html><body><h2>Analog Inputs Configuration</h2>" & vbCrLf)
        For n As Integer = 1 To 3
            sb.Append("<div>A" & n & "</div><p>U = " & oState("au" & n) & " &nbsp; L = " & oState("al" & n) & " </p>" & vbCrLf)
        Next
        Return sb.Append("</body></html>").ToString
    End Function

    Private Function InputPage() As String
        Dim sb As New StringBuilder("<html><body><h2>Digital Input Configuration</h2><table>" & vbCrLf)
        For n As Integer = 1 To 8
            sb.Append("<tr><td>I" & n & "</td><td><input type=""checkbox"" name=""000" & Hex(7 + n) & "W"" value=""1""" & If(oState("ii" & n) = "1", " checked", "") & ">Invert</td></tr>" & vbCrLf)
        Next
        Return sb.Append("</table></body></html>").ToString
    End Function

    ''' <summary>
    ''' The setup page of the output opened last: its flags, e-mail text, delay and on/off logic.
    ''' </summary>
    Private Function OutputPage() As String
        Dim sb As New StringBuilder("<html><body><h2>Output Setup</h2><p>TTL" & iOutput & "</p>" & vbCrLf)
        For Each sId As String In {"0005W", "0006W", "0007W", "000AW"}
            sb.Append("<input type=""checkbox"" id=""" & sId & """ value=""1""" & If(OutputSetting(sId) = "1", " checked", "") & "/>" & vbCrLf)
        Next
        sb.Append("<textarea id=""000BW"">" & OutputSetting("000BW") & "</textarea>" & vbCrLf)
        sb.Append("<input type=""text"" id=""000CW"" value=""" & OutputSetting("000CW") & """/>" & vbCrLf)
        For Each sId As String In {"0008W", "0009W"}
            Dim sLogic As String = OutputSetting(sId)
            sb.Append("<td id=""" & sId & """>" & If(sLogic = "", "Invalid Expression", sLogic) & "</td>" & vbCrLf)
        Next
        Return sb.Append("</body></html>").ToString
    End Function

    Private Function OutputSetting(ByVal sId As String) As String
        Dim sValue As String = ""
        oState.TryGetValue("out" & iOutput & "." & sId, sValue)
        Return sValue
    End Function

    ''' <summary>
    ''' Sends the status e-mail over SMTP, from the board's own address, to "host:port".
    ''' </summary>
    Private Sub SendMail(ByVal sTo As String)
        Dim sText As String = "From: webcontrol@" & sAddress & vbCrLf & "Subject: WebControl status" & vbCrLf & vbCrLf &
            "Sent at: " & Now.ToString("HH:mm:ss") & " On the " & Now.ToString("MM/dd/yyyy", Globalization.CultureInfo.InvariantCulture) & vbCrLf
        For Each sLine As String() In {New String() {"I", "ip", "8"}, New String() {"AN", "aip", "3"}, New String() {"T", "ts", "8"}, New String() {"H", "hs", "1"}, New String() {"TTL", "op", "8"}}
            Dim sValues(CInt(sLine(2)) - 1) As String
            For n As Integer = 1 To CInt(sLine(2))
                sValues(n - 1) = sLine(0) & If(sLine(0) = "H", "", CStr(n)) & "=" & If(sLine(1) = "ts", Temperature(n) & If(oState("unit") = "C", "C", ""), oState(sLine(1) & n))
            Next
            sText = sText & Join(sValues, " ") & vbCrLf
        Next
        Using oClient As New TcpClient(New IPEndPoint(IPAddress.Parse(sAddress), 0))
            oClient.Connect(Split(sTo, ":")(0), CInt(Split(sTo, ":")(1)))
            Dim oReader As New StreamReader(oClient.GetStream(), Encoding.ASCII)
            Dim oWriter As New StreamWriter(oClient.GetStream(), Encoding.ASCII)
            oWriter.NewLine = vbCrLf
            oWriter.AutoFlush = True
            oReader.ReadLine()
            For Each sCommand As String In {"HELO webcontrol", "MAIL FROM:<webcontrol@" & sAddress & ">", "RCPT TO:<status@localhost>", "DATA", sText & ".", "QUIT"}
                oWriter.WriteLine(sCommand)
                oReader.ReadLine()
            Next
        End Using
    End Sub

End Class
