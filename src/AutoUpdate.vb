''' <summary>
''' Checks a web server for an update list newer than the saved LastUpdate setting and, on request,
''' downloads the listed files into the application folder. On load, StartUpdate keeps the UI
''' responsive with DoEvents while a WebBrowser page load races a one-second Timer.
''' DocumentCompleted, Timer_Tick and the cancel button reach that loop only through the shared
''' HttpWait, TimeOut and Canceled flags. When an update exists, DoneBtn enables and DoneBtn_Click
''' replaces the files. The timer ends in LoadApp, which closes the form and, when started with
''' AutoUpdate, relaunches the main program.
''' </summary>
Public Class AutoUpdate
    Private XMLClass As New XMLClass.XML_Class
    Private Connection As System.Net.HttpWebRequest
    Private WithEvents Timer As Timer
    Private TimeDelay As Integer
    ''' <summary>
    ''' TimeOut marks a wrong page or an expired countdown, and Canceled marks a cancel, disposal or
    ''' no-update result.
    ''' </summary>
    Private HttpWait, TimeOut, Canceled As Boolean
    ''' <summary>
    ''' Becomes True once any file is replaced, and decides whether DoneBtn_Click saves the new
    ''' total.
    ''' </summary>
    Private Updated As Boolean

#Region "クラス"
    Private Sub AutoUpdate_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
        ' Setting Canceled here stops the wait loops in StartUpdate and skips the update check
        ' after the form is disposed.
        Canceled = True
    End Sub
    Private Sub AutoUpdate_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Text = AppName
        StartUpdate()
    End Sub
#End Region

#Region "独自関数"
    Private Sub StartUpdate()
        Dim User As New User_Class
        Dim XMLData, UpdateXMLData, XMLstring As String
        Dim UpdateTotal As Double
        UpdateXMLData = "" : DoneBtn.Enabled = False : Show() : GBUpdate.Text = "インターネットの接続確認"
        Refresh() : WBData.Url = New Uri("http://" & UpdateSite)
        HttpWait = False : TimeDelay = TimeOutlen
        Timer = New Timer : Timer.Interval = 1000 : Timer.Enabled = True
        ' With TimeOutlen 60 and one tick per second, this waits up to about a minute for the
        ' page, the countdown or a cancel.
        While HttpWait = False And TimeOut = False And Canceled = False
            Application.DoEvents()
            ' A wrong page title sets TimeOut from DocumentCompleted, so the message stays up for
            ' a fresh countdown of 30 ticks before Timer_Tick calls LoadApp.
            If TimeOut = True Then
                GBUpdate.Text = "インターネットが接続されていない、または更新処理に不都合がおきています。" : TimeOut = False
                Timer.Interval = 1000 : Timer.Enabled = True : TimeDelay = TimeOutlen / 2
                While TimeOut = False And Canceled = False
                    Application.DoEvents()
                End While
            End If
        End While
        If Canceled = False Then
            GBUpdate.Text = "更新ファイルを検索中"
            XMLstring = User.GetAppPath() & "\UpdateLog.xml"
            XMLData = "http://" & UpdateSiteXML & "/" & UpdateID & ".xml"
            Try
                ' Deleting the old copy first makes the download write a fresh file.
                If System.IO.File.Exists(XMLstring) Then
                    System.IO.File.Delete(XMLstring)
                End If
                My.Computer.Network.DownloadFile(XMLData, XMLstring, "UPDATE_USER", "UPDATE_PASSWORD")
                ' Val yields 0 for a missing or non-numeric total.
                XMLClass.OpenXMLDoc(XMLstring) : XMLClass.XMLSNode("/updates") : UpdateTotal = Val(XMLClass.GetNodeVal("total"))
                Dim Lists As List(Of XMLClass.XML_Class.ContentsDetails) = XMLClass.GetNodeNodeVal()
                ' Each pass overwrites UpdateXMLData, so only the last entry's text, with tabs
                ' removed, is shown.
                For Each Detail As XMLClass.XML_Class.ContentsDetails In Lists
                    UpdateXMLData = Detail.Contents : UpdateXMLData = Replace(UpdateXMLData, Chr(9), "", 1, -1, CompareMethod.Text)
                Next
                ' Stopping the timer keeps the form open for the user, while in the no-update
                ' branch the still-running timer sees Canceled and closes the form on its next
                ' tick.
                If UpdateTotal > My.Settings.LastUpdate Then
                    DoneBtn.Enabled = True : Timer.Enabled = False : GBUpdate.Text = "更新ファイルがあります。" : FileTextBox.Text = UpdateXMLData
                Else
                    GBUpdate.Text = "更新ファイルがありません。" : Canceled = True
                End If
            Catch ex As Exception
                GBUpdate.Text = "更新の確認に失敗しました。"
            End Try
        End If
        User = Nothing
    End Sub
    Private Sub LoadApp()
        Dim User As New User_Class
        Dim proc As New System.Diagnostics.ProcessStartInfo
        Dim ProcList() As String = System.Environment.GetCommandLineArgs
        ' Only an updater started with the AutoUpdate argument relaunches the main program, with
        ' the same argument. Start errors are ignored, and the form closes either way.
        If Array.IndexOf(ProcList, "AutoUpdate") <> -1 Then
            proc.FileName = User.GetAppPath() & "\" & AppEXE
            proc.Arguments = """AutoUpdate"""
            proc.ErrorDialog = False
            Try
                System.Diagnostics.Process.Start(proc)
                User = Nothing
                proc = Nothing
            Catch ex As Exception
                User = Nothing
                proc = Nothing
            End Try
        Else
            User = Nothing
            proc = Nothing
        End If
        Me.Close()
    End Sub
    Private Sub CancelBtn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CancelBtn.Click
        ' Re-enabling the timer lets its next tick see Canceled and close through LoadApp, even
        ' after a found update stopped it.
        Canceled = True : Timer.Enabled = True
    End Sub
    Private Sub WBData_DocumentCompleted(ByVal sender As Object, ByVal e As System.Windows.Forms.WebBrowserDocumentCompletedEventArgs) Handles WBData.DocumentCompleted
        HttpWait = True
        ' A page whose upper-cased title differs from the expected one counts as a failed
        ' connection.
        If WBData.Document.Title.ToUpper = "【EXAMPLE SOFT】VB.NET アップデート" = False Then
            TimeOut = True
        End If
    End Sub
    Private Sub Timer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer.Tick
        ' The countdown ends in LoadApp when it reaches zero or on the first tick after a cancel.
        If TimeDelay = 0 Or Canceled = True Then
            TimeOut = True : Timer.Enabled = False : LoadApp()
        Else
            TimeDelay -= 1
        End If
    End Sub
    Private Sub DoneBtn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles DoneBtn.Click
        Dim User As New User_Class
        Dim XMLData, XMLstring As String
        Dim UpdateTotal As Double
        ProgressBar.Value = 0
        GBUpdate.Text = "更新ファイルを検索中"
        XMLstring = User.GetAppPath() & "\UpdateLog.xml"
        XMLData = "http://" & UpdateSiteXML & "/" & UpdateID & ".xml"
        Try
            If System.IO.File.Exists(XMLstring) Then
                System.IO.File.Delete(XMLstring)
            End If
            My.Computer.Network.DownloadFile(XMLData, XMLstring, "UPDATE_USER", "UPDATE_PASSWORD")
            ' The list is downloaded again, so the files applied match the current total rather
            ' than the one shown at load.
            XMLClass.OpenXMLDoc(XMLstring) : XMLClass.XMLSNode("/updates") : UpdateTotal = Val(XMLClass.GetNodeVal("total"))
            If UpdateTotal > My.Settings.LastUpdate Then
                Dim FileDetailList As List(Of XMLClass.XML_Class.FileDetails) = XMLClass.GetFiles()
                For Each xml As XMLClass.XML_Class.FileDetails In FileDetailList
                    FileTextBox.Text = ""
                    ' Skipped entries are counted too, so the bar reaches Maximum after the last
                    ' one.
                    ProgressBar.Minimum = 0 : ProgressBar.Maximum = xml.Local.Length()
                    For i = 0 To xml.Local.Length() - 1
                        ' VB string comparison treats Nothing as empty, so null and empty names
                        ' are skipped. Files not newer than the last applied total are skipped as
                        ' well.
                        If xml.Local(i) <> Nothing AndAlso xml.Update(i) > My.Settings.LastUpdate Then
                            ' Example: Local "data\a.txt" with Version "v2" gives a path under the
                            ' application folder and a URL ending in v2/data/a.txt.
                            XMLstring = User.GetAppPath() & "\" & xml.Local(i) : XMLData = "http://" & DownloadFile & xml.Version & "/" & xml.Local(i).Replace("\", "/")
                            ' Entries resolving outside the application folder, such as ones
                            ' starting with ..\, are skipped without a message.
                            If IsInsideFolder(User.GetAppPath(), XMLstring) Then
                                FileTextBox.Text &= "Downloading " & xml.Local(i) & vbCrLf
                                If System.IO.File.Exists(XMLstring & ".new") Then
                                    System.IO.File.Delete(XMLstring & ".new")
                                End If
                                ' 隣に落としてから置き換えるので、失敗しても元のファイルは残る
                                My.Computer.Network.DownloadFile(XMLData, XMLstring & ".new", "UPDATE_USER", "UPDATE_PASSWORD")
                                ' The downloaded copy overwrites the old file before the temporary
                                ' file is removed.
                                System.IO.File.Copy(XMLstring & ".new", XMLstring, True) : System.IO.File.Delete(XMLstring & ".new")
                                Updated = True
                            End If
                        End If
                        ProgressBar.Value = (i + 1)
                    Next
                Next
            End If
            ' Saving the total only after a replacement makes the next StartUpdate report no
            ' update. If no file qualified, the run is reported as failed.
            If Updated = True Then
                DoneBtn.Enabled = False : GBUpdate.Text = "更新が完了しました。"
                My.Settings.LastUpdate = UpdateTotal : My.Settings.Save()
            Else
                GBUpdate.Text = "更新に失敗しました。"
            End If
        Catch ex As Exception
            GBUpdate.Text = "更新に失敗しました。"
        End Try
    End Sub
    Private Function IsInsideFolder(ByVal baseFolder As String, ByVal path As String) As Boolean
        ' An empty base resolves to the current directory.
        Dim root As String = System.IO.Path.GetFullPath(If(String.IsNullOrEmpty(baseFolder), ".", baseFolder))
        ' Exactly one trailing separator stops a sibling such as C:\AppOld from matching base
        ' C:\App by prefix.
        root = root.TrimEnd(System.IO.Path.DirectorySeparatorChar, System.IO.Path.AltDirectorySeparatorChar) & System.IO.Path.DirectorySeparatorChar
        Dim full As String = System.IO.Path.GetFullPath(path)
        ' GetFullPath has already collapsed .. segments, so C:\App\..\x.exe becomes C:\x.exe and
        ' fails this case-insensitive prefix test.
        Return full.StartsWith(root, StringComparison.OrdinalIgnoreCase)
    End Function
#End Region
End Class
