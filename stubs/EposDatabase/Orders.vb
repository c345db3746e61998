' Part of the stand-in for the maker's EposDatabase library (which cannot be had), written from its
' callers in EposComms. Orders and bookings the master lists for the tills: kiosk and in-store
' orders, the waiting list, Steltronic orders and PlayLink bookings.

Public Class cKioskOrders

    ''' <summary>
    ''' One kiosk order. TrackInfoReply is both a line of the GetKioskOrders reply and the
    ''' UpdateKioskOrder job data; DecodeTrackInfoReply reads it.
    ''' </summary>
    Public Class cKioskOrdersRec

        Public m_szKioskOrderRef As String = String.Empty
        Public m_szKioskID As String = String.Empty
        Public m_iStatus As Integer

        ''' <summary>
        ''' 3 fields separated by Chr(31): order ref, kiosk ID, status.
        ''' </summary>
        Public ReadOnly Property TrackInfoReply() As String
            Get
                Return cRecordText.RecJoin(ChrW(31), m_szKioskOrderRef, m_szKioskID, m_iStatus)
            End Get
        End Property

        Public Sub DecodeTrackInfoReply(ByVal szData As String)
            Dim arrFields() As String = cRecordText.RecSplit(szData, ChrW(31))
            m_szKioskOrderRef = cUtilities.StringtoString(cRecordText.RecField(arrFields, 0))
            m_szKioskID = cUtilities.StringtoString(cRecordText.RecField(arrFields, 1))
            m_iStatus = cUtilities.StringToInt(cRecordText.RecField(arrFields, 2))
        End Sub

    End Class

End Class

Public Class cInstoreOrders

    ''' <summary>
    ''' One in-store order. TrackInfoReply is both a line of the GetInStoreOrders reply and the
    ''' UpdateInStoreOrder job data; DecodeTrackInfoReply reads it.
    ''' </summary>
    Public Class cInStoreOrdersRec

        Public m_szOrderRef As String = String.Empty

        ''' <summary>
        ''' 1 field: order ref.
        ''' </summary>
        Public ReadOnly Property TrackInfoReply() As String
            Get
                Return cRecordText.RecJoin(ChrW(31), m_szOrderRef)
            End Get
        End Property

        Public Sub DecodeTrackInfoReply(ByVal szData As String)
            Dim arrFields() As String = cRecordText.RecSplit(szData, ChrW(31))
            m_szOrderRef = cUtilities.StringtoString(cRecordText.RecField(arrFields, 0))
        End Sub

    End Class

End Class

Public Class cWaitingList

    ''' <summary>
    ''' One party on the waiting list. TrackInfoReply is both a line of the GetWaitingList reply and
    ''' the UpdateWaitingList job data; DecodeTrackInfoReply reads it.
    ''' </summary>
    Public Class cWaitingListRec

        Public Enum eSMSStatus As Integer
            eNone = 0
            eSent = 1
            eDelivered = 2
            eFailed = 3
        End Enum

        Public m_szGUID As String = String.Empty
        Public m_iAreaNo As Integer
        Public m_eSMSStatus As eSMSStatus

        ''' <summary>
        ''' 3 fields separated by Chr(31): GUID, area, SMS status.
        ''' </summary>
        Public ReadOnly Property TrackInfoReply() As String
            Get
                Return cRecordText.RecJoin(ChrW(31), m_szGUID, m_iAreaNo, m_eSMSStatus)
            End Get
        End Property

        Public Sub DecodeTrackInfoReply(ByVal szData As String)
            Dim arrFields() As String = cRecordText.RecSplit(szData, ChrW(31))
            m_szGUID = cUtilities.StringtoString(cRecordText.RecField(arrFields, 0))
            m_iAreaNo = cUtilities.StringToInt(cRecordText.RecField(arrFields, 1))
            m_eSMSStatus = CType(cUtilities.StringToInt(cRecordText.RecField(arrFields, 2)), eSMSStatus)
        End Sub

    End Class

End Class

Public Class cSteltronicOrdersHead

    ''' <summary>
    ''' The head of one Steltronic order (GetSteltronicOrders). TrackInfoReply /
    ''' DecodeTrackInfoReply.
    ''' </summary>
    Public Class cSteltronicOrdersHeadRec

        Public Enum eStatusCode As Integer
            eNone = 0
            eNew = 1
            eSent = 2
            eCompleted = 3
            eCancelled = 4
        End Enum

        Public m_szOrderNo As String = String.Empty
        Public m_lOffset As Long
        Public m_eLineType As cSteltronicOrdersDet.cSteltronicOrdersDetRec.eLineType
        Public m_eStatusCode As eStatusCode

        ''' <summary>
        ''' 4 fields separated by Chr(31): order number, offset, line type, status code.
        ''' </summary>
        Public ReadOnly Property TrackInfoReply() As String
            Get
                Return cRecordText.RecJoin(ChrW(31), m_szOrderNo, m_lOffset, m_eLineType, m_eStatusCode)
            End Get
        End Property

        Public Sub DecodeTrackInfoReply(ByVal szData As String)
            Dim arrFields() As String = cRecordText.RecSplit(szData, ChrW(31))
            m_szOrderNo = cUtilities.StringtoString(cRecordText.RecField(arrFields, 0))
            m_lOffset = cUtilities.StringToLong(cRecordText.RecField(arrFields, 1))
            m_eLineType = CType(cUtilities.StringToInt(cRecordText.RecField(arrFields, 2)), cSteltronicOrdersDet.cSteltronicOrdersDetRec.eLineType)
            m_eStatusCode = CType(cUtilities.StringToInt(cRecordText.RecField(arrFields, 3)), eStatusCode)
        End Sub

    End Class

End Class

Public Class cSteltronicOrdersDet

    ''' <summary>
    ''' A line of a Steltronic order; only its line type is used (as the GetSteltronicOrders filter).
    ''' </summary>
    Public Class cSteltronicOrdersDetRec
        Public Enum eLineType As Integer
            eNone = 0
            eProduct = 1
            eGame = 2
        End Enum
    End Class

End Class

Public Class cPlayLinkBookingsHead

    Public Enum eStatus As Integer
        eNone = 0
        eBooked = 1
        eCheckedIn = 2
        eCancelled = 3
    End Enum

    ''' <summary>
    ''' One PlayLink booking. TrackInfoReply is a line of the GetPlayLinkCheckins reply; SendString,
    ''' the UpdatePlayLinkRecord job data, has the same layout, so DecodeTrackInfoReply reads both.
    ''' </summary>
    Public Class cPlayLinkBookingsHeadRec

        Public m_lDataBaseID As Long
        Public m_eStatus As eStatus
        ''' <summary>Set by the client to the till the booking was listed by; not encoded.</summary>
        Public m_objOnEcr As cECRRec

        ''' <summary>
        ''' 2 fields separated by Chr(31): database ID, status.
        ''' </summary>
        Public ReadOnly Property TrackInfoReply() As String
            Get
                Return cRecordText.RecJoin(ChrW(31), m_lDataBaseID, m_eStatus)
            End Get
        End Property

        Public ReadOnly Property SendString() As String
            Get
                Return TrackInfoReply
            End Get
        End Property

        Public Sub DecodeTrackInfoReply(ByVal szData As String)
            Dim arrFields() As String = cRecordText.RecSplit(szData, ChrW(31))
            m_lDataBaseID = cUtilities.StringToLong(cRecordText.RecField(arrFields, 0))
            m_eStatus = CType(cUtilities.StringToInt(cRecordText.RecField(arrFields, 1)), eStatus)
        End Sub

    End Class

End Class
