Imports UCClient
Imports UCClient.Interfaces
Imports System.Drawing

Partial Public Class Device
    Implements IDevice, IDeviceAll

#Region " IMessaging "
    ''' <summary>
    ''' Adds one CHAT row with ClassType MA, where Body and BodyRtf hold the subject and UserId is
    ''' the current user. The create result is returned, with the new row's id moved to
    ''' ThreadChatId.
    ''' </summary>
    Public Function CreateThread3(ByVal sSubject As String,
                                  ByVal sSubjectRtf As String) As dbResult Implements IDeviceAll.CreateThread3
        On Error GoTo ErrorHandler

        ' Without a signed-in user the call stops before any database work and reports
        ' INVALIDUSER.
        If m_Session.User Is Nothing Then
            Return New dbResult("FAILURE", "INVALIDUSER")
        End If

        ' Only the RTF form is limited. For example, 250001 characters fail with DATAERROR and
        ' 250000 pass, and the plain subject is never measured.
        If Len(sSubjectRtf) > 250000 Then
            Return New dbResult("FAILURE", "DATAERROR", "Subject too large")
        End If

        Dim oValues As New dbValues
        oValues.Value("Body") = sSubject
        oValues.Value("BodyRtf") = sSubjectRtf
        oValues.Value("ClassType") = "MA"
        oValues.Value("UserId") = m_Session.User.Id

        Dim oResult As dbResult = m_Session.dbCreate("CHAT", oValues)
        ' The new id is reported under ThreadChatId, the same key the other create methods fill,
        ' and Id is blanked so that callers read it from there.
        oResult.Packet.Value("ThreadChatId") = oResult.Value("Id")
        oResult.Packet.Value("Id") = ""

        Return oResult

' Any runtime error after On Error is logged with the method tag and becomes a FAILURE/UNDERLYING
' result instead of an exception.
ErrorHandler:
        Common.DealError(Err.Description & "  @  CreateThread3")
        Return New dbResult("FAILURE", "UNDERLYING")
    End Function

    ''' <summary>
    ''' Duplicates the CHAT row sThreadId, then overwrites the copy's Body, BodyRtf and UserId with
    ''' the new subject and the current user. A failed duplicate returns its own result unchanged
    ''' and does no update.
    ''' </summary>
    Public Function CreateThreadFromAnother3(ByVal sNewSubject As String, ByVal sNewSubjectRtf As String, ByVal sThreadId As String) As dbResult Implements IDeviceAll.CreateThreadFromAnother3
        On Error GoTo ErrorHandler

        If m_Session.User Is Nothing Then
            Return New dbResult("FAILURE", "INVALIDUSER")
        End If

        If Len(sNewSubjectRtf) > 250000 Then
            Return New dbResult("FAILURE", "DATAERROR", "Subject too large")
        End If

        Dim oResult As dbResult = m_Session.dbDuplicate("CHAT", sThreadId)

        If oResult.Success Then
            ' From here sThreadId names the copy, so the dbSet filter and the reported
            ' ThreadChatId point at the new row, not the source.
            sThreadId = oResult.Value("Id")
            Dim oValues As New dbValues
            oValues.Value("Body") = sNewSubject
            oValues.Value("BodyRtf") = sNewSubjectRtf
            oValues.Value("UserId") = m_Session.User.Id
            oResult = m_Session.dbSet("CHAT", New dbFilter("Id", sThreadId), oValues)
            oResult.Packet.Value("ThreadChatId") = sThreadId
        End If

        Return oResult

