' Stand-in for the download server (downloads.example): serves the files of a folder by the URL's
' path on 127.0.0.1, to clients that use it as their http_proxy, and 404 for what the folder lacks.
' It sends at a modest pace, as a real connection would, so that the progress can be seen.
' Usage: DownloadServer <folder> <port>
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Public Module DownloadServer
    Public Sub Main(ByVal args() As String)
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(1)))
        listener.Start()
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim worker As New Thread(Sub() Serve(args(0), client))
            worker.IsBackground = True
            worker.Start()
        Loop
    End Sub

    Private Sub Serve(ByVal folder As String, ByVal client As TcpClient)
        Using client
            Try
                Dim stream As NetworkStream = client.GetStream()
                Dim reader As New StreamReader(stream, Encoding.ASCII)
                'Request line in proxy form: GET http://downloads.example/file/... HTTP/1.1
                Dim target As String = reader.ReadLine().Split(" "c)(1)
                Do While reader.ReadLine() <> ""
                Loop
                Dim urlPath As String = New Uri(New Uri("http://127.0.0.1/"), target).AbsolutePath
                Dim fileName As String = Path.Combine(folder, Uri.UnescapeDataString(urlPath).TrimStart("/"c))
                If Not File.Exists(fileName) Then
                    Console.WriteLine("404 " & target)
                    Send(stream, "HTTP/1.1 404 Not Found" & vbCrLf & "Content-Length: 0" & vbCrLf)
                    Return
                End If
                Console.WriteLine("200 " & target)
                Dim content() As Byte = File.ReadAllBytes(fileName)
                Send(stream, "HTTP/1.1 200 OK" & vbCrLf & "Content-Type: application/octet-stream" & vbCrLf & _
                     "Content-Length: " & content.Length & vbCrLf)
                For offset As Integer = 0 To content.Length - 1 Step 65536
                    stream.Write(content, offset, Math.Min(65536, content.Length - offset))
                    Thread.Sleep(50)
                Next
            Catch ex As IOException
                'The client went away, as when a download is cancelled
                Console.WriteLine(ex.Message)
            End Try
        End Using
    End Sub

    Private Sub Send(ByVal stream As Stream, ByVal headers As String)
        Dim bytes() As Byte = Encoding.ASCII.GetBytes(headers & "Connection: close" & vbCrLf & "Proxy-Connection: close" & vbCrLf & vbCrLf)
        stream.Write(bytes, 0, bytes.Length)
    End Sub
End Module
