Imports System.IO
Imports System.Net

'downloads a file from the web, reading the response in blocks
Public Class WebFileDownloader

    Public Sub DownloadFileWithProgress(ByVal URL As String, ByVal Location As String)
        Dim request As WebRequest = WebRequest.Create(URL)
        Using response As WebResponse = request.GetResponse()
            Using input As Stream = response.GetResponseStream()
                Using output As New FileStream(Location, FileMode.Create)
                    Dim buffer(8191) As Byte
                    Dim read As Integer = input.Read(buffer, 0, buffer.Length)
                    Do While read > 0
                        output.Write(buffer, 0, read)
                        read = input.Read(buffer, 0, buffer.Length)
                    Loop
                End Using
            End Using
        End Using
    End Sub

End Class
