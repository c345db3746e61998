' Stand-in for the kitchen video screen (a device) the master sends a sale's items to. It keeps what
' it is sent, one entry a line, in KitchenVideo\<yyyyMMdd>.txt in the app folder (the day it came);
' clearing a day deletes that day's file.
Imports System.IO

Public Class cKitchenVideoScreen

    Private Shared m_objLock As New Object

    Public Shared Function AddItems(ByVal szAppPath As String, ByVal szData As String) As Boolean
        Try
            SyncLock m_objLock
                Directory.CreateDirectory(szAppPath & "KitchenVideo")
                File.AppendAllText(DayFile(szAppPath, Today), szData & Environment.NewLine)
            End SyncLock
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Shared Sub Clear(ByVal szAppPath As String, ByVal dtDay As Date)
        SyncLock m_objLock
            cUtilities.DeleteFile(DayFile(szAppPath, dtDay))
        End SyncLock
    End Sub

    Private Shared Function DayFile(ByVal szAppPath As String, ByVal dtDay As Date) As String
        Return szAppPath & "KitchenVideo\" & dtDay.ToString("yyyyMMdd") & ".txt"
    End Function

End Class
