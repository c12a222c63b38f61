Imports System.Security.Cryptography

''' <summary>
''' Rijndael (AES block size) decryption and the hex and text conversions that License uses to
''' read a licence file.
''' </summary>
Public Class CRijndael

    Public Enum CIPHER_MODE
        ECB
        CBC
    End Enum

    ''' <summary>
    ''' "0A1bff" gives {&amp;H0A, &amp;H1B, &amp;HFF}. Blanks are ignored; any other non-hex
    ''' character, or an odd number of digits, throws FormatException.
    ''' </summary>
    Public Function hexStrToByteArray(hexStr As String) As Byte()
        Dim s As String = hexStr.Replace(" ", "")
        If s.Length Mod 2 <> 0 Then Throw New FormatException("The hex string has an odd number of digits.")
        Dim result(s.Length \ 2 - 1) As Byte
        For i As Integer = 0 To result.Length - 1
            result(i) = Convert.ToByte(s.Substring(i * 2, 2), 16)
        Next
        Return result
    End Function

    ''' <summary>
    ''' Decrypts data with a 16, 24 or 32 byte key, a zero initialisation vector and zero
    ''' padding. data must be a whole number of 16-byte blocks.
    ''' </summary>
    Public Function decryptData(data As Byte(), key As Byte(), mode As CIPHER_MODE) As Byte()
        Using alg As New RijndaelManaged()
            alg.BlockSize = 128
            alg.Key = key
            alg.IV = New Byte(15) {}
            alg.Mode = If(mode = CIPHER_MODE.CBC, CipherMode.CBC, CipherMode.ECB)
            alg.Padding = PaddingMode.Zeros
            Using dec As ICryptoTransform = alg.CreateDecryptor()
                Return dec.TransformFinalBlock(data, 0, data.Length)
            End Using
        End Using
    End Function

    ''' <summary>
    ''' The bytes from start, len of them, as text; -1 for start means 0 and -1 for len means up
    ''' to the end. The text stops at the first zero byte.
    ''' </summary>
    Public Function baToStr(bytes As Byte(), start As Integer, len As Integer) As String
        If start < 0 Then start = 0
        If len < 0 Then len = bytes.Length - start
        Dim s As String = Text.Encoding.UTF8.GetString(bytes, start, len)
        Dim nul As Integer = s.IndexOf(ChrW(0))
        Return If(nul >= 0, s.Substring(0, nul), s)
    End Function

End Class
