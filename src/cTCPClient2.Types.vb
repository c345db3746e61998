' Defines the status enums, structures and result classes that cTCPClient2 uses to report on
' requests to the master and other terminals. Most of the types only hold fields that the caller
' fills in and reads back. Two classes also handle their own text encoding, with Chr(31)
' separating the fields. cGetAdvancedPLUOpeningBalances turns a Chr(31) list into an array of
' balance records that grows as records are added. cGetAdvancedPLUStockQtyResult writes its fields
' in a fixed order and reads them back by position, so its encoder and decoder must keep the same
' order.
Imports System.Net.Sockets
Imports System.Runtime.CompilerServices
Imports System.Windows.Forms

Imports EposDatabase.cUtilities

Imports EposDatabase

Partial Public Class cTCPClient2
#Region "Constants"
    ''' <summary>
    ''' Delegate types that pair a target control with the value to apply to it; any method bound to
    ''' one must match its parameter list exactly.
    ''' </summary>
    Private Delegate Sub DelegateUpdateControlText(ByVal objControl As Control, ByVal szText As String)
    Private Delegate Sub DelegateUpdateProgressBar(ByVal objControl As ProgressBar, ByVal iVal As Int32)

#End Region

#Region "Enumeration Types"


    ''' <summary>
    ''' OFFLine is member 0, so a MasterStatus that has not been assigned reads as OFFLine.
    ''' </summary>
    Public Enum eMasterStatus As Integer
        OFFLine
        OK
        BackupIsMaster
        NotMasterTerminal
    End Enum



    Public Enum eIRCJobTypes
        UNKNOWN
        LOGON
    End Enum

    ''' <summary>
    ''' TrackOK is member 0, so a new TrackResult reports success until eReturn is set explicitly.
    ''' </summary>
    Public Enum eNumTrackResultReturnCodes
        TrackOK
        CommsError
        MultiEntrys
        TrackNotOnMaster
        DeSerialError
    End Enum

#End Region

