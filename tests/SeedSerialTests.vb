''' <summary>
''' Tests drive SeedSerial against a Line pseudo-terminal, either one that answers each byte with
''' that byte plus one or a silent one. Connected returns an instance whose CommandResponse event
''' feeds OnCommandResponse, so each raised reply and its timeout flag are appended to the two
''' shared lists in the order they arrive. Blocking sends are checked through the buffer they
''' rewrite in place. Queued sends are checked through those lists, after Disconnect or a bounded
''' wait. Each test holds its Line in a Using block, so the socat process is killed and its links
''' deleted even when an assert fails.
''' </summary>
Public Class SeedSerialTests
    ''' <summary>
    ''' Both lists are filled under a lock on Responses, so index n in one list pairs with index n
    ''' in the other.
    ''' </summary>
    Private ReadOnly Responses As New List(Of Byte())
    Private ReadOnly TimeoutsExpired As New List(Of Boolean)

    Private Function Connected(ByVal Line As Line, ByVal CommandQueueLength As Integer) As SeedSerial
        Dim Serial As New SeedSerial
        AddHandler Serial.CommandResponse, AddressOf OnCommandResponse
        ' The first size is 3, matching the three-byte commands and replies used throughout.
        Assert.Equal(0, Serial.Init(3, CommandQueueLength))
        Assert.Equal(0, Serial.Connect(Line.Path, 9600))
        Return Serial
    End Function

    Private Sub OnCommandResponse(ByRef Response() As Byte, ByVal TimeoutExpired As Boolean)
        SyncLock Responses
            Responses.Add(Response)
            TimeoutsExpired.Add(TimeoutExpired)
        End SyncLock
    End Sub

    <Fact>
    Public Sub InitRejectsSizesOfZeroOrLess()
        Dim Serial As New SeedSerial
        ' Init returns 1 when either size is zero or negative, and 0 once both are positive.
        Assert.Equal(1, Serial.Init(0, 32))
        Assert.Equal(1, Serial.Init(13, -1))
        Assert.Equal(0, Serial.Init(13, 32))
    End Sub

    <Fact>
    Public Sub ConnectIsConnectedAndDisconnect()
        Using Device As New Line(True)
            Dim Serial As New SeedSerial
            ' Line never creates the ".none" path, so Connect returns 1 and the instance stays
            ' unconnected.
            Assert.Equal(1, Serial.Connect(Device.Path & ".none", 9600))
            Assert.False(Serial.IsConnected())
            Assert.Equal(0, Serial.Connect(Device.Path, 9600))
            Assert.True(Serial.IsConnected())
            Assert.Equal(0, Serial.Disconnect())
            Assert.False(Serial.IsConnected())
            ' The same instance can connect again after Disconnect.
            Assert.Equal(0, Serial.Connect(Device.Path, 9600))
            Serial.Disconnect()
        End Using
    End Sub

    <Fact>
    Public Sub BlockingCommandsGetTheirReplies()
        Using Device As New Line(True)
            Dim Serial As SeedSerial = Connected(Device, 32)
            For Each Command As Byte() In {New Byte() {1, 2, 3}, New Byte() {10, 0, 254}}
                ' Cloning keeps Command unchanged for the expected value. For example, {10, 0,
                ' 254} comes back as {11, 1, 255}.
                Dim cmdBuf() As Byte = Command.Clone()
                Assert.Equal(0, Serial.SendCommand(cmdBuf, 1000, True, False, 0))
                Assert.Equal(Command.Select(Function(b) CByte(b + 1)), cmdBuf)
            Next
            Serial.Disconnect()
        End Using
    End Sub

    <Fact>
    Public Sub BlockingCommandWithNoAnswerClosesThePort()
        Using Silent As New Line(False)
            Dim Serial As SeedSerial = Connected(Silent, 32)
            ' With nobody on the far end, the 100 ms wait expires, the call returns 1 and the port
            ' is closed.
            Assert.Equal(1, Serial.SendCommand(New Byte() {1, 2, 3}, 100, True, False, 1))
            Assert.False(Serial.IsConnected())
            Serial.Disconnect()
        End Using
    End Sub

    <Fact>
    Public Sub QueuedCommandsRaiseTheirRepliesInOrder()
        Using Device As New Line(True)
            Dim Serial As SeedSerial = Connected(Device, 32)
            Assert.Equal(0, Serial.SendCommand(New Byte() {1, 2, 3}, 1000, False, False, 0))
            ' This command passes True in the fourth argument and adds no entry to Responses,
            ' which is why only two replies are expected.
            Assert.Equal(0, Serial.SendCommand(New Byte() {4, 5, 6}, 1000, False, True, 0))
            Assert.Equal(0, Serial.SendCommand(New Byte() {7, 8, 9}, 1000, False, False, 0))
            ' The asserts come after Disconnect so the queued commands have been handled before
            ' the lists are read.
            Serial.Disconnect()
            Assert.Equal({New Byte() {2, 3, 4}, New Byte() {8, 9, 10}}, Responses)
            Assert.Equal({False, False}, TimeoutsExpired)
        End Using
    End Sub

    <Fact>
    Public Sub QueuedCommandWithNoAnswerRaisesTimeoutAndClosesThePort()
        Using Silent As New Line(False)
            Dim Serial As SeedSerial = Connected(Silent, 32)
            Assert.Equal(0, Serial.SendCommand(New Byte() {1, 2, 3}, 100, False, False, 1))
            ' The reply is raised off the test's thread, so this polls for up to five seconds
            ' instead of reading the list at once.
            Assert.True(Threading.SpinWait.SpinUntil(Function() Responses.Count > 0, 5000))
            Assert.Equal({True}, TimeoutsExpired)
            ' Even on a timeout, the event carries a one-element array.
            Assert.Single(Responses(0))
            Assert.False(Serial.IsConnected())
            Serial.Disconnect()
        End Using
    End Sub

    <Fact>
    Public Sub EnqueueFailsBeforeConnectAndWhenTheQueueIsFull()
        Dim Unconnected As New SeedSerial
        ' Enqueueing before Connect returns 2. With a queue length of 1, the first command waits
        ' on the silent line, so the second is rejected with 2 while the port stays open.
        Assert.Equal(2, Unconnected.SendCommand(New Byte() {1, 2, 3}, 1000, False, False, 0))
        Using Silent As New Line(False)
            Dim Serial As SeedSerial = Connected(Silent, 1)
            Assert.Equal(0, Serial.SendCommand(New Byte() {1, 2, 3}, 1000, False, False, 0))
            Assert.Equal(2, Serial.SendCommand(New Byte() {4, 5, 6}, 1000, False, False, 0))
            Assert.True(Serial.IsConnected())
            Serial.Disconnect()
        End Using
    End Sub

    <Fact>
    Public Sub BlockingCommandAfterQueuedOnesGetsItsOwnReply()
        Using Device As New Line(True)
            Dim Serial As SeedSerial = Connected(Device, 32)
            Assert.Equal(0, Serial.SendCommand(New Byte() {1, 2, 3}, 1000, False, False, 0))
            Assert.Equal(0, Serial.SendCommand(New Byte() {4, 5, 6}, 1000, False, False, 0))
            Dim cmdBuf() As Byte = {7, 8, 9}
            ' The blocking send gets its own reply {8, 9, 10}, not the reply to an earlier queued
            ' command.
            Assert.Equal(0, Serial.SendCommand(cmdBuf, 1000, True, False, 0))
            Assert.Equal(New Byte() {8, 9, 10}, cmdBuf)
            Serial.Disconnect()
        End Using
    End Sub
End Class
