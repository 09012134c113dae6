' Holds the module-wide state for serial exchanges with the device: protocol constants, phase
' flags for erase, read and download, timing values and three image arrays of 65536 entries each.
' rom_image_want holds the bytes to write, and rom_image_sent and rom_image_recv hold what was
' sent and what was read back. An entry of -1 means no byte. The count functions compare these
' arrays only inside pages flagged in active_rom_pages. Send_Message puts the line into write
' mode, sends, waits out the computed transmission time and then returns to read mode.
Option Explicit On

Public Module modSTM9

    ''' <summary>
    ''' get_serial_time also uses this constant, and us_timer_calibration uses it as the number of
    ''' in-range readings in a row it needs before it reports success.
    ''' </summary>
    Public Const Serial_Bits_Per_One_Byte As Integer = 10
    Public Const gSTM9_serial_speed As Integer = 115200
    Public Const gSTM9_serial_speed_bootloader As Integer = 115200

    Public Const ROMADDR As Integer = &H8000000
    Public Const INFOSIZE As Integer = 16
    Public Const ROMSIZE_max As Integer = 64
    Public Const bootsize As Integer = 3
    Public Const v_eepromsize_v1and2 As Integer = 2
    Public Const v_eepromsize_v3 As Integer = 4
    Public Const logging_block_size As Integer = 18
    Public Const rom_image_size_max As Integer = 65536
    Public Const g_stm9_flash_sector_size As Integer = 1024

    Public Const CMD_PCtoBOOT_BLOCK_START As Integer = &HB0
    Public Const CMD_PCtoBOOT_BLOCK_END As Integer = &HB1
    Public Const CMD_BOOTtoPC_BLOCK_START As Integer = &HB2
    Public Const CMD_BOOTtoPC_BLOCK_END As Integer = &HB3

    Public Const TEXT_BOOT_to_PC_START As String = "["
    Public Const TEXT_BOOT_to_PC_END As String = "]"
    Public Const SEND_DONE_START As String = "("
    Public Const SEND_DONE_END As String = ")"
    Public Const servo_to_pc__start As String = "<"
    Public Const servo_to_pc__end As String = ">"

    Public Const CMD_WRITE_BLOCK As Integer = &HB9
    Public Const CMD_READ_BLOCK As Integer = &HA7
    Public Const CMD_ERASE_BLOCK As Integer = &H92
    Public Const CMD_SET_RUN_PARAM As Integer = &H94
    Public Const CMD_GET_RUN_PARAM As Integer = &H95
    Public Const CMD_RUN_APP As Integer = &H99

    Public Const BP_INFO As Integer = &HD0
    Public Const BP_INFO_COUNT As Integer = 16
    Public Const BP_POSITION_0 As Integer = &HC0
    Public Const BP_POSITION_1 As Integer = &HC2
    Public Const BP_MAP As Integer = &HA0
    Public Const BP_MAP_report_cmd As Integer = &HA3
    Public Const BP_MAP_report_reply As Integer = &HA2

    Public g_ok_calibration As Boolean = False

    Public UseStopWatch As Boolean = True

    Public g_stm9_bootloader As Boolean = False
    Public g_stm9_bootloader_send_start_char As Boolean = False
    Public g_stm9_bootloader_connected As Boolean = False
    Public g_stm9_bootloader_ok As Boolean = False
    Public g_stm9_bootloader_ng As Boolean = False

    Public g_stm9_send_exit_command As Integer = 0

    Public g_download_done As Boolean = False

    Public g_stm9_send_erase_command As Boolean = False

    Public g_stm9_read_app_image As Boolean = False

    Public g_stm9_wait_read_app_image As Boolean = False

    Public g_stm9_erasing As Boolean = False
    Public g_stm9_bootloader_erase_wait As Boolean = False

    Public g_stm9_reading As Boolean = False
    Public g_stm9_downloading As Boolean = False

    Public g_stm9_bootloader_write_wait As Boolean = False

    Public g_time_1_tick As ULong = 0 ''in 100 nanoseconds
    Public g_time_1_msec As ULong = 0 ''in msec
    Public g_time_2_tick As ULong = 0 ''in 100 nanoseconds
    Public g_time_2_msec As ULong = 0 ''in msec

    Public gSTM9_NumDevices As Integer = 0
    Public gSTM9_Handle As Integer = 0

    Public c_boot_binary_msg As ULong = 0
    Public c_boot_binary_msg_err As ULong = 0

    Public c_download_ok As Integer = 0
    Public LockCounter As String = "Lock"  ''Lock ~~ Fine
    Public c_wait_after_send As ULong = 0
    Public g_app_size As Integer = 0


    ''' <summary>
    ''' There is one flag per 1024-byte flash sector. The upper bound is (64 * 1024) \ 1024 - 1 =
    ''' 63, so the indexes run 0 to 63, and page k covers image entries k * 1024 to k * 1024 + 1023.
    ''' </summary>
    Public active_rom_pages((ROMSIZE_max * 1024) \ g_stm9_flash_sector_size - 1) As Boolean

    ''' <summary>
    ''' The arrays are Int16 rather than Byte so that -1 can mark an empty entry while 0 to 255 hold
    ''' real byte values.
    ''' </summary>
    Public rom_image_want(0 To rom_image_size_max - 1) As Int16
    Public rom_image_sent(0 To rom_image_size_max - 1) As Int16
    Public rom_image_recv(0 To rom_image_size_max - 1) As Int16

    Public g_count_all_pages As Integer = 0
    Public g_count_write_pages As Integer = -1
    Public g_count_read_pages As Integer = -1
    Public g_count_erase_pages As Integer = -1

    Public g_index_of_app_from_rom_start As Integer = 0
    Public g_index_of_logging_from_rom_start As Integer = 0
    Public g_index_of_veeprom_from_rom_start As Integer = 0

    Public g_stm9_sending_app_image_size As Integer = 0

    Public g_time_start_download As DateTime = Now
    Public g_time_end_download As DateTime = Now
    Public g_time_start_read As DateTime = Now
    Public g_time_end_read As DateTime = Now
    Public g_time_start_erase As DateTime = Now
    Public g_time_end_erase As DateTime = Now

    Public Function get_serial_time(n As Integer) As ULong
        ''convert no of character into serrial transmission time
        If g_stm9_bootloader Then  '' 1-start , 1-stop , 8-bit
            ' The result is in microseconds. For example, 12 characters give 12 * 10 * 1000000 /
            ' 115200 ≈ 1041.67, which the conversion to ULong rounds to 1042.
            Return n * Serial_Bits_Per_One_Byte * 1000000.0 / gSTM9_serial_speed_bootloader
        End If
        Return n * Serial_Bits_Per_One_Byte * 1000000.0 / gSTM9_serial_speed
    End Function

    Public aHex As New hex32

    Public g_si_serial_control_status_to_write As Integer = -1
    ''' <summary>
    ''' A True argument clears the DTR mask argument (read mode), and a False argument sets it
    ''' (write mode). g_si_serial_control_status_to_write records the state: 0 for read, 1 for
    ''' write.
    ''' </summary>
    Public Sub SetSerialControlToRead(fRead As Boolean)
        If fRead Then
            g_si_serial_control_status_to_write = 0
            Call SI_SetFlowControl(gSTM9_Handle, 0, 1, 0, 0, 0, 0)
        Else
            g_si_serial_control_status_to_write = 1
            Call SI_SetFlowControl(gSTM9_Handle, 0, 1, 1, 0, 0, 0)
        End If
    End Sub

    ''' <summary>
    ''' This is the inverse of SetSerialControlToRead: SetSerialControlWrite(True) has the same
    ''' effect as SetSerialControlToRead(False).
    ''' </summary>
    Public Sub SetSerialControlWrite(f As Boolean)
        If f Then
            g_si_serial_control_status_to_write = 1
            Call SI_SetFlowControl(gSTM9_Handle, 0, 1, 1, 0, 0, 0)
        Else
            g_si_serial_control_status_to_write = 0
            Call SI_SetFlowControl(gSTM9_Handle, 0, 1, 0, 0, 0, 0)
        End If
    End Sub

    Public Sub Clear_Serial_Read_Buffer()
        ' Only the receive side is flushed. FlushTransmit is 0 and FlushReceive is 1.
        Call SI_FlushBuffers(gSTM9_Handle, 0, 1)
    End Sub

    Public g_wait_after_send_message As Boolean = False
    Public g_turn_off_tx_mode As Boolean = False

    Public c_send_boot_msg As ULong = 0
    Public Sub Send_Message(S As String)
        Dim M(S.Length - 1) As Byte
        Dim j As Integer
        For j = 0 To S.Length - 1
            M(j) = Asc(S(j))
        Next
        SetSerialControlWrite(True)
        Call delay_usec(3000)
        ' The timer starts just before Send_Array, so the wait below is measured from the start of
        ' transmission.
        Dim tmr_Send_msg As New clsTimer
        tmr_Send_msg.StartTimer()
        Call Send_Array(M)

        ' Ten microseconds are added to the computed time. For example, 12 characters give 1042 +
        ' 10 = 1052 µs before the line goes back to read mode.
        Dim t As ULong = get_serial_time(S.Length) + 10
        If UseStopWatch Then
            Call tmr_Send_msg.Wait(t)
        Else
            ' The busy-wait fallback adds another 100 µs on top of t.
            Call delay_usec(t + 100)
        End If
        SetSerialControlWrite(False)
    End Sub

    Public g_timer_calibration As Double = 30
    Public count_calibration As Integer = 0
    Public count_calibration_total As Integer = 0
    Dim g_check_timer As clsTimer

    ''' <summary>
    ''' Returns True while calibration should go on. The first call creates and starts
    ''' g_check_timer. Each later call stops it and compares its reading with the previous one in
    ''' g_timer_calibration, which starts at 30. A ratio within 5% extends the streak, and anything
    ''' else resets it. For example, 30 then 31 gives k ≈ 1.033 and counts, while 30 then 33 gives
    ''' 1.1 and resets. After 10 in-range readings in a row, the call returns False and sets
    ''' g_ok_calibration.
    ''' </summary>
    Public Function us_timer_calibration() As Boolean
        us_timer_calibration = True
        If g_check_timer Is Nothing Then
            g_check_timer = New clsTimer
            g_check_timer.StartTimer()
        Else
            g_check_timer.StopTimer()
            Dim t As Double = g_check_timer.get_calibration
            Dim k As Double = t / g_timer_calibration
            If k >= 0.95 And k <= 1.05 Then
                count_calibration += 1
                If count_calibration >= Serial_Bits_Per_One_Byte Then
                    us_timer_calibration = False
                    g_ok_calibration = True
                End If
            Else
                count_calibration = 0
            End If
            count_calibration_total += 1
            g_timer_calibration = t
        End If
    End Function


    ''' <summary>
    ''' A byte buffer that can grow. Prepare(C) enlarges D only when its capacity is below C, sizes
    ''' it to C + 1000 and keeps the existing contents. For example, Prepare(50) gives indexes 0 to
    ''' 1049. New calls Prepare(0), which does not allocate, so D is Nothing until a larger Prepare.
    ''' </summary>
    Public Class clsData
        Public D() As Byte
        Public Count As ULong
        Private Size As ULong = 0
        Public Sub Prepare(C As ULong)
            If Size < C Then
                Size = C + 1000 ''increase a little bit
                ReDim Preserve D(0 To Size - 1)
            End If
        End Sub

        Public Sub New()
            Call Prepare(0)
        End Sub
    End Class
    ''' <summary>
    ''' Marks every entry of all three image arrays as empty.
    ''' </summary>
    Public Sub init_rom_image_data()
        Dim kk As Integer
        For kk = 0 To rom_image_size_max - 1
            rom_image_sent(kk) = -1
            rom_image_recv(kk) = -1
            rom_image_want(kk) = -1
        Next
    End Sub

    Public Sub Init_Download_Image_Want()
        Dim kk As Integer
        For kk = 0 To rom_image_size_max - 1

            ' Rnd() * 1000 is rounded into 0 to 1000, and the loop below reduces it modulo 256 by
            ' repeated subtraction. For example, 700 becomes 444 and then 188.
            Dim w As Integer = Rnd() * 1000
            While w < 0
                w += 256
            End While
            While w >= 256
                w -= 256
            End While

            rom_image_want(kk) = w   ''set as image for testing 
        Next
    End Sub

    Public Sub init_download_image_recv()
        Dim kk As Integer
        For kk = 0 To rom_image_size_max - 1
            rom_image_recv(kk) = -1
        Next
    End Sub

    Public Sub init_download_image_sent()
        Dim kk As Integer
        For kk = 0 To rom_image_size_max - 1
            rom_image_sent(kk) = -1
        Next
    End Sub
    ''' <summary>
    ''' Returns True when every entry in the range read back equal to the wanted entry. Two -1
    ''' entries also count as equal, and a len of 0 gives True.
    ''' </summary>
    Function is_send_ok(ByVal offset As Integer, ByVal len As Integer) As Boolean
        Dim kk As Integer
        For kk = 0 To len - 1
            If rom_image_recv(offset + kk) <> rom_image_want(offset + kk) Then
                Return False
            End If
        Next
        Return True
    End Function


    ''' <summary>
    ''' Counts the entries of rom_image_want holding a byte (&gt;= 0) within active pages, walking
    ''' offset across each page's 1024 entries.
    ''' </summary>
    Public Function get_loaded_count() As Integer
        Dim l As Integer = 0
        For k = active_rom_pages.GetLowerBound(0) To active_rom_pages.GetUpperBound(0)
            If active_rom_pages(k) Then
                Dim offset As Integer = k * g_stm9_flash_sector_size
                Dim kk As Integer
                For kk = 0 To g_stm9_flash_sector_size - 1
                    If rom_image_want(offset) >= 0 Then
                        l += 1
                    End If
                    offset = offset + 1
                Next
            End If
        Next
        Return l
    End Function

    Function get_ok_count() As Integer
        Dim l As Integer = 0
        For k = active_rom_pages.GetLowerBound(0) To active_rom_pages.GetUpperBound(0)
            If active_rom_pages(k) Then
                Dim offset As Integer = k * g_stm9_flash_sector_size
                Dim kk As Integer
                For kk = 0 To g_stm9_flash_sector_size - 1
                    ' Entries where the wanted value is -1 are left out, so empty positions do not
                    ' count as verified bytes.
                    If (rom_image_recv(offset) = rom_image_want(offset)) And (rom_image_want(offset) >= 0) Then
                        l += 1
                    End If
                    offset = offset + 1
                Next
            End If
        Next
        Return l
    End Function

    Function get_sent_count() As Integer
        Dim l As Integer = 0
        For k = active_rom_pages.GetLowerBound(0) To active_rom_pages.GetUpperBound(0)
            If active_rom_pages(k) Then
                Dim offset As Integer = k * g_stm9_flash_sector_size
                Dim kk As Integer
                For kk = 0 To g_stm9_flash_sector_size - 1
                    ' get_sent_count and get_recv_count walk the pages the same way and count
                    ' entries of rom_image_sent or rom_image_recv that are not -1.
                    If (rom_image_sent(offset) >= 0) Then
                        l = l + 1
                    End If
                    offset = offset + 1
                Next
            End If
        Next
        Return l
    End Function

    Function get_recv_count() As Integer
        Dim l As Integer = 0
        For k = active_rom_pages.GetLowerBound(0) To active_rom_pages.GetUpperBound(0)
            If active_rom_pages(k) Then
                Dim offset As Integer = k * g_stm9_flash_sector_size
                Dim kk As Integer
                For kk = 0 To g_stm9_flash_sector_size - 1
                    If rom_image_recv(offset) >= 0 Then
                        l += 1
                    End If
                    offset = offset + 1
                Next
            End If
        Next
        Return l
    End Function

    Public Sub Send_Array(A() As Byte)
        ' A(0) is passed by reference, so the library reads A.Length bytes starting at that
        ' element.
        Call SI_Write(gSTM9_Handle, A(0), A.Length, gSTM9_NumDevices - 1, 0)
    End Sub

End Module
