Imports CyroDor.Security
Imports SyveDor
Imports Xunit

Public Class NetRijndaelTests
    <Fact>
    Public Sub RijndaelEncryptDecryptsWhatItGives()
        Const keyText As String = "0123456789abcdefghijklmn"
        ' NetRijndael takes the key text on each call, and its output must decrypt with a
        ' RijndaelEncrypt built from the same key text.
        Dim encrypted = New NetRijndael().Encrypt(keyText, "Secret")
        Assert.Equal("Secret", New RijndaelEncrypt(keyText).Decrypt(encrypted))
    End Sub
End Class
