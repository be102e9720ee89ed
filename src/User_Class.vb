' Gathers helper routines for locating the program's folder, VB6-style 1-based substring
' functions, a byte-pattern guess at a text's Japanese encoding, and AES encryption of strings and
' files. The folder comes either from the running executable or from a registry value, with the
' assembly folder as fallback. String encryption comes in two independent pairs:
' EncryptString/DecryptString derive key and IV from a caller's password through
' GenerateKeyFromPassword, while Encrypt2String/Decrypt2String use the fixed _KEY and _IV fitted
' to size by ResizeBytesArray. EncryptFile creates a fresh random key and IV and hands them back,
' and DecryptFile needs exactly those to restore the file.
Imports System.IO
Imports Microsoft.Win32
Imports System.Security.Cryptography
Imports System.Text

Public Class User_Class

    'AES暗号のキーとIV
    Private Shared ReadOnly _KEY As String = "YOUR_AES_KEY_HERE"
    ''' <summary>
    ''' Both are read only by Encrypt2String and Decrypt2String, which turn them into UTF-8 bytes
    ''' and fit them to the AES key and IV lengths, so changing either makes all earlier
    ''' Encrypt2String output undecryptable.
    ''' </summary>
    Private Shared ReadOnly _IV As String = "YOUR_AES_IV_HERE"

    '-----------------------------------------------------------
    '応用情報用
    'インストールパスを取得
    '-----------------------------------------------------------
    Public Function GetExePath() As String
        Dim strPath As String

        strPath = System.Windows.Forms.Application.ExecutablePath

        ' Lower-casing first lets the removal below match however the executable name is cased,
        ' but it also lower-cases the directory part that is returned.
        strPath = strPath.ToLower()
        ' Removes every occurrence of the name, so for a path ending in passkari.exe the result is
        ' the folder with its trailing separator; under any other executable name the full
        ' lower-cased path comes back unchanged.
        strPath = strPath.Replace("passkari.exe", "")

        Return strPath
    End Function

    '-----------------------------------------------------------
    '応用情報用
    'アプリケーションのパスを取得
    '-----------------------------------------------------------
    Public Function GetAppPath() As String
        Dim appPath As String

        ' Unlike GetExePath, this folder comes from the executing assembly's location, keeps its
        ' original case and has no trailing separator.
        appPath = Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)

        Return appPath

    End Function

    ''' <summary>
    ''' Reads the install folder from the Path value of a key under HKEY_LOCAL_MACHINE, falling back
    ''' to the executing assembly's folder.
    ''' </summary>
    Public Function GetRegPath() As String
        ''Windowsレジストリからキーの値を読み込む

        'ベースにするキー名
        Const baseRegKeyName As String = "SOFTWARE\pass_kari"
        '読み込む値の名前
        Const valueName As String = "Path"

        ' OpenSubKey returns Nothing when the key is absent, so GetValue then throws
        ' NullReferenceException and the Catch supplies the fallback; a key that exists but lacks
        ' the Path value throws nothing here and takes no fallback.
        Try

            'キーを開く（読み取り専用）
            Dim regkey As RegistryKey =
                Registry.LocalMachine.OpenSubKey(baseRegKeyName)
            '読み込んだ値をStringとして取得する
            Dim val As String = CStr(regkey.GetValue(valueName))
            '閉じる
            regkey.Close()

            Return val
        Catch ex As NullReferenceException

            Return Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)

        End Try


    End Function


    ''' <summary>
    ''' 文字列の左から指定された文字数を返す関数(VB6's Left-function)
    ''' </summary>
    ''' <param name="stTarget">対象文字列</param>
    ''' <param name="iLength">取り出す文字数</param>
    ''' <returns>取り出した文字列</returns>
    ''' <remarks></remarks>
    Public Shared Function Left(ByVal stTarget As String, ByVal iLength As Integer) As String
        ' A length beyond the string returns it whole, e.g. Left("abc", 5) gives "abc" where
        ' Substring alone would throw.
        If iLength <= stTarget.Length() Then
            Left = stTarget.Substring(0, iLength)

        Else
            Left = stTarget
        End If
    End Function

    ''' <summary>
    ''' 文字列の指定された位置から最後までの文字列を返す関数(VB6's Mid-function)
    ''' </summary>
    ''' <param name="stTarget">対象文字列</param>
    ''' <param name="iStart">開始位置</param>
    ''' <returns>取り出した文字列</returns>
    ''' <remarks></remarks>
    Public Shared Function Mid(ByVal stTarget As String, ByVal iStart As Integer) As String
        ' iStart is 1-based, so Mid("abcdef", 3) takes Substring(2) and gives "cdef"; a start past
        ' the end gives an empty string.
        If iStart <= stTarget.Length() Then
            Mid = stTarget.Substring(iStart - 1)
        Else
            Mid = String.Empty
        End If
    End Function

    ''' <summary>
    ''' 文字列の指定された位置から指定された文字数の文字列を返す関数(VB6's Mid-function)
    ''' </summary>
    ''' <param name="stTarget">対象文字列</param>
    ''' <param name="iStart">開始位置</param>
    ''' <param name="iLength">取り出す文字数</param>
    ''' <returns>取り出した文字列</returns>
    ''' <remarks></remarks>
    Public Shared Function Mid(ByVal stTarget As String, ByVal iStart As Integer, ByVal iLength As Integer) As String

        If iStart <= stTarget.Length() Then
            ' A span running past the end returns the rest instead: Mid("abcdef", 5, 4) checks
            ' 5+4-1=8 > 6 and gives Substring(4), "ef".
            If iStart + iLength - 1 <= stTarget.Length() Then
                Mid = stTarget.Substring(iStart - 1, iLength)
            Else
                Mid = stTarget.Substring(iStart - 1)
            End If
        Else
            Mid = String.Empty
        End If
        
    End Function

    ''' <summary>
    ''' 文字列の右から指定された文字数を返す関数(VB6's Right-function)
    ''' </summary>
    ''' <param name="stTarget">対象文字列</param>
    ''' <param name="iLength">取り出す文字数</param>
    ''' <returns>取り出した文字列</returns>
    ''' <remarks></remarks>
    Public Shared Function Right(ByVal stTarget As String, ByVal iLength As Integer) As String
        ' Right("abcdef", 2) takes Substring(6-2) and gives "ef"; a length over the string's
        ' returns it whole.
        If iLength <= stTarget.Length() Then
            Right = stTarget.Substring(stTarget.Length - iLength)
        Else
            Right = stTarget
        End If
    End Function

    ''' <summary>
    ''' Guesses an encoding in three passes and returns a label string, or Nothing when the bytes
    ''' look binary or no multibyte encoding clearly wins.
    ''' </summary>
    Public Function GetCode(ByVal bytes() As Byte) As String
        '文字コードを判定する
        Dim b As Byte
        Dim i As Integer
        Dim isBinary As Boolean
        '1. 7bit目と33-255以降の文字かどうか調べ、0ならUnicodeかバイナリ
        'ただし制御コードに多く含まれる00-06は無視
        'UnicodeかもしれないパターンはWindowsで使われる文字コードのため、バイナリ扱い
        Dim length As Integer = bytes.Length
        isBinary = False
        For i = 0 To length - 1
            b = bytes(i)
            ' A byte 00-06, 7F or FF marks the data binary, but scanning goes on, because a 00
            ' followed by a byte up to 7F anywhere returns the raw-Unicode label at once.
            If b <= &H6 OrElse b = &H7F OrElse b = &HFF Then
                isBinary = True
                If b = &H0 AndAlso i < length - 1 AndAlso bytes(i + 1) <= &H7F Then
                    'Unicodeっぽい
                    Return ("smells like raw unicode")
                End If
            End If
        Next i
        If isBinary Then
            'バイナリファイルである
            Return Nothing
        End If
        '2. ISO-2022-JPのエスケープシーケンスがあればそう判定
        '2.1. JISの判定
        Dim notJapanese As Boolean = True
        ' With no escape byte and nothing at or above 80 the data is plain 7-bit text; an empty
        ' array also ends here as notJapanese.
        For i = 0 To length - 1
            b = bytes(i)
            If b = &H1B OrElse &H80 <= b Then
                notJapanese = False
                Exit For
            End If
        Next i
        If notJapanese Then
            'Japaneseではない
            Return "notJapanese"
        End If

        Dim b1 As Byte
        Dim b2 As Byte
        Dim b3 As Byte
        Dim b4 As Byte

        ' Stops at length-3 so the three-byte window stays inside the array; the four- and
        ' six-byte sequences guard their extra bytes with their own bounds tests, and the first
        ' sequence found decides the result.
        For i = 0 To length - 3
            b1 = bytes(i)
            b2 = bytes(i + 1)
            b3 = bytes(i + 2)
            If b1 = &H1B Then
                If b2 = &H24 AndAlso b3 = &H40 Then
                    'JIS_0208 1978
                    'JIS_0208 1978(エスケープシーケンス)
                    Return ("JIS_0208 1978")
                End If
                If b2 = &H24 AndAlso b3 = &H42 Then
                    'JIS_0208 1983
                    'JIS_0208 1983(エスケープシーケンス)
                    Return ("JIS_0208 1983")
                End If
                If b2 = &H28 Then
                    If b3 = &H42 OrElse b3 = &H4A Then
                        'JIS_ASC
                        'JIS_X_0201_1976_Roman(エスケープシーケンス)
                        Return ("JIS_ASC")
                    End If
                End If
                If b2 = &H28 AndAlso b3 = &H49 Then
                    'JIS_KANA
                    'JIS_X_0201_1976_Kana(エスケープシーケンス)
                    Return ("JIS_KANA")
                End If
                If i < length - 3 Then
                    b4 = bytes(i + 3)
                    If b2 = &H24 AndAlso b3 = &H28 AndAlso b4 = &H44 Then
                        'JIS_0212
                        'JIS_X_0212_1990(エスケープシーケンス)
                        Return ("JIS_0212")
                    ElseIf i < length - 5 AndAlso b2 = &H26 AndAlso b3 = &H40 AndAlso b4 = &H1B AndAlso bytes(i + 4) = &H24 AndAlso bytes(i + 5) = &H42 Then
                        'JIS_0208 1990
                        'Shift_JISとの複合
                        'JIS_X_0208_1990(エスケープシーケンス)
                        Return ("JIS_0208 1990")
                    End If
                End If
            End If

        Next i
        '3. Shift_JIS、EUC-JP、UTF-8を判定する


        Dim sjisC As Integer = 0
        Dim eucjpC As Integer = 0
        Dim utf8C As Integer = 0

        ' Each of the three passes adds the bytes of every pair or triple fitting that encoding's
        ' lead and trail ranges; moving i forward inside the loop, plus the loop's own step, skips
        ' bytes already counted.
        For i = 0 To length - 2
            b1 = bytes(i)
            b2 = bytes(i + 1)
            If (&H81 <= b1 AndAlso b1 <= &H9F) OrElse (&HE0 <= b1 AndAlso b1 <= &HFC) Then
                If (&H40 <= b2 AndAlso b2 <= &H7E) OrElse (&H80 <= b2 AndAlso b2 <= &HFC) Then
                    sjisC = sjisC + 2
                    i = i + 1
                End If
            End If
        Next i

        For i = 0 To length - 2
            b1 = bytes(i)
            b2 = bytes(i + 1)
            If (&HA1 <= b1 AndAlso b1 <= &HFE) AndAlso (&HA1 <= b2 AndAlso b2 <= &HFE) Then
                eucjpC = eucjpC + 2
                i = i + 1
            ElseIf b1 = &H8E AndAlso (&HA1 <= b2 AndAlso b2 <= &HDF) Then
                eucjpC = eucjpC + 2
                i = i + 1
            ElseIf i < length - 2 Then
                b3 = bytes(i + 2)
                If b1 = &H8F AndAlso (&HA1 <= b2 AndAlso b2 <= &HFE) AndAlso (&HA1 <= b3 AndAlso b3 <= &HFE) Then
                    eucjpC = eucjpC + 3
                    i = i + 2
                End If
            End If
        Next i

        For i = 0 To length - 2
            b1 = bytes(i)
            b2 = bytes(i + 1)
            If (&HC0 <= b1 AndAlso b1 <= &HDF) AndAlso (&H80 <= b2 AndAlso b2 <= &HBF) Then
                utf8C = utf8C + 2
                i = i + 1
            ElseIf i < length - 2 Then
                b3 = bytes(i + 2)
                If (&HE0 <= b1 AndAlso b1 <= &HEF) AndAlso (&H80 <= b2 AndAlso b2 <= &HBF) AndAlso (&H80 <= b3 AndAlso b3 <= &HBF) Then
                    utf8C = utf8C + 3
                    i = i + 2
                End If
            End If
        Next i

        ' Only a strict winner is returned. For bytes E3 81 82 the Shift_JIS pass counts E3 81
        ' (2), the EUC-JP pass finds nothing (0) and the UTF-8 pass counts all three (3), so UTF8
        ' results; a tie for the top count falls through to Nothing.
        If eucjpC > sjisC AndAlso eucjpC > utf8C Then
            'EUC-JPらしい
            Return ("EUC")
        ElseIf sjisC > eucjpC AndAlso sjisC > utf8C Then
            'SHIFT_JISらしい
            Return ("SJIS")
        ElseIf utf8C > eucjpC AndAlso utf8C > sjisC Then
            'UTF-8らしい
            Return ("UTF8")
        End If

        'どれでもないか、わからない(適当にアメリカの機械かもしれない)
        Return Nothing
    End Function

    ''' <summary>
    ''' 文字列をAES暗号化する
    ''' </summary>
    ''' <param name="sourceString">暗号化する文字列</param>
    ''' <param name="password">暗号化に使用するパスワード</param>
    ''' <returns>暗号化された文字列</returns>
    Public Shared Function EncryptString(ByVal sourceString As String, ByVal password As String) As String
        'RijndaelManagedオブジェクトを作成
        Dim rijndael As New RijndaelManaged()

        Dim key() As Byte = New Byte() {}
        ' Empty placeholders; GenerateKeyFromPassword replaces both through its ByRef parameters.
        Dim iv() As Byte = New Byte() {}
        'パスワードから共有キーと初期化ベクトルを作成
        GenerateKeyFromPassword(password, rijndael.KeySize, key, rijndael.BlockSize, iv)
        ' With RijndaelManaged's default 256-bit key and 128-bit block this gives a 32-byte key
        ' and 16-byte IV, and the same password always yields the same pair, which is what lets
        ' DecryptString reverse the Base64 result.
        rijndael.Key = key
        rijndael.IV = iv

        '文字列をバイト型配列に変換する
        Dim strBytes As Byte() = Encoding.UTF8.GetBytes(sourceString)

        '対称暗号化オブジェクトの作成
        Dim encryptor As ICryptoTransform = rijndael.CreateEncryptor()
        '作成
        Dim encBytes As Byte() = encryptor.TransformFinalBlock(strBytes, 0, strBytes.Length)
        '閉じる
        encryptor.Dispose()

        'バイト型配列を文字列に変換して返す
        Return System.Convert.ToBase64String(encBytes)
    End Function

    ''' <summary>
    ''' AES暗号化された文字列を復号化する
    ''' </summary>
    ''' <param name="sourceString">復号化する暗号化された文字列</param>
    ''' <param name="password">暗号化に使用したパスワード</param>
    ''' <returns>復号化された文字列</returns>
    Public Shared Function DecryptString(ByVal sourceString As String, ByVal password As String) As String
        'RijndaelManagedオブジェクトを作成
        Dim rijndael As New RijndaelManaged()

        Dim key() As Byte = New Byte() {}
        Dim iv() As Byte = New Byte() {}
        'パスワードから共有キーと初期化ベクトルを作成
        GenerateKeyFromPassword(password, rijndael.KeySize, key, rijndael.BlockSize, iv)
        rijndael.Key = key
        ' Key and IV are rebuilt exactly as in EncryptString, so the input must be EncryptString
        ' output made with the same password; text that is not Base64 makes FromBase64String
        ' throw.
        rijndael.IV = iv

        '文字列をバイト型配列に変換する
        Dim strBytes As Byte() = System.Convert.FromBase64String(sourceString)

        ''対称暗号化オブジェクトの作成
        Dim decryptor As ICryptoTransform = rijndael.CreateDecryptor()
        ''復号化
        Dim decBytes As Byte() = decryptor.TransformFinalBlock(strBytes, 0, strBytes.Length)
        ''閉じる
        decryptor.Dispose()

        ''バイト型配列を文字列に変換して返す
        Return Encoding.UTF8.GetString(decBytes)
    End Function

    ''' <summary>
    ''' パスワードから共有キーと初期化ベクタを作成する
    ''' </summary>
    ''' <param name="password">基になるパスワード</param>
    ''' <param name="keySize">共有キーのサイズ(ビット)</param>
    ''' <param name="key">作成された共有キー</param>
    ''' <param name="blockSize">初期化ベクタのサイズ(ビット)</param>
    ''' <param name="iv">作成された初期化ベクタ</param>
    Private Shared Sub GenerateKeyFromPassword(ByVal password As String, ByVal keySize As Integer, ByRef key As Byte(), ByVal blockSize As Integer, ByRef iv As Byte())
        'パスワードから共有キーと初期化ベクトルを作成する
        'saltを決める
        'Rfc2898DeriveBytesのコンストラクタは、最低でも8バイトのsaltが必要
        Dim salt As Byte() = Encoding.UTF8.GetBytes("saltは必ず8バイト以上")
        'Rfc2898DeriveBytesオブジェクトを作成する
        Dim deriveBytes As New Rfc2898DeriveBytes(password, salt)
        'ハッシュ反復回数を指定する
        deriveBytes.IterationCount = 1000

        '共有キーと初期化ベクトルを生成する
        key = deriveBytes.GetBytes(keySize \ 8)
        ' Key and IV come from one derived byte stream, so the IV is the bytes that follow the
        ' key; swapping these calls or changing the salt or the 1000 iterations changes both and
        ' leaves earlier ciphertext unreadable.
        iv = deriveBytes.GetBytes(blockSize \ 8)
    End Sub

    ''' <summary>
    ''' ファイルを暗号化する
    ''' </summary>
    ''' <param name="sourceFile">暗号化する元のファイルのパス</param>
    ''' <param name="destFile">暗号化されたファイルを書き込むパス</param>
    ''' <param name="key">暗号化に使用する共有キー</param>
    ''' <param name="iv">暗号化に使用する初期化ベクタ</param>
    Public Shared Sub EncryptFile(ByVal sourceFile As String, ByVal destFile As String, ByRef key As Byte(), ByRef iv As Byte())
        'RijndaelManagedオブジェクトを作成
        Dim rijndael As New RijndaelManaged()

        '共有キーと初期化ベクトルを生成する
        key = rijndael.Key
        ' A new RijndaelManaged already holds a random key and IV; they go back through the ByRef
        ' parameters and must be kept for DecryptFile, as nothing else stores them.
        iv = rijndael.IV

        '暗号化する
        Dim outFs As FileStream = _
            New FileStream(destFile, FileMode.Create, FileAccess.Write)
        Dim encryptor As ICryptoTransform = rijndael.CreateEncryptor()
        Dim outStream As CryptoStream = _
            New CryptoStream(outFs, encryptor, CryptoStreamMode.Write)
        Dim inFs As FileStream = New FileStream(sourceFile, FileMode.Open, FileAccess.Read)

        'バッファをおいて読み込み、書き込む
        Dim bufSize As Integer = 1024
        Dim buffer(bufSize - 1) As Byte
        Do
            ' Copies in 1024-byte chunks until Read returns 0 at end of file; an empty source
            ' still gets one padded block on close.
            Dim readSize As Integer = inFs.Read(buffer, 0, bufSize)
            If readSize = 0 Then
                Exit Do
            End If
            outStream.Write(buffer, 0, readSize)
        Loop

        '閉じる
        inFs.Close()
        ' Closing outStream writes the final padded block into outFs, so it has to happen while
        ' outFs is still open.
        outStream.Close()
        encryptor.Dispose()
        outFs.Close()

    End Sub

    ''' <summary>
    ''' 暗号化されたファイルを復号化する
    ''' </summary>
    ''' <param name="sourceFile">復号化する暗号化されたファイルのパス</param>
    ''' <param name="destFile">復号化されたデータを書き込むパス</param>
    ''' <param name="key">暗号化に使用した共有キー</param>
    ''' <param name="iv">暗号化に使用した初期化ベクタ</param>
    Public Shared Sub DecryptFile(ByVal sourceFile As String, ByVal destFile As String, ByVal key() As Byte, ByVal iv() As Byte)
        'RijndaelManagedオブジェクトを作成
        Dim rijndael As New RijndaelManaged()

        '共有キーと初期化ベクトルを設定する
        rijndael.Key = key
        ' key and iv must be the arrays EncryptFile handed back for this file; no other pair
        ' restores it.
        rijndael.IV = iv

        '復号化する
        Dim inFs As FileStream = _
            New FileStream(sourceFile, FileMode.Open, FileAccess.Read)
        Dim decryptor As ICryptoTransform = rijndael.CreateDecryptor()
        Dim inStream As CryptoStream = _
            New CryptoStream(inFs, decryptor, CryptoStreamMode.Read)
        Dim outFs As FileStream = _
            New FileStream(destFile, FileMode.Create, FileAccess.Write)

        'バッファをおいて読み込み、書き込む
        Dim bufSize As Integer = 1024
        Dim buffer(bufSize - 1) As Byte
        Try
            Do
                ' Reading through the CryptoStream yields plaintext with the padding stripped at
                ' the end, so the output has the original length.
                Dim readSize As Integer = inStream.Read(buffer, 0, bufSize)
                If readSize = 0 Then
                    Exit Do
                End If
                outFs.Write(buffer, 0, readSize)
            Loop
        Finally
            '閉じる
            ' The files first: after a failed read, closing inStream throws again.
            outFs.Close()
            inFs.Close()
            inStream.Close()
            decryptor.Dispose()
        End Try

    End Sub

    Public Shared Function Encrypt2String(ByVal clearText As String) As String
        '文字列をバイト型配列に変換する
        Dim strBuffer As Byte() = UTF8Encoding.UTF8.GetBytes(clearText)

        Dim BufferKeyByte() As Byte
        Dim BufferIVByte() As Byte
        BufferKeyByte = System.Text.Encoding.UTF8.GetBytes(_KEY)
        BufferIVByte = System.Text.Encoding.UTF8.GetBytes(_IV)
        Using am As AesManaged = New AesManaged
            ' AesManaged wants a 32-byte key and 16-byte IV; shorter UTF-8 values are zero-filled
            ' and longer ones XOR-folded, so the same constants always give the same key and IV.
            am.Key = ResizeBytesArray(BufferKeyByte, am.Key.Length) '短すぎる場合は調整
            am.IV = ResizeBytesArray(BufferIVByte, am.IV.Length)    '短すぎる場合は調整
            ' FlushFinalBlock must run before ms.ToArray, since only it pads and writes the last
            ' block; the Base64 result can be reversed only by Decrypt2String.
            Using ms As System.IO.MemoryStream = New System.IO.MemoryStream()
                ' 暗号化された文字列、書き込むべきストリームを与えてに暗号化するCryptoStreamを作成する
                Using cs As CryptoStream = New CryptoStream(ms, am.CreateEncryptor(), System.Security.Cryptography.CryptoStreamMode.Write)
                    '書き込む
                    cs.Write(strBuffer, 0, strBuffer.Length)
                    '必須
                    cs.FlushFinalBlock()

                    '暗号化された文字列をByte配列に変換する
                    Dim cipherbytes() As Byte = ms.ToArray()
                    '暗号化された文字列を返す
                    Return Convert.ToBase64String(cipherbytes)
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Mirrors Encrypt2String: the same key and IV are rebuilt from _KEY and _IV, the Base64 text
    ''' is pushed through a decrypting CryptoStream into a MemoryStream, and its bytes are read as
    ''' UTF-8.
    ''' </summary>
    Public Shared Function Decrypt2String(ByVal encryptedText As String) As String
        '暗号化された文字列をByte配列に変換する
        Dim cipherbytes() As Byte = Convert.FromBase64String(encryptedText)
        '復号化する
        Dim BufferKeyByte() As Byte
        Dim BufferIVByte() As Byte
        BufferKeyByte = System.Text.Encoding.UTF8.GetBytes(_KEY)
        BufferIVByte = System.Text.Encoding.UTF8.GetBytes(_IV)
        Using am As AesManaged = New AesManaged
            am.Key = ResizeBytesArray(BufferKeyByte, am.Key.Length) '短すぎる場合は調整
            am.IV = ResizeBytesArray(BufferIVByte, am.IV.Length)    '短すぎる場合は調整
            ' FlushFinalBlock here handles the last block and removes its padding before
            ' ms.ToArray is read.
            Using ms As System.IO.MemoryStream = New System.IO.MemoryStream()
                ' 暗号化された文字列、書き込むべきストリームを与えて復号化するCryptoStreamを作成する
                Using cs As CryptoStream = New CryptoStream(ms, am.CreateDecryptor(), System.Security.Cryptography.CryptoStreamMode.Write)
                    '書き込む
                    cs.Write(cipherbytes, 0, cipherbytes.Length)
                    '必須
                    cs.FlushFinalBlock()

                    '復号化した文字列をByte配列に変換する
                    Dim clearbytes() As Byte = ms.ToArray()
                    '復号化した文字列を返す
                    Return System.Text.Encoding.UTF8.GetString(clearbytes)
                End Using
            End Using
        End Using
    End Function

    ''' <summary>
    ''' Only tests whether the text is valid Base64: 0 when FromBase64String succeeds, 1 when it
    ''' throws; nothing is decrypted, so text that would fail Decrypt2String can still return 0.
    ''' </summary>
    Public Function Decrypt2Checked(ByVal encryptedText As String) As Integer
        Dim ret As Integer = 0
        Try

            '暗号化された文字列をByte配列に変換する
            Dim cipherbytes() As Byte = Convert.FromBase64String(encryptedText)
            '何もなければ0を返す
            ret = 0

        Catch ex As Exception
            'エラーならば1を返す
            ret = 1
        End Try


        Return ret

    End Function

    ''' <summary>
    ''' 指定されたバイト配列のサイズを変更する
    ''' </summary>
    ''' <param name="bytes">変更する配列(Byte配列)</param>
    ''' <param name="newSize">任意のサイズ(Integer)</param>
    ''' <returns>Byte配列</returns>
    Private Shared Function ResizeBytesArray(ByVal bytes() As Byte, ByVal newSize As Integer) As Byte()
        ' Every element starts at zero, which the shorter case keeps as fill and the longer case
        ' uses as the XOR starting value.
        Dim newBytes(newSize - 1) As Byte

        If bytes.Length <= newSize Then
            '元の配列の方が短い時
            'そのままコピー
            For i As Integer = 0 To bytes.Length - 1
                newBytes(i) = bytes(i)
            Next
        Else
            '元の配列の方が長い時
            'XORで混ぜながらコピーする
            Dim j As Integer = 0
            ' j wraps to 0 at newSize, e.g. five bytes b0..b4 folded into two give b0 Xor b2 Xor
            ' b4 and b1 Xor b3.
            For i As Integer = 0 To bytes.Length - 1
                newBytes(j) = newBytes(j) Xor bytes(i)
                j += 1
                If newBytes.Length <= j Then
                    j = 0
                End If
            Next
        End If

        Return newBytes
    End Function

End Class
