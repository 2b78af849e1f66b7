Imports SyveDor
Imports Xunit

Public Class NetMD5Tests
    <Fact>
    Public Sub HashesAreLowercaseHex()
        Dim md5 As New NetMD5()
        ' The hash is 32 lowercase hex digits; the UTF8 variant hashes the UTF-8 bytes of the
        ' text.
        Assert.Equal("900150983cd24fb0d6963f7d28e17f72", md5.GetMd5Hash("abc"))
        Assert.Equal("66ddcd97cfdeabb2f6fb8a999b4bc76f", md5.GetMd5HashForUTF8("é"))
    End Sub
End Class
