' Runs a hidden form that starts the plugin, loads its settings from xapmcsWebControl.ini into
' globals and then routes tray choices, web page requests, xAP messages and SMTP text to handlers
' elsewhere. The Load handler must run first, because it creates hs and sets gHTTPPort and
' gHomeseerPath, which TraySelection uses later. GetProperty reads the ini file again on each call
' instead of returning the globals set in Load.
Imports xapHTTPTray

Partial Friend Class xapWebControl
	Inherits System.Windows.Forms.Form

    Public bStatus As Boolean
    Dim bBusyWithReceivedMessage As Boolean

    ''' <summary>
    ''' Windows Forms needs an STA thread; Application.Run shows the default form instance, which
    ''' raises Load and then runs the message loop.
    ''' </summary>
    <STAThread()> _
    Public Shared Sub Main()
        System.Windows.Forms.Application.Run(My.Forms.xapWebControl)
    End Sub
	
	Public Sub xapWebControl_Load(ByVal eventSender As System.Object, ByVal eventArgs As System.EventArgs) Handles MyBase.Load
        ' On any error the handler logs it and resumes at the next statement, so one failed step
        ' does not stop the rest of startup.
        On Error GoTo ErrorHandler

        bBusyWithReceivedMessage = False
        gShutdown = False

        ' This must happen before any hs call below, since every setting read goes through it.
        hs = New xapHTTPTray.Application

        gThisComputer = hs.GetThisComputer
        gHomeseerPath = hs.GetAppPath

        ' Each setting drops every double quote (Chr(34)), so a stored value of "8024" in quotes
        ' becomes 8024; the third argument is the default value. UID is read before hs.Startup(Me)
        ' and the other settings after it.
        gXapUID = Replace(hs.GetIniSetting("WEBCONTROL", "UID", "FF.0025:00", "xapmcsWebControl.ini"), Chr(34), "")
        hs.Startup(Me)
        gHTTPPort = Replace(hs.GetIniSetting("WEBCONTROL", "HTTPPort", "8024", "xapmcsWebControl.ini"), Chr(34), "")
        gSMTPPort = Replace(hs.GetIniSetting("WEBCONTROL", "SMTPPort", "8025", "xapmcsWebControl.ini"), Chr(34), "")
        gHeaderLinks = Replace(hs.GetIniSetting("WEBCONTROL", "HeaderLinks", "xapmcsWebControl\Links.htm", "xapmcsWebControl.ini"), Chr(34), "")
        gTCPDebug = Replace(hs.GetIniSetting("WEBCONTROL", "TCPDebug", "0", "xapmcsWebControl.ini"), Chr(34), "")
        gDebug = Replace(hs.GetIniSetting("WEBCONTROL", "DebugLog", "0", "xapmcsWebControl.ini"), Chr(34), "")

        ' This runs only after every global above has been set.
        InitIO(0)

        hs.DeActivateTray("xapmcsWebControl")

        ' The form stays hidden; the user works through the tray menu and the web pages.
        Me.Visible = False

        Exit Sub
