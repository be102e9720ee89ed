Imports System.IO
Imports AutoUpdate_PassKari2Trial
Imports Xunit

''' <summary>
''' Runs the updater as its own mono process and checks what it does on exit by reading files and
''' /proc command lines, never by calling its code.
''' </summary>
Public Class ProcessTests
    ''' <summary>
    ''' Both executables are copied out of this folder, and it is put on MONO_PATH so the copies can
    ''' still load the assemblies they reference.
    ''' </summary>
    Private Shared ReadOnly Bin As String = AppDomain.CurrentDomain.BaseDirectory

    ' Copies the updater (and the main application's stand-in) into folder and starts it there.
    Private Shared Function StartUpdater(ByVal folder As String, ByVal port As Integer, ByVal arguments As String) As Process
        Directory.CreateDirectory(folder)
        For Each exe As String In {"AutoUpdate_PassKari2Trial.exe", "PassKari2Trial.exe"}
            File.Copy(Path.Combine(Bin, exe), Path.Combine(folder, exe), True)
        Next
        ' The executable path is quoted because the Program Files test puts a space in the folder.
        Dim info As New ProcessStartInfo("mono", """" & Path.Combine(folder, "AutoUpdate_PassKari2Trial.exe") & """ " & arguments) With {.UseShellExecute = False}
        ' The updater's web requests go through this proxy, which is the UpdateSite server; with a
        ' port from FreePort nothing listens there.
        info.EnvironmentVariables("http_proxy") = "http://127.0.0.1:" & port
        info.EnvironmentVariables("MONO_BROWSER_ENGINE") = "webkit"
        info.EnvironmentVariables("MONO_PATH") = Bin
        Return Process.Start(info)
    End Function

    ''' <summary>
    ''' Waits up to seconds for proc to exit, then disposes it; a process still running is killed
    ''' before the assertion fails, so it does not outlive the test.
    ''' </summary>
    Private Shared Sub AssertEnds(ByVal proc As Process, ByVal seconds As Integer)
        Using proc
            Dim ended As Boolean = proc.WaitForExit(seconds * 1000)
            If Not ended Then proc.Kill()
            Assert.True(ended)
        End Using
    End Sub

    <Fact>
    Public Sub ClosesAndStartsTheMainApplicationWithAutoUpdate()
        Using site As New UpdateSite(0)
            Dim folder As String = site.Folder & "-install"
            Try
                AssertEnds(StartUpdater(folder, site.Port, "AutoUpdate"), 30)
                Dim record As String = Path.Combine(folder, "PassKari2Trial.args")
                Dim until As Date = Now.AddSeconds(10)
                While Not File.Exists(record) AndAlso Now < until
                    Threading.Thread.Sleep(100)
                End While
                Assert.Equal("AutoUpdate", File.ReadAllText(record))
            Finally
                ' Removes the copied install; the site's own folder is removed by its Dispose.
                Directory.Delete(folder, True)
            End Try
        End Using
    End Sub

    <Fact>
    Public Sub StartUnderProgramFilesRestartsWithAuthCheck()
        Dim root As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
        ' The test relies on the "Program Files" path to make the updater restart itself with
        ' AuthCheck; no site is needed, so the port is one nothing listens on.
        Dim folder As String = Path.Combine(root, "Program Files", "PassKari")
        Try
            AssertEnds(StartUpdater(folder, UpdateSite.FreePort(), ""), 20)
            Dim restarted As Process = Nothing
            Dim until As Date = Now.AddSeconds(10)
            While restarted Is Nothing AndAlso Now < until
                ' Numeric entries under /proc are process ids, and each cmdline holds that
                ' process's NUL-separated arguments, so Contains matches the folder and AuthCheck
                ' in any argument.
                For Each dir As String In Directory.GetDirectories("/proc")
                    Dim id As Integer
                    If Integer.TryParse(Path.GetFileName(dir), id) Then
                        Dim commandLine As String = ""
                        Try
                            commandLine = File.ReadAllText(Path.Combine(dir, "cmdline"))
                        Catch ex As IOException
                        End Try
                        If commandLine.Contains(folder) AndAlso commandLine.Contains("AuthCheck") Then restarted = Process.GetProcessById(id)
                    End If
                Next
                Threading.Thread.Sleep(100)
            End While
            Assert.NotNull(restarted)
            ' Killed and waited on so the folder is no longer in use when Finally deletes it.
            restarted.Kill()
            restarted.WaitForExit()
        Finally
            Directory.Delete(root, True)
        End Try
    End Sub
End Class
