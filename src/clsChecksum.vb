Public Class clsChecksum

    ''' <summary>
    ''' Running values over every byte since the last clear(); only x_xor2 depends on byte order.
    ''' </summary>
    Public x_add As Byte
    Public x_xor1 As Byte
    Public x_xor2 As Byte
    Public Sub clear()
        x_add = 0
        x_xor1 = 0
        x_xor2 = 0
    End Sub
    Public Sub New()
        clear()
    End Sub
    Public Sub Calc(ByVal D As Byte)
        'http://en.wikipedia.org/wiki/Checksum
        x_add = CByte((CLng(x_add) + CLng(D)) Mod 256)
        x_xor1 = x_xor1 Xor D
        x_xor2 = x_xor2 Xor D
        'Rotate x_xor2 left by 1 bit within its 8 bits
        'The bit shifted out at bit 7 is stored at bit 0
        x_xor2 = CByte((CLng(x_xor2) * 2) Mod 256) Or CByte(CLng(x_xor2) \ 128)
    End Sub
    ''' <summary>
    ''' Reads D(iStart) through D(iStart + Count - 1); the caller keeps that range inside D.
    ''' </summary>
    Public Sub Calc(ByRef D() As Byte, ByVal iStart As ULong, ByVal Count As ULong)
        Dim i As UInt64 = iStart
        For k As Integer = 0 To Count - 1
            Calc(D(i))
            i += 1
        Next
    End Sub
    Public Sub Calc(ByRef D() As Byte)
        Calc(D, 0, D.Length)
    End Sub

End Class
