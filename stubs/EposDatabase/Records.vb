' Part of the stand-in for the maker's EposDatabase library (which cannot be had), written from its
' callers in EposComms. Till records and small types: receipts, reservations, number controls,
' reports, sales totals, image types, dates and a small in-memory recordset.

''' <summary>
''' One saved receipt as the master lists it (GetReceiptsList). SendString / DecodeString.
''' </summary>
Public Class cReceiptHistoryRec

    Public m_szTransGUID As String = String.Empty
    Public m_lTransPos As Long
    Public m_lTransNo As Long
    Public m_iTerminalNo As Integer
    Public m_lClerkID As Long
    Public m_eTrackType As cTransaction.eTrackType
    Public m_lTrackOffset As Long
    Public m_dSaleTotal As Double
    Public m_dDiscount As Double
    Public m_lMainMediaNo As Long
    Public m_dtDate As Date
    Public m_szTrackName As String = String.Empty
    Public m_szFileName As String = String.Empty
    Public m_lFileLen As Long
    Public m_bAdjusted As Boolean
    ''' <summary>Set by the client to the till it got the record from; not encoded.</summary>
    Public m_iGotFromTerminal As Integer

    ''' <summary>
    ''' 15 fields separated by Chr(31): GUID, trans position, trans number, terminal, clerk, track
    ''' type, track offset, sale total, discount, main media, date-time, track name, receipt file
    ''' name, file length, adjusted.
    ''' </summary>
    Public ReadOnly Property SendString() As String
        Get
            Return cRecordText.RecJoin(ChrW(31), m_szTransGUID, m_lTransPos, m_lTransNo, m_iTerminalNo, m_lClerkID,
                                       m_eTrackType, m_lTrackOffset, m_dSaleTotal, m_dDiscount, m_lMainMediaNo,
                                       m_dtDate, m_szTrackName, m_szFileName, m_lFileLen, m_bAdjusted)
        End Get
    End Property

    Public Sub DecodeString(ByVal szData As String)
        Dim arrFields() As String = cRecordText.RecSplit(szData, ChrW(31))
        m_szTransGUID = cUtilities.StringtoString(cRecordText.RecField(arrFields, 0))
        m_lTransPos = cUtilities.StringToLong(cRecordText.RecField(arrFields, 1))
        m_lTransNo = cUtilities.StringToLong(cRecordText.RecField(arrFields, 2))
        m_iTerminalNo = cUtilities.StringToInt(cRecordText.RecField(arrFields, 3))
        m_lClerkID = cUtilities.StringToLong(cRecordText.RecField(arrFields, 4))
        m_eTrackType = CType(cUtilities.StringToInt(cRecordText.RecField(arrFields, 5)), cTransaction.eTrackType)
        m_lTrackOffset = cUtilities.StringToLong(cRecordText.RecField(arrFields, 6))
        m_dSaleTotal = cUtilities.StringToDouble(cRecordText.RecField(arrFields, 7))
        m_dDiscount = cUtilities.StringToDouble(cRecordText.RecField(arrFields, 8))
        m_lMainMediaNo = cUtilities.StringToLong(cRecordText.RecField(arrFields, 9))
        m_dtDate = cRecordText.RecToDate(cRecordText.RecField(arrFields, 10))
        m_szTrackName = cUtilities.StringtoString(cRecordText.RecField(arrFields, 11))
        m_szFileName = cUtilities.StringtoString(cRecordText.RecField(arrFields, 12))
        m_lFileLen = cUtilities.StringToLong(cRecordText.RecField(arrFields, 13))
        m_bAdjusted = cUtilities.StringToBool(cRecordText.RecField(arrFields, 14))
    End Sub

End Class

''' <summary>
''' One table reservation. ReplyString (sent by the client to update) and DecodeString (reading the
''' master's GetReservations reply) share one layout.
''' </summary>
Public Class cReservationRec

    Public Enum eStatus As Integer
        eNone = 0
        eBooked = 1
        eArrived = 2
        eCancelled = 3
    End Enum

    Public m_lDataBaseID As Long
    Public m_lTableNo As Long
    Public m_eStatus As eStatus

    ''' <summary>
    ''' 3 fields separated by Chr(31): database ID, table, status.
    ''' </summary>
    Public ReadOnly Property ReplyString() As String
        Get
            Return cRecordText.RecJoin(ChrW(31), m_lDataBaseID, m_lTableNo, m_eStatus)
        End Get
    End Property

    Public Sub DecodeString(ByVal szData As String)
        Dim arrFields() As String = cRecordText.RecSplit(szData, ChrW(31))
        m_lDataBaseID = cUtilities.StringToLong(cRecordText.RecField(arrFields, 0))
        m_lTableNo = cUtilities.StringToLong(cRecordText.RecField(arrFields, 1))
        m_eStatus = CType(cUtilities.StringToInt(cRecordText.RecField(arrFields, 2)), eStatus)
    End Sub

End Class

