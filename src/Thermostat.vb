' Models one thermostat device. It holds a setpoint with its allowed range and step. It renders
' that range as an HTML dropdown and as a Text/Level value list, and it pushes setpoint-derived
' limits to the input module named by Input1. When gSimulateInterval is positive at construction,
' a repeating timer drives a two-stage on/off controller: each tick reads the input sensor's value
' and rate, recomputes the band nLL/nUL from the setpoint and delta, then runs Stage1 before
' Stage2. The stages get the band and the device's own sensor through fields that the tick must
' set first, and Stage2 depends on the stage 1 switch time stored on that sensor.
#Region "Imports"
Imports System
Imports System.Timers
Imports System.Threading
#End Region

<System.Runtime.InteropServices.ComVisible(False)> Public Class Thermostat
#Region "Declaration"
#Region "Class Varibles"
    ''' <summary>
    ''' Lower end of the setpoint list; SetpointPulldown and BSCValues both start stepping from
    ''' here.
    ''' </summary>
    Dim nSetpointMin As Single
    Dim nSetpointMax As Single
    ''' <summary>
    ''' Step between listed setpoints and also the half-width of the control band. A delta of zero
    ''' or below, or a minimum at or above the maximum, makes both lists treat the range as
    ''' unusable. A negative delta also puts nLL above nUL, which sends Stage1 and Stage2 into their
    ''' reverse branch.
    ''' </summary>
    Dim nSetpointDelta As Single
    Dim nSetpoint As Single
    ''' <summary>
    ''' Two output slots, index 0 and 1, reached through the default Output property.
    ''' </summary>
    Dim sOutput() As String
    ''' <summary>
    ''' Input1 names the controlling input: its first letter (T, H or A, in any case) picks the
    ''' module type and its last character picks which module of that type.
    ''' </summary>
    Dim sInput1, sInput2 As String
    Dim nInputRate As Single
    ''' <summary>
    ''' Seconds that stage 1 must have held its state before Stage2 may turn on; it is also the
    ''' horizon in seconds for the Stage2 forecast.
    ''' </summary>
    Dim nStageDelay As Single
    Dim iIndex As Short
    ''' <summary>
    ''' Device address; its first 14 characters form the prefix that the input modules' dictionary
    ''' keys share.
    ''' </summary>
    Dim sSerial As String
#End Region

#Region "Simulation Timer Varibles"
    ''' <summary>
    ''' Control band written by each timer tick before Stage1 and Stage2 read it.
    ''' </summary>
    Dim nUL, nLL As Single
    Dim WithEvents SimulateTimer As System.Timers.Timer
    ''' <summary>
    ''' The device's own sensor, fetched again from SensorDictionary on each tick; both stages read
    ''' and write its on/off states and switch times through it.
    ''' </summary>
    Dim oSensorMe As Sensor
#End Region

#Region "Constants"
    ''' <summary>
    ''' Decision codes for the stages. CONTROL_NOCHANGE equals the default of a Short, so a decision
    ''' that is never assigned means no change.
    ''' </summary>
    Const CONTROL_NOCHANGE As Short = 0
    Const CONTROL_TURNOFF As Short = 1
    Const CONTROL_TURNON As Short = 2
#End Region
#End Region

#Region "Intialization"
    '*******************************************************************************
    '*  Name:     New
    '*  Inputs:        
    '*              ByVal sAddress As String - Device address
    '*              
    '*  Outputs:         None
    '*  Action:     Class initialization
    '*******************************************************************************
    Public Sub New(ByVal sAddress As String)
        MyBase.New()
        ' ReDim with upper bound 1 gives the two slots 0 and 1.
        ReDim sOutput(1)
        ' The index is the numeric value of the address's last character: an address ending in 7
        ' gives 7, and a non-digit gives 0.
        iIndex = Microsoft.VisualBasic.Val(Right(sAddress, 1))
        sSerial = sAddress
        nSetpointMin = 60.0
        nSetpointMax = 80.0
        nSetpointDelta = 1.0
        nSetpoint = 70.0
        sOutput(1) = ""
        sOutput(0) = ""
        sInput1 = ""
        sInput2 = ""
        nInputRate = 0.0
        nStageDelay = 600.0
        SimulateTimer = New System.Timers.Timer
        With SimulateTimer
            .AutoReset = True
            ' The timer is always created, but it is only started when the global interval, given
            ' in seconds, is positive: 2 becomes 2000 ms. The interval is read only here, and
            ' AutoReset makes the timer fire repeatedly.
            If gSimulateInterval > 0 Then
                .Interval = gSimulateInterval * 1000
                .Start()
            End If
        End With
    End Sub
