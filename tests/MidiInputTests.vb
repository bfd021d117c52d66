' The stand-in winmm (stubs/) gives one input device per file named in WINMM_MIDI_INPUTS.
Public Class MidiInputTests
    Implements IDisposable

    ''' <summary>
    ''' A random temp folder per test instance holds one file per device.
    ''' </summary>
    Private ReadOnly folder As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
    Private ReadOnly frm As Form1 = Midi_Watcher.My.MyProject.Forms.Form1

    Public Sub New()
        IO.Directory.CreateDirectory(folder)
        ' The file name becomes the device name and each line one message: a note-on followed by a
        ' note-off.
        IO.File.WriteAllText(IO.Path.Combine(folder, "Keyboard"), "90 3C 64" & vbLf & "80 3C 00" & vbLf)
        IO.File.WriteAllText(IO.Path.Combine(folder, "Drum Pads"), "99 24 7F" & vbLf)
        ' The order of the paths sets the device indexes, so Keyboard is 0 and Drum Pads is 1.
        Environment.SetEnvironmentVariable("WINMM_MIDI_INPUTS", IO.Path.Combine(folder, "Keyboard") & ":" & IO.Path.Combine(folder, "Drum Pads"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Closing runs FormClosing, which stops the device and saves settings before the variable
        ' and the folder are removed.
        frm.Close()
        Environment.SetEnvironmentVariable("WINMM_MIDI_INPUTS", Nothing)
        IO.Directory.Delete(folder, True)
    End Sub

    ' Opens the form with this device saved, as at a start, before the form is set up.
    Private Sub StartWithSavedDevice(ByVal id As Integer)
        ' Disabling events mimics a fresh start, and the saved id is what Form1_Load reads back
        ' through Load_INI.
        EventsAreEnabled = False
        frm.InputDeviceID = id
        Save_INI()
        frm.Show()
    End Sub

    Private Sub WaitForMessages(ByVal count As Integer)
        Dim timer As Stopwatch = Stopwatch.StartNew()
        ' Pumping the message loop lets the posted lines arrive; after five seconds it gives up
        ' and leaves the assertion to report the shortfall.
        Do While frm.ListBox_Messages.Items.Count < count AndAlso timer.ElapsedMilliseconds < 5000
            Application.DoEvents()
        Loop
    End Sub

    <Fact>
    Public Sub ListsTheDevicesAndASavedDevicePastTheEndSelectsTheLast()
        ' Nine lies past both devices; the test expects the last one to be selected.
        StartWithSavedDevice(9)
        Assert.Equal(New Object() {"Keyboard", "Drum Pads"}, frm.ComboBox_InputDevice.Items.Cast(Of Object)())
        Assert.Equal(1, frm.ComboBox_InputDevice.SelectedIndex)
    End Sub

    <Fact>
    Public Sub ShowsTheChosenDevicesMessagesAsHexLinesInOrder()
        StartWithSavedDevice(0)
        WaitForMessages(2)
        Assert.Equal(New Object() {"90 3C 64", "80 3C 00"}, frm.ListBox_Messages.Items.Cast(Of Object)())
    End Sub

    <Fact>
    Public Sub ChoosingAnotherDeviceShowsItsMessagesAndStoresItsIndex()
        StartWithSavedDevice(0)
        WaitForMessages(2)
        ' With events enabled this reopens device 1; the list is not cleared, so its one message
        ' becomes the third line.
        frm.ComboBox_InputDevice.SelectedIndex = 1
        WaitForMessages(3)
        Assert.Equal("99 24 7F", frm.ListBox_Messages.Items(2))
        Assert.Equal(1, frm.InputDeviceID)
    End Sub

End Class
