''' <summary>
''' Checks that Save_INI and Load_INI round-trip the shared Form1's placement and device index, both
''' with the default file and with a named file. They also check that a file locked by another
''' handle does not hang loading, and that a placement off every screen comes back into view.
''' </summary>
Public Class SettingsTests

    Private ReadOnly frm As Form1 = Midi_Watcher.My.MyProject.Forms.Form1

    <Fact>
    Public Sub SaveThenLoadGivesBackPlacementAndDevice()
        frm.Bounds = New Rectangle(100, 120, 400, 300)
        frm.InputDeviceID = 2
        Save_INI()
        frm.Bounds = New Rectangle(10, 10, 200, 150)
        frm.InputDeviceID = 0
        Load_INI()
        Assert.Equal(New Rectangle(100, 120, 400, 300), frm.Bounds)
        Assert.Equal(2, frm.InputDeviceID)
    End Sub

    <Fact>
    Public Sub NamedFileSetsOnlyTheDevice()
        Dim fileName As String = IO.Path.GetTempFileName()
        frm.Bounds = New Rectangle(100, 120, 400, 300)
        frm.InputDeviceID = 5
        Save_INI(fileName)
        frm.Bounds = New Rectangle(10, 10, 200, 150)
        frm.InputDeviceID = 0
        Load_INI(fileName)
        IO.File.Delete(fileName)
        Assert.Equal(New Rectangle(10, 10, 200, 150), frm.Bounds)
        Assert.Equal(5, frm.InputDeviceID)
    End Sub

    <Fact>
    Public Sub FileThatCannotBeOpenedIsSkipped()
        Dim fileName As String = IO.Path.GetTempFileName()
        ' A background thread cannot keep the process alive if loading hangs, and Join's
        ' five-second limit turns a hang into a failure while the FileShare.None lock is held.
        Dim load As New Threading.Thread(Sub() Load_INI(fileName)) With {.IsBackground = True}
        Using IO.File.Open(fileName, IO.FileMode.Open, IO.FileAccess.ReadWrite, IO.FileShare.None)
            load.Start()
            Assert.True(load.Join(5000))
        End Using
        IO.File.Delete(fileName)
    End Sub

    <Fact>
    Public Sub PlacementOffEveryScreenComesBackIntoView()
        frm.Bounds = New Rectangle(5000, 4000, 400, 300)
        Save_INI()
        Load_INI()
        ' Passes if the reloaded bounds overlap any screen.
        Assert.Contains(Screen.AllScreens, Function(s) s.Bounds.IntersectsWith(frm.Bounds))
    End Sub

End Class
