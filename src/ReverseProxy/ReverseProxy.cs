/*
 * Forwards each ASP.NET request to the site named by the BackEndSite app setting and relays the
 * back end's reply to the browser. ProcessRequest swaps the front-end scheme, host and application
 * path for BackEndSite, then loops: it builds a request with createProxyRequest, copies the
 * referrer and cookies, and follows 3xx responses by hand. A 401 sends the browser to logon.aspx,
 * and other WebExceptions are relayed with their status and body. A successful response goes to
 * convertBackEndToFrontEndResponse, which copies cookies, decompresses through getStream, rewrites
 * links in HTML and JavaScript, and streams other content unchanged. Defining TRACE keeps the
 * Conditional trace helper calls compiled in.
 */
#define TRACE

using System;
using System.Configuration;
using System.Diagnostics;
using System.IO;
using System.Text.RegularExpressions;
using System.Net;
using System.Text;
using System.Web;
using System.Web.UI;
using System.Web.SessionState;
using ICSharpCode.SharpZipLib;
using ICSharpCode.SharpZipLib.Zip.Compression.Streams;

namespace ReverseProxy
{
	public class ReverseProxy : IHttpHandler, IRequiresSessionState
	{
		#region Public Members

		/// <summary>
		/// One instance may serve many requests, because the class keeps no per-request fields; all
		/// request state lives in locals and HttpContext.Current.
		/// </summary>
		public bool IsReusable { get { return true; } }

		/// <summary>
		/// Caps the 3xx hops that ProcessRequest follows; once the cap is hit, the last redirect
		/// response itself is passed on to the browser.
		/// </summary>
		const int MaximumRedirections = 50;

		/// <summary>
		/// Read on every use and used in three ways: as a URL prefix, parsed as a Uri in
		/// isBackEndSiteUrl, and as a regex pattern in convertBackEndToFrontEndHtml.
		/// </summary>
		private string backEndSite
		{
			get
			{
				return ConfigurationSettings.AppSettings["BackEndSite"];
			}
		}

