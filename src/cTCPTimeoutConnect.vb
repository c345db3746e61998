Imports System.Net.Sockets

''' <summary>
''' Connects a socket, giving up after the timeout. Callers read the outcome from the socket's
''' Connected, and the reason for a failure from ErrorMsg.
''' </summary>
Public Class cTCPTimeoutConnect
    Private m_objSocket As Socket
    Private m_iTimeOutSeconds As Integer
    Private m_szIP As String
    Private m_iPort As Integer
    Private m_szErrorMsg As String = String.Empty

    Public Sub New(ByVal objSocket As Socket, ByVal iTimeOutSeconds As Integer, ByVal szIP As String, ByVal iPort As Integer)
        m_objSocket = objSocket
        m_iTimeOutSeconds = iTimeOutSeconds
        m_szIP = szIP
        m_iPort = iPort
    End Sub

    Public ReadOnly Property ErrorMsg As String
        Get
            Return m_szErrorMsg
        End Get
    End Property

    Public Sub Connect()
        Try
            Dim objResult As IAsyncResult = m_objSocket.BeginConnect(m_szIP, m_iPort, Nothing, Nothing)
            If objResult.AsyncWaitHandle.WaitOne(m_iTimeOutSeconds * 1000) Then
                m_objSocket.EndConnect(objResult)
            Else
                m_szErrorMsg = "Connect Timed Out After " & m_iTimeOutSeconds & " Seconds"
            End If
        Catch ex As Exception
            m_szErrorMsg = ex.Message
        End Try
    End Sub
End Class
