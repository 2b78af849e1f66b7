''' <summary>
''' Contract for converting a text file's encoding in place, to or from UTF-8.
''' </summary>
Public Interface iTextFile
	Sub ToUTF8(ByVal textFileName As String, Optional ByVal keepOrgFile As Boolean = True, Optional ByVal includeSignature As Boolean = True)
	Sub UTF8ToANSI(ByVal textFileName As String, Optional ByVal keepOrgFile As Boolean = True)
End Interface
