Option Explicit On

' Connects to the IPC server on this machine and prints the value of each name given on the
' command line.

Module Example

    Sub Main(ByVal Names() As String)
        Dim IPC As New OVBIPC.OUIPC
        If IPC.Connect() = False Then
            Console.WriteLine("No IPC server answers on port 39999.")
            Return
        End If
        For Each Name In Names
            Console.WriteLine(Name & ": " & IPC.QuerySingle(Name))
        Next
    End Sub

End Module
