' Client-side request methods that ask a terminal server to run numbered jobs and turn the replies
' into Booleans or result objects. Most methods join their arguments into one string using Chr(4),
' Chr(31) or commas, depending on the job. They pass that string, a job code and a timeout in
' seconds to InitJob, then check the reply's Status and often a "1" flag in field 0 or in the
' whole DataString. The two report-file methods use a two-step exchange: the job reply gives a
' byte count in field 2, an empty SendData follows, and a GetReply overload writes that many bytes
' into a local FileStream. The socket and m_szAppPath, used for log calls and local file paths,
' are the state all methods share.
Option Strict On
Option Explicit On

Partial Public Class cTCPClient2

    Private m_objThisEcr As EposDatabase.cECRRec
    ' Do-runjob params
    Private m_eDoRunJob_JobCode As cTCPServer2.IRCJobTypes

    'Delay between polling for bytes on the socket
    Private Const NOBYTES_DELAY_TIME As Integer = 100
    'Recieve timeout in seconds
    Private Const RECIEVE_TIMEOUT_SECONDS As Integer = 30

    ''' <summary>
    ''' Only reads the socket's own Connected flag and sends nothing, unlike ConnectedWithPingBack,
    ''' so it can't confirm that the server still answers.
    ''' </summary>
    Public ReadOnly Property Connected() As Boolean
        Get
            Return m_objClientSocket.Connected
        End Get
    End Property

    ''' <summary>
    ''' Reading this property has side effects. It sends a PINGBACK packet, waits up to 5 seconds
    ''' for a OK reply, and disconnects the socket if the ping fails.
    ''' </summary>
    Public ReadOnly Property ConnectedWithPingBack() As Boolean
        Get
            Dim bConnected As Boolean
            ' An already-closed socket returns False without calling Disconnect again.
            If Not m_objClientSocket.Connected Then
                ' AndAlso means GetReply runs only after DataTransmit succeeds, so a failed send
                ' never waits out the 5-second reply timeout.
                bConnected = False
            ElseIf DataTransmit(String.Empty, cTCPServer2.PacketTypes.PINGBACK) AndAlso GetReply(5).Status = cTCPDataBuffer2.enumStatusTypes.OK Then
                bConnected = True
            Else
                ' Either a failed send or a non-OK reply ends up here, and both tear the
                ' connection down.
                Disconnect()
                bConnected = False
            End If
            Return bConnected
        End Get
    End Property

    ''' <summary>
    ''' Never returns Nothing. A failed send, or a GetReply that yields Nothing, is turned into an
    ''' empty buffer with TIMEOUT status, so callers can test Status without a null check.
    ''' </summary>
    Public Function SendAndReply(ByVal arrData() As Byte, ByVal iTimeOut As Integer) As cTCPDataBuffer2
        Dim objReply As cTCPDataBuffer2 = Nothing
        If SendData(arrData) Then
            objReply = GetReply(iTimeOut)
        End If
        If objReply Is Nothing Then
            objReply = New cTCPDataBuffer2(Nothing, -1L)
            objReply.Status = cTCPDataBuffer2.enumStatusTypes.TIMEOUT
        End If
        Return objReply
    End Function

    ''' <summary>
    ''' String overload with the same contract as the byte-array version: a failed send or a missing
    ''' reply comes back as a TIMEOUT buffer, never Nothing.
    ''' </summary>
    Public Function SendAndReply(ByVal szData As String, ByVal iTimeout As Integer) As cTCPDataBuffer2
        Dim objReply As cTCPDataBuffer2 = Nothing
        If SendData(szData) Then
            objReply = GetReply(iTimeout)
        End If
        If objReply Is Nothing Then
            objReply = New cTCPDataBuffer2(Nothing, -1L)
            objReply.Status = cTCPDataBuffer2.enumStatusTypes.TIMEOUT
        End If
        Return objReply
    End Function

    Public Function CompleteReport(ByVal iEcrNo As Integer, ByVal szReport As String) As Boolean
        EposDatabase.cLog.Log(m_szAppPath, EposDatabase.cLog.eLogType.TCPClient, "In CompleteReport EcrNo " & CStr(iEcrNo) & " Report " & szReport)
        Dim bResult As Boolean
        ' Payload is two Chr(4)-separated fields, ECR number then report text. For example, ECR 3
        ' with report "X" sends "3" & Chr(4) & "X".
        Dim objReply As cTCPDataBuffer2 = InitJob(cTCPServer2.IRCJobTypes.CompleteReportData, CStr(iEcrNo) & Chr(4) & szReport, RECIEVE_TIMEOUT_SECONDS)
        If objReply.Status = cTCPDataBuffer2.enumStatusTypes.OK Then
            ' Only "1" in field 0 means the report was completed. Any other value, or any comms
            ' status other than OK, returns False.
            If objReply(0) = "1" Then
                bResult = True
            Else
                bResult = False
            End If
        Else
            bResult = False
        End If
        Return bResult
    End Function

    Public Function RemoteSetWebOrderStatus(ByVal iEcrNo As Integer, ByVal iStatus As Integer, ByVal lCustomerID As Long, ByVal lOrderNo As Long) As Boolean
        EposDatabase.cLog.Log(m_szAppPath, EposDatabase.cLog.eLogType.TCPClient, "In RemoteSetWebOrderStatus EcrNo " & CStr(iEcrNo) & " Status " & CStr(iStatus) & " OrderNo " & CStr(lOrderNo))
        Dim bResult As Boolean
        ' Four Chr(4)-separated fields in the order ECR, status, customer ID, order number. The
        ' customer ID is sent but left out of the log line above.
        Dim objReply As cTCPDataBuffer2 = InitJob(cTCPServer2.IRCJobTypes.RemoteSetWebOrderStatus, iEcrNo.ToString() & Chr(4) & iStatus.ToString() & Chr(4) & lCustomerID.ToString() & Chr(4) & lOrderNo.ToString(), RECIEVE_TIMEOUT_SECONDS)
        If objReply.Status = cTCPDataBuffer2.enumStatusTypes.OK Then
            ' As in CompleteReport, only "1" in field 0 together with an OK status counts as
            ' success.
            If objReply(0) = "1" Then
                bResult = True
            Else
                bResult = False
            End If
        Else
            bResult = False
        End If
        Return bResult
    End Function

    Public Function ResetAllTrackLocks(ByVal bAllLocks As Boolean, ByRef objCurrentClerk As EposDatabase.cClerkRec) As Boolean
        Dim bResult As Boolean
        ' The clerk ID stays 0 when no clerk is given or the clerk's ID is not positive. The ByRef
        ' argument is only read, never reassigned.
        Dim lClerkID As Long = 0
        Dim lAllLocks As Long = 0
        If bAllLocks Then
            lAllLocks = 1
        End If
        If objCurrentClerk IsNot Nothing AndAlso objCurrentClerk.ClerkID > 0 Then
            lClerkID = objCurrentClerk.ClerkID
        End If
        EposDatabase.cLog.Log(m_szAppPath, EposDatabase.cLog.eLogType.TCPClient, "In ResetAllTrackLocks AllLocks " & CStr(bAllLocks) & " CurrentClerk " & CStr(lClerkID))
        ' Payload is "allflag,clerkID" with a 10-second timeout. For example, bAllLocks True and
        ' no clerk sends "1,0".
        Dim objReply As cTCPDataBuffer2 = InitJob(cTCPServer2.IRCJobTypes.ResetAllTrackLocks, lAllLocks.ToString() & "," & CStr(lClerkID), 10)
        If objReply.Status = cTCPDataBuffer2.enumStatusTypes.OK Then
            If objReply.DataString.Length > 0 Then
                ' An OK reply may carry the server's clock as comma-separated parts: day, month,
                ' year, hour, minute, second, plus a seventh part that is ignored.
                Dim arrParts() As String = Split(objReply.DataString, ",")
                ' Exactly seven parts are required. Any other count skips setting the clock, but
                ' the method still returns True.
                If arrParts.Length = 7 Then
                    Dim objDeviceTime As New EposDatabase.DeviceDateTime
                    Dim iDay As Integer = EposDatabase.cUtilities.StringToInt(arrParts(0))
                    Dim iMonth As Integer = EposDatabase.cUtilities.StringToInt(arrParts(1))
                    Dim iYear As Integer = EposDatabase.cUtilities.StringToInt(arrParts(2))
                    Dim iHour As Integer = EposDatabase.cUtilities.StringToInt(arrParts(3))
                    Dim iMinute As Integer = EposDatabase.cUtilities.StringToInt(arrParts(4))
                    Dim iSecond As Integer = EposDatabase.cUtilities.StringToInt(arrParts(5))
                    Dim dtServer As DateTime = EposDatabase.cUtilities.MakeDate(iDay, iMonth, iYear, iHour, iMinute, iSecond)
                    ' A built date with a year of 1900 or earlier is not applied, so the device
                    ' clock stays unchanged.
                    If dtServer.Year > 1900 Then
                        objDeviceTime.SetDeviceTime(m_szAppPath, dtServer, "cTCPClient2.ResetAllTrackLocks")
                    End If
                End If
            End If
            ' The call succeeds on any OK, whether or not the clock was set.
            bResult = True
        Else
            bResult = False
        End If
        Return bResult
    End Function

    Public Function UpdateDbConfig(ByVal szFileString As String) As Boolean
        EposDatabase.cLog.Log(m_szAppPath, EposDatabase.cLog.eLogType.TCPClient, "In UpdateDbConfig databaseName " & szFileString)
        Dim bResult As Boolean
        ' The file text is Base64-encoded before sending. The reply content is never read, so only
        ' the OK status decides the result.
        Dim szEncoded As String = EposDatabase.cUtilities.ToBase64String(szFileString)
        Dim objReply As cTCPDataBuffer2 = InitJob(cTCPServer2.IRCJobTypes.UpdateDbConfig, szEncoded, 10)
        If objReply.Status = cTCPDataBuffer2.enumStatusTypes.OK Then
            bResult = True
        Else
            bResult = False
        End If
        Return bResult
    End Function

    Public Function SetWorkingFolder(ByVal folderPath As String) As Boolean
        EposDatabase.cLog.Log(m_szAppPath, EposDatabase.cLog.eLogType.TCPClient, "In SetWorkingFolder folderPath " & folderPath)
        Dim bResult As Boolean
        ' The path is Base64-encoded for the same reason as in UpdateDbConfig. Success depends
        ' only on a OK reply.
        Dim szEncoded As String = EposDatabase.cUtilities.ToBase64String(folderPath)
        Dim objReply As cTCPDataBuffer2 = InitJob(cTCPServer2.IRCJobTypes.SetWorkingFolder, szEncoded, 10)
        If objReply.Status = cTCPDataBuffer2.enumStatusTypes.OK Then
            bResult = True
        Else
            bResult = False
        End If
        Return bResult
    End Function

    Public Function ResetTrackLocksForTill(ByVal lTerminalNo As Long, ByRef objCurrentClerk As EposDatabase.cClerkRec) As Boolean
        Dim bResult As Boolean
        Dim lClerkID As Long = 0
        ' Clerk ID falls back to 0 as in ResetAllTrackLocks. The payload is "terminal,clerk", e.g.
        ' terminal 4 with no clerk sends "4,0".
        If objCurrentClerk IsNot Nothing AndAlso objCurrentClerk.ClerkID > 0 Then
            lClerkID = objCurrentClerk.ClerkID
        End If
        EposDatabase.cLog.Log(m_szAppPath, EposDatabase.cLog.eLogType.TCPClient, "In ResetTrackLocksForTill TerminalNo " & CStr(lTerminalNo) & " CurrentClerk " & CStr(lClerkID))
        If InitJob(cTCPServer2.IRCJobTypes.ResetAllTrackLocksForTill, lTerminalNo.ToString() & "," & lClerkID.ToString(), RECIEVE_TIMEOUT_SECONDS).Status = cTCPDataBuffer2.enumStatusTypes.OK Then
            bResult = True
        Else
            bResult = False
        End If
        Return bResult
    End Function

    Public Function ResetTrackLocksForTrack(ByVal lTerminalNo As Long, ByVal szTrackFileName As String, ByVal lCurrentClerk As Long, ByVal bResetClerkLock As Boolean) As Boolean
        EposDatabase.cLog.Log(m_szAppPath, EposDatabase.cLog.eLogType.TCPClient, "In ResetTrackLocksForTrack TerminalNo " & CStr(lTerminalNo) & " TrackFileName " & szTrackFileName)
        Dim bResult As Boolean
        ' Four comma fields: terminal, track file name, clerk, and the reset flag.
        ' Boolean.ToString gives "True" or "False", so that is what the server receives.
        If InitJob(cTCPServer2.IRCJobTypes.ResetTrackLocksForTrack, lTerminalNo.ToString() & "," & szTrackFileName & "," & lCurrentClerk.ToString() & "," & bResetClerkLock.ToString(), RECIEVE_TIMEOUT_SECONDS).Status = cTCPDataBuffer2.enumStatusTypes.OK Then
            bResult = True
        Else
            bResult = False
        End If
        Return bResult
    End Function

    Public Function SetDateAndTime() As Boolean
        EposDatabase.cLog.Log(m_szAppPath, EposDatabase.cLog.eLogType.TCPClient, "In SetDateAndTime")
        ' Sends an empty GetDateAndTime request. The reply uses the same seven-part clock layout
        ' parsed in ResetAllTrackLocks.
        Dim objReply As cTCPDataBuffer2 = InitJob(cTCPServer2.IRCJobTypes.GetDateAndTime, "", RECIEVE_TIMEOUT_SECONDS)
        Dim bResult As Boolean = False
        If objReply.Status = cTCPDataBuffer2.enumStatusTypes.OK AndAlso objReply.DataString.Length > 0 Then
            Dim arrParts() As String = Split(objReply.DataString, ",")
            If arrParts.Length = 7 Then
                Dim objDeviceTime As New EposDatabase.DeviceDateTime
                Dim dtServer As DateTime
                Dim iYear As Integer = EposDatabase.cUtilities.StringToInt(arrParts(2))
                Dim iMonth As Integer = EposDatabase.cUtilities.StringToInt(arrParts(1))
                Dim iDay As Integer = EposDatabase.cUtilities.StringToInt(arrParts(0))
                Dim iHour As Integer = EposDatabase.cUtilities.StringToInt(arrParts(3))
                Dim iMinute As Integer = EposDatabase.cUtilities.StringToInt(arrParts(4))
                Dim iSecond As Integer = EposDatabase.cUtilities.StringToInt(arrParts(5))
                dtServer = EposDatabase.cUtilities.MakeDate(iDay, iMonth, iYear, iHour, iMinute, iSecond)
                ' Unlike ResetAllTrackLocks, True is returned only when a usable date was actually
                ' applied. A bad part count or an old year returns False even on an OK reply.
                If dtServer.Year > 1900 Then
                    objDeviceTime.SetDeviceTime(m_szAppPath, dtServer, "cTcpClient.SetDateAndTime")
                    bResult = True
                End If
            End If
        End If
        Return bResult
    End Function

    Public Function CashDecRequired(ByVal objEcrRec As EposDatabase.cECRRec) As cCashDecRequiredResult
        EposDatabase.cLog.Log(m_szAppPath, EposDatabase.cLog.eLogType.TCPClient, "In CashDecRequired")
        ' The ECR record passed in is not sent. It is only copied into the result so the caller
        ' gets it back with the answer.
        Dim objReply As cTCPDataBuffer2 = InitJob(cTCPServer2.IRCJobTypes.CashDecRequired, "", RECIEVE_TIMEOUT_SECONDS)
        Dim objResult As New cCashDecRequiredResult
        objResult.m_objEcrRec = objEcrRec
        ' The comms status is always copied, so the caller can tell a comms failure from a normal
        ' "not required" answer.
        objResult.m_eCommsStatus = objReply.Status
        If objReply.Status = cTCPDataBuffer2.enumStatusTypes.OK AndAlso objReply.DataString.Length > 0 Then
            Dim arrParts() As String = Split(objReply.DataString, ",")
            ' Needs exactly three parts: flag, sales total, cash declaration total. For example,
            ' "1,120.50,80.00" gives required True, sales 120.5 and declaration 80. Any other
            ' shape leaves the result's defaults unchanged.
            If arrParts.Length = 3 Then
                If arrParts(0) = "1" Then
                    objResult.m_bCashDecRequired = True
                End If
                objResult.m_dCashDecTotal = EposDatabase.cUtilities.StringToDouble(arrParts(2))
                objResult.m_dSalesTotal = EposDatabase.cUtilities.StringToDouble(arrParts(1))
            End If
        End If
        Return objResult
    End Function

    Public Function RecordEndOfSession(ByVal dtBusDate As DateTime, ByVal szGUID As String, ByVal szLocation As String, ByVal iSessionNo As Integer, ByVal iTillNo As Integer, ByVal iNewSessionNo As Integer, ByVal bSelected As Boolean, ByVal bSessionsFromTill As Boolean) As Boolean
        Dim bResult As Boolean = False
        EposDatabase.cLog.Log(m_szAppPath, EposDatabase.cLog.eLogType.TCPClient, "In RecordEndOfSession GUID " & szGUID)
        ' Ten fields separated by Chr(31): GUID, location, day, month, year, session, till, new
        ' session, and two Booleans sent as "True" or "False".
        Dim objReply As cTCPDataBuffer2 = InitJob(cTCPServer2.IRCJobTypes.EndOfSessionMarker, szGUID & Chr(31) & szLocation & Chr(31) & CStr(dtBusDate.Day) & Chr(31) & CStr(dtBusDate.Month) & Chr(31) & CStr(dtBusDate.Year) & Chr(31) & CStr(iSessionNo) & Chr(31) & CStr(iTillNo) & Chr(31) & CStr(iNewSessionNo) & Chr(31) & CStr(bSelected) & Chr(31) & CStr(bSessionsFromTill), RECIEVE_TIMEOUT_SECONDS)
        ' Success requires the whole reply to be exactly "1". Any other text counts as failure
        ' even with OK.
        If objReply.Status = cTCPDataBuffer2.enumStatusTypes.OK AndAlso objReply.DataString = "1" Then
            bResult = True
        End If
        Return bResult
    End Function

    Public Function ResetKVMonitor(ByVal dtResetForDate As DateTime) As Boolean
        EposDatabase.cLog.Log(m_szAppPath, EposDatabase.cLog.eLogType.TCPClient, "In ResetKVMonitor")
        Dim bResult As Boolean
        ' The date is sent as "day,month,year" without zero padding. Success needs both OK status
        ' and a reply of exactly "1".
        Dim objReply As cTCPDataBuffer2 = InitJob(cTCPServer2.IRCJobTypes.ResetKVMonitor, CStr(dtResetForDate.Day) & "," & CStr(dtResetForDate.Month) & "," & CStr(dtResetForDate.Year), RECIEVE_TIMEOUT_SECONDS)
        If objReply.Status = cTCPDataBuffer2.enumStatusTypes.OK AndAlso objReply.DataString = "1" Then
            bResult = True
        Else
            bResult = False
        End If
        Return bResult
    End Function

    Public Function SendTransItemsToKV(ByVal szData As String) As Boolean
        EposDatabase.cLog.Log(m_szAppPath, EposDatabase.cLog.eLogType.TCPClient, "In SendTransItemsToKV Data " & szData)
        Dim bResult As Boolean
        ' Goes through InitKVJob with the KV job code set instead of InitJob. The data passes
        ' through unchanged and is logged in full.
        Dim objReply As cTCPDataBuffer2 = InitKVJob(cTCPServer2.IRCKV2JobTypes.SendTransItemsToKV, szData, RECIEVE_TIMEOUT_SECONDS)
        If objReply.Status = cTCPDataBuffer2.enumStatusTypes.OK AndAlso objReply.DataString = "1" Then
            bResult = True
        Else
            bResult = False
        End If
        Return bResult
    End Function

    Public Function ClearAllTracks() As Boolean
        EposDatabase.cLog.Log(m_szAppPath, EposDatabase.cLog.eLogType.TCPClient, "In ClearAllTracks")
        Dim bResult As Boolean
        ' Empty payload. As with ResetKVMonitor, the reply must be exactly "1".
        Dim objReply As cTCPDataBuffer2 = InitJob(cTCPServer2.IRCJobTypes.ClearAllTracks, "", RECIEVE_TIMEOUT_SECONDS)
        If objReply.Status = cTCPDataBuffer2.enumStatusTypes.OK AndAlso objReply.DataString = "1" Then
            bResult = True
        Else
            bResult = False
        End If
        Return bResult
    End Function

    Public Function GetSalesTotals(ByVal iEcrNo As Integer, ByVal eReport As EposDatabase.cReportTotals.eNumReports, ByVal lReportOffset As Long, ByVal lSubReportOffset As Long, ByVal lSubReportOffset2 As Long, ByVal iTotalField As Integer, ByVal dtForDay As DateTime) As EposDatabase.cSalesHistory.GetSalesResult
        EposDatabase.cLog.Log(m_szAppPath, EposDatabase.cLog.eLogType.TCPClient, "In GetSalesTotals " & CStr(eReport) & " EcrNo " & CStr(iEcrNo) & " Date: " & dtForDay.ToShortDateString())
        Dim szSend As String = ""
        ' Each of the nine fields is followed by Chr(4), so the payload ends with a trailing
        ' separator. The report enum is sent as its numeric value through CStr.
        szSend = szSend & CStr(iEcrNo) & Chr(4)
        szSend = szSend & CStr(eReport) & Chr(4)
        szSend = szSend & CStr(lReportOffset) & Chr(4)
        szSend = szSend & CStr(lSubReportOffset) & Chr(4)
        szSend = szSend & CStr(lSubReportOffset2) & Chr(4)
        szSend = szSend & CStr(iTotalField) & Chr(4)
        szSend = szSend & CStr(dtForDay.Day) & Chr(4)
        szSend = szSend & CStr(dtForDay.Month) & Chr(4)
        szSend = szSend & CStr(dtForDay.Year) & Chr(4)
        Dim objResult As New EposDatabase.cSalesHistory.GetSalesResult
        Dim objReply As cTCPDataBuffer2 = InitJob(cTCPServer2.IRCJobTypes.GetSalesTotals, szSend, RECIEVE_TIMEOUT_SECONDS)
        ' Three outcomes. With OK and "1", field 1 is decoded using Chr(4) as separator. With OK
        ' and any other flag, field 1 is treated as the server's error text. With any other
        ' status, the buffer's ErrorMessage is used. A result object is always returned.
        Select Case objReply.Status
            Case cTCPDataBuffer2.enumStatusTypes.OK
                If objReply(0) = "1" Then
                    objResult.DecodeTcpSendString(Chr(4), objReply(1))
                Else
                    objResult.m_bError = True
                    objResult.m_szError = objReply(1)
                End If
            Case Else
                objResult.m_bError = True
                objResult.m_szError = objReply.ErrorMessage
        End Select
        Return objResult
    End Function

    Public Function GetReportFile(ByVal iEcrNo As Integer, ByVal iBatchReportNo As Integer, ByVal szReport As String, ByVal dtBusDate As DateTime) As cGetReportFileResult
        EposDatabase.cLog.Log(m_szAppPath, EposDatabase.cLog.eLogType.TCPClient, "In GetReportFile BatchReportNo " & CStr(iBatchReportNo) & " EcrNo " & CStr(iEcrNo))
        Dim objResult As New cGetReportFileResult
        Dim objJobReply As cTCPDataBuffer2
        Dim objFileReply As cTCPDataBuffer2 = Nothing
        Dim lFileSize As Long = 0
        objResult.m_bOK = False
        ' The temp file is named from the batch number under the app path and deleted first, so a
        ' file left by an earlier run is never returned.
        objResult.m_szFileName = m_szAppPath & "BatchReport-" & CStr(iBatchReportNo) & ".tmp"
        objResult.m_szError = String.Empty
        EposDatabase.cUtilities.DeleteFile(objResult.m_szFileName)
        If szReport Is Nothing Then
            szReport = String.Empty
        End If
        Dim iReportCount As Integer = 0
        Dim iTimeOut As Integer
        Dim objFile As System.IO.FileStream
        For Each ch As Char In szReport
            If ch = Chr(3) Then
                iReportCount += 1
            End If
        Next
        ' Allows 20 seconds for each Chr(3) in the report string. Three markers give 60 seconds,
        ' and a string with none gives a timeout of 0.
        iTimeOut = 20 * iReportCount
        ' The local file is created before any network traffic, so if it can't be opened, no job
        ' is sent.
        objFile = EposDatabase.cUtilities.CreateFileStream(objResult.m_szFileName)
        If objFile IsNot Nothing Then
            objJobReply = InitJob(cTCPServer2.IRCJobTypes.GetReport, CStr(iEcrNo) & Chr(4) & CStr(dtBusDate.Day) & Chr(4) & CStr(dtBusDate.Month) & Chr(4) & CStr(dtBusDate.Year) & Chr(4) & szReport, iTimeOut)
            Select Case objJobReply.Status
                Case cTCPDataBuffer2.enumStatusTypes.OK
                    If objJobReply(0) = "1" Then
                        ' Field 2 of the job reply holds the file length that the second GetReply
                        ' is told to expect.
                        lFileSize = objJobReply.GetDataArrayValue(2)
                        ' The empty send acts as the go-ahead that starts the file transfer,
                        ' before the file overload of GetReply writes the incoming bytes to
                        ' objFile.
                        If SendData(String.Empty) Then
                            objFileReply = GetReply(objFile, lFileSize, RECIEVE_TIMEOUT_SECONDS)
                            If objFileReply.Status = cTCPDataBuffer2.enumStatusTypes.OK Then
                                objResult.m_bOK = True
                            Else
                                objResult.m_szError = "No Response From Terminal" & vbCrLf & objFileReply.ErrorMessage
                            End If
                        Else
                            objResult.m_szError = "Failed To Send Data To Terminal"
                        End If
                    Else
                        objResult.m_szError = "Cannot Open File On Terminal"
                    End If
                Case Else
                    objResult.m_szError = objJobReply.ErrorMessage
            End Select
            ' The stream is closed on every path that opened it, before the failure cleanup below
            ' deletes the file.
            EposDatabase.cUtilities.CloseFileStream(objFile)
        Else
            objResult.m_szError = "Cannot Open File: " & objResult.m_szFileName
            objResult.m_szFileName = String.Empty
        End If
        ' On any failure after the file was opened, the partial file is deleted and the name
        ' cleared. The caller gets a non-empty m_szFileName only on success. If the open itself
        ' failed, the name was already cleared, so this step is skipped.
        If Not objResult.m_bOK AndAlso objResult.m_szFileName.Length > 0 Then
            EposDatabase.cUtilities.DeleteFile(objResult.m_szFileName)
            objResult.m_szFileName = String.Empty
        End If
        Return objResult
    End Function

    ''' <summary>
    ''' Keeps only the ASCII digits 0 to 9, in order, and passes them to StringToLong. For example,
    ''' "R12a3" becomes "123", which gives 123.
    ''' </summary>
    Private Function MakeNumber(ByVal szString As String) As Long
        Dim ch As Char
        Dim bIsDigit As Boolean
        Dim szDigits As String = String.Empty
        For Each ch In szString
            bIsDigit = False
            Select Case ch
                Case "0"c
                    bIsDigit = True
                Case "1"c
                    bIsDigit = True
                Case "2"c
                    bIsDigit = True
                Case "3"c
                    bIsDigit = True
                Case "4"c
                    bIsDigit = True
                Case "5"c
                    bIsDigit = True
                Case "6"c
                    bIsDigit = True
                Case "7"c
                    bIsDigit = True
                Case "8"c
                    bIsDigit = True
                Case "9"c
                    bIsDigit = True
            End Select
            If bIsDigit Then
                szDigits &= CStr(ch)
            End If
        Next
        Return EposDatabase.cUtilities.StringToLong(szDigits)
    End Function

    Public Function GetBackOfficeReport(ByVal objEcr As EposDatabase.cECRRec, ByVal lSessionNo As Long, ByVal dtSLBusDate As DateTime, ByVal szReport As String) As Return_Result
        Dim objFile As System.IO.FileStream = Nothing
        Dim objJobReply As cTCPDataBuffer2 = Nothing
        Dim objFileReply As cTCPDataBuffer2 = Nothing
        Dim bOK As Boolean = True
        Dim objResult As New Return_Result
        objResult.szError = String.Empty
        objResult.eStatus = cTCPDataBuffer2.enumStatusTypes.OK
        Dim lFileSize As Long
        Dim szFolder As String = m_szAppPath & "StockLinkReports"
        EposDatabase.cUtilities.CreateFolder(szFolder)
        ' Name is day and month, each padded to two digits, then session and ECR number padded to
        ' two, then "." and the report text. For example, day 5, month 3, session 1, ECR 7 and
        ' report "R12" gives "05030107.R12". PadLeft never truncates, so a three-digit session
        ' makes the name longer.
        Dim szFileName As String = szFolder & "\" & dtSLBusDate.Day.ToString().PadLeft(2, "0"c) & dtSLBusDate.Month.ToString().PadLeft(2, "0"c) & lSessionNo.ToString().PadLeft(2, "0"c) & objEcr.EcrNo.ToString().PadLeft(2, "0"c) & "." & szReport
        objFile = EposDatabase.cUtilities.CreateFileStream(szFileName)
        Dim eReport As EposDatabase.cReportTotals.eNumReports = Nothing
        ' The report code is built from the digits in szReport. The Nothing assignment above only
        ' sets it to 0 before this overwrite.
        eReport = CType(MakeNumber(szReport), EposDatabase.cReportTotals.eNumReports)
        If objFile IsNot Nothing Then
            objJobReply = InitJob(cTCPServer2.IRCJobTypes.BackOfficeGetSalesData, CStr(eReport) & "," & CStr(dtSLBusDate.Day) & "," & CStr(dtSLBusDate.Month) & "," & CStr(dtSLBusDate.Year), RECIEVE_TIMEOUT_SECONDS)
            If objJobReply.Status = cTCPDataBuffer2.enumStatusTypes.OK Then
                If objJobReply(0) = "1" Then
                    lFileSize = objJobReply.GetDataArrayValue(2)
                    If SendData(String.Empty) Then
                        objFileReply = GetReply(objFile, lFileSize, RECIEVE_TIMEOUT_SECONDS)
                        If objFileReply.Status = cTCPDataBuffer2.enumStatusTypes.OK Then
                            bOK = True
                        Else
                            bOK = False
                            objResult.szError = "No Response From Terminal"
                            objResult.eStatus = objFileReply.Status
                        End If
                    Else
                        bOK = False
                        objResult.szError = "Failed To Send Data To Terminal"
                        ' A failed go-ahead send is reported with TIMEOUT status rather than the
                        ' comms status.
                        objResult.eStatus = cTCPDataBuffer2.enumStatusTypes.TIMEOUT
                    End If
                Else
                    objResult.szError = "Cannot Open File On Terminal"
                    objResult.eStatus = objJobReply.Status
                    bOK = False
                End If
            Else
                bOK = False
                objResult.szError = "No Response From Terminal"
                objResult.eStatus = objJobReply.Status
            End If
            EposDatabase.cUtilities.CloseFileStream(objFile)
        Else
            objResult.szError = "Cannot Open File: " & szFileName
            ' A local file failure is reported as EXCEPTION so callers can tell it apart from
            ' comms errors.
            objResult.eStatus = cTCPDataBuffer2.enumStatusTypes.EXCEPTION
            bOK = False
        End If
        ' On success, any earlier status or error is overwritten. szFileName is set only here and
        ' stays unset on failure, while the file created above is left on disk.
        If bOK Then
            objResult.eStatus = cTCPDataBuffer2.enumStatusTypes.OK
            objResult.szError = String.Empty
            objResult.szFileName = szFileName
        End If
        Return objResult
    End Function

    Public Function ClearBackOfficeReport(ByVal szReport As String) As Return_Result
        Dim objResult As New Return_Result
        objResult.szError = String.Empty
        ' The status starts as NOTCONNECTED and changes only on OK. Every failure, whatever
        ' its real cause, is reported as NOTCONNECTED.
        objResult.eStatus = cTCPDataBuffer2.enumStatusTypes.NOTCONNECTED
        Dim eReport As EposDatabase.cReportTotals.eNumReports = Nothing
        ' The payload is just the numeric report code taken from the digits of szReport. The reply
        ' content is ignored.
        eReport = CType(MakeNumber(szReport), EposDatabase.cReportTotals.eNumReports)
        If InitJob(cTCPServer2.IRCJobTypes.BackOfficeClearSalesData, CStr(eReport), RECIEVE_TIMEOUT_SECONDS).Status = cTCPDataBuffer2.enumStatusTypes.OK Then
            objResult.eStatus = cTCPDataBuffer2.enumStatusTypes.OK
        End If
        Return objResult
    End Function

    Public Function GetRoomInfo(ByVal szLocation As String, ByVal szSiteID As String, ByVal szAreaID As String, ByVal objRoomsInterface As EposDatabase.cRoomSiteIdsDetailRec, ByVal szRoomNo As String, ByVal szPaymentMethod As String, ByVal objClerk As EposDatabase.cClerkRec, ByVal objThisEcr As EposDatabase.cECRRec, ByVal iRequestType As Integer, ByVal szInquiryInformation As String, ByVal iMaximumReturnedMatches As Integer) As cRoomInfoResult
        Dim objReply As cTCPDataBuffer2 = Nothing
        Dim objResult As New cRoomInfoResult
        EposDatabase.cLog.Log(m_szAppPath, EposDatabase.cLog.eLogType.TCPClient, "In GetRoomInfo szSiteID " & szSiteID & " szAreaID " & szAreaID)
        Dim szSend As String = String.Empty
        ' Builds 26 fields, each ended by Chr(31), in a fixed order that the server reads by
        ' position. The order runs: site, area, interface credentials, room, serial and IP
        ' settings, location, clerk, profit centre, payment method, ECR, request type, inquiry
        ' text, and match limit.
        szSend = szSend & szSiteID & Chr(31)
        szSend = szSend & szAreaID & Chr(31)
        szSend = szSend & objRoomsInterface.UserName & Chr(31)
        szSend = szSend & objRoomsInterface.Password & Chr(31)
        szSend = szSend & szRoomNo & Chr(31)
        szSend = szSend & CStr(objRoomsInterface.CommsMode) & Chr(31)
        szSend = szSend & CStr(objRoomsInterface.m_bDTREnable) & Chr(31)
        szSend = szSend & CStr(objRoomsInterface.m_bRTSEnable) & Chr(31)
        szSend = szSend & CStr(objRoomsInterface.RoomsSystem) & Chr(31)
        szSend = szSend & CStr(objRoomsInterface.HandShake) & Chr(31)
        szSend = szSend & CStr(objRoomsInterface.Parity) & Chr(31)
        szSend = szSend & CStr(objRoomsInterface.StopBits) & Chr(31)
        szSend = szSend & CStr(objRoomsInterface.BaudRate) & Chr(31)
        szSend = szSend & CStr(objRoomsInterface.ComPort) & Chr(31)
        szSend = szSend & CStr(objRoomsInterface.DataBits) & Chr(31)
        szSend = szSend & CStr(objRoomsInterface.IPPort) & Chr(31)
        szSend = szSend & objRoomsInterface.URL & Chr(31)
        szSend = szSend & CStr(objRoomsInterface.TimeOut) & Chr(31)
        szSend = szSend & szLocation & Chr(31)
        szSend = szSend & CStr(objClerk.ClerkID) & Chr(31)
        szSend = szSend & CStr(objRoomsInterface.ProfitCentre) & Chr(31)
        szSend = szSend & szPaymentMethod & Chr(31)
        szSend = szSend & CStr(objThisEcr.EcrNo) & Chr(31)
        szSend = szSend & CStr(iRequestType) & Chr(31)
        szSend = szSend & szInquiryInformation & Chr(31)
        szSend = szSend & CStr(iMaximumReturnedMatches) & Chr(31)
        ' Uses a 10-second timeout rather than RECIEVE_TIMEOUT_SECONDS.
        objReply = InitJob(cTCPServer2.IRCJobTypes.GetRoomInfo, szSend, 10)
        If objReply.Status = cTCPDataBuffer2.enumStatusTypes.OK Then
            ' For a OK reply, DecodePacket decides success and error details. Only comms
            ' failures set the error description here.
            objResult.DecodePacket(objReply.DataString)
        Else
            objResult.m_szErrorDesc = objReply.ErrorMessage
        End If
        Return objResult
    End Function

    Public Function PostToRoom(ByVal objRoomData As EposDatabase.cPostToRoomData, ByVal objRoomsInterface As EposDatabase.cRoomSiteIdsDetailRec) As cPostToRoomResult
        Dim objReply As cTCPDataBuffer2 = Nothing
        Dim objResult As New cPostToRoomResult
        EposDatabase.cLog.Log(m_szAppPath, EposDatabase.cLog.eLogType.TCPClient, "In PostToRoom")
        ' The payload is the prebuilt DataString from objRoomData, sent unchanged with a 10-second
        ' timeout.
        objReply = InitJob(cTCPServer2.IRCJobTypes.PostRoomInfo, objRoomData.DataString, 10)
        If objReply.Status = cTCPDataBuffer2.enumStatusTypes.OK Then
            objResult.DecodePacket(objReply.DataString)
        Else
            ' Unlike GetRoomInfo, a comms failure here also sets m_bError, not just the error
            ' description.
            objResult.m_bError = True
            objResult.m_szErrorDesc = objReply.ErrorMessage
        End If
        Return objResult
    End Function

End Class
