' Telephony, agent and messaging commands of a device. Each public command checks its arguments,
' looks up the connection it needs with GetConnection and then calls SendCommand. SendCommand
' builds one packet with Command, Entity, Id and up to four named fields, sends it over m_Session
' and returns at once with a PENDING result. The caller matches that result's PendingId with the
' session's later reply. Every method that handles errors logs through DealError and carries on at
' the next statement. m_Session_AsyncEvent turns session events into device events.
Imports System.Runtime.InteropServices
Imports UCClient
Imports System.ComponentModel

Partial Public Class Device
    Implements UCClient.Interfaces.IDevice
    Implements UCClient.Interfaces.IDeviceAll




    ''' <summary>
    ''' When m_DevTelephony is set, the whole call is handed to it and none of the checks below run.
    ''' Otherwise a successful send yields PENDING, with the chosen NewConnectionId added to the
    ''' result packet.
    ''' </summary>
    Public Function MakeCall(ByVal sNumber As String, Optional ByVal sCustom As String = "") As dbResult Implements Interfaces.IDeviceTelephony.MakeCall
        On Error GoTo localError

        If Not m_DevTelephony Is Nothing Then
            Return m_DevTelephony.MakeCall(sNumber, sCustom)
        End If

        ' The id is made here, before anything is sent, so the same value travels in the command
        ' and comes back in the result. The caller then knows the new call's id before any reply
        ' arrives.
        Dim sConnectionId As String = GetGuid(False)
        If Len(sNumber) = 0 Then
            Return New dbResult("FAILURE", "NODESTINATION")
        End If

        ' A destination carrying this site's intersite prefix is reduced to the bare number.
        ' Example: with m_Intersite "12" and sNumber "12-3456", Left(sNumber, 3) is "12-", so
        ' sNumber becomes Mid(sNumber, 4), which is "3456".
        If Left(sNumber, Len(m_Intersite) + 1) = m_Intersite + "-" Then
            sNumber = Mid(sNumber, Len(m_Intersite) + 2)
        End If

        Dim rc As UCClient.dbResult = SendCommand("MakeCall", "", "Destination", sNumber, "NewConnectionId", sConnectionId, "Custom", sCustom)
        ' Early failures from SendCommand, such as NOSESSION or NOTREADY, fail this test, so only
        ' a sent command gets the connection id added.
        If rc.Success Or rc.Pending Then
            rc.Packet("NewConnectionId") = sConnectionId
        End If

        Return rc

localError:
        ' The logged text carries the destination for tracing; execution then resumes at the
        ' statement after the one that failed.
        DealError(Err.Description + " @ devUC.MakeCall(" + sNumber + ")")
        Resume Next
    End Function
    ''' <summary>
    ''' Overridable device feature command. An empty code is refused with NODESTINATION. SendCommand
    ''' sends it with Entity DEVICE and this device's Id, plus the code and state.
    ''' </summary>
    Public Overridable Function Feature(ByVal sCode As String, ByVal sState As String) As dbResult
        On Error GoTo localError

        If Len(sCode) = 0 Then
            Return New dbResult("FAILURE", "NODESTINATION")
        End If

        Return SendCommand("Feature", "", "Feature", sCode, "State", sState)

localError:
        DealError(Err.Description + " @ Feature(" + sCode + ")")
        Resume Next
    End Function
    ''' <summary>
    ''' No argument checks are made here, so empty values reach the session as they are. The PIN is
    ''' sent in the packet, but only the agent goes into the error log.
    ''' </summary>
    Public Function AgentLogin(ByVal sAgent As String, ByVal sGroup As String, ByVal sPassword As String) As UCClient.dbResult
        On Error GoTo localError

        Return SendCommand("AgentLogin", "", "Agent", sAgent, "AcdGroup", sGroup, "PIN", sPassword)

localError:
        DealError(Err.Description + " @ AgentLogin(" + sAgent + ")")
        Resume Next
    End Function
    ''' <summary>
    ''' Sent as a DEVICE command, because SendCommand maps "AgentState" to the device entity.
    ''' </summary>
    Public Function AgentChangeState(ByVal sAgent As String, ByVal sState As String) As UCClient.dbResult
        On Error GoTo localError

        Return SendCommand("AgentState", "", "Agent", sAgent, "AgentState", sState)

