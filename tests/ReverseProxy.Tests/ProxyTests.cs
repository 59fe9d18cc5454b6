using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading.Tasks;
using Xunit;

namespace ReverseProxy.Tests
{
	// The back-end site that web.config's BackEndSite names; each test sets how it answers, and it keeps what reached it.
	public class BackEnd : IDisposable
	{
		readonly HttpListener listener = new HttpListener();
		/// <summary>
		/// Called for every incoming request on the listener's background loop, so a test must
		/// assign it before sending anything; it receives the request body already read as a
		/// string.
		/// </summary>
		public Action<HttpListenerContext, string> Handle;
		/// <summary>
		/// One entry per request, in arrival order, formatted as "METHOD rawurl body"; a GET with
		/// no body leaves a trailing space, which is why several asserts end in a space.
		/// </summary>
		public List<string> Seen = new List<string>();

		public BackEnd()
		{
			listener.Prefixes.Add("http://127.0.0.1:8081/");
			listener.Prefixes.Add("http://127.0.0.1:8083/"); // another host
			listener.Start();
			// The loop runs in the background so the constructor returns, and it serves requests
			// strictly one at a time.
			Task.Run(async () =>
			{
				while (listener.IsListening)
				{
					HttpListenerContext context = await listener.GetContextAsync();
					// The body is read in full before Handle runs, so the Seen entry and the
					// handler both see the complete payload.
					string body = new StreamReader(context.Request.InputStream).ReadToEnd();
					lock (Seen) Seen.Add(context.Request.HttpMethod + " " + context.Request.RawUrl + " " + body);
					Handle(context, body);
					// The response is closed after every handler, so a handler that only sets a
					// redirect, or sets nothing at all, still completes with the listener's
					// defaults.
					context.Response.Close();
				}
			});
		}

		public static void Answer(HttpListenerContext context, string contentType, byte[] body, int status = 200)
		{
			// Status and content type are set before writing, because HttpListener sends the
			// headers once output begins.
			context.Response.StatusCode = status;
			context.Response.ContentType = contentType;
			context.Response.OutputStream.Write(body, 0, body.Length);
		}

		public void Dispose() { listener.Close(); }
	}

	public class ProxyTests : IClassFixture<BackEnd>
	{
		const string Proxy = "http://127.0.0.1:8080/proxy";
		readonly BackEnd backEnd;
		/// <summary>
		/// Automatic redirects, cookies and decompression are all off, so tests see the proxy's own
		/// 302s, raw Set-Cookie headers and Content-Encoding, and send Cookie headers exactly as
		/// added.
		/// </summary>
		readonly HttpClient client = new HttpClient(new HttpClientHandler { AllowAutoRedirect = false, UseCookies = false, AutomaticDecompression = DecompressionMethods.None });

		public ProxyTests(BackEnd backEnd)
		{
			this.backEnd = backEnd;
			// xUnit creates a new ProxyTests for each test but reuses the fixture, so clearing
			// here keeps one test's requests out of the next test's asserts.
			backEnd.Seen.Clear();
		}

		static byte[] Utf8(string text) { return Encoding.UTF8.GetBytes(text); }

		const string Page = "<a href=\"/a/b.html\">b</a><div style=\"background:url(/bg.png)\"></div><a href='http://127.0.0.1:8081/c.html'>c</a>";

		[Fact]
		public async Task GetRewritesLinksOfHtmlAndJavascript()
		{
			// The same markup is served as HTML and as JavaScript, to check that both content
			// types are rewritten the same way.
			backEnd.Handle = (context, body) => BackEnd.Answer(context, context.Request.Url.AbsolutePath.EndsWith(".js") ? "application/javascript" : "text/html", Utf8(Page));

			string html = await client.GetStringAsync(Proxy + "/dir/page.html?q=1");
			string script = await client.GetStringAsync(Proxy + "/dir/code.js");

			Assert.Equal("GET /dir/page.html?q=1 ", backEnd.Seen[0]);
			// Root-relative /a/b.html becomes /proxy/a/b.html, url(/bg.png) becomes
			// url(/proxy/bg.png), and the absolute back-end address on 8081 becomes the proxy's
			// 8080/proxy address.
			Assert.Equal("<a href=\"/proxy/a/b.html\">b</a><div style=\"background:url(/proxy/bg.png)\"></div><a href='http://127.0.0.1:8080/proxy/c.html'>c</a>", html);
			Assert.Equal(html, script);
		}

