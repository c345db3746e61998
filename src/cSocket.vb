Option Explicit On
Imports System.Net
Imports System.Text
Imports System.Net.Sockets
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates

''' <summary>
''' Wraps one outbound TCP connection, optionally under TLS, and turns its byte stream into
''' marker-terminated packets. Connect resolves the host, connects, applies socket options and runs
''' SetupSSL. The Read methods then gather bytes through ReadBytes until an end-marker byte appears,
''' decoding them with the same encoding Send uses. Bytes that arrive after a marker are kept in
''' m_arrPending and handed out first on the next read, and Available counts them so the wait loops
''' see them. Failures come back as return values and GetLastError text, not exceptions.
''' </summary>
Public Class cSocket

    ''' <summary>
    ''' Result codes carried in cReadResult.m_eErrorCode. Read2 also reports an abort as eTimeOut,
    ''' and only GetLastError tells the two apart.
    ''' </summary>
    Public Enum eErrorCodes As Integer
        eNoError
        eDisconnected
        eTimeOut
    End Enum

    ''' <summary>
    ''' eSSL12 makes SetupSSL demand TLS 1.2. Any other value except eNONE lets AuthenticateAsClient
    ''' choose the protocols itself.
    ''' </summary>
    Public Enum eSSL As Integer
        eNONE
        eSSL1
        eSSL12
    End Enum

''' <summary>
''' Send and GetString both switch on this, so text is encoded and decoded the same way. eAscii
''' falls into their Case Else branches and uses Encoding.Default, not an ASCII encoder.
''' </summary>
Public Enum eEncodingMethod As Integer
        eAscii
        eUTF8
    End Enum

''' <summary>
''' Used for the connect timeout and, times 1000, for the socket send and receive timeouts. The Read
''' methods take their own timeout argument instead.
''' </summary>
Private m_iTimeOutSeconds As Integer = 3

Private m_objSocket As System.Net.Sockets.Socket = Nothing

''' <summary>
''' Set by AbortRead and polled by Read2, which clears it on entry, so only an abort issued while
''' Read2 is running has any effect.
''' </summary>
Private m_bAbortRead As Boolean = False

Private m_bIgnoreCertErrors As Boolean = False

''' <summary>
''' Applied to both the send and the receive buffer sizes in SetSocketOptions. The local read
''' buffers are sized separately at 60001 bytes.
''' </summary>
Private m_lRecieveBuffLen As Integer = 60000

Private m_objNetworkStream As NetworkStream = Nothing
''' <summary>
''' Bytes received after an end marker, or Nothing when there are none. ReadBytes hands them out
''' before touching the socket, Available adds their count, and Close discards them.
''' </summary>
Private m_arrPending() As Byte = Nothing
Private m_objSSLStream As SslStream = Nothing

''' <summary>
''' Filled only when Connect had to resolve a name through DNS. SetupSSL authenticates against it,
''' and ReConnect prefers it over Server.
''' </summary>
Private m_szHostName As String = String.Empty

Private m_szLastError As String
Private m_bIgnoreSSLErrors As Boolean
Private m_eEncoding As eEncodingMethod = eEncodingMethod.eAscii
''' <summary>
''' Must be set before Connect, because SetupSSL runs inside Connect, and ReadBytes and WriteBytes
''' choose between socket and SSL stream from this value.
''' </summary>
Private m_eSSLVer As eSSL

''' <summary>
''' Reconnect using existing conneciton detatails
''' </summary>
Public Function ReConnect() As Boolean

    ' Reconnecting by host name repeats the DNS lookup, so a changed address is picked up. When
    ' Connect was given a dotted IP, m_szHostName is empty and the stored Server text is used
    ' instead. Returns False without touching the socket when neither was ever set.
    Dim szServerIP As String = String.Empty

    szServerIP = Me.Server

    If m_szHostName.Length > 0 Then

        ReConnect = Me.Connect(m_szHostName, m_iPort)

    Else

        If szServerIP.Length > 0 Then
            ReConnect = Me.Connect(szServerIP, m_iPort)
        Else
            ReConnect = False
        End If

    End If

End Function

''' <summary>
''' Read bytes from socket
''' </summary>
Public Function ReadBytes(ByRef arrRecieveByteBuffer() As Byte) As Integer

' Returns the byte count, 0 when the stream reports end of data, or -1 with GetLastError set.
' Pending bytes are served alone, without reading the socket in the same call, so such a call
' yields at most what was left over from the previous packet.
Dim iBytesRead As Integer = 0

    If m_objSocket Is Nothing Then

        iBytesRead = -1
        m_szLastError = "NULL Socket"

    Else

        If m_arrPending IsNot Nothing Then

            'bytes kept from after the last packet come first
            Dim arrPending() As Byte = m_arrPending
            ' If the pending block is larger than the buffer, only its front part is copied. For
            ' example, 70000 pending bytes into a 60001-byte buffer copies 60001 and keeps the
            ' last 9999 for the next call.
            iBytesRead = Math.Min(arrPending.Length, arrRecieveByteBuffer.Length)
            Array.Copy(arrPending, arrRecieveByteBuffer, iBytesRead)
            ' Passing the last copied index keeps everything after it. When all pending bytes were
            ' copied, KeepBytesAfter leaves m_arrPending as Nothing.
            KeepBytesAfter(arrPending, iBytesRead - 1)

        ElseIf UseSSLVersion <> eSSL.eNONE Then

            If m_objSSLStream IsNot Nothing Then

                Try
                    iBytesRead = m_objSSLStream.Read(arrRecieveByteBuffer, 0, arrRecieveByteBuffer.Length)
                Catch ex As Exception
                    iBytesRead = -1
                    m_szLastError = ex.Message
                End Try

            Else
                iBytesRead = -1
                m_szLastError = "No SSL Stream"
            End If

        Else

            Try
                ' A blocking receive. It can wait up to the ReceiveTimeout set in SetSocketOptions
                ' and then throws, which is turned into -1.
                iBytesRead = m_objSocket.Receive(arrRecieveByteBuffer, 0, arrRecieveByteBuffer.Length, SocketFlags.None)
            Catch ex As Exception
                iBytesRead = -1
                m_szLastError = ex.Message
            End Try

        End If

    End If

    Return iBytesRead

