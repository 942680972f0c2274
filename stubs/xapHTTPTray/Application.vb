' Stand-in for the xapHTTPTray host library, which can't be had here. It holds only the members the
' program calls, each doing its real work: INI settings, the log file, the web server, the SMTP
' listener, xAP over UDP, and the tray icon with its menu. It calls back into the program's form
' late-bound: GetProperty, SendPage, SMTPReceived, xAPMessage, TraySelection and SetInternalValue.
' Every folder is under GetAppPath: Config\ for INI files, Data\ for the log, html\ for web files.
Public Class Application

    Private Const XAP_INI_FILE As String = "branelorXap.ini"
    Private Const XAP_INI_GROUP As String = "Interface"

    Private oForm As Object
    Private sPlugin As String = "xapHTTPTray"
    Private sSource As String
    ' One lock for the calls into the form, so pages, mails and xAP messages are taken one at a time.
    Private ReadOnly oFormLock As New Object
    Private ReadOnly oLogLock As New Object
    Private ReadOnly oIni As New Dictionary(Of String, Dictionary(Of String, Dictionary(Of String, String)))(StringComparer.OrdinalIgnoreCase)
    Private ReadOnly oChangedFiles As New List(Of String)
    Private oTray As NotifyIcon
    Private oIcons() As Icon
    Private oXapOut As UdpClient
    Private oXapTo As IPEndPoint

