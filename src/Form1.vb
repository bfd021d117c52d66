Public Class Form1

    ' The chosen MIDI input device; Save_INI and Load_INI keep it in the settings file.
    Friend InputDeviceID As Integer = 0

    Private Sub Form1_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Load_INI()
        Me.Text = AppTitleAndVersion()
    End Sub

    Private Sub Form1_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        Save_INI()
    End Sub

End Class
