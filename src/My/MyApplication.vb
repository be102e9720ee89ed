Namespace My
    Partial Friend Class MyApplication
        ''' <summary>
        ''' Unless started with AuthCheck or AutoUpdate, an install path containing Program Files or
        ''' Windows (case-sensitive) launches the updater with AuthCheck. The runas verb requests
        ''' elevation, and the program then ends at once. Other paths continue normal startup.
        ''' </summary>
        Private Sub MyApplication_Startup(ByVal sender As Object, ByVal e As Microsoft.VisualBasic.ApplicationServices.StartupEventArgs) Handles Me.Startup
            Dim ProcList() As String
            Dim Flag As Integer
            Dim proc As System.Diagnostics.ProcessStartInfo
            Dim User As New User_Class
            proc = New System.Diagnostics.ProcessStartInfo
            ProcList = System.Environment.GetCommandLineArgs
            Flag = 0
            If Array.IndexOf(ProcList, "AuthCheck") = -1 And Array.IndexOf(ProcList, "AutoUpdate") = -1 Then
                proc.FileName = User.GetAppPath() & "\" & AppAutoEXE
                proc.ErrorDialog = False
                proc.Arguments = """AuthCheck"""
                proc.Verb = "runas"
                If User.GetAppPath().IndexOf("Program Files") <> -1 Then
                    Flag = 1
                ElseIf User.GetAppPath().IndexOf("Windows") <> -1 Then
                    Flag = 1
                End If
                If Flag = 1 Then
                    ' A declined elevation or a missing updater is ignored, and the program still
                    ' ends.
                    Try
                        System.Diagnostics.Process.Start(proc)
                    Catch ex As Exception
                    End Try
                    User = Nothing
                    proc = Nothing
                    End
                End If
            End If
        End Sub
    End Class
End Namespace
