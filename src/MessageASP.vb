' Builds two HTML status pages for the host's web server: one shows a text file from the Data
' folder, the other a rolling echo of communication traffic. Each public Page function calls its
' ASP builder and then records the read time in gLastReadTime. Both builders share one layout: a
' header chosen by global settings, one table cell holding the body, and a footer. Echo appends
' timestamped entries to the shared gEchoText buffer, which CommWindow encodes for display when
' the page is requested.
Option Strict Off
Option Explicit On

Imports xapHTTPTray
Imports Microsoft.VisualBasic.Compatibility

Module MessageASP
    Private gLastReadTime As Date

    '===============================================================================
    Public Function MessagePage(ByRef oRequest As Request) As String
        On Error GoTo EH

        MessagePage = MessageASP(oRequest)
        ' MessageASP traps its own errors, so this line is reached even when the returned page is
        ' empty.
        gLastReadTime = CDate(CStr(Now()))
EX:
        Exit Function
EH:
        Call hsWritelog("xapmcsWebControl", "MessagePage")
        Resume EX
    End Function
    '===============================================================================
    Public Function MessageASP(ByRef oRequest As Request) As String
        On Error GoTo EH

        'Build web page and return to web server

        Dim fsMessage As New FastString
        Dim bnAll As New FastString
        Dim sTitle As String
        Dim sHeader As String
        Dim sBannerLogo As String

        fsMessage.Add(vbCrLf)
        sTitle = ""

        fsMessage.Add("<html><head>")

        ' Banner text carries the assembly version and goes to the header or, when gFooterTitle is
        ' set, to the footer title.
        bnAll.Add("WebControl Messages&nbsp;&nbsp;<small><font size='1'></b>")
        bnAll.Add(" V")
        bnAll.Add(Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString)
        bnAll.Add(" Copyright 2009-2013 cydaRio")
        bnAll.Add("</font></small>")

        ' With gHSHeader the banner goes to BuildHSHeader and sTitle keeps its empty value, so the
        ' footer gets no title.
        If gHSHeader Then
            fsMessage.Add(BuildHSHeader(oRequest, bnAll.Value))
        Else

            If gFooterTitle Then
                sHeader = ""
                sTitle = bnAll.Value
            Else
                sHeader = bnAll.Value
                sTitle = ""
            End If
            ' gExcludeBanner changes only the banner-logo argument passed to CustomHeader.
            If gExcludeBanner Then
                sBannerLogo = "NO_LOGO"
            Else
                sBannerLogo = ""
            End If

            fsMessage.Add(hs.CustomHeader(oRequest, sHeader, "", gBackground, "x", gStyleSheet, "", "", "", sBannerLogo, "", ""))
        End If

        fsMessage.Add("<div><center><small>")
        fsMessage.Add("<Table width='780' border='5' frame='box'><tr>")
        fsMessage.Add(hs.FormatCell(MessageFile, "TABLEROWEVEN", "1", "Left"))
        fsMessage.Add("</table>")
        fsMessage.Add(hs.CustomFooter(sTitle))
        MessageASP = fsMessage.Value
EX:
        bnAll = Nothing
        Exit Function
' On any error, MessageASP is left unassigned and the partial page is discarded, while EX still
' releases bnAll.
EH:
        Call hsWritelog("xapmcsWebControl", "MessageASP")
        Resume EX
    End Function
    '===============================================================================
    Private Function MessageFile() As String
        On Error GoTo EH

        Dim sEntry() As String
        Dim lHighest As Integer
        Dim lIndex As Integer
        Dim sContents As String
        Dim fsHTML As FastString
        Dim sFileName As String

        'Check for file.
        sFileName = gHomeseerPath & "\Data\xapmcsWebControl.txt"
        ' A missing file yields an empty string, so the page shows an empty cell instead of
        ' failing.
        If System.IO.File.Exists(sFileName) = False Then
            MessageFile = ""
            Exit Function
        End If

        Dim oFile As New tsoNet(sFileName)
        sContents = oFile.ReadAll()
        oFile.Close()
        ' A trailing line break in the file leaves an empty last entry, which still adds one <br>.
        sEntry = Split(sContents, vbCrLf)
        lHighest = UBound(sEntry)
        fsHTML = New FastString

        For lIndex = 0 To lHighest
            ' Drops the first five characters of each line and shortens the marker to '|'; for
            ' example, 'abcdeX | xapmcsWebControl started' becomes 'X | started'.
            fsHTML.Add(Replace(Mid(sEntry(lIndex), 6), "| xapmcsWebControl", "|"))
            fsHTML.Add("<br>")
        Next
        MessageFile = fsHTML.Value

        fsHTML = Nothing
