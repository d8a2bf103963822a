' Repair dialog: Button2 closes it, and Button1 hides it and reinstalls, through Windows
' Installer, the product whose ProductCode must be set beforehand.
Partial Public Class frmRepair

    Public ProductCode As String
    Private Library As New Library
    Private FormManager As New Nornedor.Windows.Forms.FormManager(Library)

    Public Sub New()
        MyBase.New()

        InitializeComponent()

        With L1
            .Text = "É muito importante conservar os ficheiros de instalação em lugar seguro. Estes ficheiros são essenciais para alterar, reparar ou remover o programa instalado no computador."

        End With
        With FormManager
            .SetFormDefaultLook(Me)

        End With
    End Sub

    Private Sub Button2_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button2.Click
        Me.Close()
    End Sub

    Private Sub Button1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Button1.Click
        Me.Hide()
        ' Checked C2 first deletes every user settings file, ignoring errors, then /fa forces all
        ' files to reinstall; otherwise /fo replaces only missing or older files. Shell waits for
        ' msiexec to exit.
        If Me.C2.Checked Then
            Try
                Kill(Library.GetUserSettingsPath & "*.*")
            Catch
            End Try
            Shell("msiexec.exe /fa " & ProductCode, AppWinStyle.NormalFocus, True)
        Else
            Shell("msiexec.exe /fo " & ProductCode, AppWinStyle.NormalFocus, True)
        End If
    End Sub
End Class
