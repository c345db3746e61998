Imports System.IO
Imports System.Net
Imports System.Net.Security
Imports System.Net.Sockets
Imports System.Security.Authentication
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Threading
Imports System.Threading.Tasks
Imports EposComms
Imports Xunit

Public Class SocketTests
    ''' <summary>
    ''' Set by Tls12WithSelfSignedCertificate before it starts the server task, and then read by
    ''' ServeTls on that task's thread.
    ''' </summary>
    Private m_objCert As X509Certificate2

    ''' <summary>
    ''' Port 0 lets the system pick a free loopback port, and PortOf reads that port back once the
    ''' listener has started.
    ''' </summary>
    Private Shared Function Listen() As TcpListener
        Dim objListener As New TcpListener(IPAddress.Loopback, 0)
        objListener.Start()
        Return objListener
    End Function

    Private Shared Function PortOf(ByVal objListener As TcpListener) As Integer
        Return CType(objListener.LocalEndpoint, IPEndPoint).Port
    End Function

    ''' <summary>
    ''' Loops because one Socket.Receive may return only part of the bytes asked for. It decodes
    ''' with Encoding.Default, the same encoding the tests use to send.
    ''' </summary>
    Private Shared Function Receive(ByVal objPeer As Socket, ByVal iCount As Integer) As String
        Dim arrBuff(iCount - 1) As Byte, iGot As Integer
        Do While iGot < iCount
            iGot += objPeer.Receive(arrBuff, iGot, iCount - iGot, SocketFlags.None)
        Loop
        Return Encoding.Default.GetString(arrBuff)
    End Function

    <Fact>
    Public Sub ConnectByHostSendAndReadFields()
        Dim objListener As TcpListener = Listen()
        Dim objSock As New cSocket
        ' The listener is already started, so Connect completes against its backlog before
        ' AcceptSocket is called.
        Assert.True(objSock.Connect("localhost", PortOf(objListener)))
        Using objPeer As Socket = objListener.AcceptSocket
            Assert.True(objSock.Send("hi|"))
            Assert.True(objSock.WriteBytes(New Byte() {65, 10}))
            ' Send and WriteBytes arrive in order on the one stream: "hi|" (3 bytes) + 65 ('A') +
            ' 10 (LF) makes the 5 bytes read here.
            Assert.Equal("hi|A" & vbLf, Receive(objPeer, 5))

            objPeer.Send(Encoding.Default.GetBytes("abc|12|9876543210|Y|2.5" & vbLf))
            ' The calls below show the argument layout: the second argument is the end byte (10 =
            ' LF here, 3 further on), the third is the field separator, and the optional fourth is
            ' a start byte. Fields count from 1, so field 6 of a 5-field packet comes back as "".
            Dim objRead As cSocket.cReadResult = objSock.Read(2, 10, "|")
            Assert.True(objRead.m_bPacketComplete)
            Assert.Equal("abc", objRead.StringValue(1))
            Assert.Equal(12, objRead.IntValue(2))
            ' 9876543210 is beyond the Int32 range, so this field can only be read through
            ' LongValue.
            Assert.Equal(9876543210L, objRead.LongValue(3))
            Assert.True(objRead.BoolValue(4))
            Assert.Equal(2.5, objRead.DoubleValue(5))
            Assert.Equal("", objRead.StringValue(6))

            objPeer.Send(New Byte() {2, 88, 3})
            ' Start byte 2 and end byte 3 frame 88 ('X'), so only "X" is returned.
            objRead = objSock.Read(2, 3, "", 2)
            Assert.True(objRead.m_bPacketComplete)
            Assert.Equal("X", objRead.DataString)
            objPeer.Send(New Byte() {89, 3})
            ' {89, 3} has an end byte but no start byte 2, so the packet is reported incomplete
            ' with empty data.
            objRead = objSock.Read(2, 3, "", 2)
            Assert.False(objRead.m_bPacketComplete)
            Assert.Equal("", objRead.DataString)
            ' No start marker (0): the data is kept whole.
            objPeer.Send(Encoding.Default.GetBytes("plain" & vbLf))
            Assert.Equal("plain", objSock.Read(2, 10, "", 0).DataString)
            ' Two packets in one read: the second is kept for the next read.
            objPeer.Send(Encoding.Default.GetBytes("one" & vbLf & "two" & vbLf))
            ' Read2 returns only "one"; the following Read still gets "two", so both read methods
            ' share the bytes kept back.
            Assert.Equal("one", objSock.Read2(2, 10, "", 0).DataString)
            Assert.Equal("two", objSock.Read(2, 10, "").DataString)
        End Using

        ' The peer was closed by the Using block, so ReConnect opens a new connection to the same
        ' host and port, which needs another AcceptSocket.
        Assert.True(objSock.ReConnect)
        Using objPeer As Socket = objListener.AcceptSocket
            objSock.Send("again")
            Assert.Equal("again", Receive(objPeer, 5))
        End Using
        ' ReConnect still knows the server once the socket is closed.
        objSock.Close()
        Assert.True(objSock.ReConnect)
        ' Accepting and closing just drains the connection that ReConnect queued.
        objListener.AcceptSocket.Close()
        ' After a connect by IP, ReConnect goes back to that IP, not to the host named before.
        Assert.False(objSock.Connect("nosuchhost.invalid", PortOf(objListener)))
        Assert.True(objSock.Connect("127.0.0.1", PortOf(objListener)))
        Assert.True(objSock.ReConnect)
        objSock.Close()
        objListener.Stop()
    End Sub

    <Fact>
    Public Sub Read2WaitForBytesPollAndClose()
        Dim objListener As TcpListener = Listen()
        Dim objSock As New cSocket
        Assert.True(objSock.Connect("127.0.0.1", PortOf(objListener)))
        Dim objPeer As Socket = objListener.AcceptSocket
        ' Stopping the listener leaves the accepted peer open. It is also why the final ReConnect
        ' in this test fails.
        objListener.Stop()

        ' Nothing has been sent, so a wait of 1 ends in eTimeOut with the text "Timeout".
        Assert.Equal(cSocket.eErrorCodes.eTimeOut, objSock.Read2(1, 10, "", 0).m_eErrorCode)
        Assert.Equal("Timeout", objSock.GetLastError)
        Dim dtStart As Date = Now
        ' AbortLater calls AbortRead after 200 ms on another thread. The 20-second read must end
        ' early: the code is still eTimeOut, but the text becomes "Aborted".
        Call New Thread(AddressOf AbortLater).Start(objSock)
        Assert.Equal(cSocket.eErrorCodes.eTimeOut, objSock.Read2(20, 10, "", 0).m_eErrorCode)
        Assert.Equal("Aborted", objSock.GetLastError)
        Assert.True(Now < dtStart.AddSeconds(5))

        ' Start byte 2, "OK", then end byte 10, as read by Read2 with end 10 and start 2.
        objPeer.Send(New Byte() {2, 79, 75, 10})
        Dim objRead As cSocket.cReadResult = objSock.Read2(2, 10, "", 2)
        Assert.True(objRead.m_bPacketComplete)
        Assert.Equal("OK", objRead.DataString)

        dtStart = Now
        ' Nothing is pending, so WaitForBytes(1, ...) runs its full limit; the check of at least
        ' 900 ms shows the wait is not skipped.
        objSock.WaitForBytes(1, TestMaster.NewFolder)
        Assert.True(Now >= dtStart.AddMilliseconds(900))
        ' SendLater sends 3 bytes after 200 ms, so the 10-second wait must return well inside 5 s.
        Call New Thread(AddressOf SendLater).Start(objPeer)
        objSock.WaitForBytes(10, TestMaster.NewFolder)
        Assert.True(Now < dtStart.AddSeconds(5))
        Dim arrBuff(9) As Byte
        Assert.Equal(3, objSock.ReadBytes(arrBuff))
        Assert.Equal(3, arrBuff(2))
        objPeer.Send(New Byte() {7})
        objSock.WaitForBytes(5, TestMaster.NewFolder)
        Dim objFrom As EndPoint = New IPEndPoint(IPAddress.Any, 0)
        ' The single byte 7 sent above is the only data pending, so exactly 1 byte comes back.
        Assert.Equal(1, objSock.RecieveFrom(arrBuff, 0, 10, SocketFlags.None, objFrom))
        Assert.Equal(7, arrBuff(0))

        Assert.True(objSock.ConnectedWithPoll)
        Assert.False(objSock.PollSocket(SelectMode.SelectRead))
        objPeer.Close()
        ' Gives the peer's close time to reach this socket. After that a read poll turns True,
        ' because a closed connection reads as readable with no data.
        Thread.Sleep(100)
        Assert.False(objSock.ConnectedWithPoll)
        Assert.True(objSock.PollSocket(SelectMode.SelectRead))
        Assert.Equal(cSocket.eErrorCodes.eDisconnected, objSock.Read2(2, 10, "", 0).m_eErrorCode)

        objSock.Close()
        Assert.False(objSock.Connected)
        Assert.False(objSock.Send("x"))
        Assert.False(objSock.ReConnect)
    End Sub

    ''' <summary>
    ''' Takes Object to fit Thread.Start's parameterized form.
    ''' </summary>
    Private Shared Sub AbortLater(ByVal objSock As Object)
        Thread.Sleep(200)
        CType(objSock, cSocket).AbortRead()
    End Sub

    Private Shared Sub SendLater(ByVal objPeer As Object)
        Thread.Sleep(200)
        CType(objPeer, Socket).Send(New Byte() {1, 2, 3})
    End Sub

    ''' <summary>
    ''' Answers two TLS 1.2 clients of objListener with m_objCert: "got " and the 4 bytes each sends.
    ''' </summary>
    Private Sub ServeTls(ByVal objListener As Object)
        For i As Integer = 1 To 2
            ' Both the client and its SslStream are disposed after each of the two connections.
            Using objClient As TcpClient = CType(objListener, TcpListener).AcceptTcpClient, objSsl As New SslStream(objClient.GetStream)
                Try
                    ' No client certificate is asked for and revocation is not checked; only TLS
                    ' 1.2 is offered.
                    objSsl.AuthenticateAsServer(m_objCert, False, SslProtocols.Tls12, False)
                    Dim arrBuff(3) As Byte
                    objSsl.Read(arrBuff, 0, 4)
                    objSsl.Write(Encoding.Default.GetBytes("got " & Encoding.Default.GetString(arrBuff) & vbLf))
                    objSsl.Flush()
                Catch ex As Exception
                End Try
            End Using
        Next
    End Sub

    <Fact>
    Public Sub Tls12WithSelfSignedCertificate()
        m_objCert = New X509Certificate2(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "TestCert.pfx"), "")
        Dim objListener As TcpListener = Listen()
        ' StartNew's state argument hands the listener to ServeTls as Object.
        Dim objServer As Task = Task.Factory.StartNew(AddressOf ServeTls, objListener)

        Dim objSock As New cSocket
        objSock.UseSSLVersion = cSocket.eSSL.eSSL12
        ' The certificate is self-signed, so only a client that ignores SSL errors gets past
        ' validation, as the strict client further on shows.
        objSock.IgnoreSSLErrors = True
        Assert.True(objSock.Connect("127.0.0.1", PortOf(objListener)), objSock.GetLastError)
        Assert.True(objSock.Send("ping"))
        ' The server replies "got ping" plus LF; end byte 10 ends the packet, and "got ping" comes
        ' back without the LF.
        Assert.Equal("got ping", objSock.Read(5, 10, "").DataString)
        objSock.Close()

        Dim objStrict As New cSocket
        objStrict.UseSSLVersion = cSocket.eSSL.eSSL12
        ' The second accepted connection on the server; validation fails, so Connect returns
        ' False, leaves an error text and leaves the socket unconnected.
        Assert.False(objStrict.Connect("127.0.0.1", PortOf(objListener)))
        Assert.NotEqual("", objStrict.GetLastError)
        Assert.False(objStrict.Connected)
        objServer.Wait(5000)
        objListener.Stop()
    End Sub
End Class
