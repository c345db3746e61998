Imports EposDatabase

' Files, programs, images, themes and receipts.
Partial Public Class cTCPSession
    Private Function DoFileJob(ByVal eJob As cTCPServer2.IRCJobTypes, ByVal szData As String) As Boolean
        Return False
    End Function
End Class