		[Fact]
		public async Task OpaqueContentComesBackByteForByte()
		{
			byte[] image = new byte[5000];
			// A fixed seed makes the 5000 bytes the same on every run.
			new Random(1).NextBytes(image);
			backEnd.Handle = (context, body) =>
			{
				// The bytes are not brotli data; the test expects the header and body to pass
				// through unchanged, without decoding.
				context.Response.AddHeader("Content-Encoding", "br");
				BackEnd.Answer(context, "image/png", image);
			};

			HttpResponseMessage response = await client.GetAsync(Proxy + "/img.png");

			Assert.Equal("image/png", response.Content.Headers.ContentType.MediaType);
			Assert.Equal("br", response.Content.Headers.ContentEncoding.Single());
			Assert.Equal(image, await response.Content.ReadAsByteArrayAsync());
		}

		[Fact]
		public async Task PostBodyReachesTheBackEnd()
		{
			backEnd.Handle = (context, body) => BackEnd.Answer(context, "text/plain", Utf8("got " + body));

			HttpResponseMessage response = await client.PostAsync(Proxy + "/form", new StringContent("a=1&b=2", Encoding.ASCII, "application/x-www-form-urlencoded"));

			Assert.Equal("POST /form a=1&b=2", backEnd.Seen.Single());
			Assert.Equal("got a=1&b=2", await response.Content.ReadAsStringAsync());
		}

		[Fact]
		public async Task RedirectsAreFollowedOnTheServer()
		{
			// a POST stays a POST with its body through 307s; more hops than the back-end's connections
			backEnd.Handle = (context, body) =>
			{
				// For example, "/hop/2" gives hop 2.
				int hop = int.Parse(context.Request.Url.Segments.Last());
				context.Response.RedirectLocation = "/hop/" + (hop + 1);
				// Hops 0 to 2 answer 307 to the next hop and hop 3 answers 200, so exactly four
				// POSTs must reach the back-end.
				BackEnd.Answer(context, "text/plain", Utf8("at " + hop + " " + body), hop < 3 ? 307 : 200);
			};

			HttpResponseMessage response = await client.PostAsync(Proxy + "/hop/0", new StringContent("x=1", Encoding.ASCII, "application/x-www-form-urlencoded"));

			Assert.Equal("at 3 x=1", await response.Content.ReadAsStringAsync());
			Assert.Equal(new[] { "POST /hop/0 x=1", "POST /hop/1 x=1", "POST /hop/2 x=1", "POST /hop/3 x=1" }, backEnd.Seen);

			// a redirect loop ends after MaximumRedirections
			backEnd.Seen.Clear();
			// Every request redirects to /loop itself, so the back-end never stops redirecting and
			// only the proxy's limit ends the chain.
			backEnd.Handle = (context, body) => context.Response.Redirect("/loop");

			response = await client.GetAsync(Proxy + "/loop");

			Assert.Equal(50, backEnd.Seen.Count);
		}

		[Fact]
		public async Task CookiesPassBothWays()
		{
			string cookie = null;
			backEnd.Handle = (context, body) =>
			{
				cookie = context.Request.Headers["Cookie"];
				context.Response.AppendHeader("Set-Cookie", "back=2; path=/");
				BackEnd.Answer(context, "text/plain", Utf8("ok"));
			};
			HttpRequestMessage request = new HttpRequestMessage(HttpMethod.Get, Proxy + "/cookies");
			request.Headers.Add("Cookie", "front=1");

			HttpResponseMessage response = await client.SendAsync(request);

			Assert.Contains("front=1", cookie);
			Assert.Contains(response.Headers.GetValues("Set-Cookie"), c => c.StartsWith("back=2"));

			// but not to another host that the back-end redirects to
			backEnd.Handle = (context, body) =>
			{
				cookie = context.Request.Headers["Cookie"];
				// Only the 8081 request redirects; the request on 8083 sets nothing and gets the
				// default answer, and its Cookie header is recorded as null when absent.
				if (context.Request.Url.Port == 8081) context.Response.Redirect("http://127.0.0.1:8083/away");
			};
			request = new HttpRequestMessage(HttpMethod.Get, Proxy + "/cookies");
			request.Headers.Add("Cookie", "front=1");

			await client.SendAsync(request);

			Assert.Equal("GET /away ", backEnd.Seen.Last());
			Assert.Null(cookie);
		}

