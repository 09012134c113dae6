Option Explicit On

Imports System.Security.Cryptography
Imports System.Text

Public Module security
    Public Const md5len = 16

    ''' <summary>
    ''' Hashes the ASCII bytes of S and returns 32 lowercase hex digits. Characters outside ASCII
    ''' cannot be told apart, because Encoding.ASCII turns them all into "?".
    ''' </summary>
    Public Function md5string(ByRef S As String) As String
        Dim MyMD5 As New MD5CryptoServiceProvider

        ''convert data to byte array
        Dim m_byte() As Byte
        m_byte = System.Text.Encoding.ASCII.GetBytes(S)

        ''create a hash from the byte array and convert 
        ''the byte array returned to a string for easy 
        ''storage or retrieval
        m_byte = MyMD5.ComputeHash(m_byte)
        Dim m_md5 As String = ""
        For Each mB As Byte In m_byte
            ''format the md5 hash and append to our pass hash
            m_md5 &= mB.ToString("x2")
        Next mB
        md5string = m_md5
    End Function

    ''' <summary>
    ''' Hashes Len bytes of A starting at Pos. Unlike md5string, the hex string is returned in upper
    ''' case.
    ''' </summary>
    Public Function md5array(ByRef A() As Byte, Pos As Long, Len As Long) As String
        Dim MyMD5 As New MD5CryptoServiceProvider

        Dim x As Byte()
        x = MyMD5.ComputeHash(A, Pos, Len)
        Dim m_md5 As String = ""
        For Each mB As Byte In x
            ''format the md5 hash and append to our pass hash
            m_md5 &= mB.ToString("x2")
        Next mB
        Return m_md5.ToUpper
    End Function

    ''' <summary>
    ''' Returns the raw digest, md5len (16) bytes long, instead of a hex string.
    ''' </summary>
    Public Function getmd5array(ByRef A() As Byte, Pos As Long, Len As Long) As Array
        Dim MyMD5 As New MD5CryptoServiceProvider

        Dim x() As Byte
        x = MyMD5.ComputeHash(A, Pos, Len)
        Return x
    End Function


End Module
