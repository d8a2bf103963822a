' Needs stubs/ on PATH, where the stand-in msiexec.exe writes its arguments to MSIEXEC_LOG.
Public Class RepairTests

    ''' <summary>
    ''' GetTempFileName creates the file empty, so a test in which msiexec never runs reads "".
    ''' </summary>
    Private ReadOnly Log As String = IO.Path.GetTempFileName()
    Private ReadOnly Settings As String = New Nornedor.Library().GetUserSettingsPath() & "settings.xml"

    Sub New()
        Environment.SetEnvironmentVariable("MSIEXEC_LOG", Log)
        ' The constructor runs for each test, so every test starts with the settings file present.
        IO.File.WriteAllText(Settings, "<settings/>")
    End Sub

    ' Shows the dialog through File, sets its box and clicks the button; returns the dialog.
    Private Function Click(ByVal button As String, ByVal checked As Boolean) As Form
        Call New Nornedor.IO.File().RepairInstalation("{CODE}")
        ' Dialogs hidden by earlier clicks stay open, so Last picks the one just shown.
        Dim dialog As Form = Application.OpenForms.OfType(Of Nornedor.IO.frmRepair)().Last()
        CType(dialog.Controls("C2"), CheckBox).Checked = checked
        CType(dialog.Controls(button), Button).PerformClick()
        ' DoEvents lets the click's work finish before the assertions.
        Application.DoEvents()
        Return dialog
    End Function

    <Fact>
    Sub IniciarRepairsMissingFilesAndKeepsTheSettings()
        Assert.False(Click("Button1", False).Visible)
        ' With the box unchecked, /fo is passed and the settings stay.
        Assert.Equal("/fo {CODE}", IO.File.ReadAllText(Log).Trim())
        Assert.True(IO.File.Exists(Settings))
    End Sub

    <Fact>
    Sub IniciarWithTheBoxCheckedDeletesTheSettingsAndReinstallsAll()
        Click("Button1", True)
        ' With the box checked, /fa is passed and the settings file is deleted.
        Assert.Equal("/fa {CODE}", IO.File.ReadAllText(Log).Trim())
        Assert.False(IO.File.Exists(Settings))
    End Sub

    <Fact>
    Sub CancelarClosesAndRunsNothing()
        ' Cancelar disposes the dialog and leaves the log empty.
        Assert.True(Click("Button2", False).IsDisposed)
        Assert.Equal("", IO.File.ReadAllText(Log))
    End Sub

End Class
