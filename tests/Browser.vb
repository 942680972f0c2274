Imports System.Text.RegularExpressions

''' <summary>
''' What a browser posts for a page's form: its text and hidden inputs, checked boxes, selected
''' options and text areas, each name once, as the first of its name stands.
''' </summary>
Public Class Browser

    Private ReadOnly oFields As New Dictionary(Of String, String)

    Public Sub New(ByVal sPage As String)
        For Each m As Match In Regex.Matches(sPage, "<input ([^>]*)>|<select [^>]*name='([^']*)'(.*?)</select>|<textarea name='([^']*)'[^>]*>(.*?)</textarea>", RegexOptions.IgnoreCase Or RegexOptions.Singleline)
            If m.Groups(2).Success Then
                Dim oSelected As Match = Regex.Match(m.Groups(3).Value, "<option selected='([^']*)'>")
                If oSelected.Success Then Add(m.Groups(2).Value, oSelected.Groups(1).Value)
            ElseIf m.Groups(4).Success Then
                Add(m.Groups(4).Value, WebUtility.HtmlDecode(m.Groups(5).Value))
            Else
                Dim sType As String = Attribute(m.Groups(1).Value, "type")
                Dim bChecked As Boolean = Regex.IsMatch(m.Groups(1).Value, "\bchecked\b")
                If sType = "text" OrElse sType = "hidden" OrElse ((sType = "checkbox" OrElse sType = "radio") AndAlso bChecked) Then
                    Add(Attribute(m.Groups(1).Value, "name"), WebUtility.HtmlDecode(Attribute(m.Groups(1).Value, "value")))
                End If
            End If
        Next
    End Sub

    Private Shared Function Attribute(ByVal sTag As String, ByVal sName As String) As String
        Return Regex.Match(sTag, "\b" & sName & "='([^']*)'", RegexOptions.IgnoreCase).Groups(1).Value
    End Function

    Private Sub Add(ByVal sName As String, ByVal sValue As String)
        If sName <> "" AndAlso Not oFields.ContainsKey(sName) Then oFields.Add(sName, sValue)
    End Sub

    ''' <summary>
    ''' Sets a field as the user types or ticks it; Nothing leaves a box unticked.
    ''' </summary>
    Default Public Property Field(ByVal sName As String) As String
        Get
            Return If(oFields.ContainsKey(sName), oFields(sName), Nothing)
        End Get
        Set(ByVal sValue As String)
            oFields.Remove(sName)
            If sValue IsNot Nothing Then oFields.Add(sName, sValue)
        End Set
    End Property

    ''' <summary>
    ''' The key the page gives the row of a serial and channel, "12700_3_______41.0".
    ''' </summary>
    Public Shared Function RowKey(ByVal sPage As String, ByVal sSerial As String) As String
        Return Regex.Match(sPage, "name='Serial(\d+)' value='" & Regex.Escape(sSerial) & "'").Groups(1).Value
    End Function

    Public Function Posted() As String
        Dim sPairs As New List(Of String)
        For Each kv As KeyValuePair(Of String, String) In oFields
            sPairs.Add(Uri.EscapeDataString(kv.Key) & "=" & Uri.EscapeDataString(kv.Value))
        Next
        Return Join(sPairs.ToArray, "&")
    End Function

End Class