End Function

''' <summary>
''' Keep the bytes after position iPos of arrBytes for the next read
''' </summary>
Private Sub KeepBytesAfter(ByVal arrBytes() As Byte, ByVal iPos As Integer)

    ' Cleared first so that a marker at the very last byte leaves no pending data.
    m_arrPending = Nothing

    If iPos < arrBytes.Length - 1 Then
        ' An upper bound of length - iPos - 2 gives length - iPos - 1 elements. With 10 bytes and
        ' iPos 3 that is six bytes, indices 4 to 9.
        ReDim m_arrPending(arrBytes.Length - iPos - 2)
        Array.Copy(arrBytes, iPos + 1, m_arrPending, 0, m_arrPending.Length)
    End If

End Sub

''' <summary>
''' Add bytes to array
''' </summary>
Private Sub AddToArray(ByVal arrToAdd() As Byte, ByRef arrMain() As Byte, ByVal lBytesToAdd As Long)

' Grows arrMain by lBytesToAdd and copies the first lBytesToAdd bytes of arrToAdd onto its end.
' lCurrentLength stays 0 when arrMain starts as Nothing, so the copy then starts at index 0.
' Example: 5 existing bytes plus 3 new ones give an 8-byte array with the new bytes at 5 to 7.
Dim lCurrentLength As Long

    If arrMain Is Nothing = False Then

        lCurrentLength = arrMain.Length
        ReDim Preserve arrMain(lCurrentLength + lBytesToAdd - 1)

    Else

        ReDim arrMain(lBytesToAdd - 1)

    End If

    'move new data into main byte array
    Array.Copy(arrToAdd, 0, arrMain, lCurrentLength, lBytesToAdd)

End Sub

''' <summary>
''' Read data from socket
''' </summary>
Public Function Read(ByVal iTimeOut As Integer, ByVal bEndMkr As Byte, ByVal szFieldSep As String) As cReadResult

' Gathers bytes until bEndMkr is seen and returns the text before it. The deadline is reset at the
' top of every pass, so iTimeOut limits each wait for new bytes, not the whole read. A timeout or
' disconnect returns what was gathered, decoded in m_szData, with m_bPacketComplete False and no
' field split. With bEndMkr 0 no marker is searched for, so the call always ends by timeout or
' disconnect.
Dim iBytesRead As Integer
Dim dtTimeOut As DateTime
Dim arrRecieveByteBuffer(60000) As Byte
Dim objReadResult As New cReadResult

    objReadResult.m_bPacketComplete = False
    objReadResult.m_arrBytes = Nothing
    objReadResult.m_szData = String.Empty
    objReadResult.m_eErrorCode = eErrorCodes.eNoError

    While True

        dtTimeOut = Now.AddSeconds(iTimeOut)

        If m_objSocket Is Nothing Then
            objReadResult.m_eErrorCode = eErrorCodes.eDisconnected
            m_szLastError = "No Socket"
            Return objReadResult
        End If

        'check socket is connected
        If Me.Connected = False Then
            objReadResult.m_eErrorCode = eErrorCodes.eDisconnected
            Return objReadResult
        End If

        ' Polls every 100 ms. Pending bytes from an earlier packet count through Available, so
        ' this loop ends at once when they exist.
        While Me.Available < 1

            If Me.Connected = False Then
                objReadResult.m_eErrorCode = eErrorCodes.eDisconnected
                m_szLastError = "Disconnected"
                Exit While
            End If

            If Now > dtTimeOut Then
                objReadResult.m_eErrorCode = eErrorCodes.eTimeOut
                m_szLastError = "TimeOut"
                Exit While
            End If

            If Me.Available < 1 Then
                Threading.Thread.Sleep(100)
            End If

        End While

        'check to see if we have an error and exit 
        If Me.Available < 1 Then
            ' A wait that ended without bytes always reports an error: a disconnect keeps
            ' eDisconnected, and anything else becomes eTimeOut.
            If objReadResult.m_eErrorCode = eErrorCodes.eNoError Then
                objReadResult.m_eErrorCode = eErrorCodes.eTimeOut
                m_szLastError = "TimeOut"
            End If
            Return objReadResult
        End If

        iBytesRead = -1
        arrRecieveByteBuffer.Initialize()

        ' A result of zero or -1 adds nothing, and the loop simply waits again.
        iBytesRead = Me.ReadBytes(arrRecieveByteBuffer)

        If iBytesRead > 0 Then

            AddToArray(arrRecieveByteBuffer, objReadResult.m_arrBytes, iBytesRead)

            Dim iChar As Integer = -1

            If bEndMkr > 0 Then
                ' The search restarts from index 0 of all gathered bytes after every receive, so
                ' the first marker anywhere in the data wins.
                For lCount As Integer = 0 To objReadResult.m_arrBytes.Length - 1
                    If objReadResult.m_arrBytes(lCount) = bEndMkr Then
                        iChar = lCount
                        Exit For
                    End If
                Next
            End If

            ' The count iChar excludes the marker itself. The bytes after it go to m_arrPending
            ' through KeepBytesAfter and start the next packet.
            If iChar <> -1 Then
                'we have the end marker so we have a complete packet. Remove end marker
                objReadResult.m_szData = GetString(objReadResult.m_arrBytes, 0, iChar)
                objReadResult.m_bPacketComplete = True
                KeepBytesAfter(objReadResult.m_arrBytes, iChar)
            Else
                ' m_szData is refreshed on every partial receive, so a caller that gets a timeout
                ' still sees the text decoded so far.
                objReadResult.m_szData = GetString(objReadResult.m_arrBytes, 0, objReadResult.m_arrBytes.Length)
            End If

            If objReadResult.m_bPacketComplete Then
                Exit While
            End If

        End If

    End While

    If szFieldSep.Length > 0 Then
        ' CChar takes only the first character of szFieldSep. This line is reached only for a
        ' complete packet, because every other exit returns from inside the loop.
        objReadResult.m_arrDataBits = objReadResult.m_szData.Split(CChar(szFieldSep))
    End If

    Return objReadResult

End Function

Public Property EncodingMethod() As eEncodingMethod
    Get
        Return m_eEncoding
    End Get
    Set(ByVal Value As eEncodingMethod)
        m_eEncoding = Value
    End Set
End Property

''' <summary>
''' Read data from socket
''' </summary>
Public Function Read(ByVal iTimeOut As Integer, ByVal bEndMkr As Byte, ByVal szFieldSep As String, ByVal bStartMarker As Byte) As cReadResult

