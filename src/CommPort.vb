' Turns replies from I/O boards into per-channel sensor readings, and turns configuration changes
' into CGI requests sent back to those boards. GetSensorData sends a poll down one of two paths.
' The first is GetCGI, which reads an XML status document. The second runs through
' GetWebControlData and GetURL to ParseWebControlData, which reads an HTML status page or hands a
' configuration page to a limit, polarity or output-logic parser. Readings reach the typed
' handlers under keys built from KeyFromIP plus a module code and channel number; the handlers
' calibrate, run the switch hysteresis and report only changes beyond set deltas.
#Region "Imports"
Imports System.Runtime.InteropServices
#End Region

Module CommPort

    ''' <summary>
    ''' One-shot wait timer used by SetOutputChannel. It is started for 500 ms and the caller sleeps
    ''' until Enabled turns False. That happens when the Elapsed handler stops it, or when
    ''' OutputLogic stops it on parsing an output setup page. It is created on first use, which is
    ''' why OutputLogic checks it for Nothing before stopping it.
    ''' </summary>
    Dim WithEvents OutputTimer As System.Timers.Timer

#Region "Variables"
    Private Const OneDayOfSeconds As Integer = (24 * 60 * 60)
    ''' <summary>
    ''' Handshake flag between SetOutputChannel and OutputLogic. SetOutputChannel clears it before
    ''' each edit request and again when it finds it set. OutputLogic sets it only after parsing a
    ''' complete output setup page, so an acknowledgement set before a request is not counted for
    ''' it.
    ''' </summary>
    Private bAcknowledgeEditRequest As Boolean

    ''' <summary>
    ''' The channel types the handlers below tell apart; discrete inputs and outputs count pulses.
    ''' </summary>
    Public Enum FunctionType As Short
        Temperature = jTemperature
        Humidity = jHumidity
        Pulse = jSwitch
        Pulse_Output = jRelay
    End Enum
#End Region

#Region "Routines"
    ''' <summary>
    ''' Returns the calibrated reading of one channel and updates the sensor's History, Rate and Cum
    ''' along the way. Callers must run it once per sample and before writing the new Value(0),
    ''' because the rate is taken against the Value(0) still stored from the previous sample. If any
    ''' step raises an error, the input is logged and the function returns 0, since the result is
    ''' assigned only at the end.
    ''' </summary>
    Public Function Calibrate(ByRef oSensor As Sensor, ByRef strValue As String, ByRef iChannel As Short) As Single
        On Error GoTo LocalError
        Dim nRate, nHistory, nValue As Single

        nValue = MakeNumber(strValue)
        With oSensor
            If .FunctionType(iChannel) = FunctionType.Pulse Or .FunctionType(iChannel) = FunctionType.Pulse_Output Then
                ' For pulse channels, the bias channel is a hold count. A changed reading is
                ' ignored, and the old value kept, until History has counted down to 0. An
                ' unchanged reading, or a count of 0, reloads the count.
                If Val(.Calibration(CHANNEL_BIAS)) = 0 Or strValue = .Value(iChannel) Then
                    .History = Val(.Calibration(CHANNEL_BIAS))
                Else
                    nHistory = .History
                    If nHistory <= 0 Then
                    Else
                        nHistory = nHistory - 1
                        .History = nHistory
                        nValue = .Value(iChannel)
                    End If
                End If
                ' Cum grows by DeltaSeconds when the stored channel 0 reading is "1", because
                ' Value is never updated inside this function. A channel that was on across a
                ' 30-second interval adds 30.
                If .Value(iChannel) = "1" And iChannel = 0 Then .Cum = .Cum + .DeltaSeconds
            Else
                ' The bias channel is an additive offset for non-pulse channels.
                nValue = nValue + Val(.Calibration(CHANNEL_BIAS))

                'Apply smoothing
                If .Calibration(CHANNEL_FILTER) <> "" Then
                    ' The filter channel is the weight kept from the previous smoothed value. With
                    ' 0.75, a History of 20 and a new reading of 24 give 0.75 × 20 + 0.25 × 24 =
                    ' 21.
                    nValue = (.History * Val(.Calibration(CHANNEL_FILTER))) + ((1 - Val(.Calibration(CHANNEL_FILTER))) * nValue)
                    ' The smoothed value becomes the next call's History, so each filter step
                    ' weighs the previous output rather than the previous raw reading.
                    .History = nValue
                Else
                    ' Without a filter, History simply tracks the biased reading, so it is already
                    ' current if a filter weight is set later.
                    .History = nValue
                End If
                ' With DeltaSeconds at 0 the division is skipped and Rate keeps its earlier value.
                ' The rate is per minute: a previous Value(0) of 20, a new value of 21 and 30
                ' seconds give (21 − 20) / 30 × 60 = 2.
                If .DeltaSeconds > 0 Then
                    nRate = (nValue - MakeNumber(.Value(0))) / .DeltaSeconds * 60
                    ' RateWeight smooths the rate the same way the filter channel smooths the value.
                    If .RateWeight > 0 Then nRate = (.Rate * .RateWeight) + ((1 - .RateWeight) * nRate)
                    .Rate = nRate
                End If
            End If
        End With
        Calibrate = nValue
LocalExit:
        Exit Function
LocalError:
        hsWritelog("xapmcsWebControl", " Calibrate: " & strValue & "," & iChannel)
        Resume LocalExit
    End Function

    ''' <summary>
    ''' Formats a date as year, month and day joined by hyphens, with month and day padded to two
    ''' digits, then appends the time part of the date's default string form. Left("00", 2 − length)
    ''' supplies one zero for a one-digit number and none for two digits, so month 3 gives "03" and
    ''' month 11 gives "11".
    ''' </summary>
    Public Function StdTime(ByRef theDate As Date) As String
        Dim ourTime As New FastString
        Dim idx As Short
        ourTime.Add(Year(theDate))
        ourTime.Add("-")
        ourTime.Add(Left("00", 2 - Len(CStr(Month(theDate)))))
        ourTime.Add(Month(theDate))
        ourTime.Add("-")
        ourTime.Add(Left("00", 2 - Len(CStr(Day(theDate)))))
        ourTime.Add(Day(theDate))
        Dim OldDate As String = theDate
        ' The date converts to text in the current culture, so the appended time text, including
        ' the space it starts with, follows that culture's format. A value exactly at midnight
        ' converts without a time part, no space is found, and only the date is returned.
        idx = InStr(theDate, " ")
        If idx > 0 Then
            ourTime.Add(Mid(OldDate, idx))
        End If
        StdTime = ourTime.Value
        ourTime = Nothing
    End Function

    ''' <summary>
    ''' Returns True only when the address is not in SensorDictionary. Runtime errors are passed to
    ''' FormatError with the address, and execution continues at the statement after the failing
    ''' one, so they do not change the result. GetCGI, ParseWebControlData and SMTPEvent all pass
    ''' the value as Celsius text; any conversion to Fahrenheit happens here.
    ''' </summary>
    Public Function TemperatureSensor(ByRef address As String, ByRef sValue As String, ByVal dTime As Date) As Boolean
        Dim bError As Boolean = False
        On Error GoTo localerror
        Dim oSensor As Sensor
        Dim nValue As Single
        Dim sTemp As String

        If Not SensorDictionary.ContainsKey(address) Then
            TemperatureSensor = True
            Exit Function
        End If

        oSensor = SensorDictionary.Item(address)
        ' The lock keeps the calibrate, control and report sequence for one sensor together if
        ' another thread delivers a reading for the same sensor. DiscreteSensor, Vars and
        ' HumiditySensor lock the same object.
        SyncLock oSensor
            With oSensor
                .SampleDate = dTime
                ' The text is converted to Single in the current culture, which is why callers
                ' replace "." with gDecimalCharacter before passing it in.
                nValue = sValue
                ' Test for error conditions
                If Not nValue = 85 Then
                    ' The conversion comes before calibration, so the bias, filter state, rate and
                    ' switch limits are all in the displayed unit. A reading of 25 becomes 77 when
                    ' MetricTemp is off.
                    If Not MetricTemp Then nValue = (nValue * 1.8) + 32

                    sTemp = nValue
                    nValue = Calibrate(oSensor, sTemp, 0)
                    ' The switch is judged on the calibrated value, before Value(0) takes it.
                    ControlAction(oSensor, nValue, 4, dTime)

                    .Value(0) = nValue
                    ' Value(1) holds the per-minute rate that Calibrate has just computed.
                    .Value(1) = .Rate

                    ' Each output is compared with the last value reported, not the last value
                    ' read, so a slow drift is still reported once it adds up past the delta. With
                    ' a delta of 0.5 and 20 last reported, 20.4 is stored silently, while 20.6 is
                    ' reported and becomes the new baseline.
                    If Math.Abs(.ReportedValue(0) - nValue) > gTemperatureDelta Then
                        .ReportedValue(0) = nValue
                        .LastChange(0) = dTime
                        FormatAnalog(oSensor, 0, "")
                    End If
                    If Math.Abs(.ReportedValue(1) - .Rate) > gTemperatureRateDelta Then
                        .ReportedValue(1) = .Rate
                        .LastChange(1) = dTime
                        FormatAnalog(oSensor, 1, "")
                    End If
                    ' Value(2) is written by ComputeDeltaSensors; here it is only compared against
                    ' its own threshold and reported if it has moved far enough.
                    If Math.Abs(.ReportedValue(2) - CType(.Value(2), Single)) > gTemperatureDeltaDelta Then
                        .ReportedValue(2) = .Value(2)
                        .LastChange(2) = dTime
                        FormatAnalog(oSensor, 2, "")
                    End If
                End If

            End With
        End SyncLock
        oSensor = Nothing
LocalExit:
        TemperatureSensor = bError
        Exit Function

localerror:
        Dim errString As String = Err.Description & " at " & Erl()
        FormatError(address, errString)
        If DebugLog Then hsWritelog("xapmcsWebControlDebug", "TemperatureSensor")
        Resume Next
        Resume LocalExit
    End Function

    ''' <summary>
    ''' Hysteresis switch on IsOn(0). The state is published through the switch channel of the same
    ''' sensor. With the switch's LL at 18 and UL at 22, the switch turns on when off and the value
    ''' drops below 18, and turns off when on and the value exceeds 22. If LL is greater than UL,
    ''' the directions swap: on when the value exceeds LL, off when it falls below UL.
    ''' </summary>
    Private Sub ControlAction(ByRef oSensor As Sensor, ByVal nValue As Single, ByVal iSwitchChannel As Short, ByVal dTime As Date)
        ' iTrip holds the decision: 0 leaves the switch alone, 1 turns it off and 2 turns it on.
        ' It starts at 0 on every call, so any branch that does not set it means no change.
        Dim iTrip As Short
        On Error GoTo localerror
        With oSensor
            ' Both limits must be non-empty; with either one missing, the switch state is never
            ' changed.
            If .Calibration(CHANNEL_SWITCH_LL) <> "" And .Calibration(CHANNEL_SWITCH_UL) <> "" Then
                'does  switch trip?
                Dim bReverse As Boolean = Val(.Calibration(CHANNEL_SWITCH_LL)) > Val(.Calibration(CHANNEL_SWITCH_UL))
                Dim bOn As Boolean = .IsOn(0)

                If bReverse Then
                    If bOn Then
                        If nValue < Val(.Calibration(CHANNEL_SWITCH_UL)) Then iTrip = 1
                    Else
                        ' A value equal to a limit does not trip in either direction, because
                        ' every test is strict.
                        If nValue > Val(.Calibration(CHANNEL_SWITCH_LL)) Then iTrip = 2 Else iTrip = 0
                    End If
                Else
                    If bOn Then
                        If nValue > Val(.Calibration(CHANNEL_SWITCH_UL)) Then iTrip = 1
                    Else
                        If nValue < Val(.Calibration(CHANNEL_SWITCH_LL)) Then iTrip = 2 Else iTrip = 0
                    End If
                End If
                'turn on/off check
                If iTrip = 0 Then
                Else
                    ' LastChange of the switch channel moves only on an actual transition, and
                    ' each transition is published once through FormatDiscrete.
                    .LastChange(CHANNEL_SWITCH) = dTime
                    If iTrip = 1 Then
                        .IsOn(0) = False
                        FormatDiscrete(oSensor, CHANNEL_SWITCH, "")
                    Else
                        .IsOn(0) = True
                        FormatDiscrete(oSensor, CHANNEL_SWITCH, "")
                    End If
                End If
            End If
        End With
