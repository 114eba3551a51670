'*****************************************************
' ライセンスサーバーの代替 (stand-in)
' このマシンで待ち受ける小さな HTTP サーバー (既定 http://localhost:8080/BaseWeb/rs/、
' コマンドラインで別のプレフィックスを指定できる)。ライセンスサーバーの代わりなので常に拒否する:
' POST にも DELETE にも HTTP 401 {"result_status":"4","code":"ESF0004"} を返す。
' 要求ごとに要求行と送られてきたヘッダー (x-*、Authorization) を 1 行表示する。
'*****************************************************
Public Module LicenceServer

    Public Const RefusalBody As String = "{""result_status"":""4"",""code"":""ESF0004""}"

    Sub Main(ByVal args As String())
        Dim sPrefix As String = If(args.Length > 0, args(0), "http://localhost:8080/BaseWeb/rs/")
        Start(sPrefix, Console.Out)
        Console.WriteLine("licence server stand-in (always refuses) listening on " & sPrefix)
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    '待ち受けを始める (要求ごとの 1 行は log に書く)
    Public Function Start(ByVal sPrefix As String, ByVal log As IO.TextWriter) As Sockets.TcpListener
        Dim prefix As New Uri(sPrefix)
        Dim listener As New Sockets.TcpListener(IPAddress.Loopback, prefix.Port)
        listener.Start()
        Dim worker As New Threading.Thread(Sub() Serve(listener, log))
        worker.IsBackground = True
        worker.Start()
        Return listener
    End Function

    '本文のない POST (Content-Length なし) も受けるため、HTTP/1.1 の要求行とヘッダーを自分で読む
    Private Sub Serve(ByVal listener As Sockets.TcpListener, ByVal log As IO.TextWriter)
        Do
            Dim client As Sockets.TcpClient
            Try
                client = listener.AcceptTcpClient()
            Catch ex As Exception
                Exit Do 'listener.Stop() で終了
            End Try
            Using client
                Dim stream As Sockets.NetworkStream = client.GetStream()
                Dim reader As New IO.StreamReader(stream, Text.Encoding.UTF8)
                Dim sLine As New Text.StringBuilder(If(reader.ReadLine(), ""))
                Dim sHeader As String = reader.ReadLine()
                Do While Not String.IsNullOrEmpty(sHeader)
                    Dim sKey As String = sHeader.Split(":"c)(0).Trim()
                    If sKey.StartsWith("x-", StringComparison.OrdinalIgnoreCase) OrElse sKey = "Authorization" Then
                        sLine.Append(" " & sKey & "=" & sHeader.Substring(sHeader.IndexOf(":"c) + 1).Trim())
                    End If
                    sHeader = reader.ReadLine()
                Loop
                SyncLock log
                    log.WriteLine(sLine.ToString())
                    log.Flush()
                End SyncLock
                Dim body As Byte() = Text.Encoding.UTF8.GetBytes(RefusalBody)
                Dim head As Byte() = Text.Encoding.ASCII.GetBytes("HTTP/1.1 401 Unauthorized" & vbCrLf & "Content-Type: application/json" & vbCrLf & "Content-Length: " & body.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
                stream.Write(head, 0, head.Length)
                stream.Write(body, 0, body.Length)
            End Using
        Loop
    End Sub

End Module
