' Moves files and printer-port requests between this client and a remote terminal through the job
' protocol. Each exchange starts with InitJob, whose cTCPDataBuffer2 reply must have an OK Status
' and usually "1" in field 0 before the next step runs. Uploads stream an open FileStream with
' SendFileStream and then wait for a confirming GetReply. Downloads send an empty SendData and let
' GetReply write a known byte count into a new FileStream. Local image folders all hang off
' m_szAppPath, and progress or errors go to a caller-supplied control through UpdateControlText,
' which marshals onto that control's thread.
Imports EposDatabase.cUtilities
Imports System.IO

Partial Public Class cTCPClient2


    ''' <summary>
    ''' Uploads every matching file of one image type from its local folder to the terminal
    ''' described by objToEcr, one job per file. Nothing is returned to the caller; each file's
    ''' outcome is only shown on lblMessage. An ImageType not listed in the Select leaves
    ''' szImagePath empty, Directory.Exists returns False for an empty path, and so no file is sent.
    ''' </summary>
    Public Sub SendImages(ByVal ImageType As EposDatabase.cImages.eImageType, ByVal lblMessage As Control, ByVal objToEcr As EposDatabase.cECRRec)
        Dim bIsImage As Boolean
        Dim objDataBuffer As cTCPDataBuffer2
        Dim objReply As cTCPDataBuffer2 = Nothing
        Dim lImageType As Long
        Dim szImagePath As String
        Dim szImageName As String
        Dim szDescription As String
        Dim lFileSize As Long
        Dim bSent As Boolean
        Dim szFilesWeHave() As String
        Dim szError As String
        Dim szExt As String
        Dim iDelay As Integer

        ' The numeric enum value is the first field of every SendImage job header built in the
        ' loop below.
        lImageType = CLng(ImageType)
        szImagePath = String.Empty
        ' The mask stays "*.*" for every type except enAutoUpgrade, which searches the application
        ' root for scrnsave*.* only.
        szDescription = "*.*"
        Select Case ImageType
            Case EposDatabase.cImages.eImageType.enAutoUpgrade
                szImagePath = m_szAppPath
                szDescription = "scrnsave*.*"
            Case EposDatabase.cImages.eImageType.enKioskImages
                szImagePath = m_szAppPath & "Images\Kiosk\"
            Case EposDatabase.cImages.eImageType.enKioskScreenSaver
                szImagePath = m_szAppPath & "Images\KioskScreenSaver\"
            Case EposDatabase.cImages.eImageType.enKeyboardImages
                szImagePath = m_szAppPath & "Images\Keyboard\"
            Case EposDatabase.cImages.eImageType.enPluNotesImages
                szImagePath = m_szAppPath & "Images\PluNotes\"
            Case EposDatabase.cImages.eImageType.enBiometricTemplate
                szImagePath = m_szAppPath & "BioTemplates\"
            Case EposDatabase.cImages.eImageType.enTablePlanImages
                szImagePath = m_szAppPath & "Images\TablePlan\"
            Case EposDatabase.cImages.eImageType.enScreenSaver
                szImagePath = m_szAppPath & "Images\ScreenSaver\"
            Case EposDatabase.cImages.eImageType.enRearDisplay
                szImagePath = m_szAppPath & "Images\RearDisplay\"
            Case EposDatabase.cImages.eImageType.enPrinterLogo
                szImagePath = m_szAppPath & "Images\PrinterLogo\"
            Case EposDatabase.cImages.eImageType.enReceiptImages
                szImagePath = m_szAppPath & "Images\ReceiptImages\"
        End Select

        szImageName = String.Empty
        szError = String.Empty
        bSent = False
        szExt = String.Empty
        ' The pause after a failed file is 2000 ms the first time and NOBYTES_DELAY_TIME for later
        ' failures, and a success resets it to 2000. For example, fail, fail, OK, fail pauses
        ' 2000, NOBYTES_DELAY_TIME, none, then 2000.
        iDelay = 2000

        If Directory.Exists(szImagePath) Then

            ' If GetFilesEx gives Nothing, the loop is skipped and the method ends silently.
            szFilesWeHave = EposDatabase.cUtilities.GetFilesEx(szImagePath, szDescription)
            If szFilesWeHave IsNot Nothing Then
                For Each szImageName In szFilesWeHave
                    ' The extension is lowercased so that names such as PHOTO.JPG still match the
                    ' lowercase cases below.
                    szExt = Path.GetExtension(szImageName).ToLower
                    bIsImage = False
                    ' .bmp, .jpg, .jpeg, .png, .gif and .mp4 are accepted for any type. .bin, .xml
                    ' and .dat are accepted only when sending biometric templates.
                    Select Case szExt
                        Case ".bmp"
                            bIsImage = True

                        Case ".jpg"
                            bIsImage = True

                        Case ".jpeg"
                            bIsImage = True

                        Case ".bin"
                            If ImageType = EposDatabase.cImages.eImageType.enBiometricTemplate Then
                                bIsImage = True
                            End If

                        Case ".xml"
                            If ImageType = EposDatabase.cImages.eImageType.enBiometricTemplate Then
                                bIsImage = True
                            End If

                        Case ".dat"
                            If ImageType = EposDatabase.cImages.eImageType.enBiometricTemplate Then
                                bIsImage = True
                            End If

                        Case ".png"
                            bIsImage = True

                        Case ".gif"
                            bIsImage = True

                        Case ".mp4"
                            bIsImage = True

                        Case Else
                            bIsImage = False
                    End Select

                    If bIsImage Then
                        ' szDescription is reused here: the mask was only needed by GetFilesEx,
                        ' and from now on it holds the bare file name used in the header and
                        ' messages.
                        szDescription = Path.GetFileName(szImageName)
                        szError = String.Empty
                        bSent = False
                        Dim objFStream As FileStream
                        ' OpenFileStream can give Nothing. The Else branch below then reports the
                        ' failure without a reason and applies the same pause.
                        objFStream = EposDatabase.cUtilities.OpenFileStream(szImageName)
                        If objFStream IsNot Nothing Then

                            lFileSize = objFStream.Length

                            UpdateControlText(lblMessage, "Sending " & szDescription & vbNewLine & "To: " & objToEcr.FormattedDescription)

                            ' The header is "type,name,size". For example, an enum value of 5, the
                            ' file logo.bmp and 2048 bytes give "5,logo.bmp,2048".
                            objDataBuffer = InitJob(cTCPServer2.IRCJobTypes.SendImage, lImageType & "," & szDescription & "," & lFileSize, RECIEVE_TIMEOUT_SECONDS)
                            If objDataBuffer.Status = cTCPDataBuffer2.enumStatusTypes.OK Then
                                ' "1" in field 0 means the terminal accepted the header. Any other
                                ' value makes field 1 the terminal's error text.
                                If objDataBuffer(0) = "1" Then

                                    If SendFileStream(objFStream, Nothing) Then
                                        ' A second reply after the bytes confirms receipt, again
                                        ' with "1" in field 0. Otherwise field 1 carries the
                                        ' terminal's error.
                                        objReply = GetReply(RECIEVE_TIMEOUT_SECONDS)
                                        If objReply.Status = cTCPDataBuffer2.enumStatusTypes.OK Then
                                            If objReply(0) = "1" Then
                                                bSent = True
                                                UpdateControlText(lblMessage, szDescription & " Sent OK")
                                                iDelay = 2000
                                            Else
                                                szError = objReply(1)
                                            End If
                                        Else
                                            szError = objReply.Status.ToString
                                        End If
                                    Else
                                        szError = "Failed To Send Data To Terminal"
                                    End If
                                Else
                                    szError = objDataBuffer(1)
                                End If
                            Else
                                szError = objDataBuffer.Status.ToString
                            End If

                            If Not bSent Then
                                ' The failure message shows the full local path, while the
                                ' progress and success messages show only the file name.
                                UpdateControlText(lblMessage, "Failed To Send " & szImageName & vbNewLine & szError & vbNewLine & "To: " & objToEcr.FormattedDescription)
                                System.Threading.Thread.Sleep(iDelay)
                                iDelay = NOBYTES_DELAY_TIME
                            End If
                            ' The stream is closed whether the send succeeded or not, before the
                            ' next file is opened.
                            EposDatabase.cUtilities.CloseFileStream(objFStream)
                        Else
                            UpdateControlText(lblMessage, "Failed To Send " & szImageName & vbNewLine & "To: " & objToEcr.FormattedDescription)
                            System.Threading.Thread.Sleep(iDelay)
                            iDelay = NOBYTES_DELAY_TIME
                        End If

                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Does the same per-file upload as SendImages, but always from the BioTemplates folder under
    ''' m_szAppPath. It always sends the biometric template type, whatever files are found.
    ''' </summary>
    Public Sub SendBiometricTemplates(ByVal lblMessage As Control, ByVal objToEcr As EposDatabase.cECRRec)
        Dim objDataBuffer As cTCPDataBuffer2
        Dim objReply As cTCPDataBuffer2 = Nothing
        Dim szImagePath As String
        Dim szImageName As String
        Dim szDescription As String
        Dim lFileSize As Long
        Dim bSent As Boolean
        Dim szFilesWeHave() As String
        Dim szError As String
        Dim szExt As String
        ' bIsImage is assigned in every branch of the Select below, so a value from the previous
        ' file never carries over.
        Dim bIsImage As Boolean
        Dim iDelay As Integer

        szImagePath = m_szAppPath & "BioTemplates\"
        szDescription = "*.*"


        szImageName = String.Empty
        szError = String.Empty
        bSent = False
        szExt = String.Empty
        iDelay = 2000

        If Directory.Exists(szImagePath) Then

            szFilesWeHave = EposDatabase.cUtilities.GetFilesEx(szImagePath, szDescription)
            If szFilesWeHave IsNot Nothing Then
                ' Only .xml, .bin and .dat files are sent. The lowercased extension makes the
                ' match case-insensitive.
                For Each szImageName In szFilesWeHave
                    szExt = Path.GetExtension(szImageName).ToLower
                    Select Case szExt
                        Case ".xml"
                            bIsImage = True
                        Case ".bin"
                            bIsImage = True

                        Case ".dat"
                            bIsImage = True

                        Case Else
                            bIsImage = False
                    End Select

                    If bIsImage Then
                        szDescription = Path.GetFileName(szImageName)
                        szError = String.Empty
                        bSent = False
                        Dim objFStream As FileStream
                        objFStream = EposDatabase.cUtilities.OpenFileStream(szImageName)
                        If objFStream IsNot Nothing Then

                            lFileSize = objFStream.Length

                            UpdateControlText(lblMessage, "Sending " & szDescription & vbNewLine & "To: " & objToEcr.FormattedDescription)

                            ' The header type is fixed to enBiometricTemplate, so the terminal
                            ' receives the same "type,name,size" layout that SendImages builds.
                            objDataBuffer = InitJob(cTCPServer2.IRCJobTypes.SendImage, CLng(EposDatabase.cImages.eImageType.enBiometricTemplate) & "," & szDescription & "," & lFileSize, RECIEVE_TIMEOUT_SECONDS)
                            If objDataBuffer.Status = cTCPDataBuffer2.enumStatusTypes.OK Then
                                If objDataBuffer(0) = "1" Then

                                    ' The file's bytes are only streamed after the header was
                                    ' accepted with "1".
                                    If SendFileStream(objFStream, Nothing) Then
                                        objReply = GetReply(RECIEVE_TIMEOUT_SECONDS)
                                        If objReply.Status = cTCPDataBuffer2.enumStatusTypes.OK Then
                                            If objReply(0) = "1" Then
                                                bSent = True
                                                UpdateControlText(lblMessage, szDescription & " Sent OK")
                                                iDelay = 2000
                                            Else
                                                szError = objReply(1)
                                            End If
                                        Else
                                            szError = objReply.Status.ToString
                                        End If
                                    Else
                                        szError = "Failed To Send Data To Terminal"
                                    End If
                                Else
                                    szError = objDataBuffer(1)
                                End If
                            Else
                                szError = objDataBuffer.Status.ToString
                            End If

                            ' iDelay follows the same rule as in SendImages: 2000 ms for the first
                            ' failure and NOBYTES_DELAY_TIME afterwards, until a success resets
                            ' it.
                            If Not bSent Then
                                UpdateControlText(lblMessage, "Failed To Send " & szImageName & vbNewLine & szError & vbNewLine & "To: " & objToEcr.FormattedDescription)
                                System.Threading.Thread.Sleep(iDelay)
                                iDelay = NOBYTES_DELAY_TIME
                            End If
                            EposDatabase.cUtilities.CloseFileStream(objFStream)
                        Else
                            UpdateControlText(lblMessage, "Failed To Send " & szImageName & vbNewLine & "To: " & objToEcr.FormattedDescription)
                            System.Threading.Thread.Sleep(iDelay)
                            iDelay = NOBYTES_DELAY_TIME
                        End If

                    End If
                Next
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns 0 both when nothing is pending and when the job does not return OK.
    ''' </summary>
    Public Function PendingSalesFilesCount(ByVal iLoopTimes As Integer) As Long
        Dim lCount As Long
        Dim objDataBuffer As cTCPDataBuffer2

        lCount = 0

        EposDatabase.cLog.Log(m_szAppPath, EposDatabase.cLog.eLogType.enDebug, "In PendingSalesFilesCount iLoopTimes " & iLoopTimes)

        ' iLoopTimes becomes the job's only data, converted to text by the implicit conversion.
        objDataBuffer = InitJob(cTCPServer2.IRCJobTypes.PendingSalesFilesCount, iLoopTimes, RECIEVE_TIMEOUT_SECONDS)
        If objDataBuffer.Status = cTCPDataBuffer2.enumStatusTypes.OK Then
            ' On OK the reply must be numeric text, or CLng throws.
            lCount = CLng(objDataBuffer.DataString)
        End If

        Return lCount

    End Function

    ''' <summary>
    ''' When called from a worker thread, it re-invokes itself on the control's owning thread
    ''' through DelegateUpdateControlText. Control.Invoke is synchronous, so the caller waits until
    ''' the text is set. Any exception from Invoke is swallowed, so a failed update never stops a
    ''' transfer loop. Update forces an immediate repaint, so the text shows even while the owning
    ''' thread is still busy. A Nothing control makes the call do nothing.
    ''' </summary>
    Private Sub UpdateControlText(ByVal objControl As Control, ByVal szText As String)
        If objControl IsNot Nothing Then
            If objControl.InvokeRequired Then
                Dim MyDelegate As New DelegateUpdateControlText(AddressOf UpdateControlText)
                Try
                    objControl.Invoke(MyDelegate, objControl, szText)
                Catch ex As System.Exception
                End Try

            Else
                objControl.Text = szText
                objControl.Update()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Marshals to the control's thread in the same way as UpdateControlText, swallowing Invoke
    ''' exceptions. A Nothing control is ignored.
    ''' </summary>
    Private Sub UpdateProgressBar(ByVal objControl As ProgressBar, ByVal iVal As Integer)
        If objControl IsNot Nothing Then
            If objControl.InvokeRequired Then
                Dim MyDelegate As New DelegateUpdateProgressBar(AddressOf UpdateProgressBar)
                Try
                    objControl.Invoke(MyDelegate, objControl, iVal)
                Catch ex As System.Exception
                End Try

            Else
                ' Passing 0 sets the range to 0..100 and shows the bar, so 0
                ' must be sent first. Later values must stay within 0..100, because
                ' ProgressBar.Value throws outside Minimum..Maximum.
                If iVal = 0 Then
                    objControl.Maximum = 100
                    objControl.Minimum = 0
                    objControl.Visible = True
                End If

                objControl.Value = iVal
                objControl.Update()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns True only when szFile resolves to a path strictly below szFolder, comparing full
    ''' paths without regard to case. The base is normalised to end in exactly one separator, so
    ''' C:\App\Images does not match C:\App\ImagesOld\a.bmp. An empty folder means the current
    ''' directory. For example, folder C:\App\Images\Keyboard\ with the file
    ''' C:\App\Images\Keyboard\..\x.bmp resolves to C:\App\Images\x.bmp and gives False. Invalid
    ''' path characters or any other exception also give False.
    ''' </summary>
    Private Function IsPathInFolder(ByVal szFolder As String, ByVal szFile As String) As Boolean
        Try
            Dim szBase As String = Path.GetFullPath(If(String.IsNullOrEmpty(szFolder), ".", szFolder)).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
            Dim szFull As String = Path.GetFullPath(szFile)
            ' The length test rejects the folder itself, because a path equal to the base is not a
            ' file inside it.
            Return szFull.Length > szBase.Length AndAlso szFull.StartsWith(szBase, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function



    ''' <summary>
    ''' Makes a local image folder match the terminal's list. It downloads every name the terminal
    ''' lists and, when no error occurred, deletes local files the terminal did not list. The return
    ''' value is True when an error occurred and False on success. Both a missing local listing and
    ''' an empty remote list return False.
    ''' </summary>
    Public Function GetImages(ByVal ImageType As EposDatabase.cImages.eImageType, ByVal lblMessage As Control, ByVal bDeleteOldImages As Boolean) As Boolean

        Dim objFStream As FileStream = Nothing
        Dim objDataBuffer As cTCPDataBuffer2
        Dim bOK As Boolean
        Dim szError As String
        Dim lImageType As Long
        Dim bErrorMakingList As Boolean
        Dim lFileSize As Long
        Dim szImagePath As String
        Dim szFilesWeHave() As String
        Dim szDescription As String
        Dim iLoop As Integer

        ' bOK is only reset by a download outcome. Until then it stays True and does not affect
        ' the list error flag.
        bOK = True
        szError = String.Empty
        lImageType = CLng(ImageType)
        lFileSize = 0
        szImagePath = String.Empty
        szDescription = "*.*"
        Select Case ImageType
            Case EposDatabase.cImages.eImageType.enKeyboardImages
                szImagePath = m_szAppPath & "Images\Keyboard\"

            Case EposDatabase.cImages.eImageType.enPluNotesImages
                szImagePath = m_szAppPath & "Images\PluNotes\"

            Case EposDatabase.cImages.eImageType.enBiometricTemplate
                szImagePath = m_szAppPath & "BioTemplates\"

            Case EposDatabase.cImages.eImageType.enTablePlanImages
                szImagePath = m_szAppPath & "Images\TablePlan\"

            Case EposDatabase.cImages.eImageType.enScreenSaver
                szImagePath = m_szAppPath & "Images\ScreenSaver\"

            Case EposDatabase.cImages.eImageType.enRearDisplay
                szImagePath = m_szAppPath & "Images\RearDisplay\"

            Case EposDatabase.cImages.eImageType.enPrinterLogo
                szImagePath = m_szAppPath & "Images\PrinterLogo\"

            Case EposDatabase.cImages.eImageType.enReceiptImages
                szImagePath = m_szAppPath & "Images\ReceiptImages\"

            Case EposDatabase.cImages.eImageType.enKioskImages
                szImagePath = m_szAppPath & "Images\Kiosk\"

            Case EposDatabase.cImages.eImageType.enKioskScreenSaver
                szImagePath = m_szAppPath & "Images\KioskScreenSaver\"

            Case EposDatabase.cImages.eImageType.enAutoUpgrade
                szImagePath = m_szAppPath
                szDescription = "scrnsave*.*"

        End Select

        EposDatabase.cLog.Log(m_szAppPath, EposDatabase.cLog.eLogType.enDebug, "In GetImages Path " & szImagePath & " Mask " & szDescription)

        ' The folder is created first so that the listing and later file creation have somewhere
        ' to work, even on first use.
        EposDatabase.cUtilities.CreateFolder(szImagePath)

        szFilesWeHave = EposDatabase.cUtilities.GetFilesEx(szImagePath, szDescription)
        ' If the local listing is Nothing, the terminal is never asked and the function returns
        ' False.
        If szFilesWeHave IsNot Nothing Then

            bErrorMakingList = False

            ' The GetImagesList request sends only the numeric type. An OK reply's DataArray holds
            ' the file names to fetch.
            objDataBuffer = InitJob(cTCPServer2.IRCJobTypes.GetImagesList, lImageType, RECIEVE_TIMEOUT_SECONDS)
            If objDataBuffer.Status = cTCPDataBuffer2.enumStatusTypes.OK Then
                If objDataBuffer.DataArray IsNot Nothing Then
                    ' For Each takes DataArray once, at the start. Reassigning objDataBuffer for
                    ' each GetImage job below does not change the names being walked.
                    ' szDescription is reused as the loop variable for each remote name.
                    For Each szDescription In objDataBuffer.DataArray
                        If szDescription IsNot Nothing Then
                            If szDescription.Length > 0 Then

                                If szFilesWeHave IsNot Nothing Then
                                    ' The first local file whose name matches, ignoring case, is
                                    ' blanked so the deletion pass keeps it. For example, local
                                    ' a.bmp and b.bmp with a remote list holding only A.BMP leaves
                                    ' b.bmp to be deleted.
                                    For iLoop = 0 To szFilesWeHave.Length - 1
                                        If Path.GetFileName(szFilesWeHave(iLoop)).ToLower = szDescription.ToLower Then
                                            szFilesWeHave(iLoop) = String.Empty
                                            Exit For
                                        End If
                                    Next
                                End If

                                szError = String.Empty

                                UpdateControlText(lblMessage, "Getting Image: " & szDescription)

                                ' Each file is requested as "type,name". A reply with "1" in field
                                ' 0 carries the byte count in field 2.
                                objDataBuffer = InitJob(cTCPServer2.IRCJobTypes.GetImage, lImageType & "," & szDescription, RECIEVE_TIMEOUT_SECONDS)
                                If objDataBuffer.Status = cTCPDataBuffer2.enumStatusTypes.OK Then
                                    If objDataBuffer.DataArray IsNot Nothing Then
                                        If objDataBuffer(0) = "1" Then

                                            lFileSize = objDataBuffer.GetDataArrayValue(2)

                                            objFStream = Nothing
                                            ' The name comes from the terminal, so the stream is
                                            ' only created when the joined path stays inside
                                            ' szImagePath. A name such as ..\x.bmp leaves
                                            ' objFStream Nothing and is reported as Cannot Open
                                            ' File.
                                            If IsPathInFolder(szImagePath, szImagePath & szDescription) Then
                                                objFStream = EposDatabase.cUtilities.CreateFileStream(szImagePath & szDescription)
                                            End If
                                            If objFStream IsNot Nothing Then
                                                ' An empty send comes before GetReply, which then
                                                ' writes lFileSize bytes from the terminal into the
                                                ' open stream.
                                                If SendData(String.Empty) Then
                                                    If GetReply(objFStream, lFileSize, RECIEVE_TIMEOUT_SECONDS).Status = cTCPDataBuffer2.enumStatusTypes.OK Then
                                                        bOK = True
                                                    Else
                                                        bOK = False
                                                        szError = "No Response From Terminal"
                                                        bErrorMakingList = True
                                                    End If
                                                Else
                                                    bOK = False
                                                    szError = "Failed To Send Data To Terminal"
                                                    bErrorMakingList = True
                                                End If
                                                EposDatabase.cUtilities.CloseFileStream(objFStream)
                                            Else
                                                szError = "Cannot Open File: " & szImagePath & szDescription
                                                bOK = False
                                                bErrorMakingList = True
                                            End If
                                        Else
                                            szError = "Cannot Open File On Remote Terminal"
                                            bOK = False
                                            bErrorMakingList = True
                                        End If
                                        If bOK Then
                                            UpdateControlText(lblMessage, "Got " & szDescription & " OK")
                                        Else
                                            UpdateControlText(lblMessage, szError)
                                            System.Threading.Thread.Sleep(2000)
                                        End If
                                        ' The first failed download stops the walk. Files already
                                        ' fetched stay on disk, and the error flag blocks the
                                        ' deletion pass.
                                        If Not bOK Then
                                            Exit For
                                        End If
                                    Else
                                        ' A GetImage reply that is OK but has no DataArray, or a
                                        ' reply that is not OK, marks the error but lets the walk
                                        ' go on to the next name.
                                        bErrorMakingList = True
                                    End If
                                Else
                                    bErrorMakingList = True
                                End If
                            End If
                        End If
                    Next
                Else
                    'empty list ...
                End If
            Else
                bErrorMakingList = True
            End If

            ' Deletion is skipped for enAutoUpgrade, so scrnsave files in the application root are
            ' never removed here. It also needs the whole list to have come through without error.
            If ImageType <> EposDatabase.cImages.eImageType.enAutoUpgrade Then
                If Not bErrorMakingList Then
                    If szFilesWeHave IsNot Nothing Then
                        For iLoop = 0 To szFilesWeHave.Length - 1
                            ' Entries blanked during matching have zero length and are kept. Only
                            ' files the terminal did not list are deleted.
                            If szFilesWeHave(iLoop).Length > 0 Then
                                EposDatabase.cUtilities.DeleteFile(szFilesWeHave(iLoop))
                            End If
                        Next
                    End If
                End If
            End If
        End If

        ' Inverted sense: True reports a failure somewhere in the list or downloads.
        Return bErrorMakingList

    End Function

    ''' <summary>
    ''' Downloads one file, named by szGetFileName in a folder relative to the terminal's root, into
    ''' szLocalFile. It returns True only when the terminal accepted the job, the local stream
    ''' opened and GetReply finished OK. Unlike GetImages, the local path is used as given, with no
    ''' folder check.
    ''' </summary>
    Public Function GetFile(ByVal szGetFileName As String, ByVal szFolderFromEposRoot As String, ByVal szLocalFile As String) As Boolean

        Dim objFStream As FileStream = Nothing
        Dim objDataBuffer As cTCPDataBuffer2
        Dim bOK As Boolean
        Dim szError As String
        Dim lFileSize As Long

        bOK = True
        szError = String.Empty
        lFileSize = 0

        EposDatabase.cLog.Log(m_szAppPath, EposDatabase.cLog.eLogType.enDebug, "In GetFile GetFileName " & szGetFileName & " FolderFromEposRoot " & szFolderFromEposRoot)

        ' The two names travel as one data string joined by Chr(2).
        objDataBuffer = InitJob(cTCPServer2.IRCJobTypes.GetFile, szGetFileName & Chr(2) & szFolderFromEposRoot, RECIEVE_TIMEOUT_SECONDS)
        If objDataBuffer.Status = cTCPDataBuffer2.enumStatusTypes.OK Then
            If objDataBuffer(0) = "1" Then

                ' Field 2 of an accepted reply gives the number of bytes GetReply reads into the
                ' stream.
                lFileSize = objDataBuffer.GetDataArrayValue(2)

                objFStream = EposDatabase.cUtilities.CreateFileStream(szLocalFile)
                If objFStream IsNot Nothing Then
                    ' As in GetImages, an empty send comes before the file's bytes are read.
                    If SendData(String.Empty) Then
                        If GetReply(objFStream, lFileSize, RECIEVE_TIMEOUT_SECONDS).Status = cTCPDataBuffer2.enumStatusTypes.OK Then
                            bOK = True
                        Else
                            bOK = False
                        End If
                    Else
                        bOK = False
                    End If
                    ' The stream is closed on every path where it was opened, whether or not the
                    ' receive succeeded.
                    EposDatabase.cUtilities.CloseFileStream(objFStream)
                Else
                    szError = "Cannot Open File: " & szLocalFile
                    bOK = False
                End If
            Else
                bOK = False
            End If
        Else
            bOK = False
        End If
        Return bOK

    End Function

    ''' <summary>
    ''' Downloads one file named by szGetFileName into szLocalFile using the GetMasterTrackFile job.
    ''' It sends only the name and follows the same accept, empty send, receive and close steps as
    ''' GetFile. It returns True only when the whole file arrives with an OK status.
    ''' </summary>
    Public Function GetMasterTrackFile(ByVal szGetFileName As String, ByVal szLocalFile As String) As Boolean

        Dim objFStream As FileStream = Nothing
        Dim objDataBuffer As cTCPDataBuffer2
        Dim bOK As Boolean
        Dim szError As String
        Dim lFileSize As Long

        bOK = True
        szError = String.Empty
        lFileSize = 0

        EposDatabase.cLog.Log(m_szAppPath, EposDatabase.cLog.eLogType.enDebug, "In GetMasterTrackFile GetFileName " & szGetFileName & " LocalFile " & szLocalFile)

        ' Only the file name is sent. No folder accompanies it, unlike GetFile.
        objDataBuffer = InitJob(cTCPServer2.IRCJobTypes.GetMasterTrackFile, szGetFileName, RECIEVE_TIMEOUT_SECONDS)
        If objDataBuffer.Status = cTCPDataBuffer2.enumStatusTypes.OK Then
            If objDataBuffer(0) = "1" Then

                lFileSize = objDataBuffer.GetDataArrayValue(2)

                ' szLocalFile is used as given. If CreateFileStream gives Nothing, the result is
                ' False and no bytes are requested.
                objFStream = EposDatabase.cUtilities.CreateFileStream(szLocalFile)
                If objFStream IsNot Nothing Then
                    If SendData(String.Empty) Then
                        If GetReply(objFStream, lFileSize, RECIEVE_TIMEOUT_SECONDS).Status = cTCPDataBuffer2.enumStatusTypes.OK Then
                            bOK = True
                        Else
                            bOK = False
                        End If
                    Else
                        bOK = False
                    End If
                    EposDatabase.cUtilities.CloseFileStream(objFStream)
                Else
                    szError = "Cannot Open File: " & szLocalFile
                    bOK = False
                End If
            Else
                bOK = False
            End If
        Else
            bOK = False
        End If
        Return bOK

    End Function

    ''' <summary>
    ''' Asks the terminal to open a serial printer port, retrying up to iTrys times. It returns the
    ''' last mapped status, error text and paper status. With iTrys below 1 the loop never runs, and
    ''' the result is eNotAvailable with an empty error. An attempt whose reply Status is not OK is
    ''' retried at once with no pause and leaves the earlier result unchanged.
    ''' </summary>
    Public Function OpenComPort(ByVal szPortName As String, ByVal iBaudRate As Integer, ByVal iSendBufferLength As Integer, ByVal iTrys As Integer, ByVal eHandShake As EposDatabase.cPrinters.eHandShake, ByVal iPrinterDelay As Integer, ByVal bGetPaperStatus As Boolean, ByVal bSendWholePacket As Boolean) As cTCPClient2.cOpenPortResult

        Dim objDataBuffer As cTCPDataBuffer2
        Dim iResult As Integer
        Dim objReturn As cTCPClient2.cOpenPortResult = New cTCPClient2.cOpenPortResult
        Dim iTry As Integer

        objReturn.m_szError = String.Empty
        objReturn.m_eResult = eComPortStatus.eNotAvailable

        iResult = 0

        ' A send buffer length below 1 is replaced with 1024 before it goes into the request.
        If iSendBufferLength < 1 Then
            iSendBufferLength = 1024
        End If

        Dim iDoPaperStatus As Integer
        Dim iDoWholePacket As Integer

        ' The two flags are sent as 0 or 1 rather than as True or False text.
        iDoPaperStatus = 0
        If bGetPaperStatus Then
            iDoPaperStatus = 1
        End If

        iDoWholePacket = 0
        If bSendWholePacket Then
            iDoWholePacket = 1
        End If

        EposDatabase.cLog.Log(m_szAppPath, EposDatabase.cLog.eLogType.enDebug, "In OpenComPort PortName " & szPortName)

        For iTry = 1 To iTrys
            ' The request is eight comma-separated fields, with the literal False text in the
            ' third. For example, COM1 at 9600 with handshake 0, delay 0, paper status on and
            ' whole packet off gives "COM1,9600,False,1024,0,0,1,0".
            objDataBuffer = InitJob(cTCPServer2.IRCJobTypes.OpenComPort, szPortName & "," & iBaudRate & "," & False & "," & iSendBufferLength & "," & CInt(eHandShake) & "," & iPrinterDelay & "," & iDoPaperStatus & "," & iDoWholePacket, RECIEVE_TIMEOUT_SECONDS)
            If objDataBuffer.Status = cTCPDataBuffer2.enumStatusTypes.OK Then
                iResult = EposDatabase.cUtilities.StringToInt(objDataBuffer(0))

                If iResult <> 1 Then
                    ' Field 1 may be missing on a failed reply, so reading it is guarded, and any
                    ' exception leaves the error text empty.
                    Try
                        objReturn.m_szError = objDataBuffer(1)
                    Catch ex As Exception
                        objReturn.m_szError = String.Empty
                    End Try
                End If

                ' Paper status is taken from field 2 of every OK reply, including failed opens.
                objReturn.m_ePaperStatus = CType(EposDatabase.cUtilities.StringToInt(objDataBuffer(2)), cTCPSession.eNumPrinterPaperStatus)

                ' The terminal's code is mapped to eComPortStatus. A successful open or an invalid
                ' port ends the retries at once. A port in use waits 10 ms and a printer that is
                ' not ready waits 1000 ms before the next try. Unknown codes count as not
                ' available.
                Select Case iResult
                    Case cPrinters.eOpenPort.eOpenOK
                        objReturn.m_eResult = eComPortStatus.eOpenOK
                        Exit For
                    Case cPrinters.eOpenPort.eInUse
                        objReturn.m_eResult = eComPortStatus.eNotAvailable
                        System.Threading.Thread.Sleep(10)
                    Case cPrinters.eOpenPort.ePrinterNotReady
                        objReturn.m_eResult = eComPortStatus.ePrinterNotReady
                        System.Threading.Thread.Sleep(1000)
                    Case cPrinters.eOpenPort.eInvalidPortNumber
                        objReturn.m_eResult = eComPortStatus.eInvalidPortNumber
                        Exit For
                    Case Else
                        objReturn.m_eResult = eComPortStatus.eNotAvailable
                        System.Threading.Thread.Sleep(10)
                End Select
            End If
        Next

        Return objReturn

    End Function

    ''' <summary>
    ''' Works like OpenComPort, but names the port by number and uses the OpenUSBPort job. It has
    ''' the same retry count, pauses, early exits and result mapping.
    ''' </summary>
    Public Function OpenUSBPort(ByVal iPortNo As Integer, ByVal iSendBufferLength As Integer, ByVal iTrys As Integer, ByVal eHandShake As EposDatabase.cPrinters.eHandShake, ByVal iPrinterDelay As Integer, ByVal bGetPaperStatus As Boolean, ByVal bSendWholePacket As Boolean) As cTCPClient2.cOpenPortResult

        Dim objDataBuffer As cTCPDataBuffer2
        Dim iResult As Integer
        Dim objReturn As cTCPClient2.cOpenPortResult = New cTCPClient2.cOpenPortResult
        Dim iTry As Integer

        objReturn.m_szError = String.Empty
        objReturn.m_eResult = eComPortStatus.eNotAvailable

        iResult = 0

        ' A send buffer length below 1 is replaced with 1024, as in OpenComPort.
        If iSendBufferLength < 1 Then
            iSendBufferLength = 1024
        End If

        Dim iDoPaperStatus As Integer
        Dim iDoWholePacket As Integer

        iDoPaperStatus = 0
        If bGetPaperStatus Then
            iDoPaperStatus = 1
        End If

        iDoWholePacket = 0
        If bSendWholePacket Then
            iDoWholePacket = 1
        End If

        EposDatabase.cLog.Log(m_szAppPath, EposDatabase.cLog.eLogType.enDebug, "In OpenUSBPort PortNo " & iPortNo)

        For iTry = 1 To iTrys
            ' The second field is fixed at 0 where OpenComPort sends the baud rate. For example,
            ' port 2 with default settings gives "2,0,False,1024,0,0,0,0".
            objDataBuffer = InitJob(cTCPServer2.IRCJobTypes.OpenUSBPort, iPortNo & ",0," & False & "," & iSendBufferLength & "," & CInt(eHandShake) & "," & iPrinterDelay & "," & iDoPaperStatus & "," & iDoWholePacket, RECIEVE_TIMEOUT_SECONDS)
            If objDataBuffer.Status = cTCPDataBuffer2.enumStatusTypes.OK Then
                iResult = EposDatabase.cUtilities.StringToInt(objDataBuffer(0))

                If iResult <> 1 Then
                    ' A missing error field in the reply is tolerated, and the error text is then
                    ' left empty.
                    Try
                        objReturn.m_szError = objDataBuffer(1)
                    Catch ex As Exception
                        objReturn.m_szError = String.Empty
                    End Try
                End If

                ' Paper status is read from field 2 of every OK reply, including replies for
                ' failed opens.
                objReturn.m_ePaperStatus = CType(EposDatabase.cUtilities.StringToInt(objDataBuffer(2)), cTCPSession.eNumPrinterPaperStatus)

                ' An open OK or an invalid port number ends the loop. The other codes pause 10 ms
                ' or 1000 ms and try again while tries remain.
                Select Case iResult
                    Case cPrinters.eOpenPort.eOpenOK
                        objReturn.m_eResult = eComPortStatus.eOpenOK
                        Exit For
                    Case cPrinters.eOpenPort.eInUse
                        objReturn.m_eResult = eComPortStatus.eNotAvailable
                        System.Threading.Thread.Sleep(10)
                    Case cPrinters.eOpenPort.ePrinterNotReady
                        objReturn.m_eResult = eComPortStatus.ePrinterNotReady
                        System.Threading.Thread.Sleep(1000)
                    Case cPrinters.eOpenPort.eInvalidPortNumber
                        objReturn.m_eResult = eComPortStatus.eInvalidPortNumber
                        Exit For
                    Case Else
                        objReturn.m_eResult = eComPortStatus.eNotAvailable
                        System.Threading.Thread.Sleep(10)
                End Select
            End If
        Next

        Return objReturn

    End Function
End Class
