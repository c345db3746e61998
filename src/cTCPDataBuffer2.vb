Imports System.IO

''' <summary>
''' One packet as it is read back. A packet is the type byte, the data length (4 bytes, little
''' endian), the data and ENDMARKER (see cTCPSession.CreateSendBuff); the data is text whose fields
''' are split at SEPERATOR. Made with a FileStream and a size, the buffer instead writes exactly
''' that many raw bytes to the stream. AddData may be given the bytes in pieces of any size.
''' </summary>
Public Class cTCPDataBuffer2
    Public Enum enumStatusTypes
        OK = 0
        TIMEOUT = 1
        NOTCONNECTED = 2
        EXCEPTION = 3
        FAILEDTOSEND = 4
    End Enum

    Public Shared ReadOnly SEPERATOR As String = ChrW(cTCPServer2.SEPERATOR)
    Friend Const HEADERSIZE As Integer = 5

    Private m_objFile As FileStream
    Private m_lExpectedSize As Long
    Private m_lWritten As Long
    Private m_objData As New MemoryStream
    Private m_arrData() As Byte
    Private m_ePacketType As cTCPServer2.PacketTypes
    Private m_bComplete As Boolean
    Private m_szData As String = String.Empty
    Private m_eStatus As enumStatusTypes = enumStatusTypes.OK

    Public Sub New(ByVal fs As FileStream, ByVal lExpectedSize As Long)
        m_objFile = fs
        m_lExpectedSize = lExpectedSize
    End Sub

    Public Property Status As enumStatusTypes
        Get
            Return m_eStatus
        End Get
        Set(ByVal value As enumStatusTypes)
            m_eStatus = value
        End Set
    End Property

    Public ReadOnly Property PacketComplete As Boolean
        Get
            Return m_bComplete
        End Get
    End Property

    Public ReadOnly Property PacketType As cTCPServer2.PacketTypes
        Get
            Return m_ePacketType
        End Get
    End Property

    ''' <summary>
    ''' The packet's data bytes (Nothing until the packet is complete).
    ''' </summary>
    Public ReadOnly Property DataBytes As Byte()
        Get
            Return m_arrData
        End Get
    End Property

    Public ReadOnly Property DataString As String
        Get
            Return m_szData
        End Get
    End Property

    ''' <summary>
    ''' The fields of a complete packet; Nothing when no packet arrived.
    ''' </summary>
    Public ReadOnly Property DataArray As String()
        Get
            If Not m_bComplete OrElse m_objFile IsNot Nothing Then Return Nothing
            Return m_szData.Split(SEPERATOR(0))
        End Get
    End Property

    ''' <summary>
    ''' Field iIndex, "" when the packet has no such field.
    ''' </summary>
    Default Public ReadOnly Property Item(ByVal iIndex As Integer) As String
        Get
            Dim arrFields() As String = DataArray
            If arrFields Is Nothing OrElse iIndex < 0 OrElse iIndex >= arrFields.Length Then Return String.Empty
            Return arrFields(iIndex)
        End Get
    End Property

    Public Function GetDataArrayValue(ByVal iIndex As Integer) As Long
        Return EposDatabase.cUtilities.StringToLong(Item(iIndex))
    End Function

    Public ReadOnly Property ErrorMessage As String
        Get
            Select Case m_eStatus
                Case enumStatusTypes.TIMEOUT
                    Return "Timed Out Waiting For Reply"
                Case enumStatusTypes.NOTCONNECTED
                    Return "Not Connected"
                Case enumStatusTypes.EXCEPTION
                    Return "Error Reading Data"
                Case enumStatusTypes.FAILEDTOSEND
                    Return "Failed To Send Data"
            End Select
            Return String.Empty
        End Get
    End Property

    Public Sub AddData(ByVal arrBytes() As Byte, ByVal iBytesToAdd As Integer)
        If m_bComplete Then Exit Sub
        Try
            If m_objFile IsNot Nothing Then
                Dim iWrite As Integer = CInt(Math.Min(iBytesToAdd, m_lExpectedSize - m_lWritten))
                m_objFile.Write(arrBytes, 0, iWrite)
                m_lWritten += iWrite
                m_bComplete = m_lWritten >= m_lExpectedSize
                Exit Sub
            End If

            m_objData.Write(arrBytes, 0, iBytesToAdd)
            If m_objData.Length < HEADERSIZE Then Exit Sub
            Dim arrAll() As Byte = m_objData.GetBuffer
            Dim iLength As Integer = BitConverter.ToInt32(arrAll, 1)
            If iLength >= 0 AndAlso m_objData.Length < HEADERSIZE + iLength + 1 Then Exit Sub

            m_bComplete = True
            If iLength < 0 OrElse arrAll(HEADERSIZE + iLength) <> cTCPServer2.ENDMARKER Then
                m_eStatus = enumStatusTypes.EXCEPTION
                Exit Sub
            End If
            m_ePacketType = CType(arrAll(0), cTCPServer2.PacketTypes)
            m_arrData = New Byte(iLength - 1) {}
            Array.Copy(arrAll, HEADERSIZE, m_arrData, 0, iLength)
            m_szData = Text.Encoding.Default.GetString(m_arrData)
        Catch ex As Exception
            m_bComplete = True
            m_eStatus = enumStatusTypes.EXCEPTION
        End Try
    End Sub
End Class
