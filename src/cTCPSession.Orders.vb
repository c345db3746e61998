Imports EposDatabase

' Orders, stock and random codes. The tables (see LoadTable) are KioskOrders, InStoreOrders,
' SteltronicOrders, PlayLinkBookings, WaitingList, WastageBook and RandomCodes; each keeps its key
' in the first Chr(31) field of its records. The track of a kiosk or in-store order is the
' serialised cTransaction KioskOrders\<track file name>.Bin or InStoreOrders\<track file name>.Bin
' in the app folder. Stock balances are kept by cPluStockQtyBalance.cEngine.
Partial Public Class cTCPSession

    ''' <summary>
    ''' One generator is shared by every session instance; in this file it is only drawn from inside
    ''' the SyncLock in GetRandomCodes, so each draw happens while the RandomCodes table is held.
    ''' </summary>
    Private Shared m_objCodeRandom As New Random

    ''' <summary>
    ''' Handles the order, booking, waiting list, wastage, stock and random code jobs, sending one
    ''' reply for each; any other job type returns False without a reply, and every handled job
    ''' returns True.
    ''' </summary>
    Private Function DoOrderJob(ByVal eJob As cTCPServer2.IRCJobTypes, ByVal szData As String) As Boolean
        ' szData is split once into at most four Chr(31) fields. Only the Steltronic, SMS status,
        ' stock and random code jobs read arrFields; the other jobs use szData whole.
        Dim arrFields() As String = SplitData(szData, ChrW(31), 4)
        Select Case eJob
            Case cTCPServer2.IRCJobTypes.GetKioskOrders
                SendReply(OrderRecords("KioskOrders"))
            Case cTCPServer2.IRCJobTypes.UpdateKioskOrder
                Dim objOrder As New cKioskOrders.cKioskOrdersRec
                ' The whole record comes from szData, and its order ref is the key matched against
                ' the first field of the stored records.
                objOrder.DecodeTrackInfoReply(szData)
                ' A False return is reported as the order not being found, and then no
                ' OnKioskOrderUpdated event is raised for the ecr.
                If PutRecord("KioskOrders", ChrW(31), 0, objOrder.m_szKioskOrderRef, objOrder.TrackInfoReply) Then
                    RaiseEvent OnKioskOrderUpdated(Me, New cTCPServer2.KioskOrderUpdatedEventArgs(m_iFromEcr, objOrder.m_szKioskOrderRef, objOrder.m_szKioskID, objOrder.m_iStatus))
                    SendReply("1")
                Else
                    SendReply("0" & ControlChars.Lf & "Order Not Found: " & objOrder.m_szKioskOrderRef)
                End If
            Case cTCPServer2.IRCJobTypes.GetInStoreOrders
                SendReply(OrderRecords("InStoreOrders"))
            Case cTCPServer2.IRCJobTypes.UpdateInStoreOrder
                Dim objOrder As New cInstoreOrders.cInStoreOrdersRec
                objOrder.DecodeTrackInfoReply(szData)
                If PutRecord("InStoreOrders", ChrW(31), 0, objOrder.m_szOrderRef, objOrder.TrackInfoReply) Then
                    SendReply("1")
                Else
                    SendReply("0" & ControlChars.Lf & "Order Not Found: " & objOrder.m_szOrderRef)
                End If
            Case cTCPServer2.IRCJobTypes.GetKioskTrackFile, cTCPServer2.IRCJobTypes.GetInStoreTrackFile
                ' szData is the bare track file name. The folder and the .Bin suffix are added
                ' here, and the bare name is also passed to SendFileToClient.
                SendFileToClient(m_szAppPath & If(eJob = cTCPServer2.IRCJobTypes.GetKioskTrackFile, "KioskOrders\", "InStoreOrders\") & szData & ".Bin", szData)

            Case cTCPServer2.IRCJobTypes.GetSteltronicOrders
                ' Offset, line type, status and order number; a 0 or empty filter takes every order.
                Dim lOffset As Long = cUtilities.StringToLong(arrFields(0))
                ' The line type and status filters are compared with the decoded enum values as
                ' integers.
                Dim iLineType As Integer = cUtilities.StringToInt(arrFields(1))
                Dim iStatus As Integer = cUtilities.StringToInt(arrFields(2))
                Dim arrReply As New List(Of String)
                For Each szRecord As String In LoadTable("SteltronicOrders")
                    Dim objOrder As New cSteltronicOrdersHead.cSteltronicOrdersHeadRec
                    ' Empty table lines are decoded too, but they fail the first test below and
                    ' are never sent.
                    objOrder.DecodeTrackInfoReply(szRecord)
                    ' For example, the fields 0, 2, 0 and an empty order number return every order
                    ' whose line type is 2, whatever its offset, status or order number.
                    If szRecord.Length > 0 AndAlso (lOffset = 0 OrElse objOrder.m_lOffset = lOffset) AndAlso (iLineType = 0 OrElse objOrder.m_eLineType = iLineType) AndAlso
                       (iStatus = 0 OrElse objOrder.m_eStatusCode = iStatus) AndAlso (arrFields(3).Length = 0 OrElse objOrder.m_szOrderNo = arrFields(3)) Then
                        arrReply.Add(szRecord)
                    End If
                Next
                SendReply(String.Join(ControlChars.Lf, arrReply))
            Case cTCPServer2.IRCJobTypes.GetPlayLinkCheckins
                Dim arrReply As New List(Of String)
                For Each szRecord As String In LoadTable("PlayLinkBookings")
                    Dim objBooking As New cPlayLinkBookingsHead.cPlayLinkBookingsHeadRec
                    objBooking.DecodeTrackInfoReply(szRecord)
                    ' szData holds the wanted booking status. It is parsed again for each record,
                    ' and only exact matches are sent.
                    If szRecord.Length > 0 AndAlso objBooking.m_eStatus = cUtilities.StringToInt(szData) Then arrReply.Add(szRecord)
                Next
                SendReply(String.Join(ControlChars.Lf, arrReply))
            Case cTCPServer2.IRCJobTypes.UpdatePlayLinkRecord
                Dim objBooking As New cPlayLinkBookingsHead.cPlayLinkBookingsHeadRec
                objBooking.DecodeTrackInfoReply(szData)
                ' The booking's database ID, as text, is the key of the PlayLinkBookings table.
                If PutRecord("PlayLinkBookings", ChrW(31), 0, CStr(objBooking.m_lDataBaseID), objBooking.TrackInfoReply) Then
                    SendReply("1")
                Else
                    SendReply("0" & ControlChars.Lf & "Booking Not Found: " & objBooking.m_lDataBaseID)
                End If

            ' The waiting list replies give "1" only when the entry is (or was already) off the list.
            Case cTCPServer2.IRCJobTypes.GetWaitingList
                Dim arrReply As New List(Of String)
                For Each szRecord As String In LoadTable("WaitingList")
                    Dim objEntry As New cWaitingList.cWaitingListRec
                    objEntry.DecodeTrackInfoReply(szRecord)
                    ' szData is the area number, and only entries of that area are sent.
                    If szRecord.Length > 0 AndAlso objEntry.m_iAreaNo = cUtilities.StringToInt(szData) Then arrReply.Add(szRecord)
                Next
                SendReply(String.Join(ControlChars.Lf, arrReply))
            Case cTCPServer2.IRCJobTypes.UpdateWaitingList
                Dim objEntry As New cWaitingList.cWaitingListRec
                objEntry.DecodeTrackInfoReply(szData)
                ' The entry is stored under its GUID, and the same key is used by UpdateSMSStatus
                ' and RemoveWaitingList. The PutRecord result is not checked here, and the reply
                ' is "0" in every case.
                PutRecord("WaitingList", ChrW(31), 0, objEntry.m_szGUID, objEntry.TrackInfoReply, True)
                SendReply("0")
            Case cTCPServer2.IRCJobTypes.UpdateSMSStatus
                Dim bFound As Boolean = False
                ' The lock spans the load, the change and the save, so a write made by another job
                ' between LoadTable and SaveTable cannot be lost.
                SyncLock m_objTableLock
                    Dim arrRecords As List(Of String) = LoadTable("WaitingList")
                    Dim i As Integer = FindRecord(arrRecords, ChrW(31), 0, arrFields(0))
                    If i >= 0 Then
                        Dim objEntry As New cWaitingList.cWaitingListRec
                        objEntry.DecodeTrackInfoReply(arrRecords(i))
                        ' arrFields(0) is the entry's GUID and arrFields(1) is the new SMS status
                        ' as an integer. Only that status is changed before the record is
                        ' re-encoded in place.
                        objEntry.m_eSMSStatus = CType(cUtilities.StringToInt(arrFields(1)), cWaitingList.cWaitingListRec.eSMSStatus)
                        arrRecords(i) = objEntry.TrackInfoReply
                        SaveTable("WaitingList", arrRecords)
                        bFound = True
                    End If
                End SyncLock
                ' This reply is inverted against the other updates: "0" means the entry was found
                ' and saved, and "1" means no entry has that GUID.
                SendReply(If(bFound, "0", "1"))
            Case cTCPServer2.IRCJobTypes.RemoveWaitingList
                ' Nothing as the record asks PutRecord to take out the entry whose key is szData.
                PutRecord("WaitingList", ChrW(31), 0, szData, Nothing)
                SendReply("1")

            Case cTCPServer2.IRCJobTypes.SetAdvancedPLUStockQty, cTCPServer2.IRCJobTypes.DeductStockQtyAdvanced
                Dim objData As New cTCPClient2.cSetAdvancedPLUStockQtyData
                ' Both job types are decoded into the same object, so any difference between
                ' setting and deducting stock lies in the decoded data and in SaveData.
                objData.DecodeTCPSendString(szData)
                Dim arrReply As New List(Of String)
                ' SaveData returns the balance records it produced. Each is sent as its
                ' TCPSendString, joined by Chr(3), and a Nothing result gives an empty reply.
                Dim arrBalances As ArrayList = objData.SaveData(m_szAppPath)
                If arrBalances IsNot Nothing Then
                    For Each objBalance As cPluStockQtyBalance.cEngine.cBalanceRec In arrBalances
                        arrReply.Add(objBalance.TCPSendString)
                    Next
                End If
                SendReply(String.Join(ChrW(3), arrReply))
            Case cTCPServer2.IRCJobTypes.GetAdvancedPLUStockQty
                ' arrFields(0) is the PLU number and arrFields(1) is the day.
                SendReply(GetPLUStockQty(cUtilities.StringToLong(arrFields(0)), DayAt(arrFields, 1)).TcpReplyData)
            Case cTCPServer2.IRCJobTypes.GetAdvancedPLUStockOpeningBalances
                ' A PLU's opening balance is its balance carried into the day; days before the
                ' engine's own day for the PLU are no longer known.
                Dim dtDay As Date = DayAt(arrFields, 0)
                Dim objResult As New cTCPClient2.cGetAdvancedPLUOpeningBalances
                Dim objRst As New cRecordset
                ' On failure GetBalances returns Nothing and leaves its message in m_szError, so
                ' the reply carries no records but carries the error text.
                Dim arrBalances As List(Of cPluStockQtyBalance.cEngine.cBalanceRec) = cPluStockQtyBalance.cEngine.GetBalances(m_szAppPath, objResult.m_szError)
                If arrBalances IsNot Nothing Then
                    For Each objBalance As cPluStockQtyBalance.cEngine.cBalanceRec In arrBalances
                        ' For example, take a balance for the 10th with m_dPrevBalance 5 and
                        ' TotalBalance 8. Asking for the 10th gives 5, asking for the 11th gives
                        ' 8, and asking for the 9th leaves the PLU out.
                        If dtDay >= objBalance.m_dtBusDate Then
                            ' One recordset is reused: each AddNew starts a fresh row, which
                            ' AddRec copies into the result.
                            objRst.AddNew()
                            objRst.Fields("PLUNo") = objBalance.m_lPLUNo
                            objRst.Fields("BusDate") = dtDay
                            objRst.Fields("OpeningBalance") = If(dtDay = objBalance.m_dtBusDate, objBalance.m_dPrevBalance, objBalance.TotalBalance)
                            objResult.AddRec(objRst)
                        End If
                    Next
                End If
                SendReply(objResult.TcpReplyData)
            Case cTCPServer2.IRCJobTypes.GetWastageBook
                SendReply(OrderRecords("WastageBook"))
            Case cTCPServer2.IRCJobTypes.ResetWastage
                ' szData lists the database IDs of the entries to take out of the book, comma separated.
                Dim arrIDs As New List(Of String)(szData.Split(","c))
                SyncLock m_objTableLock
                    Dim arrRecords As List(Of String) = LoadTable("WastageBook")
                    ' The walk runs backwards so that RemoveAt never shifts a record that has not
                    ' been checked yet.
                    For i As Integer = arrRecords.Count - 1 To 0 Step -1
                        If arrIDs.Contains(arrRecords(i).Split(ChrW(31))(0)) Then arrRecords.RemoveAt(i)
                    Next
                    SaveTable("WastageBook", arrRecords)
                End SyncLock
                SendReply("1")

            Case cTCPServer2.IRCJobTypes.GetRandomCodes
                ' The fields are the count, the lowest code, the highest code and the code type.
                SendReply(GetRandomCodes(cUtilities.StringToInt(arrFields(0)), cUtilities.StringToLong(arrFields(1)), cUtilities.StringToLong(arrFields(2)), arrFields(3)))
            Case cTCPServer2.IRCJobTypes.ResetRandomCodes
                Dim iRemoved As Integer
                SyncLock m_objTableLock
                    Dim arrRecords As List(Of String) = LoadTable("RandomCodes")
                    ' The count before removal minus the count after removal gives the number of
                    ' codes freed for the reply.
                    iRemoved = arrRecords.Count
                    For i As Integer = arrRecords.Count - 1 To 0 Step -1
                        ' Every code of the type in arrFields(0) is freed, whatever its range.
                        If arrRecords(i).Split(ChrW(31))(0) = arrFields(0) Then arrRecords.RemoveAt(i)
                    Next
                    iRemoved -= arrRecords.Count
                    SaveTable("RandomCodes", arrRecords)
                End SyncLock
                SendReply("1" & ControlChars.Lf & iRemoved & " Codes Reset")
            Case Else
                Return False
        End Select
        Return True
    End Function

    ''' <summary>
    ''' The records of szTable, one a reply field.
    ''' </summary>
    Private Function OrderRecords(ByVal szTable As String) As String
        ' Blank lines of the table are dropped, and the kiosk, in-store and wastage replies all go
        ' through here.
        Dim arrReply As New List(Of String)
        For Each szRecord As String In LoadTable(szTable)
            If szRecord.Length > 0 Then arrReply.Add(szRecord)
        Next
        Return String.Join(ControlChars.Lf, arrReply)
    End Function

    ''' <summary>
    ''' The PLU's stock figures for the day. The engine keeps one business day a PLU: a later day
    ''' starts from its stock on hand with no movements, an earlier one is no longer known.
    ''' m_dBalance is the day's movement, so TotalBalance is the stock on hand.
    ''' </summary>
    Private Function GetPLUStockQty(ByVal lPLUNo As Long, ByVal dtDay As Date) As cTCPClient2.cGetAdvancedPLUStockQtyResult
        Dim objResult As New cTCPClient2.cGetAdvancedPLUStockQtyResult
        Dim arrBalances As List(Of cPluStockQtyBalance.cEngine.cBalanceRec) = cPluStockQtyBalance.cEngine.GetBalances(m_szAppPath, objResult.m_szError)
        If arrBalances Is Nothing Then
            objResult.m_bError = True
            Return objResult
        End If
        Dim objBalance As cPluStockQtyBalance.cEngine.cBalanceRec = Nothing
        For Each objRec As cPluStockQtyBalance.cEngine.cBalanceRec In arrBalances
            ' If the table holds more than one record for the PLU, the first one wins.
            If objBalance Is Nothing AndAlso objRec.m_lPLUNo = lPLUNo Then objBalance = objRec
        Next
        ' An unknown PLU gives the empty default result with no error set.
        If objBalance Is Nothing Then Return objResult
        ' Days before the engine's day for the PLU are refused with a message whose date has the
        ' d/M/yyyy layout.
        If dtDay < objBalance.m_dtBusDate Then
            objResult.m_bError = True
            objResult.m_szError = "No Stock Figures For PLU " & lPLUNo & " On " & dtDay.ToString("d/M/yyyy")
            Return objResult
        End If
        objResult.m_dtLastProductionDate = objBalance.m_dtLastProduction
        objResult.m_dLastProductionQty = objBalance.m_dLastProductionQty
        ' For a later day the stock on hand becomes the previous balance, and the movement fields
        ' keep their defaults.
        objResult.m_dPrevBalance = objBalance.TotalBalance
        If dtDay = objBalance.m_dtBusDate Then
            objResult.m_dPrevBalance = objBalance.m_dPrevBalance
            objResult.m_dQuantityMade = objBalance.m_dMade
            objResult.m_dTotalAdjustments = objBalance.m_dAdjustments
            objResult.m_dTotalSold = objBalance.m_dSold
            objResult.m_dTotalWasted = objBalance.m_dWasted
            ' For example, with m_dPrevBalance 5 and TotalBalance 8 on the engine's own day, the
            ' reply shows a previous balance of 5 and a balance of 3. For any later day it shows a
            ' previous balance of 8.
            objResult.m_dBalance = objBalance.TotalBalance - objBalance.m_dPrevBalance
        End If
        Return objResult
    End Function

    ''' <summary>
    ''' iCount codes of szType, each drawn at random from the codes between lMin and lMax that no
    ''' code of the type holds yet, as "N"&lt;US&gt;code fields; an "E" field ends the list when
    ''' the range is used up. The codes given out are kept in the RandomCodes table as
    ''' type&lt;US&gt;code until ResetRandomCodes.
    ''' </summary>
    Private Function GetRandomCodes(ByVal iCount As Integer, ByVal lMin As Long, ByVal lMax As Long, ByVal szType As String) As String
        Dim arrReply As New List(Of String)
        SyncLock m_objTableLock
            Dim arrRecords As List(Of String) = LoadTable("RandomCodes")
            Dim arrUsed As New List(Of Long)
            For Each szRecord As String In arrRecords
                Dim arrCode() As String = SplitData(szRecord, ChrW(31), 2)
                Dim lCode As Long = cUtilities.StringToLong(arrCode(1))
                ' Only codes of this type that lie inside the range count as used. This keeps
                ' lFree equal to the number of free codes in the range.
                If arrCode(0) = szType AndAlso lCode >= lMin AndAlso lCode <= lMax Then arrUsed.Add(lCode)
            Next
            arrUsed.Sort()
            For i As Integer = 1 To iCount
                ' lFree is worked out again on each pass because every new code is added to
                ' arrUsed.
                Dim lFree As Long = lMax - lMin + 1 - arrUsed.Count
                If lFree <= 0 Then
                    arrReply.Add("E" & ChrW(31) & "No Codes Left Between " & lMin & " And " & lMax)
                    Exit For
                End If
                ' The n-th free code: step over each used code at or below it.
                Dim lCode As Long = lMin + CLng(Math.Floor(m_objCodeRandom.NextDouble * lFree))
                ' arrUsed is sorted, so the walk can stop at the first used code above lCode. For
                ' example, with lMin 1, lMax 5 and used codes 2 and 3, lFree is 3. A draw of index
                ' 1 steps from 2 to 3 to 4, which is the second free code of 1, 4 and 5.
                For Each lUsed As Long In arrUsed
                    If lUsed > lCode Then Exit For
                    lCode += 1
                Next
                ' The code is always free, so BinarySearch returns the complement of its insertion
                ' point. Not turns that into the index, which keeps arrUsed sorted for the next
                ' walk.
                arrUsed.Insert(Not arrUsed.BinarySearch(lCode), lCode)
                arrRecords.Add(szType & ChrW(31) & lCode)
                arrReply.Add("N" & ChrW(31) & lCode)
            Next
            ' The table is saved once, after all the codes are drawn, while the lock is still
            ' held. An "E" reply still saves any codes drawn before it.
            SaveTable("RandomCodes", arrRecords)
        End SyncLock
        Return String.Join(ControlChars.Lf, arrReply)
    End Function

End Class
