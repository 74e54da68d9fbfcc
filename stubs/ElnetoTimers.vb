' Stand-in for ElnetoTimers, the host's timer library: a timer that ticks on the thread that started it.
Namespace ElnetoTimers
    Public Class COutlookTimer
        Public Property CallerSection As String
        Public Property CallerFriendlyName As String
        Public Property Interval As Integer = 60000
        Public Event TimerTick()
        Private WithEvents m_timer As Windows.Forms.Timer

        Public Sub StartTimer()
            If m_timer Is Nothing Then m_timer = New Windows.Forms.Timer()
            m_timer.Interval = Interval
            m_timer.Start()
        End Sub

        Public Sub StopTimer()
            If m_timer IsNot Nothing Then m_timer.Stop()
        End Sub

        Private Sub m_timer_Tick(sender As Object, e As EventArgs) Handles m_timer.Tick
            RaiseEvent TimerTick()
        End Sub
    End Class

    Public Class CTMRTimerList
    End Class
End Namespace
