Option Explicit On

Module mod_Delay

    ''' <summary>
    ''' Busy-waits until 10*us Stopwatch ticks have passed. That equals us microseconds only when
    ''' Stopwatch.Frequency is 10 MHz.
    ''' </summary>
    Public Sub delay_usec(us As Integer)
        Dim Elapsed As Integer = 0
        Dim us1 As Integer
        Dim ss As New Stopwatch
        us1 = us
        ss.Start()

        Do
        Loop Until ss.ElapsedTicks >= 10 * us1
        ss.Stop()
    End Sub

End Module
