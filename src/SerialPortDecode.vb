Public Class SerialPortDecode

    Public line As String = ""              'The current unfinished line
    Public lastLine As String               'The last finished line
    Public pos As Integer = 0               'Position in the line
    Private StringQ As Queue                'Storage for until it is requested

    'Decodes incoming characters in the serial port.
    Sub Init()
        ' This must run before CharacterReceived, GetLine or FlushInBuffer, which all use StringQ.
        StringQ = New Queue()
    End Sub
    'Takes a byte which is a received character from the serial port
    'Returns a true when a full line is ready
    Public Function CharacterReceived(ByVal abyte As Byte) As Boolean
        CharacterReceived = False
        Select Case abyte
            ' CR is ignored and LF ends a line. Lines of two characters or fewer are dropped, so
            ' "[00]" is queued but "OK" is not.
            Case 10, 13 'CR or LF
                If abyte = 10 Then
                    If line.Length() > 2 Then
                        lastLine = line
                        line = ""
                        pos = 0
                        CharacterReceived = True
                        StringQ.Enqueue(lastLine)
                    Else
                        line = ""
                        pos = 0
                    End If
                End If
            Case Else
                line += Chr(abyte)
                pos += 1
                CharacterReceived = False
        End Select
    End Function
    'Returns the first line in queue, waiting for it for up to delay ms if necessary
    Public Function GetLine(ByVal delay As Integer) As String
        MainForm.DelayTimer = delay
        MainForm.DelayTimerState = 1
        ' This waits while MainForm.DelayTimerState stays 1. If no line was queued by then, it
        ' returns "".
        While MainForm.DelayTimerState = 1
            Application.DoEvents()
            If (StringQ.Count() > 0) Then Return StringQ.Dequeue()
        End While
        Return ""
    End Function
    Public Sub FlushInBuffer()
        StringQ.Clear()
        line = ""
        pos = 0
    End Sub
End Class
