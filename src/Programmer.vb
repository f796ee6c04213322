''' <summary>
''' Commands go to the reader as hex text, two characters per byte, and replies come back as text
''' lines through SerialPortDecode. Init must run before any other member, since the three reference
''' fields are Nothing until then.
''' </summary>
Public Class Programmer

    Public serialPort As SerialPortClass
    Public serialPortInput As SerialPortDecode
    Public input As String
    Public serialPortPipe As IO.Ports.SerialPort
    ''' <summary>
    ''' ProgramDevice fills this before it changes the system block. It is written back at the end
    ''' when the hex file supplies no setting.
    ''' </summary>
    Public SystemControlSettingOriginal As Byte

    'Writes to the single block specified by blocknumber, contents specified by data
    Public Function WriteBlock(ByVal blocknumber As Byte, ByRef data() As Byte) As String
        ' The second byte of every command is the total message length in bytes, itself included.
        ' Here 8 header bytes, the block number, 8 data bytes and 2 trailing zero bytes give 19,
        ' sent as "13". Only data(0) to data(7) are sent.
        Dim send As String
        'Check that serial port is open, i.e. that input var has been initialized
        If serialPortPipe.IsOpen Then
            'Create the message to be sent through the interface
            send = "0113000304180221" & ToHexByte(blocknumber) & ToHexByte(data(0)) & ToHexByte(data(1)) & ToHexByte(data(2)) & ToHexByte(data(3)) & ToHexByte(data(4)) & ToHexByte(data(5)) & ToHexByte(data(6)) & ToHexByte(data(7)) & "0000"
            serialPort.SerialSendString(send)
            ' The first reply line is discarded and only the second is checked against "[00]".
            ' Each GetLine waits up to 1000 ms and gives "" on timeout, which counts as a failure.
            input = serialPortInput.GetLine(1000)
            input = serialPortInput.GetLine(1000)
            If input.CompareTo("[00]") <> 0 Then
                MainForm.SerialPortStatus.ForeColor = Color.Red
                MainForm.SerialPortStatus.Text = "Could not write to the device."
            Else
                MainForm.SerialPortStatus.Text = ""
            End If
        Else
            input = ""
            MessageBox.Show("Please open the serial port before reading or writing blocks.", "Open Serial Port", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If

        ' The reply also stays in the input field. Callers treat exactly "[00]" as success.
        Return input
    End Function

    'Writes to NumberBlocks number of blocks, starting at blocknumber, NumberBlocks is in the block unit (8 bytes) BlockSize is in bytes (quanta)
    Public Function WriteMultipleBlocks(ByVal blocknumber As Byte, ByRef data() As Byte, ByVal NumberBlocks As Byte, ByVal BlockSize As Byte) As String
        Dim Send As String
        Dim Runner As Byte

        'Check that serial port is open, i.e. that input var has been initialized
        If serialPortPipe.IsOpen Then

            'Create the message to be sent through the interface
            Send = "01"
            ' The length is 12 fixed bytes plus the payload. For example, 3 blocks of 8 bytes give
            ' 12 + 24 = 36, sent as "24". The total must fit in the Byte that ToHexByte takes.
            Send = Send & ToHexByte(12 + NumberBlocks * BlockSize)
            Send = Send & "000304180224" & ToHexByte(blocknumber)
            ' The count goes out as NumberBlocks - 1, so NumberBlocks must be at least 1. Three
            ' blocks are sent as "02".
            Send = Send & ToHexByte(NumberBlocks - 1)

            ' data must hold at least NumberBlocks * BlockSize bytes, which are sent in order.
            For Runner = 0 To NumberBlocks * BlockSize - 1
                Send = Send & ToHexByte(data(Runner))
            Next

            Send = Send & "0000"

            serialPort.SerialSendString(Send)
            input = serialPortInput.GetLine(1000)
            input = serialPortInput.GetLine(1000)
            If input.CompareTo("[00]") <> 0 Then
                MainForm.SerialPortStatus.ForeColor = Color.Red
                MainForm.SerialPortStatus.Text = "Could not write to the device."
            Else
                MainForm.SerialPortStatus.Text = ""
            End If
        Else
            input = ""
            MessageBox.Show("Please open the serial port before reading or writing blocks.", "Open Serial Port", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If

        Return input

    End Function

    'Writes to NumberBlocks number of blocks, starting at blocknumber, NumberBlocks is in the block unit (8 bytes) BlockSize is in bytes (quanta)
    Public Function WriteMultipleBlocksRAM(ByVal blocknumber As Integer, ByRef data() As Byte, ByVal NumberBlocks As Byte, ByVal BlockSize As Byte) As String
        Dim Send As String
        Dim Runner As Byte

        'Check that serial port is open, i.e. that input var has been initialized
        If serialPortPipe.IsOpen Then

            'Create the message to be sent through the interface
            Send = "01"
            ' This is two more than in WriteMultipleBlocks: the fixed part has one extra byte and
            ' the block number takes two. For example, 3 blocks of 8 give 14 + 24 = 38, sent as
            ' "26".
            Send = Send & ToHexByte(14 + NumberBlocks * BlockSize)
            ' The low byte goes first, so 1537 (&H601) is sent as "01" then "06".
            Send = Send & "0003041802C407" & ToHexByte(blocknumber And 255) & ToHexByte((blocknumber >> 8) And 255)
            Send = Send & ToHexByte(NumberBlocks - 1)

            For Runner = 0 To NumberBlocks * BlockSize - 1
                Send = Send & ToHexByte(data(Runner))
            Next

            Send = Send & "0000"

            serialPort.SerialSendString(Send)
            input = serialPortInput.GetLine(1000)
            input = serialPortInput.GetLine(1000)
            If input.CompareTo("[00]") <> 0 Then
                MainForm.SerialPortStatus.ForeColor = Color.Red
                MainForm.SerialPortStatus.Text = "Could not write to the device."
            Else
                MainForm.SerialPortStatus.Text = ""
            End If
        Else
            input = ""
            MessageBox.Show("Please open the serial port before reading or writing blocks.", "Open Serial Port", MessageBoxButtons.OK, MessageBoxIcon.Information)
        End If

        Return input

    End Function
    'Read the system block, and return the most significant bits of it
    Public Function ReadSystemBlock() As Byte

        ' This returns 0 both on a failed read and on a closed port, so the caller cannot tell
        ' either from a stored 0.
        Dim ReadData As Byte = 1
        Dim send As String

        If serialPortPipe.IsOpen Then
            ' This is an 11-byte request (length "0B") for block &HFF, the same block that
            ' ProgramDevice writes the setting to.
            send = "010B000304180220FF0000"
            serialPort.SerialSendString(send)

            ' Lines reading "Request mode." are skipped. A timeout yields "", which ends the loop
            ' and fails the length check.
            Do
                input = serialPortInput.GetLine(1000)
            Loop While input.CompareTo("Request mode.") = 0

            ' Only characters 3 and 4 are used, the first byte after a three-character prefix.
            ' Replies shorter than 12 characters count as a failed read.
            If input.Length >= 12 Then
                'Format of return string is "@fafb8x" where 8x is the system control setting. Now input is just "8x" now try to place that in var data by trimming input
                'to a hex value
                input = input.Substring(3, 2)
                ReadData = Val("&H" + input)

            Else
                MainForm.SerialPortStatus.ForeColor = Color.Red
                MainForm.SerialPortStatus.Text = "Could not read from device."
                ReadData = 0
            End If

        Else
            MainForm.SerialPortStatus.ForeColor = Color.Red
            MainForm.SerialPortStatus.Text = "Could not read from device."
            ReadData = 0
        End If

        Return ReadData

    End Function

    'Reads NumberBlocks number of blocks starting at blocknumber, BlockSize is in bytes (quanta)
    Public Function ReadMultipleBlocks(ByVal blocknumber As Byte, ByRef data() As Byte, ByVal NumberBlocks As Byte, ByVal BlockSize As Byte) As Byte

        ' This returns 1 on success and 0 on failure, unlike the write functions, which return the
        ' reply text.
        Dim ReadData As Byte = 1
        Dim send As String
        Dim Runner As Integer

        If serialPortPipe.IsOpen Then
            'Compose message to be sent through serial port
            send = "010C"
            ' This is a 12-byte request (length "0C"): the header, the first block, and the count
            ' as NumberBlocks - 1.
            send = send & "000304180223" & ToHexByte(blocknumber)
            send = send & ToHexByte(NumberBlocks - 1)
            send = send & "0000"
            serialPort.SerialSendString(send)

            'Wait for the reply to the request
            Do
                input = serialPortInput.GetLine(1000)
            Loop While input.CompareTo("Request mode.") = 0

            If input.Length >= NumberBlocks * BlockSize * 2 + 4 Then
                For Runner = 0 To NumberBlocks * BlockSize - 1
                    ' Byte k comes from reply characters 3 + 2k and 4 + 2k. For 3 blocks of 8, the
                    ' 24 bytes span characters 3 to 50, and data must hold all of them.
                    data(Runner) = Val("&H" + input.Substring(3 + Runner * 2, 2))
                Next
                ReadData = 1
            Else
                MainForm.SerialPortStatus.ForeColor = Color.Red
                MainForm.SerialPortStatus.Text = "Could not read from device."
                ReadData = 0
            End If
        Else
            MainForm.SerialPortStatus.ForeColor = Color.Red
            MainForm.SerialPortStatus.Text = "Could not read from device."
            ReadData = 0
        End If

        Return ReadData
    End Function

    'Initializes the programmer with reference to the serial port class, the serial port input class and the serial port itself
    Public Sub Init(ByRef serialPortRef As SerialPortClass, ByRef serialPortInputClass As SerialPortDecode, ByRef serPort As System.IO.Ports.SerialPort)
        serialPort = serialPortRef
        serialPortInput = serialPortInputClass
        serialPortPipe = serPort
    End Sub

    'Quick function to turn a byte into a two-digit Hex string
    Public Function ToHexByte(ByVal data As Byte) As String
        Dim result As String
        result = Hex(data)
        ' Hex gives uppercase digits without a leading zero: 10 becomes "A", padded here to "0A".
        ' Every command field relies on exactly two characters per byte.
        If result.Length = 1 Then
            result = "0" & result
        End If
        Return result
    End Function

    ''' <summary>
    ''' The order is: save the system setting, write the system block, zero RAM block 236, load
    ''' WrittenData into RAM, write the image 24 bytes at a time, then write the system block again.
    ''' Every early False return skips that last system block write.
    ''' </summary>
    Public Function ProgramDevice(ByVal LastAddress As Integer, ByVal FirstAddress As Integer, ByVal SystemControlSet As Boolean, ByVal SystemControlSetting As Byte) As Boolean
        Dim CurrentBlock As Integer = 0                         'Which block is being written to right now?
        Dim CurrentAddress As Integer = 0                       'What address is being written to right now?
        ' Elements start at 0, so bytes 2 to 7 of the first system block write are 0.
        Dim BlockData(0 To 28) As Byte                          'Array to hold block data
        Dim i As Integer
        Dim ErrorCode As String
        Dim Block0Pending As Byte
        Dim ReadData(0 To 28) As Byte                           'Array to hold read-back data
        Dim j As Integer
        ' These 96 bytes go to RAM as four writes of 3 blocks × 8 bytes.
        Dim WrittenData(0 To 95) As Byte                         'The data that's going to be written into memory
        Dim RAMEnableBit As Byte                                'if it equals 0, then RAM is enabled for programming if it equals 1, then you can't write to RAM

        'This is the data that should get written to memory
        WrittenData(0) = &H0
        WrittenData(1) = &H0
        WrittenData(2) = &H0
        WrittenData(3) = &H0
        WrittenData(4) = &H2E
        WrittenData(5) = &H5E
        WrittenData(6) = &H2A
        WrittenData(7) = &H56
        WrittenData(8) = &H2E
        WrittenData(9) = &H5E
        WrittenData(10) = &H8
        WrittenData(11) = &H5C
        WrittenData(12) = &H2E
        WrittenData(13) = &H5C
        WrittenData(14) = &H3A
        WrittenData(15) = &H50
        WrittenData(16) = &H62
        WrittenData(17) = &H5B
        WrittenData(18) = &HF4
        WrittenData(19) = &H51
        WrittenData(20) = &HB6
        WrittenData(21) = &H52
        WrittenData(22) = &H6A
        WrittenData(23) = &H4D
        WrittenData(24) = &HC0
        WrittenData(25) = &H57
        WrittenData(26) = &HF8
        WrittenData(27) = &H56
        WrittenData(28) = &H3A
        WrittenData(29) = &H4C
        WrittenData(30) = &H34
        WrittenData(31) = &H5B
        WrittenData(32) = &HAC
        WrittenData(33) = &H5C
        WrittenData(34) = &H4
        WrittenData(35) = &H5B
        WrittenData(36) = &H20
        WrittenData(37) = &H59
        WrittenData(38) = &H52
        WrittenData(39) = &H5C
        WrittenData(40) = &H1E
        WrittenData(41) = &H51
        WrittenData(42) = &H72
        WrittenData(43) = &H59
        WrittenData(44) = &H90
        WrittenData(45) = &H5B
        WrittenData(46) = &H2E
        WrittenData(47) = &H5E
        WrittenData(48) = &H74
        WrittenData(49) = &H4F
        WrittenData(50) = &H4A
        WrittenData(51) = &H5E
        WrittenData(52) = &H4A
        WrittenData(53) = &H5E
        WrittenData(54) = &HD2
        WrittenData(55) = &H5D
        WrittenData(56) = &H32
        WrittenData(57) = &H5E
        WrittenData(58) = &H4C
        WrittenData(59) = &H5A
        WrittenData(60) = &H90
        WrittenData(61) = &H45
        WrittenData(62) = &H22
        WrittenData(63) = &H58
        WrittenData(64) = &H76
        WrittenData(65) = &H5C
        WrittenData(66) = &H92
        WrittenData(67) = &H56
        WrittenData(68) = &H2C
        WrittenData(69) = &H5D
        WrittenData(70) = &H5E
        WrittenData(71) = &H57
        WrittenData(72) = &H0
        WrittenData(73) = &H4B
        WrittenData(74) = &H76
        WrittenData(75) = &H53
        WrittenData(76) = &H90
        WrittenData(77) = &H5A
        WrittenData(78) = &H2C
        WrittenData(79) = &H54
        WrittenData(80) = &HBE
        WrittenData(81) = &H55
        WrittenData(82) = &HCE
        WrittenData(83) = &H58
        WrittenData(84) = &HF6
        WrittenData(85) = &H4F
        WrittenData(86) = &H2E
        WrittenData(87) = &H5E
        WrittenData(88) = &H2E
        WrittenData(89) = &H5E
        WrittenData(90) = &H0
        WrittenData(91) = &H0
        WrittenData(92) = &H0
        WrittenData(93) = &H0
        WrittenData(94) = &H0
        WrittenData(95) = &H0

        'First remember the original system control setting so that it can be rewritten after programming is complete. Have to read the block (in order for 
        'the serial decode SM to interpret the incoming serial data - sort of a dummy read. The var returned (the setting) is saved in SystemControlSettingOriginal. 
        'Later, this original setting is written back to the system block.
        SystemControlSettingOriginal = ReadSystemBlock()

        'Once this byte gets made, the device boots rather than enters the programmer app.
        BlockData(0) = &H95
        ' Every write to block 255 here uses this layout: &H95 first, then the setting byte.
        BlockData(1) = &HFF                                             'Sets RAM (address 1C00 to 1DFF) to be write-protected until reset
        'Write the system control register (block 1791)
        WriteBlock(255, BlockData)

        'This writes RAM block 1, values '0' were chosen arbitrarily.
        RAMEnableBit = 255                  'Enable writing to RAM with this variable
        For i = 0 To 7
            BlockData(i) = &H0
        Next
        WriteBlock(236, BlockData)

        'Write the data to RAM, 3 blocks at a time
        For i = 0 To 3
            For j = 0 To 23
                BlockData(j) = WrittenData(i * 24 + j)
            Next
            ' RAM blocks step by 3 (1537, 1540, 1543, 1546) and carry WrittenData bytes 0–23,
            ' 24–47, 48–71 and 72–95.
            WriteMultipleBlocksRAM(1537 + (i * 3), BlockData, 3, 8)
        Next

        'Block0Pending marks that block 0 still has to be programmed.
        Block0Pending = 1

        'Program SLA blocks
        While (CurrentAddress <= LastAddress)
            j = 0
            If RAMEnableBit And 1 Then
                'write to blocks 0 thru 1 (in SLA memory) there are 3 & 1/4 blocks in this range
                For i = CurrentAddress To CurrentAddress + 23
                    ' CurrentBlock stays equal to CurrentAddress / 8 because they step by 3 and 24
                    ' together, so address 960 is block 120. The last pass reads up to 23 bytes
                    ' past LastAddress, and RunScript fills HexData with &HFF up to index 1943.
                    BlockData(j) = MainForm.HexData(i)
                    j = j + 1
                Next
                'Attempt 4 times to write
                For i = 0 To 3
                    ' CurrentBlock is passed as a Byte. With LastAddress at most 1943, the highest
                    ' start address is 1920, which is block 240.
                    ErrorCode = WriteMultipleBlocks(CurrentBlock, BlockData, 3, 8)
                    'If error code corresponds to a good programming, then no need to try to program any more blocks
                    If (ErrorCode.CompareTo("[00]") = 0) Then
                        MainForm.PrintToLogFile("Program succeeded at block: " & CurrentBlock.ToString)
                        Exit For
                    End If
                    'At this point, the SM would have tried 4 times to program the block. If ErrorCode still is not good, return failure.
                    If i = 3 Then
                        ' Returning here leaves the system block at &H95, &HFF as written at the
                        ' start.
                        Return False
                    End If
                Next

                'Verify that all data was written
                If MainForm.VerifyCheckbox.Checked Then
                    For i = 0 To 3
                        ' Read-back gets the same four tries, and a fourth failure returns False.
                        ErrorCode = ReadMultipleBlocks(CurrentBlock, ReadData, 3, 8)
                        'If error code corresponds to a good programming, then no need to try to program any more blocks
                        If ErrorCode = 1 Then
                            Exit For
                        End If
                        'At this point, the SM would have tried 4 times to program the block. If ErrorCode still is not good, return failure.
                        If i = 3 Then
                            Return False
                        End If
                    Next
                    'Compare write to read data
                    For i = 0 To 23
                        If BlockData(i) <> ReadData(i) Then
                            ' A mismatch in the chunk at block 0 (blocks 0 to 2) is only logged
                            ' and programming goes on. Anywhere else, it stops with False.
                            If CurrentBlock <> 0 Then
                                MainForm.PrintToLogFile("Verify Error.")
                                MainForm.SerialPortStatus.ForeColor = Color.Red
                                MainForm.SerialPortStatus.Text = "Verify Error."
                                Return False
                            Else
                                MainForm.PrintToLogFile("Block 0 is not verified (parts unwritable).")
                            End If
                        End If
                    Next
                    MainForm.PrintToLogFile("Verify succeeded at block: " & CurrentBlock.ToString)
                End If
                CurrentBlock = CurrentBlock + 3
                CurrentAddress = CurrentAddress + 24
                MainForm.BytesProgrammed.Text = CurrentAddress.ToString
            Else
                'write to block 2 thru 127 (in SLA memory) there are 41 & 1/4 blocks in this range
                If (CurrentAddress >= &H3CC) And (Block0Pending = 1) Then
                    Dim system_register As Byte
                    'Write the serial number back to the beginning of the memory map. Serial number goes in after the mass erase
                    'Read the system register to get the current register value (serial number can't be written to 0x3CE, 0x3CF in the block)
                    system_register = ReadSystemBlock()
                    BlockData(0) = &H95
                    system_register = system_register And &HFD          'This clears the block 0 erase bit, i.e. sets block 0 to
                    BlockData(1) = system_register                                  'be write accessible.
                    'Write the system control register (block 1791)
                    WriteBlock(255, BlockData)
                    'Continue with the mass erase of block 0 only.
                    CurrentAddress = &H3CC                                 'First address of block 2
                    'Now program only block 0.
                    CurrentBlock = 0
                    Block0Pending = 0
                End If

                For i = CurrentAddress To CurrentAddress + 11
                    BlockData(j) = MainForm.HexData(i)
                    j = j + 1
                Next
                'Attempt 4 times to write
                For i = 0 To 3
                    ErrorCode = WriteMultipleBlocks(CurrentBlock, BlockData, 3, 4)
                    'If error code corresponds to a good programming, then no need to try to program any more blocks
                    If (ErrorCode.CompareTo("[00]") = 0) Then
                        MainForm.PrintToLogFile("Program succeeded at block: " & CurrentBlock.ToString)
                        Exit For
                    End If
                    'At this point, the SM would have tried 4 times to program the block. If ErrorCode still is not good, return failure.
                    If (i = 3) Then
                        Return False
                    End If
                Next

                'Verify that all data was written
                If MainForm.VerifyCheckbox.Checked Then
                    For i = 0 To 3
                        ErrorCode = ReadMultipleBlocks(CurrentBlock, ReadData, 3, 4)
                        'If error code corresponds to a good programming, then no need to try to program any more blocks
                        If ErrorCode = 1 Then
                            Exit For
                        End If
                        'At this point, the SM would have tried 4 times to program the block. If ErrorCode still is not good, return failure.
                        If i = 3 Then
                            Return False
                        End If
                    Next
                    'Compare write to read data
                    If Not BlockData.Take(12).SequenceEqual(ReadData.Take(12)) Then
                        If CurrentBlock <> 0 Then
                            MainForm.PrintToLogFile("Verify Error.")
                            MainForm.SerialPortStatus.ForeColor = Color.Red
                            MainForm.SerialPortStatus.Text = "Verify Error."
                        Else
                            MainForm.PrintToLogFile("Block 0 is not verified (parts unwritable).")
                        End If
                    Else
                        MainForm.PrintToLogFile("Verify succeeded at block: " & CurrentBlock.ToString)
                    End If
                End If
                CurrentBlock = CurrentBlock + 3
                CurrentAddress = CurrentAddress + 12
                MainForm.BytesProgrammed.Text = CurrentAddress.ToString
            End If
        End While

        'We must now program the system register back to default or to an individual custumer favorable setting if this option was selected
        'System setting chosen to be favored by the custumer
        If SystemControlSet Then
            BlockData(0) = &H95
            ' RunScript sets SystemControlSet and this value from the byte at @F857 in the hex
            ' file.
            BlockData(1) = SystemControlSetting                         'Sets RAM (address 1C00 to 1DFF) back to the value requested, about bus faults, interrupt vectors and configuration access (callibration i.e.)
            'Write the system control register (block 1791)
            WriteBlock(255, BlockData)
        Else
            'System setting needs to be the same as before the entrance in the programmer
            BlockData(0) = &H95
            ' This is 0 if the read at the start failed.
            BlockData(1) = SystemControlSettingOriginal
            WriteBlock(255, BlockData)
        End If

        ' True is reached only after every chunk up to LastAddress was written, and read back when
        ' the checkbox is ticked.
        Return True

    End Function

End Class