ErrorHandler:
        Common.DealError(Err.Description & "  @  CreateThread3b")
        Return New dbResult("FAILURE", "UNDERLYING")
    End Function

    ''' <summary>
    ''' Finds or creates the MB row for the current user and one other user, then makes sure each of
    ''' the two has an MC row for that thread. sUserId is ByRef: when passed empty, it is filled
    ''' from the ShortName lookup and the caller gets the id back.
    ''' </summary>
    Public Function CreateUserThread3(ByVal sUser As String, ByRef sUserId As String) As dbResult Implements IDeviceAll.CreateUserThread3
        Dim oResult As dbResult
        If m_Session.User Is Nothing Then
            Return New dbResult("FAILURE", "INVALIDUSER")
        End If

        If Len(sUserId) = 0 Then
            If Len(sUser) = 0 Then
                Return New dbResult("FAILURE", "MISSINGPARAMETER")
            End If
            oResult = m_Session.dbGet("USER", New dbFilter("ShortName", sUser), New dbFields("Id"))
            sUserId = oResult.FirstEntity.Id
            ' An empty id after the lookup is reported as NOENTITY, with no CHAT rows touched.
            If Len(sUserId) = 0 Then
                Return New dbResult("FAILURE", "NOENTITY", "Could not find user by short name")
            End If
        End If
        Dim sFirstUser As String = m_Session.User.Id
        Dim sSecondUser As String = sUserId
        ' The pair is ordered by string comparison, so the lower id is always UserId. For example,
        ' current user "u7" with other "u3" gives UserId=u3 and OtherUserId=u7, so the same MB row
        ' is found whichever of the two starts the chat.
        If sSecondUser < sFirstUser Then
            sFirstUser = sUserId
            sSecondUser = m_Session.User.Id
        End If

        Dim fFilter As New dbFilter
        Dim oValues As New dbValues
        Dim sThreadId As String
        fFilter.Value("UserId") = sFirstUser
        fFilter.Value("OtherUserId") = sSecondUser
        fFilter.Value("ClassType") = "MB"
        oResult = m_Session.dbGet("CHAT", fFilter, New dbFields("Id"))
        ' An existing MB row is reused. Otherwise dbSet with CanCreate on the same filter creates
        ' it, and its Id becomes the thread id.
        If oResult.Success AndAlso Len(oResult.FirstEntity.Id) > 0 Then
            sThreadId = oResult.FirstEntity.Id
        Else
            oValues.Value("ClassType") = "MB"
            oValues.Value("UserId") = sFirstUser
            oValues.Value("OtherUserId") = sSecondUser
            oResult = m_Session.dbSet("CHAT", fFilter, oValues, New dbOptions("CanCreate"))
            sThreadId = oResult.Value("Id")
        End If
        ' The result returned is the one from the MB step. The two dbSet calls below use
        ' CanCreate, no values, and filters on ClassType MC, the user and the thread, one per
        ' user.
        If oResult.Success Then
            fFilter = New dbFilter
            oValues = New dbValues
            fFilter.Value("ClassType") = "MC"
            fFilter.Value("UserId") = sFirstUser
            fFilter.Value("ThreadChatId") = sThreadId
            m_Session.dbSet("CHAT", fFilter, oValues, New dbOptions("CanCreate"))
            fFilter = New dbFilter
            fFilter.Value("ClassType") = "MC"
            fFilter.Value("UserId") = sSecondUser
            fFilter.Value("ThreadChatId") = sThreadId
            m_Session.dbSet("CHAT", fFilter, oValues, New dbOptions("CanCreate"))
            oResult.Packet.Value("ThreadChatId") = sThreadId
        End If
        Return oResult
    End Function

    ''' <summary>
    ''' Reads the thread's rows whose ClassType is MM, MN, MO or MP, sorted on SyncTime, with the
    ''' author's ShortName, Name, Photo and CurrentTel. Math.Abs turns a MaxRows of -20 into 20.
    ''' </summary>
    Public Function GetMessages3(ByVal sThreadId As String, ByVal dTime As Date, ByVal iMaxRows As Integer) As dbResult Implements IDeviceAll.GetMessages3
        On Error GoTo ErrorHandler

        Dim oSorts As New dbSorts("SyncTime", True)
        Dim oOptions As New dbOptions("MaxRows=" & Math.Abs(iMaxRows))
        Dim fFilter As New dbFilter
        Dim oFields As New dbFields("All,User\ShortName,User\Name,User\Photo,User\CurrentTel")

        fFilter.Value("ThreadChatId") = sThreadId
        fFilter.Add("ClassType", "MM")
        fFilter.Add("ClassType", "MN")
        fFilter.Add("ClassType", "MO")
        fFilter.Add("ClassType", "MP")
        ' A Date left at its default equals Nothing and skips the time condition. Any other value
        ' keeps only rows whose SyncTime is before dTime, through the Operator attribute LT.
        If dTime <> Nothing Then
            fFilter.Value("SyncTime") = dTime
            fFilter.SubPacket("SyncTime").Attribute("Operator") = "LT"
        End If

        Dim oResult As dbResult = m_Session.dbGet("CHAT", New dbFilter(fFilter), oFields, oSorts, oOptions)

        Return oResult

' Errors are logged with the method tag, and execution resumes at the statement after the one that
' failed.
ErrorHandler:
        Common.DealError(Err.Description & "  @  GetMessages3")
        Resume Next
    End Function


    ''' <summary>
    ''' Lists the current user's MC and MD rows with their thread's fields. Two subquery columns add
    ''' the newest MF Body of the thread as ThreadPhoto and the newest MM Body as LastMessage. One
    ''' USER query then attaches User and OtherUser packets to each row. For example, iMaxRows=-10
    ''' and iPageNo=2 give "MaxRows=10,PageNo=2".
    ''' </summary>
    Public Function GetThreads3(ByVal sSearch As String, ByVal iMaxRows As Integer, ByVal iPageNo As Integer) As dbResult Implements IDeviceAll.GetThreads3
        On Error GoTo ErrorHandler

        If m_Session.User Is Nothing Then
            Return New dbResult("FAILURE", "INVALIDUSER")
        End If

        Dim oSorts As New dbSorts("SyncTime", True)
        Dim oOptions As New dbOptions("MaxRows=" & Math.Abs(iMaxRows) & ",PageNo=" & iPageNo)
        Dim fFilter As New dbFilter
        Dim oFields As New dbFields("ClassType,SyncTime,ThreadChatId,ThreadChat\Body,ThreadChat\BodyRtf,ThreadChat\SyncTime,ThreadChat\UserId,ThreadChat\OtherUserId")
        ' This is raw SQL against the Chat table. It takes the Body of the thread's latest MF row
        ' by SyncTime.
        oFields.Add("ThreadPhoto", "(select top 1 Body from Chat p where (ClassType='MF' and p.ThreadChatId=ThreadChat.Id) order by SyncTime desc)")

        fFilter.Value("UserId") = m_Session.User.Id
        fFilter.Add("ClassType", "MC")
        fFilter.Add("ClassType", "MD")

        oFields.Add("LastMessage", "(select top 1 Body from Chat b where (ClassType='MM' and b.ThreadChatId=ThreadChat.Id) order by SyncTime desc)")

        Dim oResult As dbResult = m_Session.dbGet("CHAT", New dbFilter(fFilter), oFields, oSorts, oOptions)
        fFilter = New dbFilter

        Dim sUserId As String
        Dim sOtherUserId As String
        For Each oItem As dbPacket In oResult.Entities
            sUserId = oItem.Value("ThreadChat\UserId")
            sOtherUserId = oItem.Value("ThreadChat\OtherUserId")
            If Len(sUserId) > 0 Then
                ' The check looks for ">id<" in the filter's XML, so an id is added only once.
                ' After "42" is added, a second "42" is skipped, but "4" is still added because
                ' ">4<" does not occur in ">42<".
                If InStr(fFilter.OuterXml, ">" & sUserId & "<") = 0 Then
                    fFilter.Add("Id", sUserId)
                End If
            End If
            If Len(sOtherUserId) > 0 Then
                If InStr(fFilter.OuterXml, ">" & sOtherUserId & "<") = 0 Then
                    fFilter.Add("Id", sOtherUserId)
                End If
            End If
            ' Rows where the current user is stored as OtherUserId are swapped. For example,
            ' UserId=u3 and OtherUserId=u7, read by u7, become UserId=u7 and OtherUserId=u3, so
            ' UserId is the reader wherever the two fields are swapped.
            If sOtherUserId = m_Session.User.Id Then
                oItem.Value("ThreadChat\UserId") = sOtherUserId
                oItem.Value("ThreadChat\OtherUserId") = sUserId
            End If

            ' The subquery photo moves into the thread's own Photo field, and the helper column is
            ' blanked.
            oItem.Value("ThreadChat\Photo") = oItem.Value("ThreadPhoto")
            oItem.Value("ThreadPhoto") = ""
        Next
        ' When no row carries a user id, the USER query is skipped and the rows are returned
        ' without User or OtherUser packets.
        If fFilter.Count > 0 Then
            oFields = New dbFields("Id,ShortName,Name,CurrentTel,Photo")
            Dim oUsers As dbResult = m_Session.dbGet("USER", New dbFilter(fFilter), oFields)
            Dim oCurrentUser As dbPacket
            For Each oItem As dbPacket In oResult.Entities
                sUserId = oItem.Value("ThreadChat\UserId")
                sOtherUserId = oItem.Value("ThreadChat\OtherUserId")
                If Len(sUserId) > 0 Then
                    ' Users are looked up by id in the USER result and appended as copies renamed
                    ' User and OtherUser. They follow any swap made above.
                    oCurrentUser = oUsers.Entities.Item(sUserId)
                    oItem.Append(oCurrentUser.Clone("User"))
                End If
                If Len(sOtherUserId) > 0 Then
                    oCurrentUser = oUsers.Entities.Item(sOtherUserId)
                    oItem.Append(oCurrentUser.Clone("OtherUser"))
                End If
            Next
        End If

        Return oResult

ErrorHandler:
        Common.DealError(Err.Description & "  @  GetThreads3")
        Resume Next
    End Function

    ''' <summary>
    ''' Reads all of the thread's rows with ClassType MA to MF and folds them into one packet. MA
    ''' gives the subject, creator and time. MB gives Body as the other person's name and sets User
    ''' and OtherUser from the reader's side. MC, MD and ME rows become Participants entries, and MF
    ''' gives Photo.
    ''' </summary>
    Public Function GetThread3(ByVal sThreadId As String) As dbResult Implements IDeviceAll.GetThread3
        On Error GoTo ErrorHandler

        If m_Session.User Is Nothing Then
            Return New dbResult("FAILURE", "INVALIDUSER")
        End If

        Dim oSorts As New dbSorts("SyncTime", True)
        Dim fFilter As New dbFilter
        Dim oFields As New dbFields("All,User\Id,User\ShortName,User\Name,User\CurrentTel,User\Photo,OtherUser\Id,OtherUser\ShortName,OtherUser\Name,OtherUser\CurrentTel,OtherUser\Photo")

        fFilter.Value("ThreadChatId") = sThreadId
        fFilter.Add("ClassType", "MA")
        fFilter.Add("ClassType", "MB")
        fFilter.Add("ClassType", "MC")
        fFilter.Add("ClassType", "MD")
        fFilter.Add("ClassType", "ME")
        fFilter.Add("ClassType", "MF")

        Dim oResult As dbResult = m_Session.dbGet("CHAT", New dbFilter(fFilter), oFields, oSorts)
        ' The returned result copies only Result, ErrorCode and Description from the query. Its
        ' content comes from the loop, not from the query's entities.
        Dim oReturn As New dbResult(oResult.Value("Result"), oResult.Value("ErrorCode"), oResult.Value("Description"))
        Dim oParticipants As dbPacket = oReturn.Packet.SubPacket("Participants", True)
        For Each oItem As dbPacket In oResult.Entities
            ' A missing ClassType reads as "" and, like any unlisted value, is ignored. Rows are
            ' folded in SyncTime order, so when several MA or MF rows exist, the last one read
            ' wins.
            Select Case CStr(oItem.Value("ClassType", ""))
                Case "MA"
                    oReturn.Packet.Value("ClassType") = oItem.Value("ClassType")
                    oReturn.Packet.Value("Body") = oItem.Value("Body")
                    oReturn.Packet.Value("BodyRtf") = oItem.Value("BodyRtf")
                    oReturn.Packet.SubPacket("CreatedBy", True) = oItem.SubPacket("User")
                    oReturn.Packet.Value("SyncTime") = oItem.Value("SyncTime")
                Case "MB"
                    oReturn.Packet.Value("ClassType") = oItem.Value("ClassType")
                    If oItem.Value("UserId") = m_Session.User.Id Then
                        ' Name falls back to ShortName. For a user with no Name and ShortName
                        ' "ann", Body becomes "ann".
                        oReturn.Packet.Value("Body") = oItem.Value("OtherUser\Name", oItem.Value("OtherUser\ShortName"))
                        oReturn.Packet.SubPacket("OtherUser", True) = oItem.SubPacket("OtherUser")
                        oReturn.Packet.SubPacket("User", True) = oItem.SubPacket("User")
                    Else
                        oReturn.Packet.Value("Body") = oItem.Value("User\Name", oItem.Value("User\ShortName"))
                        oReturn.Packet.SubPacket("User", True) = oItem.SubPacket("OtherUser")
                        oReturn.Packet.SubPacket("OtherUser", True) = oItem.SubPacket("User")
                    End If
                ' Each participant is that row's User packet, with the row's ClassType and
                ' SyncTime copied in. A caller can therefore tell MC from MD from ME and see the
                ' time that SetRead3 writes.
                Case "MC", "MD", "ME"
                    oItem.Value("User\ClassType") = oItem.Value("ClassType")
                    oItem.Value("User\SyncTime") = oItem.Value("SyncTime")
                    oParticipants.Append(oItem.SubPacket("User"))
                Case "MF"
                    oReturn.Packet.Value("Photo") = oItem.Value("Body")
            End Select
        Next

        Return oReturn

ErrorHandler:
        Common.DealError(Err.Description & "  @  GetThread3")
        Resume Next
    End Function

    ''' <summary>
    ''' Deletes every MC, MD or ME row the user has in the thread, then creates one MC row if
    ''' bAdmin, else one MD row. Inviting again therefore replaces the row rather than adding one,
    ''' and an ME user comes back. The delete's result is replaced by the create's.
    ''' </summary>
    Public Function InviteThread3(ByVal sThreadId As String, ByVal sUserId As String, ByVal bAdmin As Boolean) As dbResult Implements IDeviceAll.InviteThread3
        On Error GoTo ErrorHandler

        If m_Session.User Is Nothing Then
            Return New dbResult("FAILURE", "INVALIDUSER")
        End If

        Dim fFilter As New dbFilter
        Dim oValues As New dbValues
        ' A "USER:" prefix is removed in any case. For example, "user:42" becomes "42".
        If UCase(Left(sUserId, 5)) = "USER:" Then sUserId = Mid(sUserId, 6)
        fFilter.Value("UserId") = sUserId
        fFilter.Value("ThreadChatId") = sThreadId
        fFilter.Add("ClassType", "MC")
        fFilter.Add("ClassType", "MD")
        fFilter.Add("ClassType", "ME")
        Dim oResult As dbResult = m_Session.dbDelete("CHAT", fFilter)
        oValues.Value("UserId") = sUserId
        oValues.Value("ThreadChatId") = sThreadId
        oValues.Value("ClassType") = IIf(bAdmin, "MC", "MD")
        oResult = m_Session.dbCreate("CHAT", oValues)
        Return oResult

