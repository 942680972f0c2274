' Wraps one shared-access file for line writing and whole-file reading. The constructor opens or
' creates the file for reading and writing. Writeline writes ASCII text plus CRLF at the stream's
' current position and flushes it, and Clear truncates and rewinds. ReadAll reads the whole
' content through a separate stream, and Close releases the handle.
Imports System.IO
Imports System.Text
Public Class tsoNet
    Private oFileStream As FileStream
    Private sFile As String

    Public Sub New(ByVal sFileName As String)
        sFile = sFileName
        ' FileShare.ReadWrite lets ReadAll open a second stream on the same file while this one
        ' stays open.
        oFileStream = New FileStream(sFile, FileMode.OpenOrCreate, FileAccess.ReadWrite, FileShare.ReadWrite)
    End Sub

    Private Sub Class_Terminate_Renamed()

        Close()
    End Sub
    ''' <summary>
    ''' A freshly opened stream sits at offset 0, so Writeline calls made without Clear overwrite
    ''' existing bytes from the start.
    ''' </summary>
    Public Sub Clear()
        oFileStream.SetLength(0)
        oFileStream.Seek(0, SeekOrigin.Begin)
    End Sub

    Public Sub Close()

        ' After Close, oFileStream is Nothing, so repeated calls return at once.
        If oFileStream Is Nothing Then Exit Sub
        Dim bDebug As Boolean = False
        If bDebug Then
            If oFileStream.CanRead Then
                Call hsWritelog("xapmcsWebControlDebug", "TSONet Close " & sFile & " ,FileLength=" & oFileStream.Length)
            Else
                Call hsWritelog("xapmcsWebControlDebug", "TSONet Close " & sFile & " Cannot be read")
            End If
        End If
        oFileStream.Close()
        oFileStream.Dispose()
        oFileStream = Nothing
    End Sub
    Public Sub Writeline(ByVal s As String)
        Dim enc As New System.Text.ASCIIEncoding()
        ' ASCII encoding turns any character outside 0 to 127 into a question mark.
        Dim b() As Byte = enc.GetBytes(s & Chr(13) & Chr(10))
        oFileStream.Write(b, 0, b.Length)
        oFileStream.Flush()
    End Sub

    Public Function ReadAll() As String

        Dim sText As String = ""

        Try
            ' The buffer size is fixed from the main stream's current length, so an empty file
            ' gives a zero-length buffer and an empty string. Reading through a separate stream
            ' leaves the main stream's write position untouched.
            Dim buffer(oFileStream.Length - 1) As Byte
            Dim size As Integer
            Dim remaining As Integer = oFileStream.Length
            Dim offset As Integer = 0

            Using olocalFile As New FileStream(sFile, FileMode.Open, FileAccess.ReadWrite, FileShare.ReadWrite)
                Do While remaining > 0
                    size = olocalFile.Read(buffer, offset, remaining)
                    ' If the file is shorter than expected, the loop stops early and the unfilled
                    ' tail of the buffer stays as zero bytes.
                    If size = 0 Then Exit Do
                    offset += size
                    remaining -= size
                Loop
            End Using
            size = buffer.Length
            If DebugLog Then Call hsWritelog("xapmcsWebControlDebug", "ReadAll " & sFile & " ,Length=" & size & _
                       ", FileLength=" & oFileStream.Length)

            Dim enc As New System.Text.ASCIIEncoding()
            sText = enc.GetString(buffer)

        Catch exp As FileNotFoundException
            Call hsWritelog("xapmcsWebControl", "tsoNet ReadAll " & exp.Message)

        End Try


        Return sText
    End Function

End Class
