Imports Microsoft.VisualBasic.Compatibility

''' <summary>
''' Serves the status and setup page. A post is first applied by ClientRequest against the table
''' built on the previous render. FormatScreen then rebuilds that table from SensorDictionary and
''' writes the whole HTML page into fsg. The table, its view, the sort key and direction, and the
''' day boundaries are module fields, so they carry from one request to the next and from the apply
''' step to the render step.
''' </summary>
Module StatusASP
    Public gLatitude As Double
    Public gLongitude As Double
    ''' <summary>
    ''' Page buffer for the current request. Status_ASP creates it before FormatScreen runs and sets
    ''' it to Nothing once the text is taken. Code that adds to it, such as FormatScreen and the LED
    ''' cell in AddSerialComm, therefore only works while a render is in progress.
    ''' </summary>
    Public fsg As FastString
    ''' <summary>
    ''' Sort column name, either read upper-cased from the ini or picked by a header button in
    ''' ClientRequest. FormatScreen sorts by it and then by Channel in the same direction; for NAME
    ''' and DESC the expression is 'NAME DESC,Channel DESC'. DataView column lookup ignores case, so
    ''' 'VALUE' sorts the Value column. A name that is not a column of oRS makes the Sort assignment
    ''' fail, and the rows are then drawn unsorted.
    ''' </summary>
    Dim sSort As String
    ''' <summary>
    ''' Raw value of the header button last chosen. ClientRequest compares a new click against it so
    ''' that clicking the same header twice flips sDirection. Example: clicking Name while pSort is
    ''' something else sets pSort to 'Name' and the direction to ascending. A second click on Name
    ''' finds sSort equal to pSort and switches to 'DESC'.
    ''' </summary>
    Dim pSort As String
    ''' <summary>
    ''' Either empty (ascending) or 'DESC'. Status_ASP replaces any other ini value with empty, and
    ''' the same value is also applied to the Channel tie-breaker in the sort expression.
    ''' </summary>
    Dim sDirection As String
    ''' <summary>
    ''' Midnight of the current day, recomputed at the start of each request; ShowDate labels change
    ''' times at or after it as Today.
    ''' </summary>
    Dim dToday As Date
    ''' <summary>
    ''' Midnight of the previous day. ShowDate prints the full date for anything earlier and the
    ''' Yesterday label for times between it and dToday.
    ''' </summary>
    Dim dYesterday As Date
    ''' <summary>
    ''' Container for the Items table; a new one is created on every render.
    ''' </summary>
    Private oDS As DataSet
    ''' <summary>
    ''' One row per drawn or hidden sensor channel, built by FormatScreen. It stays alive after the
    ''' render so that the next post's ClientRequest can find rows by the numeric Key written into
    ''' each form field name. It is Nothing until the page has been rendered once.
    ''' </summary>
    Private oRS As DataTable
    ''' <summary>
    ''' View over oRS shared by both halves of a request. FormatScreen creates a fresh sorted view,
    ''' while ClientRequest reuses oRS.DefaultView and overwrites its Sort or RowFilter for its own
    ''' lookups.
    ''' </summary>
    Private oDataView As DataView
    ''' <summary>
    ''' Loop variable shared by the render loop and the apply loops; it holds the row being
    ''' processed and carries no meaning between requests.
    ''' </summary>
    Private oSortedRow As DataRowView

    Const SEASONAL_SHUTDOWN_ON As String = "Seasonal or Emergency Shutdown"
    Const SEASONAL_SHUTDOWN_OFF As String = "Activate For Season"

    Const MANUAL_OFF As String = "Exit Manual Mode"
    Const MANUAL_ON As String = "Enter Manual Mode"

    ''' <summary>
    ''' Public entry point for the status page. It returns the HTML produced by Status_ASP. If that
    ''' call raises, the failure is written to the log and the default Nothing is returned instead
    ''' of an exception.
    ''' </summary>
    Public Function StatusPage(ByRef oRequest As xapHTTPTray.Request) As String
10:     On Error GoTo L1
20:     StatusPage = Status_ASP(oRequest)
L0:
210:    Err.Clear()
220:    Exit Function
L1:
230:    hsWritelog("xapmcsWebControl", "StatusPage: ")
240:    Resume L0
    End Function

    ''' <summary>
    ''' Runs one request. A post carrying a non-empty clientvalue is applied by ClientRequest before
    ''' anything is drawn; both forms on the page send 'yes' in a hidden field. Because the sort key
    ''' is saved by ClientRequest and only then reloaded here, a header click takes effect in the
    ''' same response. Unknown keys fall back to SERIAL: a stored '"Changed"' comes back as CHANGED
    ''' and is kept, while RESOLUTION becomes SERIAL. A False from ClientRequest skips rendering and
    ''' returns the empty string.
    ''' </summary>
    Private Function Status_ASP(ByRef oRequest As xapHTTPTray.Request) As String

10:     On Error GoTo L3
20:     Status_ASP = ""


30:     If oRequest.Form("clientvalue") <> "" Then
40:         If Not ClientRequest(oRequest) Then
50:             GoTo L2
60:         End If
70:     End If


80:     fsg = New FastString

        ' check sort devices by
90:     sDirection = UCase(Replace(GetIniSetting("WEBCONTROL", _
        "StatusSortDirection", "", "xapmcsWebControl.ini"), Chr(34), ""))

100:    If sDirection <> "" And sDirection <> "DESC" Then
110:        sDirection = ""
120:    End If

130:    sSort = UCase(Replace(GetIniSetting("WEBCONTROL", _
         "StatusSortKey", "Serial", "xapmcsWebControl.ini"), Chr(34), ""))

140:    If sSort <> "SERIAL" And sSort <> "VALUE" And sSort <> "ONAT" _
            And sSort <> "NAME" And sSort <> "CHANGED" And sSort <> "Value" _
            And sSort <> "CONTROL" And sSort <> "BIAS" And sSort <> "AVG" And sSort <> "OFFAT" _
            And sSort <> "TYPE" And sSort <> "ID" And sSort <> "ACCEPT" Then
150:        sSort = "SERIAL"
160:        pSort = sSort
170:    End If

180:    dToday = DateSerial(Year(Now), Month(Now), Microsoft.VisualBasic.Day(Now))
190:    dYesterday = DateAdd(DateInterval.Day, -1, dToday)

        ' start of page definition
200:    FormatScreen(oRequest)

210:    Status_ASP = fsg.Value
220:    fsg = Nothing
' Both the normal and the failure path end here, and Err is cleared so no handled error is left
' behind when control returns to StatusPage.
L2:
230:    Err.Clear()
240:    Exit Function
' A failure before FormatScreen's text is taken is logged, and the empty string assigned at the
' start is returned.
L3:
250:    hsWritelog("xapmcsWebControl", "Status_ASP: ")
260:    Resume L2
    End Function

    ''' <summary>
    ''' Builds the page in three passes. First it fills oRS with one row per usable sensor channel,
    ''' then writes the scripts, header, filter bar and column headings. Finally it walks a sorted
    ''' view of oRS, drawing each row that passes the filter and turning every other row into hidden
    ''' inputs. The settings tables from the Add helpers follow, then the hidden inputs, so a Save
    ''' posts every row whether it was visible or not. fsg, sSort, sDirection, dToday and dYesterday
    ''' must already be set, which Status_ASP does.
    ''' </summary>
    Private Sub FormatScreen(ByRef oRequest As xapHTTPTray.Request)

        ' Whether the current row passes the rejected-sensor and filter tests. It starts each row
        ' as False, so a filter value that matches none of the cases below hides the row.
        Dim bFound As Boolean
        Dim thisTitle As New FastString
        ' Collects hidden inputs for rows the filter leaves out; it is written into the form only
        ' after every visible row and settings table.
        Dim fsHidden As New FastString

10:     On Error GoTo L1

        'Set sortable tables
510:    oDS = New DataSet("Sorter")

        'Add table.
520:    oRS = oDS.Tables.Add("Items")

530:    With oRS.Columns
540:        .Add("Serial", Type.GetType("System.String"))
550:        .Add("Name", Type.GetType("System.String"))
560:        .Add("Changed", Type.GetType("System.DateTime"))
570:        .Add("Type", Type.GetType("System.Int32"))
580:        .Add("Delay", Type.GetType("System.String"))
590:        .Add("ID", Type.GetType("System.Int32"))
600:        .Add("ValueX", Type.GetType("System.String"))
601:        .Add("Avg", Type.GetType("System.String"))
681:        .Add("Bias", Type.GetType("System.String"))
603:        .Add("OnAt", Type.GetType("System.String"))
602:        .Add("OffAt", Type.GetType("System.String"))
610:        .Add("Value", Type.GetType("System.String"))
620:        .Add("ROM", Type.GetType("System.String"))
630:        .Add("Accept", Type.GetType("System.Boolean"))
633:        .Add("Reject", Type.GetType("System.Boolean"))
650:        .Add("Reverse", Type.GetType("System.Boolean"))
660:        .Add("EmailEnable", Type.GetType("System.Boolean"))
670:        .Add("Email", Type.GetType("System.String"))
680:        .Add("Key", Type.GetType("System.String"))
690:        .Add("Channel", Type.GetType("System.Int32"))
700:    End With

        ' Function type of the sorted row; it decides which editor cells the row gets.
        Dim iType As Short

        ' Function channel 0..3 of a sensor. In the build loop it is the loop counter; in the
        ' render loop it is read back from the Channel column.
        Dim i As Short
        ' Dictionary key while building; while rendering, the row's numeric Key string, which
        ' becomes the suffix of every form field for that row.
        Dim key As String
        ' Single module-type character taken from position 15 of a serial and compared with
        ' MODULE_SWITCH, MODULE_RELAY and MODULE_SETPOINT.
        Dim ch As String
        ' Text of the Value cell; for relays the ON/OFF buttons are appended to the reading.
        Dim sValue As String
        ' Either ' checked ' or empty. It is reused for every checkbox of a row, so it is set
        ' again right before each use.
        Dim sChecked As String
        ' Sensor whose four function channels are being turned into rows.
        Dim p As Sensor
        Dim oRowX As DataRow
720:    If SensorDictionary.Count > 0 Then
            ' Running number across every sensor and channel, advanced even for channels that get
            ' no row. Starting from -1, the first sensor's channels take 0..3 and the second
            ' sensor's take 4..7, so a sensor whose only usable channel is 0 still uses up four
            ' numbers. ClientRequest matches posted field names against this column in the kept
            ' table, so the numbers only need to be unique within one render.
            Dim Index As Short = -1
            Dim ThisPair As KeyValuePair(Of String, Sensor)
750:        For Each ThisPair In SensorDictionary
760:            key = ThisPair.Key
770:            p = SensorDictionary.Item(key)
780:            ch = Mid(key, 15, 1)
790:            For i = 0 To 3
800:                Index += 1
801:                If (p.FunctionType(i) >= 0 And p.FunctionType(i) <> jText) _
                        And Not ((ch = MODULE_SWITCH Or ch = MODULE_RELAY) And i > 1) Then
810:                    oRowX = oRS.NewRow
852:                    If i = 2 Then
                            ' The Bias column is overloaded: channel 2 shows the delta-sensor
                            ' calibration and every other channel shows the bias. ClientRequest
                            ' writes Bias(2) back to CHANNEL_DELTA_SENSOR and Bias(0) to
                            ' CHANNEL_BIAS, so this mapping and that one must change together.
                            oRowX.Item("Bias") = p.Calibration(CHANNEL_DELTA_SENSOR)
952:                    Else
954:                        oRowX.Item("Bias") = p.Calibration(CHANNEL_BIAS)
955:                    End If
853:                    If i = 0 Then
957:                        oRowX.Item("Avg") = p.Calibration(CHANNEL_FILTER)
858:                    ElseIf i = 1 Then
959:                        oRowX.Item("Avg") = p.Calibration(CHANNEL_RATE_FILTER)
                        Else
                            ' Only channel 0 (filter) and channel 1 (rate filter) carry a filter
                            ' value; ClientRequest writes them back from Avg(0) and Avg(1).
                            oRowX.Item("Avg") = ""
                        End If
854:                    If i = 0 Then
860:                        oRowX.Item("OnAt") = p.Calibration(CHANNEL_LL_ON)
861:                        oRowX.Item("OffAt") = p.Calibration(CHANNEL_UL_OFF)
                        ElseIf i = 3 Then
                            ' Channel 3 reuses the OnAt and OffAt columns for the switch lower and
                            ' upper limits, which ClientRequest saves from ONAT(3) and OFFAT(3).
                            oRowX.Item("OnAt") = p.Calibration(CHANNEL_SWITCH_LL)
                            oRowX.Item("OffAt") = p.Calibration(CHANNEL_SWITCH_UL)
                        Else
                            ' Channels 1 and 2 have no limits of their own.
                            oRowX.Item("OnAt") = ""
                            oRowX.Item("OffAt") = ""
                        End If
920:                    If i > 0 Or (p.FunctionType(i) <> jTemperature And _
                            p.FunctionType(i) <> jHumidity And _
                            p.FunctionType(i) <> jVoltage) Then
                            ' The row serial gets a '.channel' suffix, except channel 0 of
                            ' temperature, humidity or voltage types, which keep the bare key.
                            ' Example: key K on channel 1 gives 'K.1', while channel 0 of a
                            ' temperature sensor gives 'K'. Code that needs the device serial
                            ' takes the first 16 characters back.
                            oRowX.Item("Serial") = key & "." & i
                        Else
                            ' The bare key lets filters and serial lookups see channel 0 of these
                            ' types unchanged.
                            oRowX.Item("Serial") = key
                        End If
930:                    If i = 0 Then
                            ' ROM is only kept for channel 0, with the run of twelve zeros
                            ' removed. ClientRequest maps a posted '000000000000' to empty as
                            ' well, so both sides compare the same form and an unchanged code is
                            ' not taken as an edit.
                            oRowX.Item("ROM") = Replace(p.ROM, "000000000000", "")
                        Else
                            oRowX.Item("ROM") = ""
                        End If
870:                    oRowX.Item("ID") = p.Index(i)
910:                    oRowX.Item("Name") = p.Name
940:                    oRowX.Item("Type") = p.FunctionType(i)
                        ' ValueX keeps the raw reading, while Value below holds the display form:
                        ' icon markup or a rounded number. Example: with icons off and
                        ' Significant_Digits giving 1 for the type, a raw '21.46' is shown as
                        ' 21.5.
                        oRowX.Item("ValueX") = p.Value(i)
960:                    If p.FunctionType(i) > -1 Then
970:                        If IsNumeric(p.Value(i)) Then
980:                            If gShowIcons Then
990:                                oRowX.Item("Value") = p.Display(i)
1000:                           Else
1010:                               oRowX.Item("Value") = CStr(Math.Round( _
                                  CDbl(p.Value(i)), Significant_Digits(p.FunctionType(i))))
1020:                           End If
1030:                       Else
1040:                           oRowX.Item("Value") = p.Value(i)
1050:                       End If
1060:                   Else
1070:                       oRowX.Item("Value") = ""
1080:                   End If
1100:                   oRowX.Item("Changed") = p.LastChange(i)
1110:                   oRowX.Item("Key") = CStr(Index)
1120:                   oRowX.Item("Accept") = p.Accept(i)
1130:                   oRowX.Item("Reject") = p.Reject(i)
1150:                   oRowX.Item("Reverse") = p.ReversePolarity
1160:                   oRowX.Item("Channel") = i
1171:                   oRowX.Item("Delay") = p.Delay
1172:                   oRowX.Item("Email") = p.Email
1173:                   oRowX.Item("EmailEnable") = p.EmailEnable
1170:                   oRS.Rows.Add(oRowX)
1180:               End If
1190:           Next i
1200:       Next ThisPair
1210:       p = Nothing
1220:   End If
20:     Dim sFooterTitle As String = ""
30:     fsg.Add("<html><head>")
40:     fsg.Add("<SCRIPT LANGUAGE=""JavaScript"">")
50:     fsg.Add("function ClearSubmit(button) {")
60:     fsg.Add("  document.control.clientvalue.value = button.value;")
70:     fsg.Add("  document.control.clientinput.value = button.name;")
        ' ClearSubmit copies the clicked button's value into clientvalue and its name into
        ' clientinput before submitting. The relay ON/OFF buttons are named with the row Key, so
        ' ClientRequest receives that Key in clientinput and ON or OFF in clientvalue.
        ' SetpointSubmit instead sends clientinput 'setpoint', which ClientRequest handles like
        ' the Save button.
        fsg.Add("  document.control.submit();}")
41:     fsg.Add("function SetpointSubmit(setpoint) {")
61:     fsg.Add("  document.control.clientinput.value ='setpoint';")
71:     fsg.Add("  document.control.submit();}")
81:     fsg.Add("</script>")

100:    thisTitle.Add("Web Control Status&nbsp;&nbsp;<small><font size='1'></b>")
301:    thisTitle.Add(" V")
302:    thisTitle.Add(Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString)

170:    thisTitle.Add(" Copyright 2009-2013 Example Controls")
180:    thisTitle.Add("</font></small>")

            'header stuff
200:    If gHSHeader Then
210:        fsg.Add(BuildHSHeader(oRequest, thisTitle.Value))
211:    Else
            ' Title passed to hs.CustomHeader; it is left empty when the title is moved to the
            ' footer.
            Dim sHeader As String
            ' Set to 'NO_LOGO' when gExcludeBanner is on; it is passed as the banner argument of
            ' hs.CustomHeader.
            Dim sBannerLogo As String

213:        If gFooterTitle Then
214:            sHeader = ""
215:            sFooterTitle = thisTitle.Value
216:        Else
217:            sHeader = thisTitle.Value
218:            sFooterTitle = ""
219:        End If
221:        If gExcludeBanner Then
222:            sBannerLogo = "NO_LOGO"
            Else
223:            sBannerLogo = ""
224:        End If
220:        fsg.Add(hs.CustomHeader(oRequest, sHeader, "", gBackground, "x", gStyleSheet, "", "", "", sBannerLogo, "", ""))
230:    End If

240:    thisTitle = Nothing


250:    fsg.Add("" & vbCrLf)
260:    fsg.Add("<div><center><small>")
270:    fsg.Add("<form name='control' method='post'>")
280:    fsg.Add("<input type='hidden' name='clientinput' value=''>")
290:    fsg.Add("<input type='hidden' name='clientvalue' value='yes'>")
300:    fsg.Add("<input type='hidden' name='page' value='status'>")

310:    Dim sFilter As String = Replace(GetIniSetting("WEBCONTROL", "Filter", "", "xapmcsWebControl.ini"), Chr(34), "")
312:    If sFilter = "" Then
313:        sFilter = " "
314:    End If
        'Pull-down for selection of what the display screen is to show
        'The default display scree is "all" unless something else
        'had been previously chosen
315:    fsg.Add("<center>")

316:    fsg.Add("<input type='submit' name='Refresh' value='Refresh'>")
318:    fsg.Add("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")
320:    fsg.Add("<font color='gray'>Filter On&nbsp;</font>")
330:    fsg.Add(FilterPulldown(oRS, sFilter))

342:    fsg.Add("&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;")
344:    fsg.Add("<input type='submit' name='Save' value='Save Setup Changes'>")
346:    fsg.Add("</center><br>")

350:    fsg.Add("<br><table  width=780 border='5' frame='box'><tr>")

352:    fsg.Add(hs.FormatCell("<input type='submit' name='R' value='R'>", _
            "TABLEHEADER", "1", "Center"))
354:    fsg.Add(hs.FormatCell("<input type='submit' name='A' value='A'>", _
            "TABLEHEADER", "1", "Center"))
476:    fsg.Add(hs.FormatCell("<input type='submit' name='Status' value='Status'>", _
                "TABLEHEADER", "1", "Center"))
360:    fsg.Add(hs.FormatCell("<input type='submit' name='Changed' value='Changed'>", _
            "TABLEHEADER", "1", "Center"))
364:    fsg.Add(hs.FormatCell("<input type='submit' name='ID' value='ID'>", _
            "TABLEHEADER", "1", "Center"))

416:    fsg.Add(hs.FormatCell("<input type='submit' name='Serial' value='Serial'>", _
            "TABLEHEADER", "1", "Center"))
418:    fsg.Add(hs.FormatCell("<input type='submit' name='Type' value='Type'>", _
            "TABLEHEADER", "1", "Center"))
420:    fsg.Add(hs.FormatCell("<input type='submit' name='Name' value='Name'>", _
            "TABLEHEADER", "1", "Center"))
422:    fsg.Add(hs.FormatCell("<input type='submit' name='Bias' value='Bias'>", _
            "TABLEHEADER", "1", "Center"))
423:    fsg.Add(hs.FormatCell("<input type='submit' name='Avg' value='Filter'>", _
            "TABLEHEADER", "1", "Center"))
424:    fsg.Add(hs.FormatCell("<input type='submit' name='OnAt' value='OnAt'>", _
            "TABLEHEADER", "1", "Center"))
425:    fsg.Add(hs.FormatCell("<input type='submit' name='OffAt' value='OffAt'>", _
            "TABLEHEADER", "1", "Center"))

428:    fsg.Add(hs.FormatCell("<input type='submit' name='ROM' value='ROM/Email'>", _
            "TABLEHEADER", "1", "Center"))

500:    fsg.Add("</tr><tr>")

        ' Serial of the row being rendered without its channel suffix; it is compared with a
        ' serial filter and used to find the row's thermostat.
        Dim sTemp As String
        ' Row style. It alternates between TABLEROWEVEN and TABLEROWODD only when a row is
        ' actually drawn, so hidden rows do not break the striping.
        Dim sClass As String
1230:   oDataView = New DataView(oRS)
2350:   On Error Resume Next
1250:   oDataView.Sort = Trim(sSort & " " & sDirection & ",Channel " & sDirection)
2370:   If Err.Number <> 0 Then
2390:       oDataView.Sort = ""
2410:   End If
2415:   On Error GoTo L1
1330:   sClass = "TABLEROWEVEN"

1340:   For Each oSortedRow In oDataView
1350:       bFound = False 'default is to exclude

            ' Key picks the form field names for this row; it is the value written in the build
            ' loop.
            key = oSortedRow.Item("Key").ToString
            i = CShort(oSortedRow.Item("Channel"))
            ' Cutting to 16 characters removes the '.n' channel suffix. What remains is the
            ' 14-character address, the module letter and the point digit that ClientRequest also
            ' works with.
            sTemp = Left(oSortedRow.Item("Serial").ToString, 16)
            ch = Mid(sTemp, 15, 1)
            ' Val gives 0 for an empty or non-numeric value instead of raising.
            iType = CShort(Val(oSortedRow.Item("type")))

            'filter out rejected
            If oSortedRow.Item("Reject") And Not gShowRejected Then
                ' Rejected rows are hidden whatever the filter says, unless gShowRejected is set.
                ' They still go into fsHidden, so their settings survive a Save.
                bFound = False
            'filter out things that are not selected
            ElseIf Trim(sFilter) = "" Then
                ' An empty Filter setting was turned into a single space above, so Trim finds an
                ' empty string for the show-all choice.
                bFound = True
            ElseIf Left(sFilter, 4) = "Type" Then
                ' Filter entries of the form 'Type X' come from FilterPulldown. Mid from position
                ' 6 drops 'Type ', and the result of TypeLookupName is compared with the numeric
                ' Type column.
                bFound = oSortedRow.Item("Type") = TypeLookupName(Mid(sFilter, 6))
            ElseIf sFilter = "Accepted" Then
                ' The Accepted filter shows only rows whose Accept flag is set.
                bFound = oSortedRow.Item("Accept")
            ElseIf SensorDictionary.ContainsKey(sFilter) Then
                ' A serial filter matches all channel rows of that sensor, since sTemp is the
                ' serial without the channel suffix. A stored filter that is neither blank, a Type
                ' entry, Accepted nor a current SensorDictionary key matches no case, and every
                ' row is hidden.
                bFound = sTemp = sFilter
            End If


            ' Hidden rows still post each editable value under the same field names the visible
            ' editors use. ClientRequest therefore finds a Key field for every row on the page and
            ' saves it from the form rather than from the table.
            If Not bFound Then
                fsHidden.Add("<input type='hidden' name='Serial" & key & "' value='" & sTemp & "'>")

                'hidden fields pass sensors back to browser any
                'selection list box that is not visible - this is necessary
                'to keep the changed values in non-visible sensors to be passed back to
                'browser and thus to the server
                fsHidden.Add("<input type='hidden' name='Name" & key & "' value='" & HtmlAttribute(oSortedRow.Item("Name").ToString) & "'>")
                fsHidden.Add("<input type='hidden' name='Avg" & key & "' value='" & HtmlAttribute(oSortedRow.Item("Avg").ToString) & "'>")
                ' Bias and Avg are posted per channel; ClientRequest gathers them per sensor and
                ' writes them into the sensor's calibration slots.
                fsHidden.Add("<input type='hidden' name='Bias" & key & "' value='" & HtmlAttribute(oSortedRow.Item("Bias").ToString) & "'>")
                fsHidden.Add("<input type='hidden' name='Delay" & key & "' value='" & HtmlAttribute(oSortedRow.Item("Delay").ToString) & "'>")
                fsHidden.Add("<input type='hidden' name='OnAt" & key & "' value='" & HtmlAttribute(oSortedRow.Item("OnAt").ToString) & "'>")
                fsHidden.Add("<input type='hidden' name='OffAt" & key & "' value='" & HtmlAttribute(oSortedRow.Item("OffAt").ToString) & "'>")
                fsHidden.Add("<input type='hidden' name='ROM" & key & "' value='" & HtmlAttribute(oSortedRow.Item("ROM").ToString) & "'>")

1051:           fsHidden.Add("<input type='hidden' name='Accept" & key & "' value='" & _
                (BooleanTo01(oSortedRow.Item("Accept"))) & "'>")
1071:           fsHidden.Add("<input type='hidden' name='Reject" & key & "' value='" & _
                (BooleanTo01(oSortedRow.Item("Reject"))) & "'>")

                ' Flags are posted as '1' or '0', matching the '1' a ticked visible checkbox
                ' sends; ClientRequest and StringTo01 test for '1'.
                fsHidden.Add("<input type='hidden' name='Reverse" & key & "' value='" & _
                (BooleanTo01(oSortedRow.Item("Reverse"))) & "'>")
                fsHidden.Add("<input type='hidden' name='EmailEnable" & key & "' value='" & _
                (BooleanTo01(oSortedRow.Item("EmailEnable"))) & "'>")
                fsHidden.Add("<input type='hidden' name='Email" & key & "' value='" & _
                                                HtmlAttribute(oSortedRow.Item("Email").ToString) & "'>")
                fsHidden.Add("<input type='hidden' name='Channel" & key & "' value='" & _
                                                (oSortedRow.Item("Channel").ToString) & "'>")
                ' The Key field marks the row as present in the post. Without it, ClientRequest
                ' keeps the row's table values and sends nothing to the modules for it.
                fsHidden.Add("<input type='hidden' name='Key" & key & "' value='" & _
                                                (oSortedRow.Item("Key").ToString) & "'>")

            Else
            'display this sensor
            'the sensor could have been rejected if rejected sensors display
            'is enabled

1360:           If CBool(oSortedRow.Item("Reject")) Then
1370:               sChecked = " checked "
1380:           Else
1390:               sChecked = ""
1400:           End If

1410:           fsg.Add(hs.FormatCell( _
                "<input type='checkbox' value='1' " & _
                sChecked & "name='Reject" & key & "'>", sClass, "1", "Center"))

1420:           If CBool(oSortedRow.Item("Accept")) Then
1430:               sChecked = " checked "
1440:           Else
1450:               sChecked = ""
1460:           End If

1470:           fsg.Add(hs.FormatCell( _
                "<input type='checkbox' value='1' " & _
                sChecked & "name='Accept" & key & "'>", sClass, "1", "Center"))

                'WRITE OUT CHANGED SENSOR VALUES TO THE BROWSER
                sValue = oSortedRow.Item("Value").ToString
                ' Relay rows get ON and OFF buttons under the reading. Both are named with the row
                ' Key and post through ClearSubmit, which ClientRequest turns into CommPort.Relay
                ' for that row.
                If iType = jRelay Then
                    sValue = sValue & "<br><input type='button' onClick='ClearSubmit(this)' name='" _
                         & key & "' value='ON'>&nbsp;<input type='button' onClick='ClearSubmit(this)' name='" _
                         & key & "' value='OFF'>"
                End If
1560:           fsg.Add(hs.FormatCell(sValue, sClass, "1", "Left"))

1850:           fsg.Add(hs.FormatCell(ShowDate(oSortedRow.Item("Changed")), sClass, "1", "Left"))
1570:           fsg.Add(hs.FormatCell(xAPModule.ToLongHex(CInt(Val(oSortedRow.Item("ID")))), sClass, "1", "Left"))

1650:           fsg.Add(hs.FormatCell( _
                                    oSortedRow.Item("Serial").ToString & _
                        "<input type='hidden' name='Key" & key & "' value='" & oSortedRow.Item("Key").ToString & _
                        "'><input type='hidden' name='Serial" & key & "' value='" & oSortedRow.Item("Serial").ToString & "'>", _
                        sClass, "1", "Left"))

1752:           fsg.Add(hs.FormatCell(DeviceTypeName(oSortedRow.Item("Type")), sClass, "1", "Left"))

                ' Only channel 0 gets an editable Name, because ClientRequest takes the sensor
                ' name from channel 0 alone; other channels show the shared name as text.
                If i = 0 Then
1661:               fsg.Add(hs.FormatCell( _
                    "<input type='text' name='Name" & key & "' value='" _
                    & HtmlAttribute(oSortedRow.Item("Name").ToString) & "' size='20'>", _
                    sClass, "1", "Center"))
                Else
1662:               fsg.Add(hs.FormatCell( _
                        HtmlAttribute(oSortedRow.Item("Name").ToString), _
                        sClass, "1", "Left"))
                End If

1780:           If CBool(oSortedRow.Item("Reverse")) Then
1790:               sChecked = " checked "
1800:           Else
1810:               sChecked = ""
1820:           End If
                ' The cells written from here on line up under the Bias, Filter, OnAt and OffAt
                ' headings, so any branch added here needs four cells to keep the table in line
                ' with the headings.
                If iType = jSwitch Then
                    ' On a switch module, the Bias column becomes the Reverse checkbox and the old
                    ' bias travels in a hidden field. ClientRequest records the checkbox state as
                    ' Bias(0) for switches.
                    If ch = MODULE_SWITCH Then
1830:                   fsg.Add(hs.FormatCell( _
                        "<input type='checkbox' value='1' " & _
                        sChecked & "name='Reverse" & key & "'>" & _
                        "<input type='hidden' name='Bias" & key & "' value='" & HtmlAttribute(oSortedRow.Item("Bias").ToString) & "'>", _
                        "tablecellsecurity", "1", "Center"))
1771:                   fsg.Add(hs.FormatCell( _
                        "<input type='text' name='Avg" & key & "' value='" _
                        & HtmlAttribute(oSortedRow.Item("Avg").ToString) & "' size='2'>", _
                        sClass, "1", "Center"))
1777:                   fsg.Add(hs.FormatCell("&nbsp;", sClass, "1", "Left"))
1772:                   fsg.Add(hs.FormatCell("&nbsp;", sClass, "1", "Left"))

                    ElseIf i = 3 Then
1843:                   fsg.Add(hs.FormatCell("&nbsp;", sClass, "1", "Center"))
1779:                   fsg.Add(hs.FormatCell("&nbsp;", sClass, "1", "Left"))
                        ' Channel-3 switch limits can be edited only when the serial is not on a
                        ' setpoint module; otherwise two empty cells stand in for them.
                        If ch = MODULE_SETPOINT Then
1377:                      fsg.Add(hs.FormatCell("&nbsp;", sClass, "1", "Left"))
1372:                      fsg.Add(hs.FormatCell("&nbsp;", sClass, "1", "Left"))
                        Else
1877:                       fsg.Add(hs.FormatCell( _
                            "<input type='text' name='OnAt" & key & "' value='" & _
                            HtmlAttribute(oSortedRow.Item("OnAt").ToString) & "' size='2'>", _
                            sClass, "1", "Center"))
1872:                       fsg.Add(hs.FormatCell( _
                            "<input type='text' name='OffAt" & key & "' value='" & _
                            HtmlAttribute(oSortedRow.Item("OffAt").ToString) & "' size='2'>", _
                            sClass, "1", "Center"))
                        End If
                    End If
                ElseIf iType = jIndex Then
                    ' Index rows have no editable settings; four empty cells keep the columns
                    ' aligned.
                    fsg.Add(hs.FormatCell("&nbsp;", sClass, "1", "Left"))
                    fsg.Add(hs.FormatCell("&nbsp;", sClass, "1", "Left"))
                    fsg.Add(hs.FormatCell("&nbsp;", sClass, "1", "Left"))
                    fsg.Add(hs.FormatCell("&nbsp;", sClass, "1", "Left"))
                ElseIf iType = jDelta Then
2843:               fsg.Add(hs.FormatCell("&nbsp;", sClass, "1", "Center"))
2779:               fsg.Add(hs.FormatCell("&nbsp;", sClass, "1", "Left"))
2377:               fsg.Add(hs.FormatCell("&nbsp;", sClass, "1", "Left"))
2372:               fsg.Add(hs.FormatCell("&nbsp;", sClass, "1", "Left"))
                ElseIf iType = jRelay Then
1778:               fsg.Add(hs.FormatCell( _
                    "Invert<br><input type='checkbox' value='1' " & _
                    sChecked & "name='Reverse" & key & "'>", _
                    "tablecellsecurity", "1", "Center"))
1791:               fsg.Add(hs.FormatCell( _
                    "Pulse Delay<br><input type='text' size='2' name='Delay" & key & "' value='" & _
                    HtmlAttribute(oSortedRow.Item("Delay").ToString) & "'>", "tablecellsecurity", "1", "Left"))
1797:               fsg.Add(hs.FormatCell( _
                    "On Logic<br><input type='text' size='3' name='OnAt" & key & "' value='" & _
                    HtmlAttribute(oSortedRow.Item("OnAt").ToString) & "'>", "tablecellsecurity", "1", "Center"))
1796:               fsg.Add(hs.FormatCell( _
                    "Off Logic<br><input type='text' size='3' name='OffAt" & key & "' value='" & _
                    HtmlAttribute(oSortedRow.Item("OffAt").ToString) & "'>", "tablecellsecurity", "1", "Center"))
                ElseIf iType = jSetpoint Or iType = jStage1 Or iType = jStage2 Then
1849:               fsg.Add(hs.FormatCell("&nbsp;", sClass, "1", "Center"))
1979:               fsg.Add(hs.FormatCell("&nbsp;", sClass, "1", "Left"))
1977:               fsg.Add(hs.FormatCell("&nbsp;", sClass, "1", "Left"))
1972:               fsg.Add(hs.FormatCell("&nbsp;", sClass, "1", "Left"))
                ElseIf i = 1 Then
1775:               fsg.Add(hs.FormatCell("&nbsp;", sClass, "1", "Center"))
                    ' Channel 1 of switch or relay modules has no filter setting. Other channel-1
                    ' rows get the rate-filter field, which ClientRequest saves through Avg(1).
                    If ch = MODULE_SWITCH Or Mid(sTemp, 15, 1) = MODULE_RELAY Then
1799:                   fsg.Add(hs.FormatCell("&nbsp;", sClass, "1", "Center"))
                    Else
1795:                   fsg.Add(hs.FormatCell( _
                        "<input type='text' name='Avg" & key & "' value='" & _
                        HtmlAttribute(oSortedRow.Item("Avg").ToString) & "' size='2'>", _
                        sClass, "1", "Center"))
                    End If
1897:               fsg.Add(hs.FormatCell("&nbsp;", sClass, "1", "Center"))
1896:               fsg.Add(hs.FormatCell("&nbsp;", sClass, "1", "Center"))
                ElseIf i = 0 Then
1975:               fsg.Add(hs.FormatCell( _
                    "<input type='text' name='Bias" & key & "' value='" & _
                    HtmlAttribute(oSortedRow.Item("Bias").ToString) & "' size='2'>", _
                    sClass, "1", "Center"))
1995:               fsg.Add(hs.FormatCell( _
                    "<input type='text' name='Avg" & key & "' value='" & _
                    HtmlAttribute(oSortedRow.Item("Avg").ToString) & "' size='2'>", _
                    sClass, "1", "Center"))
1997:               fsg.Add(hs.FormatCell( _
                    "<input type='text' size='2' name='OnAt" & key & "' value='" & _
                    HtmlAttribute(oSortedRow.Item("OnAt").ToString) & "'>", "tablecellsecurity", "1", "Center"))
1996:               fsg.Add(hs.FormatCell( _
                    "<input type='text' size='2' name='OffAt" & key & "' value='" & _
                    HtmlAttribute(oSortedRow.Item("OffAt").ToString) & "'>", "tablecellsecurity", "1", "Center"))
                Else
1971:               fsg.Add(hs.FormatCell( _
                    "<input type='text' name='Bias" & key & "' value='" & _
                    HtmlAttribute(oSortedRow.Item("Bias").ToString) & "' size='2'>", _
                    sClass, "1", "Center"))
1991:               fsg.Add(hs.FormatCell( _
                    "<input type='text' name='Avg" & key & "' value='" & _
                    HtmlAttribute(oSortedRow.Item("Avg").ToString) & "' size='2'>", _
                    sClass, "1", "Center"))
1992:               fsg.Add(hs.FormatCell( _
                    "<input type='text' size='2' name='OnAt" & key & "' value='" & _
                    HtmlAttribute(oSortedRow.Item("OnAt").ToString) & "'>", sClass, "1", "Center"))
1993:               fsg.Add(hs.FormatCell( _
                    "<input type='text' size='2' name='OffAt" & key & "' value='" & _
                    HtmlAttribute(oSortedRow.Item("OffAt").ToString) & "'>", sClass, "1", "Center"))
                End If

                ' The last column depends on the type: the ROM code for temperature rows, the
                ' setpoint pulldown for setpoint rows, the e-mail settings for relays and the
                ' delta source ID for delta rows.
                If iType = jTemperature Then
1660:               fsg.Add(hs.FormatCell( _
                    "<input type='text' name='ROM" & key & "' value='" & _
                    HtmlAttribute(oSortedRow.Item("ROM").ToString) & "' size='12'>", _
                    "tablecellsecurity", "1", "Center"))
                ElseIf iType = jSetpoint Then
                    ' The setpoint pulldown is named Bias plus the row Key, so a new setpoint
                    ' reaches ClientRequest as Bias(j) and is compared with the Bias column there.
                    ' The lookup uses the serial without its suffix, the same form as the keys
                    ' AddThermostat builds from an address, MODULE_SETPOINT and a digit.
                    If ThermostatDictionary.ContainsKey(sTemp) Then
1663:                   fsg.Add(hs.FormatCell( _
                        "Setpt:&nbsp;" & ThermostatDictionary.Item(sTemp).SetpointPulldown( _
                        "Bias" & key), sClass, "1", "Center"))
                    Else
1673:                   fsg.Add(hs.FormatCell( _
                        "&nbsp;", sClass, "1", "Center"))
                    End If
                ElseIf iType = jRelay Then
1781:               If CBool(oSortedRow.Item("EmailEnable")) Then
1091:                   sChecked = " checked"
1801:               Else
1811:                   sChecked = ""
1821:               End If
                    ' EmailEnable posts '1' only when ticked. ClientRequest passes it through
                    ' StringTo01 and compares it with the stored flag to decide whether to resend
                    ' the output settings.
                    fsg.Add(hs.FormatCell( _
                    "<input type='checkbox' name='EmailEnable" & key & "' value='1'" & sChecked & _
                    "><textarea name='Email" & key & "' cols='8' rows='3'>" & _
                    HtmlAttribute(oSortedRow.Item("Email").ToString) & "</textarea>", _
                        "tablecellsecurity", "1", "Center"))
                ElseIf iType = jDelta Then
2971:               fsg.Add(hs.FormatCell( _
                    "ID xxxx&nbsp;<input type='text' name='Bias" & key & "' value='" & _
                    HtmlAttribute(oSortedRow.Item("Bias").ToString) & "' size='2'>", _
                    sClass, "1", "Center"))
                Else
1762:               fsg.Add(hs.FormatCell("&nbsp;", sClass, "1", "Center"))
                End If


1930:           fsg.Add("</tr><tr>")

1940:           If sClass = "TABLEROWEVEN" Then
1950:               sClass = "TABLEROWODD"
1960:           Else
1970:               sClass = "TABLEROWEVEN"
1980:           End If
            End If
2000:   Next oSortedRow

        'ONAT MAY NOT BE AT LEAST 1 DEGREE DIFFERENT FROM OFFAT WHEN THERMOSTAT VALUE IS CHANGED
        'ONAT AND OFFAT MUST BE DIFFERENT ONLY FOR EXPLICIT CHANGES FROM WEBCONTROL
        'ONAT AND OFFAT SET FROM HOMESEER WILL NOT HAVE DIFFERENT VALUES

2010:   fsg.Add(hs.FormatCell("Note: Filter for Discrete is number of polling cycles in new state before " _
        & "state change reported<br>Note: Filter for Continuous is between 0.0 and 1.0 where 0.0 no filtering " _
        & "and 1.0 is very heavy filtering<br>Note: Bias for Discrete is Reverse Polarity<br>Note: Bias for " _
        & "Continuous is added to raw sampled value before filtering applied<br>Note: OnAt value < OffAt value " _
        & "for Heating-type control<br>Note: OnAt value > OffAt value for Cooling-type control<br>" _
        & "Note: Delta sensor ID is from the ID column for the sensor from which a delta will be calculated" _
        & "<br>Note: Cells in orange reflect WebControl settings." _
        & "&nbsp;&nbsp;For Discrete: Bias=Invert;&nbsp;&nbsp;&nbsp;Filter=Delay;&nbsp;&nbsp;&nbsp;OnAt=Boolean " _
        & "Logic ON;&nbsp;&nbsp;&nbsp;OffAt=Boolean Logic OFF" _
        & "<br>Note: Cells in orange reflect WebControl settings." _
        & "&nbsp;&nbsp;For Continuous: OnAt = Sensor Lower Limit;&nbsp;" _
        & "OffAt = Sensor Upper Limit", _
                    sClass, "14", "Left"))

2020:   fsg.Add("</table><img src=\images\sensors\blank3.gif><table>")

2022:   AddSerialComm(fsg)

        'build thermostat page contents
2025:   AddThermostat(fsg)

2030:   AddUnitsofMeasure(fsg)
2040:   AddSignificantDigits(fsg)
2050:   AddUserLabels(fsg)
2070:   AddFormatting(fsg)
2080:   AddRejected(fsg)
2090:   AddHumidity(fsg)
2100:   AddDelta(fsg)
2120:   AddxAP(fsg)
2130:   AddQuery(fsg)
        'add hidden form elements to the form
2140:   fsg.Add(fsHidden.Value)

2141:   fsg.Add("<IFRAME frameborder=0 scrolling='no' name='hiddenframe' cols='0' rows='0' width='0' height='0' size='0'>")
2150:   fsg.Add("<form name='hcontrol' method='post'>")
2160:   fsg.Add("<input type='hidden' name='clientinput' value=''>")
2170:   fsg.Add("<input type='hidden' name='clientvalue' value='yes'>")
2180:   fsg.Add("<input type='hidden' name='page' value='status'>")
2190:   fsg.Add("</form>")
2200:   fsg.Add("</IFRAME>")

2210:   fsg.Add("</tr></table></form></small></center></div>")

2215:   fsg.Add(hs.CustomFooter(sFooterTitle))

2220:   fsHidden = Nothing
L0:
2230:   Exit Sub
' An error stops the page at the point reached. Status_ASP still returns whatever fsg holds by
' then, so the browser gets a partial page.
L1:
2240:   hsWritelog("xapmcsWebControl", "Status FormatScreen ")
2250:   Resume L0

    End Sub

    Public Function BuildHSHeader(ByRef oRequest As xapHTTPTray.Request, ByRef sValue As String) As String
10:     On Error Resume Next
        ' Web server port from the platform settings; it is used only to build the absolute links.
        Dim sPort As String

20:     If gHS Is Nothing Then
30:         gHS = CreateObject("Homeseer.Application")
40:         If Err.Number <> 0 Then
50:             hsWritelog("xapmcsWebControl", "BuildHSHeader not able to attach to Homeseer ")
60:             gHS = Nothing
70:             Return hs.CustomHeader(oRequest, sValue, "", gBackground, "x", gStyleSheet, "", "", "", "", "", "")
80:         End If
90:     End If
110:    Err.Clear()
120:    sPort = gHS.GetIniSetting("Settings", "svrport", "80")
130:    If Err.Number <> 0 Then
140:        hsWritelog("xapmcsWebControl", "BuildHSHeader not able to use Homeseer WebServerPort , HS=" & _
                TypeName(gHS))
150:        Err.Clear()
160:    End If

170:    BuildHSHeader = Replace(gHS.GetPageHeader(sValue, "", "", False, False, False, False, False), _
            "onClick=""location.href='/", _
            "onClick=""location.href='http://" & gThisComputer & ":" & sPort & "/")

180:    If Err.Number <> 0 Then
190:        hsWritelog("xapmcsWebControl", "BuildHSHeader not able to use Homeseer GetPageHeader ")
200:        BuildHSHeader = hs.CustomHeader(oRequest, sValue, "", gBackground, "x", gStyleSheet, "", "", "", "", "", "")
210:    End If
220:    Err.Clear()

    End Function

    ''' <summary>
    ''' Returns the allowed device-type numbers for a family and channel as a list with a comma at
    ''' each end, or an empty string. The outer commas let ControlPulldown search for ',n,', so type
    ''' 1 does not match inside ',11,'. The first character of sFamily picks the family; on channel
    ''' 0, family '0' gives ',0,', '1' gives ',6,', '3' gives ',11,', '4' gives ',12,' and '6' gives
    ''' ',13,'. An error is logged, and the list set so far is returned.
    ''' </summary>
    Private Function ValidTypes(ByRef sFamily As String, ByRef iChannel As Short) _
        As String