#Region "Settings and log"
    ''' <summary>
    ''' The host's folder is the folder the run starts in.
    ''' </summary>
    Public Function GetAppPath() As String
        Return CurDir()
    End Function

    Public Function GetThisComputer() As String
        Return Environment.MachineName
    End Function

    ''' <summary>
    ''' Sections and keys are matched whatever their case; the value comes back as it is stored.
    ''' </summary>
    Public Function GetIniSetting(ByVal sSection As String, ByVal sKey As String, ByVal sDefault As String, ByVal sFile As String) As String
        Dim oKeys As Dictionary(Of String, String) = Nothing
        Dim sValue As String = Nothing
        SyncLock oIni
            ' A key of Nothing is the empty key, as for any VB string.
            If IniFile(sFile).TryGetValue(If(sSection, ""), oKeys) AndAlso oKeys.TryGetValue(If(sKey, ""), sValue) Then Return sValue
        End SyncLock
        Return sDefault
    End Function

    ''' <summary>
    ''' Stores the value in the cache that FlushIniCache writes out. A value that changes is told to
    ''' the program through its SetInternalValue.
    ''' </summary>
    Public Sub SaveINISetting(ByVal sSection As String, ByVal sKey As String, ByVal sValue As String, ByVal sFile As String)
        Dim sOld As String = Nothing
        If sValue Is Nothing Then sValue = ""
        SyncLock oIni
            Dim oFile As Dictionary(Of String, Dictionary(Of String, String)) = IniFile(sFile)
            If Not oFile.ContainsKey(sSection) Then oFile.Add(sSection, New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase))
            oFile(sSection).TryGetValue(sKey, sOld)
            If sOld = sValue AndAlso sOld IsNot Nothing Then Exit Sub
            oFile(sSection)(sKey) = sValue
            If Not oChangedFiles.Contains(sFile) Then oChangedFiles.Add(sFile)
        End SyncLock
        If oForm IsNot Nothing Then oForm.SetInternalValue(sSection, sKey, sValue, sFile)
    End Sub

    ''' <summary>
    ''' The section's entries as "key=value", joined by null characters.
    ''' </summary>
    Public Function GetINISection(ByVal sSection As String, ByVal sFile As String) As String
        Dim oKeys As Dictionary(Of String, String) = Nothing
        Dim oEntries As New List(Of String)
        SyncLock oIni
            If IniFile(sFile).TryGetValue(sSection, oKeys) Then
                For Each kv As KeyValuePair(Of String, String) In oKeys
                    oEntries.Add(kv.Key & "=" & kv.Value)
                Next
            End If
        End SyncLock
        Return Join(oEntries.ToArray, vbNullChar)
    End Function

    ''' <summary>
    ''' Writes every INI file whose settings changed since it was read or last written.
    ''' </summary>
    Public Sub FlushIniCache()
        SyncLock oIni
            For Each sFile As String In oChangedFiles
                Dim sb As New StringBuilder
                For Each kvSection As KeyValuePair(Of String, Dictionary(Of String, String)) In oIni(sFile)
                    sb.Append("[" & kvSection.Key & "]" & vbCrLf)
                    For Each kv As KeyValuePair(Of String, String) In kvSection.Value
                        sb.Append(kv.Key & "=" & kv.Value & vbCrLf)
                    Next
                Next
                Directory.CreateDirectory(Path.Combine(GetAppPath(), "Config"))
                File.WriteAllText(Path.Combine(GetAppPath(), "Config", sFile), sb.ToString)
            Next
            oChangedFiles.Clear()
        End SyncLock
    End Sub

    Private Function IniFile(ByVal sFile As String) As Dictionary(Of String, Dictionary(Of String, String))
        Dim oFile As Dictionary(Of String, Dictionary(Of String, String)) = Nothing
        If oIni.TryGetValue(sFile, oFile) Then Return oFile
        oFile = New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)
        Dim oKeys As Dictionary(Of String, String) = Nothing
        Dim sPath As String = Path.Combine(GetAppPath(), "Config", sFile)
        If File.Exists(sPath) Then
            For Each sLine As String In File.ReadAllLines(sPath)
                sLine = Trim(sLine)
                If sLine.StartsWith("[") AndAlso sLine.EndsWith("]") Then
                    Dim sSection As String = Mid(sLine, 2, Len(sLine) - 2)
                    If Not oFile.TryGetValue(sSection, oKeys) Then
                        oKeys = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                        oFile.Add(sSection, oKeys)
                    End If
                ElseIf oKeys IsNot Nothing AndAlso InStr(sLine, "=") > 1 AndAlso Not sLine.StartsWith(";") Then
                    oKeys(Trim(Left(sLine, InStr(sLine, "=") - 1))) = Trim(Mid(sLine, InStr(sLine, "=") + 1))
                End If
            Next
        End If
        oIni.Add(sFile, oFile)
        Return oFile
    End Function

    Public Sub Writelog(ByVal sName As String, ByVal sText As String)
        WritelogFile(sName, sText)
    End Sub

    ''' <summary>
    ''' Appends "yyyy-MM-dd HH:mm:ss | name | text" to Data\ and the plug-in's name, ".txt", open
    ''' for others to read while it is written.
    ''' </summary>
    Public Sub WritelogFile(ByVal sName As String, Optional ByVal sText As String = "")
        Dim b() As Byte = Encoding.ASCII.GetBytes(Format(Now, "yyyy-MM-dd HH:mm:ss") & " | " & sName & " | " & sText & vbCrLf)
        SyncLock oLogLock
            Directory.CreateDirectory(Path.Combine(GetAppPath(), "Data"))
            Using oStream As New FileStream(Path.Combine(GetAppPath(), "Data", sPlugin & ".txt"), FileMode.Append, FileAccess.Write, FileShare.ReadWrite)
                oStream.Write(b, 0, b.Length)
            End Using
        End SyncLock
    End Sub
#End Region

