''' <summary>
''' Measures time with a stopwatch and busy-waits against it. StartTimer must come first, because
''' Wait counts from that restart, and get_calibration after StopTimer gives the
''' ticks-per-microsecond factor that Wait scales by.
''' </summary>
Public Class clsTimer
    Dim sw As New System.Diagnostics.Stopwatch()
    Public Sub New()
    End Sub
    'http://www.alinous.com/dotnet/attachments/14.C%23%20-%20Using%20StopWatch%20class%20for%20measuring%20execute%20performance.html
    Public Sub StartTimer()
        sw.Restart()
    End Sub
    Public Sub StopTimer()
        sw.Stop()
    End Sub
    'http://stackoverflow.com/questions/13542493/precise-sleep-in-c-sharp
    Public Sub Wait(ByVal us As Long) 'us
        us = CLng(us * g_timer_calibration)
        While sw.ElapsedTicks < us
        End While
    End Sub
    Public Function get_calibration() As Double 'ticks per us
        ' For example, 10,000,000 ticks over 1000 ms gives 10 ticks per microsecond.
        Return sw.ElapsedTicks / (sw.ElapsedMilliseconds * 1000)
    End Function
End Class