10:     On Error GoTo L1

        Dim sType1 As String
        Dim sType2 As String
        Dim sFamType As String
        ' Only the first character of the family string is used; an empty string matches no family
        ' case.
        sFamType = Left(sFamily, 1)
20:     ValidTypes = ""

        Select Case iChannel
            Case 0
30:             Select Case sFamType

                    Case "0"
40:                     If iChannel = 0 Then
50:                         ValidTypes = ",0,"
                        ElseIf iChannel = 1 Then
60:                         ValidTypes = ",11,"
70:                     End If

                    Case "1"
41:                     If iChannel = 0 Then
51:                         ValidTypes = ",6,"
                        ElseIf iChannel = 1 Then
61:                         ValidTypes = ",11,"
110:                    End If

                    Case "2"
120:                    If iChannel < 4 And iChannel > 0 Then
130:                        ValidTypes = ",20,"
                        ElseIf iChannel < 8 And iChannel > 4 Then
140:                        ValidTypes = ",11,"
111:                    End If

                    Case "6"
121:                    If iChannel < 8 Then
131:                        ValidTypes = ",13,"
141:                    End If

                    Case "3"
160:                    If iChannel < 8 Then
170:                        ValidTypes = ",11,"
180:                    End If

                    Case "4"
161:                    If iChannel < 8 Then
200:                        ValidTypes = ",12,"
210:                    End If

                    Case "D"
