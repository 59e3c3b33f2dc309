Imports System.Net
Imports System.Threading.Tasks

Public Class RestTests

    Private Const Url As String = "http://127.0.0.1:18080/obranex/"

    ''' <summary>
    ''' Captured before the reply is written, so assertions can read it once the task has finished.
    ''' </summary>
    Private Class Received
        Public Method, ContentType, Body As String
        Public Headers As Specialized.NameValueCollection
    End Class

    ''' <summary>Answers one request at the SampleREST section's URL and tells what arrived.</summary>
    Private Shared Function Serve(status As Integer, reply As String, Optional itemRange As String = Nothing) As Task(Of Received)
        ' The listener is started before returning, so it is already bound when the test sends. It
        ' serves exactly one request and closes in Finally, freeing the port for the next Serve
        ' even if handling fails.
        Dim listener As New HttpListener
        listener.Prefixes.Add(Url)
        listener.Start()
        Return Task.Run(Function()
                            Try
                                Dim ctx As HttpListenerContext = listener.GetContext()
                                Dim got As New Received With {.Method = ctx.Request.HttpMethod, .ContentType = ctx.Request.ContentType,
                                    .Headers = ctx.Request.Headers, .Body = New StreamReader(ctx.Request.InputStream).ReadToEnd()}
                                ctx.Response.StatusCode = status
                                If itemRange IsNot Nothing Then ctx.Response.AddHeader("Item-Range", itemRange)
                                Dim bytes As Byte() = Text.Encoding.UTF8.GetBytes(reply)
                                ctx.Response.ContentLength64 = bytes.Length
                                ' A set length and no keep-alive let the client read the reply to
                                ' its end and drop the connection before the listener closes.
                                ctx.Response.KeepAlive = False
                                ctx.Response.OutputStream.Write(bytes, 0, bytes.Length)
                                ctx.Response.Close()
                                Return got
                            Finally
                                listener.Close()
                            End Try
                        End Function)
    End Function

    <Fact>
    Public Sub SectionRequestPostsBodyTypeAndToken()
        ' The section supplies the URL, POST and the JSON content type. The token goes into
        ' Authorization as given, and an empty token sends no header at all.
        Dim rest As New clsRESTWebServiceIntegration("SampleREST")
        Dim served As Task(Of Received) = Serve(200, "pong")
        Assert.Equal("pong", rest.sendRequest("{""ping"":1}", "tok123"))
        Dim got As Received = served.Result
        Assert.Equal("POST", got.Method)
        Assert.Equal("application/json", got.ContentType)
        Assert.Equal("tok123", got.Headers("Authorization"))
        Assert.Equal("{""ping"":1}", got.Body)

        served = Serve(200, "streamed")
        Assert.Equal("streamed", New StreamReader(rest.sendRequest_Stream("", "")).ReadToEnd())
        Assert.Null(served.Result.Headers("Authorization"))
    End Sub

    <Fact>
    Public Sub PutSendsItsBody()
        Dim served As Task(Of Received) = Serve(200, "")
        ' Arguments are URL, body, content type, method and token. An empty reply comes back as an
        ' empty string.
        Assert.Equal("", New clsRESTWebServiceIntegration().sendRequest(Url, "{""id"":7}", "application/json", "PUT", ""))
        Assert.True(served.Wait(5000))
        Assert.Equal("PUT", served.Result.Method)
        Assert.Equal("{""id"":7}", served.Result.Body)
    End Sub

    <Fact>
    Public Sub SendsHeadersAndPageRangeAndReadsItemRange()
        Dim rest As New clsRESTWebServiceIntegration()
        ' Sent as the Range header "items=0-24", then overwritten from the reply's Item-Range
        ' "items 25-49/100", giving low 25, high 49 and count 100.
        Dim range As New PageRange With {.Specifier = "items", .LowRange = 0, .HighRange = 24}
        Dim served As Task(Of Received) = Serve(200, "[]", "items 25-49/100")
        Dim headers As New Dictionary(Of String, String) From {{"X-Client", "obranex"}}
        Assert.Equal("[]", rest.sendRequest(Url, "", "application/json", "GET", "", headers, range))
        Assert.Equal("obranex", served.Result.Headers("X-Client"))
        Assert.Equal("items=0-24", served.Result.Headers("Range"))
        Assert.Equal({25, 49, 100}, {range.LowRange, range.HighRange, range.ItemCount})

        Dim none As PageRange = Nothing
        served = Serve(200, "[]", "items */0")
        rest.sendRequest(Url, "", "application/json", "GET", "", Nothing, none)
        Assert.Null(served.Result.Headers("Range"))
        Assert.Equal({0, 0, 0}, {none.LowRange, none.HighRange, none.ItemCount})
    End Sub

    <Fact>
    Public Sub HttpErrorIsReportedByMailOrOnlyLogged()
        Dim rest As New clsRESTWebServiceIntegration()
        rest.additionalExceptionInfo = Unique("info")
        ' A 404 makes sendRequest return Nothing. The error mail carries the reply body and the
        ' additionalExceptionInfo text, which keeps each mail findable.
        Dim served As Task(Of Received) = Serve(404, "missing " & rest.additionalExceptionInfo)
        Assert.Null(rest.sendRequest(Url, "x", "text/plain", "POST", ""))
        served.Wait()
        Dim mail As String = Mails("Subject: Error - ErrorHandlerGeneric", "missing " & rest.additionalExceptionInfo).Single()
        Assert.Contains("Additional Info:  : " & rest.additionalExceptionInfo, mail)

        ' With notifications suppressed, the result is still Nothing and the ErrorHandlerGeneric
        ' log entry is still written, but no mail is sent.
        rest.suppressExceptionNotifications = True
        rest.additionalExceptionInfo = Unique("quiet")
        served = Serve(404, "missing " & rest.additionalExceptionInfo)
        Assert.Null(rest.sendRequest(Url, "x", "text/plain", "POST", ""))
        served.Wait()
        Assert.Empty(Mails(rest.additionalExceptionInfo))
        Assert.Contains(LogEntries("OBRANEX", "ErrorHandlerGeneric"), Function(e) e.Message.Contains("missing " & rest.additionalExceptionInfo))
    End Sub

    <Fact>
    Public Sub SelfSignedHttpsIsRefusedUnlessIgnored()
        ' Clears any process-wide certificate callback an earlier test may have set, so only the
        ' class's own flag decides.
        ServicePointManager.ServerCertificateValidationCallback = Nothing
        ' The first flag ignores certificate errors. With False the self-signed server fails,
        ' Nothing comes back and one mail is sent; with True the page's HTML is returned.
        Dim strict As New clsRESTWebServiceIntegration(False, True)
        strict.additionalExceptionInfo = Unique("tls")
        Assert.Null(strict.sendRequest("https://127.0.0.1:18443/", "", "", "GET", ""))
        Assert.Single(Mails(strict.additionalExceptionInfo))
        Assert.Contains("<HTML>", New clsRESTWebServiceIntegration(True, True).sendRequest("https://127.0.0.1:18443/", "", "", "GET", ""))
        ' The ignore flag stays with the class's own requests.
        Assert.Throws(Of WebException)(Function() WebRequest.Create("https://127.0.0.1:18443/").GetResponse())
    End Sub

End Class
