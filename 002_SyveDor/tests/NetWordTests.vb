Imports System.Diagnostics
Imports System.IO
Imports SyveDor
Imports Xunit

Public Class NetWordTests
    ' The PDF's text as poppler's pdftotext reads it; Nothing when it cannot open the file.
    Private Shared Function PdfText(pdfFile As String, Optional password As String = Nothing) As String
        ' Adds -upw with the user password when one is given, and "-" sends the text to standard
        ' output.
        Dim info As New ProcessStartInfo("pdftotext", If(password Is Nothing, "", "-upw " & password & " ") & """" & pdfFile & """ -")
        info.UseShellExecute = False
        info.RedirectStandardOutput = True
        info.RedirectStandardError = True
        Using p = Process.Start(info)
            Dim output = p.StandardOutput.ReadToEnd()
            p.WaitForExit()
            ' A nonzero exit, as from a wrong or missing password, becomes Nothing.
            Return If(p.ExitCode = 0, output, Nothing)
        End Using
    End Function

    Private Shared Function NewPdfPath() As String
        ' The random folder is not created here, so SaveToPDF has to create it.
        Return Path.Combine(Path.GetTempPath(), Path.GetRandomFileName(), "out.pdf")
    End Function

    <Fact>
    Public Sub SavesTheDocumentAsPdf()
        Dim pdf = NewPdfPath()
        Dim word As New NetWord()
        word.Open("data/plain.docx")
        ' By default SaveToPDF creates the missing folder; the same instance opens another file
        ' after Dispose below.
        word.SaveToPDF(pdf)
        word.Dispose()
        Dim text = PdfText(pdf)
        Assert.Contains("Hello from SyveDor", text)
        Assert.Contains("Second paragraph", text)

        ' Without a PDF name: the Word file's name with .pdf, here in the current folder.
        File.Copy("data/plain.docx", "nameless.docx", True)
        word.Open("nameless.docx")
        word.SaveToPDF()
        ' Saving to PDF leaves the Word file's bytes unchanged.
        Assert.Equal(File.ReadAllBytes("data/plain.docx"), File.ReadAllBytes("nameless.docx"))
        Assert.Contains("Hello from SyveDor", PdfText("nameless.pdf"))
    End Sub

    <Fact>
    Public Sub PasswordsProtectBothFiles()
        Dim pdf = NewPdfPath()
        Dim word As New NetWord()
        ' A wrong document password throws; the right one opens the file.
        Assert.ThrowsAny(Of Exception)(Sub() word.Open("data/secret.docx", "wrong"))
        word.Open("data/secret.docx", "pass123")
        ' True with a password protects the PDF: pdftotext fails without it and reads the text
        ' with it.
        word.SaveToPDF(pdf, True, "pdfpw")
        Assert.Null(PdfText(pdf))
        Assert.Contains("Protected paragraph", PdfText(pdf, "pdfpw"))
    End Sub

    <Fact>
    Public Sub MissingFileOrFolderThrows()
        Dim word As New NetWord()
        ' A missing document throws FileNotFoundException from Open.
        Assert.Throws(Of FileNotFoundException)(Sub() word.Open("data/none.docx"))
        word.Open("data/plain.docx")
        ' With the last argument False, SaveToPDF does not create the folder and throws
        ' DirectoryNotFoundException.
        Assert.Throws(Of DirectoryNotFoundException)(Sub() word.SaveToPDF(NewPdfPath(), True, Nothing, False))
    End Sub
End Class
