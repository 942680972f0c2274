''' <summary>
''' Tests the board side of the program against test boards of the XML and HTML kinds: polling at
''' set rates, host presence, relays, settings pushed to and read from the boards, and parsing of
''' status and settings pages. Each test sets a board's values with ProgramFixture.SetBoard or its
''' pages with BoardPage, drives the program through polling, InitINIVariables, CommPort calls or
''' ParseWebControlData, then checks SensorDictionary and HostDictionary. Sensor keys are the host
''' key plus two digits: the tens digit follows the board field (ts 0, hs 1, aip 2, ip 3, op 4, var
''' 6) and the units digit is the channel. Temperatures read in Fahrenheit, so ts1=30.5 is expected
''' as 86.9. Tests that change INI poll or host settings restore them in Finally and reload, because
''' the program and its sensors are shared between tests.
''' </summary>
Public Class BoardTests
    Inherits ProgramTests

    Public Sub New(ByVal oFixture As ProgramFixture)
        MyBase.New(oFixture)
    End Sub

    ''' <summary>
    ''' A status page of the HTML kind at the given time, with its temperature row.
    ''' </summary>
    Private Shared Function StatusPage(ByVal dTime As Date, ByVal sTemperatures As String) As String
        ' Builds a page in the shape ParseWebControlData reads: a version cell, the time in
        ' invariant MM/dd/yyyy HH:mm:ss, then the temperature, humidity, input, analog and binary
        ' output rows; ending sTemperatures with the word Cent marks that row as Celsius, as
        ' StatusPages_ shows.
        Return "<table><tr><td>v03.02.17 </td><td>" & dTime.ToString("MM/dd/yyyy HH:mm:ss", Globalization.CultureInfo.InvariantCulture) & "</td>" & vbCrLf & "  </tr>" & vbCrLf & "</table>" &
            "<p>Temperature 1-8 : " & sTemperatures & "</p><p>Humidity: 45</p><p>Input 1-8: 0 &nbsp;0 &nbsp;0 &nbsp;0 &nbsp;0 &nbsp;0 &nbsp;0 &nbsp;0</p>" &
            "<p>Analog 1-3: 0 &nbsp;0 &nbsp;0</p><table><tr><td>Current Port State Binary</td><td> 00000000</td></tr></table>"
    End Function

    <Fact>
    Public Sub Polling_ReadsBothKindsAtTheirPollRates()
        ' Each host gets distinct values so the checks below can tell the XML board's readings
        ' from the HTML board's, for example hs1=60 against hs1=40.
        ProgramFixture.SetBoard(XmlHost, "ts1=30.5&hs1=60&aip1=512&ip2=1&op3=1&var1=7")
        ProgramFixture.SetBoard(HtmlHost, "ts2=10&hs1=40&aip2=256&ip4=1&op4=1")
        With SensorDictionary(XmlKey & "02")
            ' Pointing sensor 02's delta channel at sensor 01's index, in hex, makes 02's
            ' CHANNEL_DELTA reading the difference checked at the end; SaveSensors then
            ' InitSensorDictionary reload the sensors so the link takes effect.
            .Value(CHANNEL_DELTA_SENSOR) = ToLongHex(SensorDictionary(XmlKey & "01").Index(0))
        End With
        SaveSensors()
        InitSensorDictionary()
        ' One-second intervals for hosts 0 and 1; InitPolling must run after the INI change for
        ' the new rates to apply.
        hs.SaveINISetting("WEBCONTROL", "PollMS0", "1000", "xapmcsWebControl.ini")
        hs.SaveINISetting("WEBCONTROL", "PollMS1", "1000", "xapmcsWebControl.ini")
        StatusASP.InitPolling()
        Try
            ' 30.5 Celsius is 30.5 × 1.8 + 32 = 86.9 Fahrenheit, and ts2=10 gives 50, so both
            ' boards have been read at least once.
            Assert.True(ProgramFixture.WaitUntil(Function() Reading(XmlKey & "01") = 86.9F AndAlso Reading(HtmlKey & "02") = 50))
            ProgramFixture.SetBoard(XmlHost, "ts1=31.5")
            ' Raising ts1 by one degree is expected to make channel 1 of that reading positive on
            ' a later poll.
            Assert.True(ProgramFixture.WaitUntil(Function() Reading(XmlKey & "01", 1) > 0))
            ProgramFixture.SetBoard(XmlHost, "ts1=32.5")
            ' 32.5 Celsius is 90.5, showing that polling goes on after the first change.
            Assert.True(ProgramFixture.WaitUntil(Function() Reading(XmlKey & "01") = 90.5F))
        Finally
            ' Clearing the rates and rerunning InitPolling returns the shared program to its
            ' earlier polling, even when an assert above fails.
            hs.SaveINISetting("WEBCONTROL", "PollMS0", "", "xapmcsWebControl.ini")
            hs.SaveINISetting("WEBCONTROL", "PollMS1", "", "xapmcsWebControl.ini")
            StatusASP.InitPolling()
        End Try
        Assert.Equal(60, Reading(XmlKey & "11"))
        ' An analog count of 512 is expected to read 5, and 256 on the HTML board reads 2.5 below;
        ' both fit a scale of 10/1024.
        Assert.Equal(5, Reading(XmlKey & "21"))
        Assert.Equal("1", SensorDictionary(XmlKey & "32").Value(0))
        Assert.Equal("1", SensorDictionary(XmlKey & "43").Value(0))
        Assert.Equal("7", SensorDictionary(XmlKey & "61").Value(0))
        ' The XML board's eight ROM codes are stored, separated by semicolons, under the host's
        ' address in the ROM_CODES section.
        Assert.Equal("280200000001;280200000002;280200000003;280200000004;280200000005;280200000006;280200000007;280200000008", hs.GetIniSetting("ROM_CODES", XmlHost, "", "xapmcsWebControl.ini"))
        ' Compared to three decimals, since the delta comes from two float readings.
        Assert.Equal(Reading(XmlKey & "02") - Reading(XmlKey & "01"), Reading(XmlKey & "02", CHANNEL_DELTA), 3)
        Assert.Equal(40, Reading(HtmlKey & "11"))
        Assert.Equal(2.5, Reading(HtmlKey & "22"))
        Assert.Equal("1", SensorDictionary(HtmlKey & "34").Value(0))
        Assert.Equal("1", SensorDictionary(HtmlKey & "44").Value(0))
        Assert.True(HostDictionary(XmlHost).Present And HostDictionary(HtmlHost).Present)
        ' The version is taken from the HTML board's status page without the cell's trailing
        ' space.
        Assert.Equal("v03.02.17", HostDictionary(HtmlHost).Version)
    End Sub

    <Fact>
    Public Sub Polling_AtAnIntervalPastFifteenSecondsWaitsTheWholeInterval()
        ' ts5=13 reads as 55.4 Fahrenheit, the value waited for below.
        ProgramFixture.SetBoard(HtmlHost, "ts5=13")
        hs.SaveINISetting("WEBCONTROL", "PollMS1", "16000", "xapmcsWebControl.ini")
        StatusASP.InitPolling()
        Dim dStart As Date = Now
        Try
            ' The 25-second wait leaves room for one 16-second interval; the check after it
            ' requires that at least 15 seconds passed before the reading arrived.
            Assert.True(ProgramFixture.WaitUntil(Function() Reading(HtmlKey & "05") = 55.4F, 25))
            Assert.True(DateDiff("s", dStart, Now) >= 15)
        Finally
            hs.SaveINISetting("WEBCONTROL", "PollMS1", "", "xapmcsWebControl.ini")
            StatusASP.InitPolling()
            ' Puts ts5 back to 21.0 once polling is reset.
            ProgramFixture.SetBoard(HtmlHost, "ts5=21.0")
        End Try
    End Sub

    <Fact>
    Public Sub Polling_SwitchesTheLimitSwitchAtItsNumericLimits()
        With SensorDictionary(XmlKey & "04")
            .IsOn(0) = False
            ' The limits are numeric strings in the sensor's calibration channels.
            .Calibration(CHANNEL_SWITCH_LL) = "70"
            .Calibration(CHANNEL_SWITCH_UL) = "100"
            ' 21 Celsius reads 69.8, just under the lower limit of 70, and a single poll is
            ' expected to turn the switch on.
            ProgramFixture.SetBoard(XmlHost, "ts4=21")
            Try
                Poll(XmlHost)
                Assert.True(.IsOn(0))
            Finally
                ' Clearing the limits keeps later polls from switching this sensor; IsOn stays as
                ' the poll left it.
                .Calibration(CHANNEL_SWITCH_LL) = ""
                .Calibration(CHANNEL_SWITCH_UL) = ""
            End Try
        End With
    End Sub

    <Fact>
    Public Sub Polling_MarksAHostAbsentOnceItStopsAnswering()
        Dim oBoard As Process = Process.Start("mono", """" & GetType(WebControlBoard.Board).Assembly.Location & """ 127.0.0.4 80 xml")
        Try
            ' Gives the process time to start listening before the program polls it.
            Threading.Thread.Sleep(2000)
            ' Slot 2 adds a third host polled every second; InitINIVariables loads it.
            hs.SaveINISetting("WEBCONTROL", "HostIP2", "127.0.0.4", "xapmcsWebControl.ini")
            hs.SaveINISetting("WEBCONTROL", "PollMS2", "1000", "xapmcsWebControl.ini")
            InitINIVariables()
            Assert.True(ProgramFixture.WaitUntil(Function() HostDictionary("127.0.0.4").Present))
            ' While it answers it stays present past ten poll intervals.
            oProgram.Wire.Clear()
            ' Twelve seconds are more than ten one-second intervals, so a host that keeps
            ' answering must stay present and no State=OFF status may go out for it.
            Threading.Thread.Sleep(12000)
            Assert.True(HostDictionary("127.0.0.4").Present)
            Assert.Empty(oProgram.Wire.Heard("12700_4_______00.Status", "State=OFF"))
            oBoard.Kill()
            ' Once the process is killed, the host must be marked absent within 20 and an
            ' xAPBSC.event with State=OFF sent for its status device, whose source carries the
            ' slot number 2.
            Assert.True(ProgramFixture.WaitUntil(Function() Not HostDictionary("127.0.0.4").Present, 20))
            Assert.NotEqual("", oProgram.Wire.WaitFor("class=xAPBSC.event", ":WebControl_2.12700_4_______00.Status", "State=OFF"))
        Finally
            ' Kills the process if an assert failed first, then clears slot 2 and reloads so the
            ' shared host list is as before.
            If Not oBoard.HasExited Then oBoard.Kill()
            hs.SaveINISetting("WEBCONTROL", "HostIP2", "", "xapmcsWebControl.ini")
            hs.SaveINISetting("WEBCONTROL", "PollMS2", "", "xapmcsWebControl.ini")
            InitINIVariables()
        End Try
        ' Only the fixture's two boards remain once slot 2 is cleared.
        Assert.Equal(2, HostDictionary.Count)
    End Sub

    <Fact>
    Public Sub EighthHost_IsPolledAndItsRelayReachedFromThePageAndOverXap()
        Const sHost As String = "127.0.0.9"
        Const sKey As String = "12700_9_______"
        ' An HTML board run in this process on the address given to HostIP7, the eighth slot,
        ' since slots count from 0.
        Call New WebControlBoard.Board(sHost, 80, "html").Start()
        ProgramFixture.SetBoard(sHost, "ts1=33")
        hs.SaveINISetting("WEBCONTROL", "HostIP7", sHost, "xapmcsWebControl.ini")
        InitINIVariables()
        Try
            ' Adding the host gives its first temperature sensor the index 8010 in hex, which then
            ' becomes sensor 02's delta source.
            Assert.Equal("8010", ToLongHex(SensorDictionary(sKey & "01").Index(0)))
            SensorDictionary(sKey & "02").Value(CHANNEL_DELTA_SENSOR) = "8010"
            SaveSensors()
            InitSensorDictionary()
            ' After the reload DeltaDictionary holds the very sensor object of 01 for key 02,
            ' checked by reference.
            Assert.Same(SensorDictionary(sKey & "01"), DeltaDictionary(sKey & "02"))
            Poll(sHost)
            ' 33 Celsius is 91.4.
            Assert.True(ProgramFixture.WaitUntil(Function() Reading(sKey & "01") = 91.4F))
            ' A relay button post for output 1 with the row key taken from the page; the board's
            ' binary state keeps output 1 rightmost, hence 00000001.
            oProgram.Page("\stat", "clientvalue=ON&clientinput=" & Browser.RowKey(oProgram.Page("\stat"), sKey & "41.0"))
            Assert.Equal("00000001", PageTests.Outputs(sHost))
            ' The same relay over xAP: an xAPBSC.cmd with a wildcard target and the ID of sensor
            ' 42 turns output 2 on, so the binary becomes 00000011.
            oProgram.Wire.Send("xAPBSC.cmd", "branelor.WebControl.*:>", XapTests.Block("output.state.1", "ID=" & ToLongHex(SensorDictionary(sKey & "42").Index(0)), "State=on"))
            Assert.True(ProgramFixture.WaitUntil(Function() PageTests.Outputs(sHost) = "00000011"))
        Finally
            ' Clears slot 7 and reloads the host settings.
            hs.SaveINISetting("WEBCONTROL", "HostIP7", "", "xapmcsWebControl.ini")
            InitINIVariables()
        End Try
    End Sub

    <Fact>
    Public Sub ModuleQueryButton_ReadsTheBoardsSettings()
        ' The board's own settings are set first through its CGI pages; 0000W=02 picks the third
        ' temperature sensor, 03, with limits 40.0 and 5.0 Celsius.
        ProgramFixture.BoardPage(HtmlHost, "/tempsnrs.cgi?0000W=02&0001W=40.0&0002W=5.0&0003W=&Submit=Submit")
        ProgramFixture.BoardPage(HtmlHost, "/alogcfg.cgi?0000W=00&0001W=102&0002W=921&Submit=Submit")
        ProgramFixture.BoardPage(HtmlHost, "/digipcfg.cgi?000AW=0&000AW=1&Submit=Submit")
        ProgramFixture.BoardPage(HtmlHost, "/opscfg.cgi?0000E01=Edit")
        ProgramFixture.BoardPage(HtmlHost, "/op_parms.cgi?0006W=1&000AW=1&000BW=mail+text&000CW=2.5&Submit=Submit")
        ProgramFixture.BoardPage(HtmlHost, "/op_parms.cgi?0008W=I1&0009W=I2&Submit2=Submit")
        oProgram.Page("\stat", "clientvalue=yes&ModuleQuery=Query")
        ' 5.0 Celsius comes back as 41 in the lower field and 40.0 as 104 in the upper.
        Assert.Equal("41", SensorDictionary(HtmlKey & "03").Calibration(CHANNEL_LL_ON))
        Assert.Equal("104", SensorDictionary(HtmlKey & "03").Calibration(CHANNEL_UL_OFF))
        Assert.Equal("280300000003", SensorDictionary(HtmlKey & "03").ROM)
        ' Analog counts 102 and 921 come back as 1 and 8.99.
        Assert.Equal("1", SensorDictionary(HtmlKey & "21").Calibration(CHANNEL_LL_ON))
        Assert.Equal("8.99", SensorDictionary(HtmlKey & "21").Calibration(CHANNEL_UL_OFF))
        ' The repeated 000AW field ends with 1, and input 3 is expected to be reversed.
        Assert.True(SensorDictionary(HtmlKey & "33").ReversePolarity)
        ' Output 2, opened with 0000E01 before its parameters were posted, takes the polarity,
        ' mail, delay and logic.
        With SensorDictionary(HtmlKey & "42")
            Assert.True(.ReversePolarity)
            Assert.True(.EmailEnable)
            Assert.Equal("mail text", .Email)
            Assert.Equal("2.5", .Delay)
            Assert.Equal("I1", .Calibration(CHANNEL_LL_ON))
            Assert.Equal("I2", .Calibration(CHANNEL_UL_OFF))
        End With
        ' Output 3 was not edited, so it gets no logic.
        Assert.Equal("", SensorDictionary(HtmlKey & "43").Calibration(CHANNEL_LL_ON))
    End Sub

    <Fact>
    Public Sub Relay_OfTheXmlKindReachesTheBoard()
        ' Output 5 of the XML board shows on its status.xml as op5 and in the sensor's value.
        CommPort.Relay(XmlKey & "45", True)
        Assert.Contains("<op5>1</op5>", ProgramFixture.BoardPage(XmlHost, "/api/status.xml"))
        Assert.Equal("1", SensorDictionary(XmlKey & "45").Value(0))
        CommPort.Relay(XmlKey & "45", False)
        Assert.Contains("<op5>0</op5>", ProgramFixture.BoardPage(XmlHost, "/api/status.xml"))
    End Sub

    <Fact>
    Public Sub SettingsChanges_ReachTheBoard()
        ' The program takes Fahrenheit limits and the board shows Celsius: 95 becomes U = 35 and
        ' 50 becomes L = 10.
        CommPort.SetTemperatureLimit(HtmlKey & "05", "50", "95", "")
        ' Analog limits go out as counts: 9 becomes 922 and 1 becomes 102.
        CommPort.SetAnalogLimit(HtmlKey & "23", "1", "9")
        ' A 1 in the sixth place is expected to check 000DW while 000CW stays unchecked.
        CommPort.SetInputPolarity(HtmlKey & "36", {"0", "0", "0", "0", "0", "1"})
        ' Selecting output 7 first makes the polarity and logic calls land on it, shown on the
        ' board's editing page for index 06.
        CommPort.SetOutputChannel(HtmlKey & "47")
        CommPort.SetOutputPolarity(HtmlKey & "47", True, "1.5", True, "alarm")
        CommPort.SetOutputLogic(HtmlKey & "47", "I1&I2", "!I1")
        Assert.Contains("<td>T5</td><td>U = 35 </td><td>L = 10 </td>", ProgramFixture.BoardPage(HtmlHost, "/op_parms.cgi?0001E=Edit"))
        Assert.Contains("<div>A3</div><p>U = 922 &nbsp; L = 102 </p>", ProgramFixture.BoardPage(HtmlHost, "/op_parms.cgi?0003E=Edit"))
        Dim sInputs As String = ProgramFixture.BoardPage(HtmlHost, "/op_parms.cgi?0004E=Edit")
        Assert.Contains("name=""000DW"" value=""1"" checked>", sInputs)
        Assert.Contains("name=""000CW"" value=""1"">", sInputs)
        Dim sOutput As String = ProgramFixture.BoardPage(HtmlHost, "/opscfg.cgi?0000E06=Edit")
        Assert.Contains("id=""0006W"" value=""1"" checked/>", sOutput)
        Assert.Contains("id=""000AW"" value=""1"" checked/>", sOutput)
        Assert.Contains("<textarea id=""000BW"">alarm</textarea>", sOutput)
        Assert.Contains("id=""000CW"" value=""1.5""/>", sOutput)
        Assert.Contains("<td id=""0008W"">I1&I2</td>", sOutput)
        Assert.Contains("<td id=""0009W"">!I1</td>", sOutput)
    End Sub

    <Fact>
    Public Sub StatusPages_FahrenheitAndCelsiusRowsAndARepeatedTime()
        ' A time one second ahead, so the pages below can repeat it exactly or pass it.
        Dim dTime As Date = Now.AddSeconds(1)
        ParseWebControlData(HtmlHost, StatusPage(dTime, "50 50 50 50 50 50 50 50"))
        Assert.Equal(50, Reading(HtmlKey & "06"))
        ' A Celsius page with the same time is ignored, so the 50 stays.
        ParseWebControlData(HtmlHost, StatusPage(dTime, "20 20 20 20 20 20 20 20 Cent"))
        Assert.Equal(50, Reading(HtmlKey & "06"))
        ' One second later the same page is taken: 20 Celsius is 68.
        ParseWebControlData(HtmlHost, StatusPage(dTime.AddSeconds(1), "20 20 20 20 20 20 20 20 Cent"))
        Assert.Equal(68, Reading(HtmlKey & "06"))
    End Sub

    <Fact>
    Public Sub Polling_TheXmlKindSkipsAnUnboundTemperature()
        ' ts8 gives no number; ts7=25 still reads 77.
        ProgramFixture.SetBoard(XmlHost, "ts7=25&ts8=unbound&unit=F")
        Try
            ' A known value beforehand shows that the unbound channel is left untouched.
            SensorDictionary(XmlKey & "08").Value(0) = "12"
            Poll(XmlHost)
        Finally
            ' Puts ts8 back to a number and the unit back to C.
            ProgramFixture.SetBoard(XmlHost, "ts8=21.0&unit=C")
        End Try
        Assert.Equal(77, Reading(XmlKey & "07"))
        Assert.Equal(12, Reading(XmlKey & "08"))
    End Sub

    <Fact>
    Public Sub Pages_FromAnUnknownHostOrMissingTheirPartsChangeNothing()
        Dim sBefore As String = SensorDictionary(HtmlKey & "07").Value(0)
        ' Neither a page from an address no slot holds nor one missing its closing table tags may
        ' change sensor 07.
        ParseWebControlData("127.0.0.9", StatusPage(Now.AddSeconds(3), "90 90 90 90 90 90 90 90"))
        ParseWebControlData(HtmlHost, Replace(StatusPage(Now.AddSeconds(3), "90 90 90 90 90 90 90 90"), "</table>", ""))
        Assert.Equal(sBefore, SensorDictionary(HtmlKey & "07").Value(0))
        ' A temperature settings page missing its last row stores no limit.
        Dim sPage As String = ProgramFixture.BoardPage(HtmlHost, "/op_parms.cgi?0001E=Edit")
        sBefore = SensorDictionary(HtmlKey & "01").Calibration(CHANNEL_UL_OFF)
        ' U is changed to 45.0 so any stored limit would differ, and removing T8's U leaves the
        ' page without its last row.
        ParseWebControlData(HtmlHost, Replace(Replace(sPage, "U = 30.0", "U = 45.0"), "<td>T8</td><td>U", "<td>T8</td><td>"))
        Assert.Equal(sBefore, SensorDictionary(HtmlKey & "01").Calibration(CHANNEL_UL_OFF))
    End Sub

End Class
