''' <summary>
''' Joins a devUC.Device as the host does: the server stand-in loaded with the example's data, a
''' configuration packet, Translation, a window to invoke dialogs on, Initialize and Load; every
''' event it raises is kept.
''' </summary>
Public Class Harness
    Implements IDisposable

    Public Shared ReadOnly DataFile As String = IO.Path.GetFullPath(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "example", "ucserver.xml"))
    Public WithEvents Device As New devUC.Device
    Public Events As New List(Of dbPacket)
    Public Pendings As New List(Of dbResult)
    Public Peers As New List(Of dbPacket)
    Public LoadResult As dbResult
    Public HostSession As Session

    ''' <summary>Loads a device on its own session; sValues are the configuration's Key=Value pairs.</summary>
    Public Sub New(Optional ByVal sValues As String = "Server=localhost,User=anna,Password=secret,Device=200", Optional ByVal sName As String = "Configuration", Optional ByVal sHostUser As String = "", Optional ByVal bLoadData As Boolean = True)
        If bLoadData Then Server.Load(DataFile)
        If Len(sHostUser) > 0 Then
            HostSession = Connect(sHostUser)
            Device.SetProperty("SESSION", HostSession)
        End If
        Device.SetProperty("TRANSLATION", New Translation)
        Device.SetProperty("INVOKEFORM", Nothing)
        Device.Initialize(New dbPacket(sName, sValues))
        LoadResult = Device.Load()
    End Sub

    ''' <summary>Device 201 on ben's own session, beside a device already loaded.</summary>
    Public Shared Function Ben() As Harness
        Return New Harness("Server=localhost,User=ben,Password=secret,Device=201", bLoadData:=False)
    End Function

    Public Shared Function Connect(ByVal sUser As String) As Session
        Dim s As New Session
        Assert.True(s.AutoConnect("localhost", "Tests", sUser, "secret", "Client").Success)
        Return s
    End Function

    Public Function Named(ByVal sEvent As String) As List(Of dbPacket)
        SyncLock Events
            Return Events.Where(Function(e) UCase(e.Value("Event")) = UCase(sEvent)).ToList()
        End SyncLock
    End Function

    ''' <summary>Waits up to five seconds for work the device does on the thread pool.</summary>
    Public Shared Sub WaitFor(ByVal Condition As Func(Of Boolean))
        Dim Until As Date = Now.AddSeconds(5)
        While Not Condition() AndAlso Now < Until
            Threading.Thread.Sleep(20)
        End While
        Assert.True(Condition())
    End Sub

    ''' <summary>The last CONNECTIONUPDATE of a connection.</summary>
    Public Function LastUpdate(ByVal sConnectionId As String) As dbPacket
        Return Named("CONNECTIONUPDATE").Last(Function(e) e.Id = sConnectionId)
    End Function

    ''' <summary>Runs a call action and gives its connection id (NewConnectionId or the action's).</summary>
    Public Function Dial(ByVal sNumber As String) As String
        Return CStr(Device.MakeCall(sNumber, "").Value("NewConnectionId"))
    End Function

    ''' <summary>The texts of a connection's call actions, joined by ";".</summary>
    Public Shared Function Actions(ByVal Connection As dbPacket) As String
        Return String.Join(";", Connection.SubPacket("Actions").SubPackets.Where(Function(a) a.Name = "Action").Select(Function(a) CStr(a.Value("Text"))))
    End Function

    ''' <summary>The action string of one call action.</summary>
    Public Shared Function Action(ByVal Connection As dbPacket, ByVal sText As String) As String
        Return CStr(Connection.SubPacket("Actions").SubPackets.First(Function(a) a.Value("Text") = sText).Value("Action"))
    End Function

    ''' <summary>
    ''' Drives the form of that type name from a timer once it shows: each tick runs the current
    ''' step, and a step that gives True hands on to the next. A form still open after ten
    ''' seconds is closed, so a step that never comes true fails its test rather than hangs it.
    ''' </summary>
    Public Shared Sub Drive(ByVal sForm As String, ByVal ParamArray Steps() As Func(Of Form, Boolean))
        Dim iStep As Integer = 0
        Dim Until As Date = Now.AddSeconds(10)
        Dim Tick As New Timer With {.Interval = 50}
        AddHandler Tick.Tick, Sub()
                                  Dim f As Form = Application.OpenForms.Cast(Of Form).LastOrDefault(Function(o) o.GetType.Name = sForm AndAlso o.Visible)
                                  If f Is Nothing Then Exit Sub
                                  If Now > Until Then
                                      Tick.Stop()
                                      f.Close()
                                      Exit Sub
                                  End If
                                  If Steps(iStep)(f) Then iStep += 1
                                  If iStep = Steps.Length Then Tick.Stop()
                              End Sub
        Tick.Start()
    End Sub

    ''' <summary>A step that clicks a button.</summary>
    Public Shared Function Click(ByVal sButton As String) As Func(Of Form, Boolean)
        Return Function(f)
                   Find(Of Button)(f, sButton).PerformClick()
                   Return True
               End Function
    End Function

    Public Shared Function Find(Of T As Control)(ByVal Parent As Control, ByVal sName As String) As T
        Return DirectCast(Parent.Controls.Find(sName, True).First(), T)
    End Function

    Private Sub Device_DeviceEvent(ByVal Vars As dbPacket) Handles Device.DeviceEvent
        SyncLock Events
            Events.Add(Vars.Clone())
        End SyncLock
    End Sub

    Private Sub Device_PendingEvent(ByVal Result As dbResult) Handles Device.PendingEvent
        Pendings.Add(Result)
    End Sub

    Private Sub Device_PeerEvent(ByVal Vars As dbPacket) Handles Device.PeerEvent
        Peers.Add(Vars.Clone())
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Device.Unload()
        If HostSession IsNot Nothing Then HostSession.Close()
    End Sub
End Class
