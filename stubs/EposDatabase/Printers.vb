' Part of the stand-in for the maker's EposDatabase library (which cannot be had), written from its
' callers in EposComms. Printers: the handshake of a printer port and the result codes of opening
' one on a remote till.

Public Class cPrinters

    Public Enum eHandShake As Integer
        eNone = 0
        eXOnXOff = 1
        eRtsCts = 2
        eDtrDsr = 3
    End Enum

    ''' <summary>
    ''' What a till answers to a request to open one of its printer ports (field 0 of the reply).
    ''' </summary>
    Public Enum eOpenPort As Integer
        eInUse = 0
        eOpenOK = 1
        ePrinterNotReady = 2
        eInvalidPortNumber = 3
    End Enum

End Class
