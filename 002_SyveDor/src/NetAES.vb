' Exposes AES encryption and decryption to COM callers through iNetAES, turning UTF-8 strings into
' ciphertext bytes and back. Each call builds its own RijndaelManaged from the UTF-8 bytes of the
' key and IV strings plus the caller's cipher and padding modes, so no state is kept between
' calls. When the padding mode is None and paddingSize is positive, the class pads with its own
' PKCS#7 helper before encrypting and strips that padding after decrypting. Both sides must
' therefore pass the same settings.
Imports System
Imports System.IO.File
Imports System.Text
Imports System.Security.Cryptography
Imports System.Runtime.InteropServices

''' <summary>
''' The fixed GUID gives the interface a stable COM identity across registrations.
''' </summary>
<Guid("F0B1F110-C4F3-4193-8DE1-7151046B2090")> _
Public Interface iNetAES
    Function GetAesEncrypt(ByVal hashKeyStr As String, _
                           ByVal hashIVStr As String, _
                           ByVal inputStr As String, _
                           ByVal mode As CipherMode, _
                           ByVal paddingMode As PaddingMode, _
                           Optional ByVal paddingSize As Integer = 0) As Byte()
    Function GetAesDecrypt(ByVal hashKeyStr As String, _
                           ByVal hashIVStr As String, _
                           ByRef encryptBytes As Byte(), _
                           ByVal mode As CipherMode, _
                           ByVal paddingMode As PaddingMode, _
                           Optional ByVal paddingSize As Integer = 0) As String
End Interface

<Guid("9044DBDC-0F8A-42DD-8BCE-43C6C7A6FE51")> _
Public Class NetAES
    Implements iNetAES

    ' 必須有一個沒有參數的 Public 建構函式，COM 登錄
    ' 所需的 COM 才能建立此類別的執行個體。
    Public Sub New()
        MyBase.New()
    End Sub

    '計算需要補齊的字符數量
    Private Function AddPKCS7Padding(ByVal srcBytes As Byte(), ByVal blockSize As Integer) As Byte()
        Dim BytesLen As Integer = srcBytes.Length
        ' Always adds between 1 and blockSize bytes, each equal to the count added. For example,
        ' 13 bytes with blockSize 16 gain three bytes of 3, while 16 bytes gain a whole block of
        ' 16s, so the last byte always tells how much to strip.
        Dim PaddingNum As Integer = blockSize - (BytesLen Mod blockSize)

        Dim destBytes(BytesLen + PaddingNum - 1) As Byte
        System.Buffer.BlockCopy(srcBytes, 0, destBytes, 0, BytesLen)

        For i As Integer = BytesLen To destBytes.Length - 1
            destBytes(i) = CByte(PaddingNum)
        Next

        Return destBytes
    End Function
    ''' <summary>
    ''' Takes the last byte as the pad count and keeps everything before it, so 32 bytes ending in 3
    ''' become 29 bytes.
    ''' </summary>
    Private Function RemovePKCS7Padding(ByVal strBytes As Byte()) As Byte()
        'strBytes(strBytes.Length - 1) 的值，為補齊的次數 x
        Dim x As Integer = strBytes(strBytes.Length - 1)

        Dim destBytes(strBytes.Length - x - 1) As Byte
        System.Buffer.BlockCopy(strBytes, 0, destBytes, 0, destBytes.Length)
        Return destBytes
    End Function

    '加密
    Public Function GetAesEncrypt(ByVal hashKeyStr As String, _
                                  ByVal hashIVStr As String, _
                                  ByVal inputStr As String, _
                                  ByVal mode As CipherMode, _
                                  ByVal paddingMode As PaddingMode, _
                                  Optional ByVal paddingSize As Integer = 0) As Byte() _
                          Implements iNetAES.GetAesEncrypt

        ' A null or empty key, IV or input gives an empty array rather than an exception.
        If String.IsNullOrEmpty(hashKeyStr) OrElse String.IsNullOrEmpty(hashIVStr) OrElse _
           String.IsNullOrEmpty(inputStr) Then
            Return New Byte() {}
        End If

        Dim _aes As New RijndaelManaged
        _aes.BlockSize = 128
        _aes.KeySize = 256
        ' Assigning Key replaces the KeySize set above with the key's own length. The UTF-8 key
        ' must therefore come to 16, 24 or 32 bytes and the IV to 16 bytes, or the assignment
        ' throws.
        _aes.Key = Encoding.UTF8.GetBytes(hashKeyStr)
        _aes.IV = Encoding.UTF8.GetBytes(hashIVStr)
        _aes.Mode = mode
        _aes.Padding = paddingMode

        Dim _inputBytes As Byte() = Nothing
        ' paddingSize only matters with PaddingMode.None. In that mode the transform takes whole
        ' 16-byte blocks, so the padded length must be a multiple of 16, as it is with paddingSize
        ' 16 or 32.
        If paddingMode = PaddingMode.None AndAlso paddingSize > 0 Then
            _inputBytes = AddPKCS7Padding(Encoding.UTF8.GetBytes(inputStr), paddingSize)
        Else
            _inputBytes = Encoding.UTF8.GetBytes(inputStr)
        End If

        Dim _encryptBytes() As Byte
        Using _encryptor As ICryptoTransform = _aes.CreateEncryptor
            _encryptBytes = _encryptor.TransformFinalBlock(_inputBytes, 0, _inputBytes.Length)
        End Using
        Return _encryptBytes
    End Function
    '解密
    Public Function GetAesDecrypt(ByVal hashKeyStr As String, _
                                  ByVal hashIVStr As String, _
                                  ByRef encryptBytes As Byte(), _
                                  ByVal mode As CipherMode, _
                                  ByVal paddingMode As PaddingMode, _
                                  Optional ByVal paddingSize As Integer = 0) As String _
                          Implements iNetAES.GetAesDecrypt

        ' Unlike encryption, no inputs are checked here, and BlockSize stays at the
        ' RijndaelManaged default of 128 bits. The key, IV, mode and padding must match those used
        ' to encrypt.
        Dim _aes As New RijndaelManaged
        _aes.Key = Encoding.UTF8.GetBytes(hashKeyStr)
        _aes.IV = Encoding.UTF8.GetBytes(hashIVStr)
        _aes.Mode = mode
        _aes.Padding = paddingMode

        Dim outputStr As String = String.Empty
        Using _decryptor As ICryptoTransform = _aes.CreateDecryptor
            ' Any positive paddingSize only selects the manual strip; its value is not used, since
            ' the pad count comes from the last decrypted byte.
            If paddingMode = PaddingMode.None AndAlso paddingSize > 0 Then
                outputStr = Encoding.UTF8.GetString(RemovePKCS7Padding( _
                                                    _decryptor.TransformFinalBlock(encryptBytes, 0, encryptBytes.Length)))
                Return outputStr
            End If
            outputStr = Encoding.UTF8.GetString( _
                        _decryptor.TransformFinalBlock(encryptBytes, 0, encryptBytes.Length))
        End Using
        Return outputStr
    End Function
End Class
