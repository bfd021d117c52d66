<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Form1
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.ComboBox_InputDevice = New System.Windows.Forms.ComboBox()
        Me.ListBox_Messages = New System.Windows.Forms.ListBox()
        Me.SuspendLayout()
        '
        'ComboBox_InputDevice
        '
        Me.ComboBox_InputDevice.Anchor = CType(((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ComboBox_InputDevice.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList
        Me.ComboBox_InputDevice.Location = New System.Drawing.Point(12, 12)
        Me.ComboBox_InputDevice.Name = "ComboBox_InputDevice"
        Me.ComboBox_InputDevice.Size = New System.Drawing.Size(360, 21)
        Me.ComboBox_InputDevice.TabIndex = 0
        '
        'ListBox_Messages
        '
        Me.ListBox_Messages.Anchor = CType((((System.Windows.Forms.AnchorStyles.Top Or System.Windows.Forms.AnchorStyles.Bottom) _
            Or System.Windows.Forms.AnchorStyles.Left) _
            Or System.Windows.Forms.AnchorStyles.Right), System.Windows.Forms.AnchorStyles)
        Me.ListBox_Messages.Font = New System.Drawing.Font("Courier New", 9.0!)
        Me.ListBox_Messages.IntegralHeight = False
        Me.ListBox_Messages.Location = New System.Drawing.Point(12, 39)
        Me.ListBox_Messages.Name = "ListBox_Messages"
        Me.ListBox_Messages.Size = New System.Drawing.Size(360, 310)
        Me.ListBox_Messages.TabIndex = 1
        '
        'Form1
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(384, 361)
        Me.Controls.Add(Me.ListBox_Messages)
        Me.Controls.Add(Me.ComboBox_InputDevice)
        Me.Name = "Form1"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.Manual
        Me.Text = "Form1"
        Me.ResumeLayout(False)

    End Sub
    Friend WithEvents ComboBox_InputDevice As System.Windows.Forms.ComboBox
    Friend WithEvents ListBox_Messages As System.Windows.Forms.ListBox

End Class
