' Sends printer-port and track-storage requests to a server, one job at a time, through the
' class's InitJob, SendFileStream, SendMemoryStream and GetReply calls. Port methods send one job
' with comma-separated settings and read a numeric result, retrying according to that code.
' Uploads use a two-phase exchange: a header job describes the payload, including its length; the
' raw bytes follow only after the server answers "1", and GetReply then reads a final
' acknowledgement. Every stage must succeed for the result to be success, and every request is
' first written to the temp-debugging log under m_szAppPath.
Imports System.Runtime.InteropServices
Partial Public Class cTCPClient2

    ''' <summary>
    ''' Asks the server to open an LPT port, repeating the request up to iTrys times until a reply
    ''' code ends the loop. The returned object keeps the outcome of the last reply received.
    ''' </summary>
    Public Function OpenLPTPort(ByVal szPortName As String, ByVal iSendBufferLength As Integer, ByVal iTrys As Integer, ByVal eHandShake As EposDatabase.cPrinters.eHandShake, ByVal iPrinterDelay As Integer, ByVal bGetPaperStatus As Boolean, ByVal bSendWholePacket As Boolean) As cOpenPortResult
        Dim objResult As cOpenPortResult = New cOpenPortResult
        objResult.m_szError = String.Empty
        objResult.m_eResult = eComPortStatus.eNotAvailable

        ' A zero or negative buffer length is replaced by 1024 before it goes into the parameter
        ' string.
        If iSendBufferLength < 1 Then iSendBufferLength = 1024
        Dim objReply As cTCPDataBuffer2
        Dim iRes As Integer = 0
        Dim iTry As Integer
        Dim iGetPaperStatus As Integer = 0
        ' Booleans are sent as 0 or 1 here. The fixed False field in the job string is
        ' concatenated as the text "False" instead.
        If bGetPaperStatus = True Then iGetPaperStatus = 1
        Dim iSendWholePacket As Integer = 0
        If bSendWholePacket = True Then iSendWholePacket = 1

        EposDatabase.cLog.Log(m_szAppPath, EposDatabase.cLog.eLogType.TempDebugging, "In OpenLPTPort PortName " & szPortName)
        ' If iTrys is zero or negative the loop never runs, and the result stays eNotAvailable
        ' with an empty error.
        For iTry = 1 To iTrys
            ' Field order is: port name, "0", "False", buffer length, handshake as its integer
            ' value, printer delay, paper flag, whole-packet flag. For example, port LPT1 with
            ' buffer 0, paper status on and whole packet off gives
            ' "LPT1,0,False,1024,<handshake>,<delay>,1,0".
            objReply = InitJob(cTCPServer2.IRCJobTypes.OpenLPTPort, szPortName & ",0," & False & "," & iSendBufferLength & "," & eHandShake & "," & iPrinterDelay & "," & iGetPaperStatus & "," & iSendWholePacket, RECIEVE_TIMEOUT_SECONDS)
            ' When the reply status is not OK, nothing in the result changes and the next try
            ' starts at once, without the sleeps used below.
            If objReply.Status = cTCPDataBuffer2.enumStatusTypes.OK Then
                iRes = EposDatabase.cUtilities.StringToInt(objReply.Item(0))
                ' Any code other than 1 takes its error text from the second reply item. If that
                ' item cannot be read, the error is set to empty rather than the exception being
                ' raised.
                If iRes <> 1 Then
                    Try
                        objResult.m_szError = objReply.Item(1)
                    Catch Ex As Exception
                        objResult.m_szError = String.Empty
                    End Try
                End If
                Try
                    ' The third reply item, if present and readable, becomes the paper status. Any
                    ' failure here is swallowed, leaving the previous value.
                    objResult.m_ePaperStatus = CType(EposDatabase.cUtilities.StringToInt(objReply.Item(2)), cTCPSession.eNumPrinterPaperStatus)
                Catch ex As Exception

                End Try
                ' Open OK and invalid port number end the retries. "In use" and unrecognised codes
                ' retry after 10 ms, and "printer not ready" retries after a full second. So three
                ' not-ready replies with iTrys = 3 cost about 3 seconds and return
                ' ePrinterNotReady.
                Select Case iRes
                    Case cPrinters.eOpenPort.eOpenOK
                        objResult.m_eResult = eComPortStatus.eOpenOK
                        Exit For
                    Case cPrinters.eOpenPort.eInUse
                        objResult.m_eResult = eComPortStatus.eNotAvailable
                        System.Threading.Thread.Sleep(10)
                    Case cPrinters.eOpenPort.ePrinterNotReady
                        objResult.m_eResult = eComPortStatus.ePrinterNotReady
                        System.Threading.Thread.Sleep(1000)
                    Case cPrinters.eOpenPort.eInvalidPortNumber
                        objResult.m_eResult = eComPortStatus.eInvalidPortNumber
                        Exit For
                    Case Else
                        objResult.m_eResult = eComPortStatus.eNotAvailable
                        System.Threading.Thread.Sleep(10)
                End Select
            End If
        Next
        Return objResult
    End Function
    ''' <summary>
    ''' Same retry loop and reply handling as OpenLPTPort, but for an OPOS port, with a logo flag
    ''' and code page added to the request.
    ''' </summary>
    Public Function OpenOPOSPort(ByVal szPortName As String, ByVal iSendBufferLength As Integer, ByVal iTrys As Integer, ByVal eHandShake As EposDatabase.cPrinters.eHandShake, ByVal iPrinterDelay As Integer, ByVal bSendLogo As Boolean, ByVal iCodePage As Integer, ByVal bGetPaperStatus As Boolean, ByVal bSendWholePacket As Boolean) As cOpenPortResult
        Dim objResult As cOpenPortResult = New cOpenPortResult
        objResult.m_szError = String.Empty
        objResult.m_eResult = eComPortStatus.eNotAvailable

        If iSendBufferLength < 1 Then iSendBufferLength = 1024
        Dim objReply As cTCPDataBuffer2
        Dim iRes As Integer = 0
        Dim iTry As Integer
        Dim iGetPaperStatus As Integer = 0
        If bGetPaperStatus = True Then iGetPaperStatus = 1
        Dim iSendWholePacket As Integer = 0
        If bSendWholePacket = True Then iSendWholePacket = 1

        EposDatabase.cLog.Log(m_szAppPath, EposDatabase.cLog.eLogType.TempDebugging, "In OpenOPOSPort PortName " & szPortName)
        For iTry = 1 To iTrys
            ' Order after the delay field: bSendLogo as the text "True" or "False", then the code
            ' page, then the paper and whole-packet flags as 0 or 1. The server side must parse
            ' the fields in exactly this order.
            objReply = InitJob(cTCPServer2.IRCJobTypes.OpenOPOSPort, szPortName & ",0," & False & "," & iSendBufferLength & "," & eHandShake & "," & iPrinterDelay & "," & bSendLogo & "," & iCodePage & "," & iGetPaperStatus & "," & iSendWholePacket, RECIEVE_TIMEOUT_SECONDS)
            If objReply.Status = cTCPDataBuffer2.enumStatusTypes.OK Then
                iRes = EposDatabase.cUtilities.StringToInt(objReply.Item(0))
                If iRes <> 1 Then
                    Try
                        objResult.m_szError = objReply.Item(1)
                    Catch Ex As Exception
                        objResult.m_szError = String.Empty
                    End Try
                End If
                Try
                    objResult.m_ePaperStatus = CType(EposDatabase.cUtilities.StringToInt(objReply.Item(2)), cTCPSession.eNumPrinterPaperStatus)
                Catch ex As Exception

                End Try
                ' Outcome mapping and sleeps match OpenLPTPort: only open OK and invalid port stop
                ' early.
                Select Case iRes
                    Case cPrinters.eOpenPort.eOpenOK
                        objResult.m_eResult = eComPortStatus.eOpenOK
                        Exit For
                    Case cPrinters.eOpenPort.eInUse
                        objResult.m_eResult = eComPortStatus.eNotAvailable
                        System.Threading.Thread.Sleep(10)
                    Case cPrinters.eOpenPort.ePrinterNotReady
                        objResult.m_eResult = eComPortStatus.ePrinterNotReady
                        System.Threading.Thread.Sleep(1000)
                    Case cPrinters.eOpenPort.eInvalidPortNumber
                        objResult.m_eResult = eComPortStatus.eInvalidPortNumber
                        Exit For
                    Case Else
                        objResult.m_eResult = eComPortStatus.eNotAvailable
                        System.Threading.Thread.Sleep(10)
                End Select
            End If
        Next
        Return objResult
    End Function
    ''' <summary>
    ''' Same retry loop and reply handling as OpenOPOSPort, for a Windows printer port, with the
    ''' printer number added to the request.
    ''' </summary>
    Public Function OpenWindowsPort(ByVal szPortName As String, ByVal iSendBufferLength As Integer, ByVal iTrys As Integer, ByVal eHandShake As EposDatabase.cPrinters.eHandShake, ByVal iPrinterDelay As Integer, ByVal bSendLogo As Boolean, ByVal iCodePage As Integer, ByVal bGetPaperStatus As Boolean, ByVal lPrinterNo As Long, ByVal bSendWholePacket As Boolean) As cOpenPortResult
        Dim objResult As cOpenPortResult = New cOpenPortResult
        objResult.m_szError = String.Empty
        objResult.m_eResult = eComPortStatus.eNotAvailable

        If iSendBufferLength < 1 Then iSendBufferLength = 1024
        Dim objReply As cTCPDataBuffer2
        Dim iRes As Integer = 0
        Dim iTry As Integer
        Dim iGetPaperStatus As Integer = 0
        If bGetPaperStatus = True Then iGetPaperStatus = 1
        Dim iSendWholePacket As Integer = 0
        If bSendWholePacket = True Then iSendWholePacket = 1
        EposDatabase.cLog.Log(m_szAppPath, EposDatabase.cLog.eLogType.TempDebugging, "In OpenWindowsPort PortName " & szPortName)
        For iTry = 1 To iTrys
            ' lPrinterNo sits between the paper flag and the whole-packet flag, so the
            ' whole-packet flag is always the last field.
            objReply = InitJob(cTCPServer2.IRCJobTypes.OpenWindowsPort, szPortName & ",0," & False & "," & iSendBufferLength & "," & eHandShake & "," & iPrinterDelay & "," & bSendLogo & "," & iCodePage & "," & iGetPaperStatus & "," & lPrinterNo & "," & iSendWholePacket, RECIEVE_TIMEOUT_SECONDS)
            If objReply.Status = cTCPDataBuffer2.enumStatusTypes.OK Then
                iRes = EposDatabase.cUtilities.StringToInt(objReply.Item(0))
                If iRes <> 1 Then
                    Try
                        objResult.m_szError = objReply.Item(1)
                    Catch Ex As Exception
                        objResult.m_szError = String.Empty
                    End Try
                End If
                Try
                    objResult.m_ePaperStatus = CType(EposDatabase.cUtilities.StringToInt(objReply.Item(2)), cTCPSession.eNumPrinterPaperStatus)
                Catch ex As Exception

                End Try
                Select Case iRes
                    Case cPrinters.eOpenPort.eOpenOK
                        objResult.m_eResult = eComPortStatus.eOpenOK
                        Exit For
                    Case cPrinters.eOpenPort.eInUse
                        objResult.m_eResult = eComPortStatus.eNotAvailable
                        System.Threading.Thread.Sleep(10)
                    Case cPrinters.eOpenPort.ePrinterNotReady
                        objResult.m_eResult = eComPortStatus.ePrinterNotReady
                        System.Threading.Thread.Sleep(1000)
                    Case cPrinters.eOpenPort.eInvalidPortNumber
                        objResult.m_eResult = eComPortStatus.eInvalidPortNumber
                        Exit For
                    Case Else
                        objResult.m_eResult = eComPortStatus.eNotAvailable
                        System.Threading.Thread.Sleep(10)
                End Select
            End If
        Next
        Return objResult
    End Function
    ''' <summary>
    ''' Returns True only if the reply status is OK and its first item is exactly "1". AndAlso keeps
    ''' Item(0) from being read when the job itself failed.
    ''' </summary>
    Public Function CloseUSBPort() As Boolean
        EposDatabase.cLog.Log(m_szAppPath, EposDatabase.cLog.eLogType.TempDebugging, "In CloseUSBPort")
        Dim objReply As cTCPDataBuffer2 = InitJob(cTCPServer2.IRCJobTypes.CloseUSBPort, String.Empty, RECIEVE_TIMEOUT_SECONDS)
        If objReply.Status = cTCPDataBuffer2.enumStatusTypes.OK AndAlso objReply.Item(0) = "1" Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Same single-request pattern as CloseUSBPort: no retries, and any reply other than an OK
    ''' status with "1" returns False.
    ''' </summary>
    Public Function CloseLPTPort() As Boolean
        EposDatabase.cLog.Log(m_szAppPath, EposDatabase.cLog.eLogType.TempDebugging, "In CloseLPTPort")
        Dim objReply As cTCPDataBuffer2 = InitJob(cTCPServer2.IRCJobTypes.CloseLPTPort, String.Empty, RECIEVE_TIMEOUT_SECONDS)
        If objReply.Status = cTCPDataBuffer2.enumStatusTypes.OK AndAlso objReply.Item(0) = "1" Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Same single-request pattern as CloseUSBPort, using the OPOS close job.
    ''' </summary>
    Public Function CloseOPOSPort() As Boolean
        EposDatabase.cLog.Log(m_szAppPath, EposDatabase.cLog.eLogType.TempDebugging, "In CloseOPOSPort")
        Dim objReply As cTCPDataBuffer2 = InitJob(cTCPServer2.IRCJobTypes.CloseOPOSPort, String.Empty, RECIEVE_TIMEOUT_SECONDS)
        If objReply.Status = cTCPDataBuffer2.enumStatusTypes.OK AndAlso objReply.Item(0) = "1" Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Same single-request pattern as CloseUSBPort, using the Windows-port close job.
    ''' </summary>
    Public Function CloseWindowsPort() As Boolean
        EposDatabase.cLog.Log(m_szAppPath, EposDatabase.cLog.eLogType.TempDebugging, "In CloseWindowsPort")
        Dim objReply As cTCPDataBuffer2 = InitJob(cTCPServer2.IRCJobTypes.CloseWindowsPort, String.Empty, RECIEVE_TIMEOUT_SECONDS)
        If objReply.Status = cTCPDataBuffer2.enumStatusTypes.OK AndAlso objReply.Item(0) = "1" Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Same single-request pattern as CloseUSBPort, using the COM-port close job.
    ''' </summary>
    Public Function CloseComPort() As Boolean
        EposDatabase.cLog.Log(m_szAppPath, EposDatabase.cLog.eLogType.TempDebugging, "In CloseComPort")
        Dim objReply As cTCPDataBuffer2 = InitJob(cTCPServer2.IRCJobTypes.CloseComPort, String.Empty, RECIEVE_TIMEOUT_SECONDS)
        If objReply.Status = cTCPDataBuffer2.enumStatusTypes.OK AndAlso objReply.Item(0) = "1" Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Sends BackupToSend\&lt;name&gt;.Bin in two phases. A header gives the name, length and last
    ''' audit, then the raw stream follows only after the server answers "1". A missing or empty
    ''' file returns False without contacting the server.
    ''' </summary>
    Public Function SendBackupTrack(ByVal szFileName As String) As Boolean
        Dim objReply2 As cTCPDataBuffer2 = Nothing
        Dim objReply1 As cTCPDataBuffer2
        Dim bRes As Boolean = False
        ' The last-audit field of the header is always sent as 0 by this method.
        Dim iLastAudit As Integer = 0
        ' The name is expected relative to the application path's BackupToSend folder, with ".Bin"
        ' appended here. For example, "T1" maps to m_szAppPath & "BackupToSend\T1.Bin".
        Dim szFullName As String = m_szAppPath & "BackupToSend\" & szFileName & ".Bin"

        EposDatabase.cLog.Log(m_szAppPath, EposDatabase.cLog.eLogType.TempDebugging, "In SendBackupTrack FileName " & szFileName)
        If EposDatabase.cUtilities.FileExists(szFullName) = True Then
            Dim fs As System.IO.FileStream = EposDatabase.cUtilities.OpenFileStream(szFullName)
            If fs Is Nothing = False Then
                If fs.Length > 0 Then
                    ' The header is name, byte length and last audit, comma-separated, so a file
                    ' name containing a comma would shift the fields.
                    objReply1 = InitJob(cTCPServer2.IRCJobTypes.SendTrackToBackup, szFileName & "," & fs.Length & "," & iLastAudit, RECIEVE_TIMEOUT_SECONDS)
                    If objReply1.Status = cTCPDataBuffer2.enumStatusTypes.OK Then
                        If objReply1.DataString = "1" Then
                            ' The stream goes out only after the header reply's DataString equals
                            ' "1". The final acknowledgement must also be "1" for True.
                            If SendFileStream(fs, Nothing) = True Then
                                objReply2 = GetReply(RECIEVE_TIMEOUT_SECONDS)
                                If objReply2.Status = cTCPDataBuffer2.enumStatusTypes.OK AndAlso objReply2.DataString = "1" Then bRes = True
                            End If
                        End If
                    End If
                End If
                ' The stream is closed whether or not any stage succeeded, but only when it was
                ' actually opened.
                EposDatabase.cUtilities.CloseFileStream(fs)
            End If
        End If
        Return bRes
    End Function
    ''' <summary>
    ''' Uploads a transaction's serialized track from the memory stream s. The result separates a
    ''' track changed on the server (reply "2") from general errors, and marks some failures as safe
    ''' to retry automatically.
    ''' </summary>
    Public Function StoreTrack(ByVal lCurrentClerk As Long, ByVal iClerkToRelease As Long, ByVal lLocation As Long, ByRef objTransaction As EposDatabase.cTransaction, ByVal s As System.IO.MemoryStream, ByVal bTraining As Boolean, ByVal bBillRelease As Boolean, ByVal bWasLocalMode As Boolean, ByVal iCourseStatus As Integer) As cStoreTrackResult
        Dim objResult As cStoreTrackResult = New cStoreTrackResult
        objResult.m_eErrorCode = cStoreTrackResult.eNumErrorCodes.eError
        objResult.m_szError = "Unknown Error"
        ' On any thread other than managed thread 1, Sleep(0) gives up the rest of the current
        ' time slice before the network exchange starts.
        If System.Threading.Thread.CurrentThread.ManagedThreadId <> 1 Then
            System.Threading.Thread.Sleep(0)
        End If
        ' A Nothing transaction skips all network traffic and returns "No Transaction".
        If objTransaction Is Nothing = False Then
            Dim objReply1 As cTCPDataBuffer2
            Dim objReply2 As cTCPDataBuffer2 = Nothing
            Dim objData As New EposDatabase.cTrackSendData
            Dim szReply As String

            ' InitFromTrans runs first, so the explicit assignments after it override whatever it
            ' copied from the transaction.
            objData.InitFromTrans(objTransaction)
            objData.ClerkToRelease = iClerkToRelease
            ' The header announces s.Length, which must match the bytes SendMemoryStream sends
            ' next.
            objData.FileSize = s.Length
            objData.Location = lLocation
            objData.SuspendedSale = objTransaction.SuspendedSale
            objData.Training = bTraining
            objData.CurrentClerk = lCurrentClerk
            objData.BillRelease = bBillRelease
            objData.LocalTrack = bWasLocalMode
            objData.CourseStatus = iCourseStatus
            EposDatabase.cLog.Log(m_szAppPath, EposDatabase.cLog.eLogType.TempDebugging, "In StoreTrack FileName " & objData.TrackGUID & " FileSize  " & objData.FileSize & " TrackDescription  " & objData.TrackDescription & " Total: " & objData.SubTotal)
            objReply1 = InitJob(cTCPServer2.IRCJobTypes.SendTrackToMaster, objData.SendString, RECIEVE_TIMEOUT_SECONDS)
            If objReply1.Status = cTCPDataBuffer2.enumStatusTypes.OK Then
                szReply = objReply1.DataString
                ' The header reply is compared as a whole string: "1" means send the data, "2"
                ' means the stored copy changed since this terminal last stored it, and anything
                ' else is a plain failure.
                Select Case szReply
                    Case "1"
                        If SendMemoryStream(s, Nothing) Then
                            ' The final acknowledgement waits with a value of 10 rather than the
                            ' RECIEVE_TIMEOUT_SECONDS used for the header.
                            objReply2 = GetReply(10)
                            If objReply2.Status = cTCPDataBuffer2.enumStatusTypes.OK Then
                                If objReply2.DataString = "1" Then
                                    objResult.m_eErrorCode = cStoreTrackResult.eNumErrorCodes.eOK
                                    objResult.m_szError = String.Empty
                                Else
                                    objResult.m_eErrorCode = cStoreTrackResult.eNumErrorCodes.eError
                                    objResult.m_szError = "Failed To Store Track"
                                    ' m_bAutoRetry is set only when the data was already sent but
                                    ' the final reply was missing or not "1". Send failures and
                                    ' header rejections leave it unset.
                                    objResult.m_bAutoRetry = True
                                End If
                            Else
                                objResult.m_eErrorCode = cStoreTrackResult.eNumErrorCodes.eError
                                objResult.m_szError = "Failed To Get Response"
                                objResult.m_bAutoRetry = True
                            End If
                        Else
                            objResult.m_eErrorCode = cStoreTrackResult.eNumErrorCodes.eError
                            objResult.m_szError = "Failed To Send Data"
                        End If
                    Case "2"
                        objResult.m_eErrorCode = cStoreTrackResult.eNumErrorCodes.eTrackChangedSinceLastStore
                        objResult.m_szError = "Track Modified Since Last Store"
                    Case Else
                        objResult.m_eErrorCode = cStoreTrackResult.eNumErrorCodes.eError
                        objResult.m_szError = "Failed To Store Track"
                End Select
            Else
                objResult.m_eErrorCode = cStoreTrackResult.eNumErrorCodes.eError
                objResult.m_szError = "Failed To Get Response"
            End If
        Else
            objResult.m_eErrorCode = cStoreTrackResult.eNumErrorCodes.eError
            objResult.m_szError = "No Transaction"
        End If

        Return objResult
    End Function
    ''' <summary>
    ''' Same header-then-stream exchange as StoreTrack, used to turn the track into a new table or
    ''' tab of type eNewType. On success, the server's second header value comes back in
    ''' m_lLongData.
    ''' </summary>
    Public Function MakeTrackNextTableOrTab(ByVal lCurrentClerk As Long, ByVal lLocation As Long, ByRef objTransaction As EposDatabase.cTransaction, ByVal s As System.IO.MemoryStream, ByVal bTraining As Boolean, ByVal bWasLocalMode As Boolean, ByVal eNewType As EposDatabase.cTransaction.eTrackType) As cStoreTrackResult
        Dim objResult As cStoreTrackResult = New cStoreTrackResult
        objResult.m_eErrorCode = cStoreTrackResult.eNumErrorCodes.eError
        objResult.m_szError = "Unknown Error"
        If objTransaction Is Nothing = False Then
            Dim lReturn As Long
            Dim objReply1 As cTCPDataBuffer2
            Dim objReply2 As cTCPDataBuffer2 = Nothing
            Dim objData As New EposDatabase.cTrackSendData
            EposDatabase.cLog.Log(m_szAppPath, EposDatabase.cLog.eLogType.TempDebugging, "In MakeTrackNextTableOrTab FileName " & objTransaction.TransactionGUID & " eNewType  " & eNewType)
            objData.InitFromTrans(objTransaction)
            ' ClerkToRelease is fixed at -1 and BillRelease at True for this request. CourseStatus
            ' is left as InitFromTrans set it.
            objData.ClerkToRelease = -1
            objData.FileSize = s.Length
            objData.Location = lLocation
            objData.SuspendedSale = objTransaction.SuspendedSale
            objData.Training = bTraining
            objData.CurrentClerk = lCurrentClerk
            objData.BillRelease = True
            ' SetTrackType runs after InitFromTrans, so eNewType replaces the transaction's own
            ' track type in the header.
            objData.SetTrackType(eNewType)
            objData.LocalTrack = bWasLocalMode
            objReply1 = InitJob(cTCPServer2.IRCJobTypes.MakeTrackNextTableOrTab, objData.SendString, RECIEVE_TIMEOUT_SECONDS)
            If objReply1.Status = cTCPDataBuffer2.enumStatusTypes.OK Then
                ' Unlike StoreTrack, the header reply is read as a numeric array value, so 1 and 2
                ' are matched as numbers, not strings.
                lReturn = objReply1.GetDataArrayValue(0)
                Select Case lReturn
                    Case 1
                        ' The value is captured before the stream is sent, so every later failure
                        ' in this branch resets m_lLongData to 0. Callers see a non-zero value
                        ' only with eOK.
                        objResult.m_lLongData = objReply1.GetDataArrayValue(1)
                        If SendMemoryStream(s, Nothing) Then
                            objReply2 = GetReply(RECIEVE_TIMEOUT_SECONDS)
                            If objReply2.Status = cTCPDataBuffer2.enumStatusTypes.OK Then
                                If objReply2.DataString = "1" Then
                                    objResult.m_eErrorCode = cStoreTrackResult.eNumErrorCodes.eOK
                                    objResult.m_szError = String.Empty
                                Else
                                    objResult.m_eErrorCode = cStoreTrackResult.eNumErrorCodes.eError
                                    objResult.m_szError = "Failed To Store Track"
                                    objResult.m_lLongData = 0
                                End If
                            Else
                                objResult.m_eErrorCode = cStoreTrackResult.eNumErrorCodes.eError
                                objResult.m_szError = "Failed To Get Response"
                                objResult.m_lLongData = 0
                            End If
                        Else
                            objResult.m_lLongData = 0
                            objResult.m_eErrorCode = cStoreTrackResult.eNumErrorCodes.eError
                            objResult.m_szError = "Failed To Send Data"
                        End If
                    ' A track-changed reply leaves m_lLongData at its default and sends no data.
                    Case 2
                        objResult.m_eErrorCode = cStoreTrackResult.eNumErrorCodes.eTrackChangedSinceLastStore
                        objResult.m_szError = "Track Modified Since Last Store"
                    Case Else
                        objResult.m_eErrorCode = cStoreTrackResult.eNumErrorCodes.eError
                        objResult.m_szError = "Failed To Store Track"
                End Select
            Else
                objResult.m_eErrorCode = cStoreTrackResult.eNumErrorCodes.eError
                objResult.m_szError = "Failed To Get Response"
            End If
        Else
            objResult.m_eErrorCode = cStoreTrackResult.eNumErrorCodes.eError
            objResult.m_szError = "No Transaction"
        End If
        Return objResult
    End Function
    ''' <summary>
    ''' Uploads a handheld sales file for a business date. Returns True only if the header reply,
    ''' the file transfer and the final reply all succeed.
    ''' </summary>
    Public Function WriteHandHeldSales(ByVal szFileName As String, ByVal dtBusDate As Date, ByVal bSendToBackOffice As Boolean) As Boolean
        Dim objReply2 As cTCPDataBuffer2 = Nothing
        Dim objReply1 As cTCPDataBuffer2
        Dim bRes As Boolean = False

        ' A Nothing file name or a file that cannot be opened returns False without contacting the
        ' server. Unlike SendBackupTrack, a zero-length file is still sent.
        If szFileName Is Nothing = False Then
            ' Only the file name part of the path is sent to the server. The full path is still
            ' used to open the file locally.
            Dim szLocalFileName As String = IO.Path.GetFileName(szFileName)
            Dim fs As System.IO.FileStream = EposDatabase.cUtilities.OpenFileStream(szFileName)
            If fs Is Nothing = False Then
                ' Fields are separated by Chr(2): file name, byte length, day, month, year, and
                ' bSendToBackOffice as "True" or "False". The date goes as three separate numbers,
                ' so no date format is involved.
                objReply1 = InitJob(cTCPServer2.IRCJobTypes.HandheldWriteSales, szLocalFileName & Chr(2) & fs.Length & Chr(2) & dtBusDate.Day & Chr(2) & dtBusDate.Month & Chr(2) & dtBusDate.Year & Chr(2) & bSendToBackOffice, RECIEVE_TIMEOUT_SECONDS)
                If objReply1.Status = cTCPDataBuffer2.enumStatusTypes.OK Then
                    If objReply1.DataString = "1" Then
                        If SendFileStream(fs, Nothing) = True Then
                            objReply2 = GetReply(RECIEVE_TIMEOUT_SECONDS)
                            If objReply2.Status = cTCPDataBuffer2.enumStatusTypes.OK AndAlso objReply2.DataString = "1" Then bRes = True
                        End If
                    End If
                End If
                ' The stream opened here is always closed before returning, whatever stage failed.
                EposDatabase.cUtilities.CloseFileStream(fs)
            End If
        End If
        Return bRes
    End Function
    ''' <summary>
    ''' Uploads a receipt from a caller-supplied open stream, with header fields describing the
    ''' sale. The stream is read but not closed here; the caller stays responsible for it.
    ''' </summary>
    Public Function SaveReceipt(ByVal fs As System.IO.FileStream, ByVal lClerkID As Long, ByVal dtDate As Date, ByVal lTransNo As Long, ByVal iTransPos As Integer, ByVal eTrackType As EposDatabase.cTransaction.eTrackType, ByVal lTrackOffset As Long, ByVal dSaleTotal As Double, ByVal szTrackName As String, ByVal szTransGUID As String, ByVal lMainMediaNo As Long, ByVal dDiscount As Double) As cSaveReceiptResult
        Dim objReply2 As cTCPDataBuffer2 = Nothing
        Dim objReply1 As cTCPDataBuffer2
        Dim objResult As New cSaveReceiptResult

        EposDatabase.cLog.Log(m_szAppPath, EposDatabase.cLog.eLogType.TempDebugging, "In SaveReceipt TransNo " & lTransNo & " TrackType " & eTrackType & " lTrackOffset " & lTrackOffset & " SaleTotal " & dSaleTotal & " TransGUID " & szTransGUID)
        ' Reading Length inside Try means a Nothing or unusable stream becomes length 0, which is
        ' reported as "No File Length" with no request sent.
        Try
            objResult.m_lFileLen = fs.Length
        Catch ex As Exception
            objResult.m_lFileLen = 0
        End Try
        If objResult.m_lFileLen > 0 Then
            ' Sixteen fields separated by Chr(31): clerk, transaction number, position, track type
            ' as an integer, track offset, sale total, day, month, year, hour, minute, track name,
            ' transaction GUID, file length, main media number and discount. Seconds are not sent.
            objReply1 = InitJob(cTCPServer2.IRCJobTypes.SaveReceipt, lClerkID & Chr(31) & lTransNo & Chr(31) & iTransPos & Chr(31) & eTrackType & Chr(31) & lTrackOffset & Chr(31) & dSaleTotal & Chr(31) & dtDate.Day & Chr(31) & dtDate.Month & Chr(31) & dtDate.Year & Chr(31) & dtDate.Hour & Chr(31) & dtDate.Minute & Chr(31) & szTrackName & Chr(31) & szTransGUID & Chr(31) & objResult.m_lFileLen.ToString & Chr(31) & lMainMediaNo & Chr(31) & dDiscount, RECIEVE_TIMEOUT_SECONDS)
            If objReply1.Status = cTCPDataBuffer2.enumStatusTypes.OK Then
                ' Header rejections read the reason from the second reply item, and transport
                ' failures use the reply's ErrorMessage. So m_szError is only empty when m_bSent
                ' is True.
                If objReply1.Item(0) = "1" Then
                    If SendFileStream(fs, Nothing) = True Then
                        objReply2 = GetReply(RECIEVE_TIMEOUT_SECONDS)
                        If objReply2.Status = cTCPDataBuffer2.enumStatusTypes.OK Then
                            If objReply2.Item(0) = "1" Then
                                objResult.m_bSent = True
                            Else
                                objResult.m_szError = objReply2.Item(1)
                            End If
                        Else
                            objResult.m_szError = objReply2.ErrorMessage
                        End If
                    Else
                        objResult.m_szError = "Failed To Send File"
                    End If
                Else
                    objResult.m_szError = objReply1.Item(1)
                End If
            Else
                objResult.m_szError = objReply1.ErrorMessage
            End If
        Else
            objResult.m_szError = "No File Length"
        End If
        Return objResult
    End Function
    ''' <summary>
    ''' Serializes the transaction to szAppPath plus its GUID and ".Bin", uploads that file as an
    ''' updated track, and deletes the local file only after the server confirms it. On any failure
    ''' the file is kept.
    ''' </summary>
    Public Function StoreTrackAfterUpdate(ByVal szAppPath As String, ByRef objTransaction As EposDatabase.cTransaction, ByRef objCurrentClerk As EposDatabase.cClerkRec, ByVal iThisEcr As Integer) As Boolean
        Dim objReply2 As cTCPDataBuffer2 = Nothing
        Dim objReply1 As cTCPDataBuffer2
        Dim bRes As Boolean = False
        Dim fs As System.IO.FileStream
        Dim objData As EposDatabase.cTrackSendData = New EposDatabase.cTrackSendData
        Dim szTargetFileName As String = String.Empty
        Dim szTransTotals As String = String.Empty

        szTargetFileName = szAppPath & objTransaction.TransactionGUID & ".Bin"
        EposDatabase.cLog.Log(m_szAppPath, EposDatabase.cLog.eLogType.TempDebugging, "In StoreTrackAfterUpdate FileName " & szTargetFileName)
        ' A positive return from Serialize is required before anything is sent. szTransTotals is
        ' filled by Serialize but not used by this method.
        If objTransaction.Serialize(szTargetFileName, szTransTotals) > 0 Then
            fs = EposDatabase.cUtilities.OpenFileStream(szTargetFileName)
            objData.InitFromTrans(objTransaction)
            ' FileSize is taken from the stream just opened on the serialized file, so header and
            ' payload lengths come from the same file.
            objData.FileSize = fs.Length
            objData.Location = objTransaction.Location
            objData.Training = objTransaction.TrainingTrack
            ' The current clerk and the terminal number go in as CurrentClerk and LastEcrStored.
            ' Location and training come from the transaction itself, not from arguments.
            objData.CurrentClerk = objCurrentClerk.ClerkID

            objData.LastEcrStored = iThisEcr
            objData.FirstClerkSoldItem = objTransaction.FirstClerkSoldItem
            objReply1 = InitJob(cTCPServer2.IRCJobTypes.StoreTrackAfterUpdate, objData.SendString, RECIEVE_TIMEOUT_SECONDS)
            If objReply1.Status = cTCPDataBuffer2.enumStatusTypes.OK Then
                If objReply1.DataString = "1" Then
                    If SendFileStream(fs, Nothing) = True Then
                        objReply2 = GetReply(RECIEVE_TIMEOUT_SECONDS)
                        If objReply2.Status = cTCPDataBuffer2.enumStatusTypes.OK AndAlso objReply2.DataString = "1" Then bRes = True
                    End If
                End If
            End If
            ' The stream is closed before the delete below, so the file is no longer held open
            ' when it is removed.
            EposDatabase.cUtilities.CloseFileStream(fs)
        End If
        If bRes = True Then
            EposDatabase.cUtilities.DeleteFile(szTargetFileName)
        End If
        Return bRes
    End Function
    ''' <summary>
    ''' Sends updated track information plus the caller's file stream in the same header-then-data
    ''' exchange. Returns True only when both server replies are "1".
    ''' </summary>
    Public Function UpdateTrackInfo(ByVal lCurrentClerk As Long, ByVal lLocation As Long, ByRef objTransaction As EposDatabase.cTransaction, ByVal fs As System.IO.FileStream, ByVal bTraining As Boolean, ByVal iThisEcr As Integer, ByVal bReleaseTrackLock As Boolean) As Boolean
        Dim objReply2 As cTCPDataBuffer2 = Nothing
        Dim objReply1 As cTCPDataBuffer2
        Dim bRes As Boolean = False
        Dim objData As New EposDatabase.cTrackSendData
        objData.InitFromTrans(objTransaction)
        ' FileSize is read from fs before the header is built. A stream already partly read may
        ' send fewer bytes than this length announces.
        objData.FileSize = fs.Length
        objData.Location = lLocation

        objData.Training = bTraining
        objData.CurrentClerk = lCurrentClerk
        objData.LastEcrStored = iThisEcr
        objData.FirstClerkSoldItem = objTransaction.FirstClerkSoldItem
        ' ReleaseTrackLock is passed through to the server in the header. Whether the lock is
        ' released is decided on the server side.
        objData.ReleaseTrackLock = bReleaseTrackLock
        EposDatabase.cLog.Log(m_szAppPath, EposDatabase.cLog.eLogType.TempDebugging, "In UpdateTrackInfo FileName " & objData.TrackGUID)
        objReply1 = InitJob(cTCPServer2.IRCJobTypes.UpdateTrackInfo, objData.SendString, RECIEVE_TIMEOUT_SECONDS)
        If objReply1.Status = cTCPDataBuffer2.enumStatusTypes.OK Then
            If objReply1.DataString = "1" Then
                If SendFileStream(fs, Nothing) = True Then
                    objReply2 = GetReply(RECIEVE_TIMEOUT_SECONDS)
                    If objReply2.Status = cTCPDataBuffer2.enumStatusTypes.OK AndAlso objReply2.DataString = "1" Then bRes = True
                End If
            End If
        End If
        ' fs is neither closed nor repositioned here, so the caller owns it after the call.
        Return bRes
    End Function
End Class
