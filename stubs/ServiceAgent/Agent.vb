' Stand-in for the customer-service agent's end, which can't be had here: a console program that
' listens on 127.0.0.1 at the agent number given on its command line, shows each 50-byte
' diagnostic packet the program sends, decoded the way send_diag_data packs it, and sends a
' 50-byte reply with byte 36 = 1 (grain scale update allowed) or 2 (software update allowed)
' when the agent types 1 or 2. Typing q closes the connection.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Module Agent
    Const PACKET_SIZE As Integer = 50

    Sub Main(ByVal args() As String)
        Dim port As Integer
        If args.Length <> 1 OrElse Not Integer.TryParse(args(0), port) OrElse port < 1 Then
            Console.WriteLine("Usage: ServiceAgent <agent number>")
            Environment.Exit(2)
        End If
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("Agent " & port & " waiting for a tester's program...")
        Do
            Using client As TcpClient = listener.AcceptTcpClient()
                Console.WriteLine("Connected. Type 1 to allow a grain scale update, 2 a software update, q to hang up.")
                Dim stream As NetworkStream = client.GetStream()
                Dim shower As New Thread(Sub() ShowPackets(stream)) With {.IsBackground = True}
                shower.Start()
                Do
                    Dim line As String = Console.ReadLine()
                    If line Is Nothing OrElse line.Trim() = "q" OrElse Not shower.IsAlive Then Exit Do
                    If line.Trim() = "1" OrElse line.Trim() = "2" Then
                        Dim reply(PACKET_SIZE - 1) As Byte
                        reply(36) = CByte(line.Trim())
                        stream.Write(reply, 0, reply.Length)
                    End If
                Loop
            End Using
            Console.WriteLine("Hung up.")
        Loop
    End Sub

    Sub ShowPackets(ByVal stream As NetworkStream)
        Dim packet(PACKET_SIZE - 1) As Byte
        Try
            Do
                Dim filled As Integer = 0
                Do While filled < PACKET_SIZE
                    Dim count As Integer = stream.Read(packet, filled, PACKET_SIZE - filled)
                    If count = 0 Then
                        Console.WriteLine("The program hung up.")
                        Exit Sub
                    End If
                    filled += count
                Loop
                Console.WriteLine(Describe(packet))
            Loop
        Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is ObjectDisposedException
        End Try
    End Sub

    ''' <summary>Bytes 0-9 are low byte first, from byte 18 on high byte first.</summary>
    Function Describe(ByVal p() As Byte) As String
        Dim keys As String = ""
        Dim names() As String = {"left", "right", "down", "up", "on", "centre"}
        For i As Integer = 0 To 5
            If p(10 + i) = 1 Then keys &= " " & names(i)
        Next
        Return String.Format("cell {0} adjust {1} ref {2} | temp {3}C | system bat {4}% backup bat {5}% | " &
                             "high offset {6} ref {7} | open offset {8} ref {9} | temp ref {10} | " &
                             "grain {11}.{12} software {13}.{14} | serial {15} made {16}/{17}/20{18} | keys:{19}",
                             p(3) * 256 + p(2), p(16), p(5) * 256 + p(4), (p(1) * 256 + p(0)) / 10,
                             p(9) * 256 + p(8), p(7) * 256 + p(6), p(17), p(18) * 256 + p(19), p(20), p(21) * 256 + p(22),
                             p(23) * 256 + p(24), p(25) * 256 + p(26), p(27), p(28) * 256 + p(29), p(30),
                             p(31) * 256 + p(32), p(34), p(33), p(35), If(keys = "", " none", keys))
    End Function
End Module
