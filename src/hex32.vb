' Loads Intel HEX text into a DataTable, one row per kept data record, and copies the same bytes
' into an image buffer that SetImageBuffer fills with 0xFF. SetImageBuffer should run before Open:
' a record is kept only when its whole span lies inside the read window, and a kept record outside
' the image makes Open return False. Open rebuilds the table through InitOpen, then _OpenStream
' feeds each line to the private Parse class and passes kept records to AddLine. makeCheckSum
' stamps sums and a hash into the image through AddLine. WriteHexBegin, WriteHexLoop and
' WriteHexDone turn the rows back into a file.
Imports System.IO
Public Class hex32

    ''' <summary>
    ''' Resets to an unopened state. The image fields and read window keep their values, and T stays
    ''' Nothing until InitOpen, so getCount, getLine and Copy from this object need an Open first.
    ''' </summary>
    Public Sub Init()
        Me.FileName = ""
        Me.fOK = False
        Me.fError = False
        Me.T = Nothing
        data_start_address = -1
        data_end_address = -1
    End Sub


    Public Function check_some_binary_and_checksum_string(S1 As String, S2 As String) As Boolean
        ' S1 is compared with the image's first 32 bytes and S2 with its last 32; both must match.
        If is_valid_checksum_string(0, S1) = False Then
            Return False

        End If
        If is_valid_checksum_string(Image_Size - 32, S2) = False Then
            Return False
        End If
        Return True
    End Function

    Public Function check_last_checksum_string(S As String) As Boolean

        If is_valid_checksum_string(Image_Size - 32, S) = False Then
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' S must be 64 hex characters, read as 32 byte pairs through ValHex and compared with
    ''' Image_Buffer from index P. A pair that is not hex gives -1, which never equals a byte. A
    ''' position at or past Image_Size fails, and an empty image always fails.
    ''' </summary>
    Public Function is_valid_checksum_string(P As Long, S As String) As Boolean

        If Image_Size <= 0 Then
            Return False
        End If
        Dim L As Long = S.Length / 2
        If L <> 32 Then 'size of checksum
            Return False
        End If
        Dim I As Integer

        For I = 0 To L - 1
            If P + I < Image_Size Then
                If Image_Buffer(P + I) <> func.ValHex(Mid(S, 1 + I * 2, 2)) Then
                    Return False
                End If
            Else
                Return False
            End If
        Next I

        Return True
    End Function
    
    ''' <summary>
    ''' Example: with a 2-byte image 01 02, P 0 and L 3 give 01 02 00, since positions past the
    ''' image read as 00; an empty image gives an empty string.
    ''' </summary>
    Public Function get_hex_string(P As Long, L As Long) As String
        If Image_Size <= 0 Then
            Return ""
        End If
        Dim R As String = ""
        Dim I As Integer

        For I = 0 To L - 1
            If R <> "" Then
                R = R & " "
            End If
            If P + I < Image_Size Then
                R = R & func.Hex2(Image_Buffer(P + I))

            Else
                R = R & "00"
            End If
        Next I

        Return R
    End Function

    ''' <summary>
    ''' Buffer bytes and table rows are duplicated, so later changes to either object do not reach
    ''' the other. sID and sChecksum keep this object's own values.
    ''' </summary>
    Public Sub Copy(ByRef S As hex32)
        With S
            Me.FileName = .FileName
            Me.fOK = .fOK
            Me.fError = .fError
            Me.Image_Start_Address = .Image_Start_Address
            Me.Image_End_Address = .Image_End_Address
            Me.Image_Size = .Image_Size
            Dim I As Integer
            ' This buffer takes the source's size, so the copy holds the whole image.
            ReDim Me.Image_Buffer(.Image_Buffer.Length - 1)
            For I = 0 To Me.Image_Buffer.Length - 1
                Me.Image_Buffer(I) = .Image_Buffer(I)
            Next I
            Me.Read_Start_Address = .Read_Start_Address
            Me.Read_End_Address = .Read_End_Address
            Me.MD5 = .MD5
            Me.fEncoded = .fEncoded
            Me.start_address = .start_address
            Me.end_address = .end_address
            ' DataTable.Copy takes the rows with the columns, so the copy writes the same records.
            Me.T = .T.Copy
            data_start_address = .data_start_address
            data_end_address = .data_end_address
        End With
    End Sub
    Public Function getLine(Index As Long) As String
        ' The AddrData column holds the target address in hex, then a comma, then the data bytes
        ' as comma-separated hex pairs, e.g. 8000,01,A0.
        Return Me.T.Rows(Index).Item(AddrDataName)
    End Function

    Public Function getParsed(Index As Long, ByRef Addr As Long, ByRef D() As Byte) As Boolean
        getParsed = False
        Dim B As String = Me.getLine(Index)
        ' Example: 8000,01,A0 splits into three fields, so Addr becomes &H8000 and D holds 1 and
        ' 160. A row with only an address field returns False and leaves Addr and D unchanged.
        Dim TL() As String = B.Split(CChar(","))
        Dim J As Long = TL.Length - 1
        If J > 0 Then
            Addr = ("&H" & TL(0))
            ReDim D(J - 1)
            Dim I As Long
            For I = 0 To J - 1
                D(I) = CLng("&H" & TL(I + 1))
            Next I
            Return True
        End If
        Return False
    End Function

    Public Function getCount() As Long
        Return Me.T.Rows.Count()
    End Function
    ''' <summary>
    ''' Built by InitOpen with columns Base, Offset, Addr, AddrEnd, Data and AddrData; AddLine
    ''' appends to it, and WriteHexLoop reads it back through getParsed.
    ''' </summary>
    Dim T As DataTable
    ''' <summary>
    ''' Parse.decodeByte uses this as the base that splits a byte into its two hex digits.
    ''' </summary>
    Const MAX_DATA As Integer = 16
    Const AddrDataName As String = "AddrData"

    Public sID As String = ""
    Public FileName As String
    Public fOK As Boolean = False
    ''' <summary>
    ''' AddLine sets this when a record does not fit the image, and _OpenStream then leaves fOK
    ''' False.
    ''' </summary>
    Public fError As Boolean = False

    ''' <summary>
    ''' Image_Buffer(0) holds the byte at Image_Start_Address; both ends are inclusive, and
    ''' Image_Size is their difference plus one.
    ''' </summary>
    Public Image_Start_Address As Long = 0
    Public Image_End_Address As Long = 0
    Public Image_Size As Long = 0
    Public Image_Buffer() As Byte

    ''' <summary>
    ''' Read window: _OpenStream keeps a data record only when all of its bytes fall inside this
    ''' inclusive range.
    ''' </summary>
    Public Read_Start_Address As Long = 0
    Public Read_End_Address As Long = 0

    Public MD5 As String = ""
    Public sChecksum As String = ""
    Public fEncoded As Boolean = False
    ''' <summary>
    ''' Lowest and highest data addresses kept by the last open; both stay -1 until a record is
    ''' kept.
    ''' </summary>
    Public start_address As Long = -1
    Public end_address As Long = -1
    ''' <summary>
    ''' makeCheckSum fills these from the read window while both are still -1.
    ''' </summary>
    Public data_start_address As Long = -1
    Public data_end_address As Long = -1

    Public Sub SetError()
        fOK = False
    End Sub

    Public Function isOpen() As Boolean
        Return fOK
    End Function

    ''' <summary>
    ''' Example: &amp;H8000 to &amp;H8FFF gives a 4096-byte image of 0xFF. The read window is set to
    ''' the same range, and a later SetReadAddress can narrow it. Any earlier MD5 text is cleared.
    ''' </summary>
    Public Sub SetImageBuffer(StartAddr As Long, EndAddr As Long)
        MD5 = ""
        Image_Start_Address = StartAddr
        Image_End_Address = EndAddr
        Read_Start_Address = StartAddr
        Read_End_Address = EndAddr
        Image_Size = Image_End_Address - Image_Start_Address + 1
        ReDim Image_Buffer(Image_Size - 1)
        For I = 0 To Image_Size - 1
            Image_Buffer(I) = &HFF
        Next
    End Sub
    Public Function getImageByte(a As Long) As Byte
        ' Maps an absolute address to a buffer index, e.g. &H8010 with start &H8000 reads index
        ' 16. Addresses outside the image give 0, which cannot be told apart from a stored 0.
        If a >= Image_Start_Address And a <= (Image_End_Address) Then
            Return Image_Buffer(a - (Image_Start_Address))
        End If
        Return 0
    End Function

    Public Sub SetReadAddress(StartAddr As Long, EndAddr As Long)
        Read_Start_Address = StartAddr
        Read_End_Address = EndAddr
    End Sub

    ''' <summary>
    ''' Info needs at least 16 elements. Bytes 11 to 13 get the kept data length, low byte first,
    ''' and bytes 14 and 15 get the add and XOR sums of that many bytes, counted from the image's
    ''' first byte. The hash goes in at address S and Info at S + md5size, and each is also added as
    ''' a table row. The fError parameter hides the field of that name here.
    ''' </summary>
    Public Sub makeCheckSum(S As Long, ByRef Info() As Byte, md5size As Long, Optional fError As Boolean = False)
        If data_start_address = -1 And data_end_address = -1 Then
            data_start_address = Read_Start_Address
            data_end_address = Read_End_Address
        End If
        Dim dataLength As Long = end_address - start_address + 1
        Dim oA As Byte = getAddSum(Image_Buffer, 0, dataLength)
        Dim oX As Byte = getXorSum(Image_Buffer, 0, dataLength)
        ' Example: a length of 70000 (&H011170) stores &H70, &H11 and &H01.
        Info(11) = dataLength Mod 256
        Info(12) = (dataLength \ 256) Mod 256
        Info(13) = (dataLength \ 65536) Mod 256
        Info(14) = oA
        Info(15) = oX
        ' The hash is taken before AddLine stamps anything and covers the image less its last
        ' Info.Length + md5size bytes.
        Dim S2() As Byte = security.getmd5array(Image_Buffer, 0, (Image_End_Address - Image_Start_Address + 1) - Info.Length - md5size)

        If fError Then
            S2(0) = 0
            S2(1) = 0
        End If
        MD5 = ""
        For Each B As Byte In S2
            ' x2 gives two lowercase hex digits per byte, unlike the sHex-based Hex2.
            MD5 = MD5 & B.ToString("x2")
        Next B
        AddLine(0, S, S, S2.Length, S2)
        AddLine(0, S + md5size, S + md5size, Info.Length, Info)
        sChecksum = ""
        Dim zA As Long = 0
        Dim zX As Byte = 0

        ' Computed after the stamps, so sChecksum covers the whole image including the hash and
        ' Info; e.g. bytes 01 and FF give add 00 and XOR FE, so 00FE.
        For I = 0 To Image_Size - 1
            Dim b As Byte = Image_Buffer(I)
            zA = (zA + b) Mod 256
            zX = zX Xor b
        Next I
        sChecksum = Hex2(zA) & Hex2(zX)
    End Sub

    Public Sub AddLine(baseAddr As Long, offsetAddr As Long, targetAddr As Long, dataLength As Long, ByRef D() As Byte)
        ' A is the buffer index of targetAddr. The record is copied only when all of it fits;
        ' otherwise nothing is written, fError is set, and the row is still added. Example: start
        ' &H8000, size &H1000, target &H8FF8 and 16 bytes reach index &H1007 and are rejected.
        Dim A As Long = targetAddr - Image_Start_Address
        If ((A) >= 0) And ((A + dataLength - 1) <= (Image_Size - 1)) Then
            Dim dA As Long
            For dA = 0 To dataLength - 1
                Image_Buffer(A + dA) = D(dA)
            Next dA
        Else
            fError = True
        End If

        Dim sB As String = ""
        Dim I As Integer
        For I = 0 To dataLength - 1
            If sB <> "" Then
                sB = sB & ","
            End If
            sB = sB & Hex2(D(I))
        Next I

        ' Hex gives uppercase digits without leading zeros. The last column repeats the address
        ' ahead of the data so getParsed can read both from one field.
        Me.T.Rows.Add(Hex(baseAddr), Hex(offsetAddr), Hex(targetAddr), Hex(targetAddr + dataLength - 1), sB, Hex(targetAddr) & "," & sB)
    End Sub

    Public Function ReOpen() As Boolean
        ' Only a successful earlier open is repeated, using FileName as the caller set it, since
        ' neither Open overload assigns it.
        If Me.fOK Then
            Return Me.Open(Me.FileName)
        End If
        Return False
    End Function

    Public Sub WriteHexBegin(ByRef CurrentAddress As Long)
        ' -1 marks that no type 04 record has been written yet, so WriteHexLoop emits one before
        ' the first data record.
        CurrentAddress = -1
    End Sub

    Public Sub WriteHexDone(ByRef W As String, FileName As String)
        ' Appends the end-of-file record and writes the whole text, replacing any existing file at
        ' FileName.
        W = W & ":00000001FF" & vbNewLine
        Dim WS As StreamWriter
        WS = New StreamWriter(FileName)

        With WS
            .Write(W)
            .Flush()
            .Close()
        End With
    End Sub

    Public Sub WriteHexLoop(ByRef W As String, ByRef CurrentAddress As Long)
        Dim A, dataLength, I, B, length As Long
        Dim targetAddress As Long
        Dim dataArray() As Byte
        Dim C As Byte
        Dim Buf(258) As Byte
        length = Me.getCount()
        A = 0
        Do While A <= length - 1
            If Me.getParsed(A, targetAddress, dataArray) Then
                ' The upper 16 bits of the address go into a type 04 record and the lower 16 into
                ' the data record's offset field. Example: &H12345 gives I = 1, B = &H2345, and
                ' :020000040001F9 ahead of the data.
                I = targetAddress \ &H10000
                B = targetAddress Mod &H10000
                ' A type 04 record is written only when the upper 16 bits change. CurrentAddress
                ' is ByRef, so the last value carries over between calls.
                If (CurrentAddress = -1) Or (CurrentAddress <> I) Then
                    Buf(0) = &H2
                    Buf(1) = &H0
                    Buf(2) = &H0
                    Buf(3) = &H4
                    Buf(4) = I \ &H100
                    Buf(5) = I Mod &H100
                    C = 6
                    W = W & makeHexLine(Buf, C) & vbNewLine
                    CurrentAddress = I
                End If
                ' Data record layout: byte count, offset high and low bytes, type 00, then the
                ' data; rows are written in table order.
                Buf(0) = dataArray.Count
                Buf(1) = B \ &H100
                Buf(2) = B Mod &H100
                Buf(3) = 0

                ' Buf holds the 4 header bytes and up to 255 data bytes, as many as a record's
                ' length byte allows.
                For J = 0 To dataArray.Count - 1
                    Buf(4 + J) = dataArray(J)
                Next J
                C = 4 + dataArray.Count
                W = W & makeHexLine(Buf, C) & vbNewLine
            End If
            A = A + 1
        Loop

    End Sub
    Public Function makeHexLine(ByRef D() As Byte, Count As Long) As String
        Dim S As String = ":"
        Dim J As Long = 0
        Dim I As Long
        For I = 0 To Count - 1
            S = S & Hex2(D(I))
            J = (J + D(I)) Mod 256
        Next
        ' Two's complement of the byte sum, so all bytes plus this one total 0 modulo 256; e.g. 02
        ' 00 00 04 00 01 sum to 7, giving F9. The Mod turns a zero sum into 00 instead of 256.
        J = ((Not CByte(J)) + 1L) Mod 256
        S = S & Hex2(J)

        Return S
    End Function

    ''' <summary>
    ''' Carries state between the lines of one read. The base type and address from the last type 02
    ''' to 05 record apply to every later data record. fRun turns False at a type 01 or 03 record,
    ''' which stops _OpenStream. The caller reads the public record fields after ParseLine returns
    ''' True.
    ''' </summary>
    Private Class Parse
        Public fEncoded As Boolean = False
        Public baseAddress As Long = 0

        Public baseType As eBaseType = eBaseType._None
        Public recordType As eLineType

        Public offsetAddress As Long
        Public targetAddress As Long
        Public dataLength As Byte
        ' A record's length byte allows up to 255 data bytes.
        Public dataArray(255) As Byte
        Public fRun As Boolean = True

        Enum eBaseType
            _None = 0
            _ExtendedSegment
            _StartSegment
            _ExtendedLinear
            _StartLinear
        End Enum

        Enum eLineType
            _Data
            _End
            _Base
        End Enum

        Public Function decodeByte(D As Byte) As Byte
            ' Swaps the two hex digits and negates modulo 256; e.g. &H12 becomes &H21 = 33, then
            ' 256 - 33 = 223 (&HDF); 0 stays 0.
            D = CByte(D \ MAX_DATA + (D Mod MAX_DATA) * MAX_DATA)
            D = CByte((256 - D) Mod 256)
            Return D
        End Function

        Public Function ParseLine(buf As String) As Boolean
            Dim a As Long = 1
            Dim B As String
            ParseLine = False
            ' Fields sit at fixed character positions: length at 2, offset at 4, type at 8, data
            ' from 10. Lines not starting with a colon return False and are skipped.
            If Mid(buf, 1, 1) = ":" Then
                a = a + 1
                Dim dataArray(255) As Byte
                B = "&H" & Mid(buf, CInt(a), 2)
                Dim dataLength As Byte = CLng(B)
                a = a + 2
                B = "&H" & Mid(buf, CInt(a), 4)
                Dim offsetAddress As Long = CLng(B)
                a = a + 4
                B = Mid(buf, CInt(a), 2)
                Dim recordType As String = B

                a = a + 2
                For I = 0 To dataLength - 1
                    B = "&H" & Mid(buf, 10 + I * 2, 2)
                    a = a + 2
                    dataArray(I) = CLng(B)
                    ' Only the data bytes are decoded; the checksum below is summed from the raw
                    ' text.
                    If fEncoded Then
                        dataArray(I) = decodeByte(dataArray(I))
                    End If
                Next I

                B = "&H" & Mid(buf, 10 + dataLength * 2, 2)
                Dim checksum As Byte = CLng(B)
                ' The record's bytes and its checksum sum to 0 modulo 256; a record that does not
                ' fails the open.
                Dim sum As Long = checksum
                ' The loop covers the length, two offset bytes, type and data, dataLength + 4
                ' bytes in all. Example: :0300300002337A1E sums 03+00+30+00+02+33+7A = E2, and E2
                ' + 1E = 100.
                For I = 0 To dataLength + 3
                    sum = sum + CLng("&H" & Mid(buf, 2 + I * 2, 2))
                Next I
                If sum Mod 256 <> 0 Then Throw New InvalidDataException("Checksum error: " & buf)
                ' Reset so that a non-data record leaves no length behind; an unknown record type
                ' changes nothing else and returns False.
                Me.dataLength = 0
                Select Case recordType
                    Case "00"
                        Me.recordType = eLineType._Data
                        Me.offsetAddress = offsetAddress
                        Me.dataLength = dataLength
                        For I = 0 To dataLength - 1
                            Me.dataArray(I) = dataArray(I)
                        Next I
                        ' Example: after a 04 record with data 00 01, offset &H2345 gives 1 *
                        ' &H10000 + &H2345 = &H12345; after a 02 record with data 10 00, offset
                        ' &H10 gives &H1000 * &H10 + &H10 = &H10010.
                        Select Case Me.baseType
                            Case eBaseType._None
                                Me.targetAddress = offsetAddress
                            Case eBaseType._ExtendedSegment
                                Me.targetAddress = Me.baseAddress * &H10 + offsetAddress
                            Case eBaseType._StartSegment
                                Me.targetAddress = Me.baseAddress + offsetAddress
                            Case eBaseType._ExtendedLinear
                                Me.targetAddress = Me.baseAddress * &H10000 + offsetAddress
                            Case eBaseType._StartLinear
                                Me.targetAddress = Me.baseAddress + offsetAddress
                        End Select
                        ParseLine = True
                    Case "01"
                        Me.recordType = eLineType._End
                        Me.fRun = False
                    Case "02"
                        Me.recordType = eLineType._Base
                        Me.baseType = eBaseType._ExtendedSegment
                        Me.baseAddress = 0
                        ' The base is built from the data bytes, high byte first.
                        For I = 0 To dataLength - 1
                            Me.baseAddress = Me.baseAddress * &H100 + dataArray(I)
                        Next I
                    Case "03"
                        Me.recordType = eLineType._Base
                        Me.baseType = eBaseType._StartSegment
                        ' A type 03 record also ends the read.
                        Me.fRun = False
                        Me.baseAddress = 0
                        For I = 0 To dataLength - 1
                            Me.baseAddress = Me.baseAddress * &H100 + dataArray(I)
                        Next I
                    Case "04"
                        Me.recordType = eLineType._Base
                        Me.baseType = eBaseType._ExtendedLinear
                        Me.baseAddress = 0
                        For I = 0 To dataLength - 1
                            Me.baseAddress = Me.baseAddress * &H100 + dataArray(I)

                        Next I
                    Case "05"
                        Me.recordType = eLineType._Base
                        Me.baseType = eBaseType._StartLinear
                        Me.baseAddress = 0
                        For I = 0 To dataLength - 1
                            Me.baseAddress = Me.baseAddress * &H100 + dataArray(I)
                        Next I
                End Select
            End If
            Return ParseLine
        End Function
    End Class

    Public Function Open(F As String) As Boolean
        Dim S As StreamReader
        Open = False
        ' InitOpen runs before the reader is created, so a file that cannot be opened leaves an
        ' empty table and returns False.
        InitOpen()
        On Error GoTo fError
        S = New StreamReader(F)

        Open = _OpenStream(S)

fError:
    End Function

    Public Sub InitOpen()
        ' Image_Buffer is left as it is, so bytes from an earlier open stay unless SetImageBuffer
        ' runs again.
        fError = False
        Me.fOK = False

        start_address = -1
        end_address = -1
        Me.T = New DataTable("Hex")
        With Me.T
            .Columns.Add("Base")
            .Columns.Add("Offset")
            .Columns.Add("Addr")
            .Columns.Add("AddrEnd")
            .Columns.Add("Data")
            .Columns.Add(AddrDataName)
        End With

    End Sub

    Public Function Open(ByRef S As Stream) As Boolean
        Open = False
        Me.InitOpen()
        On Error GoTo fError
        ' _OpenStream closes this reader, and closing a StreamReader also closes S.
        Open = _OpenStream(New StreamReader(S))
fError:
    End Function

    Public Function _OpenStream(ByRef oReader As StreamReader)
        _OpenStream = False
        On Error GoTo fError
        Dim oParse As New Parse()
        oParse.fEncoded = Me.fEncoded
        With oParse
            ' Stops at end of stream or once Parse clears fRun; lines that are empty after
            ' trimming are skipped.
            Do While .fRun And Not oReader.EndOfStream
                Dim B As String = oReader.ReadLine()
                B = B.Trim
                If B <> "" Then
                    If .ParseLine(B) Then
                        Dim D As Long = .targetAddress + .dataLength - 1
                        ' The whole span must fit the window; e.g. window &H8000 to &H8FFF drops a
                        ' 16-byte record at &H8FF8 entirely, since it ends at &H9007.
                        If (.targetAddress >= Read_Start_Address) And (D <= Read_End_Address) Then

                            ' A start_address below 0 means nothing is kept yet; after that the
                            ' bounds widen to the lowest start and highest end seen.
                            If start_address < 0 Then
                                start_address = .targetAddress
                                end_address = D
                            Else
                                If start_address > .targetAddress Then
                                    start_address = .targetAddress
                                End If
                                If end_address < D Then
                                    end_address = D
                                End If
                            End If

                            Me.AddLine(.baseAddress, .offsetAddress, .targetAddress, .dataLength, .dataArray)
                        End If
                    End If
                End If
            Loop
        End With
        ' Reached only when the loop ends without error; an error, such as a checksum mismatch
        ' raised by ParseLine, jumps to fError with the result still False.
        _OpenStream = True
fError:
        ' The reader is closed on both paths. fOK becomes True only when reading finished and
        ' AddLine never set fError, and that is the returned value. So an out-of-image record
        ' fails the open even though its row stays in the table.
        oReader.Close()
        If fError = False Then
            fOK = _OpenStream
        End If
        _OpenStream = fOK

    End Function

    Public Sub WriteXML()
        ' Writes the table to FileName with .xml appended.
        Me.T.WriteXml(Me.FileName & ".xml")
    End Sub
    Public Sub WriteXML(S As String)
        Me.T.WriteXml(S)
    End Sub

    Public Sub New()
        Init()
    End Sub
End Class
