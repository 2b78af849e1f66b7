Option Compare Text
Imports System
Imports System.Text
Imports System.Security.Cryptography

''' <summary>
''' RNG密钥生成程序是一个密钥生成程序，带自动将密钥转换成十六进程功能。
''' </summary>
''' <remarks></remarks>
Public Class RNGCrypto
    ''' <summary>
    ''' 将一个字节数组转换成十六进制字符串
    ''' </summary>
    ''' <param name="bytes">字节数组</param>
    ''' <returns></returns>
    Private Function BytesToHex(ByVal bytes() As Byte) As String
        Dim sb As StringBuilder = New StringBuilder()
        ' Each byte becomes exactly two uppercase hex digits, so the string is twice as long as
        ' the array: byte 10 gives "0A" and byte 255 gives "FF".
        For i As Integer = 0 To bytes.Length - 1
            sb.AppendFormat("{0:X2}", bytes(i))
        Next
        Return sb.ToString()
    End Function

    ''' <summary>
    ''' 创建加密密钥
    ''' </summary>
    ''' <param name="numBytes">密钥大小</param>
    ''' <returns></returns>
    Public Function CreateKey(ByVal numBytes As Integer) As String
        Dim crng As RNGCryptoServiceProvider = New RNGCryptoServiceProvider()
        ' The upper bound is numBytes - 1, so the array holds numBytes bytes; numBytes 0 gives an
        ' empty array and an empty string.
        Dim bytes(numBytes - 1) As Byte
        crng.GetBytes(bytes)
        crng.Dispose()

        Return BytesToHex(bytes)
    End Function

    ''' <summary>
    ''' 生成加密密钥
    ''' </summary>
    ''' <param name="numBytes">密钥大小</param>
    ''' <returns></returns>
    Public Function CreateDecryptionKey(ByVal numBytes As Integer) As String
        ' Only sizes 8 and 24 pass. Size 24 yields a 48-character hex string, and any other size
        ' throws.
        Select Case numBytes
            Case 8, 24
                Return Me.CreateKey(numBytes)
        End Select
        Throw New Exception("The valid values for decryptionKey is 8 or 24.")
    End Function

    ''' <summary>
    ''' 检查密钥是否有效
    ''' </summary>
    ''' <param name="numBytes">密钥大小</param>
    ''' <returns></returns>
    Public Function CreateValidationKey(ByVal numBytes As Integer) As String
        ' The range is inclusive: 20 and 64 are accepted, giving 40 and 128 hex characters.
        If (numBytes >= 20 AndAlso numBytes <= 64) Then
            Return Me.CreateKey(numBytes)
        End If
        Throw New Exception("The valid values for validationKey are 20 to 64.")
    End Function
End Class