260:                    If gUser0Label <> "" Then
270:                        sType1 = "15"
                        Else
280:                        sType1 = ""
                        End If
290:                    If gUser2Label <> "" Then
300:                        If sType1 = "" Then
310:                            sType1 = "17"
320:                        Else
330:                            sType1 = sType1 & ",17"
340:                        End If
350:                    End If
360:                    If gUser1Label <> "" Then
370:                        sType2 = "16"
                        Else
380:                        sType2 = ""
                        End If
390:                    If gUser3Label <> "" Then
400:                        If sType2 = "" Then
410:                            sType2 = "18"
420:                        Else
430:                            sType2 = sType2 & ",18"
440:                        End If
450:                    End If

                    Case Else
                End Select
            Case 1
                Select Case sFamType
                    Case "0"
                        ValidTypes = ",36,"
                    Case "1"
                        ValidTypes = ",7,"
                    Case "2"
                        ValidTypes = ",37,"
                End Select

                ValidTypes = ",11,"
        End Select
L0:
1070:   Return ValidTypes
L1:
1080:   hsWritelog("xapmcsWebControl", "ValidTypes")
1090:   Resume L0

    End Function

    ''' <summary>
    ''' Draws one row for each of the eight host slots HostIP0..HostIP7: a status LED, the module
    ''' kind, the editable IP, the ROM codes stored for that IP, the editable poll period and the
    ''' time of the host's last change. ClientRequest saves the HostIP and PollMS fields, and
    ''' InitPolling reads them back. ROM codes are stored as a semicolon list under the IP in
    ''' ROM_CODES, and codes of twelve zeros are skipped. Example: 'A;000000000000;B' shows A and B
    ''' on two lines, while an empty entry splits into one empty code and shows an empty cell.
    ''' </summary>
    Private Sub AddSerialComm(ByRef fs As FastString)

        'build comm port table and allow note of serial comm port to be used

