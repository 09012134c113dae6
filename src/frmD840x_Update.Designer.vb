<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class frmD840x_Update
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Me.btn_save_loaded_dump_format = New System.Windows.Forms.Button()
        Me.btn_save_loaded_hex = New System.Windows.Forms.Button()
        Me.cbEEP = New System.Windows.Forms.CheckBox()
        Me.cbAPP = New System.Windows.Forms.CheckBox()
        Me.btn_load_eep_bin = New System.Windows.Forms.Button()
        Me.lbl_status = New System.Windows.Forms.Label()
        Me.btn_erase = New System.Windows.Forms.Button()
        Me.lbl_connecting_status = New System.Windows.Forms.Label()
        Me.lbl_verify_ok = New System.Windows.Forms.Label()
        Me.btn_read = New System.Windows.Forms.Button()
        Me.btnStop = New System.Windows.Forms.Button()
        Me.txt_status = New System.Windows.Forms.TextBox()
        Me.btn_download = New System.Windows.Forms.Button()
        Me.btn_exit_bootloader = New System.Windows.Forms.Button()
        Me.btn_connect_bootloader = New System.Windows.Forms.Button()
        Me.btn_load_bin = New System.Windows.Forms.Button()
        Me.lbl_connection_status = New System.Windows.Forms.Label()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Label2 = New System.Windows.Forms.Label()
        Me.Button3 = New System.Windows.Forms.Button()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.Button2 = New System.Windows.Forms.Button()
        Me.Button4 = New System.Windows.Forms.Button()
        Me.timer_check_device_connection = New System.Windows.Forms.Timer(Me.components)
        Me.timer_loop = New System.Windows.Forms.Timer(Me.components)
        Me.chk_send_entersign = New System.Windows.Forms.CheckBox()
        Me.btn_open_serial = New System.Windows.Forms.Button()
        Me.btn_close_serial = New System.Windows.Forms.Button()
        Me.btn_stop_enter_bootloader = New System.Windows.Forms.Button()
        Me.btn_product_id = New System.Windows.Forms.Button()
        Me.timer_calibration = New System.Windows.Forms.Timer(Me.components)
        Me.openFile = New System.Windows.Forms.OpenFileDialog()
        Me.Label3 = New System.Windows.Forms.Label()
        Me.text_download_delay = New System.Windows.Forms.TextBox()
        Me.chk_force_delay_mode = New System.Windows.Forms.CheckBox()
        Me.text_target_bootloader_id = New System.Windows.Forms.TextBox()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.lbl_rom_app_ok = New System.Windows.Forms.Label()
        Me.lbl_rom_app_not_checked = New System.Windows.Forms.Label()
        Me.lbl_rom_app_not_ok = New System.Windows.Forms.Label()
        Me.text_checked_bootloader_id = New System.Windows.Forms.TextBox()
        Me.Label5 = New System.Windows.Forms.Label()
        Me.btn_exit = New System.Windows.Forms.Button()
        Me.prog = New System.Windows.Forms.ProgressBar()
        Me.text_result = New System.Windows.Forms.TextBox()
        Me.lbl_rom_app_matched = New System.Windows.Forms.Label()
        Me.lbl_rom_app_not_mached = New System.Windows.Forms.Label()
        Me.lbl_file_not_loaded = New System.Windows.Forms.Label()
        Me.chk_auto_erase = New System.Windows.Forms.CheckBox()
        Me.text_file_info = New System.Windows.Forms.TextBox()
        Me.lbl_file_info = New System.Windows.Forms.Label()
        Me.lbl_rom_app_info = New System.Windows.Forms.Label()
        Me.text_rom_app_info = New System.Windows.Forms.TextBox()
        Me.lbl_bootloader_id_not_matched = New System.Windows.Forms.Label()
        Me.btn_erase_all = New System.Windows.Forms.Button()
        Me.chk_verify = New System.Windows.Forms.CheckBox()
        Me.SuspendLayout()
        '
        'btn_save_loaded_dump_format
        '
        Me.btn_save_loaded_dump_format.Location = New System.Drawing.Point(433, 398)
        Me.btn_save_loaded_dump_format.Name = "btn_save_loaded_dump_format"
        Me.btn_save_loaded_dump_format.Size = New System.Drawing.Size(57, 39)
        Me.btn_save_loaded_dump_format.TabIndex = 63
        Me.btn_save_loaded_dump_format.Text = "Dump"
        Me.btn_save_loaded_dump_format.UseVisualStyleBackColor = True
        Me.btn_save_loaded_dump_format.Visible = False
        '
        'btn_save_loaded_hex
        '
        Me.btn_save_loaded_hex.Location = New System.Drawing.Point(319, 398)
        Me.btn_save_loaded_hex.Name = "btn_save_loaded_hex"
        Me.btn_save_loaded_hex.Size = New System.Drawing.Size(49, 39)
        Me.btn_save_loaded_hex.TabIndex = 61
        Me.btn_save_loaded_hex.Text = "Hex"
        Me.btn_save_loaded_hex.UseVisualStyleBackColor = True
        Me.btn_save_loaded_hex.Visible = False
        '
        'cbEEP
        '
        Me.cbEEP.AutoSize = True
        Me.cbEEP.Location = New System.Drawing.Point(365, 108)
        Me.cbEEP.Name = "cbEEP"
        Me.cbEEP.Size = New System.Drawing.Size(48, 16)
        Me.cbEEP.TabIndex = 54
        Me.cbEEP.Text = "EEP"
        Me.cbEEP.UseVisualStyleBackColor = True
        Me.cbEEP.Visible = False
        '
        'cbAPP
        '
        Me.cbAPP.AutoSize = True
        Me.cbAPP.Location = New System.Drawing.Point(311, 108)
        Me.cbAPP.Name = "cbAPP"
        Me.cbAPP.Size = New System.Drawing.Size(48, 16)
        Me.cbAPP.TabIndex = 53
        Me.cbAPP.Text = "APP"
        Me.cbAPP.UseVisualStyleBackColor = True
        Me.cbAPP.Visible = False
        '
        'btn_load_eep_bin
        '
        Me.btn_load_eep_bin.Location = New System.Drawing.Point(435, 97)
        Me.btn_load_eep_bin.Name = "btn_load_eep_bin"
        Me.btn_load_eep_bin.Size = New System.Drawing.Size(135, 39)
        Me.btn_load_eep_bin.TabIndex = 51
        Me.btn_load_eep_bin.Text = "Load EEP"
        Me.btn_load_eep_bin.UseVisualStyleBackColor = True
        Me.btn_load_eep_bin.Visible = False
        '
        'lbl_status
        '
        Me.lbl_status.AutoSize = True
        Me.lbl_status.BackColor = System.Drawing.SystemColors.Control
        Me.lbl_status.Font = New System.Drawing.Font("굴림", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(129, Byte))
        Me.lbl_status.ForeColor = System.Drawing.Color.Blue
        Me.lbl_status.Location = New System.Drawing.Point(13, 389)
        Me.lbl_status.Name = "lbl_status"
        Me.lbl_status.Size = New System.Drawing.Size(81, 16)
        Me.lbl_status.TabIndex = 49
        Me.lbl_status.Text = "Running..."
        Me.lbl_status.Visible = False
        '
        'btn_erase
        '
        Me.btn_erase.Location = New System.Drawing.Point(14, 193)
        Me.btn_erase.Name = "btn_erase"
        Me.btn_erase.Size = New System.Drawing.Size(135, 39)
        Me.btn_erase.TabIndex = 47
        Me.btn_erase.Text = "Erase"
        Me.btn_erase.UseVisualStyleBackColor = True
        '
        'lbl_connecting_status
        '
        Me.lbl_connecting_status.AutoSize = True
        Me.lbl_connecting_status.BackColor = System.Drawing.SystemColors.Control
        Me.lbl_connecting_status.Font = New System.Drawing.Font("굴림", 18.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(129, Byte))
        Me.lbl_connecting_status.ForeColor = System.Drawing.Color.Blue
        Me.lbl_connecting_status.Location = New System.Drawing.Point(296, 27)
        Me.lbl_connecting_status.Name = "lbl_connecting_status"
        Me.lbl_connecting_status.Size = New System.Drawing.Size(23, 24)
        Me.lbl_connecting_status.TabIndex = 46
        Me.lbl_connecting_status.Text = "?"
        '
        'lbl_verify_ok
        '
        Me.lbl_verify_ok.AutoSize = True
        Me.lbl_verify_ok.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.lbl_verify_ok.Font = New System.Drawing.Font("굴림", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(129, Byte))
        Me.lbl_verify_ok.ForeColor = System.Drawing.Color.White
        Me.lbl_verify_ok.Location = New System.Drawing.Point(152, 389)
        Me.lbl_verify_ok.Name = "lbl_verify_ok"
        Me.lbl_verify_ok.Size = New System.Drawing.Size(73, 16)
        Me.lbl_verify_ok.TabIndex = 41
        Me.lbl_verify_ok.Text = "Verify Ok"
        Me.lbl_verify_ok.Visible = False
        '
        'btn_read
        '
        Me.btn_read.Location = New System.Drawing.Point(14, 283)
        Me.btn_read.Name = "btn_read"
        Me.btn_read.Size = New System.Drawing.Size(135, 39)
        Me.btn_read.TabIndex = 40
        Me.btn_read.Text = "Read"
        Me.btn_read.UseVisualStyleBackColor = True
        Me.btn_read.Visible = False
        '
        'btnStop
        '
        Me.btnStop.Location = New System.Drawing.Point(155, 193)
        Me.btnStop.Name = "btnStop"
        Me.btnStop.Size = New System.Drawing.Size(86, 84)
        Me.btnStop.TabIndex = 39
        Me.btnStop.Text = "Stop"
        Me.btnStop.UseVisualStyleBackColor = True
        '
        'txt_status
        '
        Me.txt_status.Font = New System.Drawing.Font("굴림체", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(129, Byte))
        Me.txt_status.Location = New System.Drawing.Point(14, 408)
        Me.txt_status.Multiline = True
        Me.txt_status.Name = "txt_status"
        Me.txt_status.ScrollBars = System.Windows.Forms.ScrollBars.Vertical
        Me.txt_status.Size = New System.Drawing.Size(601, 95)
        Me.txt_status.TabIndex = 38
        Me.txt_status.Visible = False
        '
        'btn_download
        '
        Me.btn_download.Location = New System.Drawing.Point(14, 238)
        Me.btn_download.Name = "btn_download"
        Me.btn_download.Size = New System.Drawing.Size(135, 39)
        Me.btn_download.TabIndex = 37
        Me.btn_download.Text = "Download"
        Me.btn_download.UseVisualStyleBackColor = True
        '
        'btn_exit_bootloader
        '
        Me.btn_exit_bootloader.Location = New System.Drawing.Point(294, 54)
        Me.btn_exit_bootloader.Name = "btn_exit_bootloader"
        Me.btn_exit_bootloader.Size = New System.Drawing.Size(135, 39)
        Me.btn_exit_bootloader.TabIndex = 36
        Me.btn_exit_bootloader.Text = "Exit Bootloader"
        Me.btn_exit_bootloader.UseVisualStyleBackColor = True
        '
        'btn_connect_bootloader
        '
        Me.btn_connect_bootloader.Location = New System.Drawing.Point(14, 53)
        Me.btn_connect_bootloader.Name = "btn_connect_bootloader"
        Me.btn_connect_bootloader.Size = New System.Drawing.Size(135, 39)
        Me.btn_connect_bootloader.TabIndex = 35
        Me.btn_connect_bootloader.Text = "Enter Bootloader"
        Me.btn_connect_bootloader.UseVisualStyleBackColor = True
        '
        'btn_load_bin
        '
        Me.btn_load_bin.Location = New System.Drawing.Point(435, 54)
        Me.btn_load_bin.Name = "btn_load_bin"
        Me.btn_load_bin.Size = New System.Drawing.Size(135, 39)
        Me.btn_load_bin.TabIndex = 142
        Me.btn_load_bin.Text = "Load Bin"
        Me.btn_load_bin.UseVisualStyleBackColor = True
        '
        'lbl_connection_status
        '
        Me.lbl_connection_status.BackColor = System.Drawing.SystemColors.Control
        Me.lbl_connection_status.Font = New System.Drawing.Font("굴림", 9.75!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(129, Byte))
        Me.lbl_connection_status.ForeColor = System.Drawing.Color.Blue
        Me.lbl_connection_status.Location = New System.Drawing.Point(12, 0)
        Me.lbl_connection_status.Name = "lbl_connection_status"
        Me.lbl_connection_status.Size = New System.Drawing.Size(356, 27)
        Me.lbl_connection_status.TabIndex = 143
        Me.lbl_connection_status.Text = "DPC-11 Connected"
        Me.lbl_connection_status.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.lbl_connection_status.Visible = False
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.BackColor = System.Drawing.SystemColors.Control
        Me.Label1.Font = New System.Drawing.Font("굴림", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(129, Byte))
        Me.Label1.ForeColor = System.Drawing.Color.Red
        Me.Label1.Location = New System.Drawing.Point(316, 379)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(147, 16)
        Me.Label1.TabIndex = 144
        Me.Label1.Text = "Save Loaded Data:"
        Me.Label1.Visible = False
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.BackColor = System.Drawing.SystemColors.Control
        Me.Label2.Font = New System.Drawing.Font("굴림", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(129, Byte))
        Me.Label2.ForeColor = System.Drawing.Color.Red
        Me.Label2.Location = New System.Drawing.Point(316, 469)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(129, 16)
        Me.Label2.TabIndex = 147
        Me.Label2.Text = "Save Read Data:"
        Me.Label2.Visible = False
        '
        'Button3
        '
        Me.Button3.Location = New System.Drawing.Point(374, 398)
        Me.Button3.Name = "Button3"
        Me.Button3.Size = New System.Drawing.Size(49, 39)
        Me.Button3.TabIndex = 148
        Me.Button3.Text = "Bin"
        Me.Button3.UseVisualStyleBackColor = True
        Me.Button3.Visible = False
        '
        'Button1
        '
        Me.Button1.Location = New System.Drawing.Point(374, 488)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(49, 39)
        Me.Button1.TabIndex = 151
        Me.Button1.Text = "Bin"
        Me.Button1.UseVisualStyleBackColor = True
        Me.Button1.Visible = False
        '
        'Button2
        '
        Me.Button2.Location = New System.Drawing.Point(433, 488)
        Me.Button2.Name = "Button2"
        Me.Button2.Size = New System.Drawing.Size(57, 39)
        Me.Button2.TabIndex = 150
        Me.Button2.Text = "Dump"
        Me.Button2.UseVisualStyleBackColor = True
        Me.Button2.Visible = False
        '
        'Button4
        '
        Me.Button4.Location = New System.Drawing.Point(319, 488)
        Me.Button4.Name = "Button4"
        Me.Button4.Size = New System.Drawing.Size(49, 39)
        Me.Button4.TabIndex = 149
        Me.Button4.Text = "Hex"
        Me.Button4.UseVisualStyleBackColor = True
        Me.Button4.Visible = False
        '
        'timer_check_device_connection
        '
        '
        'timer_loop
        '
        '
        'chk_send_entersign
        '
        Me.chk_send_entersign.AutoSize = True
        Me.chk_send_entersign.Location = New System.Drawing.Point(16, 108)
        Me.chk_send_entersign.Name = "chk_send_entersign"
        Me.chk_send_entersign.Size = New System.Drawing.Size(111, 16)
        Me.chk_send_entersign.TabIndex = 153
        Me.chk_send_entersign.Text = "Send EnterSign"
        Me.chk_send_entersign.UseVisualStyleBackColor = True
        '
        'btn_open_serial
        '
        Me.btn_open_serial.Location = New System.Drawing.Point(14, 25)
        Me.btn_open_serial.Name = "btn_open_serial"
        Me.btn_open_serial.Size = New System.Drawing.Size(135, 39)
        Me.btn_open_serial.TabIndex = 154
        Me.btn_open_serial.Text = "Open Serial"
        Me.btn_open_serial.UseVisualStyleBackColor = True
        '
        'btn_close_serial
        '
        Me.btn_close_serial.Location = New System.Drawing.Point(155, 25)
        Me.btn_close_serial.Name = "btn_close_serial"
        Me.btn_close_serial.Size = New System.Drawing.Size(135, 39)
        Me.btn_close_serial.TabIndex = 155
        Me.btn_close_serial.Text = "Close Serial"
        Me.btn_close_serial.UseVisualStyleBackColor = True
        '
        'btn_stop_enter_bootloader
        '
        Me.btn_stop_enter_bootloader.Location = New System.Drawing.Point(155, 53)
        Me.btn_stop_enter_bootloader.Name = "btn_stop_enter_bootloader"
        Me.btn_stop_enter_bootloader.Size = New System.Drawing.Size(135, 39)
        Me.btn_stop_enter_bootloader.TabIndex = 156
        Me.btn_stop_enter_bootloader.Text = "Stop Enter"
        Me.btn_stop_enter_bootloader.UseVisualStyleBackColor = True
        '
        'btn_product_id
        '
        Me.btn_product_id.Location = New System.Drawing.Point(16, 148)
        Me.btn_product_id.Name = "btn_product_id"
        Me.btn_product_id.Size = New System.Drawing.Size(135, 39)
        Me.btn_product_id.TabIndex = 157
        Me.btn_product_id.Text = "Check"
        Me.btn_product_id.UseVisualStyleBackColor = True
        '
        'timer_calibration
        '
        '
        'openFile
        '
        Me.openFile.FileName = "OpenFileDialog1"
        '
        'Label3
        '
        Me.Label3.AutoSize = True
        Me.Label3.Location = New System.Drawing.Point(469, 286)
        Me.Label3.Name = "Label3"
        Me.Label3.Size = New System.Drawing.Size(129, 12)
        Me.Label3.TabIndex = 158
        Me.Label3.Text = "Download Delay (ms)"
        '
        'text_download_delay
        '
        Me.text_download_delay.Location = New System.Drawing.Point(471, 301)
        Me.text_download_delay.Name = "text_download_delay"
        Me.text_download_delay.Size = New System.Drawing.Size(100, 21)
        Me.text_download_delay.TabIndex = 159
        Me.text_download_delay.Text = "200"
        '
        'chk_force_delay_mode
        '
        Me.chk_force_delay_mode.AutoSize = True
        Me.chk_force_delay_mode.Location = New System.Drawing.Point(471, 261)
        Me.chk_force_delay_mode.Name = "chk_force_delay_mode"
        Me.chk_force_delay_mode.Size = New System.Drawing.Size(128, 16)
        Me.chk_force_delay_mode.TabIndex = 160
        Me.chk_force_delay_mode.Text = "Force Delay Mode"
        Me.chk_force_delay_mode.UseVisualStyleBackColor = True
        '
        'text_target_bootloader_id
        '
        Me.text_target_bootloader_id.Location = New System.Drawing.Point(471, 226)
        Me.text_target_bootloader_id.Name = "text_target_bootloader_id"
        Me.text_target_bootloader_id.Size = New System.Drawing.Size(100, 21)
        Me.text_target_bootloader_id.TabIndex = 162
        Me.text_target_bootloader_id.Text = "2"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(469, 211)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(120, 12)
        Me.Label4.TabIndex = 161
        Me.Label4.Text = "Target Bootloader ID"
        '
        'lbl_rom_app_ok
        '
        Me.lbl_rom_app_ok.AutoSize = True
        Me.lbl_rom_app_ok.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.lbl_rom_app_ok.Font = New System.Drawing.Font("굴림", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(129, Byte))
        Me.lbl_rom_app_ok.ForeColor = System.Drawing.Color.White
        Me.lbl_rom_app_ok.Location = New System.Drawing.Point(253, 209)
        Me.lbl_rom_app_ok.Name = "lbl_rom_app_ok"
        Me.lbl_rom_app_ok.Size = New System.Drawing.Size(105, 16)
        Me.lbl_rom_app_ok.TabIndex = 163
        Me.lbl_rom_app_ok.Text = "ROM APP OK"
        Me.lbl_rom_app_ok.Visible = False
        '
        'lbl_rom_app_not_checked
        '
        Me.lbl_rom_app_not_checked.AutoSize = True
        Me.lbl_rom_app_not_checked.BackColor = System.Drawing.Color.FromArgb(CType(CType(255, Byte), Integer), CType(CType(192, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.lbl_rom_app_not_checked.Font = New System.Drawing.Font("굴림", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(129, Byte))
        Me.lbl_rom_app_not_checked.ForeColor = System.Drawing.Color.Black
        Me.lbl_rom_app_not_checked.Location = New System.Drawing.Point(253, 193)
        Me.lbl_rom_app_not_checked.Name = "lbl_rom_app_not_checked"
        Me.lbl_rom_app_not_checked.Size = New System.Drawing.Size(192, 16)
        Me.lbl_rom_app_not_checked.TabIndex = 164
        Me.lbl_rom_app_not_checked.Text = "ROM APP NOT CHECKED"
        Me.lbl_rom_app_not_checked.Visible = False
        '
        'lbl_rom_app_not_ok
        '
        Me.lbl_rom_app_not_ok.AutoSize = True
        Me.lbl_rom_app_not_ok.BackColor = System.Drawing.Color.Red
        Me.lbl_rom_app_not_ok.Font = New System.Drawing.Font("굴림", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(129, Byte))
        Me.lbl_rom_app_not_ok.ForeColor = System.Drawing.Color.White
        Me.lbl_rom_app_not_ok.Location = New System.Drawing.Point(253, 225)
        Me.lbl_rom_app_not_ok.Name = "lbl_rom_app_not_ok"
        Me.lbl_rom_app_not_ok.Size = New System.Drawing.Size(142, 16)
        Me.lbl_rom_app_not_ok.TabIndex = 165
        Me.lbl_rom_app_not_ok.Text = "ROM APP NOT OK"
        Me.lbl_rom_app_not_ok.Visible = False
        '
        'text_checked_bootloader_id
        '
        Me.text_checked_bootloader_id.Enabled = False
        Me.text_checked_bootloader_id.Location = New System.Drawing.Point(471, 175)
        Me.text_checked_bootloader_id.Name = "text_checked_bootloader_id"
        Me.text_checked_bootloader_id.Size = New System.Drawing.Size(100, 21)
        Me.text_checked_bootloader_id.TabIndex = 167
        Me.text_checked_bootloader_id.Text = "?"
        '
        'Label5
        '
        Me.Label5.AutoSize = True
        Me.Label5.Location = New System.Drawing.Point(469, 160)
        Me.Label5.Name = "Label5"
        Me.Label5.Size = New System.Drawing.Size(134, 12)
        Me.Label5.TabIndex = 166
        Me.Label5.Text = "Checked Bootloader ID"
        '
        'btn_exit
        '
        Me.btn_exit.Location = New System.Drawing.Point(553, 8)
        Me.btn_exit.Name = "btn_exit"
        Me.btn_exit.Size = New System.Drawing.Size(71, 39)
        Me.btn_exit.TabIndex = 168
        Me.btn_exit.Text = "Exit"
        Me.btn_exit.UseVisualStyleBackColor = True
        '
        'prog
        '
        Me.prog.Location = New System.Drawing.Point(157, 160)
        Me.prog.Name = "prog"
        Me.prog.Size = New System.Drawing.Size(272, 23)
        Me.prog.TabIndex = 169
        Me.prog.Visible = False
        '
        'text_result
        '
        Me.text_result.Enabled = False
        Me.text_result.Location = New System.Drawing.Point(157, 133)
        Me.text_result.Name = "text_result"
        Me.text_result.Size = New System.Drawing.Size(413, 21)
        Me.text_result.TabIndex = 170
        Me.text_result.Text = "Please wait ..."
        '
        'lbl_rom_app_matched
        '
        Me.lbl_rom_app_matched.AutoSize = True
        Me.lbl_rom_app_matched.BackColor = System.Drawing.Color.FromArgb(CType(CType(0, Byte), Integer), CType(CType(0, Byte), Integer), CType(CType(192, Byte), Integer))
        Me.lbl_rom_app_matched.Font = New System.Drawing.Font("굴림", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(129, Byte))
        Me.lbl_rom_app_matched.ForeColor = System.Drawing.Color.White
        Me.lbl_rom_app_matched.Location = New System.Drawing.Point(253, 241)
        Me.lbl_rom_app_matched.Name = "lbl_rom_app_matched"
        Me.lbl_rom_app_matched.Size = New System.Drawing.Size(156, 16)
        Me.lbl_rom_app_matched.TabIndex = 171
        Me.lbl_rom_app_matched.Text = "ROM APP MATCHED"
        Me.lbl_rom_app_matched.Visible = False
        '
        'lbl_rom_app_not_mached
        '
        Me.lbl_rom_app_not_mached.AutoSize = True
        Me.lbl_rom_app_not_mached.BackColor = System.Drawing.Color.Red
        Me.lbl_rom_app_not_mached.Font = New System.Drawing.Font("굴림", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(129, Byte))
        Me.lbl_rom_app_not_mached.ForeColor = System.Drawing.Color.White
        Me.lbl_rom_app_not_mached.Location = New System.Drawing.Point(253, 257)
        Me.lbl_rom_app_not_mached.Name = "lbl_rom_app_not_mached"
        Me.lbl_rom_app_not_mached.Size = New System.Drawing.Size(193, 16)
        Me.lbl_rom_app_not_mached.TabIndex = 172
        Me.lbl_rom_app_not_mached.Text = "ROM APP NOT MATCHED"
        Me.lbl_rom_app_not_mached.Visible = False
        '
        'lbl_file_not_loaded
        '
        Me.lbl_file_not_loaded.AutoSize = True
        Me.lbl_file_not_loaded.BackColor = System.Drawing.Color.Red
        Me.lbl_file_not_loaded.Font = New System.Drawing.Font("굴림", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(129, Byte))
        Me.lbl_file_not_loaded.ForeColor = System.Drawing.Color.White
        Me.lbl_file_not_loaded.Location = New System.Drawing.Point(253, 273)
        Me.lbl_file_not_loaded.Name = "lbl_file_not_loaded"
        Me.lbl_file_not_loaded.Size = New System.Drawing.Size(142, 16)
        Me.lbl_file_not_loaded.TabIndex = 173
        Me.lbl_file_not_loaded.Text = "FILE NOT LOADED"
        Me.lbl_file_not_loaded.Visible = False
        '
        'chk_auto_erase
        '
        Me.chk_auto_erase.AutoSize = True
        Me.chk_auto_erase.Checked = True
        Me.chk_auto_erase.CheckState = System.Windows.Forms.CheckState.Checked
        Me.chk_auto_erase.Location = New System.Drawing.Point(471, 328)
        Me.chk_auto_erase.Name = "chk_auto_erase"
        Me.chk_auto_erase.Size = New System.Drawing.Size(135, 16)
        Me.chk_auto_erase.TabIndex = 174
        Me.chk_auto_erase.Text = "Erase for Download"
        Me.chk_auto_erase.UseVisualStyleBackColor = True
        '
        'text_file_info
        '
        Me.text_file_info.Enabled = False
        Me.text_file_info.Font = New System.Drawing.Font("굴림체", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(129, Byte))
        Me.text_file_info.Location = New System.Drawing.Point(158, 316)
        Me.text_file_info.Name = "text_file_info"
        Me.text_file_info.Size = New System.Drawing.Size(305, 21)
        Me.text_file_info.TabIndex = 175
        Me.text_file_info.Text = "?"
        '
        'lbl_file_info
        '
        Me.lbl_file_info.AutoSize = True
        Me.lbl_file_info.Location = New System.Drawing.Point(156, 304)
        Me.lbl_file_info.Name = "lbl_file_info"
        Me.lbl_file_info.Size = New System.Drawing.Size(49, 12)
        Me.lbl_file_info.TabIndex = 176
        Me.lbl_file_info.Text = "File Info"
        '
        'lbl_rom_app_info
        '
        Me.lbl_rom_app_info.AutoSize = True
        Me.lbl_rom_app_info.Location = New System.Drawing.Point(156, 340)
        Me.lbl_rom_app_info.Name = "lbl_rom_app_info"
        Me.lbl_rom_app_info.Size = New System.Drawing.Size(85, 12)
        Me.lbl_rom_app_info.TabIndex = 178
        Me.lbl_rom_app_info.Text = "ROM APP Info"
        '
        'text_rom_app_info
        '
        Me.text_rom_app_info.Enabled = False
        Me.text_rom_app_info.Font = New System.Drawing.Font("굴림체", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(129, Byte))
        Me.text_rom_app_info.Location = New System.Drawing.Point(158, 352)
        Me.text_rom_app_info.Name = "text_rom_app_info"
        Me.text_rom_app_info.Size = New System.Drawing.Size(305, 21)
        Me.text_rom_app_info.TabIndex = 177
        Me.text_rom_app_info.Text = "?"
        '
        'lbl_bootloader_id_not_matched
        '
        Me.lbl_bootloader_id_not_matched.AutoSize = True
        Me.lbl_bootloader_id_not_matched.BackColor = System.Drawing.Color.Red
        Me.lbl_bootloader_id_not_matched.Font = New System.Drawing.Font("굴림", 12.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(129, Byte))
        Me.lbl_bootloader_id_not_matched.ForeColor = System.Drawing.Color.White
        Me.lbl_bootloader_id_not_matched.Location = New System.Drawing.Point(253, 289)
        Me.lbl_bootloader_id_not_matched.Name = "lbl_bootloader_id_not_matched"
        Me.lbl_bootloader_id_not_matched.Size = New System.Drawing.Size(184, 16)
        Me.lbl_bootloader_id_not_matched.TabIndex = 179
        Me.lbl_bootloader_id_not_matched.Text = "BOOT ID NOT MATCHED"
        Me.lbl_bootloader_id_not_matched.Visible = False
        '
        'btn_erase_all
        '
        Me.btn_erase_all.Location = New System.Drawing.Point(14, 334)
        Me.btn_erase_all.Name = "btn_erase_all"
        Me.btn_erase_all.Size = New System.Drawing.Size(135, 39)
        Me.btn_erase_all.TabIndex = 180
        Me.btn_erase_all.Text = "Erase All"
        Me.btn_erase_all.UseVisualStyleBackColor = True
        '
        'chk_verify
        '
        Me.chk_verify.AutoSize = True
        Me.chk_verify.Location = New System.Drawing.Point(155, 108)
        Me.chk_verify.Name = "chk_verify"
        Me.chk_verify.Size = New System.Drawing.Size(169, 16)
        Me.chk_verify.TabIndex = 181
        Me.chk_verify.Text = "Verify (One Target Mode)"
        Me.chk_verify.UseVisualStyleBackColor = True
        '
        'frmD840x_Update
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(7.0!, 12.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(627, 381)
        Me.Controls.Add(Me.chk_verify)
        Me.Controls.Add(Me.btn_erase_all)
        Me.Controls.Add(Me.lbl_bootloader_id_not_matched)
        Me.Controls.Add(Me.lbl_rom_app_info)
        Me.Controls.Add(Me.text_rom_app_info)
        Me.Controls.Add(Me.lbl_file_info)
        Me.Controls.Add(Me.chk_auto_erase)
        Me.Controls.Add(Me.lbl_file_not_loaded)
        Me.Controls.Add(Me.lbl_rom_app_not_mached)
        Me.Controls.Add(Me.lbl_rom_app_matched)
        Me.Controls.Add(Me.text_result)
        Me.Controls.Add(Me.prog)
        Me.Controls.Add(Me.btn_exit)
        Me.Controls.Add(Me.text_checked_bootloader_id)
        Me.Controls.Add(Me.Label5)
        Me.Controls.Add(Me.lbl_rom_app_not_ok)
        Me.Controls.Add(Me.lbl_rom_app_not_checked)
        Me.Controls.Add(Me.lbl_rom_app_ok)
        Me.Controls.Add(Me.text_target_bootloader_id)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.chk_force_delay_mode)
        Me.Controls.Add(Me.text_download_delay)
        Me.Controls.Add(Me.Label3)
        Me.Controls.Add(Me.btn_product_id)
        Me.Controls.Add(Me.btn_connect_bootloader)
        Me.Controls.Add(Me.btn_stop_enter_bootloader)
        Me.Controls.Add(Me.btn_close_serial)
        Me.Controls.Add(Me.btn_open_serial)
        Me.Controls.Add(Me.chk_send_entersign)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.Button2)
        Me.Controls.Add(Me.Button4)
        Me.Controls.Add(Me.Button3)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.lbl_connection_status)
        Me.Controls.Add(Me.btn_load_bin)
        Me.Controls.Add(Me.btn_save_loaded_dump_format)
        Me.Controls.Add(Me.btn_save_loaded_hex)
        Me.Controls.Add(Me.cbEEP)
        Me.Controls.Add(Me.cbAPP)
        Me.Controls.Add(Me.btn_load_eep_bin)
        Me.Controls.Add(Me.lbl_status)
        Me.Controls.Add(Me.btn_erase)
        Me.Controls.Add(Me.lbl_connecting_status)
        Me.Controls.Add(Me.lbl_verify_ok)
        Me.Controls.Add(Me.btn_read)
        Me.Controls.Add(Me.btnStop)
        Me.Controls.Add(Me.txt_status)
        Me.Controls.Add(Me.btn_download)
        Me.Controls.Add(Me.btn_exit_bootloader)
        Me.Controls.Add(Me.text_file_info)
        Me.Name = "frmD840x_Update"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "ValdaNia Update/F3 Ver 1.2 (2019-10-24-01) (MULTI TARGET)"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents btn_save_loaded_dump_format As System.Windows.Forms.Button
    Friend WithEvents btn_save_loaded_hex As System.Windows.Forms.Button
    Friend WithEvents cbEEP As System.Windows.Forms.CheckBox
    Friend WithEvents cbAPP As System.Windows.Forms.CheckBox
    Friend WithEvents btn_load_eep_bin As System.Windows.Forms.Button
    Friend WithEvents lbl_status As System.Windows.Forms.Label
    Friend WithEvents btn_erase As System.Windows.Forms.Button
    Friend WithEvents lbl_connecting_status As System.Windows.Forms.Label
    Friend WithEvents lbl_verify_ok As System.Windows.Forms.Label
    Friend WithEvents btn_read As System.Windows.Forms.Button
    Friend WithEvents btnStop As System.Windows.Forms.Button
    Friend WithEvents txt_status As System.Windows.Forms.TextBox
    Friend WithEvents btn_download As System.Windows.Forms.Button
    Friend WithEvents btn_exit_bootloader As System.Windows.Forms.Button
    Friend WithEvents btn_connect_bootloader As System.Windows.Forms.Button
    Friend WithEvents btn_load_bin As System.Windows.Forms.Button
    Friend WithEvents lbl_connection_status As System.Windows.Forms.Label
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Button3 As System.Windows.Forms.Button
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents Button2 As System.Windows.Forms.Button
    Friend WithEvents Button4 As System.Windows.Forms.Button
    Friend WithEvents timer_check_device_connection As System.Windows.Forms.Timer
    Friend WithEvents timer_loop As System.Windows.Forms.Timer
    Friend WithEvents chk_send_entersign As System.Windows.Forms.CheckBox
    Friend WithEvents btn_open_serial As System.Windows.Forms.Button
    Friend WithEvents btn_close_serial As System.Windows.Forms.Button
    Friend WithEvents btn_stop_enter_bootloader As System.Windows.Forms.Button
    Friend WithEvents btn_product_id As System.Windows.Forms.Button
    Friend WithEvents timer_calibration As System.Windows.Forms.Timer
    Friend WithEvents openFile As System.Windows.Forms.OpenFileDialog
    Friend WithEvents Label3 As System.Windows.Forms.Label
    Friend WithEvents text_download_delay As System.Windows.Forms.TextBox
    Friend WithEvents chk_force_delay_mode As System.Windows.Forms.CheckBox
    Friend WithEvents text_target_bootloader_id As System.Windows.Forms.TextBox
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Friend WithEvents lbl_rom_app_ok As System.Windows.Forms.Label
    Friend WithEvents lbl_rom_app_not_checked As System.Windows.Forms.Label
    Friend WithEvents lbl_rom_app_not_ok As System.Windows.Forms.Label
    Friend WithEvents text_checked_bootloader_id As System.Windows.Forms.TextBox
    Friend WithEvents Label5 As System.Windows.Forms.Label
    Friend WithEvents btn_exit As System.Windows.Forms.Button
    Friend WithEvents prog As System.Windows.Forms.ProgressBar
    Friend WithEvents text_result As System.Windows.Forms.TextBox
    Friend WithEvents lbl_rom_app_matched As System.Windows.Forms.Label
    Friend WithEvents lbl_rom_app_not_mached As System.Windows.Forms.Label
    Friend WithEvents lbl_file_not_loaded As System.Windows.Forms.Label
    Friend WithEvents chk_auto_erase As System.Windows.Forms.CheckBox
    Friend WithEvents text_file_info As System.Windows.Forms.TextBox
    Friend WithEvents lbl_file_info As System.Windows.Forms.Label
    Friend WithEvents lbl_rom_app_info As System.Windows.Forms.Label
    Friend WithEvents text_rom_app_info As System.Windows.Forms.TextBox
    Friend WithEvents lbl_bootloader_id_not_matched As System.Windows.Forms.Label
    Friend WithEvents btn_erase_all As System.Windows.Forms.Button
    Friend WithEvents chk_verify As System.Windows.Forms.CheckBox

End Class
