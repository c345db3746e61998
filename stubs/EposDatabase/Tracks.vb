' Part of the stand-in for the maker's EposDatabase library (which cannot be had), written from its
' callers in EposComms. Tracks: the sale held on a track (cTransaction), what a till sends with a
' track it stores (cTrackSendData) and the master's tracking record (cTrackMasterRec).

Imports System.IO

''' <summary>
''' A sale held on a track (table, tab or clerk float). Serialize writes it as a small binary file
''' and Deserialize reads one back.
''' </summary>
Public Class cTransaction

    Public Enum eTrackType As Integer
        None = 0
        Table = 1
        RoomSlip = 2
        ClerkFloat = 3
    End Enum

    ' File layout (BinaryWriter, UTF-8 strings): mark, GUID, type, offset, location, suspended,
    ' training, first clerk, description, bill number, total, item count, items. A file that does
    ' not start with the mark is not a transaction.
    Private Const FILE_MARK As Integer = &H52545045  ' "EPTR"

    Private m_szTransactionGUID As String
    Private m_eTrackType As eTrackType
    Private m_lOffset As Long
    Private m_lLocation As Long
    Private m_bSuspendedSale As Boolean
    Private m_bTrainingTrack As Boolean
    Private m_lFirstClerkSoldItem As Long
    Private m_szDescription As String
    Private m_lBillNo As Long
    Private m_dTotal As Double
    Private m_arrItems As List(Of String)

    Public Sub New()
        m_szTransactionGUID = Guid.NewGuid.ToString
        m_eTrackType = eTrackType.None
        m_szDescription = String.Empty
        m_arrItems = New List(Of String)
    End Sub

    Public Property TransactionGUID() As String
        Get
            Return m_szTransactionGUID
        End Get
        Set(ByVal value As String)
            m_szTransactionGUID = If(value, String.Empty)
        End Set
    End Property

    Public Property TrackType() As eTrackType
        Get
            Return m_eTrackType
        End Get
        Set(ByVal value As eTrackType)
            m_eTrackType = value
        End Set
    End Property

    Public Property Offset() As Long
        Get
            Return m_lOffset
        End Get
        Set(ByVal value As Long)
            m_lOffset = value
        End Set
    End Property

    Public Property Location() As Long
        Get
            Return m_lLocation
        End Get
        Set(ByVal value As Long)
            m_lLocation = value
        End Set
    End Property

    Public Property SuspendedSale() As Boolean
        Get
            Return m_bSuspendedSale
        End Get
        Set(ByVal value As Boolean)
            m_bSuspendedSale = value
        End Set
    End Property

    Public Property TrainingTrack() As Boolean
        Get
            Return m_bTrainingTrack
        End Get
        Set(ByVal value As Boolean)
            m_bTrainingTrack = value
        End Set
    End Property

    Public Property FirstClerkSoldItem() As Long
        Get
            Return m_lFirstClerkSoldItem
        End Get
        Set(ByVal value As Long)
            m_lFirstClerkSoldItem = value
        End Set
    End Property

    Public Property Description() As String
        Get
            Return m_szDescription
        End Get
        Set(ByVal value As String)
            m_szDescription = If(value, String.Empty)
        End Set
    End Property

    Public Property BillNo() As Long
        Get
            Return m_lBillNo
        End Get
        Set(ByVal value As Long)
            m_lBillNo = value
        End Set
    End Property

    Public Property Total() As Double
        Get
            Return m_dTotal
        End Get
        Set(ByVal value As Double)
            m_dTotal = value
        End Set
    End Property

    ''' <summary>
    ''' The item lines of the sale, one text line each; add to it directly.
    ''' </summary>
    Public ReadOnly Property Items() As List(Of String)
        Get
            Return m_arrItems
        End Get
    End Property

    ''' <summary>
    ''' Writes the transaction at the stream's position and leaves the stream open there. Returns the
    ''' bytes written, or 0 with szError set.
    ''' </summary>
    Public Function Serialize(ByVal objStream As MemoryStream, ByRef szError As String) As Long
        szError = String.Empty
        If objStream Is Nothing Then
            szError = "No Stream To Serialize Into"
            Return 0
        End If
        Try
            Dim lStart As Long = objStream.Position
            WriteTo(objStream)
            Return objStream.Position - lStart
        Catch ex As Exception
            szError = "Cannot Serialize: " & ex.Message
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Writes the transaction to szFileName (replacing it). Returns the file's length; szTotals then
    ''' holds "items&lt;US&gt;total" (item count, and the total in invariant form). On failure it
    ''' returns 0 and szTotals holds the error text.
    ''' </summary>
    Public Function Serialize(ByVal szFileName As String, ByRef szTotals As String) As Long
        szTotals = String.Empty
        If String.IsNullOrEmpty(szFileName) Then
            szTotals = "No File Name To Serialize Into"
            Return 0
        End If
        Try
            Dim lBytes As Long
            Using objFile As New FileStream(szFileName, FileMode.Create, FileAccess.Write, FileShare.None)
                WriteTo(objFile)
                lBytes = objFile.Length
            End Using
            szTotals = cRecordText.RecJoin(ChrW(31), m_arrItems.Count, m_dTotal)
            Return lBytes
        Catch ex As Exception
            szTotals = "Cannot Serialize: " & szFileName & ": " & ex.Message
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Reads a file written by Serialize. Returns Nothing with szError set when the file is missing,
    ''' is not a transaction, or is cut short. bStrict is kept for its callers and changes nothing.
    ''' </summary>
    Public Shared Function Deserialize(ByVal szFileName As String, Optional ByVal bStrict As Boolean = False, Optional ByRef szError As String = Nothing) As cTransaction
        szError = String.Empty
        If String.IsNullOrEmpty(szFileName) OrElse Not File.Exists(szFileName) Then
            szError = "File Not Found: " & szFileName
            Return Nothing
        End If
        Try
            Using objReader As New BinaryReader(File.OpenRead(szFileName), System.Text.Encoding.UTF8)
                If objReader.ReadInt32 <> FILE_MARK Then
                    szError = "Not A Transaction File"
                    Return Nothing
                End If
                Dim objTrans As New cTransaction
                objTrans.m_szTransactionGUID = objReader.ReadString
                objTrans.m_eTrackType = CType(objReader.ReadInt32, eTrackType)
                objTrans.m_lOffset = objReader.ReadInt64
                objTrans.m_lLocation = objReader.ReadInt64
                objTrans.m_bSuspendedSale = objReader.ReadBoolean
                objTrans.m_bTrainingTrack = objReader.ReadBoolean
                objTrans.m_lFirstClerkSoldItem = objReader.ReadInt64
                objTrans.m_szDescription = objReader.ReadString
                objTrans.m_lBillNo = objReader.ReadInt64
                objTrans.m_dTotal = objReader.ReadDouble
                Dim iCount As Integer = objReader.ReadInt32
                For i As Integer = 1 To iCount
                    objTrans.m_arrItems.Add(objReader.ReadString)
                Next
                Return objTrans
            End Using
        Catch ex As Exception
            szError = "Cannot DeSerialize: " & ex.Message
            Return Nothing
        End Try
    End Function

    Private Sub WriteTo(ByVal objStream As Stream)
        Using objWriter As New BinaryWriter(objStream, System.Text.Encoding.UTF8, True)
            objWriter.Write(FILE_MARK)
            objWriter.Write(If(m_szTransactionGUID, String.Empty))
            objWriter.Write(CInt(m_eTrackType))
            objWriter.Write(m_lOffset)
            objWriter.Write(m_lLocation)
            objWriter.Write(m_bSuspendedSale)
            objWriter.Write(m_bTrainingTrack)
            objWriter.Write(m_lFirstClerkSoldItem)
            objWriter.Write(If(m_szDescription, String.Empty))
            objWriter.Write(m_lBillNo)
            objWriter.Write(m_dTotal)
            objWriter.Write(m_arrItems.Count)
            For Each szItem As String In m_arrItems
                objWriter.Write(If(szItem, String.Empty))
            Next
            objWriter.Flush()
        End Using
    End Sub

