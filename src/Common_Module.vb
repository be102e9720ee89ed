Imports System.Security.Cryptography

Module Common_Module
    Public Const AppName As String = "パスかりⅡ"
    Public Const UpdateID As String = "PassKari2TrialXML"
    Public Const AppEXE As String = "PassKari2Trial.exe"
    Public Const AppAutoEXE As String = "AutoUpdate_PassKari2Trial.exe"
    Public Const LastUpdate As Integer = 0
    ''' <summary>
    ''' Counted in one-second timer ticks, so 60 allows about a minute for the connection check, and
    ''' 30 after a failed one.
    ''' </summary>
    Public Const TimeOutlen As Integer = 60
    Public Const UpdateSite As String = "updates.example/vbnet/update/"
    Public Const UpdateSiteXML As String = "updates.example/xml/"
    Public Const DownloadFile As String = "updates.example/files/vbnet/passkari2_trial/"
End Module
