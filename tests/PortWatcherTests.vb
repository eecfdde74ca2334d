Imports System.Configuration
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Reflection

' Plays the real time computer on 127.0.0.1 and shows one Form1 for all the tests, since
' CBURTcommunications can listen on its port only once in a process.
Public Class PortWatcherFixture
    Implements IDisposable

    Public ReadOnly Form As WindowsApplication1.Form1
    Public ReadOnly Comms As WindowsApplication1.CBURTcommunications
    Public ReadOnly Greeting As String
    Public ReadOnly LabelAfterLoad As String
    Public ReadOnly ReceivedBeforeLoadReturned As String
    Private ReadOnly peer As TcpListener
    Private peerStream As NetworkStream

    Public Sub New()
        Dim settingsType As Type = GetType(WindowsApplication1.Form1).Assembly.GetType("WindowsApplication1.My.MySettings")
        Dim settings As ApplicationSettingsBase = CType(settingsType.GetProperty("Default").GetValue(Nothing), ApplicationSettingsBase)
        settings("realtimeip") = "127.0.0.1"
        For Each name As String In Directory.GetFiles(".", "c:\temp\parm*.txt")
            File.Delete(name)
        Next
        peer = New TcpListener(IPAddress.Loopback, WindowsApplication1.CBURTcommunications.portout)
        peer.Start()
        Dim greeter As Threading.Tasks.Task(Of String) = Threading.Tasks.Task.Run(
            Function()
                peerStream = peer.AcceptTcpClient().GetStream()
                Dim hello As String = ReadLine()
                ' Answers late, so that a load that does not wait for the answer is seen.
                Threading.Thread.Sleep(1000)
                SendToProgram("HELLO_STIM")
                Return hello
            End Function)
        Form = New WindowsApplication1.Form1()
        Form.Show()
        ReceivedBeforeLoadReturned = WindowsApplication1.CBURTcommunications.clientdata
        Greeting = greeter.Result
        LabelAfterLoad = Form.Controls("Label2").Text
        Comms = CType(GetType(WindowsApplication1.Form1).GetField("CBURTcomms", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Form), WindowsApplication1.CBURTcommunications)
    End Sub

    ' One LF-ended message on a new connection to the program's listener. AcceptTcp stops and
    ' restarts its listener after each read, dropping connections queued meanwhile, so this waits
    ' until the message has been read and the listener has had time to take the next.
    Public Sub SendToProgram(ByVal message As String)
        SendInPieces(message, message & vbLf)
    End Sub

    ' Writes the pieces on one connection, 200 ms apart, so that each arrives in a read of its own.
    Public Sub SendInPieces(ByVal message As String, ByVal ParamArray pieces As String())
        Using client As New TcpClient("127.0.0.1", WindowsApplication1.CBURTcommunications.portin)
            For i As Integer = 0 To pieces.Length - 1
                If i > 0 Then Threading.Thread.Sleep(200)
                Dim data As Byte() = Text.Encoding.ASCII.GetBytes(pieces(i))
                client.GetStream().Write(data, 0, data.Length)
            Next
        End Using
        WaitFor(Function() WindowsApplication1.CBURTcommunications.clientdata = message)
        Threading.Thread.Sleep(200)
    End Sub

    ' Runs AcceptTcp on this thread for one message sent to a listener of the test's own: an
    ' exception that would escape the callback, and end the program, fails the test instead.
    Public Shared Sub AcceptOnThisThread(ByVal message As String)
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim accepting As IAsyncResult = listener.BeginAcceptTcpClient(Nothing, listener)
        Using client As New TcpClient("127.0.0.1", CType(listener.LocalEndpoint, IPEndPoint).Port)
            Dim data As Byte() = Text.Encoding.ASCII.GetBytes(message & vbLf)
            client.GetStream().Write(data, 0, data.Length)
            WindowsApplication1.CBURTcommunications.AcceptTcp(accepting)
        End Using
    End Sub

    Public Shared Sub WaitFor(ByVal condition As Func(Of Boolean))
        Dim limit As Date = Date.Now.AddSeconds(10)
        Do Until condition()
            Assert.True(Date.Now < limit, "timed out")
            Threading.Thread.Sleep(20)
        Loop
    End Sub

    ' What the program sent up to and including the next LF.
    Public Function ReadLine() As String
        peerStream.ReadTimeout = 10000
        Dim line As New Text.StringBuilder()
        Dim b As Integer = peerStream.ReadByte()
        Do While b >= 0
            line.Append(ChrW(b))
            If b = 10 Then Exit Do
            b = peerStream.ReadByte()
        Loop
        Return line.ToString()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        peer.Stop()
    End Sub
