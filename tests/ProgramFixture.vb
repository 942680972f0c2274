<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Starts the program once for all tests, as a user runs it: two board stand-ins (the XML kind on
''' 127.0.0.2, the HTML kind on 127.0.0.3), a run folder holding the INI files, and the hidden
''' form's Load, which starts the host and InitIO.
''' </summary>
Public Class ProgramFixture

    Public Const XmlHost As String = "127.0.0.2"
    Public Const HtmlHost As String = "127.0.0.3"
    Public Const XmlKey As String = "12700_2_______"
    Public Const HtmlKey As String = "12700_3_______"
    Public ReadOnly RunFolder As String = Path.Combine(Path.GetTempPath(), "xapmcsWebControl.Tests")
    Public ReadOnly Wire As New XapWire
    Friend ReadOnly Form As xapWebControl
    ' The log as the start left it.
    Public ReadOnly StartLog() As String

    Public Sub New()
        If Directory.Exists(RunFolder) Then Directory.Delete(RunFolder, True)
        Directory.CreateDirectory(Path.Combine(RunFolder, "Config"))
        File.WriteAllText(Path.Combine(RunFolder, "Config", "xapmcsWebControl.ini"),
            "[WEBCONTROL]" & vbCrLf & "HostIP0=""" & XmlHost & """" & vbCrLf & "HostIP1=""" & HtmlHost & """" & vbCrLf &
            "HTTPPort=""18024""" & vbCrLf & "SMTPPort=""18025""" & vbCrLf & "SimulateInterval=""1""" & vbCrLf & "DebugLog=""""" & vbCrLf &
            "[" & XmlKey & "01]" & vbCrLf & "NAME=Outside" & vbCrLf & "ACCEPT=1;1;0;0" & vbCrLf &
            "[" & HtmlKey & "41]" & vbCrLf & "NAME=Pump" & vbCrLf & "ACCEPT=1;0;0;0" & vbCrLf &
            "[" & HtmlKey & "36]" & vbCrLf & "VALUE=1;0;0;0" & vbCrLf)
        File.WriteAllText(Path.Combine(RunFolder, "Config", "branelorXap.ini"),
            "[Interface]" & vbCrLf & "ListenPort=13640" & vbCrLf & "SendAddress=127.0.0.1" & vbCrLf & "SendPort=13639" & vbCrLf)
        Environment.CurrentDirectory = RunFolder
        Call New WebControlBoard.Board(XmlHost, 80, "xml").Start()
        Call New WebControlBoard.Board(HtmlHost, 80, "html").Start()
        Form = New xapWebControl
        Form.xapWebControl_Load(Form, EventArgs.Empty)
        StartLog = File.ReadAllLines(Path.Combine(RunFolder, "Data", "xapmcsWebControl.txt"))
    End Sub

    ''' <summary>
    ''' Sets readings of a board stand-in through its own URL, "ts1=20&amp;ip1=1".
    ''' </summary>
    Public Shared Sub SetBoard(ByVal sHost As String, ByVal sQuery As String)
        Call New WebClient().DownloadString("http://" & sHost & "/standin?" & sQuery)
    End Sub

    Public Shared Function BoardPage(ByVal sHost As String, ByVal sPath As String) As String
        Return New WebClient().DownloadString("http://" & sHost & sPath)
    End Function

    ''' <summary>
    ''' A page as the host asks the form for it, with the posted fields "name=value&amp;...".
    ''' </summary>
    Friend Function Page(ByVal sPath As String, Optional ByVal sFields As String = "") As String
        Return Form.SendPage(New xapHTTPTray.Request(sFields), sPath)
    End Function

    Public Shared Function WaitUntil(ByVal oCondition As Func(Of Boolean), Optional ByVal iSeconds As Integer = 10) As Boolean
        Dim dEnd As Date = Now.AddSeconds(iSeconds)
        Do Until oCondition()
            If Now > dEnd Then Return False
            Threading.Thread.Sleep(100)
        Loop
        Return True
    End Function

End Class

<CollectionDefinition("Program")>
Public Class ProgramCollection
    Implements ICollectionFixture(Of ProgramFixture)
End Class

''' <summary>
''' The other end of the program's xAP: it hears what the program sends and sends to it.
''' </summary>
Public Class XapWire

    Private ReadOnly oReceived As New List(Of String)
    Private ReadOnly oSocket As New UdpClient(New IPEndPoint(IPAddress.Loopback, 13639))

    Public Sub New()
        Dim oThread As New Threading.Thread(Sub()
                                                Dim oFrom As IPEndPoint = Nothing
                                                Do
                                                    Dim sText As String = Encoding.ASCII.GetString(oSocket.Receive(oFrom))
                                                    SyncLock oReceived
                                                        oReceived.Add(sText)
                                                    End SyncLock
                                                Loop
                                            End Sub)
        oThread.IsBackground = True
        oThread.Start()
    End Sub

    Public Sub Clear()
        SyncLock oReceived
            oReceived.Clear()
        End SyncLock
    End Sub

    Public Sub Send(ByVal sClass As String, ByVal sTarget As String, ByVal sBlocks As String)
        Dim b() As Byte = Encoding.ASCII.GetBytes("xap-header" & vbLf & "{" & vbLf & "v=12" & vbLf & "hop=1" & vbLf & "uid=FF.9999:00" & vbLf &
            "class=" & sClass & vbLf & "source=test.wire.one" & vbLf & "target=" & sTarget & vbLf & "}" & vbLf & sBlocks)
        oSocket.Send(b, b.Length, New IPEndPoint(IPAddress.Loopback, 13640))
    End Sub

    ''' <summary>
    ''' The messages heard so far that hold every one of the texts.
    ''' </summary>
    Public Function Heard(ByVal ParamArray sTexts() As String) As List(Of String)
        Heard = New List(Of String)
        SyncLock oReceived
            For Each sMessage As String In oReceived
                If Array.TrueForAll(sTexts, Function(s) sMessage.Contains(s)) Then Heard.Add(sMessage)
            Next
        End SyncLock
    End Function

    Public Function WaitFor(ByVal ParamArray sTexts() As String) As String
        ProgramFixture.WaitUntil(Function() Heard(sTexts).Count > 0, 5)
        Dim oFound As List(Of String) = Heard(sTexts)
        Return If(oFound.Count > 0, oFound(0), "")
    End Function

End Class

''' <summary>
''' The tests of the program, all on the one started by ProgramFixture.
''' </summary>
<Collection("Program")>
Public MustInherit Class ProgramTests

    Protected Const XmlHost As String = ProgramFixture.XmlHost
    Protected Const HtmlHost As String = ProgramFixture.HtmlHost
    Protected Const XmlKey As String = ProgramFixture.XmlKey
    Protected Const HtmlKey As String = ProgramFixture.HtmlKey
    Protected ReadOnly oProgram As ProgramFixture

    Protected Sub New(ByVal oFixture As ProgramFixture)
        oProgram = oFixture
        oProgram.Wire.Clear()
    End Sub

    Protected Shared Function Reading(ByVal sKey As String, Optional ByVal iChannel As Short = 0) As Single
        Return CSng(MakeNumber(SensorDictionary(sKey).Value(iChannel)))
    End Function

    ''' <summary>
    ''' One poll of a host, as PollTimer asks for it.
    ''' </summary>
    Protected Shared Sub Poll(ByVal sHost As String)
        CommPort.GetSensorData(New SensorQueue With {.RequestType = RequestTypes.Polling, .HostIP = sHost})
    End Sub

End Class
