<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class MainForm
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
        Me.components = New System.ComponentModel.Container()
        Me.TextBox = New System.Windows.Forms.TextBox()
        Me.SerialPort = New System.IO.Ports.SerialPort(Me.components)
        Me.COMPortComboBox = New System.Windows.Forms.ComboBox()
        Me.OpenPortButton = New System.Windows.Forms.Button()
        Me.ScriptFileName = New System.Windows.Forms.TextBox()
        Me.ScriptFileLabel = New System.Windows.Forms.Label()
        Me.Timer1 = New System.Windows.Forms.Timer(Me.components)
        Me.Label2 = New System.Windows.Forms.Label()
        Me.BytesToProgram = New System.Windows.Forms.Label()
        Me.Label4 = New System.Windows.Forms.Label()
        Me.BytesProgrammed = New System.Windows.Forms.Label()
        Me.SerialPortStatus = New System.Windows.Forms.Label()
        Me.Timer2 = New System.Windows.Forms.Timer(Me.components)
        Me.ProgramButton = New System.Windows.Forms.Button()
        Me.RunScript = New System.Windows.Forms.Button()
        Me.Label1 = New System.Windows.Forms.Label()
        Me.Button1 = New System.Windows.Forms.Button()
        Me.VerifyCheckbox = New System.Windows.Forms.CheckBox()
        Me.SuspendLayout()
        '
        'TextBox
        '
        Me.TextBox.Location = New System.Drawing.Point(16, 88)
        Me.TextBox.Multiline = True
        Me.TextBox.Name = "TextBox"
        Me.TextBox.ScrollBars = System.Windows.Forms.ScrollBars.Both
        Me.TextBox.Size = New System.Drawing.Size(768, 90)
        Me.TextBox.TabIndex = 0
        '
        'SerialPort
        '
        Me.SerialPort.BaudRate = 115200
        Me.SerialPort.ReadTimeout = 1000
        '
        'COMPortComboBox
        '
        Me.COMPortComboBox.FormattingEnabled = True
        Me.COMPortComboBox.Location = New System.Drawing.Point(17, 184)
        Me.COMPortComboBox.Name = "COMPortComboBox"
        Me.COMPortComboBox.Size = New System.Drawing.Size(121, 21)
        Me.COMPortComboBox.TabIndex = 1
        '
        'OpenPortButton
        '
        Me.OpenPortButton.ForeColor = System.Drawing.Color.Red
        Me.OpenPortButton.Location = New System.Drawing.Point(215, 184)
        Me.OpenPortButton.Name = "OpenPortButton"
        Me.OpenPortButton.Size = New System.Drawing.Size(208, 21)
        Me.OpenPortButton.TabIndex = 2
        Me.OpenPortButton.Text = "Open Serial Port To TRF79xx"
        Me.OpenPortButton.UseVisualStyleBackColor = True
        '
        'ScriptFileName
        '
        Me.ScriptFileName.Enabled = False
        Me.ScriptFileName.Location = New System.Drawing.Point(16, 32)
        Me.ScriptFileName.Multiline = True
        Me.ScriptFileName.Name = "ScriptFileName"
        Me.ScriptFileName.Size = New System.Drawing.Size(766, 21)
        Me.ScriptFileName.TabIndex = 3
        Me.ScriptFileName.Text = "Click here or ""Open File"" to select a programming file then click ""Program Devic" & _
    "e"" to program RF430FRL15xH..."
        '
        'ScriptFileLabel
        '
        Me.ScriptFileLabel.AutoSize = True
        Me.ScriptFileLabel.Location = New System.Drawing.Point(14, 16)
        Me.ScriptFileLabel.Name = "ScriptFileLabel"
        Me.ScriptFileLabel.Size = New System.Drawing.Size(171, 13)
        Me.ScriptFileLabel.TabIndex = 5
        Me.ScriptFileLabel.Text = "Programming File (.txt file type only)"
        '
        'Timer1
        '
        Me.Timer1.Enabled = True
        Me.Timer1.Interval = 50
        '
        'Label2
        '
        Me.Label2.AutoSize = True
        Me.Label2.Location = New System.Drawing.Point(14, 64)
        Me.Label2.Name = "Label2"
        Me.Label2.Size = New System.Drawing.Size(98, 13)
        Me.Label2.TabIndex = 7
        Me.Label2.Text = "Bytes Programmed:"
        '
        'BytesToProgram
        '
        Me.BytesToProgram.AutoSize = True
        Me.BytesToProgram.Location = New System.Drawing.Point(185, 64)
        Me.BytesToProgram.Name = "BytesToProgram"
        Me.BytesToProgram.Size = New System.Drawing.Size(13, 13)
        Me.BytesToProgram.TabIndex = 8
        Me.BytesToProgram.Text = "0"
        '
        'Label4
        '
        Me.Label4.AutoSize = True
        Me.Label4.Location = New System.Drawing.Point(103, 65)
        Me.Label4.Name = "Label4"
        Me.Label4.Size = New System.Drawing.Size(0, 13)
        Me.Label4.TabIndex = 9
        '
        'BytesProgrammed
        '
        Me.BytesProgrammed.AutoSize = True
        Me.BytesProgrammed.Location = New System.Drawing.Point(144, 64)
        Me.BytesProgrammed.Name = "BytesProgrammed"
        Me.BytesProgrammed.Size = New System.Drawing.Size(13, 13)
        Me.BytesProgrammed.TabIndex = 10
        Me.BytesProgrammed.Text = "0"
        '
        'SerialPortStatus
        '
        Me.SerialPortStatus.AutoSize = True
        Me.SerialPortStatus.Location = New System.Drawing.Point(429, 188)
        Me.SerialPortStatus.Name = "SerialPortStatus"
        Me.SerialPortStatus.Size = New System.Drawing.Size(90, 13)
        Me.SerialPortStatus.TabIndex = 11
        Me.SerialPortStatus.Text = "Serial Port Closed"
        '
        'Timer2
        '
        Me.Timer2.Enabled = True
        Me.Timer2.Interval = 10
        '
        'ProgramButton
        '
        Me.ProgramButton.Enabled = False
        Me.ProgramButton.Location = New System.Drawing.Point(584, 59)
        Me.ProgramButton.Name = "ProgramButton"
        Me.ProgramButton.Size = New System.Drawing.Size(198, 23)
        Me.ProgramButton.TabIndex = 12
        Me.ProgramButton.Text = "Program-Over-Air RF430FRL15xH"
        Me.ProgramButton.UseVisualStyleBackColor = True
        '
        'RunScript
        '
        Me.RunScript.Enabled = False
        Me.RunScript.Location = New System.Drawing.Point(505, 59)
        Me.RunScript.Name = "RunScript"
        Me.RunScript.Size = New System.Drawing.Size(73, 23)
        Me.RunScript.TabIndex = 4
        Me.RunScript.Text = "Open File"
        Me.RunScript.UseVisualStyleBackColor = True
        '
        'Label1
        '
        Me.Label1.AutoSize = True
        Me.Label1.Location = New System.Drawing.Point(171, 64)
        Me.Label1.Name = "Label1"
        Me.Label1.Size = New System.Drawing.Size(16, 13)
        Me.Label1.TabIndex = 13
        Me.Label1.Text = "of"
        '
        'Button1
        '
        Me.Button1.ForeColor = System.Drawing.Color.Black
        Me.Button1.Location = New System.Drawing.Point(144, 184)
        Me.Button1.Name = "Button1"
        Me.Button1.Size = New System.Drawing.Size(65, 21)
        Me.Button1.TabIndex = 14
        Me.Button1.Text = "Refresh"
        Me.Button1.UseVisualStyleBackColor = True
        '
        'VerifyCheckbox
        '
        Me.VerifyCheckbox.AutoSize = True
        Me.VerifyCheckbox.Location = New System.Drawing.Point(584, 188)
        Me.VerifyCheckbox.Name = "VerifyCheckbox"
        Me.VerifyCheckbox.Size = New System.Drawing.Size(141, 17)
        Me.VerifyCheckbox.TabIndex = 15
        Me.VerifyCheckbox.Text = "Verify After Programming"
        Me.VerifyCheckbox.UseVisualStyleBackColor = True
        '
        'MainForm
        '
        Me.AutoScaleDimensions = New System.Drawing.SizeF(6.0!, 13.0!)
        Me.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Me.ClientSize = New System.Drawing.Size(792, 214)
        Me.Controls.Add(Me.VerifyCheckbox)
        Me.Controls.Add(Me.Button1)
        Me.Controls.Add(Me.Label1)
        Me.Controls.Add(Me.ProgramButton)
        Me.Controls.Add(Me.SerialPortStatus)
        Me.Controls.Add(Me.BytesProgrammed)
        Me.Controls.Add(Me.Label4)
        Me.Controls.Add(Me.BytesToProgram)
        Me.Controls.Add(Me.Label2)
        Me.Controls.Add(Me.ScriptFileLabel)
        Me.Controls.Add(Me.RunScript)
        Me.Controls.Add(Me.ScriptFileName)
        Me.Controls.Add(Me.OpenPortButton)
        Me.Controls.Add(Me.COMPortComboBox)
        Me.Controls.Add(Me.TextBox)
        Me.Name = "MainForm"
        Me.Text = "RF430FRL15xH Over-The-Air Programming Utility (using TRF79xx)"
        Me.ResumeLayout(False)
        Me.PerformLayout()

    End Sub
    Friend WithEvents TextBox As System.Windows.Forms.TextBox
    Friend WithEvents COMPortComboBox As System.Windows.Forms.ComboBox
    Friend WithEvents OpenPortButton As System.Windows.Forms.Button
    Friend WithEvents ScriptFileName As System.Windows.Forms.TextBox
    Friend WithEvents ScriptFileLabel As System.Windows.Forms.Label
    Friend WithEvents Label2 As System.Windows.Forms.Label
    Friend WithEvents Label4 As System.Windows.Forms.Label
    Public WithEvents BytesToProgram As System.Windows.Forms.Label
    Public WithEvents BytesProgrammed As System.Windows.Forms.Label
    Friend WithEvents SerialPortStatus As System.Windows.Forms.Label
    Public WithEvents SerialPort As System.IO.Ports.SerialPort
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents Timer2 As System.Windows.Forms.Timer
    Friend WithEvents ProgramButton As System.Windows.Forms.Button
    Friend WithEvents RunScript As System.Windows.Forms.Button
    Friend WithEvents Label1 As System.Windows.Forms.Label
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents VerifyCheckbox As System.Windows.Forms.CheckBox

End Class