#End Region

#Region "Setpoint Properties"
    Property SetpointMin() As Single
        Get
            SetpointMin = nSetpointMin
        End Get
        Set(ByVal Value As Single)
            nSetpointMin = Value
        End Set
    End Property
    Property SetpointMax() As Single
        Get
            SetpointMax = nSetpointMax
        End Get
        Set(ByVal Value As Single)
            nSetpointMax = Value
        End Set
    End Property
    Property SetpointDelta() As Single
        Get
            SetpointDelta = nSetpointDelta
        End Get
        Set(ByVal Value As Single)
            nSetpointDelta = Value
        End Set
    End Property
    Property Setpoint() As Single
        Get
            Setpoint = nSetpoint
        End Get
        Set(ByVal Value As Single)
            nSetpoint = Value
        End Set
    End Property
#End Region


    ''' <summary>
    ''' Indexed by stage 0 or 1; any other index falls outside the two-slot array and throws.
    ''' </summary>
    Default Property Output(ByVal iStage As Short) As String
        Get
            Output = sOutput(iStage)
        End Get
        Set(ByVal Value As String)
            sOutput(iStage) = Value
        End Set
    End Property
    Property Input1() As String
        Get
            Input1 = sInput1
        End Get
        Set(ByVal sID As String)
            sInput1 = sID
        End Set
    End Property
    Property Input2() As String
        Get
            Input2 = sInput2
        End Get
        Set(ByVal sID As String)
            sInput2 = sID
        End Set
    End Property
    Property InputRate() As Single
        Get
            InputRate = nInputRate
        End Get
        Set(ByVal nRate As Single)
            nInputRate = nRate
        End Set
    End Property
    Property StageDelay() As Single
        Get
            StageDelay = nStageDelay
        End Get
        Set(ByVal Value As Single)
            nStageDelay = Value
        End Set
    End Property
    Property Index() As Short
        Get
            Index = iIndex
        End Get
        Set(ByVal iNewIndex As Short)
            iIndex = iNewIndex
        End Set
    End Property

#Region "SetPointPulldown"
    ''' <summary>
    ''' Builds an HTML select listing the setpoints from nSetpointMin up to nSetpointMax in steps of
    ''' nSetpointDelta, and marks the entry that matches the current setpoint. On a runtime error it
    ''' logs under PLUGIN_NAME and returns without a value.
    ''' </summary>
    Function SetpointPulldown(ByVal sName As String) As String

        '10:
        On Error GoTo L1
        '20:
        Dim bNoRange As Boolean
        Dim nSlider, nMax As Single
        Dim sSetpoint As String
        Dim sSlider As String

        Dim sOut As New FastString

        '30:
        sOut.Add("<select class='formdropdown' name='" & sName & "' size='1' onchange='SetpointSubmit(this)'>")
        nSlider = nSetpointMin
        ' The setpoint and each slider value are compared as rounded text, so steps that drift in
        ' floating point still match the current setpoint.
        sSetpoint = System.Math.Round(nSetpoint, Significant_Digits(jSetpoint))
        bNoRange = nSetpointDelta <= 0 Or nSetpointMin >= nSetpointMax
        ' Half a step of slack above the maximum keeps the last value in the list despite float
        ' accumulation. With 60 to 80 by 1, nMax is 80.5 and the list holds 60 through 80, which
        ' is 21 entries.
        nMax = nSetpointMax + nSetpointDelta * 0.5
        Do Until nSlider > nMax
            sSlider = System.Math.Round(nSlider, Significant_Digits(jSetpoint))
            If sSlider = sSetpoint Then
                '80:      
                sOut.Add("<option selected='")
                '90:
            Else
                '100:
                sOut.Add("<option value='")
                '110:
            End If
            '120:
            sOut.Add(sSlider)
            '130:
            sOut.Add("'>")
            '140:
            sOut.Add(sSlider)
            '150:
            sOut.Add("</option>")
            ' With no usable range the slider jumps past nSetpointMax instead of stepping, so it
            ' never steps by a zero or negative delta.
            If bNoRange Then
                nSlider = nSetpointMax + 1
            Else
                nSlider = nSlider + nSetpointDelta
            End If

        Loop

        '170:
        sOut.Add("</select>")
        '190:
        SetpointPulldown = sOut.Value
        '180:
        sOut = Nothing