localError:
        DealError(Err.Description + " @ AgentChangeState(" + sAgent + ")")
        Resume Next
    End Function
    ''' <summary>
    ''' Logs the agent out of the given group; like AgentLogin, it does no local validation.
    ''' </summary>
    Public Function AgentLogout(ByVal sAgent As String, ByVal sGroup As String) As UCClient.dbResult
        On Error GoTo localError

        Return SendCommand("AgentLogout", "", "Agent", sAgent, "AcdGroup", sGroup)

localError:
        DealError(Err.Description + " @ AgentLogout(" + sAgent + ")")
        Resume Next
    End Function
    ''' <summary>
    ''' Picks up the given destination as a DEVICE command, so no connection lookup is done.
    ''' </summary>
    Public Function Pickup(ByVal sNumber As String) As dbResult
        On Error GoTo localError

        If Len(sNumber) = 0 Then
            Return New dbResult("FAILURE", "NODESTINATION")
        End If


        Return SendCommand("Pickup", "", "Destination", sNumber)

localError:
        DealError(Err.Description + " @ Pickup(" + sNumber + ")")
        Resume Next
    End Function
    ''' <summary>
    ''' GetConnection is asked for the connection with "Ringing"; Nothing from it means NOENTITY and
    ''' nothing is sent.
    ''' </summary>
    Public Function Answer(ByVal ConnectionId As String) As dbResult
        On Error GoTo localError

        If Len(ConnectionId) = 0 Then
            Return New dbResult("FAILURE", "MISSINGPARAMETER")
        End If


        Dim Conn As Connection
        Conn = GetConnection(ConnectionId, "Ringing")
        If Conn Is Nothing Then
            Return New dbResult("FAILURE", "NOENTITY")
        End If

        Dim rc As dbResult
        ' A connection flagged Additional is not answered in place. It is deflected to this
        ' device's own configured number, m_Config("Device").
        If IsTrue(Conn("Additional")) Then
            rc = SendCommand("Deflect", ConnectionId, "Destination", m_Config("Device"))
        Else
            rc = SendCommand("Answer", ConnectionId)
        End If

        Return rc

localError:
        DealError(Err.Description + " @ Answer")
        Resume Next
    End Function
    ''' <summary>
    ''' Only a connection that GetConnection returns for "Connected" can be hung up; otherwise
    ''' NOENTITY is returned without contacting the session.
    ''' </summary>
    Public Function Hangup(ByVal ConnectionId As String) As dbResult
        On Error GoTo localError

        If Len(ConnectionId) = 0 Then
            Return New dbResult("FAILURE", "MISSINGPARAMETER")
        End If


        Dim Conn As Connection
        Conn = GetConnection(ConnectionId, "Connected")
        If Conn Is Nothing Then
            Return New dbResult("FAILURE", "NOENTITY")
        End If

        Return SendCommand("Hangup", ConnectionId)

localError:
        DealError(Err.Description + " @ Hangup")
        Resume Next
    End Function
    ''' <summary>
    ''' Same pattern as Hangup: the connection must be found as "Connected" before Hold is sent.
    ''' </summary>
    Public Function Hold(ByVal ConnectionId As String) As dbResult
        On Error GoTo localError

        If Len(ConnectionId) = 0 Then
            Return New dbResult("FAILURE", "MISSINGPARAMETER")
        End If


        Dim Conn As Connection
        Conn = GetConnection(ConnectionId, "Connected")
        If Conn Is Nothing Then
            Return New dbResult("FAILURE", "NOENTITY")
        End If

        Return SendCommand("Hold", ConnectionId)

localError:
        DealError(Err.Description + " @ Hold")
        Resume Next
    End Function
    ''' <summary>
    ''' The reverse of Hold, so the lookup asks for "Held" instead of "Connected".
    ''' </summary>
    Public Function Unhold(ByVal ConnectionId As String) As dbResult
        On Error GoTo localError

        If Len(ConnectionId) = 0 Then
            Return New dbResult("FAILURE", "MISSINGPARAMETER")
        End If


        Dim Conn As Connection
        Conn = GetConnection(ConnectionId, "Held")
        If Conn Is Nothing Then
            Return New dbResult("FAILURE", "NOENTITY")
        End If

        Return SendCommand("Unhold", ConnectionId)