		public void ProcessRequest(HttpContext context)
		{
			HttpRequest originalRequest = context.Request;
			HttpResponse originalResponse = context.Response;

			Uri frontEndUrl = originalRequest.Url;

			write("Receiving request for [" + frontEndUrl.AbsoluteUri + "]");

			Uri backEndUrl = convertFrontEndToBackEndUrl(frontEndUrl,originalRequest.ApplicationPath, backEndSite);

			write("Converting request to [" + backEndUrl.AbsoluteUri + "]");

			HttpWebRequest proxyRequest = null;
			HttpWebResponse backEndResponse = null;

			try
			{

				int redirections = 0;

				while ( true )
				{

					// The previous response (null on the first pass) picks the verb, so the first
					// hop keeps the browser's method and later hops follow methodToUse's rules.
					proxyRequest = createProxyRequest(originalRequest,backEndUrl,methodToUse(originalRequest,backEndResponse));

					// The earlier hop's response is closed only here, after its status code has
					// chosen the method for this hop.
					if (backEndResponse != null)
					{
						backEndResponse.Close();
					}

					if (originalRequest.UrlReferrer != null)
					{
						Uri backEndReferrerUrl = convertFrontEndToBackEndUrl(
							originalRequest.UrlReferrer, 
							originalRequest.ApplicationPath, backEndSite);
						proxyRequest.Referer = backEndReferrerUrl.AbsoluteUri;
					}

					// Browser cookies go only to the back-end host, and backEndUrl may have moved
					// to another host after a redirect; a cookie without a domain takes the
					// back-end host, because CookieContainer.Add needs one.
					if (isBackEndSiteUrl(backEndUrl))
					{
						foreach (string frontEndCookieName in originalRequest.Cookies)
						{
							HttpCookie frontEndCookie = originalRequest.Cookies[frontEndCookieName];
							Cookie backEndCookie = new Cookie(
								frontEndCookie.Name, frontEndCookie.Value);
							if (frontEndCookie.Domain == null)
							{
								backEndCookie.Domain = backEndUrl.Host;
							}
							backEndCookie.Expires = frontEndCookie.Expires;
							backEndCookie.Path = frontEndCookie.Path;
							backEndCookie.Secure = frontEndCookie.Secure;
							proxyRequest.CookieContainer.Add(backEndCookie);
						}
					}
		
					write("Sending request to backend and getting response");

					// Because AllowAutoRedirect is off, 3xx statuses come back here, while error
					// statuses throw the WebException handled below.
					backEndResponse = proxyRequest.GetResponse() as HttpWebResponse;
			
					write("Status code of response is [" + backEndResponse.StatusCode + "]");
			
					if (isRedirection(backEndResponse.StatusCode))
					{

						redirections++;

						string backEndRedirectLocation = backEndResponse.Headers["Location"];

						if (backEndRedirectLocation.IndexOf("://") == -1)
						{
							backEndRedirectLocation = new Uri(backEndUrl, backEndRedirectLocation).AbsoluteUri;
						}
						backEndUrl = new Uri(backEndRedirectLocation);

						write("Being redirected to [" + backEndUrl.AbsoluteUri + "]");
					}

					// The loop ends on any non-3xx status or when the hop count reaches
					// MaximumRedirections.
					if (!isRedirection(backEndResponse.StatusCode) || redirections >= MaximumRedirections)
					{
						if (redirections >= MaximumRedirections)
						{
							warn("Exceeded maximum redirections");
						}
						break;
					}
				}

			}
			catch (WebException webex)
			{
				HttpWebResponse backEndErrorResponse = webex.Response as HttpWebResponse;

				if (backEndErrorResponse != null)
				{
					if (backEndErrorResponse.StatusCode == HttpStatusCode.Unauthorized)
					{
						// The realm from WWW-Authenticate and the front-end path and query go to
						// logon.aspx, which HandlerFactory serves as an ordinary page instead of
						// proxying it.
						string realm = parseRealm(backEndErrorResponse.GetResponseHeader("WWW-AUTHENTICATE"));
						backEndErrorResponse.Close();
						warn("Unauthorized...redirecting to logon page");
						originalResponse.Redirect(originalRequest.ApplicationPath
							+ "/logon.aspx?Realm=" + context.Server.UrlEncode(realm)
							+ "&ReturnUrl=" + context.Server.UrlEncode(frontEndUrl.PathAndQuery));
						return;
					}
					// Other error statuses are copied to the browser, and the back end's error
					// body follows below.
					originalResponse.StatusCode = (int) backEndErrorResponse.StatusCode;
					originalResponse.StatusDescription = backEndErrorResponse.StatusDescription;
				}

				// With no response at all, such as when the connection fails, only the exception's
				// status and message are written, as HTML.
				if (webex.Response == null)
				{
					originalResponse.Write("<p>" + webex.Status + "</p>");
					originalResponse.Write("<p>" + webex.Message + "</p>");
				}
				else
				{
					originalResponse.ContentType = webex.Response.ContentType;
					Stream remoteExceptionResponse = webex.Response.GetResponseStream();
					this.copyStream(remoteExceptionResponse, originalResponse.OutputStream);
					remoteExceptionResponse.Close();
				}

				warn(webex.Message, webex);
				warn("Abnormal end to processing of request");
				// Ending the response here means the normal conversion at the end of
				// ProcessRequest is never reached after an error.
				originalResponse.End();
				return;
			}

			convertBackEndToFrontEndResponse(backEndResponse, originalRequest, originalResponse);

		}

		#endregion

		#region Private Functions

