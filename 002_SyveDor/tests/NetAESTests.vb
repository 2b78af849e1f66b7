Imports System.Security.Cryptography
Imports SyveDor
Imports Xunit

Public Class NetAESTests
    ''' <summary>
    ''' The key is 32 characters and the IV 16; both are passed as text.
    ''' </summary>
    Private Const Key As String = "0123456789abcdef0123456789abcdef"
    Private Const IV As String = "abcdef9876543210"

    <Fact>
    Public Sub EncryptsAndDecryptsInTheGivenModes()
        Dim aes As New NetAES()
        ' CBC with PKCS7 gives a fixed ciphertext for this key, IV and plain text, so the expected
        ' Base64 pins down how the key and IV are used.
        Dim encrypted = aes.GetAesEncrypt(Key, IV, "hello", CipherMode.CBC, PaddingMode.PKCS7)
        Assert.Equal("k84ZwsgylwYfVdrcQk0Uww==", Convert.ToBase64String(encrypted))
        Assert.Equal("hello", aes.GetAesDecrypt(Key, IV, encrypted, CipherMode.CBC, PaddingMode.PKCS7))
        encrypted = aes.GetAesEncrypt(Key, IV, "hello", CipherMode.ECB, PaddingMode.Zeros)
        Assert.Equal(16, encrypted.Length)
        ' Zero padding fills "hello" to one 16-byte block, so decrypting without padding leaves
        ' the 11 zero characters in place.
        Assert.Equal("hello" & New String(Chr(0), 11), aes.GetAesDecrypt(Key, IV, encrypted, CipherMode.ECB, PaddingMode.None))
    End Sub

    <Fact>
    Public Sub ManualPaddingMatchesPKCS7()
        Dim aes As New NetAES()
        For Each plain In {"hello", "sixteen bytes!!!"}
            ' The optional last argument, 16, makes NetAES pad by hand; with PaddingMode.None the
            ' result must equal PKCS7, also for a 16-byte input that needs a whole extra block.
            Dim manual = aes.GetAesEncrypt(Key, IV, plain, CipherMode.CBC, PaddingMode.None, 16)
            Assert.Equal(aes.GetAesEncrypt(Key, IV, plain, CipherMode.CBC, PaddingMode.PKCS7), manual)
            Assert.Equal(plain, aes.GetAesDecrypt(Key, IV, manual, CipherMode.CBC, PaddingMode.None, 16))
        Next
    End Sub

    <Fact>
    Public Sub EmptyInputGivesEmptyArray()
        Dim aes As New NetAES()
        ' An empty key, a Nothing IV or empty plain text each give an empty array rather than an
        ' exception.
        Assert.Empty(aes.GetAesEncrypt("", IV, "hello", CipherMode.CBC, PaddingMode.PKCS7))
        Assert.Empty(aes.GetAesEncrypt(Key, Nothing, "hello", CipherMode.CBC, PaddingMode.PKCS7))
        Assert.Empty(aes.GetAesEncrypt(Key, IV, "", CipherMode.CBC, PaddingMode.PKCS7))
    End Sub
End Class
