using System;
using System.Web;
using System.Web.UI;

namespace ReverseProxy
{
	internal class HandlerFactory : IHttpHandlerFactory
	{
		#region Public Members

		public IHttpHandler GetHandler(HttpContext context, string requestType, string url, string pathTranslated)
		{
			// if requesting a logon page then we need to use
			// the standard page handler.
			if (url.EndsWith("logon.aspx"))
			{
				return PageParser.GetCompiledPageInstance(url, pathTranslated, context);
			}

			// otherwise for every other request we use the
			// reverse proxy class....not just all requests
			// for .aspx pages
			return this.ReverseProxy;
		}

		public void ReleaseHandler(IHttpHandler handler)
		{

		}

		private ReverseProxy reverseProxy;

		public ReverseProxy ReverseProxy 
		{
			get
			{
				if (this.reverseProxy == null)
				{
					this.reverseProxy = new ReverseProxy();
				}
				return this.reverseProxy;
			}
		}

		#endregion
	}
}
