' Stand-in for the maker's EposDatabase library, which cannot be had: one till's configuration
' record, filled from the settings file through cIRCFile.
Imports System.Net
Imports System.Net.Sockets

Public Class cECRRec
    Public Enum eNumPlatform
        eWindows = 0
        eEpos = 1
    End Enum

    <Flags>
    Public Enum eFlags2
        None = 0
        RunIRCHighPriority = 1
    End Enum

    Private m_iEcrNo As Integer
    Private m_szDescription As String = String.Empty
    Private m_szIPAddress As String = String.Empty
    Private m_bIsMaster As Boolean
    Private m_ePlatform As eNumPlatform
    Private m_iVLan As Integer
    Private m_bOnLine As Boolean = True
    Private m_bSendSalesToTerminal As Boolean
    Private m_eFlags2 As eFlags2

    Public ReadOnly Property EcrNo As Integer
        Get
            Return m_iEcrNo
        End Get
    End Property
    Public ReadOnly Property Description As String
        Get
            Return m_szDescription
        End Get
    End Property
    Public ReadOnly Property IPAddress As String
        Get
            Return m_szIPAddress
        End Get
    End Property
    Public ReadOnly Property IsMaster As Boolean
        Get
            Return m_bIsMaster
        End Get
    End Property
    Public ReadOnly Property Platform As eNumPlatform
        Get
            Return m_ePlatform
        End Get
    End Property
    Public ReadOnly Property PlatFormString As String
        Get
            Return m_ePlatform.ToString.Substring(1)
        End Get
    End Property
    Public ReadOnly Property VLan As Integer
        Get
            Return m_iVLan
        End Get
    End Property
    Public ReadOnly Property OnLine As Boolean
        Get
            Return m_bOnLine
        End Get
    End Property
    Public ReadOnly Property SendSalesToTerminal As Boolean
        Get
            Return m_bSendSalesToTerminal
        End Get
    End Property
    Public ReadOnly Property Flag2(ByVal eFlag As eFlags2) As Boolean
        Get
            Return (m_eFlags2 And eFlag) = eFlag
        End Get
    End Property
    Public ReadOnly Property FormattedDescription As String
        Get
            Return m_iEcrNo & " - " & m_szDescription
        End Get
    End Property
    Public ReadOnly Property HostName As String
        Get
            Return Environment.MachineName
        End Get
    End Property
    ''' <summary>
    ''' The till's IPv4 address with the last part 255.
    ''' </summary>
    Public ReadOnly Property BroadcastAddress As String
        Get
            Dim arrParts() As String = m_szIPAddress.Split("."c)
            If arrParts.Length <> 4 Then Return String.Empty
            Return arrParts(0) & "." & arrParts(1) & "." & arrParts(2) & ".255"
        End Get
    End Property
    ''' <summary>
    ''' The name of the local network interface that carries the till's IP ("" when none does).
    ''' </summary>
    Public ReadOnly Property NetWorkInterface As String
        Get
            For Each objNic As NetworkInformation.NetworkInterface In NetworkInformation.NetworkInterface.GetAllNetworkInterfaces
                For Each objAddr As NetworkInformation.UnicastIPAddressInformation In objNic.GetIPProperties.UnicastAddresses
                    If objAddr.Address.ToString = m_szIPAddress Then Return objNic.Name
                Next
            Next
            Return String.Empty
        End Get
    End Property
    ''' <summary>
    ''' True when this machine has more than one IPv4 address outside the loopback range.
    ''' </summary>
    Public ReadOnly Property MultiAddressesDetected As Boolean
        Get
            Dim iCount As Integer = 0
            For Each objNic As NetworkInformation.NetworkInterface In NetworkInformation.NetworkInterface.GetAllNetworkInterfaces
                For Each objAddr As NetworkInformation.UnicastIPAddressInformation In objNic.GetIPProperties.UnicastAddresses
                    If objAddr.Address.AddressFamily = AddressFamily.InterNetwork AndAlso Not Net.IPAddress.IsLoopback(objAddr.Address) Then iCount += 1
                Next
            Next
            Return iCount > 1
        End Get
    End Property

    Public Function EcrMatch(ByVal objEcrRec As cECRRec) As Boolean
        If objEcrRec Is Nothing Then Return False
        Return objEcrRec.EcrNo = m_iEcrNo
    End Function

    Public Sub InitFromEcrRec(ByVal objEcrRec As cECRRec)
        If objEcrRec Is Nothing Then Exit Sub
        m_iEcrNo = objEcrRec.m_iEcrNo
        m_szDescription = objEcrRec.m_szDescription
        m_szIPAddress = objEcrRec.m_szIPAddress
        m_bIsMaster = objEcrRec.m_bIsMaster
        m_ePlatform = objEcrRec.m_ePlatform
        m_iVLan = objEcrRec.m_iVLan
        m_bOnLine = objEcrRec.m_bOnLine
        m_bSendSalesToTerminal = objEcrRec.m_bSendSalesToTerminal
        m_eFlags2 = objEcrRec.m_eFlags2
    End Sub

    ''' <summary>
    ''' Fills the record from the till cIRCFile is positioned on.
    ''' </summary>
    Public Sub InitFromIRCDatabase(ByVal objIRC As cIRCFile)
        m_iEcrNo = cUtilities.StringToInt(objIRC.Field(0))
        m_szDescription = objIRC.Field(1)
        m_szIPAddress = objIRC.Field(2)
        m_bIsMaster = cUtilities.StringToBool(objIRC.Field(3))
        If Not [Enum].TryParse(objIRC.Field(4), True, m_ePlatform) Then m_ePlatform = eNumPlatform.eWindows
        m_iVLan = cUtilities.StringToInt(objIRC.Field(5))
        m_bOnLine = objIRC.Field(6).Length = 0 OrElse cUtilities.StringToBool(objIRC.Field(6))
        m_bSendSalesToTerminal = cUtilities.StringToBool(objIRC.Field(7))
        m_eFlags2 = CType(cUtilities.StringToInt(objIRC.Field(8)), eFlags2)
    End Sub
End Class
