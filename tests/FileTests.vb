Imports System.IO
Imports EposComms
Imports EposDatabase
Imports Xunit

Public Class FileTests

    ''' <summary>
    ''' Writes a file under the folder (parts joined) and returns its path.
    ''' </summary>
    Private Shared Function MakeFile(ByVal szText As String, ByVal szFolder As String, ByVal ParamArray arrParts() As String) As String
        ' Path.Combine over the parts builds the relative path. The folders are created first, so
        ' nested parts such as Images\Keyboard work, and any file already there is overwritten.
        Dim szFile As String = Path.Combine(szFolder, Path.Combine(arrParts))
        Directory.CreateDirectory(Path.GetDirectoryName(szFile))
        File.WriteAllText(szFile, szText)
        Return szFile
    End Function

    ''' <summary>
    ''' Returns Nothing instead of throwing when the file is absent, so Assert.Null can show that a
    ''' file never arrived or was deleted.
    ''' </summary>
    Private Shared Function ReadFile(ByVal szFolder As String, ByVal ParamArray arrParts() As String) As String
        Dim szFile As String = Path.Combine(szFolder, Path.Combine(arrParts))
        Return If(File.Exists(szFile), File.ReadAllText(szFile), Nothing)
    End Function

    <Fact>
    Public Sub FilesGoToTheNamedFolderAndBack()
        Using objMaster As New TestMaster
            Dim objTill As cTCPClient2 = objMaster.Till
            ' Terminal 1's record is the target of the path-based sends.
            Dim objEcr As cECRRec = cGlobal.FindTerminal(objMaster.AppPath, 1, Nothing)
            Dim szA As String = MakeFile("alpha", objMaster.TillPath, "a.txt")
            ' SendFile takes either a path with a terminal record or an open stream; both land in
            ' the master's Data folder.
            Assert.True(objTill.SendFile(szA, Nothing, Nothing, "Data", False, objEcr))
            Using fs As FileStream = File.OpenRead(MakeFile("beta", objMaster.TillPath, "b.txt"))
                Assert.True(objTill.SendFile(fs, Nothing, "Data", False))
            End Using
            ' Only if missing: the master keeps its copy and the call still succeeds.
            File.WriteAllText(szA, "changed")
            Assert.True(objTill.SendFile(szA, Nothing, Nothing, "Data", True, objEcr))
            Assert.Equal("alpha", ReadFile(objMaster.AppPath, "Data", "a.txt"))

            Dim arrNames As ArrayList = objTill.ListFiles("Data", "*.txt")
            ' ListFiles returns bare names in no set order, so they are sorted; ArrayList.ToArray
            ' returns Object(), hence the Object array on the expected side.
            arrNames.Sort()
            Assert.Equal(New Object() {"a.txt", "b.txt"}, arrNames.ToArray)
            Dim szLocal As String = Path.Combine(objMaster.TillPath, "got.txt")
            ' GetFile copies the master's Data\b.txt to the local path.
            Assert.True(objTill.GetFile("b.txt", "Data", szLocal))
            Assert.Equal("beta", File.ReadAllText(szLocal))
            ' A download the till gives up on does not swallow its next job.
            Assert.False(objTill.GetFile("b.txt", "Data", Path.Combine(objMaster.TillPath, "none", "got.txt")))
            ' This delete is the job that follows the failed download, and it must still succeed;
            ' afterwards only b.txt is listed.
            Assert.True(objTill.DeleteFile("a.txt", Nothing, "Data"))
            Assert.Equal(New Object() {"b.txt"}, objTill.ListFiles("Data", "*.txt").ToArray)
        End Using
    End Sub

    <Fact>
    Public Sub RequestsOutsideTheAppFolderAreRefused()
        Using objMaster As New TestMaster
            ' The till's folder is a sibling of the master's, so "..\<till folder>" would reach it.
            Dim szTillFolder As String = "..\" & Path.GetFileName(objMaster.TillPath.TrimEnd(Path.DirectorySeparatorChar))
            ' TillPath ends with a separator, so TrimEnd is needed for GetFileName to return the
            ' till folder's name; the relative path that climbs out of the master's folder yields
            ' an empty list.
            Assert.Empty(objMaster.Till.ListFiles(szTillFolder, "*"))
        End Using
    End Sub

    <Fact>
    Public Sub MissingFilesAreNotSent()
        Using objMaster As New TestMaster
            Dim objTill As cTCPClient2 = objMaster.Till
            Dim szLocal As String = Path.Combine(objMaster.TillPath, "got.txt")
            ' A file missing from the master's Data folder is not fetched. The second client is
            ' built from the till's folder on terminal 2's record, so it has no master to reach.
            Assert.False(objTill.GetFile("none.txt", "Data", szLocal))
            ' A till that cannot reach the master gets no file either.
            Assert.False(New cTCPClient2(objMaster.TillPath, cGlobal.FindTerminal(objMaster.AppPath, 2, Nothing)).GetFile("none.txt", "Data", szLocal))
            ' A pattern that matches no file gives an empty string instead of the pack path
            ' returned in ProgramsAreReceivedUpgradedAndPacked.
            Assert.Equal("", objTill.GetProgram(1, "none.*", 5, szLocal))
            Assert.True(objTill.IsTrackMaster)
        End Using
    End Sub

    <Fact>
    Public Sub ProgramsAreReceivedUpgradedAndPacked()
        Using objMaster As New TestMaster
            Dim objTill As cTCPClient2 = objMaster.Till
            Using fs As FileStream = File.OpenRead(MakeFile("program", objMaster.TillPath, "Pos.exe"))
                ' A program sent as a stream is stored under the master's Programs folder by its
                ' file name.
                Assert.True(objTill.SendProgram(fs, Nothing))
            End Using
            Assert.Equal("program", ReadFile(objMaster.AppPath, "Programs", "Pos.exe"))
            Assert.True(objTill.DoPosUpgrade)
            ' DoPosUpgrade leaves a line in PosUpgrade.txt ending with 2 and the program's name.
            Assert.EndsWith(",2,Pos.exe", ReadFile(objMaster.AppPath, "PosUpgrade.txt").TrimEnd)

            MakeFile("plu", objMaster.AppPath, "Plu.Bin")
            MakeFile("", objMaster.AppPath, "Dept.Bin")
            Dim szPack As String = Path.Combine(objMaster.TillPath, "data.pak")
            ' The patterns overlap, since Plu.Bin matches both *.Bin and its own name; the call
            ' returns the local path it wrote the pack to.
            Assert.Equal(szPack, objTill.GetProgram(1, "*.Bin,Plu.Bin,IRC.txt,Programs\*.exe", 10, szPack))
            Dim arrFiles As New Dictionary(Of String, String)
            Using objReader As New BinaryReader(File.OpenRead(szPack))
                ' The pack layout as read here is an Int32 entry count, then for each entry a
                ' length-prefixed name from ReadString, an Int64 byte length and that many bytes.
                ' Names carry no folder, so Programs\Pos.exe appears as Pos.exe.
                For i As Integer = 1 To objReader.ReadInt32
                    Dim szName As String = objReader.ReadString
                    ' The dictionary keeps one entry per name, so a repeated name would overwrite
                    ' an entry rather than add one.
                    arrFiles(szName) = Text.Encoding.Default.GetString(objReader.ReadBytes(CInt(objReader.ReadInt64)))
                Next
            End Using
            ' Four names are expected: the program, both Bin files (Dept.Bin is empty but still
            ' packed) and IRC.txt, which must match the master's own copy.
            Assert.Equal(4, arrFiles.Count)
            Assert.Equal("program", arrFiles("Pos.exe"))
            Assert.Equal("plu", arrFiles("Plu.Bin"))
            Assert.Equal("", arrFiles("Dept.Bin"))
            Assert.Equal(File.ReadAllText(Path.Combine(objMaster.AppPath, "IRC.txt")), arrFiles("IRC.txt"))
            ' The master's Temp folder must exist and be left empty after packing.
            Assert.Empty(Directory.GetFiles(Path.Combine(objMaster.AppPath, "Temp")))
        End Using
    End Sub

    <Fact>
    Public Sub ImagesGoToTheirTypeFoldersAndBack()
        Using objMaster As New TestMaster
            Dim objTill As cTCPClient2 = objMaster.Till
            Dim objEcr As cECRRec = cGlobal.FindTerminal(objMaster.AppPath, 1, Nothing)
            Dim szK1 As String = MakeFile("k1", objMaster.TillPath, "Images", "Keyboard", "k1.png")
            ' notes.txt sits beside the image but must not be sent with the keyboard images.
            MakeFile("not an image", objMaster.TillPath, "Images", "Keyboard", "notes.txt")
            MakeFile("f", objMaster.TillPath, "BioTemplates", "f.xml")
            ' Each image type lands in its own folder under Images (Keyboard, PrinterLogo,
            ' ScreenSaver), and templates go to BioTemplates.
            objTill.SendImages(cImages.eImageType.enKeyboardImages, Nothing, objEcr)
            objTill.SendBiometricTemplates(Nothing, objEcr)
            Assert.True(objTill.SendImage(cImages.eImageType.enPrinterLogo, MakeFile("logo", objMaster.TillPath, "logo.bmp"), objEcr))
            Assert.True(objTill.SendSingleImage(cImages.eImageType.enScreenSaver, MakeFile("ss", objMaster.TillPath, "ss.jpg")))
            Assert.Equal("k1", ReadFile(objMaster.AppPath, "Images", "Keyboard", "k1.png"))
            Assert.Null(ReadFile(objMaster.AppPath, "Images", "Keyboard", "notes.txt"))
            Assert.Equal("f", ReadFile(objMaster.AppPath, "BioTemplates", "f.xml"))
            Assert.Equal("logo", ReadFile(objMaster.AppPath, "Images", "PrinterLogo", "logo.bmp"))
            Assert.Equal("ss", ReadFile(objMaster.AppPath, "Images", "ScreenSaver", "ss.jpg"))

            ' GetImages fetches what the master lists and deletes what it no longer lists.
            File.Delete(szK1)
            Dim szOld As String = MakeFile("old", objMaster.TillPath, "Images", "Keyboard", "old.png")
            Assert.False(objTill.GetImages(cImages.eImageType.enKeyboardImages, Nothing, True))
            Assert.Equal("k1", File.ReadAllText(szK1))
            Assert.False(File.Exists(szOld))

            ' DeleteALLImages empties only the named type's folder, and the printer logo stays.
            Assert.True(objTill.DeleteALLImages(cImages.eImageType.enKeyboardImages))
            Assert.Empty(Directory.GetFiles(Path.Combine(objMaster.AppPath, "Images", "Keyboard")))
            Assert.Equal("logo", ReadFile(objMaster.AppPath, "Images", "PrinterLogo", "logo.bmp"))
        End Using
    End Sub

    <Fact>
    Public Sub ThemesAreStored()
        Using objMaster As New TestMaster
            ' A theme file goes to the master's Themes folder under its own name.
            Assert.True(objMaster.Till.SendTheme(MakeFile("blue", objMaster.TillPath, "blue.thm"), Nothing))
            Assert.Equal("blue", ReadFile(objMaster.AppPath, "Themes", "blue.thm"))
        End Using
    End Sub

    <Fact>
    Public Sub ClerkMessagesAreKeptPerClerkAndDeleted()
        Using objMaster As New TestMaster
            Dim objTill As cTCPClient2 = objMaster.Till
            Dim szMessage As String = MakeFile("hello", objMaster.TillPath, "hello.txt")
            ' The message is filed in a folder named after clerk 7.
            Assert.True(objTill.SendClerkMessageFile(szMessage, Nothing, "", True, 7, False, False))
            File.WriteAllText(szMessage, "changed")
            ' Sending again after the local text changed leaves the stored copy as it was first
            ' sent.
            Assert.True(objTill.SendClerkMessageFile(szMessage, Nothing, "", True, 7, False, False))
            Assert.Equal("hello", ReadFile(objMaster.AppPath, "ClerkMessages", "7", "hello.txt"))
            Dim arrMessages As New ArrayList From {New cClerkMsgRec With {.m_lClerkNo = 7, .m_szFileName = "hello.txt"}}
            ' Messages are deleted by a list of clerk number and file name pairs.
            Assert.True(objTill.DeleteClerkMessages(arrMessages))
            Assert.Null(ReadFile(objMaster.AppPath, "ClerkMessages", "7", "hello.txt"))
        End Using
    End Sub

    <Fact>
    Public Sub HandheldSalesAreFiledByDateAndCounted()
        Using objMaster As New TestMaster
            Dim objTill As cTCPClient2 = objMaster.Till
            ' No pending files exist at the start.
            Assert.Equal(0L, objTill.PendingSalesFilesCount(1))
            ' False files under HandHeldSales and True under PendingSales, each in a folder named
            ' by the date as year, month and day digits; the empty file is still written.
            Assert.True(objTill.WriteHandHeldSales(MakeFile("sales", objMaster.TillPath, "hh1.txt"), New Date(2024, 5, 1), False))
            Assert.True(objTill.WriteHandHeldSales(MakeFile("", objMaster.TillPath, "hh2.txt"), New Date(2024, 5, 1), True))
            Assert.Equal("sales", ReadFile(objMaster.AppPath, "HandHeldSales", "20240501", "hh1.txt"))
            Assert.Equal("", ReadFile(objMaster.AppPath, "PendingSales", "20240501", "hh2.txt"))
            ' Only the file sent with True counts as pending.
            Assert.Equal(1L, objTill.PendingSalesFilesCount(1))
        End Using
    End Sub

    <Fact>
    Public Sub PluStockIsSentWhenThereIsOne()
        Using objMaster As New TestMaster
            Dim objTill As cTCPClient2 = objMaster.Till
            Dim szLocal As String = Path.Combine(objMaster.TillPath, "stock.dat")
            Dim szError As String = String.Empty
            ' With no PluStock.dat on the master the call still succeeds and leaves an empty local
            ' file; once the file exists, its text is fetched.
            Assert.True(objTill.GetPluStock(szLocal, szError))
            Assert.Equal("", File.ReadAllText(szLocal))
            MakeFile("1,10", objMaster.AppPath, "PluStock.dat")
            Assert.True(objTill.GetPluStock(szLocal, szError))
            Assert.Equal("1,10", File.ReadAllText(szLocal))
        End Using
    End Sub

    Private Shared Function ListReceipts(ByVal objTill As cTCPClient2, ByVal szDateFrom As String, ByVal szDateTo As String, ByVal szTimeFrom As String, ByVal szTimeTo As String, ByVal lTerminal As Long, ByVal lClerk As Long, ByVal lMedia As Long, ByVal bAdjusted As Boolean) As String
        Dim objResult As cTCPClient2.cGetReceiptsListResult = Nothing
        ' Only terminal, clerk, media and the adjusted flag vary; the other filters stay at 0 and
        ' the last argument at 1, and the call fills objResult.
        objTill.GetReceiptsList(szDateFrom, szDateTo, szTimeFrom, szTimeTo, lTerminal, lClerk, 0, 0, lMedia, bAdjusted, objResult, 1)
        Assert.False(objResult.m_bError)
        Dim arrKeys As New List(Of String)
        ' The GUID field holds the text given as SaveReceipt's tenth argument, G1 or G2. Sorting
        ' and joining make the check independent of list order, and no match gives an empty
        ' string.
        For Each objRec As cReceiptHistoryRec In objResult.m_arrResults
            arrKeys.Add(objRec.m_szTransGUID)
        Next
        arrKeys.Sort()
        Return String.Join(",", arrKeys)
    End Function

    <Fact>
    Public Sub ReceiptsAreSavedAndListedByFilter()
        Using objMaster As New TestMaster
            Dim objTill As cTCPClient2 = objMaster.Till
            Dim szReceipt As String = MakeFile("receipt", objMaster.TillPath, "r.txt")
            Using fs As FileStream = File.OpenRead(szReceipt)
                ' G1 is saved with second argument 5 at 10:30, eleventh argument 2 and last
                ' argument 0.
                Assert.True(objTill.SaveReceipt(fs, 5, New Date(2024, 5, 1, 10, 30, 0), 1, 1, cTransaction.eTrackType.Table, 3, 12.5, "T3", "G1", 2, 0).m_bSent)
            End Using
            Using fs As FileStream = File.OpenRead(szReceipt)
                ' G2 is saved with second argument 6 at 18:00 on the next day, with eleventh
                ' argument 1.
                Assert.True(objTill.SaveReceipt(fs, 6, New Date(2024, 5, 2, 18, 0, 0), 2, 1, cTransaction.eTrackType.Table, 4, 8, "T4", "G2", 1, 0).m_bSent)
            End Using
            File.WriteAllText(szReceipt, "adjusted")
            Using fs As FileStream = File.OpenRead(szReceipt)
                ' G1 is saved again with the total cut from 12.5 to 10 and a nonzero last
                ' argument, 2.5.
                Assert.True(objTill.SaveReceipt(fs, 5, New Date(2024, 5, 1, 10, 30, 0), 1, 1, cTransaction.eTrackType.Table, 3, 10, "T3", "G1", 2, 2.5).m_bSent)
            End Using
            ' The resave replaced G1's stored receipt rather than adding another.
            Assert.Equal("adjusted", ReadFile(objMaster.AppPath, "Receipts", "G1_1.rcp"))

            ' Terminal 2 lists both receipts once each, and terminal 3 lists none.
            Assert.Equal("G1,G2", ListReceipts(objTill, "", "", "", "", 2, 0, 0, False))
            Assert.Equal("", ListReceipts(objTill, "", "", "", "", 3, 0, 0, False))
            ' The date range covering only the second day picks G2.
            Assert.Equal("G2", ListReceipts(objTill, "2024-05-02", "2024-05-02", "", "", 0, 0, 0, False))
            ' The range 09:00 to 12:00 takes G1 at 10:30 and leaves out G2 at 18:00.
            Assert.Equal("G1", ListReceipts(objTill, "", "", "09:00", "12:00", 0, 0, 0, False))
            ' Clerk filter 6 matches G2's second argument 6, against 5 for G1.
            Assert.Equal("G2", ListReceipts(objTill, "", "", "", "", 0, 6, 0, False))
            ' Media filter 2 matches G1's eleventh argument 2, against 1 for G2.
            Assert.Equal("G1", ListReceipts(objTill, "", "", "", "", 0, 0, 2, False))
            ' The adjusted filter picks G1, the only receipt saved with a nonzero last argument.
            Assert.Equal("G1", ListReceipts(objTill, "", "", "", "", 0, 0, 0, True))
        End Using
    End Sub
End Class