' Same packet collection as the three-argument Read, with one extra step once the loop ends: a
' nonzero bStartMarker must be the first character of the packet text.
Dim iBytesRead As Integer
Dim dtTimeOut As DateTime
Dim arrRecieveByteBuffer(60000) As Byte
Dim objReadResult As New cReadResult

    objReadResult.m_bPacketComplete = False
    objReadResult.m_arrBytes = Nothing
    objReadResult.m_szData = String.Empty
    objReadResult.m_eErrorCode = eErrorCodes.eNoError

    While True

        dtTimeOut = Now.AddSeconds(iTimeOut)

        If m_objSocket Is Nothing Then
            objReadResult.m_eErrorCode = eErrorCodes.eDisconnected
            m_szLastError = "No Socket"
            Return objReadResult
        End If

        'check socket is connected
        If Me.Connected = False Then
            objReadResult.m_eErrorCode = eErrorCodes.eDisconnected
            Return objReadResult
        End If

        While Me.Available < 1

            If Me.Connected = False Then
                objReadResult.m_eErrorCode = eErrorCodes.eDisconnected
                m_szLastError = "Disconnected"
                Exit While
            End If

            If Now > dtTimeOut Then
                objReadResult.m_eErrorCode = eErrorCodes.eTimeOut
                m_szLastError = "TimeOut"
                Exit While
            End If

            If Me.Available < 1 Then
                Threading.Thread.Sleep(100)
            End If

        End While

        'check to see if we have an error and exit 
        If Me.Available < 1 Then
            If objReadResult.m_eErrorCode = eErrorCodes.eNoError Then
                objReadResult.m_eErrorCode = eErrorCodes.eTimeOut
                m_szLastError = "TimeOut"
            End If
            Return objReadResult
        End If

        iBytesRead = -1
        arrRecieveByteBuffer.Initialize()

        iBytesRead = Me.ReadBytes(arrRecieveByteBuffer)

        If iBytesRead > 0 Then

            AddToArray(arrRecieveByteBuffer, objReadResult.m_arrBytes, iBytesRead)

            Dim iChar As Integer = -1

            If bEndMkr > 0 Then
                For lCount As Integer = 0 To objReadResult.m_arrBytes.Length - 1
                    If objReadResult.m_arrBytes(lCount) = bEndMkr Then
                        iChar = lCount
                        Exit For
                    End If
                Next
            End If

            If iChar <> -1 Then
                'we have the end marker so we have a complete packet. Remove end marker
                objReadResult.m_szData = GetString(objReadResult.m_arrBytes, 0, iChar)
                objReadResult.m_bPacketComplete = True
                KeepBytesAfter(objReadResult.m_arrBytes, iChar)
            Else

                objReadResult.m_szData = GetString(objReadResult.m_arrBytes, 0, objReadResult.m_arrBytes.Length)
            End If

            If objReadResult.m_bPacketComplete Then
                Exit While
            End If

        End If

    End While

    If bStartMarker > 0 Then

        ' Mid from position 2 removes the start character. A packet that does not begin with it is
        ' discarded: m_szData becomes empty and m_bPacketComplete False. Its bytes are already
        ' consumed, so the next read starts after its end marker.
        If objReadResult.m_szData.StartsWith(Chr(bStartMarker)) Then
            objReadResult.m_szData = Mid(objReadResult.m_szData, 2)
        Else
            objReadResult.m_szData = String.Empty
            objReadResult.m_bPacketComplete = False
        End If

    End If

    If szFieldSep.Length > 0 Then
        objReadResult.m_arrDataBits = objReadResult.m_szData.Split(CChar(szFieldSep))
    End If

    Return objReadResult

End Function

Public Sub AbortRead()
    ' Only sets a flag. It takes effect when Read2 is running on another thread and next checks
    ' the flag, within about 30 ms when no data is flowing.
    m_bAbortRead = True
End Sub

