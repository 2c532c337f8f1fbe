' A COM-visible front end that holds an array of SeedTCP connections, each addressed by index, and
' passes Connect, Disconnect, IsConnected and SendCommand through to the connection at that index.
' Init must run first. It checks the lengths, disconnects the connections of any earlier Init, and
' builds fresh ones. Each new connection's CommandResponse event goes through one shared handler
' and is raised again as this class's own event, with the connection index kept so COM clients can
' tell which connection answered.
Imports System.Net.Sockets
Imports System.Runtime.InteropServices

<ComSourceInterfaces(GetType(SeedTCPlibv1.mSeedTCPEvents)), ClassInterface(ClassInterfaceType.None)> Public Class mSeedTCP
    Implements _mSeedTCP

    Private Const INIT_SUCCESS = 0
    Private Const INIT_FAILED = 1

    Private Connx() As SeedTCP

    'Event used as per COM events requirements
    Event CommandResponse(ByVal ConnectionIndex As Integer, ByRef Response() As Byte, ByVal TimeoutExpired As Boolean)


    Public Function Init(ByVal MaxNrConnections As Integer, ByVal CommandLength As Integer, ByVal CommandQueueLength As Integer) As Integer Implements _mSeedTCP.Init
        'Check limit cases
        If MaxNrConnections < 0 Then Return INIT_FAILED
        ' Each connection sizes its command buffers and its command ring from these two lengths,
        ' so zero or negative values are refused.
        If CommandLength <= 0 Then Return INIT_FAILED
        If CommandQueueLength <= 0 Then Return INIT_FAILED


        'Close the connections of an earlier Init before they are dropped
        If Not IsNothing(Connx) Then
            For Each Conn In Connx
                ' SeedTCP.Disconnect acts only on a connected instance. It stops its sending
                ' thread before the array is replaced.
                Conn.Disconnect()
            Next
        End If

        'Initialize connection array
        ReDim Connx(MaxNrConnections - 1)

        'Initialize connections
        For i = 0 To Connx.Length - 1
            Connx(i) = New SeedTCP
            ' Passing i makes the ConnectionIndex reported in events match the index callers use
            ' here.
            Connx(i).Init(i, CommandLength, CommandQueueLength)
            AddHandler Connx(i).CommandResponse, AddressOf Me.CmdResponseHandler
        Next


        Return INIT_SUCCESS
    End Function


    Public Function Connect(ByVal ConnectionIndex As Integer, ByVal Host As String, ByVal Port As Integer, ByVal msTimeout As Integer) As Integer Implements _mSeedTCP.Connect
        ' The index is not range-checked here. Calling any of these before Init throws, because
        ' Connx is still Nothing.
        Return Connx(ConnectionIndex).Connect(Host, Port, msTimeout)
    End Function


    Public Function Disconnect(ByVal ConnectionIndex As Integer) As Integer Implements _mSeedTCP.Disconnect
        Return Connx(ConnectionIndex).Disconnect
    End Function


    Public Function IsConnected(ByVal ConnectionIndex As Integer) As Boolean Implements _mSeedTCP.IsConnected
        Return Connx(ConnectionIndex).IsConnected
    End Function


    Public Function SendCommand(ByVal ConnectionIndex As Integer, ByRef cmdBuf() As Byte, ByVal msTimeout As Integer, ByVal Blocking As Boolean, ByVal IgnoreResponse As Boolean) As Integer Implements _mSeedTCP.SendCommand
        Return Connx(ConnectionIndex).SendCommand(cmdBuf, msTimeout, Blocking, IgnoreResponse)
    End Function


    Private Sub CmdResponseHandler(ByVal ConnectionIndex As Integer, ByRef Response() As Byte, ByVal TimeoutExpired As Boolean)

        ' This runs on the connection's response thread, so COM handlers are called from that
        ' thread.
        RaiseEvent CommandResponse(ConnectionIndex, Response, TimeoutExpired)

    End Sub

End Class


<InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> Public Interface _mSeedTCP
    <DispId(2)> Function Init(ByVal MaxNrConnections As Integer, ByVal CommandLength As Integer, ByVal CommandQueueLength As Integer) As Integer
    <DispId(3)> Function Connect(ByVal ConnectionIndex As Integer, ByVal Host As String, ByVal Port As Integer, ByVal msTimeout As Integer) As Integer
    <DispId(4)> Function SendCommand(ByVal ConnectionIndex As Integer, ByRef cmdBuf() As Byte, ByVal msTimeout As Integer, ByVal Blocking As Boolean, ByVal IgnoreResponse As Boolean) As Integer
    <DispId(5)> Function Disconnect(ByVal ConnectionIndex As Integer) As Integer
    <DispId(6)> Function IsConnected(ByVal ConnectionIndex As Integer) As Boolean
End Interface


<InterfaceType(ComInterfaceType.InterfaceIsIDispatch)> Public Interface mSeedTCPEvents
    <DispId(1)> Sub CommandResponse(ByVal ConnectionIndex As Integer, ByRef Response() As Byte, ByVal TimeoutExpired As Boolean)
End Interface
