''' <summary>
''' dotnet run --project example -- PORT COMMAND...: sends the first command blocking and the
''' others queued, and prints each reply as text.
''' </summary>
Module Program
    Private WithEvents Serial As New SeedSerial

    Sub Main(ByVal args() As String)
        Dim Code As Integer = Serial.Init(args(1).Length, 32)
        If Code = 0 Then Code = Serial.Connect(args(0), 9600)
        If Code <> 0 Then
            Console.WriteLine("failed: " & Code)
            Return
        End If

        For i As Integer = 1 To args.Length - 1
            Dim cmdBuf() As Byte = Text.Encoding.ASCII.GetBytes(args(i))
            Code = Serial.SendCommand(cmdBuf, 1000, i = 1, False, 0)
            If Code <> 0 Then
                Console.WriteLine("failed: " & Code)
            ElseIf i = 1 Then
                Console.WriteLine(Text.Encoding.ASCII.GetString(cmdBuf))
            End If
        Next
        Serial.Disconnect() 'waits for the queued commands
    End Sub

    Private Sub Serial_CommandResponse(ByRef Response() As Byte, ByVal TimeoutExpired As Boolean) Handles Serial.CommandResponse
        If TimeoutExpired Then
            Console.WriteLine("timed out")
        Else
            Console.WriteLine(Text.Encoding.ASCII.GetString(Response))
        End If
    End Sub
End Module
