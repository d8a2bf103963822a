' Runs the jobs of Nornedor.IO from the command line.
Module Example

    ''' <summary>
    ''' Only "get" can return nonzero, and only when its download raised DownloadError; each other
    ''' command returns 0. With no arguments the selector becomes "", which falls to the usage line.
    ''' </summary>
    Function Main(ByVal args As String()) As Integer
        Dim file As New Nornedor.IO.File
        Select Case If(args.Length > 0, args(0), "")
            Case "check" : file.CheckForUpdate(args(1))
            Case "url" : Console.WriteLine(file.GetUpdateUrl(args(1)))
            Case "available" : Console.WriteLine(file.IsUpdateAvailable(args(1)))
            Case "download" : file.Download(args(1), args(2))
            Case "unzip" : file.UnZipFile(args(1), args(2))
            Case "repair"
                file.RepairInstalation(args(1))
                ' RepairInstalation returns with its dialog still open, so the first open form is
                ' taken, and messages are pumped until it is hidden or closed; without this loop
                ' the process would end before the user could answer.
                Dim dialog As Windows.Forms.Form = Windows.Forms.Application.OpenForms(0)
                Do While dialog.Visible
                    Windows.Forms.Application.DoEvents()
                    ' The 50 ms sleep keeps the wait from spinning at full CPU while DoEvents
                    ' still delivers clicks.
                    Threading.Thread.Sleep(50)
                Loop
            Case "get" : Return GetUrl(args)
            Case Else
                Console.WriteLine("Usage: Example.exe check APP | url APP | available APP | download URL FILE | unzip ZIP FOLDER/ | repair CODE | get URL [FILE]")
        End Select
        Return 0
    End Function

    ''' <summary>
    ''' Downloads with the HTTP class: into a string, or appended to FILE, and waits for its last event.
    ''' </summary>
    Private Function GetUrl(ByVal args As String()) As Integer
        Dim http As New Nornedor.IO.HTTP
        Dim failed As Boolean = False
        http.RemoteFile = args(1)
        ' The lambda captures failed and sets it on the client thread; it is read only after the
        ' Join below.
        AddHandler http.DownloadError, Sub(text)
                                           Console.Error.WriteLine(text)
                                           failed = True
                                       End Sub
        ' With a FILE argument, each chunk's progress is printed. Without one, the status, type,
        ' length and whole text are printed once the download completes.
        If args.Length > 2 Then
            http.LocalFile = args(2)
            AddHandler http.DownloadProgress, Sub(count, position, length) Console.WriteLine("read {0}, at {1} of {2}", count, position, length)
            http.DownloadToFile()
        Else
            AddHandler http.DownloadComplete, Sub() Console.WriteLine("{0} {1} {2}" & vbLf & "{3}", http.StatusCode, http.FileType, http.FileLength, http.FileData)
            http.DownloadToString()
        End If
        ' Join blocks until the download thread has raised its last event, so no handler runs
        ' after Main has decided the exit code.
        http.DownLoadInformation.ClientThread.Join()
        Return If(failed, 1, 0)
    End Function

End Module