10:     On Error GoTo L1

        ' Slot number 0..7; it is the suffix of the HostIP and PollMS ini keys and form fields.
        Dim polledRow As Short
30:     With fs
40:         .Add("<br><Table width='600' border='5' frame='box'><tr>")
44:         .Add(hs.FormatCell("WebControl IP Addresses and Polling Rates", "TABLEHEADER", "6", "Center"))
45:         .Add("</tr><tr>")
46:         .Add(hs.FormatCell("P", "TABLEHEADER", "1", "Center"))
47:         .Add(hs.FormatCell("Type", "TABLEHEADER", "1", "Center"))
48:         .Add(hs.FormatCell("IP Addresses", "TABLEHEADER", "1", "Center"))
49:         .Add(hs.FormatCell("Temperature ROM", "TABLEHEADER", "1", "Center"))
41:         .Add(hs.FormatCell("Poll MS", "TABLEHEADER", "1", "Center"))
50:         .Add(hs.FormatCell("Last Update Time", "TABLEHEADER", "1", "Center"))
55:         .Add("</tr>")


511:        Dim sClass As String = "TABLEROWODD"
500:        For polledRow = 0 To 7
501:            Dim sType As String = "&nbsp;"
510:            .Add("<tr>")
512:            Dim sHost As String = GetIniSetting("WEBCONTROL", "HostIP" & CStr(polledRow), "", "xapmcsWebControl.ini")
                ' Green when the host found in HostDictionary reports Present, red when it does
                ' not, and yellow when the configured IP has no HostDictionary entry. Slots
                ' without an IP get an empty cell and no LED.
                Dim ledColor As String
513:            Dim sTime As String = "&nbsp;"

520:            If sHost <> "" Then
522:                If HostDictionary.ContainsKey(sHost) Then

523:                    Dim oHost As Sensor = HostDictionary.Item(sHost)

525:                    sTime = FormatDateTime(oHost.LastChange(0), DateFormat.GeneralDate)
1465:                   If oHost.isPLC = True Then
1466:                       sType = "PLC"
1467:                   Else
1468:                       sType = "BRE"
1469:                   End If
1480:                   If oHost.Present Then
1490:                       ledColor = "green"
1500:                   Else
1510:                       ledColor = "red"
1540:                   End If
1541:               Else
1542:                   ledColor = "yellow"
1543:               End If
1550:               fsg.Add(hs.FormatCell("<img src='\images\sensors\led-" & ledColor & ".gif'>", sClass, "1", "Left"))
1549:           Else
1551:               fsg.Add(hs.FormatCell("&nbsp;", sClass, "1", "Left"))
1552:           End If
733:            .Add(hs.FormatCell(sType, sClass, "1", "Center"))
70:             .Add(hs.FormatCell("<input type='text' size='15' name='" & _
                    "HostIP" & CStr(polledRow) & _
                    "' value='" & _
                    HtmlAttribute(sHost) & "'>", _
                    sClass, "1", "Center"))

2303:           Dim sCodes() As String _
                    = Split(hs.GetIniSetting("ROM_CODES", _
                    sHost, _
                    "", "xapmcsWebControl.ini"), ";")
2304:           Dim s As String = ""

2305:           For i As Short = 0 To UBound(sCodes)
2306:               If sCodes(i) <> "000000000000" Then
2307:                   If s <> "" Then
2308:                       s = s & "<br>"
2309:                   End If
2310:                   s = s & HtmlAttribute(sCodes(i))
2311:               End If
2312:           Next
2320:           If s = "" Then
2330:               s = "&nbsp;"
2340:           End If
1799:           .Add(hs.FormatCell(s, sClass, "1", "Center"))

73:             .Add(hs.FormatCell("<input type='text' size='8' name='" & _
                 "PollMS" & CStr(polledRow) & _
                    "' value='" & _
                    HtmlAttribute(GetIniSetting("WEBCONTROL", "PollMS" & CStr(polledRow), "", "xapmcsWebControl.ini")) _
                             & "'>", _
                    sClass, "1", "Center"))
78:             .Add(hs.FormatCell(sTime, sClass, "1", "Center"))

100:            .Add("</tr>")

110:            If sClass = "TABLEROWODD" Then
130:                sClass = "TABLEROWEVEN"
140:            Else
150:                sClass = "TABLEROWODD"
160:            End If
170:        Next polledRow
180:        .Add("</table>")
190:    End With
L0:
200:    Exit Sub
L1:
210:    hsWritelog("xapmcsWebControl", "AddSerialComm")
220:    Resume L0
    End Sub

    ''' <summary>
    ''' Draws the show-significant-digits checkbox, the F/C temperature radio pair and the decimal
    ''' character field, all from WEBCONTROL ini keys. One radio button is always checked: C when
    ''' metrictemp reads true through ToBoolean, F otherwise, including when the key is missing.
    ''' </summary>
    Private Sub AddUnitsofMeasure(ByRef fs As FastString)
        'build temperature units

        Dim Checked0 As String
10:     On Error GoTo L1
        Dim Checked1 As String
        Dim sRowModifier As String

20:     With fs
30:         .Add("<br><Table width='600' border='5' frame='box'><tr>")
40:         .Add(hs.FormatCell("Units of Measure", "TABLEHEADER", "3", "Center"))
50:         .Add("</tr>")

60:         If ToBoolean(GetIniSetting("WEBCONTROL", "showsignificantdigits", "", "xapmcsWebControl.ini")) Then
70:             Checked0 = " checked"
80:         Else
90:             Checked0 = ""
100:        End If
110:        sRowModifier = "TABLEROWODD"
120:        .Add(hs.FormatCell("<input type='checkbox' value='1' name='showsignificantdigits'" & _
            Checked0 & ">&nbsp;show significant digits", sRowModifier, "1", "Center"))

130:        If ToBoolean(GetIniSetting("WEBCONTROL", "metrictemp", "", "xapmcsWebControl.ini")) Then
140:            Checked0 = ""
150:            Checked1 = " checked"
160:        Else
170:            Checked0 = " checked"
180:            Checked1 = ""
190:        End If

200:        .Add(hs.FormatCell("Temperature&nbsp;<input type='radio' value='0' name='metrictemp'" & _
                Checked0 & ">&nbsp;F&nbsp;&nbsp;" & _
                "<input type='radio' value='1' name='metrictemp'" & _
                Checked1 & ">&nbsp;C", sRowModifier, "1", "Center"))

460:        .Add(hs.FormatCell("Decimal Character&nbsp;<input type='text'  size='1' name='decimalcharacter' value='" & _
                HtmlAttribute(GetIniSetting("WEBCONTROL", "decimalcharacter", ".", "xapmcsWebControl.ini")) & _
                "'>", sRowModifier, "1", "Center"))

470:        .Add("</tr>")
480:        .Add("</table>")
490:    End With
L0:
500:    Exit Sub
L1:
510:    hsWritelog("xapmcsWebControl", "AddUnitsofMeasure")
520:    Resume L0
    End Sub

    ''' <summary>
    ''' Lists four thermostat slots per host in HostDictionary, keyed by CommPort.KeyFromIP(host)
    ''' plus MODULE_SETPOINT plus 1..4. Slots already in ThermostatDictionary show their stored
    ''' values, and the rest show empty fields. ClientRequest reads back the input names
    ''' (ThermostatMin, SensorIn, Output1, Delay and so on, each followed by the key) and creates
    ''' missing thermostats on Save.
    ''' </summary>
    Private Sub AddThermostat(ByRef fs As FastString)

        'build thermostat setup table

        Dim i As Short
        ' Serial prefix for the host's thermostats; the slot digit is appended to make each key.
        Dim sThermostat As String
        Dim sRowModifier As String
        Dim sKey As String
        Dim sThermostatMax As String
        Dim sThermostatMin As String
        Dim sThermostatDelta As String
        Dim sThermostatSensorIn As String
        Dim sThermostatSensorOut As String
        Dim sThermostatSensorRate As String
        Dim sThermostatOutput1 As String
        Dim sThermostatOutput2 As String
        Dim sThermostatDelay As String

10:     On Error GoTo L1
50:     With fs
140:        sRowModifier = "TABLEROWODD"
61:         .Add("<br><Table width='600' border='5' frame='box'><tr>")
71:         .Add(hs.FormatCell("Thermostats Setup", "TABLEHEADER", "4", "Center"))
81:         .Add("</tr><tr>")
83:         .Add(hs.FormatCell("Iteration Rate for Emulated Stage 1 and Stage 2 Control Outputs&nbsp;<input type='text' size='3' " & _
            "name='simulateinterval' value='" & CStr(gSimulateInterval) & "'>&nbsp;Seconds", _
            sRowModifier, "4", "Center"))

82:         .Add("</tr><tr>")

113:        .Add(hs.FormatCell("Serial", "TABLEHEADER", "1", "Center"))
120:        .Add(hs.FormatCell("Setpoint", "TABLEHEADER", "1", "Center"))
121:        .Add(hs.FormatCell("Sensor Input", "TABLEHEADER", "1", "Center"))
122:        .Add(hs.FormatCell("Discrete Output", "TABLEHEADER", "1", "Center"))
130:        .Add("</tr>")

        'for each device address, list the thermostats
        'with their setpoint, sensor inputs and outputs
150:        For Each kvp As KeyValuePair(Of String, Sensor) In HostDictionary
155:            sThermostat = CommPort.KeyFromIP(kvp.Key) & MODULE_SETPOINT

160:            For i = 0 To 3
161:                sKey = sThermostat & CStr(i + 1)
162:                If ThermostatDictionary.ContainsKey(sKey) Then
163:                    Dim thisThermostat As Thermostat = ThermostatDictionary.Item(sKey)
164:                    sThermostatMax = CStr(thisThermostat.SetpointMax)
165:                    sThermostatMin = CStr(thisThermostat.SetpointMin)
166:                    sThermostatDelta = CStr(thisThermostat.SetpointDelta)
167:                    sThermostatSensorIn = thisThermostat.Input1
                        sThermostatSensorOut = thisThermostat.Input2
                        sThermostatSensorRate = CStr(thisThermostat.InputRate)
                        ' The thermostat's default indexed property supplies the two stage outputs
                        ' from indexes 0 and 1.
                        sThermostatOutput1 = thisThermostat(0)
                        sThermostatOutput2 = thisThermostat(1)
168:                    sThermostatDelay = CStr(thisThermostat.StageDelay)
169:                    thisThermostat = Nothing
170:                Else
171:                    sThermostatMax = ""
172:                    sThermostatMin = ""
173:                    sThermostatDelta = ""
174:                    sThermostatSensorIn = ""
                        ' Slots without a thermostat show empty inputs, so they can be filled in
                        ' and saved.
                        sThermostatSensorOut = ""
                        sThermostatSensorRate = ""
175:                    sThermostatOutput1 = ""
                        sThermostatOutput2 = ""
176:                    sThermostatDelay = ""
177:                End If
180:                .Add("<tr>")

182:                .Add(hs.FormatCell(sKey, sRowModifier, "1", "Center"))
183:                .Add(hs.FormatCell("Min&nbsp;<input type='text' name='ThermostatMin" & sKey & "' size='3' value='" & HtmlAttribute(sThermostatMin) & "'><br>" _
                        & "Max&nbsp;<input type='text' name='ThermostatMax" & sKey & "' size='3' value='" & HtmlAttribute(sThermostatMax) & "'><br>" _
                        & "Delta&nbsp;<input type='text' name='ThermostatDelta" & sKey & "' size='3' value='" & HtmlAttribute(sThermostatDelta) & "'>", _
                        sRowModifier, "1", "Right"))
184:                .Add(hs.FormatCell("Sensor1 T/H/A 1..8&nbsp;<input type='text' name='SensorIn" & sKey & "' size='2' value='" & HtmlAttribute(sThermostatSensorIn) & "'><br>" _
                        & "Sensor2 T/H/A 1..8&nbsp;<input type='text' name='SensorOut" & sKey & "' size='2' value='" & HtmlAttribute(sThermostatSensorOut) & "'><br>" _
                        & "Rate (/hr)&nbsp;<input type='text' name='SensorRate" & sKey & "' size='4' value='" & HtmlAttribute(sThermostatSensorRate) & "'>", _
                        sRowModifier, "1", "Right"))
185:                .Add(hs.FormatCell("Stage1 O1-O8&nbsp;<input type='text' name='Output1" & sKey & "' size='2' value='" & HtmlAttribute(sThermostatOutput1) & "'><br>" _
                        & "Stage2 O1-O8&nbsp;<input type='text' name='Output2" & sKey & "' size='2' value='" & HtmlAttribute(sThermostatOutput2) & "'><br>" _
                        & "Delay (sec)&nbsp;<input type='text' name='Delay" & sKey & "' size='6' value='" & HtmlAttribute(sThermostatDelay) & "'>", _
                        sRowModifier, "1", "Right"))
200:                .Add("</tr>")
210:            Next

