' Stand-in for one member of Visual Basic's run-time library, compiled into the installer:
' Mono's My.Computer.Network.DownloadFile throws NullReferenceException when showUI is True (its
' progress dialog never builds its controls) and does not create a missing destination folder, as the
' .NET Framework's does. This DownloadFile creates the folder, then downloads through the run-time's own
' DownloadFile with showUI False.
Namespace My

    Partial Friend Class MyComputer
        Private ReadOnly _network As New FolderMakingNetwork()

        Public Shadows ReadOnly Property Network As FolderMakingNetwork
            Get
                Return _network
            End Get
        End Property
    End Class

    Friend Class FolderMakingNetwork
        Inherits Microsoft.VisualBasic.Devices.Network

        Public Shadows Sub DownloadFile(ByVal address As String, ByVal destinationFileName As String, ByVal userName As String, ByVal password As String, ByVal showUI As Boolean, ByVal connectionTimeout As Integer, ByVal overwrite As Boolean)
            'the path comes with backslashes, which Path.GetDirectoryName does not split on here
            IO.Directory.CreateDirectory(destinationFileName.Substring(0, destinationFileName.LastIndexOfAny({"\"c, "/"c})))
            MyBase.DownloadFile(address, destinationFileName, userName, password, False, connectionTimeout, overwrite)
        End Sub
    End Class

End Namespace
