Imports System.IO
Imports CyroDor.Security
Imports Xunit

Public Class RijndaelEncryptTests
    ''' <summary>
    ''' Exactly 24 characters; the lone-surrogate case below keeps the first 23 and swaps in a
    ''' different last character.
    ''' </summary>
    Private Const KeyText As String = "0123456789abcdefghijklmn"

    <Fact>
    Public Sub EncryptGivesBase64ThatDecryptsBack()
        ' Both the random-key and the key-text instances must round-trip; Decrypt takes either the
        ' Base64 string or its raw bytes, and empty text maps to empty in both directions.
        For Each re In {New RijndaelEncrypt(), New RijndaelEncrypt(KeyText)}
            Dim encrypted = re.Encrypt("Secret text 密碼")
            Assert.Equal("Secret text 密碼", re.Decrypt(encrypted))
            Assert.Equal("Secret text 密碼", re.Decrypt(Convert.FromBase64String(encrypted)))
            Assert.Equal("", re.Encrypt(""))
            Assert.Equal("", re.Decrypt(""))
        Next
    End Sub

    <Fact>
    Public Sub KeyFileGivesTheKeyBack()
        ' A fresh folder under the temp path, so key.dat and text.dat cannot collide with other
        ' runs.
        Dim folder = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())).FullName
        Dim re As New RijndaelEncrypt(KeyText)
        Dim keyFile = Path.Combine(folder, "key.dat")
        ' The key file alone is enough: a new instance built from its path decrypts what the first
        ' instance encrypted.
        re.WriteKeyFile(keyFile)
        Assert.Equal("text", New RijndaelEncrypt(keyFile).Decrypt(re.Encrypt("text")))

        Dim textFile = Path.Combine(folder, "text.dat")
        ' The two-argument WriteKeyFile stores the given text, which ReadEncryptFile gives back
        ' and which also works as a key file.
        re.WriteKeyFile(textFile, KeyText)
        Assert.Equal(KeyText, re.ReadEncryptFile(textFile))
        Assert.Equal("text", New RijndaelEncrypt(textFile).Decrypt(re.Encrypt("text")))
        ' WriteEncryptFile takes bytes, here from UnicodeTextConverter, and ReadEncryptFile turns
        ' them back into the same string.
        re.WriteEncryptFile(textFile, re.UnicodeTextConverter("bytes"))
        Assert.Equal("bytes", re.ReadEncryptFile(textFile))

        ' Random keys: about half hold byte pairs that are no valid UTF-16 text.
        For i = 1 To 20
            ' Twenty random keys make it likely that some hold byte pairs that are invalid UTF-16,
            ' which the key file must still carry through unchanged.
            Dim randomKey As New RijndaelEncrypt()
            randomKey.WriteKeyFile(keyFile)
            Assert.Equal("text", New RijndaelEncrypt(keyFile).Decrypt(randomKey.Encrypt("text")))
        Next
        ' A key text that is no valid UTF-16 either (a lone surrogate) comes back whole.
        Dim loneSurrogate = KeyText.Remove(23) & ChrW(&HD800)
        ' 23 characters of KeyText plus an unpaired high surrogate, still 24 characters; KeyText
        ' must return it exactly.
        Assert.Equal(loneSurrogate, New RijndaelEncrypt(loneSurrogate).KeyText)
    End Sub

    <Fact>
    Public Sub ConnectStringGetsThePassword()
        Dim re As New RijndaelEncrypt(KeyText)
        ' GetTempFileName creates an empty file, which WriteEncryptFile then fills with the
        ' encrypted password.
        Dim pwdFile = Path.GetTempFileName()
        re.WriteEncryptFile(pwdFile, re.Encrypt("s3cret"))
        ' The {0} after Password= or PWD= is filled with the decrypted file content; a string with
        ' no password part throws.
        Assert.Equal("Server=db;Password=s3cret", re.DecodingConnectStr("Server=db;Password={0}", pwdFile))
        Assert.Equal("Server=db;PWD=s3cret", re.DecodingConnectStr("Server=db;PWD={0}", pwdFile))
        Assert.Throws(Of Exception)(Function() re.DecodingConnectStr("Server=db;User=sa", pwdFile))
    End Sub

    <Fact>
    Public Sub NumAndWordAreInverse()
        Dim re As New RijndaelEncrypt(KeyText)
        ' Num turns text into a digit string under a level "0", "1" or "2" and Word undoes it; the
        ' expected digits are fixed for this key text.
        Assert.Equal("3350", re.Num("12", "0"))
        Assert.Equal("12", re.Word("3350", "0"))
        Assert.Equal("96170250", re.Word(re.Num("96170250", "0"), "0"))
        Assert.Equal("8386", re.Num("AB", "1"))
        Assert.Equal("AB", re.Word("8386", "1"))
        Assert.Equal("password12", re.Word(re.Num("password12", "1"), "1"))
        Assert.Equal("pass", re.Word(re.Num("pass", "2"), "2"))
    End Sub

    <Fact>
    Public Sub BlankKeyGivesEmpty()
        Dim re As New RijndaelEncrypt(KeyText)
        ' Blank or empty input gives empty output at every level.
        For Each level In {"0", "1", "2"}
            Assert.Equal("", re.Num(" ", level))
            Assert.Equal("", re.Word("", level))
        Next
        ' Under level "0" the text "0" also gives empty output, in both directions.
        Assert.Equal("", re.Num("0", "0"))
        Assert.Equal("", re.Word("0", "0"))
    End Sub

    <Fact>
    Public Sub GeneratedPasswordsDecodeBack()
        Dim re As New RijndaelEncrypt(KeyText)
        Dim txtPwd As String = Nothing, encryptPwd As String = Nothing
        ' The two ByRef arguments receive the plain password and its Num form; level "0" gives
        ' only digits, never a leading zero, with a length between the minimum and maximum.
        re.AutoGeneratePassword("0", 4, 6, txtPwd, encryptPwd)
        Assert.Matches("^[1-9][0-9]{3,5}$", txtPwd)
        Assert.Equal(txtPwd, re.Word(encryptPwd, "0"))
        re.AutoGeneratePassword("0", 10, 12, txtPwd, encryptPwd)
        Assert.Matches("^[1-9][0-9]{9,11}$", txtPwd)
        Assert.Equal(txtPwd, re.Word(encryptPwd, "0"))
        ' Level "2" passwords may hold other characters but never "<", and Word under the same
        ' level recovers them.
        re.AutoGeneratePassword("2", 8, 12, txtPwd, encryptPwd)
        Assert.InRange(txtPwd.Length, 8, 12)
        Assert.DoesNotContain("<", txtPwd)
        Assert.Equal(txtPwd, re.Word(encryptPwd, "2"))
    End Sub
End Class
