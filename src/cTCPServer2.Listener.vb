' Runs the TCP listener for the server. StartServer prepares folders, loads this terminal's
' configuration for an Epos server, binds or reuses a TcpListener and starts a thread running
' DoListen. DoListen accepts clients, wraps each in a cTCPSession, wires its events to the
' Session_ handlers that re-raise them from this server, and checks memory on the first connection
' of each new hour. The session table and m_bRunning are shared between the caller's thread, the
' listen thread and the sessions' callbacks. StopServer clears m_bRunning before stopping the
' listener, and that order is what lets the listen thread exit.
Imports System.Threading
Imports System.Net
Imports System.Net.Sockets
Imports EposDatabase

Partial Public Class cTCPServer2
    Public Const SEPERATOR As Integer = 10
    Public Const ENDMARKER As Integer = 255
    Public Enum eNumServerType
        eEposServer = 0
        eKPMonitor = 1
        ePaySencePrint = 2
        eKVConnect = 3
    End Enum
    Enum PacketTypes
        INITJOB = 1
        NORMAL = 2
        DISCONNECT = 3
        PINGBACK = 4
    End Enum

    ''' <summary>
    ''' Values are explicit and have gaps. TrackUpdatedEventArgs writes the job code into
    ''' TCPSendString as its number, and Decode reads that number back, so renumbering a member
    ''' changes that text and breaks data encoded with the old numbers.
    ''' </summary>
    Public Enum IRCJobTypes
        NoJobSpecified = 0
        OpenComPort = 1
        CloseComPort = 2
        InitThisTerminal = 3
        OpenTrack = 10
        SendTrackToMaster = 11
        RemoveTrack = 12
        ResetAllTrackLocks = 13
        SendTrackToBackup = 14
        SendProgram = 16
        ConnTest = 18
        GetTrackFile = 23
        RemoveBackupTrack = 25
        TracksList = 26
        IsMasterTerminal = 27
        NextOrderNo = 29
        SetClerkStatus = 30
        GetReport = 31
        CompleteReportData = 32
        UpdateTrackInfo = 35
        AnySuspendedSales = 36
        RemoveAllBackupTracks = 37
        GetProgramData = 38
        TALogonLogoff = 40
        TAStatus = 41
        TAList = 42
        ResetBillNumbers = 43
        BackOfficeGetProgram = 44
        GetImagesList = 45
        SendImage = 46
        GetImage = 47
        BackOfficeGetSalesData = 48
        BackOfficeClearSalesData = 49
        BackOfficeSendData = 50
        ClearAllTracks = 51
        HandheldWriteSales = 52
        SendFile = 53
        DoPosUpgrade = 54
        ResetTicketNumbers = 56
        EditClerkLock = 57
        PosLinkKV = 58
        MoveTrack = 59
        GetTrackFileForBillPrint = 60

        ' Restaurant reservation stuff
        GetReservations = 61
        UpdateReservationByID = 62
        DeleteReservationByID = 63
        RemoveReservationType = 64
        DeleteFile = 65
        EditTrackingRecord = 66
        SaveReceipt = 67
        GetReceiptsList = 68
        GetFile = 69
        OpenUSBPort = 70
        CloseUSBPort = 71
        ResetKVMonitor = 72
        PendingSalesFilesCount = 73
        OpenLPTPort = 74
        CloseLPTPort = 75
        GetTrackForUpdate = 76
        StoreTrackAfterUpdate = 77
        TrackCount = 78
        ResetAllTrackLocksForTill = 79
        ListFiles = 80
        GetDateAndTime = 81
        SetDateAndTime = 82
        RemoteCommsGetProgram = 83
        RemoteCommsSetProgram = 84

        CashDecRequired = 86
        GetPluStock = 87
        SetSessionNo = 88
        OpenTracksList = 89
        NextTabTableSequence = 90
        MakeTrackNextTableOrTab = 92
        GetTrackInfo = 93
        OpenOPOSPort = 94
        CloseOPOSPort = 95
        EndOfSessionMarker = 96
        GetRoomInfo = 97
        PostRoomInfo = 98

        DeleteTrack = 99
        DeleteALLImages = 100
        SendClerkMsgFile = 101
        DeleteClerkMessages = 102
        GetMasterTracksList = 103
        GetMasterTrackFile = 104
        TaLogoffByID = 105
        OpenWindowsPort = 106
        CloseWindowsPort = 107
        ResetTrackLocksForTrack = 108
        SetTrackOwner = 109
        RemoteSetWebOrderStatus = 110
        GetTrackListFromTrackCard = 111
        SendTheme = 112
        ChangeTransactionGUID = 113
        GetWastageBook = 114
        ResetWastage = 115
        SetTableEnabledDisabled = 116
        GetWaitingList = 117
        RemoveWaitingList = 118
        UpdateWaitingList = 119
        UpdateSMSStatus = 120
        GetKioskOrders = 121
        UpdateKioskOrder = 122
        GetKioskTrackFile = 123
        GetTerminalDetails = 124
        GetBackupTracks = 125
        GetPlayLinkCheckins = 126
        UpdatePlayLinkRecord = 127
        GetSteltronicOrders = 128
        UpdateSteltronicOrder = 129
        GetRandomCodes = 130
        ResetRandomCodes = 131
        SubTrackFinalized = 132

        GetAdvancedPLUStockQty = 133
        SetAdvancedPLUStockQty = 134
        DeductStockQtyAdvanced = 135
        GetAdvancedPLUStockOpeningBalances = 136
        GetSalesTotals = 137

        GetInStoreTrackFile = 138
        UpdateInStoreOrder = 139
        GetInStoreOrders = 140
        UpdateDbConfig = 141
        SetWorkingFolder = 142

    End Enum

    ''' <summary>
    ''' Numbered separately from IRCJobTypes, so members with the same name have different values:
    ''' SendFile is 4 here but 53 there. A value must never be cast from one enum to the other.
    ''' </summary>
    Public Enum IRCKV2JobTypes
        NoJobSpecified = 0
        SendTransItemsToKV = 1
        PosLinkKV2Document = 2
        PosLinkKV2DocumentLineUpdate = 3
        SendFile = 4
        DoPosUpgrade = 5
        OpenLPTPort = 6
        CloseLPTPort = 7
        OpenWindowsPort = 8
        CloseWindowsPort = 9
        OpenUSBPort = 10
        CloseUSBPort = 11
        OpenOPOSPort = 12
        CloseOPOSPort = 13
        SendImage = 14
        GetImage = 15
        GetFile = 16
        GetProgramData = 17
        ListFiles = 18
        SendProgram = 19
        OpenComPort = 20
        CloseComPort = 21
        GetImagesList = 22
        IsMasterTerminal = 23
        DeleteFile = 24
        DeleteALLImages = 25
        ResetKVMonitor = 26
        GetDateAndTime = 27
        SetDateAndTime = 28
        MakeBackupMasterECR = 29
        SendKVDataFromPos = 30
        SendKVItemStatus = 31
        SendTicketBumpTime = 32
        SendCookingStartTime = 33

        Bonjour = 34

        SendKVDataFromPosPassThrough = 35
        SendUpdateHeaderField = 36
        SendKVDocLine = 37
        GetSoundList = 38
        GetSound = 39
        SendSound = 40
        GetOrderDetails = 41
        UpdateKVDocLine = 42
        SendBinItemsStock = 43
        ResetPassControl = 44
        RemoveBinDetStock = 45
        SendUpdateDetailField = 46
        SendKVUpdateTicketCommandFromPOS = 47
        SendKVUpdateTicketCommandFromPosPassThrough = 48
        UpdateOrderStatus = 49

    End Enum


    ''' <summary>
    ''' Kept across StartServer calls. A call on the same port restarts this instance, and a call on
    ''' a different port replaces it.
    ''' </summary>
    Private m_Listener As TcpListener = Nothing
    Private m_ListenThread As System.Threading.Thread
    ''' <summary>
    ''' Loop flag read by DoListen. StopServer clears it before stopping the listener, so the
    ''' exception that stop causes in AcceptTcpClient ends the loop instead of being retried.
    ''' </summary>
    Private m_bRunning As Boolean
    ''' <summary>
    ''' Stored before the listener is compared or created, so the port comparison in StartServer
    ''' uses the new value. It also tags every server status event.
    ''' </summary>
    Private m_iPort As Integer
    ''' <summary>
    ''' Hour of the last memory check. DoListen runs the check when the current hour differs from
    ''' it, and only after an accept returns or throws.
    ''' </summary>
    Private m_iLastHour As Integer = 0
    ''' <summary>
    ''' Memory reading from the previous hourly check. Each new check reports its increase against
    ''' this value.
    ''' </summary>
    Private m_dLastMemUsage As Double = 0
    ''' <summary>
    ''' Baseline taken once StartServer has flushed memory. The hourly message reports its running
    ''' total against this value.
    ''' </summary>
    Private m_dStartMemoryUsage As Double = 0

    ''' <summary>
    ''' Open sessions keyed by SessionGUID. Every access goes through m_objSessionLock because the
    ''' listen thread adds entries, session callbacks remove them and callers clear the table.
    ''' </summary>
    Private m_arrSessions As New Hashtable
    Private m_objSessionLock As New Object

    Public Event OnTrackUpdated(ByVal sender As Object, ByVal e As TrackUpdatedEventArgs)
    Public Event OnKioskOrderUpdated(ByVal sender As Object, ByVal e As KioskOrderUpdatedEventArgs)

    ''' <summary>
    ''' Carries the server's own messages and, through Session_Status, each session's messages. For
    ''' the forwarded ones the sender is the cTCPSession, not this server.
    ''' </summary>
    Public Event Status(ByVal sender As Object, ByVal e As TCPServerEventArgs)
    Public Event OnConnect(ByVal sender As Object, ByVal e As TCPServerEventArgs)
    Public Event OnDisconnect(ByVal sender As Object, ByVal e As TCPServerEventArgs)
    Public Event OnPacketsRecieved(ByVal sender As Object, ByVal e As TCPServerEventArgs)
    Public Event OnRecache(ByVal sender As Object, ByVal e As TCPServerEventArgs)
    Public Event OnWorkingFolderChanged(ByVal sender As Object, ByVal e As TCPServerEventArgs)


    Private m_szAppPath As String = String.Empty
    Private m_eServerType As eNumServerType = cTCPServer2.eNumServerType.eEposServer
    Private m_bServerRunning As Boolean = False

    Private m_bWantStatusEvents As Boolean
    ''' <summary>
    ''' Read when each session is constructed, so a change only affects clients accepted afterwards.
    ''' </summary>
    Private m_bEnableOnPacketEvent As Boolean = False
    ''' <summary>
    ''' When True, accepted sessions get no event handlers and are not stored in m_arrSessions.
    ''' Their events are not forwarded, and CloseAllSessions cannot set AbortSessions on them.
    ''' </summary>
    Private m_bMemoryWatch As Boolean

    Public Property EnableOnPacketEvent() As Boolean
        Get
            Return m_bEnableOnPacketEvent
        End Get
        Set(ByVal value As Boolean)
            m_bEnableOnPacketEvent = value
        End Set
    End Property

    ''' <summary>
    ''' A Nothing record is ignored. gblThisEcr is created only if absent, so an existing instance
    ''' is refilled through InitFromEcrRec rather than replaced.
    ''' </summary>
    Public Sub SetThisEcr(ByVal objEcrRec As cECRRec)
        If Not objEcrRec Is Nothing Then
            If gblThisEcr Is Nothing Then gblThisEcr = New cECRRec
            gblThisEcr.InitFromEcrRec(objEcrRec)
        End If
    End Sub

    Public Property MemoryWatch() As Boolean
        Get
            Return m_bMemoryWatch
        End Get
        Set(ByVal value As Boolean)
            m_bMemoryWatch = value
        End Set
    End Property

    ''' <summary>
    ''' Reloads gblThisEcr through cGlobal.InitThisEcr and compares it with a snapshot taken
    ''' beforehand. Only EcrNo, IPAddress, IsMaster, VLan and SendSalesToTerminal count as a change.
    ''' For example, a change of Description alone still reports "Config Refresh - No Change".
    ''' </summary>
    Public Sub InitThisEcr()
        Dim bConfigChanged As Boolean = False
        Dim bFirstLoad As Boolean = False

        Dim objEcrbefore As cECRRec = New cECRRec()

        Dim szErr As String = String.Empty

        ' The snapshot has to be filled before the reload, because the reload updates gblThisEcr.
        ' On the first load there is nothing to copy, so the comparison runs against a new,
        ' unfilled cECRRec.
        If Not gblThisEcr Is Nothing Then
            objEcrbefore.InitFromEcrRec(gblThisEcr)
        Else
            bFirstLoad = True

        End If

        ' On failure the two warnings are the only effect. The priority, the change check and the
        ' resync are all skipped.
        If cGlobal.InitThisEcr(m_szAppPath, szErr) = False Then
            RaiseEvent Status(Me, New TCPServerEventArgs(System.Threading.Thread.CurrentThread.ManagedThreadId, 0, "Warning: Cannot Find Terminal Configuration", Nothing, Nothing, m_iPort, IRCJobTypes.NoJobSpecified, False, String.Empty, Nothing))
            RaiseEvent Status(Me, New TCPServerEventArgs(System.Threading.Thread.CurrentThread.ManagedThreadId, 0, "Error: " & szErr, Nothing, Nothing, m_iPort, IRCJobTypes.NoJobSpecified, False, String.Empty, Nothing))
        Else

            If objEcrbefore.EcrNo <> gblThisEcr.EcrNo Then
                bConfigChanged = True
            End If

            If objEcrbefore.IPAddress <> gblThisEcr.IPAddress Then
                bConfigChanged = True
            End If
            If objEcrbefore.IsMaster <> gblThisEcr.IsMaster Then
                bConfigChanged = True
            End If
            If objEcrbefore.VLan <> gblThisEcr.VLan Then
                bConfigChanged = True
            End If

            If objEcrbefore.SendSalesToTerminal <> gblThisEcr.SendSalesToTerminal Then
                bConfigChanged = True
            End If

            ' Priority is set on every successful reload, not only when the configuration changes,
            ' so clearing the flag drops the process back to Normal. A failure to set it is
            ' ignored.
            If gblThisEcr.Flag2(cECRRec.eFlags2.RunIRCHighPriority) = True Then
                Try
                    Process.GetCurrentProcess().PriorityClass = Diagnostics.ProcessPriorityClass.High
                Catch ex As Exception

                End Try
            Else
                Try
                    Process.GetCurrentProcess().PriorityClass = Diagnostics.ProcessPriorityClass.Normal
                Catch ex As Exception

                End Try
            End If


            If bConfigChanged Then
                DisplayInfo()
            Else
                RaiseEvent Status(Me, New TCPServerEventArgs(System.Threading.Thread.CurrentThread.ManagedThreadId, 0, "Config Refresh - No Change", Nothing, Nothing, m_iPort, IRCJobTypes.NoJobSpecified, False, String.Empty, Nothing))
            End If


            ' The backup resync starts only on the first successful load, and only for the Epos
            ' platform. Later refreshes through InitThisEcr never start it again.
            If bFirstLoad = True Then
                If Not gblThisEcr Is Nothing Then
                    If gblThisEcr.Platform = cECRRec.eNumPlatform.eEpos Then
                        Dim objSendBackups As cSendRemoveBackupTrack = New cSendRemoveBackupTrack(m_szAppPath, String.Empty, 0)
                        objSendBackups.StartResync()
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Always raises its status events, whatever the bWantStatusEvents setting. The two flags
    ''' passed to TrackCount select the master, backup or local count, as named by the variable each
    ''' result is stored in.
    ''' </summary>
    Public Sub DisplayInfo()
        Dim objTracking As cTrackingMaster = New cTrackingMaster()

        Dim lMasterTracks As Long = objTracking.TrackCount(False, False)
        Dim lBackupTracks As Long = objTracking.TrackCount(False, True)
        Dim lLocalTracks As Long = objTracking.TrackCount(True, False)

        Dim lThreadID = System.Threading.Thread.CurrentThread.ManagedThreadId

        RaiseEvent Status(Me, New TCPServerEventArgs(lThreadID, 0, "App Path                        = " & m_szAppPath, Nothing, Nothing, m_iPort, IRCJobTypes.NoJobSpecified, False, String.Empty, Nothing))

        RaiseEvent Status(Me, New TCPServerEventArgs(lThreadID, 0, "Server Listening:               = " & ServerListening, Nothing, Nothing, m_iPort, IRCJobTypes.NoJobSpecified, False, String.Empty, Nothing))

        RaiseEvent Status(Me, New TCPServerEventArgs(lThreadID, 0, "This Terminal: Ecr No           = " & gblThisEcr.EcrNo, Nothing, Nothing, m_iPort, IRCJobTypes.NoJobSpecified, False, String.Empty, Nothing))
        RaiseEvent Status(Me, New TCPServerEventArgs(lThreadID, 0, "This Terminal: Description      = " & gblThisEcr.Description, Nothing, Nothing, m_iPort, IRCJobTypes.NoJobSpecified, False, String.Empty, Nothing))
        RaiseEvent Status(Me, New TCPServerEventArgs(lThreadID, 0, "This Terminal: HostName         = " & gblThisEcr.HostName, Nothing, Nothing, m_iPort, IRCJobTypes.NoJobSpecified, False, String.Empty, Nothing))

        RaiseEvent Status(Me, New TCPServerEventArgs(lThreadID, 0, "This Terminal: IP               = " & gblThisEcr.IPAddress, Nothing, Nothing, m_iPort, IRCJobTypes.NoJobSpecified, False, String.Empty, Nothing))
        RaiseEvent Status(Me, New TCPServerEventArgs(lThreadID, 0, "This Terminal: Broadcast        = " & gblThisEcr.BroadcastAddress, Nothing, Nothing, m_iPort, IRCJobTypes.NoJobSpecified, False, String.Empty, Nothing))

        RaiseEvent Status(Me, New TCPServerEventArgs(lThreadID, 0, "This Terminal: Master Terminal  = " & gblThisEcr.IsMaster, Nothing, Nothing, m_iPort, IRCJobTypes.NoJobSpecified, False, String.Empty, Nothing))

        RaiseEvent Status(Me, New TCPServerEventArgs(lThreadID, 0, "This Terminal: Multi IP's       = " & gblThisEcr.MultiAddressesDetected, Nothing, Nothing, m_iPort, IRCJobTypes.NoJobSpecified, False, String.Empty, Nothing))
        RaiseEvent Status(Me, New TCPServerEventArgs(lThreadID, 0, "This Terminal: NIC              = " & gblThisEcr.NetWorkInterface, Nothing, Nothing, m_iPort, IRCJobTypes.NoJobSpecified, False, String.Empty, Nothing))
        RaiseEvent Status(Me, New TCPServerEventArgs(lThreadID, 0, "This Terminal: VLan No          = " & gblThisEcr.VLan, Nothing, Nothing, m_iPort, IRCJobTypes.NoJobSpecified, False, String.Empty, Nothing))


        RaiseEvent Status(Me, New TCPServerEventArgs(lThreadID, 0, "Master Tracks                   = " & lMasterTracks, Nothing, Nothing, m_iPort, IRCJobTypes.NoJobSpecified, False, String.Empty, Nothing))
        RaiseEvent Status(Me, New TCPServerEventArgs(lThreadID, 0, "Local Tracks                    = " & lLocalTracks, Nothing, Nothing, m_iPort, IRCJobTypes.NoJobSpecified, False, String.Empty, Nothing))
        RaiseEvent Status(Me, New TCPServerEventArgs(lThreadID, 0, "Backup Tracks                   = " & lBackupTracks, Nothing, Nothing, m_iPort, IRCJobTypes.NoJobSpecified, False, String.Empty, Nothing))

        RaiseEvent Status(Me, New TCPServerEventArgs(lThreadID, 0, "PlatForm                        = " & gblThisEcr.PlatFormString, Nothing, Nothing, m_iPort, IRCJobTypes.NoJobSpecified, False, String.Empty, Nothing))
        RaiseEvent Status(Me, New TCPServerEventArgs(lThreadID, 0, "Memory                          = " & cUtilities.UsingMemory & " MB", Nothing, Nothing, m_iPort, IRCJobTypes.NoJobSpecified, False, String.Empty, Nothing))

    End Sub

    Public ReadOnly Property ServerListening() As Boolean
        Get
            Return m_bServerRunning
        End Get
    End Property

    ''' <summary>
    ''' Marks each tracked session with AbortSessions, then empties the table under the lock. When a
    ''' cleared session later disconnects, the ContainsKey check in Session_OnDisconnect finds no
    ''' entry and skips the removal.
    ''' </summary>
    Public Sub CloseAllSessions()
        SyncLock m_objSessionLock

            If Not m_arrSessions Is Nothing Then
                If m_arrSessions.Count > 0 Then
                    For Each objSession As cTCPSession In m_arrSessions.Values
                        objSession.AbortSessions = True
                    Next
                    m_arrSessions.Clear()
                End If
            End If

        End SyncLock
    End Sub


    ''' <summary>
    ''' Returns True only when the listener started and the listen thread launched. If the thread
    ''' fails to start, StopServer resets m_bServerRunning, so the result is False.
    ''' </summary>
    Public Function StartServer(ByVal szAppPath As String, ByVal iPort As Integer, ByVal eServerType As eNumServerType, ByVal bWantStatusEvents As Boolean, ByVal objPriority As ThreadPriority, ByVal bHandheld As Boolean) As Boolean
        m_iLastHour = System.DateTime.Now.Hour
        m_szAppPath = szAppPath
        m_eServerType = eServerType
        m_bWantStatusEvents = bWantStatusEvents

        Dim lThreadID = System.Threading.Thread.CurrentThread.ManagedThreadId

        ' szAppPath is joined to the folder names directly, so it must end with a path separator.
        ' For example, "C:\App\" gives "C:\App\TrackMaster".
        EposDatabase.cUtilities.CreateFolder(m_szAppPath & "TrackMaster")
        EposDatabase.cUtilities.CreateFolder(m_szAppPath & "TrackMasterBackup")
        EposDatabase.cUtilities.CreateFolder(m_szAppPath & "BackupToSend")

        If m_eServerType = eNumServerType.eEposServer Then
            InitThisEcr()
        End If

        m_iPort = iPort
        ' An existing listener is reused on its own port; a call with another port stops it and
        ' builds a new one. A new one binds all local addresses. If creation fails, the method
        ' returns False without raising a status event.
        If Not m_Listener Is Nothing AndAlso CType(m_Listener.LocalEndpoint, IPEndPoint).Port <> m_iPort Then
            StopServer(False)
            m_Listener = Nothing
        End If
        If m_Listener Is Nothing Then
            Try
                m_Listener = New TcpListener(IPAddress.Any, m_iPort)
            Catch ex As Exception
                m_Listener = Nothing
            End Try
        End If

        If Not m_Listener Is Nothing Then
            ' Socket buffer sizes are set on every start, including a restart of a reused
            ' listener, before Start is called.
            m_Listener.Server.ReceiveBufferSize = 65530
            m_Listener.Server.SendBufferSize = 65530

            ' Stops any previous run first. It clears m_bRunning, aborts tracked sessions, stops
            ' the listener and waits for the old listen thread, so calling StartServer again on
            ' the same port works as a restart.
            StopServer(False)

            Try
                m_Listener.Start()
                m_bServerRunning = True

            Catch ex As Exception
                RaiseEvent Status(Me, New TCPServerEventArgs(lThreadID, 0, "Cannot Start Server: " & ex.Message, Nothing, Nothing, m_iPort, IRCJobTypes.NoJobSpecified, False, String.Empty, Nothing))
                m_bServerRunning = False
            End Try

            If m_bServerRunning Then
                ' Must be True before the thread starts, or DoListen's loop would end at once.
                m_bRunning = True
                m_ListenThread = New Thread(AddressOf DoListen)
                m_ListenThread.Name = "TCP Listen Thread"
                m_ListenThread.Priority = objPriority

                Try
                    m_ListenThread.Start()

                Catch ex As Exception
                    m_ListenThread = Nothing
                    RaiseEvent Status(Me, New TCPServerEventArgs(lThreadID, 0, "Listen Thread Start Failed: " & ex.Message, Nothing, Nothing, m_iPort, IRCJobTypes.NoJobSpecified, False, String.Empty, Nothing))

                End Try

                If Not m_ListenThread Is Nothing Then
                    RaiseEvent Status(Me, New TCPServerEventArgs(lThreadID, 0, "Server Started", Nothing, Nothing, m_iPort, IRCJobTypes.NoJobSpecified, False, String.Empty, Nothing))
                Else
                    StopServer(False)
                End If
            End If
            ' Runs whether or not the thread started. It sets the baseline that DoListen's hourly
            ' memory report measures against.
            MemoryManagement.FlushAllMemory()
            m_dLastMemUsage = cUtilities.UsingMemory
            m_dStartMemoryUsage = m_dLastMemUsage

        End If


        Return m_bServerRunning
    End Function

    ''' <summary>
    ''' Always returns True. Calling it when no listener exists still clears the flags and the
    ''' session table.
    ''' </summary>
    Public Function StopServer(ByVal bWantStatus As Boolean) As Boolean
        m_bRunning = False

        If bWantStatus Then
            RaiseEvent Status(Me, New TCPServerEventArgs(System.Threading.Thread.CurrentThread.ManagedThreadId, 0, "Trying To Stop Server", Nothing, Nothing, m_iPort, IRCJobTypes.NoJobSpecified, False, String.Empty, Nothing))
        End If

        CloseAllSessions()

        If Not m_Listener Is Nothing Then

            ' Stopping the listener makes the blocked AcceptTcpClient in DoListen throw. DoListen
            ' then sees m_bRunning already False and leaves its loop.
            m_Listener.Stop()

            While m_Listener.Server.Connected
                Thread.Sleep(50)
            End While

            ' Waits up to a second for the listen thread to see m_bRunning cleared and end, so a
            ' restart cannot set it again under that thread.
            If Not m_ListenThread Is Nothing AndAlso Not m_ListenThread Is Thread.CurrentThread Then m_ListenThread.Join(1000)

        End If

        m_bServerRunning = False

        If bWantStatus Then
            RaiseEvent Status(Me, New TCPServerEventArgs(System.Threading.Thread.CurrentThread.ManagedThreadId, 0, "Server Stopped", Nothing, Nothing, m_iPort, IRCJobTypes.NoJobSpecified, False, String.Empty, Nothing))
        End If
        Return True
    End Function

    Private Sub DoListen()
        Dim objClient As TcpClient = Nothing

        ' Called on each start of the listen thread, before the first session is created.
        cTCPSession.InitTypes()

        Try
            While m_bRunning
                Try
                    ' Blocks until a client connects. The hourly memory check below therefore runs
                    ' only after a connection arrives or the accept fails.
                    objClient = m_Listener.AcceptTcpClient()

                Catch ex As Exception
                    ' While running, a failed accept is dropped and the loop waits again. Only a
                    ' failure after StopServer ends the thread.
                    If m_bRunning = False Then
                        objClient = Nothing
                        Exit While
                    Else
                        objClient = Nothing
                    End If

                End Try

                If Not objClient Is Nothing Then
                    ' The session gets the current path, flags and gblThisEcr at accept time, so
                    ' later changes to them do not reach existing sessions through this call.
                    Dim objSession As cTCPSession = New cTCPSession(m_szAppPath, objClient, m_bEnableOnPacketEvent, m_bWantStatusEvents, gblThisEcr)

                    If m_bMemoryWatch = False Then
                        ' Handlers are attached before Start so that no event the session raises
                        ' during start-up is lost.
                        AddHandler objSession.OnDisconnect, AddressOf Session_OnDisconnect
                        AddHandler objSession.OnPacketsRecieved, AddressOf Session_OnPacketsRecieved
                        AddHandler objSession.OnRecache, AddressOf Session_OnRecache
                        AddHandler objSession.OnWorkingFolderChanged, AddressOf Session_OnWorkingFolderChanged
                        AddHandler objSession.Status, AddressOf Session_Status
                        AddHandler objSession.OnTrackUpdated, AddressOf Session_OnTrackUpdated
                        AddHandler objSession.OnKioskOrderUpdated, AddressOf Session_OnKioskOrderUpdated

                        SyncLock m_objSessionLock
                            ' If the GUID is already present, the entry that was there first is
                            ' kept and the new session goes untracked.
                            If Not m_arrSessions.ContainsKey(objSession.SessionGUID) Then
                                m_arrSessions.Add(objSession.SessionGUID, objSession)
                            End If

                        End SyncLock
                    End If


                    Try

                        ' If Start throws, the exception is swallowed and OnConnect is not raised.
                        ' The session stays in m_arrSessions until its disconnect handler removes
                        ' it or CloseAllSessions runs.
                        objSession.Start(False)

                        RaiseEvent OnConnect(Me, New TCPServerEventArgs(objSession, objClient, objSession.SessionGUID))

                    Catch ex As Exception

                    End Try

                End If

                ' An hour change since the last check triggers a memory flush and report. For
                ' example, with m_iLastHour at 14 and the time now 15:02, the check runs once and
                ' m_iLastHour becomes 15.
                If m_iLastHour <> System.DateTime.Now.Hour Then
                    m_iLastHour = System.DateTime.Now.Hour
                    If m_bWantStatusEvents Then
                        RaiseEvent Status(Me, New TCPServerEventArgs(System.Threading.Thread.CurrentThread.ManagedThreadId, 0, "GC Collect Start", Nothing, Nothing, String.Empty, IRCJobTypes.NoJobSpecified, False, String.Empty, Nothing))
                    End If
                    MemoryManagement.FlushAllMemory()

                    Dim dLastMem As Double = m_dLastMemUsage
                    m_dLastMemUsage = cUtilities.UsingMemory
                    ' For example, a previous reading of 120.456 and a current one of 121.789 give
                    ' an increase of 1.33, which is reported as "Memory Increase 1.33 MB". A
                    ' change of exactly zero takes the Decrease branch.
                    Dim dIncrease As Double = m_dLastMemUsage - dLastMem
                    Dim dRunningTotal As Double = m_dLastMemUsage - m_dStartMemoryUsage
                    dRunningTotal = Math.Round(dRunningTotal, 2)
                    dIncrease = Math.Round(dIncrease, 2)

                    Dim szOutput As String = String.Empty

                    If dIncrease > 0 Then
                        szOutput = "Memory Increase " & CStr(dIncrease) & " MB " & "Running: " & dRunningTotal & " Current: " & CStr(Math.Round(m_dLastMemUsage, 2))
                    Else
                        szOutput = "Memory Decrease " & CStr(dIncrease) & " MB " & "Running: " & dRunningTotal & " Current: " & CStr(Math.Round(m_dLastMemUsage, 2))
                    End If



                    If m_bWantStatusEvents Then
                        RaiseEvent Status(Me, New TCPServerEventArgs(System.Threading.Thread.CurrentThread.ManagedThreadId, 0, "GC Collect End " & szOutput, Nothing, Nothing, String.Empty, IRCJobTypes.NoJobSpecified, False, String.Empty, Nothing))
                    End If
                End If
            End While

        Catch ex As ThreadAbortException
        End Try

    End Sub

    ''' <summary>
    ''' Does nothing while MemoryWatch is True, matching DoListen, which attached no handlers in
    ''' that mode. Handlers are detached before OnDisconnect is re-raised, so this server holds no
    ''' delegates to a finished session.
    ''' </summary>
    Private Sub Session_OnDisconnect(ByVal sender As Object, ByVal e As TCPServerEventArgs)
        If m_bMemoryWatch = False Then

            Dim objSession As cTCPSession = CType(sender, cTCPSession)
            RemoveHandler objSession.OnDisconnect, AddressOf Session_OnDisconnect
            RemoveHandler objSession.OnPacketsRecieved, AddressOf Session_OnPacketsRecieved
            RemoveHandler objSession.OnRecache, AddressOf Session_OnRecache
            RemoveHandler objSession.OnWorkingFolderChanged, AddressOf Session_OnWorkingFolderChanged
            RemoveHandler objSession.Status, AddressOf Session_Status
            RemoveHandler objSession.OnTrackUpdated, AddressOf Session_OnTrackUpdated
            RemoveHandler objSession.OnKioskOrderUpdated, AddressOf Session_OnKioskOrderUpdated

            ' Passes the session on as the sender. Subscribers see the session still in the table,
            ' because removal happens only after this event.
            RaiseEvent OnDisconnect(sender, e)

            SyncLock m_objSessionLock
                If m_arrSessions.ContainsKey(objSession.SessionGUID) Then
                    m_arrSessions.Remove(objSession.SessionGUID)
                End If
            End SyncLock

        End If
    End Sub
    Private Sub Session_OnPacketsRecieved(ByVal sender As Object, ByVal e As TCPServerEventArgs)
        RaiseEvent OnPacketsRecieved(sender, e)
    End Sub
    Private Sub Session_OnRecache(ByVal sender As Object, ByVal e As TCPServerEventArgs)
        RaiseEvent OnRecache(sender, e)
    End Sub
    ''' <summary>
    ''' The new working folder arrives in e.Message. Subscribers to OnWorkingFolderChanged run
    ''' before m_szAppPath and cUtilities.AppPath are updated, so they still see the old path on
    ''' this server.
    ''' </summary>
    Private Sub Session_OnWorkingFolderChanged(ByVal sender As Object, ByVal e As TCPServerEventArgs)

        'Handle the Call when the working folder changes
        RaiseEvent OnWorkingFolderChanged(sender, e)
        ' Only sessions accepted after this line receive the new path in their constructor.
        m_szAppPath = e.Message
        cUtilities.AppPath = m_szAppPath
        DisplayInfo()

    End Sub

    Private Sub Session_Status(ByVal sender As Object, ByVal e As TCPServerEventArgs)

        RaiseEvent Status(sender, e)
    End Sub
    Private Sub Session_OnKioskOrderUpdated(ByVal sender As Object, ByVal e As KioskOrderUpdatedEventArgs)

        RaiseEvent OnKioskOrderUpdated(sender, e)
    End Sub
    Private Sub Session_OnTrackUpdated(ByVal sender As Object, ByVal e As TrackUpdatedEventArgs)
        RaiseEvent OnTrackUpdated(sender, e)
    End Sub

End Class
