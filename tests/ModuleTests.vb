Imports Xunit

''' <summary>modSTM9's image bookkeeping and the helpers the jobs rest on.</summary>
Public Class ModuleTests

    <Fact>
    Public Sub RomImage_CountsOnlyActivePages()
        ' Only page 1 is marked active. Index 0 is in page 0, so its want of 7 is not counted,
        ' while 1024 and 1025 are in page 1.
        init_rom_image_data()
        Array.Clear(active_rom_pages, 0, active_rom_pages.Length)
        active_rom_pages(1) = True
        rom_image_want(0) = 7
        rom_image_want(1024) = 5
        rom_image_want(1025) = 6
        rom_image_sent(1024) = 5
        rom_image_recv(1024) = 5
        rom_image_recv(1025) = 9
        ' Both entries in page 1 have a want, so 2 are loaded. Only 1024 got back what it wanted,
        ' since 1025 got 9 instead of 6. Only 1024 was sent, and both were received.
        Assert.Equal(2, get_loaded_count())
        Assert.Equal(1, get_ok_count())
        Assert.Equal(1, get_sent_count())
        Assert.Equal(2, get_recv_count())
        Assert.True(is_send_ok(1024, 1))
        ' A run of two entries from 1024 takes in 1025, which was never sent.
        Assert.False(is_send_ok(1024, 2))
        Assert.Equal(1389UL, get_serial_time(16))
        Init_Download_Image_Want()
        ' Every want stays within a byte's range after the reset.
        Assert.True(rom_image_want.All(Function(w) w >= 0 AndAlso w <= 255))
    End Sub

    <Fact>
    Public Sub Helpers_FollowTheirRules()
        Assert.Equal("Ab", Hex2(&HAB))
        Assert.Equal(&HAB, ValHex("aB"))
        Assert.Equal(-1, ValHex("1g"))
        Assert.Equal(100.0, CDbl(Trans1(0, 10, 15, 0, 100)))
        Assert.Equal(50.0, CDbl(Trans0(3, 3, 1, 0, 100)))
        ' 90061 seconds = 86400 + 3600 + 60 + 1, which gives 1 day, 1 hour, 1 minute and 1 second.
        Assert.Equal("1d01h01:01", getTimeDisplayString(90061))
        Assert.Equal("+1.50", ValueFormat(1.5, "0.00"))
        Assert.Equal("0.0", makeValueInFormat("abc", "0.0"))
        Assert.Equal("a/", addLastSlash("a"))
        Assert.Equal("a\", addLastSlash("a\"))
        ' An empty path still gets a forward slash.
        Assert.Equal("/", addLastSlash(""))
        Assert.Equal("900150983cd24fb0d6963f7d28e17f72", md5string("abc"))
        ' A line shows the offset, then each byte in hex, then the bytes as text. 0x41 prints as
        ' "A" and 0x7E as a dot.
        Assert.Equal("0000 41 7E A." & vbCrLf, Dump({&H41, &H7E}, 0, 2))
        Update_Reg_Size(8)
        ' A size of 8 gives a send array of 9 elements.
        Assert.Equal(9, g_reg_send_d.Length)
        Dim c As New clsChecksum
        c.Calc(&H80)
        c.Calc(&H2)
        ' 0x80 + 0x02 = 0x82, and 0x80 Xor 0x02 is also 0x82.
        Assert.Equal({CByte(&H82), CByte(&H82), CByte(6)}, {c.x_add, c.x_xor1, c.x_xor2})
    End Sub
End Class