L0:     '210:
        Exit Function
L1:     '220:
        ' The error is logged with the function name, and Resume L0 ends the function.
        Call hsWritelog(PLUGIN_NAME, "SetpointPulldown")
        '230:
        Resume L0
    End Function

#End Region

    ''' <summary>
    ''' Stores a new setpoint and announces the device's state over xAP when its first function is
    ''' accepted. It then recomputes the band and writes it, corrected for bias, to the input module
    ''' named by Input1. The setpoint is stored before any lookup, so it changes even when no
    ''' matching input module exists.
    ''' </summary>
    Sub SetpointChange(ByVal sNewSetpoint As String)
        Dim sLL, sUL As String
        Dim nSetpointLL, nSetpointUL As Single
        Dim sInputSerial, sType, sCount, sBSCSerial As String
        Dim oSensor As Sensor

        ' Save the new Setpoint value
        nSetpoint = MakeNumber(sNewSetpoint)

        ' Get the Setpoint  Upper and Lower limits and save
        oSensor = SensorDictionary.Item(sSerial)
        ' The event is sent before the input type is checked, so it goes out even when Input1
        ' names no known type.
        If oSensor.Accept(0) Then
            With hs
                .SendXap("", "xAPBSC.event", "output.state", IncludeContent(oSensor, 0, False), oSensor.Name & _
                         "." & oSensor.serialNumber & "." & Replace(DeviceTypeName(oSensor.FunctionType(0)), " ", ""), uID(ToLongHex(oSensor.Index(0))))
            End With
        End If
        ' For example, setpoint 70 and delta 1 give LL 69 and UL 71. Each limit is then shifted by
        ' the input sensor's bias, so 0.5 gives 68.5 and 70.5.
        nSetpointLL = System.Math.Round(nSetpoint - nSetpointDelta, 1)
        nSetpointUL = System.Math.Round(nSetpoint + nSetpointDelta, 1)

        sType = UCase(Left(sInput1, 1))
        sCount = UCase(Right(sInput1, 1))
        ' The input key is the device's 14-character address prefix, then the module-type code,
        ' then Input1's last character.
        sBSCSerial = Left(sSerial, 14)
        If sType = "T" Then
            ' Temperature
            sInputSerial = sBSCSerial & MODULE_TEMPERATURE & sCount
            If SensorDictionary.ContainsKey(sInputSerial) Then
                oSensor = SensorDictionary.Item(sInputSerial)
                sLL = nSetpointLL - MakeNumber(oSensor.Value(CHANNEL_BIAS))
                sUL = nSetpointUL - MakeNumber(oSensor.Value(CHANNEL_BIAS))
                ' Only the temperature path also passes the input sensor's ROM value.
                SetTemperatureLimit(sInputSerial, sLL, sUL, oSensor.ROM)
                oSensor = Nothing
            End If
        ElseIf sType = "H" Then
            'Humidity
            sInputSerial = sBSCSerial & MODULE_HUMIDITY & sCount
            If SensorDictionary.ContainsKey(sInputSerial) Then
                oSensor = SensorDictionary.Item(sInputSerial)
                sLL = nSetpointLL - MakeNumber(oSensor.Value(CHANNEL_BIAS))
                sUL = nSetpointUL - MakeNumber(oSensor.Value(CHANNEL_BIAS))
                SetHumidityLimit(sInputSerial, sLL, sUL)
                oSensor = Nothing
            End If
        ElseIf sType = "A" Then
            'Analog Input
            sInputSerial = sBSCSerial & MODULE_ANALOG & sCount
            If SensorDictionary.ContainsKey(sInputSerial) Then
                oSensor = SensorDictionary.Item(sInputSerial)
                sLL = nSetpointLL - MakeNumber(oSensor.Value(CHANNEL_BIAS))
                sUL = nSetpointUL - MakeNumber(oSensor.Value(CHANNEL_BIAS))
                SetAnalogLimit(sInputSerial, sLL, sUL)
                oSensor = Nothing
            End If
        Else
            Exit Sub
        End If

    End Sub
