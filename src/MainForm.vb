' Connects to a board over the form's serial port and passes a chosen script file to the
' programmer object. On load the form lists the ports and creates the decoder, serial wrapper, hex
' reader and programmer, then gives the programmer the same decoder and port the form uses.
' Incoming bytes go one at a time into the decoder, either from the DataReceived event or, under
' Mono, from Timer2. The open-port handshake then reads reply lines back out of that decoder. Two
' tick handlers count down delay values while each one's state flag is 1.
Imports System.IO.Ports
Imports System.Timers

Public Class MainForm

    Public input As SerialPortDecode
    Public serPort As SerialPortClass
    Public hexReader As HexFileReader
    Public programmer As Programmer
    ''' <summary>
    ''' Shared, so one 1984-byte buffer (indices 0 to 1983) serves every instance of the form.
    ''' </summary>
    Public Shared HexData(1983) As Byte

    'Delay Timer Variables for RF430FRL15xH Over The Air Programming
    Public DelayTimer As Long
    'State 0 = disabled, 1 = waiting
    Public DelayTimerState As Integer
    'Delay Timer Variables for RF430FRL15xH Over The Air Programming
    Public DelayTimer2 As Integer
    'State 0 = disabled, 1 = waiting
    Public DelayTimerState2 As Integer

    'Function that takes in a string and prints it to the log file
    Dim filename As String = "No File.txt"
    ''' <summary>
    ''' The text plus a line break is appended to the form's TextBox.
    ''' </summary>
    Sub PrintToLogFile(ByVal str As String)
        TextBox.AppendText(str & vbCrLf)
    End Sub

    Private Sub MainForm_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) _
     Handles MyBase.Load
        For Each sp As String In My.Computer.Ports.SerialPortNames
            COMPortComboBox.Items.Add(sp)
        Next
        ' The "Auto Connect" entry is added only when at least one port exists, so an empty
        ' machine shows an empty list.
        If COMPortComboBox.Items.Count > 0 Then
            COMPortComboBox.Items.Add("Auto Connect")
        End If
        hexReader = New HexFileReader
        input = New SerialPortDecode
        serPort = New SerialPortClass
        programmer = New Programmer
        Timer1.Enabled = True

        input.Init()
        ' Called after input.Init, so the programmer gets a decoder that is already set up and
        ' reads the same byte stream this form feeds.
        programmer.Init(serPort, input, SerialPort)

    End Sub

    Private Sub SerialPort_DataReceived(ByVal sender As System.Object, ByVal e As System.IO.Ports.SerialDataReceivedEventArgs) Handles SerialPort.DataReceived
        Dim rawData As Byte
        ' Every waiting byte is drained on each call. The event argument is never read, which lets
        ' Timer2 call this with Nothing.
        While SerialPort.BytesToRead > 0
            rawData = SerialPort.ReadByte
            input.CharacterReceived(rawData)
        End While
    End Sub

    Private Sub OpenPortButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles OpenPortButton.Click

        If SerialPort.IsOpen = False Then
            For Each sp As String In My.Computer.Ports.SerialPortNames
                ' With "Auto Connect", each listed port is tried in turn until the handshake
                ' succeeds. Otherwise the selected name replaces sp on every pass.
                If COMPortComboBox.Text.Equals("Auto Connect") Then
                Else
                    sp = COMPortComboBox.Text
                End If
                Try
                    SerialPort.BaudRate = 115200
                    PrintToLogFile("Opening port " & sp)
                    SerialPort.PortName = sp
                    SerialPort.Open()
                    serPort.SerialSendString("0108000304FF0000")
                    Dim lineIn As String
                    lineIn = input.GetLine(100)
                    ' The banner must match exactly, including its trailing space. Any other
                    ' reply, or an empty line after the wait, counts as failure.
                    If lineIn.CompareTo("TRF7970A EVM ") = 0 Then
                        ' These reads pull the remaining reply lines out of the decoder, so later
                        ' GetLine calls see only answers to later commands.
                        lineIn = input.GetLine(100)
                        serPort.SerialSendString("0108000304FF0000")
                        lineIn = input.GetLine(100)
                        lineIn = input.GetLine(100)
                        lineIn = input.GetLine(100)
                        lineIn = input.GetLine(100)
                        lineIn = input.GetLine(100)
                        OpenPortButton.ForeColor = Color.Black
                        SerialPortStatus.Text = "Connected on " & sp
                        SerialPortStatus.ForeColor = Color.Black
                        OpenPortButton.Text = "Connected to TRF7970AEVM"
                        PrintToLogFile("Connected on serial port: " & sp)
                        RunScript.Enabled = True
                        ScriptFileName.Enabled = True
                        serPort.SerialSendString("010C00030410002101020000")
                        ' These commands wait up to 1000 instead of 100 for their replies.
                        lineIn = input.GetLine(1000)
                        input.GetLine(100)
                        serPort.SerialSendString("0109000304F0000000")
                        lineIn = input.GetLine(1000)
                        serPort.SerialSendString("0109000304F1FF0000")
                        lineIn = input.GetLine(1000)
                        Exit For
                    Else
                        ' On a mismatch, the script and program controls are disabled and the port
                        ' is closed before the loop tries the next name.
                        RunScript.Enabled = False
                        ScriptFileName.Enabled = False
                        ProgramButton.Enabled = False
                        lineIn = input.GetLine(100)
                        SerialPort.Close()
                    End If
                Catch ex As Exception
                    PrintToLogFile("Exception in opening serial port: " & ex.Message)
                    SerialPort.Close()
                End Try
            Next
        Else
            ' The button toggles, so a second click while connected closes the port.
            SerialPort.Close()
            SerialPortStatus.Text = "."
            OpenPortButton.Text = "Open Serial Port To TRF7970AEVM"
            SerialPortStatus.ForeColor = Color.Red
            OpenPortButton.ForeColor = Color.Red
            PrintToLogFile("Closing port " & SerialPort.PortName)
        End If
    End Sub

    ''' <summary>
    ''' DelayTimer drops by 50 per tick while the state is 1. Starting at 120 it goes 70, 20, -30,
    ''' and the fourth tick sets the state to 0.
    ''' </summary>
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        If (DelayTimerState = 1) Then
            If DelayTimer <= 0 Then
                DelayTimerState = 0
            Else
                DelayTimer = DelayTimer - 50
            End If
        End If
    End Sub

    ''' <summary>
    ''' Handles both the RunScript and ScriptFileName clicks. It returns the previous filename,
    ''' initially "No File.txt", when the dialog is cancelled.
    ''' </summary>
    Private Function ScriptFileName_Click(ByVal sender As Object, ByVal e As EventArgs) Handles RunScript.Click, ScriptFileName.Click
        Dim openFileDialog1 As OpenFileDialog = New OpenFileDialog()
        Dim systemControlSet As Boolean
        Dim systemControlSetting As Byte
        openFileDialog1.InitialDirectory = "c:\"
        openFileDialog1.Filter = "txt files (*.txt)|*.txt|All files (*.*)|*.*"
        ' Index 2 preselects the "All files" filter.
        openFileDialog1.FilterIndex = 2
        openFileDialog1.RestoreDirectory = True

        If openFileDialog1.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
            Try
                filename = openFileDialog1.FileName
                ScriptFileName.Text = filename
                BytesProgrammed.Text = 0
                BytesToProgram.Text = 0
                ProgramButton.Enabled = True
            Catch ex As Exception
                MessageBox.Show("Cannot read file from disk. Original error: " & ex.Message)
            Finally
            End Try
            ' The script is run once on selection. The control flags it is given are locals and
            ' are dropped afterwards.
            hexReader.RunScript(ScriptFileName.Text, systemControlSet, systemControlSetting)
        End If
        ScriptFileName_Click = filename
    End Function

    ''' <summary>
    ''' Same countdown as Timer1 but in steps of 10. For example, 25 goes 15, 5, -5, and the fourth
    ''' tick clears the state.
    ''' </summary>
    Private Sub Timer2_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer2.Tick
        If (DelayTimerState2 = 1) Then
            If DelayTimer2 <= 0 Then
                DelayTimerState2 = 0
            Else
                DelayTimer2 = DelayTimer2 - 10
            End If
        End If
        ' Mono never raises SerialPort.DataReceived: the bytes waiting on the port are handed on here.
        If Type.GetType("Mono.Runtime") IsNot Nothing AndAlso SerialPort.IsOpen Then SerialPort_DataReceived(SerialPort, Nothing)
    End Sub

    Private Sub ProgramButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ProgramButton.Click
        Dim systemControlSet As Boolean
        Dim systemControlSetting As Byte
        ' The script is run again here, so the addresses and flags used reflect the file as it is
        ' when Program is pressed. The locals start as False and 0.
        hexReader.RunScript(ScriptFileName.Text, systemControlSet, systemControlSetting)
        'Clear the log file
        TextBox.Clear()
        ' LastAddress is passed before FirstAddress. The log line reports only the Boolean result.
        If programmer.ProgramDevice(hexReader.LastAddress, hexReader.FirstAddress, systemControlSet, systemControlSetting) Then
            PrintToLogFile("Programming completed successfully")
        Else
            PrintToLogFile("Programming did NOT completed successfully")
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the port list with the same rule as the load handler.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        COMPortComboBox.Items.Clear()
        For Each sp As String In My.Computer.Ports.SerialPortNames
            COMPortComboBox.Items.Add(sp)
        Next
        If COMPortComboBox.Items.Count > 0 Then
            COMPortComboBox.Items.Add("Auto Connect")
        End If
    End Sub

    Private Sub MainForm_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles MyBase.FormClosing
        ' Releases the port when the window closes.
        SerialPort.Close()
    End Sub

End Class