		[Fact]
		public async Task GzipAndDeflateAnswersAreDecompressedAndRewritten()
		{
			backEnd.Handle = (context, body) =>
			{
				// Segments of "/gzip" give "gzip", but "/gzip/style.css" gives "gzip/", hence the
				// trim.
				string encoding = context.Request.Url.Segments[1].TrimEnd('/');
				MemoryStream compressed = new MemoryStream();
				// "deflate" uses ZLibStream because HTTP's deflate coding is zlib-wrapped data.
				using (Stream compressor = encoding == "gzip" ? new GZipStream(compressed, CompressionLevel.Optimal) : new ZLibStream(compressed, CompressionLevel.Optimal))
				{
					compressor.Write(Utf8(Page));
				}
				context.Response.AddHeader("Content-Encoding", encoding);
				BackEnd.Answer(context, context.Request.Url.AbsolutePath.EndsWith(".css") ? "text/css" : "text/html", compressed.ToArray());
			};

			foreach (string encoding in new[] { "gzip", "deflate" })
			{
				HttpResponseMessage response = await client.GetAsync(Proxy + "/" + encoding);

				Assert.Empty(response.Content.Headers.ContentEncoding);
				Assert.Contains("<a href=\"/proxy/a/b.html\">", await response.Content.ReadAsStringAsync());
			}

			// other content is decompressed too, so it comes back without the Content-Encoding
			HttpResponseMessage style = await client.GetAsync(Proxy + "/gzip/style.css");
			Assert.Empty(style.Content.Headers.ContentEncoding);
			// The CSS comes back decompressed but equal to the original page, so no links in it
			// are rewritten.
			Assert.Equal(Page, await style.Content.ReadAsStringAsync());
		}

		[Fact]
		public async Task UnauthorizedLeadsToTheLogonPageWhoseCredentialsReachTheBackEnd()
		{
			string expected = "Basic " + Convert.ToBase64String(Utf8("ann:secret"));
			backEnd.Handle = (context, body) =>
			{
				if (context.Request.Headers["Authorization"] == expected)
				{
					BackEnd.Answer(context, "text/html", Utf8("protected page"));
					return;
				}
				context.Response.AddHeader("WWW-Authenticate", "Basic realm=\"Back Office\"");
				BackEnd.Answer(context, "text/html", Utf8("no"), 401);
			};

			HttpResponseMessage response = await client.GetAsync(Proxy + "/secret?x=1");
			Assert.Equal(HttpStatusCode.Found, response.StatusCode);
			Uri logon = new Uri(new Uri(Proxy), response.Headers.Location);
			// The return URL /proxy/secret?x=1 is percent-encoded with lowercase hex, and the
			// realm's space becomes "+".
			Assert.Equal("/proxy/logon.aspx?Realm=Back+Office&ReturnUrl=%2fproxy%2fsecret%3fx%3d1", logon.PathAndQuery);

			response = await client.GetAsync(logon);
			string form = await response.Content.ReadAsStringAsync();
			Assert.Contains("Back Office", form);
			// Exactly one Set-Cookie is expected; only the name=value part before the first ';' is
			// sent back.
			string session = response.Headers.GetValues("Set-Cookie").Single().Split(';')[0];
			// Every hidden input on the logon form is posted back with its HTML-decoded value,
			// alongside the filled-in credentials and submit button.
			Dictionary<string, string> fields = Regex.Matches(form, "<input[^>]*type=\"hidden\"[^>]*name=\"([^\"]*)\"[^>]*value=\"([^\"]*)\"")
				.ToDictionary(m => m.Groups[1].Value, m => WebUtility.HtmlDecode(m.Groups[2].Value));
			fields["userid"] = "ann";
			fields["passwd"] = "secret";
			fields["logon"] = "Log on";
			HttpRequestMessage post = new HttpRequestMessage(HttpMethod.Post, logon) { Content = new FormUrlEncodedContent(fields) };
			post.Headers.Add("Cookie", session);
			response = await client.SendAsync(post);
			Assert.Equal("/proxy/secret?x=1", response.Headers.Location.OriginalString);

			HttpRequestMessage back = new HttpRequestMessage(HttpMethod.Get, new Uri(new Uri(Proxy), response.Headers.Location));
			back.Headers.Add("Cookie", session);
			// With the session cookie, the proxy is expected to add the Basic Authorization header
			// that the back-end compares against expected.
			response = await client.SendAsync(back);

			Assert.Equal("protected page", await response.Content.ReadAsStringAsync());
		}

		[Fact]
		public async Task BackEndErrorsComeBackWithTheirStatus()
		{
			backEnd.Handle = (context, body) =>
			{
				if (context.Request.Url.AbsolutePath == "/gone")
				{
					// The redirect points at loopback port 1, where the test expects nothing to
					// accept connections, so following it fails to connect.
					context.Response.Redirect("http://127.0.0.1:1/");
					return;
				}
				BackEnd.Answer(context, "text/plain", Utf8("not here"), 404);
			};

			HttpResponseMessage response = await client.GetAsync(Proxy + "/missing");
			Assert.Equal(HttpStatusCode.NotFound, response.StatusCode);
			Assert.Equal("not here", await response.Content.ReadAsStringAsync());

			// an unreachable back-end gives a page with the error's status and message
			response = await client.GetAsync(Proxy + "/gone");
			Assert.Contains("<p>ConnectFailure</p>", await response.Content.ReadAsStringAsync());
		}
	}
}
