''' <summary>
''' Saves and restores the main form's bounds, window state and device ID in a plain-text file of
''' Name=Value lines, and keeps the form on screen. It also holds path, version-title and ComboBox
''' helpers. Save_INI writes each setting through TabString, and Load_INI splits each line with
''' ExtractParamName and parses it with the Val helpers. Load_INI finishes with LimitFormPosition,
''' which fills the module fields sw and sh via GetMaxScreenBounds before EnsureFormVisible reads
''' them. The ComboBox helpers clear the shared EventsAreEnabled flag while they change a selection
''' and then restore the previous value.
''' </summary>
Module Module_SaveLoad

    Friend EventsAreEnabled As Boolean = False

    Friend Function AppTitleAndVersion(Optional ByVal Title As String = "") As String
        If Title = "" Then Title = Replace(My.Application.Info.AssemblyName(), "_", " ")
        Dim a As String() = Split(My.Application.Info.Version.ToString(), ".")
        Return Title & " - V" & a(0) & "." & a(1)
    End Function


    Public Function GetExtension(ByVal str As String) As String
        ' If the path call throws, the error is skipped and the function returns Nothing instead
        ' of raising.
        On Error Resume Next
        Return LCase(System.IO.Path.GetExtension(str))
    End Function


    Public Function RemoveExtension(ByVal str As String) As String
        On Error Resume Next
        ' Rebuilds the path from its folder and bare file name, so "C:\a\b.txt" becomes "C:\a\b"
        ' on Windows.
        Return PlatformAdjustedFileName(System.IO.Path.GetDirectoryName(str) & "\" & System.IO.Path.GetFileNameWithoutExtension(str))
    End Function


    Public Function FileExists(fileName As String) As Boolean
        Return My.Computer.FileSystem.FileExists(fileName)
    End Function


    Public Function FolderExists(FolderName As String) As Boolean
        ' Strings shorter than two characters return False. Roots "a:\" to "k:\" return True
        ' without any check on disk.
        If FolderName.Length < 2 Then Return False
        FolderName = LCase(FolderName)
        Select Case FolderName
            Case "a:\", "b:\", "c:\", "d:\", "e:\", "f:\", "g:\", "h:\", "i:\", "j:\", "k:\"
                Return True
        End Select
        Return My.Computer.FileSystem.DirectoryExists(FolderName)
    End Function


    Friend Function CanUseWindowsDlls() As Boolean
        Select Case System.Environment.OSVersion.Platform
            ' Every Windows platform ID counts as able to use Windows DLLs, and all other
            ' platforms do not.
            Case PlatformID.Win32Windows, PlatformID.Win32S, PlatformID.Win32NT, PlatformID.WinCE
                Return True
            Case Else
                Return False
        End Select
    End Function


    Friend Function PlatformAdjustedFileName(ByVal FileName As String, Optional ByVal DefaultName As String = "") As String
        If CanUseWindowsDlls() Then
            FileName = Replace(FileName, "/", "\")
        Else
            ' On other platforms a name containing ":" is treated as a drive path and replaced by
            ' DefaultName. The separators are then turned to "/", so "a\b" becomes "a/b".
            If FileName.Contains(":") Then
                FileName = DefaultName
            End If
            FileName = Replace(FileName, "\", "/")
        End If
        Return FileName
    End Function


    ''' <summary>
    ''' Rightmost and bottommost screen edges found by GetMaxScreenBounds and read by
    ''' EnsureFormVisible. Save_INI declares its own local sw, which hides this field there.
    ''' </summary>
    Dim sw As Integer, sh As Integer

    Friend Sub LimitFormPosition(ByVal f As Form)

        ' Minimized or maximized forms are left alone, because only a normal window has a position
        ' the user set.
        If f.WindowState <> FormWindowState.Normal Then Exit Sub

        GetMaxScreenBounds()
        EnsureFormVisible(f)
    End Sub


    Private Sub GetMaxScreenBounds()
        Dim screens As Screen() = Screen.AllScreens
        For i = 0 To screens.GetUpperBound(0)
            ' Takes each screen's right and bottom edge, so with two 1920-wide screens side by
            ' side sw becomes 3840.
            sw = Math.Max(sw, screens(i).Bounds.Left + screens(i).Bounds.Width)
            sh = Math.Max(sh, screens(i).Bounds.Top + screens(i).Bounds.Height)
        Next
    End Sub

    ''' <summary>
    ''' Keeps at least 50 pixels of the form inside the screens. A form 400 wide can sit no further
    ''' than 350 left of the leftmost screen, and its top no higher than 30 above the highest.
    ''' </summary>
    Private Sub EnsureFormVisible(ByVal frm As Form)
        With frm
            ' The size is clamped between 32x24 and the screen extent before placement, because
            ' the left limit below depends on the final Width.
            .Width = Math.Min(.Width, sw)
            .Height = Math.Min(.Height, sh)
            .Width = Math.Max(.Width, 32)
            .Height = Math.Max(.Height, 24)
            ' Keeps the left and top at least 50 pixels inside the right and bottom edges. With sw
            ' = 1920, a form at Left 1900 moves to 1870.
            .Left = Math.Min(.Left, sw - 50)
            .Top = Math.Min(.Top, sh - 50)
            .Left = Math.Max(.Left, SystemInformation.VirtualScreen.Left + 50 - .Width)
            .Top = Math.Max(.Top, SystemInformation.VirtualScreen.Top - 30)
        End With
    End Sub


    Friend Function GetFormRectangle(ByVal frm As Form) As Rectangle
        If frm.WindowState = FormWindowState.Normal Then
            Return frm.Bounds
        Else
            ' When minimized or maximized, RestoreBounds gives the normal-window size, so the
            ' saved values stay usable after a restart.
            Return frm.RestoreBounds
        End If
    End Function

    Private Function TabString(ByVal Name As String, Optional ByVal Value As Double = Double.NaN, Optional ByVal fmt As String = "") As String
        ' Pads the name to 22 characters before the value. "Form1_Top" (9 characters) gets 13
        ' spaces after "=". Names longer than 22 get no padding.
        Dim n As Integer = Math.Max(0, 22 - Name.Length)
        ' NaN is the "no value" default, so only the bare name is returned.
        If Double.IsNaN(Value) Then Return Name
        Return Name & "=" & StrDup(n, " ") & Value.ToString(fmt)
    End Function
    Private Function TabString(ByVal Name As String, ByVal Value As Boolean) As String
        Dim n As Integer = Math.Max(0, 22 - Name.Length)
        Return Name & "=" & StrDup(n, " ") & Value.ToString()
    End Function

    Private Function TabString(ByVal Name As String, ByVal Value As String) As String
        Dim n As Integer = Math.Max(0, 22 - Name.Length)
        Return Name & "=" & StrDup(n, " ") & Value
    End Function
    Private Function Val_Single(ByVal l As String) As Single
        ' Commas become dots before Val, so "1,5" reads as 1.5 whatever the locale. Val stops at
        ' the first character it cannot parse.
        Return Val(l.Replace(",", "."))
    End Function

    Private Function Val_Double(ByVal l As String) As Double
        Return Val(l.Replace(",", "."))
    End Function


    Private Function Val_Int(ByVal l As String) As Integer
        ' Val yields a Double, and CInt rounds it half to even, so "2.5" gives 2.
        Return CInt(Val(l))
    End Function


    Private Function ExtractParamName(ByRef s As String) As String
        ' Splits at the first "=". The ByRef string is left holding the trimmed value, so
        ' "Form1_Top=   120" returns "Form1_Top" and leaves "120". A line without "=" returns the
        ' whole trimmed line and leaves an empty string.
        Dim i As Integer = InStr(s, "=")
        If i > 0 Then
            ExtractParamName = Trim(Left(s, i - 1))
            s = Trim(Mid(s, i + 1))
        Else
            ExtractParamName = Trim(s)
            s = ""
        End If
    End Function


    Private Function AssemblyName() As String
        Return System.Reflection.Assembly.GetExecutingAssembly.GetName.Name()
    End Function


    Friend Sub Save_INI(Optional ByVal iniFileName As String = "")
        ' Save INI-File = Program-Params (default = application folder)
        If iniFileName = "" Then iniFileName = PlatformAdjustedFileName(Application.StartupPath & "\" & AssemblyName() & "_INI.txt")
        iniFileName = PlatformAdjustedFileName(iniFileName)

        ' CreateText overwrites any existing file at this path.
        Dim sw As IO.StreamWriter = IO.File.CreateText(iniFileName)
        sw.WriteLine(" Program Params")
        sw.WriteLine("===========================================")

        ' Form Params
        ' ------------------------------------------
        With GetFormRectangle(Form1)

            sw.WriteLine(TabString("Form1_Top", .Top))
            sw.WriteLine(TabString("Form1_Left", .Left))
            sw.WriteLine(TabString("Form1_Width", .Width))
            sw.WriteLine(TabString("Form1_Height", .Height))
        End With
        ' The window state is stored as its integer value, which Load_INI reads back with Val.
        sw.WriteLine(TabString("Form1_WindowState", CInt(Form1.WindowState)))

        sw.WriteLine("")
        sw.WriteLine(" Params")
        sw.WriteLine("===========================================")

        ' Midi Input Device
        ' ---------------------------------


        sw.WriteLine(TabString("OutputDeviceID", Form1.InputDeviceID))

        sw.Close()


    End Sub

    Friend Sub Load_INI(Optional ByVal iniFileName As String = "")

        ' Any failing statement, such as a read error or a bad value assignment, is skipped and
        ' loading carries on with the next line.
        On Error Resume Next
        ' Form geometry is applied only when the default file is loaded. An explicit file changes
        ' only the device ID.
        Dim LoadFrmParamsAsWell As Boolean = False
        Dim l As String
        If iniFileName = "" Then
            iniFileName = Application.StartupPath & "\" & AssemblyName() & "_INI.txt"
            LoadFrmParamsAsWell = True
        End If
        iniFileName = PlatformAdjustedFileName(iniFileName)

        If My.Computer.FileSystem.FileExists(iniFileName) Then
            Dim sr As IO.StreamReader = IO.File.OpenText(iniFileName)
            Do While sr IsNot Nothing AndAlso Not sr.EndOfStream
                l = sr.ReadLine()
                ' Header and separator lines have no matching name and fall through without
                ' effect.
                Select Case ExtractParamName(l)
                    Case "Form1_Top" : If LoadFrmParamsAsWell Then Form1.Top = Val_Int(l)
                    Case "Form1_Left" : If LoadFrmParamsAsWell Then Form1.Left = Val_Int(l)
                    Case "Form1_Width" : If LoadFrmParamsAsWell Then Form1.Width = Val_Int(l)
                    Case "Form1_Height" : If LoadFrmParamsAsWell Then Form1.Height = Val_Int(l)
                    Case "Form1_WindowState" : If LoadFrmParamsAsWell Then Form1.WindowState = Val(l)

                    Case "OutputDeviceID" : Form1.InputDeviceID = Val_Int(l)
                End Select
            Loop
            sr.Close()
        End If

        ' Runs even when the file is missing, so the form is always kept within the screens.
        LimitFormPosition(Form1)

    End Sub


    ' =======================================================================
    '   Common Controls
    ' =======================================================================
    Friend Sub Combo_Init(ByVal combo As ComboBox, ByVal str As String)
        ' The caller's EventsAreEnabled value is saved and restored, so a nested call leaves it as
        ' the caller had it.
        Dim bSaveEvents As Boolean = EventsAreEnabled
        EventsAreEnabled = False

        ' A Nothing string becomes "", so the combo always ends up with exactly one item,
        ' selected.
        If str = Nothing Then str = ""
        With combo
            .Items.Clear()
            .Items.Add(str)
            .SelectedIndex = 0
        End With
        EventsAreEnabled = bSaveEvents
    End Sub

    Friend Sub Combo_SetIndex_FromString(ByVal combo As ComboBox, ByVal str As String)
        Dim bSaveEvents As Boolean = EventsAreEnabled
        EventsAreEnabled = False

        If str = Nothing Then str = ""
        Dim i As Integer
        With combo
            ' Selects the first item whose text equals str exactly. If none matches, the current
            ' selection is kept.
            For i = 0 To .Items.Count - 1
                If .Items(i).ToString() = str Then
                    .SelectedIndex = i
                    Exit For
                End If
            Next
        End With
        EventsAreEnabled = bSaveEvents
    End Sub

    Friend Function Combo_GetValue(ByVal combo As ComboBox) As String
        ' An index of -1, meaning nothing is selected, gives "".
        If combo.SelectedIndex < 0 Then
            Return ""
        Else
            Return combo.Items(combo.SelectedIndex).ToString()
        End If
    End Function

    'with Safety checks
    Friend Sub Combo_SetIndex(ByVal combo As ComboBox, ByVal index As Integer)
        If combo.Items.Count < 1 Then Exit Sub

        If index < 0 Then index = 0
        ' An out-of-range index is clamped to the first or last item, so -3 selects item 0. An
        ' empty combo is left untouched.
        If index > combo.Items.Count - 1 Then index = combo.Items.Count - 1
        combo.SelectedIndex = index
    End Sub


End Module