''' <summary>
''' Unlike Read, the deadline is set once and pushed forward by iTimeOut only when bytes arrive, so
''' it measures inactivity. It uses ConnectedWithPoll, honours AbortRead, reads only when bytes are
''' available and sleeps 30 ms between empty polls. Every exit other than a complete packet leaves
''' with partial data and an error code. Start-marker checking and field splitting run only for a
''' complete packet.
''' </summary>
Public Function Read2(ByVal iTimeOut As Integer, ByVal bEndMkr As Byte, ByVal szFieldSep As String, ByVal bStartMarker As Byte) As cReadResult

Dim iBytesRead As Integer
Dim dtTimeOut As DateTime
Dim arrRecieveByteBuffer(60000) As Byte
Dim objReadResult As New cReadResult
Dim bFirstLoop As Boolean = True

    m_bAbortRead = False

    objReadResult.m_bPacketComplete = False
    objReadResult.m_arrBytes = Nothing
    objReadResult.m_szData = String.Empty
    objReadResult.m_eErrorCode = eErrorCodes.eNoError

    dtTimeOut = Now.AddSeconds(iTimeOut)

    While True

        If Now >= dtTimeOut Then
            objReadResult.m_eErrorCode = eErrorCodes.eTimeOut
            m_szLastError = "Timeout"
            Exit While
        End If

        If m_bAbortRead Then
            objReadResult.m_eErrorCode = eErrorCodes.eTimeOut
            m_szLastError = "Aborted"
            Exit While
        End If

        If m_objSocket Is Nothing Then
            objReadResult.m_eErrorCode = eErrorCodes.eDisconnected
            m_szLastError = "No Socket"
            Exit While
        End If

        'check socket is connected
        If Me.ConnectedWithPoll = False Then
            objReadResult.m_eErrorCode = eErrorCodes.eDisconnected
            m_szLastError = "Not Connected"
            Exit While
        End If

        iBytesRead = -1

        arrRecieveByteBuffer.Initialize()

        ' Both branches read only when Available reports bytes, so ReadBytes is not called on an
        ' idle socket.
        If bFirstLoop Then

            If Me.Available > 0 Then 'this is done as the first bytes can sometimes block the read call causing a socket error
                iBytesRead = Me.ReadBytes(arrRecieveByteBuffer)
            Else
                iBytesRead = 0
            End If
      
            bFirstLoop = False
        Else

            If Me.Available > 0 Then
                iBytesRead = Me.ReadBytes(arrRecieveByteBuffer)
            Else
                iBytesRead = 0
            End If
        End If

        If iBytesRead > 0 Then

            ' Example: with iTimeOut 5, bytes arriving every 4 seconds keep the read alive until a
            ' marker arrives, however long that takes.
            dtTimeOut = Now.AddSeconds(iTimeOut)

            AddToArray(arrRecieveByteBuffer, objReadResult.m_arrBytes, iBytesRead)

            Dim iChar As Integer = -1

            If bEndMkr > 0 Then
                For lCount As Integer = 0 To objReadResult.m_arrBytes.Length - 1
                    If objReadResult.m_arrBytes(lCount) = bEndMkr Then
                        iChar = lCount
                        Exit For
                    End If
                Next
            End If

            If iChar <> -1 Then
                'we have the end marker so we have a complete packet. Remove end marker
                objReadResult.m_szData = GetString(objReadResult.m_arrBytes, 0, iChar)
                objReadResult.m_bPacketComplete = True
                KeepBytesAfter(objReadResult.m_arrBytes, iChar)
            Else

                objReadResult.m_szData = GetString(objReadResult.m_arrBytes, 0, objReadResult.m_arrBytes.Length)
            End If

            If objReadResult.m_bPacketComplete Then

                If bStartMarker > 0 Then
                    If objReadResult.m_szData.StartsWith(Chr(bStartMarker)) Then
                        objReadResult.m_szData = Mid(objReadResult.m_szData, 2)
                    Else
                        objReadResult.m_szData = String.Empty
                        objReadResult.m_bPacketComplete = False
                    End If
                End If

                If szFieldSep.Length > 0 Then
                    objReadResult.m_arrDataBits = objReadResult.m_szData.Split(CChar(szFieldSep))
                End If

                Exit While

            End If

        Else

            Threading.Thread.Sleep(30)
        End If

    End While

    Return objReadResult

End Function

''' <summary>
''' Text is turned into bytes with the encoding chosen by EncodingMethod, matching how GetString
''' decodes received data.
''' </summary>
Public Function Send(ByVal szData As String) As Boolean

Dim arrBytes() As Byte

    arrBytes = ConvertStringToByteArray(szData)
    Return WriteBytes(arrBytes)

End Function

''' <summary>
''' Sends the bytes unchanged. Neither overload appends an end marker.
''' </summary>
Public Function Send(ByVal arrBytes() As Byte) As Boolean
    Return WriteBytes(arrBytes)
End Function

Private Function ConvertStringToByteArray(ByVal stringToConvert As String) As Byte()

    Select Case Me.m_eEncoding

        Case Is = eEncodingMethod.eUTF8

            Return System.Text.Encoding.UTF8.GetBytes(stringToConvert)

        Case Else

            Return System.Text.Encoding.Default.GetBytes(stringToConvert)

    End Select

End Function

''' <summary>
''' Decodes iCount bytes starting at iIndex. Read passes the marker index as the count so that the
''' marker byte is left out.
''' </summary>
Private Function GetString(ByVal arrBytes() As Byte, ByVal iIndex As Integer, ByVal iCount As Integer) As String

    Select Case Me.m_eEncoding

        Case Is = eEncodingMethod.eUTF8
            Return System.Text.Encoding.UTF8.GetString(arrBytes, iIndex, iCount)
        Case Else
            Return System.Text.Encoding.Default.GetString(arrBytes, iIndex, iCount)

    End Select