ErrorHandler:
        hsWritelogFile("xapmcsWebControl", "Main Load")
        Resume Next
    End Sub
    'Get a property
    Public Function GetProperty(ByVal sName As String) As Object
        ' LCase makes the match case-insensitive, and any name not listed returns an empty string
        ' instead of raising an error.
        Select Case LCase(sName)
            Case "pluginname"
                GetProperty = "xapmcsWebControl"
            Case "traylist"
                ' This holds five labels at indexes 0 to 4.
                Dim sTray(4) As String
                sTray(0) = "Status"
                sTray(1) = "TCP Comm"
                sTray(2) = "Messages"
                sTray(3) = "Help"
                sTray(4) = "Exit"
                GetProperty = sTray
            Case "xapsource"
                GetProperty = "branelor.WebControl"
            Case "instance"
                GetProperty = ""
            Case "xapuid"
                ' The value is read from the ini file each time, not taken from the global set in
                ' Load.
                GetProperty = Replace(hs.GetIniSetting("WEBCONTROL", "UID", "FF.0025:00", "xapmcsWebControl.ini"), Chr(34), "")
            Case "httpport"
                GetProperty = Replace(hs.GetIniSetting("WEBCONTROL", "HTTPPort", "8024", "xapmcsWebControl.ini"), Chr(34), "")
            Case "smtpport"
                GetProperty = Replace(hs.GetIniSetting("WEBCONTROL", "SMTPPort", "8025", "xapmcsWebControl.ini"), Chr(34), "")
            Case "headerlinks"
                GetProperty = Replace(hs.GetIniSetting("WEBCONTROL", "HeaderLinks", "xapmcsWebControl\Links.htm", "xapmcsWebControl.ini"), Chr(34), "")
            Case "tcpdebug"
                GetProperty = Replace(hs.GetIniSetting("WEBCONTROL", "TCPDebug", "0", "xapmcsWebControl.ini"), Chr(34), "")
            Case "debug"
                GetProperty = Replace(hs.GetIniSetting("WEBCONTROL", "DebugLog", "0", "xapmcsWebControl.ini"), Chr(34), "")
            Case "role"
                GetProperty = "Application"
            Case "roleform"
                GetProperty = "xapWebControl"
            Case "trayicon"
                Dim sIcon(1) As System.Drawing.Icon
                ' Index 0 and index 1 hold two different icons. Manifest resource names must match
                ' exactly, including the namespace prefix.
                sIcon(0) = GetEmbeddedIcon("xapmcsWebControl.xap1wire.ico")
                sIcon(1) = GetEmbeddedIcon("xapmcsWebControl.xap1wireActive.ico")
                GetProperty = sIcon
            Case Else
                'unsupported option
                GetProperty = ""
        End Select
    End Function
    'return an icon file embedded in this assembly
    Public Function GetEmbeddedIcon(ByVal strName As String) As Icon
        Dim MyAssembly As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()
        Return New Icon(MyAssembly.GetManifestResourceStream(strName))
    End Function
    'return a list of all embedded resources files
    Public Function GetListOfEmbeddedResources() As System.Array
        Dim MyAssembly As System.Reflection.Assembly = System.Reflection.Assembly.GetExecutingAssembly()
        Return MyAssembly.GetManifestResourceNames()
    End Function

    Public Sub SetInternalValue(ByVal sSection As String, ByVal sKey As String, ByVal sValue As String, ByVal sFile As String)
        ' Both tests ignore case, and writes for any other file or section are dropped.
        If (LCase(sFile) = LCase("xapmcsWebControl.ini")) And (LCase(sSection) = LCase("WEBCONTROL")) Then
            SetIniValue(sKey, sValue)
        End If
    End Sub

    Public Sub xAPMessage(ByVal oXapMessage As XapMessage)
        ReadMessage(oXapMessage)
    End Sub

    Public Sub TraySelection(ByVal iLine As Short)
        Select Case iLine
            Case 0
                ShellExecute(0, vbNullString, "Iexplore", "http://localhost:" & gHTTPPort & "\stat", vbNullString, 1)
            Case 1
                ShellExecute(0, vbNullString, "Iexplore", "http://localhost:" & gHTTPPort & "\stat", vbNullString, 1)
            Case 2
                ShellExecute(0, vbNullString, "Iexplore", "http://localhost:" & gHTTPPort & "\comm", vbNullString, 1)
            Case 3
                ShellExecute(0, vbNullString, "Iexplore", "http://localhost:" & gHTTPPort & "\mess", vbNullString, 1)
            Case 4
                ShellExecute(0, vbNullString, "Iexplore", gHomeseerPath & "\Docs\xapmcsWebControl\xapmcsWebControl.pdf", vbNullString, 1)
            ' The order matters: settings are saved and the ini cache flushed before hs is
            ' released, and End then stops the process at once.
            Case 5 'shutdown everything and Quit
                hs.HideTray()
                gShutdown = True
                SaveSensors()
                hs.FlushIniCache()
                hs = Nothing
                End
        End Select
    End Sub

    Public Function SendPage(ByVal oRequest As xapHTTPTray.Request, ByRef sPage As String) As String
        Dim sPageToSend As String
        sPageToSend = ""
        ' Only the first five characters are compared, case-sensitively, so "\stat?x=1" still gets
        ' the status page. Unmatched paths, including \help, return an empty string.
        Select Case Microsoft.VisualBasic.Left(sPage, 5)
            Case "\stat"
                sPageToSend = StatusASP.StatusPage(oRequest)
            Case "\comm"
                sPageToSend = MessageASP.CommPage(oRequest)
            Case "\mess"
                sPageToSend = MessageASP.MessagePage(oRequest)
            Case "\help"
        End Select
        SendPage = sPageToSend
    End Function

    Public Sub SMTPReceived(ByVal sMessage As String, ByVal sRemoteIP As String)
        SMTPEvent(sMessage, sRemoteIP)
    End Sub
End Class
