Imports EposDatabase

' Orders, stock and random codes.
Partial Public Class cTCPSession
    Private Function DoOrderJob(ByVal eJob As cTCPServer2.IRCJobTypes, ByVal szData As String) As Boolean
        Return False
    End Function
End Class
