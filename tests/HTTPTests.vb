''' <summary>
''' Tests Nornedor.IO.HTTP by downloading a UTF-8 page from the served folder, with a helper that
''' records the names of the raised events in order and waits on the client thread. The checks cover
''' the event order, the filled fields, appending to a local file, failures ending in DownloadError
''' alone, and Abort.
''' </summary>
Public Class HTTPTests

    ' Served as UTF-8, with a character split by the first 1023-byte read.
    Private ReadOnly Text As String = New String("x"c, 1021) & "ação" & New String("x"c, 1500) & "end"

    ' Runs a download of name from the served folder to its end and returns its events in order.
    Private Function Download(ByVal http As Nornedor.IO.HTTP, ByVal name As String, ByVal toFile As Boolean) As List(Of String)
        Dim events As New List(Of String)
        ' WriteAllText writes UTF-8, so ã and ç take two bytes each: 2528 characters become 2530
        ' bytes.
        IO.File.WriteAllText(Served.Folder & "page.txt", Text)
        http.RemoteFile = If(name.Contains(":"), name, Served.Address & name)
        AddHandler http.DownloadStarted, Sub() events.Add("Started")
        AddHandler http.DownloadProgress, Sub(count, position, length) events.Add("Progress")
        AddHandler http.DownloadComplete, Sub() events.Add("Complete")
        AddHandler http.DownloadError, Sub(message) events.Add("Error")
        If toFile Then http.DownloadToFile() Else http.DownloadToString()
        http.DownLoadInformation.ClientThread.Join()
        Return events
    End Function

    <Fact>
    Sub DownloadToStringRaisesItsEventsAndFillsTheFields()
        Dim http As New Nornedor.IO.HTTP
        Dim events As List(Of String) = Download(http, "page.txt", False)
        ' Distinct keeps first occurrences in order, so this proves Started comes before any
        ' Progress and Progress before Complete.
        Assert.Equal({"Started", "Progress", "Complete"}, events.Distinct())
        Assert.Equal("Complete", events.Last())
        ' With reads of at most 1023 bytes, 2530 bytes need at least three chunks: 1023, 1023 and
        ' 484.
        Assert.True(events.Where(Function(e) e = "Progress").Count() >= 3)
        Assert.Equal(Text, http.FileData)
        Assert.Equal("200", http.StatusCode)
        ' FileLength counts bytes, so it is 2 more than the character count.
        Assert.Equal(Text.Length + 2, http.FileLength)
    End Sub

    <Fact>
    Sub DownloadToFileAppendsToTheLocalFile()
        Dim http As New Nornedor.IO.HTTP With {.LocalFile = IO.Path.GetTempFileName()}
        IO.File.WriteAllText(http.LocalFile, "before")
        Download(http, "page.txt", True)
        Assert.Equal("before" & Text, IO.File.ReadAllText(http.LocalFile))
    End Sub

    <Fact>
    Sub MissingFileAndNonHttpAddressRaiseDownloadError()
        ' Neither a 404 nor a non-HTTP address raises Started before the error.
        Assert.Equal({"Error"}, Download(New Nornedor.IO.HTTP, "missing.txt", False))
        Assert.Equal({"Error"}, Download(New Nornedor.IO.HTTP, "file://" & Served.Folder & "page.txt", False))
        ' A handler that throws ends the download in DownloadError, and its connection is freed.
        For attempt As Integer = 1 To 3
            Dim failing As New Nornedor.IO.HTTP With {.Timeout = 2000}
            AddHandler failing.DownloadStarted, Sub() Throw New InvalidOperationException()
            Assert.Equal({"Error"}, Download(failing, "page.txt", False))
        Next
        Assert.Equal("Complete", Download(New Nornedor.IO.HTTP With {.Timeout = 2000}, "page.txt", False).Last())
    End Sub

    <Fact>
    Sub AbortEndsTheDownloadAfterTheCurrentChunk()
        Dim http As New Nornedor.IO.HTTP
        ' Abort is set at the first progress event, yet the download still ends in Complete.
        AddHandler http.DownloadProgress, Sub(count, position, length) http.Abort = True
        Assert.Equal({"Started", "Progress", "Complete"}, Download(http, "page.txt", False))
        ' The position stays below the 2530 bytes because reading stopped after the first chunk.
        Assert.True(http.FilePosition < http.FileLength)
    End Sub

End Class
