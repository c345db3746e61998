Imports System.Net.Sockets
Imports System.Threading

''' <summary>
''' Waits until a socket has bytes to read, the peer has gone, or the timeout (seconds) runs out.
''' </summary>
Public Class cWaitBytes
    Private m_szAppPath As String
    Private m_objSocket As Socket

    Public Sub New(ByVal szAppPath As String)
        m_szAppPath = szAppPath
    End Sub

    Public Sub Start(ByVal objSocket As Socket, ByVal iTimeOut As Integer)
        Dim dtTimeOut As Date = Now.AddSeconds(iTimeOut)
        m_objSocket = objSocket
        Try
            Do While m_objSocket IsNot Nothing AndAlso m_objSocket.Available < 1 AndAlso Now < dtTimeOut
                ' Readable with nothing to read means the peer closed.
                If m_objSocket.Poll(0, SelectMode.SelectRead) AndAlso m_objSocket.Available < 1 Then Exit Do
                Thread.Sleep(10)
            Loop
        Catch ex As Exception
            EposDatabase.cLog.Log(m_szAppPath, EposDatabase.cLog.eLogType.Exceptions, "WaitForBytes: " & ex.Message)
        End Try
    End Sub

    Public Sub Dispose()
        m_objSocket = Nothing
    End Sub
End Class