ErrorHandler:
        Common.DealError(Err.Description & "  @  InviteThread3")
        Resume Next
    End Function

    ''' <summary>
    ''' Rewrites the user's MC, MD or MB rows in the thread to ClassType ME with dbSet, so they are
    ''' not deleted. GetThread3 still lists such a user among Participants, with ClassType ME.
    ''' </summary>
    Public Function RemoveThread3(ByVal sThreadId As String, ByVal sUserId As String) As dbResult Implements IDeviceAll.RemoveThread3
        On Error GoTo ErrorHandler

        If m_Session.User Is Nothing Then
            Return New dbResult("FAILURE", "INVALIDUSER")
        End If

        Dim oOptions As New dbOptions("CanCreate")
        Dim fFilter As New dbFilter
        Dim oValues As New dbValues
        If UCase(Left(sUserId, 5)) = "USER:" Then sUserId = Mid(sUserId, 6)
        fFilter.Value("UserId") = sUserId
        fFilter.Value("ThreadChatId") = sThreadId
        fFilter.Value("ClassType") = "MC"
        fFilter.Add("ClassType", "MD")
        fFilter.Add("ClassType", "MB")
        oValues.Value("ClassType") = "ME"
        Dim oResult As dbResult = m_Session.dbSet("CHAT", fFilter, oValues)

        Return oResult

