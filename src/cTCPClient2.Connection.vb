' Runs the client side of a request and reply exchange with a master terminal over one reused cTcp
' socket. The Connect and ConnectWithTimeout overloads take an IP address, either given directly
' or looked up by terminal number through cGlobal.FindTerminal. Each one closes any earlier
' connection first and closes again if the new attempt fails. InitJob and InitKVJob send a
' line-based header as an INITJOB packet through DataTransmit, then block in GetReply until a
' packet is complete, the wait times out, the link drops or a read fails. OpenTrack builds on
' InitJob: for an accepted track it streams a file into a local .Bin, deserializes it, answers "1"
' or "0", and deletes the file. Every receive goes through the one socket and the shared
' m_Recievebytebuffer, so calls on one instance have to be made one after another.
Imports System.IO
Imports System.Threading
Imports EposDatabase.cUtilities
Imports System.Text

Partial Public Class cTCPClient2

    ''' <summary>
    ''' The one socket used by every connect, send and receive method here. CloseSocket closes it
    ''' but keeps the object, so the next Connect reuses the same instance.
    ''' </summary>
    Private m_objClientSocket As New cTcp
    ''' <summary>
    ''' Used only by Connect(cECRRec, iPort). The other connect methods use a fixed 4 or 2 seconds,
    ''' or a timeout passed in by the caller.
    ''' </summary>
    Private m_iConnectionTimeOutSeconds As Integer = 4
    Private m_lRecieveBuffLen As Integer = 60000
    ''' <summary>
    ''' In VB the bound in New Byte(n) is the upper index, so this array holds 60001 bytes. Both
    ''' GetReply overloads read into it, so only one reply on an instance can be read at a time.
    ''' </summary>
    Private m_Recievebytebuffer() As Byte = New Byte(m_lRecieveBuffLen) {}
    Private m_szAppPath As String = String.Empty

    Private m_eDoRunJob_bOnThread As Boolean = False
    Private m_eDoRunJob_szData As String = String.Empty

    Public Class cOpenPortResult
        Public m_eResult As eComPortStatus
        Public m_szError As String
        Public m_ePaperStatus As cTCPSession.eNumPrinterPaperStatus
    End Class

    Public Class cGetReportFileResult
        Public m_szFileName As String
        Public m_bOK As Boolean
        Public m_szError As String
    End Class

    Public Class cSetTrackOwnerResult
        Public m_bOK As Boolean
        Public m_szError As String
    End Class

    Partial Public Class cPostToRoomResult
        ''' <summary>
        ''' These defaults mean a freshly created result reads as no error, with empty description
        ''' and reference.
        ''' </summary>
        Public m_bError As Boolean = False
        Public m_szErrorDesc As String = String.Empty
        Public m_szReference As String = String.Empty
    End Class

    ''' <summary>
    ''' Asks the master to open or create a track and returns a TrackResult. Reply code 1 carries
    ''' lock details, code 2 means the track file follows, codes 3 and 4 carry only a data string,
    ''' and any other code or a failed request is reported as CommsError. Only on code 2 does the
    ''' method download the transaction file, deserialize it into objTrans and acknowledge it.
    ''' TrackDescription is always filled, even when the request fails.
    ''' </summary>
    Public Function OpenTrack(ByVal iLocation As Integer, ByRef objCurrentClerk As EposDatabase.cClerkRec, ByVal eType As EposDatabase.cTransaction.eTrackType, ByVal lOffset As Long, ByVal lBillNo As Long, ByVal bAutoAssignBillNo As Boolean, ByVal bSaleSuspended As Boolean, ByVal bTraining As Boolean, ByVal bFloatInLocationOnly As Boolean, ByVal bCreate As Boolean, ByVal szSeatKey As String, ByVal szTrackDesc As String, ByVal lClerkLockedToTrack As Long, ByVal bIgnoreClerkNextPickup As Boolean, ByRef objPreviousTransaction As EposDatabase.cTransaction, ByVal lMaxBillNo As Long) As TrackResult
        Dim objRecieveBuffer As cTCPDataBuffer2 = Nothing
        Dim objFileRecieveBuffer As cTCPDataBuffer2 = Nothing
        Dim objTrackResult As cTCPClient2.TrackResult

        objTrackResult = New TrackResult
        objTrackResult.szError = String.Empty
        objTrackResult.szFileName = String.Empty

        Dim bTransHasEFT As Boolean = False
        Dim lClerkID As Long = 0
        Dim bIsEngineer As Boolean = False
        Dim iReplyCode As Integer = 0
        Dim szTypeText As String

        ' The track offset is passed as the parameter for the user text, so the description
        ' follows the track type; for example a Table with offset 12 uses the "Table #1" text with
        ' "12".
        Select Case eType
            Case EposDatabase.cTransaction.eTrackType.RoomSlip : szTypeText = EposDatabase.cUsrTxt.Txt("Tab #1", lOffset.ToString)
            Case EposDatabase.cTransaction.eTrackType.ClerkFloat : szTypeText = EposDatabase.cUsrTxt.Txt("Clerk #1", lOffset.ToString)
            Case EposDatabase.cTransaction.eTrackType.Table : szTypeText = EposDatabase.cUsrTxt.Txt("Table #1", lOffset.ToString)
            Case Else : szTypeText = EposDatabase.cUsrTxt.Txt("Track #1", lOffset.ToString)
        End Select

        EposDatabase.cLog.Log(m_szAppPath, EposDatabase.cLog.eLogType.ProxDebug, "In OpenTrack TypeText " & szTypeText)

        objTrackResult.TrackDescription = szTypeText

        If objCurrentClerk IsNot Nothing Then
            lClerkID = objCurrentClerk.ClerkID
            bIsEngineer = objCurrentClerk.EngineerClerk
        End If

        ' EFT is flagged only when this terminal's record exists and its platform is not Windows.
        ' A missing terminal record counts as no EFT.
        If m_objThisEcr IsNot Nothing Then
            If m_objThisEcr.Platform = EposDatabase.cECRRec.eNumPlatform.eWindows Then
                bTransHasEFT = False
            Else
                bTransHasEFT = True
            End If
        Else
            bTransHasEFT = False
        End If

        Dim szPrevId As String = String.Empty

        ' The previous transaction's GUID goes to the master as the last-but-one field. With no
        ' previous transaction that field is sent empty.
        If objPreviousTransaction IsNot Nothing Then
            szPrevId = objPreviousTransaction.TransactionGUID
        End If

        ' Seventeen fields are joined with ChrW(31), and the master depends on this order.
        ' Booleans are sent as "True" or "False" and the enum as its numeric value. For location 3
        ' and clerk 7 the payload starts 3, ChrW(31), 7, ChrW(31). The reply wait is 10 seconds.
        objRecieveBuffer = InitJob(cTCPServer2.IRCJobTypes.OpenTrack, iLocation & ChrW(31) & lClerkID & ChrW(31) & eType & ChrW(31) & lOffset & ChrW(31) & lBillNo & ChrW(31) & bAutoAssignBillNo & ChrW(31) & bSaleSuspended & ChrW(31) & bTraining & ChrW(31) & bFloatInLocationOnly & ChrW(31) & bCreate & ChrW(31) & bTransHasEFT & ChrW(31) & szSeatKey & ChrW(31) & szTrackDesc & ChrW(31) & lClerkLockedToTrack & ChrW(31) & bIgnoreClerkNextPickup & ChrW(31) & szPrevId & ChrW(31) & lMaxBillNo, 10)
        If (objRecieveBuffer.Status = cTCPDataBuffer2.enumStatusTypes.OK) Then
            ' Field 0 of the reply is the result code that picks the branch below.
            iReplyCode = StringToInt(objRecieveBuffer(0))
            Select Case iReplyCode
                ' Code 1: the track is refused. If the reply has more than one field, fields 1 to
                ' 3 give the lock terminal, lock clerk and error text. Fields 4, 5 and 6 are read
                ' only when they are present, so shorter replies still parse.
                Case 1
                    objTrackResult.eReturn = cTCPClient2.eNumTrackResultReturnCodes.CommsError
                    If objRecieveBuffer.DataArray.Length > 1 Then
                        objTrackResult.LockedOnEcr = CInt(objRecieveBuffer.GetDataArrayValue(1))
                        objTrackResult.LockedToClerk = objRecieveBuffer.GetDataArrayValue(2)
                        objTrackResult.szError = objRecieveBuffer(3)
                        If objRecieveBuffer.DataArray.Length > 4 Then
                            objTrackResult.TrackLockedToClerk = objRecieveBuffer.GetDataArrayValue(4)
                        End If
                        If objRecieveBuffer.DataArray.Length > 5 Then
                            objTrackResult.EFTLockedOnECR = objRecieveBuffer.GetDataArrayValue(5)
                        End If
                        If objRecieveBuffer.DataArray.Length > 6 Then
                            objTrackResult.szFileName = objRecieveBuffer(6)
                        End If
                    End If

                ' Code 2: the track is available. The fields are the file name, the file size in
                ' bytes, the suspended-sale flag, the new-transaction flag and the item count. The
                ' file bytes themselves come later, after the empty send further down.
                Case 2
                    objTrackResult.eReturn = cTCPClient2.eNumTrackResultReturnCodes.TrackOK
                    objTrackResult.szFileName = objRecieveBuffer(1)
                    objTrackResult.lFileSize = objRecieveBuffer.GetDataArrayValue(2)
                    objTrackResult.bHasASuspendedSale = CBool(objRecieveBuffer(3))
                    objTrackResult.bNewTransCreated = CBool(objRecieveBuffer(4))
                    objTrackResult.lItemsOnTrack = objRecieveBuffer.GetDataArrayValue(5)

                ' Codes 3 and 4 put the whole reply string into szFileName. No file transfer
                ' follows for these codes.
                Case 3
                    objTrackResult.eReturn = cTCPClient2.eNumTrackResultReturnCodes.MultiEntrys
                    objTrackResult.szFileName = objRecieveBuffer.DataString
                Case 4
                    objTrackResult.eReturn = cTCPClient2.eNumTrackResultReturnCodes.TrackNotOnMaster
                    objTrackResult.szFileName = objRecieveBuffer.DataString

                Case Else
                    objTrackResult.eReturn = cTCPClient2.eNumTrackResultReturnCodes.CommsError
                    objTrackResult.szError = "Unknown Response"

            End Select
        Else
            ' InitJob always returns a buffer, so a send failure, missing connection or timeout
            ' lands here with the buffer's own error message.
            EposDatabase.cLog.Log(m_szAppPath, EposDatabase.cLog.eLogType.Exceptions, "OpenTrack InitJob Fail: " & objRecieveBuffer.ErrorMessage)
            objTrackResult.eReturn = cTCPClient2.eNumTrackResultReturnCodes.CommsError
            objTrackResult.szError = "Master Error: " & objRecieveBuffer.ErrorMessage
        End If

        ' The server's file name is joined straight onto the app path. If the result resolves
        ' outside the app folder (for example a name with ".." segments), the track is turned into
        ' a CommsError before any file is deleted or created.
        If (objTrackResult.eReturn = cTCPClient2.eNumTrackResultReturnCodes.TrackOK) AndAlso Not IsInsideAppFolder(m_szAppPath & objTrackResult.szFileName & ".Bin") Then
            objTrackResult.eReturn = cTCPClient2.eNumTrackResultReturnCodes.CommsError
            objTrackResult.szError = "Cannot Open File: " & objTrackResult.szFileName
        End If

        If (objTrackResult.eReturn = cTCPClient2.eNumTrackResultReturnCodes.TrackOK) Then
            Dim objTrackFile As FileStream = Nothing
            Dim lFileSize As Long = 0
            Dim szLocalTrackFName As String

            szLocalTrackFName = m_szAppPath & objTrackResult.szFileName & ".Bin"

            ' Removing any leftover file first means the stream starts empty, so the received
            ' bytes are the whole file.
            EposDatabase.cUtilities.DeleteFile(szLocalTrackFName) 'Delete local file before opening the stream

            objTrackFile = EposDatabase.cUtilities.CreateFileStream(szLocalTrackFName)
            If objTrackFile IsNot Nothing Then
                ' This is the same size field read for lFileSize in the code 2 branch. A size of 0
                ' or less makes GetReply read an ordinary packet instead of filling the file.
                lFileSize = objRecieveBuffer.GetDataArrayValue(2)
                ' An empty NORMAL packet is sent before the file bytes are read. If that send
                ' fails, objFileRecieveBuffer stays Nothing, so no acknowledgement is sent below.
                If (SendData(String.Empty)) Then
                    ' The 4-second timeout applies to each wait for more bytes, not to the whole
                    ' transfer, so a large file that keeps arriving does not time out.
                    objFileRecieveBuffer = GetReply(objTrackFile, lFileSize, 4)
                    If objFileRecieveBuffer.Status <> cTCPDataBuffer2.enumStatusTypes.OK Then
                        EposDatabase.cLog.Log(m_szAppPath, EposDatabase.cLog.eLogType.Exceptions, "OpenTrack GetReplyForFile Status: " & CInt(objFileRecieveBuffer.Status))
                        objTrackResult.eReturn = cTCPClient2.eNumTrackResultReturnCodes.CommsError
                        objTrackResult.szError = "Failed To Get Data From " & m_objClientSocket.ConnectedIP & ControlChars.CrLf & objFileRecieveBuffer.ErrorMessage
                    End If
                Else
                    objTrackResult.eReturn = cTCPClient2.eNumTrackResultReturnCodes.CommsError
                    objTrackResult.szError = "Failed To Send Data To TrackMaster"
                End If

                ' The stream is closed before Deserialize opens the same path, so all written
                ' bytes are in the file.
                EposDatabase.cUtilities.CloseFileStream(objTrackFile)

                ' "1" is sent only when the file arrived and deserialized. "0" is sent when
                ' deserialization fails or the transfer status is not OK. The replies to these
                ' acknowledgements are ignored.
                If (objFileRecieveBuffer IsNot Nothing) Then
                    If (objFileRecieveBuffer.Status = cTCPDataBuffer2.enumStatusTypes.OK) Then
                        Dim szError As String = String.Empty
                        objTrackResult.objTrans = EposDatabase.cTransaction.Deserialize(szLocalTrackFName, True, szError)
                        If objTrackResult.objTrans Is Nothing Then
                            EposDatabase.cLog.Log(m_szAppPath, EposDatabase.cLog.eLogType.Exceptions, "Deserialize Error: " & szError)
                            objTrackResult.szError = EposDatabase.cUsrTxt.Txt("Remote Cannot DeSerialize") & ControlChars.CrLf & Path.GetFileName(szLocalTrackFName) & ControlChars.CrLf & szError
                            objTrackResult.eReturn = cTCPClient2.eNumTrackResultReturnCodes.DeSerialError
                            SendAndReply("0", 4)
                        Else
                            objTrackResult.szError = String.Empty
                            objTrackResult.eReturn = cTCPClient2.eNumTrackResultReturnCodes.TrackOK
                            SendAndReply("1", 4)
                        End If
                    Else
                        SendAndReply("0", 4)
                    End If
                End If
            Else
                objTrackResult.eReturn = cTCPClient2.eNumTrackResultReturnCodes.CommsError
                objTrackResult.szError = "Cannot Open File: " & szLocalTrackFName
            End If

            ' The local copy is deleted on every path that tried to create it, whether it
            ' succeeded or not. The result keeps only the deserialized objTrans.
            EposDatabase.cUtilities.DeleteFile(szLocalTrackFName)
        End If

        Return objTrackResult

    End Function

    ''' <summary>
    ''' Returns True only if szFullName resolves under the folder that m_szAppPath concatenation
    ''' lands in. Appending "_" before GetDirectoryName covers both forms: "C:\App\" gives "C:\App",
    ''' and "C:\App" gives "C:\", which matches where "C:\App" &amp; name would land. Adding a
    ''' trailing separator stops "C:\App" from matching "C:\AppOther". The comparison ignores case,
    ''' and any path exception gives False.
    ''' </summary>
    Private Function IsInsideAppFolder(ByVal szFullName As String) As Boolean
        Try
            Dim szBase As String = Path.GetDirectoryName(Path.GetFullPath(m_szAppPath & "_"))
            Dim szTarget As String = Path.GetFullPath(szFullName)
            If Not szBase.EndsWith(Path.DirectorySeparatorChar.ToString()) Then szBase &= Path.DirectorySeparatorChar
            Return szTarget.StartsWith(szBase, StringComparison.OrdinalIgnoreCase)
        Catch
            Return False
        End Try
    End Function

    Private Sub CloseSocket()
        If m_objClientSocket IsNot Nothing Then
            m_objClientSocket.Close()
        End If
    End Sub

    Public Property ConnectionTimeOutSeconds() As Integer
        Get
            Return m_iConnectionTimeOutSeconds
        End Get
        Set(ByVal Value As Integer)
            m_iConnectionTimeOutSeconds = Value
        End Set
    End Property

    ''' <summary>
    ''' The port defaults to 16000 when below 1, and the timeout is a fixed 4 seconds, not
    ''' ConnectionTimeOutSeconds. The old connection is closed before the IP is checked, so a null
    ''' or empty IP still leaves the client disconnected.
    ''' </summary>
    Public Function Connect(ByVal szIP As String, ByVal iPort As Integer) As Boolean
        Dim iTimeoutSeconds As Integer = 4

        If iPort < 1 Then iPort = 16000

        CloseSocket()
        If szIP Is Nothing Then Return False
        If szIP.Length = 0 Then Return False
        Dim bResult As Boolean
        bResult = m_objClientSocket.Connect(szIP, iPort, iTimeoutSeconds)

        If Not bResult Then
            CloseSocket()
        End If

        Return bResult

    End Function

    ''' <summary>
    ''' If the record has no IP but a positive terminal number, the IP comes from
    ''' cGlobal.FindTerminal. If that lookup finds nothing, the connect is still tried with an empty
    ''' IP and fails. This overload alone uses ConnectionTimeOutSeconds.
    ''' </summary>
    Public Function Connect(ByVal objEcrRec As EposDatabase.cECRRec, Optional ByVal iPort As Integer = 16000) As Boolean
        Dim bResult As Boolean = False
        Dim szIP As String = String.Empty
        Dim objEcrOnIRCRec As EposDatabase.cECRRec = Nothing

        If objEcrRec Is Nothing Then Return False

        szIP = objEcrRec.IPAddress

        If (szIP.Length = 0) AndAlso (objEcrRec.EcrNo > 0) Then
            objEcrOnIRCRec = cGlobal.FindTerminal(m_szAppPath, objEcrRec.EcrNo, m_objThisEcr)
            If objEcrOnIRCRec IsNot Nothing Then
                szIP = objEcrOnIRCRec.IPAddress
            End If
        End If

        CloseSocket()

        If m_objClientSocket IsNot Nothing Then
            bResult = m_objClientSocket.Connect(szIP, iPort, ConnectionTimeOutSeconds)
        Else
            bResult = False
        End If

        If Not bResult Then
            CloseSocket()
        End If

        Return bResult

    End Function

    ''' <summary>
    ''' Same IP resolution as the overload above. bShortConnect cuts the timeout from 4 to 2
    ''' seconds. A port below 10 is only logged and still used. Every attempt logs how long it took,
    ''' and failures also log the socket's ConnectError.
    ''' </summary>
    Public Function Connect(ByVal objEcrRec As EposDatabase.cECRRec, ByVal bShortConnect As Boolean, Optional ByVal iPort As Integer = 16000) As Boolean
        Dim bResult As Boolean = False
        Dim iTimeoutSeconds As Integer = 4

        Dim szIP As String = String.Empty
        Dim objEcrOnIRCRec As EposDatabase.cECRRec = Nothing

        If iPort < 10 Then
            EposDatabase.cLog.Log(m_szAppPath, EposDatabase.cLog.eLogType.ProxDebug, "TcpClinet2.Connect Warning Port < 10 " & iPort.ToString)
        End If

        If objEcrRec Is Nothing Then
            EposDatabase.cLog.Log(m_szAppPath, EposDatabase.cLog.eLogType.ProxDebug, "TcpClinet2.Connect No ECR Rec")
            Return False
        End If

        If bShortConnect Then
            iTimeoutSeconds = 2
        End If

        szIP = objEcrRec.IPAddress

        If (szIP.Length = 0) AndAlso (objEcrRec.EcrNo > 0) Then
            objEcrOnIRCRec = cGlobal.FindTerminal(m_szAppPath, objEcrRec.EcrNo, m_objThisEcr)
            If objEcrOnIRCRec IsNot Nothing Then
                EposDatabase.cLog.Log(m_szAppPath, EposDatabase.cLog.eLogType.ProxDebug, "TcpClinet2.Connect Got IP From IRC: " & objEcrRec.EcrNo.ToString)
                szIP = objEcrOnIRCRec.IPAddress
            End If
        End If

        CloseSocket()

        If m_objClientSocket IsNot Nothing Then
            Dim dtConnectStart As Date = Date.Now
            bResult = m_objClientSocket.Connect(szIP, iPort, iTimeoutSeconds)
            Dim ts As TimeSpan = Date.Now - dtConnectStart
            If Not bResult Then
                EposDatabase.cLog.Log(m_szAppPath, EposDatabase.cLog.eLogType.ProxDebug, "TcpClinet2.Connect To IP: " & szIP & " Port: " & iPort.ToString & " TimeOutSeconds: " & iTimeoutSeconds.ToString & " Result = " & bResult.ToString & " Sec: " & Math.Round(ts.TotalSeconds, 2).ToString & " Error: " & m_objClientSocket.ConnectError)
            Else
                EposDatabase.cLog.Log(m_szAppPath, EposDatabase.cLog.eLogType.ProxDebug, "TcpClinet2.Connect To IP: " & szIP & " Port: " & iPort.ToString & " TimeOutSeconds: " & iTimeoutSeconds.ToString & " Result = " & bResult.ToString & " Sec: " & Math.Round(ts.TotalSeconds, 2).ToString)
            End If
        Else
            EposDatabase.cLog.Log(m_szAppPath, EposDatabase.cLog.eLogType.ProxDebug, "TcpClinet2.Connect To IP: " & szIP & " Port: " & iPort.ToString & " ClientSocket NULL")
            bResult = False
        End If

        If Not bResult Then
            CloseSocket()
        End If

        Return bResult

    End Function

    ''' <summary>
    ''' Same as Connect(szIP, iPort) except that the caller sets the timeout.
    ''' </summary>
    Public Function ConnectWithTimeout(ByVal szIP As String, ByVal iPort As Integer, ByVal iTimeOutSeconds As Integer) As Boolean

        If iPort < 1 Then iPort = 16000

        CloseSocket()
        If szIP Is Nothing Then Return False
        If szIP.Length = 0 Then Return False
        Dim bResult As Boolean
        bResult = m_objClientSocket.Connect(szIP, iPort, iTimeOutSeconds)

        If Not bResult Then
            CloseSocket()
        End If

        Return bResult

    End Function

    ''' <summary>
    ''' Same as the bShortConnect overload except that the caller sets the timeout.
    ''' </summary>
    Public Function ConnectWithTimeout(ByVal objEcrRec As EposDatabase.cECRRec, ByVal iTimeoutSeconds As Integer, Optional ByVal iPort As Integer = 16000) As Boolean
        Dim bResult As Boolean = False
        Dim szIP As String = String.Empty
        Dim objEcrOnIRCRec As EposDatabase.cECRRec = Nothing

        If iPort < 10 Then
            EposDatabase.cLog.Log(m_szAppPath, EposDatabase.cLog.eLogType.ProxDebug, "TcpClinet2.Connect Warning Port < 10 " & iPort.ToString)
        End If

        If objEcrRec Is Nothing Then
            EposDatabase.cLog.Log(m_szAppPath, EposDatabase.cLog.eLogType.ProxDebug, "TcpClinet2.Connect No ECR Rec")
            Return False
        End If

        szIP = objEcrRec.IPAddress

        If (szIP.Length = 0) AndAlso (objEcrRec.EcrNo > 0) Then
            objEcrOnIRCRec = cGlobal.FindTerminal(m_szAppPath, objEcrRec.EcrNo, m_objThisEcr)
            If objEcrOnIRCRec IsNot Nothing Then
                EposDatabase.cLog.Log(m_szAppPath, EposDatabase.cLog.eLogType.ProxDebug, "TcpClinet2.Connect Got IP From IRC: " & objEcrRec.EcrNo.ToString)
                szIP = objEcrOnIRCRec.IPAddress
            End If
        End If

        CloseSocket()

        If m_objClientSocket IsNot Nothing Then
            Dim dtConnectStart As Date = Date.Now
            bResult = m_objClientSocket.Connect(szIP, iPort, iTimeoutSeconds)
            Dim ts As TimeSpan = Date.Now - dtConnectStart
            If Not bResult Then
                EposDatabase.cLog.Log(m_szAppPath, EposDatabase.cLog.eLogType.ProxDebug, "TcpClinet2.Connect To IP: " & szIP & " Port: " & iPort.ToString & " TimeOutSeconds: " & iTimeoutSeconds.ToString & " Result = " & bResult.ToString & " Sec: " & Math.Round(ts.TotalSeconds, 2).ToString & " Error: " & m_objClientSocket.ConnectError)
            Else
                EposDatabase.cLog.Log(m_szAppPath, EposDatabase.cLog.eLogType.ProxDebug, "TcpClinet2.Connect To IP: " & szIP & " Port: " & iPort.ToString & " TimeOutSeconds: " & iTimeoutSeconds.ToString & " Result = " & bResult.ToString & " Sec: " & Math.Round(ts.TotalSeconds, 2).ToString)
            End If
        Else
            EposDatabase.cLog.Log(m_szAppPath, EposDatabase.cLog.eLogType.ProxDebug, "TcpClinet2.Connect To IP: " & szIP & " Port: " & iPort.ToString & " ClientSocket NULL")
            bResult = False
        End If

        If Not bResult Then
            CloseSocket()
        End If

        Return bResult

    End Function

    ''' <summary>
    ''' Reads until cTCPDataBuffer2 reports a complete packet. Each pass restarts the timer, so
    ''' iTimeOut limits each gap between arrivals, not the whole reply: with 4 seconds, data
    ''' arriving every 3 seconds never times out. The method always returns a buffer, with status
    ''' OK, NOTCONNECTED, TIMEOUT or EXCEPTION.
    ''' </summary>
    Public Function GetReply(Optional ByVal iTimeOut As Integer = RECIEVE_TIMEOUT_SECONDS) As cTCPDataBuffer2

        Dim iRecievedBytes As Integer
        Dim objDataBuff As New cTCPDataBuffer2(Nothing, -1)
        Dim objTimeOut As New EposDatabase.cTimer(0)

        ' Zero or negative timeouts fall back to RECIEVE_TIMEOUT_SECONDS.
        If iTimeOut < 1 Then
            iTimeOut = RECIEVE_TIMEOUT_SECONDS
        End If

        Do
            If Not m_objClientSocket.Connected Then
                objDataBuff.Status = cTCPDataBuffer2.enumStatusTypes.NOTCONNECTED
                Exit Do
            End If

            objTimeOut.TimeOutSeconds = iTimeOut
            ' Polls Available, sleeping NOBYTES_DELAY_TIME between checks. The Exit Do statements
            ' inside leave only this inner loop, and the check after it then leaves the outer
            ' loop.
            Do While ((m_objClientSocket.Available < 1) AndAlso (Not objTimeOut.TimerNowDue))
                If Not m_objClientSocket.Connected Then
                    objDataBuff.Status = cTCPDataBuffer2.enumStatusTypes.NOTCONNECTED
                    Exit Do
                End If
                If m_objClientSocket.Available >= 1 Then
                    Exit Do
                End If
                Thread.Sleep(NOBYTES_DELAY_TIME)
            Loop

            If m_objClientSocket.Available < 1 Then
                ' NOTCONNECTED from the wait loop is kept; only an OK status becomes TIMEOUT.
                If objDataBuff.Status = cTCPDataBuffer2.enumStatusTypes.OK Then
                    objDataBuff.Status = cTCPDataBuffer2.enumStatusTypes.TIMEOUT
                End If
                Exit Do
            End If

            m_Recievebytebuffer.Initialize()

            ' ReadBytes returns -1 on failure, which ends the read with EXCEPTION. A read of 0
            ' bytes just loops back to wait again.
            iRecievedBytes = m_objClientSocket.ReadBytes(m_Recievebytebuffer)

            If iRecievedBytes = -1 Then
                objDataBuff.Status = cTCPDataBuffer2.enumStatusTypes.EXCEPTION
                Exit Do
            End If

            If iRecievedBytes > 0 Then
                objDataBuff.AddData(m_Recievebytebuffer, iRecievedBytes)

                If objDataBuff.PacketComplete Then
                    Exit Do
                End If
            End If

        Loop

        Return objDataBuff

    End Function

    ''' <summary>
    ''' When lExpectedSize is positive, the buffer is built with the stream and that size, so
    ''' PacketComplete depends on that mode. Otherwise it behaves like GetReply(iTimeOut). The timer
    ''' again restarts on each pass. A timeout below 1 is passed to the timer as it is.
    ''' </summary>
    Public Function GetReply(ByVal fs As FileStream, ByVal lExpectedSize As Long, Optional ByVal iTimeOut As Integer = RECIEVE_TIMEOUT_SECONDS) As cTCPDataBuffer2
        Dim iRecievedBytes As Integer
        Dim objTimeOut As New EposDatabase.cTimer(0)
        Dim objDataBuff As cTCPDataBuffer2
        If lExpectedSize > 0 Then
            objDataBuff = New cTCPDataBuffer2(fs, lExpectedSize)
        Else
            objDataBuff = New cTCPDataBuffer2(Nothing, -1)
        End If

        Do
            If Not m_objClientSocket.Connected Then
                objDataBuff.Status = cTCPDataBuffer2.enumStatusTypes.NOTCONNECTED
                Exit Do
            End If

            objTimeOut.TimeOutSeconds = iTimeOut
            Do While ((m_objClientSocket.Available < 1) AndAlso (Not objTimeOut.TimerNowDue))
                If Not m_objClientSocket.Connected Then
                    objDataBuff.Status = cTCPDataBuffer2.enumStatusTypes.NOTCONNECTED
                    Exit Do
                End If
                If m_objClientSocket.Available >= 1 Then Exit Do
                Thread.Sleep(NOBYTES_DELAY_TIME)
            Loop

            If m_objClientSocket.Available < 1 Then
                If (objDataBuff.Status) = cTCPDataBuffer2.enumStatusTypes.OK Then
                    objDataBuff.Status = cTCPDataBuffer2.enumStatusTypes.TIMEOUT
                End If
                Exit Do
            End If

            m_Recievebytebuffer.Initialize()

            iRecievedBytes = m_objClientSocket.ReadBytes(m_Recievebytebuffer)

            If iRecievedBytes = -1 Then
                objDataBuff.Status = cTCPDataBuffer2.enumStatusTypes.EXCEPTION
                Exit Do
            End If

            If iRecievedBytes > 0 Then
                objDataBuff.AddData(m_Recievebytebuffer, iRecievedBytes)

                If objDataBuff.PacketComplete Then
                    Exit Do
                End If
            End If

        Loop

        Return objDataBuff

    End Function

    ''' <summary>
    ''' Same as InitJob, but the header starts with "INKVJOB" and takes a key-value job type. It is
    ''' still sent with the INITJOB packet type.
    ''' </summary>
    Public Function InitKVJob(ByVal eJob As cTCPServer2.IRCKV2JobTypes, Optional ByVal szJobData As String = "", Optional ByVal lTimeOut As Integer = RECIEVE_TIMEOUT_SECONDS) As EposComms.cTCPDataBuffer2
        Dim objRecievedData As cTCPDataBuffer2 = Nothing
        Dim bResult As Boolean = m_objClientSocket.Connected
        Dim dtStarted As Date = Date.Now

        EposDatabase.cLog.Log(m_szAppPath, EposDatabase.cLog.eLogType.ProxDebug, "In InitKVJob Job " & eJob)

        ' A dropped connection gets one ReConnect attempt before the request. If that fails, the
        ' caller gets a NOTCONNECTED buffer instead of an exception.
        If Not bResult Then
            bResult = m_objClientSocket.ReConnect()
            EposDatabase.cLog.Log(m_szAppPath, EposDatabase.cLog.eLogType.Exceptions, "InitJob Reconnect Result = " & bResult.ToString & " Job = " & eJob)
        End If

        If bResult Then
            ' The header is six lines, each ending in a line feed: tag, terminal number,
            ' description, VLan, job number and job data. A line feed inside szJobData would add
            ' lines to the header.
            Dim szData As StringBuilder = New StringBuilder

            szData.Append("INKVJOB" & ControlChars.Lf)
            szData.Append(m_objThisEcr.EcrNo & ControlChars.Lf)
            szData.Append(m_objThisEcr.Description & ControlChars.Lf)
            szData.Append(m_objThisEcr.VLan & ControlChars.Lf)
            szData.Append(eJob & ControlChars.Lf)
            szData.Append(szJobData & ControlChars.Lf)

            If Me.DataTransmit(szData.ToString, cTCPServer2.PacketTypes.INITJOB) Then
                objRecievedData = GetReply(lTimeOut)
                If objRecievedData.Status <> cTCPDataBuffer2.enumStatusTypes.OK Then
                    EposDatabase.cLog.Log(m_szAppPath, EposDatabase.cLog.eLogType.Exceptions, "InitJob RecievedData.Status = " & CStr(objRecievedData.Status) & " Job: " & eJob)
                End If
            Else
                objRecievedData = New cTCPDataBuffer2(Nothing, -1)
                objRecievedData.Status = cTCPDataBuffer2.enumStatusTypes.FAILEDTOSEND
                EposDatabase.cLog.Log(m_szAppPath, EposDatabase.cLog.eLogType.Exceptions, "InitJob RecievedData.Status = FAILEDTOSEND Job: " & eJob)
            End If
        Else
            objRecievedData = New cTCPDataBuffer2(Nothing, -1)
            objRecievedData.Status = cTCPDataBuffer2.enumStatusTypes.NOTCONNECTED
            EposDatabase.cLog.Log(m_szAppPath, EposDatabase.cLog.eLogType.Exceptions, "InitJob RecievedData.Status = NOTCONNECTED Job: " & eJob)
        End If

        ' Only requests that take more than 10 seconds in total, counting reconnect and reply, are
        ' logged.
        Dim ts As TimeSpan = Date.Now - dtStarted
        If ts.TotalSeconds > 10 Then
            EposDatabase.cLog.Log(m_szAppPath, EposDatabase.cLog.eLogType.Exceptions, "InitJob Took: " & ts.TotalSeconds & " Job: " & eJob)
        End If

        Return objRecievedData

    End Function

    ''' <summary>
    ''' Sends a job request and returns the master's reply buffer. The result is never Nothing, so
    ''' callers branch on Status. For terminal 5 and job 12 the header reads INITJOB, 5, the
    ''' description, the VLan, 12 and the data, one per line.
    ''' </summary>
    Public Function InitJob(ByVal eJob As cTCPServer2.IRCJobTypes, Optional ByVal szJobData As String = "", Optional ByVal lTimeOut As Integer = RECIEVE_TIMEOUT_SECONDS) As EposComms.cTCPDataBuffer2
        Dim objRecievedData As cTCPDataBuffer2 = Nothing
        Dim bResult As Boolean = m_objClientSocket.Connected
        Dim dtStarted As Date = Date.Now

        EposDatabase.cLog.Log(m_szAppPath, EposDatabase.cLog.eLogType.ProxDebug, "In InitJob Job " & eJob)

        If Not bResult Then
            bResult = m_objClientSocket.ReConnect()
            EposDatabase.cLog.Log(m_szAppPath, EposDatabase.cLog.eLogType.Exceptions, "InitJob Reconnect Result = " & bResult.ToString & " Job = " & eJob)
        End If

        If bResult Then
            Dim szData As StringBuilder = New StringBuilder

            szData.Append("INITJOB" & ControlChars.Lf)
            szData.Append(m_objThisEcr.EcrNo & ControlChars.Lf)
            szData.Append(m_objThisEcr.Description & ControlChars.Lf)
            szData.Append(m_objThisEcr.VLan & ControlChars.Lf)
            szData.Append(eJob & ControlChars.Lf)
            szData.Append(szJobData & ControlChars.Lf)

            If Me.DataTransmit(szData.ToString, cTCPServer2.PacketTypes.INITJOB) Then
                objRecievedData = GetReply(lTimeOut)
                If objRecievedData.Status <> cTCPDataBuffer2.enumStatusTypes.OK Then
                    EposDatabase.cLog.Log(m_szAppPath, EposDatabase.cLog.eLogType.Exceptions, "InitJob RecievedData.Status = " & CStr(objRecievedData.Status) & " Job: " & eJob)
                End If
            Else
                objRecievedData = New cTCPDataBuffer2(Nothing, -1)
                objRecievedData.Status = cTCPDataBuffer2.enumStatusTypes.FAILEDTOSEND
                EposDatabase.cLog.Log(m_szAppPath, EposDatabase.cLog.eLogType.Exceptions, "InitJob RecievedData.Status = FAILEDTOSEND Job: " & eJob)
            End If
        Else
            objRecievedData = New cTCPDataBuffer2(Nothing, -1)
            objRecievedData.Status = cTCPDataBuffer2.enumStatusTypes.NOTCONNECTED
            EposDatabase.cLog.Log(m_szAppPath, EposDatabase.cLog.eLogType.Exceptions, "InitJob RecievedData.Status = NOTCONNECTED Job: " & eJob)
        End If

        Dim ts As TimeSpan = Date.Now - dtStarted
        If ts.TotalSeconds > 10 Then
            EposDatabase.cLog.Log(m_szAppPath, EposDatabase.cLog.eLogType.Exceptions, "InitJob Took: " & ts.TotalSeconds & " Job: " & eJob)
        End If

        Return objRecievedData

    End Function

    ''' <summary>
    ''' A DISCONNECT packet is sent only while the socket is still connected. The socket is closed
    ''' either way.
    ''' </summary>
    Public Sub Disconnect()
        If m_objClientSocket IsNot Nothing Then
            If m_objClientSocket.Connected Then
                DataTransmit(String.Empty, cTCPServer2.PacketTypes.DISCONNECT)
            End If
            CloseSocket()
        End If
    End Sub

    Public Function IsConnected() As Boolean
        If m_objClientSocket.Connected = True Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Sets up this client's own terminal record from the one passed in; InitJob later reads its
    ''' number, description and VLan. szAppPath is used as a plain prefix, both for log calls and
    ''' for building local track file paths.
    ''' </summary>
    Sub New(ByVal szAppPath As String, ByVal objThisEcr As EposDatabase.cECRRec)
        If m_objThisEcr Is Nothing Then
            m_objThisEcr = New EposDatabase.cECRRec
        End If
        m_objThisEcr.InitFromEcrRec(objThisEcr)
        m_szAppPath = szAppPath
    End Sub

    ''' <summary>
    ''' Public sends always use the NORMAL packet type. INITJOB and DISCONNECT framing are used only
    ''' inside this class.
    ''' </summary>
    Public Function SendData(ByVal szData As String) As Boolean
        Return DataTransmit(szData)
    End Function

    Public Function SendData(ByVal arrData() As Byte) As Boolean
        Return DataTransmit(arrData)
    End Function

    ''' <summary>
    ''' When not connected, this logs and returns False without sending. A null string is sent as an
    ''' empty packet, which OpenTrack depends on. The text is converted to bytes and framed with the
    ''' packet type by cTCPSession.CreateSendBuff, and the result is whatever WriteBytes returns.
    ''' </summary>
    Private Function DataTransmit(ByVal szData As String, Optional ByVal ePacketType As cTCPServer2.PacketTypes = cTCPServer2.PacketTypes.NORMAL) As Boolean
        If Not Me.m_objClientSocket.Connected Then
            EposDatabase.cLog.Log(m_szAppPath, EposDatabase.cLog.eLogType.Exceptions, "cTCPCLient DataTransmit Client Not Connected")
            Return False
        Else

            If (szData Is Nothing) Then szData = String.Empty

            Dim sendbuff() As Byte = cTCPSession.CreateSendBuff(cTCPServer2.ConvertStringToByteArray(szData), ePacketType)

            Return Me.m_objClientSocket.WriteBytes(sendbuff)

        End If 'End ELSE Not m_objClientSocket.Connected

    End Function

    ''' <summary>
    ''' Byte overload: same framing, but it returns False silently when not connected.
    ''' </summary>
    Private Function DataTransmit(ByVal arrDataBuff() As Byte, Optional ByVal ePacketType As cTCPServer2.PacketTypes = cTCPServer2.PacketTypes.NORMAL) As Boolean
        If Not Me.m_objClientSocket.Connected Then Return False

        Dim sendbuff() As Byte = cTCPSession.CreateSendBuff(arrDataBuff, ePacketType)
        Return Me.m_objClientSocket.WriteBytes(sendbuff)

    End Function

End Class
