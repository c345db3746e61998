Imports EposDatabase

''' <summary>
''' This till's configuration, loaded from the settings file of the app folder (cIRCFile).
''' </summary>
Public Module cGlobal
    Public gblThisEcr As cECRRec

    ''' <summary>
    ''' Loads this till (the THISECR line of the settings file) into gblThisEcr, refilling the
    ''' existing object. It also points EposDatabase at szAppPath. False, with szError, when the
    ''' file or the till cannot be found.
    ''' </summary>
    Public Function InitThisEcr(ByVal szAppPath As String, ByRef szError As String) As Boolean
        Dim iThisEcr As Integer = 0
        Try
            cIRCFile.ReadRows(szAppPath, iThisEcr)
        Catch ex As Exception
            szError = ex.Message
            Return False
        End Try
        cUtilities.AppPath = szAppPath
        Dim objEcr As cECRRec = FindTerminal(szAppPath, iThisEcr, Nothing)
        If objEcr Is Nothing Then
            szError = "Terminal " & iThisEcr & " Not Found In " & szAppPath & cIRCFile.FILENAME
            Return False
        End If
        If gblThisEcr Is Nothing Then gblThisEcr = New cECRRec
        gblThisEcr.InitFromEcrRec(objEcr)
        Return True
    End Function

    ''' <summary>
    ''' The till iEcrNo of the settings file in szAppPath, on line or not; Nothing when it is not
    ''' there.
    ''' </summary>
    Public Function FindTerminal(ByVal szAppPath As String, ByVal iEcrNo As Integer, ByVal objThisEcr As cECRRec) As cECRRec
        Dim objIRC As New cIRCFile(szAppPath)
        Dim objEcr As cECRRec = Nothing
        objIRC.Find(iEcrNo, True)
        If Not objIRC.EOF Then
            objEcr = New cECRRec
            objEcr.InitFromIRCDatabase(objIRC)
        End If
        objIRC.Close()
        Return objEcr
    End Function
End Module