End Function

''' <summary>
''' Write bytes to socket
''' </summary>
Public Function WriteBytes(ByVal arrData() As Byte) As Boolean

' Returns True only when every byte was accepted. An exception, or a missing socket or SSL stream,
' closes the whole connection through Close. A short plain send returns False and leaves the
' socket open.
Dim iBytesSent As Integer = 0

    If m_objSocket Is Nothing Then
        iBytesSent = -1
        m_szLastError = "NULL Socket"
    Else

        If UseSSLVersion <> eSSL.eNONE Then

            If m_objSSLStream IsNot Nothing Then
                Try
                    m_objSSLStream.Write(arrData, 0, arrData.Length)
                    ' SslStream.Write returns nothing, so success is taken to mean the full length
                    ' was sent.
                    iBytesSent = arrData.Length
                Catch ex As Exception
                    m_szLastError = ex.Message
                    iBytesSent = -1
                End Try
            Else
                iBytesSent = -1
                m_szLastError = "No SSL Stream"
            End If
        Else

            Try
                iBytesSent = m_objSocket.Send(arrData, 0, arrData.Length, SocketFlags.None)
            Catch ex As Exception
                m_szLastError = ex.Message
                iBytesSent = -1
            End Try
        End If

    End If

    If iBytesSent = -1 Then
        Me.Close()
        Return False
    Else
        If iBytesSent = arrData.Length Then
            Return True
        Else
            m_szLastError = "Failed To Send All Data"
            Return False
        End If
    End If

End Function

''' <summary>
''' Sets socket options for a connected socket
''' </summary>
Private Sub SetSocketOptions(ByRef objSocket As System.Net.Sockets.Socket)

    ' Each option sits in its own empty Try, so one rejected option does not stop the rest.
    ' Timeouts are set in milliseconds: the default TimeOutSeconds of 3 gives 3000.
    Try
        objSocket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReceiveBuffer, m_lRecieveBuffLen)
    Catch ex As Exception
    End Try

    'Receive Timeout
    Try
        objSocket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReceiveTimeout, TimeOutSeconds * 1000)
    Catch ex As Exception
    End Try

    'SendTimeout
    Try
        objSocket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.SendTimeout, TimeOutSeconds * 1000)
    Catch ex As Exception
    End Try


    Try
        objSocket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.SendBuffer, m_lRecieveBuffLen)
    Catch ex As Exception
    End Try

    Try
        objSocket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.KeepAlive, True)
    Catch ex As Exception

    End Try

    ' Acts on the m_objSocket field, which is the same object Connect passes in. The result of
    ' SetKeepAlive is not checked.
    SetKeepAlive(m_objSocket, 1000, 1000)

End Sub

''' <summary>
''' Builds the 12-byte keep-alive structure for IOControl: three unsigned 32-bit values for on/off,
''' idle time and probe interval, both times in milliseconds. With 1000 and 1000, probes start after
''' one second idle and repeat every second. A zero for either time turns keep-alive off. Returns
''' False when IOControl throws.
''' </summary>
Private Function SetKeepAlive(ByRef tcpSocket As System.Net.Sockets.Socket, ByVal keepAliveTime As UInteger, ByVal keepAliveInterval As UInteger) As Boolean

Dim arrKeepAliveValues() As Byte = New Byte(11) {}
Dim iOnOff As UInteger = 1

    If (keepAliveTime = 0) Or (keepAliveInterval = 0) Then
        iOnOff = 0 'Used to turn KeepAlives Off
    End If

    Array.Copy(BitConverter.GetBytes(iOnOff), 0, arrKeepAliveValues, 0, 4)
    Array.Copy(BitConverter.GetBytes(keepAliveTime), 0, arrKeepAliveValues, 4, 4)
    Array.Copy(BitConverter.GetBytes(keepAliveInterval), 0, arrKeepAliveValues, 8, 4)

    Try
        Dim arrOutValue As Byte() = BitConverter.GetBytes(CUInt(0))
        tcpSocket.IOControl(IOControlCode.KeepAliveValues, arrKeepAliveValues, arrOutValue)
    Catch ex As Exception
        Return False
    End Try

    Return True

End Function

''' <summary>
''' Returns True for any certificate and any policy errors. SetupSSL passes it to SslStream only
''' when IgnoreSSLErrors is True, and certificate problems then do not fail AuthenticateAsClient.
''' </summary>
Public Function CertificateValidationCallback(ByVal sender As Object, ByVal certificate As X509Certificate, ByVal chain As X509Chain, ByVal sslPolicyErrors As SslPolicyErrors) As Boolean
    Return True
End Function

''' <summary>
''' Read by SetupSSL during Connect, so a change affects only the next connection.
''' </summary>
Public Property IgnoreSSLErrors() As Boolean
    Get
        Return m_bIgnoreSSLErrors
    End Get
    Set(ByVal Value As Boolean)
        m_bIgnoreSSLErrors = Value
    End Set
End Property


''' <summary>
''' This function sets up the NetworkStream And SSLStream objects So that they can be written to and
''' Read from as a standard stream, to achieve this we have to negotiate the certificate And set up the
''' authentication.
''' </summary>
Private Function SetupSSL() As Boolean