End Class

''' <summary>
''' What a till sends with a track it stores or updates on the master. SendString is the job data;
''' the master reads it back with DecodeSendString.
''' </summary>
Public Class cTrackSendData

    Private m_szTrackGUID As String = String.Empty
    Private m_eTrackType As cTransaction.eTrackType
    Private m_lOffset As Long
    Private m_szTrackDescription As String = String.Empty
    Private m_dSubTotal As Double
    Private m_lClerkToRelease As Long
    Private m_lFileSize As Long
    Private m_lLocation As Long
    Private m_bSuspendedSale As Boolean
    Private m_bTraining As Boolean
    Private m_lCurrentClerk As Long
    Private m_bBillRelease As Boolean
    Private m_bLocalTrack As Boolean
    Private m_iCourseStatus As Integer
    Private m_iLastEcrStored As Integer
    Private m_lFirstClerkSoldItem As Long
    Private m_bReleaseTrackLock As Boolean

    ''' <summary>
    ''' Copies the GUID, description, total, track type and offset of the transaction.
    ''' </summary>
    Public Sub InitFromTrans(ByVal objTrans As cTransaction)
        If objTrans Is Nothing Then Exit Sub
        m_szTrackGUID = If(objTrans.TransactionGUID, String.Empty)
        m_szTrackDescription = If(objTrans.Description, String.Empty)
        m_dSubTotal = objTrans.Total
        m_eTrackType = objTrans.TrackType
        m_lOffset = objTrans.Offset
    End Sub

    Public Sub SetTrackType(ByVal eType As cTransaction.eTrackType)
        m_eTrackType = eType
    End Sub

    Public ReadOnly Property TrackGUID() As String
        Get
            Return m_szTrackGUID
        End Get
    End Property

    Public ReadOnly Property TrackType() As cTransaction.eTrackType
        Get
            Return m_eTrackType
        End Get
    End Property

    Public ReadOnly Property Offset() As Long
        Get
            Return m_lOffset
        End Get
    End Property

    Public ReadOnly Property TrackDescription() As String
        Get
            Return m_szTrackDescription
        End Get
    End Property

    Public ReadOnly Property SubTotal() As Double
        Get
            Return m_dSubTotal
        End Get
    End Property

    Public Property ClerkToRelease() As Long
        Get
            Return m_lClerkToRelease
        End Get
        Set(ByVal value As Long)
            m_lClerkToRelease = value
        End Set
    End Property

    Public Property FileSize() As Long
        Get
            Return m_lFileSize
        End Get
        Set(ByVal value As Long)
            m_lFileSize = value
        End Set
    End Property

    Public Property Location() As Long
        Get
            Return m_lLocation
        End Get
        Set(ByVal value As Long)
            m_lLocation = value
        End Set
    End Property

    Public Property SuspendedSale() As Boolean
        Get
            Return m_bSuspendedSale
        End Get
        Set(ByVal value As Boolean)
            m_bSuspendedSale = value
        End Set
    End Property

    Public Property Training() As Boolean
        Get
            Return m_bTraining
        End Get
        Set(ByVal value As Boolean)
            m_bTraining = value
        End Set
    End Property

    Public Property CurrentClerk() As Long
        Get
            Return m_lCurrentClerk
        End Get
        Set(ByVal value As Long)
            m_lCurrentClerk = value
        End Set
    End Property

    Public Property BillRelease() As Boolean
        Get
            Return m_bBillRelease
        End Get
        Set(ByVal value As Boolean)
            m_bBillRelease = value
        End Set
    End Property

    Public Property LocalTrack() As Boolean
        Get
            Return m_bLocalTrack
        End Get
        Set(ByVal value As Boolean)
            m_bLocalTrack = value
        End Set
    End Property

    Public Property CourseStatus() As Integer
        Get
            Return m_iCourseStatus
        End Get
        Set(ByVal value As Integer)
            m_iCourseStatus = value
        End Set
    End Property

    Public Property LastEcrStored() As Integer
        Get
            Return m_iLastEcrStored
        End Get
        Set(ByVal value As Integer)
            m_iLastEcrStored = value
        End Set
    End Property

    Public Property FirstClerkSoldItem() As Long
        Get
            Return m_lFirstClerkSoldItem
        End Get
        Set(ByVal value As Long)
            m_lFirstClerkSoldItem = value
        End Set
    End Property

    Public Property ReleaseTrackLock() As Boolean
        Get
            Return m_bReleaseTrackLock
        End Get
        Set(ByVal value As Boolean)
            m_bReleaseTrackLock = value
        End Set
    End Property

    ''' <summary>
    ''' 17 fields separated by Chr(31): GUID, type, offset, description, subtotal, clerk to release,
    ''' file size, location, suspended, training, current clerk, bill release, local track, course
    ''' status, last ECR stored, first clerk sold item, release track lock.
    ''' </summary>
    Public ReadOnly Property SendString() As String
        Get
            Return cRecordText.RecJoin(ChrW(31), m_szTrackGUID, m_eTrackType, m_lOffset, m_szTrackDescription, m_dSubTotal,
                                       m_lClerkToRelease, m_lFileSize, m_lLocation, m_bSuspendedSale, m_bTraining,
                                       m_lCurrentClerk, m_bBillRelease, m_bLocalTrack, m_iCourseStatus, m_iLastEcrStored,
                                       m_lFirstClerkSoldItem, m_bReleaseTrackLock)
        End Get
    End Property

    Public Sub DecodeSendString(ByVal szData As String)
        Dim arrFields() As String = cRecordText.RecSplit(szData, ChrW(31))
        m_szTrackGUID = cUtilities.StringtoString(cRecordText.RecField(arrFields, 0))
        m_eTrackType = CType(cUtilities.StringToInt(cRecordText.RecField(arrFields, 1)), cTransaction.eTrackType)
        m_lOffset = cUtilities.StringToLong(cRecordText.RecField(arrFields, 2))
        m_szTrackDescription = cUtilities.StringtoString(cRecordText.RecField(arrFields, 3))
        m_dSubTotal = cUtilities.StringToDouble(cRecordText.RecField(arrFields, 4))
        m_lClerkToRelease = cUtilities.StringToLong(cRecordText.RecField(arrFields, 5))
        m_lFileSize = cUtilities.StringToLong(cRecordText.RecField(arrFields, 6))
        m_lLocation = cUtilities.StringToLong(cRecordText.RecField(arrFields, 7))
        m_bSuspendedSale = cUtilities.StringToBool(cRecordText.RecField(arrFields, 8))
        m_bTraining = cUtilities.StringToBool(cRecordText.RecField(arrFields, 9))
        m_lCurrentClerk = cUtilities.StringToLong(cRecordText.RecField(arrFields, 10))
        m_bBillRelease = cUtilities.StringToBool(cRecordText.RecField(arrFields, 11))
        m_bLocalTrack = cUtilities.StringToBool(cRecordText.RecField(arrFields, 12))
        m_iCourseStatus = cUtilities.StringToInt(cRecordText.RecField(arrFields, 13))
        m_iLastEcrStored = cUtilities.StringToInt(cRecordText.RecField(arrFields, 14))
        m_lFirstClerkSoldItem = cUtilities.StringToLong(cRecordText.RecField(arrFields, 15))
        m_bReleaseTrackLock = cUtilities.StringToBool(cRecordText.RecField(arrFields, 16))
    End Sub

