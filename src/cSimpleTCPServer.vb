' Runs a TCP server that takes clients on its own thread. Each client is wrapped in a
' cSimpleTCPClient and a cSimpleTCPSession, and their events come back out through this class's
' five events. StartServer stores the framing and encoding settings, builds or reuses the
' listener, starts it and launches DoListen. StopServer clears the running flag, ends the
' sessions, stops the listener and waits briefly for the accept thread. Sessions sit in a
' hashtable keyed by session Key and guarded by m_objSessionLock; DoListen adds them, and a
' session's OnDisconnect or CloseAllSessions takes them out.
Option Strict On

Imports System.Threading
Imports System.Net.Sockets
Imports System.Net


Public Class cSimpleTCPServer

#Region "Events"
    Public Event Status As StatusEventHandler

    Public Event OnConnect As OnConnectEventHandler

    Public Event OnDisconnect As OnDisconnectEventHandler

    Public Event OnPacketsRecieved As OnPacketsRecievedEventHandler

    Public Event OnSessionStart As OnSessionStartEventHandler


#End Region

    ''' <summary>
    ''' Written by StartServer and StopServer on the caller's thread and read by the accept loop on
    ''' the listen thread; clearing it is what lets DoListen leave its loop.
    ''' </summary>
    Private m_bRunning As Boolean
    Private m_iPort As Integer
    Private m_Listener As TcpListener
    Private m_ListenThread As Thread
    Private m_bLoopUntilDisconnect As Boolean
    ''' <summary>
    ''' Framing settings handed to every session's Start; these defaults hold only until StartServer
    ''' overwrites them.
    ''' </summary>
    Private m_bEndMarker As Byte = 10
    Private m_bStartMarker As Byte = 0
    ''' <summary>
    ''' Every read and write of this table in the class happens under m_objSessionLock.
    ''' </summary>
    Private m_arrSessions As Hashtable = New Hashtable
    Private m_objSessionLock As Object = New Object
    ''' <summary>
    ''' Passed both to each session's constructor and to its Start.
    ''' </summary>
    Private m_eEncodingMethod As eEncodingMethod = eEncodingMethod.eASCii

    Public Enum eEncodingMethod
        eASCii
        eUTF8
    End Enum
    ''' <summary>
    ''' Only flags each session to end, then empties the table at once, so a session's later
    ''' OnDisconnect finds its key gone and skips the Remove.
    ''' </summary>
    Public Sub CloseAllSessions()

        SyncLock m_objSessionLock

            If (m_arrSessions Is Nothing = False) Then

                If (m_arrSessions.Count > 0) Then
                    Dim objSession As cSimpleTCPSession
                    For Each objSession In m_arrSessions.Values
                        objSession.EndSession = True
                    Next
                    m_arrSessions.Clear()
                End If
            End If
        End SyncLock

    End Sub

    ''' <summary>
    ''' Returns whether the server is running after the call; a failed listener constructor raises
    ''' no status and returns False.
    ''' </summary>
    Public Function StartServer(ByVal iPort As Integer, ByVal szAppPath As String, ByVal bLoopUntilDisconnect As Boolean, ByVal bEndMarker As Byte, ByVal bStartMarker As Byte, ByVal eEncoding As eEncodingMethod) As Boolean
        m_iPort = iPort
        m_bLoopUntilDisconnect = bLoopUntilDisconnect
        m_bEndMarker = bEndMarker
        m_bStartMarker = bStartMarker
        m_eEncodingMethod = eEncoding

        ' The listener is built once for each port. A call with another port stops the old one
        ' and builds a new one.
        If (m_Listener Is Nothing = False) AndAlso CType(m_Listener.LocalEndpoint, IPEndPoint).Port <> m_iPort Then
            Me.StopServer()
            m_Listener = Nothing
        End If
        ' A port outside the valid range makes the TcpListener constructor throw, so the listener
        ' stays Nothing and nothing further is attempted.
        If (m_Listener Is Nothing = True) Then
            Try
                m_Listener = New TcpListener(IPAddress.Any, m_iPort)
            Catch ex As Exception
                m_Listener = Nothing
            End Try
        End If


        If (m_Listener Is Nothing = False) Then

            ' Runs even on the first start, so every start raises the stop status messages first;
            ' on a reused listener it ends the previous accept thread before a new one is made.
            Me.StopServer()

            Me.CloseAllSessions()

            ' Taken on the caller's thread, so the status events raised below carry the starter's
            ' thread id.
            Dim iThreadID As Integer = Thread.CurrentThread.ManagedThreadId

            Try
                ' A port already in use fails here, giving an error status and a False result.
                m_Listener.Start()
                m_bRunning = True
            Catch ex As Exception
                RaiseEvent Status(Me, New TCPServerEventArgs(iThreadID, String.Empty, "Cannot Start Server", True, Nothing))
                m_bRunning = False
            End Try

            If (m_bRunning = True) Then

                ' A new Thread is a foreground thread by default, so the process stays alive until
                ' DoListen returns.
                m_ListenThread = New Thread(AddressOf DoListen)
                m_ListenThread.Name = "TCP Listen Thread"
                Try
                    m_ListenThread.Start()
                Catch ex As Exception
                    m_ListenThread = Nothing
                    RaiseEvent Status(Me, New TCPServerEventArgs(iThreadID, String.Empty, "Listen Thread Start Failed: " & ex.Message, True, Nothing))
                End Try

                If (m_ListenThread Is Nothing = False) Then
                    RaiseEvent Status(Me, New TCPServerEventArgs(iThreadID, String.Empty, "Server Started On Port: " & iPort, False, Nothing))
                Else
                    ' Undoes the started listener so a failed thread start does not leave the port
                    ' open with no one accepting.
                    Me.StopServer()
                End If
            End If
        End If

        Return m_bRunning

    End Function
    ''' <summary>
    ''' AcceptTcpClient blocks until a client arrives. When StopServer stops the listener, the
    ''' blocked call throws, and the cleared flag turns that into an exit; while the flag is still
    ''' set, a failed accept is skipped and the loop tries again.
    ''' </summary>
    Private Sub DoListen()
        Try

            Dim objclient As TcpClient
            While m_bRunning = True

                Try
                    objclient = m_Listener.AcceptTcpClient
                Catch ex As Exception
                    If (m_bRunning = False) Then
                        objclient = Nothing
                        Exit While
                    Else
                        objclient = Nothing
                    End If
                End Try

                If (objclient Is Nothing = False) Then
                    Dim objclientsock As cSimpleTCPClient = New cSimpleTCPClient(objclient)

                    ' Handlers are attached before the session is built and started, so events
                    ' raised during Start already reach this server.
                    AddHandler objclientsock.OnSendData, AddressOf Client_OnSendData
                    AddHandler objclientsock.OnRecieveData, AddressOf Client_OnRecieveData
                    AddHandler objclientsock.OnDisconnect, AddressOf Client_OnDisconnect

                    Dim objSession As cSimpleTCPSession = New cSimpleTCPSession(objclientsock, m_eEncodingMethod)
                    AddHandler objSession.OnDisconnect, AddressOf Session_OnDisconnect
                    AddHandler objSession.OnPacketsRecieved, AddressOf Session_OnPacketsRecieved
                    AddHandler objSession.Status, AddressOf Session_Status
                    AddHandler objSession.OnSessionStart, AddressOf Session_OnSessionStart


                    SyncLock m_objSessionLock
                        ' A session whose Key is already present is not stored, but it is still
                        ' started below.
                        If (m_arrSessions.ContainsKey(objSession.Key) = False) Then
                            m_arrSessions.Add(objSession.Key, objSession)
                        End If
                    End SyncLock

                    ' Exceptions from starting a session or from OnConnect handlers are swallowed
                    ' so that one bad client cannot end the accept loop.
                    Try
                        objSession.Start(m_bLoopUntilDisconnect, m_bEndMarker, m_bStartMarker, m_eEncodingMethod)
                        RaiseEvent OnConnect(Me, New TCPServerEventArgs(Thread.CurrentThread.ManagedThreadId, objSession.ClientIP, "Client Connected: " & objSession.ClientIP, False, Nothing))
                    Catch ex As Exception
                    End Try

                End If
            End While

        Catch ex As ThreadAbortException
        End Try
    End Sub

    ''' <summary>
    ''' Detaches the server first so the session raises no more events into it, forwards the
    ''' disconnect with the session as sender, and then drops its table entry.
    ''' </summary>
    Private Sub Session_OnDisconnect(ByVal sender As Object, ByVal e As TCPServerEventArgs)
        Dim objSession As cSimpleTCPSession = CType(sender, cSimpleTCPSession)

        RemoveHandler objSession.OnDisconnect, AddressOf Session_OnDisconnect
        RemoveHandler objSession.OnPacketsRecieved, AddressOf Session_OnPacketsRecieved
        RemoveHandler objSession.OnSessionStart, AddressOf Session_OnSessionStart
        RemoveHandler objSession.Status, AddressOf Session_Status

        RaiseEvent OnDisconnect(sender, e)

        SyncLock m_objSessionLock
            If (m_arrSessions.ContainsKey(objSession.Key) = True) Then
                m_arrSessions.Remove(objSession.Key)
            End If
        End SyncLock

    End Sub

    ''' <summary>
    ''' Client send, receive and disconnect notices are all forwarded as Status, with the client as
    ''' the sender rather than the server.
    ''' </summary>
    Private Sub Client_OnSendData(ByVal sender As Object, ByVal e As TCPServerEventArgs)
        RaiseEvent Status(sender, e)
    End Sub
    Public Sub Client_OnRecieveData(ByVal sender As Object, ByVal e As TCPServerEventArgs)
        RaiseEvent Status(sender, e)
    End Sub
    Public Sub Client_OnDisconnect(ByVal sender As Object, ByVal e As TCPServerEventArgs)
        RaiseEvent Status(sender, e)

        ' Only the client handlers are removed here; the session's handlers come off in
        ' Session_OnDisconnect.
        Dim objclientsock As cSimpleTCPClient = CType(sender, cSimpleTCPClient)

        RemoveHandler objclientsock.OnSendData, AddressOf Client_OnSendData
        RemoveHandler objclientsock.OnRecieveData, AddressOf Client_OnRecieveData
        RemoveHandler objclientsock.OnDisconnect, AddressOf Client_OnDisconnect

    End Sub

    Private Sub Session_OnPacketsRecieved(ByVal sender As Object, ByVal e As TCPServerEventArgs)
        RaiseEvent OnPacketsRecieved(sender, e)
    End Sub
    Private Sub Session_OnSessionStart(ByVal sender As Object, ByVal e As TCPServerEventArgs)
        RaiseEvent OnSessionStart(sender, e)
    End Sub

    Private Sub Session_Status(ByVal sender As Object, ByVal e As TCPServerEventArgs)
        RaiseEvent Status(sender, e)
    End Sub

    ''' <summary>
    ''' Always returns True. With no listener built, it only clears the flag, ends the sessions and
    ''' raises the two status events.
    ''' </summary>
    Public Function StopServer() As Boolean


        m_bRunning = False

        RaiseEvent Status(Me, New TCPServerEventArgs(Thread.CurrentThread.ManagedThreadId, String.Empty, "Trying To Stop Server", False, Nothing))

        Me.CloseAllSessions()

        If (m_Listener Is Nothing = False) Then
            m_Listener.Stop()

            ' Polls every 50 ms until the listener's socket no longer reports Connected.
            Do While m_Listener.Server.Connected
                Thread.Sleep(50)
            Loop

            ' Waits up to a second for the accept thread to see the cleared flag and end, so a
            ' restart cannot set the flag again under it.
            If (m_ListenThread Is Nothing = False) AndAlso (m_ListenThread Is Thread.CurrentThread = False) Then m_ListenThread.Join(1000)

        End If

        m_bRunning = False
        RaiseEvent Status(Me, New TCPServerEventArgs(Thread.CurrentThread.ManagedThreadId, String.Empty, "Server Stopped", False, Nothing))

        Return True
    End Function
    ''' <summary>
    ''' Reflects the running flag together with the listener's existence, not a live check of the
    ''' socket.
    ''' </summary>
    Public ReadOnly Property IsListening() As Boolean
        Get
            If (m_Listener Is Nothing = False AndAlso m_bRunning = True) Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    ''' <summary>
    ''' One argument type shared by all five events; the same instance is passed on unchanged when
    ''' client and session events are forwarded.
    ''' </summary>
    Public Class TCPServerEventArgs
        Inherits EventArgs

        Private m_lThreadID As Long
        Private m_arrBytesRecieved As Byte()
        Private m_szMessage As String = String.Empty
        Private m_objclient As cSimpleTCPClient
        Private m_szClientIP As String = String.Empty
        Private m_bError As Boolean
        Private m_szReplyData As String


        Public Property BytesRecieved() As Byte()
            Get
                Return m_arrBytesRecieved
            End Get
            Set(ByVal value As Byte())
                m_arrBytesRecieved = value
            End Set
        End Property

        ''' <summary>
        ''' Settable by handlers; reads as empty when unset or set to Nothing.
        ''' </summary>
        Public Property ReplyData() As String
            Get
                If (m_szReplyData Is Nothing = True) Then
                    Return String.Empty
                End If
                Return m_szReplyData
            End Get
            Set(ByVal value As String)
                m_szReplyData = value
            End Set
        End Property

        Public ReadOnly Property IsError() As Boolean
            Get
                Return m_bError
            End Get
        End Property

        Public ReadOnly Property Client() As cSimpleTCPClient
            Get
                Return m_objclient
            End Get
        End Property

        Public ReadOnly Property ThreadID() As Long
            Get
                Return m_lThreadID
            End Get
        End Property
        ''' <summary>
        ''' The constructor may store Nothing, which this getter maps to empty; Message has no such
        ''' mapping and returns whatever was passed.
        ''' </summary>
        Public ReadOnly Property ClientIP() As String
            Get

                If (m_szClientIP Is Nothing = True) Then
                    Return String.Empty
                End If

                Return m_szClientIP
            End Get
        End Property

        Public ReadOnly Property Message() As String
            Get
                Return m_szMessage
            End Get
        End Property

        ''' <summary>
        ''' Callers in this class pass ManagedThreadId, an Integer, which widens to the Long field.
        ''' </summary>
        Public Sub New(ByVal lThreadID As Long, ByVal szClientIP As String, ByVal szMessage As String, ByVal bError As Boolean, ByVal arrBytesRecieved As Byte())
            m_lThreadID = lThreadID
            m_szClientIP = szClientIP
            m_szMessage = szMessage
            m_bError = bError
            m_arrBytesRecieved = arrBytesRecieved
        End Sub

    End Class

    ''' <summary>
    ''' All five delegates share one signature, so any handler written for one event fits the
    ''' others.
    ''' </summary>
    Public Delegate Sub StatusEventHandler(ByVal sender As Object, ByVal e As TCPServerEventArgs)
    Public Delegate Sub OnConnectEventHandler(ByVal sender As Object, ByVal e As TCPServerEventArgs)
    Public Delegate Sub OnDisconnectEventHandler(ByVal sender As Object, ByVal e As TCPServerEventArgs)
    Public Delegate Sub OnPacketsRecievedEventHandler(ByVal sender As Object, ByVal e As TCPServerEventArgs)
    Public Delegate Sub OnSessionStartEventHandler(ByVal sender As Object, ByVal e As TCPServerEventArgs)

End Class
