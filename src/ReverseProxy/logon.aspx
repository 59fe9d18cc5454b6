<%@ Page Language="C#" %>
<script runat="server">
	// ReverseProxy sends the browser here when the back-end answers 401; it sends
	// Session["userid"] and Session["passwd"] to the back-end site as credentials.
	void logon_Click(object sender, EventArgs e)
	{
		Session["userid"] = userid.Text;
		Session["passwd"] = passwd.Text;
		Response.Redirect(Request.QueryString["ReturnUrl"]);
	}
</script>
<html>
<head><title>Log on</title></head>
<body>
	<form runat="server">
		<p>Log on to <%= Server.HtmlEncode(Request.QueryString["Realm"]) %></p>
		<p>User id: <asp:TextBox id="userid" runat="server" /></p>
		<p>Password: <asp:TextBox id="passwd" TextMode="Password" runat="server" /></p>
		<asp:Button id="logon" Text="Log on" OnClick="logon_Click" runat="server" />
	</form>
</body>
</html>
