Imports System.Threading
Imports EposComms

' Starts a master till over an app folder, then asks it, as till 2, whether it is the track master.
' Arguments: the app folder (default examples/app/) and the port (default 16000).
Module Program
    Sub Main(ByVal args() As String)
        Dim szAppPath As String = If(args.Length > 0, args(0), "examples/app/")
        Dim iPort As Integer = If(args.Length > 1, CInt(args(1)), 16000)

        Dim objServer As New cTCPServer2
        AddHandler objServer.Status, AddressOf Master_Status
        If Not objServer.StartServer(szAppPath, iPort, cTCPServer2.eNumServerType.eEposServer, True, ThreadPriority.Normal, False) Then
            Console.WriteLine("Cannot start the master on port " & iPort)
            Exit Sub
        End If

        Dim objTill As New cTCPClient2(szAppPath, cGlobal.FindTerminal(szAppPath, 2, Nothing))
        If objTill.Connect("127.0.0.1", iPort) Then
            Console.WriteLine("Till 2 asks IsTrackMaster: " & objTill.IsTrackMaster)
            objTill.Disconnect()
        Else
            Console.WriteLine("Till 2 cannot connect")
        End If
        objServer.StopServer(True)
    End Sub

    Private Sub Master_Status(ByVal sender As Object, ByVal e As cTCPServer2.TCPServerEventArgs)
        Console.WriteLine("Master: " & e.Message)
    End Sub
End Module
