' Uses the libraries as a caller would:
' mono Example.exe text keyText wordFile pdfFile [port folder]
' keyText has at least 32 ASCII characters: RijndaelEncrypt takes its first 24, NetAES its first 32
' as the key and its first 16 as the IV. With a port and a folder it also opens the scanner on that
' serial port, prints its version and one scan, and captures one JPEG into the folder.
Imports System.Security.Cryptography
Imports System.Threading
Imports CyroDor.Security
Imports Scanner
Imports SyveDor

Module Program
    Sub Main(args As String())
        Dim plain = args(0), keyText = args(1)

        Dim rijndael As New RijndaelEncrypt(keyText)
        Dim encrypted = rijndael.Encrypt(plain)
        Console.WriteLine("Rijndael: {0} -> {1}", encrypted, rijndael.Decrypt(encrypted))

        Dim aes As New NetAES()
        Dim aesKey = keyText.Substring(0, 32), aesIV = keyText.Substring(0, 16)
        Dim aesBytes = aes.GetAesEncrypt(aesKey, aesIV, plain, CipherMode.CBC, PaddingMode.PKCS7)
        Console.WriteLine("AES: {0} -> {1}", Convert.ToBase64String(aesBytes),
                          aes.GetAesDecrypt(aesKey, aesIV, aesBytes, CipherMode.CBC, PaddingMode.PKCS7))
        Console.WriteLine("MD5: {0}", New NetMD5().GetMd5HashForUTF8(plain))

        Dim word As New NetWord()
        word.Open(args(2))
        word.SaveToPDF(args(3))
        Console.WriteLine("PDF: {0}", args(3))

        If args.Length < 6 Then Return
        Dim adapter As New ScanAdapter()
        adapter.Open(args(4), "115200")
        Console.WriteLine("Version: {0}", adapter.getversion())
        Console.WriteLine("Scan: {0}", adapter.trigger())
        adapter.distrigger()
        adapter.SetJpegImage()
        adapter.captureImage(args(5), "capture.jpg", False)
        For i = 1 To 100
            If adapter.finishCapture = 1 Then Exit For
            Thread.Sleep(100)
        Next
        adapter.captureImageFinish()
        adapter.Close()
        Console.WriteLine(If(adapter.finishCapture = 1, "JPEG: " & IO.Path.Combine(args(5), "capture.jpg"), "No JPEG came."))
    End Sub
End Module
