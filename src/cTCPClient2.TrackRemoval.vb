' Client-side track, file-transfer and time-and-attendance requests for cTCPClient2, each sent to
' the server as one job through InitJob. Most methods follow the same path: log the call, join the
' arguments into one delimited string in a fixed field order, wait for a reply with a timeout, and
' turn the reply's Status and DataString into a Boolean, a cStoreTrackResult, a cTimeAttendanceRec
' or a TrackResult. MoveTrack goes further: it reads a multi-field reply, then fetches a track
' file into m_szAppPath, deserializes it and deletes it. SendFileStream and SendMemoryStream push
' a stream through m_objClientSocket in chunks of at most 60000 bytes while moving a progress bar.
Option Strict On

Imports EposDatabase
Imports EposDatabase.cUtilities
Imports System.Net.Sockets
Imports System.IO
Imports System.Windows.Forms
Imports EposDatabase.cLog

Partial Public Class cTCPClient2

    ''' <summary>
    ''' Returns True only when the server answers "1" and the packet is complete. A timeout, a bad
    ''' status or any other reply also gives False, so callers cannot tell a comms failure from "no
    ''' suspended tracks".
    ''' </summary>
    Public Function AnySuspendedTracks(ByVal lLocation As Long, ByVal lClerkID As Long, ByVal szCurrentTrackGUID As String, ByVal bTraining As Boolean, ByVal bFloatInLocationOnly As Boolean) As Boolean

        Call Log(m_szAppPath, eLogType.ClientCommLog, "In AnySuspendedTracks ClerkID " & lClerkID)


        ' Booleans joined with & go out as the text "True" or "False". The five fields must stay
        ' in this order, because that order is this job's wire format.
        Dim objReply As cTCPDataBuffer2 = InitJob(cTCPServer2.IRCJobTypes.AnySuspendedSales, lLocation & "," & lClerkID & "," & szCurrentTrackGUID & "," & bTraining & "," & bFloatInLocationOnly, RECIEVE_TIMEOUT_SECONDS)

        ' This is the only method here that also requires PacketComplete, so a partial reply with
        ' an OK status still counts as no suspended tracks.
        If objReply.Status = cTCPDataBuffer2.enumStatusTypes.OK AndAlso objReply.PacketComplete Then
            If objReply.DataString = "1" Then
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If


    End Function

    ''' <summary>
    ''' Sends a SubTrackFinalized job and maps the reply to a cStoreTrackResult. It uses a fixed
    ''' 10-second timeout rather than RECIEVE_TIMEOUT_SECONDS. Its field order differs from
    ''' RemoveTrackFromMaster: bFinalize comes after lTrackOffset, and iTransPOS is added last.
    ''' </summary>
    Public Function SubTrackFinalized(ByVal szTransID As String, ByVal bWasLocal As Boolean, ByVal dTransTotal As Decimal, ByVal szEFTTransRef As String, _
                              ByVal bFinalize As Boolean, ByVal eTrackType As cTransaction.eTrackType, ByVal lTrackOffset As Long, ByVal iTransPOS As Integer) As cStoreTrackResult

        Dim res As New cStoreTrackResult

        Call Log(m_szAppPath, eLogType.ClientCommLog, "In SubTrackFinalized TransID " & szTransID & " WasLocal " & bWasLocal)

        ' The total is formatted with the invariant culture, so 12.5 always goes out as "12.5".
        ' Under a comma-decimal culture it would become "12,5" and add an extra field to the
        ' comma-separated payload.
        Dim objReply As cTCPDataBuffer2 = InitJob(cTCPServer2.IRCJobTypes.SubTrackFinalized, szTransID & "," & bWasLocal & "," & dTransTotal.ToString(Globalization.CultureInfo.InvariantCulture) & "," & szEFTTransRef & "," & eTrackType & "," & lTrackOffset & "," & bFinalize & "," & iTransPOS, 10)

        If objReply.Status = cTCPDataBuffer2.enumStatusTypes.OK Then

            ' "1" means success and "2" means the track was changed since the caller last stored
            ' it. Any other text is treated as an error, and the server's text is kept in
            ' m_szError for diagnosis.
            Select Case objReply.DataString
                Case "1"
                    res.m_eErrorCode = cStoreTrackResult.eNumErrorCodes.eOK
                    res.m_szError = String.Empty
                Case "2"
                    res.m_eErrorCode = cStoreTrackResult.eNumErrorCodes.eTrackChangedSinceLastStore
                    res.m_szError = "Track Modified Since Last Store"
                Case Else
                    res.m_eErrorCode = cStoreTrackResult.eNumErrorCodes.eError
                    res.m_szError = "Failed To SubTrackFinalized Track From Master: " & objReply.DataString
            End Select
        Else
            res.m_eErrorCode = cStoreTrackResult.eNumErrorCodes.eError
            ' When the status is not OK, the status value itself goes into the message, because
            ' DataString has nothing useful in it.
            res.m_szError = "Failed To SubTrackFinalized Track From Master " & objReply.Status
        End If

        Return res

    End Function

    ''' <summary>
    ''' Uses the same reply mapping as SubTrackFinalized, but the payload starts with bLogoffClerk
    ''' before the transaction ID and has no POS field. It also uses the fixed 10-second timeout.
    ''' </summary>
    Public Function RemoveTrackFromMaster(ByVal szTransID As String, ByVal bLogoffClerk As Boolean, ByVal bWasLocal As Boolean, ByVal dTransTotal As Decimal, ByVal szEFTTransRef As String, _
                                          ByVal bFinalize As Boolean, ByVal eTrackType As cTransaction.eTrackType, ByVal lTrackOffset As Long) As cStoreTrackResult

        Dim res As New cStoreTrackResult

        Call Log(m_szAppPath, eLogType.ClientCommLog, "In RemoveTrackFromMaster TransID " & szTransID & " WasLocal " & bWasLocal & " LogoffClerk " & bLogoffClerk & " TransTotal " & dTransTotal)

        ' The field order here is the RemoveTrack wire format. RemoveTrackByName sends the same
        ' job type with only the first two positions filled.
        Dim objReply As cTCPDataBuffer2 = InitJob(cTCPServer2.IRCJobTypes.RemoveTrack, bLogoffClerk & "," & szTransID & "," & bWasLocal & "," & dTransTotal.ToString(Globalization.CultureInfo.InvariantCulture) & "," & szEFTTransRef & "," & eTrackType & "," & lTrackOffset & "," & bFinalize, 10)

        If objReply.Status = cTCPDataBuffer2.enumStatusTypes.OK Then

            Select Case objReply.DataString
                Case "1"
                    res.m_eErrorCode = cStoreTrackResult.eNumErrorCodes.eOK
                    res.m_szError = String.Empty
                Case "2"
                    res.m_eErrorCode = cStoreTrackResult.eNumErrorCodes.eTrackChangedSinceLastStore
                    res.m_szError = "Track Modified Since Last Store"
                Case Else
                    res.m_eErrorCode = cStoreTrackResult.eNumErrorCodes.eError
                    res.m_szError = "Failed To Remove Track From Master: " & objReply.DataString
            End Select
        Else
            res.m_eErrorCode = cStoreTrackResult.eNumErrorCodes.eError
            res.m_szError = "Failed To Remove Track From Master " & objReply.Status
        End If

        Return res

    End Function
    ''' <summary>
    ''' Deletes a track by GUID. Only this method has an error code of eOK or eError and never
    ''' eTrackChangedSinceLastStore.
    ''' </summary>
    Public Function DeleteTrackFromMaster(ByVal szTransID As String) As cStoreTrackResult

        Dim res As New cStoreTrackResult

        Call Log(m_szAppPath, eLogType.ClientCommLog, "In DeleteTrackFromMaster GUID: " & szTransID)

        Dim objReply As cTCPDataBuffer2 = InitJob(cTCPServer2.IRCJobTypes.DeleteTrack, szTransID, RECIEVE_TIMEOUT_SECONDS)

        If objReply.Status = cTCPDataBuffer2.enumStatusTypes.OK Then

            ' Both "OK" and "1" count as success, so either reply form from the server is
            ' accepted.
            Select Case objReply.DataString
                Case "OK"
                    res.m_eErrorCode = cStoreTrackResult.eNumErrorCodes.eOK
                    res.m_szError = String.Empty
                Case "1"
                    res.m_eErrorCode = cStoreTrackResult.eNumErrorCodes.eOK
                    res.m_szError = String.Empty
                Case Else
                    res.m_eErrorCode = cStoreTrackResult.eNumErrorCodes.eError
                    res.m_szError = "Failed To Delete Track From Master: " & objReply.DataString
            End Select
        Else
            res.m_eErrorCode = cStoreTrackResult.eNumErrorCodes.eError
            res.m_szError = "Failed To Delete Track From Master " & objReply.Status
        End If

        Return res

    End Function
    ''' <summary>
    ''' Reuses the RemoveTrack job with a two-field payload of "False" and the name, so the name
    ''' sits where RemoveTrackFromMaster puts the transaction ID. Only a reply of "1" returns True.
    ''' </summary>
    Public Function RemoveTrackByName(ByVal szTrackName As String) As Boolean

        Dim bLogoffClerk As Boolean = False

        Call Log(m_szAppPath, eLogType.ClientCommLog, "In RemoveTrackByName TrackName: " & szTrackName)

        Dim objReply As cTCPDataBuffer2 = InitJob(cTCPServer2.IRCJobTypes.RemoveTrack, bLogoffClerk & "," & szTrackName, RECIEVE_TIMEOUT_SECONDS)

        If objReply.Status = cTCPDataBuffer2.enumStatusTypes.OK Then
            If objReply.DataString = "1" Then
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If



    End Function

    ''' <summary>
    ''' Asks the server to remove a backup track file by name. True only for an OK status with a
    ''' reply of "1".
    ''' </summary>
    Public Function RemoveBackupTrack(ByVal szFileName As String) As Boolean

        Call Log(m_szAppPath, eLogType.ClientCommLog, "In RemoveBackupTrack FileName: " & szFileName)

        Dim objReply As cTCPDataBuffer2 = InitJob(cTCPServer2.IRCJobTypes.RemoveBackupTrack, szFileName, RECIEVE_TIMEOUT_SECONDS)

        If objReply.Status = cTCPDataBuffer2.enumStatusTypes.OK Then
            If objReply.DataString = "1" Then
                Return True
            Else
                Return False
            End If
        Else
            Return False
        End If

    End Function

    ''' <summary>
    ''' Streams an open file to the socket in chunks and always closes fs before it returns. For
    ''' example, a 130000-byte file goes out as 60000, 60000 and 10000 bytes, and the next Read
    ''' returns 0 to end the loop.
    ''' </summary>
    Public Function SendFileStream(ByVal fs As FileStream, ByVal objProgBar As ProgressBar) As Boolean

        'Buffer size for file data

        Dim bOK As Boolean = True

        Dim lDataLength As Long = 0
        Dim lSent As Long
        Dim lBytesSent As Long = 0

        Dim lMaxBuffer As Long = 60000

        ' VB array bounds are upper indices, so this holds 60001 bytes; only the first 60000 are
        ' ever filled by Read.
        Dim data(CInt(lMaxBuffer)) As Byte

        Call Log(m_szAppPath, eLogType.ClientCommLog, "In SendFileStream")

        'Get the length of the data in the file

        Try
            ' If the length cannot be read, nothing is sent and the method returns False, but the
            ' stream is still closed below.
            lDataLength = fs.Length
        Catch ex As Exception
            bOK = False
            lDataLength = 0
        End Try

        If bOK Then

            UpdateProgressBar(objProgBar, 0)

            'Read the file in chunks
            Do

                data = New Byte(CInt(lMaxBuffer)) {}

                Try
                    ' A Read exception is turned into -1 so the loop can end through the same exit
                    ' as end of file.
                    lSent = fs.Read(data, 0, CInt(lMaxBuffer))
                Catch ex As Exception
                    lSent = -1
                End Try

                ' Zero means end of stream and -1 means a read failure. After this check, ReDim
                ' Preserve trims the buffer to lSent bytes, so a short final chunk is sent without
                ' trailing zeros.
                If lSent <= 0 Then
                    Exit Do
                End If

                If lDataLength > 0 Then
                    Try
                        ' Progress comes from the file position. At 60000 of 130000 bytes the
                        ' value is 46.15, which CInt rounds to 46. A progress-bar failure is
                        ' ignored so it cannot stop the transfer.
                        UpdateProgressBar(objProgBar, CInt((fs.Position / lDataLength) * 100))
                    Catch ex As Exception
                        'Do nothing
                    End Try

                End If

                'Resize and send the next chunk of data
                ReDim Preserve data(CInt(lSent - 1))

                'Write the file data
                bOK = m_objClientSocket.WriteBytes(data)
                If Not bOK Then
                    Exit Do
                End If

                lBytesSent += lSent

            Loop

            ' Success means every byte counted by fs.Length was written. An empty file skips the
            ' loop and still returns True, while a failed read or write leaves lBytesSent short
            ' and returns False.
            If lBytesSent >= lDataLength Then
                bOK = True
            Else
                bOK = False
            End If

        End If

        CloseFileStream(fs)

        Return bOK

    End Function
    ''' <summary>
    ''' Sends the whole MemoryStream from its start in chunks of at most 60000 bytes. Unlike
    ''' SendFileStream it does not close the stream, and a Nothing stream returns False and writes
    ''' to the error log.
    ''' </summary>
    Public Function SendMemoryStream(ByVal s As MemoryStream, ByVal objProgBar As ProgressBar) As Boolean

        'Buffer size for file data

        Dim bOK As Boolean = False

        Dim lDataLength As Long = 0
        Dim lSent As Long = 0
        Dim lMaxBuffer As Long = 60000

        Dim lBytesSent As Long = 0
        Dim lTotalRead As Long

        Dim data(CInt(lMaxBuffer)) As Byte

        Call Log(m_szAppPath, eLogType.ClientCommLog, "In SendMemoryStream")

        UpdateProgressBar(objProgBar, 0)

        If Not s Is Nothing Then

            ' Rewinds first, so any earlier reads or writes by the caller do not cut the data
            ' short.
            s.Position = 0
            lDataLength = s.Length

            Do

                ' The chunk size shrinks to the bytes left, so each buffer is exactly the size
                ' needed. For 130000 bytes the chunks are 60000, 60000, then 10000. An empty
                ' stream gives a size of 0, an empty buffer, and a Read of 0 that exits at once.
                If s.Length - lTotalRead < lMaxBuffer Then
                    lMaxBuffer = s.Length - lTotalRead
                End If

                ReDim data(CInt(lMaxBuffer - 1))

                Try
                    lSent = s.Read(data, 0, CInt(lMaxBuffer))
                Catch ex As Exception
                    lSent = -1
                End Try

                ' Zero or -1 from Read ends the loop early, before the Loop Until count is
                ' reached.
                If lSent <= 0 Then
                    Exit Do
                End If

                lTotalRead = lTotalRead + lSent

                If s.Length > 0 Then
                    'Send progress
                    UpdateProgressBar(objProgBar, CInt((s.Position / s.Length) * 100))
                End If

                'Write the file data
                bOK = m_objClientSocket.WriteBytes(data)

                If Not bOK Then
                    Exit Do
                End If

                lBytesSent += lSent

            Loop Until lBytesSent = s.Length

            ' An empty stream reaches here with 0 >= 0 and returns True, even though bOK started
            ' False and no write took place.
            If lBytesSent >= lDataLength Then
                bOK = True
            End If

        Else
            bOK = False
        End If

        If Not bOK Then
            Call Log(m_szAppPath, eLogType.ErrorLog, "SendMemoryStream Failed lBytesSent " & lBytesSent & " lDataLength = " & lDataLength)
        End If

        Return bOK

    End Function

    ''' <summary>
    ''' Records a time-and-attendance logon or logoff. The mode goes out as its integer value
    ''' through iType. A comms failure returns a default record with m_bCommsError set; otherwise
    ''' the record is filled by DecodeReplyString.
    ''' </summary>
    Public Function TaLogonLogoff(ByVal iClerkID As Long, ByVal eMode As eTALogonType, ByVal dHoursTolerance As Double, ByVal lCurrentJob As Long, ByVal dtNowDate As Date) As cTimeAttendanceRec

        Dim res As New cTimeAttendanceRec()
        Dim iType As Integer = eMode

        Call Log(m_szAppPath, eLogType.ClientCommLog, "In TaLogonLogoff ClerkID " & iClerkID & " Mode " & eMode)

        ' The date goes out as six numeric fields in the order year, month, day, hour, minute,
        ' second, so no culture-specific date format is involved. The tolerance uses the invariant
        ' culture, so 2.5 goes out as "2.5".
        Dim objReply As cTCPDataBuffer2 = InitJob(cTCPServer2.IRCJobTypes.TALogonLogoff, iClerkID & "," & iType & "," & dHoursTolerance.ToString(Globalization.CultureInfo.InvariantCulture) & "," & lCurrentJob & "," & dtNowDate.Year & "," & dtNowDate.Month & "," & dtNowDate.Day & "," & dtNowDate.Hour & "," & dtNowDate.Minute & "," & dtNowDate.Second, RECIEVE_TIMEOUT_SECONDS)

        If objReply.Status = cTCPDataBuffer2.enumStatusTypes.OK Then
            res.DecodeReplyString(objReply.DataString)
        Else
            res.m_bCommsError = True
        End If

        Return res

    End Function

    ''' <summary>
    ''' Queries a clerk's attendance status. It follows the same decode-or-flag pattern as
    ''' TaLogonLogoff with a two-field payload.
    ''' </summary>
    Public Function TaStatus(ByVal iClerkID As Long, ByVal dHoursTolerance As Double) As cTimeAttendanceRec

        Dim res As New cTimeAttendanceRec()

        Call Log(m_szAppPath, eLogType.ClientCommLog, "In TaStatus ClerkID " & iClerkID & " HoursTolerance " & dHoursTolerance)

        Dim objReply As cTCPDataBuffer2 = InitJob(cTCPServer2.IRCJobTypes.TAStatus, iClerkID & "," & dHoursTolerance.ToString(Globalization.CultureInfo.InvariantCulture), RECIEVE_TIMEOUT_SECONDS)

        If objReply.Status = cTCPDataBuffer2.enumStatusTypes.OK Then
            res.DecodeReplyString(objReply.DataString)
        Else
            res.m_bCommsError = True
        End If

        Return res

    End Function

    ''' <summary>
    ''' The date fields here run day, month, year, hour, minute, with no seconds. That is a
    ''' different order from TaLogonLogoff, so the two payloads must not be built by shared code.
    ''' </summary>
    Public Function TaLogoffByID(ByVal lDatabaseID As Long, ByVal iDay As Integer, ByVal iMonth As Integer, ByVal iYear As Integer, ByVal iHour As Integer, ByVal iMin As Integer, ByRef szError As String) As cTimeAttendanceRec

        Dim res As New cTimeAttendanceRec()

        Call Log(m_szAppPath, eLogType.ClientCommLog, "In TaLogoffByID lDatabaseID " & lDatabaseID)

        Dim objReply As cTCPDataBuffer2 = InitJob(cTCPServer2.IRCJobTypes.TaLogoffByID, lDatabaseID & "," & iDay & "," & iMonth & "," & iYear & "," & iHour & "," & iMin, RECIEVE_TIMEOUT_SECONDS)

        If objReply.Status = cTCPDataBuffer2.enumStatusTypes.OK Then
            res.DecodeReplyString(objReply.DataString)
        Else
            res.m_bCommsError = True
        End If

        Return res

    End Function

    ''' <summary>
    ''' Moves a track on the server and brings the moved transaction back to the caller. The first
    ''' reply carries an error code and, on success, kitchen-routing strings plus a file name and
    ''' size. The track file is then received into m_szAppPath, deserialized into ret.objTrans, and
    ''' deleted.
    ''' </summary>
    Public Function MoveTrack(ByVal szSourceTrackGUID As String, ByVal lToOffset As Long, ByRef objCurrentClerk As cClerkRec) As TrackResult

        Dim ret As TrackResult = New TrackResult
        Dim lClerkID As Long = 0
        Dim iErr As Integer = 0
        ret.szError = String.Empty
        ret.szSentToKPs = String.Empty
        ret.szSentToKVs = String.Empty

        If Not objCurrentClerk Is Nothing Then
            lClerkID = objCurrentClerk.ClerkID
        End If

        Call Log(m_szAppPath, eLogType.ClientCommLog, "In MoveTrack lClerkID " & lClerkID & " SourceTrackGUID " & szSourceTrackGUID)

        ' This job is delimited by cTCPDataBuffer2.SEPERATOR rather than a literal comma. A
        ' Nothing clerk is sent as clerk ID 0.
        Dim objReply As cTCPDataBuffer2 = InitJob(cTCPServer2.IRCJobTypes.MoveTrack, szSourceTrackGUID & cTCPDataBuffer2.SEPERATOR & lToOffset & cTCPDataBuffer2.SEPERATOR & lClerkID, RECIEVE_TIMEOUT_SECONDS)

        If objReply.Status = cTCPDataBuffer2.enumStatusTypes.OK Then

            ' Field 0 is the server's error code. A non-numeric reply is mapped to an integer by
            ' StringToInt and falls to "Invalid Response" if it matches no case. On success only
            ' fields 3 to 6 are read here.
            iErr = StringToInt(objReply(0))

            Select Case iErr
                Case 0
                    ret.eReturn = eNumTrackResultReturnCodes.TrackOK
                    ret.szSentToKPs = objReply(3)
                    ret.szSentToKVs = objReply(4)
                    ret.szFileName = objReply(5)
                    ret.lFileSize = objReply.GetDataArrayValue(6)
                Case 1
                    ret.eReturn = eNumTrackResultReturnCodes.CommsError
                    ret.szError = "Cannot Update TrackMaster Database"
                Case 2
                    ret.eReturn = eNumTrackResultReturnCodes.CommsError
                    ret.szError = "Cannot Serialize Remote Track"
                Case 3
                    ret.eReturn = eNumTrackResultReturnCodes.CommsError
                    ret.szError = "Cannot De-Serialize Remote Track"
                Case 4
                    ret.eReturn = eNumTrackResultReturnCodes.CommsError
                    ret.szError = "Track Is Locked"
                Case 5
                    ret.eReturn = eNumTrackResultReturnCodes.CommsError
                    ret.szError = "Track Not Found"
                Case 6
                    ret.eReturn = eNumTrackResultReturnCodes.CommsError
                    ret.szError = "Invalid Data Length"
                Case 7
                    ret.eReturn = eNumTrackResultReturnCodes.CommsError
                    ret.szError = "Destination Table Has Items"
                Case Else
                    ret.eReturn = eNumTrackResultReturnCodes.CommsError
                    ret.szError = "Invalid Response"
            End Select

            ' The server-supplied name is put into a local path, so it must contain no invalid
            ' file-name characters. On Windows those include directory separators, which keeps the
            ' file directly under m_szAppPath.
            If ret.eReturn = eNumTrackResultReturnCodes.TrackOK AndAlso Not IsPlainFileName(ret.szFileName) Then
                ret.eReturn = eNumTrackResultReturnCodes.CommsError
                ret.szError = "Invalid File Name: " & ret.szFileName
            End If

            If ret.eReturn = eNumTrackResultReturnCodes.TrackOK Then

                Dim bOK As Boolean = True

                Dim fs As FileStream = Nothing

                Dim objReturnedTrack As cTransaction = Nothing

                Dim szTrackFullPath As String = m_szAppPath & ret.szFileName & ".Bin"

                ' Any leftover file with the same name is removed first, so the received bytes
                ' start from an empty file.
                Call cUtilities.DeleteFile(szTrackFullPath)

                fs = CreateFileStream(szTrackFullPath)

                If Not fs Is Nothing Then
                    ' An empty packet is sent before GetReply writes the reply body into fs,
                    ' expecting ret.lFileSize bytes. Either failure turns the result into
                    ' CommsError.
                    If SendData(String.Empty) Then
                        If GetReply(fs, ret.lFileSize, RECIEVE_TIMEOUT_SECONDS).Status = cTCPDataBuffer2.enumStatusTypes.OK Then
                            bOK = True
                        Else
                            bOK = False
                            ret.eReturn = eNumTrackResultReturnCodes.CommsError
                            ret.szError = "No Response From TrackMaster"
                        End If
                    Else
                        bOK = False
                        ret.eReturn = eNumTrackResultReturnCodes.CommsError
                        ret.szError = "Failed To Send Data To Terminal"
                    End If

                    ' The file stream is closed before Deserialize, which opens the file by its
                    ' path.
                    CloseFileStream(fs)

                Else
                    ret.eReturn = eNumTrackResultReturnCodes.CommsError
                    ret.szError = "Cannot Open File: " & szTrackFullPath
                    bOK = False
                End If

                If bOK Then
                    ' A file that will not deserialize turns an otherwise good transfer into
                    ' CommsError with a Nothing objTrans.
                    objReturnedTrack = cTransaction.Deserialize(szTrackFullPath, False, Nothing)
                    If objReturnedTrack Is Nothing Then
                        ret.szError = "Remote Cannot DeSerialize: " & szTrackFullPath
                        ret.eReturn = eNumTrackResultReturnCodes.CommsError
                    Else
                        ret.szError = String.Empty
                        ret.eReturn = eNumTrackResultReturnCodes.TrackOK
                    End If
                    ret.objTrans = objReturnedTrack
                End If

                ' The temporary file is deleted on every path once TrackOK reached this block,
                ' whether the transfer or deserialization succeeded or failed.
                Call cUtilities.DeleteFile(szTrackFullPath)

            End If

        Else
            ret.eReturn = eNumTrackResultReturnCodes.CommsError
            ret.szError = "No Response From TrackMaster"
        End If

        Return ret

    End Function

    ''' <summary>
    ''' True when the name has none of Path.GetInvalidFileNameChars. A Nothing name also passes.
    ''' </summary>
    Private Shared Function IsPlainFileName(ByVal szName As String) As Boolean
        Return szName Is Nothing OrElse szName.IndexOfAny(Path.GetInvalidFileNameChars()) < 0
    End Function


End Class
