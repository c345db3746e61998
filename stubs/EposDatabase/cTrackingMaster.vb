' Stand-in for the maker's EposDatabase library, which cannot be had: the track store of this
' till, written from its callers. Master tracks are TrackMaster\*.Bin, each with its tracking
' record (cTrackMasterRec, one a line) in TrackingMaster.dat; backups are TrackMasterBackup\*.Bin
' and local tracks the *.Bin files in the app folder itself.
Imports System.IO

Public Class cTrackingMaster
    Private Const TABLE_FILE As String = "TrackingMaster.dat"

    Private m_szAppPath As String

    ''' <summary>
    ''' szAppPath is the app folder; without it, cUtilities.AppPath.
    ''' </summary>
    Public Sub New(Optional ByVal szAppPath As String = Nothing)
        m_szAppPath = If(szAppPath, cUtilities.AppPath)
    End Sub

    Public Function TrackCount(ByVal bLocal As Boolean, ByVal bBackup As Boolean) As Long
        Dim szFolder As String = m_szAppPath
        If Not bLocal Then
            If bBackup Then
                szFolder &= "TrackMasterBackup"
            Else
                szFolder &= "TrackMaster"
            End If
        End If
        If Not Directory.Exists(szFolder) Then Return 0
        Return Directory.GetFiles(szFolder, "*.Bin").Length
    End Function

    ''' <summary>
    ''' The tracking records of the master's tracks.
    ''' </summary>
    Public Function LoadRecords() As List(Of cTrackMasterRec)
        Dim arrRecs As New List(Of cTrackMasterRec)
        If Not File.Exists(m_szAppPath & TABLE_FILE) Then Return arrRecs
        For Each szLine As String In File.ReadAllLines(m_szAppPath & TABLE_FILE)
            If szLine.Length > 0 Then
                Dim objRec As New cTrackMasterRec
                objRec.DecodeString(szLine)
                arrRecs.Add(objRec)
            End If
        Next
        Return arrRecs
    End Function

    Public Sub SaveRecords(ByVal arrRecs As List(Of cTrackMasterRec))
        Dim arrLines As New List(Of String)
        For Each objRec As cTrackMasterRec In arrRecs
            arrLines.Add(objRec.SendString)
        Next
        File.WriteAllLines(m_szAppPath & TABLE_FILE, arrLines)
    End Sub
End Class