' Builds a NetworkStream over the connected socket and an SslStream over that, then runs the
' client handshake. With eNONE it just returns True. Existing streams are reused if present, so
' Close must have cleared them before a handshake on a new socket.
Dim bReturn As Boolean = False

    m_szLastError = String.Empty

    If UseSSLVersion <> eSSL.eNONE Then

        If m_objNetworkStream Is Nothing Then
            Try
                m_objNetworkStream = New NetworkStream(m_objSocket)
            Catch ex As Exception
                m_szLastError = ex.Message
                bReturn = False
            End Try
        End If

        ' When the NetworkStream could not be built, no SslStream is made and the function falls
        ' through with False.
        If m_objNetworkStream IsNot Nothing Then

            If m_objSSLStream Is Nothing Then
                Try

                    If Me.IgnoreSSLErrors Then
                        m_objSSLStream = New SslStream(m_objNetworkStream, False, AddressOf CertificateValidationCallback, Nothing)
                    Else
                        m_objSSLStream = New SslStream(m_objNetworkStream)
                    End If

                Catch ex As Exception
                    m_szLastError = ex.Message
                    bReturn = False
                End Try
            End If

        End If

        If m_objSSLStream IsNot Nothing Then

            bReturn = True

            Select Case Me.UseSSLVersion
                Case eSSL.eSSL12
                    Try
                        ' The last argument asks the handshake to check certificate revocation.
                        m_objSSLStream.AuthenticateAsClient(m_szHostName, Nothing, System.Security.Authentication.SslProtocols.Tls12, True)
                        m_szLastError = String.Empty
                        bReturn = True
                    Catch ex As Exception
                        m_szLastError = ex.Message
                        bReturn = False
                    End Try

                Case Else
                    Try
                        ' The target host is m_szHostName, which is empty when Connect received a
                        ' dotted IP.
                        m_objSSLStream.AuthenticateAsClient(m_szHostName)
                    Catch ex As Exception
                        m_szLastError = ex.Message
                        bReturn = False
                    End Try
            End Select

        End If

    Else
        bReturn = True
    End If

    Return bReturn

End Function

Public Property UseSSLVersion() As eSSL
    Get
        Return m_eSSLVer
    End Get
    Set(ByVal value As eSSL)
        m_eSSLVer = value
    End Set
End Property

''' <summary>
''' Never returns Nothing. The next failure overwrites the text, and SetupSSL clears it at its
''' start.
''' </summary>
Public ReadOnly Property GetLastError() As String
    Get
        If m_szLastError Is Nothing = True Then Return String.Empty
        Return m_szLastError
    End Get
End Property

Public Property TimeOutSeconds() As Integer
    Get
        Return m_iTimeOutSeconds
    End Get
    Set(ByVal value As Integer)
        m_iTimeOutSeconds = value
    End Set
End Property

Private m_iPort As Integer
''' <summary>
''' Set at the start of every Connect, even one that fails, so ReConnect can reuse it.
''' </summary>
Public ReadOnly Property Port() As Integer
    Get
        Return m_iPort
    End Get
End Property

Private m_szServer As String
''' <summary>
''' Holds the text last passed to Connect, host name or dotted IP, even if that connect failed.
''' </summary>
Public ReadOnly Property Server() As String
    Get
        If m_szServer Is Nothing Then Return String.Empty
        Return m_szServer
    End Get
End Property

''' <summary>
''' Set only after a fully successful Connect, TLS handshake included. Close does not clear it.
''' </summary>
Public ReadOnly Property ConnectedIP() As String
    Get
        Return m_szConnectedIP
    End Get
End Property

Private m_szConnectedIP As String = String.Empty

''' <summary>
''' Connect to socket
''' </summary>
Public Function Connect(ByVal szIPorHost As String, ByVal iPort As Integer) As Boolean

' Stores the target, chooses between a literal IP and DNS, closes any old socket and creates a new
' IPv4 TCP socket. It then connects with a timeout through cTCPTimeoutConnect, applies the options
' and runs SetupSSL. Success needs Connected to be True after the connect and SetupSSL to succeed.
' Any failure ends in Close, which leaves m_objSocket as Nothing.
Dim szIP As String = String.Empty
Dim bSuccess As Boolean = False

    m_iPort = iPort
    m_szServer = szIPorHost

    If szIPorHost Is Nothing Then
        m_szLastError = "No IP Address"
        Me.Close()
        Return False
    End If

    If szIPorHost.Length < 1 Then
        m_szLastError = "No IP Address"
        Me.Close()
        Return False
    End If

    Dim bDoResolve As Boolean = False
    Dim iCharPos As Integer = 0

    ' A string of at most 15 characters with exactly three dots is taken as an IPv4 literal and
    ' skips DNS. Anything longer, or with another dot count, is resolved. The characters between
    ' the dots are not checked.
    If szIPorHost.Length <= 15 Then

        'could be an IP
        For Each chChar As Char In szIPorHost
            If chChar = "." Then
                iCharPos = iCharPos + 1
            End If
        Next

        If iCharPos <> 3 Then
            bDoResolve = True
        End If

    Else
        bDoResolve = True
    End If

    If bDoResolve Then

        m_szHostName = szIPorHost

        Dim arrIPs() As IPAddress = Nothing

        Try
            arrIPs = Dns.GetHostAddresses(szIPorHost)
        Catch ex As Exception
            m_szLastError = ex.Message
        End Try

        If arrIPs Is Nothing = False Then
            ' Only the first IPv4 address is used, since the socket is created for InterNetwork. A
            ' name with only IPv6 addresses ends with "Failed To Get IP From Host".
            For Each objIP As IPAddress In arrIPs
                If objIP.AddressFamily = AddressFamily.InterNetwork Then
                    szIP = objIP.ToString
                    Exit For
                End If
            Next

        End If
    Else
        m_szHostName = String.Empty
        szIP = szIPorHost
    End If

    If szIP.Length > 0 Then

        If m_objSocket Is Nothing = False Then

            Me.Close()
        End If

        Try
            m_objSocket = New System.Net.Sockets.Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp)
        Catch ex As Exception
            m_szLastError = ex.Message
            m_objSocket = Nothing
        End Try

        If m_objSocket Is Nothing = False Then

            Try
                m_objSocket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.KeepAlive, True)
            Catch ex As Exception
            End Try


            Dim objTimeOutSocket As New cTCPTimeoutConnect(m_objSocket, Me.TimeOutSeconds, szIP, iPort)

            objTimeOutSocket.Connect()

            ' The timed connect is judged only by the socket's Connected state afterwards.
            If Connected Then

                Me.SetSocketOptions(m_objSocket)

                If Me.SetupSSL Then
                    m_szConnectedIP = szIP
                    bSuccess = True
                End If

            End If

        End If

    Else
        m_szLastError = "Failed To Get IP From Host"
    End If

    If bSuccess = False Then
        Me.Close()
    End If

    Connect = bSuccess

