Namespace EposComms

Public Class cTimer
    Private m_iTimeOutSeconds As Integer
    Private m_objWatch As Stopwatch

    Public Sub New(iTimeOutSeconds As Integer)
        TimeOutSeconds = iTimeOutSeconds
    End Sub

    ''' <summary>
    ''' Setting it starts the time again.
    ''' </summary>
    Public Property TimeOutSeconds As Integer
        Get
            Return m_iTimeOutSeconds
        End Get
        Set(value As Integer)
            m_iTimeOutSeconds = value
            ' Restarting the watch here means the constructor starts the timing, and any later set
            ' counts again from that moment.
            m_objWatch = Stopwatch.StartNew()
        End Set
    End Property

    Public ReadOnly Property TimerNowDue As Boolean
        Get
            ' Compares fractional seconds, so a timeout of 5 is due at 5.0 s, and a timeout of 0
            ' or less is due at once.
            Return m_objWatch.Elapsed.TotalSeconds >= m_iTimeOutSeconds
        End Get
    End Property
End Class
End Namespace
