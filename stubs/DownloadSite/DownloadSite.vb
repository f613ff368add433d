' Stand-in for the mod's download site, not the real one: serves the files of a folder over HTTP on
' 127.0.0.1, asked the way a proxy is asked (GET http://host/path); the path names the file, 404 where
' there is none. The installer reaches it through the http_proxy variable, which Mono's WebClient honours.
' Usage: mono DownloadSite.exe <folder> <port>
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Public Module DownloadSite

    Public Sub Main(ByVal args As String())
        Dim listener As New TcpListener(IPAddress.Loopback, Integer.Parse(args(1)))
        listener.Start()
        Serve(listener, Path.GetFullPath(args(0)))
    End Sub

    Public Sub Serve(ByVal listener As TcpListener, ByVal folder As String)
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim worker As New Thread(Sub() Reply(client, folder))
            worker.IsBackground = True
            worker.Start()
        Loop
    End Sub

    Private Sub Reply(ByVal client As TcpClient, ByVal folder As String)
        Using client
            Dim stream As NetworkStream = client.GetStream()
            Dim reader As New StreamReader(stream, Encoding.ASCII)
            Dim target As String = reader.ReadLine().Split(" "c)(1)
            Do While reader.ReadLine() <> ""
            Loop
            Dim fileName As String = Path.Combine(folder, Uri.UnescapeDataString(New Uri(New Uri("http://localhost/"), target).AbsolutePath.TrimStart("/"c)))
            Dim status As String = "200 OK"
            Dim body As Byte() = {}
            If File.Exists(fileName) Then
                body = File.ReadAllBytes(fileName)
            Else
                status = "404 Not Found"
            End If
            Dim head As Byte() = Encoding.ASCII.GetBytes("HTTP/1.1 " & status & vbCrLf & "Content-Length: " & body.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
            stream.Write(head, 0, head.Length)
            stream.Write(body, 0, body.Length)
        End Using
    End Sub

End Module