End Function


''' <summary>
''' Any exception, including one from a Nothing socket, becomes -1 with GetLastError set.
''' </summary>
Public Function RecieveFrom(ByVal buffer() As Byte, ByVal offset As Integer, ByVal size As Integer, ByVal socketFlags As Sockets.SocketFlags, ByRef remoteEP As EndPoint) As Integer

    Try
        Return m_objSocket.ReceiveFrom(buffer, offset, size, socketFlags, remoteEP)
    Catch ex As Exception
        m_szLastError = ex.Message
        Return -1
    End Try

End Function

''' <summary>
''' Hands the current socket and the timeout to cWaitBytes, then disposes it once Start returns,
''' ignoring any errors from Dispose.
''' </summary>
Public Sub WaitForBytes(ByVal iTimeOut As Integer, ByVal szAppPath As String)

Dim objWaitBytes As New cWaitBytes(szAppPath)

    objWaitBytes.Start(m_objSocket, iTimeOut)

    Try
        objWaitBytes.Dispose()
    Catch
    End Try

    objWaitBytes = Nothing

End Sub
''' <summary>
''' See how many bytes are available on the socket to be read
''' </summary>
Public ReadOnly Property Available() As Integer
    Get

    ' Includes m_arrPending so that callers waiting on this value see bytes left over from the
    ' previous packet. An exception from the socket reads as 0.
    Dim iTempAvail As Integer = 0

        If m_objSocket Is Nothing Then
            Return 0
        Else
            Try
                iTempAvail = m_objSocket.Available
                If m_arrPending IsNot Nothing Then iTempAvail = iTempAvail + m_arrPending.Length
            Catch ex As Exception
                iTempAvail = 0
            End Try
        End If

        Return iTempAvail

    End Get
End Property

''' <summary>
''' Uses the Socket.Poll function to check the state of the socket (See Socket.Poll)
''' </summary>
Public ReadOnly Property PollSocket(ByVal eMode As SelectMode) As Boolean
    Get

        If m_objSocket Is Nothing = False Then
            ' The first argument is in microseconds, so this waits at most 1 ms.
            Return m_objSocket.Poll(1000, eMode)
        End If

        Return False

    End Get
End Property

''' <summary>
''' Treats the socket as closed only when it is readable yet has zero bytes available, which is how
''' a closed peer shows up under Poll. Readable with data, or not readable, counts as connected. Any
''' exception also gives False, and on False the thread yields its time slice.
''' </summary>
Public Function ConnectedWithPoll() As Boolean

Dim bPollRead As Boolean
Dim bAvailable As Boolean
Dim bReturn As Boolean = False

    Try

        SyncLock (Me)

            If m_objSocket IsNot Nothing Then

                bPollRead = m_objSocket.Poll(1000, SelectMode.SelectRead) 'this avoids the problem with using Connected when Available > 0. Connected will report false, Available > 0 when the last frame is recieved and the stream is closed
                bAvailable = m_objSocket.Available = 0

                If bPollRead = True AndAlso bAvailable = True Then
                    bReturn = False
                Else
                    bReturn = True
                End If
            Else
                bReturn = False
            End If

        End SyncLock

    Catch ex As Exception
        bReturn = False
    End Try

    If bReturn = False Then
        Threading.Thread.Sleep(0)
    End If

    Return bReturn

End Function

''' <summary>
''' Checks socket connection status
''' </summary>
Public ReadOnly Property Connected() As Boolean
    Get

        ' Reflects Socket.Connected, which describes the state as of the last operation rather
        ' than probing the peer. Read uses this check, while Read2 uses ConnectedWithPoll.
        Dim bConnected As Boolean = False

        If m_objSocket Is Nothing = False Then

            Try
                bConnected = m_objSocket.Connected
            Catch ex As Exception
                bConnected = False
                m_szLastError = "Connection Error: " & ex.Message
            End Try

        End If

        Return bConnected

    End Get
End Property

''' <summary>
''' Tears down in order: pending bytes, NetworkStream, SslStream, then the socket, each in its own
''' Try so one failure does not stop the rest. Shutdown runs only while the socket is still
''' connected. Every step checks for Nothing, so a second call does nothing further.
''' </summary>
Public Sub Close()

    m_arrPending = Nothing

    If m_objNetworkStream IsNot Nothing Then
        Try
            m_objNetworkStream.Close()
            m_objNetworkStream.Dispose()
        Catch ex As Exception
        End Try
        m_objNetworkStream = Nothing
    End If

    If m_objSSLStream IsNot Nothing Then
        Try
            m_objSSLStream.Close()
        Catch ex As Exception
        End Try
        Try
            m_objSSLStream.Dispose()
        Catch ex As Exception
        End Try
        m_objSSLStream = Nothing
    End If

    If m_objSocket Is Nothing = False Then

        If Me.Connected Then
            Try
                m_objSocket.Shutdown(SocketShutdown.Both)
            Catch ex As Exception
            End Try
        End If

        Try
            m_objSocket.Close()
        Catch ex As Exception
        End Try

        m_objSocket = Nothing

    End If