''' <summary>
''' The master's number controls (NextOrderNo sends the kind of number wanted).
''' </summary>
Public Class cControl
    Public Enum ControlTypes As Integer
        eNone = 0
        eBillNo = 1
        eTicketNo = 2
        eOrderNo = 3
    End Enum
End Class

''' <summary>
''' The reports the sales totals and back-office jobs ask for, by number.
''' </summary>
Public Class cReportTotals
    Public Enum eNumReports As Integer
        eNone = 0
        eFixedTotals = 1
        ePluSales = 2
        eDepartmentSales = 3
        eClerkSales = 4
        eHourlySales = 5
        eMediaTotals = 6
        eCashDeclaration = 7
    End Enum
End Class

Public Class cSalesHistory

    ''' <summary>
    ''' The figures of one sales total (GetSalesTotals). TcpSendString(separator) and
    ''' DecodeTcpSendString(separator, data) share one layout; the client uses Chr(4).
    ''' </summary>
    Public Class GetSalesResult

        Public m_bError As Boolean
        Public m_szError As String = String.Empty
        Public m_dQty As Double
        Public m_dValue As Double
        Public m_lCount As Long

        ''' <summary>
        ''' 3 fields separated by chSeparator: quantity, value, count. The error fields are not
        ''' encoded (the reply carries them in its own fields).
        ''' </summary>
        Public Function TcpSendString(ByVal chSeparator As Char) As String
            Return cRecordText.RecJoin(chSeparator, m_dQty, m_dValue, m_lCount)
        End Function

        Public Sub DecodeTcpSendString(ByVal chSeparator As Char, ByVal szData As String)
            Dim arrFields() As String = cRecordText.RecSplit(szData, chSeparator)
            m_dQty = cUtilities.StringToDouble(cRecordText.RecField(arrFields, 0))
            m_dValue = cUtilities.StringToDouble(cRecordText.RecField(arrFields, 1))
            m_lCount = cUtilities.StringToLong(cRecordText.RecField(arrFields, 2))
        End Sub

    End Class

End Class

''' <summary>
''' The kinds of image a till keeps, each in its own folder.
''' </summary>
Public Class cImages
    Public Enum eImageType As Integer
        enKeyboardImages = 0
        enPluNotesImages = 1
        enBiometricTemplate = 2
        enTablePlanImages = 3
        enScreenSaver = 4
        enRearDisplay = 5
        enPrinterLogo = 6
        enReceiptImages = 7
        enKioskImages = 8
        enKioskScreenSaver = 9
        enAutoUpgrade = 10
    End Enum
End Class

''' <summary>
''' Builds a date from its parts.
''' </summary>
Public Class cDateClass

    Private m_iDay As Integer
    Private m_iMonth As Integer
    Private m_iYear As Integer
    Private m_iHour As Integer
    Private m_iMinute As Integer
    Private m_iSecond As Integer

    Public Property Day() As Integer
        Get
            Return m_iDay
        End Get
        Set(ByVal value As Integer)
            m_iDay = value
        End Set
    End Property

    Public Property Month() As Integer
        Get
            Return m_iMonth
        End Get
        Set(ByVal value As Integer)
            m_iMonth = value
        End Set
    End Property

    Public Property Year() As Integer
        Get
            Return m_iYear
        End Get
        Set(ByVal value As Integer)
            m_iYear = value
        End Set
    End Property

    Public Property Hour() As Integer
        Get
            Return m_iHour
        End Get
        Set(ByVal value As Integer)
            m_iHour = value
        End Set
    End Property

    Public Property Minute() As Integer
        Get
            Return m_iMinute
        End Get
        Set(ByVal value As Integer)
            m_iMinute = value
        End Set
    End Property

    Public Property Second() As Integer
        Get
            Return m_iSecond
        End Get
        Set(ByVal value As Integer)
            m_iSecond = value
        End Set
    End Property

    ''' <summary>
    ''' The date of the parts; parts that make no date (day 0, month 13 ...) give Date.MinValue.
    ''' </summary>
    Public Function MakeDate() As Date
        Try
            Return New Date(m_iYear, m_iMonth, m_iDay, m_iHour, m_iMinute, m_iSecond)
        Catch ex As ArgumentOutOfRangeException
            Return Date.MinValue
        End Try
    End Function

End Class

''' <summary>
''' A small in-memory recordset: rows of named fields (names compared without case) and a current
''' row. AddNew appends a row and makes it current; Fields reads or writes the current row.
''' </summary>
Public Class cRecordset

    Private m_arrRows As New List(Of Dictionary(Of String, Object))
    Private m_iPosition As Integer

    Public Sub AddNew()
        m_arrRows.Add(New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase))
        m_iPosition = m_arrRows.Count - 1
    End Sub

    ''' <summary>
    ''' The value of a field of the current row; Nothing when the field or the row is missing.
    ''' Setting needs a current row.
    ''' </summary>
    Public Property Fields(ByVal szName As String) As Object
        Get
            If EOF Then Return Nothing
            Dim objValue As Object = Nothing
            If m_arrRows(m_iPosition).TryGetValue(szName, objValue) Then Return objValue
            Return Nothing
        End Get
        Set(ByVal value As Object)
            If EOF Then Throw New InvalidOperationException("No Current Row")
            m_arrRows(m_iPosition)(szName) = value
        End Set
    End Property

    Public ReadOnly Property EOF() As Boolean
        Get
            Return m_iPosition >= m_arrRows.Count
        End Get
    End Property

End Class
