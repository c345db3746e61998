Imports EposDatabase

' Till administration, clock, time and attendance, reservations, numbers and reports.
Partial Public Class cTCPSession
    Private Function DoAdminJob(ByVal eJob As cTCPServer2.IRCJobTypes, ByVal szData As String) As Boolean
        Return False
    End Function
End Class
