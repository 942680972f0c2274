' Sends command URLs over HTTP and passes each non-empty reply to ParseWebControlData. GetURL
' picks one of nine slots by index and stores the URL in that slot's field. For slots 0 to 7 it
' starts a new background thread running the matching DownloadURL method, which reads the field
' back; slot 8 downloads on the caller's own thread. Each download method makes its own WebClient,
' decodes the reply as ASCII and discards any exception, so a failed request returns without
' notice. The shared gDisconnect flag blocks new commands while it is True.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports System.Text

Partial Friend Class TCPClient
    ''' <summary>
    ''' Holds the URL for each slot. GetURL writes the field and the matching DownloadURL method
    ''' reads it, because a thread start delegate here takes no arguments.
    ''' </summary>
    Dim URL0, URL1, URL2, URL3, URL4, URL5, URL6, URL7, URL8 As String
    ''' <summary>
    ''' Holds the last thread started for each of slots 0 to 7. Replacing a reference does not stop
    ''' a thread that is still running.
    ''' </summary>
    Private thread0, thread1, thread2, thread3, thread4, thread5, thread6, thread7, thread8 As Threading.Thread

    ''' <summary>
    ''' Index values outside 0 to 8 match no Case, so only the echo happens. Neither ByRef argument
    ''' is assigned, so the caller's values are left unchanged.
    ''' </summary>
    Public Sub GetURL(ByRef index As Short, ByRef sURL As String)
        ' Checked before the echo, so nothing is logged or sent while disconnected.
        If gDisconnect = True Then Exit Sub
        MessageASP.Echo("", Now, "Sent Command: " & sURL, "")
        Select Case index
            Case 0
                URL0 = sURL
                thread0 = Nothing
                thread0 = New Threading.Thread(AddressOf Me.DownloadURL0)
                thread0.Start()
            Case 1
                URL1 = sURL
                thread1 = Nothing
                thread1 = New Threading.Thread(AddressOf Me.DownloadURL1)
                thread1.Start()
            Case 2
                URL2 = sURL
                thread2 = Nothing
                thread2 = New Threading.Thread(AddressOf Me.DownloadURL2)
                thread2.Start()
            Case 3
                URL3 = sURL
                thread3 = Nothing
                thread3 = New Threading.Thread(AddressOf Me.DownloadURL3)
                thread3.Start()
            Case 4
                URL4 = sURL
                thread4 = Nothing
                thread4 = New Threading.Thread(AddressOf Me.DownloadURL4)
                thread4.Start()
            Case 5
                URL5 = sURL
                thread5 = Nothing
                thread5 = New Threading.Thread(AddressOf Me.DownloadURL5)
                thread5.Start()
            Case 6
                URL6 = sURL
                thread6 = Nothing
                thread6 = New Threading.Thread(AddressOf Me.DownloadURL6)
                thread6.Start()
            Case 7
                URL7 = sURL
                thread7 = Nothing
                thread7 = New Threading.Thread(AddressOf Me.DownloadURL7)
                thread7.Start()
            Case 8
                URL8 = sURL
                ' Runs synchronously, so GetURL returns only after the slot 8 download and parse
                ' have finished.
                DownloadURL8()
        End Select
        Exit Sub
    End Sub
    ''' <summary>
    ''' Handles the Elapsed event but does nothing, so the timer has no effect on downloads in
    ''' progress.
    ''' </summary>
    Private Sub TimeoutTimer_Tick(ByVal sender As Object, ByVal eventArgs As System.EventArgs) Handles TimeoutTimer.Elapsed
        Exit Sub
    End Sub

    ''' <summary>
    ''' Runs on its own thread. DownloadURL1 to DownloadURL7 follow the same steps for their own
    ''' slot.
    ''' </summary>
    Public Sub DownloadURL0()
        Dim MyWebClient As New WebClient()
        'Download the data.
        Dim uri As String = URL0
        Dim myByteArray() As Byte
        Dim index As Short = 0
        ' Clears this slot's entry before the request, so a failed or empty download leaves it
        ' empty instead of holding the previous reply.
        rtsINET_Data(index) = ""
        Try
            ' Blocks this worker thread until the whole response body has arrived. Any network or
            ' HTTP error jumps to the empty Catch, so ParseWebControlData is skipped.
            myByteArray = MyWebClient.DownloadData(uri)
            ' Decoding as ASCII turns each non-ASCII byte into a question mark.
            Dim StrData As String = Encoding.ASCII.GetString(myByteArray)
            If StrData <> "" Then
                Dim url As String = Mid(uri, 8)
                ParseWebControlData(url, StrData)
            End If
        Catch
        Finally

        End Try

    End Sub

    Public Sub DownloadURL1()
        Dim MyWebClient As New WebClient()
        'Download the data.
        Dim uri As String = URL1
        Dim myByteArray() As Byte
        Dim index As Short = 1
        rtsINET_Data(index) = ""
        Try
            myByteArray = MyWebClient.DownloadData(uri)
            Dim StrData As String = Encoding.ASCII.GetString(myByteArray)
            If StrData <> "" Then
                Dim url As String = Mid(uri, 8)
                ParseWebControlData(url, StrData)
            End If
        Catch
        Finally
        End Try

    End Sub

    Public Sub DownloadURL2()
        Dim MyWebClient As New WebClient()
        'Download the data.
        Dim uri As String = URL2
        Dim myByteArray() As Byte
        Dim index As Short = 2
        rtsINET_Data(index) = ""
        Try
            myByteArray = MyWebClient.DownloadData(uri)
            Dim StrData As String = Encoding.ASCII.GetString(myByteArray)
            If StrData <> "" Then
                Dim url As String = Mid(uri, 8)
                ParseWebControlData(url, StrData)
            End If
        Catch
        Finally
        End Try

    End Sub

    Public Sub DownloadURL3()
        Dim MyWebClient As New WebClient()
        'Download the data.
        Dim uri As String = URL3
        Dim myByteArray() As Byte
        Dim index As Short = 3
        rtsINET_Data(index) = ""
        Try
            myByteArray = MyWebClient.DownloadData(uri)
            Dim StrData As String = Encoding.ASCII.GetString(myByteArray)
            If StrData <> "" Then
                Dim url As String = Mid(uri, 8)
                ParseWebControlData(url, StrData)
            End If
        Catch
        Finally
        End Try

    End Sub
    Public Sub DownloadURL4()
        Dim MyWebClient As New WebClient()
        'Download the data.
        Dim uri As String = URL4
        Dim myByteArray() As Byte
        Dim index As Short = 4
        rtsINET_Data(index) = ""
        Try
            myByteArray = MyWebClient.DownloadData(uri)
            Dim StrData As String = Encoding.ASCII.GetString(myByteArray)
            If StrData <> "" Then
                Dim url As String = Mid(uri, 8)
                ParseWebControlData(url, StrData)
            End If
        Catch
        Finally
        End Try

    End Sub

    Public Sub DownloadURL5()
        Dim MyWebClient As New WebClient()
        'Download the data.
        Dim uri As String = URL5
        Dim myByteArray() As Byte
        Dim index As Short = 5
        rtsINET_Data(index) = ""
        Try
            myByteArray = MyWebClient.DownloadData(uri)

            Dim StrData As String = Encoding.ASCII.GetString(myByteArray)
            If StrData <> "" Then
                Dim url As String = Mid(uri, 8)
                ParseWebControlData(url, StrData)
            End If
        Catch
        Finally
        End Try


    End Sub

    Public Sub DownloadURL6()
        Dim MyWebClient As New WebClient()
        'Download the data.
        Dim uri As String = URL6
        Dim myByteArray() As Byte
        Dim index As Short = 6
        rtsINET_Data(index) = ""
        Try
            myByteArray = MyWebClient.DownloadData(uri)
            Dim StrData As String = Encoding.ASCII.GetString(myByteArray)

            If StrData <> "" Then
                Dim url As String = Mid(uri, 8)
                ParseWebControlData(url, StrData)
            End If
        Catch
        Finally
        End Try

        Exit Sub
    End Sub

    Public Sub DownloadURL7()
        Dim MyWebClient As New WebClient()
        'Download the data.
        Dim uri As String = URL7
        Dim myByteArray() As Byte
        Dim index As Short = 7
        rtsINET_Data(index) = ""
        Try
            myByteArray = MyWebClient.DownloadData(uri)
            Dim StrData As String = Encoding.ASCII.GetString(myByteArray)
            If StrData <> "" Then
                Dim url As String = Mid(uri, 8)
                ParseWebControlData(url, StrData)
            End If
        Catch
        Finally
        End Try

        Exit Sub
    End Sub

    ''' <summary>
    ''' Unlike slots 0 to 7, this does not clear rtsINET_Data and passes only the host part of the
    ''' URL to the parser.
    ''' </summary>
    Public Sub DownloadURL8()
        'dummy thread
        Dim i, pstart As Short
        Dim MyWebClient As New WebClient()
        Dim index As Short = 8
        Dim uri As String = URL8
        Dim myByteArray() As Byte
        ' Checks the flag again because this method can also be called directly, bypassing GetURL.
        If gDisconnect = True Then Exit Sub
        Try
            myByteArray = MyWebClient.DownloadData(uri)
            Dim StrData As String = Encoding.ASCII.GetString(myByteArray)
            If StrData <> "" Then
                pstart = InStr(uri, "//")
                If pstart > 0 Then
                    pstart = pstart + 2
                    i = InStr((pstart), uri, "/")
                    If i > 0 Then
                        Dim url As String = Mid(uri, pstart, i - pstart)
                        ParseWebControlData(url, StrData)
                    End If
                End If
            End If
        Catch ex As Exception
            uri = uri
        Finally
        End Try


        Exit Sub
    End Sub

End Class
