Imports System.Globalization
Imports System.IO
Imports System.Threading
Imports EposDatabase

' Till administration, clock, time and attendance, reservations, numbers and reports.
Partial Public Class cTCPSession
    ''' <summary>
    ''' The database settings file UpdateDbConfig writes in the app folder.
    ''' </summary>
    Private Const DB_CONFIG_FILE As String = "DbConfig.txt"

    ''' <summary>
    ''' Handles the till administration jobs and sends each reply itself, except the report jobs,
    ''' which reply inside DoReportJob. It returns False only for a job it does not know, and sends
    ''' nothing in that case.
    ''' </summary>
    Private Function DoAdminJob(ByVal eJob As cTCPServer2.IRCJobTypes, ByVal szData As String) As Boolean
        Dim arrFields() As String
        Select Case eJob
            Case cTCPServer2.IRCJobTypes.TALogonLogoff, cTCPServer2.IRCJobTypes.TAStatus, cTCPServer2.IRCJobTypes.TaLogoffByID
                ' The reply is the ReplyString of the record DoTimeAttendance returns, so the
                ' client reads the outcome from its status text, not from a 1/0 flag.
                SendReply(DoTimeAttendance(eJob, SplitData(szData, ","c, 10)).ReplyString)
            Case cTCPServer2.IRCJobTypes.TAList
                ' The whole table is sent unfiltered, one stored line per record, joined by Lf. An
                ' empty table gives an empty reply.
                SendReply(String.Join(ControlChars.Lf, LoadTable("TimeAttendance")))

            Case cTCPServer2.IRCJobTypes.GetReservations
                ' Fields are tableNo,status, filtered by IsReservationOf. A table of 0 or a status
                ' of eNone matches everything, and no match gives an empty reply.
                arrFields = SplitData(szData, ","c, 2)
                Dim arrReply As New List(Of String)
                For Each objRec As cReservationRec In LoadReservations()
                    If IsReservationOf(objRec, arrFields) Then arrReply.Add(objRec.ReplyString)
                Next
                SendReply(String.Join(ControlChars.Lf, arrReply))
            Case cTCPServer2.IRCJobTypes.UpdateReservationByID, cTCPServer2.IRCJobTypes.DeleteReservationByID, cTCPServer2.IRCJobTypes.RemoveReservationType
                SendReply(DoReservation(eJob, szData))

            Case cTCPServer2.IRCJobTypes.NextOrderNo
                ' billType,maxNo: the next number of the kind, back to 1 past the maximum.
                arrFields = SplitData(szData, ","c, 2)
                Dim lNext As Long
                SyncLock m_objTableLock
                    ' The Control line is keyed on billType (field 0), and field 1 holds the last
                    ' number issued. For example, a stored line "3,41" gives 42. The read and the
                    ' write happen under one lock, so two requests sharing m_objTableLock cannot
                    ' be handed the same number.
                    lNext = cUtilities.StringToLong(SplitData(KeyedLine("Control", ","c, 0, arrFields(0)), ","c, 2)(1)) + 1
                    ' A positive maxNo wraps the counter. For example, with a stored 50 and maxNo
                    ' 50, lNext is 51, which is over the maximum, so it becomes 1. A maxNo of 0 or
                    ' less means no wrap.
                    If cUtilities.StringToLong(arrFields(1)) > 0 AndAlso lNext > cUtilities.StringToLong(arrFields(1)) Then lNext = 1
                    ' The line is rewritten as just "billType,lNext", so any other fields the line
                    ' held are dropped.
                    SetKeyedLine("Control", ","c, 0, arrFields(0) & "," & lNext)
                End SyncLock
                SendReply(CStr(lNext))
            Case cTCPServer2.IRCJobTypes.ResetBillNumbers
                ' Stores 0 as the last number under the eBillNo key, so the next NextOrderNo for
                ' that kind returns 1. That holds only if the client passes the same number as its
                ' billType.
                SetKeyedLine("Control", ","c, 0, CInt(cControl.ControlTypes.eBillNo) & ",0")
                SendReply("1")
            Case cTCPServer2.IRCJobTypes.ResetTicketNumbers
                SetKeyedLine("Control", ","c, 0, CInt(cControl.ControlTypes.eTicketNo) & ",0")
                SendReply("1")

            Case cTCPServer2.IRCJobTypes.UpdateDbConfig
                ' The payload is Base64 of UTF-8 text. If it does not decode, the reply is "0"
                ' plus a reason and the file is left untouched.
                Dim szConfig As String = FromBase64(szData)
                If szConfig Is Nothing Then
                    SendReply("0" & ControlChars.Lf & "Invalid Data")
                Else
                    ' The whole file is replaced. OnRecache is raised only after the write, so its
                    ' handlers read the new settings, and the client's "1" goes out only once they
                    ' return.
                    File.WriteAllText(m_szAppPath & DB_CONFIG_FILE, szConfig)
                    RaiseEvent OnRecache(Me, New cTCPServer2.TCPServerEventArgs(Thread.CurrentThread.ManagedThreadId, m_iFromEcr, eJob, m_szClientIP, m_szAppPath & DB_CONFIG_FILE))
                    SendReply("1")
                End If
            Case cTCPServer2.IRCJobTypes.SetWorkingFolder
                Dim szFolder As String = FromBase64(szData)
                ' The folder must already exist as seen from this machine. Nothing is created
                ' here.
                If szFolder Is Nothing OrElse Not Directory.Exists(szFolder) Then
                    SendReply("0" & ControlChars.Lf & "Folder Not Found")
                Else
                    ' A trailing separator is added because paths are built by plain
                    ' concatenation, as in m_szAppPath & DB_CONFIG_FILE. For example, "D:\Epos"
                    ' becomes "D:\Epos\", so the file resolves to "D:\Epos\DbConfig.txt" rather
                    ' than "D:\EposDbConfig.txt". This session's own m_szAppPath is not changed
                    ' here.
                    If Not szFolder.EndsWith("\") AndAlso Not szFolder.EndsWith("/") Then szFolder &= Path.DirectorySeparatorChar
                    RaiseEvent OnWorkingFolderChanged(Me, New cTCPServer2.TCPServerEventArgs(Thread.CurrentThread.ManagedThreadId, m_iFromEcr, eJob, m_szClientIP, szFolder))
                    SendReply("1")
                End If
            Case cTCPServer2.IRCJobTypes.CashDecRequired
                ' The asking till's takings and cash declarations of today; a declaration is
                ' wanted once it has takings and no declaration.
                Dim dSales As Double = 0
                ' Only the asking till (m_iFromEcr) and only today's date on this machine's clock
                ' are counted.
                Dim dCashDec As Double = 0
                Dim bDeclared As Boolean = False
                For Each objSale As cSalesFigures In LoadSales()
                    If objSale.m_iEcrNo <> m_iFromEcr OrElse objSale.m_dtDate.Date <> Today Then Continue For
                    ' Example: eFixedTotals lines of 100 and 50 with no declaration give the reply
                    ' "1,150,0". A single declaration, even one of 0, turns the flag to "0".
                    If objSale.m_eReport = cReportTotals.eNumReports.eFixedTotals Then dSales += objSale.m_dValue
                    If objSale.m_eReport = cReportTotals.eNumReports.eCashDeclaration Then
                        dCashDec += objSale.m_dValue
                        bDeclared = True
                    End If
                Next
                ' The reply is flag,takings,declared. A till with zero takings never needs a
                ' declaration.
                SendReply(If(dSales <> 0 AndAlso Not bDeclared, "1", "0") & "," & Number(dSales) & "," & Number(dCashDec))
            Case cTCPServer2.IRCJobTypes.EndOfSessionMarker
                ' GUID,location,d,M,yyyy,sessionNo,tillNo,newSessionNo,selected,sessionsFromTill
                arrFields = SplitData(szData, ChrW(31), 10)
                If arrFields(0).Length = 0 OrElse DayAt(arrFields, 2) = Date.MinValue Then
                    SendReply("0" & ControlChars.Lf & "Invalid Session")
                Else
                    ' The whole payload is stored keyed on the GUID, so a repeated marker for the
                    ' same session replaces the earlier one.
                    SetKeyedLine("EndOfSession", ChrW(31), 0, szData)
                    SendReply("1")
                End If
            Case cTCPServer2.IRCJobTypes.RemoteSetWebOrderStatus
                ' ecrNo,status,customerID,orderNo: the order's latest status.
                If cUtilities.StringToLong(SplitData(szData, Chr(4), 4)(3)) <= 0 Then
                    SendReply("0" & ControlChars.Lf & "Invalid Order")
                Else
                    SetKeyedLine("WebOrderStatus", Chr(4), 3, szData)
                    SendReply("1")
                End If
            Case cTCPServer2.IRCJobTypes.SetTableEnabledDisabled
                ' tableNo,enabled (True/False): the table's latest state.
                If cUtilities.StringToLong(SplitData(szData, ","c, 2)(0)) <= 0 Then
                    SendReply("0" & ControlChars.Lf & "Invalid Table")
                Else
                    ' Keyed on the table number in field 0. The enabled text is stored exactly as
                    ' sent and is not checked.
                    SetKeyedLine("TableEnabled", ","c, 0, szData)
                    SendReply("1")
                End If

            Case cTCPServer2.IRCJobTypes.GetDateAndTime
                ' Now is read once, so all seven fields belong to the same instant. Reading it per
                ' field could mix values across a second or minute boundary. The last field is
                ' DayOfWeek, where 0 is Sunday.
                Dim dtNow As Date = Now
                SendReply(dtNow.Day & "," & dtNow.Month & "," & dtNow.Year & "," & dtNow.Hour & "," & dtNow.Minute & "," & dtNow.Second & "," & CInt(dtNow.DayOfWeek))
            Case cTCPServer2.IRCJobTypes.SetDateAndTime
                ' H,m,s,d,M,yyyy
                arrFields = SplitData(szData, ","c, 6)
                ' The payload order is H,m,s,d,M,yyyy, while MakeDate takes d,M,yyyy,H,m,s, which
                ' is why the fields are read as 3,4,5,0,1,2.
                Dim dtNew As Date = cUtilities.MakeDate(cUtilities.StringToInt(arrFields(3)), cUtilities.StringToInt(arrFields(4)), cUtilities.StringToInt(arrFields(5)), cUtilities.StringToInt(arrFields(0)), cUtilities.StringToInt(arrFields(1)), cUtilities.StringToInt(arrFields(2)))
                ' A year of 1900 or earlier is refused, which also covers Date.MinValue.
                If dtNew.Year > 1900 Then
                    Dim objClock As New DeviceDateTime
                    objClock.SetDeviceTime(m_szAppPath, dtNew, "cTCPSession.SetDateAndTime")
                    SendReply("1")
                Else
                    SendReply("0" & ControlChars.Lf & "Invalid Date")
                End If

            Case cTCPServer2.IRCJobTypes.GetSalesTotals, cTCPServer2.IRCJobTypes.GetReport, cTCPServer2.IRCJobTypes.BackOfficeGetSalesData, cTCPServer2.IRCJobTypes.BackOfficeClearSalesData, cTCPServer2.IRCJobTypes.CompleteReportData
                ' These jobs send their own replies, including the error cases.
                DoReportJob(eJob, szData)
            Case Else
                ' No reply is sent for an unhandled job.
                Return False
        End Select
        Return True
    End Function

#Region "Time and attendance"

    ''' <summary>
    ''' TALogonLogoff (clerkID,mode,hoursTolerance,job,yyyy,M,d,H,m,s), TAStatus (clerkID,
    ''' hoursTolerance) and TaLogoffByID (databaseID,d,M,yyyy,H,min) on the TimeAttendance table.
    ''' The answer is the clerk's record; m_szStatus says what was done.
    ''' </summary>
    Private Function DoTimeAttendance(ByVal eJob As cTCPServer2.IRCJobTypes, ByVal arrFields() As String) As cTimeAttendanceRec
        ' The load, change and save all run under m_objTableLock, so concurrent requests cannot
        ' overwrite each other's changes to the table.
        SyncLock m_objTableLock
            Dim lID As Long = cUtilities.StringToLong(arrFields(0))
            ' The first record still logged on under the ID: the record's own ID for TaLogoffByID,
            ' otherwise the clerk's.
            Dim objOpen As cTimeAttendanceRec = Nothing
            Dim arrRecs As New List(Of cTimeAttendanceRec)
            ' All records are kept in file order so the whole table can be written back. objOpen
            ' is the same object held in arrRecs, so TALogOff changes made through it are saved
            ' with the rest.
            For Each szLine As String In LoadTable("TimeAttendance")
                Dim objRec As New cTimeAttendanceRec
                objRec.DecodeReplyString(szLine)
                arrRecs.Add(objRec)
                If objOpen Is Nothing AndAlso objRec.m_bLoggedOn AndAlso lID = If(eJob = cTCPServer2.IRCJobTypes.TaLogoffByID, objRec.m_lDataBaseID, objRec.m_lClerkID) Then objOpen = objRec
            Next
            Dim objResult As New cTimeAttendanceRec

            ' TaLogoffByID looks up the open record by its database ID. When there is none, the
            ' answer carries that ID with the status "Not Logged On", and the table is saved
            ' unchanged.
            If eJob = cTCPServer2.IRCJobTypes.TaLogoffByID Then
                If objOpen Is Nothing Then
                    objResult.m_lDataBaseID = lID
                    objResult.m_szStatus = "Not Logged On"
                Else
                    ' Fields 1 to 5 are d,M,yyyy,H,min. Seconds are taken as 0.
                    TALogOff(objOpen, cUtilities.MakeDate(cUtilities.StringToInt(arrFields(1)), cUtilities.StringToInt(arrFields(2)), cUtilities.StringToInt(arrFields(3)), cUtilities.StringToInt(arrFields(4)), cUtilities.StringToInt(arrFields(5)), 0))
                    objResult = objOpen
                End If
            Else
                ' TAStatus has the tolerance in field 1 and uses this machine's clock.
                ' TALogonLogoff has the mode in field 1, the tolerance in field 2 and the client's
                ' own time in fields 4 to 9.
                Dim dtNow As Date = Now
                Dim dTolerance As Double = cUtilities.StringToDouble(arrFields(1))
                Dim eMode As cTCPClient2.eTALogonType = cTCPClient2.eTALogonType.UNKNOWN
                If eJob = cTCPServer2.IRCJobTypes.TALogonLogoff Then
                    eMode = CType(cUtilities.StringToInt(arrFields(1)), cTCPClient2.eTALogonType)
                    dTolerance = cUtilities.StringToDouble(arrFields(2))
                    ' The client sends yyyy,M,d,H,m,s, and MakeDate wants d,M,yyyy, hence the
                    ' order 6,5,4,7,8,9.
                    dtNow = cUtilities.MakeDate(cUtilities.StringToInt(arrFields(6)), cUtilities.StringToInt(arrFields(5)), cUtilities.StringToInt(arrFields(4)), cUtilities.StringToInt(arrFields(7)), cUtilities.StringToInt(arrFields(8)), cUtilities.StringToInt(arrFields(9)))
                End If
                objResult.m_lClerkID = lID
                objResult.m_szStatus = "Not Logged On"
                ' A shift open longer than the tolerance was never closed: it ends at the tolerance.
                If objOpen IsNot Nothing AndAlso dTolerance > 0 AndAlso (dtNow - objOpen.m_dtLogOn).TotalHours > dTolerance Then
                    TALogOff(objOpen, objOpen.m_dtLogOn.AddHours(dTolerance))
                    objOpen = Nothing
                End If
                If objOpen IsNot Nothing Then objResult = objOpen
                ' TAStatus leaves eMode as UNKNOWN. A TALogonLogoff mode outside the named ones
                ' toggles the clerk's state.
                Select Case eMode
                    Case cTCPClient2.eTALogonType.UNKNOWN
                        ' TAStatus: the record as it stands.
                    Case cTCPClient2.eTALogonType.LogOn
                        If objOpen Is Nothing Then
                            ' The job in field 3 is used only when a new shift starts.
                            objResult = TALogOn(arrRecs, lID, arrFields(3), dtNow)
                        Else
                            ' A copy, so the table keeps the record's own status.
                            objResult = New cTimeAttendanceRec
                            objResult.DecodeReplyString(objOpen.ReplyString)
                            objResult.m_szStatus = "Already Logged On"
                        End If
                    Case cTCPClient2.eTALogonType.LogOff
                        ' Logging off a clerk who is not logged on changes nothing, and the answer
                        ' stays "Not Logged On".
                        If objOpen IsNot Nothing Then TALogOff(objOpen, dtNow)
                    Case Else
                        If objOpen Is Nothing Then
                            objResult = TALogOn(arrRecs, lID, arrFields(3), dtNow)
                        Else
                            TALogOff(objOpen, dtNow)
                        End If
                End Select
            End If
            ' The table is rewritten on every call, so a shift closed by the tolerance during a
            ' status query is kept.
            Dim arrLines As New List(Of String)
            For Each objRec As cTimeAttendanceRec In arrRecs
                arrLines.Add(objRec.ReplyString)
            Next
            SaveTable("TimeAttendance", arrLines)
            Return objResult
        End SyncLock
    End Function

    ''' <summary>
    ''' Adds the new record to arrRecs, so the caller's save includes it.
    ''' </summary>
    Private Function TALogOn(ByVal arrRecs As List(Of cTimeAttendanceRec), ByVal lClerkID As Long, ByVal szJob As String, ByVal dtNow As Date) As cTimeAttendanceRec
        ' The highest ID (0 when there is no record).
        Dim lLast As Long = 0
        For i As Integer = 0 To arrRecs.Count - 1
            ' The i = 0 test seeds lLast from the first record. For example, IDs 3, 7 and 5 give 8
            ' as the new ID, and an empty table gives 1.
            If i = 0 OrElse arrRecs(i).m_lDataBaseID > lLast Then lLast = arrRecs(i).m_lDataBaseID
        Next
        Dim objRec As New cTimeAttendanceRec
        objRec.m_lDataBaseID = lLast + 1
        objRec.m_lClerkID = lClerkID
        objRec.m_lJob = cUtilities.StringToLong(szJob)
        objRec.m_dtLogOn = dtNow
        objRec.m_bLoggedOn = True
        objRec.m_szStatus = "Logged On"
        arrRecs.Add(objRec)
        Return objRec
    End Function

    ''' <summary>
    ''' Changes the passed record in place, which is how the logoff reaches the table held by the
    ''' caller.
    ''' </summary>
    Private Sub TALogOff(ByVal objRec As cTimeAttendanceRec, ByVal dtOff As Date)
        objRec.m_dtLogOff = dtOff
        objRec.m_bLoggedOn = False
        ' Example: 08:00 to 16:20 is 8.333 hours, stored as 8.33.
        objRec.m_dHours = Math.Round((dtOff - objRec.m_dtLogOn).TotalHours, 2)
        objRec.m_szStatus = "Logged Off"
    End Sub

#End Region

#Region "Reservations"

    ''' <summary>
    ''' Every stored line becomes one record, in file order.
    ''' </summary>
    Private Function LoadReservations() As List(Of cReservationRec)
        Dim arrRecs As New List(Of cReservationRec)
        For Each szLine As String In LoadTable("Reservations")
            Dim objRec As New cReservationRec
            objRec.DecodeString(szLine)
            arrRecs.Add(objRec)
        Next
        Return arrRecs
    End Function

    ''' <summary>
    ''' True when the reservation is of table arrFields(0) (0: any) and status arrFields(1) (eNone: any).
    ''' </summary>
    Private Function IsReservationOf(ByVal objRec As cReservationRec, ByVal arrFields() As String) As Boolean
        Dim lTable As Long = cUtilities.StringToLong(arrFields(0))
        Dim eStatus As cReservationRec.eStatus = CType(cUtilities.StringToInt(arrFields(1)), cReservationRec.eStatus)
        ' Example: fields "5" and the eNone status select every reservation of table 5, while
        ' table 0 with a status selects that status on every table.
        Return (lTable = 0 OrElse objRec.m_lTableNo = lTable) AndAlso (eStatus = cReservationRec.eStatus.eNone OrElse objRec.m_eStatus = eStatus)
    End Function

    ''' <summary>
    ''' UpdateReservationByID (a record: ID 0 adds it under a new ID, any other ID replaces that
    ''' reservation), DeleteReservationByID (an ID) and RemoveReservationType (tableNo,status).
    ''' </summary>
    Private Function DoReservation(ByVal eJob As cTCPServer2.IRCJobTypes, ByVal szData As String) As String
        ' The load, change and save of the table happen under m_objTableLock.
        SyncLock m_objTableLock
            Dim arrRecs As List(Of cReservationRec) = LoadReservations()
            Dim objRec As New cReservationRec
            Select Case eJob
                Case cTCPServer2.IRCJobTypes.UpdateReservationByID
                    ' Returning from inside SyncLock still releases the lock.
                    objRec.DecodeString(szData)
                    ' The first reservation of the ID, and the highest ID (0 when there is none).
                    Dim iFound As Integer = -1
                    Dim lLast As Long = 0
                    For i As Integer = 0 To arrRecs.Count - 1
                        If iFound < 0 AndAlso arrRecs(i).m_lDataBaseID = objRec.m_lDataBaseID Then iFound = i
                        If i = 0 OrElse arrRecs(i).m_lDataBaseID > lLast Then lLast = arrRecs(i).m_lDataBaseID
                    Next
                    ' ID 0 means a new reservation, which takes the highest ID plus 1. Any other
                    ' ID replaces only the first record holding it, and an unknown ID returns the
                    ' failure without saving.
                    If objRec.m_lDataBaseID = 0 Then
                        objRec.m_lDataBaseID = lLast + 1
                        arrRecs.Add(objRec)
                    ElseIf iFound < 0 Then
                        Return "0" & ControlChars.Lf & "Reservation Not Found"
                    Else
                        arrRecs(iFound) = objRec
                    End If
                Case cTCPServer2.IRCJobTypes.DeleteReservationByID
                    Dim iCount As Integer = arrRecs.Count
                    ' Walking backwards lets RemoveAt run without skipping the next item. Every
                    ' record with the ID is removed, not just the first.
                    For i As Integer = arrRecs.Count - 1 To 0 Step -1
                        If arrRecs(i).m_lDataBaseID = cUtilities.StringToLong(szData) Then arrRecs.RemoveAt(i)
                    Next
                    ' If nothing was removed, the reply is a failure and the table is not
                    ' rewritten.
                    If arrRecs.Count = iCount Then Return "0" & ControlChars.Lf & "Reservation Not Found"
                Case Else
                    ' Unlike GetReservations, the fields here are separated by ChrW(31). Table 0
                    ' with eNone removes every reservation, and the reply is "1" even when nothing
                    ' matched.
                    Dim arrFields() As String = SplitData(szData, ChrW(31), 2)
                    For i As Integer = arrRecs.Count - 1 To 0 Step -1
                        If IsReservationOf(arrRecs(i), arrFields) Then arrRecs.RemoveAt(i)
                    Next
            End Select
            Dim arrLines As New List(Of String)
            For Each objReservation As cReservationRec In arrRecs
                arrLines.Add(objReservation.ReplyString)
            Next
            SaveTable("Reservations", arrLines)
        End SyncLock
        Return "1"
    End Function

#End Region

#Region "Reports"

    Private Function LoadSales() As List(Of cSalesFigures)
        SyncLock m_objTableLock
            ' The file is read under the lock, so a read cannot run in the middle of a clear
            ' rewriting it.
            Return cSalesFigures.Load(m_szAppPath)
        End SyncLock
    End Function

    ''' <summary>
    ''' The reports named in szNames (cReportTotals.eNumReports names or numbers, separated or
    ''' ended by Chr(3)); Nothing when one is unknown or none is named.
    ''' </summary>
    Private Function ReportsNamed(ByVal szNames As String) As List(Of cReportTotals.eNumReports)
        Dim arrReports As New List(Of cReportTotals.eNumReports)
        ' Empty pieces are skipped, so a trailing Chr(3) is harmless.
        For Each szName As String In szNames.Split(Chr(3))
            If szName.Length = 0 Then Continue For
            Dim eReport As cReportTotals.eNumReports
            ' TryParse accepts names without regard to case, and also plain numbers. IsDefined
            ' then refuses numbers with no member, such as "999". eNone is refused too, and one
            ' bad name fails the whole list.
            If Not [Enum].TryParse(szName, True, eReport) OrElse Not [Enum].IsDefined(GetType(cReportTotals.eNumReports), eReport) OrElse eReport = cReportTotals.eNumReports.eNone Then Return Nothing
            arrReports.Add(eReport)
        Next
        If arrReports.Count = 0 Then Return Nothing
        Return arrReports
    End Function

    ''' <summary>
    ''' The sales-figure jobs. GetSalesTotals: ecr,report,offset,subOffset,subOffset2,totalField,d,M,yyyy
    ''' (Chr(4) after each). GetReport: ecr,d,M,yyyy,names (Chr(4) between). BackOfficeGetSalesData:
    ''' report,d,M,yyyy. BackOfficeClearSalesData: report. CompleteReportData: ecr,names (Chr(4)
    ''' between); a completed report starts the till's figures of those reports afresh.
    ''' </summary>
    Private Sub DoReportJob(ByVal eJob As cTCPServer2.IRCJobTypes, ByVal szData As String)
        Dim arrFields() As String
        Dim arrReports As List(Of cReportTotals.eNumReports)
        Dim dtDay As Date
        Select Case eJob
            Case cTCPServer2.IRCJobTypes.GetSalesTotals
                ' Fields 6 to 8 are d,M,yyyy.
                arrFields = SplitData(szData, Chr(4), 9)
                dtDay = DayAt(arrFields, 6)
                If dtDay = Date.MinValue Then
                    SendReply("0" & ControlChars.Lf & "Invalid Date")
                    Exit Sub
                End If
                Dim objResult As New cSalesHistory.GetSalesResult
                For Each objSale As cSalesFigures In LoadSales()
                    ' The report is compared as its number. A line is summed only when all seven
                    ' keys match.
                    If objSale.m_iEcrNo = cUtilities.StringToInt(arrFields(0)) AndAlso objSale.m_dtDate.Date = dtDay AndAlso objSale.m_eReport = cUtilities.StringToInt(arrFields(1)) AndAlso
                       objSale.m_lOffset = cUtilities.StringToLong(arrFields(2)) AndAlso objSale.m_lSubOffset = cUtilities.StringToLong(arrFields(3)) AndAlso
                       objSale.m_lSubOffset2 = cUtilities.StringToLong(arrFields(4)) AndAlso objSale.m_iTotalField = cUtilities.StringToInt(arrFields(5)) Then
                        objResult.m_dQty += objSale.m_dQty
                        objResult.m_dValue += objSale.m_dValue
                        objResult.m_lCount += 1
                    End If
                Next
                ' When nothing matches, the reply is still "1" with zero quantity, value and
                ' count.
                SendReply("1" & ControlChars.Lf & objResult.TcpSendString(Chr(4)))

            Case cTCPServer2.IRCJobTypes.GetReport, cTCPServer2.IRCJobTypes.BackOfficeGetSalesData
                Dim bBackOffice As Boolean = eJob = cTCPServer2.IRCJobTypes.BackOfficeGetSalesData
                ' Both formats put the date at fields 1 to 3. iEcr is used only by GetReport,
                ' since for BackOfficeGetSalesData field 0 holds report names.
                arrFields = If(bBackOffice, SplitData(szData, ","c, 4), SplitData(szData, Chr(4), 5))
                Dim iEcr As Integer = cUtilities.StringToInt(arrFields(0))
                ' The report list may hold several names separated by Chr(3) in either format.
                arrReports = ReportsNamed(If(bBackOffice, arrFields(0), arrFields(4)))
                dtDay = DayAt(arrFields, 1)
                If arrReports Is Nothing OrElse dtDay = Date.MinValue Then
                    SendReply("0" & ControlChars.Lf & "Unknown Report Or Date")
                    Exit Sub
                End If
                Dim arrSales As New List(Of cSalesFigures)
                For Each objSale As cSalesFigures In LoadSales()
                    ' At this point lines from every till are kept. GetReport narrows them to iEcr
                    ' per report further down.
                    If objSale.m_dtDate.Date = dtDay AndAlso arrReports.Contains(objSale.m_eReport) Then arrSales.Add(objSale)
                Next
                Dim objText As New Text.StringBuilder
                If bBackOffice Then
                    ' Every till's sales lines of the report, as the sales file has them.
                    For Each objSale As cSalesFigures In arrSales
                        objText.AppendLine(objSale.Line)
                    Next
                Else
                    ' Each report: a heading, a line per offset (offset,subOffset,subOffset2,
                    ' totalField,qty,value) in the order the offsets first come, and the total.
                    For Each eReport As cReportTotals.eNumReports In arrReports
                        ' Removing the first character turns eFixedTotals into "FixedTotals". The
                        ' invariant culture keeps the date as dd/MM/yyyy with slashes whatever the
                        ' machine's locale is.
                        objText.AppendLine(eReport.ToString.Substring(1) & " Ecr " & iEcr & " " & dtDay.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture))
                        Dim arrOffsets As New List(Of String)
                        Dim arrTotals As New List(Of cSalesHistory.GetSalesResult)
                        For Each objSale As cSalesFigures In arrSales
                            If objSale.m_iEcrNo <> iEcr OrElse objSale.m_eReport <> eReport Then Continue For
                            Dim szOffset As String = objSale.m_lOffset & "," & objSale.m_lSubOffset & "," & objSale.m_lSubOffset2 & "," & objSale.m_iTotalField
                            ' Lines are grouped by the offset text. For example, two lines at
                            ' 1,0,0,0 with quantities 2 and 3 give one line with quantity 5.
                            Dim iOffset As Integer = arrOffsets.IndexOf(szOffset)
                            If iOffset < 0 Then
                                iOffset = arrOffsets.Count
                                arrOffsets.Add(szOffset)
                                arrTotals.Add(New cSalesHistory.GetSalesResult)
                            End If
                            arrTotals(iOffset).m_dQty += objSale.m_dQty
                            arrTotals(iOffset).m_dValue += objSale.m_dValue
                        Next
                        Dim objTotal As New cSalesHistory.GetSalesResult
                        For i As Integer = 0 To arrOffsets.Count - 1
                            objText.AppendLine(arrOffsets(i) & "," & Number(arrTotals(i).m_dQty) & "," & Number(arrTotals(i).m_dValue))
                            objTotal.m_dQty += arrTotals(i).m_dQty
                            objTotal.m_dValue += arrTotals(i).m_dValue
                        Next
                        objText.AppendLine("Total," & Number(objTotal.m_dQty) & "," & Number(objTotal.m_dValue))
                    Next
                End If
                ' The session GUID in the file name keeps concurrent sessions from writing to the
                ' same temporary file.
                Dim szFile As String = m_szAppPath & "Report-" & m_szSessionGUID & ".tmp"
                File.WriteAllText(szFile, objText.ToString)
                ' The client receives the file as "Sales-<report field>.txt" or "Report.txt".
                SendFileToClient(szFile, If(bBackOffice, "Sales-" & arrFields(0), "Report") & ".txt")
                cUtilities.DeleteFile(szFile)

            Case Else
                ' BackOfficeClearSalesData clears the reports of every till, CompleteReportData of one.
                Dim bBackOffice As Boolean = eJob = cTCPServer2.IRCJobTypes.BackOfficeClearSalesData
                ' arrFields(0), the till, is read only for CompleteReportData, because OrElse
                ' stops at bBackOffice.
                arrFields = SplitData(szData, Chr(4), 2)
                arrReports = ReportsNamed(If(bBackOffice, szData, arrFields(1)))
                If arrReports Is Nothing Then
                    SendReply("0" & ControlChars.Lf & "Unknown Report")
                    Exit Sub
                End If
                ' The whole load, filter and save sequence runs under the lock, so no other
                ' request can add figures between the load and the save.
                SyncLock m_objTableLock
                    Dim arrSales As List(Of cSalesFigures) = cSalesFigures.Load(m_szAppPath)
                    ' Walking backwards keeps RemoveAt from skipping records.
                    For i As Integer = arrSales.Count - 1 To 0 Step -1
                        If arrReports.Contains(arrSales(i).m_eReport) AndAlso (bBackOffice OrElse arrSales(i).m_iEcrNo = cUtilities.StringToInt(arrFields(0))) Then arrSales.RemoveAt(i)
                    Next
                    cSalesFigures.Save(m_szAppPath, arrSales)
                End SyncLock
                SendReply("1")
        End Select
    End Sub

#End Region

#Region "Helpers"

    ''' <summary>
    ''' The date of the fields d,M,yyyy from arrFields(iDay) on (the array must reach iDay + 2);
    ''' Date.MinValue when they make no date.
    ''' </summary>
    Private Shared Function DayAt(ByVal arrFields() As String, ByVal iDay As Integer) As Date
        ' With iDay 2, fields 2, 3 and 4 are read as day, month and year.
        Return cUtilities.MakeDate(cUtilities.StringToInt(arrFields(iDay)), cUtilities.StringToInt(arrFields(iDay + 1)), cUtilities.StringToInt(arrFields(iDay + 2)), 0, 0, 0)
    End Function

    Private Shared Function Number(ByVal dValue As Double) As String
        ' The invariant culture keeps a '.' decimal point, because replies use commas between
        ' fields. For example, 1234.5 is sent as "1234.5", never "1234,5".
        Return dValue.ToString(CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' The text Base64 carries (cUtilities.ToBase64String); Nothing when it is not Base64.
    ''' </summary>
    Private Shared Function FromBase64(ByVal szData As String) As String
        Try
            ' Bad Base64, or Nothing, throws and yields Nothing. Bytes that are not valid UTF-8
            ' are replaced rather than refused.
            Return Text.Encoding.UTF8.GetString(Convert.FromBase64String(szData))
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Tables with no record class of their own (Control, EndOfSession, WebOrderStatus,
    ''' TableEnabled) keep the line they were sent, one a key: field iKey of the line split at
    ''' chSeparator. KeyedLine is the key's line ("" when none); SetKeyedLine replaces or adds it.
    ''' </summary>
    Private Function KeyedLine(ByVal szTable As String, ByVal chSeparator As Char, ByVal iKey As Integer, ByVal szKey As String) As String
        Dim arrLines As List(Of String) = LoadTable(szTable)
        Dim i As Integer = FindRecord(arrLines, chSeparator, iKey, szKey)
        ' An unmatched key gives "". NextOrderNo then parses a number from that empty line.
        If i < 0 Then Return String.Empty
        Return arrLines(i)
    End Function

    Private Sub SetKeyedLine(ByVal szTable As String, ByVal chSeparator As Char, ByVal iKey As Integer, ByVal szLine As String)
        ' The key is taken from szLine itself. For example, "3,42" with iKey 0 is stored under key
        ' "3".
        PutRecord(szTable, chSeparator, iKey, SplitData(szLine, chSeparator, iKey + 1)(iKey), szLine, True)
    End Sub

#End Region

End Class
