Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading
Imports Xunit

Public Class UpdateTests

    <Fact>
    Public Sub CheckUpdateGivesOnlyAHigherListedVersionAndKeepsAnswering()
        Dim versions As String = Path.GetTempFileName()
        File.WriteAllText(versions, "alpha 1.2.9" & vbLf & "CLTInfo 9.0.0" & vbLf)
        ' Port 0 lets the system choose a free port, which LocalEndpoint then reports for the
        ' proxy.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        ' Serve never returns, so a background thread keeps it from holding the test process open.
        Dim server As New Thread(Sub() UpdateServer.UpdateServer.Serve(listener, versions))
        server.IsBackground = True
        server.Start()
        ' As the http_proxy setting points a run at the stand-in.
        WebRequest.DefaultWebProxy = New WebProxy("127.0.0.1", CType(listener.LocalEndpoint, IPEndPoint).Port)

        Assert.Equal("", clsUpdate.CheckUpdate("alpha", "1.2.9"))
        ' An installed 1.2.10 counts as newer than the listed 1.2.9, so versions must compare part
        ' by part as numbers. As text, "1.2.10" would sort below "1.2.9".
        Assert.Equal("", clsUpdate.CheckUpdate("alpha", "1.2.10"))
        Assert.Equal("1.2.9", clsUpdate.CheckUpdate("alpha", "1.2.3"))
        ' A name missing from the list gives "".
        Assert.Equal("", clsUpdate.CheckUpdate("beta", "1.0.0"))
        ' CLTInfo's own name and version 1.0.0.
        Assert.Equal("9.0.0", clsUpdate.CheckUpdate(GetType(clsUpdate).Assembly))
    End Sub

    <Fact>
    Public Sub CheckUpdateReadsAListThatArrivesInTwoParts()
        ' A server that sends the list's second line a moment after the first.
        Dim parts As String() = {"alpha 1.0.0" & vbLf, "beta 2.0.0" & vbLf}
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        ' This server answers one request only.
        Dim server As New Thread(
            Sub()
                Using client As TcpClient = listener.AcceptTcpClient()
                    Dim stream As NetworkStream = client.GetStream()
                    Dim reader As New StreamReader(stream, Encoding.ASCII)
                    ' In VB, Nothing equals "", so a closed connection also ends the header loop.
                    While reader.ReadLine() <> ""
                    End While
                    ' Content-Length covers both parts, so the client must keep reading past the
                    ' first write and the 300 ms pause.
                    Dim head As String = String.Format("HTTP/1.1 200 OK{0}Content-Length: {1}{0}{0}", vbCrLf, String.Concat(parts).Length)
                    For Each part As String In {head & parts(0), parts(1)}
                        ' The character count serves as the byte count because ASCII uses one byte
                        ' per character.
                        stream.Write(Encoding.ASCII.GetBytes(part), 0, part.Length)
                        stream.Flush()
                        Thread.Sleep(300)
                    Next
                End Using
            End Sub)
        server.IsBackground = True
        server.Start()
        WebRequest.DefaultWebProxy = New WebProxy("127.0.0.1", CType(listener.LocalEndpoint, IPEndPoint).Port)

        ' beta is on the second line only, so this passes only if the whole body is read.
        Assert.Equal("2.0.0", clsUpdate.CheckUpdate("beta", "1.0.0"))
    End Sub

End Class
