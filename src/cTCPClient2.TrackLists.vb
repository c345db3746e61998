Imports EposDatabase.cDatabase.eTableType

Partial Public Class cTCPClient2

    ''' <summary>
    ''' Client-side requests to a master terminal for track lists, receipts, reservations,
    ''' time-attendance records, counters and transaction files. Each public method logs its call,
    ''' joins its arguments into one delimited string, sends it with InitJob under a job type, and
    ''' decodes the reply's data array or data string into records or a result object. The
    ''' file-transfer methods follow a fixed handshake. A header job is answered with "1" (field 2
    ''' holds a byte count on downloads), and only then is the payload exchanged. Downloads pass a
    ''' local FileStream to GetReply, then close, deserialize and delete the temporary file.
    ''' ChangeTransactionGUID instead uploads a serialized transaction from memory.
    ''' </summary>
    Public Function GetTrackInfoList(ByVal lOffset As Long, ByVal eType As EposDatabase.cTransaction.eTrackType, ByVal bTraining As Boolean, ByVal bEngineer As Boolean, ByVal lLocation As Long, ByVal bFloatInLocationOnly As Boolean) As Collection

        Dim objResult As New Collection
        Dim objReply As cTCPDataBuffer2
        Dim objTB As EposDatabase.cTrackMasterRec

        ' The track type is logged through string concatenation, so it appears in its numeric form
        ' in the comms log.
        EposDatabase.cLog.Log(m_szAppPath, EposDatabase.cLog.eLogType.Comms, "In GetTrackInfoList lOffset " & lOffset & " Type " & eType)

        ' Fields are separated by Chr(31), the ASCII unit separator, and Booleans are concatenated
        ' as "True"/"False". Location 5, offset 0, float-only False, training True and engineer
        ' False gives "<type>␟0␟5␟False␟True␟False".
        objReply = InitJob(cTCPServer2.IRCJobTypes.GetTrackInfo, _
                        CStr(eType) & Chr(31) & _
                        CStr(lOffset) & Chr(31) & _
                        lLocation & Chr(31) & _
                        bFloatInLocationOnly & Chr(31) & _
                        bTraining & Chr(31) & _
                        bEngineer, _
                        RECIEVE_TIMEOUT_SECONDS)

        ' Only a non-Nothing data array is required here; Status is not checked, so an empty
        ' collection is returned whenever the reply carries no array.
        If Not objReply.DataArray Is Nothing Then

            For iloop As Integer = 0 To objReply.DataArray.Length - 1
                ' Empty elements are skipped, so a blank entry in the array produces no record.
                If Not objReply(iloop) = String.Empty Then
                    objTB = New EposDatabase.cTrackMasterRec
                    ' Each element is parsed with the track-info reply format, which is different
                    ' from the DecodeString format used by GetTracksList.
                    objTB.DecodeTrackInfoReply(objReply(iloop))
                    ' The flag records that this track record was built from a reply rather than
                    ' read locally.
                    objTB.m_bSentFromMaster = True
                    objResult.Add(objTB)
                End If
            Next

        End If

        Return objResult

    End Function

    ''' <summary>
    ''' Returns a cGetTracksResult whose m_CollTracks stays Nothing unless at least one non-empty
    ''' entry arrives. Callers must test it for Nothing rather than for a zero count.
    ''' </summary>
    Public Function GetBackupTracks(ByVal lLocationCode As Long) As cGetTracksResult

        Dim objReply As cTCPDataBuffer2
        Dim objTB As EposDatabase.cTrackMasterRec
        Dim objResult As New cGetTracksResult

        EposDatabase.cLog.Log(m_szAppPath, EposDatabase.cLog.eLogType.Comms, "In GetBackupTracks lLocationCode " & lLocationCode)

        ' Only the location code is sent, so the request has a single field and no separator.
        objReply = InitJob(cTCPServer2.IRCJobTypes.GetBackupTracks, _
                            CStr(lLocationCode), _
                            RECIEVE_TIMEOUT_SECONDS)

        If Not objReply.DataArray Is Nothing Then

            For iloop As Integer = 0 To objReply.DataArray.Length - 1
                If Not objReply(iloop) = String.Empty Then
                    ' The collection is created lazily on the first non-empty entry, which is what
                    ' keeps it Nothing for an empty reply.
                    If objResult.m_CollTracks Is Nothing Then
                        objResult.m_CollTracks = New Collection
                    End If
                    objTB = New EposDatabase.cTrackMasterRec
                    objTB.DecodeTrackInfoReply(objReply(iloop))
                    objTB.m_bSentFromMaster = True
                    objResult.m_CollTracks.Add(objTB)
                End If
            Next

        End If

        Return objResult

    End Function

    ''' <summary>
    ''' Sends a track card number with the training, engineer and location filters and returns the
    ''' matching tracks, decoded like GetTrackInfoList. The three location-only flags are passed
    ''' through unchanged for the master to apply.
    ''' </summary>
    Public Function GetTrackListFromTrackCard(ByVal szCardNo As String, ByVal bTraining As Boolean, ByVal bEngineer As Boolean, ByVal iLocation As Integer, ByVal bClerkLocationOnly As Boolean, ByVal bTableLocationOnly As Boolean, ByVal bTabLocationOnly As Boolean) As Collection

        Dim objResult As New Collection
        Dim objReply As cTCPDataBuffer2
        Dim objTB As EposDatabase.cTrackMasterRec

        EposDatabase.cLog.Log(m_szAppPath, EposDatabase.cLog.eLogType.Comms, "In GetTrackListFromTrackCard szCardNo " & szCardNo)

        ' Field order is card number, training, engineer, location, clerk-only, table-only,
        ' tab-only, joined by Chr(31). The master reads the fields by position, so this order must
        ' not change.
        objReply = InitJob(cTCPServer2.IRCJobTypes.GetTrackListFromTrackCard, _
                            szCardNo & Chr(31) & _
                            bTraining & Chr(31) & _
                            bEngineer & Chr(31) & _
                            iLocation & Chr(31) & _
                            bClerkLocationOnly & Chr(31) & _
                            bTableLocationOnly & Chr(31) & _
                            bTabLocationOnly, _
                            RECIEVE_TIMEOUT_SECONDS)

        If Not objReply.DataArray Is Nothing Then

            For iloop As Integer = 0 To objReply.DataArray.Length - 1
                If Not objReply(iloop) = String.Empty Then
                    objTB = New EposDatabase.cTrackMasterRec
                    objTB.DecodeTrackInfoReply(objReply(iloop))
                    objTB.m_bSentFromMaster = True
                    objResult.Add(objTB)
                End If
            Next

        End If

        Return objResult

    End Function
    ''' <summary>
    ''' Requests a track list with the TracksList job and decodes each entry with DecodeString. This
    ''' overload differs from the next one in its job type and its argument list.
    ''' </summary>
    Public Function GetTracksList(ByVal lLocation As Long, ByVal eType As EposDatabase.cTransaction.eTrackType, ByVal bSuspendedSale As Boolean, ByVal bTraining As Boolean, ByVal bFloatInLocationOnly As Boolean, ByVal lOffset As Long) As Collection

        Dim objResult As New Collection
        Dim objReply As cTCPDataBuffer2
        Dim objTB As EposDatabase.cTrackMasterRec

        EposDatabase.cLog.Log(m_szAppPath, EposDatabase.cLog.eLogType.Comms, "In GetTracksList Location " & lLocation & " Type " & eType & " Training " & bTraining & " Offset " & lOffset)

        ' This job uses commas rather than Chr(31) between fields. Location 3, suspended False,
        ' training True, float-only False and offset 10 gives "3,<type>,False,True,False,10". Any
        ' comma inside a field would shift every later field.
        objReply = InitJob(cTCPServer2.IRCJobTypes.TracksList, lLocation & _
                                                                "," & eType & _
                                                                "," & bSuspendedSale & _
                                                                "," & bTraining & _
                                                                "," & bFloatInLocationOnly & _
                                                                "," & lOffset, _
                                                                RECIEVE_TIMEOUT_SECONDS)

        If Not objReply.DataArray Is Nothing Then

            For iloop As Integer = 0 To objReply.DataArray.Length - 1
                If Not objReply(iloop) = String.Empty Then
                    objTB = New EposDatabase.cTrackMasterRec
                    objTB.DecodeString(objReply(iloop))
                    objTB.m_bSentFromMaster = True
                    objResult.Add(objTB)
                End If
            Next

        End If

        Return objResult

    End Function

    ''' <summary>
    ''' This overload uses the OpenTracksList job and adds a bill number to the request.
    ''' </summary>
    Public Function GetTracksList(ByVal lLocation As Long, ByVal eType As EposDatabase.cTransaction.eTrackType, ByVal lOffset As Long, ByVal lBillNo As Long, ByVal bFloatInLocationOnly As Boolean) As Collection

        Dim objResult As New Collection
        Dim objReply As cTCPDataBuffer2
        Dim objTB As EposDatabase.cTrackMasterRec

        EposDatabase.cLog.Log(m_szAppPath, EposDatabase.cLog.eLogType.Comms, "In GetTracksList Type " & eType & " Offset " & lOffset)

        ' The last field is always the literal True, concatenated as "True", so the request has
        ' six comma-separated fields: location, type, offset, bill number, float-only and True.
        objReply = InitJob(cTCPServer2.IRCJobTypes.OpenTracksList, lLocation & _
        "," & eType & _
        "," & lOffset & _
        "," & lBillNo & _
        "," & bFloatInLocationOnly & _
        "," & True, _
        RECIEVE_TIMEOUT_SECONDS)

        If Not objReply.DataArray Is Nothing Then

            For iloop As Integer = 0 To objReply.DataArray.Length - 1
                If Not objReply(iloop) = String.Empty Then
                    objTB = New EposDatabase.cTrackMasterRec
                    objTB.DecodeString(objReply(iloop))
                    objTB.m_bSentFromMaster = True
                    objResult.Add(objTB)
                End If
            Next

        End If

        Return objResult

    End Function

    ''' <summary>
    ''' Fetches all time-attendance records. No arguments are sent, and unlike the track lists the
    ''' records are not flagged as sent from the master.
    ''' </summary>
    Public Function GetTAList() As Collection

        Dim objResult As New Collection
        Dim objReply As cTCPDataBuffer2
        Dim objTA As EposDatabase.cTimeAttendanceRec

        EposDatabase.cLog.Log(m_szAppPath, EposDatabase.cLog.eLogType.Comms, "In GetTAList")

        objReply = InitJob(cTCPServer2.IRCJobTypes.TAList, "", RECIEVE_TIMEOUT_SECONDS)

        ' Here a reply whose status is not OK yields an empty collection, whatever data it
        ' carries.
        If objReply.Status = cTCPDataBuffer2.enumStatusTypes.OK Then

            If Not objReply.DataArray Is Nothing Then
                For iloop As Integer = 0 To objReply.DataArray.Length - 1
                    If Not objReply(iloop) = String.Empty Then
                        objTA = New EposDatabase.cTimeAttendanceRec
                        objTA.DecodeReplyString(objReply(iloop))
                        objResult.Add(objTA)
                    End If
                Next
            End If

        End If

        Return objResult

    End Function
    ''' <summary>
    ''' Returns the file names the master reports for a folder and mask, as plain strings, in reply
    ''' order.
    ''' </summary>
    Public Function ListFiles(ByVal szFolderFromRoot As String, ByVal szMask As String) As ArrayList

        Dim objReply As cTCPDataBuffer2
        Dim arrResult As New ArrayList
        Dim arrFiles As String()
        Dim szItem As String

        EposDatabase.cLog.Log(m_szAppPath, EposDatabase.cLog.eLogType.Comms, "In ListFiles FolderFromRoot " & szFolderFromRoot & " Mask " & szMask)

        ' Folder and mask are joined with Chr(2), and the reply uses the same character between
        ' names.
        objReply = InitJob(cTCPServer2.IRCJobTypes.ListFiles, szFolderFromRoot & Chr(2) & szMask, RECIEVE_TIMEOUT_SECONDS)

        If objReply.Status = cTCPDataBuffer2.enumStatusTypes.OK Then

            If Not objReply.DataString Is Nothing Then
                ' The reply is split into names, and empty pieces are dropped. "a.txt" & Chr(2) &
                ' "b.txt" & Chr(2) splits into three pieces, but only "a.txt" and "b.txt" are
                ' kept.
                arrFiles = objReply.DataString.Split(Chr(2))
                For Each szItem In arrFiles
                    If Not szItem Is Nothing AndAlso szItem.Length > 0 Then
                        arrResult.Add(szItem)
                    End If
                Next
            End If

        End If

        Return arrResult

    End Function

    ''' <summary>
    ''' Appends to the caller's result rather than replacing it, so one cGetReceiptsListResult can
    ''' gather rows from several calls. A Nothing argument is replaced by a new instance through
    ''' ByRef.
    ''' </summary>
    Public Sub GetReceiptsList(ByVal szDateFrom As String, ByVal szDateTo As String, ByVal szTimeFrom As String, ByVal szTimeTo As String, ByVal lTerminalNo As Long, ByVal lClerkNo As Long, ByVal lTrackType As Long, ByVal lTrackOffset As Long, ByVal lMediaNo As Long, ByVal bAdjustedOnly As Boolean, ByRef objResult As cGetReceiptsListResult, ByVal iMasterTillNo As Integer)

        Dim objReply As cTCPDataBuffer2
        Dim objRH As EposDatabase.cReceiptHistoryRec
        Dim szKey As String

        If objResult Is Nothing Then
            objResult = New cGetReceiptsListResult
        End If

        ' The ten filter fields are comma-separated in a fixed order. Dates and times are sent
        ' exactly as the caller formatted them.
        objReply = InitJob(cTCPServer2.IRCJobTypes.GetReceiptsList, _
                            szDateFrom & "," & _
                            szDateTo & "," & _
                            szTimeFrom & "," & _
                            szTimeTo & "," & _
                            lTerminalNo & "," & _
                            lClerkNo & "," & _
                            lTrackType & "," & _
                            lTrackOffset & "," & _
                            lMediaNo & "," & _
                            bAdjustedOnly, _
                            90)

        If objReply.Status = cTCPDataBuffer2.enumStatusTypes.OK Then

            If Not objReply.DataArray Is Nothing Then
                For iloop As Integer = 0 To objReply.DataArray.Length - 1
                    If Not objReply(iloop) = String.Empty Then
                        objRH = New EposDatabase.cReceiptHistoryRec
                        objRH.DecodeString(objReply(iloop))
                        ' Each row is tagged with the master till number passed in, so merged
                        ' results show which terminal supplied it.
                        objRH.m_iGotFromTerminal = iMasterTillNo
                        ' Every row is added to m_arrResults, including rows whose key was already
                        ' seen.
                        objResult.m_arrResults.Add(objRH)
                        ' The key joins the transaction GUID and position with a colon, e.g. GUID
                        ' "abc" and position 2 give "abc:2".
                        szKey = objRH.m_szTransGUID & ":" & objRH.m_lTransPos
                        ' Only the first row seen for a key is stored in m_arrGotKeys. A repeat
                        ' from a later call keeps the original entry, which also stops Add from
                        ' throwing on a duplicate key.
                        If objResult.m_arrGotKeys.ContainsKey(szKey) = False Then
                            objResult.m_arrGotKeys.Add(szKey, objRH)
                        End If
                    End If
                Next
            End If

        Else

            ' On failure the error flag and message are set, but rows added by earlier calls stay
            ' in the result.
            objResult.m_bError = True
            objResult.m_szError = "Failed To Get Response: " & objReply.ErrorMessage

        End If

    End Sub

    ''' <summary>
    ''' Asks the master to move a transaction from szFromGUID to the GUID of objNewTrack, sending
    ''' the serialized transaction as the payload. The exchange is a header job, an acceptance
    ''' reply, the stream upload, then a final reply.
    ''' </summary>
    Public Function ChangeTransactionGUID(ByVal szFromGUID As String, ByVal objNewTrack As EposDatabase.cTransaction) As cChangeTransactionGUIDResult

        Dim objMS As IO.MemoryStream
        Dim objResultSend As cTCPDataBuffer2 = Nothing
        Dim objResult As New cChangeTransactionGUIDResult
        Dim objReply As cTCPDataBuffer2
        Dim szFullPath As String

        ' The path is used only in the log line and in error messages. The transaction is
        ' serialized to memory, not read from this file.
        szFullPath = m_szAppPath & "TrackMaster\" & objNewTrack.TransactionGUID & ".Bin"

        EposDatabase.cLog.Log(m_szAppPath, EposDatabase.cLog.eLogType.Comms, "In ChangeTransactionGUID FullPath " & szFullPath & " FromGUID " & szFromGUID)

        objResult.m_szError = String.Empty
        ' The error flag starts True, so any branch that does not reach the final "1" reply
        ' reports failure.
        objResult.m_bError = True

        objMS = New IO.MemoryStream
        ' Serialize writes into the memory stream and may put its own message in m_szError.
        objNewTrack.Serialize(objMS, objResult.m_szError)

        If Not objMS Is Nothing Then

            ' A zero-length stream means nothing was serialized, so no job is sent.
            If objMS.Length > 0 Then

                ' The header carries the old GUID, the payload length, the new GUID, the track
                ' type and the offset, joined by Chr(31). The master uses the length to know how
                ' many bytes follow.
                objReply = InitJob(cTCPServer2.IRCJobTypes.ChangeTransactionGUID, _
                                    szFromGUID & Chr(31) & _
                                    objMS.Length & Chr(31) & _
                                    objNewTrack.TransactionGUID & Chr(31) & _
                                    CStr(objNewTrack.TrackType) & Chr(31) & _
                                    objNewTrack.Offset, _
                                    RECIEVE_TIMEOUT_SECONDS)

                If objReply.Status = cTCPDataBuffer2.enumStatusTypes.OK Then

                    ' Field 0 equal to "1" means the master accepted the header. Otherwise field 1
                    ' carries its error text.
                    If objReply(0) = "1" Then

                        If SendMemoryStream(objMS, Nothing) = True Then

                            ' A second reply is read after the upload, and it alone decides
                            ' success.
                            objResultSend = GetReply(RECIEVE_TIMEOUT_SECONDS)

                            If objResultSend.Status = cTCPDataBuffer2.enumStatusTypes.OK Then

                                ' Success requires the whole data string to be exactly "1".
                                ' Anything else is treated as an error message in field 1.
                                If objResultSend.DataString = "1" Then
                                    objResult.m_bError = False
                                    objResult.m_szError = String.Empty
                                Else
                                    objResult.m_bError = True
                                    objResult.m_szError = objResultSend(1)
                                End If

                            Else
                                objResult.m_bError = True
                                objResult.m_szError = objResultSend.ErrorMessage
                            End If

                        Else
                            objResult.m_bError = True
                            objResult.m_szError = "Failed To Send File"
                        End If

                    Else
                        objResult.m_bError = True
                        objResult.m_szError = objReply(1)
                    End If

                Else
                    objResult.m_bError = True
                    objResult.m_szError = objReply.ErrorMessage
                End If

            Else
                objResult.m_bError = True
                objResult.m_szError = "File Has Zero Length: " & szFullPath
            End If

            ' The memory stream is closed on every path where the zero-length check was reached.
            EposDatabase.cUtilities.CloseMemoryStream(objMS)

        Else
            objResult.m_bError = True
            objResult.m_szError = "Failed To Open File: " & szFullPath
        End If

        Return objResult

    End Function

    ''' <summary>
    ''' Returns the reservations for a table in the given status, decoded with DecodeString. The
    ''' result is an empty collection when the reply status is not OK.
    ''' </summary>
    Public Function GetReservationList(ByVal lTableNo As Long, ByVal eStatus As EposDatabase.cReservationRec.eStatus) As Collection

        Dim objResult As New Collection
        Dim objReply As cTCPDataBuffer2
        Dim objRR As EposDatabase.cReservationRec

        EposDatabase.cLog.Log(m_szAppPath, EposDatabase.cLog.eLogType.Comms, "In GetReservationList TableNo " & lTableNo)

        ' Table number and status are comma-separated, with the status sent as its numeric enum
        ' value.
        objReply = InitJob(cTCPServer2.IRCJobTypes.GetReservations, _
                            lTableNo & "," & _
                            eStatus, _
                            RECIEVE_TIMEOUT_SECONDS)

        If objReply.Status = cTCPDataBuffer2.enumStatusTypes.OK Then

            If Not objReply.DataArray Is Nothing Then
                For iloop As Integer = 0 To objReply.DataArray.Length - 1
                    If Not objReply(iloop) = String.Empty Then
                        objRR = New EposDatabase.cReservationRec
                        objRR.DecodeString(objReply(iloop))
                        objResult.Add(objRR)
                    End If
                Next
            End If

        End If

        Return objResult

    End Function

    ''' <summary>
    ''' Deletes a batch of clerk messages in one request. It returns True only when the master
    ''' answers with exactly "1".
    ''' </summary>
    Public Function DeleteClerkMessages(ByVal arrClerkMessages As ArrayList) As Boolean
        Dim objReply As cTCPDataBuffer2
        Dim bResult As Boolean = False
        Dim szData As String = String.Empty

        EposDatabase.cLog.Log(m_szAppPath, EposDatabase.cLog.eLogType.Comms, "In DeleteClerkMessages")

        For Each Message As EposDatabase.cClerkMsgRec In arrClerkMessages
            ' Each message contributes "clerk,file" followed by Chr(31), so the string ends with a
            ' separator. Clerks 5 and 7 give "5,a.msg␟7,b.msg␟", and an empty list sends an empty
            ' string.
            szData &= Message.m_lClerkNo & "," & Message.m_szFileName & Chr(31)
        Next

        objReply = InitJob(cTCPServer2.IRCJobTypes.DeleteClerkMessages, szData, RECIEVE_TIMEOUT_SECONDS)

        If objReply.Status = cTCPDataBuffer2.enumStatusTypes.OK Then
            If objReply.DataString = "1" Then
                bResult = True
            End If
        End If

        Return bResult

    End Function

    ''' <summary>
    ''' One entry point for both updating and deleting a reservation, selected by bDelete. Both
    ''' report success only for a data string of exactly "1".
    ''' </summary>
    Public Function UpdateReservationByID(ByVal objReservationRec As EposDatabase.cReservationRec, ByVal bDelete As Boolean) As Boolean

        Dim objReply As cTCPDataBuffer2
        Dim bResult As Boolean = False

        EposDatabase.cLog.Log(m_szAppPath, EposDatabase.cLog.eLogType.Comms, "In UpdateReservationByID")

        If bDelete = True Then
            ' A delete needs only the record's database ID.
            objReply = InitJob(cTCPServer2.IRCJobTypes.DeleteReservationByID, _
                                objReservationRec.m_lDataBaseID, _
                                RECIEVE_TIMEOUT_SECONDS)
        Else
            ' An update sends the full record encoded by ReplyString.
            objReply = InitJob(cTCPServer2.IRCJobTypes.UpdateReservationByID, _
                                objReservationRec.ReplyString, _
                                RECIEVE_TIMEOUT_SECONDS)
        End If

        If objReply.Status = cTCPDataBuffer2.enumStatusTypes.OK Then
            If objReply.DataString = "1" Then
                bResult = True
            End If
        End If

        Return bResult

    End Function

    ''' <summary>
    ''' Checks number of tracks
    ''' </summary>
    Public Function TrackCount(ByVal bLocal As Boolean, ByVal bBackup As Boolean) As Long

        ' -1 is returned when the reply status is not OK, so it can be told apart from a real
        ' count of zero.
        Dim lResult As Long = -1
        Dim objReply As cTCPDataBuffer2

        EposDatabase.cLog.Log(m_szAppPath, EposDatabase.cLog.eLogType.Comms, "In TrackCount")

        ' Both flags are sent as "True"/"False" joined by a comma, e.g. "True,False".
        objReply = InitJob(cTCPServer2.IRCJobTypes.TrackCount, bLocal & "," & bBackup, RECIEVE_TIMEOUT_SECONDS)

        If objReply.Status = cTCPDataBuffer2.enumStatusTypes.OK Then
            ' The count is parsed from the whole data string with StringToLong.
            lResult = EposDatabase.cUtilities.StringToLong(objReply.DataString)
        End If

        Return lResult

    End Function

    Public Function RemoveReservationType(ByVal lTableNo As Long, ByVal eType As EposDatabase.cReservationRec.eStatus) As Boolean

        Dim objReply As cTCPDataBuffer2
        Dim bResult As Boolean = False

        EposDatabase.cLog.Log(m_szAppPath, EposDatabase.cLog.eLogType.Comms, "In RemoveReservationType")

        objReply = InitJob(cTCPServer2.IRCJobTypes.RemoveReservationType, _
                            lTableNo & Chr(31) & _
                            eType, _
                            RECIEVE_TIMEOUT_SECONDS)

        If objReply.Status = cTCPDataBuffer2.enumStatusTypes.OK Then
            If objReply.DataString = "1" Then
                bResult = True
            End If
        End If

        Return bResult

    End Function

    ''' <summary>
    ''' Gets the next order number for a bill type from the master, capped by lMaxNo on the master
    ''' side. 0 is returned when the reply status is not OK.
    ''' </summary>
    Public Function NextOrderNo(ByVal eBillType As EposDatabase.cControl.ControlTypes, ByVal lMaxNo As Long) As Long

        Dim lResult As Long = 0
        Dim objReply As cTCPDataBuffer2

        EposDatabase.cLog.Log(m_szAppPath, EposDatabase.cLog.eLogType.Comms, "In NextOrderNo BillType " & eBillType)

        ' Bill type (as its numeric value) and maximum are comma-separated.
        objReply = InitJob(cTCPServer2.IRCJobTypes.NextOrderNo, _
                            eBillType & "," & _
                            lMaxNo, _
                            RECIEVE_TIMEOUT_SECONDS)

        If objReply.Status = cTCPDataBuffer2.enumStatusTypes.OK Then
            lResult = EposDatabase.cUtilities.StringToLong(objReply.DataString)
        End If

        Return lResult

    End Function

    ''' <summary>
    ''' Gets the next table or tab sequence number for a track type. 0 is returned when the reply
    ''' status is not OK.
    ''' </summary>
    Public Function NextTableTabSeqNo(ByVal eTrackType As EposDatabase.cTransaction.eTrackType) As Long

        Dim lResult As Long = 0
        Dim objReply As cTCPDataBuffer2

        EposDatabase.cLog.Log(m_szAppPath, EposDatabase.cLog.eLogType.Comms, "In NextTableTabSeqNo TrackType " & eTrackType)

        objReply = InitJob(cTCPServer2.IRCJobTypes.NextTabTableSequence, CStr(eTrackType), RECIEVE_TIMEOUT_SECONDS)

        If objReply.Status = cTCPDataBuffer2.enumStatusTypes.OK Then
            lResult = EposDatabase.cUtilities.StringToLong(objReply.DataString)
        End If

        Return lResult

    End Function

    ''' <summary>
    ''' Success is only the reply status. The returned data is not inspected.
    ''' </summary>
    Public Function ResetBillNumbers() As Boolean

        Dim objReply As cTCPDataBuffer2

        EposDatabase.cLog.Log(m_szAppPath, EposDatabase.cLog.eLogType.Comms, "In ResetBillNumbers")

        objReply = InitJob(cTCPServer2.IRCJobTypes.ResetBillNumbers, "", RECIEVE_TIMEOUT_SECONDS)

        If objReply.Status = cTCPDataBuffer2.enumStatusTypes.OK Then
            ' Assigning the function name sets the return value; if this line is not reached, the
            ' default Boolean False is returned.
            ResetBillNumbers = True
        End If

    End Function

    ''' <summary>
    ''' Same pattern as ResetBillNumbers, but with the ticket-number job.
    ''' </summary>
    Public Function ResetTicketNumbers() As Boolean
        Dim objReply As cTCPDataBuffer2

        EposDatabase.cLog.Log(m_szAppPath, EposDatabase.cLog.eLogType.Comms, "In ResetTicketNumbers")

        objReply = InitJob(cTCPServer2.IRCJobTypes.ResetTicketNumbers, "", RECIEVE_TIMEOUT_SECONDS)

        If objReply.Status = cTCPDataBuffer2.enumStatusTypes.OK Then
            ResetTicketNumbers = True
        End If

    End Function

    ''' <summary>
    ''' Downloads a track file from the master into Temp\&lt;name&gt;.Bin, deserializes it into
    ''' m_objTrans, and then deletes the temporary file. bLock is passed to the master as a number.
    ''' </summary>
    Public Function GetTrackForBillPrint(ByVal szFileName As String, ByVal bLock As Boolean) As cGetTrackForBillPrintResult

        Dim objFS As IO.FileStream = Nothing
        Dim objResult As New cGetTrackForBillPrintResult
        Dim objReply As cTCPDataBuffer2 = Nothing
        Dim szFullPath As String

        ' The temporary path is built from the application path, so two calls for the same file
        ' name use the same file.
        szFullPath = m_szAppPath & "Temp\" & szFileName & ".Bin"

        objResult.m_szError = String.Empty

        EposDatabase.cLog.Log(m_szAppPath, EposDatabase.cLog.eLogType.Comms, "In GetTrackForBillPrint FileName " & szFileName & " Lock " & bLock)

        ' The local file is created before any request, so a file that cannot be created fails
        ' without contacting the master.
        objFS = EposDatabase.cUtilities.CreateFileStream(szFullPath)

        If Not objFS Is Nothing Then

            ' The lock flag is sent as a number produced by BoolToNumber, not as "True"/"False".
            objReply = InitJob(cTCPServer2.IRCJobTypes.GetTrackFileForBillPrint, _
                            szFileName & Chr(31) & _
                            EposDatabase.cUtilities.BoolToNumber(bLock), _
                            RECIEVE_TIMEOUT_SECONDS)

            If objReply.Status = cTCPDataBuffer2.enumStatusTypes.OK Then

                If objReply(0) = "1" Then

                    ' Field 2 of the acceptance reply holds the byte count the master is about to
                    ' send.
                    objResult.m_lBytesExpected = objReply.GetDataArrayValue(2)

                    ' An empty send acts as the go-ahead; the master sends the file bytes only
                    ' after it.
                    If SendData(String.Empty) = True Then
                        ' GetReply writes the incoming bytes into the file stream, up to the
                        ' expected count.
                        If GetReply(objFS, objResult.m_lBytesExpected, RECIEVE_TIMEOUT_SECONDS).Status = cTCPDataBuffer2.enumStatusTypes.OK Then
                            objResult.m_bError = False
                            objResult.m_szError = String.Empty
                        Else
                            objResult.m_bError = True
                            objResult.m_szError = "No Response From Terminal"
                        End If
                    Else
                        objResult.m_bError = True
                        objResult.m_szError = "Failed To Send Data To Terminal"
                    End If

                Else
                    objResult.m_szError = objReply(1)
                    objResult.m_bError = True
                End If

            Else
                objResult.m_bError = True
                objResult.m_szError = "No Response From Terminal"
            End If

            ' The stream is closed before deserializing so the completed file can be read back
            ' from disk.
            EposDatabase.cUtilities.CloseFileStream(objFS)

        Else
            objResult.m_bError = True
            objResult.m_szError = "Cannot Open File: " & szFullPath
        End If

        If Not objResult.m_bError Then
            ' Deserialize reads the file and fills m_szError on failure. A Nothing result is then
            ' turned into an error flag.
            objResult.m_objTrans = EposDatabase.cTransaction.Deserialize(szFullPath, False, objResult.m_szError)
            If objResult.m_objTrans Is Nothing Then
                objResult.m_bError = True
            End If
        End If

        ' The temporary file is deleted on every path, whether the call succeeded or failed.
        EposDatabase.cUtilities.DeleteFile(szFullPath)

        Return objResult

    End Function

    ''' <summary>
    ''' Downloads the stock file from the master into the caller's full path, which is used as given
    ''' with no Temp prefix, and the file is not deleted afterwards. It returns True on success, and
    ''' szError is only written on failure.
    ''' </summary>
    Public Function GetPluStock(ByVal szFileName As String, ByRef szError As String) As Boolean

        Dim objFS As IO.FileStream = Nothing
        Dim bResult As Boolean = True
        Dim objReply As cTCPDataBuffer2
        Dim lBytes As Long = 0

        ' The destination stream is created before the log line and before any request.
        objFS = EposDatabase.cUtilities.CreateFileStream(szFileName)

        EposDatabase.cLog.Log(m_szAppPath, EposDatabase.cLog.eLogType.Comms, "In GetPluStock FileName " & szFileName)

        If Not objFS Is Nothing Then

            objReply = InitJob(cTCPServer2.IRCJobTypes.GetPluStock, String.Empty, RECIEVE_TIMEOUT_SECONDS)

            If objReply.Status = cTCPDataBuffer2.enumStatusTypes.OK Then

                ' Field 0 decides the outcome. "1" means a file follows, "2" means success with no
                ' transfer, and any other value is treated as a terminal-side open failure.
                Select Case objReply(0)

                    Case "1"

                        ' Field 2 holds the byte count, as in the other downloads.
                        lBytes = objReply.GetDataArrayValue(2)
                        If SendData(String.Empty) = True Then
                            If GetReply(objFS, lBytes, RECIEVE_TIMEOUT_SECONDS).Status = cTCPDataBuffer2.enumStatusTypes.OK Then
                                bResult = True
                            Else
                                bResult = False
                                szError = "No Response From Terminal"
                                szFileName = String.Empty
                            End If
                        Else
                            bResult = False
                            szError = "Failed To Send Data To Terminal"
                            szFileName = String.Empty
                        End If

                    Case "2"
                        ' With "2" nothing is received, so the file just created remains empty.
                        bResult = True

                    Case Else
                        szError = "Cannot Open File On Terminal"
                        bResult = False
                        szFileName = String.Empty
                End Select

            Else
                bResult = False
                szError = "No Response From Terminal"
                szFileName = String.Empty
            End If

        Else
            szError = "Cannot Open File: " & szFileName
            szFileName = String.Empty
            bResult = False
        End If

        ' The stream is closed here, after every branch has finished.
        EposDatabase.cUtilities.CloseFileStream(objFS)

        Return bResult

    End Function

    ''' <summary>
    ''' Downloads a transaction file into Temp\&lt;name&gt;.Bin, deserializes it, deletes the file,
    ''' and returns the transaction. It returns Nothing with szError set on any failure.
    ''' </summary>
    Public Function GetTransaction(ByVal szFileName As String, ByRef szError As String) As EposDatabase.cTransaction

        Dim objFS As IO.FileStream = Nothing
        Dim bResult As Boolean = True
        Dim objReply As cTCPDataBuffer2
        Dim lBytes As Long = 0
        Dim szFullPath As String
        Dim objTransResult As EposDatabase.cTransaction = Nothing

        szFullPath = m_szAppPath & "Temp\" & szFileName & ".Bin"

        EposDatabase.cLog.Log(m_szAppPath, EposDatabase.cLog.eLogType.Comms, "In GetTransaction FileName " & szFileName)

        objFS = EposDatabase.cUtilities.CreateFileStream(szFullPath)

        If Not objFS Is Nothing Then

            ' Only the file name is sent, with no lock flag, using the plain track-file job.
            objReply = InitJob(cTCPServer2.IRCJobTypes.GetTrackFile, szFileName, RECIEVE_TIMEOUT_SECONDS)

            If objReply.Status = cTCPDataBuffer2.enumStatusTypes.OK Then

                ' Anything other than "1" in field 0 is reported as a terminal-side open failure,
                ' without using the master's field 1 text.
                If objReply(0) = "1" Then

                    lBytes = objReply.GetDataArrayValue(2)
                    If SendData(String.Empty) = True Then
                        If GetReply(objFS, lBytes, RECIEVE_TIMEOUT_SECONDS).Status = cTCPDataBuffer2.enumStatusTypes.OK Then
                            bResult = True
                        Else
                            bResult = False
                            szError = "No Response From Terminal"
                            szFileName = String.Empty
                        End If
                    Else
                        bResult = False
                        szError = "Failed To Send Data To Terminal"
                        szFileName = String.Empty
                    End If

                Else
                    szError = "Cannot Open File On Terminal"
                    bResult = False
                    szFileName = String.Empty
                End If

            Else
                bResult = False
                szError = "No Response From Terminal"
                szFileName = String.Empty
            End If

            ' The stream is closed before Deserialize reads the same path.
            EposDatabase.cUtilities.CloseFileStream(objFS)

        Else
            szError = "Cannot Open File: " & szFullPath
            szFileName = String.Empty
            bResult = False
        End If

        If bResult Then
            ' A failed deserialize leaves objTransResult as Nothing, with its message in szError.
            objTransResult = EposDatabase.cTransaction.Deserialize(szFullPath, False, szError)
        End If

        ' The temporary file is deleted on every path, so a successful result exists only in
        ' memory.
        EposDatabase.cUtilities.DeleteFile(szFullPath)

        Return objTransResult

    End Function


End Class
