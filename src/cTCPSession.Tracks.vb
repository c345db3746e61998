Imports System.IO
Imports EposDatabase

' The master's tracks (tables, tabs, clerk floats) and clerk status. Each track is a serialised
' cTransaction in TrackMaster\<GUID>.Bin with its record in the tracking table (cTrackingMaster);
' the till and clerk that have a track open hold its lock. Backups are TrackMasterBackup\*.Bin.
Partial Public Class cTCPSession
    Private Function DoTrackJob(ByVal eJob As cTCPServer2.IRCJobTypes, ByVal szData As String) As Boolean
        Dim objTable As New cTrackingMaster(m_szAppPath)
        Dim arrRecs As List(Of cTrackMasterRec)
        Dim objRec As cTrackMasterRec = Nothing
        Dim arrFields() As String
        Dim szReply As String = Nothing
        Dim arrFile() As Byte = Nothing
        Dim bNew As Boolean = False
        Dim szTotals As String = String.Empty

        Select Case eJob
            Case cTCPServer2.IRCJobTypes.OpenTrack
                ' location, clerk, type, offset, bill no, auto bill no, suspended, training, float in
                ' location only, create, EFT, seat, description, clerk locked to track, ignore clerk
                ' next pickup, previous GUID, max bill no
                arrFields = SplitData(szData, ChrW(31), 17)
                Dim eType As cTransaction.eTrackType = TrackType(arrFields(2))
                Dim lOffset As Long = cUtilities.StringToLong(arrFields(3))
                Dim lLocation As Long = cUtilities.StringToLong(arrFields(0))
                Dim lBillNo As Long = cUtilities.StringToLong(arrFields(4))
                Dim bTraining As Boolean = cUtilities.StringToBool(arrFields(7))
                SyncLock m_objTableLock
                    arrRecs = objTable.LoadRecords
                    Dim arrFound As New List(Of cTrackMasterRec)
                    For Each objTrack As cTrackMasterRec In arrRecs
                        If objTrack.m_bTraining = bTraining AndAlso (lBillNo = 0 OrElse objTrack.m_lBillNo = lBillNo) AndAlso TrackMatches(objTrack, eType, lOffset, lLocation, cUtilities.StringToBool(arrFields(8))) Then arrFound.Add(objTrack)
                    Next
                    If arrFound.Count > 1 Then
                        szReply = "3"
                    ElseIf arrFound.Count = 1 Then
                        objRec = arrFound(0)
                    ElseIf cUtilities.StringToBool(arrFields(9)) Then
                        Dim objTrans As New cTransaction
                        objTrans.TrackType = eType
                        objTrans.Offset = lOffset
                        objTrans.Location = lLocation
                        objTrans.BillNo = lBillNo
                        objTrans.SuspendedSale = cUtilities.StringToBool(arrFields(6))
                        objTrans.TrainingTrack = bTraining
                        objTrans.Description = arrFields(12)
                        objTrans.Serialize(TrackPath(objTrans.TransactionGUID), szTotals)
                        objRec = New cTrackMasterRec
                        FillTrackRec(objRec, objTrans.TransactionGUID, objTrans)
                        objRec.m_lTrackLockedToClerk = cUtilities.StringToLong(arrFields(13))
                        arrRecs.Add(objRec)
                        bNew = True
                    Else
                        szReply = "4"
                    End If
                    If objRec IsNot Nothing Then szReply = TakeTrack(objTable, arrRecs, objRec, cUtilities.StringToLong(arrFields(1)), arrFile)
                    ' A new track that is not handed over is not kept.
                    If bNew AndAlso szReply IsNot Nothing Then cUtilities.DeleteFile(TrackPath(objRec.m_szFileName))
                End SyncLock
                If szReply IsNot Nothing Then
                    SendReply(szReply)
                ElseIf Not SendTrack(objRec, arrFile, bNew, True) Then
                    EditTrack(eJob, objRec.m_szFileName, arrFields)
                End If

            Case cTCPServer2.IRCJobTypes.GetTrackForUpdate
                ' clerk, GUID
                arrFields = SplitData(szData, ChrW(31), 2)
                SyncLock m_objTableLock
                    arrRecs = objTable.LoadRecords
                    objRec = FindTrack(arrRecs, arrFields(1))
                    szReply = "4"
                    If objRec IsNot Nothing Then szReply = TakeTrack(objTable, arrRecs, objRec, cUtilities.StringToLong(arrFields(0)), arrFile)
                End SyncLock
                If szReply IsNot Nothing Then
                    SendReply(szReply)
                ElseIf Not SendTrack(objRec, arrFile, False, False) Then
                    EditTrack(eJob, objRec.m_szFileName, arrFields)
                End If

            Case cTCPServer2.IRCJobTypes.SendTrackToMaster, cTCPServer2.IRCJobTypes.UpdateTrackInfo, cTCPServer2.IRCJobTypes.StoreTrackAfterUpdate, cTCPServer2.IRCJobTypes.MakeTrackNextTableOrTab
                Dim objData As New cTrackSendData
                objData.DecodeSendString(szData)
                StoreTrack(eJob, objData)

            Case cTCPServer2.IRCJobTypes.ChangeTransactionGUID
                ' old GUID, length, new GUID, type, offset
                arrFields = SplitData(szData, ChrW(31), 5)
                szReply = EditTrack(eJob, arrFields(0), arrFields)
                If szReply IsNot Nothing Then
                    Reply(szReply)
                ElseIf SendReply("1") Then
                    Dim objTrans As cTransaction = ReceiveTrack(TrackPath(arrFields(2)), cUtilities.StringToLong(arrFields(1)))
                    If objTrans IsNot Nothing Then
                        EditTrack(eJob, arrFields(0), arrFields, objTrans)
                        RaiseEvent OnTrackUpdated(Me, New cTCPServer2.TrackUpdatedEventArgs(m_iFromEcr, arrFields(2), eJob))
                        SendReply("1")
                    End If
                End If

            Case cTCPServer2.IRCJobTypes.TracksList, cTCPServer2.IRCJobTypes.OpenTracksList, cTCPServer2.IRCJobTypes.GetMasterTracksList
                SendReply(ListTracks(eJob, SplitData(szData, ","c, 6), False))

            Case cTCPServer2.IRCJobTypes.GetTrackInfo, cTCPServer2.IRCJobTypes.GetTrackListFromTrackCard
                SendReply(ListTracks(eJob, SplitData(szData, ChrW(31), 7), True))

            Case cTCPServer2.IRCJobTypes.AnySuspendedSales
                szReply = ListTracks(eJob, SplitData(szData, ","c, 5), False)
                SendReply(If(szReply.Length > 0, "1", "0"))

            Case cTCPServer2.IRCJobTypes.GetMasterTrackFile, cTCPServer2.IRCJobTypes.GetTrackFile
                SendFileToClient(TrackPath(szData), szData)

            Case cTCPServer2.IRCJobTypes.GetTrackFileForBillPrint
                ' file name, lock (1/0)
                arrFields = SplitData(szData, ChrW(31), 2)
                If cUtilities.StringToBool(arrFields(1)) Then szReply = EditTrack(eJob, arrFields(0), arrFields)
                If szReply Is Nothing Then
                    SendFileToClient(TrackPath(arrFields(0)), arrFields(0))
                Else
                    Reply(szReply)
                End If

            Case cTCPServer2.IRCJobTypes.RemoveTrack
                ' RemoveTrackFromMaster: logoff clerk, GUID, was local, total, EFT ref, type, offset,
                ' finalize. RemoveTrackByName: logoff clerk, file name. Field 1 names the track.
                arrFields = SplitData(szData, ","c, 2)
                SendReply(If(RemoveTrack(arrFields(1), True, eJob), "1"))

            Case cTCPServer2.IRCJobTypes.SubTrackFinalized
                ' GUID, was local, total, EFT ref, type, offset, finalize, trans pos
                arrFields = SplitData(szData, ","c, 8)
                SendReply(If(RemoveTrack(arrFields(0), cUtilities.StringToBool(arrFields(6)), eJob), "1"))

            Case cTCPServer2.IRCJobTypes.DeleteTrack
                szReply = "Track Not Found"
                SyncLock m_objTableLock
                    arrRecs = objTable.LoadRecords
                    objRec = FindTrack(arrRecs, szData)
                    If objRec IsNot Nothing Then
                        DropTrack(arrRecs, objRec)
                        objTable.SaveRecords(arrRecs)
                        szReply = "1"
                    End If
                End SyncLock
                If szReply = "1" Then RaiseEvent OnTrackUpdated(Me, New cTCPServer2.TrackUpdatedEventArgs(m_iFromEcr, szData, eJob))
                SendReply(szReply)

            Case cTCPServer2.IRCJobTypes.MoveTrack
                ' source GUID, destination offset and clerk, one a line
                arrFields = szData.Split(ControlChars.Lf)
                If arrFields.Length = 3 Then
                    MoveTrack(arrFields(0), cUtilities.StringToLong(arrFields(1)), cUtilities.StringToLong(arrFields(2)))
                Else
                    SendReply("6")
                End If

            Case cTCPServer2.IRCJobTypes.SetTrackOwner, cTCPServer2.IRCJobTypes.EditClerkLock
                ' file name, new owner (a till) or clerk
                arrFields = SplitData(szData, ","c, 2)
                Reply(EditTrack(eJob, arrFields(0), arrFields))

            Case cTCPServer2.IRCJobTypes.EditTrackingRecord
                ' file name, value, field, clerk
                arrFields = SplitData(szData, ChrW(31), 4)
                Reply(EditTrack(eJob, arrFields(0), arrFields))

            Case cTCPServer2.IRCJobTypes.ResetAllTrackLocks
                ' all locks (1/0), clerk; the reply is the master's clock
                ResetLocks(eJob, SplitData(szData, ","c, 2))
                Dim dtNow As Date = Now
                SendReply(String.Join(",", dtNow.Day, dtNow.Month, dtNow.Year, dtNow.Hour, dtNow.Minute, dtNow.Second, dtNow.Millisecond))

            Case cTCPServer2.IRCJobTypes.ResetAllTrackLocksForTill
                ' till, clerk
                ResetLocks(eJob, SplitData(szData, ","c, 2))
                SendReply("1")

            Case cTCPServer2.IRCJobTypes.ResetTrackLocksForTrack
                ' till, file name, clerk, reset the clerk lock too
                arrFields = SplitData(szData, ","c, 4)
                Reply(EditTrack(eJob, arrFields(1), arrFields))

            Case cTCPServer2.IRCJobTypes.ClearAllTracks
                SyncLock m_objTableLock
                    For Each szFile As String In Directory.GetFiles(m_szAppPath & "TrackMaster", "*.Bin")
                        cUtilities.DeleteFile(szFile)
                    Next
                    objTable.SaveRecords(New List(Of cTrackMasterRec))
                End SyncLock
                SendReply("1")

            Case cTCPServer2.IRCJobTypes.TrackCount
                ' local, backup
                arrFields = SplitData(szData, ","c, 2)
                SendReply(CStr(objTable.TrackCount(cUtilities.StringToBool(arrFields(0)), cUtilities.StringToBool(arrFields(1)))))

            Case cTCPServer2.IRCJobTypes.NextTabTableSequence
                SyncLock m_objTableLock
                    SendReply(CStr(NextOffset(objTable.LoadRecords, TrackType(szData))))
                End SyncLock

            Case cTCPServer2.IRCJobTypes.SendTrackToBackup
                ' file name, length, last audit
                arrFields = SplitData(szData, ","c, 3)
                Dim szFile As String = m_szAppPath & "TrackMasterBackup\" & arrFields(0) & ".Bin"
                If SendReply("1") Then SendReply(If(ReceiveFile(szFile, cUtilities.StringToLong(arrFields(1))), "1", "0"))

            Case cTCPServer2.IRCJobTypes.RemoveBackupTrack
                Dim szFile As String = m_szAppPath & "TrackMasterBackup\" & szData & ".Bin"
                ' "1" only when the backup was there and is now gone.
                If cUtilities.FileExists(szFile) Then
                    cUtilities.DeleteFile(szFile)
                    If Not cUtilities.FileExists(szFile) Then szReply = "1"
                End If
                SendReply(If(szReply, "0"))

            Case cTCPServer2.IRCJobTypes.GetBackupTracks
                ' location (0: all)
                Dim arrLines As New List(Of String)
                For Each szFile As String In Directory.GetFiles(m_szAppPath & "TrackMasterBackup", "*.Bin")
                    Dim objTrans As cTransaction = cTransaction.Deserialize(szFile)
                    If objTrans IsNot Nothing AndAlso (cUtilities.StringToLong(szData) = 0 OrElse objTrans.Location = cUtilities.StringToLong(szData)) Then
                        objRec = New cTrackMasterRec
                        FillTrackRec(objRec, Path.GetFileNameWithoutExtension(szFile), objTrans)
                        arrLines.Add(objRec.TrackInfoReply)
                    End If
                Next
                SendReply(String.Join(cTCPDataBuffer2.SEPERATOR, arrLines))

            Case cTCPServer2.IRCJobTypes.SetClerkStatus
                ' location, clerk, logged on: the clerk on the asking till
                arrFields = SplitData(szData, ","c, 3)
                SyncLock cTCPServer2.gblClerkStatus.SyncRoot
                    If cUtilities.StringToBool(arrFields(2)) Then
                        Dim objStatus As New cTCPServer2.cClerkStatus(m_iFromEcr)
                        objStatus.Location = cUtilities.StringToInt(arrFields(0))
                        objStatus.Clerk = cUtilities.StringToLong(arrFields(1))
                        cTCPServer2.gblClerkStatus(m_iFromEcr) = objStatus
                    Else
                        cTCPServer2.gblClerkStatus.Remove(m_iFromEcr)
                    End If
                End SyncLock
                SendReply("1")

            Case Else
                Return False
        End Select
        Return True
    End Function

    ''' <summary>
    ''' SendTrackToMaster (StoreTrack), UpdateTrackInfo, StoreTrackAfterUpdate and
    ''' MakeTrackNextTableOrTab (which makes the track the next free number of its new type, sent
    ''' with the "1"): "1", the upload, then "1" once the track and its record are stored. The
    ''' refusals are ChangeRefusal's.
    ''' </summary>
    Private Sub StoreTrack(ByVal eJob As cTCPServer2.IRCJobTypes, ByVal objData As cTrackSendData)
        Dim objTable As New cTrackingMaster(m_szAppPath)
        Dim szFile As String = TrackPath(objData.TrackGUID)
        Dim szRefusal As String = Nothing
        Dim szTotals As String = String.Empty
        Dim lOffset As Long = objData.Offset
        Dim bMakeNext As Boolean = (eJob = cTCPServer2.IRCJobTypes.MakeTrackNextTableOrTab)

        SyncLock m_objTableLock
            Dim arrRecs As List(Of cTrackMasterRec) = objTable.LoadRecords
            szRefusal = ChangeRefusal(FindTrack(arrRecs, objData.TrackGUID))
            If bMakeNext Then lOffset = NextOffset(arrRecs, objData.TrackType)
        End SyncLock
        If szRefusal = "2" Then
            SendReply(szRefusal)
            Exit Sub
        ElseIf szRefusal IsNot Nothing Then
            Reply(szRefusal)
            Exit Sub
        End If
        If Not SendReply(If(bMakeNext, "1" & ControlChars.Lf & lOffset, "1")) Then Exit Sub
        Dim objTrans As cTransaction = ReceiveTrack(szFile, objData.FileSize)
        If objTrans Is Nothing Then Exit Sub

        SyncLock m_objTableLock
            Dim arrRecs As List(Of cTrackMasterRec) = objTable.LoadRecords
            Dim objRec As cTrackMasterRec = FindTrack(arrRecs, objData.TrackGUID)
            If objRec Is Nothing Then
                objRec = New cTrackMasterRec
                arrRecs.Add(objRec)
            End If
            If bMakeNext Then
                objTrans.TrackType = objData.TrackType
                objTrans.Offset = lOffset
                objTrans.Serialize(szFile, szTotals)
            End If
            FillTrackRec(objRec, objData.TrackGUID, objTrans)
            objRec.m_lLocation = objData.Location
            objRec.m_bTraining = objData.Training
            objRec.m_iCourseStatus = objData.CourseStatus
            objRec.m_bLocalTrack = objData.LocalTrack
            objRec.m_iLastEcrStored = m_iFromEcr
            Select Case eJob
                Case cTCPServer2.IRCJobTypes.SendTrackToMaster
                    If objData.BillRelease OrElse objData.ClerkToRelease = objRec.m_lLockedToClerk Then ClearLock(objRec)
                Case cTCPServer2.IRCJobTypes.UpdateTrackInfo
                    If objData.ReleaseTrackLock Then ClearLock(objRec)
                Case Else
                    ClearLock(objRec)
            End Select
            objTable.SaveRecords(arrRecs)
        End SyncLock
        RaiseEvent OnTrackUpdated(Me, New cTCPServer2.TrackUpdatedEventArgs(m_iFromEcr, objData.TrackGUID, eJob))
        SendReply("1")
    End Sub

    ''' <summary>
    ''' MoveTrack: the track moves to number lToOffset of its type and location (an empty track
    ''' there goes) and is handed, locked, to the asking till: code 0, then the download. 4 when
    ''' another till holds it, 5 when it is missing, 7 when the destination has items, 3 and 2 when
    ''' its body cannot be read or written.
    ''' </summary>
    Private Sub MoveTrack(ByVal szGUID As String, ByVal lToOffset As Long, ByVal lClerk As Long)
        Dim objTable As New cTrackingMaster(m_szAppPath)
        Dim szReply As String = Nothing
        Dim szError As String = String.Empty
        Dim arrFile() As Byte = Nothing
        Dim objRec As cTrackMasterRec
        SyncLock m_objTableLock
            Dim arrRecs As List(Of cTrackMasterRec) = objTable.LoadRecords
            objRec = FindTrack(arrRecs, szGUID)
            If objRec Is Nothing Then
                szReply = "5"
            ElseIf LockedElsewhere(objRec) Then
                szReply = "4"
            Else
                Dim objDest As cTrackMasterRec = Nothing
                For Each objTrack As cTrackMasterRec In arrRecs
                    If objDest Is Nothing AndAlso objTrack IsNot objRec AndAlso objTrack.m_bTraining = objRec.m_bTraining AndAlso TrackMatches(objTrack, objRec.m_eTrackType, lToOffset, objRec.m_lLocation, True) Then objDest = objTrack
                Next
                Dim objTrans As cTransaction = cTransaction.Deserialize(TrackPath(objRec.m_szFileName))
                If objDest IsNot Nothing AndAlso objDest.m_lItems > 0 Then
                    szReply = "7"
                ElseIf objTrans Is Nothing Then
                    szReply = "3"
                Else
                    objTrans.Offset = lToOffset
                    If objTrans.Serialize(TrackPath(objRec.m_szFileName), szError) = 0 Then
                        szReply = "2"
                    Else
                        If objDest IsNot Nothing Then DropTrack(arrRecs, objDest)
                        objRec.m_lOffset = lToOffset
                        objRec.m_iLockedOnEcr = m_iFromEcr
                        objRec.m_lLockedToClerk = lClerk
                        objTable.SaveRecords(arrRecs)
                        arrFile = File.ReadAllBytes(TrackPath(objRec.m_szFileName))
                    End If
                End If
            End If
        End SyncLock
        If szReply IsNot Nothing Then
            SendReply(szReply)
            Exit Sub
        End If
        ' Fields 1 and 2 (offset, type) are not read; 3 and 4 name the kitchen printers and screens
        ' sent to, none here.
        RaiseEvent OnTrackUpdated(Me, New cTCPServer2.TrackUpdatedEventArgs(m_iFromEcr, szGUID, cTCPServer2.IRCJobTypes.MoveTrack))
        If Not SendTrackBytes(String.Join(cTCPDataBuffer2.SEPERATOR, "0", lToOffset, CInt(objRec.m_eTrackType), "", "", objRec.m_szFileName, arrFile.Length), arrFile) Then EditTrack(cTCPServer2.IRCJobTypes.MoveTrack, objRec.m_szFileName, Nothing)
    End Sub

#Region "Track helpers"

    Private Function TrackPath(ByVal szName As String) As String
        Return m_szAppPath & "TrackMaster\" & szName & ".Bin"
    End Function

    Private Shared Function TrackType(ByVal szValue As String) As cTransaction.eTrackType
        Return CType(cUtilities.StringToInt(szValue), cTransaction.eTrackType)
    End Function

    ''' <summary>
    ''' A refusal is answered "0" and the reason; Nothing is answered "1".
    ''' </summary>
    Private Sub Reply(ByVal szRefusal As String)
        SendReply(If(szRefusal Is Nothing, "1", "0" & ControlChars.Lf & szRefusal))
    End Sub

    Private Shared Function FindTrack(ByVal arrRecs As List(Of cTrackMasterRec), ByVal szName As String) As cTrackMasterRec
        For Each objRec As cTrackMasterRec In arrRecs
            If String.Compare(objRec.m_szFileName, szName, True) = 0 Then Return objRec
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' True when objRec is of type eType, number lOffset (0: any) and in location lLocation; a clerk
    ''' float follows its clerk to every location unless bFloatInLocationOnly.
    ''' </summary>
    Private Shared Function TrackMatches(ByVal objRec As cTrackMasterRec, ByVal eType As cTransaction.eTrackType, ByVal lOffset As Long, ByVal lLocation As Long, ByVal bFloatInLocationOnly As Boolean) As Boolean
        If objRec.m_eTrackType <> eType OrElse (lOffset <> 0 AndAlso objRec.m_lOffset <> lOffset) Then Return False
        Return objRec.m_lLocation = lLocation OrElse (eType = cTransaction.eTrackType.ClerkFloat AndAlso Not bFloatInLocationOnly)
    End Function

    ''' <summary>
    ''' The next free number of a type: one above the highest in use.
    ''' </summary>
    Private Shared Function NextOffset(ByVal arrRecs As List(Of cTrackMasterRec), ByVal eType As cTransaction.eTrackType) As Long
        Dim lOffset As Long = 0
        For Each objRec As cTrackMasterRec In arrRecs
            If objRec.m_eTrackType = eType Then lOffset = Math.Max(lOffset, objRec.m_lOffset)
        Next
        Return lOffset + 1
    End Function

    Private Shared Sub FillTrackRec(ByVal objRec As cTrackMasterRec, ByVal szFileName As String, ByVal objTrans As cTransaction)
        objRec.m_szFileName = szFileName
        objRec.m_szTransGUID = objTrans.TransactionGUID
        objRec.m_eTrackType = objTrans.TrackType
        objRec.m_lOffset = objTrans.Offset
        objRec.m_lLocation = objTrans.Location
        objRec.m_lBillNo = objTrans.BillNo
        objRec.m_szDescription = objTrans.Description
        objRec.m_dTotal = objTrans.Total
        objRec.m_lItems = objTrans.Items.Count
        objRec.m_bSuspended = objTrans.SuspendedSale
        objRec.m_bTraining = objTrans.TrainingTrack
    End Sub

    Private Function LockedElsewhere(ByVal objRec As cTrackMasterRec) As Boolean
        Return objRec.m_iLockedOnEcr <> 0 AndAlso objRec.m_iLockedOnEcr <> m_iFromEcr
    End Function

    Private Shared Sub ClearLock(ByVal objRec As cTrackMasterRec)
        objRec.m_iLockedOnEcr = 0
        objRec.m_lLockedToClerk = 0
        objRec.m_lEFTLockedOnEcr = 0
    End Sub

    ''' <summary>
    ''' Why the asking till may not change or remove objRec: another till holds it, or "2" when
    ''' another till stored it since this one last had it (it holds no lock on it); Nothing when it
    ''' may (or objRec is Nothing, a new track).
    ''' </summary>
    Private Function ChangeRefusal(ByVal objRec As cTrackMasterRec) As String
        If objRec Is Nothing OrElse objRec.m_iLockedOnEcr = m_iFromEcr Then Return Nothing
        If LockedElsewhere(objRec) Then Return "Track Locked On ECR " & objRec.m_iLockedOnEcr
        If objRec.m_iLastEcrStored <> 0 AndAlso objRec.m_iLastEcrStored <> m_iFromEcr Then Return "2"
        Return Nothing
    End Function

    ''' <summary>
    ''' Locks objRec to the asking till and clerk, saves the table and reads the track's body into
    ''' arrFile; Nothing then. Otherwise the reply: code 1 with the lock holder when another till
    ''' or clerk holds it, 4 when the body is gone.
    ''' </summary>
    Private Function TakeTrack(ByVal objTable As cTrackingMaster, ByVal arrRecs As List(Of cTrackMasterRec), ByVal objRec As cTrackMasterRec, ByVal lClerk As Long, ByRef arrFile() As Byte) As String
        Dim szReason As String = Nothing
        If LockedElsewhere(objRec) Then
            szReason = "Track Locked On ECR " & objRec.m_iLockedOnEcr
        ElseIf objRec.m_lTrackLockedToClerk <> 0 AndAlso objRec.m_lTrackLockedToClerk <> lClerk Then
            szReason = "Track Locked To Clerk " & objRec.m_lTrackLockedToClerk
        End If
        If szReason IsNot Nothing Then Return String.Join(cTCPDataBuffer2.SEPERATOR, "1", objRec.m_iLockedOnEcr, objRec.m_lLockedToClerk, szReason, objRec.m_lTrackLockedToClerk, objRec.m_lEFTLockedOnEcr, objRec.m_szFileName)
        Try
            arrFile = File.ReadAllBytes(TrackPath(objRec.m_szFileName))
        Catch ex As Exception
            Return "4"
        End Try
        objRec.m_iLockedOnEcr = m_iFromEcr
        objRec.m_lLockedToClerk = lClerk
        objTable.SaveRecords(arrRecs)
        Return Nothing
    End Function

    ''' <summary>
    ''' Code 2 (file name, size, suspended, newly created, items), the go-ahead and the bytes; with
    ''' bAck (OpenTrack) the client's "1"/"0" is read and answered at once. False when the client
    ''' did not get the track.
    ''' </summary>
    Private Function SendTrack(ByVal objRec As cTrackMasterRec, ByVal arrFile() As Byte, ByVal bNew As Boolean, ByVal bAck As Boolean) As Boolean
        If Not SendTrackBytes(String.Join(cTCPDataBuffer2.SEPERATOR, "2", objRec.m_szFileName, arrFile.Length, objRec.m_bSuspended, bNew, objRec.m_lItems), arrFile) Then Return False
        If Not bAck Then Return True
        Dim objAck As cTCPDataBuffer2 = ReadPacket(READ_TIMEOUT_SECONDS)
        If objAck Is Nothing Then Return False
        SendReply("1")
        Return objAck.DataString = "1"
    End Function

    ''' <summary>
    ''' A download with a reply of its own layout: szReply, the client's go-ahead, then the bytes
    ''' (an empty file is answered with an empty packet). A till that gives up on the download
    ''' sends its next job or DISCONNECT instead of the go-ahead: that job is done, or the session
    ''' ends, and nothing is sent.
    ''' </summary>
    Private Function SendTrackBytes(ByVal szReply As String, ByVal arrFile() As Byte) As Boolean
        If Not SendReply(szReply) Then Return False
        Dim objGoAhead As cTCPDataBuffer2 = ReadPacket(READ_TIMEOUT_SECONDS)
        If objGoAhead Is Nothing Then Return False
        Select Case objGoAhead.PacketType
            Case cTCPServer2.PacketTypes.NORMAL
                If arrFile.Length = 0 Then Return SendReply(String.Empty)
                Return SendBytes(arrFile, arrFile.Length)
            Case cTCPServer2.PacketTypes.INITJOB
                DoJob(objGoAhead)
            Case cTCPServer2.PacketTypes.DISCONNECT
                m_bAbortSessions = True
        End Select
        Return False
    End Function

    ''' <summary>
    ''' An upload of lSize bytes that must be a transaction; it then replaces szFile and is
    ''' returned. Otherwise "0" is answered, szFile is left as it was and Nothing is returned.
    ''' </summary>
    Private Function ReceiveTrack(ByVal szFile As String, ByVal lSize As Long) As cTransaction
        Dim szTemp As String = szFile & ".tmp"
        Dim objTrans As cTransaction = Nothing
        If ReceiveFile(szTemp, lSize) Then objTrans = cTransaction.Deserialize(szTemp)
        If objTrans Is Nothing Then
            Reply("Cannot DeSerialize Track")
        Else
            SyncLock m_objTableLock
                File.Copy(szTemp, szFile, True)
            End SyncLock
        End If
        cUtilities.DeleteFile(szTemp)
        Return objTrans
    End Function

    ''' <summary>
    ''' Makes the change of job eJob, with the request's fields arrFields, to the record of track
    ''' szName and saves the table, unless the change is refused; the refusal, "Track Not Found" or
    ''' Nothing is returned. ChangeTransactionGUID without objTrans only checks the change; with
    ''' objTrans, the uploaded track, the record takes the new name.
    ''' </summary>
    Private Function EditTrack(ByVal eJob As cTCPServer2.IRCJobTypes, ByVal szName As String, ByVal arrFields() As String, Optional ByVal objTrans As cTransaction = Nothing) As String
        Dim objTable As New cTrackingMaster(m_szAppPath)
        Dim szRefusal As String = Nothing
        SyncLock m_objTableLock
            Dim arrRecs As List(Of cTrackMasterRec) = objTable.LoadRecords
            Dim objRec As cTrackMasterRec = FindTrack(arrRecs, szName)
            If objRec Is Nothing Then Return "Track Not Found"
            ' Most changes are refused while another till holds the track.
            If LockedElsewhere(objRec) Then szRefusal = "Track Locked On ECR " & objRec.m_iLockedOnEcr
            Select Case eJob
                Case cTCPServer2.IRCJobTypes.ChangeTransactionGUID
                    If objTrans IsNot Nothing Then
                        szRefusal = Nothing
                        If String.Compare(szName, arrFields(2), True) <> 0 Then cUtilities.DeleteFile(TrackPath(szName))
                        FillTrackRec(objRec, arrFields(2), objTrans)
                    End If
                Case cTCPServer2.IRCJobTypes.GetTrackFileForBillPrint
                    objRec.m_iLockedOnEcr = m_iFromEcr
                Case cTCPServer2.IRCJobTypes.SetTrackOwner
                    ' The new owner may be the till that holds it.
                    If objRec.m_iLockedOnEcr = cUtilities.StringToInt(arrFields(1)) Then szRefusal = Nothing
                    objRec.m_iLockedOnEcr = cUtilities.StringToInt(arrFields(1))
                Case cTCPServer2.IRCJobTypes.EditClerkLock
                    objRec.m_lTrackLockedToClerk = cUtilities.StringToLong(arrFields(1))
                Case cTCPServer2.IRCJobTypes.EditTrackingRecord
                    If szRefusal Is Nothing Then szRefusal = SetTrackField(objRec, arrFields(2), arrFields(1))
                Case cTCPServer2.IRCJobTypes.ResetTrackLocksForTrack
                    szRefusal = Nothing
                    ClearLock(objRec)
                    If cUtilities.StringToBool(arrFields(3)) Then objRec.m_lTrackLockedToClerk = 0
                Case cTCPServer2.IRCJobTypes.OpenTrack, cTCPServer2.IRCJobTypes.GetTrackForUpdate, cTCPServer2.IRCJobTypes.MoveTrack
                    ' The asking till took the track but did not get it: it is freed.
                    szRefusal = Nothing
                    If objRec.m_iLockedOnEcr = m_iFromEcr Then ClearLock(objRec)
            End Select
            If szRefusal Is Nothing Then objTable.SaveRecords(arrRecs)
        End SyncLock
        Return szRefusal
    End Function

    ''' <summary>
    ''' True when job eJob, with the request's fields arrFields, picks objRec.
    ''' </summary>
    Private Shared Function TrackPicked(ByVal eJob As cTCPServer2.IRCJobTypes, ByVal arrFields() As String, ByVal objRec As cTrackMasterRec) As Boolean
        Select Case eJob
            Case cTCPServer2.IRCJobTypes.TracksList
                ' location, type, suspended, training, float in location only, offset
                Return objRec.m_bSuspended = cUtilities.StringToBool(arrFields(2)) AndAlso objRec.m_bTraining = cUtilities.StringToBool(arrFields(3)) AndAlso TrackMatches(objRec, TrackType(arrFields(1)), cUtilities.StringToLong(arrFields(5)), cUtilities.StringToLong(arrFields(0)), cUtilities.StringToBool(arrFields(4)))
            Case cTCPServer2.IRCJobTypes.OpenTracksList
                ' location, type, offset, bill no, float in location only, True
                Return (cUtilities.StringToLong(arrFields(3)) = 0 OrElse objRec.m_lBillNo = cUtilities.StringToLong(arrFields(3))) AndAlso TrackMatches(objRec, TrackType(arrFields(1)), cUtilities.StringToLong(arrFields(2)), cUtilities.StringToLong(arrFields(0)), cUtilities.StringToBool(arrFields(4)))
            Case cTCPServer2.IRCJobTypes.GetTrackInfo
                ' type, offset, location, float in location only, training, engineer
                Return objRec.m_bTraining = cUtilities.StringToBool(arrFields(4)) AndAlso TrackMatches(objRec, TrackType(arrFields(0)), cUtilities.StringToLong(arrFields(1)), cUtilities.StringToLong(arrFields(2)), cUtilities.StringToBool(arrFields(3)))
            Case cTCPServer2.IRCJobTypes.GetTrackListFromTrackCard
                ' card (the track's number), training, engineer, location, and whether clerk
                ' floats, tables and tabs are kept to their location
                Dim iLocationOnly As Integer = 5
                If objRec.m_eTrackType = cTransaction.eTrackType.ClerkFloat Then iLocationOnly = 4
                If objRec.m_eTrackType = cTransaction.eTrackType.RoomSlip Then iLocationOnly = 6
                Return objRec.m_lOffset = cUtilities.StringToLong(arrFields(0)) AndAlso objRec.m_bTraining = cUtilities.StringToBool(arrFields(1)) AndAlso (objRec.m_lLocation = cUtilities.StringToLong(arrFields(3)) OrElse Not cUtilities.StringToBool(arrFields(iLocationOnly)))
            Case cTCPServer2.IRCJobTypes.AnySuspendedSales
                ' location, clerk, current GUID, training, float in location only
                Return objRec.m_bSuspended AndAlso objRec.m_szTransGUID <> arrFields(2) AndAlso objRec.m_bTraining = cUtilities.StringToBool(arrFields(3)) AndAlso (objRec.m_lLocation = cUtilities.StringToLong(arrFields(0)) OrElse Not cUtilities.StringToBool(arrFields(4)))
            Case cTCPServer2.IRCJobTypes.ResetAllTrackLocks
                ' all locks (1/0), clerk
                Return cUtilities.StringToBool(arrFields(0)) OrElse (objRec.m_lLockedToClerk <> 0 AndAlso objRec.m_lLockedToClerk = cUtilities.StringToLong(arrFields(1)))
            Case cTCPServer2.IRCJobTypes.ResetAllTrackLocksForTill
                ' till, clerk
                Return objRec.m_iLockedOnEcr = cUtilities.StringToInt(arrFields(0))
        End Select
        ' GetMasterTracksList: every track.
        Return True
    End Function

    ''' <summary>
    ''' ResetAllTrackLocks and ResetAllTrackLocksForTill: the locks of the records the job picks go.
    ''' </summary>
    Private Sub ResetLocks(ByVal eJob As cTCPServer2.IRCJobTypes, ByVal arrFields() As String)
        Dim objTable As New cTrackingMaster(m_szAppPath)
        SyncLock m_objTableLock
            Dim arrRecs As List(Of cTrackMasterRec) = objTable.LoadRecords
            For Each objRec As cTrackMasterRec In arrRecs
                If TrackPicked(eJob, arrFields, objRec) Then ClearLock(objRec)
            Next
            objTable.SaveRecords(arrRecs)
        End SyncLock
    End Sub

    ''' <summary>
    ''' The records job eJob picks, one a field: TrackInfoReply with bTrackInfo, else SendString.
    ''' </summary>
    Private Function ListTracks(ByVal eJob As cTCPServer2.IRCJobTypes, ByVal arrFields() As String, ByVal bTrackInfo As Boolean) As String
        Dim arrLines As New List(Of String)
        SyncLock m_objTableLock
            For Each objRec As cTrackMasterRec In New cTrackingMaster(m_szAppPath).LoadRecords
                If TrackPicked(eJob, arrFields, objRec) Then arrLines.Add(If(bTrackInfo, objRec.TrackInfoReply, objRec.SendString))
            Next
        End SyncLock
        Return String.Join(cTCPDataBuffer2.SEPERATOR, arrLines)
    End Function

    ''' <summary>
    ''' Removes objRec from the records (the caller saves them) and deletes the track's body.
    ''' </summary>
    Private Sub DropTrack(ByVal arrRecs As List(Of cTrackMasterRec), ByVal objRec As cTrackMasterRec)
        arrRecs.Remove(objRec)
        cUtilities.DeleteFile(TrackPath(objRec.m_szFileName))
    End Sub

    ''' <summary>
    ''' RemoveTrack and SubTrackFinalized: the refusal ("Track Not Found" or ChangeRefusal's), or
    ''' Nothing when the track may go; with bRemove it then goes.
    ''' </summary>
    Private Function RemoveTrack(ByVal szName As String, ByVal bRemove As Boolean, ByVal eJob As cTCPServer2.IRCJobTypes) As String
        Dim objTable As New cTrackingMaster(m_szAppPath)
        Dim szRefusal As String = "Track Not Found"
        SyncLock m_objTableLock
            Dim arrRecs As List(Of cTrackMasterRec) = objTable.LoadRecords
            Dim objRec As cTrackMasterRec = FindTrack(arrRecs, szName)
            If objRec IsNot Nothing Then szRefusal = ChangeRefusal(objRec)
            If szRefusal Is Nothing AndAlso bRemove Then
                DropTrack(arrRecs, objRec)
                objTable.SaveRecords(arrRecs)
            End If
        End SyncLock
        If szRefusal Is Nothing Then RaiseEvent OnTrackUpdated(Me, New cTCPServer2.TrackUpdatedEventArgs(m_iFromEcr, szName, eJob))
        Return szRefusal
    End Function

    ''' <summary>
    ''' EditTrackingRecord: sets the field of objRec named szField, its member name without the m_
    ''' and type prefix (Description, BillNo, Suspended ...); Nothing, or the refusal.
    ''' </summary>
    Private Shared Function SetTrackField(ByVal objRec As cTrackMasterRec, ByVal szField As String, ByVal szValue As String) As String
        For Each objField As Reflection.FieldInfo In GetType(cTrackMasterRec).GetFields
            ' The name starts after m_ and the lower-case type prefix.
            Dim iStart As Integer = 2
            Do While iStart < objField.Name.Length AndAlso Char.IsLower(objField.Name(iStart))
                iStart += 1
            Loop
            If String.Compare(objField.Name.Substring(iStart), szField, True) = 0 Then
                Dim objValue As Object
                Select Case Type.GetTypeCode(objField.FieldType)
                    Case TypeCode.String
                        objValue = szValue
                    Case TypeCode.Boolean
                        objValue = cUtilities.StringToBool(szValue)
                    Case TypeCode.Double
                        objValue = cUtilities.StringToDouble(szValue)
                    Case Else
                        objValue = Convert.ChangeType(cUtilities.StringToLong(szValue), Type.GetTypeCode(objField.FieldType))
                End Select
                If objField.FieldType.IsEnum Then objValue = [Enum].ToObject(objField.FieldType, objValue)
                objField.SetValue(objRec, objValue)
                Return Nothing
            End If
        Next
        Return "Unknown Field " & szField
    End Function

#End Region

End Class
