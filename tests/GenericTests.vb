Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports Xunit

' Serves what a test sets, by path, on 127.0.0.1 at a free port; any other path answers 404.
Friend Class LocalServer
    Implements IDisposable

    ''' <summary>
    ''' Dispose closes this listener, which makes the pending GetContextAsync in Serve throw and so
    ''' ends its loop.
    ''' </summary>
    Private ReadOnly listener As New HttpListener()
    Public ReadOnly Responses As New Dictionary(Of String, Byte())
    ''' <summary>
    ''' Only the first request's path and query is kept, because later TrySetResult calls do
    ''' nothing. Continuations run asynchronously, so a test awaiting this never runs inline on the
    ''' serve loop.
    ''' </summary>
    Public ReadOnly Requested As New TaskCompletionSource(Of String)(TaskCreationOptions.RunContinuationsAsynchronously)
    Public ReadOnly BaseUrl As String

    Public Sub New()
        ' Port 0 lets the OS choose a free port. The probe is stopped so that HttpListener can
        ' bind that same port.
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        BaseUrl = "http://127.0.0.1:" & CType(probe.LocalEndpoint, IPEndPoint).Port & "/"
        probe.Stop()
        listener.Prefixes.Add(BaseUrl)
        listener.Start()
        ' The serve loop is started without being awaited, so the constructor returns as soon as
        ' the listener is up.
        Task.Run(AddressOf Serve)
    End Sub

    Private Async Function Serve() As Task
        While listener.IsListening
            Dim context As HttpListenerContext
            Try
                context = Await listener.GetContextAsync()
            Catch ex As Exception
                Exit While
            End Try
            Requested.TrySetResult(context.Request.Url.PathAndQuery)
            Dim body As Byte() = Nothing
            ' Responses are looked up by AbsolutePath, so a query string never changes the match.
            ' A request such as "/adddownloadlog.php?..." with no entry gets a 404 but is still
            ' recorded in Requested.
            If Responses.TryGetValue(context.Request.Url.AbsolutePath, body) Then
                Await context.Response.OutputStream.WriteAsync(body, 0, body.Length)
            Else
                context.Response.StatusCode = 404
            End If
            ' Closing the response sends it to the client, including a 404 with an empty body.
            context.Response.Close()
        End While
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        listener.Close()
    End Sub
End Class

Public Class GenericTests

    <Fact>
    Public Async Function GetWebRequestAsync_ReturnsBody_AndNothingOn404() As Task
        Using server As New LocalServer()
            server.Responses("/getversioninfo.php") = Text.Encoding.UTF8.GetBytes("2.1.0.0")

            Assert.Equal("2.1.0.0", Await Generic.GetWebRequestAsync(server.BaseUrl & "getversioninfo.php"))
            Assert.Null(Await Generic.GetWebRequestAsync(server.BaseUrl & "missing.php"))
        End Using
    End Function

    <Fact>
    Public Async Function DownloadFileAsync_WritesServedBytes_AndThrowsOn404WithoutCreatingFile() As Task
        ' An upper bound of 20000 gives 20001 bytes. The seed 7 makes the content the same on
        ' every run.
        Dim zip(20000) As Byte
        Call New Random(7).NextBytes(zip)
        Dim folder = Directory.CreateTempSubdirectory().FullName
        Try
            Using server As New LocalServer()
                server.Responses("/stingray-portable-upgrade.zip") = zip
                Dim destination = Path.Combine(folder, "stingray-portable-upgrade.zip")

                Await Generic.DownloadFileAsync(server.BaseUrl & "stingray-portable-upgrade.zip", destination)
                Assert.Equal(zip, File.ReadAllBytes(destination))

                Dim missing = Path.Combine(folder, "missing.zip")
                Await Assert.ThrowsAsync(Of Net.Http.HttpRequestException)(
                    Function() Generic.DownloadFileAsync(server.BaseUrl & "missing.zip", missing))
                Assert.False(File.Exists(missing))
            End Using
        Finally
            Directory.Delete(folder, True)
        End Try
    End Function

    <Fact>
    Public Async Function MakeWebCall_ReachesServerWithLogQuery() As Task
        Using server As New LocalServer()
            Dim query = "?username=Updater&source=Updater&action=Upgraded Stingray&hostname=PC1&from=1.0.0.0&to=2.1.0.0"

            ' MakeWebCall is not awaited, so the test learns that the call arrived only through
            ' Requested.
            Generic.MakeWebCall(server.BaseUrl & "adddownloadlog.php" & query)

            ' The timeout makes a lost call fail the test instead of hanging it.
            Dim reached = Await server.Requested.Task.WaitAsync(TimeSpan.FromSeconds(30))
            ' Url.PathAndQuery returns the escaped form, so each space in the sent query comes
            ' back as %20.
            Assert.Equal("/adddownloadlog.php" & query.Replace(" ", "%20"), reached)
        End Using
    End Function

End Class
