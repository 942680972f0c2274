' Wraps a StringBuilder so page text can be appended piece by piece with Add, read back whole
' through Value, and emptied with Reset for reuse.
Option Strict Off
Option Explicit On

Friend Class FastString
	
	'This class gives you a fast string for building
	'strings quickly
	Private oString As System.Text.StringBuilder
	
	Private Sub Class_Initialize_Renamed()
	End Sub
	Public Sub New()
		MyBase.New()
		oString = New System.Text.StringBuilder
	End Sub
	
	
	
	Public Sub Reset()
		
		' Remove is skipped when there is nothing to clear.
		If oString.Length > 0 Then
			oString.Remove(0, oString.Length)
		End If
		
	End Sub
	
	Public ReadOnly Property Value() As String
		Get
			
			Return oString.ToString
			
		End Get
	End Property
	
	Public Sub Add(ByVal strValue As String)
		
		oString.Append(strValue)
		
	End Sub
End Class
