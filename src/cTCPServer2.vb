' Defines the event-argument types the server raises, plus a shared clerk status table and a
' string-to-bytes helper. TrackUpdatedEventArgs and KioskOrderUpdatedEventArgs each turn their
' fields into a Chr(3)-delimited string with TCPSendString and read it back with Decode, so both
' methods must keep the same field order.
Imports System.Net.Sockets
Imports System.Text
Imports EposDatabase

Partial Public Class cTCPServer2

    ''' <summary>
    ''' Each constructor fills only some fields. Those it leaves out keep their defaults: 0, False,
    ''' Nothing, or an empty string for the message, GUID and client IP.
    ''' </summary>
    Public Class TCPServerEventArgs
        Inherits EventArgs
        Private m_lThreadID As Long
        Private m_iFromEcr As Integer
        Private m_szMessage As String = String.Empty
        Private m_szGUID As String = String.Empty
        Private m_objclient As TcpClient
        Private m_objSession As cTCPSession
        Private m_arrDataBuffers As ArrayList
        Private m_szClientIP As String = String.Empty
        Private m_eJobCode As IRCJobTypes
        Private m_bWasTimeOut As Boolean

        Public ReadOnly Property WasTimeOut As Boolean
            Get
                Return m_bWasTimeOut
            End Get
        End Property

        Public ReadOnly Property DataBuffer() As ArrayList
            Get
                Return m_arrDataBuffers
            End Get
        End Property

        Public ReadOnly Property JobCode() As IRCJobTypes
            Get
                Return m_eJobCode
            End Get
        End Property

        Public ReadOnly Property Client() As TcpClient
            Get
                Return m_objclient
            End Get
        End Property

        Public ReadOnly Property ThreadID() As Long
            Get
                Return m_lThreadID
            End Get
        End Property

        Public ReadOnly Property FromEcr() As Integer
            Get
                Return m_iFromEcr
            End Get
        End Property
        Public ReadOnly Property [GUID]() As String
            Get
                If m_szGUID Is Nothing Then Return String.Empty
                Return m_szGUID
            End Get
        End Property
        Public ReadOnly Property ClientIP() As String
            Get
                If m_szClientIP Is Nothing Then Return String.Empty
                Return m_szClientIP
            End Get
        End Property
        ''' <summary>
        ''' Unlike GUID and ClientIP, this can return Nothing, when a constructor was given Nothing.
        ''' </summary>
        Public ReadOnly Property Message() As String
            Get
                Return m_szMessage
            End Get
        End Property

        ''' <summary>
        ''' Leaves FromEcr, JobCode, Message, Client and DataBuffer at their defaults.
        ''' </summary>
        Public Sub New(ByVal objSession As cTCPSession, ByVal lThreadID As Long, ByVal bWasTimeOut As Boolean, ByVal szClientIP As String, ByVal szGUID As String)
            m_lThreadID = lThreadID
            m_szClientIP = szClientIP
            m_bWasTimeOut = bWasTimeOut
            m_szGUID = szGUID
            m_objSession = objSession
        End Sub

        ''' <summary>
        ''' Although objclient is ByRef, the constructor only stores the reference and never assigns
        ''' to it.
        ''' </summary>
        Public Sub New(ByVal objSession As cTCPSession, ByRef objclient As TcpClient, ByVal szGUID As String)
            m_szGUID = szGUID
            m_objclient = objclient
            m_objSession = objSession
        End Sub

        ''' <summary>
        ''' Leaves Client, DataBuffer, GUID and WasTimeOut at their defaults.
        ''' </summary>
        Public Sub New(ByVal lThreadID As Long, ByVal iFromEcr As Integer, ByVal eJobCode As IRCJobTypes, ByVal szClientIP As String, ByVal szMessage As String)
            m_lThreadID = lThreadID
            m_szClientIP = szClientIP
            m_eJobCode = eJobCode
            m_iFromEcr = iFromEcr
            m_szMessage = szMessage
        End Sub

        Public Sub New(ByVal lThreadID As Long, ByVal iFromEcr As Integer, ByVal szMessage As String, ByVal objSession As cTCPSession, ByVal arrDataBuffers As ArrayList, ByVal szClientIP As String, ByVal eJobCode As IRCJobTypes, ByVal bWasTimeOut As Boolean, ByVal szGUID As String, ByVal objclient As TcpClient)
            m_lThreadID = lThreadID
            m_arrDataBuffers = arrDataBuffers
            m_szClientIP = szClientIP
            m_eJobCode = eJobCode
            m_iFromEcr = iFromEcr
            m_szMessage = szMessage
            m_bWasTimeOut = bWasTimeOut
            m_szGUID = szGUID
            m_objclient = objclient
            m_objSession = objSession
        End Sub
    End Class
    Public Class TrackUpdatedEventArgs
        Inherits EventArgs
        Private m_iFromEcr As Integer
        Private m_szGUID As String = String.Empty
        Private m_eJobCode As IRCJobTypes

        Public ReadOnly Property [GUID]() As String
            Get
                If m_szGUID Is Nothing Then Return String.Empty
                Return m_szGUID
            End Get
        End Property
        Public ReadOnly Property JobCode() As IRCJobTypes
            Get
                Return m_eJobCode
            End Get
        End Property

        ''' <summary>
        ''' Every field is followed by Chr(3), and the job code is written as its number. For
        ''' example, FromEcr 3, GUID "abc" and GetTrackFile produce "3", Chr(3), "abc", Chr(3),
        ''' "23", Chr(3). A GUID containing Chr(3) would shift the fields that Decode reads.
        ''' </summary>
        Public ReadOnly Property TCPSendString() As String
            Get
                Return m_iFromEcr & Chr(3) & m_szGUID & Chr(3) & m_eJobCode & Chr(3)
            End Get
        End Property

        ''' <summary>
        ''' Fields map by position: 0 is FromEcr, 1 is GUID, 2 is JobCode. The empty piece after the
        ''' trailing Chr(3) and any further pieces are ignored. With fewer pieces, the remaining
        ''' members keep their current values.
        ''' </summary>
        Public Sub Decode(ByVal szData As String)
            Dim arrFields() As String = szData.Split(Chr(3))
            For i As Integer = 0 To arrFields.Length - 1
                Select Case i
                    Case 0
                        m_iFromEcr = cUtilities.StringToInt(arrFields(i))
                    Case 1
                        m_szGUID = cUtilities.StringtoString(arrFields(i))
                    Case 2
                        m_eJobCode = cUtilities.StringToInt(arrFields(i))
                End Select
            Next
        End Sub

        Public Sub New(ByVal iFromECR As Integer, ByVal szGUID As String, ByVal eJobCode As IRCJobTypes)
            m_iFromEcr = iFromECR
            m_szGUID = szGUID
            m_eJobCode = eJobCode
        End Sub
    End Class
    Public Class KioskOrderUpdatedEventArgs
        Inherits EventArgs
        Private m_iFromEcr As Integer
        Private m_szKioskOrderRef As String = String.Empty
        Private m_szKioskID As String = String.Empty
        Private m_iStatus As Integer = 0

        Public ReadOnly Property KioskID() As String
            Get
                Return m_szKioskID
            End Get
        End Property

        Public ReadOnly Property KioskOrderRef() As String
            Get
                Return m_szKioskOrderRef
            End Get
        End Property

        Public ReadOnly Property FromECR() As Integer
            Get
                Return m_iFromEcr
            End Get
        End Property

        Public ReadOnly Property Status() As Integer
            Get
                Return m_iStatus
            End Get
        End Property

        Public Sub New(ByVal iFromEcr As Integer, ByVal szKioskOrderRef As String, ByVal szKioskID As String, ByVal iStatus As Integer)
            m_iFromEcr = iFromEcr
            m_szKioskOrderRef = szKioskOrderRef
            m_szKioskID = szKioskID
            m_iStatus = iStatus
        End Sub

        ''' <summary>
        ''' Same layout rule as TrackUpdatedEventArgs, with four fields ending in Chr(3). For
        ''' example, ECR 2, ref "K1", kiosk "A" and status 1 produce "2", Chr(3), "K1", Chr(3), "A",
        ''' Chr(3), "1", Chr(3). A Chr(3) inside the ref or the ID would misalign Decode.
        ''' </summary>
        Public ReadOnly Property TCPSendString() As String
            Get
                Return m_iFromEcr & Chr(3) & m_szKioskOrderRef & Chr(3) & m_szKioskID & Chr(3) & m_iStatus & Chr(3)
            End Get
        End Property

        ''' <summary>
        ''' Position 0 is FromECR, 1 is KioskOrderRef, 2 is KioskID, 3 is Status. Missing positions
        ''' leave their members unchanged, and extra ones are ignored.
        ''' </summary>
        Public Sub Decode(ByVal szData As String)
            Dim arrFields() As String = szData.Split(Chr(3))
            For i As Integer = 0 To arrFields.Length - 1
                Select Case i
                    Case 0
                        m_iFromEcr = cUtilities.StringToInt(arrFields(i))
                    Case 1
                        m_szKioskOrderRef = cUtilities.StringtoString(arrFields(i))
                    Case 2
                        m_szKioskID = cUtilities.StringtoString(arrFields(i))
                    Case 3
                        m_iStatus = cUtilities.StringToInt(arrFields(i))
                End Select
            Next
        End Sub
    End Class


    ''' <summary>
    ''' A single table shared by every server instance and thread. GetClerkStatus hands out this
    ''' same object, so changes made through it affect all users.
    ''' </summary>
    Public Shared gblClerkStatus As New Hashtable

    ''' <summary>
    ''' The terminal number is fixed when the object is created, while the clerk and location can
    ''' change afterwards.
    ''' </summary>
    Public Class cClerkStatus
        Private m_lClerkNo As Long
        Private m_iLocation As Integer
        Private m_iEcr As Integer

        Public ReadOnly Property Ecr() As Integer
            Get
                Return m_iEcr
            End Get
        End Property
        Public Property Clerk() As Long
            Get
                Return m_lClerkNo
            End Get
            Set(ByVal value As Long)
                m_lClerkNo = value
            End Set
        End Property

        Public Property Location() As Integer
            Get
                Return m_iLocation
            End Get
            Set(ByVal value As Integer)
                m_iLocation = value
            End Set
        End Property

        Public Sub New(ByVal iEcrNo As Integer)
            m_iEcr = iEcrNo
        End Sub


    End Class

    Public Shared Function GetClerkStatus() As Hashtable
        Return gblClerkStatus
    End Function

    ''' <summary>
    ''' Encoding.Default depends on the platform and the machine's settings. The same string can
    ''' therefore give different bytes on different machines, and the receiver must decode with a
    ''' matching encoding.
    ''' </summary>
    Public Shared Function ConvertStringToByteArray(ByVal stringToConvert As String) As Byte()
        Return (System.Text.Encoding.Default.GetBytes(stringToConvert))
    End Function

End Class
