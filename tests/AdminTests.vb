Imports System.IO
Imports EposComms
Imports EposDatabase
Imports Xunit

''' <summary>
''' Every test opens its own TestMaster in a Using block, so whatever it holds is disposed when the
''' test ends, even after a failed assertion.
''' </summary>
Public Class AdminTests
    ''' <summary>
    ''' Holds the message of the last OnRecache event; its handler is attached only in
    ''' DbConfigAndWorkingFolderReachTheHost, so in every other test this stays Nothing.
    ''' </summary>
    Private m_szRecache As String
    Private m_szFolder As String

    ''' <summary>
    ''' Both handlers only copy e.Message into a field, so the test can compare it once the client
    ''' call has returned.
    ''' </summary>
    Private Sub OnRecache(ByVal sender As Object, ByVal e As cTCPServer2.TCPServerEventArgs)
        m_szRecache = e.Message
    End Sub

    Private Sub OnWorkingFolderChanged(ByVal sender As Object, ByVal e As cTCPServer2.TCPServerEventArgs)
        m_szFolder = e.Message
    End Sub

    <Fact>
    Public Sub TimeAttendanceLogsOnAndOffAndClosesForgottenShift()
        Using objMaster As New TestMaster
            Dim objTill As cTCPClient2 = objMaster.Till
            Dim dtStart As New Date(2024, 3, 1, 8, 0, 0)
            ' Clerk 7 logs on at 08:00 for job 3; the 10 is the shift limit in hours, and this
            ' first record gets database ID 1.
            Dim objRec As cTimeAttendanceRec = objTill.TaLogonLogoff(7, cTCPClient2.eTALogonType.LogOn, 10, 3, dtStart)
            Assert.True(objRec.m_bLoggedOn)
            Assert.Equal({1L, 3L}, {objRec.m_lDataBaseID, objRec.m_lJob})
            ' A second LogOn an hour later is refused and opens no record, which is why the
            ' records below are numbered 2 and 3 and the list holds exactly three.
            Assert.Equal("Already Logged On", objTill.TaLogonLogoff(7, cTCPClient2.eTALogonType.LogOn, 10, 3, dtStart.AddHours(1)).m_szStatus)
            ' Auto flips the clerk's state: clerk 7 is logged on, so this logs off, and 12:30
            ' minus 08:00 gives 4.5 hours.
            objRec = objTill.TaLogonLogoff(7, cTCPClient2.eTALogonType.Auto, 10, 0, dtStart.AddHours(4.5))
            Assert.False(objRec.m_bLoggedOn)
            Assert.Equal(4.5, objRec.m_dHours)
            ' Shift 2 is left open past the 10 hours: it closes at 10 hours and Auto logs on afresh.
            objTill.TaLogonLogoff(7, cTCPClient2.eTALogonType.Auto, 10, 0, dtStart.AddDays(1))
            ' Record 2 opened a day after the start and is still open 24 hours later, well past
            ' 10, so this Auto call answers as a fresh log-on with ID 3.
            objRec = objTill.TaLogonLogoff(7, cTCPClient2.eTALogonType.Auto, 10, 0, dtStart.AddDays(2))
            Assert.True(objRec.m_bLoggedOn)
            Assert.Equal(3L, objRec.m_lDataBaseID)
            ' TaStatus for clerk 7 finds the still open record 3.
            Assert.Equal(3L, objTill.TaStatus(7, 0).m_lDataBaseID)
            ' Record 3 opened at 08:00 two days after the start; closing it at 17:00 that day
            ' gives 17 − 8 = 9 hours.
            Assert.Equal(9.0, objTill.TaLogoffByID(3, 3, 3, 2024, 17, 0, "").m_dHours)
            ' The Collection is 1-based and in ID order: item 2 is the forgotten shift, capped at
            ' 10 hours rather than 24, and item 3 is the one just closed.
            Dim colList As Collection = objTill.GetTAList
            Assert.Equal(3, colList.Count)
            Assert.Equal(10.0, CType(colList(2), cTimeAttendanceRec).m_dHours)
            Assert.False(CType(colList(3), cTimeAttendanceRec).m_bLoggedOn)
            ' Clerk 8 logs on inside a CommaCulture scope with the fractional limit 10.5, and the
            ' record must still come back with job 4 and a log-on time equal to the start.
            Using New CommaCulture
                objRec = objTill.TaLogonLogoff(8, cTCPClient2.eTALogonType.LogOn, 10.5, 4, dtStart)
            End Using
            ' Comparing Ticks lets the job and the time share one Long array while still demanding
            ' an exact time.
            Assert.Equal({4L, dtStart.Ticks}, {objRec.m_lJob, objRec.m_dtLogOn.Ticks})
        End Using
    End Sub

    <Fact>
    Public Sub LogOffWithoutLogOnChangesNothing()
        Using objMaster As New TestMaster
            Dim objTill As cTCPClient2 = objMaster.Till
            ' Clerk 5 never logged on, so the LogOff is refused: the reply echoes clerk 5 with
            ' database ID 0 and logged off. The values become strings so one array can hold the
            ' mixed types.
            Dim objRec As cTimeAttendanceRec = objTill.TaLogonLogoff(5, cTCPClient2.eTALogonType.LogOff, 8, 0, Now)
            Assert.Equal({"Not Logged On", "5", "0", "False"}, {objRec.m_szStatus, CStr(objRec.m_lClerkID), CStr(objRec.m_lDataBaseID), CStr(objRec.m_bLoggedOn)})
            ' Logging off by ID is refused the same way when no record exists.
            Assert.Equal("Not Logged On", objTill.TaLogoffByID(1, 1, 3, 2024, 17, 0, "").m_szStatus)
            Assert.False(objTill.TaStatus(5, 8).m_bLoggedOn)
            ' None of the refused calls added a record.
            Assert.Equal(0, objTill.GetTAList.Count)
        End Using
    End Sub

    ''' <summary>
    ''' Sets only table and status; with no database ID given, UpdateReservationByID with False adds
    ''' the booking as new, and the next test sees IDs 1, 2 and 3 in the order of adding.
    ''' </summary>
    Private Shared Function Booking(ByVal lTable As Long, ByVal eStatus As cReservationRec.eStatus) As cReservationRec
        Return New cReservationRec With {.m_lTableNo = lTable, .m_eStatus = eStatus}
    End Function

    <Fact>
    Public Sub ReservationsAreListedUpdatedAndRemoved()
        Using objMaster As New TestMaster
            Dim objTill As cTCPClient2 = objMaster.Till
            ' The three adds give ID 1 (table 4, booked), ID 2 (table 5, booked) and ID 3 (table
            ' 4, arrived).
            Assert.True(objTill.UpdateReservationByID(Booking(4, cReservationRec.eStatus.eBooked), False))
            Assert.True(objTill.UpdateReservationByID(Booking(5, cReservationRec.eStatus.eBooked), False))
            Assert.True(objTill.UpdateReservationByID(Booking(4, cReservationRec.eStatus.eArrived), False))
            ' Status eNone matches any status, so both of table 4's bookings count.
            Assert.Equal(2, objTill.GetReservationList(4, cReservationRec.eStatus.eNone).Count)
            ' Table 0 matches every table; the booked ones are IDs 1 and 2, and Collection index 2
            ' is table 5's booking, ID 2.
            Dim objRec As cReservationRec = CType(objTill.GetReservationList(0, cReservationRec.eStatus.eBooked)(2), cReservationRec)
            Assert.Equal({5L, 2L}, {objRec.m_lTableNo, objRec.m_lDataBaseID})
            objRec.m_eStatus = cReservationRec.eStatus.eCancelled
            ' Updating with False and the existing ID 2 changes that booking in place instead of
            ' adding a fourth.
            Assert.True(objTill.UpdateReservationByID(objRec, False))
            Assert.Equal(cReservationRec.eStatus.eCancelled, CType(objTill.GetReservationList(5, cReservationRec.eStatus.eNone)(1), cReservationRec).m_eStatus)
            ' True removes ID 2; RemoveReservationType then removes table 4's arrived booking, ID
            ' 3, which leaves only ID 1.
            Assert.True(objTill.UpdateReservationByID(objRec, True))
            Assert.True(objTill.RemoveReservationType(4, cReservationRec.eStatus.eArrived))
            Dim colLeft As Collection = objTill.GetReservationList(0, cReservationRec.eStatus.eNone)
            Assert.Equal(1L, CType(colLeft(1), cReservationRec).m_lDataBaseID)
            Assert.Equal(1, colLeft.Count)
        End Using
    End Sub

    <Fact>
    Public Sub MissingReservationIsRefused()
        Using objMaster As New TestMaster
            Dim objTill As cTCPClient2 = objMaster.Till
            Dim objRec As cReservationRec = Booking(4, cReservationRec.eStatus.eBooked)
            objRec.m_lDataBaseID = 99
            ' An ID that matches no booking is refused for both update and removal, and the update
            ' does not fall back to adding it.
            Assert.False(objTill.UpdateReservationByID(objRec, False))
            Assert.False(objTill.UpdateReservationByID(objRec, True))
            Assert.Equal(0, objTill.GetReservationList(0, cReservationRec.eStatus.eNone).Count)
        End Using
    End Sub

    <Fact>
    Public Sub NumbersCountPerKindAndReset()
        Using objMaster As New TestMaster
            Dim objTill As cTCPClient2 = objMaster.Till
            ' Bills and tickets are counted apart: two bill numbers give 1 and 2 while the first
            ' ticket is still 1. The array elements run left to right, and with 0 as the second
            ' argument the count passes 2 without wrapping.
            Assert.Equal({1L, 2L, 1L}, {objTill.NextOrderNo(cControl.ControlTypes.eBillNo, 0), objTill.NextOrderNo(cControl.ControlTypes.eBillNo, 0), objTill.NextOrderNo(cControl.ControlTypes.eTicketNo, 0)})
            ' ResetBillNumbers restarts bills at 1 but lets tickets go on to 2.
            Assert.True(objTill.ResetBillNumbers)
            Assert.Equal({1L, 2L}, {objTill.NextOrderNo(cControl.ControlTypes.eBillNo, 0), objTill.NextOrderNo(cControl.ControlTypes.eTicketNo, 0)})
            Assert.True(objTill.ResetTicketNumbers)
            Assert.Equal(1L, objTill.NextOrderNo(cControl.ControlTypes.eTicketNo, 0))
        End Using
    End Sub

    <Fact>
    Public Sub NumberWrapsPastMaximum()
        Using objMaster As New TestMaster
            Dim objTill As cTCPClient2 = objMaster.Till
            ' With 2 as the second argument, the third order number wraps back to 1 instead of
            ' reaching 3.
            Assert.Equal({1L, 2L, 1L}, {objTill.NextOrderNo(cControl.ControlTypes.eOrderNo, 2), objTill.NextOrderNo(cControl.ControlTypes.eOrderNo, 2), objTill.NextOrderNo(cControl.ControlTypes.eOrderNo, 2)})
        End Using
    End Sub

    <Fact>
    Public Sub DbConfigAndWorkingFolderReachTheHost()
        Using objMaster As New TestMaster
            ' The handlers are attached before any client call, so events raised during those
            ' calls are caught.
            AddHandler objMaster.Server.OnRecache, AddressOf OnRecache
            AddHandler objMaster.Server.OnWorkingFolderChanged, AddressOf OnWorkingFolderChanged
            Assert.True(objMaster.Till.UpdateDbConfig("Server=.;Database=Epos"))
            ' The text is written to DbConfig.txt in the master's folder as given, and OnRecache
            ' carries that file's full path.
            Assert.Equal("Server=.;Database=Epos", File.ReadAllText(objMaster.AppPath & "DbConfig.txt"))
            Assert.Equal(objMaster.AppPath & "DbConfig.txt", m_szRecache)
            ' Both AppPath and the new folder are joined to file names with & alone, so each ends
            ' with a separator.
            Dim szNew As String = TestMaster.NewFolder
            ' A track file is placed in the old folder's TrackMaster directory; the count of 0
            ' after the switch shows the tracks are counted in the new folder, not in the one
            ' holding this file.
            File.WriteAllText(Path.Combine(objMaster.AppPath, "TrackMaster", "t.Bin"), "x")
            ' Lines logged so far are skipped, so only lines written by the switch are searched.
            Dim iSeen As Integer = objMaster.StatusLines.Count
            Assert.True(objMaster.Till.SetWorkingFolder(szNew))
            Assert.Equal(szNew, m_szFolder)
            ' The status lines count the new folder's tracks.
            Dim arrLines As List(Of String) = objMaster.StatusLines
            Assert.Contains("Master Tracks                   = 0", arrLines.GetRange(iSeen, arrLines.Count - iSeen))
            ' The next session works in the new folder.
            Assert.True(objMaster.Till.UpdateDbConfig("x"))
            ' DbConfig.txt now appears under the new folder.
            Assert.True(File.Exists(szNew & "DbConfig.txt"))
        End Using
    End Sub

    <Fact>
    Public Sub CashDecSessionEndAndWebOrderStatus()
        Using objMaster As New TestMaster
            Dim objTill As cTCPClient2 = objMaster.Till
            ' Today's date followed by 100000 makes a 14-digit timestamp at 10:00 today, the form
            ' the Sales.txt lines use.
            Dim szToday As String = Today.ToString("yyyyMMdd") & "100000"
            ' The first field picks the terminal, the third the kind (1 here) and the last two are
            ' quantity and value; only terminal 2's 12.5 reaches the sales total, not terminal 3's
            ' 40.
            File.WriteAllText(objMaster.AppPath & "Sales.txt", "2," & szToday & ",1,0,0,0,0,3,12.5" & vbLf & "3," & szToday & ",1,0,0,0,0,1,40" & vbLf)
            Dim objCash As cTCPClient2.cCashDecRequiredResult = objTill.CashDecRequired(Nothing)
            Assert.True(objCash.m_bCashDecRequired)
            Assert.Equal({12.5, 0}, {objCash.m_dSalesTotal, objCash.m_dCashDecTotal})
            ' A kind-7 line worth 12 for terminal 2 makes the declaration total 12, and no
            ' declaration is required any longer.
            File.AppendAllText(objMaster.AppPath & "Sales.txt", "2," & szToday & ",7,0,0,0,0,1,12" & vbLf)
            objCash = objTill.CashDecRequired(Nothing)
            Assert.False(objCash.m_bCashDecRequired)
            Assert.Equal(12.0, objCash.m_dCashDecTotal)

            ' A second call with the same values except 6 for 5 replaces the first line instead of
            ' adding one.
            Assert.True(objTill.RecordEndOfSession(New Date(2024, 3, 1), "G1", "Bar", 4, 2, 5, True, False))
            Assert.True(objTill.RecordEndOfSession(New Date(2024, 3, 1), "G1", "Bar", 4, 2, 6, True, False))
            Dim arrLines() As String = File.ReadAllLines(objMaster.AppPath & "EndOfSession.dat")
            Assert.Equal(1, arrLines.Length)
            ' Fields are joined with character 31, and the date is written as day, month and year.
            Assert.Equal({"G1", "Bar", "1", "3", "2024", "4", "2", "6", "True", "False"}, arrLines(0).Split(ChrW(31)))
            ' An empty first text argument is refused.
            Assert.False(objTill.RecordEndOfSession(New Date(2024, 3, 1), "", "Bar", 4, 2, 6, True, False))

            ' The second call replaces the first: one line remains, with 4 in place of 3, and its
            ' fields are joined with character 4.
            Assert.True(objTill.RemoteSetWebOrderStatus(2, 3, 77, 1001))
            Assert.True(objTill.RemoteSetWebOrderStatus(2, 4, 77, 1001))
            arrLines = File.ReadAllLines(objMaster.AppPath & "WebOrderStatus.dat")
            Assert.Equal(1, arrLines.Length)
            Assert.Equal({"2", "4", "77", "1001"}, arrLines(0).Split(Chr(4)))
        End Using
    End Sub

    ''' <summary>
    ''' The recorded time of the last line of a clock stand-in file.
    ''' </summary>
    Private Shared Function ClockSetTo(ByVal szAppPath As String) As Date
        Dim arrLines() As String = File.ReadAllLines(szAppPath & "DeviceDateTime.txt")
        ' The first 19 characters of the last line are parsed by Date.Parse under the current
        ' culture; a shorter line makes Substring throw.
        Return Date.Parse(arrLines(arrLines.Length - 1).Substring(0, 19))
    End Function

    <Fact>
    Public Sub ClocksAreSetFromTheOtherTill()
        Using objMaster As New TestMaster
            Dim objTill As cTCPClient2 = objMaster.Till
            ' SetDateAndTime sets the till's clock file under TillPath, and SendDateAndTime sets
            ' the master's under AppPath; each recorded time must fall between 5 seconds before
            ' the check and a second or two after it.
            Assert.True(objTill.SetDateAndTime)
            Assert.InRange(ClockSetTo(objMaster.TillPath), Now.AddSeconds(-5), Now.AddSeconds(1))
            Assert.True(objTill.SendDateAndTime)
            Assert.InRange(ClockSetTo(objMaster.AppPath), Now.AddSeconds(-5), Now.AddSeconds(2))
        End Using
    End Sub

    <Fact>
    Public Sub RunJobAllTerminalsReachesOtherTillsAndTakesUnreachableOffLine()
        Using objMaster As New TestMaster(TestMaster.Settings(1, True), 16000)
            Dim objTill As cTCPClient2 = objMaster.Till
            ' The jobs reach the master: the table setting lands in its TableEnabled.dat and the
            ' date job sets its clock.
            objTill.RunJobAllTerminals(False, cTCPServer2.IRCJobTypes.SetTableEnabledDisabled, "12,False")
            objTill.RunJobAllTerminals(False, cTCPServer2.IRCJobTypes.SetDateAndTime, "")
            Assert.Equal("12,False", File.ReadAllText(objMaster.AppPath & "TableEnabled.dat").Trim)
            Assert.InRange(ClockSetTo(objMaster.AppPath), Now.AddSeconds(-5), Now.AddSeconds(2))
            ' Once a run has reached it, terminal 1 shows as on line in the terminal records under
            ' AppPath.
            Assert.True(cGlobal.FindTerminal(objMaster.AppPath, 1, Nothing).OnLine)
            ' Till 1 can no longer be reached.
            objMaster.Server.StopServer(False)
            ' With the master's server stopped, the next run cannot reach terminal 1 and marks it
            ' off line, while terminal 2 stays on line.
            objTill.RunJobAllTerminals(False, cTCPServer2.IRCJobTypes.SetDateAndTime, "")
            Assert.False(cGlobal.FindTerminal(objMaster.AppPath, 1, Nothing).OnLine)
            Assert.True(cGlobal.FindTerminal(objMaster.AppPath, 2, Nothing).OnLine)
        End Using
    End Sub

    ''' <summary>
    ''' Fields are terminal, timestamp, kind (2 for PLU, 1 for fixed totals), item, three zero
    ''' fields, quantity and value. Terminal 2's item 10 has 2 at 5 and 1 at 2.5, its item 11 has 1
    ''' at 4, terminal 3's item 10 has 9 at 99, and terminal 2's kind-1 line is 1 at 11.5.
    ''' </summary>
    Private Const SALES As String = "2,20240301100000,2,10,0,0,0,2,5" & vbLf & "2,20240301110000,2,10,0,0,0,1,2.5" & vbLf &
        "2,20240301110000,2,11,0,0,0,1,4" & vbLf & "3,20240301110000,2,10,0,0,0,9,99" & vbLf & "2,20240301110000,1,0,0,0,0,1,11.5" & vbLf

    <Fact>
    Public Sub ReportsAndTotalsComeFromTheSalesFigures()
        Using objMaster As New TestMaster
            File.WriteAllText(objMaster.AppPath & "Sales.txt", SALES)
            Dim objTill As cTCPClient2 = objMaster.Till
            Dim dtDay As New Date(2024, 3, 1)
            ' Terminal 2, item 10: two lines, quantity 2 + 1 = 3 and value 5 + 2.5 = 7.5; terminal
            ' 3's line on the same item is left out.
            Dim objTotals As cSalesHistory.GetSalesResult = objTill.GetSalesTotals(2, cReportTotals.eNumReports.ePluSales, 10, 0, 0, 0, dtDay)
            Assert.False(objTotals.m_bError)
            Assert.Equal({3.0, 7.5, 2.0}, {objTotals.m_dQty, objTotals.m_dValue, objTotals.m_lCount})
            ' Each report name is followed by character 3. The file has a header per report, one
            ' line per item giving item, three zeros, quantity and value, then a total: 3 + 1 = 4
            ' for 7.5 + 4 = 11.5.
            Dim objReport As cTCPClient2.cGetReportFileResult = objTill.GetReportFile(2, 1, "ePluSales" & Chr(3) & "eFixedTotals" & Chr(3), dtDay)
            Assert.True(objReport.m_bOK)
            Assert.Equal({"PluSales Ecr 2 01/03/2024", "10,0,0,0,3,7.5", "11,0,0,0,1,4", "Total,4,11.5", "FixedTotals Ecr 2 01/03/2024", "0,0,0,0,1,11.5", "Total,1,11.5"}, File.ReadAllLines(objReport.m_szFileName))
            Dim objBackOffice As cTCPClient2.Return_Result = objTill.GetBackOfficeReport(cGlobal.FindTerminal(objMaster.AppPath, 2, Nothing), 1, dtDay, "2")
            Assert.Equal(4, File.ReadAllLines(objBackOffice.szFileName).Length)
            ' Completing ECR 2's PLU report starts its figures afresh; the back office then clears the rest.
            Assert.True(objTill.CompleteReport(2, "ePluSales"))
            ' After the completion, terminal 2 counts no PLU lines while terminal 3's item 10
            ' keeps its 9.
            Assert.Equal(0L, objTill.GetSalesTotals(2, cReportTotals.eNumReports.ePluSales, 10, 0, 0, 0, dtDay).m_lCount)
            Assert.Equal(9.0, objTill.GetSalesTotals(3, cReportTotals.eNumReports.ePluSales, 10, 0, 0, 0, dtDay).m_dQty)
            Assert.Equal(cTCPDataBuffer2.enumStatusTypes.OK, objTill.ClearBackOfficeReport("X2a").eStatus)
            ' Sales.txt keeps only terminal 2's kind-1 line: the completed PLU lines and terminal
            ' 3's line are gone.
            Assert.Equal({"2,20240301110000,1,0,0,0,0,1,11.5"}, File.ReadAllLines(objMaster.AppPath & "Sales.txt"))
            ' An unknown report name is refused.
            Assert.False(objTill.CompleteReport(2, "eNoSuchReport"))
        End Using
    End Sub
End Class
