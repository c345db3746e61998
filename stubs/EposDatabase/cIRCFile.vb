' Stand-in for the maker's EposDatabase library, which cannot be had: the IRC, the list of tills,
' read from the plain settings file IRC.txt in the app folder (see README). A line
' "THISECR=n" names this till; every other non-comment line is one till:
' EcrNo,Description,IPAddress,IsMaster(1/0),Platform(eWindows/eEpos),VLan[,OnLine(1/0)[,SendSalesToTerminal(1/0)[,Flags2]]]
Imports System.IO

Public Class cIRCFile
    Public Const FILENAME As String = "IRC.txt"

    Private m_szAppPath As String
    Private m_arrRows As New List(Of String())
    Private m_iRow As Integer

    ''' <summary>
    ''' Without a path the file of cUtilities.AppPath is read.
    ''' </summary>
    Public Sub New(Optional ByVal szAppPath As String = "")
        m_szAppPath = szAppPath
    End Sub

    ''' <summary>
    ''' The till rows of the settings file in szAppPath, each split into its fields.
    ''' </summary>
    Public Shared Function ReadRows(ByVal szAppPath As String, ByRef iThisEcr As Integer) As List(Of String())
        Dim arrRows As New List(Of String())
        iThisEcr = 0
        For Each szLine As String In File.ReadAllLines(szAppPath & FILENAME)
            szLine = szLine.Trim
            If szLine.Length = 0 OrElse szLine.StartsWith("#") Then Continue For
            If szLine.ToUpper.StartsWith("THISECR=") Then
                iThisEcr = cUtilities.StringToInt(szLine.Substring(8))
            Else
                arrRows.Add(szLine.Split(","c))
            End If
        Next
        Return arrRows
    End Function

    ''' <summary>
    ''' Positions on the tills of the settings file: iEcrNo -1 gives every till, any other number
    ''' only that one. Without bIncludeOffLine, tills marked off line are left out.
    ''' </summary>
    Public Sub Find(ByVal iEcrNo As Integer, ByVal bIncludeOffLine As Boolean)
        m_arrRows.Clear()
        m_iRow = 0
        Try
            For Each arrRow As String() In ReadRows(If(String.IsNullOrEmpty(m_szAppPath), cUtilities.AppPath, m_szAppPath), 0)
                If iEcrNo <> -1 AndAlso cUtilities.StringToInt(arrRow(0)) <> iEcrNo Then Continue For
                If Not bIncludeOffLine AndAlso arrRow.Length > 6 AndAlso Not cUtilities.StringToBool(arrRow(6)) Then Continue For
                m_arrRows.Add(arrRow)
            Next
        Catch ex As Exception
            m_arrRows.Clear()
        End Try
    End Sub

    Public ReadOnly Property EOF As Boolean
        Get
            Return m_iRow >= m_arrRows.Count
        End Get
    End Property

    Public Sub MoveNext()
        m_iRow += 1
    End Sub

    Public Sub Close()
        m_arrRows.Clear()
        m_iRow = 0
    End Sub

    ''' <summary>
    ''' Field iIndex of the current till row, "" when the row is shorter.
    ''' </summary>
    Friend ReadOnly Property Field(ByVal iIndex As Integer) As String
        Get
            Return cRecordText.RecField(m_arrRows(m_iRow), iIndex).Trim
        End Get
    End Property

    ''' <summary>
    ''' Marks the till off line in the settings file.
    ''' </summary>
    Public Shared Sub TakeOffLine(ByVal objEcr As cECRRec)
        Dim szFile As String = cUtilities.AppPath & FILENAME
        Dim arrLines() As String = File.ReadAllLines(szFile)
        For i As Integer = 0 To arrLines.Length - 1
            Dim arrRow() As String = arrLines(i).Split(","c)
            If arrRow.Length >= 6 AndAlso Not arrLines(i).Trim.StartsWith("#") AndAlso cUtilities.StringToInt(arrRow(0)) = objEcr.EcrNo Then
                If arrRow.Length < 7 Then ReDim Preserve arrRow(6)
                arrRow(6) = "0"
                arrLines(i) = String.Join(",", arrRow)
            End If
        Next
        File.WriteAllLines(szFile, arrLines)
    End Sub
End Class
