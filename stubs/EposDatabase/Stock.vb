' Part of the stand-in for the maker's EposDatabase library (which cannot be had), written from its
' callers in EposComms. Stock: PLU stock balances (the balance engine, its balance records and the
' opening balances) and the wastage book.

Imports System.IO

Public Class cPluStockQtyBalance

    ''' <summary>
    ''' The opening balance of one PLU on one business day (a record of the
    ''' GetAdvancedPLUStockOpeningBalances reply, whose records are separated by Chr(31)).
    ''' TCPSendString / DecodeTCPSendString.
    ''' </summary>
    Public Class cPluStockQtyBalanceRec

        ' The reply joins records with Chr(31), so the fields use Chr(29).
        Private Const FIELD_SEP As Char = ChrW(29)

        Public m_lPLUNo As Long
        Public m_dtBusDate As Date
        Public m_dOpeningBalance As Double

        Public Sub New()
            m_dtBusDate = Date.MinValue
        End Sub

        ''' <summary>
        ''' 3 fields separated by Chr(29): PLU number, business date, opening balance.
        ''' </summary>
        Public ReadOnly Property TCPSendString() As String
            Get
                Return cRecordText.RecJoin(FIELD_SEP, m_lPLUNo, m_dtBusDate, m_dOpeningBalance)
            End Get
        End Property

        Public Sub DecodeTCPSendString(ByVal szData As String)
            Dim arrFields() As String = cRecordText.RecSplit(szData, FIELD_SEP)
            m_lPLUNo = cUtilities.StringToLong(cRecordText.RecField(arrFields, 0))
            m_dtBusDate = cRecordText.RecToDate(cRecordText.RecField(arrFields, 1))
            m_dOpeningBalance = cUtilities.StringToDouble(cRecordText.RecField(arrFields, 2))
        End Sub

        ''' <summary>
        ''' Reads the current row of objRecordset: fields PLUNo, BusDate and OpeningBalance.
        ''' </summary>
        Public Sub InitFromDataBase(ByVal objRecordset As cRecordset)
            If objRecordset Is Nothing OrElse objRecordset.EOF Then Exit Sub
            m_lPLUNo = cRecordText.RecObjToLong(objRecordset.Fields("PLUNo"))
            m_dtBusDate = cRecordText.RecObjToDate(objRecordset.Fields("BusDate"))
            m_dOpeningBalance = cRecordText.RecObjToDouble(objRecordset.Fields("OpeningBalance"))
        End Sub

    End Class

    ''' <summary>
    ''' Keeps a stock balance per PLU in a plain file in the app folder (PluStockBalances.txt, one
    ''' cBalanceRec a line in its TCPSendString form). It remembers the last app folder given to
    ''' SaveChange, which MakeBalance and UpdateApiState use.
    ''' </summary>
    Public Class cEngine

        Private Const BALANCE_FILE As String = "PluStockBalances.txt"

        ' The item types of cTCPClient2.cSetAdvancedPLUStockQtyData.ePLUItemType.
        Private Const TYPE_ADJUSTMENT As Integer = 1
        Private Const TYPE_WASTAGE As Integer = 2
        Private Const TYPE_SALE As Integer = 3
        Private Const TYPE_RESET As Integer = 4
        Private Const TYPE_STOCK_ARRIVED As Integer = 5

        Private Shared ReadOnly m_objLock As New Object
        Private Shared m_szAppPath As String = String.Empty

        ''' <summary>
        ''' One PLU's stock for its business day: the balance carried in (m_dPrevBalance) and the
        ''' day's movements. m_dBalance is the stock on hand, which the engine keeps equal to
        ''' TotalBalance. TCPSendString / DecodeTCPSendString; the client splits a reply of several
        ''' on Chr(3).
        ''' </summary>
        Public Class cBalanceRec

            Public Enum eNotifyApiState As Integer
                eNone = 0
                eRestock = 1
                eOutOfStock = 2
            End Enum

            Public m_bError As Boolean
            Public m_szError As String = String.Empty
            Public m_lPLUNo As Long
            Public m_dBalance As Double
            Public m_eNotifyApiState As eNotifyApiState
            Public m_dtBusDate As Date
            Public m_dPrevBalance As Double
            Public m_dMade As Double
            Public m_dAdjustments As Double
            Public m_dSold As Double
            Public m_dWasted As Double
            Public m_dtLastProduction As Date
            Public m_dLastProductionQty As Double

            ''' <summary>
            ''' The balance worked out from its parts: carried in + made + adjustments - sold -
            ''' wasted.
            ''' </summary>
            Public ReadOnly Property TotalBalance() As Double
                Get
                    Return m_dPrevBalance + m_dMade + m_dAdjustments - m_dSold - m_dWasted
                End Get
            End Property

            ''' <summary>
            ''' 13 fields separated by Chr(31): error flag, error text, PLU number, balance, notify
            ''' state, business date, previous balance, made, adjustments, sold, wasted, last
            ''' production date-time, last production quantity.
            ''' </summary>
            Public ReadOnly Property TCPSendString() As String
                Get
                    Return cRecordText.RecJoin(ChrW(31), m_bError, m_szError, m_lPLUNo, m_dBalance, m_eNotifyApiState,
                                               m_dtBusDate, m_dPrevBalance, m_dMade, m_dAdjustments, m_dSold, m_dWasted,
                                               m_dtLastProduction, m_dLastProductionQty)
                End Get
            End Property

            Public Sub DecodeTCPSendString(ByVal szData As String)
                Dim arrFields() As String = cRecordText.RecSplit(szData, ChrW(31))
                m_bError = cUtilities.StringToBool(cRecordText.RecField(arrFields, 0))
                m_szError = cUtilities.StringtoString(cRecordText.RecField(arrFields, 1))
                m_lPLUNo = cUtilities.StringToLong(cRecordText.RecField(arrFields, 2))
                m_dBalance = cUtilities.StringToDouble(cRecordText.RecField(arrFields, 3))
                m_eNotifyApiState = CType(cUtilities.StringToInt(cRecordText.RecField(arrFields, 4)), eNotifyApiState)
                m_dtBusDate = cRecordText.RecToDate(cRecordText.RecField(arrFields, 5))
                m_dPrevBalance = cUtilities.StringToDouble(cRecordText.RecField(arrFields, 6))
                m_dMade = cUtilities.StringToDouble(cRecordText.RecField(arrFields, 7))
                m_dAdjustments = cUtilities.StringToDouble(cRecordText.RecField(arrFields, 8))
                m_dSold = cUtilities.StringToDouble(cRecordText.RecField(arrFields, 9))
                m_dWasted = cUtilities.StringToDouble(cRecordText.RecField(arrFields, 10))
                m_dtLastProduction = cRecordText.RecToDate(cRecordText.RecField(arrFields, 11))
                m_dLastProductionQty = cUtilities.StringToDouble(cRecordText.RecField(arrFields, 12))
            End Sub

            ''' <summary>
            ''' Starts a new business day when dtDay is later than the record's: the stock on hand
            ''' becomes the balance carried in and the day's movements start from 0.
            ''' </summary>
            Friend Sub RollToDay(ByVal dtDay As Date)
                If m_dtBusDate = Date.MinValue Then
                    m_dtBusDate = dtDay
                ElseIf dtDay > m_dtBusDate Then
                    m_dPrevBalance = TotalBalance
                    m_dMade = 0
                    m_dAdjustments = 0
                    m_dSold = 0
                    m_dWasted = 0
                    m_dtBusDate = dtDay
                End If
                m_dBalance = TotalBalance
            End Sub

        End Class

        ''' <summary>
        ''' Applies one stock change to the PLU's balance and stores it. By item type: 1 adjustment
        ''' adds dQty (negative to take off); 2 wastage and 3 sale take dQty off (a negative sale is
        ''' a refund); 4 reset sets the stock on hand to dQty (a stock count: the day starts again
        ''' from it; a count dated before the PLU's day only sets that day's opening balance); 5
        ''' stock arrived adds dQty as made and records it as the last production. A change dated
        ''' on a later day first carries the balance into that day. lReasonCode and lStockBufferQty
        ''' are not kept. Returns the new balance with its stored notify state, or a record with
        ''' m_bError set.
        ''' </summary>
        Public Shared Function SaveChange(ByVal szAppPath As String, ByVal eType As Integer, ByVal dtDateTime As Date, ByVal lPLUNo As Long, ByVal dQty As Double, ByVal lReasonCode As Long, ByVal lStockBufferQty As Long) As cBalanceRec
            SyncLock m_objLock
                If Not String.IsNullOrEmpty(szAppPath) Then m_szAppPath = szAppPath

                Dim szError As String = String.Empty
                Dim objAll As Dictionary(Of Long, cBalanceRec) = LoadBalances(szError)
                If objAll Is Nothing Then Return ErrorRec(lPLUNo, szError)

                If eType < TYPE_ADJUSTMENT OrElse eType > TYPE_STOCK_ARRIVED Then
                    Return ErrorRec(lPLUNo, "Unknown Stock Item Type " & eType)
                End If

                Dim objRec As cBalanceRec = Nothing
                If Not objAll.TryGetValue(lPLUNo, objRec) Then
                    objRec = New cBalanceRec
                    objRec.m_lPLUNo = lPLUNo
                    objAll.Add(lPLUNo, objRec)
                End If

                If eType = TYPE_RESET Then
                    ' A count dated before the PLU's day sets only that day's opening balance.
                    If dtDateTime.Date >= objRec.m_dtBusDate Then
                        objRec.m_dtBusDate = dtDateTime.Date
                        objRec.m_dMade = 0
                        objRec.m_dAdjustments = 0
                        objRec.m_dSold = 0
                        objRec.m_dWasted = 0
                    End If
                    objRec.m_dPrevBalance = dQty
                Else
                    objRec.RollToDay(dtDateTime.Date)
                    Select Case eType
                        Case TYPE_ADJUSTMENT
                            objRec.m_dAdjustments += dQty
                        Case TYPE_WASTAGE
                            objRec.m_dWasted += dQty
                        Case TYPE_SALE
                            objRec.m_dSold += dQty
                        Case TYPE_STOCK_ARRIVED
                            objRec.m_dMade += dQty
                            objRec.m_dtLastProduction = dtDateTime
                            objRec.m_dLastProductionQty = dQty
                    End Select
                End If

                objRec.m_dBalance = objRec.TotalBalance

                If Not SaveBalances(objAll, szError) Then Return ErrorRec(lPLUNo, szError)
                Return objRec
            End SyncLock
        End Function

        ''' <summary>
        ''' The stored balance of the PLU (a zero balance if it has none yet), from the app folder
        ''' last given to SaveChange.
        ''' </summary>
        Public Shared Function MakeBalance(ByVal lPLUNo As Long) As cBalanceRec
            SyncLock m_objLock
                Dim szError As String = String.Empty
                Dim objAll As Dictionary(Of Long, cBalanceRec) = LoadBalances(szError)
                If objAll Is Nothing Then Return ErrorRec(lPLUNo, szError)

                Dim objRec As cBalanceRec = Nothing
                If objAll.TryGetValue(lPLUNo, objRec) Then Return objRec

                objRec = New cBalanceRec
                objRec.m_lPLUNo = lPLUNo
                Return objRec
            End SyncLock
        End Function

        ''' <summary>
        ''' Every stored balance, from szAppPath (remembered as SaveChange remembers it); Nothing,
        ''' with szError, when they cannot be read.
        ''' </summary>
        Public Shared Function GetBalances(ByVal szAppPath As String, ByRef szError As String) As List(Of cBalanceRec)
            SyncLock m_objLock
                If Not String.IsNullOrEmpty(szAppPath) Then m_szAppPath = szAppPath
                Dim objAll As Dictionary(Of Long, cBalanceRec) = LoadBalances(szError)
                If objAll Is Nothing Then Return Nothing
                Return New List(Of cBalanceRec)(objAll.Values)
            End SyncLock
        End Function

        ''' <summary>
        ''' Stores the notify state of the PLU (the last out-of-stock or restock notice raised).
        ''' </summary>
        Public Shared Sub UpdateApiState(ByVal lPLUNo As Long, ByVal eState As cBalanceRec.eNotifyApiState)
            SyncLock m_objLock
                Dim szError As String = String.Empty
                Dim objAll As Dictionary(Of Long, cBalanceRec) = LoadBalances(szError)
                If objAll Is Nothing Then
                    cLog.Log(m_szAppPath, cLog.eLogType.Exceptions, "UpdateApiState PLU " & lPLUNo & ": " & szError)
                    Exit Sub
                End If

                Dim objRec As cBalanceRec = Nothing
                If Not objAll.TryGetValue(lPLUNo, objRec) Then
                    objRec = New cBalanceRec
                    objRec.m_lPLUNo = lPLUNo
                    objAll.Add(lPLUNo, objRec)
                End If
                objRec.m_eNotifyApiState = eState

                If Not SaveBalances(objAll, szError) Then
                    cLog.Log(m_szAppPath, cLog.eLogType.Exceptions, "UpdateApiState PLU " & lPLUNo & ": " & szError)
                End If
            End SyncLock
        End Sub

        Private Shared Function ErrorRec(ByVal lPLUNo As Long, ByVal szError As String) As cBalanceRec
            Dim objRec As New cBalanceRec
            objRec.m_lPLUNo = lPLUNo
            objRec.m_bError = True
            objRec.m_szError = szError
            Return objRec
        End Function

        Private Shared Function BalanceFileName() As String
            Return Path.Combine(m_szAppPath, BALANCE_FILE)
        End Function

        ' Nothing (with szError) when there is no app folder yet or the file cannot be read.
        Private Shared Function LoadBalances(ByRef szError As String) As Dictionary(Of Long, cBalanceRec)
            If String.IsNullOrEmpty(m_szAppPath) Then
                szError = "No App Folder Given For Stock Balances"
                Return Nothing
            End If
            Dim objAll As New Dictionary(Of Long, cBalanceRec)
            Try
                Dim szFile As String = BalanceFileName()
                If File.Exists(szFile) Then
                    For Each szLine As String In File.ReadAllLines(szFile)
                        If szLine.Length > 0 Then
                            Dim objRec As New cBalanceRec
                            objRec.DecodeTCPSendString(szLine)
                            objAll(objRec.m_lPLUNo) = objRec
                        End If
                    Next
                End If
                Return objAll
            Catch ex As Exception
                szError = "Cannot Read Stock Balances: " & ex.Message
                Return Nothing
            End Try
        End Function

        Private Shared Function SaveBalances(ByVal objAll As Dictionary(Of Long, cBalanceRec), ByRef szError As String) As Boolean
            Try
                Dim arrLines As New List(Of String)
                For Each objRec As cBalanceRec In objAll.Values
                    arrLines.Add(objRec.TCPSendString)
                Next
                File.WriteAllLines(BalanceFileName(), arrLines)
                Return True
            Catch ex As Exception
                szError = "Cannot Write Stock Balances: " & ex.Message
                Return False
            End Try
        End Function

    End Class

End Class

Public Class cWastageBookHead

    ''' <summary>
    ''' One entry of the wastage book (GetWastageBook). TrackInfoReply / DecodeTrackInfoReply.
    ''' </summary>
    Public Class cWastageBookHeadRec

        Public m_lDataBaseID As Long

        ''' <summary>
        ''' 1 field: database ID.
        ''' </summary>
        Public ReadOnly Property TrackInfoReply() As String
            Get
                Return cRecordText.RecJoin(ChrW(31), m_lDataBaseID)
            End Get
        End Property

        Public Sub DecodeTrackInfoReply(ByVal szData As String)
            Dim arrFields() As String = cRecordText.RecSplit(szData, ChrW(31))
            m_lDataBaseID = cUtilities.StringToLong(cRecordText.RecField(arrFields, 0))
        End Sub

    End Class

End Class
