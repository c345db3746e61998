Imports System.IO
Imports System.Net.Sockets
Imports System.Threading
Imports EposDatabase

''' <summary>
''' The master's side of one connection from cTCPClient2: reads packets, answers PINGBACK, ends on
''' DISCONNECT or AbortSessions, and answers each INITJOB packet with one reply. A job packet is the
''' lines tag ("INITJOB" or "INKVJOB"), ECR number, description, VLan, job number and job data.
''' The jobs are answered in the other parts of this class, one part a group of jobs.
''' </summary>
Partial Public Class cTCPSession
    Public Enum eNumPrinterPaperStatus
        ePaperOK = 0
        ePaperLow = 1
        ePaperOut = 2
    End Enum

    Private Const READ_TIMEOUT_SECONDS As Integer = 30
    Private Const CHUNK_SIZE As Integer = 60000

    ''' <summary>
    ''' Shared by every session: the lock around the master's table files. InitTypes makes it.
    ''' </summary>
    Private Shared m_objTableLock As Object

    Private m_szAppPath As String
    Private m_objClient As TcpClient
    Private m_objSocket As Socket
    Private m_bEnableOnPacketEvent As Boolean
    Private m_bWantStatusEvents As Boolean
    Private m_objThisEcr As cECRRec
    Private m_szSessionGUID As String = Guid.NewGuid.ToString
    Private m_bAbortSessions As Boolean
    Private m_szClientIP As String = String.Empty

    ' The header of the job being answered.
    Private m_iFromEcr As Integer
    Private m_szFromDescription As String = String.Empty

    Public Event Status(ByVal sender As Object, ByVal e As cTCPServer2.TCPServerEventArgs)
    Public Event OnDisconnect(ByVal sender As Object, ByVal e As cTCPServer2.TCPServerEventArgs)
    Public Event OnPacketsRecieved(ByVal sender As Object, ByVal e As cTCPServer2.TCPServerEventArgs)
    Public Event OnRecache(ByVal sender As Object, ByVal e As cTCPServer2.TCPServerEventArgs)
    Public Event OnWorkingFolderChanged(ByVal sender As Object, ByVal e As cTCPServer2.TCPServerEventArgs)
    Public Event OnTrackUpdated(ByVal sender As Object, ByVal e As cTCPServer2.TrackUpdatedEventArgs)
    Public Event OnKioskOrderUpdated(ByVal sender As Object, ByVal e As cTCPServer2.KioskOrderUpdatedEventArgs)

    Public Sub New(ByVal szAppPath As String, ByVal objClient As TcpClient, ByVal bEnableOnPacketEvent As Boolean, ByVal bWantStatusEvents As Boolean, ByVal objThisEcr As cECRRec)
        m_szAppPath = szAppPath
        m_objClient = objClient
        m_objSocket = objClient.Client
        m_bEnableOnPacketEvent = bEnableOnPacketEvent
        m_bWantStatusEvents = bWantStatusEvents
        m_objThisEcr = objThisEcr
        Try
            m_szClientIP = CType(m_objSocket.RemoteEndPoint, Net.IPEndPoint).Address.ToString
        Catch ex As Exception
        End Try
    End Sub

    Public Shared Sub InitTypes()
        If m_objTableLock Is Nothing Then m_objTableLock = New Object
    End Sub

    Public ReadOnly Property SessionGUID As String
        Get
            Return m_szSessionGUID
        End Get
    End Property

    Public Property AbortSessions As Boolean
        Get
            Return m_bAbortSessions
        End Get
        Set(ByVal value As Boolean)
            m_bAbortSessions = value
        End Set
    End Property

    ''' <summary>
    ''' Frames a packet: the type byte, the data length (4 bytes, little endian), the data and
    ''' cTCPServer2.ENDMARKER. cTCPDataBuffer2 reads it back.
    ''' </summary>
    Public Shared Function CreateSendBuff(ByVal arrData() As Byte, ByVal ePacketType As cTCPServer2.PacketTypes) As Byte()
        If arrData Is Nothing Then arrData = New Byte() {}
        Dim arrBuff(cTCPDataBuffer2.HEADERSIZE + arrData.Length) As Byte
        arrBuff(0) = CByte(ePacketType)
        Array.Copy(BitConverter.GetBytes(arrData.Length), 0, arrBuff, 1, 4)
        Array.Copy(arrData, 0, arrBuff, cTCPDataBuffer2.HEADERSIZE, arrData.Length)
        arrBuff(arrBuff.Length - 1) = cTCPServer2.ENDMARKER
        Return arrBuff
    End Function

    ''' <summary>
    ''' The session runs on a thread of its own (cTCPServer2 starts every session with
    ''' bWaitForEnd False).
    ''' </summary>
    Public Sub Start(ByVal bWaitForEnd As Boolean)
        Dim objThread As New Thread(AddressOf Run)
        objThread.Name = "TCP Session " & m_szSessionGUID
        objThread.IsBackground = True
        objThread.Start()
    End Sub

    Private Sub Run()
        Try
            Do
                Dim objPacket As cTCPDataBuffer2 = ReadPacket(0)
                If objPacket Is Nothing OrElse objPacket.Status <> cTCPDataBuffer2.enumStatusTypes.OK Then Exit Do
                Select Case objPacket.PacketType
                    Case cTCPServer2.PacketTypes.PINGBACK
                        SendReply("1")
                    Case cTCPServer2.PacketTypes.DISCONNECT
                        Exit Do
                    Case cTCPServer2.PacketTypes.INITJOB
                        DoJob(objPacket)
                    Case Else
                        DoPortData(objPacket)
                End Select
            Loop
        Catch ex As Exception
            SendStatus(cTCPServer2.IRCJobTypes.NoJobSpecified, "Session Error: " & ex.Message)
        End Try

        ClosePrinterPort()
        Try
            m_objClient.Close()
        Catch ex As Exception
        End Try
        RaiseEvent OnDisconnect(Me, New cTCPServer2.TCPServerEventArgs(Me, Thread.CurrentThread.ManagedThreadId, False, m_szClientIP, m_szSessionGUID))
    End Sub

    Private Sub SendStatus(ByVal eJob As cTCPServer2.IRCJobTypes, ByVal szMessage As String)
        If m_bWantStatusEvents Then
            RaiseEvent Status(Me, New cTCPServer2.TCPServerEventArgs(Thread.CurrentThread.ManagedThreadId, m_iFromEcr, eJob, m_szClientIP, szMessage))
        End If
    End Sub

    Private Sub DoJob(ByVal objPacket As cTCPDataBuffer2)
        Dim arrLines() As String = objPacket.DataString.Split(ControlChars.Lf)
        If arrLines.Length < 5 Then
            SendReply("0" & ControlChars.Lf & "Invalid Job Header")
            Exit Sub
        End If
        m_iFromEcr = cUtilities.StringToInt(arrLines(1))
        m_szFromDescription = arrLines(2)
        Dim iJob As Integer = cUtilities.StringToInt(arrLines(4))
        ' The data is every line after the job number; InitJob ends it with a line feed of its own.
        Dim iDataLines As Integer = arrLines.Length - 5
        If iDataLines > 0 AndAlso arrLines(arrLines.Length - 1).Length = 0 Then iDataLines -= 1
        Dim szData As String = String.Join(ControlChars.Lf, arrLines, 5, Math.Max(iDataLines, 0))

        Dim bDone As Boolean
        Dim eJob As cTCPServer2.IRCJobTypes = CType(iJob, cTCPServer2.IRCJobTypes)
        If arrLines(0) = "INKVJOB" Then
            bDone = DoKVJob(CType(iJob, cTCPServer2.IRCKV2JobTypes), szData)
            eJob = cTCPServer2.IRCJobTypes.PosLinkKV
        Else
            bDone = DoLinkJob(eJob, szData) OrElse DoTrackJob(eJob, szData) OrElse DoFileJob(eJob, szData) OrElse DoAdminJob(eJob, szData) OrElse DoOrderJob(eJob, szData) OrElse DoDeviceJob(eJob, szData)
        End If
        If Not bDone Then SendReply("0" & ControlChars.Lf & "Unknown Job " & iJob)

        SendStatus(eJob, arrLines(0) & " " & iJob & " From " & m_iFromEcr & " " & m_szFromDescription)
        If m_bEnableOnPacketEvent Then
            Dim arrBuffers As New ArrayList
            arrBuffers.Add(objPacket)
            RaiseEvent OnPacketsRecieved(Me, New cTCPServer2.TCPServerEventArgs(Thread.CurrentThread.ManagedThreadId, m_iFromEcr, m_szFromDescription, Me, arrBuffers, m_szClientIP, eJob, False, m_szSessionGUID, m_objClient))
        End If
    End Sub

    ''' <summary>
    ''' The jobs of the link itself.
    ''' </summary>
    Private Function DoLinkJob(ByVal eJob As cTCPServer2.IRCJobTypes, ByVal szData As String) As Boolean
        Select Case eJob
            Case cTCPServer2.IRCJobTypes.IsMasterTerminal
                If m_objThisEcr IsNot Nothing AndAlso m_objThisEcr.IsMaster Then
                    SendReply("1")
                Else
                    SendReply("0")
                End If
            Case cTCPServer2.IRCJobTypes.InitThisTerminal
                Dim szError As String = String.Empty
                If cGlobal.InitThisEcr(m_szAppPath, szError) Then
                    SendReply("1")
                Else
                    SendReply("0" & ControlChars.Lf & szError)
                End If
            Case Else
                Return False
        End Select
        Return True
    End Function

