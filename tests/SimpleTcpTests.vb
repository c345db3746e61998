Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports EposComms
Imports Xunit

Public Class SimpleTcpTests

    Private Shared Sub WaitFor(ByVal objCheck As Func(Of Boolean))
        Dim dtEnd As Date = Now.AddSeconds(5)
        Do Until objCheck() OrElse Now > dtEnd
            Thread.Sleep(10)
        Loop
        Assert.True(objCheck())
    End Sub

    ''' <summary>
    ''' A server on 127.0.0.1 (from the app folder's IRC.txt) and a free port, its events kept as
    ''' "Event:Message" lines.
    ''' </summary>
    Private Shared Function StartServer(ByVal arrEvents As List(Of String), ByVal bLoop As Boolean, ByVal bEnd As Byte, ByVal bStart As Byte, ByVal eEnc As cSimpleTCPServer.eEncodingMethod, ByRef iPort As Integer) As cSimpleTCPServer
        Dim szPath As String = TestMaster.NewFolder
        File.WriteAllText(szPath & "IRC.txt", TestMaster.Settings(1, True))
        Dim objServer As New cSimpleTCPServer
        Dim objAdd = Sub(szEvent As String, e As cSimpleTCPServer.TCPServerEventArgs)
                         SyncLock arrEvents
                             arrEvents.Add(szEvent & ":" & e.Message)
                         End SyncLock
                     End Sub
        AddHandler objServer.Status, Sub(s, e) objAdd("Status", e)
        AddHandler objServer.OnSessionStart, Sub(s, e) objAdd("Start", e)
        AddHandler objServer.OnConnect, Sub(s, e) objAdd("Connect", e)
        AddHandler objServer.OnDisconnect, Sub(s, e) objAdd("End", e)
        AddHandler objServer.OnPacketsRecieved, Sub(s, e)
                                                    e.ReplyData = "got " & e.Message & Chr(4) & "2.5" & vbCr
                                                    objAdd("Packet", e)
                                                End Sub
        iPort = TestMaster.FreePort
        Assert.True(objServer.StartServer(iPort, szPath, bLoop, bEnd, bStart, eEnc))
        Return objServer
    End Function

    Private Shared Function Count(ByVal arrEvents As List(Of String), ByVal szPrefix As String) As Integer
        SyncLock arrEvents
            Return arrEvents.FindAll(Function(s) s.StartsWith(szPrefix)).Count
        End SyncLock
    End Function

    <Fact>
    Public Sub OnePacketIsAckedThenSessionEnds()
        Dim arrEvents As New List(Of String), iPort As Integer
        Dim objServer As cSimpleTCPServer = StartServer(arrEvents, False, 10, 0, cSimpleTCPServer.eEncodingMethod.eASCii, iPort)
        Assert.True(objServer.IsListening)
        Assert.Contains("Status:Server Started On Port: " & iPort, arrEvents)

        Dim objClient As New cSimpleTCPClient
        objClient.CheckConnectedWithPoll = True
        Assert.False(objClient.Connect("127.0.0.1", iPort).m_bError)
        Assert.Equal(Chr(6), objClient.SendAndGetReply("hello" & vbLf, 5).Data)
        WaitFor(Function() Not objClient.ConnectedWithPoll)
        Assert.Equal(cSimpleTCPClient.eErrorCode.eDisconnected, objClient.GetPacket(5, 0, 10).m_eErrorCode)
        objClient.Close()
        WaitFor(Function() Count(arrEvents, "End:") = 1)
        Assert.Contains("Packet:hello", arrEvents)
        Assert.Equal(1, Count(arrEvents, "Start:New Session Started: 127.0.0.1"))

        ' Code page 858 in ASCII mode: 130 is e-acute.
        Using objRaw As New TcpClient("127.0.0.1", iPort)
            objRaw.GetStream.Write(New Byte() {130, 10}, 0, 2)
            Assert.Equal(6, objRaw.GetStream.ReadByte)
        End Using
        WaitFor(Function() Count(arrEvents, "End:") = 2)
        Assert.Contains("Packet:" & ChrW(&HE9), arrEvents)
        Assert.Equal(2, Count(arrEvents, "Connect:"))

        objServer.StopServer()
        Assert.False(objServer.IsListening)
        Assert.Contains("Status:Server Stopped", arrEvents)
        Assert.True(New cSimpleTCPClient().Connect("127.0.0.1", iPort).m_bError)
    End Sub

    <Fact>
    Public Sub LoopRepliesUntilDisconnectWithMarkers()
        Dim arrEvents As New List(Of String), iPort As Integer
        Dim objServer As cSimpleTCPServer = StartServer(arrEvents, True, 3, 2, cSimpleTCPServer.eEncodingMethod.eUTF8, iPort)

        Dim objClient As New cSimpleTCPClient
        objClient.Encoding = cSimpleTCPServer.eEncodingMethod.eUTF8
        Assert.False(objClient.Connect("127.0.0.1", iPort).m_bError)
        For Each szText As String In {"caf" & ChrW(&HE9), "two"}
            objClient.Send(Chr(2) & szText & Chr(3))
            Dim objReply As cSimpleTCPClient.cGetPacketResult = objClient.GetPacket(5, 0, 10)
            Assert.Equal("got " & szText, objReply.ReplyString(1))
            Assert.Equal(2.5, objReply.ReplyDouble(2))
            Assert.Equal("got " & szText & Chr(4) & "2.5", objReply.DataNoCR)
        Next
        objClient.Send(Chr(2) & "DISCONNECT" & Chr(3))
        WaitFor(Function() Count(arrEvents, "End:") = 1)
        Assert.Equal(2, Count(arrEvents, "Packet:"))

        Dim objIdle As New cSimpleTCPClient
        objIdle.CheckConnectedWithPoll = True
        Assert.False(objIdle.Connect("127.0.0.1", iPort).m_bError)
        WaitFor(Function() Count(arrEvents, "Start:") = 2)
        objServer.CloseAllSessions()
        WaitFor(Function() Not objIdle.ConnectedWithPoll)
        Assert.Equal(cSimpleTCPClient.eErrorCode.eDisconnected, objIdle.GetPacket(5, 0, 10).m_eErrorCode)
        Assert.Equal(2, Count(arrEvents, "End:"))
        Assert.Equal(0, Count(arrEvents, "Status:FAILED"))
        objServer.StopServer()
    End Sub

    <Fact>
    Public Sub ClientConnectsGetsPacketsAndListens()
        Dim objClient As New cSimpleTCPClient
        Dim iRefused As Integer = TestMaster.FreePort
        Assert.Equal("Failed To Connect To 127.0.0.1:" & iRefused, objClient.Connect("127.0.0.1", iRefused).m_szError)
        Assert.StartsWith("Failed To Parse IP", objClient.Connect("no.such.address", 1).m_szError)

        Dim objListener As New TcpListener(IPAddress.Loopback, 0)
        objListener.Start()
        Assert.False(objClient.Connect("127.0.0.1", CType(objListener.LocalEndpoint, IPEndPoint).Port).m_bError)
        Using objPeer As Socket = objListener.AcceptSocket
            objListener.Stop()
            Assert.True(objClient.ConnectedWithPoll)
            Assert.Equal(3, objClient.Send("hi" & vbLf))
            Dim arrBuff(2) As Byte
            Assert.Equal(3, objPeer.Receive(arrBuff))

            objPeer.Send(New Byte() {65, 2, 66, 3})
            Assert.Equal("B", objClient.GetPacket(2, 2, 3).Data)
            Assert.Equal(cSimpleTCPClient.eErrorCode.eTimeOut, objClient.GetPacket(1, 0, 10).m_eErrorCode)

            Dim arrPackets As New List(Of String)
            AddHandler objClient.OnRecieveData, Sub(s, e)
                                                    If Not e.Message.StartsWith("Recv: ") Then SyncLock arrPackets : arrPackets.Add(e.Message) : End SyncLock
                                                End Sub
            Dim bClosed As Boolean
            AddHandler objClient.OnDisconnect, Sub(s, e) bClosed = True
            Assert.True(objClient.StartListening)
            objPeer.Send(Encoding.Default.GetBytes("p1" & vbLf))
            WaitFor(Function() arrPackets.Count = 1)
            objPeer.Send(Encoding.Default.GetBytes("p2" & vbLf))
            WaitFor(Function() arrPackets.Count = 2)
            Assert.Equal({"p1", "p2"}, arrPackets)
            objClient.Close()
            Assert.True(bClosed)
            Assert.False(objClient.Connected)
        End Using
    End Sub
End Class