		/// <summary>
		/// Rewrites back-end links so that they point through the proxy. Example with virtual path
		/// /px: href='/img/a.gif' becomes href="/px/img/a.gif", and url(/s.css) becomes
		/// url(/px/s.css).
		/// </summary>
		private string convertBackEndToFrontEndHtml(string html,string frontEndServerName,string frontEndVirtualPath,string backEndSite)
		{
			// Matches a quote, a slash and the shortest non-whitespace run up to the next quote,
			// and rewrites it with double quotes; the lookbehind skips values written right after
			// value=.
			html = Regex.Replace(html,"(?<!value=)(?:\"|')/(\\S*?)(?:\"|')","\"" + frontEndVirtualPath + "/$1\"",RegexOptions.IgnoreCase|RegexOptions.Multiline);
			html = Regex.Replace(html,"(?:url\\()/(\\S*?)(?:\\))","url(" + frontEndVirtualPath + "/$1)",RegexOptions.IgnoreCase|RegexOptions.Multiline);
			// Absolute back-end URLs become the front-end authority plus virtual path; backEndSite
			// is a regex pattern here, so characters such as '.' act as pattern syntax.
			html = Regex.Replace(html,backEndSite,frontEndServerName + frontEndVirtualPath,RegexOptions.IgnoreCase|RegexOptions.Multiline);
			// The same swap for URL-encoded copies, e.g. inside ReturnUrl query values.
			html = Regex.Replace(html,HttpContext.Current.Server.UrlEncode(backEndSite),HttpContext.Current.Server.UrlEncode(frontEndServerName + frontEndVirtualPath),RegexOptions.IgnoreCase|RegexOptions.Multiline);
			// Catches unquoted root-relative attribute values such as action=/post.aspx.
			html = html.Replace("=/","=" + frontEndVirtualPath + "/");
			return html;
		}

		/// <summary>
		/// The outer finally closes the back-end response and ends the front-end response even when
		/// conversion throws.
		/// </summary>
		private void convertBackEndToFrontEndResponse(HttpWebResponse backEndResponse, HttpRequest frontEndRequest, HttpResponse frontEndResponse)
		{
			try
			{

				// get the response stream, de-compressing it if necessary
				Stream backEndResponseStream = getStream(backEndResponse);
			
				write("Content Type of response is [" + backEndResponse.ContentType + "]");

				frontEndResponse.ContentType = backEndResponse.ContentType;
			
				foreach (Cookie backEndCookie in backEndResponse.Cookies)
				{
					// A same-named cookie already on the front-end response is removed, so the
					// back end's value replaces it instead of being added twice.
					if (frontEndResponse.Cookies[backEndCookie.Name] != null)
					{
						frontEndResponse.Cookies.Remove(backEndCookie.Name);
					}
					HttpCookie frontEndCookie = new HttpCookie(
						backEndCookie.Name, backEndCookie.Value);
					// A domain containing a dot is replaced with the front-end host; otherwise the
					// domain stays unset on the front-end cookie.
					if (backEndCookie.Domain.IndexOf('.') != -1)
					{
						frontEndCookie.Domain = frontEndRequest.Url.Host;
					}
					frontEndCookie.Expires = backEndCookie.Expires;
					frontEndCookie.Path = backEndCookie.Path;
					frontEndCookie.Secure = backEndCookie.Secure;
					frontEndResponse.Cookies.Add(frontEndCookie);
				}

				// if we have a html page or a JavaScript file we need to do a search & replace first!
				if (backEndResponse.ContentType.ToLower().IndexOf("html") >= 0 
					|| backEndResponse.ContentType.ToLower().IndexOf("javascript") >= 0)
				{
					StreamReader backEndResponseReader = new StreamReader(backEndResponseStream, encodingFor(backEndResponse.CharacterSet));

					string backEndContent = backEndResponseReader.ReadToEnd();

					write("********* Start of Raw Backend Response *********");
					write(backEndContent);
					write("********* End of Raw Backend Response / Start of Converted Frontend Response *********");

					try
					{
						string frontEndContent = convertBackEndToFrontEndHtml(backEndContent, frontEndRequest.Url.GetLeftPart(UriPartial.Authority),frontEndRequest.ApplicationPath,backEndSite);

						write(frontEndContent);

						write("********* End of Converted Frontend Response *********");

						// The output uses the same encoding that decoded the body, so characters
						// survive the round trip.
						frontEndResponse.ContentEncoding = encodingFor(backEndResponse.CharacterSet);

						write("Content Encoding for response is [" + frontEndResponse.ContentEncoding + "]");

						frontEndResponse.Write(frontEndContent);
					}
					finally
					{
						backEndResponseReader.Close();
					}
				}
				else
				{
					write("Sending opaque content back without modification");

					// a MemoryStream holds content that getStream has already decompressed
					if (backEndResponse.ContentEncoding.Length > 0 && !(backEndResponseStream is MemoryStream))
					{
						write("Content Encoding for response is [" + backEndResponse.ContentEncoding + "]");
						// The header is added again because the bytes being copied are still in
						// their compressed form.
						frontEndResponse.AppendHeader("Content-Encoding", backEndResponse.ContentEncoding);
					}
					copyStream(backEndResponseStream, frontEndResponse.OutputStream);
				}	
			}
			finally
			{
				write("End processing of request");
				backEndResponse.Close();
				frontEndResponse.End();
			}
		}

