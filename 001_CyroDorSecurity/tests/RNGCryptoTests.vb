' Checks that RNGCrypto keys come out as uppercase hex with two characters per requested byte. It
' also checks that some decryption and validation key sizes are rejected.
Imports CyroDor.Security
Imports Xunit

Public Class RNGCryptoTests
    <Fact>
    Public Sub KeysGiveTwoHexDigitsAByte()
        Dim rng As New RNGCrypto()
        Assert.Matches("^[0-9A-F]{10}$", rng.CreateKey(5))
        Assert.Equal(16, rng.CreateDecryptionKey(8).Length)
        Assert.Equal(48, rng.CreateDecryptionKey(24).Length)
        Assert.Equal(40, rng.CreateValidationKey(20).Length)
        Assert.Equal(128, rng.CreateValidationKey(64).Length)
    End Sub

    <Fact>
    Public Sub OtherKeySizesThrow()
        Dim rng As New RNGCrypto()
        ' Assert.Throws matches the exact type, so these sizes must raise a plain Exception, not a
        ' subclass.
        Assert.Throws(Of Exception)(Function() rng.CreateDecryptionKey(16))
        Assert.Throws(Of Exception)(Function() rng.CreateValidationKey(19))
        Assert.Throws(Of Exception)(Function() rng.CreateValidationKey(65))
    End Sub
End Class