End Class

Public Class PortWatcherTests
    Implements IClassFixture(Of PortWatcherFixture)

    Private ReadOnly watcher As PortWatcherFixture

    Public Sub New(ByVal fixture As PortWatcherFixture)
        watcher = fixture
    End Sub

    Private Shared Function FileText(ByVal slot As Integer) As String
        Dim name As String = "c:\temp\parm" & slot & ".txt"
        If Not File.Exists(name) Then Return Nothing
        Return File.ReadAllText(name).TrimEnd()
    End Function

    <Fact>
    Public Sub LoadGreetsTheRealTimeComputerAndReturnsAfterHelloStim()
        Dim expected As String = "HELLO_REALTIME " & Dns.GetHostName() & vbCrLf
        Assert.Equal(expected, watcher.Greeting)
        Assert.Equal(">" & expected, watcher.LabelAfterLoad)
        Assert.Equal("HELLO_STIM", watcher.ReceivedBeforeLoadReturned)
    End Sub

    <Fact>
    Public Sub ReceivedParameterIsStoredAndWrittenAndALaterOneReplacesIt()
        watcher.SendToProgram("PARAMETER 7 3.5")
        PortWatcherFixture.WaitFor(Function() FileText(7) = "3.5")
        Assert.Equal("3.5", watcher.Comms.GetParameter(7))
        watcher.SendToProgram("PARAMETER 7 4.25")
        PortWatcherFixture.WaitFor(Function() FileText(7) = "4.25")
        Assert.Equal("4.25", watcher.Comms.GetParameter(7))
    End Sub

    <Fact>
    Public Sub MessageSplitAcrossReadsOrWithoutLineFeedIsTaken()
        watcher.SendInPieces("PARAMETER 5 2.5", "PARAMETER 5 2.", "5" & vbLf)
        PortWatcherFixture.WaitFor(Function() FileText(5) = "2.5")
        Assert.Equal("2.5", watcher.Comms.GetParameter(5))
        watcher.SendInPieces("PARAMETER 6 1.5", "PARAMETER 6 1.5")
        PortWatcherFixture.WaitFor(Function() FileText(6) = "1.5")
        Assert.Equal("1.5", watcher.Comms.GetParameter(6))
    End Sub

    <Fact>
    Public Sub ValueIsKeptWhenItsFileCannotBeWritten()
        Directory.CreateDirectory("c:\temp\parm10.txt")
        PortWatcherFixture.AcceptOnThisThread("PARAMETER 10 kept")
        Assert.Equal("kept", watcher.Comms.GetParameter(10))
    End Sub

    <Fact>
    Public Sub SendParameterSendsItToTheRealTimeComputer()
        watcher.Comms.SendParameter("gain", "2")
        Assert.Equal("PARAMETER gain 2" & vbCrLf, watcher.ReadLine())
        Assert.Equal(">PARAMETER gain 2" & vbCrLf, watcher.Form.Controls("Label2").Text)
    End Sub

    <Fact>
    Public Sub ShortMessageSlotNotANumberAndSlotPast256AreIgnoredAndTheNextIsTaken()
        watcher.SendToProgram("PARAMETER 9")
        PortWatcherFixture.AcceptOnThisThread("PARAMETER x 1")
        watcher.SendToProgram("PARAMETER 257 1")
        watcher.SendToProgram("PARAMETER 256 last")
        PortWatcherFixture.WaitFor(Function() FileText(256) = "last")
        Assert.Equal("last", watcher.Comms.GetParameter(256))
        Assert.Null(watcher.Comms.GetParameter(9))
        Assert.Null(FileText(9))
        Assert.Null(FileText(257))
    End Sub
End Class
