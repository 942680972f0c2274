Public Class StartTests
    Inherits ProgramTests

    Public Sub New(ByVal oFixture As ProgramFixture)
        MyBase.New(oFixture)
    End Sub

    <Fact>
    Public Sub Start_LoadsBothHostsWithTheirSensorsThermostatsNamesAndAcceptFlags()
        Assert.True(initializationComplete)
        Assert.Equal(2, HostDictionary.Count)
        Assert.True(HostDictionary(XmlHost).isPLC)
        Assert.False(HostDictionary(HtmlHost).isPLC)
        For Each sKey As String In {ProgramFixture.XmlKey, ProgramFixture.HtmlKey}
            Assert.Equal(40, SensorDictionary.Keys.Where(Function(k) k.StartsWith(sKey)).Count)
            Assert.Equal(4, ThermostatDictionary.Keys.Where(Function(k) k.StartsWith(sKey & "5")).Count)
        Next
        With SensorDictionary(ProgramFixture.XmlKey & "01")
            Assert.Equal("Outside", .Name)
            Assert.True(.Accept(0) And .Accept(1))
            Assert.False(.Accept(2) Or .Accept(3))
        End With
        Assert.Equal("Pump", SensorDictionary(ProgramFixture.HtmlKey & "41").Name)
        ' With no REPORTED line, the reported values are the VALUE line's.
        Assert.Equal(1.0F, SensorDictionary(ProgramFixture.HtmlKey & "36").ReportedValue(0))
        ' The start logs nothing but the HTML board's answer to the probe for the XML kind.
        For Each sLine As String In oProgram.StartLog
            Assert.Contains("isPLC Response from " & HtmlHost, sLine)
        Next
    End Sub

End Class
