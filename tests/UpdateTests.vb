Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports Xunit

Public Class UpdateTests

    <Fact>
    Public Sub CheckUpdateGivesOnlyAHigherListedVersionAndKeepsAnswering()
        Dim versions As String = Path.GetTempFileName()
        File.WriteAllText(versions, "alpha 1.2.9" & vbLf & "CLTInfo 9.0.0" & vbLf)
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim server As New Thread(Sub() UpdateServer.UpdateServer.Serve(listener, versions))
        server.IsBackground = True
        server.Start()
        ' As the http_proxy setting points a run at the stand-in.
        WebRequest.DefaultWebProxy = New WebProxy("127.0.0.1", CType(listener.LocalEndpoint, IPEndPoint).Port)

        Assert.Equal("", clsUpdate.CheckUpdate("alpha", "1.2.9"))
        Assert.Equal("", clsUpdate.CheckUpdate("alpha", "1.2.10"))
        Assert.Equal("1.2.9", clsUpdate.CheckUpdate("alpha", "1.2.3"))
        Assert.Equal("", clsUpdate.CheckUpdate("beta", "1.0.0"))
        ' CLTInfo's own name and version 1.0.0.
        Assert.Equal("9.0.0", clsUpdate.CheckUpdate(GetType(clsUpdate).Assembly))
    End Sub

End Class
