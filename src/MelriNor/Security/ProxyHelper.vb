' An HTTP module that relays each request to a back-end server and passes its reply back to the
' client. Init hooks PostAuthenticateRequest, and that handler calls ProxyRequest and then
' completes the request. ProxyRequest reloads the host and URL fields from application state on
' each call and picks the target from the origUrl query value. It forwards the user name, Accept
' and Cookie values, then branches on GET or POST to copy the back-end reply into the response.
Imports System.IO
Imports System.Net
Imports System.Web
Imports System.Security.Principal

Namespace MelriNor.Security
Public Class ProxyHelper
  Implements IHttpModule

  ''' <summary>
  ''' These fields are overwritten from application state at the start of each ProxyRequest call,
  ''' and nothing reads them before that.
  ''' </summary>
  Private clientHost As String
  Private realHost As String

  Private clientUrl As String
  Private realUrl As String

  Private loginPage As String
  Private logoutPage As String

  Private proxyUrl As String

  Public Sub Dispose() Implements System.Web.IHttpModule.Dispose
  End Sub

  Sub Init(ByVal context As HttpApplication) Implements IHttpModule.Init
    ' Running after authentication lets ProxyRequest see whether the caller is already
    ' authenticated.
    AddHandler context.PostAuthenticateRequest, AddressOf Me.Proxy_PostAuthenticateRequest
  End Sub

  Private Sub Proxy_PostAuthenticateRequest(ByVal source As Object, ByVal e As EventArgs)
    Dim application As HttpApplication = CType(source, HttpApplication)

    ProxyRequest(application)
    ' Ends the pipeline, so no local page handler runs after the proxied reply.
    application.CompleteRequest()

  End Sub

  Private Sub Proxy_Authenticate(ByVal source As Object, ByVal e As EventArgs)
  End Sub

  Private Function GetTargetUrl(ByVal originalUrl As String) As String

    ' Returns the URL unchanged, so the request goes to the origUrl value or the default page as
    ' given.
    Return originalUrl
  End Function

  Private Function GetIdentity() As GenericPrincipal
    'new original identity:
    Dim identity As New GenericIdentity("melrinor")
    ' The empty role array means the principal carries a name but no roles.
    Dim principal As New GenericPrincipal(identity, New String() {})
    Return principal
  End Function
  
  Private Sub ProxyRequest(ByRef application As HttpApplication)
    Dim context As HttpContext = application.Context

    Dim requestObj As HttpWebRequest
    Dim contentType As String ''HttpWebResponse.ContentType
    Dim responseObj As HttpWebResponse

    Dim responseStream As Stream

    Dim byteBuff() As Byte
    Dim bytesRead As Integer
    Dim memStream As MemoryStream

    Dim inStream As StreamReader
    Dim html As String
    Dim headerCounter As Integer

    Dim requestStreamReader As StreamReader

    Dim requestStreamWriter As StreamWriter
    Dim responseObj2 As HttpWebResponse
    Dim responseStream2 As Stream

    Dim inStream2 As StreamReader
    Dim html2 As String

    Dim headerCounter2 As Integer

    Dim requestType As String


    ' Anonymous callers get the fixed identity, so the FORMS-ID header below always has a user
    ' name.
    Dim firstTime As Boolean = Not context.Request.IsAuthenticated
    If firstTime Then 'anonymous
      context.User = GetIdentity()
    End If


    ' With Expect: 100-continue off, POST bodies are sent at once instead of waiting for an
    ' interim reply.
    ServicePointManager.Expect100Continue = False

    ' Each of these seven keys must be set in application state, because ToString on a missing key
    ' throws.
    clientHost = application.Application("clienthost").ToString
    realHost = application.Application("realhost").ToString

    clientUrl = application.Application("clienturl").ToString
    realUrl = application.Application("realurl").ToString

    loginPage = application.Application("loginpage").ToString
    logoutPage = application.Application("logoutpage").ToString

    proxyUrl = application.Application("proxyurl").ToString


    Dim originalUrl As String = String.Empty

    If context.Request.QueryString("origUrl") Is Nothing OrElse context.Request.QueryString("origUrl").Length.Equals(0) Then 'first time
      originalUrl = realUrl + "/default.aspx"
    Else
      originalUrl = context.Request.QueryString("origUrl")
    End If

    requestObj = HttpWebRequest.Create(GetTargetUrl(originalUrl))

    requestObj.Headers.Add("FORMS-ID", context.User.Identity.Name)

    ''make request
    requestObj.Credentials = CredentialCache.DefaultCredentials
    requestObj.Referer = realHost + proxyUrl
    requestObj.Accept = context.Request.Headers.Get("Accept")

    'if we have a cookie header, pass these cookies along
    requestObj.Headers.Add("Cookie", context.Request.Headers.Get("Cookie"))

    requestType = context.Request.RequestType
    If (requestType = "GET") Then

      responseObj = requestObj.GetResponse()
      responseStream = responseObj.GetResponseStream()
      contentType = responseObj.ContentType.ToLower()
      context.Response.ContentType = contentType

      ' Only types without html, xml or javascript take the byte path, e.g. "image/png". Here only
      ' ContentType is copied, not the other back-end headers.
      If Not contentType.Contains("html") AndAlso Not contentType.Contains("xml") AndAlso Not contentType.Contains("javascript") Then
        ' An upper bound of 1024 gives 1025 bytes. The loop stops when Read returns 0, so the
        ' whole body is held in memory before writing.
        byteBuff = New Byte(1024) {}

        bytesRead = 0

        memStream = New MemoryStream()
        Do
          bytesRead = responseStream.Read(byteBuff, 0, byteBuff.Length)
          memStream.Write(byteBuff, 0, bytesRead)
        Loop While Not bytesRead.Equals(0)

        context.Response.BinaryWrite(memStream.ToArray)

      Else


        ''clear headers
        context.Response.ClearHeaders()
        ''then copy the headers sent from the back-end server into the response
        ''that is going back to the client
        For headerCounter = 0 To responseObj.Headers.Count - 1

          ' Each back-end header is copied by index, after ClearHeaders removed the local
          ' defaults.
          context.Response.AddHeader(responseObj.Headers.Keys(headerCounter), responseObj.Headers(headerCounter))
        Next

        inStream = New StreamReader(responseStream)
        html = inStream.ReadToEnd()

        context.Response.Write(html)
        inStream.Close()
      End If

      ''close everything
      responseObj.Close()
      responseStream.Close()

      ' Response.End stops processing here, so CompleteRequest in the handler matters only for
      ' methods other than GET and POST.
      context.Response.End()

    ElseIf requestType = "POST" Then
      ''turn on POST
      requestObj.Method = "POST"

      ''pass on content-type and length
      requestObj.ContentType = context.Request.ContentType
      ' The client's Content-Length is reused, so exactly the client's body bytes must be written
      ' below.
      requestObj.ContentLength = context.Request.ContentLength

      ''copy the posted variables from the client and
      ''into the request that is going to the back-end server
      requestStreamReader = New StreamReader(context.Request.InputStream)
      requestStreamWriter = New StreamWriter(requestObj.GetRequestStream())
      ' Copying the base streams bypasses the reader and writer encodings, so the posted bytes
      ' pass through unchanged.
      requestStreamReader.BaseStream.CopyTo(requestStreamWriter.BaseStream)

      ' Closing the writer closes the request stream, which has to happen before GetResponse.
      requestStreamWriter.Close()
      requestStreamReader.Close()


      ''get the response from the back-end server
      responseObj2 = requestObj.GetResponse()
      responseStream2 = responseObj2.GetResponseStream()

      ' The POST reply is always copied as text with all headers, whatever its content type.
      context.Response.ClearHeaders()
      For headerCounter2 = 0 To responseObj2.Headers.Count - 1

        context.Response.AddHeader(responseObj2.Headers.Keys(headerCounter2), responseObj2.Headers(headerCounter2))
      Next

      inStream2 = New StreamReader(responseStream2)
      html2 = inStream2.ReadToEnd()

      context.Response.Write(html2)

      ''close everything
      responseObj2.Close()
      responseStream2.Close()
      inStream2.Close()

      context.Response.End()
    End If


  End Sub
End Class
End Namespace
