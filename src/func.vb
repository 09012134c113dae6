' Shared helpers for the rest of the program: linear rescaling with optional clamping, time and
' hex text formatting, hex parsing, byte-range sums, array growth, a busy-wait delay and small
' string tidy-ups. The hex writers build up from Hex1. Each wider one splits its value into high
' and low parts and joins the narrower results. ValHex reads text back through ValHex1 one
' character at a time. The functions keep no state apart from the sHex digit table, so they can be
' called in any order.
Imports System.Math
Public Module func
    ''' <summary>
    ''' Digit table indexed by nibble value in Hex1; hex text comes out with its letters in exactly
    ''' the case written here.
    ''' </summary>
    Private Const sHex = "0123456789AbCdEF"

    ''' <summary>
    ''' Win32 call that reports whether mouse or keyboard messages are waiting in the calling
    ''' thread's queue.
    ''' </summary>
    Public Declare Function GetInputState Lib "user32" () As Integer

    ' GetTickCount API Declaration:
    Public Declare Function GetTickCount Lib "kernel32" () As Integer

    ''' <summary>
    ''' convert value between 2 value
    ''' </summary>
    ''' <param name="s최소값">source min value</param>
    ''' <param name="s최대값">sourch max value</param>
    ''' <param name="값">input value</param>
    ''' <param name="d최소값">target min value</param>
    ''' <param name="d최대값">target max value</param>
    ''' <returns>translate input value</returns>

    Public Function Trans0(s최소값 As Object, s최대값 As Object, 값 As Object, d최소값 As Object, d최대값 As Object)
        ' Late-bound Object arithmetic lets any numeric types mix. Example: source 0..10, value 5,
        ' target 0..100 gives (5-0)/10*100+0 = 50; values outside the source range extrapolate
        ' past the target range.
        Dim R As Object = (s최대값 - s최소값)
        If R <> 0 Then
            Return ((값 - s최소값) / R) * (d최대값 - d최소값) + d최소값
        Else
            ' A zero-width source range cannot be divided, so the midpoint of the target range is
            ' returned instead, e.g. 20 for target 0..40.
            Return (d최대값 + d최소값) / 2
        End If
    End Function

    ''' <summary>
    ''' Same mapping as Trans0, then clamped into the target range whichever way round its ends are
    ''' given. Example: source 0..10, value 15, target 100..0 maps to -50, which the second block
    ''' raises to 0. Equal target ends skip both blocks; Trans0 already returns that end.
    ''' </summary>
    Public Function Trans1(s최소값 As Object, s최대값 As Object, 값 As Object, d최소값 As Object, d최대값 As Object)
        Dim R As Object = Trans0(s최소값, s최대값, 값, d최소값, d최대값)
        If d최소값 < d최대값 Then
            If R > d최대값 Then
                R = d최대값
            End If
            If R < d최소값 Then
                R = d최소값
            End If
        End If
        If d최소값 > d최대값 Then
            If R > d최소값 Then
                R = d최소값
            End If
            If R < d최대값 Then
                R = d최대값
            End If
        End If

        Return R
    End Function

    ''' <summary>
    ''' Formats t seconds as MM:SS, adding HHh once there are whole hours and a day count with d
    ''' once there are whole days. Example: 90061 gives seconds 1, then t=1501 gives minutes 1, then
    ''' t=25 gives hours 1, then t=1 gives days 1, so 1d01h01:01. t is passed by value, so the
    ''' caller's variable keeps its value.
    ''' </summary>
    Public Function getTimeDisplayString(t As Long) As String
        Dim R As String
        Dim M As Long
        M = (t Mod 60)
        R = M.ToString()
        If M < 10 Then
            R = "0" & R
        End If
        t = (t - M) \ 60
        M = (t Mod 60)
        R = M.ToString() & ":" & R
        If M < 10 Then
            R = "0" & R
        End If
        t = (t - M) \ 60
        If t > 0 Then
            M = (t Mod 24)
            R = M.ToString() & "h" & R
            If M < 10 Then
                R = "0" & R
            End If
            t = (t - M) \ 24
            If t > 0 Then
                M = t
                R = M.ToString() & "d" & R
            End If
        End If
        Return R
    End Function

    Public Function getSerialPort(i As Long) As String
        Return "COM" & i
    End Function

    Public Sub ClearArray(ByRef A() As Byte)
        ' Any error, such as LBound on an array that is Nothing, jumps to the end, so the sub
        ' returns with nothing cleared.
        On Error GoTo fError
        Dim I, B, E As Integer
        B = LBound(A)
        E = UBound(A)
        For I = B To E
            A(I) = 0
        Next I