localError:
        DealError(Err.Description + " @ Unhold")
        Resume Next
    End Function
    ''' <summary>
    ''' Both the connection id and a destination are required. The number is passed on unfiltered,
    ''' unlike TransferVM, Deflect and SetupConference.
    ''' </summary>
    Public Function TransferBlind(ByVal ConnectionId As String, ByVal Number As String) As dbResult
        On Error GoTo localError

        If Len(ConnectionId) = 0 Then
            Return New dbResult("FAILURE", "MISSINGPARAMETER")
        End If

        If Len(Number) = 0 Then
            Return New dbResult("FAILURE", "NODESTINATION")
        End If


        Dim Conn As Connection
        Conn = GetConnection(ConnectionId, "Connected")
        If Conn Is Nothing Then
            Return New dbResult("FAILURE", "NOENTITY")
        End If

        ' Records which connection is being transferred, in the shared m_TempXfer. SetupTransfer
        ' writes the same field, so the latest transfer attempt wins.
        m_TempXfer = ConnectionId

        Return SendCommand("TransferBlind", ConnectionId, "Destination", Number)

localError:
        DealError(Err.Description + " @ TransferBlind(" + Number + ")")
        Resume Next
    End Function
    ''' <summary>
    ''' The voicemail destination is reduced with DigitsOnly before sending.
    ''' </summary>
    Public Function TransferVM(ByVal ConnectionId As String, ByVal Number As String) As dbResult
        On Error GoTo localError

        If Len(ConnectionId) = 0 Then
            Return New dbResult("FAILURE", "MISSINGPARAMETER")
        End If

        If Len(Number) = 0 Then
            Return New dbResult("FAILURE", "NODESTINATION")
        End If


        Dim Conn As Connection
        Conn = GetConnection(ConnectionId, "Connected")
        If Conn Is Nothing Then
            Return New dbResult("FAILURE", "NOENTITY")
        End If


        Return SendCommand("TransferVM", ConnectionId, "Destination", DigitsOnly(Number, False))

localError:
        DealError(Err.Description + " @ TransferVM(" + Number + ")")
        Resume Next
    End Function
    ''' <summary>
    ''' Deflect works on an incoming call, so the lookup asks for "Ringing". The destination is
    ''' reduced to digits.
    ''' </summary>
    Public Function Deflect(ByVal ConnectionId As String, ByVal Number As String) As dbResult
        On Error GoTo localError

        If Len(ConnectionId) = 0 Then
            Return New dbResult("FAILURE", "MISSINGPARAMETER")
        End If

        If Len(Number) = 0 Then
            Return New dbResult("FAILURE", "NODESTINATION")
        End If


        Dim Conn As Connection
        Conn = GetConnection(ConnectionId, "Ringing")
        If Conn Is Nothing Then
            Return New dbResult("FAILURE", "NOENTITY")
        End If

        Return SendCommand("Deflect", ConnectionId, "Destination", DigitsOnly(Number, False))

localError:
        DealError(Err.Description + " @ Deflect(" + Number + ")")
        Resume Next
    End Function
    ''' <summary>
    ''' Starts a consultation transfer. m_TempXfer is set, as in TransferBlind, and the number is
    ''' sent as given.
    ''' </summary>
    Public Function SetupTransfer(ByVal ConnectionId As String, ByVal Number As String) As dbResult Implements Interfaces.IDeviceTelephony.SetupTransfer
        On Error GoTo localError

        If Len(ConnectionId) = 0 Then
            Return New dbResult("FAILURE", "MISSINGPARAMETER")
        End If

        If Len(Number) = 0 Then
            Return New dbResult("FAILURE", "NODESTINATION")
        End If


        Dim Conn As Connection
        Conn = GetConnection(ConnectionId, "Connected")
        If Conn Is Nothing Then
            Return New dbResult("FAILURE", "NOENTITY")
        End If

        m_TempXfer = ConnectionId

        Return SendCommand("SetupTransfer", ConnectionId, "Destination", Number)

localError:
        DealError(Err.Description + " @ SetupTransfer(" + Number + ")")
        Resume Next
    End Function
    ''' <summary>
    ''' Like SetupTransfer, but the destination is reduced to digits and m_TempXfer is left
    ''' untouched.
    ''' </summary>
    Public Function SetupConference(ByVal ConnectionId As String, ByVal Number As String) As dbResult
        On Error GoTo localError

        If Len(ConnectionId) = 0 Then
            Return New dbResult("FAILURE", "MISSINGPARAMETER")
        End If

        If Len(Number) = 0 Then
            Return New dbResult("FAILURE", "NODESTINATION")
        End If


        Dim Conn As Connection
        Conn = GetConnection(ConnectionId, "Connected")
        If Conn Is Nothing Then
            Return New dbResult("FAILURE", "NOENTITY")
        End If

        Return SendCommand("SetupConference", ConnectionId, "Destination", DigitsOnly(Number, False))

localError:
        DealError(Err.Description + " @ SetupConference(" + Number + ")")
        Resume Next
    End Function
    ''' <summary>
    ''' The original call is expected to be on hold, so the lookup passes "Held,HeldXfer". ConsultId
    ''' is not checked and may be empty.
    ''' </summary>
    Public Function TransferCancel(ByVal ConnectionId As String, ByVal ConsultId As String) As dbResult
        On Error GoTo localError

        If Len(ConnectionId) = 0 Then
            Return New dbResult("FAILURE", "MISSINGPARAMETER")
        End If

        Dim Conn As Connection
        Conn = GetConnection(ConnectionId, "Held,HeldXfer")
        If Conn Is Nothing Then
            Return New dbResult("FAILURE", "NOENTITY")
        End If

        Return SendCommand("TransferCancel", ConnectionId, "ConsultId", ConsultId)

localError:
        DealError(Err.Description + " @ TransferCancel")
        Resume Next
    End Function

    ''' <summary>
    ''' Unlike TransferCancel, both ids are required, because the session must know which
    ''' consultation call to join.
    ''' </summary>
    Public Function TransferComplete(ByVal ConnectionId As String, ByVal ConsultId As String) As dbResult
        On Error GoTo localError

        If Len(ConnectionId) = 0 Then
            Return New dbResult("FAILURE", "MISSINGPARAMETER")
        End If

        If Len(ConsultId) = 0 Then
            Return New dbResult("FAILURE", "MISSINGPARAMETER")
        End If

        Dim Conn As Connection
        Conn = GetConnection(ConnectionId, "Held,HeldXfer")
        If Conn Is Nothing Then
            Return New dbResult("FAILURE", "NOENTITY")
        End If

        Return SendCommand("TransferComplete", ConnectionId, "ConsultId", ConsultId)

localError:
        DealError(Err.Description + " @ TransferComplete")
        Resume Next
    End Function
    ''' <summary>
    ''' Same checks as TransferComplete; only the command name differs.
    ''' </summary>
    Public Function ConferenceComplete(ByVal ConnectionId As String, ByVal ConsultId As String) As dbResult
        On Error GoTo localError

        If Len(ConnectionId) = 0 Then
            Return New dbResult("FAILURE", "MISSINGPARAMETER")
        End If

        If Len(ConsultId) = 0 Then
            Return New dbResult("FAILURE", "MISSINGPARAMETER")
        End If


        Dim Conn As Connection
        Conn = GetConnection(ConnectionId, "Held,HeldXfer")
        If Conn Is Nothing Then
            Return New dbResult("FAILURE", "NOENTITY")
        End If

        Return SendCommand("ConferenceComplete", ConnectionId, "ConsultId", ConsultId)

