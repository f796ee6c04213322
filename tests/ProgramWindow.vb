<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The program, started as it starts itself (My.Application.Run) on a thread of its own. The tests
''' reach its window through a control made on that thread, so that every action runs there, where
''' GetLine's timers tick. All tests share the one window, one at a time.
''' </summary>
Public Module ProgramWindow

    Private ReadOnly ProgramThread As New Lazy(Of Control)(AddressOf Start)

    Private Function Start() As Control
        Dim marshal As Control = Nothing
        Dim made As New ManualResetEvent(False)
        Dim program As New Thread(Sub()
                                      marshal = New Control()
                                      marshal.CreateControl()
                                      made.Set()
                                      Global.RF430FRL15xH_OverAirProgrammer.My.MyProject.Application.Run(New String() {})
                                  End Sub)
        program.IsBackground = True
        program.Start()
        made.WaitOne()
        Return marshal
    End Function

    ' The window that the program shows: MainForm's default instance on the program's thread.
    Private Function Window() As MainForm
        Return Global.RF430FRL15xH_OverAirProgrammer.My.MyProject.Forms.MainForm
    End Function

    ' Runs action on the program's thread with the program's window.
    Public Function OnForm(Of T)(ByVal action As Func(Of MainForm, T)) As T
        Return CType(ProgramThread.Value.Invoke(New Func(Of T)(Function() action(Window()))), T)
    End Function

    Public Sub OnForm(ByVal action As Action(Of MainForm))
        OnForm(Function(form)
                   action(form)
                   Return True
               End Function)
    End Sub

    Public Sub Connect(ByVal port As String)
        OnForm(Sub(form)
                   If form.SerialPort.IsOpen Then form.OpenPortButton.PerformClick()
                   form.COMPortComboBox.Text = port
                   form.OpenPortButton.PerformClick()
               End Sub)
    End Sub

    ' Clicks Open File and chooses path in its dialog, as a user does.
    Public Sub ChooseFile(ByVal path As String)
        Dim click = ProgramThread.Value.BeginInvoke(New Action(Sub() Window().RunScript.PerformClick()))
        Dim dialog As Form
        Do
            dialog = OnForm(Function(form) Application.OpenForms.OfType(Of Form)().FirstOrDefault(Function(f) f IsNot form))
        Loop While dialog Is Nothing
        OnForm(Sub(form)
                   dialog.Controls.OfType(Of ComboBox)().Single(Function(c) c.DropDownStyle = ComboBoxStyle.DropDown).Text = path
                   dialog.Controls.OfType(Of Button)().Single(Function(b) b.Text = "Open").PerformClick()
               End Sub)
        ProgramThread.Value.EndInvoke(click)
    End Sub

End Module
