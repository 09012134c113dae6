Option Explicit On

Module modSiDevice

    Private si_device_index As Integer = 0

    Public g_si_device_connected As Boolean = False
    Public g_si_want As Boolean = False

    Public g_si_open As Boolean = False

    Private g_si_dll_version_string As String = "?"
    Public g_read_locks As Boolean = False

    Private buf_product_string(39) As Byte

    ''' <summary>
    ''' Sets g_si_device_connected and si_device_index. Each device's product string is read into
    ''' buf_product_string and compared in turn, so si_device_index is the index of the device whose
    ''' name matches.
    ''' </summary>
    Public Sub si_check_device_connected()
        Call SI_GetNumDevices(gSTM9_NumDevices)
        Dim highVersion As Integer = 0
        Dim lowVersion As Integer = 0
        Call SI_GetDLLVersion(highVersion, lowVersion)
        g_si_dll_version_string = Hex$(highVersion) + "," + Hex$(lowVersion)
        g_si_device_connected = False
        If gSTM9_NumDevices > 0 Then
            Dim dev As Integer
            Dim i As Integer
            Dim S As String = ""
            For dev = 0 To gSTM9_NumDevices - 1
                Call SI_GetProductString(dev, buf_product_string(0), 0)
                S = ""
                i = 0
                Do
                    ' The name is compared after every appended byte, so it matches even when
                    ' buf_product_string holds more bytes after the name.
                    S += Chr(buf_product_string(i))
                    If "valdania_bl_servo_interface_model_#_001" = S Then
                        si_device_index = dev
                        g_si_device_connected = True
                    End If
                    i += 1
                Loop While i <= 38
            Next
        End If
    End Sub

    ''' <summary>
    ''' Opens the bridge when it is wanted, present and not yet open. It is marked closed when it is
    ''' open but no longer present, or when it is no longer wanted.
    ''' </summary>
    Public Sub si_check_connection()
        ''check g_si_device_connected
        Call si_check_device_connected()

        Dim f_open As Boolean = False
        Dim f_close As Boolean = False
        If g_si_want Then
            If g_si_device_connected Then  ''yep i want , yep there is 
                If Not g_si_open Then
                    f_open = True
                End If
            Else  ''i want , but not there
                If g_si_open Then
                    f_close = True
                End If
            End If
        Else  ''don't want , 
            ' When the bridge is not wanted, this path also runs while it is not open. SI_Close is
            ' then skipped and only the state is reset.
            If g_si_open Or Not g_si_device_connected Then
                f_close = True
            End If
        End If

        If f_open Then
            Call SI_Open(si_device_index, gSTM9_Handle)
            Call SI_SetBaudRate(gSTM9_Handle, gSTM9_serial_speed)
            Call SI_SetTimeouts(1000, 1000)
            g_si_open = True
            g_read_locks = True
            ' A freshly opened port starts in read mode.
            Call SetSerialControlToRead(True)
        End If


        If f_close Then
            If g_si_open Then
                Call SI_Close(gSTM9_Handle)
            End If
            g_si_open = False
            ' -1 means the line-control state is unknown until the next open sets it.
            g_si_serial_control_status_to_write = -1
        End If
    End Sub

End Module
