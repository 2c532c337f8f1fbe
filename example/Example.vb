' Sends the given commands to a device: the first blocking on connection 0, the others
' non-blocking, alternating between connections 0 and 1.
Module Example

    ''' <summary>
    ''' WithEvents is what lets Seed_CommandResponse subscribe to Seed's CommandResponse event
    ''' through its Handles clause.
    ''' </summary>
    Private WithEvents Seed As New mSeedTCP

    Sub Main(ByVal args() As String)
        Dim Host As String = args(0)
        Dim Port As Integer = CInt(args(1))
        Dim CmdLen As Integer = args(2).Length
        Dim rc As Integer

        ' Two connection slots are made, one for each connection opened below, and the length of
        ' args(2) sets the size of every command; a nonzero result is treated as a refusal.
        rc = Seed.Init(2, CmdLen, 4)
        Console.WriteLine("Init: " & rc)
        If rc <> 0 Then
            Console.WriteLine("Init refused the command length " & CmdLen)
            Return
        End If

        For c = 0 To 1
            rc = Seed.Connect(c, Host, Port, 2000)
            Console.WriteLine("Connect " & c & ": " & rc)
            If rc <> 0 Then
                Console.WriteLine("Connection " & c & " to " & Host & ":" & Port & " failed")
                Seed.Disconnect(0)
                Return
            End If
        Next

        ' Every command is fitted to the first command's length, so with args(2) = "abcd" the
        ' argument "xy" becomes "xy  " and "abcdef" becomes "abcd".
        Dim Buf() As Byte = ToCommand(args(2), CmdLen)
        rc = Seed.SendCommand(0, Buf, 1000, True, False)
        ' The blocking send writes the answer back into Buf, which is why Buf is printed after the
        ' call.
        Console.WriteLine("Blocking on 0: " & rc & ", answer " & Encoding.ASCII.GetString(Buf))

        For i = 3 To args.Length - 1
            ' For i = 3, 4, 5 the index is 0, 1, 0; the return codes are not checked, and answers
            ' come back later through Seed_CommandResponse.
            Seed.SendCommand((i - 3) Mod 2, ToCommand(args(i), CmdLen), 1000, False, False)
        Next

        For c = 0 To 1
            Console.WriteLine("IsConnected " & c & ": " & Seed.IsConnected(c))
        Next
        For c = 0 To 1
            Console.WriteLine("Disconnect " & c & ": " & Seed.Disconnect(c))
            Console.WriteLine("IsConnected " & c & ": " & Seed.IsConnected(c))
        Next
    End Sub

    ''' <summary>
    ''' The command's ASCII bytes, padded with spaces or cut to CmdLen.
    ''' </summary>
    Private Function ToCommand(ByVal Text As String, ByVal CmdLen As Integer) As Byte()
        ' PadRight makes short text at least CmdLen long, and Substring then cuts longer text down
        ' to exactly CmdLen.
        Return Encoding.ASCII.GetBytes(Text.PadRight(CmdLen).Substring(0, CmdLen))
    End Function

    Private Sub Seed_CommandResponse(ByVal ConnectionIndex As Integer, ByRef Response() As Byte, ByVal TimeoutExpired As Boolean) Handles Seed.CommandResponse
        Console.WriteLine("CommandResponse " & ConnectionIndex & ": " & Encoding.ASCII.GetString(Response) & ", TimeoutExpired " & TimeoutExpired)
    End Sub

End Module
