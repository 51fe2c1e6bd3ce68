Imports System.IO.Ports
Imports System.Runtime.InteropServices
Imports System.Threading

'Version 2.0.0.0

Friend Structure cmdQueue
    ''' <summary>
    ''' Ring buffer of commands. rIdx is the next slot to run and wraps at CmdQueueLen.
    ''' NrPendingCommands is changed with Interlocked because other threads read it.
    ''' </summary>
    Dim Command() As SerialCommand
    Dim rIdx As Integer
    Dim wIdx As Integer
    Dim NrPendingCommands As Integer
End Structure

Friend Structure SerialCommand
    Dim Data() As Byte
    Dim Blocking As Boolean
    Dim IgnoreResponse As Boolean
    Dim msTimeout As Integer
    Dim NrRetries As Integer

    ''' <summary>
    ''' Data holds qCmdLen bytes. For example, 13 gives indices 0 to 12.
    ''' </summary>
    Sub New(ByVal qCmdLen As Integer)
        ReDim Data(qCmdLen - 1)
    End Sub
End Structure

<InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
Public Interface SeedSerialEvents
    <DispId(1)> Sub CommandResponse(ByRef Response() As Byte, ByVal TimeoutExpired As Boolean)
End Interface

<InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> _
Public Interface _SeedSerial
    <DispId(2)> Function Init(ByVal CommandLength As Integer, ByVal CommandQueueLength As Integer) As Integer
    <DispId(3)> Function Connect(ByVal Port As String, ByVal Baudrate As Integer) As Integer
    <DispId(4)> Function SendCommand(ByRef cmdBuf() As Byte, ByVal msTimeout As Integer, ByVal Blocking As Boolean, ByVal IgnoreResponse As Boolean, ByVal NrRetries As Integer) As Integer
    <DispId(5)> Function Disconnect() As Integer
    <DispId(6)> Function IsConnected() As Boolean
End Interface


''' <summary>
''' ClassInterface None exposes only _SeedSerial to COM. ComSourceInterfaces maps the
''' CommandResponse event to DispId 1.
''' </summary>
<ComSourceInterfaces(GetType(SeedSerialEvents))> _
<ClassInterface(ClassInterfaceType.None)> _
Public Class SeedSerial    'Note fixed packet length communication protocol
    Implements _SeedSerial

    Public Event CommandResponse(ByRef Response() As Byte, ByVal TimeoutExpired As Boolean)
    Private ComPort As New SerialPort
    Private CmdQueueLen As Integer = 32
    Private CmdLen As Integer = 13

    Private QueueLock As New Object
    'Threads for asynchronous transaction calls
    Private cmdThread As Thread
    Private cmdResThread As Thread
    Private cmdThreadCancelRequest As Boolean
    Private cmdResThreadCancelRequest As Boolean

    Private CommandQueue As cmdQueue
    Private ResponseQueue As Queue

    Private Const INIT_SUCCESS As Integer = 0
    Private Const INIT_FAILED As Integer = 1
    Private Const CONNECTION_SUCCESS As Integer = 0
    Private Const CONNECTION_FAILED As Integer = 1
    Private Const COMMAND_SUCCESS As Integer = 0
    Private Const COMMAND_TIMEOUT As Integer = 1
    Private Const COMMAND_ENQUEUE_FAILED As Integer = 2

    ''' <summary>
    ''' Rejects zero or negative sizes. Otherwise the defaults are 13-byte commands and a
    ''' 32-slot queue.
    ''' </summary>
    Public Function Init(ByVal CommandLength As Integer, ByVal CommandQueueLength As Integer) As Integer Implements _SeedSerial.Init

        If CommandLength <= 0 Then Return INIT_FAILED
        If CommandQueueLength <= 0 Then Return INIT_FAILED

        CmdLen = CommandLength
        CmdQueueLen = CommandQueueLength
        Return INIT_SUCCESS
    End Function

    Public Function Connect(ByVal Port As String, ByVal Baudrate As Integer) As Integer Implements _SeedSerial.Connect
        ' Disconnecting first lets Connect be called again with a new port or baud rate.
        Disconnect()


        ComPort.PortName = Port
        ComPort.BaudRate = Baudrate
        ComPort.DataBits = 8
        ComPort.StopBits = IO.Ports.StopBits.One
        ComPort.Parity = IO.Ports.Parity.None
        ComPort.Handshake = IO.Ports.Handshake.None

        'Open the port
        Try
            ' Fails, for example, when the port does not exist or is already open elsewhere.
            ComPort.Open()
        Catch
            Return CONNECTION_FAILED
        End Try

        ReDim CommandQueue.Command(CmdQueueLen - 1)
        For i As Integer = 0 To CmdQueueLen - 1
            CommandQueue.Command(i) = New SerialCommand(CmdLen)
        Next
        CommandQueue.rIdx = 0
        CommandQueue.wIdx = 0
        CommandQueue.NrPendingCommands = 0
        ResponseQueue = Queue.Synchronized(New Queue)
        cmdThreadCancelRequest = False
        cmdResThreadCancelRequest = False
        cmdThread = New Thread(AddressOf CommandManager)
        cmdResThread = New Thread(AddressOf CommandResponseManager)
        cmdResThread.Start()
        cmdThread.Start()

        Return CONNECTION_SUCCESS
    End Function

    Public Function Disconnect() As Integer Implements _SeedSerial.Disconnect
        If cmdThread IsNot Nothing Then
            'CommandManager finishes the pending commands and stops the response thread first
            cmdThreadCancelRequest = True
            cmdThread.Join()
        End If
        If ComPort.IsOpen Then ComPort.Close()
        Return CONNECTION_SUCCESS

    End Function

    Public Function IsConnected() As Boolean Implements _SeedSerial.IsConnected
        Return ComPort.IsOpen

    End Function


    ''' <summary>
    ''' Sends cmdBuf and reads the reply into the same array, so the caller gets the reply in
    ''' cmdBuf and the reply must be as long as the command. There are NrRetries + 1 attempts in
    ''' all, so 0 means one try. After the last failure the port is closed and 1 is returned.
    ''' With Blocking False the command is queued instead and its reply raised by CommandResponse.
    ''' </summary>
    Public Function SendCommand(ByRef cmdBuf() As Byte, ByVal msTimeout As Integer, ByVal Blocking As Boolean, ByVal IgnoreResponse As Boolean, ByVal NrRetries As Integer) As Integer Implements _SeedSerial.SendCommand
        Dim RetryCounter As Integer = 0

        If Not Blocking Then Return EnqueueCommand(cmdBuf, msTimeout, IgnoreResponse, NrRetries)
        If WaitQueueEmpty() <> CONNECTION_SUCCESS Then Return COMMAND_TIMEOUT
        ComPort.ReadTimeout = msTimeout
        While True

            If WriteCommand(cmdBuf) = CONNECTION_SUCCESS Then
                If ReadCommandResponse(cmdBuf) = CONNECTION_SUCCESS Then
                    'A successful try
                    Return COMMAND_SUCCESS
                End If
            End If
            RetryCounter += 1
            If RetryCounter > NrRetries Then
                If ComPort.IsOpen Then ComPort.Close()
                Return COMMAND_TIMEOUT
            End If

        End While

    End Function

    ''' <summary>
    ''' Spins, yielding with Sleep(0), until the queue is empty. It also returns once the port
    ''' is closed, because CommandManager closes the port on final failure and then stops
    ''' reducing NrPendingCommands.
    ''' </summary>
    Private Function WaitQueueEmpty() As Integer

        'This is a busy wait loop!!!
        'make sure that the queue runs out
        While CommandQueue.NrPendingCommands > 0
            'Busy wait until there are no more pending commands
            If ComPort.IsOpen Then
                Thread.Sleep(0) 'Let other threads run
            Else
                Return CONNECTION_FAILED
            End If
        End While

        Return CONNECTION_SUCCESS
    End Function

    ''' <summary>
    ''' Puts a command in the ring at wIdx for CommandManager. Fails when CmdQueueLen commands
    ''' are pending or the port is not open.
    ''' </summary>
    Private Function EnqueueCommand(ByVal cmdBuf() As Byte, ByVal msTimeout As Integer, ByVal IgnoreResponse As Boolean, ByVal NrRetries As Integer) As Integer
        SyncLock QueueLock
            If CommandQueue.NrPendingCommands >= CmdQueueLen OrElse Not ComPort.IsOpen Then Return COMMAND_ENQUEUE_FAILED

            With CommandQueue.Command(CommandQueue.wIdx)
                Array.Copy(cmdBuf, .Data, CmdLen)
                .msTimeout = msTimeout
                .IgnoreResponse = IgnoreResponse
                .NrRetries = NrRetries
            End With
            CommandQueue.wIdx += 1
            If CommandQueue.wIdx = CmdQueueLen Then CommandQueue.wIdx = 0
            Interlocked.Increment(CommandQueue.NrPendingCommands)
        End SyncLock

        Return COMMAND_SUCCESS
    End Function

    ''' <summary>
    ''' Worker loop that runs queued commands from rIdx. When a command uses up its retries, the
    ''' port is closed, the response thread is stopped and this thread ends. Nothing after that
    ''' is sent until the threads are started again.
    ''' </summary>
    Private Sub CommandManager()
        Dim RetryCounter As Integer
        While True


            While CommandQueue.NrPendingCommands > 0
                'Set the serial read timeout
                ComPort.ReadTimeout = CommandQueue.Command(CommandQueue.rIdx).msTimeout


                'try to send the command and read its response
                RetryCounter = 0
                While True
                    If WriteCommand(CommandQueue.Command(CommandQueue.rIdx).Data) = CONNECTION_SUCCESS Then
                        If ReadCommandResponse(CommandQueue.Command(CommandQueue.rIdx).Data) = CONNECTION_SUCCESS Then
                            'A successful try
                            Exit While
                        End If
                    End If
                    RetryCounter += 1
                    If RetryCounter > CommandQueue.Command(CommandQueue.rIdx).NrRetries Then
                        If ComPort.IsOpen Then ComPort.Close()

                        If Not CommandQueue.Command(CommandQueue.rIdx).Blocking Then
                            'inform other threads waiting on response queue that command timeout-expired
                            ResponseQueue.Enqueue(Nothing)
                        End If
                        ' Join lets the response thread drain the queue, including the timeout
                        ' marker, before this thread exits.
                        cmdResThreadCancelRequest = True
                        cmdResThread.Join()

                        Exit Sub
                    End If
                End While



                ' For a blocking command the reply stays in the slot's Data for the waiting
                ' caller and is not queued.
                If CommandQueue.Command(CommandQueue.rIdx).Blocking Then  'Blocking command
                    'Command and response have been exchanged. Remove the command from the command queue.
                    Interlocked.Decrement(CommandQueue.NrPendingCommands)
                Else
                    If Not CommandQueue.Command(CommandQueue.rIdx).IgnoreResponse Then
                        'Enqueue reponse
                        Dim tempCmdbuf(CmdLen - 1) As Byte
                        Array.Copy(CommandQueue.Command(CommandQueue.rIdx).Data, tempCmdbuf, CmdLen)
                        Interlocked.Decrement(CommandQueue.NrPendingCommands)
                        ResponseQueue.Enqueue(tempCmdbuf)
                    Else
                        Interlocked.Decrement(CommandQueue.NrPendingCommands)

                    End If
                End If


                ' Ring wrap. With CmdQueueLen 32, rIdx 31 goes back to 0.
                CommandQueue.rIdx += 1
                If CommandQueue.rIdx = CmdQueueLen Then CommandQueue.rIdx = 0

            End While
            ' Cancellation is checked only after the queue is empty, so pending commands
            ' finish first.
            If cmdThreadCancelRequest Then
                cmdResThreadCancelRequest = True
                cmdResThread.Join()
                Exit Sub
            End If

            Thread.Sleep(1)

        End While
    End Sub

    ''' <summary>
    ''' Events are raised on this worker thread, not on the caller's thread. Cancellation is
    ''' checked only when the queue is empty, so queued responses are still delivered.
    ''' </summary>
    Private Sub CommandResponseManager()

        Dim TempBuf() As Byte
        While True

            If ResponseQueue.Count > 0 Then
                'Send response to Event Subscriber

                TempBuf = ResponseQueue.Dequeue
                If IsNothing(TempBuf) Then
                    'Command ignore timeout occured. Inform other threads waiting on the response queue that command timeout expired 
                    ReDim TempBuf(0)
                    TempBuf(0) = 0
                    RaiseEvent CommandResponse(TempBuf, True)

                Else
                    RaiseEvent CommandResponse(TempBuf, False)
                End If
            Else
                If cmdResThreadCancelRequest Then Exit Sub
                Thread.Sleep(1)


            End If

        End While
    End Sub


    Private Function WriteCommand(ByVal Buf() As Byte) As Integer
        If Not ComPort.IsOpen Then Return CONNECTION_FAILED


        Try
            ComPort.Write(Buf, 0, Buf.Length)
        Catch
            Return CONNECTION_FAILED
        End Try


        Return CONNECTION_SUCCESS
    End Function

    Private Function ReadCommandResponse(ByVal Buf() As Byte) As Integer
        Dim nr As Integer
        Dim readBytes As Integer = 0

        If Not ComPort.IsOpen Then Return CONNECTION_FAILED

        Try
            ' Read may return fewer bytes than asked for, so this keeps reading at the offset
            ' reached until the buffer is full. A read timeout raises an exception, which is
            ' turned into CONNECTION_FAILED.
            While True
                'Returns the nr of bytes read actually
                nr = ComPort.Read(Buf, readBytes, Buf.Length - readBytes)
                readBytes = readBytes + nr
                If readBytes = Buf.Length Then Exit While
            End While
        Catch
            Return CONNECTION_FAILED
        End Try

        Return CONNECTION_SUCCESS
    End Function
End Class
