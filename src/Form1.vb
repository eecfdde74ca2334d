Imports System.Net.Sockets

Public Class StateObject
    ' Client socket.
    Public outSocket As System.Net.Sockets.Socket = Nothing
    Public inSocket As System.Net.Sockets.TcpListener = Nothing

End Class

Public Class CBURTcommunications
    'This is the class that supports moving to/from the real time computer

    Public Const portin As Integer = 6001
    Public Const portout As Integer = 6002
    Public Shared networkstream As System.Net.Sockets.NetworkStream
    Public Shared tcpClient As System.Net.Sockets.TcpClient
    Public Shared clientdata As String
    Private Shared sendDone As New System.Threading.ManualResetEvent(False)
    Private Shared listeningDone As New System.Threading.ManualResetEvent(False)
    Private Shared helloDone As New System.Threading.ManualResetEvent(False)
    Private Shared client As System.Net.Sockets.Socket
    Private Shared listensocket As System.Net.Sockets.TcpListener
    Public Const MAXPARMS As Integer = 256
    ''' <summary>
    ''' VB declares the upper bound, not the count, so this holds 257 slots, indices 0 through 256.
    ''' </summary>
    Public Shared Parameters(MAXPARMS) As Object
    Private Shared myOwningForm As Form1

    Public Function GetParameter(ByVal intParmNumber As Integer) As Object
        GetParameter = Parameters(intParmNumber)
    End Function
    Public Sub Handshake()
        listeningDone.Reset()
        Send(client, "HELLO_REALTIME " & System.Net.Dns.GetHostName & vbCrLf)
        sendDone.WaitOne()
        ' Blocks until a HELLO_STIM arrives on a separate inbound connection to port 6001, not as
        ' a reply on the outbound socket.
        helloDone.WaitOne()

    End Sub

    Public Sub SendParameter(strParmName As String, strParmValue As String)
        Send(client, "PARAMETER " & strParmName & " " & strParmValue & vbCrLf)
    End Sub

    '  The following method is called when a new client tries to connect.
    Public Shared Sub AcceptTcp(ByVal ar As IAsyncResult)
        ' Get the listener that handles the client request at port 6001.
        Dim listener As TcpListener = CType(ar.AsyncState, TcpListener)
        Dim buffer As Byte()
        ' End the operation and read the received data.
        tcpClient = listener.EndAcceptTcpClient(ar)

        networkstream = tcpClient.GetStream()
        ReDim buffer(tcpClient.ReceiveBufferSize)

        ' Each inbound connection carries one message: it is read up to its LF, or all of it when the
        ' peer closes without one, and the connection is then closed.
        Dim bytesRead As Integer = 0
        Dim count As Integer
        Do
            count = networkstream.Read(buffer, bytesRead, tcpClient.ReceiveBufferSize - bytesRead)
            bytesRead += count
        Loop Until count = 0 OrElse Array.IndexOf(buffer, CByte(10), 0, bytesRead) >= 0 OrElse bytesRead = tcpClient.ReceiveBufferSize
        clientdata = System.Text.Encoding.ASCII.GetString(buffer, 0, bytesRead)
        clientdata = clientdata.Split(CChar(vbLf))(0)
        ' Parsed from this copy: once the listener is re-armed, the next connection sets clientdata.
        Dim message As String = clientdata
        listeningDone.Set()
        Dim writer As System.IO.StreamWriter
        tcpClient.Close()
        ' We made one connection. To allow another client
        ' to connect, listen again.

        listener.Stop()    ' this line of code is unnecessary   
        listener.Start()   ' makes this listener instance active  

        ' Re-armed before parsing, so the next connection is accepted however this message is
        ' handled.
        listener.BeginAcceptTcpClient(New AsyncCallback(AddressOf AcceptTcp), listener)

        Dim parsedata() As String

        ' Fields are split on single spaces, so a value cannot contain a space; fields after the
        ' third are ignored.
        parsedata = message.Split(CChar(" "))
        Select Case parsedata(0)
            Case "HELLO_STIM"
                helloDone.Set()
            Case "PARAMETER"
                Dim parmNum As Integer
                If parsedata.Length < 3 Then
                    Exit Select
                End If
                ' The second field must be integer text, e.g. "PARAMETER 7 3.5" stores "3.5" in
                ' slot 7; a message with any other text there is ignored.
                If Not Integer.TryParse(parsedata(1), parmNum) Then
                    Exit Select
                End If
                If parmNum < 0 OrElse parmNum > UBound(Parameters) Then
                    Exit Select
                End If
                Parameters(parmNum) = parsedata(2)
                ' False overwrites rather than appends, so each file holds only the latest value,
                ' e.g. c:\temp\parm7.txt. A file that cannot be written is left as it is; the value
                ' is stored above all the same.
                Try
                    writer = New System.IO.StreamWriter("c:\temp\parm" & parmNum & ".txt", False)
                    Using writer
                        writer.WriteLine(parsedata(2))
                    End Using
                Catch
                End Try
        End Select
    End Sub

    Private Shared Sub Send(ByVal client As System.Net.Sockets.Socket, ByVal data As String)
        ' Reset here and set in SendCallback, so Handshake waits for this send to finish.
        sendDone.Reset()
        ' Convert the string data to byte data using ASCII encoding.
        Dim byteData As Byte()
        byteData = System.Text.Encoding.ASCII.GetBytes(data)

        ' Begin sending the data to the remote device.
        client.BeginSend(byteData, 0, byteData.Length, 0, _
            New AsyncCallback(AddressOf SendCallback), client)
        ' Requires myOwningForm, which only the constructor taking a form sets.
        myOwningForm.Label2.Text = ">" & data
    End Sub 'Send

    Private Shared Sub SendCallback(ByVal ar As IAsyncResult)
        '  Retrieve the socket from the state object.
        Dim client As Net.Sockets.Socket
        Dim bytesSent As Integer
        client = CType(ar.AsyncState, Net.Sockets.Socket)
        ' Complete sending the data to the remote device.
        bytesSent = client.EndSend(ar)
        sendDone.Set()
    End Sub 'SendCallback
    Public Sub New()
        Dim ipAddress As Net.IPAddress
        Dim ipHostInfo As System.Net.IPHostEntry


        listensocket = New TcpListener(portin)
        Dim stateobj As New StateObject()
        stateobj.inSocket = listensocket
        ' The listener starts before the outbound connect and greeting, so the HELLO_STIM reply
        ' has somewhere to land.
        listensocket.Start()

        'Accept a new connection
        listensocket.BeginAcceptTcpClient(New AsyncCallback(AddressOf AcceptTcp), listensocket)


        ipHostInfo = System.Net.Dns.Resolve(My.Settings.realtimeip)
        ipAddress = ipHostInfo.AddressList(0)
        Dim remoteEP As System.Net.IPEndPoint
        remoteEP = New Net.IPEndPoint(ipAddress, portout)
        client = New Net.Sockets.Socket(System.Net.Sockets.AddressFamily.InterNetwork, System.Net.Sockets.SocketType.Stream, System.Net.Sockets.ProtocolType.Tcp)
        Try
            client.Connect(remoteEP)
        Catch

            MsgBox("Could not make connection to real time machine. Is it running, and is watchport_stim.py running?")
            ' Rethrown after the message, so form load fails when the remote machine is
            ' unreachable.
            Throw
        End Try
    End Sub
    Public Sub New(ByVal owningForm As Windows.Forms.Form)
        Me.New()
        myOwningForm = CType(owningForm, Form1)

    End Sub

End Class

Public Class Form1
    Private CBURTcomms As CBURTcommunications

    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        CBURTcomms = New CBURTcommunications(Me)
        CBURTcomms.Handshake()

    End Sub
End Class
