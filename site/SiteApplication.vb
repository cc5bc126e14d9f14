''' <summary>
''' The example site's application (Global.asax): registers the provider that serves pages and
''' stylesheets from the database when the application starts.
''' </summary>
Public Class SiteApplication
    Inherits System.Web.HttpApplication

    Protected Sub Application_Start(ByVal sender As Object, ByVal e As EventArgs)
        System.Web.Hosting.HostingEnvironment.RegisterVirtualPathProvider(New GarmeRix.Libraries.VirtualProvider().VirtualPathProvider)
    End Sub
End Class
