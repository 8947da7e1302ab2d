' Stand-in for a TNC reached over TCP: it listens on 127.0.0.1 (port from the first argument,
' 8000 if none), sends every byte it receives back to the sender and prints it as hex.
Imports System.Net
Imports System.Net.Sockets

Module EchoTnc

    Sub Main(ByVal args() As String)
        Dim intPort As Integer = If(args.Length > 0, CInt(args(0)), 8000)
        Dim objListener As New TcpListener(IPAddress.Loopback, intPort)
        objListener.Start()
        Console.WriteLine("EchoTnc listening on 127.0.0.1:" & intPort)
        Do
            Using objClient As TcpClient = objListener.AcceptTcpClient()
                Dim objStream As NetworkStream = objClient.GetStream()
                Dim bytBuffer(1023) As Byte
                Dim intCount As Integer = objStream.Read(bytBuffer, 0, bytBuffer.Length)
                While intCount > 0
                    Console.WriteLine(BitConverter.ToString(bytBuffer, 0, intCount))
                    objStream.Write(bytBuffer, 0, intCount)
                    intCount = objStream.Read(bytBuffer, 0, bytBuffer.Length)
                End While
            End Using
        Loop
    End Sub

End Module