#Region "Wire"

    Private Function SendBytes(ByVal arrData() As Byte, ByVal iCount As Integer) As Boolean
        Try
            Dim iSent As Integer = 0
            Do While iSent < iCount
                iSent += m_objSocket.Send(arrData, iSent, iCount - iSent, SocketFlags.None)
            Loop
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sends one reply packet.
    ''' </summary>
    Private Function SendReply(ByVal szText As String) As Boolean
        Dim arrBuff() As Byte = CreateSendBuff(cTCPServer2.ConvertStringToByteArray(szText), cTCPServer2.PacketTypes.NORMAL)
        Return SendBytes(arrBuff, arrBuff.Length)
    End Function

    ''' <summary>
    ''' Waits for bytes; False when the peer has gone, the session is aborted, or iTimeOutSeconds
    ''' (0: no limit) pass with nothing to read.
    ''' </summary>
    Private Function WaitForData(ByVal iTimeOutSeconds As Integer) As Boolean
        Dim dtTimeOut As Date = Now.AddSeconds(iTimeOutSeconds)
        Do
            If m_bAbortSessions Then Return False
            Try
                If m_objSocket.Available > 0 Then Return True
                ' Readable with nothing to peek at means the peer closed.
                If m_objSocket.Poll(50000, SelectMode.SelectRead) AndAlso m_objSocket.Receive(New Byte(0) {}, 1, SocketFlags.Peek) = 0 Then Return False
            Catch ex As Exception
                Return False
            End Try
            If iTimeOutSeconds > 0 AndAlso Now > dtTimeOut Then Return False
        Loop
    End Function

    ''' <summary>
    ''' Reads exactly iCount bytes; Nothing when they do not all come.
    ''' </summary>
    Private Function ReadExact(ByVal iCount As Integer, ByVal iTimeOutSeconds As Integer) As Byte()
        Dim arrBuff(iCount - 1) As Byte
        Dim iRead As Integer = 0
        Do While iRead < iCount
            If Not WaitForData(iTimeOutSeconds) Then Return Nothing
            Try
                Dim iGot As Integer = m_objSocket.Receive(arrBuff, iRead, iCount - iRead, SocketFlags.None)
                If iGot <= 0 Then Return Nothing
                iRead += iGot
            Catch ex As Exception
                Return Nothing
            End Try
        Loop
        Return arrBuff
    End Function

    ''' <summary>
    ''' Reads one packet; Nothing when the peer has gone or nothing came in time.
    ''' </summary>
    Private Function ReadPacket(ByVal iTimeOutSeconds As Integer) As cTCPDataBuffer2
        Dim arrHeader() As Byte = ReadExact(cTCPDataBuffer2.HEADERSIZE, iTimeOutSeconds)
        If arrHeader Is Nothing Then Return Nothing
        Dim iLength As Integer = BitConverter.ToInt32(arrHeader, 1)
        If iLength < 0 Then Return Nothing
        Dim arrRest() As Byte = ReadExact(iLength + 1, READ_TIMEOUT_SECONDS)
        If arrRest Is Nothing Then Return Nothing
        Dim objPacket As New cTCPDataBuffer2(Nothing, -1)
        objPacket.AddData(arrHeader, arrHeader.Length)
        objPacket.AddData(arrRest, arrRest.Length)
        Return objPacket
    End Function

    ''' <summary>
    ''' Reads an upload of exactly lSize raw bytes into szFileName. A failed or short upload leaves
    ''' no file behind.
    ''' </summary>
    Private Function ReceiveFile(ByVal szFileName As String, ByVal lSize As Long) As Boolean
        Dim objFile As FileStream = cUtilities.CreateFileStream(szFileName)
        If objFile Is Nothing Then Return False
        Dim objBuff As New cTCPDataBuffer2(objFile, lSize)
        Do While lSize > 0 AndAlso Not objBuff.PacketComplete
            Dim arrChunk() As Byte = ReadExact(CInt(Math.Min(CHUNK_SIZE, lSize)), READ_TIMEOUT_SECONDS)
            If arrChunk Is Nothing Then Exit Do
            lSize -= arrChunk.Length
            objBuff.AddData(arrChunk, arrChunk.Length)
        Loop
        cUtilities.CloseFileStream(objFile)
        If lSize > 0 OrElse objBuff.Status <> cTCPDataBuffer2.enumStatusTypes.OK Then
            cUtilities.DeleteFile(szFileName)
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' A download (SendTrackBytes): replies "1", szReplyName and the size, then, on the client's
    ''' go-ahead, exactly the file's bytes.
    ''' </summary>
    Private Function SendFileToClient(ByVal szFileName As String, ByVal szReplyName As String) As Boolean
        Dim arrFile() As Byte
        Try
            arrFile = File.ReadAllBytes(szFileName)
        Catch ex As Exception
            SendReply("0" & ControlChars.Lf & "Cannot Open File: " & Path.GetFileName(szFileName))
            Return False
        End Try
        Return SendTrackBytes("1" & ControlChars.Lf & szReplyName & ControlChars.Lf & arrFile.Length, arrFile)
    End Function

    ''' <summary>
    ''' True when the path lies inside the app folder.
    ''' </summary>
    Private Function IsInsideAppFolder(ByVal szFullName As String) As Boolean
        Try
            Dim szBase As String = Path.GetFullPath(m_szAppPath)
            If Not szBase.EndsWith(Path.DirectorySeparatorChar.ToString) Then szBase &= Path.DirectorySeparatorChar
            ' Backslashes are folded first, so "..\" cannot climb out where "\" is not a separator.
            Return Path.GetFullPath(szFullName.Replace("\"c, Path.DirectorySeparatorChar)).StartsWith(szBase, StringComparison.OrdinalIgnoreCase)
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' The fields of szData, at least iFields of them (the missing ones empty).
    ''' </summary>
    Private Shared Function SplitData(ByVal szData As String, ByVal chSeparator As Char, ByVal iFields As Integer) As String()
        Dim arrFields As New List(Of String)(szData.Split(chSeparator))
        Do While arrFields.Count < iFields
            arrFields.Add(String.Empty)
        Loop
        Return arrFields.ToArray
    End Function

#End Region

#Region "Tables"

    ''' <summary>
    ''' The records of one of the master's tables: the lines of &lt;szTable&gt;.dat in the app folder.
    ''' </summary>
    Private Function LoadTable(ByVal szTable As String) As List(Of String)
        SyncLock m_objTableLock
            Dim szFile As String = m_szAppPath & szTable & ".dat"
            If Not File.Exists(szFile) Then Return New List(Of String)
            Return New List(Of String)(File.ReadAllLines(szFile))
        End SyncLock
    End Function

    Private Sub SaveTable(ByVal szTable As String, ByVal arrRecords As List(Of String))
        SyncLock m_objTableLock
            File.WriteAllLines(m_szAppPath & szTable & ".dat", arrRecords.ToArray)
        End SyncLock
    End Sub

    ''' <summary>
    ''' The index of the record whose field iKey (fields split at chSeparator) is szKey; -1 when
    ''' there is none.
    ''' </summary>
    Private Shared Function FindRecord(ByVal arrRecords As List(Of String), ByVal chSeparator As Char, ByVal iKey As Integer, ByVal szKey As String) As Integer
        For i As Integer = 0 To arrRecords.Count - 1
            If SplitData(arrRecords(i), chSeparator, iKey + 1)(iKey) = szKey Then Return i
        Next
        Return -1
    End Function

    ''' <summary>
    ''' Puts szRecord in place of the record of szTable keyed szKey (Nothing removes it); with bAdd
    ''' a key not found is added. False when the key was not found.
    ''' </summary>
    Private Function PutRecord(ByVal szTable As String, ByVal chSeparator As Char, ByVal iKey As Integer, ByVal szKey As String, ByVal szRecord As String, Optional ByVal bAdd As Boolean = False) As Boolean
        SyncLock m_objTableLock
            Dim arrRecords As List(Of String) = LoadTable(szTable)
            Dim i As Integer = FindRecord(arrRecords, chSeparator, iKey, szKey)
            If i < 0 AndAlso Not bAdd Then Return False
            If i < 0 Then
                arrRecords.Add(szRecord)
            ElseIf szRecord Is Nothing Then
                arrRecords.RemoveAt(i)
            Else
                arrRecords(i) = szRecord
            End If
            SaveTable(szTable, arrRecords)
        End SyncLock
        Return True
    End Function

#End Region

End Class
