' Client-side requests to another terminal. Each request sends a job code and delimited text
' through InitJob and checks the reply's Status, then a "1" success flag in either the whole
' DataString or field 0. File downloads create a local file stream first and read the size from
' reply field 2. They then send an empty message, let GetReply write that many bytes into the
' stream, and close it before use. Uploads announce the name and length, stream the bytes with
' SendFileStream, and wait for a final "1". RunJobAllTerminals hands its job to DoRunJob through
' member fields. DoRunJob walks the terminal records, calls Connect before and Disconnect after
' each job, and takes unreachable terminals offline once the walk ends.
Imports System.Net.Sockets
Imports EposDatabase.cECRRec
Imports EposDatabase
Imports EposDatabase.cIRCFile
Imports EposDatabase.cUtilities
Imports EposDatabase.cLog
Imports EposDatabase.cLog.eLogType
Imports System.Threading
Imports System.Windows.Forms

Partial Public Class cTCPClient2

    ''' <summary>
    ''' Downloads the kiosk tracking file named szFileName into a temporary .Bin file and decodes it
    ''' into result.m_objTransaction. On any failure, m_bError is True, m_szError holds the reason
    ''' and no transaction is set.
    ''' </summary>
    Public Function GetKioskTransaction(ByVal szFileName As String) As cTCPClient2.cGetKioskTransactionResult

        Dim result As New cTCPClient2.cGetKioskTransactionResult

        Dim stream As System.IO.FileStream = Nothing

        Dim lSize As Long = 0
        Dim thisPacket As cTCPDataBuffer2
        ' The path is joined without adding a separator, so m_szAppPath must end in one: "C:\App\"
        ' and "K12" give "C:\App\Temp\K12.Bin".
        Dim szTrackFileName = m_szAppPath & "Temp\" & szFileName & ".Bin"

        cLog.Log(Me.m_szAppPath, eLogType.KioskDebugging, "In GetKioskTransaction FileName " & szFileName)

        ' The local file is created before any request is sent, so a path that cannot be written
        ' fails without network traffic.
        stream = cUtilities.CreateFileStream(szTrackFileName)

        If stream IsNot Nothing Then

            'SEND COMMAND TO GET TRACKING FILE
            thisPacket = Me.InitJob(cTCPServer2.IRCJobTypes.GetKioskTrackFile, szFileName, RECIEVE_TIMEOUT_SECONDS)

            If thisPacket.Status = cTCPDataBuffer2.enumStatusTypes.OK Then

                ' Field 0 is "1" when the terminal has the file ready; otherwise field 1 holds the
                ' terminal's own error text, which is passed through to m_szError.
                If thisPacket(0) = "1" Then

                    ' Field 2 carries the byte count, which GetReply uses to know how much of the
                    ' reply to write into the stream.
                    lSize = thisPacket.GetDataArrayValue(2)

                    ' The empty message is sent only after the size is known and before the bytes
                    ' are read, so the file transfer follows this acknowledgement.
                    If SendData(String.Empty) Then
                        If Me.GetReply(stream, lSize, RECIEVE_TIMEOUT_SECONDS).Status = cTCPDataBuffer2.enumStatusTypes.OK Then
                            result.m_bError = False
                        Else
                            'Failed To Get Reply From Terminal
                            result.m_bError = True
                            result.m_szError = "No Response From Terminal"
                        End If
                    Else
                        'Failed To Send Data To Terminal
                        result.m_bError = True
                        result.m_szError = "Failed To Send Data To Terminal"
                    End If
                Else
                    'Terminal Failed To Prepare File
                    result.m_bError = True
                    result.m_szError = thisPacket(1)
                End If

            Else
                'Failed To Get Reply From Terminal
                result.m_bError = True
                result.m_szError = "No Response From Terminal"
            End If

            ' The stream is closed before Deserialize reads the same file by path, so all bytes
            ' written by GetReply are in the file first.
            Call cUtilities.CloseFileStream(stream)

        Else
            result.m_bError = True
            result.m_szError = "Cannot Open File: " & szTrackFileName
        End If

        ' Every branch above sets m_bError, so decoding happens only when the request,
        ' acknowledgement and file read all succeeded.
        If result.m_bError = False Then
            'DECODE THE FILE AND RETURN THE RESULT
            result.m_objTransaction = cTransaction.Deserialize(szTrackFileName)
        End If

        ' The temporary file is deleted on success and failure alike, so a partial download is not
        ' left in the Temp folder.
        cUtilities.DeleteFile(szTrackFileName)

        Return result

    End Function

    ''' <summary>
    ''' Runs the same download, acknowledge, decode and delete sequence as GetKioskTransaction, but
    ''' with the GetInStoreTrackFile job and the in-store result type.
    ''' </summary>
    Public Function GetInStoreTransaction(ByVal szFileName As String) As cTCPClient2.cGetInstoreTransactionResult

        Dim result As New cTCPClient2.cGetInstoreTransactionResult

        Dim stream As System.IO.FileStream = Nothing

        Dim lSize As Long = 0
        Dim thisPacket As cTCPDataBuffer2
        ' The same Temp\<name>.Bin path as the kiosk download is used, so two downloads of one
        ' name at once would share a file.
        Dim szTrackFileName = m_szAppPath & "Temp\" & szFileName & ".Bin"

        cLog.Log(Me.m_szAppPath, eLogType.KioskDebugging, "In GetInStoreTransaction FileName " & szFileName)

        stream = cUtilities.CreateFileStream(szTrackFileName)

        If stream IsNot Nothing Then

            'SEND COMMAND TO GET TRACKING FILE
            thisPacket = Me.InitJob(cTCPServer2.IRCJobTypes.GetInStoreTrackFile, szFileName, RECIEVE_TIMEOUT_SECONDS)

            If thisPacket.Status = cTCPDataBuffer2.enumStatusTypes.OK Then

                ' A reply other than "1" passes the terminal's field 1 text back as the error.
                If thisPacket(0) = "1" Then

                    lSize = thisPacket.GetDataArrayValue(2)

                    If SendData(String.Empty) Then
                        If Me.GetReply(stream, lSize, RECIEVE_TIMEOUT_SECONDS).Status = cTCPDataBuffer2.enumStatusTypes.OK Then
                            result.m_bError = False
                        Else
                            'Failed To Get Reply From Terminal
                            result.m_bError = True
                            result.m_szError = "No Response From Terminal"
                        End If
                    Else
                        'Failed To Send Data To Terminal
                        result.m_bError = True
                        result.m_szError = "Failed To Send Data To Terminal"
                    End If
                Else
                    'Terminal Failed To Prepare File
                    result.m_bError = True
                    result.m_szError = thisPacket(1)
                End If

            Else
                'Failed To Get Reply From Terminal
                result.m_bError = True
                result.m_szError = "No Response From Terminal"
            End If

            Call cUtilities.CloseFileStream(stream)

        Else
            result.m_bError = True
            result.m_szError = "Cannot Open File: " & szTrackFileName
        End If

        ' The file is decoded only when every step set m_bError to False.
        If result.m_bError = False Then
            'DECODE THE FILE AND RETURN THE RESULT
            result.m_objTransaction = cTransaction.Deserialize(szTrackFileName)
        End If

        cUtilities.DeleteFile(szTrackFileName)

        Return result

    End Function

    ''' <summary>
    ''' True only when the request succeeds and the whole reply text is exactly "1"; a transport
    ''' failure or any other reply gives False.
    ''' </summary>
    Public Function IsTrackMaster() As Boolean
        Dim thisPacket As cTCPDataBuffer2

        thisPacket = Me.InitJob(cTCPServer2.IRCJobTypes.IsMasterTerminal, Nothing, RECIEVE_TIMEOUT_SECONDS)

        If thisPacket.Status = cTCPDataBuffer2.enumStatusTypes.OK Then
            If thisPacket.DataString = "1" Then
                Return True
            End If
        End If

        Return False

    End Function

    ''' <summary>
    ''' Sets an error from thisPacket.ErrorMessage when the request itself fails, or from field 1
    ''' when the terminal answers with something other than "1". On success the result's error
    ''' fields are left as the new result object had them.
    ''' </summary>
    Public Function InitThisTerminal() As cTCPClient2.cInitTerminalResult

        Dim results As New cTCPClient2.cInitTerminalResult

        Dim thisPacket As cTCPDataBuffer2

        thisPacket = Me.InitJob(cTCPServer2.IRCJobTypes.InitThisTerminal, Nothing, RECIEVE_TIMEOUT_SECONDS)

        If thisPacket.Status = cTCPDataBuffer2.enumStatusTypes.OK Then
            If thisPacket(0) <> "1" Then
                results.m_bError = True
                results.m_szError = thisPacket(1)
            End If
        Else
            results.m_bError = True
            results.m_szError = thisPacket.ErrorMessage
        End If

        Return results

    End Function

    ''' <summary>
    ''' Sends "file,clerk", so "T1" and clerk 5 give "T1,5", with a fixed 10-second timeout in place
    ''' of RECIEVE_TIMEOUT_SECONDS. Success needs the whole reply to be "1".
    ''' </summary>
    Public Function EditClerkLock(ByVal szFileName As String, ByVal lClerkToLock As Long) As Boolean

        cLog.Log(Me.m_szAppPath, eLogType.KioskDebugging, "In EditClerkLock FileName " & szFileName & " ClerkToLock " & lClerkToLock)

        Dim thisPacket As cTCPDataBuffer2
        thisPacket = Me.InitJob(cTCPServer2.IRCJobTypes.EditClerkLock, szFileName & "," & lClerkToLock, 10)

        If thisPacket.Status = cTCPDataBuffer2.enumStatusTypes.OK Then
            If thisPacket.DataString = "1" Then
                Return True
            End If
        End If

        Return False

    End Function

    ''' <summary>
    ''' Updates one field of a tracking record on the terminal and tags the change with the current
    ''' clerk's ID.
    ''' </summary>
    Public Function EditTrackMasterField(ByVal szFileName As String, ByVal szField As String, ByVal szValue As String,
     ByRef objCurrentClerk As EposDatabase.cClerkRec) As Boolean

        Dim lClerk As Long

        ' With no current clerk, lClerk keeps the Long default of 0 and 0 is sent as the clerk.
        If (Not objCurrentClerk Is Nothing) Then
            lClerk = objCurrentClerk.ClerkID
        End If

        cLog.Log(Me.m_szAppPath, eLogType.KioskDebugging, "In EditTrackMasterField FileName " & szFileName & " Field " & szField & " Value " & szValue)

        Dim thisPacket As cTCPDataBuffer2
        ' The parts are joined with Chr(31) in the order file, value, field, clerk. Unlike the
        ' comma-joined requests, a value that contains commas therefore stays in one piece.
        thisPacket = Me.InitJob(cTCPServer2.IRCJobTypes.EditTrackingRecord, szFileName & Chr(31) & szValue & Chr(31) & szField & Chr(31) & lClerk, 10)

        If thisPacket.Status = cTCPDataBuffer2.enumStatusTypes.OK Then
            If thisPacket.DataString = "1" Then
                Return True
            End If
        End If

        Return False

    End Function

    ''' <summary>
    ''' Success depends only on the reply Status; the reply's content is not checked.
    ''' </summary>
    Public Function SetClerkStatus(ByVal lLocation As Long, ByVal lClerk As Long, ByVal bLoggedon As Boolean) As Boolean

        cLog.Log(Me.m_szAppPath, eLogType.KioskDebugging, "In SetClerkStatus lLocation " & lLocation & " lClerk " & lClerk & " bLoggedon " & bLoggedon)

        Dim thisPacket As cTCPDataBuffer2
        ' Booleans join as text, so location 3, clerk 7, logged on gives "3,7,True".
        thisPacket = Me.InitJob(cTCPServer2.IRCJobTypes.SetClerkStatus, lLocation & "," & lClerk & "," & bLoggedon, RECIEVE_TIMEOUT_SECONDS)


        If thisPacket.Status = cTCPDataBuffer2.enumStatusTypes.OK Then
            Return True
        End If

        Return False

    End Function

    ''' <summary>
    ''' Stores the job in member fields because ThreadStart passes no arguments. A second call
    ''' before a started thread has read them would overwrite the job it runs.
    ''' </summary>
    Public Sub RunJobAllTerminals(ByVal bOnThread As Boolean, ByVal eJobCode As cTCPServer2.IRCJobTypes, ByVal szData As String)

        Me.m_eDoRunJob_JobCode = eJobCode
        Me.m_eDoRunJob_bOnThread = bOnThread
        Me.m_eDoRunJob_szData = szData

        ' On a thread the call returns at once and the caller gets no result. Otherwise DoRunJob
        ' runs to the end on the caller's thread.
        If bOnThread = True Then
            Dim NewThread As Threading.Thread = New Threading.Thread(New Threading.ThreadStart(AddressOf DoRunJob))
            NewThread.Name = "TCPClientDoRunJob"
            NewThread.Start()
        Else
            DoRunJob()
        End If

    End Sub

    ''' <summary>
    ''' Runs the stored job against every terminal record except this one and collects the online
    ''' terminals that refuse a connection.
    ''' </summary>
    Private Sub DoRunJob()

        Dim thisPacket As cTCPDataBuffer2
        Dim objIRC As New cIRCFile
        Dim objECR As New cECRRec
        Dim listOfOffLineECR As New ArrayList

        ' Positions the terminal record set so the loop below can read it until EOF.
        objIRC.Find(-1, True)

        ' A threaded run replaces m_objClientSocket with a fresh cTcp, closing any existing socket
        ' first. A caller's connection on this object is gone afterwards.
        If Me.m_eDoRunJob_bOnThread = True Then
            If Not m_objClientSocket Is Nothing Then
                m_objClientSocket.Close()
                m_objClientSocket = Nothing
            End If
            m_objClientSocket = New cTCPClient2.cTcp
        End If

        Do Until objIRC.EOF

            ' A new record object is made on each pass because references to earlier ones may be
            ' kept in listOfOffLineECR.
            objECR = New cECRRec
            objECR.InitFromIRCDatabase(objIRC)

            ' This terminal is matched against m_objThisEcr and skipped, so the job is never sent
            ' to itself.
            If Not objECR.EcrMatch(Me.m_objThisEcr) Then
                ' Terminals that accept the connection get the stored job; only SetDateAndTime and
                ' SetTableEnabledDisabled are handled, and any other job code connects and
                ' disconnects without a request.
                If Connect(objECR, 16000) Then
                    Select Case Me.m_eDoRunJob_JobCode

                        Case cTCPServer2.IRCJobTypes.SetDateAndTime

                            Call SendDateAndTime()

                        Case cTCPServer2.IRCJobTypes.SetTableEnabledDisabled

                            ' The stored szData is forwarded unchanged as the request text.
                            thisPacket = Me.InitJob(cTCPServer2.IRCJobTypes.SetTableEnabledDisabled, Me.m_eDoRunJob_szData, RECIEVE_TIMEOUT_SECONDS)
                            If thisPacket.Status = cTCPDataBuffer2.enumStatusTypes.OK Then
                                If thisPacket.DataString = "1" Then
                                End If
                            End If

                    End Select
                Else
                    'CANNOT CONNECT TO TERMINAL SO SET OFFLINE.
                    If objECR.OnLine Then
                        listOfOffLineECR.Add(objECR)
                    End If
                End If
                ' Disconnect runs after every attempt, whether Connect succeeded or not.
                Disconnect()
            End If

            objIRC.MoveNext()

        Loop

        objIRC.Close()
        objIRC = Nothing

        ' Each unreachable terminal that was online is marked offline through cIRCFile once the
        ' loop has finished.
        For Each objECR In listOfOffLineECR
            cIRCFile.TakeOffLine(objECR)
        Next

    End Sub

    Public Function SendDateAndTime() As Boolean

        ' The 0.9 second lead means that when it is 9:05:07.3 here, 9:05:08.2 is sent.
        Dim Time As DateTime = DateTime.Now.AddSeconds(0.9)  'Add some time to allow for the transmit time of the data

        ' Fields are plain numbers with no zero padding, so that time gives "9,5,8" followed by
        ' day, month and year.
        Dim szPacket As String = Time.Hour & "," & Time.Minute & "," & Time.Second & "," & Time.Day & "," & Time.Month & "," & Time.Year 'outstock AND instore CLOCK NEED THIS FORMAT

        cLog.Log(Me.m_szAppPath, eLogType.KioskDebugging, "In SendDateAndTime szPacket " & szPacket)

        Dim thisPacket As cTCPDataBuffer2

        thisPacket = Me.InitJob(cTCPServer2.IRCJobTypes.SetDateAndTime, szPacket, RECIEVE_TIMEOUT_SECONDS)

        If thisPacket.Status = cTCPDataBuffer2.enumStatusTypes.OK Then
            If thisPacket.DataString = "1" Then
                Return True
            End If
        End If

        Return False

    End Function

    ''' <summary>
    ''' Uploads a program file in three steps: announce the name and length, stream the bytes after
    ''' a "1" reply, then wait for a final "1". The caller opens fs and keeps ownership; it is not
    ''' closed here.
    ''' </summary>
    Public Function SendProgram(ByVal fs As System.IO.FileStream, ByVal objProgBar As ProgressBar) As Boolean

        Dim thisPacket As cTCPDataBuffer2
        Dim finalReply As cTCPDataBuffer2 = Nothing
        Dim bResult As Boolean = False

        If fs Is Nothing Then
            Return False
        End If

        Call cLog.Log(Me.m_szAppPath, eLogType.KioskDebugging, "In SendProgram")

        Dim szFileNameOnly As String

        ' Only the file name, without its folder, is sent, so the receiving side decides where it
        ' is stored.
        szFileNameOnly = System.IO.Path.GetFileName(fs.Name)

        'SEND COMMAND TO RECEIVE PROGRAM
        thisPacket = Me.InitJob(cTCPServer2.IRCJobTypes.SendProgram, szFileNameOnly & "," & fs.Length, RECIEVE_TIMEOUT_SECONDS)


        If thisPacket.Status = cTCPDataBuffer2.enumStatusTypes.OK Then

            If thisPacket.DataString = "1" Then

                ' If the stream cannot be sent, no final reply is read and the result stays False.
                If Me.SendFileStream(fs, objProgBar) Then

                    finalReply = Me.GetReply(RECIEVE_TIMEOUT_SECONDS)

                    If finalReply.Status = cTCPDataBuffer2.enumStatusTypes.OK Then
                        If finalReply.DataString = "1" Then
                            bResult = True
                        End If
                    End If

                End If
            End If
        End If

        Return bResult

    End Function

    ''' <summary>
    ''' Sends the DoPosUpgrade job with empty data and reports True only when the whole reply is
    ''' "1".
    ''' </summary>
    Public Function DoPosUpgrade() As Boolean

        Dim bResult As Boolean = False

        Call cLog.Log(Me.m_szAppPath, eLogType.KioskDebugging, "In DoPosUpgrade")

        Dim thisPacket As cTCPDataBuffer2

        thisPacket = Me.InitJob(cTCPServer2.IRCJobTypes.DoPosUpgrade, String.Empty, RECIEVE_TIMEOUT_SECONDS)

        If thisPacket.Status = cTCPDataBuffer2.enumStatusTypes.OK Then

            If thisPacket.DataString = "1" Then

                bResult = True

            End If
        End If

        Return bResult

    End Function

    ''' <summary>
    ''' Opens, uploads and closes a clerk message file. The request carries seven comma-separated
    ''' fields: name, length, subfolder, the only-if-missing flag, clerk ID, read flag and the
    ''' StockNet flag.
    ''' </summary>
    Public Function SendClerkMessageFile(ByVal szFileNameToSend As String, ByVal objProgBar As ProgressBar, ByVal szDestSubFolder As String,
        ByVal bOnlyCopyIfFileDoesNotExist As Boolean, ByVal lClerkID As Long, ByVal bHasRead As Boolean, ByVal bFromStockNet As Boolean) As Boolean

        Dim fs As System.IO.FileStream = cUtilities.OpenFileStream(szFileNameToSend)

        Dim bResult As Boolean = False

        Call cLog.Log(Me.m_szAppPath, eLogType.KioskDebugging, "In SendClerkMessageFile")

        Dim szFileNameOnly As String
        Dim thisPacket As cTCPDataBuffer2
        Dim finalReply As cTCPDataBuffer2 = Nothing
        Dim lFileLength As Long = -1

        If fs IsNot Nothing Then
            Try
                ' If reading Length throws, the length stays -1 and no request is sent, so the
                ' call returns False.
                lFileLength = fs.Length
            Catch exp As Exception
                lFileLength = -1
            End Try
            If lFileLength > -1 Then
                szFileNameOnly = System.IO.Path.GetFileName(fs.Name)
                'SEND COMMAND TO RECEIVE CLERK MESSAGE FILE
                thisPacket = Me.InitJob(cTCPServer2.IRCJobTypes.SendClerkMsgFile, szFileNameOnly & "," & fs.Length & "," & szDestSubFolder & "," & bOnlyCopyIfFileDoesNotExist _
                 & "," & lClerkID & "," & bHasRead & "," & bFromStockNet, RECIEVE_TIMEOUT_SECONDS)
                If thisPacket.Status = cTCPDataBuffer2.enumStatusTypes.OK Then
                    Select Case thisPacket.DataString
                        Case "1"
                            If Me.SendFileStream(fs, objProgBar) Then
                                finalReply = Me.GetReply(RECIEVE_TIMEOUT_SECONDS)
                                If finalReply.Status = cTCPDataBuffer2.enumStatusTypes.OK Then
                                    If finalReply.DataString = "1" Then
                                        bResult = True
                                    End If
                                End If
                            End If
                        ' A "2" reply means the file already existed on the terminal; it counts as
                        ' success without sending any bytes.
                        Case "2"
                            'File Already Existed So skip it
                            bResult = True

                    End Select
                End If
            End If
        End If

        ' The stream opened at the top is closed on every path before returning.
        Call cUtilities.CloseFileStream(fs)

        Return bResult

    End Function

    ''' <summary>
    ''' Uploads a file by path and reports progress and outcome in lblMessage using the target
    ''' terminal's description. The stream is opened here and closed before returning.
    ''' </summary>
    Public Function SendFile(ByVal szFileNameToSend As String, ByVal objProgBar As System.Windows.Forms.ProgressBar,
        ByVal lblMessage As Control, ByVal szDestSubFolder As String, ByVal bOnlyCopyIfFileDoesNotExist As Boolean, ByVal objToEcr As EposDatabase.cECRRec) As Boolean

        Dim fs As System.IO.FileStream = cUtilities.OpenFileStream(szFileNameToSend)

        Dim bResult As Boolean = False

        Call cLog.Log(Me.m_szAppPath, eLogType.KioskDebugging, "In SendFile FileNameToSend " & szFileNameToSend)

        If fs IsNot Nothing Then

            Dim szFileNameOnly As String
            Dim thisPacket As cTCPDataBuffer2
            Dim finalReply As cTCPDataBuffer2 = Nothing
            Dim lFileLength As Long = -1

            Try
                lFileLength = fs.Length
            Catch exp As Exception
                lFileLength = -1
            End Try

            If lFileLength > -1 Then

                szFileNameOnly = System.IO.Path.GetFileName(fs.Name)
                Dim szErrorMessage As String = String.Empty

                Me.UpdateControlText(lblMessage, "Sending " & szFileNameOnly & vbCrLf & "To: " & objToEcr.FormattedDescription)

                'SEND COMMAND TO RECEIVE FILE
                thisPacket = Me.InitJob(cTCPServer2.IRCJobTypes.SendFile, szFileNameOnly & "," & fs.Length & "," & szDestSubFolder & "," & bOnlyCopyIfFileDoesNotExist, RECIEVE_TIMEOUT_SECONDS)

                If thisPacket.Status = cTCPDataBuffer2.enumStatusTypes.OK Then

                    ' This overload reads field 0 rather than the whole reply, so a "0" reply can
                    ' carry its error text in field 1.
                    Select Case thisPacket(0)

                        Case "1"
                            If Me.SendFileStream(fs, objProgBar) Then
                                finalReply = Me.GetReply(RECIEVE_TIMEOUT_SECONDS)
                                If finalReply.Status = cTCPDataBuffer2.enumStatusTypes.OK Then
                                    If finalReply.DataString = "1" Then
                                        bResult = True
                                        ' The label shows the sent message only after the terminal
                                        ' confirms receipt with a final "1".
                                        Call Me.UpdateControlText(lblMessage, szFileNameOnly & " Sent OK")
                                    End If
                                End If
                            End If

                        Case "2"
                            'File Already Existed So skip it
                            bResult = True

                        ' Only a "0" reply supplies an error text; every other failure leaves
                        ' szErrorMessage empty, and the label shows only the file name and target.
                        Case "0"
                            szErrorMessage = thisPacket(1)

                    End Select
                End If

                ' A "2" reply sets bResult, so a skipped existing file shows no failure message.
                If Not bResult Then
                    Call Me.UpdateControlText(lblMessage, "Failed To Send " & szFileNameOnly & vbCrLf & szErrorMessage & vbCrLf _
                     & "To: " & objToEcr.FormattedDescription)
                End If

            End If
        End If

        Call cUtilities.CloseFileStream(fs)

        Return bResult

    End Function

    ''' <summary>
    ''' Uploads an already-open stream with the same request format as the path-based overload,
    ''' without any label updates. The caller keeps ownership of fs, and the whole reply, not field
    ''' 0, is compared with "1" or "2".
    ''' </summary>
    Public Function SendFile(ByVal fs As System.IO.FileStream, ByVal objProgBar As ProgressBar, ByVal szDestSubFolder As String, ByVal bOnlyCopyIfFileDoesNotExist As Boolean) As Boolean

        Dim thisPacket As cTCPDataBuffer2
        Dim finalReply As cTCPDataBuffer2 = Nothing
        Dim bResult As Boolean = False
        Dim lFileLength As Long = -1

        cLog.Log(Me.m_szAppPath, eLogType.KioskDebugging, "In SendFile DestSubFolder " & szDestSubFolder)

        If fs Is Nothing Then
            Return False
        End If

        Try
            ' A failure reading Length leaves -1 and the method returns False without contacting
            ' the terminal.
            lFileLength = fs.Length
        Catch exp As Exception
            lFileLength = -1
        End Try

        If lFileLength > -1 Then

            Dim szFileNameOnly As String

            szFileNameOnly = System.IO.Path.GetFileName(fs.Name)

            'SEND COMMAND TO RECEIVE FILE
            thisPacket = Me.InitJob(cTCPServer2.IRCJobTypes.SendFile, szFileNameOnly & "," & fs.Length & "," & szDestSubFolder & "," & bOnlyCopyIfFileDoesNotExist, RECIEVE_TIMEOUT_SECONDS)

            If thisPacket.Status = cTCPDataBuffer2.enumStatusTypes.OK Then

                Select Case thisPacket.DataString

                    Case "1"
                        If Me.SendFileStream(fs, objProgBar) Then
                            finalReply = Me.GetReply(RECIEVE_TIMEOUT_SECONDS)
                            If finalReply.Status = cTCPDataBuffer2.enumStatusTypes.OK Then
                                If finalReply.DataString = "1" Then
                                    bResult = True
                                End If
                            End If
                        End If

                    ' An existing file on the terminal counts as success.
                    Case "2"
                        'File Already Existed So skip it
                        bResult = True

                End Select

            End If
        End If

        Return bResult

    End Function

    ''' <summary>
    ''' Asks the terminal to delete szFileName in szDestSubFolder, sent as "name,subfolder". True
    ''' only on a "1" reply.
    ''' </summary>
    Public Function DeleteFile(ByVal szFileName As String, ByVal objProgBar As ProgressBar, ByVal szDestSubFolder As String) As Boolean

        Dim thisPacket As cTCPDataBuffer2
        Dim bResult As Boolean = False

        Call cLog.Log(Me.m_szAppPath, eLogType.KioskDebugging, "In DeleteFile FileName " & szFileName & " DestSubFolder " & szDestSubFolder)

        'SEND COMMAND TO DELETE FILE
        thisPacket = Me.InitJob(cTCPServer2.IRCJobTypes.DeleteFile, szFileName & "," & szDestSubFolder, RECIEVE_TIMEOUT_SECONDS)

        If thisPacket.Status = cTCPDataBuffer2.enumStatusTypes.OK Then
            If thisPacket.DataString = "1" Then
                bResult = True
            End If
        End If

        Return bResult

    End Function

    ''' <summary>
    ''' Downloads program data into szFileName and returns that path on success. It returns
    ''' String.Empty on any failure, so callers test for an empty string; the file created at
    ''' szFileName is left on disk in either case.
    ''' </summary>
    Public Function GetProgram(ByVal iEcrNo As Integer, ByVal szData As String, ByVal iTimeOutSeconds As Integer, ByVal szFileName As String) As String

        Dim stream As System.IO.FileStream = Nothing

        stream = cUtilities.CreateFileStream(szFileName)

        Dim lSize As Long = 0
        Dim thisPacket As cTCPDataBuffer2

        Call cLog.Log(Me.m_szAppPath, eLogType.KioskDebugging, "In GetProgram")

        If stream IsNot Nothing Then

            'SEND COMMAND TO SEND BINS
            thisPacket = Me.InitJob(cTCPServer2.IRCJobTypes.GetProgramData, szData, iTimeOutSeconds)

            If thisPacket.Status = cTCPDataBuffer2.enumStatusTypes.OK Then

                If thisPacket(0) = "1" Then
                    ' Field 2 gives the byte count that GetReply writes into the stream.
                    lSize = thisPacket.GetDataArrayValue(2)

                    ' As in the transaction downloads, an empty message goes out between the size
                    ' reply and the byte read.
                    If Me.SendData(String.Empty) Then
                        If Me.GetReply(stream, lSize, RECIEVE_TIMEOUT_SECONDS).Status <> cTCPDataBuffer2.enumStatusTypes.OK Then
                            'Failed To Get Reply From Terminal
                            szFileName = String.Empty
                        End If
                    Else
                        'Failed To Send Data To Terminal
                        szFileName = String.Empty
                    End If
                Else
                    'Terminal Failed To Prepare File
                    szFileName = String.Empty
                End If

            Else
                'Failed To Get Reply From Terminal
                szFileName = String.Empty
            End If

            Call cUtilities.CloseFileStream(stream)

        Else
            'FAILED TO OPEN FILE
            szFileName = String.Empty
        End If

        Return szFileName

    End Function

    ''' <summary>
    ''' Asks the terminal to remove all images of one type and returns True only on a "1" reply.
    ''' </summary>
    Public Function DeleteALLImages(ByVal EnumImageType As cImages.eImageType) As Boolean

        Dim thisPacket As cTCPDataBuffer2
        Dim bResult As Boolean = False

        Call cLog.Log(Me.m_szAppPath, eLogType.KioskDebugging, "In DeleteALLImages EnumImageType " & EnumImageType)

        'SEND COMMAND TO DELETE THE IMAGES.
        thisPacket = Me.InitJob(cTCPServer2.IRCJobTypes.DeleteALLImages, CStr(CInt(EnumImageType)), RECIEVE_TIMEOUT_SECONDS)

        If thisPacket.Status = cTCPDataBuffer2.enumStatusTypes.OK Then
            If thisPacket.DataString = "1" Then
                bResult = True
            End If
        End If

        Return bResult

    End Function

    ''' <summary>
    ''' Uploads one image of the given type after checking that the file exists. No progress bar is
    ''' used, and the returned Boolean is the only outcome the caller sees.
    ''' </summary>
    Public Function SendSingleImage(ByVal ImageType As cImages.eImageType, ByVal szFile As String) As Boolean

        Dim thisPacket As cTCPDataBuffer2
        Dim finalReply As cTCPDataBuffer2

        Dim lImageType As Long = ImageType
        Call cLog.Log(Me.m_szAppPath, eLogType.KioskDebugging, "In SendSingleImage ImageType " & ImageType & " File " & szFile)

        Dim stream As System.IO.FileStream = Nothing
        Dim lFileLength As Long
        Dim szFileNameOnly As String
        Dim bResult As Boolean = False

        Dim szErrorMessage As String = String.Empty

        If cUtilities.FileExists(szFile) Then
            szErrorMessage = String.Empty
            stream = cUtilities.OpenFileStream(szFile)
            If Not stream Is Nothing Then
                lFileLength = stream.Length
                szFileNameOnly = System.IO.Path.GetFileName(szFile)
                ' The request is "type,name,length", with the image type sent as its number.
                thisPacket = Me.InitJob(cTCPServer2.IRCJobTypes.SendImage, lImageType & "," & szFileNameOnly & "," & lFileLength, RECIEVE_TIMEOUT_SECONDS)
                If thisPacket.Status = cTCPDataBuffer2.enumStatusTypes.OK Then
                    If thisPacket(0) = "1" Then
                        If Me.SendFileStream(stream, Nothing) Then
                            finalReply = Me.GetReply(RECIEVE_TIMEOUT_SECONDS)
                            If finalReply.Status = cTCPDataBuffer2.enumStatusTypes.OK Then
                                ' The final reply is read by field, so a refusal after the upload
                                ' reports its text in field 1.
                                If finalReply(0) = "1" Then
                                    bResult = True
                                Else
                                    szErrorMessage = finalReply(1)
                                End If
                            End If
                        End If
                    Else
                        szErrorMessage = thisPacket(1)
                    End If
                End If
                cUtilities.CloseFileStream(stream)
            End If
        End If

        Return bResult

    End Function

    ''' <summary>
    ''' Uploads an image with the same "type,name,length" request as SendSingleImage, without the
    ''' existence check. On any failure it pauses before returning False.
    ''' </summary>
    Public Function SendImage(ByVal ImageType As cImages.eImageType, ByVal szFile As String, ByVal objToEcr As EposDatabase.cECRRec) As Boolean

        Dim thisPacket As cTCPDataBuffer2
        Dim finalReply As cTCPDataBuffer2 = Nothing

        Dim lImageType As Long = ImageType
        Dim szFileNameOnly As String = System.IO.Path.GetFileName(szFile)
        Dim lFileLength As Long
        Dim bResult As Boolean = False

        Dim szErrorMessage As String = String.Empty
        Dim iDelay As Integer = 2000

        cLog.Log(Me.m_szAppPath, eLogType.KioskDebugging, "In SendImage ImageType " & ImageType & " File " & szFile)

        Dim stream As System.IO.FileStream = cUtilities.OpenFileStream(szFile)
        If Not stream Is Nothing Then
            lFileLength = stream.Length
            thisPacket = Me.InitJob(cTCPServer2.IRCJobTypes.SendImage, lImageType & "," & szFileNameOnly & "," & lFileLength, RECIEVE_TIMEOUT_SECONDS)
            If thisPacket.Status = cTCPDataBuffer2.enumStatusTypes.OK Then
                If thisPacket(0) = "1" Then
                    If Me.SendFileStream(stream, Nothing) Then
                        finalReply = Me.GetReply(RECIEVE_TIMEOUT_SECONDS)
                        If finalReply.Status = cTCPDataBuffer2.enumStatusTypes.OK Then
                            If finalReply(0) = "1" Then
                                bResult = True
                                iDelay = 2000
                            Else
                                szErrorMessage = finalReply(1)
                            End If
                        End If
                    End If
                Else
                    szErrorMessage = thisPacket(1)
                End If
            End If
            If Not bResult Then
                ' A failed upload blocks the calling thread for 2000 ms before the method returns.
                System.Threading.Thread.Sleep(iDelay)
                iDelay = NOBYTES_DELAY_TIME
            End If
            cUtilities.CloseFileStream(stream)
        Else
            ' A file that cannot be opened gets the same 2000 ms pause, with no request sent.
            System.Threading.Thread.Sleep(iDelay)
            iDelay = NOBYTES_DELAY_TIME
        End If

        Return bResult

    End Function

    ''' <summary>
    ''' Uploads a theme file announced as "name,length" under the SendTheme job. It follows
    ''' SendImage's handshake and its 2000 ms pause on any failure.
    ''' </summary>
    Public Function SendTheme(ByVal szFile As String, ByVal objToEcr As EposDatabase.cECRRec) As Boolean

        Dim thisPacket As cTCPDataBuffer2
        Dim finalReply As cTCPDataBuffer2 = Nothing

        Dim szFileNameOnly As String = System.IO.Path.GetFileName(szFile)
        Dim lFileLength As Long
        Dim bResult As Boolean = False

        Dim szErrorMessage As String = String.Empty
        Dim iDelay As Integer = 2000

        cLog.Log(Me.m_szAppPath, eLogType.KioskDebugging, "In SendTheme File " & szFile)

        Dim stream As System.IO.FileStream = cUtilities.OpenFileStream(szFile)
        If Not stream Is Nothing Then
            lFileLength = stream.Length
            thisPacket = Me.InitJob(cTCPServer2.IRCJobTypes.SendTheme, szFileNameOnly & "," & lFileLength, RECIEVE_TIMEOUT_SECONDS)
            If thisPacket.Status = cTCPDataBuffer2.enumStatusTypes.OK Then
                ' A reply other than "1" here means the terminal refused the theme before any
                ' bytes were sent.
                If thisPacket(0) = "1" Then
                    If Me.SendFileStream(stream, Nothing) Then
                        finalReply = Me.GetReply(RECIEVE_TIMEOUT_SECONDS)
                        If finalReply.Status = cTCPDataBuffer2.enumStatusTypes.OK Then
                            If finalReply(0) = "1" Then
                                bResult = True
                                iDelay = 2000
                            Else
                                szErrorMessage = finalReply(1)
                            End If
                        End If
                    End If
                Else
                    szErrorMessage = thisPacket(1)
                End If
            End If
            If Not bResult Then
                System.Threading.Thread.Sleep(iDelay)
                iDelay = NOBYTES_DELAY_TIME
            End If
            cUtilities.CloseFileStream(stream)
        Else
            ' A theme file that cannot be opened still costs the caller the 2000 ms pause.
            System.Threading.Thread.Sleep(iDelay)
            iDelay = NOBYTES_DELAY_TIME
        End If

        Return bResult

    End Function

End Class
