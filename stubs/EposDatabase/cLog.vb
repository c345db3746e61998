' Stand-in for the maker's EposDatabase library, which cannot be had: the log, written from its
' callers. Each line goes to Logs\<type>.log under the app folder.
Imports System.IO

Public Class cLog
    Public Enum eLogType
        TCPClient
        TCPClientDebug
        Comms
        KioskDebugging
        enDebug
        TempDebugging
        ClientCommLog
        ErrorLog
        ProxDebug
        Exceptions
        eTillAPIXML
    End Enum

    Private Shared m_objLock As New Object

    ''' <summary>
    ''' Logging never throws; with no app path nothing is written.
    ''' </summary>
    Public Shared Sub Log(ByVal szAppPath As String, ByVal eType As eLogType, ByVal szMessage As String)
        If String.IsNullOrEmpty(szAppPath) Then Exit Sub
        Try
            SyncLock m_objLock
                Directory.CreateDirectory(szAppPath & "Logs")
                File.AppendAllText(szAppPath & "Logs\" & eType.ToString & ".log", Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & szMessage & Environment.NewLine)
            End SyncLock
        Catch ex As Exception
        End Try
    End Sub
End Class
