''' <summary>
''' One call leg of this device as a packet: the server's connection values plus HostId, the server's
''' connection id the events are keyed by, and State.
''' </summary>
Public Class Connection
    Inherits dbPacket

    Public Sub New()
        MyBase.New("Connection")
    End Sub

    Public Sub New(ByVal Vars As dbPacket)
        MyBase.New("Connection")
        CopyFrom(Vars)
    End Sub

    Public Property HostId() As String
        Get
            Return CStr(Value("HostId"))
        End Get
        Set(ByVal value As String)
            Me.Value("HostId") = value
        End Set
    End Property

    Public Property State() As String
        Get
            Return CStr(Value("State"))
        End Get
        Set(ByVal value As String)
            Me.Value("State") = value
        End Set
    End Property
End Class
