Imports System.Threading
''' <summary>
''' Serves one connected cSimpleTCPClient on its own worker thread. A worker loop calls
''' GetClientPacket, which returns a cGetClientPacketResult. The loop raises OnPacketsRecieved for
''' each complete message and uses SendReply to answer, until the peer disconnects or the session is
''' ended.
''' </summary>
Public Class cSimpleTCPSession
    ''' <summary>
    ''' Set from outside through AbortSession or EndSession and polled by both worker loops and by
    ''' the wait loop in GetClientPacket, so an end request is noticed within about one 10 ms sleep
    ''' while waiting for data.
    ''' </summary>
    Private m_bEndSession As Boolean
    Private m_objClient As cSimpleTCPClient = Nothing
    Private m_objDoWorkThread As Thread
    ''' <summary>
    ''' Written by the worker thread when it starts, so it still holds its previous value (0 on
    ''' first use) when Start raises OnSessionStart on the caller's thread.
    ''' </summary>
    Private m_lThreadID As Integer
    ''' <summary>
    ''' Loop flag for DoWorkUntilDisconnect; CloseConnection also sets it, which is why that loop
    ''' resets it before starting.
    ''' </summary>
    Private m_bCloseConnection As Boolean = False
    Private m_bLoopUntilDisconnect As Boolean
    Const FIELD_SEP As Char = ChrW(4)
    Public Event [Status](ByVal sender As Object, ByVal e As cSimpleTCPServer.TCPServerEventArgs)
    Public Event [OnDisconnect](ByVal sender As Object, ByVal e As cSimpleTCPServer.TCPServerEventArgs)
    Public Event [OnPacketsRecieved](ByVal sender As Object, ByVal e As cSimpleTCPServer.TCPServerEventArgs)
    Public Event [OnSessionStart](ByVal sender As Object, ByVal e As cSimpleTCPServer.TCPServerEventArgs)
    ''' <summary>
    ''' Copied into every packet result; a value of 0 means no end marker, and then whatever bytes
    ''' have arrived are treated as the whole message.
    ''' </summary>
    Private m_iEndMarker As Byte = 10
    Public Property EndMarker() As Byte
        Get
            Return m_iEndMarker
        End Get
        Set(ByVal Value As Byte)
            m_iEndMarker = Value
        End Set
    End Property
    ''' <summary>
    ''' 0 means no start marker, so the message is taken from the first received byte.
    ''' </summary>
    Private m_iStartMarker As Byte = 0
    Public Property StartMarker() As Byte
        Get
            Return m_iStartMarker
        End Get
        Set(ByVal Value As Byte)
            m_iStartMarker = Value
        End Set
    End Property
    ''' <summary>
    ''' The marker and encoding arguments overwrite anything set earlier through StartMarker and
    ''' EndMarker. Returns True only when Thread.Start did not throw; the session does nothing until
    ''' this is called.
    ''' </summary>
    Function Start(ByVal bLoopUntilDisconnect As Boolean, ByVal bEndMarker As Byte, ByVal bStartMarker As Byte, ByVal eEncoding As cSimpleTCPServer.eEncodingMethod) As Boolean
        m_bLoopUntilDisconnect = bLoopUntilDisconnect
        m_iEndMarker = bEndMarker
        m_iStartMarker = bStartMarker
        m_eEncoding = eEncoding
        ' Raised synchronously on the calling thread before the worker exists, so handlers run
        ' before any data is read.
        RaiseEvent OnSessionStart(Me, New cSimpleTCPServer.TCPServerEventArgs(m_lThreadID, ClientIP, "New Session Started: " & ClientIP, False, Nothing))
        ' The True case serves many messages over one connection; the False case serves a single
        ' request and then closes.
        If m_bLoopUntilDisconnect Then
            m_objDoWorkThread = New Thread(AddressOf DoWorkUntilDisconnect)
        Else
            m_objDoWorkThread = New Thread(AddressOf DoWork)
        End If
        m_objDoWorkThread.Name = "TCPSession Start"
        Try
            m_objDoWorkThread.Start()
        Catch ex As Exception
            m_objDoWorkThread = Nothing
        End Try

        If Not m_objDoWorkThread Is Nothing Then
            Return True
        Else
            Return False
        End If
    End Function
    Public ReadOnly Property ClientIP() As String
        Get
            Dim szIPAddress As String = "0.0.0.0"
            If Not m_objClient Is Nothing Then
                Try
                    szIPAddress = m_objClient.IPAddress
                Catch ex As Exception
                End Try
            End If
            Return szIPAddress
        End Get
    End Property
    ''' <summary>
    ''' Single-request mode. A GetClientPacket timeout (60 s with no new bytes) leaves the packet
    ''' incomplete but still connected, so the loop simply waits again. After the first complete
    ''' packet the session acknowledges it and exits.
    ''' </summary>
    Private Sub DoWork()
        m_lThreadID = Thread.CurrentThread.ManagedThreadId
        Dim tcpPacket As cGetClientPacketResult
        RaiseEvent Status(Me, New cSimpleTCPServer.TCPServerEventArgs(m_lThreadID, ClientIP, "New Client Connected: " & ClientIP, False, Nothing))
        Do While Not m_bEndSession
            tcpPacket = GetClientPacket(60)
            If tcpPacket.PacketComplete Then
                RaiseEvent OnPacketsRecieved(Me, New cSimpleTCPServer.TCPServerEventArgs(m_lThreadID, ClientIP, tcpPacket.DataString, False, tcpPacket.m_arrBytes))
                ' SendReply appends ChrW(10), so the peer receives two characters: Chr(6) followed
                ' by that terminator.
                SendReply(Chr(6), False)
                Exit Do
            End If
            If Not tcpPacket.m_bConnected Then
                Exit Do
            End If
        Loop
        ' Reached on every exit path, so OnDisconnect is always raised and the client closed once
        ' the loop ends.
        CloseConnection()
    End Sub
    Public Sub AbortSession()
        ' The worker thread ends the session and closes the connection itself.
        m_bEndSession = True
    End Sub
    ''' <summary>
    ''' Multi-message mode: each packet is raised to handlers, and a handler can put text in
    ''' ReplyData on the event args to have it sent back. A packet whose decoded text is exactly
    ''' "DISCONNECT" ends the session without being raised.
    ''' </summary>
    Private Sub DoWorkUntilDisconnect()
        m_lThreadID = Thread.CurrentThread.ManagedThreadId
        Dim tcpPacket As cGetClientPacketResult
        RaiseEvent Status(Me, New cSimpleTCPServer.TCPServerEventArgs(m_lThreadID, ClientIP, "New Client Connected: " & ClientIP, False, Nothing))
        ' CloseConnection leaves this flag True, so it must be cleared here or the loop would
        ' never run.
        m_bCloseConnection = False
        Do While Not m_bCloseConnection
            tcpPacket = GetClientPacket(60)
            If tcpPacket.PacketComplete Then
                ' Built before the event so that handlers write ReplyData into this same instance,
                ' which is then read back below.
                Dim CurEvent As New cSimpleTCPServer.TCPServerEventArgs(m_lThreadID, ClientIP, tcpPacket.DataString, False, tcpPacket.m_arrBytes)
                If tcpPacket.DataString = "DISCONNECT" Then
                    m_bCloseConnection = True
                Else
                    RaiseEvent OnPacketsRecieved(Me, CurEvent)
                    ' An empty ReplyData means no reply is sent for this packet.
                    If CurEvent.ReplyData.Length > 0 Then
                        SendReply(CurEvent.ReplyData, False)
                    End If
                End If
            End If
            ' Any one of the three conditions (the DISCONNECT text, an end request, or a lost
            ' connection) ends the loop after the current packet has been handled.
            If m_bEndSession Then m_bCloseConnection = True
            If Not tcpPacket.m_bConnected Then
                m_bCloseConnection = True
            End If
            If m_bCloseConnection Then Exit Do
        Loop
        CloseConnection()
    End Sub
    Private Sub CloseConnection()
        RaiseEvent OnDisconnect(Me, New cSimpleTCPServer.TCPServerEventArgs(m_lThreadID, ClientIP, "Disconnect: " & ClientIP, False, Nothing))
        m_bCloseConnection = True
        If Not m_objClient Is Nothing Then
            m_objClient.Close()
            m_objClient = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Success means Send reported exactly the byte count of the terminated text in the session
    ''' encoding. For example, "OK" under UTF8 becomes "OK" plus ChrW(10), 3 bytes, so Send must
    ''' return 3. eUTF8 counts with UTF8; every other setting counts with Encoding.Default. With
    ''' bWaitForACK it then waits up to 60 for one delimited packet and returns True only if that
    ''' packet is exactly ChrW(6).
    ''' </summary>
    Function SendReply(ByVal szData As String, ByVal bWaitForACK As Boolean) As Boolean
        szData &= ChrW(10)
        If m_objClient.Send(szData) = If(m_eEncoding = cSimpleTCPServer.eEncodingMethod.eUTF8, System.Text.Encoding.UTF8, System.Text.Encoding.Default).GetByteCount(szData) Then
            If bWaitForACK Then
                Dim szReply As String = m_objClient.GetPacket(60, StartMarker, EndMarker).Data
                If szReply = ChrW(6) Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return True
            End If
        Else
            ' szData.Length counts characters, including the appended terminator, not encoded
            ' bytes.
            RaiseEvent Status(Me, New cSimpleTCPServer.TCPServerEventArgs(m_lThreadID, ClientIP, "FAILED TO SEND " & szData.Length & " Bytes", True, Nothing))
            Return False
        End If
    End Function
    Private ReadOnly Property BytesAvailable() As Integer
        Get
            Dim iBytesAvailable As Integer = 0
            If Not m_objClient Is Nothing Then
                iBytesAvailable = m_objClient.Available
            End If
            Return iBytesAvailable
        End Get
    End Property
    ''' <summary>
    ''' Any exception from ConnectedWithPoll gives False. This includes the NullReferenceException
    ''' raised once CloseConnection has set m_objClient to Nothing.
    ''' </summary>
    Public ReadOnly Property IsConnected() As Boolean
        Get
            Dim bReturnVal As Boolean = False
            Try
                bReturnVal = m_objClient.ConnectedWithPoll
            Catch ex As Exception
                Return False
            End Try

            Return bReturnVal
        End Get
    End Property
    ''' <summary>
    ''' Holds the state of one GetClientPacket call: received bytes accumulate in m_arrBytes, the
    ''' marker positions are located within them, and the message between the markers is decoded
    ''' into DataString.
    ''' </summary>
    Private Class cGetClientPacketResult
        Public m_bError As Boolean
        Public m_szError As String
        ''' <summary>
        ''' Set by GetClientPacket; a False value tells both worker loops to close the session.
        ''' </summary>
        Public m_bConnected As Boolean
        Private m_szData As String
        ''' <summary>
        ''' Holds every byte received so far, including the markers and anything past the end
        ''' marker; it grows only through AddData.
        ''' </summary>
        Public m_arrBytes() As Byte
        Public m_dValue As Double
        Public Enum eTransType
            Sale
            refund
            Void
            Duplicate
            CashAdvance
            PWCB
            PreAuth
            Completion
            VerifyCardHolder
            VerifyAccount
            Reversal
            CancelCurrentTransaction
        End Enum
        Public m_eTransType As eTransType
        Public m_bPromptForCashBack As Boolean
        Public m_bPromptForGratuity As Boolean
        Public m_dCashBackValue As Double
        Public m_bCustomerNotPresent As Boolean
        Private m_bPrintEnabled As Boolean = True
        Private m_bPacketComplete As Boolean
        Private m_szCurrencyCode As String = "826"
        Private m_dPwcbValue As Double
        Private m_szTerminalID As String
        Public Enum eTerminalType As Integer
            Ingenico_CA_005 = 1
            Ingenico_CA_005_RemoteSettle = 2
            Ingenico_TLV_16 = 0
            Spire_EFT_16_1 = 3
        End Enum
        Private m_eTerminalType As eTerminalType
        Private m_szPortName As String


        Public Enum eGetReportType
            eBanking
            eEod
            eXbal
            eZbal
        End Enum
        Public Enum eJobCode
            eNone
            eSendTransaction
            eGetReport
            eCancelTrans
            eDISCONNECT
        End Enum
        Private m_eGetReportType As eGetReportType

        Private m_iEndMarker As Byte = 10
        Public Property EndMarker() As Byte
            Get
                Return m_iEndMarker
            End Get
            Set(ByVal Value As Byte)
                m_iEndMarker = Value
            End Set
        End Property
        Private m_iStartMarker As Byte = 0
        Public Property StartMarker() As Byte
            Get
                Return m_iStartMarker
            End Get
            Set(ByVal Value As Byte)
                m_iStartMarker = Value
            End Set
        End Property
        Private m_eEncoding As cSimpleTCPServer.eEncodingMethod = cSimpleTCPServer.eEncodingMethod.eASCii
        Public Property Encoding() As cSimpleTCPServer.eEncodingMethod
            Get
                Return m_eEncoding
            End Get
            Set(ByVal Value As cSimpleTCPServer.eEncodingMethod)
                m_eEncoding = Value
            End Set
        End Property
        ''' <summary>
        ''' Marker positions are cached across calls to PacketComplete: -1 means not yet found, and
        ''' once found a position is not searched for again as more bytes arrive. A start position
        ''' of -1 also makes the end search and the copy begin at index 0.
        ''' </summary>
        Private m_iStartMarkerPos As Integer = -1
        ''' <summary>
        ''' Friend so that GetClientPacket can pass the end marker's index to KeepBytesAfter.
        ''' </summary>
        Friend m_iEndMarkerPos As Integer = -1
        ''' <summary>
        ''' Never returns Nothing; unset data reads as String.Empty.
        ''' </summary>
        Public Property DataString() As String
            Get
                If m_szData Is Nothing Then
                    Return String.Empty
                Else
                    Return m_szData
                End If
            End Get
            Set(ByVal szData As String)
                m_szData = szData
            End Set
        End Property
        Public Property PrintEnabled() As Boolean
            Get
                Return m_bPrintEnabled
            End Get
            Set(ByVal Value As Boolean)
                m_bPrintEnabled = Value
            End Set
        End Property
        Public Property PortName() As String
            Get
                If m_szPortName Is Nothing Then
                    Return String.Empty
                Else
                    Return m_szPortName
                End If
            End Get
            Set(ByVal Value As String)
                m_szPortName = Value

            End Set
        End Property
        Public Property GetReportType() As eGetReportType
            Get
                Return m_eGetReportType
            End Get
            Set(ByVal Value As eGetReportType)
                m_eGetReportType = Value
            End Set
        End Property
        Public Property TerminalID() As String
            Get
                If m_szTerminalID Is Nothing Then Return String.Empty
                Return m_szTerminalID
            End Get
            Set(ByVal Value As String)
                m_szTerminalID = Value
            End Set
        End Property
        Public Property TerminalType() As eTerminalType
            Get
                Return m_eTerminalType
            End Get
            Set(ByVal Value As eTerminalType)
                m_eTerminalType = Value
            End Set
        End Property
        Public Property PwcbValue() As Double
            Get
                Return m_dPwcbValue
            End Get
            Set(ByVal Value As Double)
                m_dPwcbValue = Value
            End Set
        End Property
        Public Property CurrencyCode() As String
            Get
                If m_szCurrencyCode Is Nothing Then
                    Return String.Empty
                Else
                    Return m_szCurrencyCode
                End If
            End Get
            Set(ByVal Value As String)
                m_szCurrencyCode = Value
            End Set
        End Property
        Public Sub AddData(ByVal arrBytes() As Byte, ByVal lBytesToAdd As Integer)
            AddToArray(arrBytes, m_arrBytes, lBytesToAdd)
        End Sub
        ''' <summary>
        ''' Has side effects: every read clears m_szData, may fill in the cached marker positions,
        ''' and re-decodes the message. GetClientPacket reads it after each chunk, and the worker
        ''' loops read it again on the returned result.
        ''' </summary>
        Public ReadOnly Property PacketComplete() As Boolean
            Get
                m_szData = String.Empty
                If Not m_arrBytes Is Nothing AndAlso m_arrBytes.Length > 0 Then
                    If m_iStartMarker > 0 Then
                        If m_iStartMarkerPos = -1 Then
                            For x As Integer = 0 To m_arrBytes.Length - 1
                                If m_arrBytes(x) = m_iStartMarker Then
                                    m_iStartMarkerPos = x
                                    Exit For
                                End If
                            Next
                        End If
                    Else
                        ' With no start marker, -1 makes the end search and the copy below both
                        ' start at index 0.
                        m_iStartMarkerPos = -1
                    End If
                    If m_iEndMarker > 0 Then
                        If m_iEndMarkerPos = -1 Then
                            ' The end marker is searched only after the start position, so a byte
                            ' equal to the end marker that comes before the start marker is
                            ' ignored.
                            For x As Integer = m_iStartMarkerPos + 1 To m_arrBytes.Length - 1
                                If m_arrBytes(x) = m_iEndMarker Then
                                    m_iEndMarkerPos = x
                                    Exit For
                                End If
                            Next
                        End If
                    Else
                        ' With no end marker the position is meaningless; the branch below returns
                        ' the whole buffer instead.
                        m_iEndMarkerPos = 0
                    End If

                    If m_iEndMarker > 0 Then
                        If m_iEndMarkerPos > 0 Then

                            ' Worked example with start marker 2 and end marker 10 on bytes
                            ' [2,65,66,10]: the start is at 0 and the end at 3. lDataLength =
                            ' 3-1-1 = 1, so arrMessage has two elements and the bytes at indexes 1
                            ' and 2 are copied, giving "AB". Without a start marker, [65,66,10]
                            ' gives end 2, lDataLength = 2-1-0 = 1, and the same "AB".
                            Dim lDataLength As Integer = m_iEndMarkerPos - 1 - (m_iStartMarkerPos + 1)
                            Dim arrMessage(lDataLength) As Byte
                            Array.Copy(m_arrBytes, m_iStartMarkerPos + 1, arrMessage, 0, lDataLength + 1)
                            m_szData = ConvertByteArrayToString(arrMessage)
                            Return True
                        End If
                    Else
                        ' With no end marker, any non-empty buffer counts as complete at once and
                        ' everything received so far is decoded.
                        m_szData = ConvertByteArrayToString(m_arrBytes)
                        Return True
                    End If

                End If
                ' Reached when nothing has been received yet or the end marker has not arrived.
                Return False
            End Get
        End Property
        ''' <summary>
        ''' eASCii tries code page 858 and falls back to Encoding.Default if GetEncoding throws;
        ''' eUTF8 uses UTF8; any other value uses Default. A Nothing array gives String.Empty.
        ''' </summary>
        Private Function ConvertByteArrayToString(ByVal arrBytes() As Byte) As String
            If Not arrBytes Is Nothing Then
                Dim objEncoder As System.Text.Encoding
                Select Case m_eEncoding
                    Case cSimpleTCPServer.eEncodingMethod.eASCii
                        Try
                            objEncoder = System.Text.Encoding.GetEncoding(858)
                        Catch ex As Exception
                            objEncoder = Nothing
                        End Try
                        If objEncoder Is Nothing Then
                            objEncoder = System.Text.Encoding.Default
                        End If

                    Case cSimpleTCPServer.eEncodingMethod.eUTF8
                        objEncoder = System.Text.Encoding.UTF8
                    Case Else
                        objEncoder = System.Text.Encoding.Default
                End Select
                If Not objEncoder Is Nothing Then
                    Return objEncoder.GetString(arrBytes, 0, arrBytes.Length)
                End If
            End If
            Return String.Empty
        End Function
        ''' <summary>
        ''' Grows arrMain with ReDim Preserve and copies the first lBytesToAdd bytes of arrToAdd
        ''' onto its end. For example, 4 existing bytes plus 3 added gives length 7, with the new
        ''' bytes at indexes 4 to 6. When arrMain is Nothing, lOldArrayLength stays 0 and the copy
        ''' starts at index 0.
        ''' </summary>
        Private Sub AddToArray(ByVal arrToAdd() As Byte, ByRef arrMain() As Byte, ByVal lBytesToAdd As Long)
            Dim lOldArrayLength As Long
            If Not arrMain Is Nothing Then
                lOldArrayLength = arrMain.Length
                ReDim Preserve arrMain(lOldArrayLength + lBytesToAdd - 1)
            Else
                ReDim arrMain(lBytesToAdd - 1)
            End If
            Array.Copy(arrToAdd, 0, arrMain, lOldArrayLength, lBytesToAdd)
        End Sub
    End Class
    ''' <summary>
    ''' Each outer pass checks the connection, polls Available every 10 ms until data arrives or the
    ''' timer expires, then receives one chunk and appends it. The call ends when PacketComplete
    ''' turns True, on a timeout, on disconnection, on an end request or when Receive throws. The
    ''' timer is restarted on every pass, so iTimeOutSecs limits the wait for each chunk rather than
    ''' for the whole packet.
    ''' </summary>
    Private Function GetClientPacket(ByVal iTimeOutSecs As Integer) As cGetClientPacketResult
        Dim tcpResult As New cGetClientPacketResult
        tcpResult.EndMarker = m_iEndMarker
        tcpResult.StartMarker = m_iStartMarker
        tcpResult.Encoding = m_eEncoding
        Dim lDataRead As Integer
        Dim timer As New EposDatabase.cTimer(0)
        Dim lTotalBytesRead As Long = 0


        ' A VB upper bound of 1024 gives 1025 bytes, the most that one Receive call can return
        ' here.
        Dim arrBuffer(1024) As Byte
        tcpResult.DataString = String.Empty
        tcpResult.m_szError = String.Empty
        Do
            tcpResult.m_bConnected = Me.IsConnected
            If Not tcpResult.m_bConnected Then
                RaiseEvent Status(Me, New cSimpleTCPServer.TCPServerEventArgs(m_lThreadID, ClientIP, "Client Disconnected In GetClientPacket (1)", True, Nothing))
                Return tcpResult
            End If
            ' Restarted on each pass so that every new chunk gets the full timeout.
            timer.TimeOutSeconds = iTimeOutSecs
            m_objClient.ReceiveTimeOut = 10
            lDataRead = -1

            arrBuffer.Initialize()
            ' Leaves when bytes are waiting or the timer is due; the checks inside return early on
            ' disconnection or an end request.
            Do Until lDataRead >= 1 OrElse timer.TimerNowDue
                lDataRead = Me.m_objClient.Available
                If lDataRead >= 1 Then Exit Do
                tcpResult.m_bConnected = Me.m_objClient.Connected
                If Not tcpResult.m_bConnected Then
                    RaiseEvent Status(Me, New cSimpleTCPServer.TCPServerEventArgs(m_lThreadID, ClientIP, "Client Disconnected In GetClientPacket (2)", True, Nothing))
                    Return tcpResult
                End If
                System.Threading.Thread.Sleep(10)
                If m_bEndSession Then
                    RaiseEvent Status(Me, New cSimpleTCPServer.TCPServerEventArgs(m_lThreadID, ClientIP, "Failed To Get Any Bytes - End Sessions", True, Nothing))
                    Return tcpResult
                End If
            Loop
            ' A timeout returns with PacketComplete False while m_bConnected is still True, which
            ' DoWork and DoWorkUntilDisconnect treat as a reason to wait again.
            If lDataRead < 1 Then
                RaiseEvent Status(Me, New cSimpleTCPServer.TCPServerEventArgs(m_lThreadID, ClientIP, "Failed To Get Bytes - TimeOut In GetClientPacket Total Bytes Read = " & lTotalBytesRead, True, Nothing))
                Return tcpResult
            Else
                arrBuffer.Initialize()
                Try
                    lDataRead = Me.m_objClient.Receive(arrBuffer)
                Catch ex As Exception
                    lDataRead = -1
                    ' A failed Receive leaves the loop with m_bError set; the result is returned
                    ' without further connection checks.
                    tcpResult.m_bError = True
                    Exit Do
                End Try
                If Not lDataRead = -1 Then
                    lTotalBytesRead += lDataRead
                    tcpResult.AddData(arrBuffer, lDataRead)
                    If tcpResult.PacketComplete Then
                        ' When an end marker is in use, the accumulated buffer and the end
                        ' marker's index are passed to the client's KeepBytesAfter before the
                        ' result is returned.
                        If m_iEndMarker > 0 Then m_objClient.KeepBytesAfter(tcpResult.m_arrBytes, tcpResult.m_iEndMarkerPos)
                        Exit Do
                    End If
                End If
            End If

        Loop
        Return tcpResult
    End Function

    ''' <summary>
    ''' Shares its flag with AbortSession, so setting it to True stops the worker the same way.
    ''' </summary>
    Public Property EndSession() As Boolean
        Get
            Return m_bEndSession
        End Get
        Set(ByVal bEndSession As Boolean)
            Me.m_bEndSession = bEndSession
        End Set
    End Property
    ''' <summary>
    ''' Filled with a new GUID in the constructor, giving each session a distinct Key.
    ''' </summary>
    Private m_szGUID As String = ""
    Public ReadOnly Property Key() As String
        Get
            Return m_szGUID
        End Get
    End Property
    ''' <summary>
    ''' objClient must not be Nothing, because its Encoding is set right away. The session stays
    ''' idle until Start is called.
    ''' </summary>
    Public Sub New(ByVal objClient As cSimpleTCPClient, ByVal eEncoding As cSimpleTCPServer.eEncodingMethod)
        m_objClient = objClient
        m_objClient.Encoding = eEncoding
        m_szGUID = System.Guid.NewGuid.ToString
        m_eEncoding = eEncoding
    End Sub
    ''' <summary>
    ''' Decides how SendReply counts bytes and is copied into each packet result, where it selects
    ''' the decoder.
    ''' </summary>
    Private m_eEncoding As cSimpleTCPServer.eEncodingMethod

End Class
