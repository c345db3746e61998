Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports EposComms
Imports Xunit

''' <summary>
''' Tests of the simple TCP server and client: framing with start and end markers, ack or reply,
''' encodings, one-shot and looping sessions, and how the client reads and listens for packets.
''' </summary>
Public Class SimpleTcpTests

    ''' <summary>
    ''' Guarded by SyncLock everywhere, because the server's threads add events while the test reads
    ''' them.
    ''' </summary>
    Private ReadOnly m_arrEvents As New List(Of String)
    ''' <summary>
    ''' The most recent session from OnSessionStart, kept so that a test can abort it.
    ''' </summary>
    Private m_objSession As cSimpleTCPSession
    ''' <summary>
    ''' Written by the thread that runs GetPacketSkippingWait and read only after Join.
    ''' </summary>
    Private m_eSkipWaitResult As cSimpleTCPClient.eErrorCode = cSimpleTCPClient.eErrorCode.eNone

    ''' <summary>
    ''' A server on 127.0.0.1 (from the app folder's IRC.txt) and a free port, its events kept in
    ''' m_arrEvents as "Event:Message" lines.
    ''' </summary>
    Private Function StartServer(ByVal bLoop As Boolean, ByVal bEnd As Byte, ByVal bStart As Byte, ByVal eEnc As cSimpleTCPServer.eEncodingMethod, ByRef iPort As Integer) As cSimpleTCPServer
        Dim szPath As String = TestMaster.NewFolder
        File.WriteAllText(szPath & "IRC.txt", TestMaster.Settings(1, True))
        Dim objServer As New cSimpleTCPServer
        AddHandler objServer.Status, AddressOf OnStatus
        AddHandler objServer.OnSessionStart, AddressOf OnSessionStart
        AddHandler objServer.OnConnect, AddressOf OnConnect
        AddHandler objServer.OnDisconnect, AddressOf OnEnd
        AddHandler objServer.OnPacketsRecieved, AddressOf OnPacket
        iPort = TestMaster.FreePort
        ' The arguments are the loop flag, the end marker, the start marker and the encoding.
        Assert.True(objServer.StartServer(iPort, szPath, bLoop, bEnd, bStart, eEnc))
        Return objServer
    End Function

    Private Sub AddEvent(ByVal szEvent As String, ByVal e As cSimpleTCPServer.TCPServerEventArgs)
        SyncLock m_arrEvents
            m_arrEvents.Add(szEvent & ":" & e.Message)
        End SyncLock
    End Sub

    Private Sub OnStatus(ByVal sender As Object, ByVal e As cSimpleTCPServer.TCPServerEventArgs)
        AddEvent("Status", e)
    End Sub

    Private Sub OnSessionStart(ByVal sender As Object, ByVal e As cSimpleTCPServer.TCPServerEventArgs)
        m_objSession = CType(sender, cSimpleTCPSession)
        AddEvent("Start", e)
    End Sub

    Private Sub OnSessionEnd(ByVal sender As Object, ByVal e As cSimpleTCPServer.TCPServerEventArgs)
        AddEvent("SessionEnd", e)
    End Sub

    Private Sub GetPacketSkippingWait(ByVal objClient As Object)
        ' Runs on a thread of its own, so the test can cap a possible hang with Join(5000).
        m_eSkipWaitResult = CType(objClient, cSimpleTCPClient).GetPacket(1, 0, 10).m_eErrorCode
    End Sub

    Private Sub OnConnect(ByVal sender As Object, ByVal e As cSimpleTCPServer.TCPServerEventArgs)
        AddEvent("Connect", e)
    End Sub

    Private Sub OnEnd(ByVal sender As Object, ByVal e As cSimpleTCPServer.TCPServerEventArgs)
        AddEvent("End", e)
    End Sub

    Private Sub OnPacket(ByVal sender As Object, ByVal e As cSimpleTCPServer.TCPServerEventArgs)
        ' The reply is "got " plus the message, Chr(4), "2.5" and CR; the client splits on Chr(4),
        ' so ReplyString(1) is "got ..." and ReplyDouble(2) is 2.5.
        e.ReplyData = "got " & e.Message & Chr(4) & "2.5" & vbCr
        AddEvent("Packet", e)
    End Sub

    ' A client's data, less its "Recv: " lines, is kept as "Data:" lines.
    Private Sub OnClientData(ByVal sender As Object, ByVal e As cSimpleTCPServer.TCPServerEventArgs)
        If Not e.Message.StartsWith("Recv: ") Then AddEvent("Data", e)
    End Sub

    ''' <summary>
    ''' A copy of the events so far, as the server's threads may add more meanwhile.
    ''' </summary>
    Private Function Events() As List(Of String)
        SyncLock m_arrEvents
            Return New List(Of String)(m_arrEvents)
        End SyncLock
    End Function

    Private Function Count(ByVal szPrefix As String) As Integer
        Dim iCount As Integer
        SyncLock m_arrEvents
            For Each szEvent As String In m_arrEvents
                If szEvent.StartsWith(szPrefix) Then iCount += 1
            Next
        End SyncLock
        Return iCount
    End Function

    ''' <summary>
    ''' Waits up to 5 s for iCount events starting with szPrefix.
    ''' </summary>
    Private Sub WaitForCount(ByVal szPrefix As String, ByVal iCount As Integer)
        Dim dtEnd As Date = Now.AddSeconds(5)
        ' The wait stops only on an exact match; if the count goes past iCount it waits out the 5
        ' s, and the assert then fails.
        Do Until Count(szPrefix) = iCount OrElse Now > dtEnd
            Thread.Sleep(10)
        Loop
        Assert.Equal(iCount, Count(szPrefix))
    End Sub

    ''' <summary>
    ''' Waits up to 5 s for objClient's session to end.
    ''' </summary>
    Private Shared Sub WaitForDisconnect(ByVal objClient As cSimpleTCPClient)
        Dim dtEnd As Date = Now.AddSeconds(5)
        Do While objClient.ConnectedWithPoll AndAlso Now <= dtEnd
            Thread.Sleep(10)
        Loop
        Assert.False(objClient.ConnectedWithPoll)
    End Sub

    <Fact>
    Public Sub OnePacketIsAckedThenSessionEnds()
        Dim iPort As Integer
        ' A one-shot session: the end marker is 10 (LF), there is no start marker, and the
        ' encoding is ASCII.
        Dim objServer As cSimpleTCPServer = StartServer(False, 10, 0, cSimpleTCPServer.eEncodingMethod.eASCii, iPort)
        Assert.True(objServer.IsListening)
        Assert.Contains("Status:Server Started On Port: " & iPort, Events)

        Dim objClient As New cSimpleTCPClient
        objClient.CheckConnectedWithPoll = True
        Assert.False(objClient.Connect("127.0.0.1", iPort).m_bError)
        ' Without the loop, the server answers with Chr(6) rather than the ReplyData set in
        ' OnPacket, and then ends the session.
        Assert.Equal(Chr(6), objClient.SendAndGetReply("hello" & vbLf, 5).Data)
        WaitForDisconnect(objClient)
        ' Once the server has closed the session, GetPacket reports eDisconnected, not eTimeOut.
        Assert.Equal(cSimpleTCPClient.eErrorCode.eDisconnected, objClient.GetPacket(5, 0, 10).m_eErrorCode)
        objClient.Close()
        WaitForCount("End:", 1)
        Assert.Contains("Packet:hello", Events)
        Assert.Equal(1, Count("Start:New Session Started: 127.0.0.1"))

        ' Code page 858 in ASCII mode: 130 is e-acute.
        Using objRaw As New TcpClient("127.0.0.1", iPort)
            objRaw.GetStream.Write(New Byte() {130, 10}, 0, 2)
            ' A bare TcpClient shows that the ack is the single byte 6 on the wire.
            Assert.Equal(6, objRaw.GetStream.ReadByte)
        End Using
        WaitForCount("End:", 2)
        Assert.Contains("Packet:" & ChrW(&HE9), Events)
        ' Two sessions so far, one from each client, so there are two Connect events.
        WaitForCount("Connect:", 2)

        objServer.StopServer()
        Assert.False(objServer.IsListening)
        Assert.Contains("Status:Server Stopped", Events)
        ' After StopServer, connecting to the old port gives an error.
        Assert.True(New cSimpleTCPClient().Connect("127.0.0.1", iPort).m_bError)

        ' Restarted on another port and with no end marker, each read is a packet.
        Dim iNewPort As Integer = TestMaster.FreePort
        Assert.True(objServer.StartServer(iNewPort, "", False, 0, 0, cSimpleTCPServer.eEncodingMethod.eASCii))
        Using objRaw As New TcpClient("127.0.0.1", iNewPort)
            ' The read timeout makes a missing ack fail the test instead of hanging it.
            objRaw.ReceiveTimeout = 5000
            objRaw.GetStream.Write(New Byte() {104, 105}, 0, 2)
            Assert.Equal(6, objRaw.GetStream.ReadByte)
        End Using
        Assert.Contains("Packet:hi", Events)
        objServer.StopServer()
    End Sub

    <Fact>
    Public Sub LoopRepliesUntilDisconnectWithMarkers()
        Dim iPort As Integer
        ' A looping session with 2 as its start marker, 3 as its end marker, and UTF-8.
        Dim objServer As cSimpleTCPServer = StartServer(True, 3, 2, cSimpleTCPServer.eEncodingMethod.eUTF8, iPort)

        Dim objClient As New cSimpleTCPClient
        ' The client must use the server's UTF-8 for "café" to come back unchanged.
        objClient.Encoding = cSimpleTCPServer.eEncodingMethod.eUTF8
        Assert.False(objClient.Connect("127.0.0.1", iPort).m_bError)
        For Each szText As String In {"caf" & ChrW(&HE9), "two"}
            objClient.Send(Chr(2) & szText & Chr(3))
            Dim objReply As cSimpleTCPClient.cGetPacketResult = objClient.GetPacket(5, 0, 10)
            Assert.Equal("got " & szText, objReply.ReplyString(1))
            Assert.Equal(2.5, objReply.ReplyDouble(2))
            Assert.Equal("got " & szText & Chr(4) & "2.5", objReply.DataNoCR)
        Next
        ' Two packets in one send get a reply each.
        objClient.Send(Chr(2) & "x" & Chr(3) & Chr(2) & "y" & Chr(3))
        Assert.Equal("got x", objClient.GetPacket(5, 0, 10).ReplyString(1))
        Assert.Equal("got y", objClient.GetPacket(5, 0, 10).ReplyString(1))
        ' "DISCONNECT" ends the looping session; the Packet count is 4 (café, two, x, y), so
        ' DISCONNECT itself is not counted as a packet.
        objClient.Send(Chr(2) & "DISCONNECT" & Chr(3))
        WaitForCount("End:", 1)
        Assert.Equal(4, Count("Packet:"))

        Dim objIdle As New cSimpleTCPClient
        objIdle.CheckConnectedWithPoll = True
        Assert.False(objIdle.Connect("127.0.0.1", iPort).m_bError)
        ' The test waits for the second session to start, so CloseAllSessions has an idle session
        ' to close.
        WaitForCount("Start:", 2)
        objServer.CloseAllSessions()
        WaitForDisconnect(objIdle)
        Assert.Equal(cSimpleTCPClient.eErrorCode.eDisconnected, objIdle.GetPacket(5, 0, 10).m_eErrorCode)
        Assert.Equal(2, Count("End:"))

        ' A session aborted from another thread ends once.
        Dim objAborted As New cSimpleTCPClient
        Assert.False(objAborted.Connect("127.0.0.1", iPort).m_bError)
        WaitForCount("Start:", 3)
        AddHandler m_objSession.OnDisconnect, AddressOf OnSessionEnd
        m_objSession.AbortSession()
        WaitForDisconnect(objAborted)
        ' The pause gives any second end event time to arrive; exactly one SessionEnd and no
        ' "FAILED" status are expected.
        Thread.Sleep(100)
        Assert.Equal(1, Count("SessionEnd:"))
        Assert.Equal(0, Count("Status:FAILED"))
        objServer.StopServer()
    End Sub

    <Fact>
    Public Sub ClientConnectsGetsPacketsAndListens()
        Dim objClient As New cSimpleTCPClient
        Dim iRefused As Integer = TestMaster.FreePort
        ' A host that cannot be parsed gives an error starting "Failed To Parse IP"; a refused
        ' port gives "Failed To Connect To" with ip:port.
        Assert.StartsWith("Failed To Parse IP", objClient.Connect("no.such.address", 1).m_szError)
        Assert.Equal("Failed To Connect To 127.0.0.1:" & iRefused, objClient.Connect("127.0.0.1", iRefused).m_szError)

        ' Port 0 lets the operating system pick a free port, which the client reads back from
        ' LocalEndpoint.
        Dim objListener As New TcpListener(IPAddress.Loopback, 0)
        objListener.Start()
        Assert.False(objClient.Connect("127.0.0.1", CType(objListener.LocalEndpoint, IPEndPoint).Port).m_bError)
        Using objPeer As Socket = objListener.AcceptSocket
            objListener.Stop()
            Assert.True(objClient.ConnectedWithPoll)
            ' Send returns the number of bytes sent: "hi" plus LF is 3.
            Assert.Equal(3, objClient.Send("hi" & vbLf))
            Dim arrBuff(2) As Byte
            Assert.Equal(3, objPeer.Receive(arrBuff))

            ' An end marker before the start marker is passed over; a second packet in the same
            ' read is kept for the next GetPacket.
            objPeer.Send(New Byte() {65, 3, 2, 66, 3, 2, 67, 3})
            ' The bytes sent are A, 3, 2, B, 3, 2, C, 3; with start 2 and end 3, the first call
            ' returns "B" and the next returns "C" from what is left.
            Assert.Equal("B", objClient.GetPacket(2, 2, 3).Data)
            Assert.Equal("C", objClient.GetPacket(2, 2, 3).Data)
            ' Nothing is left to read, so the call ends with eTimeOut.
            Assert.Equal(cSimpleTCPClient.eErrorCode.eTimeOut, objClient.GetPacket(1, 0, 10).m_eErrorCode)
            objClient.SkipWaitBytes = True
            Dim objGet As New Thread(AddressOf GetPacketSkippingWait)
            objGet.Start(objClient)
            ' With SkipWaitBytes set, the call still ends with eTimeOut, inside the 5 s that Join
            ' allows.
            Assert.True(objGet.Join(5000))
            Assert.Equal(cSimpleTCPClient.eErrorCode.eTimeOut, m_eSkipWaitResult)
            objClient.SkipWaitBytes = False

            AddHandler objClient.OnRecieveData, AddressOf OnClientData
            AddHandler objClient.OnDisconnect, AddressOf OnEnd
            ' After StartListening, data arrives through OnRecieveData; OnClientData drops its
            ' "Recv: " lines.
            Assert.True(objClient.StartListening)
            objPeer.Send(Encoding.Default.GetBytes("p1" & vbLf))
            WaitForCount("Data:", 1)
            objPeer.Send(Encoding.Default.GetBytes("p2" & vbLf))
            WaitForCount("Data:", 2)
            ' Only the two data lines are present, because this test never started a server.
            Assert.Equal({"Data:p1", "Data:p2"}, Events)
            objClient.Close()
            ' Close has raised OnDisconnect with "Disconnected" by the time it returns, since the
            ' assert runs without waiting.
            Assert.Contains("End:Disconnected", Events)
            Assert.False(objClient.Connected)
        End Using
    End Sub
End Class
