Imports Xunit

''' <summary>
''' The jobs that talk to a servo, through the main window as the program runs it: its timers,
''' its buttons, the bridge stand-in that App.config maps.
''' </summary>
Public Class ServoTests

    ''' <summary>Sets the mode and opens the bridge when it is closed.</summary>
    Private Sub OpenSerial(verify As Boolean)
        ' Tests share one window that is never closed, so every mode control is set to a known
        ' state first. Otherwise a value left over from an earlier test would carry into this one.
        Ui(Sub()
               Main.chk_send_entersign.Checked = False
               Main.chk_verify.Checked = verify
               Main.chk_force_delay_mode.Checked = False
               Main.chk_auto_erase.Checked = True
               Main.text_target_bootloader_id.Text = "2"
               Main.text_result.Text = ""
           End Sub)
        ' The bridge is opened only when it is closed, since an earlier test may have left it
        ' open.
        If Not Ui(Function() g_si_open) Then
            Click(Main.btn_open_serial)
            WaitFor("the open bridge", AddressOf BridgeOpen)
        End If
    End Sub

    Private Function BridgeOpen() As Boolean
        ' The bridge counts as open only when all three agree: g_si_open, the "(Read)" status
        ' label and the "DPC-11 Connected" status.
        Return g_si_open AndAlso Main.lbl_connecting_status.Text = "(Read)" AndAlso Main.lbl_connection_status.Text.StartsWith("DPC-11 Connected")
    End Function

    ''' <summary>Verify mode: Enter Bootloader, then Check.</summary>
    Private Sub EnterAndCheck()
        Enter()
        Check()
    End Sub

    Private Sub Enter()
        OpenSerial(True)
        ' A servo still connected from an earlier test is taken out of its bootloader first. That
        ' way each Enter begins a fresh attempt.
        If CBool(Field("f_bootloader_connected")) Then
            Click(Main.btn_exit_bootloader)
        End If
        Click(Main.btn_connect_bootloader)
    End Sub

    Private Sub Check()
        ' The "?" marker tells the wait below apart from an ID left by an earlier Check.
        Ui(Sub() Main.text_checked_bootloader_id.Text = "?")
        Click(Main.btn_product_id)
        WaitFor("the checked ID", Function() Main.text_checked_bootloader_id.Text <> "?" AndAlso Not Main.lbl_rom_app_not_checked.Visible)
    End Sub

    ''' <summary>Clicks a button whose end shows in the result box.</summary>
    Private Sub Run(b As Button)
        ' The result box is cleared so that WaitResult cannot match the text of a previous job.
        Ui(Sub() Main.text_result.Text = "")
        Click(b)
    End Sub

    Private Sub WaitResult(start As String)
        WaitFor(start, Function() Main.text_result.Text.StartsWith(start))
    End Sub

    Private Shared Sub AssertRange(expected As Byte, from As Integer, count As Integer)
        ' The flash file is read once, and the failure message gives the range and the expected
        ' byte in hex.
        Dim f = Flash
        Assert.True(f.Skip(from).Take(count).All(Function(x) x = expected), $"flash {from}..{from + count - 1} should be {expected:X2}")
    End Sub

    <Fact>
    Public Sub Start_RunsTheTimers()
        ' Main waits for "OK, Ready." when it opens the window
        Assert.True(Ui(Function() g_ok_calibration AndAlso Main.lbl_connection_status.Visible AndAlso Main.lbl_connection_status.Text.StartsWith("DPC-11 ")))
        ' The calibration must land within 5% of the Stopwatch ticks per microsecond.
        Assert.InRange(g_timer_calibration, Stopwatch.Frequency / 1000000.0 * 0.95, Stopwatch.Frequency / 1000000.0 * 1.05)
        ' The Open button is enabled exactly when the bridge is not wanted.
        Assert.Equal(Not g_si_want, Ui(Function() Main.btn_open_serial.Enabled))
    End Sub

    <Fact>
    Public Sub OpenSerial_ThenCloseSerial()
        ' An open bridge is closed first, so the test starts from a closed bridge.
        If Ui(Function() g_si_open) Then
            Click(Main.btn_close_serial)
            WaitFor("the closed bridge", Function() Not g_si_open)
        End If
        ' unplugged, the bridge is not opened; the bridge still wanted opens once it is back
        Environment.SetEnvironmentVariable("SIUSBXP_BRIDGE", "off")
        Try
            WaitFor("DPC-11 Disconnected", Function() Main.lbl_connection_status.Text.StartsWith("DPC-11 Disconnected"))
            Click(Main.btn_open_serial)
            WaitFor("Open Serial", Function() g_si_want)
            ' The wait gives the timers time to try, yet the bridge must still not open.
            Threading.Thread.Sleep(500)
            Assert.False(Ui(Function() g_si_open))
            ' back as the last of two bridges: the one opened is the DPC-11, and its servo answers
            Environment.SetEnvironmentVariable("SIUSBXP_DEVICES", "2")
            Environment.SetEnvironmentVariable("SIUSBXP_BRIDGE", Nothing)
            WaitFor("the bridge back", AddressOf BridgeOpen)
            Enter()
            WaitFor("the servo found", Function() CBool(Field("f_bootloader_connected", Main)))
            Click(Main.btn_close_serial)
            ' After Close, the connecting status turns back to "(???)".
            WaitFor("the closed bridge", Function() Not g_si_open AndAlso Main.lbl_connecting_status.Text = "(???)")
        Finally
            ' The variables are cleared even when an assert fails, because the next test uses the
            ' same window and bridge.
            Environment.SetEnvironmentVariable("SIUSBXP_BRIDGE", Nothing)
            Environment.SetEnvironmentVariable("SIUSBXP_DEVICES", Nothing)
        End Try
    End Sub

    <Fact>
    Public Sub Verify_ShowsTheOneTargetControls_AndNeedsTheCheckedId()
        EnterAndCheck()
        WaitFor("the one-target controls", Function() Main.btn_connect_bootloader.Visible AndAlso Main.btn_stop_enter_bootloader.Visible AndAlso Main.btn_product_id.Visible AndAlso Not Main.chk_send_entersign.Visible AndAlso Main.lbl_rom_app_info.Visible)
        LoadImage(Pattern(100, 1))
        WaitFor("Erase and Download", Function() Main.btn_erase.CanSelect AndAlso Main.btn_download.CanSelect)
        ' 65550 differs from the checked ID of 2. That shows BOOT ID NOT MATCHED and disables both
        ' Erase and Download.
        Ui(Sub() Main.text_target_bootloader_id.Text = "65550")
        WaitFor("BOOT ID NOT MATCHED", Function() Main.lbl_bootloader_id_not_matched.Visible AndAlso Not Main.btn_erase.Enabled AndAlso Not Main.btn_download.Enabled)
        ' Turning Verify off switches to the multi-target controls, which hide the ID checks.
        Ui(Sub() Main.chk_verify.Checked = False)
        WaitFor("the multi-target controls", Function() Main.chk_send_entersign.Visible AndAlso Not Main.btn_product_id.Visible AndAlso Not Main.lbl_bootloader_id_not_matched.Visible AndAlso Not Main.lbl_rom_app_info.Visible)
    End Sub

    <Fact>
    Public Sub EnterBootloader_UntilTheServoAnswers()
        Enter()
        Assert.Contains("FOUND", Ui(Function() Main.txt_status.Text))
        Check()
        Assert.Equal("2", Ui(Function() Main.text_checked_bootloader_id.Text))
        WaitFor("Stop Enter disabled", Function() Not Main.btn_stop_enter_bootloader.Enabled AndAlso Not Main.btn_connect_bootloader.Enabled)
    End Sub

    <Fact>
    Public Sub StopEnter_EndsAnAttemptThatNoServoAnswers()
        ' With SIUSBXP_SERVO set to "off", no servo answers, so the Enter attempt keeps going
        ' until it is stopped.
        Environment.SetEnvironmentVariable("SIUSBXP_SERVO", "off")
        Try
            Enter()
            ' The sleep lets the attempt run for a while, so the wait below sees it still going
            ' and not just starting.
            Threading.Thread.Sleep(1500)
            WaitFor("the attempt going on", Function() CBool(Field("f_enter_bootloader", Main)) AndAlso Not Main.btn_connect_bootloader.Enabled AndAlso Main.btn_stop_enter_bootloader.Enabled)
            Click(Main.btn_stop_enter_bootloader)
            WaitFor("the attempt ended", Function() Not CBool(Field("f_enter_bootloader", Main)) AndAlso Main.btn_connect_bootloader.Enabled AndAlso Not Main.btn_stop_enter_bootloader.Enabled)
        Finally
            Environment.SetEnvironmentVariable("SIUSBXP_SERVO", Nothing)
        End Try
        Ui(Sub() Main.txt_status.Text = "")
        ' Once the servo answers again, a new attempt finds it.
        Click(Main.btn_connect_bootloader)
        WaitFor("the servo found", Function() Main.txt_status.Text.Contains("FOUND") AndAlso CBool(Field("f_bootloader_connected", Main)))
    End Sub

    <Fact>
    Public Sub Check_ShowsIdValidityAndInfo()
        ' An all-FF flash reads back as ROM APP NOT OK.
        Flash = Filled(&HFF)
        EnterAndCheck()
        WaitFor("ROM APP NOT OK", Function() Main.lbl_rom_app_not_ok.Visible AndAlso Not Main.lbl_rom_app_ok.Visible)

        Dim image = Pattern(200, 3)
        Dim f = Filled(&HFF)
        ' The flash holds the image at its start. Because the loaded image's info is its first 16
        ' bytes, Check reports OK and MATCHED and shows those bytes.
        Array.Copy(image, f, image.Length)
        Flash = f
        LoadImage(image)
        Check()
        WaitFor("ROM APP OK and MATCHED", Function() Main.lbl_rom_app_ok.Visible AndAlso Main.lbl_rom_app_matched.Visible)
        Assert.Equal(HexText(image.Take(16)), Ui(Function() Main.text_rom_app_info.Text))

        ' One flipped bit at byte 5 lies inside the 16 info bytes, which is enough for NOT
        ' MATCHED. The label name is used as it stands.
        f(5) = CByte(f(5) Xor 1)
        Flash = f
        Check()
        WaitFor("ROM APP NOT MATCHED", Function() Main.lbl_rom_app_not_mached.Visible AndAlso Not Main.lbl_rom_app_matched.Visible)
    End Sub

    <Fact>
    Public Sub Erase_RoundsTheImageUpToWholeKilobytes()
        Flash = Filled(0)
        EnterAndCheck()
        LoadImage(Pattern(3000, 5))
        Run(Main.btn_erase)
        WaitResult("Erase Done")
        ' 3000 bytes round up to 3 KiB, so bytes 0 to 3071 are erased and the rest keep their
        ' zeros.
        AssertRange(&HFF, 0, 3072)
        AssertRange(0, 3072, 65536 - 3072)
    End Sub

    <Fact>
    Public Sub EraseAll_SizeFromTheTargetBootloaderId()
        EnterAndCheck()
        LoadImage(Pattern(100, 7))
        Ui(Sub() Main.chk_verify.Checked = False)
        ' The target ID sets the size. ID 2 erases 29 KiB, that is 29696 bytes, and ID 65550
        ' erases 32 KiB, that is 32768 bytes. Each Erase All asks for a Yes first.
        For Each c In {New With {.id = "2", .size = 29696}, New With {.id = "65550", .size = 32768}}
            Flash = Filled(0)
            Ui(Sub() Main.text_target_bootloader_id.Text = c.id)
            Run(Main.btn_erase_all)
            Assert.Contains("Erase All", Answer("Yes"))
            WaitResult("Erase All Done")
            AssertRange(&HFF, 0, c.size)
            AssertRange(0, c.size, 65536 - c.size)
        Next

        Flash = Filled(0)
        ' ID 7 is not in the support list, so a message appears and the flash is left as it was.
        Ui(Sub() Main.text_target_bootloader_id.Text = "7")
        Run(Main.btn_erase_all)
        Assert.Contains("Support List", Answer())
        AssertRange(0, 0, 65536)
    End Sub

    <Fact>
    Public Sub Download_WaitingForTheServo_ThenChecks()
        Flash = Filled(0)
        EnterAndCheck()
        Dim image = Pattern(3000, 9)
        LoadImage(image)
        Run(Main.btn_download)
        WaitResult("Total ")
        ' The total time is split into its erase and send parts.
        Assert.Matches("^Total [0-9.]+ \(erase:[0-9.]+, send:[0-9.]+\)$", Ui(Function() Main.text_result.Text))
        Assert.Equal(image, Flash.Take(3000).ToArray())
        ' Bytes 3000 to 3071 are the rest of the third kilobyte, which was erased but not written.
        AssertRange(&HFF, 3000, 72)
        WaitFor("the automatic Check", Function() Main.lbl_rom_app_ok.Visible AndAlso Main.lbl_rom_app_matched.Visible)

        ' multi-target mode, where Stop stays disabled: a block that no servo answers ends the download
        Environment.SetEnvironmentVariable("SIUSBXP_SERVO", "off")
        Try
            Ui(Sub()
                   Main.chk_verify.Checked = False
                   Main.chk_auto_erase.Checked = False
               End Sub)
            Run(Main.btn_download)
            WaitResult("Send in ")
        Finally
            Environment.SetEnvironmentVariable("SIUSBXP_SERVO", Nothing)
        End Try
    End Sub

    <Fact>
    Public Sub Download_InForceDelayMode_ThenChecks()
        Flash = Filled(0)
        EnterAndCheck()
        Dim image = Pattern(2100, 11)
        LoadImage(image)
        Ui(Sub()
               ' This mode uses a fixed 40 delay between blocks instead of waiting for the servo,
               ' and the written image is still checked byte for byte.
               Main.chk_force_delay_mode.Checked = True
               Main.chk_auto_erase.Checked = False
               Main.text_download_delay.Text = "40"
           End Sub)
        Run(Main.btn_download)
        WaitResult("Send in ")
        WaitFor("the automatic Check", Function() Main.lbl_rom_app_ok.Visible AndAlso Main.lbl_rom_app_matched.Visible)
        Assert.Equal(image, Flash.Take(2100).ToArray())
    End Sub

    <Fact>
    Public Sub Stop_EndsADownloadBeforeItsLastBlock()
        Flash = Filled(&HFF)
        EnterAndCheck()
        Dim image = Pattern(5000, 13)
        LoadImage(image)
        Ui(Sub() Main.chk_auto_erase.Checked = False)
        Run(Main.btn_download)
        ' Stop is clicked straight after the download starts. At least the first kilobyte is
        ' written, but the block from 4096 never is, so it keeps its FF.
        Click(Main.btnStop)
        WaitResult("Send in ")
        Assert.Equal(image.Take(1024), Flash.Take(1024))
        AssertRange(&HFF, 4096, 1024)
    End Sub

    <Fact>
    Public Sub ExitBootloader_TheServoRunsItsApplication()
        EnterAndCheck()
        LoadImage(Pattern(100, 15))
        Click(Main.btn_exit_bootloader)
        WaitFor("Enter Bootloader offered again", Function() Main.btn_connect_bootloader.Enabled AndAlso Not Main.btn_product_id.Enabled)
        ' the servo in its application takes no erase
        Flash = Filled(0)
        Ui(Sub() Main.chk_verify.Checked = False)
        Run(Main.btn_erase)
        WaitResult("Erase Done")
        AssertRange(0, 0, 65536)
    End Sub

    <Fact>
    Public Sub SendEnterSign_BringsTheServoIntoItsBootloader()
        OpenSerial(False)
        LoadImage(Pattern(100, 17))
        Click(Main.btn_exit_bootloader)
        Flash = Filled(0)
        ' Holding Send Enter Sign on for half a second brings the servo into its bootloader. The
        ' erase then clears the first KiB, which covers the 100-byte image.
        Ui(Sub() Main.chk_send_entersign.Checked = True)
        Threading.Thread.Sleep(500)
        Ui(Sub() Main.chk_send_entersign.Checked = False)
        Run(Main.btn_erase)
        WaitResult("Erase Done")
        AssertRange(&HFF, 0, 1024)
    End Sub
End Class
