Imports System.IO.Ports

Public Class SerialPortClass

    'Sends a character over serial port
    Public Function SerialSendChar(ByVal akey As Char) As Boolean
        Dim sent As Boolean = MainForm.SerialPort.IsOpen   'Error Flag
        If MainForm.SerialPort.IsOpen Then
            Try
                MainForm.SerialPort.Write(akey)
            Catch ex As Exception
                MainForm.PrintToLogFile("Exception attempting to write a character through serial port: " & ex.Message)
                sent = False
            End Try
        End If

        Return sent
    End Function

    'Sends a string over serial port
    Public Function SerialSendString(ByRef astring As String) As Boolean
        Dim allSent As Boolean = astring.Length > 0
        Dim varsend As Integer
        'send the FIFO data in byte wise
        MainForm.input.FlushInBuffer()
        For varsend = 0 To astring.Length - 1
            allSent = SerialSendChar(astring(varsend)) And allSent
        Next
        ' False if any character was not sent, or if the string is empty.
        Return allSent
    End Function

End Class
