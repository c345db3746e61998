Imports System.IO
Imports System.Text
Imports EposComms
Imports Xunit

''' <summary>
''' Tests of the till-to-master link: connecting and reconnecting, ping-back, replies to jobs, and
''' how a received packet is put back together in a data buffer.
''' </summary>
Public Class LinkTests

    <Fact>
    Public Sub PingDisconnectAndReconnect()
        Using objMaster As New TestMaster
            Dim objTill As cTCPClient2 = objMaster.Till
            ' The till the fixture hands out is already connected, so a ping-back succeeds before
            ' any explicit Connect call.
            Assert.True(objTill.ConnectedWithPingBack)
            ' After Disconnect, both IsConnected and ConnectedWithPingBack must report False.
            objTill.Disconnect()
            Assert.False(objTill.IsConnected)
            Assert.False(objTill.ConnectedWithPingBack)
            ' The same client object can connect again by address to the same port, and the master
            ' then confirms that it is track master.
            Assert.True(objTill.Connect("127.0.0.1", objMaster.Port))
            Assert.True(objTill.IsTrackMaster)
            objTill.Disconnect()
        End Using
    End Sub

    <Fact>
    Public Sub ConnectByTillRecordLooksUpItsAddress()
        Using objMaster As New TestMaster
            ' The till is built for terminal record 2 of the fixture's app folder, so it is a
            ' different terminal from the master's record 1.
            Dim objTill As New cTCPClient2(objMaster.TillPath, cGlobal.FindTerminal(objMaster.AppPath, 2, Nothing))
            ' A record of till 1 with no IP: the address comes from the till's own settings.
            Dim szNoIP As String = TestMaster.NewFolder
            ' The record's only empty field is its third one, and IPAddress comes back blank, as
            ' the assert below checks.
            File.WriteAllText(szNoIP & "IRC.txt", "THISECR=1" & vbLf & "1,Master Till,,1,eEpos,0" & vbLf)
            Dim objMasterRec As EposDatabase.cECRRec = cGlobal.FindTerminal(szNoIP, 1, Nothing)
            ' The folder is removed as soon as the record has been read; the record still holds
            ' its values afterwards, as the following asserts show.
            Directory.Delete(szNoIP, True)
            Assert.Equal("", objMasterRec.IPAddress)
            Assert.True(objTill.Connect(objMasterRec, objMaster.Port))
            Assert.True(objTill.ConnectWithTimeout("127.0.0.1", objMaster.Port, 1))
            ' A port with nothing listening makes Connect return False rather than throw.
            Assert.False(objTill.Connect("127.0.0.1", TestMaster.FreePort))
            objTill.Disconnect()
        End Using
    End Sub

    <Fact>
    Public Sub UnknownJobAndStrayDataAreRefused()
        Using objMaster As New TestMaster
            Dim objTill As cTCPClient2 = objMaster.Till
            ' The reply still arrives with status OK; the refusal shows only as "0" in its first
            ' field.
            Dim objReply As cTCPDataBuffer2 = objTill.InitJob(cTCPServer2.IRCJobTypes.ConnTest, "x")
            Assert.Equal(cTCPDataBuffer2.enumStatusTypes.OK, objReply.Status)
            Assert.Equal("0", objReply(0))
            ' Raw text that is not a job gets the same "0" reply, within the 5 passed to
            ' SendAndReply.
            Assert.Equal("0", objTill.SendAndReply("hello", 5)(0))
            objTill.Disconnect()
        End Using
    End Sub

    <Fact>
    Public Sub IsTrackMasterAnswersForMasterAndOtherTill()
        Using objMaster As New TestMaster
            Assert.True(objMaster.Till.IsTrackMaster)
        End Using
        ' A second fixture built from TestMaster.Settings(1, False) makes IsTrackMaster answer
        ' False, the counterpart of the default fixture above.
        Using objOther As New TestMaster(TestMaster.Settings(1, False))
            Assert.False(objOther.Till.IsTrackMaster)
        End Using
    End Sub

    <Fact>
    Public Sub InitThisTerminalReloadsSettings()
        Using objMaster As New TestMaster
            Dim objTill As cTCPClient2 = objMaster.Till
            Assert.False(objTill.InitThisTerminal.m_bError)
            ' With IRC.txt deleted, the next call fails and names the file, so InitThisTerminal
            ' reads the settings again on each call instead of reusing the first result.
            File.Delete(objMaster.AppPath & "IRC.txt")
            Dim objResult As cTCPClient2.cInitTerminalResult = objTill.InitThisTerminal
            Assert.True(objResult.m_bError)
            Assert.Contains("IRC.txt", objResult.m_szError)
        End Using
    End Sub

    <Fact>
    Public Sub PacketIsReadBackWhateverTheSplit()
        ' One NORMAL packet carrying two newline-separated fields, "1" and "two".
        Dim arrPacket() As Byte = cTCPSession.CreateSendBuff(Encoding.Default.GetBytes("1" & vbLf & "two"), cTCPServer2.PacketTypes.NORMAL)
        Dim objBuff As New cTCPDataBuffer2(Nothing, -1)
        ' The packet is fed one byte at a time, and PacketComplete must stay False until the last
        ' byte arrives, whatever the split.
        For Each b As Byte In arrPacket
            Assert.False(objBuff.PacketComplete)
            objBuff.AddData(New Byte() {b}, 1)
        Next
        Assert.True(objBuff.PacketComplete)
        Assert.Equal(cTCPDataBuffer2.enumStatusTypes.OK, objBuff.Status)
        Assert.Equal("two", objBuff(1))
        ' GetDataArrayValue gives field 0 as a number: "1" becomes 1L.
        Assert.Equal(1L, objBuff.GetDataArrayValue(0))

        ' Zeroing the final byte spoils the same packet, and the buffer reports EXCEPTION as its
        ' status instead of throwing.
        arrPacket(arrPacket.Length - 1) = 0
        objBuff = New cTCPDataBuffer2(Nothing, -1)
        objBuff.AddData(arrPacket, arrPacket.Length)
        Assert.Equal(cTCPDataBuffer2.enumStatusTypes.EXCEPTION, objBuff.Status)
    End Sub

    <Fact>
    Public Sub FileModeWritesExactlyTheAnnouncedBytes()
        Dim szFile As String = TestMaster.NewFolder & "body.bin"
        Using fs As New FileStream(szFile, FileMode.Create)
            ' Given a stream and 5, the buffer writes the bytes it receives to the file and stops
            ' at the 5 announced.
            Dim objBuff As New cTCPDataBuffer2(fs, 5)
            objBuff.AddData(New Byte() {1, 2, 3}, 3)
            Assert.False(objBuff.PacketComplete)
            ' Three plus four bytes is 7, two more than announced; the file ends up holding
            ' exactly 1 to 5, so bytes 6 and 7 are not written to it.
            objBuff.AddData(New Byte() {4, 5, 6, 7}, 4)
            Assert.True(objBuff.PacketComplete)
        End Using
        Assert.Equal(New Byte() {1, 2, 3, 4, 5}, File.ReadAllBytes(szFile))
    End Sub
End Class
