' Stand-in for the real time computer and its watchport_stim.py, which can't be had here. It is
' written from what src/Form1.vb sends and expects, so that the port watcher can be started and
' tried on this machine: it is not the real script.
Imports System.Net
Imports System.Net.Sockets

Module WatchportStim
    ' The port watcher listens on portin and connects to portout.
    Const portin As Integer = 6001
    Const portout As Integer = 6002
    ' Where messages typed on standard input go: the last program that connected.
    Private program As IPAddress = IPAddress.Loopback

    Sub Main()
        Dim listener As New TcpListener(IPAddress.Loopback, portout)
        listener.Start()
        Console.WriteLine("Stand-in real time computer listening on 127.0.0.1:" & portout & "; type a message such as PARAMETER 7 3.5")
        Dim typing As New Threading.Thread(AddressOf SendTyped)
        typing.IsBackground = True
        typing.Start()
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim watching As New Threading.Thread(Sub() Watch(client))
            watching.IsBackground = True
            watching.Start()
        Loop
    End Sub

    ' Prints each line that the program sends, and answers its HELLO_REALTIME.
    Private Sub Watch(ByVal client As TcpClient)
        program = CType(client.Client.RemoteEndPoint, IPEndPoint).Address
        Using reader As New IO.StreamReader(client.GetStream(), Text.Encoding.ASCII)
            Dim line As String = reader.ReadLine()
            Do While line IsNot Nothing
                Console.WriteLine("< " & line)
                If line.StartsWith("HELLO_REALTIME") Then
                    SendMessage("HELLO_STIM")
                End If
                line = reader.ReadLine()
            Loop
        End Using
        Console.WriteLine("The program closed its connection")
    End Sub

    Private Sub SendTyped()
        Dim line As String = Console.ReadLine()
        Do While line IsNot Nothing
            SendMessage(line)
            line = Console.ReadLine()
        Loop
    End Sub

    ' One LF-ended message on a new connection to the program's listener, as AcceptTcp reads it.
    Private Sub SendMessage(ByVal message As String)
        Try
            Using client As New TcpClient()
                client.Connect(program, portin)
                Dim data As Byte() = Text.Encoding.ASCII.GetBytes(message & vbLf)
                client.GetStream().Write(data, 0, data.Length)
            End Using
            Console.WriteLine("> " & message)
        Catch ex As SocketException
            Console.WriteLine("Could not send " & message & ": " & ex.Message)
        End Try
    End Sub
End Module