LocalExit:
        Exit Sub
localerror:
        hsWritelog("xapmcsWebControl", "ControlAction")
        Resume LocalExit
    End Sub

    ''' <summary>
    ''' Delivers a discrete input or relay state; polarity handling and change reporting happen in
    ''' SetDiscrete. Returns True when the address is unknown or an error was logged.
    ''' </summary>
    Public Function DiscreteSensor(ByRef address As String, ByRef sValue As String, ByVal dTime As Date) As Boolean
        Dim bError As Boolean = False
        On Error GoTo localerror
        If Not SensorDictionary.ContainsKey(address) Then
            DiscreteSensor = True
            Exit Function
        End If

        Dim oSensor As Sensor = SensorDictionary.Item(address)
        SyncLock oSensor
            With oSensor
                .SampleDate = dTime
                SetDiscrete(oSensor, sValue)
            End With
        End SyncLock
        oSensor = Nothing
LocalExit:
        DiscreteSensor = bError
        Exit Function

localerror:
        hsWritelog("xapmcsWebControlDebug", "DiscreteSensor")
        bError = True
        Resume LocalExit
    End Function

    ''' <summary>
    ''' Same flow as DiscreteSensor for variable channels, except the text is stored unchanged
    ''' through SetVar. Returns True for an unknown address or a logged error.
    ''' </summary>
    Public Function Vars(ByRef address As String, ByRef sValue As String, ByVal dTime As Date) As Boolean
        Dim bError As Boolean = False
        On Error GoTo localerror
        If Not SensorDictionary.ContainsKey(address) Then
            Vars = True
            Exit Function
        End If

        Dim oSensor As Sensor = SensorDictionary.Item(address)
        SyncLock oSensor
            With oSensor
                .SampleDate = dTime
                SetVar(oSensor, sValue)
            End With
        End SyncLock
        oSensor = Nothing
LocalExit:
        Vars = bError
        Exit Function

localerror:
        hsWritelog("xapmcsWebControlDebug", "DiscreteSensor")
        bError = True
        Resume LocalExit
    End Function

    ''' <summary>
    ''' Maps the raw text through ReversePolarity and reports only when the stored state changes.
    ''' With reversal on, "0" becomes "1" and any other text, including "1" and an empty string,
    ''' becomes "0". Without reversal the text is stored unchanged.
    ''' </summary>
    Public Sub SetDiscrete(ByVal oSensor As Sensor, ByVal sValueIn As String)
        On Error GoTo localerror
        Dim sValue As String
        With oSensor
            If .ReversePolarity Then
                If sValueIn = "0" Then
                    sValue = "1"
                Else
                    sValue = "0"
                End If
            Else
                sValue = sValueIn
            End If

            ' Comparing before assigning means a repeated identical state produces no
            ' FormatDiscrete call.
            If .Value(0) <> sValue Then
                .Value(0) = sValue
                FormatDiscrete(oSensor, 0, "")
            End If
        End With
LocalExit:
        Exit Sub

localerror:
        hsWritelog("xapmcsWebControlDebug", "SetDiscrete")
        Resume LocalExit
    End Sub

    ''' <summary>
    ''' The comparison is textual, so "1.0" following "1" counts as a change and is reported.
    ''' </summary>
    Public Sub SetVar(ByVal oSensor As Sensor, ByVal sValue As String)
        On Error GoTo localerror
        With oSensor

            If .Value(0) <> sValue Then
                .Value(0) = sValue
                FormatVar(oSensor, 0, "")
            End If
        End With
LocalExit:
        Exit Sub

localerror:
        hsWritelog("xapmcsWebControlDebug", "SetVar")
        Resume LocalExit
    End Sub

    ''' <summary>
    ''' Returns two upper-case hex digits per byte for length bytes starting at offset, so bytes 10
    ''' and 255 give "0AFF". buf is late-bound and must expose getAt(index), and only the low eight
    ''' bits of each element are used. A length of 0 gives an empty string.
    ''' </summary>
    Public Function ToHexStr(ByRef buf As Object, ByVal offset As Short, ByVal length As Short) As String
        Dim idx As Short
        Dim result As String = ""
        For idx = 0 To length - 1
            If (buf.getAt(idx + offset) And &HFF) < 16 Then
                result = result & "0"
            End If
            result = result & Hex(buf.getAt(idx + offset) And &HFF)
        Next
LocalExit:
        ToHexStr = result
        Exit Function
LocalError:
        hsWritelog("xapmcsWebControlDebug", "To Hex: " & offset & "," & length)
        Resume LocalExit
    End Function

    ''' <summary>
    ''' Only a sensor whose channel 0 type is Humidity is calibrated and reported. For any other
    ''' sensor, only SampleDate and the switch check run. Returns True only when the address is
    ''' unknown.
    ''' </summary>
    Public Function HumiditySensor(ByRef address As String, ByRef sValue As String, ByVal dTime As Date) As Boolean
        Dim nValue As Single
        Dim bError As Boolean = False
        On Error GoTo LocalError


        If Not SensorDictionary.ContainsKey(address) Then
            HumiditySensor = True
            Exit Function
        End If

        Dim oSensor As Sensor = SensorDictionary.Item(address)
        SyncLock oSensor
            With oSensor
                .SampleDate = dTime
                If .FunctionType(0) = FunctionType.Humidity Then
                    nValue = sValue
                    ' nValue is handed to Calibrate's text parameter and read back through
                    ' MakeNumber, so the bias and filter are applied before the range check below.
                    nValue = Calibrate(oSensor, nValue, 0)

                    ' A calibrated value below MinimumHumidity or above 100 is stored as 100; for
                    ' example, 103 becomes 100.
                    If nValue < MinimumHumidity Or nValue > 100 Then
                        nValue = 100
                    End If

                    .Value(0) = nValue
                    .Value(1) = .Rate
                    If Math.Abs(.ReportedValue(0) - nValue) > gHumidityDelta Then
                        .ReportedValue(0) = nValue
                        .LastChange(0) = dTime
                        FormatAnalog(oSensor, 0, "")
                    End If
                    If Math.Abs(.ReportedValue(1) - .Rate) > gHumidityRateDelta Then
                        .ReportedValue(1) = .Rate
                        .LastChange(1) = dTime
                        FormatAnalog(oSensor, 1, "")
                    End If
                    If Math.Abs(.ReportedValue(2) - CType(.Value(2), Single)) > gHumidityDeltaDelta Then
                        .ReportedValue(2) = .Value(2)
                        .LastChange(2) = dTime
                        FormatAnalog(oSensor, 2, "")
                    End If
                End If
                ControlAction(oSensor, nValue, 4, dTime)
            End With
        End SyncLock
        oSensor = Nothing
LocalExit:
        HumiditySensor = bError
        Exit Function