#Region "Structures"
    Public Structure MasterStatus
        'Collection of data returned from a call to checkofflinestatus
        Public eReturn As eMasterStatus
        Public iBackupEcr As Integer

    End Structure

    Public Structure Return_Result
        'set when a call to GetFileFromMaster or GetFileFromTrading is made
        'szFileName contains the temp local copy of the file.
        Public szError As String
        Public eStatus As cTCPDataBuffer2.enumStatusTypes
        Public szFileName As String
    End Structure

    ''' <summary>
    ''' Being a Structure, each assignment or event argument copies the value, and its string fields
    ''' start as Nothing rather than empty.
    ''' </summary>
    Public Structure TrackResult
        'A structure based on the events send to the calling
        'object from GetNumTrackFileLarge
        'When the event hanles in the calling object recieves this 
        'structure it picks off the required information.
        Public eReturn As eNumTrackResultReturnCodes
        Public LockedOnEcr As Int32
        Public LockedToClerk As Int64
        Public szFileName As String
        Public lFileSize As Int64
        Public szError As String
        Public objTrans As EposDatabase.cTransaction
        Public bHasASuspendedSale As Boolean
        Public bNewTransCreated As Boolean
        Public TrackLockedToClerk As Int64
        Public lItemsOnTrack As Int64
        Public EFTLockedOnECR As Int64
        Public bLocalTrack As Boolean
        Public szSentToKPs As String
        Public szSentToKVs As String
        Public eTrackType As EposDatabase.cTransaction.eTrackType
        Public lTrackOffset As Int64
        Public TrackDescription As String
    End Structure

    Partial Public Class cGetAdvancedPLUOpeningBalances
        ''' <summary>
        ''' Appends to m_arrItems without clearing it, so decoding twice gives the records of both
        ''' calls; null, empty and blank-between-separator records are skipped, e.g. "a" Chr(31)
        ''' Chr(31) "b" Chr(31) adds two records.
        ''' </summary>
        Public Sub DecodeTcpSendString(ByVal szdata As String)
            If (szdata Is Nothing) Then
                Exit Sub
            End If

            If (szdata.Length = 0) Then
                Exit Sub
            End If

            For Each rec As String In szdata.Split(Chr(31))
                If (rec Is Nothing) Then Continue For
                If (rec.Length = 0) Then Continue For

                Dim objRec As New EposDatabase.cPluStockQtyBalance.cPluStockQtyBalanceRec
                objRec.DecodeTCPSendString(rec)
                ' With no array yet, iIndex is 0 and ReDim makes a one-element array; otherwise
                ' the new upper bound equals the old length, e.g. 3 items give bound 3 and so 4
                ' slots.
                Dim iIndex As Integer = If(m_arrItems Is Nothing, 0, m_arrItems.Length)
                ReDim Preserve m_arrItems(iIndex)
                m_arrItems(iIndex) = objRec
            Next
        End Sub

        ''' <summary>
        ''' Grows m_arrItems by one slot as in DecodeTcpSendString and fills the new record from rst
        ''' through InitFromDataBase; rst is not moved here.
        ''' </summary>
        Public Sub AddRec(ByVal rst As EposDatabase.cRecordset)
            Dim iIndex As Integer = If(m_arrItems Is Nothing, 0, m_arrItems.Length)
            ReDim Preserve m_arrItems(iIndex)
            m_arrItems(iIndex) = New EposDatabase.cPluStockQtyBalance.cPluStockQtyBalanceRec
            m_arrItems(iIndex).InitFromDataBase(rst)
        End Sub
    End Class

    Public Class cGetAdvancedPLUStockQtyResult
        Public Sub New()
        End Sub
        Public m_bError As Boolean
        Public m_szError As String = String.Empty
        Public m_dtLastProductionDate As DateTime
        Public m_lLastProductionID As Long
        Public m_dLastProductionQty As Double
        Public m_dQuantityMade As Double
        Public m_dTotalAdjustments As Double
        Public m_dTotalSold As Double
        Public m_dTotalWasted As Double
        Public m_dBalance As Double
        Public m_dPrevBalance As Double
        ''' <summary>
        ''' Sums the previous and current balances before converting to Decimal, e.g. 2.5 + 10 gives
        ''' 12.5; CDec throws OverflowException if the Double sum is outside the Decimal range.
        ''' </summary>
        Public ReadOnly Property TotalBalance() As Decimal
            Get
                Return CDec(m_dPrevBalance + m_dBalance)
            End Get
        End Property

        ''' <summary>
        ''' Field positions are 0 error flag, 1 error text, 2 to 7 date parts, 8 production ID, 9 to
        ''' 15 quantities, matching the Select Case in DecodeTCPReplyData. Every field, including
        ''' the last, is followed by Chr(31), so a split yields 17 parts with an empty final one.
        ''' Error text containing Chr(31) would shift every later field.
        ''' </summary>
        Public Function TcpReplyData() As String
            TcpReplyData = String.Empty

            ' Concatenating a Boolean gives "True" or "False", which StringToBool reads back.
            TcpReplyData += (m_bError & Chr(31))
            TcpReplyData += (m_szError & Chr(31))
            ' The date goes out as six separate integers, day first, instead of one formatted
            ' string; the decoder rebuilds it from the same six positions.
            TcpReplyData += (m_dtLastProductionDate.Day & Chr(31))
            TcpReplyData += (m_dtLastProductionDate.Month & Chr(31))
            TcpReplyData += (m_dtLastProductionDate.Year & Chr(31))
            TcpReplyData += (m_dtLastProductionDate.Hour & Chr(31))
            TcpReplyData += (m_dtLastProductionDate.Minute & Chr(31))
            TcpReplyData += (m_dtLastProductionDate.Second & Chr(31))

            TcpReplyData += (m_lLastProductionID & Chr(31))
            TcpReplyData += (m_dLastProductionQty & Chr(31))

            TcpReplyData += (m_dQuantityMade & Chr(31))
            TcpReplyData += (m_dTotalAdjustments & Chr(31))
            TcpReplyData += (m_dTotalSold & Chr(31))
            TcpReplyData += (m_dTotalWasted & Chr(31))
            TcpReplyData += (m_dBalance & Chr(31))
            TcpReplyData += (m_dPrevBalance & Chr(31))

        End Function

        Public Sub DecodeTCPReplyData(ByVal szData As String)

            Dim arrData() As String = Split(szData, Chr(31))

            Dim iDay As Integer, iMonth As Integer, iYear As Integer, iHour As Integer, iMinute As Integer, iSecond As Integer
            Dim i As Integer
            For i = 0 To arrData.Length - 1
                ' An empty or missing field leaves the member at its current value, so a blank
                ' error text keeps m_szError as it was.
                If (arrData(i) Is Nothing) Then Continue For
                If (arrData(i).Length = 0) Then Continue For
                ' The array index alone decides the field, so a reply with fewer parts simply
                ' leaves the remaining members untouched.
                Select Case i
                    Case 0
                        m_bError = StringToBool(arrData(i))
                    Case 1
                        m_szError = StringtoString(arrData(i))
                    Case 2
                        iDay = StringToInt(arrData(i))
                    Case 3
                        iMonth = StringToInt(arrData(i))
                    Case 4
                        iYear = StringToInt(arrData(i))
                    Case 5
                        iHour = StringToInt(arrData(i))
                    Case 6
                        iMinute = StringToInt(arrData(i))
                    Case 7
                        iSecond = StringToInt(arrData(i))
                        ' The date is rebuilt only when the seconds field (index 7) is present and
                        ' non-empty; if it is blank, m_dtLastProductionDate is not changed even
                        ' when day, month and year arrived.
                        m_dtLastProductionDate = MakeDate(iDay, iMonth, iYear, iHour, iMinute, iSecond)
                    Case 8
                        m_lLastProductionID = StringToLong(arrData(i))
                    Case 9
                        m_dLastProductionQty = StringToDouble(arrData(i))
                    Case 10
                        m_dQuantityMade = StringToDouble(arrData(i))
                    Case 11
                        m_dTotalAdjustments = StringToDouble(arrData(i))
                    Case 12
                        m_dTotalSold = StringToDouble(arrData(i))
                    Case 13
                        m_dTotalWasted = StringToDouble(arrData(i))
                    Case 14
                        m_dBalance = StringToDouble(arrData(i))
                    Case 15
                        m_dPrevBalance = StringToDouble(arrData(i))
                End Select
            Next
           

        End Sub
    End Class

    Public Class cUpdatePlayLinkRecordResult
        Public Sub New()
        End Sub
        Public m_bError As Boolean
        Public m_szError As String = String.Empty

    End Class

    Public Class cGetTracksResult
        Public Sub New()
        End Sub
        Public m_bError As Boolean
        Public m_szError As String
        ''' <summary>
        ''' Stays Nothing until a caller assigns a collection, so readers must check it before use.
        ''' </summary>
        Public m_CollTracks As Collection = Nothing
    End Class

    Public Class cGetReceiptsListResult
        Public Sub New()
        End Sub
        Public m_bError As Boolean
        Public m_szError As String = String.Empty
        ''' <summary>
        ''' Each instance gets its own Collection and Hashtable, so results are never shared between
        ''' instances.
        ''' </summary>
        Public m_arrResults As New Collection
        Public m_arrGotKeys As New Hashtable

    End Class

    Public Class cChangeTransactionGUIDResult
        Public Sub New()
        End Sub
        Public m_bError As Boolean
        Public m_szError As String = String.Empty
        Public m_bLocal As Boolean
        Public m_bCancel As Boolean

    End Class

    ''' <summary>
    ''' Unlike the other result classes, this one leaves m_szError as Nothing rather than
    ''' String.Empty.
    ''' </summary>
    Public Class cGetTrackForBillPrintResult
        Public m_bError As Boolean
        Public m_szError As String
        Public m_objTrans As cTransaction
        Public m_lBytesExpected As Long
    End Class

    Public Class cGetKioskTransactionResult
        Public Sub New()
        End Sub
        Public m_bError As Boolean
        Public m_szError As String = String.Empty
        Public m_objTransaction As cTransaction
    End Class

    Public Class cGetInstoreTransactionResult
        Public Sub New()
        End Sub
        Public m_bError As Boolean
        Public m_szError As String = String.Empty
        Public m_objTransaction As cTransaction
    End Class

    ''' <summary>
    ''' Only eNotAvailable is pinned to 0; the rest follow as 1 to 4 in declaration order, so
    ''' reordering them changes their numeric values.
    ''' </summary>
    Public Enum eComPortStatus
        eNotAvailable = 0
        ePrinterNotReady
        eOpenOK
        eRemoteTerminalNotInIRC
        eInvalidPortNumber
    End Enum

    Public Enum eTALogonType
        UNKNOWN
        Auto
        LogOn
        LogOff
    End Enum

    Public Enum eTABreakType
        UNKNOWN
        Auto
        BreakIn
        BreakOut
    End Enum

    Public Class cInitTerminalResult
        Public Sub New()
        End Sub
        Public m_bError As Boolean
        Public m_szError As String = String.Empty
    End Class

    Public Class cSaveReceiptResult
        Public Sub New()
        End Sub
        ''' <summary>
        ''' m_bSent defaults to False, and m_lFileLen defaults to 0 until it is set.
        ''' </summary>
        Public m_bSent As Boolean
        Public m_lFileLen As Long
        Public m_szError As String = String.Empty
    End Class

#End Region

End Class
