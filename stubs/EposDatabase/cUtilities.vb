' Stand-in for the maker's EposDatabase library, which cannot be had: the utilities module, with
' only the members EposComms calls, written from its callers.
Imports System.IO
Imports System.Globalization

Public Module cUtilities

    ''' <summary>
    ''' The app folder the tables of this library live in. cGlobal.InitThisEcr sets it; classes
    ''' made without a path (cIRCFile, cTrackingMaster) read it.
    ''' </summary>
    Public AppPath As String = String.Empty

    Public Function StringtoString(ByVal szValue As String) As String
        If szValue Is Nothing Then Return String.Empty
        Return szValue
    End Function

    ''' <summary>
    ''' Reads the invariant form first and then the current culture's; anything else gives 0.
    ''' </summary>
    Public Function StringToDouble(ByVal szValue As String) As Double
        Dim dValue As Double = 0
        If szValue Is Nothing Then Return 0
        If Double.TryParse(szValue.Trim, NumberStyles.Float, CultureInfo.InvariantCulture, dValue) Then Return dValue
        If Double.TryParse(szValue.Trim, NumberStyles.Float, CultureInfo.CurrentCulture, dValue) Then Return dValue
        Return 0
    End Function

    Public Function StringToLong(ByVal szValue As String) As Long
        Dim lValue As Long = 0
        If szValue Is Nothing Then Return 0
        If Long.TryParse(szValue.Trim, lValue) Then Return lValue
        Return CLng(Math.Truncate(StringToDouble(szValue)))
    End Function

    Public Function StringToInt(ByVal szValue As String) As Integer
        Dim lValue As Long = StringToLong(szValue)
        If lValue > Integer.MaxValue OrElse lValue < Integer.MinValue Then Return 0
        Return CInt(lValue)
    End Function

    ''' <summary>
    ''' "True", "Y" and any non-zero number are True; everything else is False.
    ''' </summary>
    Public Function StringToBool(ByVal szValue As String) As Boolean
        Dim bValue As Boolean = False
        If szValue Is Nothing Then Return False
        szValue = szValue.Trim
        If Boolean.TryParse(szValue, bValue) Then Return bValue
        If szValue.ToUpper = "Y" Then Return True
        Return StringToDouble(szValue) <> 0
    End Function

    Public Function BoolToNumber(ByVal bValue As Boolean) As Integer
        If bValue Then Return 1
        Return 0
    End Function

    ''' <summary>
    ''' A date that does not exist (for example day 0) gives Date.MinValue.
    ''' </summary>
    Public Function MakeDate(ByVal iDay As Integer, ByVal iMonth As Integer, ByVal iYear As Integer, ByVal iHour As Integer, ByVal iMinute As Integer, ByVal iSecond As Integer) As Date
        Try
            Return New Date(iYear, iMonth, iDay, iHour, iMinute, iSecond)
        Catch ex As Exception
            Return Date.MinValue
        End Try
    End Function

    Public Function ToBase64String(ByVal szValue As String) As String
        Return Convert.ToBase64String(Text.Encoding.UTF8.GetBytes(StringtoString(szValue)))
    End Function

    Public Sub DeleteFile(ByVal szFileName As String)
        Try
            If File.Exists(szFileName) Then File.Delete(szFileName)
        Catch ex As Exception
        End Try
    End Sub

    Public Function FileExists(ByVal szFileName As String) As Boolean
        Return File.Exists(szFileName)
    End Function

    Public Sub CreateFolder(ByVal szFolder As String)
        Try
            Directory.CreateDirectory(szFolder)
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Full paths of the files matching the mask; Nothing when the folder cannot be read.
    ''' </summary>
    Public Function GetFilesEx(ByVal szFolder As String, ByVal szMask As String) As String()
        Try
            Return Directory.GetFiles(szFolder, szMask)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Creates (or empties) the file for writing; Nothing on failure.
    ''' </summary>
    Public Function CreateFileStream(ByVal szFileName As String) As FileStream
        Try
            Return New FileStream(szFileName, FileMode.Create, FileAccess.ReadWrite, FileShare.Read)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Opens an existing file for reading; Nothing on failure.
    ''' </summary>
    Public Function OpenFileStream(ByVal szFileName As String) As FileStream
        Try
            Return New FileStream(szFileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Public Sub CloseFileStream(ByVal objStream As FileStream)
        Try
            If objStream IsNot Nothing Then objStream.Close()
        Catch ex As Exception
        End Try
    End Sub

    Public Sub CloseMemoryStream(ByVal objStream As MemoryStream)
        Try
            If objStream IsNot Nothing Then objStream.Close()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Megabytes of memory this process holds.
    ''' </summary>
    Public ReadOnly Property UsingMemory As Double
        Get
            Return Math.Round(Process.GetCurrentProcess().WorkingSet64 / 1048576.0, 2)
        End Get
    End Property

End Module
