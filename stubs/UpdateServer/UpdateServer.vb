' Stand-in for the update server at downloads.example, which no machine here can reach. It serves
' the files of a folder over HTTP, to proxy-form requests too, so that with
' http_proxy=http://127.0.0.1:PORT the library's fixed address lands here. Mono's HttpListener
' takes a request for another host only under the wildcard prefix, which it binds on every
' address of this machine; clients reach it at 127.0.0.1.
' Usage: UpdateServer.exe PORT FOLDER
Public Module UpdateServer

    Sub Main(ByVal args As String())
        Serve(Integer.Parse(args(0)), args(1)).Join()
    End Sub

    ''' <summary>
    ''' Starts answering each GET with the file at Folder plus the URL's path, or 404 where there
    ''' is none, on a background thread.
    ''' </summary>
    Public Function Serve(ByVal Port As Integer, ByVal Folder As String) As Threading.Thread
        Dim listener As New HttpListener
        listener.Prefixes.Add("http://*:" & Port & "/")
        listener.Start()
        Dim worker As New Threading.Thread(
            Sub()
                Do
                    Dim context As HttpListenerContext = listener.GetContext()
                    Dim file As String = IO.Path.Combine(Folder, context.Request.Url.AbsolutePath.TrimStart("/"c))
                    If IO.File.Exists(file) Then
                        Dim data As Byte() = IO.File.ReadAllBytes(file)
                        context.Response.ContentLength64 = data.Length
                        context.Response.OutputStream.Write(data, 0, data.Length)
                    Else
                        context.Response.StatusCode = 404
                    End If
                    context.Response.Close()
                Loop
            End Sub)
        worker.IsBackground = True
        worker.Start()
        Return worker
    End Function

End Module
