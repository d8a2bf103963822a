Namespace Global.Nornedor.Windows.Forms

    ''' <summary>
    ''' Gives the Nornedor forms a common look.
    ''' </summary>
    Public Class FormManager

        Public Sub New(ByVal Library As Library)
        End Sub

        Public Sub SetFormDefaultLook(ByVal Form As System.Windows.Forms.Form)
            Form.Font = System.Drawing.SystemFonts.MessageBoxFont
        End Sub

    End Class

End Namespace
