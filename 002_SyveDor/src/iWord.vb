''' <summary>
''' Contract for opening a Word file, optionally password-protected, and saving it as PDF.
''' </summary>
Public Interface iWord
	Sub Open(ByVal fileName As String, Optional ByVal descryptPwd As String = Nothing)
	Sub SaveToPDF(Optional ByVal fileName As String = Nothing, Optional ByVal autoClose As Boolean = True, Optional ByVal encryptPwd As String = Nothing, Optional ByVal autoCreateDir As Boolean = True)
End Interface
