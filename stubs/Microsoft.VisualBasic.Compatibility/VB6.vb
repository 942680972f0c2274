' Stand-in for Microsoft.VisualBasic.Compatibility, which can't be had here: only the members the
' program calls, VB6.Format and VB6.ToolStripMenuItemArray.
Namespace Microsoft.VisualBasic.Compatibility.VB6

    Public Module Support

        ''' <summary>
        ''' Formats with VB6's meaning of a format: "hh" is the 24-hour hour unless "AMPM" stands in
        ''' the format, which then prints AM or PM.
        ''' </summary>
        Public Function Format(ByVal Expression As Object, Optional ByVal Style As String = "") As String
            If InStr(Style, "AMPM", CompareMethod.Text) > 0 Then
                Style = Replace(Style, "AMPM", "tt", , , CompareMethod.Text)
            Else
                Style = Replace(Style, "h", "H")
            End If
            Return Strings.Format(Expression, Style)
        End Function

    End Module

    ''' <summary>
    ''' The designer's menu item array: a component that takes part in the form's initialization.
    ''' </summary>
    Public Class ToolStripMenuItemArray
        Inherits System.ComponentModel.Component
        Implements System.ComponentModel.ISupportInitialize

        Public Sub New(ByVal Container As System.ComponentModel.IContainer)
            Container.Add(Me)
        End Sub

        Public Sub BeginInit() Implements System.ComponentModel.ISupportInitialize.BeginInit
        End Sub

        Public Sub EndInit() Implements System.ComponentModel.ISupportInitialize.EndInit
        End Sub

    End Class

End Namespace
