Imports System.IO
Imports System.Net

'downloads a file from the web, reading the response in blocks
Public Class WebFileDownloader

    Public Sub DownloadFileWithProgress(ByVal URL As String, ByVal Location As String)
        Dim request As WebRequest = WebRequest.Create(URL)
        Using response As WebResponse = request.GetResponse()
            Using input As Stream = response.GetResponseStream()
                Using output As New FileStream(Location, FileMode.Create)
                    input.CopyTo(output)
                End Using
            End Using
        End Using
    End Sub

End Class
