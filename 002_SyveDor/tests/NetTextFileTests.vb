Imports System.IO
Imports System.Linq
Imports System.Text
Imports SyveDor
Imports Xunit

Public Class NetTextFileTests
    <Fact>
    Public Sub ReEncodesAndKeepsBackups()
        ' The text as the machine's ANSI code page holds it, so the test holds in any locale.
        Dim text = Encoding.Default.GetString(Encoding.Default.GetBytes("héllo wörld"))
        Dim file = Path.GetTempFileName()
        IO.File.WriteAllText(file, text, Encoding.Default)
        ' The bytes as first written, which ToUTF8 must keep unchanged in the .big5 backup.
        Dim original = IO.File.ReadAllBytes(file)
        ' UTF-8 with its three-byte signature, the default output of ToUTF8.
        Dim utf8WithSignature = Encoding.UTF8.GetPreamble().Concat(Encoding.UTF8.GetBytes(text)).ToArray()
        Dim textFile As New NetTextFile()

        textFile.ToUTF8(file)
        Assert.Equal(original, IO.File.ReadAllBytes(file & ".big5"))
        Assert.Equal(utf8WithSignature, IO.File.ReadAllBytes(file))

        ' UTF8ToANSI backs up the UTF-8 file as .utf8 and writes the text back in the ANSI code
        ' page.
        textFile.UTF8ToANSI(file)
        Assert.Equal(utf8WithSignature, IO.File.ReadAllBytes(file & ".utf8"))
        Assert.Equal(text, IO.File.ReadAllText(file, Encoding.Default))

        ' The earlier backup is deleted first, so its absence afterwards shows this call wrote
        ' none.
        IO.File.Delete(file & ".big5")
        ' With both False, ToUTF8 writes no signature and no .big5 backup.
        textFile.ToUTF8(file, False, False)
        Assert.Equal(Encoding.UTF8.GetBytes(text), IO.File.ReadAllBytes(file))
        Assert.False(IO.File.Exists(file & ".big5"))
    End Sub
End Class
