''' <summary>
''' Holds the state of one sensor addressed by host, module and sensor number. Per-channel arrays
''' hold each channel's function type, raw text value, change times, accept and reject flags, packed
''' index and reported number. The constructor picks channel 0's type from the sensor and module
''' numbers, then assigns the secondary channel types that type uses. Most named properties are
''' views over fixed sValue slots, with "1" read as true. SampleDate, Rate, Cum and History keep
''' sampling state, which Save turns into a semicolon-separated string and parses back.
''' </summary>
Friend Class Sensor

    Private sROM As String
    ''' <summary>
    ''' -1 means no sample has been taken yet, so the next SampleDate records 0 seconds instead of a
    ''' difference.
    ''' </summary>
    Private iDeltaSeconds As Integer
    Private bPresent As Boolean
    Private dSampleDate As Date
    Private sHostIP As String
    Private sSerialNumber As String
    Private nRate As Single
    Private iCum As Integer
    Private nHistory As Single
    Private iWebModule As Short
    Private sName As String
    Private sVersion As String
    ''' <summary>
    ''' Each per-channel array is declared with upper bound CHANNEL_LAST, so it has CHANNEL_LAST + 1
    ''' slots, indexed 0 to CHANNEL_LAST, and channel 0 holds the sensor's main type and value.
    ''' </summary>
    Private iFunctionType(CHANNEL_LAST) As Short
    Private sValue(CHANNEL_LAST) As String
    Private dLastChange(CHANNEL_LAST) As Date
    ''' <summary>
    ''' Written only by the LastChange setter, so until then each slot keeps the Date default.
    ''' </summary>
    Private dLastChangeLocal(CHANNEL_LAST) As Date
    Private sDisplay(CHANNEL_LAST) As String
    Private bReject(CHANNEL_LAST) As Boolean
    Private bAccept(CHANNEL_LAST) As Boolean
    Private iIndex(CHANNEL_LAST) As Integer
    Private nReportedValue(CHANNEL_LAST) As Single

    Private bPLC As Boolean

    Public Sub New(ByVal iHost As Short, ByVal sHost As String, ByVal iModule As Short, ByVal iSensor As Short)

        ' The host key is followed directly by the module and sensor numbers as decimal text, with
        ' no separator between them.
        sSerialNumber = CommPort.KeyFromIP(sHost) & CStr(iModule) & CStr(iSensor)
        sROM = "000000000000"
        sVersion = ""
        bPresent = False
        sHostIP = sHost
        iDeltaSeconds = -1
        dSampleDate = dDefaultDate
        iCum = 0
        nRate = 0
        nHistory = 0
        bPLC = False

        iWebModule = iHost

        Dim iChannel As Short
        Dim iNewType As Short
        Dim sModule As String

        sModule = CStr(iModule)

        For iChannel = 0 To CHANNEL_LAST
            iFunctionType(iChannel) = -1
            ' Packs host, module, sensor and channel into one number: host 0, module 2, sensor 3,
            ' channel 5 gives 1*4096 + 2*256 + 3*16 + 5 = 4661. Results stay distinct only while
            ' channel, sensor and module are each below 16.
            iIndex(iChannel) = (iHost + 1) * 4096 + iModule * 256 + iSensor * 16 + iChannel
            sValue(iChannel) = ""
            nReportedValue(iChannel) = 0
            ' Each change time starts one day before construction.
            dLastChange(iChannel) = DateAdd(DateInterval.DayOfYear, -1, Now)
            bAccept(iChannel) = False
            bReject(iChannel) = False

            ' Every channel starts as "0", so the "1"-based flags Present, ReversePolarity,
            ' EmailEnable and IsOn read False until set.
            sValue(iChannel) = "0"

        Next iChannel

        ' Sensor 0 is always jStatus, whatever the module. Otherwise the module number picks the
        ' type, and any module other than 0 to 6 gives jUser0.
        If iSensor = 0 Then
            iNewType = jStatus
        Else
            ' Compares the module number's decimal text against the MODULE_ constants.
            Select Case sModule
                Case MODULE_TEMPERATURE
                    iNewType = jTemperature
                Case MODULE_HUMIDITY
                    iNewType = jHumidity
                Case MODULE_ANALOG
                    iNewType = jVoltage
                Case MODULE_SWITCH
                    iNewType = jSwitch
                Case MODULE_RELAY
                    iNewType = jRelay
                Case MODULE_SETPOINT
                    iNewType = jSetpoint
                Case MODULE_VAR
                    iNewType = jIndex
                Case Else
                    iNewType = jUser0
            End Select
        End If
        ' Only channel 0 takes the main type; the other channels stay -1 unless a branch below
        ' assigns them.
        iFunctionType(0) = iNewType

        'Default...

        If iNewType = jTemperature Then
            ' Temperature, humidity and voltage differ only in their rate channel type; the other
            ' nine channels get the same types in all three branches.
            iFunctionType(CHANNEL_RATE) = jTemperatureRate
            iFunctionType(CHANNEL_DELTA) = jDelta
            iFunctionType(CHANNEL_SWITCH) = jSwitch
            iFunctionType(CHANNEL_SWITCH_LL) = jCHANNEL_SWITCH_LL
            iFunctionType(CHANNEL_SWITCH_UL) = jCHANNEL_SWITCH_UL
            iFunctionType(CHANNEL_BIAS) = jCHANNEL_BIAS
            iFunctionType(CHANNEL_FILTER) = jCHANNEL_FILTER
            iFunctionType(CHANNEL_RATE_FILTER) = jCHANNEL_RATE_FILTER
            iFunctionType(CHANNEL_LL_ON) = jCHANNEL_LL_ON
            iFunctionType(CHANNEL_UL_OFF) = jCHANNEL_UL_OFF
        ElseIf iNewType = jHumidity Then
            iFunctionType(CHANNEL_RATE) = jHumidityRate
            iFunctionType(CHANNEL_DELTA) = jDelta
            iFunctionType(CHANNEL_SWITCH) = jSwitch
            iFunctionType(CHANNEL_SWITCH_LL) = jCHANNEL_SWITCH_LL
            iFunctionType(CHANNEL_SWITCH_UL) = jCHANNEL_SWITCH_UL
            iFunctionType(CHANNEL_BIAS) = jCHANNEL_BIAS
            iFunctionType(CHANNEL_FILTER) = jCHANNEL_FILTER
            iFunctionType(CHANNEL_RATE_FILTER) = jCHANNEL_RATE_FILTER
            iFunctionType(CHANNEL_LL_ON) = jCHANNEL_LL_ON
            iFunctionType(CHANNEL_UL_OFF) = jCHANNEL_UL_OFF
        ElseIf iNewType = jVoltage Then
            iFunctionType(CHANNEL_RATE) = jVoltageRate
            iFunctionType(CHANNEL_DELTA) = jDelta
            iFunctionType(CHANNEL_SWITCH) = jSwitch
            iFunctionType(CHANNEL_SWITCH_LL) = jCHANNEL_SWITCH_LL
            iFunctionType(CHANNEL_SWITCH_UL) = jCHANNEL_SWITCH_UL
            iFunctionType(CHANNEL_BIAS) = jCHANNEL_BIAS
            iFunctionType(CHANNEL_FILTER) = jCHANNEL_FILTER
            iFunctionType(CHANNEL_RATE_FILTER) = jCHANNEL_RATE_FILTER
            iFunctionType(CHANNEL_LL_ON) = jCHANNEL_LL_ON
            iFunctionType(CHANNEL_UL_OFF) = jCHANNEL_UL_OFF
        ElseIf iNewType = jSwitch Then   'WattNode
            ' A switch's filter channel is typed as text.
            iFunctionType(CHANNEL_FILTER) = jText
            iFunctionType(CHANNEL_INVERT) = jCHANNEL_INVERT
        ElseIf iNewType = jRelay Then   'CAI
            iFunctionType(CHANNEL_LL_ON) = jCHANNEL_LL_ON
            iFunctionType(CHANNEL_UL_OFF) = jCHANNEL_UL_OFF
            iFunctionType(CHANNEL_INVERT) = jCHANNEL_INVERT
            iFunctionType(CHANNEL_DELAY) = jCHANNEL_DELAY
            iFunctionType(CHANNEL_EMAIL_ENABLE) = jCHANNEL_EMAIL_ENABLE
            iFunctionType(CHANNEL_EMAIL) = jCHANNEL_EMAIL
        ElseIf iNewType = jSetpoint Then
            ' Setpoints get only the two stage channels. jStatus, jIndex and jUser0 match no
            ' branch, so all their channels but 0 stay -1.
            iFunctionType(CHANNEL_STAGE1) = jStage1
            iFunctionType(CHANNEL_STAGE2) = jStage2
        End If
    End Sub

#Region "Pass Through Calibration"

    Public Property Name() As String
        Get
            Return sName
        End Get
        Set(ByVal Value As String)
            sName = Value
        End Set
    End Property

    Public Property isPLC() As Boolean
        Get
            Return bPLC
        End Get
        Set(ByVal Value As Boolean)
            bPLC = Value
        End Set
    End Property

    Public Property Version() As String
        Get
            Return sVersion
        End Get
        Set(ByVal Value As String)
            sVersion = Value
        End Set
    End Property

    Public Property Save() As String
        Get
            ' Writes five fields separated by semicolons: delta seconds, sample date, cum, rate
            ' and history, for example 45;<date>;3;0.5;7. CStr formats the date in the current
            ' culture, and the setter's IsDate and CDate parse it the same way.
            Return CStr(iDeltaSeconds) & ";" & CStr(dSampleDate) & ";" & CStr(iCum) & ";" & CStr(nRate) & ";" & CStr(nHistory)
        End Get
        Set(ByVal Value As String)
            Dim aSnapShot() As String

            aSnapShot = Split(Value, ";")
            ' Forces exactly five fields: a shorter string leaves the missing ones as Nothing, and
            ' fields past the fifth are dropped.
            ReDim Preserve aSnapShot(4)

            ' Restoring -1 here makes the next SampleDate record 0 seconds again.
            iDeltaSeconds = MakeNumber(aSnapShot(0))
            ' Text that IsDate rejects, including a missing field, falls back to dDefaultDate.
            dSampleDate = If(IsDate(aSnapShot(1)), CDate(aSnapShot(1)), dDefaultDate)
            iCum = CInt(MakeNumber(aSnapShot(2)))
            nRate = MakeNumber(aSnapShot(3))
            nHistory = MakeNumber(aSnapShot(4))
        End Set
    End Property

    Public Property Email() As String
        Get
            Return sValue(CHANNEL_EMAIL)
        End Get
        Set(ByVal Value As String)
            sValue(CHANNEL_EMAIL) = Value
        End Set
    End Property

    Public Property Delay() As String
        Get
            Return sValue(CHANNEL_DELAY)
        End Get
        Set(ByVal Value As String)
            sValue(CHANNEL_DELAY) = Value
        End Set
    End Property

    Public Property ROM() As String
        Get
            Return sROM
        End Get
        Set(ByVal Value As String)
            sROM = Value
        End Set
    End Property

    Default Public Property LastChange(ByVal iChannel As Short) As Date
        Get
            ' As the Default property, sensor(ch) reads or writes this channel's change time.
            Return dLastChange(iChannel)
        End Get
        Set(ByVal Value As Date)
            ' The setter drops channels above CHANNEL_LAST without error; the getter has no such
            ' check.
            If iChannel <= CHANNEL_LAST Then
                dLastChange(iChannel) = Value
                ' Stores the local clock time of the update beside the given time, which
                ' LastChangeLocal returns.
                dLastChangeLocal(iChannel) = Now
            End If
        End Set
    End Property

    Public ReadOnly Property LastChangeLocal(ByVal iChannel As Short) As Date
        Get
            Return dLastChangeLocal(iChannel)
        End Get
    End Property

    Public Property SampleDate() As Date
        Get
            Return dSampleDate
        End Get
        Set(ByVal Value As Date)
            Dim iNewSeconds As Integer

            ' For switches and relays, the rate is reset when the current hour differs from the
            ' previous sample's hour. Only the hour is compared, so the same hour on a different
            ' day does not reset it.
            If (iFunctionType(0) = jRelay) Or (iFunctionType(0) = jSwitch) Then
                If Hour(Now) <> Hour(dSampleDate) Then
                    nRate = 0
                End If
            End If

            ' While iDeltaSeconds is -1 the sample records 0. After that it is the seconds since
            ' the previous sample: 10:00:00 then 10:00:45 gives 45.
            If iDeltaSeconds >= 0 Then
                iNewSeconds = CInt(DateDiff("s", dSampleDate, Value))
            Else
                iNewSeconds = 0
            End If
            iDeltaSeconds = iNewSeconds
            ' The old date has to be read above before it is replaced here, or the difference
            ' would always be 0.
            dSampleDate = Value
        End Set
    End Property

    Public Property EmailEnable() As Boolean
        Get
            ' Only the exact text "1" counts as enabled.
            Return (sValue(CHANNEL_EMAIL_ENABLE) = "1")
        End Get
        Set(ByVal Value As Boolean)
            sValue(CHANNEL_EMAIL_ENABLE) = BooleanTo01(Value)
        End Set
    End Property

    Public Property Accept(ByVal iChannel As Short) As Boolean
        Get
            ' Accept, Reject, Calibration and Index do no channel check, so callers must pass 0 to
            ' CHANNEL_LAST.
            Return bAccept(iChannel)
        End Get
        Set(ByVal Value As Boolean)
            bAccept(iChannel) = Value
        End Set
    End Property

    Public Property Reject(ByVal iChannel As Short) As Boolean
        Get
            Return bReject(iChannel)
        End Get
        Set(ByVal Value As Boolean)
            bReject(iChannel) = Value
        End Set
    End Property

    Public Property serialNumber() As String
        Get
            Return sSerialNumber
        End Get
        Set(ByVal Value As String)
            sSerialNumber = Value
        End Set
    End Property


    Public Property FunctionType(ByVal iChannel As Short) As Short
        Get
            Return iFunctionType(iChannel)
        End Get
        Set(ByVal Value As Short)
            If iChannel <= CHANNEL_LAST Then
                ' Types above CHANNEL_LAST are ignored, so the constructor's defaults can be
                ' overridden only within range.
                iFunctionType(iChannel) = Value
            End If
        End Set
    End Property

    Public ReadOnly Property DeltaSeconds() As Integer
        Get
            Return iDeltaSeconds
        End Get
    End Property

    Public Property Value(ByVal iChannel As Short) As String
        Get
            Return sValue(iChannel)
        End Get
        Set(ByVal Value As String)
            If iChannel <= CHANNEL_LAST Then
                sValue(iChannel) = Value
                ' For a setpoint, the bias channel is copied into channel 0. That is also the slot
                ' Present reads.
                If (iFunctionType(0) = jSetpoint) And (iChannel = CHANNEL_BIAS) Then
                    sValue(0) = Value
                End If
            End If
        End Set
    End Property
    Public Property ReportedValue(ByVal iChannel As Short) As Single
        Get
            ' Holds a number separate from the text in sValue; setting one does not change the
            ' other.
            Return nReportedValue(iChannel)
        End Get
        Set(ByVal Value As Single)
            If iChannel <= CHANNEL_LAST Then
                nReportedValue(iChannel) = Value
            End If
        End Set
    End Property


    Public Property Display(ByVal iChannel As Short) As String
        Get
            ' Renders from the channel's function type and raw value through FormatHTML.
            Return xAPModule.FormatHTML(iFunctionType(iChannel), sValue(iChannel), "")
        End Get
        Set(ByVal Value As String)
            If iChannel <= CHANNEL_LAST Then
                sDisplay(iChannel) = Value
            End If
        End Set
    End Property

    Public Property Calibration(ByVal iChannel As Short) As String
        Get
            ' Uses the same sValue slots as Value but skips both the channel bound check and the
            ' setpoint bias copy into channel 0.
            Return sValue(iChannel)
        End Get
        Set(ByVal Value As String)
            sValue(iChannel) = Value
        End Set
    End Property

    Public Property Index(ByVal iChannel As Short) As Integer
        Get
            ' Starts as the packed host, module, sensor and channel number from the constructor
            ' unless overwritten here.
            Return iIndex(iChannel)
        End Get
        Set(ByVal Value As Integer)
            iIndex(iChannel) = Value
        End Set
    End Property

    Public Property WebModule() As Short
        Get
            Return iWebModule
        End Get
        Set(ByVal Value As Short)
            iWebModule = Value
        End Set
    End Property

    Public Property HostIP() As String
        Get
            Return sHostIP
        End Get
        Set(ByVal Value As String)
            sHostIP = Value
        End Set
    End Property

    Public Property Delta() As String
        Get
            ' This shares its slot with IsOn for any stage other than STAGE_1.
            Return sValue(CHANNEL_DELTA)
        End Get
        Set(ByVal Value As String)
            sValue(CHANNEL_DELTA) = Value
        End Set
    End Property

    Public Property RateWeight() As Single
        Get
            ' Parses the rate filter channel's text with MakeNumber, so Value and RateWeight read
            ' and write the same slot.
            Return CSng(MakeNumber(sValue(CHANNEL_RATE_FILTER)))
        End Get
        Set(ByVal Value As Single)
            sValue(CHANNEL_RATE_FILTER) = CStr(Value)
        End Set
    End Property

    Public Property History() As Single
        Get
            Return nHistory
        End Get
        Set(ByVal Value As Single)
            nHistory = Value
        End Set
    End Property

    Public Property Rate() As Single
        Get
            ' Zeroed by the SampleDate setter for switches and relays when the hour changes; saved
            ' and restored through Save.
            Return nRate
        End Get
        Set(ByVal Value As Single)
            nRate = Value
        End Set
    End Property

    Public Property Cum() As Integer
        Get
            ' Part of the Save snapshot, read back through CInt(MakeNumber(...)).
            Return iCum
        End Get
        Set(ByVal Value As Integer)
            iCum = Value
        End Set
    End Property

    Public Property ReversePolarity() As Boolean
        Get
            Return (sValue(CHANNEL_INVERT) = "1")
        End Get
        Set(ByVal Value As Boolean)
            sValue(CHANNEL_INVERT) = BooleanTo01(Value)
        End Set
    End Property

    Public Property Present() As Boolean
        Get
            ' Reads channel 0, the same slot that holds the main value and, for setpoints, the
            ' copied bias.
            Return (sValue(0) = "1")
        End Get
        Set(ByVal Value As Boolean)
            sValue(0) = BooleanTo01(Value)
        End Set
    End Property

    Public Property IsOn(ByVal iStage As Short) As Boolean
        Get
            ' Any stage other than STAGE_1 selects CHANNEL_STAGE2, in both the getter and the
            ' setter.
            If iStage = STAGE_1 Then
                Return (sValue(CHANNEL_STAGE1) = "1")
            Else
                Return (sValue(CHANNEL_STAGE2) = "1")
            End If
        End Get
        Set(ByVal Value As Boolean)
            If iStage = STAGE_1 Then
                sValue(CHANNEL_STAGE1) = BooleanTo01(Value)
            Else
                sValue(CHANNEL_STAGE2) = BooleanTo01(Value)
            End If
        End Set
    End Property
#End Region

End Class