#Region "BSCValues"
    ''' <summary>
    ''' Builds the setpoint list as Text/Level entries. A first pass counts the steps, and a second
    ''' pass emits each value rounded to one decimal with its position given as Level i/n.
    ''' </summary>
    Function BSCValues() As String

        Dim sValue As String
        Dim nStage, nSlider, nMax As Single
        Dim bNoRange As Boolean
        Dim iStage As Short
        Dim sStage As String
        Dim sSetpoint As String

        Dim sOut As New FastString

        nSlider = nSetpointMin
        sSetpoint = System.Math.Round(nSetpoint, 1)
        bNoRange = nSetpointDelta <= 0 Or nSetpointMin >= nSetpointMax
        nMax = nSetpointMax + nSetpointDelta * 0.5
        ' With no usable range the total stays 0, so the levels read i/0.
        If bNoRange Then
            nStage = 0
        Else
            ' Counts loop passes until the slider exceeds nMax. With 60 to 80 by 1 this gives 21,
            ' so the levels run from 0/21 through 20/21.
            Do Until nSlider > nMax
                nSlider = nSlider + nSetpointDelta
                nStage = nStage + 1
            Loop
        End If
        sStage = nStage
        nSlider = nSetpointMin
        iStage = 0
        Do While (nSlider <= nMax)
            sValue = System.Math.Round(nSlider, 1)
            ' The first value uses Chr(1) between each name and its value and Chr(0) between the
            ' Text and Level pairs, with no block header.
            If iStage = 0 Then
                sOut.Add("Text")
                sOut.Add(Chr(1))
                sOut.Add(sValue)
                sOut.Add(Chr(0))
                sOut.Add("Level")
                sOut.Add(Chr(1))
                sOut.Add(iStage)
                sOut.Add("/")
                sOut.Add(sStage)
            Else
                ' Each later value closes the previous block with } and opens a values.N block,
                ' where N is iStage + 1, so the second value lands in values.2. No closing brace
                ' follows the last value.
                sOut.Add(vbLf)
                sOut.Add("}")
                sOut.Add(vbLf)
                sOut.Add("values.")
                sOut.Add(iStage + 1)
                sOut.Add(vbLf)
                sOut.Add("{")
                sOut.Add(vbLf)
                sOut.Add("Text=")
                sOut.Add(sValue)
                sOut.Add(vbLf)
                sOut.Add("Level=")
                sOut.Add(iStage)
                sOut.Add("/")
                sOut.Add(sStage)
            End If
            If bNoRange Then
                nSlider = nSetpointMax + 1
            Else
                nSlider = nSlider + nSetpointDelta
            End If
            iStage = iStage + 1
        Loop
        BSCValues = sOut.Value
        sOut = Nothing
    End Function
#End Region

