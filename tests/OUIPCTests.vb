Option Explicit On

' Runs OUIPC against the stand-in IPC server, started in this process on 127.0.0.1 port 39999.

Public Class OUIPCTests


    Shared ReadOnly LongValue As New String("x"c, 5000)


    Shared Sub New()
        IPCServer.Start({"Volume=7", "Title=Demo Song", "Long=" & LongValue})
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
        Assert.Equal("Not Connected", IPC.QuerySingle("Volume"))
        ' Nothing listens on this loopback address.
        Assert.False(IPC.Connect("127.0.0.2"))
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

End Class
