''' <summary>
''' Runs the application's startup and checks that the Form1 default instance is the form shown,
''' titled with AppTitleAndVersion.
''' </summary>
Public Class StartTests

    <Fact>
    Public Sub TheStartOpensForm1WithTheAppTitle()
        Dim main As Form1 = Midi_Watcher.My.MyProject.Forms.Form1
        Dim shownForm As Object = Nothing, title As String = ""
        ' Recording and then closing in Shown ends app.Run, so the asserts below can execute.
        AddHandler main.Shown, Sub(sender, e)
                                   shownForm = sender
                                   title = main.Text
                                   main.Close()
                               End Sub
        Dim app As New Midi_Watcher.My.MyApplication()
        app.Run(New String() {})
        Assert.Same(main, shownForm)
        Assert.Equal(AppTitleAndVersion(), title)
        ' Pins the literal title text.
        Assert.Equal("Midi Watcher - V1.0", title)
    End Sub

End Class