#Region "Simulation Code"
    '*******************************************************************************
    '*  Name:            SimulateTimer_Tick
    '*  Inputs:        
    '*              ByVal sender As Object - not used
    '*              ByVal eventArgs As EventArgs - not used.
    '*              
    '*  Outputs:         None
    '*  Action:     Simulation Routine Used to as a diagnostic tool.
    '*  Modification history:
    '*      3 Aug 2006  | Creation
    '*      24 Aug 2006 | Use common code - change to Public declaration.
    '*      22 Sep 2006 | Fix problem where it was not using nSetPoint.
    '*                  | Rewrite Simulation Code.
    '*******************************************************************************
    Private Sub SimulateTimer_Tick(ByVal sender As Object, ByVal eventArgs As EventArgs) Handles SimulateTimer.Elapsed

        ' Runs on each timer Elapsed on a thread-pool thread, as System.Timers.Timer does without
        ' a synchronizing object. It acts only when Input1 is set and both the input module and
        ' the device itself are in SensorDictionary.
        Dim sKeySensor As String
        Dim sKeyInput As String
        Dim nValue As Single
        ' This local hides the field of the same name, so the simulation uses the sensor's
        ' reported rate and never the InputRate property.
        Dim nInputRate As Single
        Dim oSensor As Sensor
        Dim sType As String

        If sInput1 = "" Then Exit Sub
        '10:
        sType = UCase(Left(sInput1, 1))
        sKeySensor = Left(sSerial, 14)
        '20:
        If sType = "T" Then
            '30:
            sKeyInput = sKeySensor & MODULE_TEMPERATURE & Right(sInput1, 1)
            '40:
        ElseIf sType = "H" Then
            '50:
            sKeyInput = sKeySensor & MODULE_HUMIDITY & Right(sInput1, 1)
            '60:
        ElseIf sType = "A" Then
            '70:
            sKeyInput = sKeySensor & MODULE_ANALOG & Right(sInput1, 1)
            '80:
        Else
            sKeyInput = ""
        End If

        ' The value and rate are read from the input sensor, Value(0) and Value(1).
        If Not SensorDictionary.ContainsKey(sKeyInput) Then Exit Sub
        '90:
        If Not SensorDictionary.ContainsKey(sSerial) Then Exit Sub
        '100:
        oSensorMe = SensorDictionary.Item(sSerial)
        '110:
        oSensor = SensorDictionary.Item(sKeyInput)

        With oSensor
            '120:
            nValue = MakeNumber(.Value(CHANNEL_VALUE))
            '130:
            nInputRate = MakeNumber(.Value(CHANNEL_RATE))
        End With
        oSensor = Nothing
        '190:
        nLL = System.Math.Round(nSetpoint - nSetpointDelta, 1)
        ' The band must be refreshed before the stages run, because Stage1 and Stage2 read nLL and
        ' nUL from the fields. Stage1 runs first so that a stage 1 switch on this tick is recorded
        ' before Stage2 measures the time since it.
        nUL = System.Math.Round(nSetpoint + nSetpointDelta, 1)
        '200:
        Call Stage1(nValue)
        '210:
        Call Stage2(nValue, nInputRate)

    End Sub
#End Region

#Region "OnOffControllers"
    '*******************************************************************************
    '*  Name:            Stage1
    '*  Inputs:        
    '*              ByVal nValue As Single - Current input value
    '*  Outputs:          None
    '*  Action:     Stage 1 on/off control
    '*  Modification history:
    '*      3 Aug 2006  | Creation
    '*******************************************************************************
    Private Sub Stage1(ByVal nValue As Single)

        '10:
        On Error GoTo L1
        ' When nLL <= nUL (band 69 to 71), stage 1 turns on below 69 and off above 71, and holds
        ' its state in between. Setpoint 70 with delta -1 gives nLL 71 and nUL 69; stage 1 then
        ' turns on above 71 and off below 69.
        Dim nTurnType As Short
        ' Component 0, Output 0

        If nLL > nUL Then
            '100:
            If oSensorMe.IsOn(STAGE_1) Then
                ' When the stage is on and inside the band, nTurnType keeps its default and reads
                ' as no change.
                If nValue < nUL Then nTurnType = CONTROL_TURNOFF
            Else
                If nValue > nLL Then
                    nTurnType = CONTROL_TURNON
                Else
                    nTurnType = CONTROL_NOCHANGE
                End If
            End If
        Else
            '101:
            If oSensorMe.IsOn(STAGE_1) Then
                If nValue > nUL Then nTurnType = CONTROL_TURNOFF
            Else
                If nValue < nLL Then
                    nTurnType = CONTROL_TURNON
                Else
                    nTurnType = CONTROL_NOCHANGE
                End If
            End If
        End If
        If nTurnType <> CONTROL_NOCHANGE Then

            ' The switch time is stored on the sensor's stage 1 channel on both turn-on and
            ' turn-off; Stage2 measures its delay from it.
            oSensorMe(CHANNEL_STAGE1) = Now
            If nTurnType = CONTROL_TURNOFF Then
                oSensorMe.IsOn(STAGE_1) = False
                FormatDiscrete(oSensorMe, CHANNEL_STAGE1, "")
            Else
                oSensorMe.IsOn(STAGE_1) = True
                FormatDiscrete(oSensorMe, CHANNEL_STAGE1, "")
            End If
            '150:
        End If
