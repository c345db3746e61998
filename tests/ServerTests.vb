Imports System.IO
Imports EposComms
Imports Xunit

Public Class ServerTests

    <Fact>
    Public Sub StartShowsThisTillAndStopEndsListening()
        Using objMaster As New TestMaster
            File.WriteAllText(objMaster.AppPath & "TrackMaster" & Path.DirectorySeparatorChar & "A.Bin", "x")
            objMaster.Server.DisplayInfo()
            Assert.True(objMaster.Server.ServerListening)
            Assert.Contains(objMaster.StatusLines, Function(s) s.StartsWith("This Terminal: Ecr No") AndAlso s.EndsWith("= 1"))
            Assert.Contains(objMaster.StatusLines, Function(s) s.StartsWith("This Terminal: IP") AndAlso s.EndsWith("= 127.0.0.1"))
            Assert.Contains(objMaster.StatusLines, Function(s) s.StartsWith("Master Tracks") AndAlso s.EndsWith("= 1"))
            Assert.Contains(objMaster.StatusLines, Function(s) s.StartsWith("Server Started"))
            objMaster.Server.StopServer(True)
            Assert.False(objMaster.Server.ServerListening)
            Assert.False(New cTCPClient2(objMaster.TillPath, Nothing).Connect("127.0.0.1", objMaster.Port))
        End Using
    End Sub

    <Fact>
    Public Sub ReloadWithoutSettingsWarns()
        Using objMaster As New TestMaster
            File.Delete(objMaster.AppPath & "IRC.txt")
            objMaster.Server.InitThisEcr()
            Assert.Contains(objMaster.StatusLines, Function(s) s = "Warning: Cannot Find Terminal Configuration")
        End Using
    End Sub

    <Fact>
    Public Sub SessionEventsReachTheHost()
        Using objMaster As New TestMaster
            Dim arrJobs As New List(Of cTCPServer2.IRCJobTypes)
            Dim bDisconnected As New Threading.ManualResetEvent(False)
            objMaster.Server.EnableOnPacketEvent = True
            AddHandler objMaster.Server.OnPacketsRecieved, Sub(s, e) arrJobs.Add(e.JobCode)
            AddHandler objMaster.Server.OnDisconnect, Sub(s, e) bDisconnected.Set()
            Dim objTill As cTCPClient2 = objMaster.Till
            objTill.IsTrackMaster()
            objTill.SendTransItemsToKV("T1 2x Soup")
            objTill.Disconnect()
            Assert.True(bDisconnected.WaitOne(5000))
            Assert.Equal({cTCPServer2.IRCJobTypes.IsMasterTerminal, cTCPServer2.IRCJobTypes.PosLinkKV}, arrJobs.ToArray)
        End Using
    End Sub

    <Fact>
    Public Sub CloseAllSessionsEndsConnectedTills()
        Using objMaster As New TestMaster
            Dim objTill As cTCPClient2 = objMaster.Till
            Assert.True(objTill.ConnectedWithPingBack)
            objMaster.Server.CloseAllSessions()
            Threading.Thread.Sleep(300)
            Assert.False(objTill.ConnectedWithPingBack)
        End Using
    End Sub
End Class