211:        Next
250:        .Add("</table>")
260:    End With
L0:
270:    Exit Sub
L1:
280:    hsWritelog("xapmcsWebControl", "AddThermostat")
290:    Resume L0

    End Sub

    ''' <summary>
    ''' Shown only when gShowSignificantDigits is set. Lays out DeviceTypeName two per row, each
    ''' with a SigDigits field suffixed by its index. The value is read from SIGNIFICANT_DIGITS
    ''' under the type name with spaces removed, defaulting to Significant_Digits for that index.
    ''' With an odd count, the last row holds one pair and a two-column spacer: for UBound 4 the
    ''' loop visits 0, 2 and 4, and at 4 the spacer is used.
    ''' </summary>
    Private Sub AddSignificantDigits(ByRef fs As FastString)

        'build significant digits table

10:     On Error GoTo L2
20:     If Not gShowSignificantDigits Then
30:         Exit Sub
40:     End If
        Dim i As Short
        Dim sClass As String
60:     With fs
70:         .Add("<br><Table width='600' border='5' frame='box'><tr>")
80:         .Add(hs.FormatCell("Significant Digits", "TABLEHEADER", "4", "Center"))
90:         .Add("</tr><tr>")
100:        .Add(hs.FormatCell("Device Type", "TABLEHEADER", "1", "Center"))
110:        .Add(hs.FormatCell("Significant Digits", "TABLEHEADER", "1", "Center"))
120:        .Add(hs.FormatCell("Device Type", "TABLEHEADER", "1", "Center"))
130:        .Add(hs.FormatCell("Significant Digits", "TABLEHEADER", "1", "Center"))


140:        .Add("</tr>")
145:        sClass = "TABLEROWODD"

150:        For i = 0 To UBound(DeviceTypeName) Step 2
160:            .Add("</tr><tr>")
170:            .Add(hs.FormatCell(DeviceTypeName(i), sClass, "1", "Right"))
180:            .Add(hs.FormatCell("<input type='text' name='SigDigits" & CStr(i) & "' size='3' value='" & _
                        HtmlAttribute(GetIniSetting("SIGNIFICANT_DIGITS", Replace(DeviceTypeName(i), " ", ""), _
                                     CStr(Significant_Digits(i)), "xapmcsWebControl.ini")) & "'>", sClass, "1", "Left"))
190:            If i = UBound(DeviceTypeName) Then
200:                .Add(hs.FormatCell("&nbsp;", sClass, "2", "Center"))
210:            Else
220:                .Add(hs.FormatCell(DeviceTypeName(i + 1), sClass, "1", "Right"))
230:                .Add(hs.FormatCell("<input type='text' name='SigDigits" & CStr(i + 1) & "' size='3' value='" & _
                        HtmlAttribute(GetIniSetting("SIGNIFICANT_DIGITS", Replace(DeviceTypeName(i + 1), " ", ""), _
                                CStr(Significant_Digits(i + 1)), "xapmcsWebControl.ini")) & "'>", sClass, "1", "Left"))
240:            End If
250:            .Add("</tr>")
260:        Next
270:        .Add("</table>")
280:    End With
L1:
290:    Exit Sub
L2:
300:    hsWritelog("xapmcsWebControl", "AddSignificantDigits")
310:    Resume L1

    End Sub

    ''' <summary>
    ''' Draws the Formatting table (icons, style sheet, platform header, header links, background,
    ''' banner and footer title) and a Miscellaneous table (module disconnect, debug log, serial
    ''' filter). Each checkbox is pre-checked when its WEBCONTROL key reads true through ToBoolean.
    ''' The default passed with each read decides how a missing key shows: ShowIcons defaults to on,
    ''' and the other checkboxes to off.
    ''' </summary>
    Private Sub AddFormatting(ByRef fs As FastString)

        'build formatting and miscellaneous tables
        Dim sRowModifier As String
        Dim Checked As String

10:     On Error GoTo L1

20:     With fs
30:         .Add("<br><Table width='600' border='5' frame='box'><tr>")
40:         .Add(hs.FormatCell("Formatting", "TABLEHEADER", "3", "Center"))
50:         .Add("</tr>")

60:         sRowModifier = "TABLEROWODD"

70:         If ToBoolean(GetIniSetting("WEBCONTROL", "ShowIcons", "1", "xapmcsWebControl.ini")) Then
80:             Checked = " checked"
90:         Else
100:            Checked = ""
110:        End If

120:        .Add(hs.FormatCell("Show Icons&nbsp;" & _
            "<input type='checkbox'" & Checked & _
            " name='ShowIcons' value='1'>", sRowModifier, "1", "Center"))

130:        .Add(hs.FormatCell("Style Sheet File&nbsp;<input type='text'  size='40' name='StyleSheet' value='" & _
            HtmlAttribute(GetIniSetting("WEBCONTROL", "StyleSheet", "xapmcsWebControl\StyleNoBody.css", "xapmcsWebControl.ini")) & _
            "'>", sRowModifier, "2", "Center"))

150:        .Add("</tr><tr>")

220:        If ToBoolean(GetIniSetting("WEBCONTROL", "HSHeader", "0", "xapmcsWebControl.ini")) Then
230:            Checked = " checked"
240:        Else
250:            Checked = ""
260:        End If

270:        .Add(hs.FormatCell("Use Homeseer Header&nbsp;" & _
            "<input type='checkbox'" & Checked & _
            " name='HSHeader' value='1'>", sRowModifier, "1", "Center"))

132:        .Add(hs.FormatCell("Header Links File&nbsp;<input type='text'  size='40' " & _
            "name='HeaderLinks' " & _
            "value='" & _
            HtmlAttribute(GetIniSetting("WEBCONTROL", "HeaderLinks", "xapmcsWebControl\Links.htm", "xapmcsWebControl.ini")) & _
            "'>", sRowModifier, "2", "Center"))

152:        .Add("</tr><tr>")

140:        .Add(hs.FormatCell("Background&nbsp;<input type='text'  size='8' name='Background' value='" & _
            HtmlAttribute(GetIniSetting("WEBCONTROL", "Background", "Black", "xapmcsWebControl.ini")) & _
            "'>", sRowModifier, "1", "Center"))

71:         If ToBoolean(GetIniSetting("WEBCONTROL", "ExcludeBanner", "0", "xapmcsWebControl.ini")) Then
81:             Checked = " checked"
91:         Else
101:            Checked = ""
111:        End If

141:        .Add(hs.FormatCell("Exclude Banner&nbsp;" & _
                "<input type='checkbox'  value='1' name='ExcludeBanner' " & _
                Checked & _
                ">", _
            sRowModifier, "1", "Center"))

72:         If ToBoolean(GetIniSetting("WEBCONTROL", "FooterTitle", "0", "xapmcsWebControl.ini")) Then
82:             Checked = " checked"
92:         Else
102:            Checked = ""
112:        End If

143:        .Add(hs.FormatCell("Title on Footer&nbsp;" & _
            "<input type='checkbox'  value='1' name='FooterTitle' " & _
            Checked & _
            ">", _
            sRowModifier, "1", "Center"))

142:        .Add("</tr><table>")

301:        .Add("<br><Table width='600' border='5' frame='box'><tr>")
401:        .Add(hs.FormatCell("Miscellaneous", "TABLEHEADER", "3", "Center"))
501:        .Add("</tr>")

162:        If ToBoolean(hs.GetIniSetting("WEBCONTROL", "NoModules", "0", "xapmcsWebControl.ini")) Then
172:            Checked = " checked "
182:        Else
192:            Checked = ""
202:        End If
212:        .Add(hs.FormatCell("Disconnect from WebControl Modules&nbsp;" & _
                    "<input type='checkbox'" & Checked & " name='NoModules' value='1'>", sRowModifier, _
             "1", "Center"))

160:        If ToBoolean(hs.GetIniSetting("WEBCONTROL", "DebugLog", "0", "xapmcsWebControl.ini")) Then
170:            Checked = " checked"
180:        Else
190:            Checked = ""
200:        End If
210:        .Add(hs.FormatCell("Debug&nbsp;" & _
            "<input type='checkbox'" & Checked & " name='DebugLog' value='1'>", sRowModifier, _
            "1", "Center"))

224:        If ToBoolean(GetIniSetting("WEBCONTROL", "NoSerialFilter", "0", "xapmcsWebControl.ini")) Then
234:            Checked = " checked"
244:        Else
254:            Checked = ""
264:        End If
271:        .Add(hs.FormatCell("Exclude Serial # in Filter&nbsp;" & _
            "<input type='checkbox'" & Checked & " name='NoSerialFilter' value='1'>", sRowModifier, _
            "1", "Center"))

300:        .Add("</tr></table>")

310:    End With

L0:
320:    Exit Sub
L1:
330:    hsWritelog("xapmcsWebControl", "AddFormatting")
340:    Resume L0

    End Sub


    ''' <summary>
    ''' Draws the Show Rejected checkbox, checked when the ShowRejected key reads true; its default
    ''' of '1' means a missing key shows as checked.
    ''' </summary>
    Private Sub AddRejected(ByRef fs As FastString)

        'build rejected sensor management 
        Dim sRowModifier As String
        Dim Checked As String

10:     On Error GoTo L1

20:     With fs
30:         .Add("<br><Table width='600' border='5' frame='box'><tr>")
40:         .Add(hs.FormatCell("Rejected Sensor Management", "TABLEHEADER", "2", "Center"))
50:         .Add("</tr>")

60:         sRowModifier = "TABLEROWODD"

70:         If ToBoolean(GetIniSetting("WEBCONTROL", "ShowRejected", "1", "xapmcsWebControl.ini")) Then
80:             Checked = " checked"
90:         Else
100:            Checked = ""
110:        End If

120:        .Add(hs.FormatCell("Show Rejected&nbsp;" & _
                                "<input type='checkbox'" & _
                                Checked & _
                                " name='ShowRejected' value='1'>", _
                                    sRowModifier, "1", "Center"))

130:        If ToBoolean(GetIniSetting("WEBCONTROL", "RetainRejected", "0", "xapmcsWebControl.ini")) Then
140:            Checked = " checked"
150:        Else
160:            Checked = ""
170:        End If
180:        .Add(hs.FormatCell("&nbsp;" & _
                                  "<input type='hidden' name='RetainRejected' value='0'>", _
           sRowModifier, "1", "Center"))

190:        .Add("</tr></table>")
200:    End With

L0:
210:    Exit Sub
L1:
220:    hsWritelog("xapmcsWebControl", "AddRejected")
230:    Resume L0

    End Sub


    ''' <summary>
    ''' Draws the minimum humidity field and the limit-to-100% checkbox; IsChecked gives the
    ''' checkbox its checked attribute from the stored value.
    ''' </summary>
    Private Sub AddHumidity(ByRef fs As FastString)

10:     On Error GoTo L1

20:     Dim sRowModifier As String = "TABLEROWODD"

30:     With fs
40:         .Add("<br><Table width='600' border='5' frame='box'><tr>")
50:         .Add(hs.FormatCell("Humidity", "TABLEHEADER", "2", "Center"))
60:         .Add("</tr>")

70:         sRowModifier = "TABLEROWODD"
80:         .Add(hs.FormatCell("Minimum Humidity&nbsp;<input type='text'  size='4' " & _
                "name='minimumhumidity' " & _
                "value='" & _
                HtmlAttribute(GetIniSetting("WEBCONTROL", "minimumhumidity", "", "xapmcsWebControl.ini")) & _
                "'>&nbsp;%", sRowModifier, "1", "Center"))

90:         .Add(hs.FormatCell("Limit Humidity to 100%&nbsp;" & _
            "<input type='checkbox' name='limithumidity' " & _
            "value='1'" & _
            IsChecked(GetIniSetting("WEBCONTROL", "limithumidity", "", _
                "xapmcsWebControl.ini")) & ">", _
            sRowModifier, "1", "Center"))

100:        .Add("</tr>")
110:        .Add("</table>")
120:    End With
L0:
130:    Exit Sub
L1:
140:    hsWritelog("xapmcsWebControl", "AddHumidity")
150:    Resume L0

    End Sub

    ''' <summary>
    ''' Draws nine thresholds in a three-by-three grid: analog, temperature and humidity values for
    ''' plain change, rate and delta. Each defaults to 1 when the ini has no value.
    ''' </summary>
    Private Sub AddDelta(ByRef fs As FastString)

10:     On Error GoTo L1

20:     Dim sRowModifier As String = "TABLEROWODD"

30:     With fs
40:         .Add("<br><Table width='600' border='5' frame='box'><tr>")
50:         .Add(hs.FormatCell("Delta Change to Report xAP Event", "TABLEHEADER", "3", "Center"))
60:         .Add("</tr>")

70:         sRowModifier = "TABLEROWODD"
80:         .Add(hs.FormatCell("Analog&nbsp;<input type='text'  size='3' " & _
                "name='analogdelta' " & _
                "value='" & _
                HtmlAttribute(GetIniSetting("WEBCONTROL", "analogdelta", "1", "xapmcsWebControl.ini")) & _
                "'>&nbsp;V", _
                sRowModifier, "1", "Center"))

71:         .Add(hs.FormatCell("Temperature&nbsp;<input type='text'  size='3' " & _
                "name='temperaturedelta' " & _
                "value='" & _
                HtmlAttribute(GetIniSetting("WEBCONTROL", "temperaturedelta", "1", "xapmcsWebControl.ini")) & _
                "'>&nbsp;Deg", _
                sRowModifier, "1", "Center"))

72:         .Add(hs.FormatCell("Humidity&nbsp;<input type='text'  size='3' " & _
                "name='humiditydelta' " & _
                "value='" & _
                HtmlAttribute(GetIniSetting("WEBCONTROL", "humiditydelta", "1", "xapmcsWebControl.ini")) & _
                "'>&nbsp;%", _
                sRowModifier, "1", "Center"))

92:         .Add("</tr><tr>")

76:         .Add(hs.FormatCell("Analog Rate&nbsp;<input type='text'  size='3' " & _
                "name='analogratedelta' " & _
                "value='" & _
                HtmlAttribute(GetIniSetting("WEBCONTROL", "analogratedelta", "1", "xapmcsWebControl.ini")) & _
                "'>&nbsp;V/sec", _
                sRowModifier, "1", "Center"))

75:         .Add(hs.FormatCell("Temperature Rate&nbsp;<input type='text'  size='3' " & _
                "name='temperatureratedelta' " & _
                "value='" & _
                HtmlAttribute(GetIniSetting("WEBCONTROL", "temperatureratedelta", "1", "xapmcsWebControl.ini")) & _
                "'>&nbsp;Deg/sec", _
                sRowModifier, "1", "Center"))

74:         .Add(hs.FormatCell("Humidity Rate&nbsp;<input type='text'  size='3' " & _
                "name='humidityratedelta' " & _
                "value='" & _
                HtmlAttribute(GetIniSetting("WEBCONTROL", "humidityratedelta", "1", "xapmcsWebControl.ini")) & _
                "'>&nbsp;%/sec", _
                sRowModifier, "1", "Center"))

94:         .Add("</tr><tr>")

43:         .Add(hs.FormatCell("Analog Delta&nbsp;<input type='text'  size='3' " & _
                "name='analogdeltadelta' " & _
                "value='" & _
                HtmlAttribute(GetIniSetting("WEBCONTROL", "analogdeltadelta", "1", "xapmcsWebControl.ini")) & _
                "'>&nbsp;V", _
                sRowModifier, "1", "Center"))

53:         .Add(hs.FormatCell("Temperature Delta&nbsp;<input type='text'  size='3' " & _
                "name='temperaturedeltadelta' " & _
                "value='" & _
                HtmlAttribute(GetIniSetting("WEBCONTROL", "temperaturedeltadelta", "1", "xapmcsWebControl.ini")) & _
                "'>&nbsp;Deg", _
                sRowModifier, "1", "Center"))

63:         .Add(hs.FormatCell("Humidity Delta&nbsp;<input type='text'  size='3' " & _
                "name='humiditydeltadelta' " & _
                "value='" & _
                HtmlAttribute(GetIniSetting("WEBCONTROL", "humiditydeltadelta", "1", "xapmcsWebControl.ini")) & _
                "'>&nbsp;%", _
                sRowModifier, "1", "Center"))

93:         .Add("</tr>")
100:        .Add("</table>")
110:    End With
L0:
120:    Exit Sub
L1:
130:    hsWritelog("xapmcsWebControl", "AddHumidity")
140:    Resume L0

    End Sub

    ''' <summary>
    ''' Draws label and units fields for four user-defined types, stored as user0 to user3 label and
    ''' units keys. Stray double quotes are removed from the stored text before encoding.
    ''' </summary>
    Private Sub AddUserLabels(ByRef fs As FastString)

        'build user-defined types table

10:     On Error GoTo L1

20:     With fs
30:         .Add("<br><Table width='600' border='5' frame='box'><tr>")
40:         .Add(hs.FormatCell("User-Defined Types", "TABLEHEADER", "2", "Center"))
50:         .Add("</tr>")
            Dim sClass As String
60:         sClass = "TABLEROWODD"
70:         .Add(hs.FormatCell("User 1 Type Label&nbsp;<input type='text'  size='20' " & _
                "name='user0label' " & _
                "value='" & _
                HtmlAttribute(Replace(GetIniSetting("WEBCONTROL", "user0label", _
                             "", "xapmcsWebControl.ini"), Chr(34), "")) & _
                "'>", sClass, "1", "Right"))

80:         .Add(hs.FormatCell("Units&nbsp;<input type='text'  size='5' " & _
                "name='user0units' " & _
                "value='" & _
                HtmlAttribute(Replace(GetIniSetting("WEBCONTROL", "user0units", _
                             "", "xapmcsWebControl.ini"), Chr(34), "")) & _
                "'>", sClass, "1", "Center"))

100:        .Add("</tr><tr>")

110:        .Add(hs.FormatCell("User 1 Rate Type Label&nbsp;<input type='text'  size='20' " & _
                "name='user1label' " & _
                "value='" & _
                HtmlAttribute(Replace(GetIniSetting("WEBCONTROL", "user1label", "", "xapmcsWebControl.ini"), Chr(34), "")) & _
                "'>", sClass, "1", "Right"))

120:        .Add(hs.FormatCell("Units&nbsp;<input type='text'  size='5' " & _
                "name='user1units' " & _
                "value='" & _
                HtmlAttribute(Replace(GetIniSetting("WEBCONTROL", "user1units", "", "xapmcsWebControl.ini"), Chr(34), "")) & _
                "'>", sClass, "1", "Center"))

140:        .Add("</tr><tr>")

150:        .Add(hs.FormatCell("User 2 Type Label&nbsp;<input type='text'  size='20' " & _
                "name='user2label' " & _
                "value='" & _
                HtmlAttribute(Replace(GetIniSetting("WEBCONTROL", "user2label", "", "xapmcsWebControl.ini"), Chr(34), "")) & _
                "'>", sClass, "1", "Right"))

160:        .Add(hs.FormatCell("Units&nbsp;<input type='text'  size='5' " & _
                "name='user2units' " & _
                "value='" & _
                HtmlAttribute(Replace(GetIniSetting("WEBCONTROL", "user2units", "", "xapmcsWebControl.ini"), Chr(34), "")) & _
                "'>", sClass, "1", "Center"))

180:        .Add("</tr><tr>")

190:        .Add(hs.FormatCell("User 2 Rate Type Label&nbsp;<input type='text'  size='20' " & _
                "name='user3label' " & _
                "value='" & _
                HtmlAttribute(Replace(GetIniSetting("WEBCONTROL", "user3label", "", "xapmcsWebControl.ini"), Chr(34), "")) & _
                "'>", sClass, "1", "Right"))

200:        .Add(hs.FormatCell("Units&nbsp;<input type='text'  size='5' " & _
                "name='user3units' " & _
                "value='" & _
                HtmlAttribute(Replace(GetIniSetting("WEBCONTROL", "user3units", "", "xapmcsWebControl.ini"), Chr(34), "")) & _
                "'>", sClass, "1", "Center"))


220:        .Add("</tr>")

230:        .Add("</table>")
240:    End With
L0:
250:    Exit Sub
L1:
260:    hsWritelog("xapmcsWebControl", "AddUserLabels")
270:    Resume L0

    End Sub

    ''' <summary>
    ''' Draws the UID, HTTP port, DisplayText key, SMTP port and BSC.Info interval settings, each
    ''' with its ini default.
    ''' </summary>
    Private Sub AddxAP(ByRef fs As FastString)

        'build xAP / HTTP / SMTP settings table

10:     On Error GoTo L1

20:     With fs
30:         .Add("<br><Table width='600' border='5' frame='box'><tr>")
40:         .Add(hs.FormatCell("xAP / HTTP / SMTP", "TABLEHEADER", "2", "Center"))
50:         .Add("</tr>")

            Dim sRowModifier As String
60:         sRowModifier = "TABLEROWODD"

110:        .Add(hs.FormatCell("UID&nbsp;<input type='text'  size='10' name='uid' value='" & _
                HtmlAttribute(GetIniSetting("WEBCONTROL", "uid", "FF.0025:00", "xapmcsWebControl.ini")) & "'>", _
                sRowModifier, "1", "Center"))

130:        .Add(hs.FormatCell("HTTP Port&nbsp;<input type='text'  size='3' name='httpport' value='" & _
                HtmlAttribute(GetIniSetting("WEBCONTROL", "HTTPPort", "8024", "xapmcsWebControl.ini")) & "'>", _
                sRowModifier, "1", "Center"))

100:        .Add("</tr><tr>")

70:         .Add(hs.FormatCell("Include DisplayText Key&nbsp;" & _
                "<input type='checkbox' name='displaykey' value='1'" _
            & IsChecked(GetIniSetting("WEBCONTROL", "displaykey", "", "xapmcsWebControl.ini")) & ">", _
            sRowModifier, "1", "Center"))

131:        .Add(hs.FormatCell("SMTP Port&nbsp;<input type='text'  size='3' name='smtpport' value='" & _
                HtmlAttribute(GetIniSetting("WEBCONTROL", "SMTPPort", "8025", "xapmcsWebControl.ini")) & "'>", _
                sRowModifier, "1", "Center"))

102:        .Add("</tr><tr>")

90:         .Add(hs.FormatCell("Send BSC.Info every&nbsp;<input type='text' name='sendbscinfo' value='" & _
                HtmlAttribute(GetIniSetting("WEBCONTROL", "sendbscinfo", "0", "xapmcsWebControl.ini")) & _
                "' size='2'>&nbsp;mins", sRowModifier, "1", "Center"))
120:        .Add(hs.FormatCell("&nbsp;", sRowModifier, "1", "Center"))

140:        .Add("</tr>")

150:        .Add("</table>")
160:    End With
L0:
170:    Exit Sub
L1:
180:    hsWritelog("xapmcsWebControl", "AddxAP")
190:    Resume L0

    End Sub

    ''' <summary>
    ''' Two submit buttons that ClientRequest recognises by their posted names, BSCQuery and
    ''' ModuleQuery.
    ''' </summary>
    Private Sub AddQuery(ByRef fs As FastString)

        'Build Module Query portion of web page

10:     On Error GoTo L1

20:     With fs
30:         .Add("<br><Table width='600' border='5' frame='box'><tr>")
40:         .Add(hs.FormatCell("Query Devices", "TABLEHEADER", "3", "Center"))
50:         .Add("</tr>")

            Dim sRowModifier As String
60:         sRowModifier = "TABLEROWODD"

70:         .Add(hs.FormatCell("<input type='Submit' name='BSCQuery' value='Report Status of All Devices via XapBSC Schema'>", _
                sRowModifier, "3", "Center"))
80:         .Add("</tr><tr>")
71:         .Add(hs.FormatCell("<input type='Submit' name='ModuleQuery' value='Query All WebControl Modules Parameters'>", _
                sRowModifier, "3", "Center"))
51:         .Add("</tr>")

90:         .Add("</table>")
100:    End With
L0:
110:    Exit Sub
L1:
120:    hsWritelog("xapmcsWebControl", "AddxAP")
130:    Resume L0

    End Sub

    ''' <summary>
    ''' Reads ini-style flags. Double quotes are removed, then only '1' or 'true' in any letter case
    ''' counts as True. Examples: '"1"' and 'TRUE' give True; an empty string or 'yes' gives False.
    ''' </summary>
    Public Function ToBoolean(ByRef s As String) As Boolean
        Dim temp As String
        temp = Replace(s, Chr(34), "")
        Return temp = "1" Or LCase(temp) = "true"
    End Function

    ''' <summary>
    ''' Produces the checked attribute with a space on each side, so it can sit anywhere inside an
    ''' input tag.
    ''' </summary>
    Public Function IsChecked(ByRef s As String) As String
        If ToBoolean(s) Then
            Return " checked "
        Else
            Return ""
        End If
    End Function

    ''' <summary>
    ''' Finds the exact name in DeviceTypeName and returns gSensorTypeSuffix at the same index, so
    ''' the two arrays must stay parallel. A name with no match gives an empty string.
    ''' </summary>
    Private Function TypeCodeFromName(ByRef sName As String) As String
        Dim i As Short
        TypeCodeFromName = ""
        For i = 0 To UBound(DeviceTypeName)
            If DeviceTypeName(i) = sName Then
                TypeCodeFromName = gSensorTypeSuffix(i)
                ' Stops at the first match, so a duplicated name returns the suffix of its first
                ' position.
                GoTo L1
            End If
        Next
L1:
    End Function

    ''' <summary>
    ''' Builds a select whose first option is Delete Sensor (index -1), followed by the type names
    ''' whose index appears in sValidTypes as ',n,'. The option whose index equals iType is marked
    ''' selected. Example: ',11,' yields Delete Sensor and DeviceTypeName(11), and an iType of -1
    ''' selects Delete Sensor.
    ''' </summary>
    Private Function ControlPulldown(ByRef sName As String, ByRef iType As Short, ByRef sValidTypes As String) _
        As String

10:     On Error GoTo L1

        Dim i As Short

        Dim sTest As String

20:     Dim fs As New FastString

30:     With fs
40:         .Add("<select class='formdropdown' name='" & sName & "' size='1'>")
50:         For i = -1 To UBound(DeviceTypeName)
60:             If i >= 0 Then
70:                 If InStr(sValidTypes, "," & i & ",") > 0 Then
80:                     sTest = DeviceTypeName(i)
120:                Else
130:                    sTest = ""
140:                End If
150:            Else
160:                sTest = "Delete Sensor"
170:            End If
180:            If sTest <> "" Then
190:                If i = iType Then
200:                    .Add("<option selected='")
210:                Else
220:                    .Add("<option value='")
230:                End If
240:                .Add(sTest)
250:                .Add("'>")
260:                .Add(sTest)
270:                .Add("</option>")
280:            End If
290:        Next

300:        .Add("</select>")
310:    End With
320:    ControlPulldown = fs.Value
330:    fs = Nothing

L0:
340:    Exit Function
L1:
350:    hsWritelog("xapmcsWebControl", "ControlPulldown")
360:    Resume L0

    End Function

    ''' <summary>
    ''' Maps True to 1 and False to 0.
    ''' </summary>
    Public Function BooleanToInteger(ByRef b As Boolean) As Short
        If b Then
            Return 1
        Else
            Return 0
        End If
    End Function


    ''' <summary>
    ''' Relies on dToday and dYesterday as set by Status_ASP for this request. Times before
    ''' yesterday's midnight print as a full date and time; later times get a Yesterday or Today
    ''' prefix. The clock is 24-hour when MetricTemp is set and uses AM/PM otherwise. Example: at
    ''' 10:00, a change at 23:15 the night before shows 'Yesterday 23:15:00' or 'Yesterday 11:15:00
    ''' PM'. Times later than now also print as Today.
    ''' </summary>
    Private Function ShowDate(ByRef dDate As Date) As String
        If dDate < dYesterday Then
            Return FormatDateTime(dDate, DateFormat.GeneralDate)
        ElseIf dDate < dToday Then
            If MetricTemp Then
                Return "Yesterday " & VB6.Format(dDate, "hh:mm:ss")
            Else
                Return "Yesterday " & VB6.Format(dDate, "h:mm:ss AMPM")
            End If
        Else
            If MetricTemp Then
                Return "Today " & VB6.Format(dDate, "hh:mm:ss")
            Else
                Return "Today " & VB6.Format(dDate, "h:mm:ss AMPM")
            End If
        End If
    End Function

    ''' <summary>
    ''' Rebuilds the poll timers from the PollMS and HostIP ini keys of slots 0..7. Slots with the
    ''' same PollMS text share one PollTimer, whose SensorCollection holds all their host IPs, and
    ''' slots without a PollMS value are skipped. Example: slots 0 and 2 at '500' and slot 1 at
    ''' '1000' give two timers, '500' polling two hosts and '1000' polling one.
    ''' </summary>
    Public Sub InitPolling()
        'rewrite PollDictionary TimeKey, SensorCollection

10:     On Error GoTo L1
        ' Raised for the length of the rebuild and cleared at the end of the normal path.
        gSetupChangesHappening = True
        Dim sTemp As String
        Dim newCollection As Collection
        Dim iLoop As Short
        Dim newItem As PollTimer
        If PollDictionary.Count > 0 Then
            Dim ThisPair As KeyValuePair(Of String, PollTimer)
            For Each ThisPair In PollDictionary
                ' Each old timer is released while it can still be reached through the dictionary,
                ' before Clear drops the references.
                ThisPair.Value.ReleaseTimer()
            Next
        End If

20:     PollDictionary.Clear()

        For iLoop = 0 To 7

            ' ClientRequest saves PollMS as the Val of the posted text and blanks it when the slot
            ' has no host, so a non-empty value here normally belongs to a configured host.
            sTemp = Replace(hs.GetIniSetting("WEBCONTROL", "PollMS" & CStr(iLoop), "", "xapmcsWebControl.ini"), Chr(34), "")

            If sTemp <> "" Then

                ' The key is the exact text. Because ClientRequest writes the Val of the posted
                ' number, equal intervals are stored as equal text and end up in the same timer.
                If Not PollDictionary.ContainsKey(sTemp) Then

                    newItem = New PollTimer()

                    newCollection = New Collection()

                    ' The first host for an interval starts the collection; later slots with the
                    ' same text are appended in the Else branch.
                    newCollection.Add(Replace(hs.GetIniSetting("WEBCONTROL", "HostIP" & CStr(iLoop), "", "xapmcsWebControl.ini"), Chr(34), ""))
                    newItem.SensorCollection = newCollection
                    ' Val reads the leading number, while the text itself stays the dictionary key
                    ' and the PollKey.
                    newItem.PollInterval = Val(sTemp)
                    newItem.PollKey = sTemp
                    PollDictionary.Add(sTemp, newItem)
                Else
                    PollDictionary.Item(sTemp).SensorCollection.Add( _
                             Replace(hs.GetIniSetting("WEBCONTROL", "HostIP" _
                             & CStr(iLoop), "", "xapmcsWebControl.ini"), Chr(34), ""))
                End If
            End If
        Next
90:     If PollDictionary.Count > 0 Then
            Dim ThisPair As KeyValuePair(Of String, PollTimer)
            For Each ThisPair In PollDictionary
                ' Timers are started only after every slot has been read, so each one starts with
                ' its full host list.
                ThisPair.Value.Start()
            Next
330:    End If

        gSetupChangesHappening = False
        newItem = Nothing

L0:
340:    Exit Sub
L1:
350:    hsWritelog("xapmcsWebControl", "InitPolling")
360:    Resume L0
    End Sub

    ''' <summary>
    ''' Returns the given default when the column holds DBNull, and the stored value otherwise;
    ''' FilterPulldown uses it to read an unset Type as 0.
    ''' </summary>
    Private Function NotNull(ByVal oRow As DataRow, ByVal sField As String, _
                             ByVal oDefault As Object) As Object
        If IsDBNull(oRow(sField)) Then
            Return oDefault
        Else
            Return oRow.Item(sField)
        End If
    End Function

    ''' <summary>
    ''' Collects the choices for the aFilter select. They are a single space (show all), Accepted,
    ''' the 16-character serial of each row unless gNoSerialFilter is set, and 'Type ' plus the name
    ''' of each type present. A SortedList puts them in key order, and the current sFilter is marked
    ''' selected. The select submits the form on change, and ClientRequest saves the posted choice
    ''' as Filter before anything else.
    ''' </summary>
    Private Function FilterPulldown(ByRef ors2 As DataTable, ByRef sFilter As String) _
        As String
        'build filter for which devices to display
        'devices are displayed by serial number, device type, accepted

10:     On Error GoTo L1

        Dim oRow As DataRow
        Dim i As Short
        Dim fs As New FastString
        Dim sKey As String
        ' Used to drop duplicates, since every channel row of a sensor yields the same serial and
        ' many rows share a type.
        Dim ht As New Dictionary(Of String, String)
        ' The single space stands for show all; FormatScreen turns an empty Filter setting into a
        ' space so that it matches this entry.
        ht.Add(" ", "")
        ht.Add("Accepted", "")

        With ors2
            If .Rows.Count > 0 Then
                For Each oRow In ors2.Rows
                    sKey = Left(oRow.Item("Serial").ToString, 16)
                    If Not ht.ContainsKey(sKey) And Not gNoSerialFilter Then _
                        ht.Add(sKey, "")
                    ' A DBNull Type reads as 0 instead of raising.
                    i = NotNull(oRow, "Type", 0)
                    ' Negative types have no name in DeviceTypeName and are left out.
                    If i >= 0 Then
                        ' The 'Type ' prefix is what FormatScreen recognises with Left(sFilter, 4)
                        ' and strips with Mid(sFilter, 6).
                        sKey = "Type " & DeviceTypeName(i)
                        If Not ht.ContainsKey(sKey) Then ht.Add(sKey, "")
                    End If
                Next
            End If
        End With
        ' Copying into a SortedList puts the choices in key order for the pulldown.
        Dim hta As New SortedList

        For Each kvp As KeyValuePair(Of String, String) In ht
            If Not hta.ContainsKey(kvp.Key) Then
                hta.Add(kvp.Key, "")
            End If
        Next
20:     With fs
30:         .Add("<select class='formdropdown' name='aFilter' size='1' onchange='this.form.submit()'>")

40:         If hta.Count > 0 Then
50:             For i = 0 To hta.Count - 1
60:                 sKey = hta.GetKey(i)
70:                 If sFilter = sKey Then
80:                     .Add("<option selected='")
90:                 Else
100:                    .Add("<option value='")
110:                End If
120:                .Add(sKey)
130:                .Add("'>")
140:                .Add(sKey)
150:                .Add("</option>")

160:            Next
170:        End If
180:        .Add("</select>")
190:    End With
200:    FilterPulldown = fs.Value
210:    fs = Nothing
L0:
220:    Exit Function
L1:
230:    hsWritelog("xapmcsWebControl", "FilterPulldown")
240:    Resume L0
    End Function

    ''' <summary>
    ''' Only the exact text '1' becomes '1'; empty, 'true' and anything else become '0'. An unticked
    ''' checkbox is absent from the post, reads as empty and so gives '0'.
    ''' </summary>
    Public Function StringTo01(ByRef s As String) As String
        If s = "1" Then
            Return "1"
        Else
            Return "0"
        End If
    End Function

    ''' <summary>
    ''' Turns a flag into the '1' or '0' a checkbox posts, so stored flags can be compared with
    ''' posted values as text.
    ''' </summary>
    Public Function BooleanTo01(ByRef b As Boolean) As String
        If b Then
            Return "1"
        Else
            Return "0"
        End If
    End Function

    ''' <summary>
    ''' Encodes HTML-special characters, quotes included, so stored names, limits and e-mail text
    ''' appear as text inside the single-quoted value attributes and the textarea this page writes.
    ''' </summary>
    Private Function HtmlAttribute(ByVal s As String) As String
        Return System.Net.WebUtility.HtmlEncode(s)
    End Function

    ''' <summary>
    ''' Wraps hs.GetIniSetting and removes double quotes, because this module saves values wrapped
    ''' in Chr(34). Example: a stored '"500"' comes back as 500.
    ''' </summary>
    Private Function GetIniSetting(ByRef sGroup As String, ByRef sKey As String, ByRef sDefault As String, ByRef sFile As String) As String

        Return Replace(hs.GetIniSetting(sGroup, sKey, sDefault, sFile), Chr(34), "")

    End Function

    ''' <summary>
    ''' Applies a posted form before the page is redrawn, starting by saving the chosen filter on
    ''' every post. Then one branch runs: Save or a setpoint change writes host, sensor, thermostat
    ''' and general settings; BSCQuery or ModuleQuery sends that request; a clientinput holding a
    ''' row Key switches that relay. Saves and relay commands jump to the end; everything else falls
    ''' through to the header-button handling, which saves a new sort key or flips the direction. It
    ''' reads oRS and its Key numbers as the previous render left them, so it must run before
    ''' FormatScreen rebuilds them.
    ''' </summary>
    Private Function ClientRequest(ByRef oRequest As xapHTTPTray.Request) As Boolean
10:     On Error GoTo L4

        Dim s As String
        Dim i As Short
        Dim j As Short
        Dim iType As Short
        Dim iThermostat As Short
        Dim iDataCount As Integer
        Dim sTemp As String
        Dim sKey As String
        ' Serial of the sensor whose channel values are currently held in the buffers.
        Dim sSerial As String
        ' Serial, without channel suffix, of the row being read.
        Dim sRowSerial As String
        ' Module address (first 14 characters) of the group whose switch polarities are being
        ' collected in values.
        Dim sCommAddress As String
        Dim sCommName As String
        Dim sInputSerial As String
        Dim sOutputSerial As String
        Dim sThermostat As String
        Dim sThermostatKey As String
        ' Posted Sensor1 input of a thermostat; it is written into the logic strings of both stage
        ' outputs below.
        Dim sSensorIn As String
        Dim sSensorOut As String
        Dim sName As String
        Dim sEmail As String
        Dim sEmailEnable As String
        Dim sDelay As String
        Dim sReverse As String
        Dim sReverse01 As String
        Dim sOnAt As String
        Dim sOffAt As String
        Dim sClientInput As String
        Dim sClientValue As String

        ' True until the first row is seen, so the first row sets sSerial and sCommAddress instead
        ' of counting as a change of serial.
        Dim bOutput1 As Boolean
        ' Set when a switch's posted Reverse differs from the stored flag. The module's eight
        ' input polarities are then sent together when the address changes or the loop ends.
        Dim bChange As Boolean
        ' Set only on channel-0 rows whose posted OnAt or OffAt differs from the table; it is
        ' reset for every row read from the form.
        Dim bLimitChange As Boolean
        ' Set when a relay's posted reverse, e-mail enable, e-mail text or delay differs from its
        ' row.
        Dim bOutputChange As Boolean
        ' Set when the posted ROM differs from the table after '000000000000' is mapped to empty;
        ' for channel-0 temperature rows this alone triggers a limit and ROM update.
        Dim bRomChange As Boolean
        ' True for ON in any letter case; any other clientvalue switches the relay off.
        Dim swon As Boolean
        Dim p As Sensor
        Dim thisThermostat As Thermostat

20:     ClientRequest = True

30:     Dim newConnection As Boolean = False

50:     Dim values(7) As String
60:     Dim Polling(3) As String
70:     Dim Accept(3) As String
80:     Dim Bias(3) As String
        ' Per-sensor buffers indexed by channel 0..3. They collect the values of all channel rows
        ' of one sensor and are written into that sensor's calibration slots when the serial
        ' changes. values(7) instead collects the reverse flags for the eight inputs of one module
        ' address.
        Dim Avg(3) As String
81:     Dim ONAT(3) As String
82:     Dim OFFAT(3) As String
90:     Dim Removed(3) As String
95:     Dim ROM(3) As String
96:     Dim Email(3) As String
97:     Dim Reject(3) As String

98:     hs.SaveINISetting("WEBCONTROL", "Filter", Chr(34) & oRequest.Form("aFilter") & Chr(34), "xapmcsWebControl.ini")

100:    If oRequest.Form("Save") <> "" Or oRequest.Form("clientinput") = "setpoint" Then 'whether Save button hit or setpoint changed
110:        For i = 0 To 7
120:            sTemp = oRequest.Form("HostIP" & CStr(i))
130:            hs.SaveINISetting("WEBCONTROL", "HostIP" & CStr(i), Chr(34) & sTemp & Chr(34), "xapmcsWebControl.ini")
140:            If sTemp <> "" Then
150:                sTemp = oRequest.Form("PollMS" & CStr(i))
160:                hs.SaveINISetting("WEBCONTROL", "PollMS" & CStr(i), Chr(34) & Val(sTemp) & Chr(34), "xapmcsWebControl.ini")
170:            Else
180:                hs.SaveINISetting("WEBCONTROL", "PollMS" & CStr(i), Chr(34) & _
                        Chr(34), "xapmcsWebControl.ini")
190:            End If
200:        Next
210:        sCommAddress = ""
220:        iDataCount = 0
230:        bChange = False
240:        With oRS
250:            If oRS.Rows.Count > 0 Then
260:                oDataView = oRS.DefaultView
270:                oDataView.RowFilter = ""
280:                oDataView.Sort = "Serial"

290:                sName = ""
300:                sEmail = ""
310:                sEmailEnable = "0"
320:                sDelay = "0"

330:                For j = 0 To 3
                        ' Cleared before the first sensor; later sensors are cleared when the
                        ' serial changes.
                        Bias(j) = ""
                        Avg(j) = ""
                        Accept(j) = ""
                        Reject(j) = ""
                        ROM(j) = ""
340:                Next
350:                bOutput1 = True
360:                sSerial = ""
370:                For Each oSortedRow In oDataView

                        If bOutput1 Then
                            ' The 16-character serial identifies the sensor; its first 14
                            ' characters are the module address shared by the module's inputs.
                            sSerial = Left(oSortedRow.Item("Serial").ToString, 16)
                            sCommAddress = Left(sSerial, 14)
                        End If
                        bOutput1 = False
                        sRowSerial = Left(oSortedRow.Item("Serial").ToString, 16)
                        sCommName = Left(sRowSerial, 14)
                        ' A new module address ends the previous one. If any switch polarity
                        ' changed, the collected flags are sent for it. sSerial still names a
                        ' sensor of the finished module at this point because it is only updated
                        ' further down, so the call goes to that module.
                        If sCommName <> sCommAddress Then
                            If bChange Then
                                CommPort.SetInputPolarity(sSerial, values)
                            End If
                            bChange = False
                            ' Reset so that flags from the finished module are not sent for the
                            ' next one.
                            For j = 0 To 7
                                values(j) = "0"
                            Next
                        End If

                        iType = CShort(oSortedRow.Item("Type"))
                        ' The serial changed, so the buffered values of the finished sensor are
                        ' flushed into its calibration slots: Bias(0) to bias, Avg(0) to filter,
                        ' Avg(1) to rate filter, ONAT(3)/OFFAT(3) to the switch limits and Bias(2)
                        ' to the delta sensor. This mirrors how FormatScreen spread those values
                        ' over the channel rows.
                        If sSerial <> sRowSerial Then
                            If SensorDictionary.ContainsKey(sSerial) Then
                                p = SensorDictionary.Item(sSerial)
                                p.Value(CHANNEL_BIAS) = Bias(0)
                                p.Value(CHANNEL_FILTER) = Avg(0)
                                p.Value(CHANNEL_RATE_FILTER) = Avg(1)
                                p.Value(CHANNEL_SWITCH_LL) = ONAT(3)
                                p.Value(CHANNEL_SWITCH_UL) = OFFAT(3)
                                p.Value(CHANNEL_DELTA_SENSOR) = Bias(2)
                                p = Nothing
                            End If

                            sSerial = sRowSerial

                            ' The name belongs to the sensor and is rebuilt from this sensor's
                            ' rows.
                            sName = ""

                            'initialize all channels for this serial
                            For j = 0 To 3
                                Bias(j) = ""
                                Avg(j) = ""
                                ONAT(j) = ""
                                OFFAT(j) = ""
                                Accept(j) = ""
                                Reject(j) = ""
                                Polling(j) = "0"
                                Removed(j) = ""
                            Next
                        End If

                        j = CShort(oSortedRow.Item("Channel"))
                        If j < 0 Or j > 7 Then
                            j = 0
                        End If

                        sKey = oSortedRow.Item("Key").ToString
                        ' No Key field in the post means the row was not on the submitted page.
                        ' Its current table values are kept in the buffers, and nothing is sent to
                        ' the modules for it.
                        If oRequest.Form("Key" & sKey) = "" Then
                            If oSortedRow.Item("Name").ToString <> "" Then
                                sName = oSortedRow.Item("Name").ToString
                            End If
                            Bias(j) = oSortedRow.Item("Bias").ToString
                            Avg(j) = oSortedRow.Item("Avg").ToString
                            ONAT(j) = oSortedRow.Item("OnAt").ToString
                            OFFAT(j) = oSortedRow.Item("OffAt").ToString
                            Accept(j) = oSortedRow.Item("Accept").ToString
                            Reject(j) = oSortedRow.Item("Reject").ToString
                        Else
                            bLimitChange = False
                            ' Only channel 0 carries the editable name.
                            If j = 0 Then
                                sName = oRequest.Form("Name" & sKey)
                            End If
                            ' ROM is read from the post for every channel, but it is only compared
                            ' and sent for channel-0 temperature rows.
                            ROM(j) = oRequest.Form("ROM" & sKey)
                            Bias(j) = oRequest.Form("Bias" & sKey)
                            Avg(j) = oRequest.Form("Avg" & sKey)
                            Accept(j) = oRequest.Form("Accept" & sKey)
                            Reject(j) = oRequest.Form("Reject" & sKey)
                            If SensorDictionary.ContainsKey(sRowSerial) Then
                                p = SensorDictionary.Item(sRowSerial)
                                ' Accept and Reject follow the posted checkbox, or the hidden
                                ' '1'/'0', directly.
                                p.Accept(j) = Accept(j) = "1"
                                p.Reject(j) = Reject(j) = "1"
                                ' An accepted sensor without a name gets a default built from its
                                ' type name and the last serial character. Example: an accepted
                                ' row of type name X on a serial ending in 3 is named X_3.
                                If Accept(j) = "1" Then
                                    If sName = "" Then
                                        sName = DeviceTypeName(iType) & "_" & Right(sRowSerial, 1)
                                    End If
                                End If
                                p.Name = sName
                                p = Nothing
                            End If
                            ' For switch inputs, the Reverse checkbox is recorded under the
                            ' input's point number, which is the 16th serial character minus one,
                            ' so point 3 fills values(2). Bias(0) takes the same flag as '1' or
                            ' '0'.
                            If iType = jSwitch Then
                                If Mid(sRowSerial, 15, 1) = MODULE_SWITCH Then
                                    sReverse = oRequest.Form("Reverse" & sKey)
                                    values(CInt(Val(Mid(sRowSerial, 16, 1)) - 1)) = sReverse
                                    Bias(0) = StringTo01(sReverse)
                                    If BooleanTo01(oSortedRow.Item("Reverse")) <> Bias(0) Then
                                        bChange = True
                                    End If
                                End If
                            End If
                            ' A setpoint arrives through the Bias pulldown. A changed value is
                            ' stored on the sensor and passed to the thermostat that has the same
                            ' serial.
                            If iType = jSetpoint Then
                                If Bias(j) <> oSortedRow.Item("Bias") Then
                                    If SensorDictionary.ContainsKey(sRowSerial) Then
                                        SensorDictionary.Item(sRowSerial).Value(0) = Bias(j)
                                        SensorDictionary.Item(sRowSerial).Value(CHANNEL_BIAS) = Bias(j)
                                        ThermostatDictionary.Item(sRowSerial).SetpointChange(Bias(j))
                                    End If
                                End If
                            End If
                            ' Matches the stripping done when the table was built, so an unchanged
                            ' code is not seen as a change.
                            If ROM(j) = "000000000000" Then
                                ROM(j) = ""
                            End If
                            If ROM(j) <> oSortedRow.Item("ROM").ToString Then
                                bRomChange = True
                            Else
                                bRomChange = False
                            End If
                            sOnAt = oRequest.Form("OnAt" & sKey)
                            ONAT(j) = sOnAt
                            sOffAt = oRequest.Form("OffAt" & sKey)
                            OFFAT(j) = sOffAt
                            ' Limit changes are only detected on channel 0; the channel-3 switch
                            ' limits are saved through ONAT(3) and OFFAT(3) when the serial is
                            ' flushed.
                            If j = 0 Then
                                If sOffAt <> oSortedRow.Item("OffAt") Or sOnAt <> oSortedRow.Item("OnAt") Then
                                    bLimitChange = True
                                End If
                            End If
                            ' Temperature limits and ROM go to the module in one call, so a change
                            ' to either resends both.
                            If (bRomChange Or bLimitChange) And j = 0 And iType = jTemperature Then
                                If SensorDictionary.ContainsKey(sRowSerial) Then
                                    p = SensorDictionary.Item(sRowSerial)
                                    p.Value(CHANNEL_LL_ON) = sOnAt
                                    p.Value(CHANNEL_UL_OFF) = sOffAt
                                    p.ROM = ROM(j)
                                    p = Nothing
                                End If
                                CommPort.SetTemperatureLimit(sRowSerial, sOnAt, sOffAt, ROM(j))
                            End If
                            If bLimitChange And j = 0 And iType = jHumidity Then
                                If SensorDictionary.ContainsKey(sRowSerial) Then
                                    p = SensorDictionary.Item(sRowSerial)
                                    p.Value(CHANNEL_LL_ON) = sOnAt
                                    p.Value(CHANNEL_UL_OFF) = sOffAt
                                    p.ROM = ROM(j)
                                    p = Nothing
                                End If
                                CommPort.SetHumidityLimit(sRowSerial, sOnAt, sOffAt)
                            End If
                            If bLimitChange And j = 0 And iType = jVoltage Then
                                If SensorDictionary.ContainsKey(sRowSerial) Then
                                    p = SensorDictionary.Item(sRowSerial)
                                    p.Value(CHANNEL_LL_ON) = sOnAt
                                    p.Value(CHANNEL_UL_OFF) = sOffAt
                                    p.ROM = ROM(j)
                                    p = Nothing
                                End If
                                CommPort.SetAnalogLimit(sRowSerial, sOnAt, sOffAt)
                            End If
                            ' Relay settings are compared with the row as text. When any differ or
                            ' the logic changed, the sensor is updated and SetOutputChannel is
                            ' called; after that only the changed parts are sent.
                            If iType = jRelay Then
                                sEmail = oRequest.Form("Email" & sKey)
                                sEmailEnable = StringTo01(oRequest.Form("EmailEnable" & sKey))
                                sDelay = oRequest.Form("Delay" & sKey)
                                sReverse01 = StringTo01(oRequest.Form("Reverse" & sKey))
                                Bias(0) = sReverse01
                                bOutputChange = BooleanTo01(oSortedRow.Item("Reverse")) <> sReverse01 _
                                    Or BooleanTo01(oSortedRow.Item("EmailEnable")) <> sEmailEnable _
                                    Or oSortedRow.Item("Email").ToString <> sEmail _
                                    Or oSortedRow.Item("Delay").ToString <> sDelay
                                If bOutputChange Or bLimitChange Then
                                    If SensorDictionary.ContainsKey(sRowSerial) Then
                                        p = SensorDictionary.Item(sRowSerial)
                                        p.Email = sEmail
                                        p.EmailEnable = sEmailEnable = "1"
                                        p.Delay = sDelay
                                        p.ReversePolarity = sReverse01 = "1"
                                        p.Value(CHANNEL_LL_ON) = sOnAt
                                        p.Value(CHANNEL_UL_OFF) = sOffAt
                                        p = Nothing
                                        CommPort.SetOutputChannel(sRowSerial)
                                    End If
                                    If bOutputChange Then
                                        CommPort.SetOutputPolarity(sRowSerial, sReverse01 = "1", sDelay, sEmailEnable = "1", sEmail)
                                    End If
                                    If bLimitChange Then
                                        CommPort.SetOutputLogic(sRowSerial, sOnAt, sOffAt)
                                    End If
                                End If
                            End If
                        End If
1150:               Next
1160:               If bChange Then
                        ' The last module's input polarities are still pending after the loop.
                        ' They are applied to each input sensor that exists, named by address plus
                        ' MODULE_SWITCH plus points 1..8, and then sent to the module.
                        For j = 0 To 7
                            sInputSerial = Left(sSerial, 14) & MODULE_SWITCH & CStr(j + 1)
                            If SensorDictionary.ContainsKey(sInputSerial) Then
                                p = SensorDictionary.Item(sInputSerial)
                                p.ReversePolarity = values(j) = "1"
                            End If
                        Next
                        p = Nothing
                        CommPort.SetInputPolarity(sSerial, values)
                    End If
1290:               If SensorDictionary.ContainsKey(sSerial) Then
                        ' The last sensor also needs its buffered values written, because the
                        ' flush inside the loop only runs when the serial changes.
                        p = SensorDictionary.Item(sSerial)
                        p.Value(CHANNEL_BIAS) = Bias(0)
                        p.Value(CHANNEL_FILTER) = Avg(0)
                        p.Value(CHANNEL_RATE_FILTER) = Avg(1)
                        p.Value(CHANNEL_SWITCH_LL) = ONAT(3)
                        p.Value(CHANNEL_SWITCH_UL) = OFFAT(3)
                        p.Value(CHANNEL_DELTA_SENSOR) = Bias(2)
                        p = Nothing
                    End If
                End If
            End With

1300:       SaveSensors()
            ' Thermostat settings are saved for four slots on every host, and a Thermostat object
            ' is created for any slot not yet in ThermostatDictionary, so all slots exist after a
            ' Save.
            For Each kvp As KeyValuePair(Of String, Sensor) In HostDictionary
                sThermostat = CommPort.KeyFromIP(kvp.Key) & MODULE_SETPOINT
                For iThermostat = 0 To 3
                    sThermostatKey = sThermostat & CStr(iThermostat + 1)
                    If Not ThermostatDictionary.ContainsKey(sThermostatKey) Then
                        ThermostatDictionary.Add(sThermostatKey, New Thermostat(sThermostatKey))
                    End If
                    thisThermostat = ThermostatDictionary.Item(sThermostatKey)
                    ' Each thermostat has its own ini section, named by its key.
                    hs.SaveINISetting(sThermostatKey, "ThermostatMax", Chr(34) & oRequest.Form("ThermostatMax" & sThermostatKey) & Chr(34), "xapmcsWebControl.ini")
                    hs.SaveINISetting(sThermostatKey, "ThermostatMin", Chr(34) & oRequest.Form("ThermostatMin" & sThermostatKey) & Chr(34), "xapmcsWebControl.ini")
                    hs.SaveINISetting(sThermostatKey, "ThermostatDelta", Chr(34) & oRequest.Form("ThermostatDelta" & sThermostatKey) & Chr(34), "xapmcsWebControl.ini")
                    sSensorIn = oRequest.Form("SensorIn" & sThermostatKey)
                    hs.SaveINISetting(sThermostatKey, "SensorIn", Chr(34) & sSensorIn & Chr(34), "xapmcsWebControl.ini")
                    sSensorOut = oRequest.Form("SensorOut" & sThermostatKey)
                    hs.SaveINISetting(sThermostatKey, "SensorOut", Chr(34) & sSensorOut & Chr(34), "xapmcsWebControl.ini")
                    hs.SaveINISetting(sThermostatKey, "SensorRate", Chr(34) & oRequest.Form("SensorRate" & sThermostatKey) & Chr(34), "xapmcsWebControl.ini")

                    ' Only the last character of the Output field counts, read as a number.
                    ' Example: 'O3' gives 3, so the relay at address plus MODULE_RELAY plus 3 is
                    ' set up; an empty field gives 0, which fails the test. The test is a text
                    ' comparison that accepts 1 through 8.
                    s = CStr(Val(Right(oRequest.Form("Output1" & sThermostatKey), 1)))
                    If s > "0" And s < "9" Then
                        sOutputSerial = Left(sThermostatKey, 14) & MODULE_RELAY & s
                        If SensorDictionary.ContainsKey(sOutputSerial) Then
                            p = SensorDictionary.Item(sOutputSerial)
                            ' The relay's on and off logic become '&' plus SensorIn plus L and '&'
                            ' plus SensorIn plus U; for SensorIn T2 that is '&T2L' and '&T2U'. The
                            ' module is reprogrammed only when either string differs, so saving
                            ' unchanged settings sends nothing.
                            If p.Value(CHANNEL_LL_ON) <> "&" & sSensorIn & "L" Or p.Value(CHANNEL_UL_OFF) <> "&" & sSensorIn & "U" Then
                                CommPort.SetOutputChannel(sOutputSerial)
                                p.Value(CHANNEL_LL_ON) = "&" & sSensorIn & "L"
                                p.Value(CHANNEL_UL_OFF) = "&" & sSensorIn & "U"
                                CommPort.SetOutputLogic(sOutputSerial, "&" & sSensorIn & "L", "&" & sSensorIn & "U")
                            End If
                        End If
                    End If
                    hs.SaveINISetting(sThermostatKey, "Output1", Chr(34) & oRequest.Form("Output1" & sThermostatKey) & Chr(34), "xapmcsWebControl.ini")
                    hs.SaveINISetting(sThermostatKey, "Delay", Chr(34) & oRequest.Form("Delay" & sThermostatKey) & Chr(34), "xapmcsWebControl.ini")

                    ' The stage-2 output is set up in the same way as stage 1.
                    s = CStr(Val(Right(oRequest.Form("Output2" & sThermostatKey), 1)))
                    If s > "0" And s < "9" Then
                        sOutputSerial = Left(sThermostatKey, 14) & MODULE_RELAY & s
                        If SensorDictionary.ContainsKey(sOutputSerial) Then
                            p = SensorDictionary.Item(sOutputSerial)
                            If p.Value(CHANNEL_LL_ON) <> "&" & sSensorIn & "L" Or p.Value(CHANNEL_UL_OFF) <> "&" & sSensorIn & "U" Then
                                CommPort.SetOutputChannel(sOutputSerial)
                                p.Value(CHANNEL_LL_ON) = "&" & sSensorIn & "L"
                                p.Value(CHANNEL_UL_OFF) = "&" & sSensorIn & "U"
                                CommPort.SetOutputLogic(sOutputSerial, "&" & sSensorIn & "L", "&" & sSensorIn & "U")
                            End If
                        End If
                    End If
                    hs.SaveINISetting(sThermostatKey, "Output2", Chr(34) & oRequest.Form("Output2" & sThermostatKey) & Chr(34), "xapmcsWebControl.ini")
                    thisThermostat = Nothing
                Next
            Next

1310:       For i = 0 To UBound(xAPModule.gArrIniKey)
1320:           hs.SaveINISetting("WEBCONTROL", xAPModule.gArrIniKey(i), Chr(34) & oRequest.Form(xAPModule.gArrIniKey(i)) & Chr(34), "xapmcsWebControl.ini")
1330:       Next

1340:       For i = 0 To UBound(DeviceTypeName)
1350:           s = oRequest.Form("SigDigits" & CStr(i))
1360:           If s <> "" Then
1370:               sKey = Replace(DeviceTypeName(i), " ", "")
1380:               hs.SaveINISetting("SIGNIFICANT_DIGITS", sKey, s, "xapmcsWebControl.ini")
1390:           End If
1400:       Next
1410:       hs.FlushIniCache()
1420:       InitINIVariables()
1480:       SetSignificantDigits()
1530:       GoTo L3

1540:   ElseIf oRequest.Form("BSCQuery") <> "" Then
1660:       xAPModule.BSCQuery(">:>")

1670:   ElseIf oRequest.Form("ModuleQuery") <> "" Then
1671:       CommPort.RequestModuleParameters()
1680:   Else

1690:       sClientInput = oRequest.Form("clientinput")

1700:       If sClientInput <> "" Then

1710:           sClientValue = oRequest.Form("clientvalue")
1720:           If oRS.Rows.Count > 0 Then
1725:               oDataView = oRS.DefaultView
1726:               oDataView.RowFilter = "Key='" & Replace(sClientInput, "'", "''") & "'"

1730:               For Each oSortedRow In oDataView
1740:                   sRowSerial = Left(oSortedRow.Item("Serial").ToString, 16)

1750:                   If SensorDictionary.ContainsKey(sRowSerial) Then
1770:                       j = CShort(oSortedRow.Item("Channel"))
1780:                       If oSortedRow.Item("type") = jRelay Then
1790:                           swon = UCase(sClientValue) = "ON"
1800:                           CommPort.Relay(sRowSerial, swon)
1870:                       End If
1890:                   End If
1895:               Next
1900:           End If
1905:           GoTo L3
1910:       End If

1930:   End If
1940:   sTemp = oRequest.Form("A") & oRequest.Form("R") & oRequest.Form("P") & oRequest.Form("Status") & _
        oRequest.Form("ID") & oRequest.Form("Serial") & _
        oRequest.Form("OnAt") & _
        oRequest.Form("Name") & oRequest.Form("Type") & oRequest.Form("Bias") & oRequest.Form("Avg") & oRequest.Form("OffAt") & oRequest.Form("Res") & oRequest.Form("Changed")
1950:   If sTemp <> "" Then
1960:       If sTemp = "A" Or sTemp = "R" Then

1980:           sSort = "ACCEPT"

1990:       ElseIf sTemp = "LowRes" Then

2000:           sSort = "RESOLUTION"
2010:       ElseIf sTemp = "OnAt" Then
2020:           sSort = "ONAT"
2011:       ElseIf sTemp = "OffAt" Then
2021:           sSort = "OFFAT"
2012:       ElseIf sTemp = "Bias" Then
2023:           sSort = "BIAS"
2014:       ElseIf sTemp = "Avg" Then
2025:           sSort = "AVG"
2050:       ElseIf sTemp = "Rev" Then

2060:           sSort = "REVERSE"
2070:       ElseIf sTemp = "Status" Then

2080:           sSort = "VALUE"
2090:       Else
2100:           sSort = sTemp


2110:       End If

2120:       If sSort = pSort Then
2130:           If sDirection = "" Then
2140:               sDirection = "DESC"
2150:           Else
2160:               sDirection = ""
2170:           End If
2180:       Else

2190:           pSort = sSort
2200:           sDirection = ""

2210:       End If
2220:       hs.SaveINISetting("WEBCONTROL", "StatusSortKey", Chr(34) & sSort & Chr(34), "xapmcsWebControl.ini")
2230:       hs.SaveINISetting("WEBCONTROL", "StatusSortDirection", Chr(34) & sDirection & Chr(34), "xapmcsWebControl.ini")
2240:   End If
' Saves, queries and relay commands jump here, which skips the sort handling.
L3:
2250:   Exit Function
L4:
2260:   hsWritelog("xapmcsWebControl", "Status ClientRequest ")
        ' After logging, execution resumes at the statement after the failing one, so one failing
        ' field or module call does not stop the rest of the post from being applied.
        Resume Next
2270:   Resume L3

    End Function

End Module
