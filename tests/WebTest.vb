Imports System.IO
Imports System.Web
Imports System.Web.Hosting

''' <summary>
''' Base of the test classes. Once System.Web is loaded, Mono reads configuration as a hosted web
''' application's, so the test folder is made the application's root, with its Web.config.
''' </summary>
Public MustInherit Class WebTest
    Shared Sub New()
        AppDomain.CurrentDomain.SetData(".appPath", AppDomain.CurrentDomain.BaseDirectory)
        AppDomain.CurrentDomain.SetData(".appVPath", "/")
        AppDomain.CurrentDomain.SetData(".:!MonoAspNetHostedApp!:.", "yes")
    End Sub

    ''' <summary>Runs Job inside a request for Url, as the site would; gives what it wrote.</summary>
    Protected Shared Function InRequest(ByVal Url As String, ByVal Job As Action, Optional ByVal Cookie As String = Nothing) As String
        Dim Output As New StringWriter
        HttpContext.Current = New HttpContext(New Request(New Uri(Url), Output, Cookie))
        Try
            Job()
        Finally
            HttpContext.Current = Nothing
        End Try
        Return Output.ToString
    End Function

    ''' <summary>Runs Page through its life cycle in a request for Url; gives the HTML it wrote.</summary>
    Protected Shared Function Rendered(ByVal Page As System.Web.UI.Page, Optional ByVal Url As String = "http://example.com/forum/default.aspx") As String
        Return InRequest(Url, Sub()
                                  Page.ProcessRequest(HttpContext.Current)
                                  HttpContext.Current.Response.Flush()
                              End Sub)
    End Function

    Private Class Request
        Inherits SimpleWorkerRequest
        Private ReadOnly Host, Cookie As String

        Public Sub New(ByVal Url As Uri, ByVal Output As TextWriter, ByVal Cookie As String)
            MyBase.New("/", AppDomain.CurrentDomain.BaseDirectory, Url.AbsolutePath.TrimStart("/"c), Url.Query.TrimStart("?"c), Output)
            Host = Url.Host
            Me.Cookie = Cookie
        End Sub

        Public Overrides Function GetServerName() As String
            Return Host
        End Function

        Public Overrides Function MapPath(ByVal virtualPath As String) As String
            Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, virtualPath.TrimStart("/"c))
        End Function

        Public Overrides Function GetKnownRequestHeader(ByVal index As Integer) As String
            If index = HeaderHost Then Return Host
            If index = HeaderUserAgent Then Return "Mozilla/5.0 (Windows; U; Windows NT 5.1; en-US; rv:1.9.0.1) Gecko/2008070208 Firefox/3.0.1"
            If index = HeaderCookie Then Return Cookie
            Return MyBase.GetKnownRequestHeader(index)
        End Function
    End Class
End Class
