' Stand-in for the TRF7970A EVM reader with an RF430FRL15xH tag in its field, for machines without
' the device. It reads the programmer's command stream (hex text, two characters a byte: 01, the
' command's length in bytes, then the rest) on standard input, which socat joins to a
' pseudo-terminal, and answers on standard output with lines that end in CR LF. The tag keeps its
' blocks in memory. Started with --refuse-writes, the tag answers every write with an error.
Module Program

    Private ReadOnly Blocks As New Dictionary(Of Integer, Byte())
    Private SystemSetting As Byte
    Private RefuseWrites As Boolean

    Sub Main(ByVal args As String())
        RefuseWrites = args.Contains("--refuse-writes")
        Dim input = Console.OpenStandardInput()
        Dim output = Console.OpenStandardOutput()
        Do
            Dim command = ReadCommand(input)
            If command Is Nothing Then Exit Do
            For Each line In Answer(command)
                Dim bytes = Text.Encoding.ASCII.GetBytes(line & vbCrLf)
                output.Write(bytes, 0, bytes.Length)
            Next
            output.Flush()
        Loop
    End Sub

    ' Reads one command; Nothing at the end of the input.
    Private Function ReadCommand(ByVal input As IO.Stream) As Byte()
        Dim head As Integer
        Do
            head = ReadHexByte(input)
            If head < 0 Then Return Nothing
        Loop Until head = 1
        Dim length = ReadHexByte(input)
        If length < 2 Then Return Nothing
        Dim command(length - 1) As Byte
        command(0) = 1
        command(1) = CByte(length)
        For i = 2 To length - 1
            Dim value = ReadHexByte(input)
            If value < 0 Then Return Nothing
            command(i) = CByte(value)
        Next
        Return command
    End Function

    Private Function ReadHexByte(ByVal input As IO.Stream) As Integer
        Dim text = ""
        While text.Length < 2
            Dim c = input.ReadByte()
            If c < 0 Then Return -1
            If Uri.IsHexDigit(ChrW(c)) Then text &= ChrW(c)
        End While
        Return Convert.ToInt32(text, 16)
    End Function

    Private Function Answer(ByVal command As Byte()) As String()
        Select Case command(5)
            Case &HFF
                Return {"TRF7970A EVM "}
            Case &H10, &HF0, &HF1
                Return {"Command " & command(5).ToString("X2") & " done."}
            Case &H18
                Return {"Request mode.", "[" & TagReply(command) & "]"}
        End Select
        Return {}
    End Function

    ' The tag's ISO15693 reply in hex: the flags byte, then any data.
    Private Function TagReply(ByVal command As Byte()) As String
        Dim payloadEnd = command.Length - 3
        Select Case command(7)
            Case &H20
                Return "00" & ToHex(ReadBlocks(command(8), 1))
            Case &H23
                Return "00" & ToHex(ReadBlocks(command(8), command(9) + 1))
            Case &H21
                Return WriteBlocks(command(8), 1, command, 9, payloadEnd)
            Case &H24
                Return WriteBlocks(command(8), command(9) + 1, command, 10, payloadEnd)
            Case &HC4
                Return WriteBlocks(command(9) + command(10) * 256, command(11) + 1, command, 12, payloadEnd)
        End Select
        Return "0101"
    End Function

    Private Function ReadBlocks(ByVal first As Integer, ByVal count As Integer) As Byte()
        Dim data As New List(Of Byte)
        For block = first To first + count - 1
            If block = &HFF Then
                data.AddRange({SystemSetting, 0, 0, 0, 0, 0, 0, 0})
            ElseIf Blocks.ContainsKey(block) Then
                data.AddRange(Blocks(block))
            Else
                data.AddRange(New Byte(7) {})
            End If
        Next
        Return data.ToArray()
    End Function

    ' Writes count blocks from command(start) to command(last); the block size follows from both.
    Private Function WriteBlocks(ByVal first As Integer, ByVal count As Integer, ByVal command As Byte(), ByVal start As Integer, ByVal last As Integer) As String
        If RefuseWrites Then Return "0112"
        Dim size = (last - start + 1) \ count
        For i = 0 To count - 1
            Dim data(size - 1) As Byte
            Array.Copy(command, start + i * size, data, 0, size)
            If first + i = &HFF Then
                If data(0) = &H95 Then SystemSetting = data(1)
            Else
                Blocks(first + i) = data
            End If
        Next
        Return "00"
    End Function

    Private Function ToHex(ByVal data As Byte()) As String
        Return String.Concat(data.Select(Function(b) b.ToString("X2")))
    End Function

End Module
