' Loads a Word document, optionally with a password, through Syncfusion DocIO and converts it to
' PDF with DocToPDFConverter. Open stores both the document and its path, and SaveToPDF uses that
' path for the default output name, so Open must run first. SaveToPDF can create or require the
' output folder, set a PDF user password, and close the document afterwards; any failure during
' conversion or saving releases the document and is rethrown wrapped.
Imports Syncfusion.DocToPDFConverter
Imports Syncfusion.DocIO.DLS
Imports Syncfusion.Pdf

Public Class NetWord
	Implements iWord

	Private mDocDocument As WordDocument
	Private mFileName As String

	Public Property DocDocument() As WordDocument
		Get

			Return mDocDocument
		End Get
		Set(ByVal value As WordDocument)

			mDocDocument = value

		End Set
	End Property

	Public Sub Open(ByVal fileName As String, Optional ByVal descryptPwd As String = Nothing) Implements iWord.Open

		If IO.File.Exists(fileName) = False Then Throw New IO.FileNotFoundException()

		mFileName = fileName

		If descryptPwd IsNot Nothing Then

			mDocDocument = New WordDocument(fileName, descryptPwd)

		Else

			mDocDocument = New WordDocument(fileName)

		End If

	End Sub
	Public Sub SaveToPDF(Optional ByVal fileName As String = Nothing, Optional ByVal autoClose As Boolean = True, Optional ByVal encryptPwd As String = Nothing, Optional ByVal autoCreateDir As Boolean = True) Implements iWord.SaveToPDF

		' Without a name, the PDF is written beside the Word file, under its name with .pdf.
		If fileName Is Nothing Then fileName = IO.Path.ChangeExtension(mFileName, ".pdf")

		If autoCreateDir = True Then
			' GetFullPath resolves a relative name against the current directory, so a bare file
			' name still yields a real folder.
			Dim dirName = IO.Path.GetDirectoryName(IO.Path.GetFullPath(fileName))
			If IO.Directory.Exists(dirName) = False Then IO.Directory.CreateDirectory(dirName)
		Else
			If IO.Directory.Exists(IO.Path.GetDirectoryName(IO.Path.GetFullPath(fileName))) = False Then Throw New IO.DirectoryNotFoundException()
		End If

		Try

			Dim converter = New DocToPDFConverter()
			Dim pdfDocument = converter.ConvertToPDF(mDocDocument)

			If encryptPwd IsNot Nothing Then

				pdfDocument.Security.UserPassword = encryptPwd

			End If

			pdfDocument.Save(fileName)

			If autoClose Then

				Close()

			End If

		Catch ex As Exception

			' After any failure the document is released and the field cleared, so Open must run
			' again before a retry.
			Dispose()
			Throw New Exception("Document Save Error!", ex)

		End Try

	End Sub
	Public Sub Close()

		mDocDocument.Close()

	End Sub
	Public Sub Dispose()

		If mDocDocument IsNot Nothing Then
			mDocDocument.Close()
			mDocDocument = Nothing
		End If

	End Sub
End Class