		private Uri convertFrontEndToBackEndUrl(Uri frontEndUrl,string frontEndVirtualPath, string backEndSite)
		{
			// The front-end authority plus virtual path is used as a case-insensitive pattern; if
			// it does not match, the URL comes back unchanged.
			return new Uri(Regex.Replace(frontEndUrl.AbsoluteUri,frontEndUrl.GetLeftPart(UriPartial.Authority) + frontEndVirtualPath,backEndSite,RegexOptions.IgnoreCase));
 		}

		/// <summary>
		/// Copies in 1 KB chunks until Read returns 0, and leaves both streams open for the caller.
		/// </summary>
		private void copyStream(Stream input, Stream output)
		{
			byte[] buffer = new byte[1024];

			int bytesRead = 0;

			while ((bytesRead = input.Read(buffer, 0, buffer.Length)) > 0)
			{
				output.Write(buffer, 0, bytesRead);
			}
		}

		private HttpWebRequest createProxyRequest(HttpRequest originalRequest, Uri uri, String method)
		{
			HttpWebRequest request = (HttpWebRequest) WebRequest.Create(uri);

			// 3,600,000 ms is one hour.
			request.Timeout = 3600000;

			request.ContentType = originalRequest.ContentType;
			request.UserAgent = originalRequest.UserAgent;

			request.CookieContainer = new CookieContainer();

			foreach (string headerName in originalRequest.Headers)
			{

				// Restricted headers such as Host or Content-Length throw when passed to
				// Headers.Add; ContentType and UserAgent are set through their properties above
				// instead.
				if (!WebHeaderCollection.IsRestricted(headerName))
				{
					request.Headers.Add(headerName, originalRequest.Headers.Get(headerName));
				}

			}

			request.Method = method;

			// Method is set before GetRequestStream, which would fail for GET; Position is reset
			// because ASP.NET may already have read the body, for example to parse the form.
			if (method == "POST" && originalRequest.ContentLength > 0)
			{
				write("Sending POST data");

				Stream proxyRequestStream = request.GetRequestStream();
				originalRequest.InputStream.Position = 0;
				copyStream(originalRequest.InputStream, proxyRequestStream);
				proxyRequestStream.Close();
			}

			// Redirects stay manual so that the cookie, referrer and credential rules are applied
			// again on each hop.
			request.AllowAutoRedirect = false;

			if (!isBackEndSiteUrl(uri))
			{
				write("Not sending logon credentials to a host other than the backend site");
			}
			else if (HttpContext.Current.Session != null && HttpContext.Current.Session.Count == 2)
			{
				write("Sending basic logon credentials stored in session");
				request.PreAuthenticate = true;
				request.Credentials = new NetworkCredential(
					HttpContext.Current.Session["userid"].ToString(),
					HttpContext.Current.Session["passwd"].ToString());
			}
			else if (HttpContext.Current.User.Identity.IsAuthenticated)
			{
				write("Sending current authentication ticket that is already in place with backend");
				request.PreAuthenticate = true;
				request.Credentials = CredentialCache.DefaultCredentials;
			}

			return request;
		}

		private bool isBackEndSiteUrl(Uri uri)
		{
			// Compares scheme, host and port only, ignoring case, so any path on the back-end host
			// counts.
			Uri backEndSiteUrl = new Uri(backEndSite);
			return String.Compare(uri.GetLeftPart(UriPartial.Authority),
				backEndSiteUrl.GetLeftPart(UriPartial.Authority), true) == 0;
		}

