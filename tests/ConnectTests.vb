''' <summary>
''' Checks the connection side of the shared program window: the port list (serial port names, then
''' "Auto Connect"), its refresh by Button1, opening and closing a port with OpenPortButton, and
''' that ports where no EVM answers end up closed. Every step runs on the program's thread through
''' OnForm, and Connect first closes any port the previous test left open.
''' </summary>
Public Class ConnectTests

    Private Shared Function PortsThenAutoConnect() As String()
        Return IO.Ports.SerialPort.GetPortNames().Concat({"Auto Connect"}).ToArray()
    End Function

    Private Shared Function Listed() As String()
        Return OnForm(Function(form) form.COMPortComboBox.Items.Cast(Of String)().ToArray())
    End Function

    <Fact>
    Public Sub StartListsTheSerialPortsThenAutoConnect()
        Assert.Equal("RF430FRL15xH Over-The-Air Programming Utility (using TRF79xx)", OnForm(Function(form) form.Text))
        Assert.Equal(PortsThenAutoConnect(), Listed())
    End Sub

    <Fact>
    Public Sub RefreshListsThePortsAgain()
        Dim atStart = Listed()
        OnForm(Sub(form)
                   ' The stale "/dev/gone" entry makes the later assertion pass only if Button1
                   ' rebuilds the list rather than appending to it.
                   form.COMPortComboBox.Items.Clear()
                   form.COMPortComboBox.Items.Add("/dev/gone")
                   form.Button1.PerformClick()
               End Sub)
        Dim refreshed = Listed()
        ' The list that MainForm_Load made goes back, for the start test.
        OnForm(Sub(form)
                   form.COMPortComboBox.Items.Clear()
                   form.COMPortComboBox.Items.AddRange(atStart)
               End Sub)
        ' Asserting only after the restore keeps the shared list intact even when this check
        ' fails.
        Assert.Equal(PortsThenAutoConnect(), refreshed)
    End Sub

    <Fact>
    Public Sub ConnectsToTheEvmAndEnablesOpenFile()
        Connect("/dev/ttyUSB0")
        Assert.Equal("Connected on /dev/ttyUSB0", OnForm(Function(form) form.SerialPortStatus.Text))
        Assert.True(OnForm(Function(form) form.SerialPort.IsOpen AndAlso form.RunScript.Enabled))
    End Sub

    <Fact>
    Public Sub SecondClickDisconnects()
        Connect("/dev/ttyUSB0")
        OnForm(Sub(form) form.OpenPortButton.PerformClick())
        Assert.False(OnForm(Function(form) form.SerialPort.IsOpen))
        ' A disconnected port shows "." in red.
        Assert.Equal(".", OnForm(Function(form) form.SerialPortStatus.Text))
        Assert.Equal(Color.Red, OnForm(Function(form) form.SerialPortStatus.ForeColor))
        ' Nothing can be sent once the port is closed.
        Assert.False(OnForm(Function(form) form.serPort.SerialSendString("0108000304FF0000")))
    End Sub

    <Fact>
    Public Sub PortsWhereNoEvmAnswersAreClosedAgain()
        ' ProgramButton is switched on first, so the next assertion shows that a failed connect
        ' turns it off again.
        OnForm(Sub(form) form.ProgramButton.Enabled = True)
        Connect("/dev/ttyUSB2")
        Assert.False(OnForm(Function(form) form.SerialPort.IsOpen OrElse form.RunScript.Enabled OrElse form.ProgramButton.Enabled))

        ' For this port the open itself is expected to throw, and the form logs the exception in
        ' TextBox instead of raising it.
        Connect("/dev/ttyUSB9")
        Assert.False(OnForm(Function(form) form.SerialPort.IsOpen))
        Assert.Contains("Exception in opening serial port: ", OnForm(Function(form) form.TextBox.Text))
    End Sub

End Class