localError:
        DealError(Err.Description + " @ ConferenceComplete")
        Resume Next
    End Function
    ''' <summary>
    ''' The text is read from the packet before the destination check, but the checks still run in
    ''' order: NODESTINATION comes first, then MISSINGPARAMETER for empty text.
    ''' </summary>
    Public Function SendMessage(ByVal Destination As String, ByVal Packet As dbPacket) As dbResult
        On Error GoTo localError

        Dim sText As String = Packet("Text")
        If Len(Destination) = 0 Then
            Return New dbResult("FAILURE", "NODESTINATION")
        End If

        If Len(sText) = 0 Then
            Return New dbResult("FAILURE", "MISSINGPARAMETER")
        End If


        ' The field names use the Values\ path form. ThreadMessageId and ReplyAddress are copied
        ' even when empty, because SendCommand only skips a pair whose name is empty.
        Return SendCommand("CreateAndSend", _
                    "", _
                    "Values\Destination", Destination, _
                    "Values\Body", sText, _
                    "Values\ThreadMessageId", Packet("ThreadMessageId"), _
                    "Values\ReplyAddress", Packet("ReplyAddress"))

localError:
        DealError(Err.Description + " @ SendMessage")
        Resume Next
    End Function
    ''' <summary>
    ''' Both the connection id and the digits must be non-empty, and the connection must be found as
    ''' "Connected".
    ''' </summary>
    Public Function SendDTMF(ByVal ConnectionId As String, ByVal DTMF As String) As dbResult
        On Error GoTo localError

        If Len(ConnectionId) = 0 Then
            Return New dbResult("FAILURE", "MISSINGPARAMETER")
        End If

        If Len(DTMF) = 0 Then
            Return New dbResult("FAILURE", "MISSINGPARAMETER")
        End If

        Dim Conn As Connection
        Conn = GetConnection(ConnectionId, "Connected")
        If Conn Is Nothing Then
            Return New dbResult("FAILURE", "NOENTITY")
        End If

        Return SendCommand("SendDTMF", ConnectionId, "DTMF", DTMF)