End Class

''' <summary>
''' The master's record of one track. SendString / DecodeString carry the whole record (the
''' master's tracking file, and the TracksList, OpenTracksList and GetMasterTracksList replies);
''' TrackInfoReply / DecodeTrackInfoReply carry what a till shows of a track (the GetTrackInfo,
''' GetBackupTracks and GetTrackListFromTrackCard replies).
''' </summary>
Public Class cTrackMasterRec

    Public m_szFileName As String = String.Empty
    Public m_szTransGUID As String = String.Empty
    Public m_eTrackType As cTransaction.eTrackType
    Public m_lOffset As Long
    Public m_lLocation As Long
    Public m_lBillNo As Long
    Public m_szDescription As String = String.Empty
    Public m_dTotal As Double
    Public m_lItems As Long
    Public m_bSuspended As Boolean
    Public m_bTraining As Boolean
    Public m_iLockedOnEcr As Integer
    Public m_lLockedToClerk As Long
    Public m_lTrackLockedToClerk As Long
    Public m_lEFTLockedOnEcr As Long
    Public m_iLastEcrStored As Integer
    Public m_iCourseStatus As Integer
    Public m_bLocalTrack As Boolean
    ''' <summary>Set by the client on records it got from the master; not encoded.</summary>
    Public m_bSentFromMaster As Boolean

    ''' <summary>
    ''' 18 fields separated by Chr(31): file name, GUID, type, offset, location, bill number,
    ''' description, total, items, suspended, training, locked on ECR, locked to clerk, track locked
    ''' to clerk, EFT locked on ECR, last ECR stored, course status, local track.
    ''' </summary>
    Public ReadOnly Property SendString() As String
        Get
            Return cRecordText.RecJoin(ChrW(31), m_szFileName, m_szTransGUID, m_eTrackType, m_lOffset, m_lLocation,
                                       m_lBillNo, m_szDescription, m_dTotal, m_lItems, m_bSuspended, m_bTraining,
                                       m_iLockedOnEcr, m_lLockedToClerk, m_lTrackLockedToClerk, m_lEFTLockedOnEcr,
                                       m_iLastEcrStored, m_iCourseStatus, m_bLocalTrack)
        End Get
    End Property

    Public Sub DecodeString(ByVal szData As String)
        Dim arrFields() As String = cRecordText.RecSplit(szData, ChrW(31))
        ' The first 14 fields are those of TrackInfoReply.
        DecodeTrackInfoReply(szData)
        m_lEFTLockedOnEcr = cUtilities.StringToLong(cRecordText.RecField(arrFields, 14))
        m_iLastEcrStored = cUtilities.StringToInt(cRecordText.RecField(arrFields, 15))
        m_iCourseStatus = cUtilities.StringToInt(cRecordText.RecField(arrFields, 16))
        m_bLocalTrack = cUtilities.StringToBool(cRecordText.RecField(arrFields, 17))
    End Sub

    ''' <summary>
    ''' 15 fields separated by Chr(31): file name, GUID, type, offset, location, bill number,
    ''' description, total, items, suspended, training, locked on ECR, locked to clerk, track locked
    ''' to clerk, local track.
    ''' </summary>
    Public ReadOnly Property TrackInfoReply() As String
        Get
            Return cRecordText.RecJoin(ChrW(31), m_szFileName, m_szTransGUID, m_eTrackType, m_lOffset, m_lLocation,
                                       m_lBillNo, m_szDescription, m_dTotal, m_lItems, m_bSuspended, m_bTraining,
                                       m_iLockedOnEcr, m_lLockedToClerk, m_lTrackLockedToClerk, m_bLocalTrack)
        End Get
    End Property

    Public Sub DecodeTrackInfoReply(ByVal szData As String)
        Dim arrFields() As String = cRecordText.RecSplit(szData, ChrW(31))
        m_szFileName = cUtilities.StringtoString(cRecordText.RecField(arrFields, 0))
        m_szTransGUID = cUtilities.StringtoString(cRecordText.RecField(arrFields, 1))
        m_eTrackType = CType(cUtilities.StringToInt(cRecordText.RecField(arrFields, 2)), cTransaction.eTrackType)
        m_lOffset = cUtilities.StringToLong(cRecordText.RecField(arrFields, 3))
        m_lLocation = cUtilities.StringToLong(cRecordText.RecField(arrFields, 4))
        m_lBillNo = cUtilities.StringToLong(cRecordText.RecField(arrFields, 5))
        m_szDescription = cUtilities.StringtoString(cRecordText.RecField(arrFields, 6))
        m_dTotal = cUtilities.StringToDouble(cRecordText.RecField(arrFields, 7))
        m_lItems = cUtilities.StringToLong(cRecordText.RecField(arrFields, 8))
        m_bSuspended = cUtilities.StringToBool(cRecordText.RecField(arrFields, 9))
        m_bTraining = cUtilities.StringToBool(cRecordText.RecField(arrFields, 10))
        m_iLockedOnEcr = cUtilities.StringToInt(cRecordText.RecField(arrFields, 11))
        m_lLockedToClerk = cUtilities.StringToLong(cRecordText.RecField(arrFields, 12))
        m_lTrackLockedToClerk = cUtilities.StringToLong(cRecordText.RecField(arrFields, 13))
        m_bLocalTrack = cUtilities.StringToBool(cRecordText.RecField(arrFields, 14))
    End Sub

End Class