ErrorHandler:
        Common.DealError(Err.Description & "  @  RemoveThread3")
        Resume Next
    End Function

    ''' <summary>
    ''' With a picture path, the file is uploaded first, and the thread's MF row is set, or created,
    ''' with Body set to the server's Filename. The MA row's subject is then updated without
    ''' CanCreate. A failure in either picture step returns early and leaves the subject unchanged.
    ''' </summary>
    Public Function RenameThread3(ByVal sThreadId As String, ByVal sNewSubject As String, ByVal sNewSubjectRtf As String, ByVal sNewPicture As String) As dbResult Implements IDeviceAll.RenameThread3
        On Error GoTo ErrorHandler

        If m_Session.User Is Nothing Then
            Return New dbResult("FAILURE", "INVALIDUSER")
        End If

        If Len(sThreadId) = 0 Then
            Return New dbResult("FAILURE", "MISSINGPARAMETER")
        End If

        Dim oResult As dbResult
        Dim fFilter As dbFilter
        Dim oValues As dbValues

        If Len(sNewPicture) > 0 Then
            fFilter = New dbFilter
            oValues = New dbValues
            fFilter.Value("ThreadChatId") = sThreadId
            fFilter.Value("ClassType") = "MF"
            oValues.Value("UserId") = m_Session.User.Id
            oResult = m_Session.UploadFile(sNewPicture)
            If oResult.Success = False Then Return oResult
            oValues.Value("Body") = oResult.Value("Filename")
            oResult = m_Session.dbSet("CHAT", fFilter, oValues, New dbOptions("CanCreate"))
            If oResult.Success = False Then Return oResult
        End If

        fFilter = New dbFilter
        oValues = New dbValues
        fFilter.Value("ThreadChatId") = sThreadId
        fFilter.Value("ClassType") = "MA"
        oValues.Value("Body") = sNewSubject
        oValues.Value("BodyRtf") = sNewSubjectRtf
        oResult = m_Session.dbSet("CHAT", fFilter, oValues)

        Return oResult

ErrorHandler:
        Common.DealError(Err.Description & "  @  RenameThread3")
        Resume Next
    End Function

    ''' <summary>
    ''' Creates one MM row by the current user in the thread. These are the rows GetMessages3
    ''' returns and GetThreads3 reads as LastMessage.
    ''' </summary>
    Public Function SendMessage3(ByVal sThreadId As String,
                             ByVal sBody As String,
                             ByVal sBodyRtf As String) As dbResult Implements IDeviceAll.SendMessage3
        On Error GoTo ErrorHandler

        If m_Session.User Is Nothing Then
            Return New dbResult("FAILURE", "INVALIDUSER")
        End If

        Dim oValues As New dbValues

        oValues.Value("UserId") = m_Session.User.Id
        oValues.Value("ThreadChatId") = sThreadId
        oValues.Value("ClassType") = "MM"
        oValues.Value("Body") = sBody
        oValues.Value("BodyRtf") = sBodyRtf

        Dim oResult As dbResult = m_Session.dbCreate("CHAT", oValues)

        Return oResult

ErrorHandler:
        Common.DealError(Err.Description & " @ SendMessage")
        Resume Next
    End Function

    ''' <summary>
    ''' Writes dTime into SyncTime of the current user's own MC or MD row in the thread. GetThread3
    ''' reports this time per participant, and GetThreads3 sorts on it.
    ''' </summary>
    Public Function SetRead3(ByVal sThreadId As String, ByVal dTime As Date) As dbResult Implements IDeviceAll.SetRead3
        On Error GoTo ErrorHandler

        If m_Session.User Is Nothing Then
            Return New dbResult("FAILURE", "INVALIDUSER")
        End If

        Dim oFilter As New dbFilter
        oFilter.Value("UserId") = m_Session.User.Id
        oFilter.Value("ThreadChatId") = sThreadId
        oFilter.Add("ClassType", "MC")
        oFilter.Add("ClassType", "MD")

        Dim oParam As New dbValues
        oParam.Value("SyncTime") = dTime

        Dim oResult As dbResult = m_Session.dbSet("CHAT", oFilter, oParam)

        Return oResult

ErrorHandler:
        Common.DealError(Err.Description & " @ SetRead3")
        Resume Next
    End Function

    ''' <summary>
    ''' Always fails with COMMANDNOTSUPPORTED, and dLastTime is not read.
    ''' </summary>
    Public Function SyncMessages3(ByVal dLastTime) As dbResult Implements IDeviceAll.SyncMessages3
        Return New dbResult("FAILURE", "COMMANDNOTSUPPORTED")
    End Function
#End Region

End Class
