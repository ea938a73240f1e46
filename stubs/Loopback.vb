' Part of the server stand-ins (stubs/SqlServer, stubs/WebService): accepts connections on
' 127.0.0.1:PORT and serves each one on a thread of its own.
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

Module Loopback
    Sub Listen(port As Integer, name As String, serve As Action(Of TcpClient))
        Dim listener As New TcpListener(IPAddress.Loopback, port)
        listener.Start()
        Console.WriteLine("{0} listening on 127.0.0.1:{1}", name, port)
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim worker As New Thread(Sub() serve(client)) With {.IsBackground = True}
            worker.Start()
        Loop
    End Sub
End Module