localError:
        DealError(Err.Description + " @ SendDTMF")
        Resume Next
    End Function

    ''' <summary>
    ''' Recording start is refused locally; the session is never contacted.
    ''' </summary>
    Public Function RecordStart(ByVal ConnectionId As String, ByVal Filename As String) As dbResult
        Return New dbResult("FAILURE", "COMMANDNOTSUPPORTED")
    End Function
    ''' <summary>
    ''' Same fixed refusal as RecordStart.
    ''' </summary>
    Public Function RecordStop(ByVal ConnectionId As String) As dbResult
        Return New dbResult("FAILURE", "COMMANDNOTSUPPORTED")
    End Function

    ''' <summary>
    ''' Besides the connection id, the CallId stored on the connection record is sent. The log tag
    ''' reads "Accounts" rather than this class's name.
    ''' </summary>
    Public Function RecordResume(ByVal ConnectionId As String) As dbResult
        On Error GoTo localError

        If Len(ConnectionId) = 0 Then
            Return New dbResult("FAILURE", "MISSINGPARAMETER")
        End If

        Dim Conn As Connection
        Conn = GetConnection(ConnectionId, "Connected")
        If Conn Is Nothing Then
            Return New dbResult("FAILURE", "NOENTITY")
        End If

        Return SendCommand("RecordResume", ConnectionId, "CallId", Conn("CallId"))

localError:
        DealError(Err.Description & "  @  Accounts.RecordResume")
        Resume Next
    End Function
    ''' <summary>
    ''' Mirrors RecordResume with the suspend command.
    ''' </summary>
    Public Function RecordSuspend(ByVal ConnectionId As String) As dbResult
        On Error GoTo localError

        If Len(ConnectionId) = 0 Then
            Return New dbResult("FAILURE", "MISSINGPARAMETER")
        End If

        Dim Conn As Connection
        Conn = GetConnection(ConnectionId, "Connected")
        If Conn Is Nothing Then
            Return New dbResult("FAILURE", "NOENTITY")
        End If

        Return SendCommand("RecordSuspend", ConnectionId, "CallId", Conn("CallId"))

localError:
        DealError(Err.Description & "  @  Accounts.RecordSuspend")
        Resume Next
    End Function
#Region "Send to Session"
    ''' <summary>
    ''' Central sender. Up to four name/value pairs become packet fields. The result is never the
    ''' session's answer: a sent command yields PENDING with a PendingId, and the reply must be
    ''' matched to it later.
    ''' </summary>
    Private Function SendCommand(ByVal sCommand As String, ByVal ConnectionId As String, _
                                Optional ByVal n1 As String = "", Optional ByVal p1 As Object = Nothing, _
                                Optional ByVal n2 As String = "", Optional ByVal p2 As Object = Nothing, _
                                Optional ByVal n3 As String = "", Optional ByVal p3 As Object = Nothing, _
                                Optional ByVal n4 As String = "", Optional ByVal p4 As Object = Nothing) As UCClient.dbResult
        On Error GoTo localError

        Dim Packet As dbPacket = New dbPacket("Packet")

        ' The checks run in order: device, then session, then connection state. Each failure
        ' returns before any packet field is set.
        If m_Device Is Nothing Then
            Return New dbResult("FAILURE", "NOENTITY")
        End If

        If m_Session Is Nothing Then
            Return New UCClient.dbResult("FAILURE", "NOSESSION")
        End If

        If Not m_Session.Connected Then
            Return New dbResult("FAILURE", "NOTREADY")
        End If


        Packet.Value("Command") = sCommand
        ' UCase makes the match case-insensitive. For example, "MakeCall" gets Entity DEVICE with
        ' m_Device.Id, "CreateAndSend" gets MESSAGE with no Id, and "Hangup" falls to CONNECTION
        ' with the given ConnectionId.
        Select Case UCase(sCommand)
            Case "MAKECALL", "FASTCALL", "FEATURE", "RESET", "PICKUP", "AGENTLOGIN", "AGENTLOGOUT", "AGENTSTATE"
                Packet.Value("Entity") = "DEVICE"
                Packet.Value("Id") = m_Device.Id

            Case "CREATEANDSEND", "SEND"
                Packet.Value("Entity") = "MESSAGE"

            Case Else
                Packet.Value("Entity") = "CONNECTION"
                Packet.Value("Id") = ConnectionId

        End Select


        ' A pair is written only when its name is non-empty, so unused optional slots add nothing.
        ' A non-empty name with a Nothing value is still written.
        If Len(n1) > 0 Then
            Packet.Value(n1) = p1
        End If

        If Len(n2) > 0 Then
            Packet.Value(n2) = p2
        End If

        If Len(n3) > 0 Then
            Packet.Value(n3) = p3
        End If

        If Len(n4) > 0 Then
            Packet.Value(n4) = p4
        End If

        ' The request id goes out with a "PENDING:" prefix, while only the bare guid is returned
        ' as PendingId.
        Dim sRequestId As String = GetGuid(False)
        Packet.Value("RequestId") = "PENDING" + ":" + sRequestId


        m_Session.Send(Packet)

        ' A fresh packet is returned, so the caller never holds the packet that was handed to the
        ' session.
        Packet = New dbPacket("Packet")
        Packet.Value("PendingId") = sRequestId

        Return New dbResult("PENDING", Packet)

