' Drives a firmware update over a serial link from a Windows form. It loads an image file and
' checks its header and checksum, then erases target flash and sends the image in 1024-byte
' blocks, waiting for a reply after each block. Each exchange switches the line to write, sends a
' framed command with Send_Msg or one of the offset variants, switches back to read and polls
' read_all, which also parses any product-info reply through Check_Product_Info. SyncLock on
' lock_send and lock_recv orders access to the line among the click handlers, the timer_loop
' keep-alive and the background thread. timer_loop recomputes every button's state each tick from
' shared flags such as fBusy, g_downloading, f_bootloader_connected, downloaded_size and
' g_ok_calibration.
Imports ST32_Update.func
Imports ST32_Update.modSiDevice
Imports ST32_Update.modSTM9
Imports ST32_Update.mod_Delay
Public Class frmD840x_Update

    ''' <summary>
    ''' True while btnConnect_Click keeps sending the enter command. Clearing it (Stop, Exit or a
    ''' found reply) ends that loop.
    ''' </summary>
    Dim f_enter_bootloader As Boolean = False
    Dim f_bootloader_connected As Boolean = False
    Dim f_send_enter_bootloader_signal As Boolean = False
    Dim f_send_keep_bootloader_signal As Boolean = False
    Dim f_check_entered_bootloader_signal As Boolean = False
    ''' <summary>
    ''' Countdown in milliseconds to the next keep-alive send. timer_loop lowers it by its interval
    ''' each tick and reloads it to 1000.
    ''' </summary>
    Dim time_keep_bootloader_signal As Integer = 0
    ''' <summary>
    ''' Running total, in milliseconds, of keep-alive periods sent since the last keep reply.
    ''' Parse_Recv zeroes it, and Update_Connection_Status shows it divided by 1000 as "Timeout".
    ''' </summary>
    Dim time_sent_keep_bootloader_signal As Integer = 0
    Dim g_downloading As Boolean = False

    ''' <summary>
    ''' The two booting-signal characters must arrive back to back for Parse_Recv to count one
    ''' booting signal.
    ''' </summary>
    Const System_Booting_Signal_0 As String = ";"
    Const System_Booting_Signal_1 As String = "x"
    Const Recv_Bootloader_Keep_Signal As String = "b"
    ''' <summary>
    ''' The enter and keep commands are the same two characters. The device reply that read_all
    ''' searches for is Recv_Bootloader_Keep_Signal.
    ''' </summary>
    Const Command_Enter_Bootloader As String = ":B"
    Const Command_Bootloader_Keep_Signal As String = ":B"
    Const Command_ID As String = ":I"
    Const Command_Erase As String = ":E"
    ''' <summary>
    ''' The write command is three characters long, so each write frame has three command bytes
    ''' before its offset and length fields.
    ''' </summary>
    Const Command_Write As String = ".:W"
    Const Command_APP As String = ":A"

    ''' <summary>
    ''' These two String instances serve only as SyncLock targets. Click handlers take lock_send
    ''' before lock_recv.
    ''' </summary>
    Dim lock_recv As String = "Read Lock"
    Dim lock_send As String = "Send Lock"

    ''' <summary>
    ''' Erase length that btn_erase_all_Click uses for bootloader IDs 2 and &amp;H1000F.
    ''' </summary>
    Const ROM_SIZE As UInteger = 29696

    ''' <summary>
    ''' Count of running long operations. A handler raises it on entry and lowers it at the end, and
    ''' timer_loop enables the action buttons only while it is 0 (Stop only while it is above 0).
    ''' </summary>
    Dim fBusy As Integer = 0
    Dim g_check As Boolean = False
    Dim thr_recv As Threading.Thread

    Dim LockQueue As String = "Lock"
    ''' <summary>
    ''' Size of the receive ring buffer. msg_put_index and msg_get_index wrap to 0 when they reach
    ''' this length.
    ''' </summary>
    Const msg_queue_length As Integer = 1024000
    Dim msg_queue(msg_queue_length - 1) As Byte
    Dim msg_put_index As ULong = 0
    Dim msg_get_index As ULong = 0
    Dim count_recv As ULong = 0
    Dim count_sent As ULong = 0
    Dim f_wait_booting_signal As Boolean = False
    Dim i_step_parse As Integer = 0
    Dim count_booting_signal As ULong = 0

    ''' <summary>
    ''' x_ values hold what the latest parsed reply contained. The ID button handler copies them
    ''' into the g_ values once its exchange ends.
    ''' </summary>
    Dim x_App_Valid As Boolean = False
    Dim x_Bootloader_ID As UInteger = 0
    Dim g_App_Valid As Boolean = False
    Dim g_Bootloader_ID As UInteger = 0
    Dim g_info_matched As Boolean = False
    ''' <summary>
    ''' The 16 info bytes reported by the device. They are compared with the file's info array to
    ''' set g_info_matched.
    ''' </summary>
    Dim rom_info(len_info - 1) As Byte
    Dim g_rom_app_checked As Boolean = False
    Dim g_run As Boolean = False
    ''' <summary>
    ''' Handshake with btnDownload_Click: 1 while an erase runs and 2 once it is finished.
    ''' </summary>
    Dim g_erase_step As Integer = 0

    Private Sub frmD840x_Update_FormClosed(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosedEventArgs) Handles Me.FormClosed
        End

    End Sub
    ''' <summary>
    ''' fWrite selects the direction. Load passes 0 (False) and FormClosing passes 1 (True), and
    ''' each Integer converts to Boolean.
    ''' </summary>
    Sub WriteRead_Config(fWrite As Boolean)
        WriteRead_Value(fWrite, "config", "bootloader id", Me.text_target_bootloader_id.Text, "2")
        WriteRead_Value(fWrite, "config", "Force Delay Mode", Me.chk_force_delay_mode.Checked, False)
        WriteRead_Value(fWrite, "config", "Download Delay (ms)", Me.text_download_delay.Text, "40")
        WriteRead_Value(fWrite, "config", "Erase for Download", Me.chk_auto_erase.Checked, True)
    End Sub

    Private Sub frmD840x_Update_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        WriteRead_Config(1)
    End Sub

    Private Sub frmD840x_Update_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        WriteRead_Config(0)
        Start_Threads()
        ' The device-connection, main loop and calibration timers all start only after the
        ' settings are read and the background thread is running.
        Me.timer_check_device_connection.Enabled = True
        Me.timer_loop.Enabled = True
        Me.timer_calibration.Enabled = True
    End Sub
    Sub Update_Connection_Status()
        Dim S As String
        S = "DPC-11 "
        If g_si_device_connected Then
            S = S & "Connected"
            With Me.lbl_connection_status
                .ForeColor = Color.White
                .BackColor = Color.Blue
            End With
        Else
            S = S & "Disconnected"
            With Me.lbl_connection_status
                .ForeColor = Color.White
                .BackColor = Color.Red
            End With
        End If
        If count_recv > 0 Then S = S & " (Recv:" & count_recv & ")"
        If count_booting_signal > 0 Then S = S & " (Booting:" & count_booting_signal & ")"
        ' "/" is floating division, so 3000 accumulated ms shows as 3.
        S = S & " (Timeout:" & time_sent_keep_bootloader_signal / 1000 & ")"
        Me.lbl_connection_status.Text = S
        Me.lbl_connection_status.Visible = True
    End Sub
    Private Sub timer_check_device_connection_Tick(sender As System.Object, e As System.EventArgs) Handles timer_check_device_connection.Tick

        With timer_check_device_connection
            ' The timer is disabled while it works so that a slow connection check cannot overlap
            ' the next tick.
            .Enabled = False
            si_check_connection()
            Update_Connection_Status()
            .Enabled = True
        End With

    End Sub

    Private Sub btnConnect_Click(sender As System.Object, e As System.EventArgs) Handles btn_connect_bootloader.Click

        count_booting_signal = 0
        g_rom_app_checked = False
        f_bootloader_connected = False
        f_enter_bootloader = True
        f_wait_booting_signal = True
        Me.btn_connect_bootloader.Enabled = False
        ' t0 limits Application.DoEvents to about once a second, so clicks such as Stop are
        ' handled only at those moments.
        Dim t0 As DateTime = Now
        ' Both locks are held for the whole connect loop, so the background sender and the
        ' keep-alive in timer_loop wait until it ends.
        SyncLock lock_send
            SyncLock lock_recv
                While True
                    SetSerialControlWrite(True)
                    delay_usec(1000)
                    ' Ten repetitions give 30 bytes, each one a zero byte followed by ':' and 'B'.
                    Call Send_Msg(Command_Enter_Bootloader, 10)

                    SetSerialControlToRead(True)
                    delay_usec(5000)
                    Dim ret As String
                    ' Any bytes in the receive queue are read, hex-formatted and checked for the
                    ' keep character. The same read also feeds Check_Product_Info.
                    ret = read_all(Recv_Bootloader_Keep_Signal)

                    If InStr(ret, "FOUND") > 0 Then
                        Me.txt_status.Text = ret
                        Me.txt_status.Refresh()
                        f_enter_bootloader = False
                        f_bootloader_connected = True
                    End If

                    Dim t1 As DateTime = Now
                    Dim dt As TimeSpan = t1 - t0
                    If dt.TotalSeconds >= 1 Then
                        Application.DoEvents()
                        t0 = Now
                    End If
                    ' The loop ends only when a reply was found or when a Stop or Exit click,
                    ' handled during DoEvents, clears f_enter_bootloader.
                    If f_enter_bootloader = False Then
                        Exit While
                    End If
                End While
            End SyncLock
        End SyncLock


    End Sub
    ''' <summary>
    ''' Clearing f_enter_bootloader is what ends the btnConnect_Click loop the next time it runs
    ''' DoEvents.
    ''' </summary>
    Private Sub btn_stop_enter_bootloader_Click(sender As Object, e As EventArgs) Handles btn_stop_enter_bootloader.Click
        f_bootloader_connected = False
        f_enter_bootloader = False
        f_wait_booting_signal = False
        Call do_disconnected()
        Exit Sub
    End Sub

    Private Sub btnDone_Click(sender As System.Object, e As System.EventArgs) Handles btn_exit_bootloader.Click
        Dim ret As String

        ' The flags are reset before the exit command is sent, so timer_loop stops offering
        ' bootloader actions right away.
        Me.btn_exit_bootloader.Enabled = False
        g_rom_app_checked = False
        g_info_matched = False
        f_bootloader_connected = False
        f_enter_bootloader = False
        f_wait_booting_signal = False
        Call do_disconnected()

        SyncLock lock_send
            SyncLock lock_recv
                SetSerialControlWrite(True)
                Threading.Thread.Sleep(1)
                ' Sends a zero byte, ':' and 'A' once, then waits 100 ms in read mode and shows
                ' whatever reply has arrived as hex.
                Call Send_Msg(Command_APP, 1)

                SetSerialControlToRead(True)
                Threading.Thread.Sleep(100)
                ret = read_all("")
                Me.txt_status.Text = ret

                Call Clear_Serial_Read_Buffer()


            End SyncLock
        End SyncLock


        Me.btn_exit_bootloader.Enabled = True

        Exit Sub

    End Sub

    Private Sub Start_Threads()
        ' Thread_Recv runs as a background thread so that it does not keep the process alive.
        thr_recv = New Threading.Thread(AddressOf Thread_Recv)

        thr_recv.IsBackground = True
        thr_recv.Start()

    End Sub
    Sub End_Threads()
        thr_recv.Abort()
    End Sub

    ''' <summary>
    ''' Writes one byte at msg_put_index and advances it, wrapping to 0 at msg_queue_length.
    ''' count_recv counts every byte put, and Update_Connection_Status shows that count.
    ''' </summary>
    Public Sub msg_put(c As Byte)
        SyncLock LockQueue
            msg_queue(msg_put_index) = c
            msg_put_index = msg_put_index + 1
            count_recv = count_recv + 1
            If msg_put_index >= msg_queue_length Then msg_put_index = 0
        End SyncLock
    End Sub
    ''' <summary>
    ''' Returns the next byte as 0 to 255, or -1 when both indexes are equal, which means the ring
    ''' is empty. The Integer return type keeps -1 distinct from a byte value.
    ''' </summary>
    Public Function msg_get() As Integer
        SyncLock LockQueue
            If msg_put_index <> msg_get_index Then
                Dim c As Byte
                c = msg_queue(msg_get_index)
                msg_get_index = msg_get_index + 1
                If msg_get_index >= msg_queue_length Then msg_get_index = 0
                Return c
            End If
        End SyncLock
        Return -1
    End Function
    ''' <summary>
    ''' Moves every byte waiting in the device receive queue into the ring buffer. Returns False
    ''' when the port is not open or nothing was waiting.
    ''' </summary>
    Public Function Recv_String() As Boolean
        If g_si_open = False Then Return False

        Dim vRXSize As Integer = 0
        Dim dwExtra As Integer = 0

        SI_CheckRXQueue(gSTM9_Handle, vRXSize, dwExtra)

        If vRXSize > 0 Then
            ' The array has vRXSize + 1 elements because VB array bounds are upper indexes. Only
            ' the first vRXSize elements are filled and used.
            Dim c(vRXSize) As Byte
            SI_Read(gSTM9_Handle, c(0), vRXSize, 0, 0)
            Dim i As Integer
            For i = 0 To vRXSize - 1
                msg_put(c(i))
            Next i
            Return True
        End If
        Return False
    End Function
    ''' <summary>
    ''' The search text is converted to space-separated Hex2 codes, the same form used for the
    ''' received bytes, so the match is made on hex text. When that text occurs, " FOUND" is
    ''' appended. Callers test for that word with InStr.
    ''' </summary>
    Public Function read_all(search As String) As String
        Dim s As String
        s = ""
        Dim i As Integer
        For i = 0 To search.Length - 1
            If s <> "" Then s = s & " "
            s = s & Hex2(Asc(search(i)))
        Next
        Dim S_Ret As String
        S_Ret = ""

        Dim vRXSize As Integer = 0
        Dim dwExtra As Integer = 0

        ' Reads directly from the device queue without passing through the ring buffer. Bytes
        ' consumed here are not seen by Parse_Recv.
        SI_CheckRXQueue(gSTM9_Handle, vRXSize, dwExtra)

        If vRXSize > 0 Then
            Dim c(vRXSize) As Byte
            SI_Read(gSTM9_Handle, c(0), vRXSize, 0, 0)
            ' Every non-empty read is also tried as a product-info frame. Check_Product_Info
            ' resets x_App_Valid and x_Bootloader_ID first. A read that returns no bytes leaves
            ' the previous values unchanged.
            Call Check_Product_Info(c, vRXSize)
            For i = 0 To vRXSize - 1
                If S_Ret <> "" Then S_Ret = S_Ret & " "
                S_Ret = S_Ret & Hex2(c(i))
            Next i

        End If
        If search <> "" Then
            If InStr(S_Ret, s) > 0 Then
                S_Ret = S_Ret & " FOUND"
            End If
        End If
        Return S_Ret
    End Function

    ''' <summary>
    ''' Takes one byte per call from the ring. A ';' arms step 1, and an 'x' right after it counts a
    ''' booting signal. Example: ";x" counts once, ";;x" also counts because the second ';' re-arms,
    ''' and ";ax" does not count.
    ''' </summary>
    Public Function Parse_Recv()
        Dim c As Integer
        c = msg_get()
        If c >= 0 Then

            If c = Asc(System_Booting_Signal_0) Then
                i_step_parse = 1
            Else
                If i_step_parse = 1 Then
                    If c = Asc(System_Booting_Signal_1) Then
                        count_booting_signal = count_booting_signal + 1
                        If f_wait_booting_signal Then
                            f_wait_booting_signal = False
                            ' The first booting signal seen during a connect attempt converts the
                            ' wait into a request to send the enter signal.
                            f_send_enter_bootloader_signal = True

                        End If

                    End If
                    i_step_parse = 0
                End If
            End If

            ' While this check is enabled, any keep character marks the bootloader as connected
            ' and zeroes the timeout display.
            If f_check_entered_bootloader_signal Then
                If c = Asc(Recv_Bootloader_Keep_Signal) Then
                    f_bootloader_connected = True
                    time_sent_keep_bootloader_signal = 0
                End If
            End If
        End If


        Return False
    End Function
    ''' <summary>
    ''' Loops forever. While the port is open and the enter-sign box is checked, it sends the enter
    ''' command repeatedly with no pause between sends.
    ''' </summary>
    Private Sub Thread_Recv()
        While True

            SyncLock lock_recv
                If g_si_open And Me.chk_send_entersign.Checked Then

                    SyncLock lock_send

                        SetSerialControlWrite(True)
                        Call Send_Msg(Command_Enter_Bootloader, 1)

                    End SyncLock
                Else
                    ' Monitor.Wait releases lock_recv for up to 100 ms, so a UI handler waiting on
                    ' that lock can take it during the idle period.
                    Threading.Monitor.Wait(lock_recv, 100)
                End If
            End SyncLock

        End While
    End Sub
    Sub do_disconnected()
        lbl_connecting_status.Text = "Bootloader Disconnected"
        f_send_keep_bootloader_signal = False

    End Sub

    Private Sub timer_loop_Tick(sender As System.Object, e As System.EventArgs) Handles timer_loop.Tick
        ' This label text is replaced later in the same tick when the serial direction status is
        ' 1, 0 or -1.
        If f_enter_bootloader And f_wait_booting_signal Then
            lbl_connecting_status.Text = "서보 재연결"
        End If


        ' The timer interval is the elapsed time credited to the keep-alive countdown each tick.
        Dim tb_loop As Integer = timer_loop.Interval

        If g_si_serial_control_status_to_write = 1 Then
            lbl_connecting_status.Text = "(Write)"
        End If
        If g_si_serial_control_status_to_write = 0 Then
            lbl_connecting_status.Text = "(Read)"
        End If
        If g_si_serial_control_status_to_write = -1 Then
            lbl_connecting_status.Text = "(???)"
        End If

        If f_send_keep_bootloader_signal Then
            ' Example: with a 100 ms interval the countdown reaches 0 after 10 ticks. One ":B"
            ' frame is then sent, the countdown is reloaded to 1000 and the timeout total grows by
            ' 1000.
            time_keep_bootloader_signal = time_keep_bootloader_signal - tb_loop
            If time_keep_bootloader_signal <= 0 Then

                time_sent_keep_bootloader_signal = time_sent_keep_bootloader_signal + 1000


                time_keep_bootloader_signal = 1000

                ' Only lock_send is taken here, so this send cannot interleave with a handler that
                ' holds lock_send for a whole exchange.
                SyncLock lock_send

                    SetSerialControlWrite(True)
                    Threading.Thread.Sleep(1)
                    Call Send_Msg(Command_Enter_Bootloader, 1)
                    SetSerialControlToRead(True)

                End SyncLock

            End If
        End If
        Dim fChecked As Boolean
        fChecked = False
        ' The ID read from the device must equal the target ID text exactly as text before erase,
        ' download and read are offered in verify mode.
        If Me.text_checked_bootloader_id.Text = Me.text_target_bootloader_id.Text Then
            fChecked = True
        Else
            fChecked = False
        End If

        ' The first "=" assigns and the second compares, so the button is enabled exactly when
        ' g_si_want is False.
        Me.btn_open_serial.Enabled = g_si_want = False
        Me.btn_close_serial.Enabled = g_si_open

        Me.btn_connect_bootloader.Enabled = f_enter_bootloader = False And g_si_open = True And f_bootloader_connected = False
        Me.btn_connect_bootloader.Visible = Me.chk_verify.Checked
        Me.btn_stop_enter_bootloader.Enabled = f_enter_bootloader = True And f_bootloader_connected = False
        Me.btn_stop_enter_bootloader.Visible = Me.chk_verify.Checked
        ' In VB "And" binds tighter than "Or", so this reads as: entering, or connected, or both
        ' check boxes cleared.
        Me.btn_exit_bootloader.Enabled = f_enter_bootloader = True Or f_bootloader_connected = True Or Me.chk_send_entersign.Checked = False And Me.chk_verify.Checked = False
        Me.btn_product_id.Enabled = fBusy = 0 And g_si_open = True And g_ok_calibration And g_downloading = False And f_bootloader_connected = True
        Me.btn_product_id.Visible = Me.chk_verify.Checked
        Me.chk_send_entersign.Enabled = g_si_device_connected = True And g_si_open = True
        Me.chk_send_entersign.Visible = Me.chk_verify.Checked = False

        Me.btn_read.Visible = Me.chk_verify.Checked

        If Me.chk_verify.Checked Then

            ' In verify mode, erase and download also require the device ID from the last ID check
            ' to equal the target ID as a number. Download also needs a loaded image.
            Me.btn_erase.Enabled = fChecked = True And fBusy = 0 And g_si_open = True And g_ok_calibration And g_downloading = False And f_bootloader_connected = True And (g_Bootloader_ID = Val(Me.text_target_bootloader_id.Text))
            Me.btn_download.Enabled = fChecked = True And fBusy = 0 And g_si_open = True And g_ok_calibration And g_downloading = False And f_bootloader_connected = True And (g_Bootloader_ID = Val(Me.text_target_bootloader_id.Text)) And downloaded_size > 0
        Else
            ' Without verify, no connection or ID check is needed. Only a loaded image,
            ' calibration, no running job and a cleared enter-sign box are required.
            Me.btn_erase.Enabled = g_si_open = True And g_ok_calibration And fBusy = 0 And g_downloading = False And Me.chk_send_entersign.Checked = False And downloaded_size > 0
            Me.btn_download.Enabled = g_si_open = True And g_ok_calibration And fBusy = 0 And g_downloading = False And Me.chk_send_entersign.Checked = False And downloaded_size > 0
        End If
        Me.btn_erase_all.Enabled = Me.btn_erase.Enabled
        Me.btn_read.Enabled = fChecked = True And fBusy = 0 And g_si_open = True And g_ok_calibration And g_downloading = False And f_bootloader_connected = True
        Me.btnStop.Enabled = fBusy > 0 And g_si_open = True And g_ok_calibration And f_bootloader_connected = True

        ' g_check is set at the end of a download, so the ID check runs by itself as soon as its
        ' button becomes enabled again.
        If Me.btn_product_id.Enabled And g_check Then
            g_check = False
            btn_product_id.PerformClick()
        End If
        Me.lbl_rom_app_ok.Visible = g_ok_calibration And g_App_Valid And g_rom_app_checked And Me.chk_verify.Checked
        Me.lbl_rom_app_not_checked.Visible = g_ok_calibration And g_rom_app_checked = False And Me.chk_verify.Checked
        Me.lbl_rom_app_not_ok.Visible = g_ok_calibration And g_App_Valid = False And g_rom_app_checked And Me.chk_verify.Checked

        Me.lbl_rom_app_matched.Visible = g_ok_calibration And g_App_Valid And g_rom_app_checked And g_info_matched And downloaded_size > 0 And Me.chk_verify.Checked
        Me.lbl_rom_app_not_mached.Visible = g_ok_calibration And g_App_Valid And g_rom_app_checked And g_info_matched = False And downloaded_size > 0 And Me.chk_verify.Checked

        Me.lbl_file_not_loaded.Visible = g_ok_calibration And downloaded_size = 0
        Me.lbl_file_info.Visible = g_ok_calibration And downloaded_size > 0
        Me.text_file_info.Visible = g_ok_calibration And downloaded_size > 0
        ' Both info strings are rebuilt on every tick, so they follow a new file load or a new ID
        ' reply without any other refresh.
        Me.text_file_info.Text = get_file_info_string()
        Me.lbl_rom_app_info.Visible = g_ok_calibration And g_rom_app_checked And Me.chk_verify.Checked
        Me.text_rom_app_info.Visible = g_ok_calibration And g_rom_app_checked And Me.chk_verify.Checked
        Me.text_rom_app_info.Text = get_rom_info_string()
        Me.lbl_bootloader_id_not_matched.Visible = fChecked = False And Me.chk_verify.Checked

    End Sub
    ''' <summary>
    ''' Each repetition is a zero byte followed by the command characters. Example: ":I" with
    ''' n_repeat 1 gives 3 bytes. After sending, it waits get_serial_time(c.Length) microseconds,
    ''' measured from before the send.
    ''' </summary>
    Public Sub Send_Msg(s As String, n_repeat As UInteger)
        Dim i As Integer
        If s <> "" Then
            Dim buf(s.Length - 1) As Byte
            For i = 0 To buf.Length - 1
                buf(i) = Asc(s(i))
            Next

            If buf.Length > 0 Then
                ' Array size is (1 + command length) * n_repeat. The - 1 is there because VB
                ' bounds are upper indexes.
                Dim c((1 + buf.Length) * n_repeat - 1) As Byte
                Dim p As Integer
                p = 0
                Dim i_rep As Integer
                For i_rep = 0 To n_repeat - 1
                    c(p) = 0
                    p = p + 1
                    For i = 0 To buf.Length - 1
                        c(p) = buf(i)
                        p = p + 1
                    Next
                Next

                Dim C_Elapsed As clsTimer
                C_Elapsed = New clsTimer
                C_Elapsed.StartTimer()
                Dim usec_next As ULong

                Send_Array(c)

                usec_next = get_serial_time(c.Length)

                C_Elapsed.Wait(usec_next)

            End If
        End If

    End Sub
    ''' <summary>
    ''' Frame layout: command characters, then offset and length, each as two little-endian bytes.
    ''' Example: ":E" with offset 0 and length 29696 (&amp;H7400) gives ':' 'E' 00 00 00 74. Only
    ''' the low 16 bits of each value are sent.
    ''' </summary>
    Public Sub Send_Msg_Offset_Bytes(s As String, offset As UInteger, bytes As UInteger)
        Dim i As Integer
        If s <> "" Then
            Dim p As Integer
            Dim buf() As Byte
            p = 0
            ReDim buf(s.Length - 1 + 4)
            For i = 0 To s.Length - 1
                buf(i) = Asc(s(i))
                p = p + 1
            Next
            buf(p) = (offset Mod &H100) : p = p + 1
            buf(p) = (offset \ &H100) Mod &H100 : p = p + 1
            buf(p) = (bytes Mod &H100) : p = p + 1
            buf(p) = (bytes \ &H100) Mod &H100 : p = p + 1
            If buf.Length > 0 Then
                SyncLock lock_recv
                    Dim C_Elapsed As clsTimer
                    C_Elapsed = New clsTimer
                    C_Elapsed.StartTimer()
                    Dim usec_next As ULong
                    Send_Array(buf)
                    ' The extra 100 µs lets the last byte clear the line. The read buffer is then
                    ' emptied, which drops any echo of the frame.
                    usec_next = get_serial_time(buf.Length()) + 100
                    C_Elapsed.Wait(usec_next)
                    Clear_Serial_Read_Buffer()
                End SyncLock
            End If

        End If

    End Sub
    ''' <summary>
    ''' Same header as Send_Msg_Offset_Bytes, followed by bytes of data taken from D starting at
    ''' Pos. Pos is ByRef, so the caller's position moves forward by bytes. Example: ".:W" with 1024
    ''' data bytes makes a 1031-byte frame.
    ''' </summary>
    Public Sub Send_Msg_Offset_Bytes_Data(s As String, offset As UInteger, bytes As UInteger, ByRef D() As Byte, ByRef Pos As ULong)
        Dim i As Integer
        If s <> "" Then
            Dim p As Integer
            Dim buf() As Byte
            p = 0
            ' Size is command length + 4 header bytes + bytes. The - 1 is needed because VB bounds
            ' are upper indexes.
            ReDim buf(s.Length - 1 + 4 + bytes)
            For i = 0 To s.Length - 1
                buf(i) = Asc(s(i))
                p = p + 1
            Next
            buf(p) = (offset Mod &H100) : p = p + 1
            buf(p) = (offset \ &H100) Mod &H100 : p = p + 1
            buf(p) = (bytes Mod &H100) : p = p + 1
            buf(p) = (bytes \ &H100) Mod &H100 : p = p + 1
            Dim j As Integer
            For j = 0 To bytes - 1
                buf(p) = D(Pos) : p = p + 1 : Pos = Pos + 1
            Next
            If buf.Length > 0 Then
                SyncLock lock_recv
                    Dim C_Elapsed As clsTimer
                    C_Elapsed = New clsTimer
                    C_Elapsed.StartTimer()
                    Dim usec_next As ULong
                    Send_Array(buf)
                    usec_next = get_serial_time(buf.Length()) + 100
                    C_Elapsed.Wait(usec_next)
                    Clear_Serial_Read_Buffer()
                End SyncLock
            End If

        End If

    End Sub
    Private Sub btn_open_serial_Click(sender As System.Object, e As System.EventArgs) Handles btn_open_serial.Click
        g_si_want = True
    End Sub
    Private Sub btn_close_serial_Click(sender As System.Object, e As System.EventArgs) Handles btn_close_serial.Click
        g_si_want = False
    End Sub
    Function get_rom_info_string() As String
        Dim S As String
        S = ""

        For i = 0 To len_info - 1
            If i <> 0 Then S = S & " "
            S = S & Hex2(rom_info(i))
        Next

        Return S
    End Function
    ''' <summary>
    ''' Sets g_info_matched only when all len_info bytes of the device's rom_info equal the file's
    ''' info bytes.
    ''' </summary>
    Sub Check_Info_ROM_and_FILE()

        g_info_matched = False

        Dim R As Boolean
        R = True

        For i = 0 To len_info - 1
            If rom_info(i) <> info(i) Then
                R = False
                Exit For
            End If
        Next

        g_info_matched = R

    End Sub
    ''' <summary>
    ''' Looks for the first 'S' from the start and the last 'E' or 'X' from the end. The bytes
    ''' between them are the payload: info bytes, an app-valid flag, the bootloader ID and a
    ''' checksum. The checksum is computed over the 'S' byte and the payload without its checksum
    ''' bytes, using clsChecksum.
    ''' </summary>
    Sub Check_Product_Info(ByRef A() As Byte, vLen As Integer)
        x_App_Valid = False
        x_Bootloader_ID = 0

        If 0 < vLen Then
            Dim i As Integer
            Dim iE As Integer
            Dim S As String
            i = 0
            iE = vLen - 1
            S = ""
            While (i < iE) And (A(i) <> Asc("S"))
                i = i + 1
            End While

            ' Scans backward from the last byte. S stays empty when no 'E' or 'X' lies after index
            ' i, and then nothing is parsed.
            While i < iE
                If A(iE) = Asc("E") Or A(iE) = Asc("X") Then
                    S = Chr(A(iE))
                    Exit While
                End If
                iE = iE - 1
            End While
            If S <> "" And i < iE Then

                If S = "E" Then
                    ' An 'E' frame ends in three checksum bytes (add, xor1, xor2) just before the
                    ' 'E'.
                    If iE - i - 1 > 3 Then
                        Dim c As clsChecksum
                        Dim j As Integer

                        c = New clsChecksum
                        For j = i To iE - 3 - 1
                            c.Calc(A(j))

                        Next
                        If c.x_add = A(iE - 3) And c.x_xor1 = A(iE - 2) And c.x_xor2 = A(iE - 1) Then

                            Dim R As Boolean = False

                            ' Example: 'S' at 0 and 'E' at 23 gives a 22-byte payload: info in
                            ' 1..16, flag at 17, a two-byte little-endian ID at 18..19 and the
                            ' checksum at 20..22. A 23-byte payload carries a three-byte ID
                            ' instead.
                            If (iE - i - 1) = 22 Then
                                R = True
                                x_App_Valid = A(i + len_info + 1) = 1
                                x_Bootloader_ID = A(i + len_info + 1 + 1) + A(i + len_info + 1 + 2) * 256
                            End If

                            If (iE - i - 1) = 23 Then
                                R = True
                                x_App_Valid = A(i + len_info + 1) = 1
                                x_Bootloader_ID = A(i + len_info + 1 + 1) + A(i + len_info + 1 + 2) * 256 + A(i + len_info + 1 + 3) * 256 * 256
                            End If
                            ' rom_info is updated only when the payload length was 22 or 23. Other
                            ' lengths with a valid checksum change nothing here.
                            If R Then
                                Dim j2 As Integer
                                For j2 = 0 To len_info - 1
                                    rom_info(j2) = A(i + 1 + j2)
                                Next

                            End If

                        End If

                    End If


                Else
                    ' An 'X' frame has two checksum bytes (add, xor1) and a four-byte
                    ' little-endian ID.
                    If iE - i - 1 > 2 Then
                        Dim c As clsChecksum
                        Dim j As Integer

                        c = New clsChecksum
                        For j = i To iE - 2 - 1
                            c.Calc(A(j))
                        Next

                        If c.x_add = A(iE - 2) And c.x_xor1 = A(iE - 1) Then
                            x_App_Valid = A(i + len_info + 1) = 1
                            x_Bootloader_ID = A(i + len_info + 1 + 1) + A(i + len_info + 1 + 2) * 256 + A(i + len_info + 1 + 3) * 256 * 256 + A(i + len_info + 1 + 4) * 256 * 256 * 256

                            Dim j2 As Integer
                            For j2 = 0 To len_info - 1
                                rom_info(j2) = A(i + 1 + j2)
                            Next
                        End If

                    End If
                End If
            End If
        End If

        ' Runs after every parse attempt, even a failed one, so g_info_matched always reflects the
        ' current rom_info.
        Check_Info_ROM_and_FILE()
    End Sub
    Private Sub btn_check_product_id_Click(sender As Object, e As EventArgs) Handles btn_product_id.Click
        fBusy = fBusy + 1
        Me.btn_product_id.Enabled = False
        SyncLock lock_send
            SyncLock lock_recv
                Me.txt_status.Text = ""
                Me.txt_status.Refresh()

                SetSerialControlWrite(True)
                Threading.Thread.Sleep(1)
                ' Sends ":I" and waits 300 ms in read mode. The reply is then read, shown as hex
                ' below two header lines that label each byte's position, and parsed.
                Call Send_Msg(Command_ID, 1)

                SetSerialControlToRead(True)
                Threading.Thread.Sleep(300)

                Me.txt_status.Text = ""
                Me.txt_status.Text = Me.txt_status.Text & "SS                                                 OK V1 V2 V3 C1 C2 C3 EE" + vbCrLf
                Me.txt_status.Text = Me.txt_status.Text & "53 00 01 02 03 04 05 06 07 08 09 0A 0B 0C 0D 0E 0F OK V1 V2 V3 C1 C2 C3 45" + vbCrLf

                Me.txt_status.Text = Me.txt_status.Text & read_all("") & vbCrLf


                Me.txt_status.Refresh()

                Call Clear_Serial_Read_Buffer()


            End SyncLock
        End SyncLock
        ' If read_all got no bytes, the x_ values are still those of the previous parse, so the
        ' shown ID may be an old one.
        g_Bootloader_ID = x_Bootloader_ID
        g_App_Valid = x_App_Valid
        Me.text_checked_bootloader_id.Text = g_Bootloader_ID
        g_rom_app_checked = True
        fBusy = fBusy - 1

        Exit Sub

    End Sub

    ''' <summary>
    ''' The erase length is downloaded_size rounded up to a whole number of flash sectors. Example:
    ''' if the sector size were 1024, 5000 bytes would round up to 5120.
    ''' </summary>
    Private Sub btn_erase_Click(sender As Object, e As EventArgs) Handles btn_erase.Click
        Dim usize As Integer

        usize = downloaded_size

        Dim n As Integer
        n = usize Mod g_stm9_flash_sector_size
        If n > 0 Then usize = usize + (g_stm9_flash_sector_size - n)

        fBusy = fBusy + 1
        Me.btn_erase.Enabled = False
        Me.text_result.Text = "Erasing"
        Me.text_result.Refresh()

        ' btnDownload_Click waits on this value. It must reach 2 at the end of this handler,
        ' whichever way the exchange ends.
        g_erase_step = 1
        g_rom_app_checked = False
        SyncLock lock_send
            SyncLock lock_recv
                g_run = True

                Me.txt_status.Text = ""
                Me.txt_status.Refresh()

                SetSerialControlWrite(True)
                Threading.Thread.Sleep(1)
                Call Send_Msg_Offset_Bytes(Command_Erase, 0, usize)
                ' In verify mode, the wait ends when an 'e' reply arrives or when Stop (handled by
                ' DoEvents) clears g_run. With no reply and no Stop it keeps waiting. Without
                ' verify, a fixed 1 s pause replaces the reply.
                If chk_verify.Checked Then
                    Call Clear_Serial_Read_Buffer()

                    SetSerialControlToRead(True)
                    While True
                        Threading.Thread.Sleep(1)
                        Application.DoEvents()
                        Dim ret As String
                        ret = read_all("e")
                        Me.txt_status.Text = Me.txt_status.Text & ret
                        Me.txt_status.Refresh()
                        If InStr(ret, "FOUND") > 0 Then
                            Exit While
                        End If
                        If g_run = False Then Exit While
                    End While

                    Call Clear_Serial_Read_Buffer()
                Else
                    Threading.Thread.Sleep(1000)

                End If

            End SyncLock
        End SyncLock
        g_erase_step = 2

        Me.text_result.Text = "Erase Done"
        Me.text_result.Refresh()

        fBusy = fBusy - 1

        Exit Sub
    End Sub

    ''' <summary>
    ''' Clearing g_run ends the erase and download wait loops the next time they test it after
    ''' DoEvents.
    ''' </summary>
    Private Sub btnStop_Click(sender As System.Object, e As System.EventArgs) Handles btnStop.Click
        g_run = False
    End Sub

    Const key_length As Integer = 2
    Const step_length As Integer = 2
    Const line_size As Integer = 16
    Dim Key(key_length - 1) As Byte
    Dim AKey As Byte

    Sub Init_Encode()
        Key(0) = 1
        Key(1) = 2

        AKey = 0

    End Sub

    Sub Encode_MEM(ByRef D() As Byte)
        Dim n As Integer
        n = D.Length
        Dim i As Integer
        i = 0
        While n > 0
            Dim j As Integer
            For j = 0 To 15
                Dim c As Byte
                c = D(i)
                Dim k As Byte
                k = Key(j Mod 2)
                If k = 1 Then
                    c = ((c * 64) Mod 256) Or (c \ 4)
                ElseIf k = 2 And 1 Then
                    c = c Xor &H7B
                ElseIf k = 3 And 0 Then
                    c = (c \ 16) Or (c \ 16 * 16)
                ElseIf k = 4 And 0 Then
                    c = c Xor 3
                End If
                c = ((c + AKey)) Mod 256
                D(i) = c
                i = i + 1
            Next
            n = n - 16

            Key(0) = Key(0) + 1
            Key(0) = Key(0) Mod 8
        End While

    End Sub
    ''' <summary>
    ''' Optionally erases first, then sends download_image in blocks of up to 1024 bytes, each with
    ''' its flash offset. It then reports the erase, send and total times in text_result.
    ''' </summary>
    Private Sub btnDownload_Click(sender As Object, e As EventArgs) Handles btn_download.Click
        Me.btn_download.Enabled = False
        fBusy = fBusy + 1

        Dim t_start As DateTime = Now

        Dim b_auto_erase As Boolean
        b_auto_erase = Me.chk_auto_erase.Checked


        ' PerformClick runs the erase handler, and the loop keeps the UI alive until that handler
        ' sets g_erase_step to 2.
        If b_auto_erase Then
            g_erase_step = 0
            btn_erase.PerformClick()
            Do
                Threading.Thread.Sleep(100)
                Application.DoEvents()
            Loop While g_erase_step <> 2
        End If
        Dim t_erase As DateTime = Now

        Me.text_result.Text = "Downloading"
        Me.text_result.Refresh()


        Dim b_ForceDelayMode As Boolean
        b_ForceDelayMode = Me.chk_force_delay_mode.Checked

        g_rom_app_checked = False
        g_downloading = True

        Dim Down As String
        Down = ""
        ' In forced delay mode the line stays in write mode for the whole transfer, and each block
        ' is followed by a fixed pause instead of a reply.
        If b_ForceDelayMode Then
            SetSerialControlWrite(True)
        End If

        SyncLock lock_send
            SyncLock lock_recv
                g_run = True

                Dim pos As Integer

                Dim remain As Integer

                pos = 0
                Dim image_pos As ULong
                remain = downloaded_size
                image_pos = 0
                Me.prog.Minimum = 0
                Me.prog.Maximum = remain
                Me.prog.Visible = True
                Me.prog.Refresh()

                Me.txt_status.Text = ""
                Me.txt_status.Refresh()

                ' Example: 2500 bytes go out as blocks of 1024, 1024 and 452 at offsets 0, &H400
                ' and &H800. The first block shows CInt(1024 * 100 / 2500) = 41%.
                While remain > 0
                    Dim f_possible As Boolean
                    f_possible = False
                    Me.txt_status.Text = "Send " & Hex(pos) & vbCrLf & Me.txt_status.Text
                    Me.txt_status.Refresh()
                    Dim n As Integer
                    n = remain
                    If n > 1024 Then n = 1024
                    Me.text_result.Text = "Sending " & CInt(((pos + n) * 100) / Me.prog.Maximum) & "%"
                    Me.text_result.Refresh()
                    Me.prog.Value = pos + n
                    Me.prog.Refresh()

                    If b_ForceDelayMode = False Then
                        SetSerialControlWrite(True)
                    End If
                    Threading.Thread.Sleep(10)
                    ' image_pos is passed ByRef and advances by n inside the call, so it always
                    ' points at the next unsent byte of download_image.
                    Call Send_Msg_Offset_Bytes_Data(Command_Write, pos, n, download_image, image_pos)

                    If b_ForceDelayMode = False Then
                        SetSerialControlToRead(True)
                    End If

                    If b_ForceDelayMode Then
                        Dim delay As Integer
                        ' The pause comes from the delay text box (saved default "40"). Val gives
                        ' 0 for non-numeric text.
                        delay = Val(Me.text_download_delay.Text)
                        Threading.Thread.Sleep(delay)
                        f_possible = True
                    Else
                        Dim ElapsedTime As Double
                        ElapsedTime = 0
                        While True
                            Threading.Thread.Sleep(5)
                            ElapsedTime = ElapsedTime + 5
                            ' DoEvents lets btnStop_Click run and clear g_run. The ways out of
                            ' this loop are the "w" reply, Stop, and no reply within 1000 ms.
                            Application.DoEvents()
                            Dim ret As String
                            ret = read_all("w")
                            If InStr(ret, "FOUND") > 0 Then
                                f_possible = True
                                Exit While
                            End If
                            If ElapsedTime >= 1000 Then
                                Exit While
                            End If
                            If g_run = False Then Exit While
                        End While
                    End If
                    ' The position advances only when the block got its reply. After a stop or a
                    ' timeout, remain is therefore not 0 and the result is "Fail".
                    If f_possible = False Then
                        Exit While
                    End If
                    pos = pos + n
                    remain = remain - n
                    If g_run = False Then Exit While

                End While
                If remain = 0 Then
                    Down = "Succ"

                Else
                    Down = "Fail"
                End If

            End SyncLock
        End SyncLock

        ' Timing is taken after both locks are released. delta1 is the erase phase and delta2 the
        ' send phase.
        Dim t_send As DateTime = Now

        Me.prog.Visible = False
        If b_ForceDelayMode Then
            SetSerialControlToRead(True)
        End If

        Dim delta1, delta2, delta_total As TimeSpan
        delta1 = t_erase - t_start
        delta2 = t_send - t_erase
        delta_total = t_send - t_start

        If b_auto_erase Then
            Me.text_result.Text = "Total " & delta_total.TotalSeconds & " (erase:" & delta1.TotalSeconds & ", send:" & delta2.TotalSeconds & ")"
        Else
            Me.text_result.Text = "Send in " & delta_total.TotalSeconds
        End If
        Me.text_result.Refresh()

        g_downloading = False
        fBusy = fBusy - 1

        ' Asks timer_loop to run an ID check once its button is enabled again, which refreshes the
        ' app-valid and info-match labels.
        g_check = True
        Exit Sub
    End Sub

    ''' <summary>
    ''' Re-enables itself only while us_timer_calibration returns True. Once calibration is done,
    ''' the timer stays off and g_ok_calibration unlocks the action buttons.
    ''' </summary>
    Private Sub timer_calibration_Tick(sender As System.Object, e As System.EventArgs) Handles timer_calibration.Tick
        With timer_calibration
            .Enabled = False
            .Enabled = us_timer_calibration()
            Me.txt_status.Text = g_timer_calibration & " (" & count_calibration_total & ")"
            If .Enabled Then
                Me.text_result.Text = "Please Wait ..." & g_timer_calibration
            Else
                Me.text_result.Text = "OK, Ready." & g_timer_calibration

            End If
        End With
    End Sub

    ''' <summary>
    ''' File layout: 8 ID characters, 1 mode byte, a 4-byte little-endian image length L, 16 info
    ''' bytes, L image bytes and 3 checksum bytes. The total is 32 + L bytes.
    ''' </summary>
    Const len_file_id As Integer = 8
    Const len_enc As Integer = 1
    Const len_image_size As Integer = 4
    Const len_info As Integer = 16
    Const len_download_image_max As Integer = 29696
    Const len_file_checksum As Integer = 3

    Dim file_id As String = ""
    Dim file_checksum(len_file_checksum - 1) As Byte
    Dim info(len_info - 1) As Byte
    ''' <summary>
    ''' Holds at most len_download_image_max bytes. downloaded_size is the number of valid bytes,
    ''' and 0 means no file is loaded.
    ''' </summary>
    Dim download_image(len_download_image_max - 1) As Byte
    Dim downloaded_size As Long = 0

    Const s_file_id = "VALDANIA002"

    ''' <summary>
    ''' downloaded_size is reset first, so any rejection leaves no image loaded. Info and image
    ''' bytes are kept only after the length check and the checksum check both pass.
    ''' </summary>
    Sub open_file_xhy(ByRef D() As Byte)
        downloaded_size = 0
        If D.Length > 0 Then
            Dim i As Integer
            i = 0

            file_id = ""
            For j = 0 To len_file_id - 1
                file_id = file_id & Chr(D(i))
                i = i + 1

            Next

            ' Only the first len_file_id characters of s_file_id are compared.
            If file_id = Mid(s_file_id, 1, len_file_id) Then
                If D(i) = Asc("Y") Then
                    i = i + 1

                    Dim L As ULong
                    Dim mut As ULong

                    mut = 1
                    L = 0

                    ' Little-endian: the bytes 00 04 00 00 give L = 4 * 256 = 1024.
                    For j = 0 To len_image_size - 1
                        Dim d2 As ULong

                        d2 = D(i)
                        i = i + 1
                        L = L + d2 * mut
                        mut = mut * 256
                    Next

                    ' Example: L = 1000 is accepted only when the file is exactly 1032 bytes long
                    ' and 1000 is within the image capacity.
                    If (len_file_id + len_enc + len_image_size + len_info + L + len_file_checksum) = D.Length And L <= len_download_image_max Then
                        For k = 0 To len_info - 1
                            info(k) = D(i)
                            i = i + 1

                        Next

                        Dim c As clsChecksum
                        c = New clsChecksum
                        Dim j As Integer
                        ' The checksum covers every byte except the last three, which hold the
                        ' expected add, xor1 and xor2 values.
                        For j = 0 To D.Length - len_file_checksum - 1
                            c.Calc(D(j))
                        Next
                        Dim R_chksum As Boolean

                        R_chksum = False
                        For k = 0 To len_file_checksum - 1
                            file_checksum(k) = D(D.Length - len_file_checksum + k)

                        Next

                        If file_checksum(0) = c.x_add And file_checksum(1) = c.x_xor1 And file_checksum(2) = c.x_xor2 Then
                            R_chksum = True

                        End If

                        If R_chksum Then

                            ' download_image holds len_download_image_max (29696) bytes; a longer
                            ' image was refused above as "File has error".
                            For j = 0 To L - 1
                                download_image(j) = D(i)
                                i = i + 1

                            Next
                            downloaded_size = L

                            Call MsgBox("Load OK")

                        Else
                            Call MsgBox("File Chksum error")
                        End If


                    Else
                        Call MsgBox("File has error")
                    End If
                Else
                    Call MsgBox("Not Supported File")
                End If
            Else
                Call MsgBox("Not Supported File: " & file_id & vbCrLf & "Support: " & s_file_id)
            End If
        Else
            Call MsgBox("File Open Error: file size is zero")
        End If
        ' A failed load clears g_info_matched. A successful load compares the new info bytes with
        ' the last rom_info read from the device.
        If downloaded_size > 0 Then
            Check_Info_ROM_and_FILE()
        Else
            g_info_matched = False
        End If
    End Sub

    Function get_file_info_string() As String
        Dim S As String
        S = ""

        For i = 0 To len_info - 1
            If i <> 0 Then S = S & " "
            S = S & Hex2(info(i))
        Next

        Return S
    End Function

    Private Sub btn_load_bin_Click(sender As Object, e As EventArgs) Handles btn_load_bin.Click
        Dim vw As OpenFileDialog

        vw = Me.openFile
        ' Clearing FileName first means a cancelled dialog leaves it empty, so nothing is loaded.
        vw.FileName = ""
        vw.Filter = "XHY|*.xhy"
        vw.ShowDialog()

        Dim s_file As String
        s_file = ""

        If vw.FileName <> "" Then
            s_file = vw.FileName
            Dim D() As Byte
            D = My.Computer.FileSystem.ReadAllBytes(s_file)
            If D Is Nothing Then
                Call MsgBox("File Open Error")
            Else
                Call open_file_xhy(D)
            End If
        End If
    End Sub

    Private Sub btn_exit_Click(sender As Object, e As EventArgs) Handles btn_exit.Click
        Me.Close()
    End Sub

    ''' <summary>
    ''' Erases a fixed length chosen by the numeric target ID: ROM_SIZE for 2 and &amp;H1000F, and
    ''' 32768 for &amp;H1000E. Val gives 0 for non-numeric text, so that case ends with the
    ''' support-list message.
    ''' </summary>
    Private Sub btn_erase_all_Click(sender As Object, e As EventArgs) Handles btn_erase_all.Click
        Dim n_erase As Integer

        n_erase = 0

        Dim id As Integer
        id = 0
        Try
            id = Val(Me.text_target_bootloader_id.Text)
        Catch ex As Exception

        End Try
        If id = 2 Then
            n_erase = ROM_SIZE
        End If
        If id = &H1000E Then
            n_erase = 32768
        End If
        If id = &H1000F Then
            n_erase = ROM_SIZE
        End If

        If n_erase = 0 Then
            Dim smsg As String
            smsg = "Check Target Bootloader ID"
            smsg = smsg & vbCrLf & "Support List:"
            smsg = smsg & vbCrLf & "  2 (RB950,HLS12)"
            smsg = smsg & vbCrLf & "  65550 0x0001000E (DB950)"
            smsg = smsg & vbCrLf & "  65551 0x0001000F (HLS12 H2)"
            Call MsgBox(smsg)
            Exit Sub
        End If
        ' Only a Yes answer continues. The erase covers the whole chosen length from offset 0.
        If MsgBox("Erase All include Config Data", vbYesNo) <> vbYes Then
            Exit Sub
        End If
        fBusy = fBusy + 1
        Me.btn_erase_all.Enabled = False
        Me.text_result.Text = "Erasing All"
        Me.text_result.Refresh()

        g_erase_step = 1
        g_rom_app_checked = False
        SyncLock lock_send
            SyncLock lock_recv
                g_run = True

                Me.txt_status.Text = ""
                Me.txt_status.Refresh()

                SetSerialControlWrite(True)
                Threading.Thread.Sleep(1)
                Call Send_Msg_Offset_Bytes(Command_Erase, 0, n_erase)
                ' Here the read buffer is cleared before switching to read, and the wait follows
                ' the same 'e'-or-Stop rule as btn_erase_Click.
                Call Clear_Serial_Read_Buffer()
                If chk_verify.Checked Then
                    SetSerialControlToRead(True)
                    While True

                        Threading.Thread.Sleep(1)
                        Application.DoEvents()
                        Dim ret As String
                        ret = read_all("e")
                        Me.txt_status.Text = Me.txt_status.Text & ret
                        Me.txt_status.Refresh()
                        If InStr(ret, "FOUND") > 0 Then Exit While
                        If g_run = False Then Exit While
                    End While


                    Call Clear_Serial_Read_Buffer()

                Else
                    Threading.Thread.Sleep(1000)

                End If
            End SyncLock
        End SyncLock
        ' Set to 2 the same way as in btn_erase_Click, although no download loop waits on this
        ' handler.
        g_erase_step = 2
        Me.text_result.Text = "Erase All Done"
        Me.text_result.Refresh()

        fBusy = fBusy - 1
    End Sub
End Class
