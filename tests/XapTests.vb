''' <summary>
''' Drives the program's xAP interface over UDP through the fixture's `XapWire`. It sends queries
''' and commands to `Target` and checks the info, values and event messages heard back, and the
''' board pages and `gEchoText` requests that commands cause. Command items address a channel by
''' `ID`, its sensor index in four hex digits, and `Block` builds each message block. Because all
''' tests share one started program, tests that change accept flags, thermostats, relays,
''' calibration or timers put them back in Finally blocks or with a closing call.
''' </summary>
Public Class XapTests
    Inherits ProgramTests

    ''' <summary>
    ''' The program's address with a wildcard instance. Tests append ":&gt;" for every sub-address
    ''' or a selector of name, serial, type and channel.
    ''' </summary>
    Private Const Target As String = "branelor.WebControl.*"

    Public Sub New(ByVal oFixture As ProgramFixture)
        MyBase.New(oFixture)
    End Sub

    ''' <summary>
    ''' The xAP ID of a channel of a sensor: its index in four hex digits.
    ''' </summary>
    Private Shared Function ID(ByVal sKey As String, ByVal iChannel As Short) As String
        ' The last test shows channel 0 of the XML board's sensor 01 as "1010".
        Return ToLongHex(SensorDictionary(sKey).Index(iChannel))
    End Function

    Friend Shared Function Block(ByVal sName As String, ByVal ParamArray sItems() As String) As String
        ' With no items, `Join` gives an empty line between the braces: `Block("request")` is
        ' "request", "{", "", "}", each followed by LF.
        Return sName & vbLf & "{" & vbLf & Join(sItems, vbLf) & vbLf & "}" & vbLf
    End Function

    <Fact>
    Public Sub Query_IsAnsweredWithInfoForHostsAcceptedChannelsAndSetpointValues()
        ' Accepting channel 0 of the thermostat's sensor makes its setpoint part of the answer.
        SensorDictionary(XmlKey & "51").Accept(0) = True
        Try
            oProgram.Wire.Send("xAPBSC.query", Target & ":>", Block("request"))
            ' Sensor 01 accepts channels 0 and 1 from the INI file, so one query brings both its
            ' Temperature and its TemperatureRate.
            Assert.NotEqual("", oProgram.Wire.WaitFor("class=xAPBSC.info", ":Outside." & XmlKey & "01.Temperature" & vbLf, "input.state"))
            Assert.NotEqual("", oProgram.Wire.WaitFor("class=xAPBSC.info", ":Outside." & XmlKey & "01.TemperatureRate" & vbLf))
            ' The HTML host itself is answered as a Status under the name `WebControl_1` and the
            ' serial ending in 00.
            Assert.NotEqual("", oProgram.Wire.WaitFor("class=xAPBSC.info", ":WebControl_1." & HtmlKey & "00.Status"))
            Assert.NotEqual("", oProgram.Wire.WaitFor("class=xAPBSC.info", "." & XmlKey & "51.Setpoint" & vbLf, "output.state"))
            Assert.NotEqual("", oProgram.Wire.WaitFor("class=xAPBSC.Values", "." & XmlKey & "51.Setpoint" & vbLf, "values.1", "Level=0/"))
            ' Sensor 02 accepts no channel, so it is left out.
            Assert.Empty(oProgram.Wire.Heard("class=xAPBSC.info", XmlKey & "02.Temperature"))
        Finally
            SensorDictionary(XmlKey & "51").Accept(0) = False
        End Try
    End Sub

    <Fact>
    Public Sub Query_AnswersOnlyItsTargetAndTheWildcardPartsThatMatch()
        oProgram.Wire.Send("xAPBSC.query", "other.WebControl.*:>", Block("request"))
        oProgram.Wire.Send("xAPBSC.query", "branelor.WebControl:>", Block("request"))
        oProgram.Wire.Send("xAPBSC.query", "branelor.>:>", Block("request"))
        Assert.NotEqual("", oProgram.Wire.WaitFor("class=xAPBSC.info", ":Outside."))
        ' Gives answers to the other queries time to arrive before counting; one Temperature info
        ' means exactly one of the three targets was answered.
        Threading.Thread.Sleep(500)
        Assert.Equal(1, oProgram.Wire.Heard("class=xAPBSC.info", ":Outside." & XmlKey & "01.Temperature" & vbLf).Count)
        ' By serial and channel: no host is reported.
        oProgram.Wire.Clear()
        ' Selector name.serial.type.channel: any name, serial 01 and any type, on channel 1 only.
        oProgram.Wire.Send("xAPBSC.query", Target & ":*." & XmlKey & "01.*.1", Block("request"))
        Assert.NotEqual("", oProgram.Wire.WaitFor("class=xAPBSC.info", ":Outside." & XmlKey & "01.TemperatureRate" & vbLf))
        Threading.Thread.Sleep(500)
        Assert.Empty(oProgram.Wire.Heard("class=xAPBSC.info", ":Outside." & XmlKey & "01.Temperature" & vbLf))
        Assert.Empty(oProgram.Wire.Heard("class=xAPBSC.info", ".Status"))
        ' By name and type: any serial, so the hosts are reported too.
        oProgram.Wire.Clear()
        oProgram.Wire.Send("xAPBSC.query", Target & ":Outside.*.Temperature", Block("request"))
        Assert.NotEqual("", oProgram.Wire.WaitFor("class=xAPBSC.info", ":Outside." & XmlKey & "01.Temperature" & vbLf))
        Threading.Thread.Sleep(500)
        ' The type selects Temperature, so channel 1's TemperatureRate is left out.
        Assert.Empty(oProgram.Wire.Heard("class=xAPBSC.info", ":Outside." & XmlKey & "01.TemperatureRate" & vbLf))
        Assert.NotEmpty(oProgram.Wire.Heard("class=xAPBSC.info", ".Status"))
    End Sub

    <Fact>
    Public Sub Command_SwitchesARelayAndChangesASetpoint()
        Dim oThermostat As Thermostat = ThermostatDictionary(HtmlKey & "52")
        oThermostat.Input1 = "T4"
        oThermostat.SetpointDelta = 1
        ' Two items in one message: relay 46 on the XML board, and thermostat 52 on the HTML board
        ' with its new setpoint in Text.
        oProgram.Wire.Send("xAPBSC.cmd", Target & ":>", Block("output.state.1", "ID=" & ID(XmlKey & "46", 0), "State=on") &
                           Block("output.state.2", "ID=" & ID(HtmlKey & "52", 0), "State=on", "Text=72"))
        Assert.True(ProgramFixture.WaitUntil(Function() oThermostat.Setpoint = 72))
        ' The band is pushed in Celsius to one decimal: setpoint 72 with delta 1 gives 73 F =
        ' 22.78 C, shown as 22.8, and 71 F = 21.67 C, shown as 21.7.
        Assert.True(ProgramFixture.WaitUntil(Function() ProgramFixture.BoardPage(HtmlHost, "/op_parms.cgi?0001E=Edit").Contains("<td>T4</td><td>U = 22.8 </td><td>L = 21.7 </td>")))
        Assert.Contains("<op6>1</op6>", ProgramFixture.BoardPage(XmlHost, "/api/status.xml"))
        Assert.Equal("72", SensorDictionary(HtmlKey & "52").Value(0))
        ' Switches the relay back off for later tests.
        CommPort.Relay(XmlKey & "46", False)
    End Sub

    <Fact>
    Public Sub Command_StoresAndSendsCalibrationLimitsPolarityAndEmail()
        Dim sTemperature As String = HtmlKey & "07"
        Dim sRelay As String = HtmlKey & "48"
        Dim sInput As String = HtmlKey & "35"
        oProgram.Wire.Send("xAPBSC.cmd", Target & ":>",
            Block("output.state.1", "ID=" & ID(sTemperature, CHANNEL_BIAS), "State=on", "Text=1.5") &
            Block("output.state.2", "ID=" & ID(sTemperature, CHANNEL_LL_ON), "State=on", "Text=40") &
            Block("output.state.3", "ID=" & ID(sTemperature, CHANNEL_UL_OFF), "State=on", "Text=90") &
            Block("output.state.4", "ID=" & ID(sRelay, CHANNEL_INVERT), "State=on") &
            Block("output.state.5", "ID=" & ID(sRelay, CHANNEL_EMAIL_ENABLE), "State=on") &
            Block("output.state.6", "ID=" & ID(sRelay, CHANNEL_EMAIL), "State=on", "Text=alert me & you") &
            Block("output.state.7", "ID=" & ID(sInput, CHANNEL_INVERT), "State=on") &
            Block("output.state.8", "ID=" & ID(sTemperature, CHANNEL_SWITCH_LL), "State=on", "Text=65"))
        ' Sent as a second message, so its posted request is separate from those of the first.
        oProgram.Wire.Send("xAPBSC.cmd", Target & ":>", Block("output.state", "ID=" & ID(sRelay, CHANNEL_LL_ON), "State=on", "Text=I3"))
        Assert.True(ProgramFixture.WaitUntil(Function() SensorDictionary(sInput).ReversePolarity))
        Assert.True(ProgramFixture.WaitUntil(Function() ProgramFixture.BoardPage(HtmlHost, "/op_parms.cgi?0004E=Edit").Contains("name=""000CW"" value=""1"" checked>")))
        ' The relay's on-limit text goes to the board as field 0008W.
        Assert.True(ProgramFixture.WaitUntil(Function() gEchoText.Contains("/op_parms.cgi?0008W=I3&0009W=&Submit2=Submit")))
        Assert.Equal("1.5", SensorDictionary(sTemperature).Calibration(CHANNEL_BIAS))
        Assert.Equal("65", SensorDictionary(sTemperature).Calibration(CHANNEL_SWITCH_LL))
        ' Setting the lower switch limit leaves the upper one alone.
        Assert.NotEqual("65", SensorDictionary(sTemperature).Calibration(CHANNEL_SWITCH_UL))
        ' Upper 90 F = 32.22 C and lower 40 F = 4.44 C, each shown to one decimal.
        Assert.Contains("<td>T7</td><td>U = 32.2 </td><td>L = 4.4 </td>", ProgramFixture.BoardPage(HtmlHost, "/op_parms.cgi?0001E=Edit"))
        With SensorDictionary(sRelay)
            Assert.True(.ReversePolarity And .EmailEnable)
            Assert.Equal("alert me & you", .Email)
        End With
        ' Each checkbox field is posted as 0, then 1. The email text is form-encoded: "alert me &
        ' you" becomes "alert+me+%26+you".
        Assert.Contains("/op_parms.cgi?0005W=0&0005W=1&0006W=0&0006W=1&0007W=0&0007W=1&000AW=0&000AW=1&000BW=alert+me+%26+you&000CW=", gEchoText)
        ' The board page shows the email text unencoded.
        Assert.Contains("<textarea id=""000BW"">alert me & you</textarea>", ProgramFixture.BoardPage(HtmlHost, "/opscfg.cgi?0000E07=Edit"))
    End Sub

    <Fact>
    Public Sub Command_RelaySettingsReachTheirOwnOutput()
        ' Opens the first output's page first, so settings landing on the page last opened, and
        ' not on their own output, would show up there.
        ProgramFixture.BoardPage(HtmlHost, "/opscfg.cgi?0000E00=Edit")
        oProgram.Wire.Send("xAPBSC.cmd", Target & ":>",
            Block("output.state.1", "ID=" & ID(HtmlKey & "45", CHANNEL_LL_ON), "State=on", "Text=&T2L") &
            Block("output.state.2", "ID=" & ID(HtmlKey & "46", CHANNEL_DELAY), "State=on", "Text=4.5"))
        ' The delay of relay 46 reaches the board as 000CW.
        Assert.True(ProgramFixture.WaitUntil(Function() gEchoText.Contains("000CW=4.5&Submit=Submit")))
        Assert.Contains("<td id=""0008W"">&T2L</td>", ProgramFixture.BoardPage(HtmlHost, "/opscfg.cgi?0000E04=Edit"))
        Assert.Contains("id=""000CW"" value=""4.5""", ProgramFixture.BoardPage(HtmlHost, "/opscfg.cgi?0000E05=Edit"))
        ' The first output's page must hold neither value.
        Dim sFirst As String = ProgramFixture.BoardPage(HtmlHost, "/opscfg.cgi?0000E00=Edit")
        Assert.DoesNotContain("&T2L", sFirst)
        Assert.DoesNotContain("value=""4.5""", sFirst)
    End Sub

    <Fact>
    Public Sub Command_ByNameAndTypeReachesALaterChannelOfTheSensor()
        Dim oSensor As Sensor = SensorDictionary(XmlKey & "01")
        Dim sBias As String = oSensor.Calibration(CHANNEL_BIAS)
        Try
            ' No ID: the name Outside and the type Bias pick the sensor's bias channel, which is
            ' later than channel 0.
            oProgram.Wire.Send("xAPBSC.cmd", Target & ":Outside.*.Bias", Block("output.state.1", "State=on", "Text=0.5"))
            Assert.True(ProgramFixture.WaitUntil(Function() oSensor.Calibration(CHANNEL_BIAS) = "0.5"))
        Finally
            ' Restores the calibration read before the command.
            oSensor.Calibration(CHANNEL_BIAS) = sBias
        End Try
    End Sub

    <Fact>
    Public Sub ChangesOfAcceptedChannels_SendEvents()
        SensorDictionary(XmlKey & "33").Accept(0) = True
        SensorDictionary(XmlKey & "62").Accept(0) = True
        ' The current Outside reading converted from F to C, plus 5. From 69.8 F this sets 26 C,
        ' and the expected event text is 26 * 1.8 + 32 = 78.8.
        Dim nCelsius As Single = (CSng(MakeNumber(SensorDictionary(XmlKey & "01").Value(0))) - 32) / 1.8F + 5
        ProgramFixture.SetBoard(XmlHost, "ts1=" & nCelsius & "&ip3=1&var2=42")
        Poll(XmlHost)
        Assert.NotEqual("", oProgram.Wire.WaitFor("class=xAPBSC.event", ":Outside." & XmlKey & "01.Temperature" & vbLf, "input.state", "Text=" & RoundIt(nCelsius * 1.8 + 32, 1)))
        Assert.NotEqual("", oProgram.Wire.WaitFor("class=xAPBSC.event", "." & XmlKey & "33.Switch" & vbLf, "State=ON"))
        Assert.NotEqual("", oProgram.Wire.WaitFor("class=xAPBSC.event", "." & XmlKey & "62.Index" & vbLf, "Text=42"))
        ' Sensor 34 accepts no channel, so it sends no event.
        Assert.Empty(oProgram.Wire.Heard("class=xAPBSC.event", XmlKey & "34"))
        ' Puts the input and variable back so later polls start from zero.
        ProgramFixture.SetBoard(XmlHost, "ip3=0&var2=0")
    End Sub

    <Fact>
    Public Sub Timers_SendInfoEveryNMinutesAndEveryTen()
        ' Saving through the host applies the setting at once, which enables `BSCTimer`.
        hs.SaveINISetting("WEBCONTROL", "sendbscinfo", "1", "xapmcsWebControl.ini")
        Assert.True(BSCTimer.Enabled)
        ' Shortened from one minute so the periodic info comes within the wait.
        BSCTimer.Interval = 200
        Try
            Assert.NotEqual("", oProgram.Wire.WaitFor("class=xAPBSC.info", ":Outside." & XmlKey & "01.Temperature" & vbLf))
        Finally
            hs.SaveINISetting("WEBCONTROL", "sendbscinfo", "0", "xapmcsWebControl.ini")
            BSCTimer.Interval = 60000
        End Try
        ' Saving 0 disables the timer again.
        Assert.False(BSCTimer.Enabled)
        oProgram.Wire.Clear()
        ' Unlike `BSCTimer`, this timer stays enabled and is tested by shortening it from ten
        ' minutes.
        BSCInfoTimer.Interval = 200
        Try
            Assert.NotEqual("", oProgram.Wire.WaitFor("class=xAPBSC.info", ":Outside." & XmlKey & "01.TemperatureRate" & vbLf))
        Finally
            BSCInfoTimer.Interval = 600000
        End Try
    End Sub

    <Fact>
    Public Sub IncludeContent_GivesOnlyTheStateOfARelayAndTheTextOfAValue()
        Dim oRelay As Sensor = SensorDictionary(HtmlKey & "41")
        ' For a relay, only its State is given: ON when the value is "1", otherwise OFF.
        Assert.Equal("State" & Chr(1) & If(oRelay.Value(0) = "1", "ON", "OFF"), IncludeContent(oRelay, 0))
        Dim oTemperature As Sensor = SensorDictionary(XmlKey & "01")
        Dim bDisplayKey As Boolean = gDisplayKey
        Try
            gDisplayKey = True
            ' Items are separated by `Chr(0)`, and each name from its value by `Chr(1)`.
            Dim sContent() As String = Split(IncludeContent(oTemperature, 0), Chr(0))
            Assert.Equal(3, sContent.Length)
            ' With `gDisplayKey` set, the second of three items is a DisplayText table.
            Assert.StartsWith("DisplayText" & Chr(1) & "<table>", sContent(1))
            Assert.Equal("Text" & Chr(1) & RoundIt(oTemperature.Value(0), 1), sContent(2))
            gDisplayKey = False
            ' Without the display key, only a State and the rounded Text are given.
            Assert.Equal("State" & Chr(1) & "OFF" & Chr(0) & "Text" & Chr(1) & RoundIt(oTemperature.Value(0), 1), IncludeContent(oTemperature, 0))
        Finally
            gDisplayKey = bDisplayKey
        End Try
        Assert.Equal("1010", ToLongHex(oTemperature.Index(0)))
        Assert.Equal("00C8", ToLongHex(200))
        ' `uID` puts the four-digit ID after "FF.0025:".
        Assert.Equal("FF.0025:1010", uID("1010"))
    End Sub

End Class
