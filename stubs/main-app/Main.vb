' Stand-in for PassKari2Trial.exe, the main application that the updater starts with "AutoUpdate"
' when it closes. It only writes the arguments it was started with into PassKari2Trial.args
' beside it, and ends.
Module Main
    Sub Main(ByVal args() As String)
        Dim folder As String = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)
        System.IO.File.WriteAllText(System.IO.Path.Combine(folder, "PassKari2Trial.args"), String.Join(" ", args))
    End Sub
End Module
