Imports System.IO
Imports System.Security.Cryptography
Imports AutoUpdate_PassKari2Trial
Imports Microsoft.Win32
Imports Xunit

''' <summary>
''' Some User_Class helpers are shared and others are called on an instance, matching how each is
''' declared.
''' </summary>
Public Class UserClassTests
    Private ReadOnly User As New User_Class

    <Fact>
    Public Sub LeftMidRightFollowVb6()
        ' Like VB6: lengths past the end are clamped, so Left("ab", 5) is "ab", a Mid start past
        ' the end gives "", and Mid("abcde", 4, 10) stops at "de".
        Assert.Equal("ab", User_Class.Left("abcde", 2))
        Assert.Equal("ab", User_Class.Left("ab", 5))
        Assert.Equal("bcde", User_Class.Mid("abcde", 2))
        Assert.Equal("", User_Class.Mid("abcde", 9))
        Assert.Equal("bc", User_Class.Mid("abcde", 2, 2))
        Assert.Equal("de", User_Class.Mid("abcde", 4, 10))
        Assert.Equal("de", User_Class.Right("abcde", 2))
        Assert.Equal("ab", User_Class.Right("ab", 5))
    End Sub

    <Fact>
    Public Sub GetCodeTellsJapaneseEncodings()
        ' Each byte sample must map to exactly the named result string; the last one gives Nothing
        ' instead of a name.
        Assert.Equal("UTF8", User.GetCode(New Byte() {&HE3, &H81, &H82, &HE3, &H81, &H84, &HE3, &H81, &H86}))
        Assert.Equal("SJIS", User.GetCode(New Byte() {&H82, &HA0, &H82, &HA2, &H82, &HA4}))
        Assert.Equal("EUC", User.GetCode(New Byte() {&HA4, &HA2, &HA4, &HA4, &HA4, &HA6}))
        Assert.Equal("JIS_0208 1983", User.GetCode(New Byte() {&H1B, &H24, &H42, &H24, &H22, &H1B, &H28, &H42}))
        Assert.Equal("notJapanese", User.GetCode(New Byte() {&H41, &H42, &H43}))
        Assert.Equal("smells like raw unicode", User.GetCode(New Byte() {&H41, &H0, &H42, &H0}))
        Assert.Null(User.GetCode(New Byte() {&H41, &H7F, &H80}))
    End Sub

    <Fact>
    Public Sub StringsRoundTripWithPasswordAndFailWithAnother()
        ' The encrypted text must differ from the input. The same password must restore it, and
        ' another password must raise a CryptographicException rather than return wrong text.
        Dim enc As String = User_Class.EncryptString("パスワード", "pass1")
        Assert.NotEqual("パスワード", enc)
        Assert.Equal("パスワード", User_Class.DecryptString(enc, "pass1"))
        Assert.ThrowsAny(Of CryptographicException)(Function() User_Class.DecryptString(enc, "pass2"))
    End Sub

    <Fact>
    Public Sub FilesRoundTripWithReturnedKey()
        Dim src As String = Path.GetTempFileName(), enc As String = Path.GetTempFileName(), dec As String = Path.GetTempFileName()
        File.WriteAllText(src, "更新ファイル")
        ' Both start as Nothing. EncryptFile fills them in through ByRef, and the same arrays must
        ' be handed to DecryptFile.
        Dim key() As Byte = Nothing, iv() As Byte = Nothing
        User_Class.EncryptFile(src, enc, key, iv)
        Assert.NotEqual(File.ReadAllBytes(src), File.ReadAllBytes(enc))
        User_Class.DecryptFile(enc, dec, key, iv)
        Assert.Equal("更新ファイル", File.ReadAllText(dec))
        File.Delete(src) : File.Delete(enc) : File.Delete(dec)
    End Sub

    <Fact>
    Public Sub FixedKeyRoundTripAndBase64Check()
        ' Encrypt2String takes no password, so the round trip needs nothing from the caller.
        ' Decrypt2Checked returns 0 for valid input and 1 for text that is not Base64, where
        ' Decrypt2String throws FormatException instead.
        Dim enc As String = User_Class.Encrypt2String("秘密")
        Assert.Equal("秘密", User_Class.Decrypt2String(enc))
        Assert.Equal(0, User.Decrypt2Checked(enc))
        Assert.Equal(1, User.Decrypt2Checked("not base64!"))
        Assert.Throws(Of FormatException)(Function() User_Class.Decrypt2String("not base64!"))
    End Sub

    <Fact>
    Public Sub PathsComeFromTheInstall()
        ' The expected folder is where the tested assembly lies; GetExePath is compared with the
        ' lower-cased executable path.
        Dim appDir As String = Path.GetDirectoryName(GetType(User_Class).Assembly.Location)
        Assert.Equal(appDir, User.GetAppPath())
        Assert.Equal(System.Windows.Forms.Application.ExecutablePath.ToLower(), User.GetExePath())
        ' With no SOFTWARE\pass_kari key, GetRegPath falls back to the app folder; once its Path
        ' value is set, it returns that value. The key is removed before and after the test, so
        ' each run starts without it.
        Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\pass_kari", False)
        Assert.Equal(appDir, User.GetRegPath())
        Using key As RegistryKey = Registry.LocalMachine.CreateSubKey("SOFTWARE\pass_kari")
            key.SetValue("Path", "/opt/passkari")
        End Using
        Try
            Assert.Equal("/opt/passkari", User.GetRegPath())
        Finally
            Registry.LocalMachine.DeleteSubKeyTree("SOFTWARE\pass_kari", False)
        End Try
    End Sub
End Class
