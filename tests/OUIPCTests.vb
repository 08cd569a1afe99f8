Option Explicit On

' Runs OUIPC against the stand-in IPC server, started in this process on 127.0.0.1 port 39999.

Public Class OUIPCTests


    ''' <summary>
    ''' 5000 characters, so the reply Long= plus this value plus CRLF is 5007 bytes, used to check
    ''' that a reply spread over several reads comes back whole.
    ''' </summary>
    Shared ReadOnly LongValue As New String("x"c, 5000)
    ' A server that the tests themselves play, on another loopback address.
    Shared ReadOnly Listener As New Net.Sockets.TcpListener(Net.IPAddress.Parse("127.0.0.3"), 39999)


    Shared Sub New()
        IPCServer.Start({"Volume=7", "Title=Demo Song", "Long=" & LongValue})
        Listener.Start()
    End Sub

    <Fact>
    Public Sub QuerySingleReturnsTheValueOfEachName()
        Dim IPC As New OVBIPC.OUIPC
        Assert.True(IPC.Connect())
        Assert.Equal("7", IPC.QuerySingle("Volume"))
        Assert.Equal("Demo Song", IPC.QuerySingle("Title"))
    End Sub

    <Fact>
    Public Sub ErrorsComeBackAsText()
        Dim IPC As New OVBIPC.OUIPC
        ' Before any Connect, QuerySingle gives the error as text instead of throwing.
        Assert.Equal("Not Connected", IPC.QuerySingle("Volume"))
        ' Nothing listens on this loopback address.
        Assert.False(IPC.Connect("127.0.0.2"))
        ' A failed Connect leaves the object not connected.
        Assert.False(IPC.Connected())
        Assert.True(IPC.Connect())
        Assert.Equal("General Error", IPC.QuerySingle("Missing"))
    End Sub

    <Fact>
    Public Sub AValueLongerThanOneReadComesBackWhole()
        Dim IPC As New OVBIPC.OUIPC
        Assert.True(IPC.Connect())
        Assert.Equal(LongValue, IPC.QuerySingle("Long"))
    End Sub

    <Fact>
    Public Sub OnlyTheReplyToTheCommandNowSentIsTaken()
        Dim IPC As New OVBIPC.OUIPC
        Assert.True(IPC.Connect("127.0.0.3"))
        ' Here the test plays the server and accepts the connection OUIPC just opened.
        Dim Stream = Listener.AcceptTcpClient.GetStream
        ' The late reply to an earlier query that timed out.
        Stream.Write(Text.Encoding.ASCII.GetBytes("Volume=6" & vbCrLf))
        ' Lets the stale line arrive first, so it already waits unread when the query starts.
        Threading.Thread.Sleep(200)
        ' Runs on another task because QuerySingle waits for a reply that this thread must send
        ' after reading the command.
        Dim Query = Task.Run(Function() IPC.QuerySingle("Volume"))
        Assert.Equal("Volume", New IO.StreamReader(Stream).ReadLine)
        ' VolumeMax also starts with Volume and comes first, so taking a line by prefix alone
        ' would give 10 instead of 7.
        Stream.Write(Text.Encoding.ASCII.GetBytes("VolumeMax=10" & vbCrLf & "Volume=7" & vbCrLf))
        Assert.Equal("7", Query.Result)
    End Sub

    <Fact>
    Public Sub AConnectionClosedByTheServerIsNoLongerConnected()
        Dim IPC As New OVBIPC.OUIPC
        Assert.True(IPC.Connect("127.0.0.3"))
        ' The sleep lets the close reach OUIPC before Connected is checked.
        Listener.AcceptTcpClient.Close()
        Threading.Thread.Sleep(200)
        Assert.False(IPC.Connected())
        Assert.Equal("Not Connected", IPC.QuerySingle("Volume"))
    End Sub

End Class
