Imports System.IO
Imports EposComms
Imports EposDatabase
Imports Xunit
Imports Codes = EposComms.cTCPClient2.eNumTrackResultReturnCodes
Imports StoreCodes = EposComms.cTCPClient2.cStoreTrackResult.eNumErrorCodes

Public Class TrackTests
    ''' <summary>
    ''' Every track in these tests is a table unless a test names another track type.
    ''' </summary>
    Private Const TABLE As cTransaction.eTrackType = cTransaction.eTrackType.Table
    ''' <summary>
    ''' Filled by OnTrackUpdated; xUnit makes a new TrackTests instance for each test, so the list
    ''' starts empty each time.
    ''' </summary>
    Private ReadOnly m_arrUpdated As New List(Of String)

    Private Sub OnTrackUpdated(ByVal sender As Object, ByVal e As cTCPServer2.TrackUpdatedEventArgs)
        m_arrUpdated.Add(e.GUID)
    End Sub

    ''' <summary>
    ''' Only ClerkID is set; the track calls in these tests need no other clerk field.
    ''' </summary>
    Private Shared Function Clerk(ByVal lClerkID As Long) As cClerkRec
        Return New cClerkRec With {.ClerkID = lClerkID}
    End Function

    ''' <summary>
    ''' Till iEcr of the master's settings, connected to it.
    ''' </summary>
    Private Shared Function TillAs(ByVal objMaster As TestMaster, ByVal iEcr As Integer) As cTCPClient2
        ' FindTerminal takes till iEcr from the master's settings file, so TillAs(objMaster, 1)
        ' connects as the master till itself and 2 as the bar till.
        Dim objTill As New cTCPClient2(objMaster.TillPath, cGlobal.FindTerminal(objMaster.AppPath, iEcr, Nothing))
        Assert.True(objTill.Connect("127.0.0.1", objMaster.Port))
        Return objTill
    End Function

    ''' <summary>
    ''' Asks for location 1 with the offset as the table number and "Table n" as its description.
    ''' bCreate False only finds an existing track. The 0 before the second False is the clerk-lock
    ''' argument; LockedTrackIsRefusedUntilReleased passes 22 there and gets "Track Locked To Clerk
    ''' 22".
    ''' </summary>
    Private Shared Function Open(ByVal objTill As cTCPClient2, ByVal lOffset As Long, Optional ByVal bCreate As Boolean = True, Optional ByVal lClerk As Long = 5, Optional ByVal bSuspended As Boolean = False) As cTCPClient2.TrackResult
        Return objTill.OpenTrack(1, Clerk(lClerk), TABLE, lOffset, 0, False, bSuspended, False, False, bCreate, "", "Table " & lOffset, 0, False, Nothing, 0)
    End Function

    ''' <summary>
    ''' StoreTrack takes the transaction both as an object and as a serialized stream, so the stream
    ''' is filled first; only the error code is kept.
    ''' </summary>
    Private Shared Function Store(ByVal objTill As cTCPClient2, ByVal objTrans As cTransaction, Optional ByVal lClerk As Long = 5) As StoreCodes
        Dim ms As New MemoryStream
        objTrans.Serialize(ms, String.Empty)
        Return objTill.StoreTrack(lClerk, lClerk, 1, objTrans, ms, False, False, False, 0).m_eErrorCode
    End Function

    ''' <summary>
    ''' VB Collection indexes start at 1.
    ''' </summary>
    Private Shared Function FirstRec(ByVal colRecs As Collection) As cTrackMasterRec
        Return CType(colRecs(1), cTrackMasterRec)
    End Function

    <Fact>
    Public Sub OpenStoreListAndRemove()
        Using objMaster As New TestMaster
            Dim objTill As cTCPClient2 = objMaster.Till
            AddHandler objMaster.Server.OnTrackUpdated, AddressOf OnTrackUpdated
            ' The master is empty and creation is off, so nothing is opened or created.
            Assert.Equal(Codes.TrackNotOnMaster, Open(objTill, 5, False).eReturn)
            Dim objOpen As cTCPClient2.TrackResult = Open(objTill, 5)
            Assert.Equal(Codes.TrackOK, objOpen.eReturn)
            Assert.True(objOpen.bNewTransCreated)
            Dim objTrans As cTransaction = objOpen.objTrans
            Assert.Equal(5L, objTrans.Offset)
            objTrans.Items.AddRange({"Beer", "Wine"})
            ' The handler was added before both opens, so the single GUID shows that only the
            ' store raised OnTrackUpdated.
            Assert.Equal(StoreCodes.eOK, Store(objTill, objTrans))
            Assert.Equal({objTrans.TransactionGUID}, m_arrUpdated.ToArray)

            ' After a store, m_iLockedOnEcr is 0, so storing releases the till's lock. Location 2
            ' has no tracks.
            Dim objRec As cTrackMasterRec = FirstRec(objTill.GetTracksList(1, TABLE, False, False, False, 0))
            Assert.Equal(2L, objRec.m_lItems)
            Assert.Equal(0, objRec.m_iLockedOnEcr)
            Assert.Equal(0, objTill.GetTracksList(2, TABLE, False, False, False, 0).Count)
            Assert.Equal(1, objTill.GetTracksList(1, TABLE, 5, 0, False).Count)
            Assert.Equal(1, objTill.GetMasterTracksList.Count)
            Assert.Equal("Table 5", FirstRec(objTill.GetTrackInfoList(5, TABLE, False, False, 1, False)).m_szDescription)
            Assert.Equal(1, objTill.GetTrackListFromTrackCard("5", False, False, 1, False, True, False).Count)
            Assert.Equal(1L, objTill.TrackCount(False, False))

            Dim szError As String = String.Empty
            Directory.CreateDirectory(objMaster.TillPath & "Temp")
            Assert.Equal(2, objTill.GetTransaction(objRec.m_szFileName, szError).Items.Count)
            Assert.Equal(2, objTill.GetTrackForBillPrint(objRec.m_szFileName, True).m_objTrans.Items.Count)
            Assert.True(objTill.GetMasterTrackFile(objRec.m_szFileName, objMaster.TillPath & "copy.bin"))
            ' A client that never called Connect cannot fetch the file.
            Assert.False(New cTCPClient2(objMaster.TillPath, cGlobal.FindTerminal(objMaster.AppPath, 2, Nothing)).GetMasterTrackFile(objRec.m_szFileName, objMaster.TillPath & "copy.bin"))
            ' Opening without creation finds the stored track and reports its 2 items.
            Assert.Equal(2L, Open(objTill, 5, False).lItemsOnTrack)
            ' A total with cents, on a till whose culture writes a decimal comma, keeps the track.
            Using New CommaCulture
                ' Under de-DE, 1.5 would be written "1,5"; the track count staying 1 shows the
                ' track is kept.
                Assert.Equal(StoreCodes.eOK, objTill.SubTrackFinalized(objTrans.TransactionGUID, False, 1.5D, "", False, TABLE, 5, 1).m_eErrorCode)
            End Using
            Assert.Equal(1L, objTill.TrackCount(False, False))
            ' Removing takes the count to 0, and a second remove reports "Track Not Found" in
            ' m_szError.
            Assert.Equal(StoreCodes.eOK, objTill.RemoveTrackFromMaster(objTrans.TransactionGUID, False, False, 1.5D, "", True, TABLE, 5).m_eErrorCode)
            Assert.Equal(0L, objTill.TrackCount(False, False))
            Assert.Contains("Track Not Found", objTill.RemoveTrackFromMaster(objTrans.TransactionGUID, False, False, 0D, "", True, TABLE, 5).m_szError)
        End Using
    End Sub

    <Fact>
    Public Sub SuspendedRemoveByNameDeleteAndClear()
        Using objMaster As New TestMaster
            Dim objTill As cTCPClient2 = objMaster.Till
            Dim szOne As String = Open(objTill, 1).objTrans.TransactionGUID
            Dim szTwo As String = Open(objTill, 2, True, 5, True).objTrans.TransactionGUID
            ' With szOne passed, the suspended track on table 2 is found. With szTwo passed, that
            ' track is passed over and no other suspended track is left.
            Assert.True(objTill.AnySuspendedTracks(1, 5, szOne, False, False))
            Assert.False(objTill.AnySuspendedTracks(1, 5, szTwo, False, False))
            ' A fresh transaction on table 1 makes a second track there, so a lookup without
            ' creation finds several entries.
            Assert.Equal(StoreCodes.eOK, Store(objTill, New cTransaction With {.TrackType = TABLE, .Offset = 1, .Location = 1}))
            Assert.Equal(Codes.MultiEntrys, Open(objTill, 1, False).eReturn)
            Assert.True(objTill.RemoveTrackByName(szOne))
            ' The first remove succeeds; the second finds nothing and returns False.
            Assert.False(objTill.RemoveTrackByName(szOne))
            Assert.Equal(StoreCodes.eOK, objTill.DeleteTrackFromMaster(szTwo).m_eErrorCode)
            Assert.Equal(StoreCodes.eError, objTill.DeleteTrackFromMaster(szTwo).m_eErrorCode)
            Open(objTill, 3)
            ' Clears every track, including the one just opened on table 3 and the duplicate on
            ' table 1.
            Assert.True(objTill.ClearAllTracks)
            Assert.Equal(0L, objTill.TrackCount(False, False))
            Assert.Equal(0, objTill.GetMasterTracksList.Count)
        End Using
    End Sub

    <Fact>
    Public Sub LockedTrackIsRefusedUntilReleased()
        Using objMaster As New TestMaster
            Dim objBar As cTCPClient2 = objMaster.Till
            Dim objMain As cTCPClient2 = TillAs(objMaster, 1)
            Dim objOpen As cTCPClient2.TrackResult = Open(objBar, 7)
            Dim szName As String = objOpen.objTrans.TransactionGUID
            ' The bar till still holds table 7 from Open with clerk 5. The main till, with clerk
            ' 6, is refused as CommsError and is told the lock details: ECR 2, clerk 5, and the
            ' GUID as file name.
            Dim objRefused As cTCPClient2.TrackResult = Open(objMain, 7, True, 6)
            Assert.Equal(Codes.CommsError, objRefused.eReturn)
            Assert.Equal(2, objRefused.LockedOnEcr)
            Assert.Equal(5L, objRefused.LockedToClerk)
            Assert.Equal(szName, objRefused.szFileName)
            Assert.Equal(2, objMain.GetTrackForUpdate(szName, Clerk(6)).LockedOnEcr)
            ' While the bar till holds the lock, store, move, field edit and owner change from
            ' another till are all refused.
            Assert.Equal(StoreCodes.eError, Store(objMain, objOpen.objTrans, 6))
            Assert.Equal("Track Is Locked", objMain.MoveTrack(szName, 8, Clerk(6)).szError)
            Assert.False(objMain.EditTrackMasterField(szName, "Description", "Window", Clerk(6)))
            Dim objTrackRec As New cTrackMasterRec With {.m_szFileName = szName}
            Assert.Equal("Track Locked On ECR 2", objMain.SetTrackOwner(objTrackRec, 1).m_szError)

            ' The till holding the lock may set the owner to till 1, after which the main till's
            ' update succeeds.
            Assert.True(objBar.SetTrackOwner(objTrackRec, 1).m_bOK)
            Assert.Equal(Codes.TrackOK, objMain.GetTrackForUpdate(szName, Clerk(6)).eReturn)
            Assert.True(objMain.ResetTrackLocksForTill(1, Clerk(6)))
            Assert.True(objBar.EditClerkLock(szName, 9))
            ' The clerk lock of 9 refuses clerk 5 even on the till that set it.
            Assert.Equal("Track Locked To Clerk 9", Open(objBar, 7).szError)
            ' Clearing the track's locks lets the description edit pass; an unknown field name
            ' still fails.
            Assert.True(objBar.ResetTrackLocksForTrack(2, szName, 5, True))
            Assert.True(objBar.EditTrackMasterField(szName, "Description", "Window", Clerk(5)))
            Assert.False(objBar.EditTrackMasterField(szName, "NoSuchField", "1", Clerk(5)))
            Assert.Equal(Codes.TrackOK, Open(objBar, 7).eReturn)
            ' This reset leaves the bar till's track unlocked (m_iLockedOnEcr 0) and writes
            ' DeviceDateTime.txt into the till folder.
            Assert.True(objMain.ResetAllTrackLocks(True, Clerk(6)))
            Assert.True(File.Exists(objMaster.TillPath & "DeviceDateTime.txt"))
            Dim objRec As cTrackMasterRec = FirstRec(objMain.GetMasterTracksList)
            Assert.Equal("Window", objRec.m_szDescription)
            Assert.Equal(0, objRec.m_iLockedOnEcr)
            ' A new track locked to another clerk is not handed over, and not kept.
            Assert.Equal("Track Locked To Clerk 22", objBar.OpenTrack(1, Clerk(5), TABLE, 8, 0, False, False, False, False, True, "", "Table 8", 22, False, Nothing, 0).szError)
            ' The count stays 1, so the refused new track on table 8 was not created.
            Assert.Equal(1L, objBar.TrackCount(False, False))
        End Using
    End Sub

    <Fact>
    Public Sub StaleStoreGetsTrackChanged()
        Using objMaster As New TestMaster
            Dim objBar As cTCPClient2 = objMaster.Till
            Dim objMain As cTCPClient2 = TillAs(objMaster, 1)
            Dim objTrans As cTransaction = Open(objBar, 3).objTrans
            Assert.Equal(StoreCodes.eOK, Store(objBar, objTrans))
            ' The main till opens the stored track with clerk 6 and adds "Soup". Its store makes
            ' the bar till's copy stale, so store, remove and finalize from the bar till are all
            ' refused.
            Dim objTheirs As cTransaction = Open(objMain, 3, False, 6).objTrans
            objTheirs.Items.Add("Soup")
            Assert.Equal(StoreCodes.eOK, Store(objMain, objTheirs, 6))
            Assert.Equal(StoreCodes.eTrackChangedSinceLastStore, Store(objBar, objTrans))
            Assert.Equal(StoreCodes.eTrackChangedSinceLastStore, objBar.RemoveTrackFromMaster(objTrans.TransactionGUID, False, False, 0D, "", True, TABLE, 3).m_eErrorCode)
            Assert.Equal(StoreCodes.eTrackChangedSinceLastStore, objBar.SubTrackFinalized(objTrans.TransactionGUID, False, 0D, "", True, TABLE, 3, 1).m_eErrorCode)
            ' The master still holds only the main till's single item, "Soup".
            Assert.Equal(1L, FirstRec(objMain.GetMasterTracksList).m_lItems)
            ' Both objects share one GUID; the main till made the last store, so its finalize
            ' passes and the track is gone.
            Assert.Equal(StoreCodes.eOK, objMain.SubTrackFinalized(objTrans.TransactionGUID, False, 0D, "", True, TABLE, 3, 1).m_eErrorCode)
            Assert.Equal(0L, objMain.TrackCount(False, False))
        End Using
    End Sub

    <Fact>
    Public Sub UpdateRenumberAndChangeGUID()
        Using objMaster As New TestMaster
            Dim objTill As cTCPClient2 = objMaster.Till
            Dim objTrans As cTransaction = Open(objTill, 4).objTrans
            Store(objTill, objTrans)
            ' Taking a track for update locks it to ECR 2, the calling till.
            Dim objUpdate As cTCPClient2.TrackResult = objTill.GetTrackForUpdate(objTrans.TransactionGUID, Clerk(5))
            Assert.Equal(Codes.TrackOK, objUpdate.eReturn)
            Assert.Equal(2, FirstRec(objTill.GetMasterTracksList).m_iLockedOnEcr)
            objUpdate.objTrans.Items.Add("Tea")
            Assert.True(objTill.StoreTrackAfterUpdate(objMaster.TillPath, objUpdate.objTrans, Clerk(5), 2))
            objUpdate.objTrans.Items.Add("Cake")
            objUpdate.objTrans.Serialize(objMaster.TillPath & "update.Bin", String.Empty)
            ' The file serialized after adding "Cake" is sent, and the master then reports 2
            ' items: "Tea" and "Cake".
            Assert.True(objTill.UpdateTrackInfo(5, 1, objUpdate.objTrans, New FileStream(objMaster.TillPath & "update.Bin", FileMode.Open), False, 2, True))
            Assert.Equal(2L, FirstRec(objTill.GetMasterTracksList).m_lItems)

            Dim ms As New MemoryStream
            objTrans.Serialize(ms, String.Empty)
            ' The first RoomSlip gets number 1 in m_lLongData, so the next sequence number is 2.
            Dim objNext As cTCPClient2.cStoreTrackResult = objTill.MakeTrackNextTableOrTab(5, 1, objTrans, ms, False, False, cTransaction.eTrackType.RoomSlip)
            Assert.Equal(StoreCodes.eOK, objNext.m_eErrorCode)
            Assert.Equal(1L, objNext.m_lLongData)
            Assert.Equal(2L, objTill.NextTableTabSeqNo(cTransaction.eTrackType.RoomSlip))

            Dim objNew As New cTransaction With {.TrackType = cTransaction.eTrackType.RoomSlip, .Offset = 1, .Location = 1}
            ' The old GUID no longer finds a transaction, and repeating the change from that GUID
            ' reports an error.
            Assert.False(objTill.ChangeTransactionGUID(objTrans.TransactionGUID, objNew).m_bError)
            Dim szError As String = String.Empty
            Directory.CreateDirectory(objMaster.TillPath & "Temp")
            Assert.Equal(cTransaction.eTrackType.RoomSlip, objTill.GetTransaction(objNew.TransactionGUID, szError).TrackType)
            Assert.Null(objTill.GetTransaction(objTrans.TransactionGUID, szError))
            Assert.True(objTill.ChangeTransactionGUID(objTrans.TransactionGUID, objNew).m_bError)
        End Using
    End Sub

    <Fact>
    Public Sub MoveTrackToAnotherTable()
        Using objMaster As New TestMaster
            Dim objTill As cTCPClient2 = objMaster.Till
            Dim objOne As cTransaction = Open(objTill, 1).objTrans
            objOne.Items.Add("Beer")
            Store(objTill, objOne)
            Dim objTwo As cTransaction = Open(objTill, 2).objTrans
            objTwo.Items.Add("Wine")
            Store(objTill, objTwo)
            Open(objTill, 3)
            ' Table 2 holds "Wine", so the move is refused. Table 3 was opened empty, so it can
            ' take the track.
            Assert.Equal("Destination Table Has Items", objTill.MoveTrack(objOne.TransactionGUID, 2, Clerk(5)).szError)
            Dim objMoved As cTCPClient2.TrackResult = objTill.MoveTrack(objOne.TransactionGUID, 3, Clerk(5))
            Assert.Equal(Codes.TrackOK, objMoved.eReturn)
            Assert.Equal(3L, objMoved.objTrans.Offset)
            Assert.Equal({"Beer"}, objMoved.objTrans.Items.ToArray)
            ' Two tracks remain, on tables 2 and 3: the moved track left table 1 and did not add
            ' to the empty one on table 3.
            Assert.Equal(2L, objTill.TrackCount(False, False))
            Assert.Equal("Track Not Found", objTill.MoveTrack("none", 4, Clerk(5)).szError)
        End Using
    End Sub

    <Fact>
    Public Sub BackupTracksAreKeptListedAndRemoved()
        Using objMaster As New TestMaster
            Dim objTill As cTCPClient2 = objMaster.Till
            Directory.CreateDirectory(objMaster.TillPath & "BackupToSend")
            Dim objTrans As New cTransaction With {.Location = 4}
            objTrans.Serialize(objMaster.TillPath & "BackupToSend\b1.Bin", String.Empty)
            ' The backup is named by its file's base name, without the folder or the .Bin suffix.
            Assert.True(objTill.SendBackupTrack("b1"))
            ' The True second argument counts backup tracks.
            Assert.Equal(1L, objTill.TrackCount(False, True))
            Assert.Equal(objTrans.TransactionGUID, FirstRec(objTill.GetBackupTracks(4).m_CollTracks).m_szTransGUID)
            ' Location 5 has no backups, so the collection itself is Nothing, not an empty one.
            Assert.Null(objTill.GetBackupTracks(5).m_CollTracks)
            Assert.True(objTill.RemoveBackupTrack("b1"))
            Assert.False(objTill.RemoveBackupTrack("b1"))
            Assert.Equal(0L, objTill.TrackCount(False, True))
        End Using
    End Sub

    <Fact>
    Public Sub ResyncSendsBackupsToTheMasterTill()
        Using objBackup As New TestMaster(Nothing, 16000)
            Dim szFile As String = objBackup.TillPath & "BackupToSend\b2.Bin"
            Directory.CreateDirectory(objBackup.TillPath & "BackupToSend")
            Call New cTransaction().Serialize(szFile, String.Empty)
            ' Till 2's program starts afresh: its server's first load starts the resync.
            cGlobal.gblThisEcr = Nothing
            Dim objTillServer As New cTCPServer2
            ' The till's own server runs on TillPath, whose settings name till 2, on its own free
            ' port.
            Assert.True(objTillServer.StartServer(objBackup.TillPath, TestMaster.FreePort, cTCPServer2.eNumServerType.eEposServer, False, Threading.ThreadPriority.Normal, False))
            ' Waits up to 50 × 100 ms = 5 s for the resync to delete the backup file, and stops
            ' early once it is gone.
            For i As Integer = 1 To 50
                If Not File.Exists(szFile) Then Exit For
                Threading.Thread.Sleep(100)
            Next
            ' Stopped before the asserts, so no further resync runs while the master is checked.
            objTillServer.StopServer(False)
            Assert.False(File.Exists(szFile))
            Assert.Equal(1L, objBackup.Till.TrackCount(False, True))
        End Using
    End Sub

    <Fact>
    Public Sub ClerkStatusIsKeptPerTill()
        Using objMaster As New TestMaster
            Dim objTill As cTCPClient2 = objMaster.Till
            Assert.True(objTill.SetClerkStatus(3, 7, True))
            ' The status is kept under the calling till's number, 2, and holds the clerk and
            ' location that were sent.
            Dim objStatus As cTCPServer2.cClerkStatus = CType(cTCPServer2.GetClerkStatus(2), cTCPServer2.cClerkStatus)
            Assert.Equal(7L, objStatus.Clerk)
            Assert.Equal(3, objStatus.Location)
            Assert.True(objTill.SetClerkStatus(3, 7, False))
            ' Sending False removes the till's entry rather than storing a cleared one.
            Assert.False(cTCPServer2.GetClerkStatus.ContainsKey(2))
        End Using
    End Sub
End Class
