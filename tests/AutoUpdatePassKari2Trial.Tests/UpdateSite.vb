Imports System.IO
Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' A site of the test's own under a temporary folder, served by stubs/update-server.py.
''' </summary>
Public Class UpdateSite
    Implements IDisposable

    ''' <summary>
    ''' A random name under the temp folder; it is the web root handed to the server, and Dispose
    ''' deletes it.
    ''' </summary>
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Public ReadOnly Port As Integer = FreePort()
    Private ReadOnly Server As Process

    ''' <summary>
    ''' total goes into the list's total attribute and its Ver note; files is inserted as raw XML;
    ''' title is the page title the connection check reads; credentials go to the server.
    ''' </summary>
    Public Sub New(ByVal total As Integer, Optional ByVal files As String = "", Optional ByVal title As String = "【Example Soft】VB.NET アップデート", Optional ByVal credentials As String = "UPDATE_USER:UPDATE_PASSWORD")
        Write("vbnet/update/index.html", "<html><head><title>" & title & "</title></head></html>")
        Write("xml/PassKari2TrialXML.xml", "<updates total=""" & total & """><verdate>" & vbTab & "Ver " & total & " の修正</verdate>" & files & "</updates>")
        Server = Process.Start(New ProcessStartInfo("python3", String.Join(" ", Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "update-server.py"), Port, Folder, credentials)) With {.UseShellExecute = False})
        ' Polls until the server accepts a connection: up to 100 tries 50 ms apart, about 5
        ' seconds. If none succeeds, the constructor still returns without error.
        For i As Integer = 1 To 100
            Try
                Using client As New TcpClient("127.0.0.1", Port)
                    Exit For
                End Using
            Catch ex As SocketException
                Threading.Thread.Sleep(50)
            End Try
        Next
    End Sub

    ''' <summary>
    ''' name is relative to Folder and may hold subfolders, which are created first; an existing
    ''' file is overwritten.
    ''' </summary>
    Public Sub Write(ByVal name As String, ByVal text As String)
        Dim file As String = Path.Combine(Folder, name)
        Directory.CreateDirectory(Path.GetDirectoryName(file))
        System.IO.File.WriteAllText(file, text)
    End Sub

    ''' <summary>
    ''' Binding port 0 lets the system pick an unused loopback port, which is read back and then
    ''' released.
    ''' </summary>
    Public Shared Function FreePort() As Integer
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        FreePort = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
    End Function

    ''' <summary>
    ''' The server is stopped and waited on before its folder is deleted.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        Server.Kill()
        Server.WaitForExit()
        Directory.Delete(Folder, True)
    End Sub
End Class
