''' <summary>
''' A pseudo-terminal on a temporary path: the device's stand-in, which answers each byte with
''' that byte plus one, or a silent line, socat with two linked pseudo-terminals and nobody on
''' the far end.
''' </summary>
Public Class Line
    Implements IDisposable

    Public ReadOnly Path As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName())
    Private ReadOnly Socat As Process

    Sub New(ByVal Answering As Boolean)
        If Answering Then
            Socat = Process.Start("sh", {IO.Path.Combine(AppContext.BaseDirectory, "device.sh"), Path})
        Else
            Socat = Process.Start("socat", {"PTY,link=" & Path & ",raw,echo=0", "PTY,link=" & Path & ".far,raw,echo=0"})
        End If
        While Not IO.File.Exists(Path)
            Threading.Thread.Sleep(10)
        End While
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Socat.Kill(True)
        Socat.WaitForExit()
        IO.File.Delete(Path)
        IO.File.Delete(Path & ".far")
    End Sub
End Class
