' Wraps a TcpClient for a line- or marker-framed text protocol. Connect starts an asynchronous
' connect and waits on an AutoResetEvent that the callback signals, giving up after a fixed
' timeout. Send encodes text and writes it. GetPacket reads into a cGetPacketResult until its
' start and end marker bytes frame a packet; bytes after the end marker are kept in m_arrPending,
' which the next Receive hands out first and Available counts. StartListening runs DoWork on its
' own thread, which repeats GetPacket and raises OnRecieveData for each complete packet, until
' Close clears m_bListening, drops pending bytes, closes the socket and raises OnDisconnect.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading


Public Class cSimpleTCPClient
    ''' <summary>
    ''' Replaced with a new TcpClient by Connect when its Client socket is Nothing, so a closed
    ''' instance can connect again.
    ''' </summary>
    Private m_objTCPClient As TcpClient
    ''' <summary>
    ''' Loop flag for DoWork: set by StartListening before the thread starts, cleared by Close.
    ''' </summary>
    Private m_bListening As Boolean
    ''' <summary>
    ''' Bytes received past the end marker of the last completed packet, or Nothing when there are
    ''' none.
    ''' </summary>
    Private m_arrPending() As Byte = Nothing

    ''' <summary>
    ''' Stored in cGetPacketResult.m_eErrorCode; eNone is the field's default, so a result that
    ''' reached its end marker keeps eNone.
    ''' </summary>
    Public Enum eErrorCode
        eNone = 0
        eTimeOut = 1
        eDisconnected = 2
    End Enum

    Public Event OnSendData(ByVal sender As Object, ByVal e As cSimpleTCPServer.TCPServerEventArgs)
    Public Event OnRecieveData(ByVal sender As Object, ByVal e As cSimpleTCPServer.TCPServerEventArgs)
    Public Event OnDisconnect(ByVal sender As Object, ByVal e As cSimpleTCPServer.TCPServerEventArgs)
    Public Event OnConnect(ByVal sender As Object, ByVal e As cSimpleTCPServer.TCPServerEventArgs)

    ''' <summary>
    ''' Used as the TcpClient's receive timeout in milliseconds, and by DoWork as GetPacket's
    ''' timeout in seconds; GetPacket sets it to 10, so later DoWork passes pass 10.
    ''' </summary>
    Private m_iReceiveTimeout As Integer = 30
    ''' <summary>
    ''' Set when Connect stops waiting, so a connect callback that runs late does not signal the
    ''' handle.
    ''' </summary>
    Private m_bTimeout As Boolean
    Private m_lPortNo As Long = 0
    Private m_bCheckConnectedWithPoll As Boolean
    Public Property SkipWaitBytes() As Boolean
        Get
            Return m_bSkipWaitBytes
        End Get
        Set(ByVal value As Boolean)
            m_bSkipWaitBytes = value
        End Set
    End Property
    Public Property CheckConnectedWithPoll() As Boolean
        Get
            Return m_bCheckConnectedWithPoll
        End Get
        Set(ByVal value As Boolean)
            m_bCheckConnectedWithPoll = value
        End Set
    End Property
    ''' <summary>
    ''' Created for each Connect call and closed and set to Nothing before Connect returns;
    ''' ConnectCompletedWithTimeout signals it.
    ''' </summary>
    Private m_objWaitHandle As AutoResetEvent
    ''' <summary>
    ''' Multiplied by 1000 for WaitOne, so Connect waits 5000 ms.
    ''' </summary>
    Private m_iConnectTimeoutSeconds As Integer = 5
    ''' <summary>
    ''' Wraps a TcpClient created elsewhere; PortNo stays 0 because Connect is never called for it.
    ''' </summary>
    Public Sub New(ByVal objClient As TcpClient)
        m_objTCPClient = objClient
        m_objTCPClient.ReceiveTimeout = m_iReceiveTimeout

    End Sub
    Public Sub New()
        m_objTCPClient = New TcpClient
        m_objTCPClient.ReceiveTimeout = m_iReceiveTimeout
    End Sub
    Public ReadOnly Property IPAddress() As String
        Get
            Dim szAddress As String = "0.0.0.0"
            If m_objTCPClient IsNot Nothing Then
                If m_objTCPClient.Client IsNot Nothing Then
                    Try
                        szAddress = m_objTCPClient.Client.RemoteEndPoint.ToString
                    Catch ex As Exception

                    End Try
                End If
            End If
            Return szAddress
        End Get
    End Property
    ''' <summary>
    ''' On success m_bError is False and m_szError stays Nothing; otherwise m_szError holds the step
    ''' that failed.
    ''' </summary>
    Public Class ConnectResult
        Public m_bError As Boolean
        Public m_szError As String
    End Class
    ''' <summary>
    ''' Connects with a timeout: BeginConnect starts the attempt, WaitOne blocks until the callback
    ''' signals or the timeout passes, and the socket's Connected state then decides the result.
    ''' Every error path calls Close, which also raises OnDisconnect.
    ''' </summary>
    Public Function Connect(ByVal szIPAddress As String, ByVal iPort As Integer) As ConnectResult
        Dim connectionRequest As IAsyncResult = Nothing
        Dim objEndPoint As IPEndPoint = Nothing
        Dim objConnectResult As ConnectResult = New ConnectResult

        ' Reset for this attempt, so the flag from an earlier timed-out attempt does not stop the
        ' callback from signalling.
        m_bTimeout = False
        m_lPortNo = iPort

        If m_objWaitHandle Is Nothing Then
            m_objWaitHandle = New AutoResetEvent(False)
        End If


        ' A TcpClient whose Client is Nothing cannot connect, so a new one is made with the same
        ' receive timeout.
        If (m_objTCPClient.Client Is Nothing) Then
            Me.m_objTCPClient.Close()
            Me.m_objTCPClient = Nothing
            Me.m_objTCPClient = New TcpClient
            m_objTCPClient.ReceiveTimeout = m_iReceiveTimeout
        End If

        'if not the session is lost 
        If (Not (m_objTCPClient.Client Is Nothing)) Then
            'Get the Ip and port number (broken out so we can log the error if it is encountered)
            Try
                ' IPAddress.Parse takes only a literal address, not a host name. System.Net is
                ' written out because this class has its own IPAddress property.
                objEndPoint = New IPEndPoint(System.Net.IPAddress.Parse(szIPAddress), iPort)
            Catch ex As Exception
                objEndPoint = Nothing
                objConnectResult.m_bError = True
                objConnectResult.m_szError = "Failed To Parse IP: " & ex.Message
            End Try
            If Not objEndPoint Is Nothing Then
                Try
                    ' The socket travels as the async state, so the callback can call EndConnect
                    ' on it.
                    connectionRequest = Me.m_objTCPClient.Client.BeginConnect(objEndPoint, AddressOf ConnectCompletedWithTimeout, Me.m_objTCPClient.Client)
                Catch ex As Exception
                    objConnectResult.m_bError = True
                    objConnectResult.m_szError = "BeginConnect Error: " & ex.Message
                End Try
                If Not connectionRequest Is Nothing Then
                    Try
                        ' WaitOne returns False when the 5000 ms pass without a signal, which
                        ' becomes the error flag.
                        objConnectResult.m_bError = Not (m_objWaitHandle.WaitOne(m_iConnectTimeoutSeconds * 1000, False))
                    Catch ex As Exception
                        objConnectResult.m_bError = True
                        objConnectResult.m_szError = "WaitOne Error: " & ex.Message
                    End Try
                    If Not objConnectResult.m_bError Then
                        'Set is happening but we have to give it time to be called in the timed out proc (when adding delay it never
                        'times out as Set is called.
                        Thread.Sleep(20)
                    Else
                        objConnectResult.m_szError = "TimeOut Waiting For Connecton"
                        ' Set after the wait has failed, so a callback that arrives later leaves
                        ' the handle alone.
                        m_bTimeout = True
                    End If
                End If
            End If
        End If
        ' Closed after every attempt; a callback that then calls Set on it has its exception
        ' swallowed.
        If Not m_objWaitHandle Is Nothing Then
            Try
                m_objWaitHandle.Close()
            Catch ex As Exception
                objConnectResult.m_szError = "CloseHandle Error: " & ex.Message
            End Try
            m_objWaitHandle = Nothing
        End If
        ' The callback signals whether or not the connect succeeded, so a signalled wait still
        ' needs the Connected check.
        If Not objConnectResult.m_bError Then
            'Do any checks here and return false if error

            If Not m_objTCPClient Is Nothing Then
                If Not m_objTCPClient.Client Is Nothing Then
                    If m_objTCPClient.Client.Connected Then
                        'Raise connected
                        RaiseEvent OnConnect(Me, New cSimpleTCPServer.TCPServerEventArgs(Thread.CurrentThread.ManagedThreadId, szIPAddress, "Connected", False, Nothing))

                    Else
                        'This error was causing an error and closing the calling form becuse invoke called on 
                        'a window that was not visible. Just ignore for now as may be doenheavy rejister check
                        'One connect call back can cause the InvokeError to fire. We have circumvented this by
                        'marking that the logError message is being processed, but event so if we get two corresponding
                        'Errors in quick succession (which we do), then the loop stops.
                        objConnectResult.m_bError = True
                        objConnectResult.m_szError = "Failed To Connect To " & szIPAddress & ":" & iPort
                        ' Close raises OnDisconnect, so a failed connect also raises that event.
                        Close()
                    End If
                End If
            End If
        Else
            ' Reached on parse, BeginConnect, WaitOne or timeout errors; Close raises OnDisconnect
            ' here as well.
            Close()
        End If
        Return objConnectResult
    End Function
    ''' <summary>
    ''' Connect callback on an I/O thread: it finishes the connect with EndConnect, swallowing its
    ''' exceptions, and only signals Connect's wait; Connect judges success from the socket itself.
    ''' </summary>
    Protected Sub ConnectCompletedWithTimeout(ByVal objResult As IAsyncResult)
        Dim bConnected As Boolean = False
        Try
            Dim objSocket As Socket = objResult.AsyncState
            If Not objSocket Is Nothing Then
                Try
                    objSocket.EndConnect(objResult)
                Catch ex As Exception

                End Try
                Try
                    bConnected = objSocket.Connected
                Catch ex As Exception

                End Try
            End If
        Catch ex As Exception

        End Try
        ' When Connect has already timed out, nothing is signalled.
        If Not m_bTimeout Then
            If Not m_objWaitHandle Is Nothing Then
                Try
                    m_objWaitHandle.Set()
                Catch ex As Exception

                End Try
            End If
        End If
    End Sub

    ''' <summary>
    ''' Last port passed to Connect; 0 if Connect was never called.
    ''' </summary>
    Public ReadOnly Property PortNo() As Long
        Get
            Return m_lPortNo
        End Get
    End Property
    ''' <summary>
    ''' Reads until one framed packet is complete, the timer runs out, or the socket is seen as
    ''' disconnected; partial bytes from a timeout are not returned as Data.
    ''' </summary>
    Public Function GetPacket(ByVal iTimeOutSecs As Integer, ByVal bStartMarker As Byte, ByVal bEndMarker As Byte) As cGetPacketResult
        Dim objReply As New cGetPacketResult
        Dim lRecv As Integer
        Dim objTimer As New EposDatabase.cTimer(iTimeOutSecs)
        ' A VB bound of 1024 gives 1025 bytes per Receive.
        Dim arrWork() As Byte = New Byte(1024) {}


        ' A marker of 0 leaves the result's default (end 10, start 0), so passing 0 as end marker
        ' still frames on byte 10.
        If bStartMarker > 0 Then objReply.StartMarker = bStartMarker
        If bEndMarker > 0 Then objReply.EndMarker = bEndMarker

        ' The result decodes with the client's Encoding, so received text matches how this client
        ' was set.
        objReply.Encoding = Encoding
        objReply.m_szData = String.Empty
        objReply.RawData = String.Empty
        'This is called from the same thread so don't need to syncronise
        Do
            ' Connection checks run only when nothing is buffered, so pending or already-arrived
            ' bytes are still read after the peer has gone.
            If Available <= 0 Then
                If Not Connected Then
                    objReply.m_eErrorCode = eErrorCode.eDisconnected
                    Return objReply
                End If
                If CheckConnectedWithPoll AndAlso Not ConnectedWithPoll() Then
                    objReply.m_eErrorCode = eErrorCode.eDisconnected
                    Return objReply
                End If

            End If
            ' Skipping the wait re-arms the timer only after a pass that received bytes.
            If Not SkipWaitBytes OrElse lRecv > 0 Then objTimer.TimeOutSeconds = iTimeOutSecs
            arrWork.Initialize()
            lRecv = -1
            ' The socket timeout is 10 ms, so a blocking Receive returns quickly. This also
            ' changes m_iReceiveTimeout, which DoWork passes as GetPacket's timeout.
            ReceiveTimeOut = 10
            ' Skipping the wait goes straight to a blocking Receive bounded by the 10 ms socket
            ' timeout, until the timer is due.
            If SkipWaitBytes Then
                ' 1 only means "go on to Receive"; the actual count comes from Receive.
                If Not objTimer.TimerNowDue Then lRecv = 1
            Else
                ' Polls Available (socket bytes plus pending) every 10 ms until bytes arrive or
                ' the timer is due.
                Do Until lRecv >= 1 OrElse objTimer.TimerNowDue
                    lRecv = Available
                    If lRecv < 1 Then
                            If Not Connected Then
                                objReply.m_eErrorCode = eErrorCode.eDisconnected
                                Return objReply
                            End If
                        Thread.Sleep(10)
                    End If
            Loop
            End If
            If lRecv < 1 Then
                objReply.m_eErrorCode = eErrorCode.eTimeOut
                Return objReply
            End If
            arrWork.Initialize()
            Try
                ' Receive catches socket errors itself and returns -1, so a 10 ms timeout usually
                ' skips AddData and loops again rather than ending here.
                lRecv = Receive(arrWork)
            Catch ex As Exception
                lRecv = -1
                objReply.m_eErrorCode = eErrorCode.eTimeOut
                Exit Do
            End Try
            If lRecv <> -1 Then
                ' A return of 0 (peer closed) adds no bytes. PacketComplete rescans the whole
                ' buffer after every append.
                objReply.AddData(arrWork, lRecv)
                If objReply.PacketComplete Then
                    ' Example: buffer "OK" & LF & "NE" with end marker 10 gives end position 2, so
                    ' "NE" is kept for the next packet.
                    KeepBytesAfter(objReply.m_arrBytes, objReply.m_iEndMarkerPos)
                    Exit Do
                End If
            End If
        Loop
        Return objReply
    End Function
    ''' <summary>
    ''' Probes the socket instead of trusting Connected: Poll waits up to 1000 microseconds (1 ms),
    ''' and a socket that is readable with 0 bytes available has been closed by the peer. Exit Try
    ''' carries the result past End Try.
    ''' </summary>
    Public Function ConnectedWithPoll() As Boolean
        Dim bCheckedOK As Boolean = False
        Try
            If Not m_objTCPClient Is Nothing Then
                If Not m_objTCPClient.Client Is Nothing Then
                    If Not m_objTCPClient.Connected Then
                        Exit Try
                    End If
                    Dim bReadable As Boolean
                    Dim bNoBytesToRead As Boolean
                    ' SelectRead is True when data is waiting or when the connection has been
                    ' closed or reset.
                    bReadable = m_objTCPClient.Client.Poll(1000, SelectMode.SelectRead)
                    bNoBytesToRead = (m_objTCPClient.Client.Available = 0)
                    If bReadable Then
                        If bNoBytesToRead Then
                            'Connection has been closed
                            bCheckedOK = False
                            Exit Try
                        End If
                    End If
                    'Connection appears to be OK
                    bCheckedOK = True
                    Exit Try
                Else
                    Return False
                End If
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
        'This just makes sure the thread is given up (no discernable
        'delay) sp other thread can get on to the lock.
        If Not bCheckedOK Then
            Thread.Sleep(0)
        End If
        Return bCheckedOK
    End Function
    ''' <summary>
    ''' Socket.Connected reflects the last send or receive, so it can stay True after the peer has
    ''' gone until an I/O call fails; ConnectedWithPoll probes instead.
    ''' </summary>
    Public ReadOnly Property Connected() As Boolean
        Get
            Dim bConnected As Boolean = False
            Try
                If Not m_objTCPClient Is Nothing Then
                    If Not m_objTCPClient.Client Is Nothing Then
                        bConnected = m_objTCPClient.Client.Connected
                    End If
                End If
            Catch ex As Exception
                bConnected = False
            End Try
            Return bConnected
        End Get
    End Property
    Private Function ConvertStringToByteArray(stringToConvert As String) As Byte()
        Dim objEncoder As Text.Encoding
        ' eASCii and any other value use Encoding.Default, not an ASCII encoder; received text
        ' under eASCii is decoded with code page 858 instead.
        Select Case m_eEncoding
            Case cSimpleTCPServer.eEncodingMethod.eASCii
                objEncoder = System.Text.Encoding.Default
            Case cSimpleTCPServer.eEncodingMethod.eUTF8
                objEncoder = System.Text.Encoding.UTF8
            Case Else
                objEncoder = System.Text.Encoding.Default
        End Select
        If Not objEncoder Is Nothing Then
            Return objEncoder.GetBytes(stringToConvert)
        Else
            Return Nothing
        End If
    End Function
    ''' <summary>
    ''' Raises OnSendData before sending and again, with the error flag True, if the send throws.
    ''' Returns the bytes sent or -1; with no socket, the exception also gives -1.
    ''' </summary>
    Public Function Send(ByVal szData As String) As Integer
        ' Text is encoded as UTF-8 when Encoding says so, else with the system ANSI code page.
        Dim arrBytes() As Byte = ConvertStringToByteArray(szData)
        Dim lRecv As Integer
        RaiseEvent OnSendData(Me, New cSimpleTCPServer.TCPServerEventArgs(Thread.CurrentThread.ManagedThreadId, IPAddress, "Sending: " & szData, False, Nothing))
        Try
            lRecv = m_objTCPClient.Client.Send(arrBytes, 0, arrBytes.Length, SocketFlags.None)
        Catch ex As Exception
            lRecv = -1
            RaiseEvent OnSendData(Me, New cSimpleTCPServer.TCPServerEventArgs(Thread.CurrentThread.ManagedThreadId, IPAddress, "Failed To Send: " & szData & " Ex: " & ex.Message, True, Nothing))
        End Try
        Return lRecv
    End Function

    Private m_eEncoding As cSimpleTCPServer.eEncodingMethod = cSimpleTCPServer.eEncodingMethod.eASCii

    Public Property Encoding() As cSimpleTCPServer.eEncodingMethod
        Get
            Return m_eEncoding
        End Get
        Set(ByVal value As cSimpleTCPServer.eEncodingMethod)
            m_eEncoding = value
        End Set
    End Property

    ''' <summary>
    ''' Line feed, the byte that ends a packet unless changed.
    ''' </summary>
    Private m_iEndMarker As Byte = 10
    Public Property EndMarker() As Byte
        Get
            Return m_iEndMarker
        End Get
        Set(ByVal value As Byte)
            m_iEndMarker = value
        End Set
    End Property

    ''' <summary>
    ''' 0 means no start marker: the packet starts at the first byte.
    ''' </summary>
    Private m_iStartMarker As Byte = 0
    Public Property StartMarker() As Byte
        Get
            Return m_iStartMarker
        End Get
        Set(ByVal value As Byte)
            m_iStartMarker = value
        End Set
    End Property

    ''' <summary>
    ''' Send's return value is not checked, so after a failed send GetPacket still waits until its
    ''' timeout or a disconnect.
    ''' </summary>
    Public Function SendAndGetReply(ByVal szData As String, ByVal iTimeout As Integer) As cGetPacketResult
        Send(szData)
        Return GetPacket(iTimeout, StartMarker, EndMarker)
    End Function


    ''' <summary>
    ''' Holds one reply: every received byte, the cached marker positions, the decoded Data and
    ''' RawData, and the error code GetPacket set.
    ''' </summary>
    Public Class cGetPacketResult
        Public m_eErrorCode As eErrorCode
        Public m_szData As String = String.Empty
        Public ReadOnly Property ErrorMessage() As String
            Get
                Dim szError As String
                Select Case m_eErrorCode
                    Case eErrorCode.eDisconnected
                        szError = "Disconnected"
                    Case eErrorCode.eTimeOut
                        szError = "TimeOut"
                    Case eErrorCode.eNone
                        szError = ""
                    Case Else
                        szError = "Unknown Error"
                End Select
                Return szError
            End Get
        End Property

        Private m_iEndMarker As Byte = 10
        Public Property EndMarker() As Byte
            Get
                Return m_iEndMarker
            End Get
            Set(ByVal value As Byte)
                m_iEndMarker = value
            End Set
        End Property

        Private m_iStartMarker As Byte = 0
        Public Property StartMarker() As Byte
            Get
                Return m_iStartMarker
            End Get
            Set(ByVal value As Byte)
                m_iStartMarker = value
            End Set
        End Property
        ''' <summary>
        ''' Splits Data on Chr(4) with a 1-based field index. For Data "A" &amp; Chr(4) &amp; "B",
        ''' index 2 gives "B"; index 0 or 3 throws inside and gives an empty string.
        ''' </summary>
        Default Public ReadOnly Property ReplyString(ByVal iField As Integer) As String
            Get
                Dim szField As String = String.Empty
                Dim arrFields As String() = Data.Split(Chr(4))
                Try
                    szField = arrFields(iField - 1)
                Catch ex As Exception
                    szField = String.Empty
                End Try
                Return szField
            End Get
        End Property
        ''' <summary>
        ''' CDbl follows the current culture; an empty or non-numeric field gives 0.
        ''' </summary>
        Public ReadOnly Property ReplyDouble(ByVal iField As Integer) As Double
            Get
                Dim dblValue As Double = Nothing
                Try
                    dblValue = CDbl(Me.ReplyString(iField))
                Catch ex As Exception
                    dblValue = 0
                End Try
                Return dblValue
            End Get
        End Property

        ''' <summary>
        ''' Removes one trailing Chr(13) and stores the shortened text back into m_szData, so Data
        ''' also lacks it afterwards. A string that is only Chr(13) is kept, because the length must
        ''' be over 1.
        ''' </summary>
        Public ReadOnly Property DataNoCR() As String
            Get
                If m_szData IsNot Nothing Then
                    If m_szData.Length > 1 AndAlso m_szData.EndsWith(Chr(13)) Then
                        m_szData = Mid(m_szData, 1, m_szData.Length - 1)
                    End If
                    Return m_szData
                Else
                    Return String.Empty
                End If
            End Get
        End Property

        Public ReadOnly Property Data() As String
            Get
                If m_szData IsNot Nothing Then
                    Return m_szData
                Else
                    Return String.Empty
                End If
            End Get
        End Property
        Public Sub AddData(ByVal arrBytes() As Byte, ByVal lBytesToAdd As Integer)
            AddToArray(arrBytes, m_arrBytes, lBytesToAdd)
        End Sub
        ''' <summary>
        ''' Everything added so far, including markers and any bytes past the end marker; it only
        ''' grows, so cached positions stay valid.
        ''' </summary>
        Friend m_arrBytes As Byte()
        ''' <summary>
        ''' -1 until the start marker is found; once found it is not searched again.
        ''' </summary>
        Dim m_iStartMarkerPos As Integer = -1
        Friend m_iEndMarkerPos As Integer = -1
        ''' <summary>
        ''' Finds the start marker, then the first end marker after it, and fills Data with the
        ''' bytes between them. It clears m_szData first, so an incomplete packet reads as empty.
        ''' With EndMarker 0 it never reports complete, but Data then holds every byte so far.
        ''' </summary>
        Public ReadOnly Property PacketComplete() As Boolean
            Get
                m_szData = String.Empty
                If Not m_arrBytes Is Nothing AndAlso m_arrBytes.Length > 0 Then
                    If m_iStartMarker > 0 Then
                        If m_iStartMarkerPos = -1 Then
                            For lCount As Integer = 0 To m_arrBytes.Length - 1
                                If m_arrBytes(lCount) = m_iStartMarker Then
                                    m_iStartMarkerPos = lCount
                                    Exit For
                                End If
                            Next
                        End If
                    Else
                        m_iStartMarkerPos = 0
                    End If
                    If m_iEndMarker > 0 Then
                        If m_iEndMarkerPos = -1 Then
                            ' The search begins one past the start, so the end marker is never the
                            ' start byte itself, and with no start marker a byte at index 0 is
                            ' never taken as the end.
                            For lCount As Integer = m_iStartMarkerPos + 1 To m_arrBytes.Length - 1
                                If m_arrBytes(lCount) = m_iEndMarker Then
                                    m_iEndMarkerPos = lCount
                                    Exit For
                                End If
                            Next
                        End If
                    Else
                        m_iEndMarkerPos = 0
                    End If
                    If m_iEndMarker > 0 Then
                        ' If the start marker was never found, m_iStartMarkerPos is -1 and both
                        ' the search and iFrom begin at index 0.
                        If m_iEndMarkerPos > 0 Then
                            Dim iFrom As Integer
                            If m_iStartMarker > 0 Then
                                iFrom = m_iStartMarkerPos + 1
                            Else
                                iFrom = 0
                            End If
                            ' One less than the count, because New Byte(n) has n+1 elements.
                            ' Example: "OK" & LF with no start marker gives end 2, iFrom 0, value
                            ' 1, and two bytes "OK" are copied.
                            Dim lBytesToExtract As Integer = m_iEndMarkerPos - 1 - iFrom
                            Dim arrData As Byte() = New Byte(lBytesToExtract) {}
                            Array.Copy(m_arrBytes, iFrom, arrData, 0, lBytesToExtract + 1)
                            m_szData = ConvertByteArrayToString(arrData)
                            ' RawData keeps the whole buffer, markers and trailing bytes included.
                            m_szRawData = ConvertByteArrayToString(m_arrBytes)
                            Return True
                        End If
                    Else
                        m_szData = ConvertByteArrayToString(m_arrBytes)
                        m_szRawData = ConvertByteArrayToString(m_arrBytes)
                    End If
                End If
                Return False
            End Get
        End Property
        Private m_szRawData As String = String.Empty
        Public Property RawData() As String
            Get
                Return m_szRawData
            End Get
            Set(ByVal value As String)
                m_szRawData = value
            End Set
        End Property
        ''' <summary>
        ''' Nothing gives an empty string. Under eASCii, GetEncoding throws if code page 858 is
        ''' unavailable, and Encoding.Default is used instead.
        ''' </summary>
        Private Function ConvertByteArrayToString(arrBytes() As Byte) As String
            Dim objEncoder As Text.Encoding
            If Not arrBytes Is Nothing Then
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
                Else
                    Return String.Empty
                End If
            Else
                Return String.Empty
            End If
        End Function

        Public Property Encoding() As cSimpleTCPServer.eEncodingMethod
            Get
                Return m_eEncoding
            End Get
            Set(ByVal value As cSimpleTCPServer.eEncodingMethod)
                m_eEncoding = value
            End Set
        End Property

        Private m_eEncoding As cSimpleTCPServer.eEncodingMethod = cSimpleTCPServer.eEncodingMethod.eASCii
        ''' <summary>
        ''' ByRef lets the caller's field receive the grown array. Example: 5 existing bytes plus 3
        ''' gives ReDim upper bound 7, 8 elements, with the new bytes copied from index 5; from
        ''' Nothing, adding 0 bytes gives an empty array.
        ''' </summary>
        Private Sub AddToArray(ByVal arrToAdd As Byte(), ByRef arrMain As Byte(), ByVal lBytesToAdd As Long)
            Dim lBeforeSize As Long
            If arrMain IsNot Nothing Then
                lBeforeSize = arrMain.Length
                ReDim Preserve arrMain(lBeforeSize + lBytesToAdd - 1)
            Else
                arrMain = New Byte((lBytesToAdd) - 1) {}
            End If
            Array.Copy(arrToAdd, 0, arrMain, lBeforeSize, lBytesToAdd)
        End Sub
    End Class
    ''' <summary>
    ''' Milliseconds for the TcpClient; it is pushed to the client only when the value changes, and
    ''' errors from the client are ignored.
    ''' </summary>
    Public Property ReceiveTimeOut() As Integer
        Get
            Return m_iReceiveTimeout
        End Get
        Set(ByVal value As Integer)
            If m_iReceiveTimeout <> value Then
                m_iReceiveTimeout = value
                If m_objTCPClient IsNot Nothing Then
                    'Added try catch - not sure why - may not be connected buit may be worth changing
                    Try
                        m_objTCPClient.ReceiveTimeout = m_iReceiveTimeout
                    Catch ex As Exception

                    End Try
                End If
            End If
        End Set
    End Property
    ''' <summary>
    ''' Returns the count placed at the start of bytes: 0 when the peer closed, -1 on any socket
    ''' error including the receive timeout.
    ''' </summary>
    Public Function Receive(ByRef bytes() As Byte) As Integer
        Dim lRecv As Integer
        ' Bytes kept from after the last packet come first, and were reported when they arrived.
        If m_arrPending IsNot Nothing Then
            ' The local copy is needed because KeepBytesAfter replaces m_arrPending before copying
            ' from it.
            Dim arrPending() As Byte = m_arrPending
            ' Example: 1500 pending bytes into a 1025-byte buffer copies 1025 and keeps 475 in
            ' m_arrPending.
            lRecv = Math.Min(arrPending.Length, bytes.Length)
            Array.Copy(arrPending, bytes, lRecv)
            KeepBytesAfter(arrPending, lRecv - 1)
            Return lRecv
        End If
        Try
            lRecv = m_objTCPClient.Client.Receive(bytes, 0, bytes.Length, SocketFlags.None)
        Catch ex As Exception
            lRecv = -1
        End Try
        If lRecv > 0 Then
            ' Event text always uses Encoding.Default, whatever Encoding is set. The event gets
            ' the whole buffer, of which only the first lRecv bytes are new.
            Dim szRecv As String = Text.Encoding.Default.GetString(bytes, 0, lRecv)
            RaiseEvent OnRecieveData(Me, New cSimpleTCPServer.TCPServerEventArgs( _
                                     Thread.CurrentThread.ManagedThreadId, _
                                     IPAddress, _
                                     "Recv: " & szRecv, False, bytes))
        End If
        Return lRecv
    End Function

    ''' <summary>
    ''' Keeps the bytes after position iPos of arrBytes for the next Receive.
    ''' </summary>
    Friend Sub KeepBytesAfter(ByVal arrBytes() As Byte, ByVal iPos As Integer)
        ' Example: 5 bytes with iPos 2 gives ReDim bound 1, so the 2 bytes from index 3 are kept;
        ' an iPos at the last index leaves m_arrPending as Nothing.
        m_arrPending = Nothing
        If iPos < arrBytes.Length - 1 Then
            ReDim m_arrPending(arrBytes.Length - iPos - 2)
            Array.Copy(arrBytes, iPos + 1, m_arrPending, 0, m_arrPending.Length)
        End If
    End Sub

    ''' <summary>
    ''' Socket bytes plus pending bytes, so GetPacket sees kept data as available; any exception
    ''' gives 0.
    ''' </summary>
    Public ReadOnly Property Available() As Integer
        Get
            Dim iBytesAvailable As Integer = 0
            If Not m_objTCPClient Is Nothing Then
                If Not m_objTCPClient.Client Is Nothing Then
                    Try
                        iBytesAvailable = m_objTCPClient.Client.Available
                        If m_arrPending IsNot Nothing Then iBytesAvailable += m_arrPending.Length
                    Catch ex As Exception
                        iBytesAvailable = 0
                    End Try
                End If
            End If
            Return iBytesAvailable
        End Get
    End Property


    ''' <summary>
    ''' Safe to call repeatedly; each call raises OnDisconnect, even when already closed or never
    ''' connected.
    ''' </summary>
    Public Sub Close()
        ' Cleared first, so DoWork's loop ends even if aborting the thread fails.
        m_bListening = False
        m_arrPending = Nothing
        If Not m_objTCPClient Is Nothing Then
            Try
                m_objTCPClient.Close()
            Catch ex As Exception

            End Try
        End If
        If Not m_objDoWorkThread Is Nothing Then
            Try
                ' Exceptions from Abort are swallowed, whatever their cause.
                m_objDoWorkThread.Abort()
            Catch ex As Exception

            End Try
            m_objDoWorkThread = Nothing
        End If
        RaiseEvent OnDisconnect(Me, New cSimpleTCPServer.TCPServerEventArgs(Thread.CurrentThread.ManagedThreadId, IPAddress, "Disconnected", False, Nothing))
    End Sub

    ''' <summary>
    ''' Worker loop: each GetPacket result with eNone raises OnRecieveData with its Data and thread
    ''' id 0, while timeouts and disconnects are passed over and the loop tries again. Any exception
    ''' ends the loop silently.
    ''' </summary>
    Private Sub DoWork()
        Try
            Do While m_bListening

                ' m_iReceiveTimeout is taken as seconds here; after the first GetPacket it is 10.
                Dim objRecv As cGetPacketResult = GetPacket(m_iReceiveTimeout, Me.StartMarker, Me.EndMarker)
                If objRecv.m_eErrorCode = eErrorCode.eNone Then
                    Dim args As New cSimpleTCPServer.TCPServerEventArgs(0, IPAddress, objRecv.Data, False, Nothing)
                    RaiseEvent OnRecieveData(Me, args)
                End If
            Loop
        Catch ex As Exception

        End Try
    End Sub
    Private m_objDoWorkThread As Thread = Nothing
    Private m_bSkipWaitBytes As Boolean
    ''' <summary>
    ''' Creates and starts a new DoWork thread on each call and returns False only if Start throws.
    ''' </summary>
    Public Function StartListening() As Boolean
        m_objDoWorkThread = New Thread(AddressOf DoWork)
        m_objDoWorkThread.Name = "TCPSession Start"
        ' Set before Start so the new thread does not see False and exit at once.
        m_bListening = True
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


End Class
