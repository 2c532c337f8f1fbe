Imports System.Threading
Imports System.Net.Sockets


''' <summary>
''' Ring buffer of CmdQueueLen slots. SendCommand writes at wIdx and CommandManager reads at rIdx.
''' The queue is full when NrPendingCommands equals CmdQueueLen.
''' </summary>
Friend Structure cmdQueue
    Dim Command() As cmd
    Dim rIdx As Integer
    Dim wIdx As Integer
    Dim NrPendingCommands As Integer
End Structure

''' <summary>
''' Data carries the command out and is overwritten in place with the response read back.
''' </summary>
Friend Structure cmd
    Dim Data() As Byte
    Dim Blocking As Boolean
    Dim IgnoreResponse As Boolean
    Dim msTimeout As Integer

    Sub New(ByVal qCmdLen As Integer)
        ReDim Data(qCmdLen - 1)
    End Sub
End Structure


Public Class SeedTCP

    'Event used for command responses when non blocking
    Event CommandResponse(ByVal ConnectionIndex As Integer, ByRef Response() As Byte, ByVal TimeoutExpired As Boolean)

    Private Connected As Boolean
    Private ConnectionIdx As Integer
    Private CmdQueueLen As Integer
    Private CmdLen As Integer

    'Connection process results
    Private Const CONNECTION_SUCCESS = 0
    Private Const CONNECTION_TIMEOUT = 1
    Private Const CONNECTION_FAILED = 2

    'Command process results
    Private Const COMMAND_SUCCESS = 0
    Private Const COMMAND_TIMEOUT = 1
    Private Const COMMAND_ENQUEUE_FAILED = 2

    'Reconnection timeout expressed in milliseconds
    Private Const RECONNECTION_TIMEOUT_MS = 3000



    'TCP Client connection objects
    Private Client As TcpClient
    Private Stream As NetworkStream

    'Mutex objects
    Private QueueLock As Object

    'Thread responsible for sending and receiving
    Private cmdThread As Thread
    Private cmdResThread As Thread

    'Cancel object/flag for thread responsible for sending and receiving
    Private cmdThreadCancelRequest As Boolean
    Private cmdResThreadCancelRequest As Boolean

    Private CommandQueue As cmdQueue
    Private ResponseQueue As Queue


    Private HostAddress As String
    Private HostPort As Integer


    Public Sub Init(ByVal ConnectionIndex As Integer, ByVal CommandLength As Integer, ByVal CommandQueueLength As Integer)
        ConnectionIdx = ConnectionIndex
        CmdLen = CommandLength
        CmdQueueLen = CommandQueueLength
    End Sub


    ''' <summary>
    ''' Makes the queues, connects within msTimeout, then starts the sending and response threads.
    ''' </summary>
    Public Function Connect(ByVal Host As String, ByVal Port As Integer, ByVal msTimeout As Integer) As Integer
        HostAddress = Host
        HostPort = Port

        'Create the command ring and the response queue shared with the response thread
        QueueLock = New Object
        ReDim CommandQueue.Command(CmdQueueLen - 1)
        For i = 0 To CmdQueueLen - 1
            CommandQueue.Command(i) = New cmd(CmdLen)
        Next
        CommandQueue.rIdx = 0
        CommandQueue.wIdx = 0
        CommandQueue.NrPendingCommands = 0
        ResponseQueue = Queue.Synchronized(New Queue)

        'Connect as a reconnection does, waiting up to msTimeout
        Dim Result As Integer = Reconnect(msTimeout)
        If Result <> CONNECTION_SUCCESS Then Return Result

        'Start the threads responsible for sending commands and raising responses
        cmdThreadCancelRequest = False
        cmdResThreadCancelRequest = False
        cmdThread = New Thread(AddressOf CommandManager)
        cmdResThread = New Thread(AddressOf CommandResponseManager)
        cmdThread.Start()
        cmdResThread.Start()

        Return CONNECTION_SUCCESS

    End Function


    ''' <summary>
    ''' Polls every 50 ms and gives up on the first poll past msTimeout. Connect passes its own
    ''' msTimeout; a broken link takes RECONNECTION_TIMEOUT_MS. An exception returns
    ''' CONNECTION_FAILED with Connected False.
    ''' </summary>
    Private Function Reconnect(Optional ByVal msTimeout As Integer = RECONNECTION_TIMEOUT_MS) As Integer
        Dim wTimeMs As Integer

        wTimeMs = 0

        'Close the connection, otherwise you get an exception if you try to connect again
        Try
            Stream.Close()
            Client.Close()
        Catch
        End Try

        'Create a new Tcp Client and connect it to remote host
        Client = New TcpClient()
        Try
            'BeginConnect used to allow polling for timeout
            Client.BeginConnect(HostAddress, HostPort, Nothing, Nothing)

            While Not Client.Connected
                Thread.Sleep(50)
                wTimeMs += 50
                If wTimeMs > msTimeout Then
                    Client.Close()
                    Connected = False
                    Return CONNECTION_TIMEOUT
                End If
            End While

            'Obtain the network stream to use for communication
            Stream = Client.GetStream()
            Connected = True

        Catch e As Exception
            Connected = False
            Return CONNECTION_FAILED
        End Try

        Return CONNECTION_SUCCESS

    End Function


    Public Function Disconnect() As Integer
        If Connected = True Then
            ' CommandManager honours the cancel flag only when the queue is empty, so this Join
            ' waits for pending commands to finish.
            If cmdThread.IsAlive = True Then
                cmdThreadCancelRequest = True
                cmdThread.Join()
            End If

            Try
                Stream.Close()
                Client.Close()
                Connected = False
            Catch
            End Try
        End If
        Return 0
    End Function


    Public Function IsConnected() As Boolean
        Return Connected
    End Function


    ''' <summary>
    ''' The lock is held throughout, so a blocking command keeps other senders out until its answer
    ''' arrives. Returns 0 on success, 1 if a blocking wait ended because the link dropped, and 2 if
    ''' nothing was queued.
    ''' </summary>
    Public Function SendCommand(ByRef cmdBuf() As Byte, ByVal msTimeout As Integer, ByVal Blocking As Boolean, ByVal IgnoreResponse As Boolean) As Integer
        Dim qIdx As Integer
        Dim retValue As Integer
        retValue = COMMAND_SUCCESS

        'Obtain mutex for exclusive access to command queue
        SyncLock QueueLock

            If (Blocking = True) Then
                'Wait for queue empty
                If (WaitQueueEmpty() > 0) Then
                    retValue = COMMAND_ENQUEUE_FAILED
                End If
            Else
                'Wait until queue has space for command or disconnection occurs 
                Do
                    If (CommandQueue.NrPendingCommands <> CmdQueueLen) Then
                        Exit Do
                    End If
                    ' A dropped link would never drain the queue, so fail instead of waiting
                    ' forever.
                    If Connected = False Then
                        retValue = COMMAND_ENQUEUE_FAILED
                        Exit Do
                    End If

                    Thread.Sleep(50)
                Loop
            End If


            If retValue <> COMMAND_ENQUEUE_FAILED Then
                'Enqueue command
                qIdx = CommandQueue.wIdx

                ' Copied, so the caller may reuse cmdBuf as soon as a non-blocking call returns.
                Array.Copy(cmdBuf, CommandQueue.Command(qIdx).Data, CmdLen)
                CommandQueue.Command(qIdx).msTimeout = msTimeout
                CommandQueue.Command(qIdx).Blocking = Blocking
                CommandQueue.Command(qIdx).IgnoreResponse = IgnoreResponse
                ' Counted only after the slot is filled, so CommandManager never picks up a partly
                ' written command.
                Interlocked.Increment(CommandQueue.NrPendingCommands)


                CommandQueue.wIdx += 1
                If CommandQueue.wIdx = CmdQueueLen Then CommandQueue.wIdx = 0

                If (Blocking = True) Then
                    'Wait for queue empty
                    If (WaitQueueEmpty() > 0) Then
                        retValue = COMMAND_TIMEOUT
                    Else
                        ' The slot still holds the response because the lock keeps any other
                        ' caller from reusing it.
                        If (IgnoreResponse = False) Then
                            'Provide result into command buffer
                            Array.Copy(CommandQueue.Command(qIdx).Data, cmdBuf, CmdLen)
                        End If
                    End If
                End If
            End If

        End SyncLock

        Return retValue

    End Function


    ''' <summary>
    ''' Has no time limit of its own; only a dropped link ends the wait early.
    ''' </summary>
    Private Function WaitQueueEmpty() As Integer

        While CommandQueue.NrPendingCommands > 0

            If (Connected = True) Then
                Thread.Sleep(10)
            Else
                Return COMMAND_TIMEOUT
            End If

        End While

        Return COMMAND_SUCCESS

    End Function


    Private Sub CommandManager()

        While True

            If (CommandQueue.NrPendingCommands > 0) Then
                Try
                    Stream.WriteTimeout = CommandQueue.Command(CommandQueue.rIdx).msTimeout
                    Stream.ReadTimeout = CommandQueue.Command(CommandQueue.rIdx).msTimeout
                    Stream.Write(CommandQueue.Command(CommandQueue.rIdx).Data, 0, CmdLen)
                    ' Read the whole answer aside, so a link that breaks midway leaves the command
                    ' intact to be sent again; a closed link throws and goes through Reconnect.
                    Dim Resp(CmdLen - 1) As Byte
                    Stream.ReadExactly(Resp, 0, CmdLen)
                    Array.Copy(Resp, CommandQueue.Command(CommandQueue.rIdx).Data, CmdLen)
                Catch ex As Exception
                    ' rIdx is not advanced, so the same command is sent again on the new link.
                    If Reconnect() = CONNECTION_SUCCESS Then
                        Continue While
                    Else
                        If CommandQueue.Command(CommandQueue.rIdx).Blocking = False Then
                            'Sending command result the timeout expired event to the response queue in case the current command wasn't blocking
                            ResponseQueue.Enqueue(Nothing)
                        End If

                        'Signal command response thread to cancel and wait it to terminate
                        cmdResThreadCancelRequest = True
                        cmdResThread.Join()

                        Exit While
                    End If
                End Try

                ' Blocking: leave the response in the slot for SendCommand to copy back.
                If CommandQueue.Command(CommandQueue.rIdx).Blocking = True Then
                    Interlocked.Decrement(CommandQueue.NrPendingCommands)
                Else
                    If CommandQueue.Command(CommandQueue.rIdx).IgnoreResponse = False Then

                        ' Copy before decrementing, because once the count drops SendCommand may
                        ' overwrite this slot.
                        Dim myResp(CmdLen - 1) As Byte
                        Array.Copy(CommandQueue.Command(CommandQueue.rIdx).Data, myResp, CmdLen)

                        Interlocked.Decrement(CommandQueue.NrPendingCommands)

                        'Sending command result to the response queue if the application doesn't want to ignore response
                        ResponseQueue.Enqueue(myResp)
                    Else
                        Interlocked.Decrement(CommandQueue.NrPendingCommands)
                    End If
                End If

                CommandQueue.rIdx += 1
                If CommandQueue.rIdx = CmdQueueLen Then CommandQueue.rIdx = 0
            Else

                If cmdThreadCancelRequest = True Then
                    'Signal CommandResponseManager thread to cancel and wait it to terminate
                    cmdResThreadCancelRequest = True
                    cmdResThread.Join()

                    Exit While
                Else
                    Thread.Sleep(5)
                End If
            End If

        End While
    End Sub


    Private Sub CommandResponseManager()
        While True

            If (ResponseQueue.Count > 0) Then
                Dim cmdRes As Byte()

                cmdRes = ResponseQueue.Dequeue()

                ' Nothing marks a timeout. Handlers still get a one-byte array holding 0, with
                ' TimeoutExpired True.
                If IsNothing(cmdRes) Then
                    'Timeout expired (for non blocking commands only)
                    Dim tmpCmdRes(0) As Byte
                    tmpCmdRes(0) = 0
                    RaiseEvent CommandResponse(ConnectionIdx, tmpCmdRes, True)
                Else
                    RaiseEvent CommandResponse(ConnectionIdx, cmdRes, False)
                End If

            Else
                ' Cancel is checked only when the queue is empty, so queued responses are still
                ' raised first.
                If cmdResThreadCancelRequest = True Then
                    Exit While
                Else
                    Thread.Sleep(5)
                End If
            End If

        End While
    End Sub

End Class
