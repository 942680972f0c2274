Option Strict Off
Option Explicit On

''' <summary>
''' Polls the hosts in SensorCollection. The timer fires at most every 15 seconds and counts down
''' iPollCounter to cover longer PollInterval values.
''' </summary>
Public Class PollTimer

    Private WithEvents ServerTimer As System.Timers.Timer

    Private iPollInterval As Integer
    Private iPollCounter As Integer
    Private sPollKey As String
    Private oSensorCollection As Collection
    Private dLastTime As Date
    Private oStopwatch As Stopwatch

    Public Sub New()
        MyBase.New()
        'initialize the queues to nothing

        oStopwatch = New Stopwatch
        ' The timer is created stopped and only runs once Start is called.
        ServerTimer = New Timers.Timer
        With ServerTimer
            .Stop()
            .Interval = 60000
        End With
        iPollCounter = 0
        iPollInterval = 60000
        sPollKey = ""
        SensorCollection = Nothing
        dLastTime = dDefaultDate

    End Sub


    Private Sub Class_Terminate_Renamed()
        'disable timer before shutting down in case it is still
        'turned on and ready to collide with freed memory....

        If ServerTimer IsNot Nothing Then

            ServerTimer.Stop()
        End If
        ServerTimer = Nothing
        SensorCollection = Nothing
        oStopwatch = Nothing

    End Sub

    Public Property PollInterval() As Integer
        Get
            'DOM: PollInterval gets or sets the Polling interval in milliseconds
            PollInterval = iPollInterval

        End Get
        Set(ByVal value As Integer)
            iPollInterval = value

        End Set
    End Property
    Public Property PollKey() As String
        Get

            PollKey = sPollKey

        End Get
        Set(ByVal value As String)

            sPollKey = value

        End Set
    End Property
    Public Property SensorCollection() As Collection
        Get
            SensorCollection = oSensorCollection

        End Get
        Set(ByVal value As Collection)
            oSensorCollection = value

        End Set
    End Property
    ''' <summary>
    ''' Leaves ServerTimer as Nothing, so Start fails on this instance afterwards.
    ''' </summary>
    Public Sub ReleaseTimer()
        'This is called often... used when changes are
        'being made that require RAM adjustments based on
        'databases (i.e. changes to device list)
        ServerTimer.Stop()
        oSensorCollection = Nothing
        ServerTimer = Nothing
    End Sub
    '================================================================================
    Public Sub Start()

        'DOM: Start initializes the timer delay and starts it
        'it is called right after object is created

        'The timer will be disabled as new poll intervals are chosen.
        'the minimum interval is 15 seconds

        Dim iInterval As Integer
        With ServerTimer

            ' A PollInterval of 0 leaves the timer disabled. Example: 45000 gives 15000 ms ticks
            ' with the counter at 2, so the poll happens on the third tick.
            iInterval = iPollInterval Mod 15000
            If iInterval = 0 Then
                If iPollInterval <> 0 Then
                    ' One is subtracted because the tick that reaches zero is itself one of the 15
                    ' second slices.
                    iPollCounter = Int(iPollInterval / 15000) - 1
                    .Interval = 15000
                    .Enabled = True

                End If
            Else
                .Interval = iInterval
                .Enabled = True
                iPollCounter = Int(iPollInterval / 15000)
            End If
            oStopwatch.Start()
        End With

    End Sub
    '================================================================================
    Private Sub ServerTimer_Tick(ByVal sender As Object, ByVal eventArgs As EventArgs) Handles ServerTimer.Elapsed
        On Error GoTo EH

        'DOM: ServerTimer_Tick processes each timer tick

        Dim iInterval As Integer
        'check the current counter. It counts down until it reaches 0.

        If DebugLog Then Call hsWritelog("xapmcsWebControlDebug", "PollTimer " & sPollKey & ", Count=" & CStr(iPollCounter))

        ' While setup changes are happening, ticks neither count down nor poll. The timer keeps
        ' running.
        If gSetupChangesHappening Then
            Exit Sub
        End If

        If iPollCounter > 0 Then
            iPollCounter -= 1

            If iPollInterval < 15000 Then
                'set the interval to whatever is left to make
                '.. the whole poll interval
                iInterval = iPollInterval
            Else
                iInterval = 15000
            End If
            ServerTimer.Interval = iInterval

        Else

            iInterval = iPollInterval Mod 15000
            If iInterval = 0 Then
                iInterval = 15000
                iPollCounter = Int(iPollInterval / 15000) - 1
            Else
                iPollCounter = Int(iPollInterval / 15000)

            End If

            With oStopwatch

                ' Polls only if more than half the interval has passed since the last poll.
                ' Example: with 60000 ms, more than 30000 ms must have elapsed.
                If .ElapsedMilliseconds > (iPollInterval / 2) Then
                    .Reset()
                    .Start()
                    dLastTime = Now
                    ' Disabling and re-enabling restarts the countdown from now with the new
                    ' interval.
                    ServerTimer.Enabled = False
                    ServerTimer.Interval = iInterval
                    ServerTimer.Enabled = True
                    PollHosts()
                End If
            End With
        End If
        Exit Sub
EH:
        Call hsWritelog("xapmcsWebControl", "PollTimer")
        ' After logging, execution continues with the next statement instead of leaving the
        ' handler.
        Resume Next

    End Sub
    Private Sub PollHosts()

        Dim oHost As Sensor

        Dim oQueue As SensorQueue
        Dim oItem As Object
        Dim sHostIP As String


        ' With no collection or an empty one, no host is polled, but ComputeDeltaSensors still
        ' runs.
        If oSensorCollection IsNot Nothing Then
            If oSensorCollection.Count > 0 Then

                For Each oItem In oSensorCollection

                    oQueue = New SensorQueue
                    oQueue.RequestType = RequestTypes.Polling
                    ' Each item is a host IP and is also used as the HostDictionary key.
                    oQueue.HostIP = oItem

                    If oQueue IsNot Nothing Then

                        Call CommPort.GetSensorData(oQueue)
                    End If


                    If HostDictionary.ContainsKey(oItem) Then
                        'Only update lastchangelocal if the state change is within the expected sample period
                        'if it isn't, assume that the timer stopped taking samples during an unmonitored condition
                        'set the state to unknown on the main device, the children will be handled below
                        oHost = HostDictionary(oItem)
                        ' The limit is in seconds, so it equals ten poll intervals. Example: 60000
                        ' ms gives 600 s.
                        If DateDiff("s", oHost.LastChangeLocal(0), Now) > (iPollInterval / 100) Then
                            sHostIP = oHost.HostIP
                            ' The event is broadcast only on the change from present to absent, so
                            ' it is sent once per silence.
                            If oHost.Present Then
                                oHost.Present = False
                                oHost.Value(0) = 0
                                Call hs.SendXap("", "xAPBSC.event", "input.state", IncludeContent(oHost, 0, False), oHost.Name & "." & oHost.serialNumber & "." & Replace(DeviceTypeName(oHost.FunctionType(0)), " ", ""), uID(ToLongHex(oHost.Index(0))))
                            End If
                        End If
                    End If

                Next
            End If
        End If

        Call CommPort.ComputeDeltaSensors()
        oQueue = Nothing

    End Sub

End Class
