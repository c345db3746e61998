' Part of the stand-in for the maker's EposDatabase library (which cannot be had), written from its
' callers in EposComms. Printers: the handshake of a printer port and the result codes of opening
' one on a remote till; and a stand-in for the till's printer ports (a device):
' - the till has the ports listed in Printers.txt in its app folder, one a line: the port name (COM1,
'   LPT1, an OPOS or Windows printer name; a USB port is "USB" and its number), optionally followed by
'   ",paper status" (0 OK, 1 low, 2 out; 0 when left out). Any other port is invalid.
' - a port is held by one holder (a session) at a time, across every session of the process, until
'   that holder closes it.
' - what a port is sent is added to Printers\<port name>.prn in the app folder.
Imports System.IO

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

    ' The held ports: the port's file, and its holder.
    Private Shared m_objHeldPorts As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    Public Shared Function OpenPort(ByVal szAppPath As String, ByVal szPortName As String, ByVal szHolder As String, ByRef szError As String, ByRef iPaperStatus As Integer) As eOpenPort
        szError = String.Empty
        If Not FindPort(szAppPath, szPortName, iPaperStatus) Then
            szError = "Invalid Port " & szPortName
            Return eOpenPort.eInvalidPortNumber
        End If
        SyncLock m_objHeldPorts
            Dim szHeldBy As String = Nothing
            If m_objHeldPorts.TryGetValue(PortFile(szAppPath, szPortName), szHeldBy) AndAlso szHeldBy <> szHolder Then
                szError = "Port In Use"
                Return eOpenPort.eInUse
            End If
            m_objHeldPorts(PortFile(szAppPath, szPortName)) = szHolder
        End SyncLock
        Return eOpenPort.eOpenOK
    End Function

    ''' <summary>
    ''' Prints the bytes on the port; False when the till no longer has it or the file cannot be written.
    ''' </summary>
    Public Shared Function WritePort(ByVal szAppPath As String, ByVal szPortName As String, ByVal arrBytes() As Byte, ByRef iPaperStatus As Integer) As Boolean
        If Not FindPort(szAppPath, szPortName, iPaperStatus) Then Return False
        Try
            Directory.CreateDirectory(szAppPath & "Printers")
            Using objFile As New FileStream(PortFile(szAppPath, szPortName), FileMode.Append)
                objFile.Write(arrBytes, 0, arrBytes.Length)
            End Using
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Shared Sub ClosePort(ByVal szAppPath As String, ByVal szPortName As String, ByVal szHolder As String)
        SyncLock m_objHeldPorts
            Dim szHeldBy As String = Nothing
            If m_objHeldPorts.TryGetValue(PortFile(szAppPath, szPortName), szHeldBy) AndAlso szHeldBy = szHolder Then m_objHeldPorts.Remove(PortFile(szAppPath, szPortName))
        End SyncLock
    End Sub

    Private Shared Function FindPort(ByVal szAppPath As String, ByVal szPortName As String, ByRef iPaperStatus As Integer) As Boolean
        iPaperStatus = 0
        If Not File.Exists(szAppPath & "Printers.txt") Then Return False
        For Each szLine As String In File.ReadAllLines(szAppPath & "Printers.txt")
            Dim arrFields() As String = szLine.Split(","c)
            If arrFields(0).Trim.Length > 0 AndAlso String.Equals(arrFields(0).Trim, szPortName.Trim, StringComparison.OrdinalIgnoreCase) Then
                iPaperStatus = cUtilities.StringToInt(cRecordText.RecField(arrFields, 1))
                Return True
            End If
        Next
        Return False
    End Function

    Private Shared Function PortFile(ByVal szAppPath As String, ByVal szPortName As String) As String
        Dim szName As String = szPortName.Trim.Replace("\"c, "_"c)
        For Each chBad As Char In Path.GetInvalidFileNameChars
            szName = szName.Replace(chBad, "_"c)
        Next
        Return szAppPath & "Printers\" & szName & ".prn"
    End Function

End Class
