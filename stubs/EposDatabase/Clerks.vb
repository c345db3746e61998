' Part of the stand-in for the maker's EposDatabase library (which cannot be had), written from its
' callers in EposComms. Clerks: the clerk record, clerk messages and time-and-attendance records.

''' <summary>
''' The clerk using a till.
''' </summary>
Public Class cClerkRec

    Private m_lClerkID As Long
    Private m_bEngineerClerk As Boolean

    Public Property ClerkID() As Long
        Get
            Return m_lClerkID
        End Get
        Set(ByVal value As Long)
            m_lClerkID = value
        End Set
    End Property

    Public Property EngineerClerk() As Boolean
        Get
            Return m_bEngineerClerk
        End Get
        Set(ByVal value As Boolean)
            m_bEngineerClerk = value
        End Set
    End Property

End Class

''' <summary>
''' One message file left for a clerk (DeleteClerkMessages sends clerk number and file name).
''' </summary>
Public Class cClerkMsgRec
    Public m_lClerkNo As Long
    Public m_szFileName As String = String.Empty
End Class

''' <summary>
''' One time-and-attendance record: a clerk's logon and logoff. ReplyString is what the master
''' answers to TALogonLogoff, TAStatus and TaLogoffByID (and one line of the TAList reply);
''' DecodeReplyString reads it.
''' </summary>
Public Class cTimeAttendanceRec

    Public m_lDataBaseID As Long
    Public m_lClerkID As Long
    Public m_bLoggedOn As Boolean
    Public m_dtLogOn As Date
    Public m_dtLogOff As Date
    Public m_dHours As Double
    Public m_lJob As Long
    Public m_szStatus As String = String.Empty
    ''' <summary>Set by the client when the job failed; not encoded.</summary>
    Public m_bCommsError As Boolean

    ''' <summary>
    ''' 8 fields separated by Chr(31): database ID, clerk ID, logged on, logon date-time, logoff
    ''' date-time, hours, job, status text.
    ''' </summary>
    Public ReadOnly Property ReplyString() As String
        Get
            Return cRecordText.RecJoin(ChrW(31), m_lDataBaseID, m_lClerkID, m_bLoggedOn, m_dtLogOn, m_dtLogOff,
                                       m_dHours, m_lJob, m_szStatus)
        End Get
    End Property

    Public Sub DecodeReplyString(ByVal szData As String)
        Dim arrFields() As String = cRecordText.RecSplit(szData, ChrW(31))
        m_lDataBaseID = cUtilities.StringToLong(cRecordText.RecField(arrFields, 0))
        m_lClerkID = cUtilities.StringToLong(cRecordText.RecField(arrFields, 1))
        m_bLoggedOn = cUtilities.StringToBool(cRecordText.RecField(arrFields, 2))
        m_dtLogOn = cRecordText.RecToDate(cRecordText.RecField(arrFields, 3))
        m_dtLogOff = cRecordText.RecToDate(cRecordText.RecField(arrFields, 4))
        m_dHours = cUtilities.StringToDouble(cRecordText.RecField(arrFields, 5))
        m_lJob = cUtilities.StringToLong(cRecordText.RecField(arrFields, 6))
        m_szStatus = cUtilities.StringtoString(cRecordText.RecField(arrFields, 7))
    End Sub

End Class
