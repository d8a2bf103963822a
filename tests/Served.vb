''' <summary>
''' A scratch folder served over HTTP by the stand-in update server on a free port, reached at 127.0.0.1,
''' with every web request of this process sent there, as http_proxy does for a program.
''' </summary>
Public Module Served

    Public ReadOnly Folder As String = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName(), "updates")).Parent.FullName & "/"
    Public ReadOnly Address As String = Start()

    Private Function Start() As String
        Dim probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
        probe.Start()
        Dim port As Integer = CType(probe.LocalEndpoint, Net.IPEndPoint).Port
        probe.Stop()
        UpdateServer.UpdateServer.Serve(port, Folder)
        Net.WebRequest.DefaultWebProxy = New Net.WebProxy("http://127.0.0.1:" & port)
        Return "http://127.0.0.1:" & port & "/"
    End Function

End Module
