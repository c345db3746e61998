' Stand-in for the till's upgrade installer (an outside program): instead of installing, it records
' each request, with the programs it would install, as one line of PosUpgrade.txt in the app folder.
Imports System.IO

Public Class cUpgradeInstaller
    ''' <summary>
    ''' Records the request of till iFromEcr and the names of the programs in szProgramFolder; False
    ''' when it cannot be recorded.
    ''' </summary>
    Public Shared Function Install(ByVal szAppPath As String, ByVal szProgramFolder As String, ByVal iFromEcr As Integer) As Boolean
        Dim arrNames As New List(Of String)
        Try
            If Directory.Exists(szProgramFolder) Then
                For Each szFile As String In Directory.GetFiles(szProgramFolder)
                    arrNames.Add(Path.GetFileName(szFile))
                Next
            End If
            File.AppendAllText(szAppPath & "PosUpgrade.txt", Now.ToString("yyyy-MM-dd HH:mm:ss") & "," & iFromEcr & "," & String.Join(";", arrNames) & Environment.NewLine)
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function
End Class
