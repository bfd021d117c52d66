''' <summary>
''' Lists the system's MIDI input devices in a combo box, opens the chosen one through winmm and
''' shows each incoming short message as a line of hex bytes. Load restores the saved device index,
''' fills the list, selects that index and opens it, and only then sets EventsAreEnabled, so the
''' combo's selection change during setup does not open the device a second time. At most one handle
''' is open, because OpenInputDevice always closes first. Messages arrive on a winmm thread and
''' reach the list through BeginInvoke. Closing the form shuts the device before the settings are
''' saved.
''' </summary>
Public Class Form1

    ' The chosen MIDI input device; Save_INI and Load_INI keep it in the settings file.
    Friend InputDeviceID As Integer = 0

    ' =======================================================================
    '   MIDI input (winmm.dll)
    ' =======================================================================
    Private Const CALLBACK_FUNCTION As Integer = &H30000
    ''' <summary>
    ''' The message winmm sends for a complete short MIDI message; every other callback message is
    ''' ignored.
    ''' </summary>
    Private Const MIM_DATA As Integer = &H3C3

    ''' <summary>
    ''' Ansi layout to match midiInGetDevCapsA; the device name is a fixed 32-character field.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential, CharSet:=CharSet.Ansi)>
    Private Structure MIDIINCAPS
        Dim wMid As Short
        Dim wPid As Short
        Dim vDriverVersion As Integer
        <MarshalAs(UnmanagedType.ByValTStr, SizeConst:=32)> Dim szPname As String
        Dim dwSupport As Integer
    End Structure

    Private Delegate Sub MidiInProc(ByVal hMidiIn As IntPtr, ByVal wMsg As Integer, ByVal dwInstance As IntPtr, ByVal dwParam1 As IntPtr, ByVal dwParam2 As IntPtr)

    Private Declare Function midiInGetNumDevs Lib "winmm.dll" () As Integer
    Private Declare Function midiInGetDevCaps Lib "winmm.dll" Alias "midiInGetDevCapsA" (ByVal uDeviceID As Integer, ByRef lpCaps As MIDIINCAPS, ByVal uSize As Integer) As Integer
    Private Declare Function midiInOpen Lib "winmm.dll" (ByRef hMidiIn As IntPtr, ByVal uDeviceID As Integer, ByVal dwCallback As MidiInProc, ByVal dwInstance As IntPtr, ByVal dwFlags As Integer) As Integer
    Private Declare Function midiInStart Lib "winmm.dll" (ByVal hMidiIn As IntPtr) As Integer
    Private Declare Function midiInStop Lib "winmm.dll" (ByVal hMidiIn As IntPtr) As Integer
    Private Declare Function midiInClose Lib "winmm.dll" (ByVal hMidiIn As IntPtr) As Integer

    Private hMidiIn As IntPtr = IntPtr.Zero
    ' Held here so the delegate is not collected while winmm can still call it.
    Private MidiInCallback As MidiInProc


    Private Sub Form1_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        Load_INI()
        Me.Text = AppTitleAndVersion()

        Dim caps As New MIDIINCAPS
        ' When there are no devices the loop does not run, nothing gets selected and
        ' OpenInputDevice returns without opening anything.
        For i As Integer = 0 To midiInGetNumDevs() - 1
            midiInGetDevCaps(i, caps, Marshal.SizeOf(caps))
            ComboBox_InputDevice.Items.Add(caps.szPname)
        Next
        Combo_SetIndex(ComboBox_InputDevice, InputDeviceID)
        OpenInputDevice()
        EventsAreEnabled = True
    End Sub

    Private Sub Form1_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        CloseInputDevice()
        Save_INI()
    End Sub

    Private Sub ComboBox_InputDevice_SelectedIndexChanged(ByVal sender As Object, ByVal e As EventArgs) Handles ComboBox_InputDevice.SelectedIndexChanged
        If Not EventsAreEnabled Then Exit Sub
        OpenInputDevice()
    End Sub


    Private Sub OpenInputDevice()
        CloseInputDevice()
        ' With no selection the stored InputDeviceID is left as it was, so the saved value
        ' survives.
        If ComboBox_InputDevice.SelectedIndex < 0 Then Exit Sub
        InputDeviceID = ComboBox_InputDevice.SelectedIndex
        ' The delegate is stored in the field before it is handed to winmm, so it stays reachable
        ' while the handle is open.
        MidiInCallback = AddressOf MidiInCallbackProc
        ' Zero means success; only then is input started, so a failed open shows no messages.
        If midiInOpen(hMidiIn, InputDeviceID, MidiInCallback, IntPtr.Zero, CALLBACK_FUNCTION) = 0 Then
            midiInStart(hMidiIn)
        End If
    End Sub

    Private Sub CloseInputDevice()
        If hMidiIn = IntPtr.Zero Then Exit Sub
        midiInStop(hMidiIn)
        midiInClose(hMidiIn)
        ' Resetting the handle turns repeated calls into no-ops.
        hMidiIn = IntPtr.Zero
    End Sub

    ' Called on winmm's thread; the line is added on the form's own thread.
    Private Sub MidiInCallbackProc(ByVal hMidi As IntPtr, ByVal wMsg As Integer, ByVal dwInstance As IntPtr, ByVal dwParam1 As IntPtr, ByVal dwParam2 As IntPtr)
        If wMsg <> MIM_DATA Then Exit Sub
        Dim d As Integer = dwParam1.ToInt32()
        ' dwParam1 packs the status byte lowest, then the two data bytes; for example &H643C90
        ' gives "90 3C 64". BeginInvoke does not wait, so the callback returns to winmm at once.
        Me.BeginInvoke(New Action(Of String)(AddressOf AddMessage), String.Format("{0:X2} {1:X2} {2:X2}", d And &HFF, (d >> 8) And &HFF, (d >> 16) And &HFF))
    End Sub

    Private Sub AddMessage(ByVal msg As String)
        ListBox_Messages.Items.Add(msg)
        ' Scrolls so the newest line stays in view.
        ListBox_Messages.TopIndex = ListBox_Messages.Items.Count - 1
    End Sub

End Class
