Imports System.Text.RegularExpressions

''' <summary>
''' Tests the status, communications and messages pages the program serves through oProgram.Page,
''' posting form fields the way a browser would. Row keys come from the rendered page through
''' Browser.RowKey, and full-form posts are built by Browser from the current page, so unchanged
''' fields go back as shown. Effects are checked in the INI file, in the program's dictionaries, on
''' the test boards' own pages and on the xAP wire. Tests that change shared settings such as sort
''' order, the header option or significant digits set them back at the end.
''' </summary>
Public Class PageTests
    Inherits ProgramTests

    Public Sub New(ByVal oFixture As ProgramFixture)
        MyBase.New(oFixture)
    End Sub

    ''' <summary>
    ''' The rows shown, each by the serial the page writes before its hidden key.
    ''' </summary>
    Private Shared Function Shown(ByVal sPage As String, ByVal sSerial As String) As Boolean
        ' A shown row writes its serial as text right before its hidden Key input, so a serial
        ' named elsewhere on the page doesn't count.
        Return sPage.Contains(">" & sSerial & "<input type='hidden' name='Key")
    End Function

    Friend Shared Function Outputs(ByVal sHost As String) As String
        ' The board's root page shows its outputs as eight binary digits with output 1 rightmost,
        ' so switching output 1 changes the last digit.
        Return Regex.Match(ProgramFixture.BoardPage(sHost, "/"), "Binary</td><td> (\d{8})").Groups(1).Value
    End Function

    <Fact>
    Public Sub StatusPage_ShowsTheSensorTableOfTheHosts()
        Dim sPage As String = oProgram.Page("\stat")
        Assert.True(Shown(sPage, XmlKey & "01"))
        Assert.True(Shown(sPage, HtmlKey & "41.0"))
        ' The name field is named by the row key, not the serial.
        Assert.Contains("name='Name" & Browser.RowKey(sPage, XmlKey & "01") & "' value='Outside'", sPage)
        Assert.Contains(">1010</td>", sPage)
        Assert.Contains(">Relay</td>", sPage)
        Assert.Contains("name='HostIP1' value='" & HtmlHost & "'", sPage)
        Assert.Contains("Setpt:", sPage)
        ' The relay row for output 1 offers an ON button.
        Assert.Contains("name='" & Browser.RowKey(sPage, HtmlKey & "41.0") & "' value='ON'", sPage)
        Assert.EndsWith("</body></html>", sPage)
    End Sub

    <Fact>
    Public Sub Filter_ShowsOnlyAcceptedOrOneSerialOrOneType()
        ' Only accepted rows: sensor 01 is accepted in the fixture and 02 is not.
        Dim sPage As String = oProgram.Page("\stat", "clientvalue=yes&aFilter=Accepted")
        Assert.True(Shown(sPage, XmlKey & "01"))
        Assert.False(Shown(sPage, XmlKey & "02"))
        Assert.Contains("<option selected='Accepted'>", sPage)
        ' A serial filter also keeps that serial's channel rows, such as 11.1.
        sPage = oProgram.Page("\stat", "clientvalue=yes&aFilter=" & HtmlKey & "11")
        Assert.True(Shown(sPage, HtmlKey & "11"))
        Assert.True(Shown(sPage, HtmlKey & "11.1"))
        Assert.False(Shown(sPage, HtmlKey & "01"))
        sPage = oProgram.Page("\stat", "clientvalue=yes&aFilter=Type Voltage")
        Assert.True(Shown(sPage, XmlKey & "21"))
        Assert.False(Shown(sPage, XmlKey & "01"))
        ' An empty filter shows all rows again.
        sPage = oProgram.Page("\stat", "clientvalue=yes&aFilter=")
        Assert.True(Shown(sPage, XmlKey & "02"))
    End Sub

    <Fact>
    Public Sub SortButton_SortsByItsColumnAndAgainReverses()
        ' Starts from the serial order, so the first Name click sorts ascending.
        oProgram.Page("\stat", "clientvalue=yes&Serial=Serial")
        Dim sPage As String = oProgram.Page("\stat", "clientvalue=yes&Name=Name")
        ' The INI value is read back with its quotes.
        Assert.Equal("""Name""", hs.GetIniSetting("WEBCONTROL", "StatusSortKey", "", "xapmcsWebControl.ini"))
        Assert.True(sPage.IndexOf("value='Outside'") < sPage.IndexOf("value='Pump'"))
        ' A second click on the same column stores DESC and reverses the order.
        sPage = oProgram.Page("\stat", "clientvalue=yes&Name=Name")
        Assert.Equal("""DESC""", hs.GetIniSetting("WEBCONTROL", "StatusSortDirection", "", "xapmcsWebControl.ini"))
        Assert.True(sPage.IndexOf("value='Pump'") < sPage.IndexOf("value='Outside'"))
        ' Restores the serial sort for the other tests.
        oProgram.Page("\stat", "clientvalue=yes&Serial=Serial")
    End Sub

    <Fact>
    Public Sub RelayButtons_SwitchTheBoardsOutput()
        Dim sKey As String = Browser.RowKey(oProgram.Page("\stat"), HtmlKey & "41.0")
        ' clientvalue carries the button pressed and clientinput the row it belongs to.
        oProgram.Page("\stat", "clientvalue=ON&clientinput=" & sKey)
        Assert.EndsWith("1", Outputs(HtmlHost))
        Assert.Equal("1", SensorDictionary(HtmlKey & "41").Value(0))
        oProgram.Page("\stat", "clientvalue=OFF&clientinput=" & sKey)
        Assert.EndsWith("0", Outputs(HtmlHost))
    End Sub

    <Fact>
    Public Sub SaveSetupChanges_StoresPushesAndReloadsTheSettings()
        Dim sPage As String = oProgram.Page("\stat")
        ' Browser starts from every field as the page shows it, so only the fields set below
        ' change.
        Dim oForm As New Browser(sPage)
        Dim sHumidity As String = Browser.RowKey(sPage, HtmlKey & "11")
        oForm("Name" & sHumidity) = "Cellar"
        oForm("Accept" & sHumidity) = "1"
        oForm("Bias" & sHumidity) = "0.5"
        oForm("OnAt" & sHumidity) = "25"
        oForm("OffAt" & sHumidity) = "70"
        oForm("PollMS0") = "600000"
        oForm("ThermostatMax" & XmlKey & "51") = "75"
        oForm("ThermostatMax" & HtmlKey & "51") = "77"
        oForm("minimumhumidity") = "10"
        oForm("SigDigits" & jHumidity) = "1"
        oForm("Save") = "Save Setup Changes"
        ' One post with Save set stores every field at once.
        oProgram.Page("\stat", oForm.Posted)

        Assert.Equal("Cellar", hs.GetIniSetting(HtmlKey & "11", "NAME", "", "xapmcsWebControl.ini"))
        Assert.StartsWith("1;", hs.GetIniSetting(HtmlKey & "11", "ACCEPT", "", "xapmcsWebControl.ini"))
        ' Saved INI values come back quoted.
        Assert.Equal("""600000""", hs.GetIniSetting("WEBCONTROL", "PollMS0", "", "xapmcsWebControl.ini"))
        ' The new interval gets its own entry in PollDictionary.
        Assert.True(PollDictionary.ContainsKey("600000"))
        With SensorDictionary(HtmlKey & "11")
            Assert.Equal("Cellar", .Name)
            Assert.True(.Accept(0))
            Assert.Equal("0.5", .Calibration(CHANNEL_BIAS))
        End With
        ' OnAt and OffAt for humidity are pushed to the board's page for index 0002.
        Dim sBoard As String = ProgramFixture.BoardPage(HtmlHost, "/op_parms.cgi?0002E=Edit")
        Assert.Contains("value=""25""", sBoard)
        Assert.Contains("value=""70""", sBoard)
        Assert.Equal(75, ThermostatDictionary(XmlKey & "51").SetpointMax)
        Assert.Equal(77, ThermostatDictionary(HtmlKey & "51").SetpointMax)
        ' The reloaded page shows the stored maximum.
        Assert.Contains("name='ThermostatMax" & HtmlKey & "51' size='3' value='77'", oProgram.Page("\stat"))
        Assert.Equal(10, MinimumHumidity)
        Assert.Equal(1, Significant_Digits(jHumidity))
        Assert.Equal(1, gSimulateInterval)
        ' Saving the form, which also posts each HostIP field as shown, adds no host.
        Assert.Equal(2, HostDictionary.Count)
        ' Sets the humidity digits back to 0 and reloads them; the other saved fields stay as
        ' posted.
        hs.SaveINISetting("SIGNIFICANT_DIGITS", "Humidity", "0", "xapmcsWebControl.ini")
        SetSignificantDigits()
    End Sub

    <Fact>
    Public Sub SaveSetupChanges_PutsTheThermostatLogicOnItsOwnStageOutputs()
        Dim sKey As String = HtmlKey & "54"
        ' The board is left editing output index 07, so the last check shows the thermostat logic
        ' went only to the outputs the form names.
        ProgramFixture.BoardPage(HtmlHost, "/opscfg.cgi?0000E07=Edit")
        Dim oForm As New Browser(oProgram.Page("\stat"))
        oForm("SensorIn" & sKey) = "T1"
        ' Stage outputs 4 and 7 appear on the board as indexes 03 and 06.
        oForm("Output1" & sKey) = "4"
        oForm("Output2" & sKey) = "7"
        oForm("Save") = "Save Setup Changes"
        oProgram.Page("\stat", oForm.Posted)
        For Each sOutput As String In {"03", "06"}
            Dim sBoard As String = ProgramFixture.BoardPage(HtmlHost, "/opscfg.cgi?0000E" & sOutput & "=Edit")
            ' Both stage outputs get the same two logic lines, &T1L and &T1U.
            Assert.Contains("<td id=""0008W"">&T1L</td>", sBoard)
            Assert.Contains("<td id=""0009W"">&T1U</td>", sBoard)
        Next
        Assert.DoesNotContain("&T1", ProgramFixture.BoardPage(HtmlHost, "/opscfg.cgi?0000E07=Edit"))
    End Sub

    <Fact>
    Public Sub BSCQueryButton_ReportsTheDevicesOverXap()
        oProgram.Wire.Clear()
        ' The Report button sends xAPBSC.info messages, among them a temperature under its name
        ' Outside and a host status device.
        oProgram.Page("\stat", "clientvalue=yes&BSCQuery=Report")
        Assert.NotEqual("", oProgram.Wire.WaitFor("class=xAPBSC.info", ":Outside." & XmlKey & "01.Temperature"))
        Assert.NotEqual("", oProgram.Wire.WaitFor("class=xAPBSC.info", ".12700_3_______00.Status"))
    End Sub

    <Fact>
    Public Sub HomeseerHeaderOption_UsesHomeseersPageHeader()
        ' No reload call follows, so the page reads the option as it is built.
        hs.SaveINISetting("WEBCONTROL", "HSHeader", "1", "xapmcsWebControl.ini")
        Try
            Dim sPage As String = oProgram.Page("\stat")
            ' The Home link is expected to point at this computer's name on port 80.
            Assert.Contains("value='Home' onClick=""location.href='http://" & gThisComputer & ":80/'""", sPage)
            Assert.Contains("Web Control Status", sPage)
        Finally
            hs.SaveINISetting("WEBCONTROL", "HSHeader", "0", "xapmcsWebControl.ini")
        End Try
        ' With the option off, no Home button appears.
        Assert.DoesNotContain("value='Home'", oProgram.Page("\stat"))
    End Sub

    <Fact>
    Public Sub CommunicationsPage_ShowsCommandsSentAndPagesReceived()
        ' Asking for analog limits sends the op_parms edit request for index 0003.
        CommPort.RequestAnalogLimits(HtmlHost)
        CommPort.SetOutputLogic(HtmlKey & "48", "A & B", "")
        Dim sPage As String = oProgram.Page("\comm")
        Assert.Contains("Sent Command: http://" & HtmlHost & "/op_parms.cgi?0003E=Edit<br>", sPage)
        Assert.Contains("Received from " & HtmlHost & ", Length=", sPage)
        ' The sent form is shown URL-encoded, the & in A & B as %26, with its field separators
        ' HTML-escaped as &amp;.
        Assert.Contains("0008W=A+%26+B&amp;0009W=&amp;Submit2=Submit", sPage)
    End Sub

    <Fact>
    Public Sub MessagesPage_ShowsTheLog()
        hs.Writelog("xapmcsWebControl", "A <b>marked</b> line")
        Dim sPage As String = oProgram.Page("\mess")
        ' The log line shows with its time and an empty field between bars, and the message's HTML
        ' passes through unescaped.
        Assert.Matches("\d\d-\d\d \d\d:\d\d:\d\d \| \| A <b>marked</b> line<br>", sPage)
        ' The page leaves no handle open on the log.
        Using New FileStream(Path.Combine(oProgram.RunFolder, "Data", "xapmcsWebControl.txt"), FileMode.Open, FileAccess.Read, FileShare.None)
        End Using
    End Sub

End Class
