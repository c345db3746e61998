' Stand-in for the maker's EposDatabase library, which cannot be had: the wait timer, written
' from its callers. Setting TimeOutSeconds re-arms it from now.
Public Class cTimer
    Private m_dtDue As Date

    Public Sub New(ByVal iTimeOutSeconds As Integer)
        TimeOutSeconds = iTimeOutSeconds
    End Sub

    Public WriteOnly Property TimeOutSeconds As Integer
        Set(ByVal value As Integer)
            m_dtDue = Date.Now.AddSeconds(value)
        End Set
    End Property

    Public ReadOnly Property TimerNowDue As Boolean
        Get
            Return Date.Now >= m_dtDue
        End Get
    End Property
End Class