End Sub

Public Sub New()

End Sub

''' <summary>
''' The outcome of one Read call: error code, raw bytes, decoded text, completion flag and the text
''' split into fields. The accessors below read fields by 1-based position and return empty or zero
''' instead of throwing.
''' </summary>
Public Class cReadResult

Public m_eErrorCode As eErrorCodes
Public m_arrBytes() As Byte
Public m_szData As String
Public m_bPacketComplete As Boolean
Public m_arrDataBits() As String

Public Sub New()

End Sub

''' <summary>
''' Builds a result from text directly. It splits on Chr(4), not on a caller-chosen separator, and
''' leaves the other fields untouched.
''' </summary>
Public Sub Init(ByVal szData As String)

    m_szData = szData

    If String.IsNullOrEmpty(m_szData) = False Then
        m_arrDataBits = m_szData.Split(Chr(4))
    End If

End Sub

Public ReadOnly Property DataString() As String
    Get
        If Not m_szData Is Nothing AndAlso m_szData.Length > 0 Then
            Return m_szData
        Else
            Return String.Empty
        End If
    End Get
End Property

''' <summary>
''' eTimeOut also covers an aborted Read2, so both show "Timeout" here.
''' </summary>
Public ReadOnly Property ErrorString() As String
    Get

        Select Case m_eErrorCode
            Case eErrorCodes.eDisconnected
                Return "Disconnected"
            Case eErrorCodes.eNoError
                Return String.Empty
            Case eErrorCodes.eTimeOut
                Return "Timeout"
            Case Else
                Return String.Empty
        End Select

    End Get
End Property

''' <summary>
''' get data string by position
''' </summary>
Public ReadOnly Property StringValue(ByVal iPos As Integer) As String
    Get

        ' iPos is 1-based, so iPos 1 reads element 0. A position past the end returns empty. An
        ' iPos of 0 or less passes the length test but throws on the index, which the empty Catch
        ' turns into an empty string.
        Dim szTemp As String = String.Empty

        If m_arrDataBits Is Nothing = False AndAlso m_arrDataBits.Length >= iPos Then

            Try
                If m_arrDataBits(iPos - 1).Length > 0 Then
                    szTemp = m_arrDataBits(iPos - 1)
                Else
                    szTemp = String.Empty
                End If
            Catch ex As Exception
            End Try
        End If

        Return szTemp

    End Get
End Property

''' <summary>
''' get data integer by position
''' </summary>
Public ReadOnly Property IntValue(ByVal iPos As Integer) As Integer
    Get

        ' CInt rounds non-integer text with banker's rounding, so "2.5" gives 2 and "3.5" gives 4.
        ' Non-numeric text throws and leaves 0.
        Dim iTemp As Integer = 0

        If m_arrDataBits Is Nothing = False AndAlso m_arrDataBits.Length >= iPos Then
            Try
                If m_arrDataBits(iPos - 1).Length > 0 Then
                    iTemp = CInt(m_arrDataBits(iPos - 1))
                Else
                    iTemp = 0
                End If
            Catch ex As Exception
            End Try
        End If

        Return iTemp
    End Get
End Property

''' <summary>
''' get data long by position
''' </summary>
Public ReadOnly Property LongValue(ByVal iPos As Integer) As Long
    Get

        ' Goes through StringValue, so a bad position gives empty text and therefore 0.
        Dim szValue As String = StringValue(iPos)
        Dim lTemp As Long = 0

        If szValue.Length > 0 Then
            Try
                lTemp = CLng(szValue)
            Catch ex As Exception
                lTemp = 0
            End Try
        End If

        Return lTemp

    End Get
End Property

''' <summary>
''' get data boolean by position
''' </summary>
Public ReadOnly Property BoolValue(ByVal iPos As Integer) As Boolean
    Get

        ' "1", "true" in any case and "y" in any case give True. Everything else, including "yes"
        ' and "0", gives False.
        Dim szValue As String = StringValue(iPos)
        Dim bTemp As Boolean = False

        If szValue.Length > 0 Then
            If szValue = "1" Then
                bTemp = True
            End If
            If szValue.ToUpper = "TRUE" Then
                bTemp = True
            End If
            If szValue.ToUpper = "Y" Then
                bTemp = True
            End If
        End If

        Return bTemp

    End Get
End Property

''' <summary>
''' get data double by position
''' </summary>
Public ReadOnly Property DoubleValue(ByVal iPos As Integer) As Double
    Get

        ' Val reads the leading numeric part with '.' as the decimal separator whatever the
        ' culture. So "12.5abc" gives 12.5, and text with no leading number gives 0.
        Dim szValue As String = StringValue(iPos)
        Dim dblTemp As Double = 0

        If szValue.Length > 0 Then
            Try
                dblTemp = Val(szValue)
            Catch ex As Exception
                dblTemp = 0
            End Try
        End If

        Return dblTemp

    End Get
End Property

End Class

End Class
