' Reads and writes settings as text in an INI file in the current user's Documents folder, through
' the Win32 profile-string functions. The String overload of WriteRead_Value does the file access.
' The Integer and Boolean overloads turn their value into text, call the String overload and turn
' the result back. The value is passed ByRef, so one call saves it when fWrite is True and loads
' it when fWrite is False.
Option Explicit On

Public Module modIni
    ''-------------  kernel32 --------------------------
    Declare Function GetPrivateProfileString Lib "kernel32" Alias _
     "GetPrivateProfileStringA" _
     (ByVal lpApplicationName As String, _
      ByVal lpKeyName As String, _
      ByVal lpDefault As String, _
      ByVal lpReturnedString As String, _
      ByVal nSize As Integer, _
      ByVal lpFileName As String) _
       As Long

    Declare Function WritePrivateProfileString Lib "kernel32" Alias _
     "WritePrivateProfileStringA" _
     (ByVal lpApplicationName As String, _
      ByVal lpKeyName As String, _
      ByVal lpString As String, _
      ByVal lpFileName As String) As Long

    Public Function get_ini_file_path() As String
        ' The path is rebuilt on each call, so every read and write goes to the current user's
        ' Documents folder.
        Return My.Computer.FileSystem.SpecialDirectories.MyDocuments + "/st32_config.ini"
    End Function

    Public Sub WriteRead_Value(fWrite As Boolean, s_section As String, s_key As String, ByRef s_value As String, s_default As String)
        If fWrite Then
            Call WritePrivateProfileString(s_section, s_key, s_value, get_ini_file_path)
        Else
            ' The API copies at most nSize - 1 characters plus a terminating null, so a stored
            ' value longer than 99 characters comes back cut short. n counts only the copied
            ' characters, and Left(buf, n) removes the space padding.
            Dim buf As String = Space(100)
            Dim n As Long = GetPrivateProfileString(s_section, s_key, s_default, buf, 100, get_ini_file_path)
            s_value = Left(buf, n)
        End If
    End Sub

    Public Sub WriteRead_Value(fWrite As Boolean, s_section As String, s_key As String, ByRef value As Integer, v_default As Integer)
        Dim s As String
        s = CStr(value)
        Call WriteRead_Value(fWrite, s_section, s_key, s, CStr(v_default))
        ' Val gives 0 for text that does not start with a number, such as "abc", and reads only
        ' the leading digits of "12x", giving 12.
        value = Val(s)
    End Sub


    Public Sub WriteRead_Value(fWrite As Boolean, s_section As String, s_key As String, ByRef f As Boolean, v_default As Boolean)
        Dim s As String
        s = "No"
        Dim s_default As String = "No"
        If f Then
            s = "Yes"
        End If
        If v_default Then
            s_default = "Yes"
        End If
        Call WriteRead_Value(fWrite, s_section, s_key, s, s_default)
        ' Any stored text starting with Y or y reads as True, and so does exactly "1". Other text,
        ' such as "true", reads as False.
        If s.ToUpper.Chars(0) = "Y" Or s = "1" Then
            f = True
        Else
            f = False
        End If
    End Sub

End Module
