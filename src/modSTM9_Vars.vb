' Shared send and receive byte buffers and integer positions for register-style exchanges, plus a
' hex-dump helper. Update_Reg_Size always resizes g_reg_send_d and g_reg_recv_d together and
' records the size in g_reg_send_size. Dump formats any byte range as rows of address, hex bytes
' and printable characters.
Option Explicit On


Public Module modSTM9_Vars

    Public g_reg_send_d(0 To 4) As Byte
    Public g_reg_recv_d(0 To 4) As Byte

    Public g_reg_pos_of_page As Integer = 0

    Public g_reg_pos_of_command As Integer = 0
    Public g_reg_pos_of_status As Integer = 0
    Public g_reg_pos_of_base As Integer = 0
    Public g_reg_send_size As Integer = 0

    Public g_reg_pos_of_n_save As Integer = 0
    Public g_reg_size_of_n_save As Integer = 0

    Public g_reg_check_pos As Integer = 0
    Public g_reg_check_size As Integer = 0

    Enum Position_Modes As Integer
        eAnalogPPM = 0
        eNewPPM = 1
        eNewDeg = 2
        eCount = 3
    End Enum

    Public Sub Update_Reg_Size(Size As UInteger)
        ' Resizing happens only for a nonzero size that differs from the current one. ReDim
        ' without Preserve clears both arrays, and the upper bound Size gives Size + 1 bytes. For
        ' example, Size 8 gives indexes 0 to 8.
        If Size > 0 And g_reg_send_size <> Size Then
            ReDim g_reg_send_d(0 To Size)
            ReDim g_reg_recv_d(0 To Size)
            g_reg_send_size = Size
        End If
    End Sub

    ''convert array into a hex dump
    Public Function Dump(ByRef arr() As Byte, a As UInteger, s As UInteger) As String
        Dim S1 As String
        Dim S0 As String
        Dim S2 As String
        S0 = ""
        S1 = ""
        S2 = ""
        Dim Count As Integer = 0
        ' Each row starts with the Hex4 address of its first byte. Bytes from space up to, but not
        ' including, "~" print as characters, and all others print as ".". The check i = s - 1
        ' flushes a final partial row, so s = 20 gives one row of 16 and one of 4.
        For i As Integer = 0 To s - 1
            If Count = 0 Then
                S1 = Hex4(a + i) + " "
            End If
            Dim B As Byte = arr(a + i)
            S1 += Hex2(B) + " "
            If B >= Asc(" ") And B < Asc("~") Then
                S2 += Chr(B)
            Else
                S2 += "."
            End If
            Count += 1
            If Count = 16 Or i = s - 1 Then
                S0 += S1 + S2 + vbCrLf
                S1 = ""
                S2 = ""
                Count = 0
            End If
        Next

        Return S0
    End Function

    Public Const FACTORY_RESET_CMD_A = &H12
    Public Const FACTORY_RESET_CMD_B = &H34
End Module
