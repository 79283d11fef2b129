' Stands in for a network label printer (raw TCP, as on port 9100): it listens on 127.0.0.1 at the port given
' and stores the bytes of each connection as one label file in the folder given.
' Usage: mono labelprinter.exe <port> <folder>
Imports System.IO
Imports System.Net
Imports System.Net.Sockets

Module LabelPrinter
    Sub Main(args As String())
        Dim folder As String = args(1)
        Directory.CreateDirectory(folder)
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Console.WriteLine("listening on 127.0.0.1:" & args(0))
        Dim count As Integer = Directory.GetFiles(folder, "*.prn").Length
        Do
            Using client As TcpClient = listener.AcceptTcpClient(), label As New MemoryStream()
                client.GetStream().CopyTo(label)
                count += 1
                Dim name As String = Path.Combine(folder, "label" & count.ToString("D4"))
                File.WriteAllBytes(name & ".tmp", label.ToArray())
                File.Move(name & ".tmp", name & ".prn")
            End Using
        Loop
    End Sub
End Module
