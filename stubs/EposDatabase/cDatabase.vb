' Stand-in for the maker's EposDatabase library, which cannot be had. Only its table-type enum is
' named (imported by cTCPClient2.TrackLists.vb).
Public Class cDatabase
    Public Enum eTableType
        eNone = 0
    End Enum
End Class