#Region "Start"
    ''' <summary>
    ''' Reads the program's settings through GetProperty and starts the web server, the SMTP
    ''' listener, xAP and the tray icon.
    ''' </summary>
    Public Sub Startup(ByVal oPlugin As Object)
        oForm = oPlugin
        sPlugin = oForm.GetProperty("pluginname")
        Dim sInstance As String = oForm.GetProperty("instance")
        If sInstance = "" Then sInstance = GetThisComputer()
        sSource = oForm.GetProperty("xapsource") & "." & sInstance
        StartWeb(CInt(Val(oForm.GetProperty("httpport"))))
        StartSMTP(CInt(Val(oForm.GetProperty("smtpport"))))
        StartXap()
        StartTray(oForm.GetProperty("traylist"), oForm.GetProperty("trayicon"))
    End Sub

    ''' <summary>
    ''' The program's xAP source, vendor.device.instance; before Startup, the computer's name.
    ''' </summary>
    Public Function XapSource() As String
        If sSource = "" Then Return GetThisComputer()
        Return sSource
    End Function

    Private Sub StartThread(ByVal oWork As Threading.ThreadStart)
        Dim oThread As New Threading.Thread(oWork)
        oThread.IsBackground = True
        oThread.Start()
    End Sub

    ''' <summary>
    ''' Starts a listener and serves each connection it accepts on a thread of its own; a
    ''' listener that can't start is logged.
    ''' </summary>
    Private Sub Listen(Of T)(ByVal sWhat As String, ByVal oStart As Action, ByVal oAccept As Func(Of T), ByVal oServe As Action(Of T))
        Try
            oStart()
        Catch ex As Exception
            WritelogFile(sPlugin, sWhat & ": " & ex.Message)
            Exit Sub
        End Try
        StartThread(Sub()
                        Do
                            Dim oConnection As T = oAccept()
                            StartThread(Sub() oServe(oConnection))
                        Loop
                    End Sub)
    End Sub

    ''' <summary>
    ''' Runs a call into the form, one at a time; what it raises is logged.
    ''' </summary>
    Private Sub CallForm(ByVal sWhat As String, ByVal oCall As Action)
        Try
            SyncLock oFormLock
                oCall()
            End SyncLock
        Catch ex As Exception
            WritelogFile(sPlugin, sWhat & ": " & If(ex.InnerException, ex).Message)
        End Try
    End Sub
#End Region

