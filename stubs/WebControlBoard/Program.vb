' Starts the WebControl board stand-in: WebControlBoard.exe address port xml|html
Module Program

    Sub Main(ByVal args() As String)
        Dim oBoard As New Board(args(0), CInt(args(1)), args(2))
        oBoard.Start()
        Console.WriteLine("WebControl board stand-in (" & args(2) & ") on " & args(0) & ":" & args(1))
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

End Module