L0:     '180:
        Exit Sub
L1:     '190:
        Call hsWritelog(PLUGIN_NAME, "Stage1")
        '200:
        Resume L0
    End Sub

    ''' <summary>
    ''' Controls the second stage from the same band, but it decides on a forecast value and only
    ''' runs while stage 1 is on.
    ''' </summary>
    Private Sub Stage2(ByVal nValue As Single, nRate As Single)

        '10:
        On Error GoTo L1
        Dim nTurnType As Short
        Dim nSeconds As Integer
        Dim nForecast As Single
        Dim bRun1, bRun2 As Boolean

        ' Component 1, Output 1
        bRun1 = oSensorMe.IsOn(STAGE_1)
        bRun2 = oSensorMe.IsOn(STAGE_2)

        ' Get the time and time off
        nSeconds = DateDiff("s", oSensorMe(CHANNEL_STAGE1), Now)
        ' The forecast projects the input nStageDelay seconds ahead, treating nRate as a per-hour
        ' rate: value 68, rate -6 and delay 600 give 68 + (-6/3600)*600 = 67.
        nForecast = nValue + (nRate / 3600) * nStageDelay
        ' Whenever stage 1 is off, stage 2 is forced off with its switch time recorded, and no
        ' further decision is made.
        If bRun1 = False Then
            If bRun2 = True Then
                oSensorMe(CHANNEL_STAGE2) = Now
                oSensorMe.IsOn(STAGE_2) = False
                FormatDiscrete(oSensorMe, CHANNEL_STAGE2, "")
            End If
            Exit Sub
        End If

        If nLL > nUL Then
            '100:
            If oSensorMe.IsOn(STAGE_2) Then
                If nForecast < nUL Then nTurnType = CONTROL_TURNOFF
            Else
                ' In the reverse branch, turn-on needs stage 1 held for longer than nStageDelay
                ' seconds, a forecast above nUL and a value above nLL.
                If nSeconds > nStageDelay And _
                    nForecast > nUL And _
                    nValue > nLL Then
                    nTurnType = CONTROL_TURNON
                Else
                    nTurnType = CONTROL_NOCHANGE
                End If
            End If
        Else
            '101:
            If oSensorMe.IsOn(STAGE_2) Then
                ' While on, stage 2 turns off once the forecast passes nUL, so a fast-rising input
                ' drops stage 2 before the value itself reaches the top of the band.
                If nForecast > nUL Then nTurnType = CONTROL_TURNOFF
            Else
                ' With band 69 to 71 and a delay of 600, a value of 68.5 turns stage 2 on only
                ' after stage 1 has been on for more than 600 seconds and while the forecast stays
                ' under 71.
                If nSeconds > nStageDelay And _
                    nForecast < nUL And _
                    nValue < nLL Then
                    nTurnType = CONTROL_TURNON
                Else
                    nTurnType = CONTROL_NOCHANGE
                End If
            End If
        End If
        If nTurnType <> CONTROL_NOCHANGE Then

            ' Stage 2 switch time, kept apart from the stage 1 time.
            oSensorMe(CHANNEL_STAGE2) = Now
            If nTurnType = CONTROL_TURNOFF Then
                oSensorMe.IsOn(STAGE_2) = False
                FormatDiscrete(oSensorMe, CHANNEL_STAGE2, "")
            Else
                oSensorMe.IsOn(STAGE_2) = True
                FormatDiscrete(oSensorMe, CHANNEL_STAGE2, "")
            End If
            '150:
        End If
L0:     '180:
        Exit Sub
L1:     '190:
        ' The error is logged with the method name, and Resume L0 leaves the method.
        Call hsWritelog(PLUGIN_NAME, "Stage2")
        '200:
        Resume L0
    End Sub

#End Region
End Class