localError:
        DealError(Err.Description & " @ SendCommand")
        ' A command that could not be sent gets no reply, so it is reported as failed, not pending.
        Return New dbResult("FAILURE", "UNDERLYING")
    End Function
#End Region


    ''' <summary>
    ''' Opens the configuration dialog modally. The dialog's control gets a reference to this
    ''' device, and ConfigTemp starts as the given config. Whatever ConfigTemp holds once the dialog
    ''' closes is returned as SUCCESS.
    ''' </summary>
    Public Function Configure(ByVal Config As dbPacket) As UCClient.dbResult
        On Error GoTo localError

        Dim dlg As New frmConfig

        ConfigTemp = Config
        dlg.ConfigControl1.m_Device = Me

        ' Both right-to-left settings follow the translator; without one, the dialog keeps its own
        ' defaults.
        If Not m_Translate Is Nothing Then
            dlg.RightToLeft = m_Translate.RightToLeft
        End If
        If Not m_Translate Is Nothing Then
            dlg.RightToLeftLayout = m_Translate.RightToLeft
        End If

        ' ShowDialog blocks until the user closes the form, and the form is disposed before
        ' ConfigTemp is read.
        dlg.ShowDialog()
        dlg.Dispose()

        Return New dbResult("SUCCESS", ConfigTemp)

localError:
        DealError(Err.Description & " @ Configure")
        Resume Next
    End Function
    ''' <summary>
    ''' DISCONNECTED clears m_Ready and posts NOTREADY. USERCHANGE is passed on as a device event.
    ''' Other event names are ignored.
    ''' </summary>
    Private Sub m_Session_AsyncEvent(ByVal sEventCategory As String, ByVal sEventName As String, ByVal xPacket As UCClient.dbPacket) Handles m_Session.AsyncEvent
        On Error GoTo localError

        If sEventName = "DISCONNECTED" Then
            m_Ready = False


            PostEvent("NOTREADY", Nothing)
        ElseIf sEventName = "USERCHANGE" Then

            ' The received packet is changed in place: its Event field is set to the event name
            ' before it is raised.
            xPacket("Event") = sEventName
            RaiseDeviceEvent(xPacket)
        End If

        ' Exit Sub stops normal flow from falling into the error handler below.
        Exit Sub

localError:
        DealError(Err.Description & " @ m_Session_AsyncEvent")
        Resume Next
    End Sub

End Class
