Imports EposDatabase

' Hotel rooms, remote printer ports and kitchen video.
Partial Public Class cTCPSession
    ' The printer port this session holds ("" when none); a USB port is named "USB" and its number.
    Private m_szPrinterPort As String = String.Empty

    Private Function DoDeviceJob(ByVal eJob As cTCPServer2.IRCJobTypes, ByVal szData As String) As Boolean
        Select Case eJob
            Case cTCPServer2.IRCJobTypes.GetRoomInfo
                ' 26 fields ending with Chr(31); the hotel system is asked about field 4, the room.
                Dim objRoom As cExternalDeviceRoomComms.cRoomResult = New cExternalDeviceRoomComms(m_szAppPath).GetRoomInfo(SplitData(szData, ChrW(31), 5)(4))
                Dim objRoomInfo As New cTCPClient2.cRoomInfoResult
                objRoomInfo.m_szRoomNo = objRoom.m_szRoomNo
                objRoomInfo.m_lBookingNo = objRoom.m_lBookingNo
                objRoomInfo.m_szErrorDesc = objRoom.m_szErrorDesc
                objRoomInfo.m_bError = objRoom.m_bError
                For Each objGuest As cExternalDeviceRoomComms.cRoomResult.cRoomGuest In objRoom.m_arrGuests
                    objRoomInfo.AddGuest(objGuest)
                Next
                SendReply(objRoomInfo.DataString)
            Case cTCPServer2.IRCJobTypes.PostRoomInfo
                Dim objPost As New cPostToRoomData
                objPost.DecodeDataString(szData)
                Dim objPosted As cExternalDeviceRoomComms.cPostToRoomResult = New cExternalDeviceRoomComms(m_szAppPath).PostToRoom(objPost)
                Dim objPostResult As New cTCPClient2.cPostToRoomResult
                objPostResult.m_bError = objPosted.m_bError
                objPostResult.m_szErrorDesc = objPosted.m_szErrorDesc
                objPostResult.m_szReference = objPosted.m_szReference
                SendReply(objPostResult.DataString)
            Case cTCPServer2.IRCJobTypes.OpenComPort, cTCPServer2.IRCJobTypes.OpenUSBPort, cTCPServer2.IRCJobTypes.OpenLPTPort, cTCPServer2.IRCJobTypes.OpenOPOSPort, cTCPServer2.IRCJobTypes.OpenWindowsPort
                ' port,baud,False,buffer,handshake,delay,...: only the port matters to the printer.
                Dim szPort As String = szData.Split(","c)(0)
                If eJob = cTCPServer2.IRCJobTypes.OpenUSBPort Then szPort = "USB" & szPort
                Dim szError As String = String.Empty
                Dim iPaperStatus As Integer
                Dim eResult As cPrinters.eOpenPort = cPrinters.OpenPort(m_szAppPath, szPort, m_szSessionGUID, szError, iPaperStatus)
                ' The port held so far is let go only once the new one is open.
                If eResult = cPrinters.eOpenPort.eOpenOK Then
                    If String.Compare(szPort, m_szPrinterPort, True) <> 0 Then ClosePrinterPort()
                    m_szPrinterPort = szPort
                End If
                SendReply(CInt(eResult) & ControlChars.Lf & szError & ControlChars.Lf & iPaperStatus)
            Case cTCPServer2.IRCJobTypes.CloseComPort, cTCPServer2.IRCJobTypes.CloseUSBPort, cTCPServer2.IRCJobTypes.CloseLPTPort, cTCPServer2.IRCJobTypes.CloseOPOSPort, cTCPServer2.IRCJobTypes.CloseWindowsPort
                If m_szPrinterPort.Length = 0 Then
                    SendReply("0")
                Else
                    ClosePrinterPort()
                    SendReply("1")
                End If
            Case cTCPServer2.IRCJobTypes.ResetKVMonitor
                ' d,M,yyyy: the kitchen screen clears what it was sent that day.
                Dim dtDay As Date = DayAt(SplitData(szData, ","c, 3), 0)
                If dtDay = Date.MinValue Then
                    SendReply("0" & ControlChars.Lf & "Invalid Date")
                Else
                    cKitchenVideoScreen.Clear(m_szAppPath, dtDay)
                    SendReply("1")
                End If
            Case Else
                Return False
        End Select
        Return True
    End Function

    Private Function DoKVJob(ByVal eJob As cTCPServer2.IRCKV2JobTypes, ByVal szData As String) As Boolean
        Select Case eJob
            Case cTCPServer2.IRCKV2JobTypes.SendTransItemsToKV
                If cKitchenVideoScreen.AddItems(m_szAppPath, szData) Then
                    SendReply("1")
                Else
                    SendReply("0" & ControlChars.Lf & "Kitchen Screen Not Available")
                End If
            Case Else
                Return False
        End Select
        Return True
    End Function

    ''' <summary>
    ''' A NORMAL packet outside a job holds bytes for the printer port this session has open. It is
    ''' answered "1" with the paper status, or "0" with the reason.
    ''' </summary>
    Private Sub DoPortData(ByVal objPacket As cTCPDataBuffer2)
        Dim iPaperStatus As Integer
        If m_szPrinterPort.Length = 0 Then
            SendReply("0" & ControlChars.Lf & "No Port Open")
        ElseIf cPrinters.WritePort(m_szAppPath, m_szPrinterPort, objPacket.DataBytes, iPaperStatus) Then
            SendReply("1" & ControlChars.Lf & iPaperStatus)
        Else
            SendReply("0" & ControlChars.Lf & "Cannot Print On " & m_szPrinterPort)
        End If
    End Sub

    ''' <summary>
    ''' Lets go of the printer port this session holds (a Close job, another Open, or the session's end).
    ''' </summary>
    Private Sub ClosePrinterPort()
        If m_szPrinterPort.Length > 0 Then cPrinters.ClosePort(m_szAppPath, m_szPrinterPort, m_szSessionGUID)
        m_szPrinterPort = String.Empty
    End Sub
End Class
