' Stand-in for the host's library UCClient: the device interfaces, exactly the members devUC names.
Namespace UCClient.Interfaces

    Public Interface IDevice
        Event DeviceEvent(ByVal Vars As dbPacket)
        Event PendingEvent(ByVal Result As dbResult)
        Function GetProperty(ByVal sProperty As String) As Object
        Sub SetProperty(ByVal sProperty As String, ByVal value As Object)
        Function MonitorPeer(ByVal sId As String) As dbResult
        Function UnmonitorPeer(ByVal sId As String) As dbResult
        Function CacheRecord() As dbResult
        Function CacheStart(ByVal sType As String) As dbResult
        Function CacheStop() As dbResult
        Function DoAction(ByVal sAction As String, ByVal sContactId As String, ByVal xValues As dbPacket) As dbResult
        Function DoAction(ByVal sAction As String, ByVal sContactId As String) As dbResult
        Function GetContactData(ByVal sType As String, ByVal sContactId As String) As dbResult
        Function GetPicture(ByVal sPicture As String) As Drawing.Image
    End Interface

    Public Interface IDevicePeers
        Event PeerEvent(ByVal Vars As dbPacket)
    End Interface

    Public Interface IDeviceVideo
        Event VideoEvent(ByVal Vars As dbPacket)
        Function BeginVideo(ByVal ConnectionId As String) As dbResult
        Function EndVideo(ByVal ConnectionId As String) As dbResult
    End Interface

    Public Interface IDeviceTelephony
        Function MakeCall(ByVal sNumber As String, Optional ByVal sCustom As String = "") As dbResult
        Function SetupTransfer(ByVal ConnectionId As String, ByVal Number As String) As dbResult
    End Interface

    Public Interface IDeviceAll
        Inherits IDevice, IDevicePeers, IDeviceVideo, IDeviceTelephony
        Property Id() As String
        Property Disabled() As Boolean
        Property State() As String
        Sub RaiseDeviceEvent(ByVal Vars As dbPacket)
        Function Initialize(ByVal Config As dbPacket) As dbResult
        Overloads Function GetPicture(ByVal sPicture As String, ByVal sState As String) As Drawing.Image
        Function GetCalls(ByVal Filter As dbPacket, ByVal iMaxRows As Integer, ByVal iPageNo As Integer) As dbResult
        Function ValidateDestination(ByVal sDestination As String, ByVal bStyleOnly As Boolean) As ValidationResult
        Function ConnectionCommand(ByVal sCommand As String, ByVal sDestination As String) As dbResult
        Function AcceptPeer(ByVal sShortName As String, ByVal bAccept As Boolean) As dbResult
        Function RequestPeer(ByVal sShortName As String, ByVal sMessage As String) As dbResult
        Function GetMessages(ByVal Filter As dbPacket, ByVal iMaxRows As Integer) As dbResult
        Function GetThreads(ByVal Filter As dbPacket, ByVal iMaxRows As Integer) As dbResult
        Function GetPeers() As dbPacket
        Function CreateThread3(ByVal sSubject As String, ByVal sSubjectRtf As String) As dbResult
        Function CreateThreadFromAnother3(ByVal sNewSubject As String, ByVal sNewSubjectRtf As String, ByVal sThreadId As String) As dbResult
        Function CreateUserThread3(ByVal sUser As String, ByRef sUserId As String) As dbResult
        Function GetMessages3(ByVal sThreadId As String, ByVal dTime As Date, ByVal iMaxRows As Integer) As dbResult
        Function GetThreads3(ByVal sSearch As String, ByVal iMaxRows As Integer, ByVal iPageNo As Integer) As dbResult
        Function GetThread3(ByVal sThreadId As String) As dbResult
        Function InviteThread3(ByVal sThreadId As String, ByVal sUserId As String, ByVal bAdmin As Boolean) As dbResult
        Function RemoveThread3(ByVal sThreadId As String, ByVal sUserId As String) As dbResult
        Function RenameThread3(ByVal sThreadId As String, ByVal sNewSubject As String, ByVal sNewSubjectRtf As String, ByVal sNewPicture As String) As dbResult
        Function SendMessage3(ByVal sThreadId As String, ByVal sBody As String, ByVal sBodyRtf As String) As dbResult
        Function SetRead3(ByVal sThreadId As String, ByVal dTime As Date) As dbResult
        Function SyncMessages3(ByVal dLastTime As Object) As dbResult
    End Interface

    ''' <summary>Handed in by the host: its branded texts and images.</summary>
    Public Interface IBranding
        Function GetText(ByVal sName As String, ByVal sDefault As String) As String
        Function GetImage(ByVal sName As String, ByVal DefaultImage As Drawing.Image) As Drawing.Image
    End Interface
End Namespace
