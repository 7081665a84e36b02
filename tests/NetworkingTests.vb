''' <summary>
''' Tests the get and post calls of CXPlmNetworking against a one-shot local HttpListener. Each test
''' picks a free loopback port, starts Serve on it, makes the call and then reads served.Result,
''' which waits for the handler and returns what the server received. Serve answers exactly one
''' request and then closes, so a test calls Serve again before each further request on the same
''' port. The failure test checks that errors arrive as a plain Exception whose message starts with
''' the URL and contains every message in its inner chain.
''' </summary>
Public Class NetworkingTests

  Private Class Received
    Public Method, Path, Body, ContentType As String
  End Class

  ''' <summary>
  ''' Binding to port 0 makes the system choose an unused port, and the probe is stopped so that
  ''' HttpListener can bind the same number.
  ''' </summary>
  Private Shared Function FreePort() As Integer
    Dim probe As New TcpListener(IPAddress.Loopback, 0)
    probe.Start()
    Dim port As Integer = CType(probe.LocalEndpoint, IPEndPoint).Port
    probe.Stop()
    Return port
  End Function

  ' Serves one request on 127.0.0.1 with the given status and body, and records what came in.
  Private Shared Function Serve(port As Integer, status As Integer, body As String) As Task(Of Received)
    Dim listener As New HttpListener
    listener.Prefixes.Add($"http://127.0.0.1:{port}/")
    listener.Start()
    ' The listener is started before returning, so a request made right after Serve is not
    ' refused, and the blocking GetContext runs on a worker thread.
    Return Task.Run(Function()
                      Try
                        Dim ctx = listener.GetContext()
                        Dim got As New Received With {.Method = ctx.Request.HttpMethod, .Path = ctx.Request.Url.PathAndQuery, .ContentType = ctx.Request.ContentType}
                        ' The body is read before the response is written, so the payload of a
                        ' POST is recorded even when the status is an error.
                        Using reader As New StreamReader(ctx.Request.InputStream)
                          got.Body = reader.ReadToEnd()
                        End Using
                        ctx.Response.StatusCode = status
                        ' Disposing the writer closes the response stream, which completes the
                        ' response so that the client call can return.
                        Using writer As New StreamWriter(ctx.Response.OutputStream)
                          writer.Write(body)
                        End Using
                        Return got
                      Finally
                        ' Closing in Finally frees the port even when handling throws, so the next
                        ' Serve on the same port can bind it.
                        listener.Close()
                      End Try
                    End Function)
  End Function

  <Fact>
  Public Sub GetReturnsTheBody()
    Dim port = FreePort()
    Dim served = Serve(port, 200, "hello")
    ' The path is passed without a leading slash, yet the server sees "/data/item?id=7", so a
    ' slash comes between port and path and the query string survives.
    Assert.Equal("hello", New CXPlmNetworking().GetNetworkData("http", "127.0.0.1", port, "data/item?id=7"))
    Assert.Equal("GET", served.Result.Method)
    Assert.Equal("/data/item?id=7", served.Result.Path)

    ' A second Serve is needed because the first listener closed after its single request.
    served = Serve(port, 200, "again")
    Assert.Equal("again", New CXPlmNetworking().GetNetworkData2($"http://127.0.0.1:{port}/whole"))
    Assert.Equal("/whole", served.Result.Path)
  End Sub

  <Fact>
  Public Sub PostSendsPayloadAndContentType()
    Dim port = FreePort()
    Dim served = Serve(port, 200, "stored")
    ' The payload comes before the content type, and the server must see both unchanged.
    Assert.Equal("stored", New CXPlmNetworking().PostNetworkData("http", "127.0.0.1", port, "save", "{""a"":1}", "application/json"))
    Assert.Equal("POST", served.Result.Method)
    Assert.Equal("/save", served.Result.Path)
    Assert.Equal("{""a"":1}", served.Result.Body)
    Assert.Equal("application/json", served.Result.ContentType)

    served = Serve(port, 200, "ok")
    Assert.Equal("ok", New CXPlmNetworking().PostNetworkData2($"http://127.0.0.1:{port}/form", "x=1", "text/plain"))
    Assert.Equal("x=1", served.Result.Body)
    Assert.Equal("text/plain", served.Result.ContentType)
  End Sub

  <Fact>
  Public Sub FailuresThrowUrlAndWholeChain()
    Dim port = FreePort()
    Dim url = $"http://127.0.0.1:{port}/none"
    ' Nothing listens on this port yet, so the connection fails and the WebException must be
    ' wrapped with the URL in front.
    Dim ex = Assert.Throws(Of Exception)(Function() New CXPlmNetworking().GetNetworkData2(url))
    Assert.StartsWith(url & ": ", ex.Message)
    Assert.IsType(Of WebException)(ex.InnerException)
    Dim chain = ex.InnerException
    ' Each message down the inner chain must appear in the outer message, so no cause is lost.
    While chain IsNot Nothing
      Assert.Contains(chain.Message.Trim(), ex.Message)
      chain = chain.InnerException
    End While

    ' A 404 answer must also throw, while the server still records the posted body.
    Dim served = Serve(port, 404, "missing")
    ex = Assert.Throws(Of Exception)(Function() New CXPlmNetworking().PostNetworkData("http", "127.0.0.1", port, "gone", "p", "text/plain"))
    Assert.StartsWith($"http://127.0.0.1:{port}/gone: ", ex.Message)
    Assert.Contains("404", ex.Message)
    Assert.Equal("p", served.Result.Body)
  End Sub

End Class
