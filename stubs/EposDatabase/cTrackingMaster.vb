' Stand-in for the maker's EposDatabase library, which cannot be had: the track store of this
' till, written from its callers. Master tracks are TrackMaster\*.Bin, backups
' TrackMasterBackup\*.Bin and local tracks the *.Bin files in the app folder itself.
Imports System.IO

Public Class cTrackingMaster
    Public Function TrackCount(ByVal bLocal As Boolean, ByVal bBackup As Boolean) As Long
        Dim szFolder As String = cUtilities.AppPath
        If Not bLocal Then
            If bBackup Then szFolder &= "TrackMasterBackup" Else szFolder &= "TrackMaster"
        End If
        If Not Directory.Exists(szFolder) Then Return 0
        Return Directory.GetFiles(szFolder, "*.Bin").Length
    End Function
End Class
