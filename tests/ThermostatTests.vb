Public Class ThermostatTests
    Inherits ProgramTests

    Public Sub New(ByVal oFixture As ProgramFixture)
        MyBase.New(oFixture)
    End Sub

    ''' <summary>
    ''' Puts the XML board's temperature n at 21 C (69.8 F), polls it, and gives thermostat n of
    ''' that board its band and stage delay with T n as its input; the timer does the rest.
    ''' </summary>
    Private Shared Function Start(ByVal n As Integer, ByVal nSetpoint As Single, ByVal nDelta As Single, ByVal nDelay As Single) As Thermostat
        ProgramFixture.SetBoard(XmlHost, "ts" & n & "=21")
        Poll(XmlHost)
        Start = ThermostatDictionary(XmlKey & "5" & n)
        Start.SetpointDelta = nDelta
        Start.Setpoint = nSetpoint
        Start.StageDelay = nDelay
        Start.Input1 = "T" & n
    End Function

    <Fact>
    Public Sub Control_SwitchesStage1AndAfterItsDelayStage2()
        Dim oStages As Sensor = SensorDictionary(XmlKey & "53")
        oStages.Accept(3) = True
        Dim oThermostat As Thermostat = Start(3, 80, 1, 1)
        Try
            Assert.True(ProgramFixture.WaitUntil(Function() oStages.IsOn(STAGE_1)))
            Assert.False(oStages.IsOn(STAGE_2))
            Assert.NotEqual("", oProgram.Wire.WaitFor("class=xAPBSC.event", "." & XmlKey & "53.Stage1" & vbLf, "State=ON"))
            Assert.True(ProgramFixture.WaitUntil(Function() oStages.IsOn(STAGE_2)))
            ProgramFixture.SetBoard(XmlHost, "ts3=30")
            Poll(XmlHost)
            Assert.True(ProgramFixture.WaitUntil(Function() Not oStages.IsOn(STAGE_1) And Not oStages.IsOn(STAGE_2)))
        Finally
            oThermostat.Input1 = ""
        End Try
    End Sub

    <Fact>
    Public Sub Stages_ReversedBandStageDelayAndStage2OffWithStage1()
        Dim oStages As Sensor = SensorDictionary(XmlKey & "54")
        ' Cooling: a negative delta reverses the band, and 69.8 lies above it.
        Dim oThermostat As Thermostat = Start(4, 60, -1, 3600)
        Try
            Assert.True(ProgramFixture.WaitUntil(Function() oStages.IsOn(STAGE_1)))
            Threading.Thread.Sleep(1000)
            Assert.False(oStages.IsOn(STAGE_2))
            ' Within the band stage 1 holds; stage 2 on its own is switched off with stage 1.
            oThermostat.Setpoint = 70
            oStages.IsOn(STAGE_2) = True
            Threading.Thread.Sleep(1000)
            Assert.True(oStages.IsOn(STAGE_1) And oStages.IsOn(STAGE_2))
            oThermostat.Setpoint = 75
            Assert.True(ProgramFixture.WaitUntil(Function() Not oStages.IsOn(STAGE_1) And Not oStages.IsOn(STAGE_2)))
        Finally
            oThermostat.Input1 = ""
        End Try
    End Sub

    <Fact>
    Public Sub SetpointPulldown_PushesTheBandAsLimitsToTheInputSensorsBoard()
        Dim oThermostat As Thermostat = ThermostatDictionary(HtmlKey & "53")
        oThermostat.SetpointMin = 60
        oThermostat.SetpointMax = 80
        oThermostat.SetpointDelta = 1
        oThermostat.Input1 = "T6"
        Dim sPage As String = oProgram.Page("\stat")
        Assert.Contains("<option value='75'>75</option>", sPage)
        Dim oForm As New Browser(sPage)
        oForm("Bias" & Browser.RowKey(sPage, HtmlKey & "53.0")) = "75"
        oForm("clientinput") = "setpoint"
        oProgram.Page("\stat", oForm.Posted)
        Assert.Contains("<td>T6</td><td>U = 24.4 </td><td>L = 23.3 </td>", ProgramFixture.BoardPage(HtmlHost, "/op_parms.cgi?0001E=Edit"))
        Assert.Equal(75, ThermostatDictionary(HtmlKey & "53").Setpoint)
        ' A humidity input is found by its count too: there is no H2, so no limits change.
        Dim sHumidity As String = ProgramFixture.BoardPage(HtmlHost, "/op_parms.cgi?0002E=Edit")
        oThermostat.Input1 = "H2"
        oThermostat.SetpointChange("70")
        Assert.Equal(sHumidity, ProgramFixture.BoardPage(HtmlHost, "/op_parms.cgi?0002E=Edit"))
    End Sub

End Class
