Imports System.IO
Imports System.Threading
Imports EposDatabase

''' <summary>
''' Resends this till's backup tracks, BackupToSend\*.Bin, to the backup till on a thread of its
''' own, and removes each file once the backup till has it. szTrackName limits it to one track
''' ("" sends them all); iBackupEcrNo names the backup till (0: the master till of the settings).
''' </summary>
Public Class cSendRemoveBackupTrack
    Private m_szAppPath As String
    Private m_szTrackName As String
    Private m_iBackupEcrNo As Integer

    Public Sub New(ByVal szAppPath As String, ByVal szTrackName As String, ByVal iBackupEcrNo As Integer)
        m_szAppPath = szAppPath
        m_szTrackName = szTrackName
        m_iBackupEcrNo = iBackupEcrNo
    End Sub

    Public Sub StartResync()
        Dim objThread As New Thread(AddressOf Resync)
        objThread.Name = "Backup Track Resync"
        objThread.IsBackground = True
        objThread.Start()
    End Sub

    Private Sub Resync()
        Dim szMask As String = If(String.IsNullOrEmpty(m_szTrackName), "*", m_szTrackName) & ".Bin"
        Dim arrFiles() As String = cUtilities.GetFilesEx(m_szAppPath & "BackupToSend", szMask)
        If arrFiles Is Nothing OrElse arrFiles.Length = 0 Then Exit Sub

        Dim objBackup As cECRRec = Nothing
        If m_iBackupEcrNo > 0 Then
            objBackup = cGlobal.FindTerminal(m_szAppPath, m_iBackupEcrNo, gblThisEcr)
        Else
            Dim objIRC As New cIRCFile(m_szAppPath)
            objIRC.Find(-1, False)
            Do Until objIRC.EOF OrElse objBackup IsNot Nothing
                Dim objEcr As New cECRRec
                objEcr.InitFromIRCDatabase(objIRC)
                If objEcr.IsMaster AndAlso Not objEcr.EcrMatch(gblThisEcr) Then objBackup = objEcr
                objIRC.MoveNext()
            Loop
            objIRC.Close()
        End If
        If objBackup Is Nothing Then Exit Sub

        Dim objClient As New cTCPClient2(m_szAppPath, gblThisEcr)
        If objClient.Connect(objBackup) Then
            For Each szFile As String In arrFiles
                If objClient.SendBackupTrack(Path.GetFileNameWithoutExtension(szFile)) Then
                    cUtilities.DeleteFile(szFile)
                Else
                    cLog.Log(m_szAppPath, cLog.eLogType.Exceptions, "Backup Track Resync Failed: " & szFile)
                End If
            Next
            objClient.Disconnect()
        End If
    End Sub
End Class
