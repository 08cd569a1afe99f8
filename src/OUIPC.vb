' Sends text commands to a line-based server on TCP port 39999 and collects its replies. Connect
' opens the socket and starts a background receive thread. That thread splits incoming
' CRLF-terminated lines into a shared list. QuerySingle sends one command and polls that list for
' the line starting with the command and "=".
Option Explicit On

Imports System.Net.Sockets
Imports System.Text

Public Class OUIPC


    Dim TCPClient As New TcpClient
    Dim NetworkStream As NetworkStream
    Dim ReceiveThread As Threading.Thread
    Dim ReceiveBuffer As String
    ''' <summary>
    ''' Lines received but not yet claimed by a query; the receive thread adds and QuerySingle
    ''' removes, both under a lock on this list.
    ''' </summary>
    Dim PendingResponses As New List(Of String)


    Public Function Connected() As Boolean
        Return TCPClient.Connected
    End Function

    Public Function Connect(Optional ByVal host As String = "127.0.0.1") As Boolean
        Try
            ' A failed connect is ignored here; the Connected check below then makes Connect
            ' return False.
            TCPClient = New TcpClient(host, 39999)
        Catch ex As Exception

        End Try
        If TCPClient.Connected Then
            NetworkStream = TCPClient.GetStream
            ReceiveThread = New Threading.Thread(AddressOf ReceiveThreadFunction)
            ReceiveThread.IsBackground = True
            ReceiveThread.Start()
            Return True
        End If
        Return False
    End Function

    Public Function QuerySingle(ByVal Command As String) As String
        Try
            If TCPClient.Connected = False Then
                Return "Not Connected"
            End If
            ' A late reply to an earlier query of this command that timed out is no answer to this
            ' one.
            Dim Reply = Command & "="
            SyncLock PendingResponses
                PendingResponses.RemoveAll(Function(Response) Response.StartsWith(Reply))
            End SyncLock
            NetworkStream.Write(Encoding.ASCII.GetBytes(Command & vbCrLf), 0, Command.Length + 2)
            Dim StartTick = Environment.TickCount64
            ' TickCount64 counts milliseconds, so replies are polled for at most five seconds, or
            ' until disconnect.
            Do While TCPClient.Connected And Environment.TickCount64 < StartTick + 5000
                SyncLock PendingResponses
                    For Index = 0 To PendingResponses.Count - 1
                        If PendingResponses(Index).StartsWith(Reply) Then
                            ' The value is the text after the first "=", so for the command "VOL"
                            ' the line "VOL=75" yields "75".
                            Dim PendingValue = PendingResponses(Index).Substring(PendingResponses(Index).IndexOf("=") + 1)
                            ' Returning right after RemoveAt keeps the loop from running over the
                            ' shortened list.
                            PendingResponses.RemoveAt(Index)
                            Return PendingValue
                        End If
                    Next
                End SyncLock
                Threading.Thread.Sleep(1)
            Loop
            ' Reached when no matching line arrives in time or the connection drops.
            Return "General Error"
        Catch ex As Exception
            Return ex.Message
        End Try
    End Function

    Private Sub ReceiveThreadFunction()
        If TCPClient.Connected Then
            Dim ChunkBuffer(1024) As Byte
            Try
                ' A read of no bytes means that the server closed the connection.
                If NetworkStream.Read(ChunkBuffer, 0, 1024) = 0 Then TCPClient.Close()
            Catch ex As Exception

            End Try
            Dim ChunkString As String = Encoding.ASCII.GetString(ChunkBuffer)
            ' The buffer is new on each call, so the first zero byte marks where the received data
            ' ends.
            ChunkString = ChunkString.Substring(0, ChunkString.IndexOf(Chr(0)))
            ReceiveBuffer = ReceiveBuffer & ChunkString
            Do While ReceiveBuffer.Contains(vbCrLf)
                SyncLock PendingResponses
                    PendingResponses.Add(ReceiveBuffer.Substring(0, ReceiveBuffer.IndexOf(vbCrLf)))
                End SyncLock
                ' Skips the two CRLF characters. For "A=1" CRLF "B=", "A=1" is queued and "B="
                ' stays for the next chunk.
                ReceiveBuffer = ReceiveBuffer.Substring(ReceiveBuffer.IndexOf(vbCrLf) + 2)
            Loop
            If TCPClient.Connected Then
                ' Each call handles a single read, so reading continues in a fresh background
                ' thread.
                ReceiveThread = New Threading.Thread(AddressOf ReceiveThreadFunction)
                ReceiveThread.IsBackground = True
                ReceiveThread.Start()
            End If
        End If
    End Sub

End Class
