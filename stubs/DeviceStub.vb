' Stand-in for the device: a TCP server on 127.0.0.1 that answers every read with the same bytes,
' ASCII letters upper-cased, so an answer can be told from its command.

Public Module DeviceStub

    Sub Main(ByVal args() As String)
        Dim Listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        Listener.Start()
        Console.WriteLine("Device stand-in listening on 127.0.0.1:" & args(0))
        Serve(Listener)
    End Sub

    ''' <summary>
    ''' Serves each accepted link on its own thread until the listener is stopped.
    ''' </summary>
    Public Sub Serve(ByVal Listener As TcpListener)
        While True
            Dim Client As TcpClient
            Try
                Client = Listener.AcceptTcpClient()
            Catch
                Exit While
            End Try
            Dim Link As New Thread(Sub() Answer(Client))
            Link.IsBackground = True
            Link.Start()
        End While
    End Sub

    Private Sub Answer(ByVal Client As TcpClient)
        Dim Buf(1023) As Byte
        Dim n As Integer
        Using Client
            Try
                Dim Stream = Client.GetStream()
                n = Stream.Read(Buf, 0, Buf.Length)
                While n > 0
                    For i = 0 To n - 1
                        If Buf(i) >= AscW("a"c) AndAlso Buf(i) <= AscW("z"c) Then Buf(i) -= 32
                    Next
                    Stream.Write(Buf, 0, n)
                    n = Stream.Read(Buf, 0, Buf.Length)
                End While
            Catch
            End Try
        End Using
    End Sub

End Module
