Imports System.Object
Imports VB = Microsoft.VisualBasic
Imports System.IO
Imports System.Linq

Imports System.Collections.Generic
Imports System.Timers
Imports xapHTTPTray

''' <summary>
''' Turns sensor readings into xAP BSC messages and applies incoming xAP BSC commands to the sensors
''' held in SensorDictionary, HostDictionary and ThermostatDictionary. ReadMessage sorts incoming
''' messages: queries go to BSCQuery, which replies with xAPBSC.info for every matching channel, and
''' commands go to BSCCmd, which stores the new setting on the Sensor and pushes it to the board
''' through CommPort. The Format routines, BSCQuery and the two timer handlers build their message
''' bodies with IncludeContent and their addresses and UIDs with DeviceTypeName, ToLongHex and uID.
''' The hex, rounding and HTML helpers produce the text shown for each channel. BSCTimer triggers a
''' periodic wildcard BSCQuery, and BSCInfoTimer broadcasts the first four channels of every sensor.
''' </summary>
Friend Module xAPModule


    ' ********************************************************************************************************************
    ' declarations
    ' ********************************************************************************************************************

    Public Const MAX_CHANNEL As Short = 7
    Public gXAPEcho As Boolean
    Public gArrIniKey() As String
    Public gArrIniSection() As String
    Public gArrIniDefault As Object
    Public gThisComputer As String
    Public gHomeseerPath As String
    ''' <summary>
    ''' Base UID. uID keeps all of it except the last two characters and appends a channel's hex
    ''' index, so it must hold at least two characters.
    ''' </summary>
    Public gXapUID As String

    'Homeseer Constants
    Public Const q As String = """"

    ''' <summary>
    ''' A channel's type as Sensor.FunctionType holds it, under the j constants of Common. Pump,
    ''' Alarm and TimeDate are types that no channel of these boards takes.
    ''' </summary>
    Public Enum DeviceType As Short
        Temperature = jTemperature
        Humidity = jHumidity
        Switch = jSwitch
        Relay = jRelay
        Var = jIndex
        User0 = jUser0
        User1 = jUser1
        User2 = jUser2
        User3 = jUser3
        CumulativeON = jCumulative
        Analog = jVoltage
        TempRate = jTemperatureRate
        HumRate = jHumidityRate
        VoltRate = jVoltageRate
        ' From here on the types are settings and outputs, which xAPBSC.cmd sets.
        iReserved = jCHANNEL_SWITCH_LL
        Email = jCHANNEL_EMAIL
        Setpoint = jSetpoint
        Thermostat = jDelta
        ''' <summary>
        ''' These three values follow jNextDeviceType rather than taking a constant from Common.
        ''' </summary>
        Pump = jNextDeviceType + 1
        Alarm = jNextDeviceType + 2
        TimeDate = jNextDeviceType + 3
    End Enum

#Region "Event Handlers"
    ''' <summary>
    ''' Its Elapsed event runs BSCInfoTimer_Tick, which broadcasts xAPBSC.info for channels 0 to 3
    ''' of every sensor.
    ''' </summary>
    Public WithEvents BSCInfoTimer As System.Timers.Timer

    ''' <summary>
    ''' Its Elapsed event runs BSCTimer_Tick, which counts down gSendBSCinfoCount and runs a
    ''' wildcard BSCQuery when the count reaches zero.
    ''' </summary>
    Public WithEvents BSCTimer As System.Timers.Timer

#End Region

    ' ********************************************************************************************************************
    '   CreateFolders()
    '
    '   Create the specified folder hierarchy if the folder does not exist
    '
    '   Input:  s   -   Fully qualified folder name
    '
    '   Output:     -   None
    ' ********************************************************************************************************************
    Public Sub CreateFolders(ByRef s As String)
        On Error GoTo err_
        Dim i As Short
        Dim sTemp As String
        Dim sPart() As String

        ' Finds the end of the root that already exists. With a drive path, i is the colon, so the
        ' root is "C:". With a UNC path, i stops just before the backslash that follows the share
        ' name.
        i = InStr(s, ":")
        If i = 0 Then
            i = InStr(s, "\\")
            If i = 0 Then                   ' Not an acceptable path.
                Exit Sub
            Else
                ' Skips the leading "\\" and finds the backslash after the server name, then the
                ' one after the share. Example: "\\srv\share\d\f.txt" gives 6, then 12, then i =
                ' 11, so the root is "\\srv\share".
                i = InStr(i + 2, s, "\")
                If i = 0 Then
                    Exit Sub
                End If
                i = InStr(i + 1, s, "\")
                If i = 0 Then
                    Exit Sub
                End If
                i -= 1
            End If
        End If

        sTemp = Microsoft.VisualBasic.Left(s, i)
        ' Because the remainder starts with "\", element 0 of the split is always empty, which is
        ' why the loop below starts at 1.
        sPart = Split(Mid(s, i + 1), "\")

        ' The last element is never created, because it is taken as a file name. "C:\a\b\file.txt"
        ' splits to "", "a", "b", "file.txt" and creates C:\a and C:\a\b. "C:\a\b" creates only
        ' C:\a. A trailing backslash makes the last element empty, so the whole chain is created.
        For i = 1 To UBound(sPart) - 1
            sTemp = sTemp & "\" & sPart(i)
            If Not Directory.Exists(sTemp) Then
                Directory.CreateDirectory(sTemp)
            End If
        Next

exit_:
        Exit Sub
err_:
        hsWritelog("xapmcsWebControl", " CreateFolders " & sTemp)
        Resume exit_
        Resume Next
    End Sub

    Public Sub ReadMessage(ByRef oXapMessage As XapMessage)
        On Error GoTo err_
        Dim iChannel As Short
        Dim sUID, sState As String


        With oXapMessage
            sUID = ""

            ' Queries and commands are handled only when CompareTarget matches this program's
            ' gXapSource. Every other class or target is ignored.
            If .CompareClass("xAPBSC.query") Then
                If .CompareTarget(Common.gXapSource) Then
                    BSCQuery(.MsgTarget)
                End If
            ElseIf .CompareClass("xAPBSC.cmd") Then
                If .CompareTarget(Common.gXapSource) Then
                    sState = .GetItem("output.state", "State")
                    If Common.DebugLog Then hsWritelog("xapmcsWebControlDebug", "BSCCmd Output.State")
                    ' "Unknown" marks an item that is missing. When there is no single unnumbered
                    ' output.state block, the numbered blocks output.state.1, output.state.2 and
                    ' so on are read instead.
                    If sState = "Unknown" Then
                        iChannel = 1
                        ' Stops at the first numbered block that is missing, and reads at most
                        ' eight blocks (1 to 8). Each block is passed to BSCCmd on its own with
                        ' its own ID, State, Text and Level.
                        Do
                            sState = .GetItem("output.state." & iChannel, "State")
                            If sState = "Unknown" Then Exit Do
                            sUID = .GetItem("output.state." & iChannel, "ID")
                            If Common.DebugLog Then hsWritelog("xapmcsWebControlDebug", "BSCCmd output.state." & iChannel & " ID=" & sUID)

                            BSCCmd(.MsgTarget, sUID, .GetItem("output.state." & iChannel, "State"), .GetItem("output.state." & iChannel, "Text"), .GetItem("output.state." & iChannel, "Level"))
                            iChannel += 1
                        Loop Until iChannel > 8
                    Else
                        ' Single-block form. An ID of "Unknown" becomes the wildcard UID -1 in
                        ' BSCCmd.
                        sUID = .GetItem("output.state", "ID")
                        BSCCmd(.MsgTarget, sUID, .GetItem("output.state", "State"), .GetItem("output.state", "Text"), .GetItem("output.state", "Level"))
                    End If
                End If
            End If
        End With
exit_:
        Exit Sub
err_:
        hsWritelog("xapmcsWebControl", "Readmessage")
        Resume exit_

    End Sub

    '-------------------------------------------------------------------------------------------------------
    '   FormatAnalog
    '   Send an xAPBSC.event for an analog channel of a sensor
    '   Input: oSensor      -   Sensor object
    '          iChannel     -   Channel of the sensor
    '-------------------------------------------------------------------------------------------------------
    Public Sub FormatAnalog(ByRef oSensor As Sensor, ByRef iChannel As Short, Optional ByRef sChannel As String = "")
        On Error GoTo err_
        Dim sSource, sType, sUID As String
        Dim sNumber, sValue, SerialNumber As String

        With oSensor
            SerialNumber = .serialNumber
            ' The channel's Index becomes a four-digit hex string, for example 300 gives "012C",
            ' and uID then joins it to the base UID.
            sUID = ToLongHex(.Index(iChannel))
            sValue = .Value(iChannel)
            sNumber = MakeNumber(sValue)
            If Common.DebugLog Then hsWritelog("xapmcsWebControlDebug", "Format Analog " & SerialNumber & "=" & sNumber & ", accept=" & (.Accept(iChannel) = 0) & ", Channel=" & iChannel & ", Type=" & .FunctionType(iChannel))
            sSource = "input.state"

            ' Nothing is sent for a channel that is not accepted, or that has no function type (a
            ' negative FunctionType).
            If .Accept(iChannel) = True Then
                If .FunctionType(iChannel) > -1 Then
                    sType = DeviceTypeName(.FunctionType(iChannel))
                Else
                    Exit Sub
                End If
                ' The source address is Name.SerialNumber.TypeName with the spaces removed from
                ' the type name. The body is the name/value list built by IncludeContent.
                hs.SendXAP("", "xAPBSC.event", sSource, IncludeContent(oSensor, iChannel), .Name & "." & .SerialNumber & "." & Replace(sType, " ", ""), uID(sUID))

            End If
        End With
exit_:
        Exit Sub
err_:
        hsWritelog("xapmcsWebControl", "FormatAnalog " & SerialNumber & " Channel=" & iChannel & "=" & sValue)
        Resume exit_
    End Sub
    '-------------------------------------------------------------------------------------------------------------------
    '   ToHex
    '   Convert decimal to hex
    '-------------------------------------------------------------------------------------------------------------------
    Public Function ToHex(ByRef iDec As Short) As String
        On Error GoTo err_
        Dim l() As String

        ' Values outside 0 to 254 all become "FE", including 255.
        If iDec > 254 Or iDec < 0 Then
            ToHex = "FE"
        Else
            l = New String() {"0", "1", "2", "3", "4", "5", "6", "7", "8", "9", "A", "B", "C", "D", "E", "F"}
            ' get integer division:
            ToHex = l(Int(iDec / 16)) & l(iDec Mod 16)
        End If

exit_:
        Exit Function
err_:
        hsWritelog("xapmcsWebControl", "ToHex " & iDec)
        Resume exit_
    End Function
    '-------------------------------------------------------------------------------------------------------
    '   FormatDiscrete
    '   Send an xAPBSC.event for a discrete channel of a sensor
    '   Input: oSensor      -   Sensor object
    '          iChannel     -   Channel of the sensor
    '-------------------------------------------------------------------------------------------------------
    Public Sub FormatDiscrete(ByRef oSensor As Sensor, ByRef iChannel As Short, Optional ByRef sChannel As String = "")
        On Error GoTo err_
        Dim iFunction As Short
        Dim sChan As String
        Dim sUID As String
        Dim sType As String

        With oSensor
            sUID = ToLongHex(.Index(iChannel))
            ' The change time is stamped before sending, so IncludeContent and FormatHTML can read
            ' it for channels that show a time.
            .LastChange(iChannel) = Now()

            iFunction = .FunctionType(iChannel)
            ' A channel with no type is reported under the Email type name.
            If iFunction < 0 Then iFunction = DeviceType.Email

            sChan = ""
            ' A non-empty sChannel is added to the source address as ".sChannel", after the type
            ' name.
            If Not IsNothing(sChannel) Then
                If sChannel <> "" Then
                    sChan = "." & sChannel
                End If
            End If
            ' Relay and Var channels are reported as output.state. Every other type is reported as
            ' input.state.
            If iFunction = DeviceType.Relay Or iFunction = DeviceType.Var Then ' xAPBSC.cmd
                sType = "output.state"
            Else
                ' status  state.  xAPBSC.status  input.state
                sType = "input.state"
            End If

            If .Accept(iChannel) = True Then hs.SendXAP("", "xAPBSC.event", sType, IncludeContent(oSensor, iChannel), .Name & "." & .SerialNumber & "." & Replace(DeviceTypeName(iFunction), " ", "") & sChan, uID(sUID))
        End With

exit_:
        Exit Sub
err_:
        hsWritelog("xapmcsWebControl", "FormatDiscrete: ")
        Resume exit_
    End Sub

    '-------------------------------------------------------------------------------------------------------
    '   FormatVar
    '   Send an xAPBSC.event for a variable channel of a sensor
    '   Input: oSensor      -   Sensor object
    '          iChannel     -   Channel of the sensor
    '-------------------------------------------------------------------------------------------------------
    Public Sub FormatVar(ByRef oSensor As Sensor, ByRef iChannel As Short, Optional ByRef sChannel As String = "")
        On Error GoTo err_
        Dim iFunction As Short
        Dim sChan As String
        Dim sUID As String
        Dim sType As String

        With oSensor
            sUID = ToLongHex(.Index(iChannel))
            .LastChange(iChannel) = Now()

            iFunction = .FunctionType(iChannel)
            ' A channel with no type is reported under the Var type name. Unlike FormatDiscrete,
            ' this always uses input.state, even for Var.
            If iFunction < 0 Then iFunction = DeviceType.Var

            sChan = ""
            If Not IsNothing(sChannel) Then
                If sChannel <> "" Then
                    sChan = "." & sChannel
                End If
            End If

            ' status  state.  xAPBSC.status  input.state
            sType = "input.state"

            If .Accept(iChannel) = True Then hs.SendXAP("", "xAPBSC.event", sType, IncludeContent(oSensor, iChannel), .Name & "." & .SerialNumber & "." & Replace(DeviceTypeName(iFunction), " ", "") & sChan, uID(sUID))

        End With

exit_:
        Exit Sub
err_:
        hsWritelog("xapmcsWebControl", "FormatVar: ")
        Resume exit_
    End Sub
    Public Sub FormatError(ByRef SensorID As String, ByRef sText As String)
        On Error GoTo err_
        Dim s As String

        ' An unknown SensorID still gets logged, with an empty name in the brackets.
        If SensorDictionary.ContainsKey(SensorID) Then
            s = SensorDictionary.Item(SensorID).Name
        Else
            s = ""
        End If

        hsWritelog("xapmcsWebControl", "Sensor " & SensorID & " (" & s & ") " & sText)
exit_:
        Exit Sub
err_:
        hsWritelog("xapmcsWebControl", "FormatError: ")
        Resume exit_
    End Sub
    ''' <summary>
    ''' Returns False when UBound raises an error, as it does for Nothing or for something that is
    ''' not an array. Otherwise IsNumeric of an Integer is always true, so the result is True.
    ''' </summary>
    Public Function IsBounded(ByRef arrTemp As Object) As Boolean
        On Error Resume Next
        Dim lngTemp As Integer

        lngTemp = UBound(arrTemp)
        If Err.Number Then
            IsBounded = False
            Err.Clear()
        Else
            IsBounded = IsNumeric(lngTemp)
        End If
    End Function
    Private Sub BSCInfoTimer_Tick(ByVal sender As Object, ByVal eventArgs As EventArgs) Handles BSCInfoTimer.Elapsed
        Dim SensorPair As KeyValuePair(Of String, Sensor)
        Dim oSensor As Sensor
        Dim iAction As Short
        Dim sType As String

        ' Runs every time the timer elapses and has no error handler of its own. Each sensor
        ' reports only channels 0 to 3, and only the ones it accepts.
        For Each SensorPair In SensorDictionary
            oSensor = SensorDictionary(SensorPair.Key)
            For iChannel As Short = 0 To 3
                If oSensor.Accept(iChannel) Then
                    iAction = oSensor.FunctionType(iChannel)
                    ' Same output/input split as BSCQuery: Relay, Pump and every type from
                    ' iReserved upward are outputs.
                    If iAction = DeviceType.Relay Or iAction = DeviceType.Pump Or iAction >= DeviceType.iReserved Then
                        sType = "output.state"
                    Else
                        sType = "input.state"
                    End If
                    hs.SendXAP("", "xAPBSC.info", sType, IncludeContent(SensorPair.Value, iChannel, True), oSensor.Name & "." & oSensor.SerialNumber & "." & Replace(DeviceTypeName(iAction), " ", ""), uID(ToLongHex(oSensor.Index(iChannel))))
                    ' A Setpoint channel whose sensor key is also in ThermostatDictionary also
                    ' gets an xAPBSC.Values message carrying that thermostat's BSCValues, with the
                    ' same source and UID.
                    If oSensor.FunctionType(iChannel) = DeviceType.Setpoint Then
                        If ThermostatDictionary.ContainsKey(SensorPair.Key) Then
                            hs.SendXAP("", "xAPBSC.Values", "values.1", ThermostatDictionary.Item(SensorPair.Key).BSCValues, oSensor.Name & "." & oSensor.SerialNumber & "." & Replace(DeviceTypeName(iAction), " ", ""), uID(ToLongHex(oSensor.Index(iChannel))))

                        End If


                    End If
                End If
            Next
            oSensor = Nothing
        Next
    End Sub
    Public Sub BSCQuery(ByRef sTarget As String)
        On Error GoTo err_
        Dim sPart(3) As String
        Dim sAttribute() As String
        Dim sTargetPart() As String
        Dim i, j, k As Short
        Dim sSection As String
        Dim bMatch, bSuccess, bAccept As Boolean
        Dim SensorPair, HostPair As KeyValuePair(Of String, Sensor)

        ' The target must contain a colon, followed by up to four dot-separated filters:
        ' name.serial.type.channel. With no colon, or nothing after it, the query is dropped.
        i = InStr(sTarget, ":")
        If i = 0 Then
            Exit Sub
        Else
            sSection = Mid(sTarget, i + 1)
            If sSection = "" Then Exit Sub
        End If

        ' Starts with four wildcards. Any filter the target leaves out, or any filter at or after
        ' a ">" part, stays "*".
        sAttribute = Split("* * * *", " ")

        sTargetPart = Split(sSection, ".")
        ' Parts beyond the fourth are discarded, so they cannot index past the end of sAttribute.
        If UBound(sTargetPart) > UBound(sAttribute) Then
            ReDim Preserve sTargetPart(UBound(sAttribute))
        End If

        ' Find period delimiters or end of string. If any attributes are missing, then make them a wildcard.
        For j = 0 To UBound(sTargetPart)

            If sTargetPart(j) = ">" Then
                Exit For
            Else
                ' Filters are lowercased here, and the sensor fields are lowercased below, so
                ' matching ignores case.
                sAttribute(j) = LCase(sTargetPart(j))
            End If
        Next

        'All hosts. This will still work even if there is more than one host on the network. Even if its more than 1 hs
        'Does matter which host it is, they will all send a respsonse. As long as homeseer polls all the host within the allocated time.
        If sTargetPart.Length < 2 Then
            bSuccess = True
        ElseIf Right(sTargetPart(1), 2) = "00" Or sAttribute(1) = "*" Then
            bSuccess = True
        Else
            bSuccess = False
        End If

        If bSuccess Then
            For Each HostPair In HostDictionary
                Dim oHost As Sensor
                oHost = HostPair.Value
                ' Each host reports only its channel 0, always as input.state.
                hs.SendXAP("", "xAPBSC.info", "input.state", IncludeContent(oHost, 0, True), oHost.Name & "." & oHost.SerialNumber & "." & Replace(DeviceTypeName(oHost.FunctionType(0)), " ", ""), uID(ToLongHex(oHost.Index(0))))
                oHost = Nothing
            Next
        End If
        For Each SensorPair In SensorDictionary
            Dim oSensor As Sensor

            oSensor = SensorPair.Value
            ' Whether channel 0 is accepted decides whether the extended channels (above 3) may
            ' answer at all.
            bAccept = oSensor.Accept(0)
            sPart(1) = LCase(oSensor.SerialNumber)

            ' Walks every channel slot up to CHANNEL_LAST and skips the slots with a negative
            ' type.
            For i = 0 To CHANNEL_LAST         'More loops than possible functions
                If DebugLog Then hsWritelog("xapmcsWebControlDebug", "BSC Query " & SensorPair.Key & "(" & i & ") Type=" & oSensor.FunctionType(i) & ", SerialNum=" & oSensor.SerialNumber & ", name=" & oSensor.Name)
                k = oSensor.FunctionType(i)

                If k >= 0 Then
                    ' Channels 0 to 3 need their own Accept flag. Higher channels pass whenever
                    ' channel 0 is accepted.
                    If oSensor.Accept(i) = True Or (bAccept And i > 3) Then      'OK then, let the request pass for extended functions

                        sPart(0) = LCase(oSensor.Name)
                        sPart(2) = LCase(DeviceTypeName(k))
                        ' The fourth filter is compared with the channel number as text. For
                        ' example, ".5" picks channel 5.
                        sPart(3) = LCase(i)

                        bMatch = True
                        ' A channel matches only if every filter that is not "*" equals the
                        ' matching lowercased field. Example: "src:lounge.*.temperature" matches a
                        ' sensor named "Lounge" whose type name lowercases to "temperature", on
                        ' any channel.
                        For j = 0 To 3
                            If sAttribute(j) <> "*" Then
                                If sPart(j) <> sAttribute(j) Then
                                    bMatch = False
                                    Exit For
                                End If
                            End If
                        Next

                        If bMatch Then
                            Dim sState As String
                            'send a BSCEvent for each element defined.
                            sState = ""

                            If k = DeviceType.Relay Or k = DeviceType.Pump Or k >= DeviceType.iReserved Then
                                hs.SendXAP("", "xAPBSC.info", "output.state", IncludeContent(SensorPair.Value, i, True), oSensor.Name & "." & oSensor.SerialNumber & "." & Replace(DeviceTypeName(k), " ", "") & sState, uID(ToLongHex(oSensor.Index(i))))
                            Else
                                hs.SendXAP("", "xAPBSC.info", "input.state", IncludeContent(SensorPair.Value, i, True), oSensor.Name & "." & oSensor.SerialNumber & "." & Replace(DeviceTypeName(k), " ", "") & sState, uID(ToLongHex(oSensor.Index(i))))
                            End If
                            If oSensor.FunctionType(i) = DeviceType.Setpoint Then
                                If ThermostatDictionary.ContainsKey(SensorPair.Key) Then
                                    hs.SendXAP("", "xAPBSC.Values", "values.1", ThermostatDictionary.Item(SensorPair.Key).BSCValues, oSensor.Name & "." & oSensor.SerialNumber & "." & Replace(DeviceTypeName(k), " ", "") & sState, uID(ToLongHex(oSensor.Index(i))))

                                End If


                            End If
                        End If
                    End If
                End If
            Next
            oSensor = Nothing
        Next
exit_:
        Exit Sub
err_:
        hsWritelog("xapmcsWebControl", "BSCQuery")
        ' Resume Next goes on after the statement that failed, so one faulty sensor or channel
        ' does not stop the replies for the rest.
        Resume Next
        Resume exit_

    End Sub
    '-------------------------------------------------------------------------------------------------------
    '   IncludeContent
    '   Construct the <content state="xx" >, DisplayText="<Value>" prefix
    '   Input: oSensor      -   Sensor object
    '-------------------------------------------------------------------------------------------------------
    Public Function IncludeContent(ByRef oSensor As Sensor, ByRef iChannel As Short, Optional ByRef bQuery As Boolean = False) As String
        ' The result is a list of name/value pairs. Each pair is a name, Chr(1) and a value, and
        ' Chr(0) goes between pairs. The list is passed as the message body to hs.SendXAP.
        On Error GoTo err_
        Dim bInvalidValue As Boolean
        Dim sb As New FastString
        Dim sState, sValue As String
        Dim xFunctionType As Short
        With oSensor
            ' status parameters are either on or off
            If .Value(iChannel) = "1" Then
                sState = "ON"
            Else
                sState = "OFF"
            End If
            ' Relay and Email channels carry only the State pair.
            bInvalidValue = (.FunctionType(iChannel) = DeviceType.Relay Or .FunctionType(iChannel) = DeviceType.Email)
            sValue = .Value(iChannel)

        End With
        With sb
            .Add("State")
            .Add(Chr(1))
            .Add(sState)

            'Return only minimum xAP state information for relays and email
            If Not bInvalidValue Then

                If gDisplayKey Then
                    ' State has already been added, so the buffer is never empty here and the
                    ' separator is always written.
                    If .Value <> "" Then
                        .Add(Chr(0))
                    End If
                    .Add("DisplayText")
                    .Add(Chr(1))
                    ' DisplayText uses the Sensor's Display text when gShowIcons is set. Otherwise
                    ' it uses the rounded value, or LastChange for TimeDate channels. A value that
                    ' is not numeric is passed through as it is.
                    If IsNumeric(oSensor.Value(iChannel)) Then
                        If gShowIcons Then
                            .Add(oSensor.Display(iChannel))
                        ElseIf oSensor.FunctionType(iChannel) <> DeviceType.TimeDate Then
                            .Add(RoundIt(oSensor.Value(iChannel), Significant_Digits(oSensor.FunctionType(iChannel))))
                        Else
                            .Add(oSensor.LastChange(iChannel))
                        End If
                    Else
                        .Add(oSensor.Value(iChannel))
                    End If
                End If


                If .Value <> "" Then
                    .Add(Chr(0))
                End If

                .Add("Text")
                .Add(Chr(1))

                xFunctionType = oSensor.FunctionType(iChannel)
                ' Text holds the value rounded to the type's Significant_Digits. Example: "21.456"
                ' with 1 digit gives "21.5", so the body is State Chr(1) OFF Chr(0) Text Chr(1)
                ' 21.5. A negative or TimeDate type gets LastChange instead.
                If xFunctionType >= 0 And xFunctionType <> DeviceType.TimeDate Then
                    .Add(RoundIt(oSensor.Value(iChannel), Significant_Digits(oSensor.FunctionType(iChannel))))
                Else
                    .Add(oSensor.LastChange(iChannel))
                End If
            End If
            IncludeContent = .Value
        End With
        sb = Nothing
exit_:
        Exit Function
err_:
        ' On an error the function returns its default value, Nothing, and the caller sends that
        ' as the body.
        hsWritelog("xapmcsWebControl", "IncludeContent")
        Resume exit_
    End Function
    '---------------------------------------------------------------------------------------------------
    '   BSCCmd
    '   Search the dictionary collection for the SerialNumber list that contains it
    '         then pass control to the associated subroutine
    '   Input:  xAPSource   -   Target
    '           sUID        -   Unique identifier for the port/peripheral within the serial
    '                           device
    '           sState      -   The state of the device
    '           sText       -   The message, if the request relates directly to a DeviceType use
    '                           instead of the  "On"/"Off"
    '           sLevel      -   The Value of the device
    ' ********************************************************************************************************************
    Private Sub BSCCmd(ByRef sTarget As String, ByRef sUID As String, ByRef sState As String, ByRef sText As String, Optional ByRef sLevel As String = "")
        On Error GoTo err_
        Dim iChannel As Short
        Dim iCount, iUID As Integer
        Dim bMatch, bToggle As Boolean
        Dim sPart(2) As String
        Dim sPattern() As String
        Dim sAttribute() As String
        Dim sSection As String
        Dim SensorPair As KeyValuePair(Of String, Sensor)
        Dim oSensor As Sensor
        Dim aRelay(7) As String

        If DebugLog Then hsWritelog("xapmcsWebControlDebug", "BSCCmd Target=" & sTarget & ", Text=" & sText & ", UID=" & sUID)
        ' Like BSCQuery, but there are only three filters (name.serial.type), and the channel is
        ' chosen by UID rather than by a fourth filter.
        sPattern = Split("* * *", " ")

        ' iChannel briefly holds the colon position here before it is reused as the channel loop
        ' index. Without a colon, no command is applied.
        iChannel = InStr(sTarget, ":")

        If iChannel > 0 Then
            sSection = Mid(sTarget, iChannel + 1)
            If sSection <> "" Then
                sAttribute = Split(sSection, ".")
                If UBound(sAttribute) > UBound(sPattern) Then ReDim Preserve sAttribute(UBound(sPattern))
                ' Find period delimiters or end of string. If any attributes are missing, then make them a wildcard.
                For iChannel = 0 To UBound(sAttribute)
                    If sAttribute(iChannel) = ">" Then
                        Exit For
                    Else
                        sPattern(iChannel) = LCase(sAttribute(iChannel))
                    End If
                Next
            End If
        Else
            Exit Sub
        End If
        ' search for associated serial number.
        If sUID <> "Unknown" Then
            iUID = FromHex(sUID)
        Else
            iUID = -1
        End If


        For Each SensorPair In SensorDictionary
            oSensor = SensorPair.Value
            sPart(1) = LCase(oSensor.SerialNumber)
            For iChannel = 0 To CHANNEL_LAST              'More loops than possible functions
                If DebugLog Then hsWritelog("xapmcsWebControlDebug", "BSCCmd Search " & SensorPair.Key & ", FunctionType(" & iChannel & ")=" & oSensor.FunctionType(iChannel) & ", Index=" & oSensor.Index(iChannel))

                If oSensor.FunctionType(iChannel) < 0 Then Continue For
                ' Channels with no type are skipped above. A channel passes here when its Index
                ' equals the UID, or when no UID was given.
                If oSensor.Index(iChannel) = iUID Or iUID = -1 Then
                    bMatch = True
                    sPart(0) = LCase(oSensor.Name)
                    sPart(2) = LCase(DeviceTypeName(oSensor.FunctionType(iChannel)))

                    For iCount = 0 To 2
                        If sPattern(iCount) <> "*" Then
                            If sPart(iCount) <> sPattern(iCount) Then
                                bMatch = False
                                Exit For
                            End If
                        End If
                    Next

                    If DebugLog Then hsWritelog("xapmcsWebControlDebug", "BSCCmd Search " & SensorPair.Key & ", Match=" & bMatch)
                    ' If the message is for this port...
                    If bMatch Then
                        ' "ON" in any letter case sets bToggle. Every other state, including
                        ' "Unknown", clears it.
                        bToggle = (UCase(sState) = "ON")
                        ' send the command to the CommPort class
                        If oSensor.FunctionType(iChannel) = DeviceType.Relay Then
                            ' A Relay channel is switched directly. The channel-number cases below
                            ' apply only to channels that are not relays.
                            CommPort.Relay(oSensor.SerialNumber, bToggle)
                        Else
                            Select Case iChannel
                                Case CHANNEL_VALUE
                                    ' Written only when channel 0 is a Setpoint. The new text is
                                    ' also stored as the bias value, so no calibration offset
                                    ' applies, and a linked thermostat is told about the change.
                                    If oSensor.FunctionType(0) = DeviceType.Setpoint Then
                                        oSensor.Value(0) = sText
                                        ' No calibration for SetPoint
                                        oSensor.Value(CHANNEL_BIAS) = sText
                                        If ThermostatDictionary.ContainsKey(SensorPair.Key) = True Then
                                            ThermostatDictionary.Item(SensorPair.Key).SetpointChange(sText)
                                        End If
                                    End If
                                Case CHANNEL_BIAS
                                    oSensor.Calibration(CHANNEL_BIAS) = sText
                                Case CHANNEL_FILTER
                                    oSensor.Calibration(CHANNEL_FILTER) = sText
                                Case CHANNEL_RATE_FILTER
                                    oSensor.Calibration(CHANNEL_RATE_FILTER) = sText
                                Case CHANNEL_LL_ON
                                    ' On relay boards the output channel is selected before the
                                    ' logic is written. The new lower limit is stored first, then
                                    ' sent together with the stored upper limit, so changing one
                                    ' limit keeps the other.
                                    If oSensor.FunctionType(0) = DeviceType.Relay Then CommPort.SetOutputChannel(oSensor.SerialNumber)
                                    oSensor.Calibration(CHANNEL_LL_ON) = sText
                                    If oSensor.FunctionType(0) = DeviceType.Relay Then
                                        CommPort.SetOutputLogic(oSensor.SerialNumber, sText, oSensor.Calibration(CHANNEL_UL_OFF))
                                    ElseIf oSensor.FunctionType(0) = DeviceType.Temperature Then
                                        CommPort.SetTemperatureLimit(oSensor.SerialNumber, sText, oSensor.Calibration(CHANNEL_UL_OFF), oSensor.ROM)
                                    ElseIf oSensor.FunctionType(0) = DeviceType.Humidity Then
                                        CommPort.SetHumidityLimit(oSensor.SerialNumber, sText, oSensor.Calibration(CHANNEL_UL_OFF))
                                    ElseIf oSensor.FunctionType(0) = DeviceType.Analog Then
                                        CommPort.SetAnalogLimit(oSensor.SerialNumber, sText, oSensor.Calibration(CHANNEL_UL_OFF))
                                    End If
                                Case CHANNEL_UL_OFF
                                    If oSensor.FunctionType(0) = DeviceType.Relay Then CommPort.SetOutputChannel(oSensor.SerialNumber)
                                    oSensor.Calibration(CHANNEL_UL_OFF) = sText
                                    If oSensor.FunctionType(0) = DeviceType.Relay Then
                                        CommPort.SetOutputLogic(oSensor.SerialNumber, oSensor.Calibration(CHANNEL_LL_ON), sText)
                                    ElseIf oSensor.FunctionType(0) = DeviceType.Temperature Then
                                        CommPort.SetTemperatureLimit(oSensor.SerialNumber, oSensor.Calibration(CHANNEL_LL_ON), sText, oSensor.ROM)
                                    ElseIf oSensor.FunctionType(0) = DeviceType.Humidity Then
                                        CommPort.SetHumidityLimit(oSensor.SerialNumber, oSensor.Calibration(CHANNEL_LL_ON), sText)
                                    ElseIf oSensor.FunctionType(0) = DeviceType.Analog Then
                                        CommPort.SetAnalogLimit(oSensor.SerialNumber, oSensor.Calibration(CHANNEL_LL_ON), sText)
                                    End If
                                ' The switch thresholds are only stored on the Sensor. Nothing is
                                ' sent to the board for them.
                                Case CHANNEL_SWITCH_LL, CHANNEL_SWITCH_UL
                                    oSensor.Calibration(iChannel) = sText
                                Case CHANNEL_INVERT
                                    If oSensor.FunctionType(0) = DeviceType.Relay Then CommPort.SetOutputChannel(oSensor.SerialNumber)
                                    oSensor.ReversePolarity = bToggle
                                    If oSensor.FunctionType(0) = DeviceType.Relay Then
                                        CommPort.SetOutputPolarity(oSensor.SerialNumber, oSensor.ReversePolarity, oSensor.Delay, oSensor.EmailEnable, oSensor.Email)
                                    Else
                                        ' For input boards the polarity is sent as a set of eight
                                        ' flags. They are rebuilt from the sensors whose keys are
                                        ' the first 15 characters of this serial number followed
                                        ' by 1 to 8. A sensor that is missing counts as "0".
                                        Dim Temp As String
                                        'reassemble the relay array
                                        Temp = Microsoft.VisualBasic.Left(oSensor.SerialNumber, 15)
                                        For iCount = 1 To 8
                                            If SensorDictionary.ContainsKey(Temp & CStr(iCount)) Then
                                                aRelay(iCount - 1) = StatusASP.BooleanTo01(SensorDictionary.Item(Temp & CStr(iCount)).ReversePolarity)
                                            Else
                                                aRelay(iCount - 1) = "0"
                                            End If
                                        Next
                                        CommPort.SetInputPolarity(oSensor.SerialNumber, aRelay)
                                    End If
                                Case CHANNEL_DELAY
                                    ' Delay, email enable and email share one board call, so
                                    ' changing any one of them resends all four stored values
                                    ' after the output channel is selected.
                                    CommPort.SetOutputChannel(oSensor.SerialNumber)
                                    oSensor.Delay = sText
                                    CommPort.SetOutputPolarity(oSensor.SerialNumber, oSensor.ReversePolarity, oSensor.Delay, oSensor.EmailEnable, oSensor.Email)

                                Case CHANNEL_EMAIL_ENABLE
                                    CommPort.SetOutputChannel(oSensor.SerialNumber)
                                    oSensor.EmailEnable = bToggle
                                    CommPort.SetOutputPolarity(oSensor.SerialNumber, oSensor.ReversePolarity, oSensor.Delay, oSensor.EmailEnable, oSensor.Email)

                                Case CHANNEL_EMAIL
                                    CommPort.SetOutputChannel(oSensor.SerialNumber)
                                    oSensor.Email = sText
                                    CommPort.SetOutputPolarity(oSensor.SerialNumber, oSensor.ReversePolarity, oSensor.Delay, oSensor.EmailEnable, oSensor.Email)
                                Case CHANNEL_DELTA
                                    ' The delta is only stored on the Sensor. Nothing is sent to
                                    ' the board for it.
                                    oSensor.Delta = sText
                            End Select
                        End If
                        ' When a specific UID was given, this sensor's remaining channels are
                        ' skipped after the first match. Other sensors are still searched and can
                        ' match too.
                        If iUID <> -1 Then Exit For

                    End If
                End If
            Next
            oSensor = Nothing
        Next
exit_:
        Exit Sub
err_:
        hsWritelog("xapmcsWebControl", "BSCCmd")
        Resume exit_
    End Sub
    Private Sub Acknowledge(ByRef oSensor As Sensor)
        ' Queues a single HeartBeat request (Retry = 1) for the sensor through
        ' CommPort.GetSensorData.
        Dim oSensorQue As New SensorQueue
        oSensorQue.Sensor = oSensor
        oSensorQue.RequestType = RequestTypes.HeartBeat
        oSensorQue.Retry = 1
        CommPort.GetSensorData(oSensorQue)
        oSensorQue = Nothing
    End Sub
    Private Function DeMux(ByRef sHex As String) As String
        Dim iCount As Short
        Dim sResult As String

        ' Only text that starts with "!" is decoded. Any other text is returned unchanged.
        If VB.Left(sHex, 1) <> "!" Then Return sHex

        sResult = ""
        ' Each pair of hex digits after the "!" becomes one character. "!4142" gives FromHex("41")
        ' = 65, which is "A", then 66, which is "B", so the result is "AB".
        For iCount = 2 To Len(sHex) Step 2
            sResult &= Microsoft.VisualBasic.Chr(FromHex(Mid(sHex, iCount, 2)))
        Next
        Return sResult
    End Function

    Public Function FromHex(ByRef sNumber As String) As Integer
        On Error GoTo err_
        Dim iCount As Short
        Dim s(3) As String
        Dim iHex As Integer


        iCount = Len(sNumber)
        ' An empty string or one longer than four characters returns -1. BSCCmd treats -1 as the
        ' wildcard UID.
        If iCount < 1 Or iCount > 4 Then
            FromHex = -1
            Exit Function
        End If


        ' All bytes must be converted into 2 character hex values
        If iCount = 1 Then
            s(0) = "0"
            s(1) = "0"
            s(2) = "0"
            s(3) = UCase(sNumber)

        ElseIf iCount = 2 Then
            s(0) = "0"
            s(1) = "0"
            s(2) = UCase(Microsoft.VisualBasic.Left(sNumber, 1))
            s(3) = UCase(Microsoft.VisualBasic.Right(sNumber, 1))

        ElseIf iCount = 3 Then
            s(0) = "0"
            s(1) = UCase(Microsoft.VisualBasic.Left(sNumber, 1))
            s(2) = UCase(Mid(sNumber, 2, 1))
            s(3) = UCase(Microsoft.VisualBasic.Right(sNumber, 1))
        Else
            s(0) = UCase(Microsoft.VisualBasic.Left(sNumber, 1))
            s(1) = UCase(Mid(sNumber, 2, 1))
            s(2) = UCase(Mid(sNumber, 3, 1))
            s(3) = UCase(Microsoft.VisualBasic.Right(sNumber, 1))
        End If

        ' The MSB of the hex string will always be the MSB of the returned ID


        iHex = 0
        ' Accumulates base 16. Digits are read with Val, and letters with their offset from "A"
        ' plus 10. For "01AF": 0, then 1, then 1*16+10 = 26, then 26*16+15 = 431.
        For iCount = 0 To 3
            If IsNumeric(s(iCount)) Then
                iHex = iHex * 16 + Val(s(iCount))
            Else
                iHex = iHex * 16 + Asc(s(iCount)) - Asc("A") + 10
            End If
        Next

        FromHex = iHex
exit_:
        Exit Function
err_:
        hsWritelog("xapmcsWebControl", "FromHex")
        Resume exit_
    End Function
    '-------------------------------------------------------------------------------------------------------
    '   FormatHTML
    '   
    '   Input: sensorType - 
    '         strValue - 
    '         strIcon - 
    '   Output: strValue containing the HTML text as an image.
    '   Calls: RoundIt(), MakeNumber()
    '   Significant_Digits - the desired character length of each number
    '-------------------------------------------------------------------------------------------------------
    Public Function FormatHTML(ByRef sensorType As Short, ByRef strValue As String, Optional ByRef strIcon As String = "") As String
        On Error GoTo err_
        Dim bIcon As Boolean
        Dim sNumber As String
        Dim sB As FastString

        ' sNumber is the cleaned-up number used for the icon choice and for rounding. Only the
        ' Case Else branch shows the raw strValue.
        sNumber = MakeNumber(strValue)

        sB = New FastString

        sB.Reset()

        ' The result is a one-cell table holding an img tag. The alt text and the image path after
        ' "/images/" depend on the type, and iconSize is appended right after the image name,
        ' followed by the displayed value and its unit.
        sB.Add("<table><td><img alt='")
        Select Case sensorType
            Case DeviceType.Temperature, jDewPoint
                bIcon = False
                sB.Add("Temperature'")
                sB.Add(" src='/images/")


                ' A Nothing or empty strIcon selects the built-in temperature icon. Any other text
                ' replaces the whole path after "/images/".
                If IsNothing(strIcon) Then
                    bIcon = True
                Else
                    If strIcon = "" Then
                        bIcon = True
                    End If
                End If

                If bIcon Then
                    sB.Add("temperatures/")

                    ' Readings below -59 use the "cold" icon and readings above 159 use "hot".
                    ' Otherwise the icon name is the whole-number part from Int, so 72.6 gives
                    ' "72" and -3.5 gives "-4".
                    If Val(sNumber) < -59 Then
                        sB.Add("cold")
                    ElseIf Val(sNumber) > 159 Then
                        sB.Add("hot")
                    Else
                        sB.Add(Int(sNumber))
                    End If
                Else
                    sB.Add(strIcon)
                End If

                sB.Add(iconSize)
                sB.Add(RoundIt(sNumber, Significant_Digits(sensorType)))
                sB.Add(Degree)

                ' The unit letter follows the MetricTemp setting, not anything in the value.
                If MetricTemp Then
                    sB.Add("C")
                Else
                    sB.Add("F")
                End If
                'Output  delta between min and max
            Case DeviceType.Thermostat
                sB.Add("Delta'")
                sB.Add(" src='/images/")

                sB.Add("sensors/delta")
                sB.Add(iconSize)
                sB.Add(RoundIt(sNumber, Significant_Digits(sensorType)))

            Case DeviceType.TempRate
                sB.Add("Temperature Rate'")
                sB.Add(" src='/images/")

                'Need icon for increase, decrease, no change
                sB.Add("sensors/temprate")

                ' The rate icons show "down" only for negative values. Zero shows "up".
                If Val(sNumber) < 0 Then
                    sB.Add("down")
                Else
                    sB.Add("up")
                End If

                sB.Add(iconSize)
                sB.Add(RoundIt(sNumber, Significant_Digits(sensorType)))
                sB.Add("&nbsp;")
                sB.Add(Degree)
                sB.Add("/min")
            Case DeviceType.HumRate
                sB.Add("Humidity Rate'")
                sB.Add(" src='/images/")

                'Need icon for increase, decrease, no change
                sB.Add("sensors/humrate")

                If Val(sNumber) < 0 Then
                    sB.Add("down")
                Else
                    sB.Add("up")
                End If

                sB.Add(iconSize)
                sB.Add(RoundIt(sNumber, Significant_Digits(sensorType)))
                sB.Add(" %/min")
            Case DeviceType.VoltRate
                sB.Add("Voltage Rate'")
                sB.Add(" src='/images/")

                'Need icon for increase, decrease, no change
                sB.Add("sensors/voltrate")

                If Val(sNumber) < 0 Then
                    sB.Add("down")
                Else
                    sB.Add("up")
                End If

                sB.Add(iconSize)
                sB.Add(RoundIt(sNumber, Significant_Digits(sensorType)))
                sB.Add(" v/min")
            Case DeviceType.CumulativeON

                sB.Add("Cumulative ON'")
                sB.Add(" src='/images/")

                sB.Add("sensors/on")

                sB.Add(iconSize)
                sB.Add(RoundIt(sNumber, Significant_Digits(sensorType)))
                sB.Add(" ON sec/hr")

            Case DeviceType.Humidity
                sB.Add("Humidity'")
                sB.Add(" src='/images/")

                sB.Add("sensors/humidity")

                sB.Add(iconSize)
                sB.Add(RoundIt(sNumber, Significant_Digits(sensorType)))
                sB.Add("%")
            Case DeviceType.Analog
                sB.Add("Voltage'")
                sB.Add(" src='/images/")

                sB.Add("sensors/voltage")

                sB.Add(iconSize)
                sB.Add(RoundIt(sNumber, Significant_Digits(sensorType)))
                sB.Add(" v")
            Case DeviceType.Setpoint
                sB.Add("Setpoint'")
                sB.Add(" src='/images/")
                sB.Add("sensors/setpoint")
                sB.Add(iconSize)
                sB.Add(RoundIt(sNumber, Significant_Digits(sensorType)))

            Case DeviceType.User0
                sB.Add(gUser0Label)
                sB.Add(" src='/images/")
                sB.Add("sensors/User0")
                sB.Add(iconSize)
                sB.Add(RoundIt(sNumber, Significant_Digits(sensorType)))
                sB.Add(gUser0Units)
            Case DeviceType.User1
                sB.Add(gUser1Label)
                sB.Add(" src='/images/")
                sB.Add("sensors/User1")
                sB.Add(iconSize)
                sB.Add(RoundIt(sNumber, Significant_Digits(sensorType)))
                sB.Add(gUser1Units)
            Case DeviceType.User2
                sB.Add(gUser2Label)
                sB.Add(" src='/images/")
                sB.Add("sensors/User2")
                sB.Add(iconSize)
                sB.Add(RoundIt(sNumber, Significant_Digits(sensorType)))
                sB.Add(gUser2Units)
            Case DeviceType.User3
                sB.Add(gUser3Label)
                sB.Add(" src='/images/")
                sB.Add("sensors/User3")
                sB.Add(iconSize)
                sB.Add(RoundIt(sNumber, Significant_Digits(sensorType)))
                sB.Add(gUser3Units)

            Case DeviceType.Email, DeviceType.Relay, DeviceType.Switch, DeviceType.Alarm ' ON/OFF Toggles
                sB.Add("Discrete'")
                sB.Add(" src='/images/")

                ' Discrete types show ON only for exactly "1". Every other value shows the Off
                ' icon and "OFF".
                If sNumber = "1" Then
                    sB.Add("sensors/On")
                    sB.Add(iconSize)
                    sB.Add("ON")
                Else
                    sB.Add("sensors/Off")
                    sB.Add(iconSize)
                    sB.Add("OFF")
                End If
            Case Else
                sB.Add("Other'")
                sB.Add(" src='/images/")

                sB.Add("sensors/blank3")
                sB.Add(iconSize)
                sB.Add(strValue)
        End Select
        sB.Add("</td></table>")
        FormatHTML = sB.Value
        sB = Nothing
exit_:
        Exit Function
err_:
        hsWritelog("xapmcsWebControl", "FormatHTML: ")
        Resume exit_

    End Function
    '-------------------------------------------------------------------------------------------------------
    '   RoundIt
    '   Round a string to a fixed Significant_Digits
    '   Input: sValue   -   The number to manipulate
    '          iLength  -   The desired length
    '   Output: Number in string format
    '   Calls: MakeNumber()
    '   Significant_Digits - the desired character length of each number
    '-------------------------------------------------------------------------------------------------------
    Public Function RoundIt(ByVal sValue As String, ByVal iLength As Short) As String
        On Error GoTo err_
        Dim iDecimal As Short
        Dim sResult As String

        ' Math.Round uses round-half-to-even by default, so RoundIt("2.5", 0) gives "2".
        sResult = CStr(Math.Round(CDbl(MakeNumber(sValue)), iLength))
        ' append zeros out If necessary
        iDecimal = InStr(sResult, gDecimalCharacter)

        If iDecimal = 0 Then
            If iLength > 0 Then
                ' The padding comes from a six-zero literal, so it never adds more than six zeros.
                sResult = sResult & gDecimalCharacter & VB.Left("000000", iLength)
            End If
        Else
            If Len(sResult) < iDecimal + iLength Then
                sResult = sResult & Microsoft.VisualBasic.Left("000000", iLength + iDecimal - Len(sResult))
            End If
        End If

        RoundIt = sResult
exit_:
        Exit Function
err_:
        hsWritelog("xapmcsWebControl", "RoundIt")
        Resume exit_

    End Function
    '-------------------------------------------------------------------------------------------------------
    '   uID
    '   Input: sHex - HexID
    '   Output: HexID + gXapUID
    '-------------------------------------------------------------------------------------------------------
    Public Function uID(ByRef sHex As String) As String
        ' Replaces the last two characters of the base UID with sHex. For example, a base "ABCD00"
        ' with "0012" gives "ABCD0012".
        uID = VB.Left(gXapUID, Len(gXapUID) - 2) & sHex
    End Function
    Public Function ToLongHex(ByRef iIndex As Integer) As String
        Dim iHi As Short
        Dim iLo As Short

        ' Always returns four hex digits: a high byte and a low byte. 300 gives Int(300/256) = 1,
        ' which is "01", and 300 Mod 256 = 44, which is "2C", so the result is "012C". Values up
        ' to 255 get "00" in front, and ToHex turns 255 itself into "FE".
        If iIndex > 255 Then
            iHi = Int(iIndex / 256)
            iLo = iIndex Mod 256
            ToLongHex = ToHex(iHi) & ToHex(iLo)
        Else
            ToLongHex = "00" & ToHex(iIndex)
        End If
    End Function
    Public Function NewUID(ByRef sUID As String) As String
        ' A UID without a colon is reshaped from its first six characters into two characters, a
        ' dot, four characters and ":00". "FF1234" gives "FF.1234:00". Any characters after the
        ' sixth are dropped.
        If InStr(sUID, ":") = 0 Then
            NewUID = Microsoft.VisualBasic.Left(sUID, 2) & "." & Mid(sUID, 3, 4) & ":00"
        Else
            NewUID = sUID
        End If
    End Function
    Private Sub BSCTimer_Tick(ByVal sender As Object, ByVal eventArgs As EventArgs) Handles BSCTimer.Elapsed
        Dim sTarget As String
        On Error GoTo err_

        ' A gSendBSCinfo of zero or less turns the periodic broadcast off. Otherwise it sets how
        ' many timer ticks pass between broadcasts. For example, with 3, every third tick sends
        ' one.
        If gSendBSCinfo <= 0 Then Exit Sub
        gSendBSCinfoCount -= 1

        If gSendBSCinfoCount <= 0 Then
            gSendBSCinfoCount = gSendBSCinfo
            ' Everything after the colon is ">", so every filter stays a wildcard. Every host and
            ' every accepted channel of every sensor answers.
            sTarget = "*.*.*:>"
            BSCQuery(sTarget)
        End If
        Exit Sub
err_:
        hsWritelog("xapmcsWebControl", "BSCTimer")
        Resume Next
    End Sub
End Module
