Public Class Global_asax
  Inherits HttpApplication

  Sub Application_Start(ByVal sender As Object, ByVal e As EventArgs)
    'the site's settings go into Application state, where ProxyHelper reads them
    For Each key As String In ConfigurationManager.AppSettings
      Application(key) = ConfigurationManager.AppSettings(key)
    Next
  End Sub
End Class
