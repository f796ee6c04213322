Public Class HexFileReader

    Private file As System.IO.StreamReader           'The variable for the file being read
    Public LastAddress As Integer               'This variable holds the last address used
    Public FirstAddress As Integer = 0          'This variable holds the first address used

    'True version: Runs the hexfile
    Public Function RunScript(ByRef hexfile As String, ByRef SystemControlSet As Boolean, ByRef SystemControlSetting As Byte) As Integer
        Dim Address As Integer = 0
        Dim buf(0 To 4) As Char
        Dim NextChar As Integer
        Dim Data As Byte
        Dim i As Integer
        Dim AddressString As String
        'Lauch file with StreamReader object
        file = My.Computer.FileSystem.OpenTextFileReader(hexfile)
        ' 1943 is &H797, the highest offset stored below, so every byte the file does not set
        ' reads as &HFF.
        For i = 0 To 1943
            MainForm.HexData(i) = &HFF             'This is to reset the hex data to ff
        Next
        MainForm.BytesProgrammed.ForeColor = Color.Black
        While file.Peek() >= 0
            NextChar = file.Peek()           'Read first element in string
            Select Case Convert.ToChar(NextChar)
                Case "@"
                    file.Read(buf, 0, 1)            'Discard @ from buffer
                    file.Read(buf, 0, 4)            'Read address
                    AddressString = New String(buf, 0, 4)
                    ' Addresses must be exactly four hex digits. From &HF858 up they become
                    ' HexData offsets, so @FC24 becomes &H3CC (972).
                    Address = Convert.ToInt32(AddressString, 16)
                    ' The data byte after @F857 goes to SystemControlSetting, not to HexData.
                    If Address = &HF857 Then
                        SystemControlSet = True
                    ElseIf Address < &HF858 Then
                        ' Address keeps the raw value, so the bytes that follow are stored only if
                        ' it is at most &H797.
                        Continue While
                    Else
                        Address = Address - &HF858
                        ' FirstAddress is set only while it is 0, so it keeps &HF858 across later
                        ' calls. It stays 0 if no section starts at &HF858 or above.
                        If FirstAddress = 0 Then
                            FirstAddress = &HF858
                        End If
                    End If
                Case "q"
                    Exit While                      'if the file that is opened has "q" inside, exit the loop
                ' Only uppercase hex digits start a byte. Lowercase digits fall to Case Else and
                ' are discarded one by one.
                Case "A"c To "F"c, "0"c To "9"c
                    file.Read(buf, 0, 2)            'read one byte
                    AddressString = New String(buf, 0, 2)
                    Data = Convert.ToInt32(AddressString, 16)
                    If Address = &HF857 Then
                        SystemControlSetting = Data 'Store the system control setting to use when writing it to the device's system control register later
                        ' Further bytes in the same section then land from offset 0.
                        Address = 0
                    ElseIf Address <= &H797 Then
                        MainForm.HexData(Address) = Data
                        Address = Address + 1
                    End If

                Case Else                           'it should be case " " or cr or lf which do not matter
                    file.Read(buf, 0, 1)            'discard the character from the buffer
            End Select
        End While        'Exit the loop when end of file is reached

        MainForm.PrintToLogFile("File read successfully.")
        ' Address is one past the last byte stored, so bytes stored at 0 to &H3CB give a
        ' LastAddress of &H3CB.
        LastAddress = Address - 1                       'this is the total address used by the Hex file
        MainForm.BytesToProgram.Text = Address          'displays on screen how many bytes need to be programmed and that is the total address as it starts at 0
        file.Close()
        Return FirstAddress

    End Function
End Class
