Imports System.IO
Imports EposDatabase

' Files, programs, images, themes and receipts. Where they live on the master, under the app folder:
' SendFile, GetFile, ListFiles, DeleteFile: the sub-folder the request names.
' SendProgram: Programs\ (what DoPosUpgrade hands to the upgrade installer).
' SendClerkMsgFile, DeleteClerkMessages: ClerkMessages\<clerk>\.
' HandheldWriteSales: PendingSales\<yyyyMMdd>\ when it goes on to the back office (PendingSalesFilesCount
' counts them), otherwise HandHeldSales\<yyyyMMdd>\, by business date.
' GetPluStock: PluStock.dat. SendTheme: Themes\. Images: the folder of each image type, as cTCPClient2 has it.
' SaveReceipt: Receipts\<GUID>_<trans pos>.rcp and a record of the ReceiptHistory table.
Partial Public Class cTCPSession
    Private Function DoFileJob(ByVal eJob As cTCPServer2.IRCJobTypes, ByVal szData As String) As Boolean
        Dim arrFields() As String = SplitData(szData, ","c, 5)
        Dim szFolder As String
        Dim szMask As String = "*.*"
        Select Case eJob
            Case cTCPServer2.IRCJobTypes.SendFile
                ' name,length,sub-folder,only if missing
                ReceiveUpload(AppSubFolder(arrFields(2)), arrFields(0), cUtilities.StringToLong(arrFields(1)), cUtilities.StringToBool(arrFields(3)))
            Case cTCPServer2.IRCJobTypes.SendProgram
                ReceiveUpload(m_szAppPath & "Programs\", arrFields(0), cUtilities.StringToLong(arrFields(1)), False)
            Case cTCPServer2.IRCJobTypes.SendClerkMsgFile
                ' name,length,sub-folder,only if missing,clerk,has read,from stock system: a clerk's
                ' messages are found by clerk and name alone (DeleteClerkMessages), so they all live
                ' in the clerk's folder.
                ReceiveUpload(m_szAppPath & "ClerkMessages\" & cUtilities.StringToLong(arrFields(4)) & "\", arrFields(0), cUtilities.StringToLong(arrFields(1)), cUtilities.StringToBool(arrFields(3)))
            Case cTCPServer2.IRCJobTypes.SendTheme
                ReceiveUpload(m_szAppPath & "Themes\", arrFields(0), cUtilities.StringToLong(arrFields(1)), False)
            Case cTCPServer2.IRCJobTypes.SendImage
                ' type,name,length
                szFolder = ImageFolder(cUtilities.StringToInt(arrFields(0)), szMask)
                If szFolder.Length = 0 Then
                    SendReply("0" & ControlChars.Lf & "Unknown Image Type " & arrFields(0))
                Else
                    ReceiveUpload(szFolder, arrFields(1), cUtilities.StringToLong(arrFields(2)), False)
                End If
            Case cTCPServer2.IRCJobTypes.HandheldWriteSales
                ' name<STX>length<STX>d<STX>M<STX>yyyy<STX>send to back office
                arrFields = SplitData(szData, Chr(2), 6)
                Dim dtBusDate As Date = DayAt(arrFields, 2)
                szFolder = If(cUtilities.StringToBool(arrFields(5)), "PendingSales\", "HandHeldSales\")
                ReceiveUpload(m_szAppPath & szFolder & dtBusDate.ToString("yyyyMMdd", Globalization.CultureInfo.InvariantCulture) & "\", arrFields(0), cUtilities.StringToLong(arrFields(1)), False)
            Case cTCPServer2.IRCJobTypes.PendingSalesFilesCount
                Dim lCount As Long = 0
                If Directory.Exists(m_szAppPath & "PendingSales") Then lCount = Directory.GetFiles(m_szAppPath & "PendingSales", "*", SearchOption.AllDirectories).Length
                SendReply(CStr(lCount))
            Case cTCPServer2.IRCJobTypes.DeleteFile
                ' name,sub-folder; done when the file is not there afterwards
                Dim szFile As String = AppSubFolder(arrFields(1)) & arrFields(0)
                cUtilities.DeleteFile(szFile)
                SendReply(If(cUtilities.FileExists(szFile), "0" & ControlChars.Lf & "Cannot Delete " & arrFields(0), "1"))
            Case cTCPServer2.IRCJobTypes.DeleteClerkMessages
                ' clerk,name<US> per message
                Dim szReply As String = "1"
                For Each szMessage As String In szData.Split(Chr(31))
                    If szMessage.Length = 0 Then Continue For
                    arrFields = SplitData(szMessage, ","c, 2)
                    Dim szFile As String = m_szAppPath & "ClerkMessages\" & cUtilities.StringToLong(arrFields(0)) & "\" & arrFields(1)
                    cUtilities.DeleteFile(szFile)
                    If cUtilities.FileExists(szFile) Then szReply = "0" & ControlChars.Lf & "Cannot Delete " & arrFields(1)
                Next
                SendReply(szReply)
            Case cTCPServer2.IRCJobTypes.GetFile
                ' name<STX>folder from the app folder
                arrFields = SplitData(szData, Chr(2), 2)
                SendFileToClient(AppSubFolder(arrFields(1)) & arrFields(0), arrFields(0))
            Case cTCPServer2.IRCJobTypes.ListFiles
                ' folder<STX>mask: the names, <STX>-separated
                arrFields = SplitData(szData, Chr(2), 2)
                SendReply(String.Join(Chr(2), ListAppFiles(AppSubFolder(arrFields(0)), arrFields(1))))
            Case cTCPServer2.IRCJobTypes.GetImagesList
                szFolder = ImageFolder(cUtilities.StringToInt(szData), szMask)
                SendReply(String.Join(ControlChars.Lf, ListAppFiles(szFolder, szMask)))
            Case cTCPServer2.IRCJobTypes.GetImage
                ' type,name
                szFolder = ImageFolder(cUtilities.StringToInt(arrFields(0)), szMask)
                If szFolder.Length = 0 Then
                    SendReply("0" & ControlChars.Lf & "Unknown Image Type " & arrFields(0))
                Else
                    SendFileToClient(szFolder & arrFields(1), arrFields(1))
                End If
            Case cTCPServer2.IRCJobTypes.DeleteALLImages
                szFolder = ImageFolder(cUtilities.StringToInt(szData), szMask)
                If szFolder.Length = 0 Then
                    SendReply("0" & ControlChars.Lf & "Unknown Image Type " & szData)
                Else
                    For Each szName As String In ListAppFiles(szFolder, szMask)
                        cUtilities.DeleteFile(szFolder & szName)
                    Next
                    SendReply(If(ListAppFiles(szFolder, szMask).Count = 0, "1", "0" & ControlChars.Lf & "Cannot Delete Images"))
                End If
            Case cTCPServer2.IRCJobTypes.GetPluStock
                If cUtilities.FileExists(m_szAppPath & "PluStock.dat") Then
                    SendFileToClient(m_szAppPath & "PluStock.dat", "PluStock.dat")
                Else
                    SendReply("2")
                End If
            Case cTCPServer2.IRCJobTypes.GetProgramData
                SendProgramData(arrFields)
            Case cTCPServer2.IRCJobTypes.DoPosUpgrade
                If cUpgradeInstaller.Install(m_szAppPath, m_szAppPath & "Programs\", m_iFromEcr) Then
                    SendReply("1")
                Else
                    SendReply("0" & ControlChars.Lf & "Upgrade Failed")
                End If
            Case cTCPServer2.IRCJobTypes.SaveReceipt
                SaveReceipt(SplitData(szData, Chr(31), 16))
            Case cTCPServer2.IRCJobTypes.GetReceiptsList
                SendReceiptsList(SplitData(szData, ","c, 10))
            Case Else
                Return False
        End Select
        Return True
    End Function

    ''' <summary>
    ''' The app folder's sub-folder, ending with a separator ("" is the app folder itself).
    ''' </summary>
    Private Function AppSubFolder(ByVal szSubFolder As String) As String
        If szSubFolder.Length = 0 OrElse szSubFolder.EndsWith("\") OrElse szSubFolder.EndsWith("/") Then Return m_szAppPath & szSubFolder
        Return m_szAppPath & szSubFolder & "\"
    End Function

    ''' <summary>
    ''' An upload of exactly lSize bytes into szFolder as szName: "2" when bOnlyIfMissing and the
    ''' file is there, otherwise "1", the bytes, and "1" when they are all in.
    ''' </summary>
    Private Sub ReceiveUpload(ByVal szFolder As String, ByVal szName As String, ByVal lSize As Long, ByVal bOnlyIfMissing As Boolean)
        Dim szFile As String = szFolder & szName
        If bOnlyIfMissing AndAlso cUtilities.FileExists(szFile) Then
            SendReply("2")
        Else
            cUtilities.CreateFolder(szFolder)
            If SendReply("1") AndAlso ReceiveFile(szFile, lSize) Then
                ' An empty file leaves nothing to wait for, and the client reads whatever has come
                ' as one reply (dropping the rest), so it is given time to take the go-ahead first.
                If lSize = 0 Then Threading.Thread.Sleep(500)
                SendReply("1")
            Else
                SendReply("0" & ControlChars.Lf & "Failed To Receive " & szName)
            End If
        End If
    End Sub

    ''' <summary>
    ''' The names of the files of szFolder that match szMask, when the folder is inside the app
    ''' folder (and each file too: a mask may climb).
    ''' </summary>
    Private Function ListAppFiles(ByVal szFolder As String, ByVal szMask As String) As List(Of String)
        Dim arrNames As New List(Of String)
        If szFolder.Length = 0 OrElse Not IsInsideAppFolder(szFolder) OrElse Not Directory.Exists(szFolder) Then Return arrNames
        Dim arrFiles() As String = cUtilities.GetFilesEx(szFolder, szMask)
        If arrFiles Is Nothing Then Return arrNames
        For Each szFile As String In arrFiles
            If IsInsideAppFolder(szFile) Then arrNames.Add(Path.GetFileName(szFile))
        Next
        Return arrNames
    End Function

    ''' <summary>
    ''' The folder of an image type (and its mask), as cTCPClient2.SendImages and GetImages have
    ''' them; "" for a type it does not know.
    ''' </summary>
    Private Function ImageFolder(ByVal iImageType As Integer, ByRef szMask As String) As String
        szMask = "*.*"
        Select Case CType(iImageType, cImages.eImageType)
            Case cImages.eImageType.enAutoUpgrade
                szMask = "scrnsave*.*"
                Return m_szAppPath
            Case cImages.eImageType.enKioskImages
                Return m_szAppPath & "Images\Kiosk\"
            Case cImages.eImageType.enKioskScreenSaver
                Return m_szAppPath & "Images\KioskScreenSaver\"
            Case cImages.eImageType.enKeyboardImages
                Return m_szAppPath & "Images\Keyboard\"
            Case cImages.eImageType.enPluNotesImages
                Return m_szAppPath & "Images\PluNotes\"
            Case cImages.eImageType.enBiometricTemplate
                Return m_szAppPath & "BioTemplates\"
            Case cImages.eImageType.enTablePlanImages
                Return m_szAppPath & "Images\TablePlan\"
            Case cImages.eImageType.enScreenSaver
                Return m_szAppPath & "Images\ScreenSaver\"
            Case cImages.eImageType.enRearDisplay
                Return m_szAppPath & "Images\RearDisplay\"
            Case cImages.eImageType.enPrinterLogo
                Return m_szAppPath & "Images\PrinterLogo\"
            Case cImages.eImageType.enReceiptImages
                Return m_szAppPath & "Images\ReceiptImages\"
        End Select
        Return String.Empty
    End Function

    ''' <summary>
    ''' GetProgramData: the request names files of the app folder (names or masks, comma-separated,
    ''' a mask may name a sub-folder). They are packed into one file (BinaryWriter: the count, then
    ''' per file its name, its length and its bytes), which is streamed and then removed.
    ''' </summary>
    Private Sub SendProgramData(ByVal arrMasks() As String)
        Dim arrFiles As New List(Of String)
        For Each szMask As String In arrMasks
            Dim arrFound() As String = Nothing
            If szMask.Length > 0 Then arrFound = cUtilities.GetFilesEx(m_szAppPath, szMask)
            If arrFound IsNot Nothing Then
                For Each szFile As String In arrFound
                    If Not arrFiles.Contains(szFile) Then arrFiles.Add(szFile)
                Next
            End If
        Next
        If arrFiles.Count = 0 Then
            SendReply("0" & ControlChars.Lf & "No Program Data")
            Exit Sub
        End If
        cUtilities.CreateFolder(m_szAppPath & "Temp")
        Dim szPack As String = m_szAppPath & "Temp\" & Guid.NewGuid.ToString("N") & ".tmp"
        Try
            Using objWriter As New BinaryWriter(File.Create(szPack))
                objWriter.Write(arrFiles.Count)
                For Each szFile As String In arrFiles
                    Dim arrBytes() As Byte = File.ReadAllBytes(szFile)
                    objWriter.Write(Path.GetFileName(szFile))
                    objWriter.Write(CLng(arrBytes.Length))
                    objWriter.Write(arrBytes)
                Next
            End Using
            SendFileToClient(szPack, "ProgramData")
        Catch ex As Exception
            SendReply("0" & ControlChars.Lf & "Cannot Pack Program Data: " & ex.Message)
        End Try
        cUtilities.DeleteFile(szPack)
    End Sub

    ''' <summary>
    ''' SaveReceipt: clerk, trans no, trans pos, track type, track offset, sale total, d, M, yyyy,
    ''' H, min, track name, GUID, file length, main media, discount (Chr(31)-separated). The receipt
    ''' file is stored and its record added to ReceiptHistory; a receipt saved again for the same
    ''' GUID and position replaces the old one and is marked adjusted.
    ''' </summary>
    Private Sub SaveReceipt(ByVal arrFields() As String)
        Dim objRec As New cReceiptHistoryRec
        objRec.m_lClerkID = cUtilities.StringToLong(arrFields(0))
        objRec.m_lTransNo = cUtilities.StringToLong(arrFields(1))
        objRec.m_lTransPos = cUtilities.StringToLong(arrFields(2))
        objRec.m_eTrackType = CType(cUtilities.StringToInt(arrFields(3)), cTransaction.eTrackType)
        objRec.m_lTrackOffset = cUtilities.StringToLong(arrFields(4))
        objRec.m_dSaleTotal = cUtilities.StringToDouble(arrFields(5))
        objRec.m_dtDate = cUtilities.MakeDate(cUtilities.StringToInt(arrFields(6)), cUtilities.StringToInt(arrFields(7)), cUtilities.StringToInt(arrFields(8)), cUtilities.StringToInt(arrFields(9)), cUtilities.StringToInt(arrFields(10)), 0)
        objRec.m_szTrackName = arrFields(11)
        objRec.m_szTransGUID = arrFields(12)
        objRec.m_lFileLen = cUtilities.StringToLong(arrFields(13))
        objRec.m_lMainMediaNo = cUtilities.StringToLong(arrFields(14))
        objRec.m_dDiscount = cUtilities.StringToDouble(arrFields(15))
        objRec.m_iTerminalNo = m_iFromEcr
        objRec.m_szFileName = objRec.m_szTransGUID & "_" & objRec.m_lTransPos & ".rcp"

        Dim szFile As String = m_szAppPath & "Receipts\" & objRec.m_szFileName
        cUtilities.CreateFolder(m_szAppPath & "Receipts")
        If Not (SendReply("1") AndAlso ReceiveFile(szFile, objRec.m_lFileLen)) Then
            SendReply("0" & ControlChars.Lf & "Failed To Receive Receipt")
            Exit Sub
        End If
        SyncLock m_objTableLock
            Dim arrRecords As List(Of String) = LoadTable("ReceiptHistory")
            For i As Integer = arrRecords.Count - 1 To 0 Step -1
                Dim objOld As New cReceiptHistoryRec
                objOld.DecodeString(arrRecords(i))
                If objOld.m_szTransGUID = objRec.m_szTransGUID AndAlso objOld.m_lTransPos = objRec.m_lTransPos Then
                    objRec.m_bAdjusted = True
                    arrRecords.RemoveAt(i)
                End If
            Next
            arrRecords.Add(objRec.SendString)
            SaveTable("ReceiptHistory", arrRecords)
        End SyncLock
        SendReply("1")
    End Sub

    ''' <summary>
    ''' GetReceiptsList: date from, date to, time from, time to, terminal, clerk, track type, track
    ''' offset, media, adjusted only. Dates and times are read in this till's culture; an empty
    ''' (or unreadable) one and a number 0 do not filter. The time limits apply to each day.
    ''' </summary>
    Private Sub SendReceiptsList(ByVal arrFields() As String)
        Dim dtFrom As Date = Date.MinValue
        Dim dtTo As Date = Date.MaxValue
        Dim tsFrom As TimeSpan = TimeSpan.Zero
        Dim tsTo As TimeSpan = TimeSpan.MaxValue
        Date.TryParse(arrFields(0), dtFrom)
        If Not Date.TryParse(arrFields(1), dtTo) Then dtTo = Date.MaxValue
        TimeSpan.TryParse(arrFields(2), tsFrom)
        If Not TimeSpan.TryParse(arrFields(3), tsTo) Then tsTo = TimeSpan.MaxValue
        Dim lTerminal As Long = cUtilities.StringToLong(arrFields(4))
        Dim lClerk As Long = cUtilities.StringToLong(arrFields(5))
        Dim lTrackType As Long = cUtilities.StringToLong(arrFields(6))
        Dim lTrackOffset As Long = cUtilities.StringToLong(arrFields(7))
        Dim lMedia As Long = cUtilities.StringToLong(arrFields(8))
        Dim bAdjustedOnly As Boolean = cUtilities.StringToBool(arrFields(9))

        Dim arrReply As New List(Of String)
        For Each szRecord As String In LoadTable("ReceiptHistory")
            Dim objRec As New cReceiptHistoryRec
            objRec.DecodeString(szRecord)
            If objRec.m_dtDate.Date < dtFrom.Date OrElse objRec.m_dtDate.Date > dtTo.Date Then Continue For
            If objRec.m_dtDate.TimeOfDay < tsFrom OrElse objRec.m_dtDate.TimeOfDay > tsTo Then Continue For
            If lTerminal > 0 AndAlso objRec.m_iTerminalNo <> lTerminal Then Continue For
            If lClerk > 0 AndAlso objRec.m_lClerkID <> lClerk Then Continue For
            If lTrackType > 0 AndAlso objRec.m_eTrackType <> lTrackType Then Continue For
            If lTrackOffset > 0 AndAlso objRec.m_lTrackOffset <> lTrackOffset Then Continue For
            If lMedia > 0 AndAlso objRec.m_lMainMediaNo <> lMedia Then Continue For
            If bAdjustedOnly AndAlso Not objRec.m_bAdjusted Then Continue For
            arrReply.Add(szRecord)
        Next
        SendReply(String.Join(ControlChars.Lf, arrReply))
    End Sub
End Class
