Imports System.IO.Ports

Public Class SerialPortClass

    'Sends a character over serial port
    Public Function SerialSendChar(ByVal akey As Char) As Boolean
        'opo: Serial Port Open
        Dim opo As Boolean = MainForm.SerialPort.IsOpen   'Error Flag
        If MainForm.SerialPort.IsOpen Then
            Try
                MainForm.SerialPort.Write(akey)
            Catch ex As Exception
                MainForm.PrintToLogFile("Exception attempting to write a character through serial port: " & ex.Message)
                opo = False
            End Try
        End If

        Return opo
    End Function

    'Sends a string over serial port
    Public Function SerialSendString(ByRef astring As String) As Boolean
        Dim opr As Boolean = astring.Length > 0
        Dim varsend As Integer
        'send the FIFO data in byte wise
        MainForm.input.FlushInBuffer()
        For varsend = 0 To astring.Length - 1
            opr = SerialSendChar(astring(varsend)) And opr
        Next
        ' False if any character was not sent, or if the string is empty.
        Return opr
    End Function

End Class
