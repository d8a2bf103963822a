''' <summary>
''' Tests Nornedor.IO.File against the served folder, whose catalog each test rewrites through
''' Catalog before calling File, so every call reads just the entry that test set. CheckForUpdate
''' answers the message boxes it raises by polling the visible forms with a timer and records their
''' captions in order. Version cases are built from the entry assembly's own file version, so a
''' build equal to it or one segment longer decides whether a package is fetched. Downloaded
''' packages land in the Personal folder, which the tests inspect and clean.
''' </summary>
Public Class FileTests

    Private ReadOnly Personal As String = Environment.GetFolderPath(Environment.SpecialFolder.Personal) & "/"
    Private ReadOnly EntryVersion As String = FileVersionInfo.GetVersionInfo(Reflection.Assembly.GetEntryAssembly().Location).FileVersion

    ' Serves a catalog with the one entry App.
    Private Sub Catalog(ByVal entry As String)
        ' The whole file is overwritten, so no entry from an earlier test survives.
        IO.File.WriteAllText(Served.Folder & "updates/Mru.IO.xml", "<apps><App>" & entry & "</App></apps>")
    End Sub

    ' Runs CheckForUpdate, answering its boxes in turn, and returns their captions. A repair dialog
    ' that Iniciar hid stays among the open forms, so only the shown ones are boxes.
    Private Function CheckForUpdate(ByVal ParamArray answers As DialogResult()) As List(Of String)
        Dim captions As New List(Of String)
        ' Tick runs on the UI thread inside the modal box's message loop, so it can close each box
        ' within about 200 ms.
        Dim timer As New Timer With {.Interval = 200}
        AddHandler timer.Tick, Sub()
                                   ' The list is a snapshot because setting DialogResult closes
                                   ' the box and changes OpenForms during the loop.
                                   For Each box As Form In Application.OpenForms.Cast(Of Form).Where(Function(form) form.Visible).ToList()
                                       captions.Add(box.Text)
                                       ' The n-th box seen gets answers(n-1), so answers needs one
                                       ' entry per box shown.
                                       box.DialogResult = answers(captions.Count - 1)
                                   Next
                               End Sub
        timer.Start()
        ' The timer is disposed only after this call returns, so every box shown during it has
        ' been answered and recorded.
        Call New Nornedor.IO.File().CheckForUpdate("App")
        timer.Dispose()
        Return captions
    End Function

    <Fact>
    Sub GetUpdateUrlGivesTheUrlElseTheStart()
        Catalog("<url>http://downloads.example/updates/App.zip</url><start>App/App.exe</start>")
        ' A url element wins over start; with only start, that path is returned, as the second
        ' catalog shows.
        Assert.Equal("http://downloads.example/updates/App.zip", New Nornedor.IO.File().GetUpdateUrl("App"))
        Catalog("<start>App/App.exe</start>")
        Assert.Equal("App/App.exe", New Nornedor.IO.File().GetUpdateUrl("App"))
    End Sub

    ' The test assembly, which calls IsUpdateAvailable, has the version 1.0.0.0.
    <Theory>
    <InlineData("1.0.0.1", True)>
    <InlineData("1.0.0.0", False)>
    <InlineData("0.9.9.9", False)>
    <InlineData("1.0.0.0.1", True)>
    <InlineData("1.1.0", True)>
    Sub IsUpdateAvailableComparesTheBuildWithTheCaller(ByVal build As String, ByVal expected As Boolean)
        Catalog("<build>" & build & "</build>")
        Assert.Equal(expected, New Nornedor.IO.File().IsUpdateAvailable("App"))
    End Sub

    <Fact>
    Sub CheckForUpdateWithoutNewerBuildOnlyInforms()
        ' An equal build gives a single box, captioned with the version, and the package must not
        ' be fetched.
        Catalog("<build>" & EntryVersion & "</build><url>http://downloads.example/updates/Current.zip</url>")
        IO.File.WriteAllText(Served.Folder & "updates/Current.zip", "package")
        Assert.Equal({EntryVersion}, CheckForUpdate(DialogResult.OK))
        Assert.False(IO.File.Exists(Personal & "Current.zip"))
    End Sub

    <Fact>
    Sub CheckForUpdateDownloadsTheNewerPackageAndAsksToInstall()
        ' Appending ".1" makes the build newer. The first box, captioned with the build, is
        ' answered Yes to download, and the second, captioned with the title, No to installing.
        Catalog("<build>" & EntryVersion & ".1</build><url>http://downloads.example/updates/Newer.zip</url><title>App</title>")
        IO.File.WriteAllText(Served.Folder & "updates/Newer.zip", "package")
        Try
            Assert.Equal({EntryVersion & ".1", "App"}, CheckForUpdate(DialogResult.Yes, DialogResult.No))
            Assert.Equal("package", IO.File.ReadAllText(Personal & "Newer.zip"))
        Finally
            ' The package is removed even on failure, so the Personal folder is left without it.
            IO.File.Delete(Personal & "Newer.zip")
        End Try
    End Sub

    <Fact>
    Sub DownloadSavesTheServedBytesAndThrowsOnMissing()
        Dim target As String = IO.Path.GetTempFileName()
        ' Values above 127 are included so that a copy that is not byte-for-byte would differ.
        IO.File.WriteAllBytes(Served.Folder & "data.bin", {0, 1, 200, 255})
        Call New Nornedor.IO.File().Download(Served.Address & "data.bin", target)
        Assert.Equal(New Byte() {0, 1, 200, 255}, IO.File.ReadAllBytes(target))
        ' The server answers 404 for a missing file, which surfaces as a WebException.
        Assert.Throws(Of Net.WebException)(Sub() Call New Nornedor.IO.File().Download(Served.Address & "missing.bin", target))
    End Sub

    <Fact>
    Sub UnZipFileExtractsSubfolders()
        ' The folder "sub" is created inside a random folder, and that random folder becomes the
        ' zip source.
        Dim source As String = IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName(), "sub")).Parent.FullName
        IO.File.WriteAllText(source & "/top.txt", "top")
        IO.File.WriteAllText(source & "/sub/inner.txt", "inner")
        IO.Compression.ZipFile.CreateFromDirectory(source, source & ".zip")
        ' The out folder is created after zipping, so it is not part of the archive.
        Dim target As String = IO.Directory.CreateDirectory(source & "/out").FullName & "/"
        Call New Nornedor.IO.File().UnZipFile(source & ".zip", target)
        Assert.Equal("top", IO.File.ReadAllText(target & "top.txt"))
        Assert.Equal("inner", IO.File.ReadAllText(target & "sub/inner.txt"))
        ' An entry whose name climbs out of the folder is refused, and nothing is written there.
        Using zip As IO.Compression.ZipArchive = IO.Compression.ZipFile.Open(source & ".zip", IO.Compression.ZipArchiveMode.Update)
            ' This name resolves from target, which is source/out/, to source/outside.txt.
            zip.CreateEntry("../outside.txt")
        End Using
        Assert.Throws(Of IO.IOException)(Sub() Call New Nornedor.IO.File().UnZipFile(source & ".zip", target))
        Assert.False(IO.File.Exists(source & "/outside.txt"))
    End Sub

End Class
