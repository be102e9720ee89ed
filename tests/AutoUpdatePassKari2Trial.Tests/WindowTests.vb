Imports System.IO
Imports System.Net
Imports System.Windows.Forms
Imports AutoUpdate_PassKari2Trial
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Drives AutoUpdate windows in-process against an UpdateSite and reads control texts by name. The
''' default proxy and the LastUpdate setting are shared by all tests, which is why parallel runs are
''' disabled for the assembly.
''' </summary>
Public Class WindowTests
    ''' <summary>
    ''' Start of the text GBUpdate shows when the connection check fails.
    ''' </summary>
    Private Const NotConnected As String = "インターネットが接続されていない"
    ''' <summary>
    ''' Updates are downloaded into this folder, so each test deletes the files it causes there.
    ''' </summary>
    Private Shared ReadOnly AppFolder As String = Path.GetDirectoryName(GetType(AutoUpdate).Assembly.Location)

    ''' <summary>
    ''' Set once, before any window is created; it is the same variable the process tests pass to
    ''' the updater.
    ''' </summary>
    Shared Sub New()
        Environment.SetEnvironmentVariable("MONO_BROWSER_ENGINE", "webkit")
    End Sub

    Private Shared ReadOnly Property Settings As Global.AutoUpdate_PassKari2Trial.My.MySettings
        Get
            ' The updater's own settings object, so values set here are the ones the window reads
            ' and saves.
            Return Global.AutoUpdate_PassKari2Trial.My.MySettings.Default
        End Get
    End Property

    ' Shows a new window, whose Load runs the connection and update checks, against the server on port.
    Private Shared Function Open(ByVal port As Integer, Optional ByVal lastUpdate As Double = Double.NaN, Optional ByVal onText As Action(Of AutoUpdate) = Nothing) As AutoUpdate
        ' Every WebRequest without its own proxy now goes to the local server, whatever host the
        ' updater asks for.
        WebRequest.DefaultWebProxy = New WebProxy("127.0.0.1", port)
        ' NaN leaves LastUpdate as it is, for example the value a previous apply saved.
        If Not Double.IsNaN(lastUpdate) Then Settings.LastUpdate = lastUpdate
        Dim form As New AutoUpdate
        ' Hooked before Show, so the handler also sees text set during Load.
        If onText IsNot Nothing Then AddHandler Find(form, "GBUpdate").TextChanged, Sub() onText(form)
        form.Show()
        Return form
    End Function

    Private Shared Function Find(ByVal form As AutoUpdate, ByVal name As String) As Control
        ' Searches nested controls too; if no control has the name, index 0 throws.
        Return form.Controls.Find(name, True)(0)
    End Function

    Private Shared Sub Click(ByVal form As AutoUpdate, ByVal name As String)
        CType(Find(form, name), Button).PerformClick()
    End Sub

    ''' <summary>
    ''' Pumps messages so the window can handle clicks and close itself, for up to 10 seconds before
    ''' asserting it is disposed.
    ''' </summary>
    Private Shared Sub WaitClosed(ByVal form As AutoUpdate)
        Dim until As Date = Now.AddSeconds(10)
        While Not form.IsDisposed AndAlso Now < until
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        End While
        Assert.True(form.IsDisposed)
    End Sub

    <Fact>
    Public Sub UpdateCheckShowsNotesOrClosesOrSaysItFailed()
        Using site As New UpdateSite(2)
            ' LastUpdate 1 is below the site's total of 2, so an update is offered. At 2, equal to
            ' the total, nothing is offered and the window closes on its own.
            Dim form As AutoUpdate = Open(site.Port, 1)
            Assert.Equal("更新ファイルがあります。", Find(form, "GBUpdate").Text)
            Assert.Equal("Ver 2 の修正", Find(form, "FileTextBox").Text)
            Assert.True(Find(form, "DoneBtn").Enabled)
            ' The minute the connection check may take runs out, and the window still waits for the user.
            GetType(AutoUpdate).GetField("TimeDelay", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(form, 0)
            Dim until As Date = Now.AddSeconds(2)
            While Now < until : Application.DoEvents() : End While
            Assert.False(form.IsDisposed)
            Click(form, "CancelBtn")
            WaitClosed(form)

            form = Open(site.Port, 2)
            Assert.Equal("更新ファイルがありません。", Find(form, "GBUpdate").Text)
            WaitClosed(form)
        End Using
        ' The site is given credentials other than the default, and the update check is expected
        ' to report failure with DoneBtn disabled.
        Using site As New UpdateSite(2, credentials:="someone:else")
            Dim form As AutoUpdate = Open(site.Port, 1)
            Assert.Equal("更新の確認に失敗しました。", Find(form, "GBUpdate").Text)
            Assert.False(Find(form, "DoneBtn").Enabled)
            Click(form, "CancelBtn")
            WaitClosed(form)
        End Using
    End Sub

    <Fact>
    Public Sub ApplyDownloadsNewerFilesIntoTheAppFolderAndSavesLastUpdate()
        ' Names and update numbers pair by position, read against LastUpdate 2. new.txt and
        ' data\words.txt are at 3 and get downloaded; old.txt at 2 is skipped. ..\escape.txt at 3
        ' must not land outside AppFolder.
        Dim files As String = "<file name=""PassKari2Trial""><server>updates.example</server><version>1.0.3</version>" &
            "<local><n>new.txt</n><n>old.txt</n><n>..\escape.txt</n><n>data\words.txt</n></local>" &
            "<update><n>3</n><n>2</n><n>3</n><n>3</n></update></file>"
        Using site As New UpdateSite(3, files)
            For Each name As String In {"new.txt", "old.txt", "escape.txt", "data/words.txt"}
                site.Write("files/vbnet/passkari2_trial/1.0.3/" & name, "内容 " & name)
            Next
            Dim form As AutoUpdate = Open(site.Port, 2)
            Click(form, "DoneBtn")
            Try
                Assert.Equal("更新が完了しました。", Find(form, "GBUpdate").Text)
                ' Only the two downloaded names are logged, in list order, each followed by
                ' vbCrLf.
                Assert.Equal("Downloading new.txt" & vbCrLf & "Downloading data\words.txt" & vbCrLf, Find(form, "FileTextBox").Text)
                Assert.Equal("内容 new.txt", File.ReadAllText(Path.Combine(AppFolder, "new.txt")))
                Assert.Equal("内容 data/words.txt", File.ReadAllText(Path.Combine(AppFolder, "data", "words.txt")))
                Assert.False(File.Exists(Path.Combine(AppFolder, "old.txt")))
                Assert.False(File.Exists(Path.Combine(AppFolder, "..", "escape.txt")))
                ' Reload rereads the stored settings, so this proves LastUpdate 3 was saved and
                ' not only held in memory.
                Settings.Reload()
                Assert.Equal(3.0, Settings.LastUpdate)
            Finally
                Click(form, "CancelBtn")
                WaitClosed(form)
                ' Removes the downloaded files so later tests and runs start without them.
                File.Delete(Path.Combine(AppFolder, "new.txt"))
                If Directory.Exists(Path.Combine(AppFolder, "data")) Then Directory.Delete(Path.Combine(AppFolder, "data"), True)
            End Try
            ' No lastUpdate is given, so the saved 3 equals the site's total of 3 and nothing is
            ' offered.
            form = Open(site.Port)
            Assert.Equal("更新ファイルがありません。", Find(form, "GBUpdate").Text)
            WaitClosed(form)
        End Using
    End Sub

    <Fact>
    Public Sub ApplyFailsKeepingTheFileAndLastUpdateWhenNothingIsDownloaded()
        Dim kept As String = Path.Combine(AppFolder, "kept.txt")
        File.WriteAllText(kept, "元の内容")
        Try
            ' kept.txt is newer in the list but missing from the site; old.txt is not newer than LastUpdate.
            For Each files As String In {"<local><n>kept.txt</n></local><update><n>3</n></update>", "<local><n>old.txt</n></local><update><n>2</n></update>"}
                Using site As New UpdateSite(3, "<file name=""PassKari2Trial""><server>updates.example</server><version>1.0.3</version>" & files & "</file>")
                    site.Write("files/vbnet/passkari2_trial/1.0.3/old.txt", "内容 old.txt")
                    Dim form As AutoUpdate = Open(site.Port, 2)
                    Click(form, "DoneBtn")
                    ' The text is read before CancelBtn, since the window is disposed after it.
                    Dim message As String = Find(form, "GBUpdate").Text
                    Click(form, "CancelBtn")
                    WaitClosed(form)
                    Assert.Equal("更新に失敗しました。", message)
                End Using
                ' Both cases must leave kept.txt unchanged and LastUpdate at 2, the value Open
                ' set.
                Assert.Equal("元の内容", File.ReadAllText(kept))
                Assert.Equal(2.0, Settings.LastUpdate)
            Next
        Finally
            File.Delete(kept)
        End Try
    End Sub

    <Fact>
    Public Sub ConnectionCheckFailsOnAnotherTitleOrNoServer()
        Using site As New UpdateSite(2, title:="Another page")
            ' A page with another title and a port nobody listens on must both give the
            ' connection-failure text.
            Assert.StartsWith(NotConnected, CheckConnection(site.Port))
        End Using
        Assert.StartsWith(NotConnected, CheckConnection(UpdateSite.FreePort()))
    End Sub

    ' Returns the message the check shows, pressing 終了 as soon as it fails.
    Private Shared Function CheckConnection(ByVal port As Integer) As String
        Dim seen As String = ""
        ' Runs on every GBUpdate text change but clicks CancelBtn only when the failure text
        ' appears. If it never appears, seen stays "" and StartsWith fails.
        Dim form As AutoUpdate = Open(port, 1, Sub(f)
                                                   If Find(f, "GBUpdate").Text.StartsWith(NotConnected) Then
                                                       seen = Find(f, "GBUpdate").Text
                                                       Click(f, "CancelBtn")
                                                   End If
                                               End Sub)
        WaitClosed(form)
        Return seen
    End Function
End Class
