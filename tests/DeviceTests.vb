Imports System.IO
Imports System.Text
Imports EposComms
Imports EposDatabase
Imports Xunit

' Hotel rooms, remote printer ports and kitchen video, through the client calls.
Public Class DeviceTests

    ''' <summary>
    ''' The first line starts with # as a heading. Room 101 has two guests on booking 5001: the
    ''' first can charge up to 500 and the second cannot. The guest names contain a comma, yet the
    ''' enquiry returns them whole.
    ''' </summary>
    Private Shared Function Hotel(ByVal objMaster As TestMaster) As cTCPClient2
        File.WriteAllLines(objMaster.AppPath & "Rooms.txt", {"# Room,BookingNo,Folio,CanCharge,CreditLimit,GuestName", "101,5001,F1001,1,500,Smith, Ann", "101,5001,F1002,0,0,Smith, Bob"})
        Return objMaster.Till
    End Function

    Private Shared Function RoomInfo(ByVal objTill As cTCPClient2, ByVal szRoom As String) As cTCPClient2.cRoomInfoResult
        ' Only the room number varies; the site, clerk and terminal records are empty new ones.
        Return objTill.GetRoomInfo("1", "S1", "A1", New cRoomSiteIdsDetailRec, szRoom, "ROOM", New cClerkRec, New cECRRec, 1, "", 10)
    End Function

    Private Shared Function Post(ByVal objTill As cTCPClient2, ByVal szRoom As String, ByVal iGuestNo As Integer, ByVal szFolio As String) As cTCPClient2.cPostToRoomResult
        ' Every posting is for 12.5; guest 0 and an empty folio count as not given.
        Dim objPost As New cPostToRoomData With {.m_szRoomNo = szRoom, .m_iGuestNo = iGuestNo, .m_szFolio = szFolio, .m_dAmount = 12.5}
        Return objTill.PostToRoom(objPost, New cRoomSiteIdsDetailRec)
    End Function

    <Fact>
    Public Sub RoomEnquiryAndPostingsGoToTheHotelSystem()
        Using objMaster As New TestMaster
            Dim objTill As cTCPClient2 = Hotel(objMaster)
            Dim objInfo As cTCPClient2.cRoomInfoResult = RoomInfo(objTill, "101")
            Assert.False(objInfo.m_bError)
            ' Guest info is indexed from 0 while guest numbers start at 1, so index 1 is guest 2.
            Assert.Equal(5001L, objInfo.m_lBookingNo)
            Assert.Equal(2, objInfo.GuestCount)
            Assert.Equal("Smith, Bob", objInfo.m_arrGuestInfo(1).m_szGuestName)
            Assert.Equal(500.0, objInfo.m_arrGuestInfo(0).m_dCreditLimit)
            ' Neither folio nor guest number in a room of two: refused with the folio list.
            Dim arrFolios() As cExternalDeviceRoomComms.cPostToRoomResult.cFolioResult = Post(objTill, "101", 0, "").GetFolios
            ' Both folios are returned, and the second is tied to guest 2.
            Assert.Equal(2, arrFolios.Length)
            Assert.Equal("F1002", arrFolios(1).m_szItemData)
            Assert.Equal(2, arrFolios(1).m_iGuestNo)
            ' Guest 2 has CanCharge 0, so a posting by that guest number is refused.
            Assert.Equal("Guest Cannot Charge", Post(objTill, "101", 2, "").m_szErrorDesc)
            Dim objPosted As cTCPClient2.cPostToRoomResult = Post(objTill, "101", 0, "F1001")
            Assert.False(objPosted.m_bError)
            ' Successful postings are numbered from 1, and the refused ones before it used no
            ' number; the next posting, by guest 1, gets 2.
            Assert.Equal("1", objPosted.m_szReference)
            Assert.Equal("2", Post(objTill, "101", 1, "").m_szReference)
            ' One posting named only folio F1001 and the other only guest 1, yet the second line
            ' of RoomPostings.txt ends with room, guest 1, folio F1001 and 12.5 separated by tabs,
            ' so the field left out was filled in from Rooms.txt.
            Assert.EndsWith(vbTab & "101" & vbTab & "1" & vbTab & "F1001" & vbTab & "12.5", File.ReadAllLines(objMaster.AppPath & "RoomPostings.txt")(1))
        End Using
    End Sub

    <Fact>
    Public Sub UnknownRoomIsRefused()
        Using objMaster As New TestMaster
            Dim objTill As cTCPClient2 = Hotel(objMaster)
            Dim objInfo As cTCPClient2.cRoomInfoResult = RoomInfo(objTill, "999")
            ' Room 999 is not in Rooms.txt: the enquiry and the posting fail with the same
            ' message, and no postings file is created.
            Assert.True(objInfo.m_bError)
            Assert.Equal("Room Not Found", objInfo.m_szErrorDesc)
            Dim objPosted As cTCPClient2.cPostToRoomResult = Post(objTill, "999", 1, "")
            Assert.True(objPosted.m_bError)
            Assert.Equal("Room Not Found", objPosted.m_szErrorDesc)
            Assert.False(File.Exists(objMaster.AppPath & "RoomPostings.txt"))
        End Using
    End Sub

    <Fact>
    Public Sub EachKindOfPortOpensPrintsAndCloses()
        Using objMaster As New TestMaster
            ' Each line names a port the master offers; the number after a comma is the paper
            ' status reported for that port, and 0 is expected where none is given.
            File.WriteAllLines(objMaster.AppPath & "Printers.txt", {"COM1", "USB2", "LPT1", "OPOS1,1", "Front Desk,2"})
            Dim objTill As cTCPClient2 = objMaster.Till
            Dim arrNames() As String = {"COM1", "USB2", "LPT1", "OPOS1", "Front Desk"}
            Dim arrPaper() As Integer = {0, 0, 0, 1, 2}
            ' Each kind of port in turn is opened, sent one line and closed, and then its text
            ' must be in Printers\<name>.prn under the master's folder.
            For i As Integer = 0 To 4
                Dim objOpen As cTCPClient2.cOpenPortResult
                Select Case i
                    Case 0
                        objOpen = objTill.OpenComPort("COM1", 9600, 0, 1, cPrinters.eHandShake.eNone, 0, True, False)
                    Case 1
                        ' The USB port is opened by number, and 2 matches the USB2 entry.
                        objOpen = objTill.OpenUSBPort(2, 0, 1, cPrinters.eHandShake.eNone, 0, True, False)
                    Case 2
                        objOpen = objTill.OpenLPTPort("LPT1", 0, 1, cPrinters.eHandShake.eNone, 0, True, False)
                    Case 3
                        objOpen = objTill.OpenOPOSPort("OPOS1", 0, 1, cPrinters.eHandShake.eNone, 0, False, 437, True, False)
                    Case Else
                        objOpen = objTill.OpenWindowsPort("Front Desk", 0, 1, cPrinters.eHandShake.eNone, 0, False, 437, True, 1, False)
                End Select
                Assert.Equal(cTCPClient2.eComPortStatus.eOpenOK, objOpen.m_eResult)
                Assert.Equal(CType(arrPaper(i), cTCPSession.eNumPrinterPaperStatus), objOpen.m_ePaperStatus)
                ' While a port is held the reply data is "1" followed by that port's paper status.
                Dim objReply As cTCPDataBuffer2 = objTill.SendAndReply(Encoding.Default.GetBytes("Line " & i), 5)
                Assert.Equal({"1", CStr(arrPaper(i))}, objReply.DataArray)
                Select Case i
                    Case 0
                        Assert.True(objTill.CloseComPort)
                    Case 1
                        Assert.True(objTill.CloseUSBPort)
                    Case 2
                        Assert.True(objTill.CloseLPTPort)
                    Case 3
                        Assert.True(objTill.CloseOPOSPort)
                    Case Else
                        Assert.True(objTill.CloseWindowsPort)
                End Select
                Assert.Equal("Line " & i, File.ReadAllText(Path.Combine(objMaster.AppPath, "Printers", arrNames(i) & ".prn")))
            Next
            ' With every port closed, the reply starts with "0".
            Assert.Equal("0", objTill.SendAndReply(Encoding.Default.GetBytes("x"), 5)(0))
            ' No port is held, so there is none to close.
            Assert.False(objTill.CloseComPort)
        End Using
    End Sub

    <Fact>
    Public Sub PortHeldByAnotherSessionIsInUseUntilReleased()
        Using objMaster As New TestMaster
            File.WriteAllLines(objMaster.AppPath & "Printers.txt", {"COM1"})
            ' Each read of objMaster.Till gives a separate client session, which is what lets the
            ' two compete for COM1.
            Dim objFirst As cTCPClient2 = objMaster.Till
            Dim objSecond As cTCPClient2 = objMaster.Till
            Assert.Equal(cTCPClient2.eComPortStatus.eOpenOK, objFirst.OpenComPort("COM1", 9600, 0, 1, cPrinters.eHandShake.eNone, 0, True, False).m_eResult)
            Dim objOpen As cTCPClient2.cOpenPortResult = objSecond.OpenComPort("COM1", 9600, 0, 1, cPrinters.eHandShake.eNone, 0, True, False)
            Assert.Equal(cTCPClient2.eComPortStatus.eNotAvailable, objOpen.m_eResult)
            Assert.Equal("Port In Use", objOpen.m_szError)
            Assert.True(objFirst.CloseComPort)
            Assert.Equal(cTCPClient2.eComPortStatus.eOpenOK, objSecond.OpenComPort("COM1", 9600, 0, 1, cPrinters.eHandShake.eNone, 0, True, False).m_eResult)
            ' The end of the holder's session lets go of the port too.
            objSecond.Disconnect()
            Assert.Equal(cTCPClient2.eComPortStatus.eOpenOK, objFirst.OpenComPort("COM1", 9600, 0, 100, cPrinters.eHandShake.eNone, 0, True, False).m_eResult)
        End Using
    End Sub

    <Fact>
    Public Sub PortTheTillDoesNotHaveIsInvalid()
        Using objMaster As New TestMaster
            File.WriteAllLines(objMaster.AppPath & "Printers.txt", {"LPT1"})
            Dim objTill As cTCPClient2 = objMaster.Till
            ' LPT9 is not in Printers.txt, so the open is refused with eInvalidPortNumber and the
            ' error names the port.
            Dim objOpen As cTCPClient2.cOpenPortResult = objTill.OpenLPTPort("LPT9", 0, 3, cPrinters.eHandShake.eNone, 0, True, False)
            Assert.Equal(cTCPClient2.eComPortStatus.eInvalidPortNumber, objOpen.m_eResult)
            Assert.Equal("Invalid Port LPT9", objOpen.m_szError)
            Assert.Equal("0", objTill.SendAndReply(Encoding.Default.GetBytes("x"), 5)(0))
            ' A refused open writes nothing, not even the Printers folder.
            Assert.False(Directory.Exists(objMaster.AppPath & "Printers"))
            ' A refused open keeps the port the session already holds.
            Assert.Equal(cTCPClient2.eComPortStatus.eOpenOK, objTill.OpenLPTPort("LPT1", 0, 3, cPrinters.eHandShake.eNone, 0, True, False).m_eResult)
            Assert.Equal(cTCPClient2.eComPortStatus.eInvalidPortNumber, objTill.OpenLPTPort("LPT9", 0, 3, cPrinters.eHandShake.eNone, 0, True, False).m_eResult)
            ' The reply still starts with "1", so LPT1 is still held after the refused LPT9 open.
            Assert.Equal("1", objTill.SendAndReply(Encoding.Default.GetBytes("x"), 5)(0))
            ' A new session from objMaster.Till finds LPT1 taken by the first one.
            Assert.Equal(cTCPClient2.eComPortStatus.eNotAvailable, objMaster.Till.OpenLPTPort("LPT1", 0, 3, cPrinters.eHandShake.eNone, 0, True, False).m_eResult)
        End Using
    End Sub

    <Fact>
    Public Sub KitchenScreenKeepsItemsUntilItsDayIsReset()
        Using objMaster As New TestMaster
            Dim objTill As cTCPClient2 = objMaster.Till
            ' Items go to a file under KitchenVideo named by today's date as year, month and day
            ' digits.
            Dim szDay As String = Path.Combine(objMaster.AppPath, "KitchenVideo", Today.ToString("yyyyMMdd") & ".txt")
            Assert.True(objTill.SendTransItemsToKV("T1 2x Soup"))
            Assert.True(objTill.SendTransItemsToKV("T2 1x Fish"))
            ' Each call adds one line, in call order.
            Assert.Equal({"T1 2x Soup", "T2 1x Fish"}, File.ReadAllLines(szDay))
            ' Resetting for yesterday leaves today's file in place; resetting for today deletes
            ' it.
            Assert.True(objTill.ResetKVMonitor(Today.AddDays(-1)))
            Assert.True(File.Exists(szDay))
            Assert.True(objTill.ResetKVMonitor(Today))
            Assert.False(File.Exists(szDay))
        End Using
    End Sub
End Class
