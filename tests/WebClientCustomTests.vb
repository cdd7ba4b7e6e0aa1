Imports System.Net
Imports System.Net.Sockets
Imports Xunit

Public Class WebClientCustomTests
    <Fact>
    Public Sub GivesUpOnAServerThatNeverAnswers()
        ' The listener takes connections but never answers, so the request can only end by timing
        ' out.
        Dim server As New TcpListener(IPAddress.Loopback, 0)
        server.Start()
        Try
            Dim url = "http://127.0.0.1:" & CType(server.LocalEndpoint, IPEndPoint).Port & "/PCMonitorService.exe"
            Dim watch = Stopwatch.StartNew()
            Dim ex = Assert.Throws(Of WebException)(Function() New WebClientCustom(500).DownloadData(url))
            Assert.Equal(WebExceptionStatus.Timeout, ex.Status)
            ' The bound of 5 seconds leaves slack above 500 while still catching a client that
            ' waits far longer.
            Assert.InRange(watch.ElapsedMilliseconds, 0, 5000)
        Finally
            server.Stop()
        End Try
    End Sub
End Class
