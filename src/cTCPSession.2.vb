Imports EposDatabase

' The master's tracks (tables, tabs, clerk floats) and clerk status.
Partial Public Class cTCPSession
    Private Function DoTrackJob(ByVal eJob As cTCPServer2.IRCJobTypes, ByVal szData As String) As Boolean
        Return False
    End Function
End Class
