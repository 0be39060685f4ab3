Imports UCClient
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Public Class ConfigControl
    Friend m_Device As Device = Nothing
    Private m_Config As New dbPacket
    Private udp As UdpClient
    Public Delegate Sub Udp_Set_Delegate(ByVal sAddress As String) 'Matches the signiture of the "set" sub.

    Private Sub setServerDetect_Click(sender As Object, e As EventArgs) Handles setServerDetect.Click
        On Error GoTo ErrHandler

        ' A socket still waiting from an earlier click is closed, which ends its wait.
        If udp IsNot Nothing Then udp.Close()
        udp = New UdpClient
        Dim sendBytes As Byte() = Encoding.Unicode.GetBytes("<packet><command>FindServer</command></packet>")
        ' The request is UTF-16 text sent to the configured detect address, by default every host on
        ' the local network.
        udp.Send(sendBytes, sendBytes.Length, m_Config.Value("DetectAddress", "255.255.255.255"), 21059)
        ' The wait runs on a pool thread so the panel stays responsive if no server answers.
        Threading.ThreadPool.QueueUserWorkItem(New Threading.WaitCallback(AddressOf Udp_Async), Nothing) 'This just tells it which method to use to create the thread.
        Exit Sub

ErrHandler:
        Common.DealError(Err.Description & " @ frmConfig.setServerDetect_Click")
        Resume Next
    End Sub

    Public Sub Udp_Async(ByVal state As Object) 'This runs on the worker thread and awaits an answer.
        On Error GoTo ErrHandler

        Dim RemoteIpEndPoint As Net.IPEndPoint = Nothing
        ' Receive blocks until a datagram reaches the socket that sent the broadcast and fills
        ' RemoteIpEndPoint with the sender, so only the first reply is used.
        Dim receiveBytes As Byte() = udp.Receive(RemoteIpEndPoint)
        Dim returnData As String = Encoding.Unicode.GetString(receiveBytes)
        ' Controls may only be changed on their own thread, so BeginInvoke passes the sender's
        ' address, not the reply text, to Udp_Set.
        Me.BeginInvoke(New Udp_Set_Delegate(AddressOf Udp_Set), RemoteIpEndPoint.Address.ToString) 'We send back to the "set" sub with the results.
        Exit Sub

ErrHandler:
        Common.DealError(Err.Description & " @ frmConfig.Udp_Async")
        Resume Next
    End Sub

    Public Sub Udp_Set(ByVal sAddress As String) 'This just sets the value of the textbox.
        On Error GoTo ErrHandler

        setServer.Text = sAddress
        Exit Sub

ErrHandler:
        Common.DealError(Err.Description & " @ frmConfig.Udp_Set")
        Resume Next
    End Sub

    Public Function GetValues() As dbPacket
        On Error GoTo ErrHandler

        m_Config = New dbPacket
        m_Config.Value("Server", True) = Trim(setServer.Text)
        m_Config.Value("Device", True) = Trim(setDeviceAddress.Text)

        Return m_Config

ErrHandler:
        Common.DealError(Err.Description & " @ devOutlook.ConfigControl_GetValues")
        Resume Next
    End Function

    Public Sub SetValues(ByVal _Config As dbPacket)
        On Error GoTo ErrHandler

        ' m_Device must be assigned before this is called.
        SLabel.Text = m_Device.QT("Ser&ver:", True, "", "")
        ELabel.Text = m_Device.QT("E&xtension:", True, "", "")
        m_Config = _Config
        ' A missing packet is replaced with an empty one so the reads below still run.
        If m_Config Is Nothing Then m_Config = New dbPacket
        setServer.Text = CStr(m_Config.Value("Server", Nothing))
        setDeviceAddress.Text = CStr(m_Config.Value("Device", Nothing))
        Exit Sub

ErrHandler:
        Common.DealError(Err.Description & " @ devOutlook.ConfigControl_SetValues")
        Resume Next
    End Sub
End Class
