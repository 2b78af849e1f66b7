Option Compare Text
Imports System
Imports System.IO
Imports System.Text
Imports System.Security.Cryptography

''' <summary>
''' AES（高级加密标准）加密
''' </summary>
''' <remarks>
''' 优点：速度与安全性兼顾并是美国政府的加密算法标准
''' 缺点：需要在客户端和服务器端提供密钥并在客户端保存密钥.
''' </remarks>
Public Class RijndaelEncrypt
    ''' <summary>
    ''' The provider supplies the algorithm settings. Every transform below is built from mKey and
    ''' mIV, which are passed to it explicitly.
    ''' </summary>
    Private mRij As RijndaelManaged
    ''' <summary>
    ''' The key is 32 bytes and the IV is 16. Together they form the 48-byte layout that KeyText,
    ''' WriteKeyFile and ReadKeyFile share, with the key first.
    ''' </summary>
    Private mKey(31) As Byte         '密匙
    Private mIV(15) As Byte          '向量

    Public ReadOnly Property KeyText() As String
        Get
            ' Packing the 48 bytes two per char gives a 24-character string. Passing that string
            ' back to the String constructor restores the same key and IV.
            Dim all(mKey.Length + mIV.Length - 1) As Byte
            Array.Copy(mKey, 0, all, 0, mKey.Length)
            Array.Copy(mIV, 0, all, mKey.Length, mIV.Length)
            Return UnicodeTextConverter(all)
        End Get
    End Property

    Public Sub New()
        mRij = New RijndaelManaged()
        ' The arrays are replaced by the provider's randomly generated key and IV. A new instance
        ' created without arguments therefore has a fresh key, which must be saved with KeyText or
        ' WriteKeyFile to decrypt later.
        mKey = mRij.Key
        mIV = mRij.IV
    End Sub

    Public Sub New(ByVal keyOrKeyFileName As String)
        mRij = New RijndaelManaged()
        ' Here the declared 32- and 16-byte arrays are kept and filled in place.
        ReadKeyFile(keyOrKeyFileName)
    End Sub

    Private Sub ReadKeyFile(ByVal keyOrKeyFileName As String)
        Dim all As Byte()

        ' An argument with no directory part is taken as key text itself, so a bare name such as
        ' "key.dat" is treated as text. A key file must be given with a directory.
        If String.IsNullOrEmpty(Path.GetDirectoryName(keyOrKeyFileName)) Then
            all = Me.UnicodeTextConverter(keyOrKeyFileName)
        Else
            all = File.ReadAllBytes(keyOrKeyFileName)
            ' FF FE is the UTF-16 byte order mark that both WriteEncryptFile overloads write
            ' first, so files written by WriteKeyFile take this branch.
            If all.Length >= 2 AndAlso all(0) = &HFF AndAlso all(1) = &HFE Then
                ' UTF-16 的密钥文件按原字节读取：经文本解码，落单的代理项会被替换。
                all = all.Skip(2).ToArray()
            Else
                ' Without that mark, StreamReader reads the file as text, and its chars are turned
                ' back into raw code-unit bytes.
                all = Me.UnicodeTextConverter(Me.ReadEncryptFile(keyOrKeyFileName))
            End If
        End If

        ' The first 32 bytes become the key and the next 16 the IV. Fewer than 48 bytes (24 chars
        ' of key text) makes Array.Copy throw, and any extra bytes are ignored.
        Array.Copy(all, 0, mKey, 0, mKey.Length)
        Array.Copy(all, mKey.Length, mIV, 0, mIV.Length)

        mRij.Key = mKey
        mRij.IV = mIV
    End Sub

    ''' <summary>
    ''' 执行AES加密，内部使用。
    ''' </summary>
    ''' <param name="str"></param>
    ''' <returns></returns>
    Private Function EncryptTransform(ByVal str As String) As String
        ' Empty input returns empty output rather than a one-block ciphertext. The decrypt side
        ' maps empty back to empty, so the round trip still holds.
        If str = "" Then
            Return ""
        End If
        ' Each char becomes two bytes, so "abc" gives 6 bytes.
        Dim toEncrypt As Byte() = UnicodeTextConverter(str)

        '加密，使用 MemoryStream 传输数据，使用 CryptoStream 加密。
        Dim ms As MemoryStream = New MemoryStream()
        Dim encStream As CryptoStream = New CryptoStream(ms, mRij.CreateEncryptor(mKey, mIV), CryptoStreamMode.Write)
        encStream.Write(toEncrypt, 0, toEncrypt.Length)
        ' FlushFinalBlock pads the last block, so the output length is the next multiple of 16:
        ' the 6 bytes of "abc" become 16.
        encStream.FlushFinalBlock()

        Dim encrypted As Byte() = ms.ToArray()
        ' The ciphertext is packed two bytes per char, so 16 bytes give 8 chars, which may include
        ' NULs or unpaired surrogates. DecryptTransform(String) reverses this.
        Return Me.UnicodeTextConverter(encrypted)
    End Function

    Private Function EncryptTransformBase64(ByVal str As String) As String
        If str = "" Then
            Return ""
        End If
        Dim toEncrypt As Byte() = UnicodeTextConverter(str)

        '加密，使用 MemoryStream 传输数据，使用 CryptoStream 加密。
        Dim ms As MemoryStream = New MemoryStream()
        Dim encStream As CryptoStream = New CryptoStream(ms, mRij.CreateEncryptor(mKey, mIV), CryptoStreamMode.Write)
        encStream.Write(toEncrypt, 0, toEncrypt.Length)
        encStream.FlushFinalBlock()

        Dim encrypted As Byte() = ms.ToArray()
        ' Base64 keeps the result printable: 16 cipher bytes become 24 characters.
        Return System.Convert.ToBase64String(encrypted)
    End Function


    ''' <summary>
    ''' 执行AES解密，内部使用。
    ''' </summary>
    ''' <param name="str"></param>
    ''' <returns></returns>
    Private Function DecryptTransform(ByVal str As String) As String
        If str = "" Then
            Return ""
        End If
        Dim toDecrypt As Byte() = UnicodeTextConverter(str)

        ' Both text forms of ciphertext end up in the byte overload below.
        Return Me.DecryptTransform(toDecrypt)
    End Function

    Private Function DecryptTransformBase64(ByVal str As String) As String
        If str = "" Then
            Return ""
        End If
        ' Text that is not valid Base64 throws a FormatException here.
        Dim toDecrypt As Byte() = System.Convert.FromBase64String(str)

        Return Me.DecryptTransform(toDecrypt)
    End Function

    Private Function DecryptTransform(ByVal bytes As Byte()) As String
        If bytes.Length = 0 Then
            Return ""
        End If

        '解密，使用 MemoryStream 传输数据，使用 CryptoStream 解密。
        Dim ms As MemoryStream = New MemoryStream(bytes)
        Dim encStream As CryptoStream = New CryptoStream(ms, mRij.CreateDecryptor(mKey, mIV), CryptoStreamMode.Read)
        ' The buffer is as long as the ciphertext, which is never shorter than the padded
        ' plaintext. The plaintext therefore fits, and any unused tail stays zero.
        Dim fromEncrypt(bytes.Length - 1) As Byte
        encStream.Read(fromEncrypt, 0, fromEncrypt.Length)

        Dim decrypted As String = UnicodeTextConverter(fromEncrypt)
        ' Removing NUL chars strips those trailing zero bytes. NUL characters that were in the
        ' original plaintext are removed as well.
        decrypted = Replace(decrypted, Chr(0), "")
        Return decrypted
    End Function

    Private Function NumType0(ByVal Key As String) As Decimal
        Dim ntKey As Decimal
        Dim num As Decimal = 0
        ' Val reads the leading number of the text, and the result is (n² + 59) × 17 − 101. For
        ' example, "3" gives (9 + 59) × 17 − 101 = 1055.
        num = Val(Key)
        ntKey = num * num
        ntKey = ntKey + 59
        ntKey = ntKey * 17
        ntKey = ntKey - 101
        Return ntKey
    End Function
    Private Function NumType1(ByVal Key As String) As Decimal
        Dim TempKey As Decimal
        Dim i, LenKey As Integer
        TempKey = 0
        LenKey = Len(Trim(Key))
        For i = 1 To LenKey
            ' Each trimmed char's code is used as a base-128 digit, most significant first. For
            ' example, "AB" gives 65 × 128 + 66 = 8386.
            TempKey = TempKey * 128 + Asc(Mid(Trim(Key), i, 1))
        Next
        Return TempKey
    End Function
    Private Function NumType2(ByVal Key As String) As String
        Return Encrypt(Key)
    End Function
    Private Function WordType0(ByVal Key As String) As String
        Dim ntKey As Double
        Dim num As Double
        num = Val(Key)
        ' This reverses NumType0: 1055 gives (1055 + 101) / 17 − 59 = 9, whose square root is 3.
        ' Only the non-negative root comes back.
        ntKey = num + 101
        ntKey = ntKey / 17
        ntKey = ntKey - 59
        ntKey = Math.Sqrt(ntKey)
        Return ntKey.ToString
    End Function
    Private Function WordType1(ByVal Key As String) As String
        Dim quotient As Decimal
        Dim position As Integer
        Dim remaining As Decimal
        Dim digit As Integer
        Dim ntKey As String
        ' 一个 Decimal 最多有 14 位 128 进制数字
        position = 14
        ntKey = Space(14)
        ' CDec throws if Key is not a number.
        remaining = CDec(Key)
        ' The loop peels base-128 digits from the right and writes each as a char, filling the
        ' 14-char buffer from its end. For 8386 it writes 66 ("B") at position 14, then 65 ("A")
        ' at 13, and trimming gives "AB", which reverses NumType1.
        Do
            quotient = Int(remaining / 128)
            digit = CInt(remaining - quotient * 128)
            If digit > 0 Then
                Mid(ntKey, position, 1) = Trim(Chr(digit))
            ElseIf digit = 0 Then
                Mid(ntKey, position, 1) = Trim(Chr(128))
                quotient = (remaining - 128) / 128
            End If
            remaining = quotient
            position = position - 1
        Loop Until remaining = 0
        Return ntKey.Trim
    End Function
    Private Function WordType2(ByVal Key As String) As String
        Return Decrypt(Key)
    End Function

    ''' <summary>
    ''' 加密
    ''' </summary>
    ''' <param name="str"></param>
    ''' <returns></returns>
    Public Function Encrypt(ByVal str As String) As String
        ' Public encryption always uses the Base64 form, so the output can be stored as plain text
        ' and read back by Decrypt(String).
        Return Me.EncryptTransformBase64(str)
    End Function

    ''' <summary>
    ''' 解密
    ''' </summary>
    ''' <param name="str"></param>
    ''' <returns></returns>
    Public Function Decrypt(ByVal str As String) As String
        Return Me.DecryptTransformBase64(str)
    End Function

    ''' <summary>
    ''' 解密
    ''' </summary>
    ''' <param name="bytes"></param>
    ''' <returns></returns>
    Public Function Decrypt(ByVal bytes As Byte()) As String
        ' This overload takes raw ciphertext bytes and skips Base64.
        Return Me.DecryptTransform(bytes)
    End Function

    ''' <summary>
    ''' 生成密钥文件
    ''' </summary>
    ''' <param name="fileName">文件名</param>
    Public Sub WriteKeyFile(ByVal fileName As String)
        Dim all(mKey.Length + mIV.Length - 1) As Byte
        Array.Copy(mKey, 0, all, 0, mKey.Length)
        Array.Copy(mIV, 0, all, mKey.Length, mIV.Length)
        ' The file gets the BOM followed by the raw 48 bytes, which is the layout ReadKeyFile
        ' recognises.
        WriteEncryptFile(fileName, all)
    End Sub

    ''' <summary>
    ''' 生成密钥文件
    ''' </summary>
    ''' <param name="fileName">文件名</param>
    ''' <param name="text">体内容</param>
    Public Sub WriteKeyFile(ByVal fileName As String, ByVal text As String)
        ' The text is written as UTF-16 after a BOM. ReadKeyFile later skips the BOM and uses the
        ' remaining bytes directly as key and IV.
        WriteEncryptFile(fileName, text)
    End Sub

    ''' <summary>
    ''' 写加密文件
    ''' </summary>
    ''' <param name="fileName">文件名</param>
    ''' <param name="bytes">内容字节数组</param>
    Public Sub WriteEncryptFile(ByVal fileName As String, ByVal bytes As Byte())
        Dim sw As New System.IO.StreamWriter(fileName, False, System.Text.Encoding.Unicode)
        ' Flush 写入 BOM；字节原样写入，不经编码器（它会替换落单的代理项）。
        sw.Flush()
        sw.BaseStream.Write(bytes, 0, bytes.Length)
        sw.Close()
    End Sub

    ''' <summary>
    ''' 写加密文件
    ''' </summary>
    ''' <param name="fileName">文件名</param>
    ''' <param name="text">内容</param>
    Public Sub WriteEncryptFile(ByVal fileName As String, ByVal text As String)
        Dim sw As New System.IO.StreamWriter(fileName, False, System.Text.Encoding.Unicode)
        sw.Write(text)
        sw.Flush()
        sw.Close()
    End Sub

    ''' <summary>
    ''' 读加密文件
    ''' </summary>
    ''' <param name="fileName">文件名</param>
    ''' <returns></returns>
    Public Function ReadEncryptFile(ByVal fileName As String) As String
        ' StreamReader honours a byte order mark and otherwise decodes as UTF-8, so text saved by
        ' WriteEncryptFile(String) reads back intact.
        Dim rds As New System.IO.StreamReader(fileName)
        Dim text As String = rds.ReadToEnd
        rds.Close()
        Return text
    End Function

    Public Function UnicodeTextConverter(ByVal str As String) As Byte()
        ' 按 UTF-16 码元原样复制，落单的代理项不被替换
        Dim bytes(str.Length * 2 - 1) As Byte
        ' Each char takes two bytes, so "abc" yields 6 bytes and an empty string yields an empty
        ' array.
        Buffer.BlockCopy(str.ToCharArray(), 0, bytes, 0, bytes.Length)
        Return bytes
    End Function

    ''' <summary>
    ''' 将byte数组转换成string
    ''' </summary>
    ''' <param name="bytes">byte数组</param>
    ''' <returns>string</returns>
    Public Function UnicodeTextConverter(ByVal bytes() As Byte) As String
        ' Integer division drops a trailing odd byte, so 5 bytes give 2 chars.
        Dim chars(bytes.Length \ 2 - 1) As Char
        Buffer.BlockCopy(bytes, 0, chars, 0, chars.Length * 2)
        Return New String(chars)
    End Function

    ''' <summary>
    ''' 解密连接符串
    ''' </summary>
    ''' <param name="connectStr">加密的连接字符串</param>
    ''' <param name="dbKeyFile">数据库密钥文件名</param>
    ''' <returns>返回解密的连接字符串</returns>
    Public Function DecodingConnectStr(ByVal connectStr As String, ByVal dbKeyFile As String) As String
        Dim bok As Boolean = True
        ' The template must hold a "Password={0}" or "Pwd={0}" slot, matched case-insensitively;
        ' otherwise the method throws below.
        If connectStr.IndexOf("Password={0}", StringComparison.OrdinalIgnoreCase) = -1 _
            AndAlso connectStr.IndexOf("Pwd={0}", StringComparison.OrdinalIgnoreCase) = -1 Then
            bok = False
        End If
        Dim dbPwd As String
        If bok Then
            ' The key file holds the Base64 ciphertext of the password, which is decrypted with
            ' this instance's key and placed into {0}. For example, "Server=x;Pwd={0}" becomes
            ' "Server=x;Pwd=" plus the password. Any other braces in the template must be written
            ' as {{ }}.
            dbPwd = Me.Decrypt(Me.ReadEncryptFile(dbKeyFile))
            '解密后的连接字符串
            Return String.Format(connectStr, dbPwd)
        Else
            Throw New Exception("System connect string format error.")
        End If
    End Function


    ''' <summary>
    ''' Interface and caller
    ''' </summary>
    ''' <param name="Key"></param>
    ''' <param name="secLevel"></param>
    ''' <returns></returns>
    Public Function Num(ByVal Key As String, ByVal secLevel As String) As String
        ' A blank key, or key "0" at level 0, gives "". A level other than "0", "1" or "2" gives
        ' Nothing.
        If Trim(Key) = "" Then
            Return ""
        End If
        If secLevel = "0" And Trim(Key) = "0" Then
            Return ""
        End If
        Select Case secLevel
            Case "0"
                Return NumType0(Key).ToString
            Case "1"
                Return NumType1(Key).ToString
            Case "2"
                ' Level 2 returns AES Base64 ciphertext, which Word at level 2 decrypts.
                Return NumType2(Key)
        End Select
        Return Nothing
    End Function
    Public Function Word(ByVal Key As String, ByVal secLevel As String) As String
        If Trim(Key) = "" Then
            Return ""
        End If
        ' Val returns 0 for non-numeric text, so at level 0 such keys also return "".
        If secLevel = "0" And Val(Key) = 0 Then
            Return ""
        End If
        Select Case secLevel
            Case "0"
                Return WordType0(Key)
            Case "1"
                Return WordType1(Key)
            Case "2"
                Return WordType2(Key)
        End Select
        Return Nothing
    End Function

    ''' <summary>
    ''' 返回 [0, 1) 之间的加密安全随机数
    ''' </summary>
    Private Shared Function SecureRnd() As Double
        Dim buf(3) As Byte
        Using rng As New RNGCryptoServiceProvider()
            rng.GetBytes(buf)
        End Using
        ' The four random bytes are read as an unsigned 32-bit value and divided by 2^32. The
        ' largest value, 4294967295, gives just under 1, so results stay in [0, 1).
        Return BitConverter.ToUInt32(buf, 0) / 4294967296.0
    End Function

    ''' <summary>
    ''' 自动生成密码
    ''' </summary>
    ''' <param name="secLevel">加密级别：0－纯数字，1－任意字符，2－密钥加密</param>
    ''' <param name="minLen">密码最小长度</param>
    ''' <param name="maxLen">密码最大长度</param>
    ''' <param name="txtPwd">输出纯密码</param>
    ''' <param name="encryptPwd">输出加密的密码</param>
    ''' <remarks></remarks>
    Public Sub AutoGeneratePassword(ByVal secLevel As String, ByVal minLen As Integer, ByVal maxLen As Integer, _
                                    ByRef txtPwd As String, ByRef encryptPwd As String)
        txtPwd = ""
        encryptPwd = ""
        Dim lowest, iLen, highest As Long

        Select Case secLevel
            Case "0"             '纯数字
                ' Level 0 picks a number uniformly from 10^(minLen−1) to 10^maxLen − 1. For
                ' example, minLen 4 and maxLen 6 give 1000 to 999999, so longer lengths are far
                ' more likely. A maxLen above 18 overflows CLng.
                lowest = CLng("1".PadRight(minLen, "0"c))
                highest = CLng("9".PadRight(maxLen, "9"c))
                txtPwd = CStr(CLng(Int((highest - lowest + 1) * SecureRnd())) + lowest)
            Case "1", "2"        '任意字符或密钥加密
                lowest = 33
                highest = 126
                ' The length is uniform over minLen to maxLen inclusive. Each char is drawn from
                ' codes 33 to 126, the 94 printable non-space ASCII characters.
                iLen = CInt(Int((maxLen - minLen + 1) * SecureRnd())) + minLen
                For j As Integer = 1 To iLen
                    txtPwd &= Chr(CInt(Int((highest - lowest + 1) * SecureRnd())) + lowest)
                Next
                ' Every "<" is replaced by "&", so the plain password never contains "<".
                txtPwd = Replace(txtPwd, "<", "&")
        End Select
        ' The encrypted form comes from Num at the same level: the level 0 formula, the level 1
        ' base-128 number, or level 2 AES Base64. An unknown level leaves txtPwd empty, so
        ' encryptPwd is empty too.
        encryptPwd = Num(txtPwd, secLevel)
    End Sub

End Class