		/// <summary>
		/// An unknown or unsupported charset name falls back to Encoding.Default instead of failing
		/// the request.
		/// </summary>
		private Encoding encodingFor(string codeName)
		{
			try
			{
				return Encoding.GetEncoding(codeName);
			}
			catch (Exception)
			{
				return Encoding.Default;
			}
		}

		/// <summary>
		/// Only gzip and deflate are decompressed; the whole body is read into a MemoryStream, and
		/// any other encoding returns the raw network stream.
		/// </summary>
		private Stream getStream(HttpWebResponse response)
		{
			// if the remote content was gzipped or deflated then
			// decompress it into memory
			Stream responseStream = null;

			if (response.ContentEncoding == "gzip")
			{
				write("Decompressing gzipped response");
				responseStream = new ICSharpCode.SharpZipLib.GZip.GZipInputStream(response.GetResponseStream());

			}
			else if (response.ContentEncoding == "deflate")
			{
				write("Decompressing deflated response");
				responseStream = new InflaterInputStream(response.GetResponseStream());
			}
			
			if (responseStream != null)
			{
				MemoryStream streamCopy = new MemoryStream();
				int count = 2048;
				byte[] buffer = new byte[2048];
			
				while(true)
				{
					count = responseStream.Read(buffer,0,count);
					if (count > 0)
					{
						streamCopy.Write(buffer,0,count);
					}
					else
					{
						break;
					}
				}
				// Rewound so that callers read from the first decompressed byte.
				streamCopy.Seek(0, SeekOrigin.Begin);
				return streamCopy;
			}
			else
			{
				return response.GetResponseStream();
			}
		}

		private bool isRedirection(HttpStatusCode code)
		{
			// Formats the enum as its number, e.g. Found becomes "302", so any 3xx code counts.
			string intCode = Enum.Format(typeof(HttpStatusCode), code, "d");
			return intCode.StartsWith("3");
		}

		/// <summary>
		/// On a redirect, POST is kept only for 307 (RedirectKeepVerb and TemporaryRedirect are the
		/// same code); every other case, including a GET request, becomes GET.
		/// </summary>
		private string methodToUse(HttpRequest originalRequest,HttpWebResponse response)
		{
			if (response == null)
			{
				write("Request is a " + originalRequest.HttpMethod);
				return originalRequest.HttpMethod;
			}

			if (originalRequest.HttpMethod == "POST")
			{
				if (response.StatusCode == HttpStatusCode.RedirectKeepVerb || response.StatusCode == HttpStatusCode.TemporaryRedirect)
				{
					write("Request is a POST"); 
					return "POST";
				}
			}
			write("Request is a GET"); 
			return "GET";
		}

		private string parseRealm(string authHeader)
		{
			// The greedy ".*=" anchors on the last =" in the header, e.g. Basic realm="intranet"
			// yields intranet; a header with no match gives an empty realm.
			Regex realmRegex = new Regex(@".*=\""(.*)""");
			Match realmMatch = realmRegex.Match(authHeader);
			if (realmMatch.Success)
			{
				return realmMatch.Groups[1].Value;
			}
			else
			{
				return "";
			}
		}

		[Conditional("TRACE")]
		private void warn(string message)
		{
			// Skipping one frame makes frame 0 the caller, whose method name becomes the trace
			// category.
			StackTrace trace = new StackTrace(1,true);
			StackFrame frame = trace.GetFrame(0);
			HttpContext.Current.Trace.Warn(frame.GetMethod().Name,message);
		}

		[Conditional("TRACE")]
		private void warn(string message, Exception exception)
		{
			StackTrace trace = new StackTrace(1,true);
			StackFrame frame = trace.GetFrame(0);
			HttpContext.Current.Trace.Warn(frame.GetMethod().Name,message,exception);
		}

		[Conditional("TRACE")]
		private void write(string message)
		{
			StackTrace trace = new StackTrace(1,true);
			StackFrame frame = trace.GetFrame(0);
			HttpContext.Current.Trace.Write(frame.GetMethod().Name,message);
		}

		#endregion
	}
}
