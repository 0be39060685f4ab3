''' <summary>
''' A short example host: does the host's part for devUC.Device and no more. It loads the UC server
''' stand-in from a data file, builds the configuration packet from Key=Value arguments, hands the
''' device a Translation and its window (and with Session=host its own Session), calls Initialize
''' and Load, prints every event, and runs standard-input lines Method|arg|arg on the device.
''' </summary>
Public Class Host
    Inherits Form

    Private WithEvents m_Device As devUC.Device
    Private m_Config As New dbPacket("Configuration")

    Public Shared Sub Main(ByVal Args() As String)
        Dim DataFile As String = ""
        Dim Config As New dbPacket("Configuration")
        For Each Arg As String In Args
            If Arg.StartsWith("-") Then Continue For
            Dim Pair() As String = Arg.Split(New Char() {"="c}, 2)
            If Pair.Length = 1 Then
                DataFile = Arg
            ElseIf UCase(Pair(0)) = "NAME" Then
                Config.Rename(Pair(1))
            Else
                Config.Value(Pair(0)) = Pair(1)
            End If
        Next
        Server.Load(DataFile)
        Application.Run(New Host With {.m_Config = Config, .Text = "UCHost", .ShowInTaskbar = False})
    End Sub

    Private Sub Host_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        m_Device = New devUC.Device
        If UCase(m_Config.Value("Session")) = "HOST" Then
            Dim HostSession As New Session
            Print("CONNECT " & HostSession.AutoConnect(m_Config.Value("Server"), "UCHost", m_Config.Value("User"), m_Config.Value("Password"), "Client").ToString)
            m_Device.SetProperty("SESSION", HostSession)
        End If
        m_Device.SetProperty("TRANSLATION", New Translation)
        m_Device.SetProperty("INVOKEFORM", Me)
        m_Device.Initialize(m_Config)
        Print("LOAD " & m_Device.Load().Packet.OuterXml)
        Dim Reader As New Threading.Thread(AddressOf ReadCommands) With {.IsBackground = True}
        Reader.Start()
    End Sub

    ''' <summary>Runs each standard-input line on the window's thread; "quit" or the end closes.</summary>
    Private Sub ReadCommands()
        Do
            Dim Line As String = Console.ReadLine()
            If Line Is Nothing OrElse Trim(Line) = "quit" Then Exit Do
            If Len(Trim(Line)) > 0 Then Invoke(New Action(Of String)(AddressOf RunCommand), Line)
        Loop
        Invoke(New Action(Sub()
                              m_Device.Unload()
                              Close()
                          End Sub))
    End Sub

    Private Sub RunCommand(ByVal Line As String)
        Dim Parts() As String = Line.Split("|"c)
        Dim Args(Parts.Length - 2) As Object
        For i As Integer = 1 To Parts.Length - 1
            Args(i - 1) = Argument(Parts(i))
        Next
        Try
            Dim Result As Object = CallByName(m_Device, Parts(0), CallType.Method, Args)
            If TypeOf Result Is dbResult Then Result = DirectCast(Result, dbResult).Packet
            Print("RESULT " & If(TypeOf Result Is dbPacket, DirectCast(Result, dbPacket).OuterXml, If(Result, "~").ToString()))
        Catch ex As Exception
            Print("ERROR " & If(ex.InnerException, ex).Message)
        End Try
    End Sub

    ''' <summary>{k=v,...} is a packet, {} an empty one, ~ Nothing; the rest is text.</summary>
    Private Shared Function Argument(ByVal sText As String) As Object
        If sText = "~" Then Return Nothing
        If sText.StartsWith("{") AndAlso sText.EndsWith("}") Then Return New dbPacket("Packet", Mid(sText, 2, Len(sText) - 2))
        Return sText
    End Function

    Private Shared Sub Print(ByVal sLine As String)
        SyncLock GetType(Host)
            Console.WriteLine(sLine)
        End SyncLock
    End Sub

    Private Sub m_Device_DeviceEvent(Vars As dbPacket) Handles m_Device.DeviceEvent
        Print("EVENT " & Vars.OuterXml)
    End Sub

    Private Sub m_Device_PeerEvent(Vars As dbPacket) Handles m_Device.PeerEvent
        Print("EVENT " & Vars.OuterXml)
    End Sub

    Private Sub m_Device_PendingEvent(Result As dbResult) Handles m_Device.PendingEvent
        Print("EVENT " & Result.Packet.OuterXml)
    End Sub
End Class
