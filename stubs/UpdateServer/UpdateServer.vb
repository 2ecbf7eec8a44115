' Stand-in for the update server that clsUpdate.CheckUpdate reads (http://updates.example/Versions.txt),
' which can't be had here. It answers every HTTP GET, whatever its host and path, with a versions list,
' one "name version" line a program, and keeps the connection open for the next request. A run
' reaches it through the proxy setting.
' Usage: UpdateServer.exe port [versions file]; the file defaults to Versions.txt beside the program.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Public Module UpdateServer

    Sub Main(args As String())
        Dim versionsFile As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Versions.txt")
        If args.Length > 1 Then versionsFile = args(1)
        Dim listener As New TcpListener(IPAddress.Loopback, CInt(args(0)))
        listener.Start()
        Console.WriteLine("Serving {0} on 127.0.0.1:{1}", versionsFile, args(0))
        Serve(listener, versionsFile)
    End Sub

    ''' <summary>
    ''' Accepts connections on a started listener, each answered on a thread of its own.
    ''' </summary>
    Public Sub Serve(listener As TcpListener, versionsFile As String)
        Do
            Dim client As TcpClient = listener.AcceptTcpClient()
            Dim worker As New Thread(Sub() Answer(client, versionsFile))
            worker.IsBackground = True
            worker.Start()
        Loop
    End Sub

    Private Sub Answer(client As TcpClient, versionsFile As String)
        Using client
            Dim stream As NetworkStream = client.GetStream()
            Dim reader As New StreamReader(stream, Encoding.ASCII)
            ' A request line, then header lines up to a blank one; a closed connection ends it.
            While Not String.IsNullOrEmpty(reader.ReadLine())
                While Not String.IsNullOrEmpty(reader.ReadLine())
                End While
                Dim body As Byte() = File.ReadAllBytes(versionsFile)
                Dim head As Byte() = Encoding.ASCII.GetBytes(String.Format(
                    "HTTP/1.1 200 OK{0}Content-Type: text/plain{0}Content-Length: {1}{0}{0}", vbCrLf, body.Length))
                stream.Write(head, 0, head.Length)
                stream.Write(body, 0, body.Length)
            End While
        End Using
    End Sub

End Module
