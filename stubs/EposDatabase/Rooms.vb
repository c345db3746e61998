' Part of the stand-in for the maker's EposDatabase library (which cannot be had), written from its
' callers in EposComms. Hotel rooms: the rooms-interface settings, the data of a posting to a room
' and the records of the hotel-system link (its guests and folio lines). cExternalDeviceRoomComms
' also stands in for the hotel system (an outside program) the master's rooms interface talks to.
Imports System.IO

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

    ''' <summary>
    ''' 4 fields separated by Chr(31): room number, guest number, folio, amount.
    ''' </summary>
    Public ReadOnly Property DataString() As String
        Get
            Return cRecordText.RecJoin(ChrW(31), m_szRoomNo, m_iGuestNo, m_szFolio, m_dAmount)
        End Get
    End Property

    Public Sub DecodeDataString(ByVal szData As String)
        Dim arrFields() As String = cRecordText.RecSplit(szData, ChrW(31))
        m_szRoomNo = cUtilities.StringtoString(cRecordText.RecField(arrFields, 0))
        m_iGuestNo = cUtilities.StringToInt(cRecordText.RecField(arrFields, 1))
        m_szFolio = cUtilities.StringtoString(cRecordText.RecField(arrFields, 2))
        m_dAmount = cUtilities.StringToDouble(cRecordText.RecField(arrFields, 3))
    End Sub

End Class

''' <summary>
''' The link to the hotel system, with a stand-in hotel system behind it. It answers room enquiries
''' from Rooms.txt in the app folder, one guest a line: Room,BookingNo,Folio,CanCharge(1/0),
''' CreditLimit,GuestName ("#" starts a comment); a room's guests are numbered from 1 in the order of
''' their lines. A posting names the guest by folio, or by guest number, or neither when the room has
''' one guest; otherwise it is refused with the room's folio list ("?" and then each folio, in
''' 16-character fields). Each posting taken is added to RoomPostings.txt in the app folder, one a
''' line, tab-separated: reference (the line number), date-time, room, guest number, folio, amount.
''' </summary>
Public Class cExternalDeviceRoomComms

    Private Shared m_objPostingsLock As New Object
    Private m_szAppPath As String

    Public Sub New(ByVal szAppPath As String)
        m_szAppPath = szAppPath
    End Sub

    ''' <summary>
    ''' The room's booking and guests; m_bError with "Room Not Found" when Rooms.txt does not list it.
    ''' </summary>
    Public Function GetRoomInfo(ByVal szRoomNo As String) As cRoomResult
        Dim objResult As New cRoomResult
        objResult.m_szRoomNo = cUtilities.StringtoString(szRoomNo).Trim
        If File.Exists(m_szAppPath & "Rooms.txt") Then
            For Each szLine As String In File.ReadAllLines(m_szAppPath & "Rooms.txt")
                Dim arrFields() As String = szLine.Split(New Char() {","c}, 6)
                If arrFields.Length = 6 AndAlso Not szLine.StartsWith("#") AndAlso String.Equals(arrFields(0).Trim, objResult.m_szRoomNo, StringComparison.OrdinalIgnoreCase) Then
                    objResult.m_lBookingNo = cUtilities.StringToLong(arrFields(1))
                    Dim objGuest As New cRoomResult.cRoomGuest
                    objGuest.m_iGuestNo = objResult.m_arrGuests.Count + 1
                    objGuest.m_szFolio = arrFields(2).Trim
                    objGuest.m_bCanCharge = cUtilities.StringToBool(arrFields(3))
                    objGuest.m_dCreditLimit = cUtilities.StringToDouble(arrFields(4))
                    objGuest.m_szGuestName = arrFields(5).Trim
                    objResult.m_arrGuests.Add(objGuest)
                End If
            Next
        End If
        If objResult.m_arrGuests.Count = 0 Then
            objResult.m_bError = True
            objResult.m_szErrorDesc = "Room Not Found"
        End If
        Return objResult
    End Function

    ''' <summary>
    ''' Takes the posting and gives its reference, or refuses it (m_bError with the reason or the
    ''' folio list).
    ''' </summary>
    Public Function PostToRoom(ByVal objPost As cPostToRoomData) As cPostToRoomResult
        Dim objResult As New cPostToRoomResult
        Dim objRoom As cRoomResult = GetRoomInfo(objPost.m_szRoomNo)
        Dim objGuest As cRoomResult.cRoomGuest = Nothing
        For Each objRoomGuest As cRoomResult.cRoomGuest In objRoom.m_arrGuests
            If objPost.m_szFolio.Length > 0 Then
                If String.Equals(objRoomGuest.m_szFolio, objPost.m_szFolio.Trim, StringComparison.OrdinalIgnoreCase) Then objGuest = objRoomGuest
            ElseIf objRoomGuest.m_iGuestNo = objPost.m_iGuestNo OrElse (objPost.m_iGuestNo = 0 AndAlso objRoom.m_arrGuests.Count = 1) Then
                objGuest = objRoomGuest
            End If
        Next
        objResult.m_bError = True
        If objRoom.m_bError Then
            objResult.m_szErrorDesc = objRoom.m_szErrorDesc
        ElseIf objGuest Is Nothing Then
            objResult.m_szErrorDesc = "?".PadRight(16)
            For Each objRoomGuest As cRoomResult.cRoomGuest In objRoom.m_arrGuests
                objResult.m_szErrorDesc &= Left(objRoomGuest.m_szFolio, 16).PadRight(16)
            Next
        ElseIf Not objGuest.m_bCanCharge Then
            objResult.m_szErrorDesc = "Guest Cannot Charge"
        Else
            objResult.m_bError = False
            SyncLock m_objPostingsLock
                Dim szFile As String = m_szAppPath & "RoomPostings.txt"
                objResult.m_szReference = CStr(If(File.Exists(szFile), File.ReadAllLines(szFile).Length, 0) + 1)
                File.AppendAllText(szFile, cRecordText.RecJoin(ControlChars.Tab, objResult.m_szReference, Now, objRoom.m_szRoomNo, objGuest.m_iGuestNo, objGuest.m_szFolio, objPost.m_dAmount) & Environment.NewLine)
            End SyncLock
        End If
        Return objResult
    End Function

    Public Class cPostToRoomResult

        Public m_bError As Boolean
        Public m_szErrorDesc As String = String.Empty
        Public m_szReference As String = String.Empty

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

        Public m_szRoomNo As String = String.Empty
        Public m_lBookingNo As Long
        Public m_bError As Boolean
        Public m_szErrorDesc As String = String.Empty
        Public m_arrGuests As New List(Of cRoomGuest)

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
                Dim arrFields() As String = cRecordText.RecSplit(szLine, FIELD_SEP)
                ' Field 0 is the "D" that marks a guest line.
                m_iGuestNo = cUtilities.StringToInt(cRecordText.RecField(arrFields, 1))
                m_szFolio = cUtilities.StringtoString(cRecordText.RecField(arrFields, 2))
                m_szGuestName = cUtilities.StringtoString(cRecordText.RecField(arrFields, 3))
                m_bCanCharge = cUtilities.StringToBool(cRecordText.RecField(arrFields, 4))
                m_dCreditLimit = cUtilities.StringToDouble(cRecordText.RecField(arrFields, 5))
            End Sub

        End Class

    End Class

End Class
