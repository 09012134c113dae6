Imports System.IO
Imports Xunit

''' <summary>Load Bin (open_file_xhy), the servo's reply frame (Check_Product_Info) and hex32.</summary>
Public Class LoadBinTests

    <Fact>
    Public Sub LoadBin_SetsTheImageAndItsInfo()
        ' The 16 info bytes are given a different seed from the image, so a mix-up between
        ' get_file_info_string and the image bytes would fail the comparison.
        Dim info = Pattern(16, 40)
        Assert.Equal("Load OK", Load(MakeXhy(Pattern(3000, 1), info)))
        ' downloaded_size holds a Long, so the expected value must be typed Long too; a boxed
        ' Integer 3000 would not equal the boxed field value.
        Assert.Equal(3000L, Field("downloaded_size"))
        Assert.Equal(HexText(info), Ui(Function() Main.get_file_info_string()))
        ' Only the loaded 3000 bytes are compared, so download_image may be longer than the file's
        ' image.
        Assert.Equal(Pattern(3000, 1), CType(Field("download_image"), Byte()).Take(3000))
    End Sub

    <Fact>
    Public Sub LoadBin_RefusesAFileThatIsNotRight()
        ' Each bad file below differs from this good one in a single way, so each message can be
        ' tied to one check in open_file_xhy.
        Dim good = MakeXhy(Pattern(100, 2), Pattern(16, 3))
        Dim check = good.ToArray()
        ' This flips the low bit of the last check byte (x_xor2) and leaves the length and header
        ' intact.
        check(check.Length - 1) = CByte(check(check.Length - 1) Xor 1)
        ' A trailing byte makes the length no longer agree with the length field in the header.
        Dim longer = good.Concat({CByte(0)}).ToArray()
        Dim noY = good.ToArray()
        ' Index 8 is the "Y" right after the 8-character ID that MakeXhy writes.
        noY(8) = Asc("Z")
        Dim other = MakeXhy(Pattern(100, 2), Pattern(16, 3), "OTHER-ID")

        Assert.Equal("File Chksum error", Load(check))
        Assert.Equal("File has error", Load(longer))
        Assert.Equal("Not Supported File", Load(noY))
        Assert.StartsWith("Not Supported File: OTHER-ID", Load(other))
        ' An empty array is reported before any header check.
        Assert.Equal("File Open Error: file size is zero", Load({}))
        ' After the refused files, no image counts as loaded.
        Assert.Equal(0L, Field("downloaded_size"))
    End Sub

    ''' <summary>"S", 16 info bytes, the app-valid flag, the ID, the check bytes, then "E" or "X".</summary>
    Private Shared Function Frame(info() As Byte, valid As Byte, id() As Byte, last As Char) As Byte()
        Dim D As New List(Of Byte) From {Asc("S")}
        D.AddRange(info)
        D.Add(valid)
        D.AddRange(id)
        Dim c As New clsChecksum
        c.Calc(D.ToArray())
        ' An "E" frame ends with three check bytes, and an "X" frame with two.
        D.AddRange(If(last = "E"c, {c.x_add, c.x_xor1, c.x_xor2}, {c.x_add, c.x_xor1}))
        D.Add(Asc(last))
        Return {CByte(Asc("b"))}.Concat(D).ToArray()
    End Function

    <Fact>
    Public Sub CheckProductInfo_ReadsTheReplyFrames()
        Dim f As New frmD840x_Update
        ' The ID is read little-endian from 2, 3 or 4 bytes. For example, {&HE, 0, 1} gives &HE +
        ' 1*65536 = 65550.
        For Each c In {New With {.id = New Byte() {2, 0}, .last = "E"c, .want = 2UI},
                       New With {.id = New Byte() {&HE, 0, 1}, .last = "E"c, .want = 65550UI},
                       New With {.id = New Byte() {1, 2, 3, 4}, .last = "X"c, .want = &H4030201UI}}
            ' The seeds come out as 2, 150 and 185, so each pass checks a different set of info
            ' bytes.
            Dim info = Pattern(16, CInt(c.want Mod 200))
            Dim A = Frame(info, 1, c.id, c.last)
            f.Check_Product_Info(A, A.Length)
            Assert.Equal(c.want, Field("x_Bootloader_ID", f))
            Assert.True(CBool(Field("x_App_Valid", f)))
            Assert.Equal(HexText(info), f.get_rom_info_string())
        Next

        ' a wrong check byte: no ID, and rom_info stays as it was
        Dim before = f.get_rom_info_string()
        Dim bad = Frame(Pattern(16, 99), 1, {2, 0, 0}, "E"c)
        ' Length-2 is the last check byte, just before the closing "E".
        bad(bad.Length - 2) = CByte(bad(bad.Length - 2) Xor 1)
        f.Check_Product_Info(bad, bad.Length)
        ' A frame that fails its check sets the ID to 0 but leaves the stored ROM info untouched.
        Assert.Equal(0UI, Field("x_Bootloader_ID", f))
        Assert.Equal(before, f.get_rom_info_string())
    End Sub

    <Fact>
    Public Sub Hex32_ReadsInsideTheWindow_AndWritesTheRecordsBack()
        Dim file = Path.Combine(Folder, "in.hex")
        ' 0x20 data bytes of 0x11 are placed at offset 0x20, filling 0x20 through 0x3F. Reading
        ' three bytes from 0x3E therefore gives two 0x11 bytes and then an unwritten FF.
        Dim record32 = ":20002000" & New String("1"c, 64) & "A0"
        IO.File.WriteAllText(file, String.Join(vbLf,
            ":020000040800F2",
            ":0400000001020304F2",
            ":02001000AABB89",
            record32,
            ":02100000CCDD45",
            ":00000001FF"))
        Dim h As New hex32
        ' The image buffer spans 64 KiB, but the read window covers only the first 4 KiB. The
        ' record at offset 0x1000 lies outside that window.
        h.SetImageBuffer(&H8000000, &H800FFFF)
        h.SetReadAddress(&H8000000, &H8000FFF)
        Assert.True(h.Open(file))
        ' Three data records fall inside the read window, so the count is 3. The record at 0x1000
        ' is left out, which is why getImageByte(0x8001000) stays FF.
        Assert.Equal(3L, h.getCount())
        ' Byte 4 is never written by any record, so it keeps its FF fill.
        Assert.Equal("01 02 03 04 FF", h.get_hex_string(0, 5))
        Assert.Equal("AA bb", h.get_hex_string(&H10, 2))
        Assert.Equal("11 11 FF", h.get_hex_string(&H3E, 3))
        Assert.Equal(&HFF, h.getImageByte(&H8001000))

        ' the records are written from a copy
        Dim copy As New hex32
        ' The copy is written out, so this also checks that Copy carries over the records.
        copy.Copy(h)
        Dim W = ""
        Dim address As Long
        Dim out = Path.Combine(Folder, "out.hex")
        ' WriteHexBegin, WriteHexLoop and WriteHexDone must run in this order. The address is
        ' passed ByRef between them, and W collects the text until Done writes it to the file.
        copy.WriteHexBegin(address)
        copy.WriteHexLoop(W, address)
        copy.WriteHexDone(W, out)
        Assert.Equal({":020000040800F2", ":0400000001020304F2", ":02001000AAbb89", record32, ":00000001FF"}, IO.File.ReadAllLines(out))

        Dim back As New hex32
        back.SetImageBuffer(&H8000000, &H800FFFF)
        Assert.True(back.Open(out))
        ' The reread buffer equals the original one. This shows the record outside the window
        ' never reached h's buffer either.
        Assert.Equal(h.Image_Buffer, back.Image_Buffer)

        ' a record whose checksum does not match fails the open
        IO.File.WriteAllText(file, ":0400000001020304F3")
        ' The same data record, with its checksum raised by one, makes Open return False.
        Assert.False(back.Open(file))
    End Sub
End Class
