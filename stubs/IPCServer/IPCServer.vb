Option Explicit On

' Stand-in for the program whose IPC server OUIPC talks to. It holds the Name=Value pairs given on
' its command line, listens on 127.0.0.1 port 39999, and answers each line that equals a Name it
' holds with Name=Value and CRLF in ASCII; any other line gets no answer.

Public Module IPCServer


    Dim Values As New Dictionary(Of String, String)
    Dim Listener As Net.Sockets.TcpListener


    Public Sub Main(ByVal Pairs() As String)
        Start(Pairs)
        ' Serves until the process is stopped.
        Threading.Thread.Sleep(Threading.Timeout.Infinite)
    End Sub

    Public Sub Start(ByVal Pairs() As String)
        For Each Pair In Pairs
            Values(Pair.Substring(0, Pair.IndexOf("="))) = Pair.Substring(Pair.IndexOf("=") + 1)
        Next
        Listener = New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 39999)
        Listener.Start()
        Dim AcceptThread As New Threading.Thread(AddressOf AcceptThreadFunction)
        AcceptThread.IsBackground = True
        AcceptThread.Start()
    End Sub

    Private Sub AcceptThreadFunction()
        Do
            Dim Client = Listener.AcceptTcpClient
            ' Each client is served on its own thread, so several can be connected at once.
            Dim ClientThread As New Threading.Thread(Sub() Serve(Client))
            ClientThread.IsBackground = True
            ClientThread.Start()
        Loop
    End Sub

    Private Sub Serve(ByVal Client As Net.Sockets.TcpClient)
        Try
            Dim Stream = Client.GetStream
            Dim Reader As New IO.StreamReader(Stream, Text.Encoding.ASCII)
            Dim Line = Reader.ReadLine
            Do While Line IsNot Nothing
                If Values.ContainsKey(Line) Then
                    Dim Reply = Text.Encoding.ASCII.GetBytes(Line & "=" & Values(Line) & vbCrLf)
                    Stream.Write(Reply, 0, Reply.Length)
                End If
                Line = Reader.ReadLine
            Loop
        Catch ex As Exception

        End Try
        Client.Close()
    End Sub

End Module
