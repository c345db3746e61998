' Client-side requests that each send one job to a master over TCP through InitJob and turn the
' reply buffer into result objects for the caller. Most methods follow the same path: they build a
' job string (fields mostly separated by ChrW(31)), call InitJob with a job type and a timeout,
' check the reply Status, then decode DataArray elements or the DataString into records. When the
' status is not OK, they copy ErrorMessage into the result's error fields. GetTrackForUpdate alone
' does a second exchange: after an OK code it streams the track file into a staging .Bin file,
' deserializes it into a transaction and deletes the file. The list fetchers that take a ByRef
' result create it when Nothing is passed and grow its array by one element per non-empty reply
' entry. Option Strict Off lets reply strings be assigned to, and compared with, non-string
' members through implicit conversion.
Option Strict Off
Option Explicit On

Imports System.IO
Imports EposDatabase
Partial Public Class cTCPClient2

    ''' <summary>
    ''' You pass the transguid and get either back a track or the next available track to edit
    ''' </summary>
    Public Function GetTrackForUpdate(ByVal szTransGUID As String, ByRef objCurrentClerk As EposDatabase.cClerkRec) As cTCPClient2.TrackResult

        ' The result starts with an empty file name and error so callers can test them without a
        ' null check; every path below sets eReturn before returning.
        Dim objResult As New cTCPClient2.TrackResult
        objResult.szFileName = String.Empty
        objResult.szError = String.Empty

        Dim objReply As cTCPDataBuffer2 = Nothing
        cLog.Log(m_szAppPath, cLog.eLogType.TCPClientDebug, "In GetTrackForUpdate TransGUID " & szTransGUID)

        ' Without a clerk the job string cannot be built, so the call fails locally with
        ' CommsError before anything is sent to the master.
        If objCurrentClerk Is Nothing Then
            objResult.eReturn = cTCPClient2.eNumTrackResultReturnCodes.CommsError
            objResult.szError = "No Current Clerk"
            Return objResult
        End If

        ' FORMAT = clerkid,transguid
        objReply = InitJob(cTCPServer2.IRCJobTypes.GetTrackForUpdate, objCurrentClerk.ClerkID & ChrW(31) & szTransGUID & ChrW(31), 10)

        ' The job string is the clerk id and the trans GUID, each followed by ChrW(31), and it
        ' waits 10 seconds rather than RECIEVE_TIMEOUT_SECONDS. The first reply element is read as
        ' a result code only when the Status is OK.
        If objReply.Status = cTCPDataBuffer2.enumStatusTypes.OK Then

            ' The first element is a numeric code: 1 means refused, with lock details; 2 means the
            ' track is ready to download; 3 means multiple entries; 4 means not on the master. Any
            ' other number is reported as an unknown response.
            Select Case cUtilities.StringToInt(objReply(0))
                Case 1 ' Comm Error
                    objResult.eReturn = cTCPClient2.eNumTrackResultReturnCodes.CommsError
                    ' Lock details are read only when the reply carries more than the code. Fields
                    ' 4, 5 and 6 are optional and read only when the array is long enough, so a
                    ' four-field reply fills LockedOnEcr, LockedToClerk and szError and leaves the
                    ' rest at their defaults.
                    If objReply.DataArray.Length > 1 Then
                        objResult.LockedOnEcr = objReply.GetDataArrayValue(1)
                        objResult.LockedToClerk = objReply.GetDataArrayValue(2)
                        objResult.szError = objReply(3)
                        If objReply.DataArray.Length > 4 Then
                            objResult.TrackLockedToClerk = objReply.GetDataArrayValue(4)
                        End If
                        If objReply.DataArray.Length > 5 Then
                            objResult.EFTLockedOnECR = objReply.GetDataArrayValue(5)
                        End If

                        If objReply.DataArray.Length > 6 Then
                            ' On a refusal the file name comes from index 6, not from index 1 as
                            ' in the OK case.
                            objResult.szFileName = objReply(6)
                        End If

                    End If


                Case 2 ' OK Continue

                    objResult.eReturn = cTCPClient2.eNumTrackResultReturnCodes.TrackOK
                    ' Code 2 layout: index 1 is the file name, 2 the byte size of the track file
                    ' to follow, 3 the suspended-sale flag, 4 the new-transaction flag and 5 the
                    ' item count. The flags are assigned straight from strings, which relies on
                    ' Option Strict Off conversion.
                    objResult.szFileName = objReply(1)
                    objResult.lFileSize = objReply.GetDataArrayValue(2)
                    objResult.bHasASuspendedSale = objReply(3)
                    objResult.bNewTransCreated = objReply(4)
                    objResult.lItemsOnTrack = objReply.GetDataArrayValue(5)

                Case 3 ' Multi Entrys

                    objResult.eReturn = cTCPClient2.eNumTrackResultReturnCodes.MultiEntrys
                    ' For codes 3 and 4 the whole reply DataString, not a single element, goes
                    ' into szFileName, so the caller gets the complete reply text there.
                    objResult.szFileName = objReply.DataString

                Case 4 ' Not On Master

                    objResult.eReturn = cTCPClient2.eNumTrackResultReturnCodes.TrackNotOnMaster
                    objResult.szFileName = objReply.DataString

                Case Else ' Unknown Response

                    ' A code outside 1 to 4 still ends as CommsError, so callers only need to
                    ' handle the four enum outcomes.
                    objResult.eReturn = cTCPClient2.eNumTrackResultReturnCodes.CommsError
                    objResult.szError = "Unknown Response"

            End Select

        Else
            ' Not reply OK 

            objResult.eReturn = cTCPClient2.eNumTrackResultReturnCodes.CommsError
            objResult.szError = "Master Error: " & objReply.ErrorMessage


        End If

        '============================================================================
        If objResult.eReturn = cTCPClient2.eNumTrackResultReturnCodes.TrackOK Then
            ' Everything is setup ok to proceed
            Dim objStream As FileStream = Nothing
            Dim objTrans As cTransaction = Nothing
            ' bOK records whether the file transfer finished. It starts True, every failure branch
            ' below clears it, and only True leads to deserialization.
            Dim bOK As Boolean = True
            Dim lReplyFileSize As Long = 0

            ' The downloaded track is staged as the app path, then the file name, then ".Bin".
            ' m_szAppPath is concatenated directly, so it must already end with a separator for
            ' the file to land inside the app folder.
            Dim szTrackPath As String = m_szAppPath & objResult.szFileName & ".Bin"

            ' The name comes from the master, so it is checked before any file operation. A name
            ' containing directory separators or other characters from
            ' Path.GetInvalidFileNameChars is refused, which keeps the staged file inside the app
            ' folder.
            If Not IsFileNameOnly(objResult.szFileName) Then
                objResult.eReturn = cTCPClient2.eNumTrackResultReturnCodes.CommsError
                objResult.szError = "Invalid File Name: " & objResult.szFileName
                Return objResult
            End If

            'Make sure old file is deleted
            cUtilities.DeleteFile(szTrackPath)

            ' Any leftover file from an earlier call is removed first so the new stream starts
            ' empty. A Nothing stream is taken as failure to create the file, and no file request
            ' is sent.
            objStream = cUtilities.CreateFileStream(szTrackPath)

            If Not objStream Is Nothing Then

                ' objReply still holds the code-2 reply here, so index 2 is the same file size
                ' stored in lFileSize. It must be read before GetReply replaces objReply.
                lReplyFileSize = objReply.GetDataArrayValue(2)


                ' Send the file request
                If SendData(String.Empty) = True Then
                    ' An empty message is sent as the request for the file. GetReply then writes
                    ' the incoming bytes into objStream, using the expected size from the first
                    ' reply and RECIEVE_TIMEOUT_SECONDS. objReply is overwritten by this second
                    ' reply.
                    objReply = GetReply(objStream, lReplyFileSize, RECIEVE_TIMEOUT_SECONDS)
                    If objReply.Status = cTCPDataBuffer2.enumStatusTypes.OK Then
                        bOK = True
                    Else
                        bOK = False
                        objResult.eReturn = cTCPClient2.eNumTrackResultReturnCodes.CommsError
                        objResult.szError = "No Response From TrackMaster"
                    End If

                Else
                    bOK = False
                    objResult.eReturn = cTCPClient2.eNumTrackResultReturnCodes.CommsError
                    objResult.szError = "Failed To Send Data To Terminal"
                End If

                ' The stream is closed on both the success and failure paths, before the file is
                ' read back or deleted, so deserialization opens a file this stream no longer
                ' holds.
                cUtilities.CloseFileStream(objStream)

            Else
                objResult.eReturn = cTCPClient2.eNumTrackResultReturnCodes.CommsError
                objResult.szError = "Cannot Open File: " & szTrackPath
                bOK = False
            End If

            ' Deserialization runs only after an OK transfer reply. Otherwise the error set above
            ' stands and objTrans is left unset on the result.
            If bOK = True Then

                objTrans = cTransaction.Deserialize(szTrackPath, False, Nothing)

                ' A Nothing transaction turns the outcome into CommsError even though the transfer
                ' itself succeeded.
                If objTrans Is Nothing Then
                    objResult.szError = "Remote Cannot DeSerialize: " & szTrackPath
                    objResult.eReturn = cTCPClient2.eNumTrackResultReturnCodes.CommsError
                Else
                    objResult.szError = String.Empty
                    ' eReturn and szError are set explicitly so the final state depends only on
                    ' the deserialization result.
                    objResult.eReturn = cTCPClient2.eNumTrackResultReturnCodes.TrackOK
                End If

                '======================================================

                objResult.objTrans = objTrans

            End If

            ' The staged file is deleted on every path that reached staging, whether the transfer
            ' or deserialization worked or not, so the caller receives only objTrans and no track
            ' file remains.
            cUtilities.DeleteFile(szTrackPath)

        End If

        Return objResult

    End Function

    Private Shared Function IsFileNameOnly(ByVal szName As String) As Boolean
        If szName Is Nothing Then Return True
        Return szName.IndexOfAny(Path.GetInvalidFileNameChars()) < 0
    End Function

    ''' <summary>
    ''' Asks the master to give the track named by objTrackRec.m_szFileName to iNewOwner, joining
    ''' the two with a comma rather than ChrW(31). The result is OK only when the first reply
    ''' element is exactly "1". Otherwise index 1 carries the master's message, and a transport
    ''' failure copies ErrorMessage instead.
    ''' </summary>
    Public Function SetTrackOwner(ByVal objTrackRec As cTrackMasterRec, ByVal iNewOwner As Integer) As cSetTrackOwnerResult

        Dim objResult As New cSetTrackOwnerResult
        ' Default to fail

        objResult.m_szError = String.Empty
        objResult.m_bOK = False

        ' STARTS AS "DONE,ECRNO"
        'IF DONE = 1 THEN OK, ELSE TELL CLIENT WHO HAS THE TRACK
        cLog.Log(m_szAppPath, cLog.eLogType.TCPClientDebug, "In SetTrackOwner")

        Dim objReply As cTCPDataBuffer2 = InitJob(cTCPServer2.IRCJobTypes.SetTrackOwner, objTrackRec.m_szFileName & "," & iNewOwner, RECIEVE_TIMEOUT_SECONDS)

        If objReply.Status = cTCPDataBuffer2.enumStatusTypes.OK Then
            If objReply(0) = "1" Then
                ' OK
                objResult.m_bOK = True
            Else
                objResult.m_szError = objReply(1)
            End If
        Else
            objResult.m_szError = objReply.ErrorMessage
        End If

        Return objResult

    End Function

    ''' <summary>
    ''' Builds a cTrackMasterRec for each non-empty reply entry and flags it m_bSentFromMaster. The
    ''' reply Status is not consulted: when DataArray is Nothing an empty collection is returned.
    ''' The VB Collection is 1-based, so the first record is objCol(1).
    ''' </summary>
    Public Function GetMasterTracksList() As Microsoft.VisualBasic.Collection

        Dim objReply As cTCPDataBuffer2

        Dim objCol As New Microsoft.VisualBasic.Collection
        cLog.Log(m_szAppPath, cLog.eLogType.TCPClientDebug, "In GetMasterTracksList")
        objReply = InitJob(cTCPServer2.IRCJobTypes.GetMasterTracksList, String.Empty, RECIEVE_TIMEOUT_SECONDS)

        If objReply.DataArray Is Nothing = False Then

            For x As Integer = 0 To objReply.DataArray.Length - 1
                ' Empty elements are skipped, so the collection can hold fewer records than
                ' DataArray.Length.
                If objReply(x) <> String.Empty Then
                    Dim objRec As New cTrackMasterRec
                    objRec.DecodeString(objReply(x))
                    objRec.m_bSentFromMaster = True
                    objCol.Add(objRec)
                End If
            Next
        End If

        Return objCol

    End Function
    ''' <summary>
    ''' Sends szIDS unchanged as the job data. Reply data is ignored, and only a non-OK status is
    ''' reported, through m_bError and ErrorMessage.
    ''' </summary>
    Public Function ResetWastage(ByVal szIDS As String) As EposComms.cTCPClient2.cWasteageTillRec

        Dim objReply As cTCPDataBuffer2

        Dim objret As New cWasteageTillRec
        objret.m_szError = String.Empty

        cLog.Log(m_szAppPath, cLog.eLogType.TCPClientDebug, "In ResetWastage IDS " & szIDS)

        objReply = InitJob(cTCPServer2.IRCJobTypes.ResetWastage, szIDS, RECIEVE_TIMEOUT_SECONDS)

        If objReply.Status <> cTCPDataBuffer2.enumStatusTypes.OK Then
            objret.m_bError = True
            objret.m_szError = objReply.ErrorMessage
        End If

        Return objret

    End Function
    ''' <summary>
    ''' Fills objRec with wastage book headers. It is created when Nothing is passed, so the ByRef
    ''' caller always gets an object back.
    ''' </summary>
    Public Sub GetWastageBook(ByRef objRec As cTCPClient2.cWasteageTillRec)

        If objRec Is Nothing Then
            objRec = New cTCPClient2.cWasteageTillRec
        End If

        Dim objReply As cTCPDataBuffer2
        objReply = InitJob(cTCPServer2.IRCJobTypes.GetWastageBook, String.Empty, RECIEVE_TIMEOUT_SECONDS)

        If objReply.Status = cTCPDataBuffer2.enumStatusTypes.OK Then
            If objReply.DataArray Is Nothing = False Then
                Dim iRecNo As Integer
                For x As Integer = 0 To objReply.DataArray.Length - 1
                    If objReply(x) <> String.Empty Then
                        ' Each non-empty entry grows m_arrRecords by one through ReDim Preserve.
                        ' New records go after any already present, so reusing the same objRec
                        ' across calls accumulates them; for example, 2 existing records plus 3
                        ' new entries fill indices 2, 3 and 4.
                        If objRec.m_arrRecords Is Nothing = True Then
                            iRecNo = 0
                        Else
                            iRecNo = objRec.m_arrRecords.Length
                        End If
                        ReDim Preserve objRec.m_arrRecords(iRecNo)
                        objRec.m_arrRecords(iRecNo) = New EposDatabase.cWastageBookHead.cWastageBookHeadRec
                        objRec.m_arrRecords(iRecNo).DecodeTrackInfoReply(objReply(x))
                    End If
                Next
            End If
        Else
            objRec.m_bError = True
            objRec.m_szError = objReply.ErrorMessage
        End If

    End Sub
    ''' <summary>
    ''' Sends the order's TrackInfoReply text as the job. Only the transport status is checked, so
    ''' on success objrec's error fields are left as they were.
    ''' </summary>
    Public Sub UpdateKioskOrder(ByVal objKioskOrderRec As EposDatabase.cKioskOrders.cKioskOrdersRec, ByRef objrec As EposComms.cTCPClient2.cUpdateKioskOrderResult)

        If objrec Is Nothing Then
            objrec = New EposComms.cTCPClient2.cUpdateKioskOrderResult
        End If

        Dim objReply As cTCPDataBuffer2
        objReply = InitJob(cTCPServer2.IRCJobTypes.UpdateKioskOrder, objKioskOrderRec.TrackInfoReply, RECIEVE_TIMEOUT_SECONDS)

        If objReply.Status <> cTCPDataBuffer2.enumStatusTypes.OK Then
            objrec.m_bError = True
            objrec.m_szError = objReply.ErrorMessage
        End If

    End Sub
    ''' <summary>
    ''' Follows the UpdateKioskOrder pattern for an in-store order record, under its own job type.
    ''' </summary>
    Public Sub UpdateInStoreOrder(ByVal objInStoreOrderRec As EposDatabase.cInstoreOrders.cInStoreOrdersRec, ByRef objrec As EposComms.cTCPClient2.cUpdateInStoreOrderResult)

        If objrec Is Nothing Then
            objrec = New EposComms.cTCPClient2.cUpdateInStoreOrderResult
        End If

        Dim objReply As cTCPDataBuffer2
        objReply = InitJob(cTCPServer2.IRCJobTypes.UpdateInStoreOrder, objInStoreOrderRec.TrackInfoReply, RECIEVE_TIMEOUT_SECONDS)

        If objReply.Status <> cTCPDataBuffer2.enumStatusTypes.OK Then
            objrec.m_bError = True
            objrec.m_szError = objReply.ErrorMessage
        End If

    End Sub
    ''' <summary>
    ''' When the first reply value equals 1, the master reports the entry deleted and m_bDeleted is
    ''' set. m_bDeleted is only ever set, never cleared, so a reused result keeps True from an
    ''' earlier call.
    ''' </summary>
    Public Sub UpdateWaitingList(ByVal objWaitListRec As EposDatabase.cWaitingList.cWaitingListRec, ByRef objrec As EposComms.cTCPClient2.cRemoveWaitingListResult)

        If objrec Is Nothing Then
            objrec = New EposComms.cTCPClient2.cRemoveWaitingListResult
        End If

        Dim objReply As cTCPDataBuffer2
        objReply = InitJob(cTCPServer2.IRCJobTypes.UpdateWaitingList, objWaitListRec.TrackInfoReply, RECIEVE_TIMEOUT_SECONDS)

        If objReply.Status = cTCPDataBuffer2.enumStatusTypes.OK Then
            If objReply.DataArray Is Nothing = False Then

                If objReply.GetDataArrayValue(0) = 1 Then ' DELETED
                    objrec.m_bDeleted = True
                End If
            End If

        Else
            objrec.m_bError = True
            objrec.m_szError = objReply.ErrorMessage
        End If

    End Sub
    ''' <summary>
    ''' The job string is the GUID, ChrW(31), then the status enum's numeric value through string
    ''' concatenation. The reply is read as in UpdateWaitingList, where 1 in the first element means
    ''' deleted.
    ''' </summary>
    Public Sub UpdateSMSStatus(szGUID As String, eStatus As EposDatabase.cWaitingList.cWaitingListRec.eSMSStatus, ByRef objrec As EposComms.cTCPClient2.cRemoveWaitingListResult)

        If objrec Is Nothing Then
            objrec = New EposComms.cTCPClient2.cRemoveWaitingListResult
        End If

        Dim objReply As cTCPDataBuffer2
        objReply = InitJob(cTCPServer2.IRCJobTypes.UpdateSMSStatus, szGUID & ChrW(31) & eStatus, RECIEVE_TIMEOUT_SECONDS)

        If objReply.Status = cTCPDataBuffer2.enumStatusTypes.OK Then
            If objReply.DataArray Is Nothing = False Then
                If objReply.GetDataArrayValue(0) = 1 Then ' DELETED
                    objrec.m_bDeleted = True
                End If
            End If

        Else
            objrec.m_bError = True
            objrec.m_szError = objReply.ErrorMessage
        End If

    End Sub
    ''' <summary>
    ''' Removes by GUID alone. The deleted flag comes from the first reply element being 1, and
    ''' transport errors go into m_bError and m_szError.
    ''' </summary>
    Public Sub RemoveWaitingList(ByVal szGuid As String, ByRef objrec As EposComms.cTCPClient2.cRemoveWaitingListResult)

        If objrec Is Nothing Then
            objrec = New EposComms.cTCPClient2.cRemoveWaitingListResult
        End If

        Dim objReply As cTCPDataBuffer2
        objReply = InitJob(cTCPServer2.IRCJobTypes.RemoveWaitingList, szGuid, RECIEVE_TIMEOUT_SECONDS)

        If objReply.Status = cTCPDataBuffer2.enumStatusTypes.OK Then
            If objReply.DataArray Is Nothing = False Then

                If objReply.GetDataArrayValue(0) = 1 Then ' DELETED
                    objrec.m_bDeleted = True
                End If
            End If

        Else
            objrec.m_bError = True
            objrec.m_szError = objReply.ErrorMessage
        End If

    End Sub

    ''' <summary>
    ''' The job string is count, min, max and type, each followed by ChrW(31). For example, 3, 1000,
    ''' 9999 and type T are sent as those four values, each followed by the separator.
    ''' </summary>
    Public Function GetRandomCodes(ByVal iCodesToGet As Integer, ByVal iMin As Integer, ByVal iMax As Integer, ByVal szType As String) As EposComms.cTCPClient2.cGetRandomCodesResult

        Dim objreply As cTCPDataBuffer2
        Dim objret As New cGetRandomCodesResult

        cLog.Log(m_szAppPath, cLog.eLogType.TCPClientDebug, "In GetRandomCodes CodesToGet " & iCodesToGet & " Type " & szType)
        ' FORMAT ( Codes to get, min, max, type )
        Dim szDat As String = iCodesToGet & ChrW(31) & iMin & ChrW(31) & iMax & ChrW(31) & szType & ChrW(31)

        objreply = InitJob(cTCPServer2.IRCJobTypes.GetRandomCodes, szDat, RECIEVE_TIMEOUT_SECONDS)

        If objreply.Status = cTCPDataBuffer2.enumStatusTypes.OK Then

            If objreply.DataArray Is Nothing = False Then

                Dim iRecNo As Integer
                For x As Integer = 0 To objreply.DataArray.Length - 1
                    If objreply(x) <> String.Empty Then

                        ' Each entry is itself ChrW(31)-separated. A leading "E" carries an error
                        ' message and a leading "N" carries one code; other tags are ignored. An
                        ' error entry does not stop later codes from being collected, so m_bError
                        ' and m_arrCodes can both be set. For example, entries N+sep+123 and
                        ' N+sep+456 give m_arrCodes {"123","456"}.
                        Dim szArr() As String = objreply(x).Split(ChrW(31))


                        Select Case szArr(0)

                            Case "E"

                                objret.m_bError = True
                                objret.m_szError = szArr(1)

                            Case "N"

                                ' DATA RECORD 

                                If objret.m_arrCodes Is Nothing = True Then
                                    iRecNo = 0
                                Else
                                    iRecNo = objret.m_arrCodes.Length
                                End If

                                ReDim Preserve objret.m_arrCodes(iRecNo)
                                objret.m_arrCodes(iRecNo) = szArr(1)

                        End Select

                    End If
                Next

            End If

        Else
            objret.m_bError = True
            objret.m_szError = objreply.ErrorMessage
        End If

        Return objret

    End Function
    ''' <summary>
    ''' The job string is the type followed by ChrW(31). A reply element 0 of "0" means the reset
    ''' failed, and any other value means it succeeded. Element 1 is copied to m_szError in both
    ''' cases, so on success it holds the master's message rather than an error.
    ''' </summary>
    Public Function ResetRandomCodes(ByVal szType As String) As EposComms.cTCPClient2.cGetRandomCodesResult

        Dim objreply As cTCPDataBuffer2
        Dim objret As New cGetRandomCodesResult

        cLog.Log(m_szAppPath, cLog.eLogType.TCPClientDebug, "In ResetRandomCodes Type " & szType)

        ' FORMAT ( TYPE )
        Dim szDat As String = szType & ChrW(31)

        objreply = InitJob(cTCPServer2.IRCJobTypes.ResetRandomCodes, szDat, RECIEVE_TIMEOUT_SECONDS)

        If objreply.Status = cTCPDataBuffer2.enumStatusTypes.OK Then
            ' FORMAT , STATUS, (SUCC) MSG
            If objreply(0) = "0" Then
                objret.m_bError = True
                objret.m_szError = objreply(1)
            Else
                objret.m_bError = False
                objret.m_szError = objreply(1)
            End If

        Else
            objret.m_bError = True
            objret.m_szError = objreply.ErrorMessage
        End If

        Return objret

    End Function

    ''' <summary>
    ''' The reply DataString holds one balance record per ChrW(3)-separated line, and each line is
    ''' decoded into a cBalanceRec. On a transport failure the list still holds one record, flagged
    ''' with the error, so callers always get at least one element and must check m_bError on each.
    ''' An empty DataString splits into one empty line, which gives one record decoded from an empty
    ''' string.
    ''' </summary>
    Public Function DeductStockQtyAdvanced(ByVal objData As cSetAdvancedPLUStockQtyData) As ArrayList
        Dim alRet As New ArrayList

        cLog.Log(m_szAppPath, cLog.eLogType.TCPClientDebug, "In DeductStockQtyAdvanced")
        Dim objreply As cTCPDataBuffer2 = InitJob(cTCPServer2.IRCJobTypes.DeductStockQtyAdvanced, objData.TCPSendString, RECIEVE_TIMEOUT_SECONDS)
        If objreply.Status = cTCPDataBuffer2.enumStatusTypes.OK Then
            Dim arrLines() As String = objreply.DataString.Split(ChrW(3))
            For Each strLine As String In arrLines
                Dim objBalRec As New cPluStockQtyBalance.cEngine.cBalanceRec
                objBalRec.DecodeTCPSendString(strLine)
                alRet.Add(objBalRec)
            Next
        Else
            Dim objBalRec As New cPluStockQtyBalance.cEngine.cBalanceRec
            objBalRec.m_bError = True
            objBalRec.m_szError = objreply.ErrorMessage
            alRet.Add(objBalRec)
        End If

        Return alRet
    End Function

    ''' <summary>
    ''' Handles the reply the same way as DeductStockQtyAdvanced, under the SetAdvancedPLUStockQty
    ''' job type.
    ''' </summary>
    Public Function SetAdvancedPLUStockQty(ByVal objData As cSetAdvancedPLUStockQtyData) As ArrayList
        Dim alRet As New ArrayList
        cLog.Log(m_szAppPath, cLog.eLogType.TCPClientDebug, "In SetAdvancedPLUStockQty")
        Dim objreply As cTCPDataBuffer2 = InitJob(cTCPServer2.IRCJobTypes.SetAdvancedPLUStockQty, objData.TCPSendString, RECIEVE_TIMEOUT_SECONDS)
        If objreply.Status = cTCPDataBuffer2.enumStatusTypes.OK Then

            Dim arrLines() As String = objreply.DataString.Split(ChrW(3))
            For Each strLine As String In arrLines
                Dim objBalRec As New cPluStockQtyBalance.cEngine.cBalanceRec
                objBalRec.DecodeTCPSendString(strLine)
                alRet.Add(objBalRec)
            Next
        Else
            Dim objBalRec As New cPluStockQtyBalance.cEngine.cBalanceRec
            objBalRec.m_bError = True
            objBalRec.m_szError = objreply.ErrorMessage
            alRet.Add(objBalRec)
        End If
        Return alRet
    End Function

    ''' <summary>
    ''' The business date is sent as day, month and year without padding, separated by ChrW(31), so
    ''' day 5 of month 3 goes as 5, 3 and then the year. The result object decodes the whole reply
    ''' DataString itself.
    ''' </summary>
    Public Function GetAdvancedPLUOpeningBalances(ByVal dtBusDate As Date) As EposComms.cTCPClient2.cGetAdvancedPLUOpeningBalances
        Dim objret As New cGetAdvancedPLUOpeningBalances
        cLog.Log(m_szAppPath, cLog.eLogType.TCPClientDebug, "In GetAdvancedPLUOpeningBalances")

        Dim objreply As cTCPDataBuffer2 = InitJob(cTCPServer2.IRCJobTypes.GetAdvancedPLUStockOpeningBalances, dtBusDate.Day & ChrW(31) & dtBusDate.Month & ChrW(31) & dtBusDate.Year, RECIEVE_TIMEOUT_SECONDS)

        If objreply.Status = cTCPDataBuffer2.enumStatusTypes.OK Then
            objret.DecodeTcpSendString(objreply.DataString)
        Else
            objret.m_bError = True
            objret.m_szError = objreply.ErrorMessage
        End If

        Return objret
    End Function

    ''' <summary>
    ''' The PLU number goes first, then the same day, month and year fields. Decoding the reply is
    ''' left to DecodeTCPReplyData on the result.
    ''' </summary>
    Public Function GetAdvancedPLUStockQty(ByVal lPluNo As Long, ByVal dtBusDate As Date) As EposComms.cTCPClient2.cGetAdvancedPLUStockQtyResult
        Dim objRet As New cGetAdvancedPLUStockQtyResult
        cLog.Log(m_szAppPath, cLog.eLogType.TCPClientDebug, "In GetAdvancedPLUStockQty PluNo " & lPluNo)

        Dim objreply As cTCPDataBuffer2 = InitJob(cTCPServer2.IRCJobTypes.GetAdvancedPLUStockQty, lPluNo.ToString & ChrW(31) & dtBusDate.Day & ChrW(31) & dtBusDate.Month & ChrW(31) & dtBusDate.Year, RECIEVE_TIMEOUT_SECONDS)

        If objreply.Status = cTCPDataBuffer2.enumStatusTypes.OK Then
            objRet.DecodeTCPReplyData(objreply.DataString)
        Else
            objRet.m_bError = True
            objRet.m_szError = objreply.ErrorMessage
        End If

        Return objRet
    End Function

    ''' <summary>
    ''' The job string is the offset, the line type and status code (enums sent as numbers) and the
    ''' order number, separated by ChrW(31). Each non-empty reply entry becomes one order header
    ''' appended to objRec.m_arrRecords.
    ''' </summary>
    Public Sub GetSteltronicOrders(ByRef objRec As cTCPClient2.cSteltronicOrdersTillRec, _
                               ByVal lOffset As Long, ByVal eLineType As cSteltronicOrdersDet.cSteltronicOrdersDetRec.eLineType, _
                               ByVal eStatusCode As cSteltronicOrdersHead.cSteltronicOrdersHeadRec.eStatusCode, _
                               ByVal szOrderNo As String)

        If objRec Is Nothing Then
            objRec = New cTCPClient2.cSteltronicOrdersTillRec
        End If

        Dim objReply As cTCPDataBuffer2

        objReply = InitJob(cTCPServer2.IRCJobTypes.GetSteltronicOrders, _
                           lOffset.ToString & ChrW(31) & eLineType & ChrW(31) & eStatusCode & ChrW(31) & szOrderNo, _
                           RECIEVE_TIMEOUT_SECONDS)

        If objReply.Status = cTCPDataBuffer2.enumStatusTypes.OK Then
            If objReply.DataArray Is Nothing = False Then
                Dim iRecNo As Integer
                For x As Integer = 0 To objReply.DataArray.Length - 1
                    If objReply(x) <> String.Empty Then
                        If objRec.m_arrRecords Is Nothing = True Then
                            iRecNo = 0
                        Else
                            iRecNo = objRec.m_arrRecords.Length
                        End If
                        ReDim Preserve objRec.m_arrRecords(iRecNo)
                        objRec.m_arrRecords(iRecNo) = New EposDatabase.cSteltronicOrdersHead.cSteltronicOrdersHeadRec
                        objRec.m_arrRecords(iRecNo).DecodeTrackInfoReply(objReply(x))
                    End If
                Next
            End If

        Else
            objRec.m_bError = True
            objRec.m_szError = objReply.ErrorMessage
        End If

    End Sub
    ''' <summary>
    ''' The area number is the only job field. Entries are appended as waiting-list records, one per
    ''' non-empty element, in the same way as GetWastageBook.
    ''' </summary>
    Public Sub GetWaitingList(ByRef objRec As cTCPClient2.cWaitingListTillRec, ByVal iAreaNo As Integer)

        If objRec Is Nothing Then
            objRec = New cTCPClient2.cWaitingListTillRec
        End If

        Dim objReply As cTCPDataBuffer2

        objReply = InitJob(cTCPServer2.IRCJobTypes.GetWaitingList, iAreaNo.ToString, RECIEVE_TIMEOUT_SECONDS)

        If objReply.Status = cTCPDataBuffer2.enumStatusTypes.OK Then
            If objReply.DataArray Is Nothing = False Then
                Dim iRecNo As Integer
                For x As Integer = 0 To objReply.DataArray.Length - 1
                    If objReply(x) <> String.Empty Then
                        If objRec.m_arrRecords Is Nothing = True Then
                            iRecNo = 0
                        Else
                            iRecNo = objRec.m_arrRecords.Length
                        End If
                        ReDim Preserve objRec.m_arrRecords(iRecNo)
                        objRec.m_arrRecords(iRecNo) = New EposDatabase.cWaitingList.cWaitingListRec
                        objRec.m_arrRecords(iRecNo).DecodeTrackInfoReply(objReply(x))
                    End If
                Next
            End If

        Else
            objRec.m_bError = True
            objRec.m_szError = objReply.ErrorMessage
        End If

    End Sub

    ''' <summary>
    ''' The caller must supply objret, since it is not created here. A reply element 0 of "0" is a
    ''' failure with the message in element 1, and any other value counts as success. An OK reply
    ''' with no data array is treated as a failure with "No Data Response".
    ''' </summary>
    Public Sub UpdatePlayLinkRecord(ByVal objRec As cPlayLinkBookingsHead.cPlayLinkBookingsHeadRec, ByRef objret As cTCPClient2.cUpdatePlayLinkRecordResult)

        Dim objReply As cTCPDataBuffer2

        objReply = InitJob(cTCPServer2.IRCJobTypes.UpdatePlayLinkRecord, objRec.SendString, RECIEVE_TIMEOUT_SECONDS)

        If objReply.Status = cTCPDataBuffer2.enumStatusTypes.OK Then

            If Not objReply.DataArray Is Nothing Then
                If objReply(0) = "0" Then
                    objret.m_bError = True
                    objret.m_szError = objReply(1)
                End If
            Else
                objret.m_bError = True
                objret.m_szError = "No Data Response"
            End If

        Else
            objret.m_bError = True
            objret.m_szError = objReply.ErrorMessage
        End If

    End Sub

    ''' <summary>
    ''' The status filter is read from objRec.m_eStatus when the job is sent, so a caller sets it
    ''' first. A newly created objRec sends that field's default value.
    ''' </summary>
    Public Sub GetPlayLinkCheckins(ByRef objRec As cTCPClient2.cPlayLinkCheckinRec, objFromEcr As cECRRec)

        If objRec Is Nothing Then
            objRec = New cTCPClient2.cPlayLinkCheckinRec
        End If

        Dim objReply As cTCPDataBuffer2

        objReply = InitJob(cTCPServer2.IRCJobTypes.GetPlayLinkCheckins, objRec.m_eStatus, RECIEVE_TIMEOUT_SECONDS)

        If objReply.Status = cTCPDataBuffer2.enumStatusTypes.OK Then
            If objReply.DataArray Is Nothing = False Then
                Dim iRecNo As Integer
                For x As Integer = 0 To objReply.DataArray.Length - 1
                    If objReply(x) <> String.Empty Then
                        If objRec.m_arrRecords Is Nothing = True Then
                            iRecNo = 0
                        Else
                            iRecNo = objRec.m_arrRecords.Length
                        End If
                        ReDim Preserve objRec.m_arrRecords(iRecNo)
                        objRec.m_arrRecords(iRecNo) = New EposDatabase.cPlayLinkBookingsHead.cPlayLinkBookingsHeadRec
                        objRec.m_arrRecords(iRecNo).DecodeTrackInfoReply(objReply(x))

                        ' Every decoded check-in is tagged with the objFromEcr passed in, so all
                        ' records from one call share that same reference.
                        objRec.m_arrRecords(iRecNo).m_objOnEcr = objFromEcr

                    End If
                Next
            End If

        Else
            objRec.m_bError = True
            objRec.m_szError = objReply.ErrorMessage
        End If

    End Sub
    ''' <summary>
    ''' No job data is sent. Every non-empty entry the master returns is appended as a kiosk order
    ''' record.
    ''' </summary>
    Public Sub GetKioskOrders(ByRef objRec As cTCPClient2.cKioskOrdersTillRec)

        If objRec Is Nothing Then
            objRec = New cTCPClient2.cKioskOrdersTillRec
        End If

        Dim objReply As cTCPDataBuffer2

        objReply = InitJob(cTCPServer2.IRCJobTypes.GetKioskOrders, String.Empty, RECIEVE_TIMEOUT_SECONDS)

        If objReply.Status = cTCPDataBuffer2.enumStatusTypes.OK Then
            If objReply.DataArray Is Nothing = False Then
                Dim iRecNo As Integer
                For x As Integer = 0 To objReply.DataArray.Length - 1
                    If objReply(x) <> String.Empty Then
                        If objRec.m_arrRecords Is Nothing = True Then
                            iRecNo = 0
                        Else
                            iRecNo = objRec.m_arrRecords.Length
                        End If
                        ReDim Preserve objRec.m_arrRecords(iRecNo)
                        objRec.m_arrRecords(iRecNo) = New EposDatabase.cKioskOrders.cKioskOrdersRec
                        objRec.m_arrRecords(iRecNo).DecodeTrackInfoReply(objReply(x))
                    End If
                Next
            End If

        Else
            objRec.m_bError = True
            objRec.m_szError = objReply.ErrorMessage
        End If

    End Sub
    ''' <summary>
    ''' Works like GetKioskOrders under the in-store job type, appending cInStoreOrdersRec records
    ''' to the ByRef result.
    ''' </summary>
    Public Sub GetInStoreOrders(ByRef objRec As cTCPClient2.cInStoreOrdersTillRec)

        If objRec Is Nothing Then
            objRec = New cTCPClient2.cInStoreOrdersTillRec
        End If

        Dim objReply As cTCPDataBuffer2

        objReply = InitJob(cTCPServer2.IRCJobTypes.GetInStoreOrders, String.Empty, RECIEVE_TIMEOUT_SECONDS)

        If objReply.Status = cTCPDataBuffer2.enumStatusTypes.OK Then
            If objReply.DataArray Is Nothing = False Then
                Dim iRecNo As Integer
                For x As Integer = 0 To objReply.DataArray.Length - 1
                    If objReply(x) <> String.Empty Then
                        If objRec.m_arrRecords Is Nothing = True Then
                            iRecNo = 0
                        Else
                            iRecNo = objRec.m_arrRecords.Length
                        End If
                        ReDim Preserve objRec.m_arrRecords(iRecNo)
                        objRec.m_arrRecords(iRecNo) = New EposDatabase.cInstoreOrders.cInStoreOrdersRec
                        objRec.m_arrRecords(iRecNo).DecodeTrackInfoReply(objReply(x))
                    End If
                Next
            End If

        Else
            objRec.m_bError = True
            objRec.m_szError = objReply.ErrorMessage
        End If

    End Sub

End Class
