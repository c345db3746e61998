' Defines the private socket wrapper cTcp that cTCPClient2 uses for its connection, together with
' the result and payload classes that travel over that connection as delimited text. On cTcp,
' Connect must succeed before ReadBytes or WriteBytes are useful, because both act on the socket
' that Connect creates and Close discards. The payload classes come in matched pairs: DataString
' or TCPSendString builds the text, and DecodePacket or DecodeTCPSendString parses it back. The
' separators are Chr(2) between fields, Chr(10) between lines, commas inside a stock event, and
' Chr(31) between records. cSetAdvancedPLUStockQtyData collects stock events, either one at a time
' or by decoding, and SaveData then applies them to the stored balances under a lock shared by
' every instance.
Option Strict Off
Option Explicit On

Imports EposDatabase
Imports System.IO
Imports System.Net
Imports System.Net.Sockets

Partial Public Class cTCPClient2
    ''' <summary>
    ''' Owns at most one IPv4 TCP socket at a time; Connect replaces it and Close sets it to
    ''' Nothing, so every member checks for Nothing or catches the exception.
    ''' </summary>
    Private Class cTcp

        Private m_objSocket As Sockets.Socket
        ''' <summary>
        ''' Used for both the receive and send buffer sizes in SetSocketOptions; set to 60000 in
        ''' New.
        ''' </summary>
        Private m_lRecieveBuffLen As Integer
        ''' <summary>
        ''' Kept only so ReConnect can dial the same port again, since the socket's remote end point
        ''' supplies the address.
        ''' </summary>
        Private m_iPort As Integer
        ''' <summary>
        ''' Set only on a successful Connect and not cleared by Close, so it still holds the last
        ''' good address after a disconnect.
        ''' </summary>
        Private m_szConnectedIP As String
        Private m_szConnectError As String

        Public ReadOnly Property ConnectError() As String
            Get
                ConnectError = m_szConnectError
                ' Never returns Nothing, so callers can test Length or concatenate it directly.
                If ConnectError Is Nothing Then ConnectError = String.Empty
            End Get
        End Property
        Public ReadOnly Property ConnectedIP() As String
            Get
                ConnectedIP = m_szConnectedIP
            End Get
        End Property

        ''' <summary>
        ''' Works only while the socket object still exists: after Close, including the Close done
        ''' by a failed Connect or a failed WriteBytes, it returns False. It passes a timeout of 0,
        ''' which Connect turns into its 4-second default.
        ''' </summary>
        Public Function ReConnect() As Boolean
            If m_objSocket Is Nothing Then
                ReConnect = False
            ElseIf m_objSocket.RemoteEndPoint Is Nothing Then
                ReConnect = False
            Else
                Dim szIP As String = String.Empty
                szIP = CType(m_objSocket.RemoteEndPoint, System.Net.IPEndPoint).Address.ToString()
                If szIP.Length > 0 Then
                    ' Connect closes the current socket first, which is why the address is read
                    ' out into szIP beforehand.
                    ReConnect = Connect(szIP, m_iPort, 0)
                Else
                    ReConnect = False
                End If
            End If

        End Function
        ''' <summary>
        ''' Returns the byte count from Socket.Receive: 0 when the peer has shut down, and -1 on any
        ''' exception. That includes the 5000 ms receive timeout set in SetSocketOptions and a call
        ''' made with no socket.
        ''' </summary>
        Public Function ReadBytes(ByRef arrRecieveByteBuffer() As Byte) As Integer
            ReadBytes = 0
            Try
                ReadBytes = m_objSocket.Receive(arrRecieveByteBuffer, 0, arrRecieveByteBuffer.Length, SocketFlags.None)
            Catch ex As Exception
                ReadBytes = -1
            End Try
        End Function
        ''' <summary>
        ''' Returns True only when Send reports the whole array sent. A partial send returns False
        ''' but keeps the socket open.
        ''' </summary>
        Public Function WriteBytes(ByVal arrData() As Byte) As Boolean
            Dim lDataSent As Integer = 0


            If m_objSocket IsNot Nothing Then
                Try
                    lDataSent = m_objSocket.Send(arrData, 0, arrData.Length, SocketFlags.None)
                Catch ex As Exception
                    lDataSent = -1

                End Try
            End If

            ' An exception closes the connection, and the function then falls through with its
            ' default value of False. With no socket, lDataSent stays 0, so a non-empty array also
            ' gives False.
            If lDataSent = -1 Then
                Me.Close()
            ElseIf lDataSent = arrData.Length Then
                WriteBytes = True
            Else
                WriteBytes = False
            End If
        End Function

        ''' <summary>
        ''' Any failure to apply an option is swallowed, so a connection that is already open is
        ''' still reported as successful.
        ''' </summary>
        Private Sub SetSocketOptions(ByRef objSocket As System.Net.Sockets.Socket)
            Try
                objSocket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReceiveBuffer, m_lRecieveBuffLen)
                objSocket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReceiveTimeout, 5000)
                objSocket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.SendTimeout, 5000)
                objSocket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.SendBuffer, m_lRecieveBuffLen)

            Catch ex As Exception

            End Try
        End Sub
        ''' <summary>
        ''' Clears the last error, closes any previous socket, opens a new one and lets
        ''' cTCPTimeoutConnect perform the bounded connect. It then decides success from Connected
        ''' rather than from a return value. On any failure the socket is closed and ConnectError
        ''' holds the reason.
        ''' </summary>
        Public Function Connect(ByVal szIP As String, ByVal iPort As Integer, ByVal iTimeOutSeconds As Integer) As Boolean


            Dim objTcpConnect As cTCPTimeoutConnect


            m_szConnectError = String.Empty


            ' For example, 0 or a negative value becomes 4 seconds.
            If iTimeOutSeconds < 1 Then iTimeOutSeconds = 4

            ' Stored before the address is validated, so even a rejected call changes the port
            ' that ReConnect will use.
            m_iPort = iPort

            ' An empty or Nothing address fails without touching the existing socket or setting
            ' ConnectError.
            If szIP Is Nothing OrElse szIP.Length = 0 Then
                Connect = False
            Else
                If m_objSocket IsNot Nothing Then Close()

                'Create socket
                Try
                    m_objSocket = New Sockets.Socket(AddressFamily.InterNetwork, SocketType.Stream, Sockets.ProtocolType.Tcp)

                Catch ex As Exception
                    m_szConnectError = "Failed To Create Socket: " & ex.Message
                    m_objSocket = Nothing
                End Try

                If m_objSocket IsNot Nothing Then
                    objTcpConnect = New cTCPTimeoutConnect(m_objSocket, iTimeOutSeconds, szIP, iPort)
                    objTcpConnect.Connect()
                    ' Socket options are applied only after the connect has completed, and only on
                    ' success.
                    If Me.Connected Then
                        SetSocketOptions(m_objSocket)
                        m_szConnectedIP = szIP
                        Connect = True
                        Exit Function
                    Else
                        m_szConnectError = objTcpConnect.ErrorMsg
                    End If

                End If

                ' Reached both when socket creation failed and when the connect did not complete,
                ' so the wrapper ends with no socket in either case.
                Close()
                Connect = False


            End If


        End Function

        ''' <summary>
        ''' Number of bytes already received and readable without blocking. Returns 0 when there is
        ''' no socket or the query throws.
        ''' </summary>
        Public ReadOnly Property Available() As Integer
            Get
                Available = 0
                If m_objSocket Is Nothing Then Exit Property
                Try
                    Available = m_objSocket.Available
                Catch ex As Exception
                    Available = 0
                End Try
            End Get
        End Property

        ''' <summary>
        ''' Socket.Connected reflects the state as of the last socket operation, so a peer that has
        ''' gone away may still read as True until a send or receive fails.
        ''' </summary>
        Public ReadOnly Property Connected() As Boolean
            Get
                Connected = False
                If m_objSocket Is Nothing Then Exit Property
                Try
                    Connected = m_objSocket.Connected
                Catch ex As Exception
                    Connected = False
                End Try

            End Get
        End Property
        ''' <summary>
        ''' Calling it with no socket does nothing, so it can be called repeatedly. Shutdown is
        ''' attempted only while connected, and errors from Shutdown and Close are ignored so the
        ''' reference is always cleared.
        ''' </summary>
        Public Sub Close()


            If m_objSocket Is Nothing Then Exit Sub

            If Me.Connected Then
                Try
                    m_objSocket.Shutdown(SocketShutdown.Both)
                Catch ex As Exception

                End Try
            End If


            Try
                m_objSocket.Close()
            Catch ex As Exception

            End Try
            m_objSocket = Nothing
        End Sub
        Public Sub New()

            m_objSocket = Nothing
            m_lRecieveBuffLen = 60000
            m_szConnectedIP = String.Empty
            m_szConnectError = String.Empty
        End Sub

    End Class


    Partial Public Class cPostToRoomResult


        ''' <summary>
        ''' Treats m_szErrorDesc as a run of 16-character fixed-width fields and returns them as
        ''' folio items only when one field is a lone "?". For example, a 48-character text with
        ''' fields "?", "AROOM SERVICE" and "BBAR" gives two folios, numbered 1 and 2. Returns
        ''' Nothing when m_bError is False, the text is shorter than 2 characters, no "?" field
        ''' exists, or no other field is left.
        ''' </summary>
        Public Function GetFolios() As cExternalDeviceRoomComms.cPostToRoomResult.cFolioResult()
            'used for the Islander only to get the folios items
            Dim objFolio As cExternalDeviceRoomComms.cPostToRoomResult.cFolioResult = Nothing
            Dim arrRet() As cExternalDeviceRoomComms.cPostToRoomResult.cFolioResult = Nothing
            Dim bQues As Boolean = False
            Dim iCharPos As Integer
            Dim iLen As Integer
            Dim aryResults As ArrayList
            Dim szItem As String

            Dim lGuestNo As Integer


            If m_bError = False OrElse m_szErrorDesc.Length <= 1 Then Return Nothing

            iCharPos = 1
            aryResults = New ArrayList
            szItem = String.Empty
            ' A trailing piece shorter than 16 characters never reaches iCharPos = 16, so it is
            ' dropped.
            For Each szChar In m_szErrorDesc
                szItem = szItem & szChar
                If iCharPos = 16 Then
                    ' Trimmed fields that end up blank are skipped, and the "?" marker itself is
                    ' not kept as an item.
                    szItem = Trim(szItem)
                    If szItem.Length > 0 Then
                        If szItem = "?" Then
                            bQues = True
                        Else
                            aryResults.Add(szItem)
                        End If
                    End If
                    szItem = String.Empty
                    iCharPos = 1
                Else
                    iCharPos = iCharPos + 1
                End If

            Next

            If bQues Then
                'this is a list of folio items we need to parse
                lGuestNo = 1
                For Each objObject In aryResults
                    szItem = objObject
                    objFolio = New cExternalDeviceRoomComms.cPostToRoomResult.cFolioResult
                    objFolio.m_iGuestNo = lGuestNo
                    ' The description drops the field's first character, while m_szItemData keeps
                    ' the whole trimmed field.
                    objFolio.m_szDesc = Mid(szItem, 2)
                    objFolio.m_szItemData = szItem

                    iLen = 0
                    If arrRet Is Nothing Then
                        ' The array grows by one element per item, so its order matches the order
                        ' of the fields in the text.
                        ReDim arrRet(iLen)
                    Else
                        iLen = arrRet.Length()
                        ReDim Preserve arrRet(iLen)
                    End If
                    arrRet(iLen) = objFolio
                    lGuestNo = lGuestNo + 1
                Next
            End If


            Return arrRet


        End Function


        Public ReadOnly Property DataString() As String
            Get
                ' The Boolean concatenates as its text form, for example "True", followed by
                ' Chr(2), the description, Chr(2) and the reference. DecodePacket reads back the
                ' same three positions.
                DataString = m_bError & Chr(2) & m_szErrorDesc & Chr(2) & m_szReference
            End Get
        End Property

        Public Sub DecodePacket(ByVal szData As String)
            Dim szArr() As String

            ' Fields are matched by position. Missing trailing fields leave the current values
            ' unchanged, and any fields beyond the third are ignored.
            szArr = szData.Split(Chr(2))


            For i As Integer = 0 To szArr.Length - 1
                Select Case i
                    Case 0
                        m_bError = StringToBool(szArr(i))
                    Case 1
                        m_szErrorDesc = StringtoString(szArr(i))
                    Case 2
                        m_szReference = StringtoString(szArr(i))
                End Select
            Next

        End Sub

    End Class


    Public Class cRoomInfoResult

        Public m_szRoomNo As String
        Public m_lBookingNo As Long
        ''' <summary>
        ''' Grown one element at a time by AddGuest; it stays Nothing until the first guest is
        ''' added.
        ''' </summary>
        Public m_arrGuestInfo() As cExternalDeviceRoomComms.cRoomResult.cRoomGuest
        Public m_szErrorDesc As String
        Public m_bError As Boolean

        Public Sub New()
            m_szRoomNo = String.Empty
            m_szErrorDesc = String.Empty
            m_bError = False
        End Sub
        ''' <summary>
        ''' Appends to the end, keeping guests in the order they were decoded or added.
        ''' </summary>
        Public Sub AddGuest(ByVal objGuest As cExternalDeviceRoomComms.cRoomResult.cRoomGuest)
            Dim iLen As Integer
            iLen = 0
            If m_arrGuestInfo Is Nothing Then
                ReDim m_arrGuestInfo(iLen)
            Else
                iLen = m_arrGuestInfo.Length
                ReDim Preserve m_arrGuestInfo(iLen)
            End If

            m_arrGuestInfo(iLen) = objGuest

        End Sub
        Public ReadOnly Property GuestCount() As Integer
            Get
                If m_arrGuestInfo Is Nothing Then
                    GuestCount = 0
                Else
                    GuestCount = m_arrGuestInfo.Length
                End If
            End Get
        End Property

        Public ReadOnly Property DataString() As String
            Get
                Dim szRet As String

                szRet = String.Empty
                ' Header line: "H", room number, booking number, error text, guest count and error
                ' flag, joined by Chr(2) and ended by Chr(10). One guest SendString follows for
                ' each guest.
                szRet = szRet & "H" & Chr(2) & m_szRoomNo & Chr(2) & m_lBookingNo & Chr(2) & m_szErrorDesc & Chr(2) & Me.GuestCount & Chr(2) & m_bError & Chr(10)

                If m_arrGuestInfo Is Nothing = False Then
                    For Each Item As cExternalDeviceRoomComms.cRoomResult.cRoomGuest In m_arrGuestInfo
                        szRet = szRet & Item.SendString

                    Next
                End If
                Return szRet
            End Get
        End Property

        ''' <summary>
        ''' Splits on Chr(10) and dispatches on the first letter of each line, upper-cased so "h"
        ''' and "d" also match. Lines of one character or fewer are skipped, and lines with any
        ''' other letter are ignored.
        ''' </summary>
        Public Sub DecodePacket(ByVal szData As String)
            Dim szItems() As String
            Dim arrValues() As String
            Dim objGuest As cExternalDeviceRoomComms.cRoomResult.cRoomGuest
            Dim szItem As String

            szItem = String.Empty
            szItems = szData.Split(Chr(10))
            For Each szLine As String In szItems
                If szLine Is Nothing = False AndAlso szLine.Length > 1 Then
                    Select Case Mid(szLine, 1, 1).ToUpper
                        Case "H"
                            arrValues = szLine.Split(Chr(2))
                            For i As Integer = 0 To arrValues.Length - 1
                                szItem = arrValues(i)
                                Select Case i
                                    ' Field 4, the guest count, is not read back, because
                                    ' GuestCount is derived from the "D" lines that are actually
                                    ' added.
                                    Case 0 'ignore first
                                    Case 1 : Me.m_szRoomNo = szItem
                                    ' CLng throws if this field is not numeric, and CBool below
                                    ' does the same for the flag.
                                    Case 2 : Me.m_lBookingNo = CLng(szItem)
                                    Case 3 : Me.m_szErrorDesc = szItem
                                    Case 5 : Me.m_bError = CBool(szItem)
                                End Select

                            Next
                        ' Each guest line is appended, so decoding into an object that already has
                        ' guests adds to them rather than replacing them.
                        Case "D"
                            objGuest = New cExternalDeviceRoomComms.cRoomResult.cRoomGuest
                            objGuest.DecodeSendString(szLine)
                            Me.AddGuest(objGuest)
                    End Select
                End If
            Next

        End Sub

    End Class

    Public Class cStoreTrackResult
        Public Enum eNumErrorCodes As Integer
            eError = 0
            eOK = 1
            eTrackChangedSinceLastStore = 2
        End Enum


        Public m_eErrorCode As eNumErrorCodes
        Public m_szError As String
        Public m_lLongData As Long
        Public m_bAutoRetry As Boolean
        Public Sub New()
            ' Starts as eOK rather than eError, which is the enum's zero value.
            m_eErrorCode = eNumErrorCodes.eOK
            m_szError = String.Empty
            m_lLongData = 0
        End Sub
    End Class

    Public Class cCashDecRequiredResult
        Public m_eCommsStatus As cTCPDataBuffer2.enumStatusTypes
        Public m_dSalesTotal As Double
        Public m_dCashDecTotal As Double
        Public m_bCashDecRequired As Boolean
        Public m_objEcrRec As cECRRec
    End Class
    ''' <summary>
    ''' Like the till-record classes that follow, it pairs an error flag and message with a terminal
    ''' number and an array of records, and it has no behaviour of its own.
    ''' </summary>
    Public Class cWasteageTillRec
        Public m_bError As Boolean
        Public m_szError As String
        Public m_iTerminalNo As Integer
        Public m_arrRecords() As cWastageBookHead.cWastageBookHeadRec
    End Class
    Public Class cWaitingListTillRec
        Public m_bError As Boolean
        Public m_szError As String
        Public m_iTerminalNo As Integer
        Public m_arrRecords() As cWaitingList.cWaitingListRec
    End Class
    Public Class cPlayLinkCheckinRec
        Public m_bError As Boolean
        Public m_szError As String
        Public m_iTerminalNo As Integer

        Public m_eStatus As cPlayLinkBookingsHead.eStatus
        Public m_arrRecords() As cPlayLinkBookingsHead.cPlayLinkBookingsHeadRec
    End Class
    Public Class cSteltronicOrdersTillRec
        Public m_bError As Boolean
        Public m_szError As String
        Public m_iTerminalNo As Integer
        Public m_arrRecords() As cSteltronicOrdersHead.cSteltronicOrdersHeadRec
    End Class
    Public Class cKioskOrdersTillRec
        Public m_bError As Boolean
        Public m_szError As String
        Public m_iTerminalNo As Integer
        Public m_arrRecords() As cKioskOrders.cKioskOrdersRec
    End Class
    Public Class cInStoreOrdersTillRec
        Public m_bError As Boolean
        Public m_szError As String
        Public m_iTerminalNo As Integer
        Public m_arrRecords() As cInstoreOrders.cInStoreOrdersRec
    End Class

    Public Class cUpdateKioskOrderResult
        Public m_bError As Boolean
        ''' <summary>
        ''' Starts empty rather than Nothing, unlike the till-record classes above, so Length can be
        ''' read without a null check.
        ''' </summary>
        Public m_szError As String = String.Empty
        Public m_iTerminalNo As Integer
    End Class
    Public Class cUpdateInStoreOrderResult
        Public m_bError As Boolean
        Public m_szError As String = String.Empty
        Public m_iTerminalNo As Integer
    End Class
    Public Class cRemoveWaitingListResult
        Public m_bError As Boolean
        Public m_szError As String
        Public m_iTerminalNo As Integer
        Public m_bDeleted As Boolean
        Public m_arrRecords() As cTCPClient2.cRemoveWaitingListResult
    End Class
    Public Class cGetRandomCodesResult
        Public m_bError As Boolean
        Public m_szError As String = String.Empty
        Public m_arrCodes() As String
    End Class

    Public Class cSetAdvancedPLUStockQtyData
        Public Class cAdvancePLUStockItem
            Public m_dtDateTime As Date
            Public m_eType As ePLUItemType
            Public m_lPLUNo As Long
            Public m_lStockBufferQty As Long
            Public m_dQty As Double
            Public m_lReasonCode As Long
            ''' <summary>
            ''' Builds 11 comma-separated fields ended by Chr(31): day, month, year, hour, minute
            ''' and second, then type, PLU number, quantity, reason code and buffer quantity. The
            ''' position order must match DecodeTCPSendString below.
            ''' </summary>
            Public Function TCPSendString() As String

                Dim sb As System.Text.StringBuilder

                sb = New System.Text.StringBuilder

                sb.Append(m_dtDateTime.Day & ",")
                sb.Append(m_dtDateTime.Month & ",")
                sb.Append(m_dtDateTime.Year & ",")
                sb.Append(m_dtDateTime.Hour & ",")
                sb.Append(m_dtDateTime.Minute & ",")
                sb.Append(m_dtDateTime.Second & ",")
                sb.Append(m_eType & ",")
                sb.Append(m_lPLUNo & ",")
                ' The invariant culture always writes a decimal point, so a culture that uses a
                ' decimal comma cannot add an extra comma field.
                sb.Append(m_dQty.ToString(Globalization.CultureInfo.InvariantCulture) & ",")
                sb.Append(m_lReasonCode & ",")
                sb.Append(m_lStockBufferQty)

                sb.Append(Chr(31))
                Return sb.ToString

            End Function

            ''' <summary>
            ''' Fields are read by position. Empty fields are skipped and leave their member
            ''' unchanged.
            ''' </summary>
            Public Sub DecodeTCPSendString(ByVal szVal As String)
                If szVal Is Nothing OrElse szVal.Length <= 0 Then Exit Sub

                Dim szVals() As String
                Dim dtClass As cDateClass

                szVals = szVal.Split(",")
                dtClass = New cDateClass

                For i As Integer = 0 To szVals.Length - 1
                    If szVals(i).Length > 0 Then
                        Select Case i
                            Case 0 : dtClass.Day = StringToInt(szVals(i))
                            Case 1 : dtClass.Month = StringToInt(szVals(i))
                            Case 2 : dtClass.Year = StringToInt(szVals(i))
                            Case 3 : dtClass.Hour = StringToInt(szVals(i))
                            Case 4 : dtClass.Minute = StringToInt(szVals(i))
                            ' The date is built only when field 5 is present and non-empty, so a
                            ' shorter string leaves m_dtDateTime at its default.
                            Case 5 : dtClass.Second = StringToInt(szVals(i)) : m_dtDateTime = dtClass.MakeDate

                            Case 6 : m_eType = CType(StringToInt(szVals(i)), cTCPClient2.cSetAdvancedPLUStockQtyData.ePLUItemType)
                            Case 7 : m_lPLUNo = StringToLong(szVals(i))
                            Case 8 : m_dQty = StringToDouble(szVals(i))
                            Case 9 : m_lReasonCode = StringToLong(szVals(i))


                            Case 10 : m_lStockBufferQty = StringToLong(szVals(i))
                            Case Else
                        End Select
                    End If
                Next

            End Sub
        End Class

        Public m_arrItems() As cAdvancePLUStockItem
        ''' <summary>
        ''' Shared by every instance, so all SaveData calls in the process apply their balance
        ''' changes one at a time.
        ''' </summary>
        Private Shared m_objBalanceLock As New Object()

        ''' <summary>
        ''' Saves each item as a balance change, except arrivals of stock. It works out whether the
        ''' API should be told about an out-of-stock or restock change and returns the resulting
        ''' balance records in item order.
        ''' </summary>
        Public Function SaveData(ByVal szAppPath As String) As ArrayList
            Dim objChange As cPluStockQtyBalance.cEngine.cBalanceRec
            Dim arrRet As ArrayList
            Dim eNotifyApiState As cPluStockQtyBalance.cEngine.cBalanceRec.eNotifyApiState


            arrRet = New ArrayList


            SyncLock m_objBalanceLock
                ' This exit inside the lock returns Nothing rather than the empty list created
                ' above.
                If HasData = False Then Exit Function

                For Each objItem As cAdvancePLUStockItem In m_arrItems
                    objChange = Nothing
                    Select Case objItem.m_eType
                        Case ePLUItemType.eSale
                            objChange = cPluStockQtyBalance.cEngine.SaveChange(szAppPath, objItem.m_eType, objItem.m_dtDateTime, objItem.m_lPLUNo, objItem.m_dQty, objItem.m_lReasonCode, objItem.m_lStockBufferQty)
                        Case ePLUItemType.ePluStockArrived
                            'don't record, handled via main till calc
                        Case Else
                            objChange = cPluStockQtyBalance.cEngine.SaveChange(szAppPath, objItem.m_eType, objItem.m_dtDateTime, objItem.m_lPLUNo, objItem.m_dQty, objItem.m_lReasonCode, objItem.m_lStockBufferQty)
                    End Select


                    If objChange Is Nothing Then
                        ' Arrivals of stock, or a SaveChange that returned Nothing, still yield a
                        ' record for the current balance, so every item can appear in the result.
                        objChange = cPluStockQtyBalance.cEngine.MakeBalance(objItem.m_lPLUNo)
                    End If

                    If objChange Is Nothing = False Then

                        'Added for API
                        eNotifyApiState = 0
                        ' With a buffer of 0 no notification is raised. For example, with a buffer
                        ' of 5, a balance of 3 and a stored state of 0 or 1, the result is
                        ' eOutOfStock; a later balance of 8 with a stored state of 0 or 2 gives
                        ' eRestock.
                        If objItem.m_lStockBufferQty > 0 Then
                            If (objChange.m_dBalance <= objItem.m_lStockBufferQty And (objChange.m_eNotifyApiState = 0 Or objChange.m_eNotifyApiState = 1)) Then
                                eNotifyApiState = cPluStockQtyBalance.cEngine.cBalanceRec.eNotifyApiState.eOutOfStock
                            End If
                            If (objChange.m_dBalance > objItem.m_lStockBufferQty And (objChange.m_eNotifyApiState = 0 OrElse objChange.m_eNotifyApiState = 2)) Then  '1 means it's not yet out of stock, 2 means it's out of stock
                                eNotifyApiState = cPluStockQtyBalance.cEngine.cBalanceRec.eNotifyApiState.eRestock
                            End If
                        End If

                        ' The record is overwritten with the computed state even when it is 0, but
                        ' UpdateApiState is called only for a real change.
                        objChange.m_eNotifyApiState = eNotifyApiState
                        If eNotifyApiState <> 0 Then
                            cPluStockQtyBalance.cEngine.UpdateApiState(objChange.m_lPLUNo, eNotifyApiState)
                        End If
                        'this is called TCPClient2.SetAdvancedPLUStockQty for updating balance but not updating FixedSales Only for Advanced PLU.
                        cLog.Log(szAppPath, cLog.eLogType.eTillAPIXML, "SaveData NewBalance PLU: " & objChange.m_lPLUNo & " New Bal: " & objChange.TotalBalance)
                        arrRet.Add(objChange)
                    End If

                Next
            End SyncLock


            Return arrRet
        End Function

        ''' <summary>
        ''' True as soon as any item has the eReset type.
        ''' </summary>
        Public ReadOnly Property HasReset() As Boolean
            Get
                If m_arrItems Is Nothing Then Return False

                For Each objItem As cAdvancePLUStockItem In m_arrItems
                    If objItem.m_eType = ePLUItemType.eReset Then Return True
                Next

                Return False
            End Get

        End Property
        ''' <summary>
        ''' True whenever the array exists, even if it has no elements; Reset or a fresh instance
        ''' makes it False.
        ''' </summary>
        Public ReadOnly Property HasData() As Boolean
            Get
                If m_arrItems Is Nothing Then Return False
                Return True
            End Get

        End Property
        Public Sub Reset()
            If m_arrItems Is Nothing Then Exit Sub
            m_arrItems = Nothing
        End Sub
        ''' <summary>
        ''' Appends one event to the end of m_arrItems, so the order of items follows the order of
        ''' calls.
        ''' </summary>
        Public Sub AddItem(ByVal eTYpe As ePLUItemType, ByVal dtDateTime As Date, ByVal lPLUNo As Long, ByVal dQty As Double, ByVal lReasonCode As Long, ByVal lStockBufferQty As Long)


            Dim iLen As Integer

            iLen = 0
            If m_arrItems Is Nothing Then
                ReDim m_arrItems(iLen)
            Else
                iLen = m_arrItems.Length
                ReDim Preserve m_arrItems(iLen)
            End If

            m_arrItems(iLen) = New cAdvancePLUStockItem
            m_arrItems(iLen).m_lReasonCode = lReasonCode
            m_arrItems(iLen).m_dtDateTime = dtDateTime
            m_arrItems(iLen).m_dQty = dQty
            m_arrItems(iLen).m_eType = eTYpe
            m_arrItems(iLen).m_lPLUNo = lPLUNo
            m_arrItems(iLen).m_lStockBufferQty = lStockBufferQty

        End Sub

        Public Function TCPSendString() As String
            Dim szRet As String

            szRet = ""
            If m_arrItems IsNot Nothing Then
                'events string all seperated with Chr(31)
                For Each objItem As cAdvancePLUStockItem In m_arrItems
                    ' Each item already ends with Chr(31), so plain concatenation yields the full
                    ' list, and the result is empty when there are no items.
                    szRet = szRet & objItem.TCPSendString
                Next
            End If
            Return szRet
        End Function

        'we have the idea that a till may goes off line, we may be using stock 
        'and then the till tris to send us its events, we may need to process them over 
        'several sends
        Public Sub DecodeTCPSendString(ByVal szVal As String)
            Dim szItems() As String
            Dim objItem As cAdvancePLUStockItem
            If szVal Is Nothing OrElse szVal.Length <= 0 Then Exit Sub

            ' Splitting leaves an empty last piece after the final Chr(31), and the length check
            ' below discards it.
            szItems = szVal.Split(Chr(31))
            If szItems Is Nothing OrElse szItems.Length <= 0 Then Exit Sub


            For Each szItem In szItems
                If szItem IsNot Nothing AndAlso szItem.Length > 0 Then
                    objItem = New cAdvancePLUStockItem
                    objItem.DecodeTCPSendString(szItem)
                    ' Items whose type field is missing, empty or 0 decode as eNone and are
                    ' dropped. The others are appended after any items already held, so several
                    ' sends add up.
                    If objItem.m_eType <> ePLUItemType.eNone Then
                        Me.AddItem(objItem.m_eType, objItem.m_dtDateTime, objItem.m_lPLUNo, objItem.m_dQty, objItem.m_lReasonCode, objItem.m_lStockBufferQty)
                    End If
                End If
            Next
        End Sub

        ''' <summary>
        ''' The numeric values are what travel in field 6 of each event, so changing them changes
        ''' the wire format.
        ''' </summary>
        Public Enum ePLUItemType As Integer
            eNone = 0
            eAdjustment = 1
            eWastage = 2
            eSale = 3
            eReset = 4
            ePluStockArrived = 5

        End Enum
    End Class

    Partial Public Class cGetAdvancedPLUOpeningBalances
        Public m_bError As Boolean
        Public m_szError As String = String.Empty
        Public m_arrItems() As cPluStockQtyBalance.cPluStockQtyBalanceRec
        Public ReadOnly Property TcpReplyData() As String
            Get
                Dim szRet As String

                szRet = ""
                If m_arrItems Is Nothing = False AndAlso m_arrItems.Length > 0 Then

                    For Each objItem As cPluStockQtyBalance.cPluStockQtyBalanceRec In m_arrItems
                        ' Chr(31) is placed only between records, unlike
                        ' cSetAdvancedPLUStockQtyData.TCPSendString, where each item ends with its
                        ' own separator.
                        If szRet.Length > 0 Then szRet = szRet & Chr(31)
                        szRet = szRet & objItem.TCPSendString
                    Next
                End If

                Return szRet
            End Get

        End Property
    End Class
End Class
