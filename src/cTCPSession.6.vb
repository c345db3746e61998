Imports EposDatabase

' Hotel rooms, remote printer ports and kitchen video.
Partial Public Class cTCPSession
    Private Function DoDeviceJob(ByVal eJob As cTCPServer2.IRCJobTypes, ByVal szData As String) As Boolean
        Return False
    End Function

    Private Function DoKVJob(ByVal eJob As cTCPServer2.IRCKV2JobTypes, ByVal szData As String) As Boolean
        Return False
    End Function

    ''' <summary>
    ''' A NORMAL packet outside a job holds bytes for the printer port this session has open. It is
    ''' answered "1" with the paper status, or "0" with the reason.
    ''' </summary>
    Private Sub DoPortData(ByVal objPacket As cTCPDataBuffer2)
        SendReply("0" & ControlChars.Lf & "No Port Open")
    End Sub
End Class
