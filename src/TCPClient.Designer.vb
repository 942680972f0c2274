Partial Friend Class TCPClient
    Inherits System.Windows.Forms.Form

    Private WithEvents TimeoutTimer As System.Timers.Timer

End Class
