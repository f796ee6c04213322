Public Class ProgramTests

    ' A TI-TXT file: the system control setting at @F857 (when asked for), two lines from @F858 on, a
    ' line at @FC24, then "q" and a section after it that is not read.
    Private Shared Function WriteProgrammingFile(ByVal withSetting As Boolean) As String
        Dim path = IO.Path.GetTempFileName()
        IO.File.WriteAllText(path, If(withSetting, "@F857" & vbCrLf & "5A" & vbCrLf, "") &
                             "@F858" & vbCrLf &
                             "00 11 22 33 44 55 66 77 88 99 AA BB CC DD EE FF" & vbCrLf &
                             "01 02 03 04 05 06 07 08 09 0A 0B 0C 0D 0E 0F 10" & vbCrLf &
                             "@FC24" & vbCrLf &
                             "C0 C1 C2 C3 C4 C5" & vbCrLf &
                             "q" & vbCrLf &
                             "@F900" & vbCrLf &
                             "12 34" & vbCrLf)
        Return path
    End Function

    ' The file's bytes at their offsets from &HF858, &HFF elsewhere up to offset 1943.
    Private Shared Function Image() As Byte()
        Dim bytes = Enumerable.Repeat(CByte(&HFF), 1944).ToArray()
        For i = 0 To 15
            bytes(i) = CByte(i * &H11)
            bytes(16 + i) = CByte(i + 1)
        Next
        For i = 0 To 5
            bytes(972 + i) = CByte(&HC0 + i)
        Next
        Return bytes
    End Function

    Private Shared Function Program(ByVal verify As Boolean) As String
        Return OnForm(Function(form)
                          form.VerifyCheckbox.Checked = verify
                          form.ProgramButton.PerformClick()
                          Return form.TextBox.Text
                      End Function)
    End Function

    <Fact>
    Public Sub ChoosingAFileReadsItsImage()
        Connect("/dev/ttyUSB0")
        ' Clearing HexData keeps bytes from earlier tests from making the comparison pass; the
        ' &HFF filler then has to come from reading the file.
        Array.Clear(MainForm.HexData, 0, MainForm.HexData.Length)
        ' ProgramButton is turned off first, so the later assertion shows that choosing a file
        ' turns it on.
        OnForm(Sub(form) form.ProgramButton.Enabled = False)
        ChooseFile(WriteProgrammingFile(True))
        Assert.Equal(Image(), MainForm.HexData.Take(1944).ToArray())
        ' 978 is the last data offset, 977, plus one.
        Assert.Equal("978", OnForm(Function(form) form.BytesToProgram.Text))
        Assert.True(OnForm(Function(form) form.ProgramButton.Enabled))
        Assert.Contains("File read successfully.", OnForm(Function(form) form.TextBox.Text))
    End Sub

    <Fact>
    Public Sub ProgrammingWithVerifyWritesTheImageAndTheFileSetting()
        Connect("/dev/ttyUSB0")
        ChooseFile(WriteProgrammingFile(True))
        Dim log = Program(True)
        Assert.Contains("Verify succeeded at block: 120", log)
        Assert.Contains("Programming completed successfully", log)

        Dim tag = OnForm(Function(form)
                             Dim read As New List(Of Byte)
                             ' 41 reads of 3 blocks of 8 bytes give 984 bytes, blocks 0 to 122.
                             ' That covers all 978 file bytes, and the 6 bytes after them must
                             ' read as &HFF.
                             For block = 0 To 120 Step 3
                                 Dim chunk(23) As Byte
                                 Assert.Equal(1, CInt(form.programmer.ReadMultipleBlocks(CByte(block), chunk, 3, 8)))
                                 read.AddRange(chunk)
                             Next
                             Return read.ToArray()
                         End Function)
        Assert.Equal(Image().Take(984).ToArray(), tag)
        Assert.Equal(&H5A, CInt(OnForm(Function(form) form.programmer.ReadSystemBlock())))
    End Sub

    <Fact>
    Public Sub WithoutASettingInTheFileTheTagKeepsItsOwn()
        Connect("/dev/ttyUSB0")
        ' A block 255 write starting &H95 stores &H3C as the tag's setting. Programming a file
        ' without "@F857" must leave that value alone.
        OnForm(Sub(form) form.programmer.WriteBlock(255, New Byte() {&H95, &H3C, 0, 0, 0, 0, 0, 0}))
        ChooseFile(WriteProgrammingFile(False))
        Assert.Contains("Programming completed successfully", Program(False))
        Assert.Equal(&H3C, CInt(OnForm(Function(form) form.programmer.ReadSystemBlock())))
    End Sub

    <Fact>
    Public Sub ATagThatRefusesWritesFails()
        Connect("/dev/ttyUSB1")
        ChooseFile(WriteProgrammingFile(True))
        Dim log = Program(False)
        Assert.Contains("Programming did NOT completed successfully", log)
        Assert.DoesNotContain("Program succeeded", log)
    End Sub

End Class
