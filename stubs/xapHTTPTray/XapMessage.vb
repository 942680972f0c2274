' Part of the stand-in for the xapHTTPTray host library, which can't be had here (see Application.vb).
''' <summary>
''' One xAP message received: its blocks, each a name and its "key=value" lines between braces.
''' </summary>
Public Class XapMessage

    Private ReadOnly oBlocks As New Dictionary(Of String, Dictionary(Of String, String))(StringComparer.OrdinalIgnoreCase)

    Public Sub New(ByVal sText As String)
        Dim sBlock As String = ""
        Dim oItems As Dictionary(Of String, String) = Nothing
        For Each sLine As String In Split(Replace(sText, vbCr, ""), vbLf)
            sLine = Trim(sLine)
            If sLine = "{" Then
                oItems = New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
                If Not oBlocks.ContainsKey(sBlock) Then oBlocks.Add(sBlock, oItems)
            ElseIf sLine = "}" Then
                oItems = Nothing
            ElseIf oItems IsNot Nothing AndAlso InStr(sLine, "=") > 1 Then
                oItems(Trim(Left(sLine, InStr(sLine, "=") - 1))) = Mid(sLine, InStr(sLine, "=") + 1)
            ElseIf sLine <> "" Then
                sBlock = sLine
            End If
        Next
    End Sub

    ''' <summary>
    ''' The key's value in the block, "Unknown" when the block or the key is missing.
    ''' </summary>
    Public Function GetItem(ByVal sBlock As String, ByVal sKey As String) As String
        Dim oItems As Dictionary(Of String, String) = Nothing
        Dim sValue As String = Nothing
        If oBlocks.TryGetValue(sBlock, oItems) AndAlso oItems.TryGetValue(sKey, sValue) Then Return sValue
        Return "Unknown"
    End Function

    Public Function CompareClass(ByVal sClass As String) As Boolean
        Return String.Equals(GetItem("xap-header", "class"), sClass, StringComparison.OrdinalIgnoreCase)
    End Function

    ''' <summary>
    ''' The header's target, "" when there is none.
    ''' </summary>
    Public ReadOnly Property MsgTarget() As String
        Get
            Dim sTarget As String = GetItem("xap-header", "target")
            If sTarget = "Unknown" Then Return ""
            Return sTarget
        End Get
    End Property

    ''' <summary>
    ''' True when the target's part before ":" names the source: element by element, where "*"
    ''' stands for any one element and "&gt;" for all that follow.
    ''' </summary>
    Public Function CompareTarget(ByVal sSource As String) As Boolean
        If MsgTarget = "" Then Return False
        Dim sTarget() As String = Split(LCase(Split(MsgTarget, ":")(0)), ".")
        Dim sPart() As String = Split(LCase(sSource), ".")
        For i As Integer = 0 To UBound(sTarget)
            If sTarget(i) = ">" Then Return True
            If i > UBound(sPart) Then Return False
            If sTarget(i) <> "*" AndAlso sTarget(i) <> sPart(i) Then Return False
        Next
        Return UBound(sTarget) = UBound(sPart)
    End Function

End Class