fError:
    End Sub

    Public Function Hex1(D As Byte) As String
        ' Only the low nibble is used, so Hex1(&H3C) gives the digit for 12.
        Return sHex(D Mod 16)
    End Function

    Public Function Hex2(D As Byte) As String
        ' High nibble first, then low nibble, e.g. &H3C gives 3 then the digit for 12.
        Return Hex1(D \ 16) & Hex1(D)
    End Function
    Public Function Hex4(D As Long) As String
        ' Splits D into its two low bytes, e.g. &H1234 gives Hex2(&H12) & Hex2(&H34); bits above
        ' 16 are dropped, and D is expected to be non-negative so each part fits Hex2's Byte
        ' parameter.
        Return Hex2((D \ &H100) Mod &H100) & Hex2(D Mod &H100)
    End Function
    Public Function Hex5(D As Long) As String
        ' Hex5, Hex6 and Hex8 follow one pattern, putting 1, 2 or 4 digits from bit 16 upward
        ' before the four low digits; Hex8(&H12345678) gives Hex4(&H1234) & Hex4(&H5678).
        Return Hex1((D \ &H10000) Mod &H10) & Hex4(D Mod &H10000)
    End Function
    Public Function Hex6(D As Long) As String
        Return Hex2((D \ &H10000) Mod &H100) & Hex4(D Mod &H10000)
    End Function
    Public Function Hex8(D As Long) As String
        Return Hex4((D \ &H10000) Mod &H10000) & Hex4(D Mod &H10000)
    End Function
    Public Function ValHex1(S As String) As Integer
        ' Only the first character of S is read, and Asc raises an error on an empty string. Any
        ' character that is not a hex digit in either case gives -1.
        Dim C As Byte = Asc(S)
        If (C >= Asc("0")) And (C <= Asc("9")) Then
            Return C - Asc("0")
        End If
        If (C >= Asc("A")) And (C <= Asc("F")) Then
            Return C - Asc("A") + 10
        End If
        If (C >= Asc("a")) And (C <= Asc("f")) Then
            Return C - Asc("a") + 10
        End If
        Return -1
    End Function
    Public Function ValHex(S As String) As Long
        Dim R As ULong = 0
        Dim I As Integer
        Dim M As String
        Dim J As Integer
        ' Each character shifts the total one hex digit left, e.g. 1F gives 1*16+15 = 31. An empty
        ' string gives 0, and the first non-hex character makes the whole result -1, which no
        ' valid input produces.
        For I = 0 To S.Length - 1
            M = Mid(S, I + 1, 1)
            J = ValHex1(M)
            If J >= 0 Then
                R = R * 16 + J
            Else
                Return -1
            End If
        Next

        Return CLng(R)
    End Function


    Public Function getAddSum(ByRef R() As Byte, StartIndex As Integer, Len As Integer) As Byte
        Dim A As Byte = 0
        Dim I As Integer
        For I = StartIndex To StartIndex + Len - 1
            ' Widening to Integer keeps the addition from overflowing Byte before the Mod; e.g.
            ' 200 then 100 gives 300 Mod 256 = 44. Len 0 skips the loop and gives 0.
            A = (CInt(A) + R(I)) Mod 256
        Next I
        getAddSum = A
    End Function

    Public Function getXorSum(ByRef R() As Byte, StartIndex As Integer, Len As Integer) As Byte
        Dim A As Byte = 0
        Dim I As Integer
        For I = StartIndex To StartIndex + Len - 1
            ' XORing the same byte twice cancels it out, and Len 0 gives 0.
            A = A Xor R(I)
        Next I
        getXorSum = A
    End Function
    Public Function getLenSum(ByRef R() As Byte, StartIndex As Integer, Len As Integer) As Byte
        Dim A As Byte = 0
        Dim I As Integer
        ' Counts the range without reading R, so the result is Len Mod 256, e.g. 300 gives 44.
        For I = StartIndex To StartIndex + Len - 1
            A = (A + 1) Mod 256
        Next I
        getLenSum = A
    End Function
    Public Sub appendByteArray(ByRef R() As Byte, ByRef S() As Byte)
        ' The old length is saved before ReDim Preserve, which keeps R's bytes and extends the
        ' array, so S is copied in starting at that index.
        Dim A As Long = R.Length
        ReDim Preserve R((R.Length + S.Length) - 1)
        Dim I As Integer
        For I = 0 To S.Length - 1
            R(A + I) = S(I)
        Next I
    End Sub
    Public Sub getByteArrayFromString(ByRef R() As Byte, ByRef S As String)
        ' Sizes R to one byte per character, so an empty S gives an empty array; each byte is the
        ' character's Asc code.
        ReDim R(S.Length - 1)
        Dim I As Integer
        For I = 0 To S.Length - 1
            R(I) = Asc(S(I))
        Next I
    End Sub

    Public Function getBit(bit As Integer) As Long
        Dim R As Long = 1
        If 0 < bit Then
            Dim I As Integer
            ' Doubles once per step, so bit 4 gives 16; bit 0 or below gives 1.
            For I = 1 To bit
                R = R * 2
            Next I
        End If
        Return R
    End Function


    Public Function ValueFormat(V As Double, format As String) As String
        ' A plus sign is added unless the text starts with a minus, so 3.5 with format 0.0 gives
        ' +3.5 and zero gives +0.0.
        Dim R As String = V.ToString(format)
        R.Trim()
        If Mid(R, 1, 1) <> "-" Then
            R = "+" & R
        End If

        Return R
    End Function

    Public Sub SaveRestoreConfString(ByRef Var As String, ByRef Target As String, fSave As Boolean)

        ' One call site can serve both directions: True saves Target into Var, and False restores
        ' Target from Var.
        If fSave Then
            Var = Target
        Else
            Target = Var
        End If

    End Sub
    Public Function removespace(S As String) As String


        ' Each single space becomes one underscore, so a and b separated by two spaces gives a__b;
        ' tabs and other whitespace are left alone.
        Dim X() As String = S.Split(" ")
        S = String.Join("_", X)

        Return S
    End Function

    Public Function makeValueInFormat(S As String, fmt As String) As String
        Dim R As Double = 0
        ' On Error Resume Next lets an unparsable S fall through with R still 0, so such input
        ' comes back as zero in fmt; e.g. 3.14159 with 0.00 gives 3.14.
        On Error Resume Next

        R = S
        Dim qua As String = S
        qua = R.ToString(fmt)
        Return qua
    End Function

    Public Sub MDelay(mSec As Long)
        Dim T1, T2 As Date
        Dim T3 As TimeSpan
        T1 = Now
LoopA:
        T2 = Now
        T3 = T2 - T1
        ' Polls Now in a tight loop, keeping the thread busy and handling no messages until mSec
        ' milliseconds have passed. Precision is limited by Now's resolution, and a zero or
        ' negative mSec returns after one check.
        If T3.TotalMilliseconds < mSec Then
            GoTo LoopA
        End If
    End Sub

    Public Function addLastSlash(S As String) As String
        ' Trimming first keeps trailing whitespace from hiding an existing slash, so C:\data\
        ' followed by a space comes back as C:\data\.
        S = S.Trim()
        ' Adds "/" unless S already ends in "/" or "\"; an empty S gives "/".
        If Right(S, 1) = "/" Or Right(S, 1) = "\" Then
        Else
            S = S & "/"
        End If
        Return S
    End Function

End Module
