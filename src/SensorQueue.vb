''' <summary>
''' Holds one queued request against a sensor: the host address, target channel, value to send,
''' retry count and request type. All of these are plain read-write properties with no checks and no
''' defaults beyond the language's zero and Nothing.
''' </summary>
Friend Class SensorQueue

    Private sHostIP As String
    ''' <summary>
    ''' Typed Object, so it can carry any value; nothing here checks it against the channel's
    ''' function type.
    ''' </summary>
    Private vValue As Object
    Private iChannel As Short
    ''' <summary>
    ''' Starts at 0 and changes only through the Retry setter.
    ''' </summary>
    Private iRetry As Short
    Private iRequestType As Short
    ''' <summary>
    ''' Holds a reference to the Sensor, so changes made through it show on that same Sensor object.
    ''' </summary>
    Private oSensor As Sensor

    Public Property Sensor() As Sensor
        Get
            Return oSensor
        End Get
        Set(ByVal Value As Sensor)
            oSensor = Value
        End Set
    End Property

    Public Property HostIP() As String
        Get
            Return sHostIP
        End Get
        Set(ByVal Value As String)
            sHostIP = Value
        End Set
    End Property

    Public Property Value() As Object
        Get
            Return vValue
        End Get
        Set(ByVal Value As Object)
            vValue = Value
        End Set
    End Property

    Public Property Channel() As Short
        Get
            Return iChannel
        End Get
        Set(ByVal Value As Short)
            iChannel = Value
        End Set
    End Property

    Public Property Retry() As Short
        Get
            Return iRetry
        End Get
        Set(ByVal Value As Short)
            iRetry = Value
        End Set
    End Property

    Public Property RequestType() As Short
        Get
            Return iRequestType
        End Get
        Set(ByVal Value As Short)
            iRequestType = Value
        End Set
    End Property

End Class

''' <summary>
''' The values of SensorQueue.RequestType: GetSensorData polls the host on Polling and drives an
''' output on 1. A heartbeat is a poll.
''' </summary>
Friend Enum RequestTypes As Short
    Polling = 0
    HeartBeat = 0
End Enum
