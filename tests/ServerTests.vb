Imports System.IO
Imports EposComms
Imports Xunit

''' <summary>
''' Tests of the master server: start and stop status lines, the warning on reload, packet and
''' disconnect events, and closing all sessions.
''' </summary>
Public Class ServerTests
    ''' <summary>
    ''' The job codes raised by OnPacketsRecieved, in the order they arrive.
    ''' </summary>
    Private ReadOnly m_arrJobs As New List(Of cTCPServer2.IRCJobTypes)
    ''' <summary>
    ''' Set by OnDisconnect, so the test thread can wait for the session to end on the server's
    ''' side.
    ''' </summary>
    Private ReadOnly m_objDisconnected As New Threading.ManualResetEvent(False)

    Private Sub OnPacket(ByVal sender As Object, ByVal e As cTCPServer2.TCPServerEventArgs)
        m_arrJobs.Add(e.JobCode)
    End Sub

    Private Sub OnDisconnect(ByVal sender As Object, ByVal e As cTCPServer2.TCPServerEventArgs)
        m_objDisconnected.Set()
    End Sub

    <Fact>
    Public Sub StartShowsThisTillAndStopEndsListening()
        Using objMaster As New TestMaster
            ' One .Bin file in the TrackMaster folder makes DisplayInfo report "Master Tracks =
            ' 1".
            File.WriteAllText(objMaster.AppPath & "TrackMaster" & Path.DirectorySeparatorChar & "A.Bin", "x")
            objMaster.Server.DisplayInfo()
            Assert.True(objMaster.Server.ServerListening)
            Assert.Contains("This Terminal: Ecr No           = 1", objMaster.StatusLines)
            Assert.Contains("This Terminal: IP               = 127.0.0.1", objMaster.StatusLines)
            Assert.Contains("Master Tracks                   = 1", objMaster.StatusLines)
            Assert.Contains("Server Started", objMaster.StatusLines)
            ' Once StopServer(True) has run, nothing listens on the port, and a fresh client fails
            ' to connect.
            objMaster.Server.StopServer(True)
            Assert.False(objMaster.Server.ServerListening)
            Assert.False(New cTCPClient2(objMaster.TillPath, Nothing).Connect("127.0.0.1", objMaster.Port))
        End Using
    End Sub

    <Fact>
    Public Sub ReloadWithoutSettingsWarns()
        Using objMaster As New TestMaster
            File.Delete(objMaster.AppPath & "IRC.txt")
            ' With IRC.txt gone, InitThisEcr adds a warning status line.
            objMaster.Server.InitThisEcr()
            Assert.Contains("Warning: Cannot Find Terminal Configuration", objMaster.StatusLines)
        End Using
    End Sub

    <Fact>
    Public Sub SessionEventsReachTheHost()
        Using objMaster As New TestMaster
            ' The flag is set before the till connects, so its packets raise OnPacketsRecieved.
            objMaster.Server.EnableOnPacketEvent = True
            AddHandler objMaster.Server.OnPacketsRecieved, AddressOf OnPacket
            AddHandler objMaster.Server.OnDisconnect, AddressOf OnDisconnect
            Dim objTill As cTCPClient2 = objMaster.Till
            objTill.IsTrackMaster()
            objTill.SendTransItemsToKV("T1 2x Soup")
            objTill.Disconnect()
            ' The test waits for the disconnect before reading m_arrJobs, so both jobs have been
            ' recorded, in the order they were sent.
            Assert.True(m_objDisconnected.WaitOne(5000))
            Assert.Equal({cTCPServer2.IRCJobTypes.IsMasterTerminal, cTCPServer2.IRCJobTypes.PosLinkKV}, m_arrJobs.ToArray)
        End Using
    End Sub

    <Fact>
    Public Sub CloseAllSessionsEndsConnectedTills()
        Using objMaster As New TestMaster
            Dim objTill As cTCPClient2 = objMaster.Till
            Assert.True(objTill.ConnectedWithPingBack)
            objMaster.Server.CloseAllSessions()
            ' The pause gives the closed session time to end before the ping-back is checked.
            Threading.Thread.Sleep(300)
            Assert.False(objTill.ConnectedWithPingBack)
        End Using
    End Sub
End Class
