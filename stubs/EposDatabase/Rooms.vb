' Part of the stand-in for the maker's EposDatabase library (which cannot be had), written from its
' callers in EposComms. Hotel rooms: the rooms-interface settings, the data of a posting to a room
' and the records of the hotel-system link (its guests and folio lines).

''' <summary>
''' The settings of a site's link to its hotel system (GetRoomInfo sends them to the master).
''' </summary>
Public Class cRoomSiteIdsDetailRec

    Public m_bDTREnable As Boolean
    Public m_bRTSEnable As Boolean

    Private m_szUserName As String = String.Empty
    Private m_szPassword As String = String.Empty
    Private m_szURL As String = String.Empty
    Private m_iCommsMode As Integer
    Private m_iRoomsSystem As Integer
    Private m_iHandShake As Integer
    Private m_iParity As Integer
    Private m_iStopBits As Integer
    Private m_iBaudRate As Integer
    Private m_iComPort As Integer
    Private m_iDataBits As Integer
    Private m_iIPPort As Integer
    Private m_iTimeOut As Integer
    Private m_iProfitCentre As Integer

    Public Property UserName() As String
        Get
            Return m_szUserName
        End Get
        Set(ByVal value As String)
            m_szUserName = If(value, String.Empty)
        End Set
    End Property

    Public Property Password() As String
        Get
            Return m_szPassword
        End Get
        Set(ByVal value As String)
            m_szPassword = If(value, String.Empty)
        End Set
    End Property

    Public Property URL() As String
        Get
            Return m_szURL
        End Get
        Set(ByVal value As String)
            m_szURL = If(value, String.Empty)
        End Set
    End Property

    Public Property CommsMode() As Integer
        Get
            Return m_iCommsMode
        End Get
        Set(ByVal value As Integer)
            m_iCommsMode = value
        End Set
    End Property

    Public Property RoomsSystem() As Integer
        Get
            Return m_iRoomsSystem
        End Get
        Set(ByVal value As Integer)
            m_iRoomsSystem = value
        End Set
    End Property

    Public Property HandShake() As Integer
        Get
            Return m_iHandShake
        End Get
        Set(ByVal value As Integer)
            m_iHandShake = value
        End Set
    End Property

    Public Property Parity() As Integer
        Get
            Return m_iParity
        End Get
        Set(ByVal value As Integer)
            m_iParity = value
        End Set
    End Property

    Public Property StopBits() As Integer
        Get
            Return m_iStopBits
        End Get
        Set(ByVal value As Integer)
            m_iStopBits = value
        End Set
    End Property

    Public Property BaudRate() As Integer
        Get
            Return m_iBaudRate
        End Get
        Set(ByVal value As Integer)
            m_iBaudRate = value
        End Set
    End Property

    Public Property ComPort() As Integer
        Get
            Return m_iComPort
        End Get
        Set(ByVal value As Integer)
            m_iComPort = value
        End Set
    End Property

    Public Property DataBits() As Integer
        Get
            Return m_iDataBits
        End Get
        Set(ByVal value As Integer)
            m_iDataBits = value
        End Set
    End Property

    Public Property IPPort() As Integer
        Get
            Return m_iIPPort
        End Get
        Set(ByVal value As Integer)
            m_iIPPort = value
        End Set
    End Property

    Public Property TimeOut() As Integer
        Get
            Return m_iTimeOut
        End Get
        Set(ByVal value As Integer)
            m_iTimeOut = value
        End Set
    End Property

    Public Property ProfitCentre() As Integer
        Get
            Return m_iProfitCentre
        End Get
        Set(ByVal value As Integer)
            m_iProfitCentre = value
        End Set
    End Property

End Class

''' <summary>
''' One charge posted to a hotel room (PostToRoom sends DataString; the master reads it with
''' DecodeDataString).
''' </summary>
Public Class cPostToRoomData

    Public m_szRoomNo As String = String.Empty
    Public m_iGuestNo As Integer
    Public m_szFolio As String = String.Empty
    Public m_dAmount As Double
    Public m_szTransGUID As String = String.Empty
    Public m_lClerkID As Long
    Public m_iEcrNo As Integer
    Public m_szDescription As String = String.Empty

    ''' <summary>
    ''' 8 fields separated by Chr(31): room number, guest number, folio, amount, transaction GUID,
    ''' clerk ID, ECR, description.
    ''' </summary>
    Public ReadOnly Property DataString() As String
        Get
            Return cRecordText.RecJoin(ChrW(31), m_szRoomNo, m_iGuestNo, m_szFolio, m_dAmount, m_szTransGUID, m_lClerkID,
                                       m_iEcrNo, m_szDescription)
        End Get
    End Property

    Public Sub DecodeDataString(ByVal szData As String)
        Dim arr() As String = cRecordText.RecSplit(szData, ChrW(31))
        m_szRoomNo = cUtilities.StringtoString(cRecordText.RecField(arr, 0))
        m_iGuestNo = cUtilities.StringToInt(cRecordText.RecField(arr, 1))
        m_szFolio = cUtilities.StringtoString(cRecordText.RecField(arr, 2))
        m_dAmount = cUtilities.StringToDouble(cRecordText.RecField(arr, 3))
        m_szTransGUID = cUtilities.StringtoString(cRecordText.RecField(arr, 4))
        m_lClerkID = cUtilities.StringToLong(cRecordText.RecField(arr, 5))
        m_iEcrNo = cUtilities.StringToInt(cRecordText.RecField(arr, 6))
        m_szDescription = cUtilities.StringtoString(cRecordText.RecField(arr, 7))
    End Sub

End Class

''' <summary>
''' The link to the hotel system. For now only the records it answers with.
''' </summary>
Public Class cExternalDeviceRoomComms

    Public Class cPostToRoomResult

        ''' <summary>
        ''' One folio line of a posting the hotel system refused with a list of folios.
        ''' </summary>
        Public Class cFolioResult
            Public m_iGuestNo As Integer
            Public m_szDesc As String = String.Empty
            Public m_szItemData As String = String.Empty
        End Class

    End Class

    Public Class cRoomResult

        ''' <summary>
        ''' One guest of a room. SendString is the guest line of cRoomInfoResult.DataString: "D",
        ''' then the fields, separated by Chr(2), ending with Chr(10). DecodeSendString reads such a
        ''' line (with or without its line end).
        ''' </summary>
        Public Class cRoomGuest

            Private Const FIELD_SEP As Char = ChrW(2)

            Public m_iGuestNo As Integer
            Public m_szFolio As String = String.Empty
            Public m_szGuestName As String = String.Empty
            Public m_bCanCharge As Boolean
            Public m_dCreditLimit As Double

            ''' <summary>
            ''' "D" Chr(2) guest number Chr(2) folio Chr(2) guest name Chr(2) can charge Chr(2)
            ''' credit limit Chr(10).
            ''' </summary>
            Public ReadOnly Property SendString() As String
                Get
                    Return cRecordText.RecJoin(FIELD_SEP, "D", m_iGuestNo, m_szFolio, m_szGuestName, m_bCanCharge,
                                               m_dCreditLimit) & ChrW(10)
                End Get
            End Property

            Public Sub DecodeSendString(ByVal szData As String)
                Dim szLine As String = If(szData, String.Empty).TrimEnd(ChrW(10), ChrW(13))
                Dim arr() As String = cRecordText.RecSplit(szLine, FIELD_SEP)
                ' Field 0 is the "D" that marks a guest line.
                m_iGuestNo = cUtilities.StringToInt(cRecordText.RecField(arr, 1))
                m_szFolio = cUtilities.StringtoString(cRecordText.RecField(arr, 2))
                m_szGuestName = cUtilities.StringtoString(cRecordText.RecField(arr, 3))
                m_bCanCharge = cUtilities.StringToBool(cRecordText.RecField(arr, 4))
                m_dCreditLimit = cUtilities.StringToDouble(cRecordText.RecField(arr, 5))
            End Sub

        End Class

    End Class

End Class