EX:
        Exit Function

EH:
        Call hsWritelog("xapmcsWebControl", "MessageFile")
        Resume EX

    End Function

#Region "Communication Window Utility"
    '=================================================================================
    Public Function CommPage(ByRef oRequest As Request) As String
        On Error GoTo EH

        CommPage = CommASP(oRequest)
        gLastReadTime = CDate(CStr(Now()))
EX:
        Exit Function
EH:
        Call hsWritelog("xapmcsWebControl", "MessagePage")
        Resume EX
    End Function
    '=================================================================================
    Public Function CommASP(ByRef oRequest As Request) As String
        On Error GoTo EH

        'Build web page and return to web server

        Dim fsComm As New FastString
        Dim bnAll As New FastString
        Dim sTitle As String
        Dim sHeader As String
        Dim sBannerLogo As String

        fsComm.Add(vbCrLf)
        sTitle = ""

        fsComm.Add("<html><head>")

        bnAll.Add("WebControl Communications&nbsp;&nbsp;<small><font size='1'></b>")
        bnAll.Add(" V")
        bnAll.Add(Reflection.Assembly.GetExecutingAssembly().GetName().Version.ToString)
        bnAll.Add(" Copyright 2009-2013 cydaRio")
        bnAll.Add("</font></small>")

        If gHSHeader Then
            fsComm.Add(BuildHSHeader(oRequest, bnAll.Value))
        Else

            If gFooterTitle Then
                sHeader = ""
                sTitle = bnAll.Value
            Else
                sHeader = bnAll.Value
                sTitle = ""
            End If
            If gExcludeBanner Then
                sBannerLogo = "NO_LOGO"
            Else
                sBannerLogo = ""
            End If

            fsComm.Add(hs.CustomHeader(oRequest, sHeader, "", gBackground, "x", gStyleSheet, "", "", "", sBannerLogo, "", ""))
        End If

        fsComm.Add("<div><center><small>")
        fsComm.Add("<Table width='780' border='5' frame='box'><tr>")
        ' The body is rebuilt from the current gEchoText on every request.
        fsComm.Add(hs.FormatCell(CommWindow(), "TABLEROWEVEN", "1", "Left"))
        fsComm.Add("</table>")
        fsComm.Add(hs.CustomFooter(sTitle))
        CommASP = fsComm.Value
EX:
        bnAll = Nothing
        Exit Function
EH:
        Call hsWritelog("xapmcsWebControl", "CommASP")
        Resume EX
    End Function
    '=================================================================================
    Private Function CommWindow() As String
        ' Encoding runs first and CRLF becomes <br> afterward, so the inserted tags are not
        ' escaped; since Echo removes line breaks inside messages, each CRLF separates two
        ' entries.
        On Error GoTo EH
        'print out the entire echo text to the page, but put in break 
        'lines so that the page does not scroll sideways due to excessive
        'line length.

        CommWindow = Replace(System.Net.WebUtility.HtmlEncode(gEchoText), vbCrLf, "<br>")
EX:
        Exit Function
EH:
        Call hsWritelog("xapmcsWebControl", "CommWindow")
        Resume EX
    End Function
    '=================================================================================
    Public Sub Echo(ByRef s0 As String, ByRef s1 As String, ByRef s2 As String, ByRef s3 As String)
        On Error GoTo EH

        Dim dTime As Date
        Dim sText As String

        ' s1 becomes the entry time only when it parses as a date; otherwise the current time is
        ' used.
        If IsDate(s1) Then
            dTime = CDate(s1)
        Else
            dTime = Now
        End If

        ' CRLF is replaced before lone CR and LF, so a CRLF pair becomes one '|' rather than two,
        ' keeping each entry on one display line.
        sText = Replace(Replace(Replace(s2, vbCrLf, "|"), vbCr, "|"), vbLf, "|")

        ' Only the last EchoBufferSize characters are kept, so the oldest text drops off and the
        ' first entry may be cut mid-line; a message 'on' at day 5, 09:03:07 adds CRLF & '05
        ' 09:03:07 |  on'.
        gEchoText = Right(gEchoText & vbCrLf & VB6.Format(dTime, "dd hh:mm:ss") & " |  " & sText, EchoBufferSize)
EX:
        Exit Sub
EH:
        Call hsWritelog("xapmcsWebControl", "Echo")
        Resume EX
    End Sub
#End Region

End Module
