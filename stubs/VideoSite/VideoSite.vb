' Stand-in for the video site that VideoDownloader names, which can't be reached from here.
' It serves the files of a folder on 127.0.0.1 and also answers requests sent to it as an HTTP
' proxy, whatever host they name, so HTTP_PROXY=http://127.0.0.1:8089 points the site at it.
' Usage: VideoSite [folder] [port]  (defaults: its own site folder and 8089)
Public Module VideoSite

    Sub Main(args As String())
        Dim folder As String = If(args.Length > 0, args(0), Path.Combine(AppContext.BaseDirectory, "site"))
        Dim port As Integer = If(args.Length > 1, CInt(args(1)), 8089)
        Start(folder, port)
        Console.WriteLine("Serving " & folder & " at http://127.0.0.1:" & port & "/")
        Thread.Sleep(Timeout.Infinite)
    End Sub

    ' Listens on the loopback address and serves each connection on a task of its own.
    Public Sub Start(folder As String, port As Integer)
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Dim accepter As New Thread(Sub()
                                       While True
                                           Dim client As TcpClient = listener.AcceptTcpClient()
                                           Task.Run(Sub() Serve(client, folder))
                                       End While
                                   End Sub)
        accepter.IsBackground = True
        accepter.Start()
    End Sub

    ' A query parameter v names the page "<v>.html"; any other request names a file by its path.
    Sub Serve(client As TcpClient, folder As String)
        Using client
            Dim stream As NetworkStream = client.GetStream()
            Dim reader As New StreamReader(stream)
            Dim target As String = reader.ReadLine().Split(" "c)(1)
            While reader.ReadLine() <> ""
            End While

            ' A proxy request names a whole address, a direct one only the path.
            Dim address As New Uri(New Uri("http://127.0.0.1/"), target)
            Dim v As String = HttpUtility.ParseQueryString(address.Query)("v")
            Dim fileName As String = Path.Combine(folder, If(v IsNot Nothing, v & ".html", Uri.UnescapeDataString(address.AbsolutePath.TrimStart("/"c))))

            Dim status As String = "200 OK"
            Dim body As Byte() = {}
            If File.Exists(fileName) Then body = File.ReadAllBytes(fileName) Else status = "404 Not Found"

            Dim type As String = "application/octet-stream"
            Select Case Path.GetExtension(fileName)
                Case ".html" : type = "text/html"
                Case ".flv" : type = "video/x-flv"
                Case ".mp4" : type = "video/mp4"
            End Select

            Dim head As String = "HTTP/1.1 " & status & vbCrLf & "Content-Type: " & type & vbCrLf &
                "Content-Length: " & body.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf
            stream.Write(Text.Encoding.ASCII.GetBytes(head))
            stream.Write(body)
        End Using
    End Sub

End Module
