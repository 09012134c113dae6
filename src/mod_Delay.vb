Option Explicit On

Module mod_Delay

    ''' <summary>
    ''' Busy-waits until us microseconds have passed, counted in 100 ns TimeSpan ticks, 10 to the
    ''' microsecond.
    ''' </summary>
    Public Sub delay_usec(us As Integer)
        Dim ss As New Stopwatch
        ss.Start()

        Do
        Loop Until ss.Elapsed.Ticks >= 10 * us
        ss.Stop()
    End Sub

End Module
