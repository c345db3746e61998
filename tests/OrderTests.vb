Imports System.IO
Imports EposComms
Imports EposDatabase
Imports Xunit
Imports StockData = EposComms.cTCPClient2.cSetAdvancedPLUStockQtyData
Imports Balance = EposDatabase.cPluStockQtyBalance.cEngine.cBalanceRec

''' <summary>
''' Tests of the order, booking, waiting-list, stock and code jobs a till sends to the master, each
''' checked by reading the result back through the same till.
''' </summary>
Public Class OrderTests
    ''' <summary>
    ''' Holds the last KioskOrderUpdated event and stays Nothing if none fires; xUnit makes a new
    ''' instance for each test, so no event carries over from one test to another.
    ''' </summary>
    Private m_objKioskEvent As cTCPServer2.KioskOrderUpdatedEventArgs

    Private Sub OnKioskOrderUpdated(ByVal sender As Object, ByVal e As cTCPServer2.KioskOrderUpdatedEventArgs)
        m_objKioskEvent = e
    End Sub

    ''' <summary>
    ''' Seeds a table at AppPath plus name ".dat", one record per line in the form TrackInfoReply
    ''' gives, so the master starts with known rows.
    ''' </summary>
    Private Shared Sub WriteTable(ByVal objMaster As TestMaster, ByVal szTable As String, ByVal ParamArray arrRecords() As String)
        File.WriteAllLines(objMaster.AppPath & szTable & ".dat", arrRecords)
    End Sub

    <Fact>
    Public Sub KioskAndInStoreOrdersListUpdateAndTrack()
        Using objMaster As New TestMaster
            ' Starts at status 1 and is changed to 3 further down, so the update can be seen in
            ' the next fetch.
            Dim objKiosk As New cKioskOrders.cKioskOrdersRec With {.m_szKioskOrderRef = "K1", .m_szKioskID = "KS", .m_iStatus = 1}
            Dim objInStore As New cInstoreOrders.cInStoreOrdersRec With {.m_szOrderRef = "S1"}
            WriteTable(objMaster, "KioskOrders", objKiosk.TrackInfoReply)
            WriteTable(objMaster, "InStoreOrders", objInStore.TrackInfoReply)
            Dim objTrans As New cTransaction With {.Description = "Order"}
            Dim szTotals As String = Nothing
            ' GetKioskTransaction and GetInStoreTransaction read T1.Bin and T2.Bin from these
            ' folders; the till's Temp folder is created too, as AnOrderThatDoesNotExist also does
            ' before it fetches a transaction.
            Directory.CreateDirectory(objMaster.AppPath & "KioskOrders")
            Directory.CreateDirectory(objMaster.AppPath & "InStoreOrders")
            Directory.CreateDirectory(objMaster.TillPath & "Temp")
            ' Both files hold the same transaction, so its GUID and its Description identify it
            ' when it is read back.
            objTrans.Serialize(objMaster.AppPath & "KioskOrders/T1.Bin", szTotals)
            objTrans.Serialize(objMaster.AppPath & "InStoreOrders/T2.Bin", szTotals)
            ' The handler is attached before any update so that the event raised by
            ' UpdateKioskOrder is captured.
            AddHandler objMaster.Server.OnKioskOrderUpdated, AddressOf OnKioskOrderUpdated
            Dim objTill As cTCPClient2 = objMaster.Till

            Dim objKiosks As cTCPClient2.cKioskOrdersTillRec = Nothing
            objTill.GetKioskOrders(objKiosks)
            Assert.Equal(1, objKiosks.m_arrRecords.Length)
            Assert.Equal("KS", objKiosks.m_arrRecords(0).m_szKioskID)
            objKiosk.m_iStatus = 3
            ' The event carries FromECR 2, which is the sending till's terminal number, along with
            ' the record's reference, kiosk and new status.
            objTill.UpdateKioskOrder(objKiosk, Nothing)
            Assert.Equal({"2", "K1", "KS", "3"}, {CStr(m_objKioskEvent.FromECR), m_objKioskEvent.KioskOrderRef, m_objKioskEvent.KioskID, CStr(m_objKioskEvent.Status)})
            ' The result is reset to Nothing before the second fetch, so the asserts read what the
            ' fetch returned and not the earlier list.
            objKiosks = Nothing
            objTill.GetKioskOrders(objKiosks)
            Assert.Equal(1, objKiosks.m_arrRecords.Length)
            Assert.Equal(3, objKiosks.m_arrRecords(0).m_iStatus)
            ' The name is given without an extension; the master adds ".Bin", as the error text in
            ' AnOrderThatDoesNotExist shows.
            Assert.Equal(objTrans.TransactionGUID, objTill.GetKioskTransaction("T1").m_objTransaction.TransactionGUID)

            Dim objStores As cTCPClient2.cInStoreOrdersTillRec = Nothing
            Dim objStoreResult As New cTCPClient2.cUpdateInStoreOrderResult
            objTill.UpdateInStoreOrder(objInStore, objStoreResult)
            Assert.False(objStoreResult.m_bError)
            ' Updating S1, which is already in the table, still leaves a single row, so the update
            ' did not add a duplicate.
            objTill.GetInStoreOrders(objStores)
            Assert.Equal(1, objStores.m_arrRecords.Length)
            Assert.Equal("S1", objStores.m_arrRecords(0).m_szOrderRef)
            Assert.Equal("Order", objTill.GetInStoreTransaction("T2").m_objTransaction.Description)
            objTill.Disconnect()
        End Using
    End Sub

    <Fact>
    Public Sub AnOrderThatDoesNotExist()
        Using objMaster As New TestMaster
            Directory.CreateDirectory(objMaster.TillPath & "Temp")
            AddHandler objMaster.Server.OnKioskOrderUpdated, AddressOf OnKioskOrderUpdated
            Dim objTill As cTCPClient2 = objMaster.Till
            ' A missing transaction file comes back as m_bError with "Cannot Open File: " and the
            ' name with ".Bin" added, rather than as an exception.
            Dim objTrack As cTCPClient2.cGetKioskTransactionResult = objTill.GetKioskTransaction("T9")
            Assert.True(objTrack.m_bError)
            Assert.Equal("Cannot Open File: T9.Bin", objTrack.m_szError)
            ' K9 is in no table; the asserts below show that no event fires and no row appears.
            objTill.UpdateKioskOrder(New cKioskOrders.cKioskOrdersRec With {.m_szKioskOrderRef = "K9"}, Nothing)
            Dim objKiosks As cTCPClient2.cKioskOrdersTillRec = Nothing
            objTill.GetKioskOrders(objKiosks)
            Assert.Null(m_objKioskEvent)
            ' With no KioskOrders table at all, m_arrRecords is Nothing rather than an empty
            ' array.
            Assert.Null(objKiosks.m_arrRecords)
            Dim objResult As New cTCPClient2.cUpdatePlayLinkRecordResult
            ' An unknown booking ID gives m_bError with "Booking Not Found: " followed by the ID.
            objTill.UpdatePlayLinkRecord(New cPlayLinkBookingsHead.cPlayLinkBookingsHeadRec With {.m_lDataBaseID = 7}, objResult)
            Assert.True(objResult.m_bError)
            Assert.Equal("Booking Not Found: 7", objResult.m_szError)
            objTill.Disconnect()
        End Using
    End Sub

    <Fact>
    Public Sub SteltronicOrdersFilterAndPlayLinkCheckins()
        Using objMaster As New TestMaster
            ' A1 has offset 10, a game line and status new; A2 has offset 10, a product line and
            ' status new; A3 has offset 11, a game line and status sent.
            WriteTable(objMaster, "SteltronicOrders",
                       New cSteltronicOrdersHead.cSteltronicOrdersHeadRec With {.m_szOrderNo = "A1", .m_lOffset = 10, .m_eLineType = cSteltronicOrdersDet.cSteltronicOrdersDetRec.eLineType.eGame, .m_eStatusCode = cSteltronicOrdersHead.cSteltronicOrdersHeadRec.eStatusCode.eNew}.TrackInfoReply,
                       New cSteltronicOrdersHead.cSteltronicOrdersHeadRec With {.m_szOrderNo = "A2", .m_lOffset = 10, .m_eLineType = cSteltronicOrdersDet.cSteltronicOrdersDetRec.eLineType.eProduct, .m_eStatusCode = cSteltronicOrdersHead.cSteltronicOrdersHeadRec.eStatusCode.eNew}.TrackInfoReply,
                       New cSteltronicOrdersHead.cSteltronicOrdersHeadRec With {.m_szOrderNo = "A3", .m_lOffset = 11, .m_eLineType = cSteltronicOrdersDet.cSteltronicOrdersDetRec.eLineType.eGame, .m_eStatusCode = cSteltronicOrdersHead.cSteltronicOrdersHeadRec.eStatusCode.eSent}.TrackInfoReply)
            Dim objBooking As New cPlayLinkBookingsHead.cPlayLinkBookingsHeadRec With {.m_lDataBaseID = 1, .m_eStatus = cPlayLinkBookingsHead.eStatus.eBooked}
            WriteTable(objMaster, "PlayLinkBookings", objBooking.TrackInfoReply,
                       New cPlayLinkBookingsHead.cPlayLinkBookingsHeadRec With {.m_lDataBaseID = 2, .m_eStatus = cPlayLinkBookingsHead.eStatus.eCheckedIn}.TrackInfoReply)
            Dim objTill As cTCPClient2 = objMaster.Till

            Dim objOrders As cTCPClient2.cSteltronicOrdersTillRec = Nothing
            ' Filtering on offset 10 and a game line keeps only A1: A2 is dropped for its line
            ' type and A3 for its offset, while eNone status and a blank order number leave A1 in.
            objTill.GetSteltronicOrders(objOrders, 10, cSteltronicOrdersDet.cSteltronicOrdersDetRec.eLineType.eGame, cSteltronicOrdersHead.cSteltronicOrdersHeadRec.eStatusCode.eNone, "")
            Assert.Equal(1, objOrders.m_arrRecords.Length)
            Assert.Equal("A1", objOrders.m_arrRecords(0).m_szOrderNo)
            objOrders = Nothing
            ' With offset 0, line type eNone, status eSent and order "A3", only A3 matches; offset
            ' 0 does not exclude A3, which sits at offset 11.
            objTill.GetSteltronicOrders(objOrders, 0, cSteltronicOrdersDet.cSteltronicOrdersDetRec.eLineType.eNone, cSteltronicOrdersHead.cSteltronicOrdersHeadRec.eStatusCode.eSent, "A3")
            Assert.Equal(1, objOrders.m_arrRecords.Length)
            Assert.Equal("A3", objOrders.m_arrRecords(0).m_szOrderNo)

            Dim objEcr As cECRRec = cGlobal.FindTerminal(objMaster.AppPath, 1, Nothing)
            ' The m_eStatus of the request is the filter, so only checked-in bookings are asked
            ' for.
            Dim objCheckins As New cTCPClient2.cPlayLinkCheckinRec With {.m_eStatus = cPlayLinkBookingsHead.eStatus.eCheckedIn}
            ' Only booking 2 is checked in, and Assert.Same shows that its row carries the very
            ' ECR object that was passed in.
            objTill.GetPlayLinkCheckins(objCheckins, objEcr)
            Assert.Equal(1, objCheckins.m_arrRecords.Length)
            Assert.Equal(2, objCheckins.m_arrRecords(0).m_lDataBaseID)
            Assert.Same(objEcr, objCheckins.m_arrRecords(0).m_objOnEcr)
            ' Booking 1 is checked in through the till, so the next fetch returns both bookings.
            objBooking.m_eStatus = cPlayLinkBookingsHead.eStatus.eCheckedIn
            Dim objResult As New cTCPClient2.cUpdatePlayLinkRecordResult
            objTill.UpdatePlayLinkRecord(objBooking, objResult)
            Assert.False(objResult.m_bError)
            objCheckins.m_arrRecords = Nothing
            objTill.GetPlayLinkCheckins(objCheckins, objEcr)
            Assert.Equal(2, objCheckins.m_arrRecords.Length)
            Dim arrIDs() As Long = {objCheckins.m_arrRecords(0).m_lDataBaseID, objCheckins.m_arrRecords(1).m_lDataBaseID}
            ' The IDs are sorted before comparing because the test does not depend on the order of
            ' the rows.
            Array.Sort(arrIDs)
            Assert.Equal({1L, 2L}, arrIDs)
            objTill.Disconnect()
        End Using
    End Sub

    <Fact>
    Public Sub WaitingListByAreaSMSAndRemove()
        Using objMaster As New TestMaster
            Dim objTill As cTCPClient2 = objMaster.Till
            Dim objResult As cTCPClient2.cRemoveWaitingListResult = Nothing
            ' Areas 1 and 2 get one entry each, and the same result object is passed to every
            ' call.
            objTill.UpdateWaitingList(New cWaitingList.cWaitingListRec With {.m_szGUID = "G1", .m_iAreaNo = 1}, objResult)
            objTill.UpdateWaitingList(New cWaitingList.cWaitingListRec With {.m_szGUID = "G2", .m_iAreaNo = 2}, objResult)
            ' G1 is still on the list, so the SMS update reports m_bDeleted False.
            objTill.UpdateSMSStatus("G1", cWaitingList.cWaitingListRec.eSMSStatus.eSent, objResult)
            Assert.False(objResult.m_bDeleted)
            Dim objList As cTCPClient2.cWaitingListTillRec = Nothing
            ' Asking for area 1 returns only G1, with the SMS status set above.
            objTill.GetWaitingList(objList, 1)
            Assert.Equal(1, objList.m_arrRecords.Length)
            Assert.Equal("G1", objList.m_arrRecords(0).m_szGUID)
            Assert.Equal(cWaitingList.cWaitingListRec.eSMSStatus.eSent, objList.m_arrRecords(0).m_eSMSStatus)

            ' A party that is not (or no longer) on the list is off it.
            objTill.RemoveWaitingList("G3", objResult)
            Assert.True(objResult.m_bDeleted)
            ' Removing G1, which is on the list, also reports m_bDeleted True, the same as for the
            ' unknown G3.
            objTill.RemoveWaitingList("G1", objResult)
            Assert.True(objResult.m_bDeleted)
            ' With objResult set to Nothing, UpdateSMSStatus must fill it itself, or the next line
            ' would fail.
            objResult = Nothing
            ' An SMS update for the removed G1 reports m_bDeleted True and does not put G1 back on
            ' the list.
            objTill.UpdateSMSStatus("G1", cWaitingList.cWaitingListRec.eSMSStatus.eDelivered, objResult)
            Assert.True(objResult.m_bDeleted)
            objList = Nothing
            objTill.GetWaitingList(objList, 1)
            ' Area 1 is now empty, and its list comes back as Nothing.
            Assert.Null(objList.m_arrRecords)
            objTill.Disconnect()
        End Using
    End Sub

    ''' <summary>
    ''' Sends one stock entry for a PLU, as a deduction or as a set, and returns the single balance
    ''' record that comes back.
    ''' </summary>
    Private Shared Function SendStock(ByVal objTill As cTCPClient2, ByVal bDeduct As Boolean, ByVal eType As StockData.ePLUItemType, ByVal lPLUNo As Long, ByVal dQty As Double, ByVal lBuffer As Long) As Balance
        Dim objData As New StockData
        ' Each entry is dated noon today, so all of them fall on today's date.
        objData.AddItem(eType, Date.Today.AddHours(12), lPLUNo, dQty, 0, lBuffer)
        Dim arrBalances As ArrayList = If(bDeduct, objTill.DeductStockQtyAdvanced(objData), objTill.SetAdvancedPLUStockQty(objData))
        Assert.Equal(1, arrBalances.Count)
        Return CType(arrBalances(0), Balance)
    End Function

    <Fact>
    Public Sub StockBalancesOpeningBalancesAndWastage()
        Using objMaster As New TestMaster
            Dim objTill As cTCPClient2 = objMaster.Till
            ' The reset sets the balance to 20; a sale of 3 and then wastage of 2 leave 20 - 3 - 2
            ' = 15.
            Assert.Equal(20.0, SendStock(objTill, False, StockData.ePLUItemType.eReset, 100, 20, 0).m_dBalance)
            SendStock(objTill, True, StockData.ePLUItemType.eSale, 100, 3, 0)
            Assert.Equal(15.0, SendStock(objTill, True, StockData.ePLUItemType.eWastage, 100, 2, 0).m_dBalance)

            Dim objQty As cTCPClient2.cGetAdvancedPLUStockQtyResult = objTill.GetAdvancedPLUStockQty(100, Date.Today)
            Assert.Equal({20.0, 3.0, 2.0, 15.0}, {objQty.m_dPrevBalance, objQty.m_dTotalSold, objQty.m_dTotalWasted, CDbl(objQty.TotalBalance)})
            ' Tomorrow's previous balance carries today's closing 15, with nothing sold, so its
            ' total is also 15.
            objQty = objTill.GetAdvancedPLUStockQty(100, Date.Today.AddDays(1))
            Assert.Equal({15.0, 0.0, 15.0}, {objQty.m_dPrevBalance, objQty.m_dTotalSold, CDbl(objQty.TotalBalance)})
            ' Yesterday is before the first stock entry and gives m_bError.
            Assert.True(objTill.GetAdvancedPLUStockQty(100, Date.Today.AddDays(-1)).m_bError)
            Dim objOpening As cTCPClient2.cGetAdvancedPLUOpeningBalances = objTill.GetAdvancedPLUOpeningBalances(Date.Today)
            Assert.Equal(1, objOpening.m_arrItems.Length)
            Assert.Equal(100, objOpening.m_arrItems(0).m_lPLUNo)
            Assert.Equal(20.0, objOpening.m_arrItems(0).m_dOpeningBalance)
            ' A count dated before the PLU's day sets only that day's opening balance.
            Dim objLate As New StockData
            ' Today.AddHours(-4) is 20:00 the day before; the count of 30 moves today's previous
            ' balance from 20 to 30, with the sale and wastage unchanged, so 30 - 3 - 2 = 25.
            objLate.AddItem(StockData.ePLUItemType.eReset, Date.Today.AddHours(-4), 100, 30, 0, 0)
            objTill.SetAdvancedPLUStockQty(objLate)
            objQty = objTill.GetAdvancedPLUStockQty(100, Date.Today)
            Assert.Equal({30.0, 3.0, 2.0, 25.0}, {objQty.m_dPrevBalance, objQty.m_dTotalSold, objQty.m_dTotalWasted, CDbl(objQty.TotalBalance)})

            WriteTable(objMaster, "WastageBook", New cWastageBookHead.cWastageBookHeadRec With {.m_lDataBaseID = 1}.TrackInfoReply,
                       New cWastageBookHead.cWastageBookHeadRec With {.m_lDataBaseID = 2}.TrackInfoReply)
            Dim objBook As cTCPClient2.cWasteageTillRec = Nothing
            objTill.GetWastageBook(objBook)
            Assert.Equal(2, objBook.m_arrRecords.Length)
            ' ResetWastage takes the ID as a string; afterwards only head 2 is left in the book.
            Assert.False(objTill.ResetWastage("1").m_bError)
            objBook = Nothing
            objTill.GetWastageBook(objBook)
            Assert.Equal(1, objBook.m_arrRecords.Length)
            Assert.Equal(2, objBook.m_arrRecords(0).m_lDataBaseID)
            objTill.Disconnect()
        End Using
    End Sub

    <Fact>
    Public Sub StockGoesOutOfStockAndBack()
        Using objMaster As New TestMaster
            Dim objTill As cTCPClient2 = objMaster.Till
            ' Set to 10 with lBuffer 5 gives eRestock; a sale of 6 takes it to 4 and eOutOfStock;
            ' a further sale of 1 takes it to 3 with eNone, since the state has not changed.
            Assert.Equal(Balance.eNotifyApiState.eRestock, SendStock(objTill, False, StockData.ePLUItemType.eReset, 200, 10, 5).m_eNotifyApiState)
            Assert.Equal(Balance.eNotifyApiState.eOutOfStock, SendStock(objTill, True, StockData.ePLUItemType.eSale, 200, 6, 5).m_eNotifyApiState)
            Assert.Equal(Balance.eNotifyApiState.eNone, SendStock(objTill, True, StockData.ePLUItemType.eSale, 200, 1, 5).m_eNotifyApiState)
            ' An adjustment adds to the balance instead of replacing it: 3 + 10 = 13, which brings
            ' back eRestock.
            Dim objBalance As Balance = SendStock(objTill, False, StockData.ePLUItemType.eAdjustment, 200, 10, 5)
            Assert.Equal(Balance.eNotifyApiState.eRestock, objBalance.m_eNotifyApiState)
            Assert.Equal(13.0, objBalance.m_dBalance)
            ' Whatever culture CommaCulture sets, the fractional quantity arrives intact: 13 + 2.5
            ' = 15.5.
            Using New CommaCulture
                Assert.Equal(15.5, SendStock(objTill, False, StockData.ePLUItemType.eAdjustment, 200, 2.5, 5).m_dBalance)
            End Using
            objTill.Disconnect()
        End Using
    End Sub

    <Fact>
    Public Sub RandomCodesAreUniquePerTypeUntilReset()
        Using objMaster As New TestMaster
            Dim objTill As cTCPClient2 = objMaster.Till
            ' Taking 3 codes and then 2 from the range 1 to 5 of type "A" covers each code exactly
            ' once, so no code repeats across calls; sorting removes any dependence on the order
            ' they come back in.
            Dim arrCodes As New List(Of String)(objTill.GetRandomCodes(3, 1, 5, "A").m_arrCodes)
            arrCodes.AddRange(objTill.GetRandomCodes(2, 1, 5, "A").m_arrCodes)
            arrCodes.Sort()
            Assert.Equal({"1", "2", "3", "4", "5"}, arrCodes)
            ' Type "B" draws on the same range on its own, so all five codes are available even
            ' though "A" has used them.
            Assert.Equal(5, objTill.GetRandomCodes(5, 1, 5, "B").m_arrCodes.Length)
            ' Even on success the reset reports its count in m_szError, here "5 Codes Reset".
            Dim objReset As cTCPClient2.cGetRandomCodesResult = objTill.ResetRandomCodes("A")
            Assert.False(objReset.m_bError)
            Assert.Equal("5 Codes Reset", objReset.m_szError)
            Assert.Equal(5, objTill.GetRandomCodes(5, 1, 5, "A").m_arrCodes.Length)
            objTill.Disconnect()
        End Using
    End Sub

    <Fact>
    Public Sub RandomCodeRangeUsedUp()
        Using objMaster As New TestMaster
            Dim objTill As cTCPClient2 = objMaster.Till
            objTill.GetRandomCodes(2, 7, 8, "A")
            ' Once 7 and 8 are taken, widening the range to 9 and asking for 2 returns the single
            ' code left, "9", together with the error text.
            Dim objCodes As cTCPClient2.cGetRandomCodesResult = objTill.GetRandomCodes(2, 7, 9, "A")
            Assert.Equal({"9"}, objCodes.m_arrCodes)
            Assert.True(objCodes.m_bError)
            Assert.Equal("No Codes Left Between 7 And 9", objCodes.m_szError)
            objTill.Disconnect()
        End Using
    End Sub

End Class