LocalError:
        hsWritelog("xapmcsWebControl", "HumiditySensor")
        Resume LocalExit
    End Function

    ''' <summary>
    ''' Scales the raw count, then runs the same calibrate, control and report steps as
    ''' TemperatureSensor with the analog thresholds. Returns True only when the address is unknown;
    ''' errors are logged.
    ''' </summary>
    Public Function AnalogSensor(ByRef address As String, ByRef sValue As String, ByVal dTime As Date) As Boolean
        Dim nValue As Single
        Dim bError As Boolean = False
        On Error GoTo LocalError


        If Not SensorDictionary.ContainsKey(address) Then
            AnalogSensor = True
            Exit Function
        End If

        Dim oSensor As Sensor = SensorDictionary.Item(address)

        With oSensor
            .SampleDate = dTime
            ' The factor 0.009765625 equals 1 / 102.4. That is the same scale AnalogLimits divides
            ' by and SetAnalogLimit multiplies by, so a raw 512 reads as 5 and a limit of 5 is
            ' sent back as 512.
            nValue = CType(sValue, Single) * 0.009765625
            nValue = Calibrate(oSensor, nValue, 0)
            ControlAction(oSensor, nValue, 4, dTime)

            .Value(0) = nValue
            .Value(1) = .Rate
            If Math.Abs(.ReportedValue(0) - nValue) > gAnalogDelta Then
                .LastChange(0) = dTime
                .ReportedValue(0) = nValue
                FormatAnalog(oSensor, 0, "")
            End If
            If Math.Abs(.ReportedValue(1) - .Rate) > gAnalogRateDelta Then
                .LastChange(1) = dTime
                .ReportedValue(1) = .Rate
                FormatAnalog(oSensor, 1, "")
            End If
            If Math.Abs(.ReportedValue(2) - CType(.Value(2), Single)) > gAnalogDeltaDelta Then
                .LastChange(2) = dTime
                .ReportedValue(2) = .Value(2)
                FormatAnalog(oSensor, 2, "")
            End If
        End With
LocalExit:
        oSensor = Nothing
        AnalogSensor = bError
        Exit Function

LocalError:
        hsWritelog("xapmcsWebControl", "AnalogSensor")
        Resume LocalExit
    End Function

    ''' <summary>
    ''' RequestTypes.Polling polls a host and REQUEST_OUTPUT drives an output. Nothing runs while
    ''' RequestModuleParameters has the board busy.
    ''' </summary>
    Public Sub GetSensorData(ByRef oQueue As SensorQueue)
        On Error GoTo LocalError

        If gRequestingWebControlData Then Exit Sub

        Select Case oQueue.RequestType
            ' isPLC chooses between GetCGI's XML status document and GetWebControlData's HTML
            ' page. A host missing from HostDictionary makes Item raise an error, which is logged
            ' below.
            Case RequestTypes.Polling : If HostDictionary.Item(oQueue.HostIP).isPLC Then GetCGI(oQueue.HostIP) Else GetWebControlData(oQueue.HostIP)
            Case REQUEST_OUTPUT
                With oQueue
                    OneWireOutput(.Sensor, .Value)
                End With
            ' Any other request type returns without doing anything.
            Case Else : Exit Sub
        End Select

LocalExit:
        Exit Sub

LocalError:
        hsWritelog("xapmcsWebControl", "GetSensorData")
        gGetSensorBusy = False
        Resume LocalExit
    End Sub

    ''' <summary>
    ''' Probes a host for the XML status interface. Returns True only when the request is built, a
    ''' response arrives, and its body contains "&lt;op1&gt;"; a failure at any stage is logged with
    ''' that stage and gives False. ReadWriteTimeout limits stream reads and writes, while the wait
    ''' in GetResponse follows the request's Timeout, which is left at its default.
    ''' </summary>
    Public Function IsPLC(ByVal sHost As String) As Boolean
        Dim objRequest As System.Net.HttpWebRequest = Nothing
        Dim objResponse As System.Net.HttpWebResponse = Nothing
        Dim httpreader As System.IO.StreamReader

        IsPLC = False
        Try
            ' IsPLC doubles as the success flag between the three stages. It is set True before
            ' the attempt so that a failure can clear it.
            IsPLC = True
            objRequest = System.Net.HttpWebRequest.Create("http://" & sHost & "/api/status.xml")
            objRequest.ReadWriteTimeout = 5000
        Catch ex As Exception
            hsWritelog("xapmcsWebControl", "isPLC " & sHost & " " & ex.Message)
            IsPLC = False
        End Try

        If IsPLC Then
            Try
                objResponse = objRequest.GetResponse()
            Catch ex As Exception
                hsWritelog("xapmcsWebControl", "isPLC Response from " & sHost & " " & ex.Message)
                IsPLC = False
            End Try
            If IsPLC Then
                Try
                    httpreader = New System.IO.StreamReader(objResponse.GetResponseStream)
                    Dim strAllData As String
                    Dim strThisLine As String = httpreader.ReadLine

                    Dim allDataHasBeenRead As Boolean = False
                    strAllData = ""

                    ' Lines are joined without separators, so a tag split across lines still
                    ' matches. An empty body makes the first ReadLine return Nothing, which
                    ' concatenates as an empty string and ends the loop after one pass.
                    While allDataHasBeenRead = False
                        strAllData = strAllData & strThisLine
                        strThisLine = httpreader.ReadLine

                        If strThisLine Is Nothing Then allDataHasBeenRead = True
                    End While

                    IsPLC = InStr(strAllData, "<op1>") > 0
                Catch ex As Exception
                    hsWritelog("xapmcsWebControl", "isPLC Data from " & sHost & " " & ex.Message)
                    IsPLC = False
                Finally
                    ' Finally closes the response whether reading succeeded or not.
                    objResponse.Close()
                End Try
            End If
        End If
    End Function

    ''' <summary>
    ''' Reads the XML status document of one host and feeds each channel to its handler in a fixed
    ''' order: outputs, variables, inputs, temperatures, ROM codes, humidity and analog inputs. The
    ''' search position carries from one group to the next, so the tags must appear in that order. A
    ''' missing datetime or the first missing tag ends the method, leaving all later channels with
    ''' their previous values.
    ''' </summary>
    Private Sub GetCGI(ByVal sHost As String)
        Dim objRequest As System.Net.HttpWebRequest = Nothing
        Dim objResponse As System.Net.HttpWebResponse = Nothing
        Dim httpreader As System.IO.StreamReader
        Dim sKey As String = KeyFromIP(sHost)
        Dim bSuccess As Boolean

        bSuccess = False
        Try
            bSuccess = True
            objRequest = System.Net.HttpWebRequest.Create("http://" & sHost & "/api/status.xml")
            ' A one-second read and write limit on the response stream, shorter than the five
            ' seconds IsPLC allows.
            objRequest.ReadWriteTimeout = 1000
        Catch ex As Exception
            hsWritelog("xapmcsWebControl", "GetCGI " & sHost & " " & ex.Message)
            bSuccess = False
        End Try
        If bSuccess Then
            Try
                objResponse = objRequest.GetResponse()
            Catch ex As Exception
                hsWritelog("xapmcsWebControl", "GetCGI Response from " & sHost & " " & ex.Message)
                bSuccess = False
            End Try
            If bSuccess Then
                Try

                    httpreader = New System.IO.StreamReader(objResponse.GetResponseStream)
                    Dim strAllData As String
                    Dim strThisLine As String = httpreader.ReadLine
                    Dim idx As Integer
                    Dim idx2 As Integer
                    Dim sString As String
                    Dim sArray() As String
                    Dim bCelsius As Boolean
                    Dim m As Integer
                    Dim allDataHasBeenRead As Boolean = False
                    strAllData = ""

                    While allDataHasBeenRead = False
                        strAllData = strAllData & strThisLine
                        strThisLine = httpreader.ReadLine

                        If strThisLine Is Nothing Then allDataHasBeenRead = True
                    End While
                    If DebugLog Then hsWritelog("xapmcsWebControlDebug", "GetCGI Response " & strAllData)

                    Dim dTime As Date = Now
                    idx = InStr(strAllData, "<datetime>")
                    If idx = 0 Then Exit Sub
                    ' Adding 10 skips the ten characters of "<datetime>", leaving idx on the first
                    ' character of the value.
                    idx = idx + 10
                    idx2 = InStr(idx, strAllData, "<")
                    If idx2 = 0 Then
                        Exit Sub
                    End If
                    sString = Mid(strAllData, idx, idx2 - idx)
                    ' When gDateMMDDYY is off, the first two slash-separated fields are swapped
                    ' before parsing, so "a/b/c" becomes "b/a/c". Text without exactly three
                    ' fields ends the method.
                    If Not gDateMMDDYY Then
                        sArray = Split(sString, "/")
                        If Not sArray.Length = 3 Then Exit Sub
                        sString = sArray(1) & "/" & sArray(0) & "/" & sArray(2)
                    End If
                    ' IsDate checks the text in the current culture, so the assignment that
                    ' follows cannot fail. An unparseable time ends the method before any channel
                    ' is touched.
                    If Not IsDate(sString) Then Exit Sub
                    dTime = sString

                    If HostDictionary.ContainsKey(sHost) Then
                        Dim oSensor As Sensor = HostDictionary.Item(sHost)
                        With oSensor
                            ' Every good reply stamps the host's time, which PollTimer reads to mark a
                            ' silent host absent. On the first one the host is marked present and one
                            ' xAP input.state event is sent. Later polls do not repeat it.
                            .LastChange(0) = dTime
                            If Not .Present Then
                                .Present = True
                                .Value(0) = "1"
                                hs.SendXap("", "xAPBSC.event", "input.state", xAPModule.IncludeContent(oSensor, 0, False), oSensor.Name & "." & oSensor.serialNumber & "." & Replace(DeviceTypeName(.FunctionType(0)), " ", ""), xAPModule.uID(xAPModule.ToLongHex(.Index(0))))
                            End If
                        End With
                        oSensor = Nothing
                    End If

                    ' idx3 is shared by every group below and only moves forward through the
                    ' document.
                    Dim idx3 As Integer = 1
                    m = 1
                    For m = 1 To 8
                        idx3 = InStr(idx3, strAllData, "<op" & m)
                        If idx3 = 0 Then Exit Sub
                        ' Adding 5 skips "<opN>" for a one-digit N, and the single following
                        ' character is the state, so "<op3>1</op3>" gives "1".
                        idx3 = idx3 + 5
                        DiscreteSensor(sKey & MODULE_RELAY & m, Mid(strAllData, idx3, 1), dTime)
                    Next
                    For m = 1 To 8
                        idx3 = InStr(idx3, strAllData, "<var" & m)
                        If idx3 = 0 Then Exit Sub
                        ' Adding 6 skips "<varN>". The distance to the next "<" then becomes the
                        ' length for Mid, so "<var2>17</var2>" gives "17".
                        idx3 = idx3 + 6
                        idx = InStr(idx3, strAllData, "<")
                        If idx > idx3 Then idx = idx - idx3
                        Vars(sKey & MODULE_VAR & m, Mid(strAllData, idx3, idx), dTime)
                    Next
                    For m = 1 To 8
                        idx3 = InStr(idx3, strAllData, "<ip" & m)
                        If idx3 = 0 Then Exit Sub
                        ' Adding 5 skips "<ipN>", and one character is taken as the input state.
                        idx3 = idx3 + 5
                        DiscreteSensor(sKey & MODULE_SWITCH & m, Mid(strAllData, idx3, 1), dTime)
                    Next
                    Dim sTemp As String
                    For m = 1 To 8
                        idx3 = InStr(idx3, strAllData, "<ts" & m)
                        If idx3 = 0 Then Exit Sub
                        ' Adding 5 skips "<tsN>". A probe reported as "unbound" is skipped, which
                        ' leaves that channel's value unchanged.
                        idx3 = idx3 + 5
                        idx = InStr(idx3, strAllData, "<")
                        If idx = 0 Then Exit Sub
                        sTemp = Mid(strAllData, idx3, idx - idx3)
                        idx3 = idx
                        If Not sTemp = "unbound" Then
                            bCelsius = InStr(sTemp, "C") > 0
                            ' Val reads the leading number and ignores the unit suffix. A "C"
                            ' anywhere marks Celsius and the value is kept as is; otherwise it is
                            ' converted, so 77 becomes 25. TemperatureSensor converts back to
                            ' Fahrenheit when MetricTemp is off.
                            If bCelsius Then sTemp = Val(sTemp) Else sTemp = CType((Val(sTemp) - 32) * (5 / 9), String)
                            TemperatureSensor(sKey & MODULE_TEMPERATURE & m, Replace(sTemp, ".", gDecimalCharacter), dTime)
                        End If
                    Next
                    Dim sROMS(7) As String
                    For m = 1 To 8
                        idx3 = InStr(idx3, strAllData, "<romcode" & m)
                        If idx3 = 0 Then Exit Sub
                        ' Adding 10 skips "<romcodeN>". The eight codes are kept in channel order
                        ' and joined with semicolons for the ROM_CODES setting of this host.
                        idx3 = idx3 + 10
                        idx = InStr(idx3, strAllData, "<")
                        If idx = 0 Then Exit Sub
                        sTemp = Mid(strAllData, idx3, idx - idx3)
                        idx3 = idx
                        sROMS(m - 1) = sTemp
                    Next
                    hs.SaveINISetting("ROM_CODES", sHost, Join(sROMS, ";"), "xapmcsWebControl.ini")
                    idx3 = InStr(idx3, strAllData, "<hs1>")
                    If idx3 = 0 Then Exit Sub
                    idx3 = idx3 + 5
                    idx = InStr(idx3, strAllData, "<")
                    If idx = 0 Then Exit Sub
                    sTemp = Mid(strAllData, idx3, idx - idx3)
                    ' Humidity always goes to the key suffix "11", the same key that
                    ' ParseWebControlData, SMTPEvent and HumidityLimits use.
                    HumiditySensor(sKey & "11", Val(sTemp), dTime)
                    For m = 1 To 3
                        idx3 = InStr(idx3, strAllData, "<aip" & m)
                        If idx3 = 0 Then Exit Sub
                        ' Adding 6 skips "<aipN>". The "." is replaced with gDecimalCharacter so
                        ' that AnalogSensor's culture-based conversion can read the number.
                        idx3 = idx3 + 6
                        idx = InStr(idx3, strAllData, "<")
                        If idx = 0 Then Exit Sub
                        sTemp = Mid(strAllData, idx3, idx - idx3)
                        idx3 = idx
                        AnalogSensor(sKey & MODULE_ANALOG & m, Replace(sTemp, ".", gDecimalCharacter), dTime)
                    Next
                Catch ex As Exception
                    hsWritelog("xapmcsWebControl", "GetCGI Data from " & sHost & " " & ex.Message)
                Finally
                    ' Finally also runs on every Exit Sub inside the Try, so the response is
                    ' closed on each early return.
                    objResponse.Close()
                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Builds the 14-character prefix shared by every channel key of one host. The first three
    ''' octets are each cut to three characters, followed by "_" and the port, or by the fourth
    ''' octet when no port is given. Underscores then pad the result to 14 characters. An empty host
    ''' gives a fixed key.
    ''' </summary>
    Public Function KeyFromIP(ByVal sHostIP As String) As String
        If sHostIP = "" Then Return "000000000_____"
        Dim idx As Short = InStrRev(sHostIP, ":")
        Dim sArray() As String = Split(Replace(sHostIP, ":", "."), ".")
        ' ReDim Preserve keeps exactly four parts. With a port the split yields five and the last
        ' is dropped; with fewer than four octets the missing parts become Nothing, which Left
        ' treats as empty.
        ReDim Preserve sArray(3)
        ' With a port, the fourth part is replaced by the text after the last colon.
        If idx > 0 Then sArray(3) = Mid(sHostIP, idx + 1)
        Dim sList() As String = {Left(sArray(0), 3), Left(sArray(1), 3), Left(sArray(2), 3), "_", sArray(3), "_______________"}
        ' Channel keys append a module code and a channel number to this prefix. The setters read
        ' the channel digit at position 16, which matches only when the module code is one
        ' character long.
        Return Left(Join(sList, ""), 14)
    End Function

    ''' <summary>
    ''' Runs one exchange with a host's connection slot. GetURL either starts a request and returns
    ''' nothing, or returns the reply buffered from an earlier request, so the page parsed on one
    ''' call answers a request started on an earlier call.
    ''' </summary>
    Public Sub GetWebControlData(ByRef sHost As String)
        Dim sReceived As String
        Dim sURL As String
        Dim sID As String
        Dim oSensor As Sensor

        hs.ActivateTray("xapmcsWebControl")
        If HostDictionary.ContainsKey(sHost) Then
            sURL = "http://" & sHost
            oSensor = HostDictionary.Item(sHost)
            ' WebModule is passed as text because GetURL takes its id by reference; it is
            ' converted back afterwards.
            sID = CType(oSensor.WebModule, String)
            sReceived = GetURL(sURL, sID)
            oSensor.WebModule = CType(sID, Short)
            ' An empty result means a request has just been started and no page is ready yet.
            If Not sReceived = "" Then ParseWebControlData(sHost, sReceived)
        End If
        hs.DeActivateTray("xapmcsWebControl")
    End Sub

    ''' <summary>
    ''' Drives one output channel, taking the channel from the digit at position 16 of the serial
    ''' number. setp is the level sent to the board, while setc is what SetDiscrete receives. With
    ''' ReversePolarity, setc is inverted and SetDiscrete inverts it again, so Value(0) ends up "1"
    ''' for on and "0" for off either way.
    ''' </summary>
    Public Sub OneWireOutput(ByRef oSensor As Sensor, ByRef Value As Boolean)
        On Error GoTo localerror

        Dim sCommand As String
        Dim xapCommand As String
        Dim serial As String
        Dim channel As String
        Dim setp As String
        Dim setc As String

        hs.ActivateTray("xapmcsWebControl")
        With oSensor
            serial = .serialNumber
            channel = Mid(serial, 16, 1)
            If Value Then
                xapCommand = "ON"
                setp = "1"
                If .ReversePolarity Then
                    setc = "0"
                Else
                    setc = "1"
                End If
            Else
                xapCommand = "OFF"
                setp = "0"
                If .ReversePolarity Then
                    setc = "1"
                Else
                    setc = "0"
                End If
            End If
            ' The local state is set before the command goes out, so a later reading showing the
            ' same state does not report it again.
            SetDiscrete(oSensor, setc)
            If .isPLC Then
                ' The tick count makes every request URL different.
                sCommand = "http://" & .HostIP & "/api/setttloutput.cgi?output=" & channel & "&state=" & setp & "&rand=" & Now.Ticks.ToString
                SendCommand(sCommand)
            Else
                ' The older interface encodes channel and level in the parameter name; channel 3
                ' switched on gives "0000W31=TTL3+ON".
                sCommand = "http://" & .HostIP & "/setoutps.cgi?0000W" & channel & setp & "=TTL" & channel & "+" & xapCommand
                SendCommand(sCommand)
            End If
            hs.ActivateTray("Output:" & serial)
        End With
        hs.DeActivateTray("xapmcsWebControl")
LocalExit:
        Exit Sub

localerror:
        hsWritelog("xapmcsWebControl", "OneWireOutput(2): ")
        Resume LocalExit
    End Sub

    ''' <summary>
    ''' Returns the reply buffered for connection slot id and clears it. When the buffer is empty or
    ''' was never filled, it instead starts a new request for href and returns that empty value, so
    ''' each slot alternates between issuing a request and delivering its reply.
    ''' </summary>
    Public Function GetURL(ByRef href As String, ByRef id As String) As String
        On Error GoTo localerror
        Dim sWebData As String
        Dim webModule As Short

        webModule = Val(id)

        sWebData = rtsINET_Data(webModule)
        If sWebData Is Nothing Then
            oTCPClient.GetURL(webModule, href)
        Else
            If sWebData = "" Then
                oTCPClient.GetURL(webModule, href)
            Else
                ' Clearing the buffer keeps the same reply from being parsed twice.
                rtsINET_Data(webModule) = ""
            End If
        End If
