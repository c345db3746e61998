Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports Xunit

' Every test starts servers on fixed globals (gblThisEcr, the app folder of EposDatabase), so
' the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A master till for a test: a cTCPServer2 on 127.0.0.1 and a free port, over a new temp app
''' folder whose settings file lists till 1 (the master) and till 2, and a folder for till 2.
''' </summary>
Public Class TestMaster
    Implements IDisposable

    Public ReadOnly AppPath As String = NewFolder()
    Public ReadOnly TillPath As String = NewFolder()
    Public ReadOnly Port As Integer
    Public ReadOnly Server As New EposComms.cTCPServer2
    Private ReadOnly m_arrStatusLines As New List(Of String)

    Public Sub New(Optional ByVal szSettings As String = Nothing, Optional ByVal iPort As Integer = 0)
        If szSettings Is Nothing Then szSettings = Settings(1, True)
        File.WriteAllText(AppPath & "IRC.txt", szSettings)
        File.WriteAllText(TillPath & "IRC.txt", Settings(2, True))
        Port = If(iPort > 0, iPort, FreePort())
        AddHandler Server.Status, AddressOf OnStatus
        Assert.True(Server.StartServer(AppPath, Port, EposComms.cTCPServer2.eNumServerType.eEposServer, True, ThreadPriority.Normal, False))
    End Sub

    Private Sub OnStatus(ByVal sender As Object, ByVal e As EposComms.cTCPServer2.TCPServerEventArgs)
        SyncLock m_arrStatusLines
            m_arrStatusLines.Add(e.Message)
        End SyncLock
    End Sub

    ''' <summary>
    ''' A copy of the master's status lines so far, as its sessions may add more meanwhile.
    ''' </summary>
    Public Function StatusLines() As List(Of String)
        SyncLock m_arrStatusLines
            Return New List(Of String)(m_arrStatusLines)
        End SyncLock
    End Function

    ''' <summary>
    ''' A settings file naming iThisEcr as this till; till 1 is the master when bOneIsMaster.
    ''' </summary>
    Public Shared Function Settings(ByVal iThisEcr As Integer, ByVal bOneIsMaster As Boolean) As String
        Return "# EcrNo,Description,IPAddress,IsMaster,Platform,VLan" & vbLf & "THISECR=" & iThisEcr & vbLf &
            "1,Master Till,127.0.0.1," & If(bOneIsMaster, 1, 0) & ",eEpos,0" & vbLf & "2,Bar Till,127.0.0.1,0,eEpos,0" & vbLf
    End Function

    Public Shared Function NewFolder() As String
        Dim szPath As String = Path.Combine(Path.GetTempPath, "eposcomms-" & Guid.NewGuid.ToString("N")) & Path.DirectorySeparatorChar
        Directory.CreateDirectory(szPath)
        Return szPath
    End Function

    Public Shared Function FreePort() As Integer
        Dim objListener As New TcpListener(IPAddress.Loopback, 0)
        objListener.Start()
        Dim iPort As Integer = CType(objListener.LocalEndpoint, IPEndPoint).Port
        objListener.Stop()
        Return iPort
    End Function

    ''' <summary>
    ''' Till 2, connected to this master.
    ''' </summary>
    Public Function Till() As EposComms.cTCPClient2
        Dim objClient As New EposComms.cTCPClient2(TillPath, EposComms.cGlobal.FindTerminal(AppPath, 2, Nothing))
        Assert.True(objClient.Connect("127.0.0.1", Port))
        Return objClient
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Server.StopServer(False)
        For Each szFolder As String In {AppPath, TillPath}
            Try
                Directory.Delete(szFolder, True)
            Catch ex As Exception
            End Try
        Next
    End Sub
End Class

''' <summary>
''' Until disposed, the calling thread writes numbers as de-DE does, with a decimal comma.
''' </summary>
Public Class CommaCulture
    Implements IDisposable

    Private ReadOnly m_objCulture As Globalization.CultureInfo = Thread.CurrentThread.CurrentCulture

    Public Sub New()
        Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Thread.CurrentThread.CurrentCulture = m_objCulture
    End Sub
End Class
