'The real site that src/web.config names (realurl); each test sets how it answers, and it keeps what reached it.
Public Class RealSite
  Implements IDisposable

  ''' <summary>
  ''' Listens on the real site's address; each test's forwarded request arrives here.
  ''' </summary>
  Private ReadOnly listener As New HttpListener()
  Public Handle As Action(Of HttpListenerContext)
  ''' <summary>
  ''' Seen and Bodies are filled in arrival order, so the same index in both is the same request;
  ''' one instance serves the whole test class, so the test constructor clears both.
  ''' </summary>
  Public Seen As New List(Of HttpListenerRequest)
  Public Bodies As New List(Of String)

  Public Sub New()
    listener.Prefixes.Add("http://127.0.0.1:8082/")
    listener.Start()
    ' Runs one request at a time in the background: the body is read before Handle runs, so Bodies
    ' gets it whether or not the handler reads it, and the response is closed only after Handle
    ' has written the answer.
    Threading.Tasks.Task.Run(
      Sub()
        While listener.IsListening
          Dim context As HttpListenerContext = listener.GetContext()
          Seen.Add(context.Request)
          Bodies.Add(New IO.StreamReader(context.Request.InputStream).ReadToEnd())
          Handle(context)
          context.Response.Close()
        End While
      End Sub)
  End Sub

  ''' <summary>
  ''' The X-Real-Site header lets tests check that the real site's headers reach the caller through
  ''' the helper.
  ''' </summary>
  Public Shared Sub Answer(ByVal context As HttpListenerContext, ByVal contentType As String, ByVal body As Byte())
    context.Response.ContentType = contentType
    context.Response.AddHeader("X-Real-Site", "yes")
    context.Response.OutputStream.Write(body, 0, body.Length)
  End Sub

  Public Sub Dispose() Implements IDisposable.Dispose
    listener.Close()
  End Sub
End Class

''' <summary>
''' With IClassFixture, xUnit shares one RealSite among these tests but builds a new
''' ProxyHelperTests for each test.
''' </summary>
Public Class ProxyHelperTests
  Implements IClassFixture(Of RealSite)

  ''' <summary>
  ''' The helper under test, which passes requests on to the RealSite listener on port 8082.
  ''' </summary>
  Private Const Helper As String = "http://127.0.0.1:8080/helper/"
  Private ReadOnly realSite As RealSite
  ''' <summary>
  ''' With cookies off, the Cookie header added by hand is sent exactly as written, and with
  ''' redirects off the helper's own response comes back unchanged.
  ''' </summary>
  Private ReadOnly client As New HttpClient(New HttpClientHandler With {.UseCookies = False, .AllowAutoRedirect = False})

  Public Sub New(ByVal realSite As RealSite)
    Me.realSite = realSite
    realSite.Seen.Clear()
    realSite.Bodies.Clear()
  End Sub

  <Fact>
  Public Async Function RequestsAreForwardedToTheRealSiteAsTheUser() As Threading.Tasks.Task
    realSite.Handle = Sub(context) RealSite.Answer(context, "text/html", Text.Encoding.UTF8.GetBytes("<p>page</p>"))
    ' The path carries no origUrl, so the asserts below expect the real site to receive
    ' /default.aspx.
    Dim request As New HttpRequestMessage(HttpMethod.Get, Helper + "any/page.aspx")
    request.Headers.Add("Cookie", "user=ann")
    request.Headers.Add("Accept", "text/html")

    Dim response As HttpResponseMessage = Await client.SendAsync(request)
    Dim other As HttpResponseMessage = Await client.GetAsync(Helper + "?origUrl=" + Uri.EscapeDataString("http://127.0.0.1:8082/other.aspx?x=1"))

    ' Each request is awaited before the next is sent, so Seen(0) is the page request and Seen(1)
    ' is the origUrl request.
    Dim first As HttpListenerRequest = realSite.Seen(0)
    Assert.Equal("/default.aspx", first.RawUrl)
    Assert.Equal("melrinor", first.Headers("FORMS-ID"))
    Assert.Equal("user=ann", first.Headers("Cookie"))
    Assert.Equal("text/html", first.Headers("Accept"))
    Assert.Equal("http://127.0.0.1:8082/helper", first.Headers("Referer"))
    Assert.Equal("/other.aspx?x=1", realSite.Seen(1).RawUrl)
    'html comes back as text with the real site's headers
    Assert.Equal("<p>page</p>", Await response.Content.ReadAsStringAsync())
    Assert.Equal("yes", response.Headers.GetValues("X-Real-Site").Single())
  End Function

  <Fact>
  Public Async Function OtherContentComesBackByteForByte() As Threading.Tasks.Task
    ' Seed 1 gives the same 5000 bytes on every run; random bytes fail the check if the helper
    ' decodes them as text.
    Dim image(4999) As Byte
    Dim random As New Random(1)
    random.NextBytes(image)
    realSite.Handle = Sub(context) RealSite.Answer(context, "image/png", image)

    Dim response As HttpResponseMessage = Await client.GetAsync(Helper + "?origUrl=" + Uri.EscapeDataString("http://127.0.0.1:8082/logo.png"))

    Assert.Equal("image/png", response.Content.Headers.ContentType.MediaType)
    Assert.Equal(image, Await response.Content.ReadAsByteArrayAsync())
  End Function

  <Fact>
  Public Async Function PostedFormReachesTheRealSite() As Threading.Tasks.Task
    realSite.Handle = Sub(context) RealSite.Answer(context, "text/html", Text.Encoding.UTF8.GetBytes("saved"))

    Dim response As HttpResponseMessage = Await client.PostAsync(Helper + "?origUrl=" + Uri.EscapeDataString("http://127.0.0.1:8082/save.aspx"),
      New StringContent("name=ann&age=7", Text.Encoding.ASCII, "application/x-www-form-urlencoded"))

    Assert.Equal("POST", realSite.Seen(0).HttpMethod)
    Assert.Equal("/save.aspx", realSite.Seen(0).RawUrl)
    ' StartsWith allows a charset suffix after the media type.
    Assert.StartsWith("application/x-www-form-urlencoded", realSite.Seen(0).ContentType)
    Assert.Equal("name=ann&age=7", realSite.Bodies(0))
    Assert.Equal("saved", Await response.Content.ReadAsStringAsync())
    Assert.Equal("yes", response.Headers.GetValues("X-Real-Site").Single())

    'a body that is not text, such as a file, goes on as it is
    response = Await client.PostAsync(Helper + "?origUrl=" + Uri.EscapeDataString("http://127.0.0.1:8082/save.aspx"),
      New ByteArrayContent(New Byte() {0, 233, 255}))

    Assert.Equal("saved", Await response.Content.ReadAsStringAsync())
  End Function
End Class