LocalExit:
        GetURL = sWebData
        Exit Function

localerror:
        hsWritelog("xapmcsWebControl", "GetURL")
        Resume LocalExit
    End Function

    ''' <summary>
    ''' Converts a millisecond timestamp by dropping its last three digits, so "1000123" becomes
    ''' 1000 seconds after the local epoch. The text must be longer than three characters. The zone
    ''' offset used is the one in effect now, not at the timestamp.
    ''' </summary>
    Private Function UnixTimeToVBDate(ByRef UnixTime As String) As Date
        Dim tValue As Integer
        tValue = Left(UnixTime, Len(UnixTime) - 3)
        UnixTimeToVBDate = DateAdd(DateInterval.Second, tValue, GetBeginningOfTime)
    End Function

    ''' <summary>
    ''' Inverse of UnixTimeToVBDate: whole seconds from the local epoch followed by "000", so 1000
    ''' seconds gives "1000000".
    ''' </summary>
    Private Function VBDateToUnixTime(ByRef vbDate As Date) As String
        Dim tValue As String
        tValue = DateDiff(DateInterval.Second, GetBeginningOfTime, vbDate)
        VBDateToUnixTime = tValue & "000"
    End Function

    ''' <summary>
    ''' Shifts the Unix epoch into local time. The API returns 1 for standard time and 2 for
    ''' daylight time, with a bias in minutes where UTC equals local time plus bias. A bias of −60
    ''' with no extra standard bias moves the epoch 60 minutes later. A result of 0 uses the epoch
    ''' unchanged; any other result leaves the default Date.
    ''' </summary>
    Private Function GetBeginningOfTime() As Date
        Dim tzi As TIME_ZONE_INFORMATION
        Dim lResult As Long

        ' Initialize sizes the two name buffers before the structure is passed to the API.
        tzi.Initialize()
        lResult = GetTimeZoneInformation(tzi)

        Select Case lResult
            Case 0
                GetBeginningOfTime = #1/1/1970#
            Case 1
                GetBeginningOfTime = DateAdd(DateInterval.Minute, -(tzi.bias + tzi.StandardBias), #1/1/1970#)
            Case 2
                GetBeginningOfTime = DateAdd(DateInterval.Minute, -(tzi.bias + tzi.DaylightBias), #1/1/1970#)
        End Select
    End Function

    ''' <summary>
    ''' Builds a one-off output request and runs it at once through GetSensorData, so it is skipped
    ''' while RequestModuleParameters holds gRequestingWebControlData.
    ''' </summary>
    Public Sub Relay(ByRef address As String, ByRef bValue As Boolean)
        Dim oQueue As New SensorQueue
        With oQueue
            .Sensor = SensorDictionary.Item(address)
            .Channel = 0
            .Value = bValue
            .Retry = 1
            .RequestType = REQUEST_OUTPUT
        End With
        GetSensorData(oQueue)
        oQueue = Nothing
    End Sub

    Public Sub SendCommand(ByVal sCommand As String)
        ' Every command goes through connection slot 8 of oTCPClient, whatever the host.
        oTCPClient.GetURL(8, sCommand)
    End Sub

    ''' <summary>
    ''' Routes a received page by the title text it contains. Configuration pages go to their
    ''' parsers and return; anything else is read as the status page. A status page whose timestamp
    ''' is not newer than the host's LastChange(0) is dropped, so a late or repeated reply cannot
    ''' roll values back.
    ''' </summary>
    Public Sub ParseWebControlData(ByRef sHost As String, ByVal sData As String)
        On Error GoTo LocalError
        Dim idx As Integer
        Dim idx1 As Integer
        Dim s As String
        Dim dTime As Date
        Dim bCelsius As Boolean
        Dim sArray() As String
        Dim sMFR As String = ""

        MessageASP.Echo(sMFR, Now, "Received from " & sHost & ", " & "Length=" & Len(sData), "")

        If InStr(sData, "Temperature Sensors Configuration") > 0 Then
            TemperatureLimits(sHost, sData)
            Exit Sub
        ElseIf InStr(sData, "Humidity Sensor Configuration") > 0 Then
            HumidityLimits(sHost, sData)
            Exit Sub
        ElseIf InStr(sData, "Analog Inputs Configuration") > 0 Then
            AnalogLimits(sHost, sData)
            Exit Sub
        ElseIf InStr(sData, "Digital Input Configuration") > 0 Then
            DiscreteInPolarity(sHost, sData)
            Exit Sub
        ElseIf InStr(sData, "Output Setup") > 0 Then
            idx = InStr(sData, "TTL")
            If idx = 0 Then Exit Sub
            ' The digit after "TTL" is the one-based output number, so "TTL3" selects index 2.
            ' Anything outside 0 to 7 is ignored.
            idx = Val(Mid(sData, idx + 3, 1)) - 1
            If idx >= 0 And idx <= 7 Then
                OutputLogic(sHost, sData, idx)
            End If
            Exit Sub
        End If


        Dim sTemperatures As String = ""
        Dim sHumidity As String = ""
        Dim sDiscreteIn As String = ""
        Dim sDiscreteOut As String = ""
        Dim sAnalog As String = ""

        idx = InStr(sData, "</table>")
        If idx > 0 Then
            idx1 = InStrRev(sData, "<td>", idx)
            If idx1 > 0 Then
                idx = InStrRev(sData, "</td>", idx - 12)
                s = Mid(sData, idx1 + 4, idx - idx1 - 4)
                dTime = ToDate(s)

                ' Fallback version text, kept when the version cell cannot be located.
                Dim sVersion As String = "v02.03.03"
                idx = InStrRev(sData, "</td>", idx - 5)
                If idx > 0 Then
                    idx1 = InStrRev(sData, "<td>", idx)
                    If idx1 > 0 Then
                        sVersion = Mid(sData, idx1 + 4, idx - idx1 - 5)
                    End If
                End If

                If HostDictionary.ContainsKey(sHost) Then
                    If dTime <= HostDictionary.Item(sHost).LastChange(0) Then
                        Exit Sub
                    End If
                End If

                Dim oSensor As Sensor = HostDictionary.Item(sHost)
                With oSensor
                    .LastChange(0) = dTime
                    .Version = sVersion
                    If Not .Present Then
                        .Present = True
                        hs.SendXap("", "xAPBSC.event", "input.state", xAPModule.IncludeContent(HostDictionary(sHost), 0, False), .Name & "." & oSensor.serialNumber & "." & Replace(DeviceTypeName(.FunctionType(0)), " ", ""), xAPModule.uID(xAPModule.ToLongHex(.Index(0))))
                    End If
                End With
                oSensor = Nothing

                ' Each section label is searched from the end of the previous one, so the labels
                ' must appear in this order: temperatures, humidity, inputs "1-8", analog "1-3",
                ' then the binary output state. A missing label leaves its section and all later
                ' sections empty.
                idx = InStr(idx, sData, "Temperature 1-8 ")
                If idx > 0 Then
                    idx = idx + 17
                    idx1 = InStr(idx, sData, "</p>")
                    If idx1 > 0 Then
                        sTemperatures = Trim(Mid(sData, idx, idx1 - idx))
                        idx = InStr(idx1, sData, "Humidity")
                        If idx > 0 Then
                            idx = idx + 10
                            idx1 = InStr(idx, sData, "</p>")
                            If idx1 > 0 Then
                                sHumidity = Trim(Mid(sData, idx, idx1 - idx))
                                idx = InStr(idx1, sData, "1-8")
                                If idx > 0 Then
                                    idx = idx + 5
                                    idx1 = InStr(idx, sData, "</p>")
                                    If idx1 > 0 Then
                                        sDiscreteIn = Trim(Mid(sData, idx, idx1 - idx))
                                        idx = InStr(idx1, sData, "1-3")
                                        If idx > 0 Then
                                            idx = idx + 5
                                            idx1 = InStr(idx, sData, "</p>")
                                            If idx1 > 0 Then
                                                sAnalog = Trim(Mid(sData, idx, idx1 - idx))
                                                idx = InStr(idx1, sData, "Current Port State Binary")
                                                If idx > 0 Then
                                                    idx = InStr(idx, sData, "<td>")
                                                    ' The eight characters of the output state start
                                                    ' five characters past the "<td>" found.
                                                    If idx > 0 Then sDiscreteOut = Mid(sData, idx + 5, 8)
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If

        If idx1 > 0 Then

            Dim sKey As String = KeyFromIP(sHost)

            sArray = Split(sTemperatures)
            ReDim Preserve sArray(7)
            ' "Cent" anywhere in the temperature section marks all eight values as Celsius;
            ' otherwise each is converted, so 77 becomes 25. ReDim Preserve pads a short list, so
            ' all eight channels are still visited.
            idx = InStr(sTemperatures, "Cent")
            bCelsius = idx > 0
            For idx = 0 To 7
                If bCelsius Then s = sArray(idx) Else s = (Val(sArray(idx)) - 32) * (5 / 9)
                TemperatureSensor(sKey & MODULE_TEMPERATURE & idx + 1, Replace(s, ".", gDecimalCharacter), dTime)
            Next

            HumiditySensor(sKey & "11", Val(sHumidity), dTime)

            ' Analog and input values are separated by " &nbsp;"; ReDim Preserve pads short lists
            ' to three and eight entries.
            sArray = Split(sAnalog, " &nbsp;")
            ReDim Preserve sArray(2)
            For idx = 0 To 2
                AnalogSensor(sKey & MODULE_ANALOG & idx + 1, Replace(sArray(idx), ".", gDecimalCharacter), dTime)
            Next

            sArray = Split(sDiscreteIn, " &nbsp;")
            ReDim Preserve sArray(7)
            For idx = 0 To 7
                sArray(idx) = Trim(sArray(idx))
                DiscreteSensor(sKey & MODULE_SWITCH & idx + 1, sArray(idx), dTime)
            Next

            ' The binary state lists output 8 first, so it is reversed: "00000101" turns outputs 1
            ' and 3 on and the rest off.
            ReDim sArray(7)
            For idx = 1 To 8
                sArray(8 - idx) = Mid(sDiscreteOut, idx, 1)
            Next

            For idx = 0 To 7
                DiscreteSensor(sKey & MODULE_RELAY & idx + 1, sArray(idx), dTime)
            Next

        End If
LocalExit:
        Exit Sub

LocalError:
        hsWritelog("xapmcsWebControlDebug", "ParseWebControlData")
        Resume LocalExit
    End Sub

    ''' <summary>
    ''' Reads the Invert checkbox for inputs I1 to I8: "checked" between an input's label cell and
    ''' the next "Invert" sets ReversePolarity. A label that is not found leaves that input
    ''' unchanged, and the search resumes from the previous position. A missing "Invert" ends the
    ''' scan.
    ''' </summary>
    Private Sub DiscreteInPolarity(ByRef sHost As String, ByRef sData As String)
        Dim bReverse As Boolean
        Dim idx As Integer
        Dim iChannel As Short
        Dim idx1 As Integer
        'Invert
        Dim sKey As String = KeyFromIP(sHost)
        idx1 = 1

        iChannel = 1
        Do
            idx = InStr(idx1, sData, "<td>I" & iChannel & "</td>")
            If idx > 0 Then
                idx1 = InStr(idx, sData, "Invert")
                If idx1 > 0 Then
                    bReverse = InStr(Mid(sData, idx, idx1 - idx), "checked") > 0
                    If SensorDictionary.ContainsKey(sKey & MODULE_SWITCH & iChannel) Then
                        SensorDictionary.Item(sKey & MODULE_SWITCH & iChannel).ReversePolarity = bReverse
                    End If
                Else
                    Exit Do
                End If
            End If
            iChannel = iChannel + 1
        Loop While iChannel <= 8
    End Sub

    ''' <summary>
    ''' The text after "U" is kept in sUpper and the text after "L" in sLower, both in
    ''' Celsius as the board sends them. They become the UL Off and LL On channels, converted
    ''' to Fahrenheit when MetricTemp is off (25 becomes 77).
    ''' </summary>
    Private Sub TemperatureLimits(ByRef sHost As String, ByRef sData As String)
        Dim sUpper(7) As String
        Dim sLower(7) As String
        Dim sROM(7) As String
        Dim sInWebFormat(7) As String
        Dim idx As Integer
        Dim idx1 As Integer
        Dim s As String
        Dim iChannel As Short
        Dim oSensor As Sensor

        ' Each pass reads three cells for one probe: the upper limit after "U", the lower limit
        ' after "L", and the next cell as the ROM code in web format. A missing cell exits the
        ' method before anything is applied to a sensor.
        idx1 = 1
        iChannel = 0
        Do
            idx = InStr(idx1, sData, "<td>U")
            If idx = 0 Then Exit Sub

            idx1 = InStr(idx + 5, sData, "</td>")
            If idx1 > 0 Then
                s = Trim(Mid(sData, idx + 5, idx1 - idx - 6))
                sUpper(iChannel) = MakeNumber(Mid(s, 2))
            End If

            idx = InStr(idx1 + 3, sData, "<td>L")
            If idx = 0 Then Exit Sub
            idx1 = InStr(idx + 5, sData, "</td>")
            If idx1 > 0 Then
                s = Trim(Mid(sData, idx + 5, idx1 - idx - 6))
                sLower(iChannel) = MakeNumber(Mid(s, 2))
            End If

            idx1 = idx1 + 3
            idx = InStr(idx1, sData, "<td>")
            If idx = 0 Then Exit Sub
            idx1 = InStr(idx, sData, "</td>")
            If idx1 = 0 Then Exit Sub
            sInWebFormat(iChannel) = Mid(sData, idx + 4, idx1 - idx - 4)
            iChannel = iChannel + 1
        Loop While iChannel <= 7
        ' Get Current ROM codes reported by this host
        idx1 = InStr(idx1, sData, "Rom Codes")
        If idx1 = 0 Then Exit Sub

        ' Each code is the 12 characters that start 8 past an occurrence of "center". A missing
        ' one ends the method before any sensor is updated.
        For iChannel = 0 To 7
            idx = InStr(idx1, sData, "center")
            If idx = 0 Then Exit Sub
            sROM(iChannel) = Mid(sData, idx + 8, 12)
            idx1 = idx + 20
        Next

        ' Codes are joined with semicolons in probe order for the ROM_CODES setting, as GetCGI
        ' does for the XML interface.
        hs.SaveINISetting("ROM_CODES", sHost, Join(sROM, ";"), "xapmcsWebControl.ini")

        Dim sKey As String = KeyFromIP(sHost)
        For iChannel = 0 To 7
            If SensorDictionary.ContainsKey(sKey & MODULE_TEMPERATURE & iChannel + 1) Then
                oSensor = SensorDictionary.Item(sKey & MODULE_TEMPERATURE & iChannel + 1)
                If sInWebFormat(iChannel) <> "000000000000" Then
                    oSensor.ROM = sInWebFormat(iChannel)
                End If

                ' Limits are kept in the displayed unit, so they round-trip with
                ' SetTemperatureLimit, which converts Fahrenheit back to Celsius before sending.
                If MetricTemp Then
                    oSensor.Calibration(CHANNEL_LL_ON) = sLower(iChannel)
                    oSensor.Calibration(CHANNEL_UL_OFF) = sUpper(iChannel)
                Else
                    ' Rounding to one decimal means 21.3 is stored as 70.3 rather than 70.34.
                    oSensor.Calibration(CHANNEL_LL_ON) = Math.Round(sLower(iChannel) * 1.8 + 32, 1)
                    oSensor.Calibration(CHANNEL_UL_OFF) = Math.Round(sUpper(iChannel) * 1.8 + 32, 1)
                End If
                oSensor = Nothing
            End If
        Next
    End Sub

    ''' <summary>
    ''' Field 0000W is stored as the LL On channel and 0001W as UL Off, the same fields
    ''' SetHumidityLimit posts. The +7 skips `value="`.
    ''' </summary>
    Private Sub HumidityLimits(ByRef sHost As String, ByRef sData As String)
        Dim sHigh As String
        Dim sLow As String
        Dim idx As Integer
        Dim idx1 As Integer

        ' Any missing marker exits before the sensor is touched, so the low and high limits are
        ' stored together or not at all.
        idx = InStr(sData, "0000W")
        If idx = 0 Then Exit Sub
        idx = idx + 6
        idx1 = InStr(idx, sData, "value=")
        If idx1 = 0 Then Exit Sub
        idx1 = idx1 + 7
        idx = InStr(idx1, sData, Chr(34))
        If idx = 0 Then Exit Sub
        sLow = Mid(sData, idx1, idx - idx1)

        idx = InStr(sData, "0001W")
        If idx = 0 Then Exit Sub
        idx = idx + 6
        idx1 = InStr(idx, sData, "value=")
        If idx1 = 0 Then Exit Sub
        idx1 = idx1 + 7
        idx = InStr(idx1, sData, Chr(34))
        If idx = 0 Then Exit Sub
        sHigh = Mid(sData, idx1, idx - idx1)

        Dim sKey As String = KeyFromIP(sHost)
        If SensorDictionary.ContainsKey(sKey & "11") Then
            With SensorDictionary.Item(sKey & "11")
                .Calibration(CHANNEL_LL_ON) = MakeNumber(sLow)
                .Calibration(CHANNEL_UL_OFF) = MakeNumber(sHigh)
            End With
        End If
    End Sub

    ''' <summary>
    ''' Reads the upper and lower limits of up to three analog channels from the page after the "A1"
    ''' heading, taking seven characters after each "U =" and "L =". Raw counts are divided by 102.4
    ''' and rounded to two decimals, so 512 becomes 5; SetAnalogLimit multiplies by the same factor.
    ''' Channels read before a missing marker keep their new limits.
    ''' </summary>
    Private Sub AnalogLimits(ByRef sHost As String, ByRef sData As String)
        Dim sHigh As String
        Dim sLow As String
        Dim idx, idx1 As Integer
        Dim iChannel As Short
        Dim s As String

        Dim sKey As String = KeyFromIP(sHost)
        idx = InStr(sData, "A1</div>")
        If idx = 0 Then Exit Sub
        idx1 = idx + 10
        iChannel = 1
        Do
            idx = InStr(idx1, sData, "U =")
            If idx = 0 Then Exit Do
            s = Mid(sData, idx + 3, 7)
            sHigh = MakeNumber(s)
            idx1 = InStr(idx, sData, "L =")
            If idx1 = 0 Then Exit Do
            s = Mid(sData, idx1 + 3, 7)
            sLow = MakeNumber(s)
            If SensorDictionary.ContainsKey(sKey & MODULE_ANALOG & iChannel) Then
                With SensorDictionary.Item(sKey & MODULE_ANALOG & iChannel)
                    .Calibration(CHANNEL_LL_ON) = (Math.Round(MakeNumber(sLow) / 102.4, 2))
                    .Calibration(CHANNEL_UL_OFF) = (Math.Round(MakeNumber(sHigh) / 102.4, 2))
                End With
            End If
            iChannel += 1
        Loop While iChannel <= 3
    End Sub

    ''' <summary>
    ''' Parses one output's setup page in page order: four checkboxes, the email address, the delay,
    ''' then the on and off expressions. Only a page with every marker reaches the end, where the
    ''' relay sensor is updated and bAcknowledgeEditRequest is set; an incomplete page returns
    ''' without acknowledging. Errors are logged and execution resumes at the next statement.
    ''' </summary>
    Private Sub OutputLogic(ByRef sHost As String, ByRef sData As String, ByVal iChannel As Short)
        On Error GoTo LocalError

        Dim sMatch As String() = {"0005W", "0006W", "0007W", "000AW"}
        Dim iPosition As Integer
        Dim bValue(3) As Boolean
        Dim sOffLogic As String
        Dim sOnLogic As String
        Dim iIndex As Short
        Dim sKey As String
        Dim idx As Integer
        Dim sDelay As String
        Dim sEmail As String
        Dim sData1 As String

        ' Stopping the wait timer ends SetOutputChannel's current 500 ms wait early.
        If Not OutputTimer Is Nothing Then OutputTimer.Stop()

        iPosition = 1
        sData1 = "Channel " & iChannel & "="
        For iIndex = 0 To 3
            idx = InStr(iPosition, sData, "id=""" & sMatch(iIndex))
            If idx = 0 Then Exit Sub
            iPosition = InStr(idx, sData, "/>")
            If iPosition = 0 Then Exit Sub
            ' The checkboxes come in the order 0005W, 0006W, 0007W, 000AW. 0006W becomes
            ' ReversePolarity and 000AW becomes EmailEnable, the same fields SetOutputPolarity
            ' sends.
            bValue(iIndex) = InStr(Mid(sData, idx, iPosition - idx), "checked") > 0
            sData1 += bValue(iIndex) & ","
        Next
        Debug.Print(sData1)

        idx = InStr(iPosition, sData, "id=""000BW")
        If idx = 0 Then Exit Sub
        iPosition = InStr(idx, sData, "</")
        If iPosition = 0 Then Exit Sub
        idx += 11
        ' NUL characters are removed from the address text before it is stored.
        sEmail = Replace(Mid(sData, idx, iPosition - idx), Chr(0), "")

        idx = InStr(iPosition, sData, "id=""000CW")
        If idx = 0 Then Exit Sub
        idx += 18
        iPosition = InStr(idx, sData, """")
        If iPosition = 0 Then Exit Sub
        sDelay = Mid(sData, idx, iPosition - idx)

        idx = InStr(iPosition, sData, "0008W"">")
        If idx = 0 Then Exit Sub
        idx += 7
        iPosition = InStr(idx, sData, "</")
        sOnLogic = Mid(sData, idx, iPosition - idx)
        ' The text "Invalid Expression" is stored as an empty expression.
        If sOnLogic = "Invalid Expression" Then sOnLogic = ""

        idx = InStr(iPosition, sData, "0009W"">")
        If idx = 0 Then Exit Sub
        idx += 7
        iPosition = InStr(idx, sData, "</")

        sOffLogic = Mid(sData, idx, iPosition - idx)
        If sOffLogic = "Invalid Expression" Then sOffLogic = ""

        sKey = KeyFromIP(sHost)
        ' The page channel is zero-based and the key number is one-based, so channel 0 updates
        ' relay key 1.
        Dim sKey1 As String = iChannel + 1
        If SensorDictionary.ContainsKey(sKey & MODULE_RELAY & sKey1) Then
            With SensorDictionary.Item(sKey & MODULE_RELAY & sKey1)
                .Calibration(CHANNEL_LL_ON) = sOnLogic
                .Calibration(CHANNEL_UL_OFF) = sOffLogic
                .Delay = sDelay
                .Email = sEmail
                .EmailEnable = bValue(3)
                .ReversePolarity = bValue(1)
            End With
        End If

        bAcknowledgeEditRequest = True
LocalExit:
        Exit Sub

LocalError:
        hsWritelog("xapmcsWebControlDebug", "OutputLogic")
        Resume Next
        Resume LocalExit
    End Sub

    ''' <summary>
    ''' Reads a status report received as email text for a host in HostDictionary. The time after
    ''' "Sent at:" and the date after "On the" are joined as "date time", which becomes the host's
    ''' LastChange(0) and marks it Present. The lines starting "I1=", "AN1=", "T1=", "H=" and
    ''' "TTL1=" must each follow the previous one; the outputs line may run to the end of the text.
    ''' </summary>
    Public Sub SMTPEvent(ByVal sData As String, ByVal sHost As String)
        On Error GoTo LocalError
        Dim sTemperatures As String
        Dim sAnalog As String
        Dim sDiscrete As String
        Dim sDiscreteOut As String
        Dim sHumidity As String
        Dim idx As Integer
        Dim idx1 As Integer
        Dim s As String
        Dim dTime As Date

        Dim sArray() As String
        Dim bCelsius As Boolean

        hs.ActivateTray("xapmcsWebControl")

        sTemperatures = ""
        sHumidity = ""
        sAnalog = ""
        sDiscreteOut = ""
        sDiscrete = ""

        If HostDictionary.ContainsKey(sHost) Then
            Dim oSensor As Sensor = HostDictionary.Item(sHost)

            If sData <> "" Then

                idx = InStr(sData, "Sent at:")
                If idx > 0 Then
                    idx = idx + 9
                    idx1 = InStr(idx, sData, "On the")
                    If idx1 > 0 Then
                        s = Trim(Mid(sData, idx, idx1 - idx))
                        idx1 = idx1 + 6
                        idx = InStr(idx1, sData, vbCr)
                        If idx > 0 Then
                            s = Trim(Mid(sData, idx1, idx - idx1)) & " " & s
                            dTime = ToDate(s)
                            oSensor.LastChange(0) = dTime
                            oSensor.Present = True

                            idx = InStr(idx, sData, "I1=")
                            idx1 = 0
                            If idx > 0 Then
                                idx1 = InStr(idx, sData, vbCrLf)
                                If idx1 > 0 Then
                                    sDiscrete = Mid(sData, idx, idx1 - idx)
                                    idx = InStr(idx1, sData, "AN1=")
                                    If idx > 0 Then
                                        idx1 = InStr(idx, sData, vbCrLf)
                                        If idx1 > 0 Then
                                            sAnalog = Mid(sData, idx, idx1 - idx)
                                            idx = InStr(idx1, sData, "T1=")
                                            If idx > 0 Then
                                                idx1 = InStr(idx, sData, vbCrLf)
                                                If idx1 > 0 Then
                                                    sTemperatures = Mid(sData, idx, idx1 - idx)
                                                    idx = InStr(idx1, sData, "H=")
                                                    If idx > 0 Then
                                                        idx1 = InStr(idx, sData, vbCrLf)
                                                        If idx1 > 0 Then
                                                            sHumidity = Mid(sData, idx, idx1 - idx)
                                                            idx = InStr(idx1, sData, "TTL1=")

                                                            If idx > 0 Then
                                                                idx1 = InStr(idx, sData, Chr(13))
                                                                If idx1 > 0 Then
                                                                    sDiscreteOut = Mid(sData, idx, idx1 - idx)
                                                                Else
                                                                    ' Setting idx1 to 1 lets a report whose outputs line
                                                                    ' ends the text still be distributed.
                                                                    idx1 = 1
                                                                    sDiscreteOut = Mid(sData, idx)
                                                                End If
                                                            End If

                                                        End If
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If

            End If
            If idx1 > 0 Then
                Dim sKey As String = KeyFromIP(sHost)
                ' Mid drops the leading label, "T1=" here and "AN1=", "I1=" or "TTL1=" below, and
                ' the rest is split on "=", each piece going through MakeNumber. A "C" anywhere
                ' marks Celsius; otherwise each value is converted, so 77 becomes 25.
                sArray = Split(Mid(sTemperatures, 4), "=")
                ReDim Preserve sArray(7)
                idx = InStr(sTemperatures, "C")
                bCelsius = idx > 0

                For idx = 0 To 7
                    Dim sItem As String = MakeNumber(sArray(idx))
                    If bCelsius Then
                    Else
                        sItem = (sItem - 32) * (5 / 9)
                    End If
                    TemperatureSensor(sKey & MODULE_TEMPERATURE & idx + 1, Replace(sItem, ".", gDecimalCharacter), dTime)
                Next

                HumiditySensor(sKey & "11", MakeNumber(Mid(sHumidity, 3)), dTime)

                sArray = Split(Mid(sAnalog, 5), "=")
                ReDim Preserve sArray(2)
                For idx = 0 To 2
                    AnalogSensor(sKey & MODULE_ANALOG & idx + 1, Replace(MakeNumber(sArray(idx)), ".", gDecimalCharacter), dTime)
                Next

                sArray = Split(Mid(sDiscrete, 4), "=")
                ReDim Preserve sArray(7)
                For idx = 0 To 7
                    DiscreteSensor(sKey & MODULE_SWITCH & idx + 1, MakeNumber(sArray(idx)), dTime)
                Next

                sArray = Split(Mid(sDiscreteOut, 6), "=")
                ReDim Preserve sArray(7)
                For idx = 0 To 7
                    DiscreteSensor(sKey & MODULE_RELAY & idx + 1, MakeNumber(sArray(idx)), dTime)
                Next

            End If
        End If
        hs.DeActivateTray("xapmcsWebControl")
LocalExit:
        Exit Sub
LocalError:
        hsWritelog("xapmcsWebControlDebug", "SMTPEvent")
        Resume LocalExit
    End Sub

    ''' <summary>
    ''' Sends one probe's limits and ROM code to the board. Fahrenheit input is converted to Celsius
    ''' first, and both limits are rounded to one decimal, so 77 is sent as 25. The probe index is
    ''' the address's last digit minus one with a leading zero, so a key ending in 3 sends
    ''' "0000W=02". The post is repeated after each of the eight relay edit handshakes.
    ''' </summary>
    Public Sub SetTemperatureLimit(ByRef Address As String, ByRef sLower As String, ByRef sUpper As String, ByRef sROM As String)
        Dim iChannel As Short
        Dim sLowerLimit As String
        Dim sUpperLimit As String
        Dim sChannel As String
        Dim oSensor As Sensor

        For iChannel = 1 To 8
            sChannel = Left(Address, 14) & MODULE_RELAY & iChannel
            SetOutputChannel(sChannel)
            If Not MetricTemp Then
                sLowerLimit = Math.Round((sLower - 32) * (5 / 9), 1)
                sUpperLimit = Math.Round((sUpper - 32) * (5 / 9), 1)
            Else
                sLowerLimit = Math.Round(CDbl(sLower), 1)
                sUpperLimit = Math.Round(CDbl(sUpper), 1)
            End If

            If SensorDictionary.ContainsKey(Address) Then
                oSensor = SensorDictionary.Item(Address)
                SendCommand("http://" & oSensor.HostIP & "/tempsnrs.cgi?0000W=0" & (Val(Right(Address, 1)) - 1) & "&0001W=" & sUpperLimit & "&0002W=" & sLowerLimit & "&0003W=" & sROM & "&Submit=Submit")
                oSensor = Nothing
            End If
        Next
    End Sub

    Public Sub SetHumidityLimit(ByRef Address As String, ByRef sLower As String, ByRef sUpper As String)
        Dim iChannel As Short
        Dim sLowerLimit As String
        Dim sUpperLimit As String
        Dim sChannel As String
        Dim oSensor As Sensor

        ' Same pattern as SetTemperatureLimit. The humidity limits go as 0000W (low) and 0001W
        ' (high), the fields HumidityLimits reads back, after each of the eight relay edit
        ' handshakes.
        For iChannel = 1 To 8
            sChannel = Left(Address, 14) & MODULE_RELAY & iChannel
            SetOutputChannel(sChannel)
            If SensorDictionary.ContainsKey(Address) Then
                oSensor = SensorDictionary.Item(Address)
                sLowerLimit = Math.Round(CDbl(sLower), 0)
                sUpperLimit = Math.Round(CDbl(sUpper), 0)

                SendCommand("http://" & oSensor.HostIP & "/humsnrs.cgi?0000W=" & sLower & "&0001W=" & sUpper & "&Submit=Submit")
                oSensor = Nothing
            End If
        Next
    End Sub

    ''' <summary>
    ''' Scales both limits by 102.4 and rounds to whole counts, so 5 becomes 512, the inverse of
    ''' AnalogLimits. The channel digit at position 16 minus one selects the input; 0001W carries
    ''' the lower limit and 0002W the upper.
    ''' </summary>
    Public Sub SetAnalogLimit(ByRef Address As String, ByRef sLower As String, ByRef sUpper As String)
        Dim iChannel As Short
        Dim sUpperLimit As String
        Dim sLowerLimit As String
        Dim sChannel As String
        Dim oSensor As Sensor

        For iChannel = 1 To 8
            sChannel = Left(Address, 14) & MODULE_RELAY & iChannel
            SetOutputChannel(sChannel)

            sLowerLimit = Math.Round(CDbl(MakeNumber(sLower)) * 102.4, 0)
            sUpperLimit = Math.Round(CDbl(MakeNumber(sUpper)) * 102.4, 0)
            If SensorDictionary.ContainsKey(Address) Then
                oSensor = SensorDictionary.Item(Address)
                Dim channel_number_string As String = Val(Mid(Address, 16, 1) - 1)
                SendCommand("http://" & oSensor.HostIP & "/alogcfg.cgi?0000W=0" & channel_number_string & "&0001W=" & sLowerLimit & "&0002W=" & sUpperLimit & "&Submit=Submit")
                oSensor = Nothing
            End If
        Next
    End Sub

    ''' <summary>
    ''' Opens the edit page of one relay and waits for OutputLogic to acknowledge it. The digit at
    ''' position 16 minus one is the board's output index, so "3" sends "0000E02=Edit". Each of up
    ''' to two attempts sends the request, then waits in up to ten 500 ms rounds, sleeping in 100 ms
    ''' steps. An unanswered call therefore blocks the calling thread for about ten seconds, while
    ''' an unknown address returns at once.
    ''' </summary>
    Public Sub SetOutputChannel(ByRef Address As String)
        Dim k As Short
        Dim iChannel As String = Val(Mid(Address, 16, 1)) - 1
        If SensorDictionary.ContainsKey(Address) Then
            For k = 1 To 2
                bAcknowledgeEditRequest = False
                Dim oSensor As Sensor = SensorDictionary.Item(Address)
                SendCommand("http://" & oSensor.HostIP & "/opscfg.cgi?0000E0" & iChannel & "=Edit")
                oSensor = Nothing
                If OutputTimer Is Nothing Then OutputTimer = New System.Timers.Timer
                For i As Short = 0 To 9
                    ' The flag is cleared on success too, so the next call starts without an
                    ' acknowledgement.
                    If bAcknowledgeEditRequest Then
                        bAcknowledgeEditRequest = False
                        Exit Sub
                    Else
                        With OutputTimer
                            .AutoReset = False
                            .Interval = 500
                            .Start()
                        End With
                        Do While OutputTimer.Enabled
                            Threading.Thread.Sleep(100)
                        Loop
                    End If
                Next
            Next
        End If
    End Sub

    ''' <summary>
    ''' Stopping the timer turns Enabled off, which ends the sleep loop in SetOutputChannel.
    ''' </summary>
    Private Sub OutputTimer_Tick(ByVal sender As Object, ByVal eventArgs As System.EventArgs) Handles OutputTimer.Elapsed
        OutputTimer.Stop()
    End Sub

    Public Sub SetTimer(ByRef Address As String, ByVal sWeekday As String, ByVal sMonthDay As String, ByVal sHourMinute As String)

    End Sub

    ''' <summary>
    ''' Posts the on and off expressions, escaped by Encode, as 0008W and 0009W, the fields
    ''' OutputLogic reads back. No edit handshake is made first.
    ''' </summary>
    Public Sub SetOutputLogic(ByRef Address As String, ByRef sOn As String, ByRef sOff As String)
        If SensorDictionary.ContainsKey(Address) Then
            Dim oSensor As Sensor = SensorDictionary.Item(Address)
            SendCommand("http://" & oSensor.HostIP & "/op_parms.cgi?0008W=" & Encode(sOn) & "&0009W=" & Encode(sOff) & "&Submit2=Submit")

            oSensor = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Builds the output parameter form. 0005W and 0007W always carry both 0 and 1. 0006W adds 1
    ''' only when inverting, and 000AW adds 1 plus the escaped address only when email is on; an
    ''' empty delay is sent as "0.0". Inverting with email off and no delay gives
    ''' "0005W=0&amp;0005W=1&amp;0006W=0&amp;0006W=1&amp;0007W=0&amp;0007W=1&amp;000AW=0&amp;000BW=&amp;000CW=0.0&amp;Submit=Submit".
    ''' </summary>
    Public Sub SetOutputPolarity(ByRef Address As String, ByRef bInvert As Boolean, ByRef sDelay As String, ByRef bEmailEnable As Boolean, ByRef sEmail As String)
        Dim sCommand As String
        If SensorDictionary.ContainsKey(Address) Then
            Dim oSensor As Sensor = SensorDictionary.Item(Address)
            sCommand = "http://" & oSensor.HostIP & "/op_parms.cgi?0005W=0&0005W=1&0006W=0"
            'Apply Polarity
            If bInvert Then sCommand = sCommand & "&0006W=1"

            sCommand = sCommand & "&0007W=0&0007W=1&000AW=0"

            If bEmailEnable Then
                sCommand = sCommand & "&000AW=1&000BW=" & Encode(sEmail)
            Else
                sCommand = sCommand & "&000BW="
            End If

            sCommand = sCommand & "&000CW="

            If Not sDelay = "" Then
                sCommand = sCommand & Encode(sDelay)
            Else
                sCommand = sCommand & "0.0"
            End If

            sCommand = sCommand & "&Submit=Submit"
            SendCommand(sCommand)
            oSensor = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Makes one edit handshake on relay 1, then posts the eight digital input polarity fields.
    ''' Each input always sends its field with 0 and adds a second copy with 1 when its sReverse
    ''' entry is non-zero. The copy is padded to eight entries, so missing entries read as 0.
    ''' </summary>
    Public Sub SetInputPolarity(ByRef Address As String, ByRef sReverse() As String)
        Dim iIPC As Short
        Dim iIPA As Integer
        Dim sCommand As String
        Dim sChannel As String
        For iIPA = 1 To 1
            sChannel = Left(Address, 14) & MODULE_RELAY & iIPA
            SetOutputChannel(sChannel)
            If SensorDictionary.ContainsKey(Address) Then
                Dim oSensor As Sensor = SensorDictionary.Item(Address)
                Dim sReverseTemp() As String = sReverse
                ReDim Preserve sReverseTemp(7)


                sCommand = "/digipcfg.cgi?"

                For iIPC = 0 To 7
                    ' The field name is "000" followed by the last character of xAPModule.ToHex(8
                    ' + input index), giving one field name per input.
                    sCommand = sCommand & "000" & Right(xAPModule.ToHex(8 + iIPC), 1) & "W=0&"
                    If Not Val(sReverseTemp(iIPC)) = 0 Then sCommand = sCommand & "000" & Right(xAPModule.ToHex(8 + iIPC), 1) & "W=1&"
                Next

                sCommand = sCommand & "&Submit=Submit"

                SendCommand("http://" & oSensor.HostIP & sCommand)
                oSensor = Nothing
            End If
        Next
    End Sub

    ''' <summary>
    ''' Asks the board for configuration page 0001E, used for temperature limits.
    ''' </summary>
    Public Sub RequestTemperatureLimits(ByRef sIP As String)
        SendCommand("http://" & sIP & "/op_parms.cgi?0001E=Edit")
    End Sub

    ''' <summary>
    ''' Hosts with the XML interface take polarity from each switch's stored CAL setting: a non-zero
    ''' first semicolon-separated field means reversed, and an empty setting means normal. Other
    ''' hosts get one relay edit handshake, then a request for configuration page 0004E.
    ''' </summary>
    Public Sub RequestDiscreteInputPolarities(ByRef sIP As String)
        Dim bReverse As Boolean
        Dim sCal As String
        Dim sAddress As String
        Dim sName As String
        Dim sArray() As String
        Dim k As Integer

        If HostDictionary.ContainsKey(sIP) Then
            If HostDictionary.Item(sIP).isPLC Then
                For k = 1 To 8
                    sName = Left(KeyFromIP(sIP), 14) & MODULE_SWITCH & k
                    sCal = hs.GetIniSetting(sName, "CAL", "", "xapmcsWebControl.ini")
                    sArray = Split(sCal, ";")
                    bReverse = Val(sArray(0)) > 0
                    If SensorDictionary.ContainsKey(sName) Then SensorDictionary.Item(sName).ReversePolarity = bReverse
                Next
                Exit Sub
            End If
        End If

        For k = 1 To 1
            sAddress = Left(KeyFromIP(sIP), 14) & MODULE_RELAY & k
            SetOutputChannel(sAddress)
            SendCommand("http://" & sIP & "/op_parms.cgi?0004E=Edit")
        Next

    End Sub

    ''' <summary>
    ''' Handles relays the same way RequestDiscreteInputPolarities handles inputs. For other hosts,
    ''' the edit request for the zero-based channel is sent without waiting for an acknowledgement.
    ''' </summary>
    Public Sub RequestOutputLogic(ByRef sHost As String, ByVal iChannel As Short)
        Dim sArray() As String
        Dim bReverse As Boolean
        Dim sCal As String
        Dim sName As String
        Dim k As Integer

        If HostDictionary.ContainsKey(sHost) Then
            If HostDictionary.Item(sHost).isPLC Then
                For k = 1 To 8
                    sName = Left(KeyFromIP(sHost), 14) & MODULE_RELAY & k
                    sCal = hs.GetIniSetting(sName, "CAL", "", "xapmcsWebControl.ini")
                    sArray = Split(sCal, ";")
                    bReverse = Val(sArray(0)) > 0
                    If SensorDictionary.ContainsKey(sName) Then SensorDictionary.Item(sName).ReversePolarity = bReverse
                Next
                Exit Sub
            End If
        End If
        SendCommand("http://" & sHost & "/opscfg.cgi?0000E0" & iChannel & "=Edit")
    End Sub

    ''' <summary>
    ''' Asks the board for configuration page 0003E, used for analog limits.
    ''' </summary>
    Public Sub RequestAnalogLimits(ByRef sHost As String)
        SendCommand("http://" & sHost & "/op_parms.cgi?0003E=Edit")
    End Sub

    ''' <summary>
    ''' Asks the board for configuration page 0002E, used for humidity limits.
    ''' </summary>
    Public Sub RequestHumidityLimits(ByRef sHost As String)
        SendCommand("http://" & sHost & "/op_parms.cgi?0002E=Edit")
    End Sub

    ''' <summary>
    ''' Pushes every stored limit of every host back to its board. The three setters each run their
    ''' own eight handshakes. One host with all twelve limited sensors therefore causes 8 × (1 + 12
    ''' × 8) = 776 SetOutputChannel calls and 768 posts, and each unanswered handshake waits up to
    ''' ten seconds.
    ''' </summary>
    Public Sub SetLimits()
        For Each kvpHost As KeyValuePair(Of String, Sensor) In HostDictionary
            Dim sKey As String = KeyFromIP(kvpHost.Key)
            For iChannel As Short = 1 To 8
                Dim sSensorAddress As String = sKey & MODULE_RELAY & iChannel
                SetOutputChannel(sSensorAddress)
                For iSensor As Short = 1 To 8
                    Dim OneWireAddress As String = sKey & MODULE_TEMPERATURE & iSensor
                    If SensorDictionary.ContainsKey(OneWireAddress) Then
                        Dim oSensor As Sensor = SensorDictionary.Item(OneWireAddress)
                        SetTemperatureLimit(OneWireAddress, oSensor.Calibration(CHANNEL_LL_ON), oSensor.Calibration(CHANNEL_UL_OFF), oSensor.ROM)
                        oSensor = Nothing
                    End If
                Next
                For iSensor As Short = 1 To 1
                    Dim OneWireAddress As String = sKey & MODULE_HUMIDITY & iSensor
                    If SensorDictionary.ContainsKey(OneWireAddress) Then
                        Dim oSensor As Sensor = SensorDictionary.Item(OneWireAddress)
                        SetHumidityLimit(OneWireAddress, oSensor.Calibration(CHANNEL_LL_ON), oSensor.Calibration(CHANNEL_UL_OFF))
                        oSensor = Nothing
                    End If
                Next
                For iSensor As Short = 1 To 3
                    Dim OneWireAddress As String = sKey & MODULE_ANALOG & iSensor
                    If SensorDictionary.ContainsKey(OneWireAddress) Then
                        Dim oSensor As Sensor = SensorDictionary.Item(OneWireAddress)
                        SetAnalogLimit(OneWireAddress, oSensor.Calibration(CHANNEL_LL_ON), oSensor.Calibration(CHANNEL_UL_OFF))
                        oSensor = Nothing
                    End If
                Next
            Next
        Next
    End Sub

    ''' <summary>
    ''' Sends every configuration request to up to eight hosts listed as HostIP0 to HostIP7, with
    ''' quotes removed and empty entries skipped. gRequestingWebControlData stays set for the whole
    ''' run, so GetSensorData skips polls and output requests meanwhile.
    ''' </summary>
    Public Sub RequestModuleParameters()
        gRequestingWebControlData = True
        Dim sIP As String
        For i As Short = 0 To 7
            sIP = Replace(hs.GetIniSetting("WEBCONTROL", "HostIP" & i, "", "xapmcsWebControl.ini"), Chr(34), "")
            If Not sIP = "" Then
                RequestTemperatureLimits(sIP)
                RequestHumidityLimits(sIP)
                RequestAnalogLimits(sIP)
                RequestDiscreteInputPolarities(sIP)
                For j As Short = 0 To 7
                    RequestOutputLogic(sIP, j)
                Next
            End If
        Next

        gRequestingWebControlData = False
    End Sub

    ''' <summary>
    ''' Each DeltaDictionary entry pairs a sensor address with a reference sensor. The difference
    ''' between their channel 0 values becomes Value(2) of the keyed sensor, so 22.5 against 20
    ''' stores 2.5. The reporting threshold follows the sensor's type, and LastChange takes the
    ''' current time rather than a sample time.
    ''' </summary>
    Public Sub ComputeDeltaSensors()
        Dim nDelta As Single
        Dim nDeltaB As Single
        Dim newValue As Single
        Dim oSensor As Sensor
        For Each myKeyValuePair As KeyValuePair(Of String, Sensor) In DeltaDictionary
            oSensor = SensorDictionary.Item(myKeyValuePair.Key)
            newValue = MakeNumber(oSensor.Value(0))
            Dim oldValue As Single = MakeNumber(myKeyValuePair.Value.Value(0))
            nDeltaB = newValue - oldValue
            If oSensor.FunctionType(0) = FunctionType.Temperature Then
                nDelta = gTemperatureDelta
            ElseIf oSensor.FunctionType(0) = FunctionType.Humidity Then
                nDelta = gHumidityDelta
            Else
                nDelta = gAnalogDelta
            End If
            oSensor.Value(2) = nDeltaB
            If Math.Abs(oSensor.ReportedValue(2) - nDeltaB) > nDelta Then
                oSensor.LastChange(2) = Now
                oSensor.ReportedValue(2) = nDeltaB
                FormatAnalog(oSensor, 2, "")
            End If
        Next
        oSensor = Nothing
    End Sub

    ''' <summary>
    ''' Escapes only "&amp;", space, "|" and "!" for a query string; every other character passes
    ''' unchanged, so "a &amp; b" becomes "a+%26+b".
    ''' </summary>
    Private Function Encode(ByVal sRaw As String) As String
        Dim idx As Integer
        Dim sChar As String
        Dim sResult As String = ""
        For idx = 1 To Len(sRaw)
            sChar = Mid(sRaw, idx, 1)
            If sChar = "&" Then
                sResult = sResult & "%26"
            ElseIf sChar = " " Then
                sResult = sResult & "+"
            ElseIf sChar = "|" Then
                sResult = sResult & "%7C"
            ElseIf sChar = "!" Then
                sResult = sResult & "%21"
            Else
                sResult = sResult & sChar
            End If
        Next
        Return sResult
    End Function
#End Region

    ''' <summary>
    ''' Eight 16-bit fields in the order of the Win32 SYSTEMTIME, embedded twice in
    ''' TIME_ZONE_INFORMATION.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> Private Structure SYSTEMTIME
        Dim wYear As Short
        Dim wMonth As Short
        Dim wDayOfWeek As Short
        Dim wDay As Short
        Dim wHour As Short
        Dim wMinute As Short
        Dim wSecond As Short
        Dim wMilliseconds As Short
    End Structure

    ''' <summary>
    ''' Follows the layout of the Win32 time zone structure, with biases in minutes. Each name field
    ''' holds 64 bytes once Initialize has run.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)> Private Structure TIME_ZONE_INFORMATION
        Dim bias As Integer
        <VBFixedArray(63)> Public StandardName() As Byte
        Dim StandardDate As SYSTEMTIME
        Dim StandardBias As Integer
        <VBFixedArray(63)> Public DaylightName() As Byte
        Dim DaylightDate As SYSTEMTIME
        Dim DaylightBias As Integer

        Public Sub Initialize()
            ReDim StandardName(63)
            ReDim DaylightName(63)
        End Sub
    End Structure

    <StructLayout(LayoutKind.Sequential)> Private Structure RECT
        Dim Left_Renamed As Integer
        Dim Top As Integer
        Dim Right_Renamed As Integer
        Dim Bottom As Integer
    End Structure

    <DllImport("user32", EntryPoint:="GetWindowRect", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)> Private Function GetWindowRect(ByVal hwnd As Integer, ByRef lpRect As RECT) As Integer
    End Function

    <DllImport("user32", EntryPoint:="SendMessageA", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)> Private Function SendMessage(ByVal hwnd As Integer, ByVal wMsg As Short, ByVal wParam As Short, ByVal lParam As Integer) As Integer
    End Function

    ''' <summary>
    ''' Its return value says which bias of the structure is in effect; GetBeginningOfTime chooses
    ''' the epoch offset from it.
    ''' </summary>
    <DllImport("kernel32", EntryPoint:="GetTimeZoneInformation", CharSet:=CharSet.Ansi, SetLastError:=True, ExactSpelling:=True)> Private Function GetTimeZoneInformation(ByRef lpTimeZoneInformation As TIME_ZONE_INFORMATION) As Integer
    End Function

End Module
