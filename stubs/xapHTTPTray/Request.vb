' Part of the stand-in for the xapHTTPTray host library, which can't be had here (see Application.vb).
''' <summary>
''' One web request as the host hands it to SendPage: the fields of the posted form
''' (application/x-www-form-urlencoded) and of the query.
''' </summary>
Public Class Request

    Private ReadOnly oFields As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    Public Sub New(ByVal sFields As String)
        For Each sPair As String In Split(sFields, "&")
            Dim sPart() As String = Split(sPair, "=", 2)
            Dim sName As String = Decode(sPart(0))
            If sName <> "" AndAlso Not oFields.ContainsKey(sName) Then
                oFields.Add(sName, If(UBound(sPart) > 0, Decode(sPart(1)), ""))
            End If
        Next
    End Sub

    ''' <summary>
    ''' The named field, whatever its case; "" when absent.
    ''' </summary>
    Public Function Form(ByVal sName As String) As String
        Dim sValue As String = Nothing
        If oFields.TryGetValue(sName, sValue) Then Return sValue
        Return ""
    End Function

    Private Shared Function Decode(ByVal s As String) As String
        Return Uri.UnescapeDataString(s.Replace("+", " "))
    End Function

End Class