#Region "Web"
    Private Sub StartWeb(ByVal iPort As Integer)
        Dim oListener As New HttpListener
        oListener.Prefixes.Add("http://127.0.0.1:" & iPort & "/")
        oListener.Prefixes.Add("http://localhost:" & iPort & "/")
        Listen(Of HttpListenerContext)("Web server on port " & iPort, AddressOf oListener.Start, AddressOf oListener.GetContext, AddressOf ServePage)
    End Sub

    ''' <summary>
    ''' Asks the form for the page, its path written with "\"; an empty answer serves the file of
    ''' that path under html\, else 404.
    ''' </summary>
    Private Sub ServePage(ByVal oContext As HttpListenerContext)
        Dim sPath As String = Uri.UnescapeDataString(oContext.Request.Url.AbsolutePath)
        Dim sFields As String = Mid(oContext.Request.Url.Query, 2)
        If oContext.Request.HasEntityBody Then
            Using oReader As New StreamReader(oContext.Request.InputStream)
                sFields = sFields & "&" & oReader.ReadToEnd()
            End Using
        End If
        Dim sPage As String = ""
        CallForm("SendPage " & sPath, Sub() sPage = oForm.SendPage(New Request(sFields), Replace(sPath, "/", "\")))
        Dim sFile As String = Path.Combine(GetAppPath(), "html" & sPath)
        Dim b() As Byte
        With oContext.Response
            If sPage <> "" Then
                .ContentType = "text/html"
                b = Encoding.UTF8.GetBytes(sPage)
            ElseIf File.Exists(sFile) Then
                Select Case LCase(Path.GetExtension(sFile))
                    Case ".css" : .ContentType = "text/css"
                    Case ".htm", ".html" : .ContentType = "text/html"
                    Case ".gif" : .ContentType = "image/gif"
                    Case Else : .ContentType = "application/octet-stream"
                End Select
                b = File.ReadAllBytes(sFile)
            Else
                .StatusCode = 404
                b = Encoding.ASCII.GetBytes("Not Found")
            End If
            .ContentLength64 = b.Length
            .OutputStream.Write(b, 0, b.Length)
            .Close()
        End With
    End Sub

    ''' <summary>
    ''' The head's end with the style sheet link, and the body with its background, the banner (left
    ''' out for "NO_LOGO") and the title.
    ''' </summary>
    Public Function CustomHeader(ByVal oRequest As Request, ByVal sTitle As String, ByVal s3 As String, ByVal sBackground As String, ByVal s5 As String, ByVal sStyleSheet As String, ByVal s7 As String, ByVal s8 As String, ByVal s9 As String, ByVal sBannerLogo As String, ByVal s11 As String, ByVal s12 As String) As String
        Dim sb As New StringBuilder
        sb.Append("<title>" & sPlugin & "</title>")
        If sStyleSheet <> "" Then sb.Append("<link rel='stylesheet' type='text/css' href='/" & Replace(sStyleSheet, "\", "/") & "'>")
        sb.Append("</head><body bgcolor='" & sBackground & "'>")
        If sBannerLogo <> "NO_LOGO" Then sb.Append("<div class='banner'>" & sPlugin & "</div>")
        If sTitle <> "" Then sb.Append("<h3>" & sTitle & "</h3>")
        Return sb.ToString
    End Function

    Public Function FormatCell(ByVal sContent As String, ByVal sClass As String, ByVal sColSpan As String, ByVal sAlign As String) As String
        Return "<td class='" & sClass & "' colspan='" & sColSpan & "' align='" & sAlign & "'>" & sContent & "</td>"
    End Function

    Public Function CustomFooter(ByVal sTitle As String) As String
        Return "<p class='footer'>" & sTitle & "</p></body></html>"
    End Function
#End Region

#Region "SMTP"
    Private Sub StartSMTP(ByVal iPort As Integer)
        Dim oListener As New TcpListener(IPAddress.Loopback, iPort)
        Listen(Of TcpClient)("SMTP on port " & iPort, AddressOf oListener.Start, AddressOf oListener.AcceptTcpClient, AddressOf ReceiveMail)
    End Sub

    ''' <summary>
    ''' A plain SMTP exchange; each message's text, up to the lone ".", goes to the form with the
    ''' sender's IP address.
    ''' </summary>
    Private Sub ReceiveMail(ByVal oClient As TcpClient)
        Dim sRemoteIP As String = CType(oClient.Client.RemoteEndPoint, IPEndPoint).Address.ToString
        Using oClient
            Dim oReader As New StreamReader(oClient.GetStream(), Encoding.ASCII)
            Dim oWriter As New StreamWriter(oClient.GetStream(), Encoding.ASCII)
            oWriter.NewLine = vbCrLf
            oWriter.AutoFlush = True
            oWriter.WriteLine("220 " & GetThisComputer() & " SMTP ready")
            Dim sLine As String = oReader.ReadLine()
            Do While sLine IsNot Nothing
                Select Case UCase(Left(sLine, 4))
                    Case "HELO", "EHLO", "MAIL", "RCPT", "RSET", "NOOP"
                        oWriter.WriteLine("250 OK")
                    Case "DATA"
                        oWriter.WriteLine("354 End data with <CR><LF>.<CR><LF>")
                        Dim sb As New StringBuilder
                        sLine = oReader.ReadLine()
                        Do While sLine IsNot Nothing AndAlso sLine <> "."
                            If sLine.StartsWith(".") Then sLine = Mid(sLine, 2)
                            sb.Append(sLine & vbCrLf)
                            sLine = oReader.ReadLine()
                        Loop
                        oWriter.WriteLine("250 OK")
                        CallForm("SMTPReceived", Sub() oForm.SMTPReceived(sb.ToString, sRemoteIP))
                    Case "QUIT"
                        oWriter.WriteLine("221 Bye")
                        Exit Do
                    Case Else
                        oWriter.WriteLine("500 Command not recognized")
                End Select
                sLine = oReader.ReadLine()
            Loop
        End Using
    End Sub
#End Region

#Region "xAP"
    ''' <summary>
    ''' Listens on the port and sends to the address and port of branelorXap.ini, group Interface.
    ''' </summary>
    Private Sub StartXap()
        Dim iListen As Integer = CInt(Val(GetIniSetting(XAP_INI_GROUP, "ListenPort", "3640", XAP_INI_FILE)))
        oXapTo = New IPEndPoint(IPAddress.Parse(GetIniSetting(XAP_INI_GROUP, "SendAddress", "127.0.0.1", XAP_INI_FILE)), CInt(Val(GetIniSetting(XAP_INI_GROUP, "SendPort", "3639", XAP_INI_FILE))))
        oXapOut = New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
        Dim oXapIn As UdpClient
        Try
            oXapIn = New UdpClient(New IPEndPoint(IPAddress.Loopback, iListen))
        Catch ex As Exception
            WritelogFile(sPlugin, "xAP on port " & iListen & ": " & ex.Message)
            Exit Sub
        End Try
        StartThread(Sub()
                        Dim oFrom As IPEndPoint = Nothing
                        Do
                            Dim oMessage As New XapMessage(Encoding.ASCII.GetString(oXapIn.Receive(oFrom)))
                            ' The program's own messages are not handed back.
                            If Not LCase(oMessage.GetItem("xap-header", "source")).StartsWith(LCase(sSource)) Then
                                CallForm("xAPMessage", Sub() oForm.xAPMessage(oMessage))
                            End If
                        Loop
                    End Sub)
    End Sub

    ''' <summary>
    ''' Sends one xAP message: the header, then the block with the content's pairs, split by Chr(0),
    ''' name from value by Chr(1).
    ''' </summary>
    Public Sub SendXap(ByVal sTarget As String, ByVal sClass As String, ByVal sBlock As String, ByVal sContent As String, Optional ByVal sSubAddress As String = "", Optional ByVal sUID As String = "")
        Dim sb As New StringBuilder
        sb.Append("xap-header" & vbLf & "{" & vbLf & "v=12" & vbLf & "hop=1" & vbLf & "uid=" & sUID & vbLf & "class=" & sClass & vbLf & "source=" & XapSource())
        If sSubAddress <> "" Then sb.Append(":" & sSubAddress)
        sb.Append(vbLf)
        If sTarget <> "" Then sb.Append("target=" & sTarget & vbLf)
        sb.Append("}" & vbLf & sBlock & vbLf & "{" & vbLf)
        For Each sPair As String In Split(sContent, Chr(0))
            sb.Append(Replace(sPair, Chr(1), "=", 1, 1) & vbLf)
        Next
        sb.Append("}" & vbLf)
        Dim b() As Byte = Encoding.ASCII.GetBytes(sb.ToString)
        If oXapOut IsNot Nothing Then oXapOut.Send(b, b.Length, oXapTo)
    End Sub
#End Region

#Region "Tray"
    ''' <summary>
    ''' The tray icon with the program's icon and menu; choosing entry i calls TraySelection(i + 1).
    ''' </summary>
    Private Sub StartTray(ByVal sList() As String, ByVal oIconList() As Icon)
        oIcons = oIconList
        Dim oMenu As New ContextMenu
        For i As Integer = 0 To UBound(sList)
            Dim iLine As Integer = i + 1
            oMenu.MenuItems.Add(sList(i), Sub() CallForm("TraySelection " & iLine, Sub() oForm.TraySelection(iLine)))
        Next
        oTray = New NotifyIcon
        oTray.Icon = oIcons(0)
        oTray.Text = sPlugin
        oTray.ContextMenu = oMenu
        oTray.Visible = True
    End Sub

    ''' <summary>
    ''' Shows the active icon until DeActivateTray.
    ''' </summary>
    Public Sub ActivateTray(ByVal sName As String)
        ShowIcon(1)
    End Sub

    Public Sub DeActivateTray(ByVal sName As String)
        ShowIcon(0)
    End Sub

    ''' <summary>
    ''' The icon changes on the form's thread, which made it and paints it; the callers come from
    ''' any thread.
    ''' </summary>
    Private Sub ShowIcon(ByVal iIcon As Integer)
        Dim oUI As Control = oForm
        If oTray IsNot Nothing AndAlso oUI.IsHandleCreated Then oUI.BeginInvoke(New MethodInvoker(Sub() If oTray IsNot Nothing Then oTray.Icon = oIcons(iIcon)))
    End Sub

    Public Sub HideTray()
        If oTray IsNot Nothing Then
            oTray.Visible = False
            oTray.Dispose()
            oTray = Nothing
        End If
    End Sub
#End Region

End Class
