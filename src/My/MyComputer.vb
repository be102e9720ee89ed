' Stand-in for My.Computer.Network.DownloadFile(address, destinationFileName, userName, password):
' Mono's does not create a missing destination folder as .NET Framework's does, so this creates it
' and hands on to the run-time's.
Namespace My
    Partial Friend Class MyComputer
        Private ReadOnly _Network As New MyNetwork

        Public Shadows ReadOnly Property Network() As MyNetwork
            Get
                Return _Network
            End Get
        End Property
    End Class

    Friend Class MyNetwork
        Inherits Global.Microsoft.VisualBasic.Devices.Network

        Public Shadows Sub DownloadFile(ByVal address As String, ByVal destinationFileName As String, ByVal userName As String, ByVal password As String)
            System.IO.Directory.CreateDirectory(System.IO.Path.GetDirectoryName(System.IO.Path.GetFullPath(destinationFileName)))
            MyBase.DownloadFile(address, destinationFileName, userName, password)
        End Sub
    End Class
End Namespace
