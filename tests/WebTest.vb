Imports System.IO
Imports System.Web

''' <summary>
''' Base of the test classes. Once System.Web is loaded, Mono reads configuration as a web
''' application's, so the test folder is made the application's root, with its Web.config.
''' </summary>
Public MustInherit Class WebTest
    Shared Sub New()
        AppDomain.CurrentDomain.SetData(".appPath", AppDomain.CurrentDomain.BaseDirectory)
        AppDomain.CurrentDomain.SetData(".appVPath", "/")
        AppDomain.CurrentDomain.SetData(".:!MonoAspNetHostedApp!:.", "yes")
    End Sub

    ''' <summary>Runs Job inside a request for Url, as the site would.</summary>
    Protected Shared Sub InRequest(ByVal Url As String, ByVal Job As Action)
        Dim Query As String = If(Url.Contains("?"), Url.Substring(Url.IndexOf("?"c) + 1), "")
        HttpContext.Current = New HttpContext(New HttpRequest("", Url, Query), New HttpResponse(New StringWriter))
        Try
            Job()
        Finally
            HttpContext.Current = Nothing
        End Try
    End Sub
End Class
