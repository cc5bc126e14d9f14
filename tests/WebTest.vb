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
    Protected Shared Function InRequest(ByVal Url As String, ByVal Job As Action) As String
        Dim Output As New StringWriter
        HttpContext.Current = New HttpContext(New Request(New Uri(Url), Output))
        Try
            Job()
        Finally
            HttpContext.Current = Nothing
        End Try
        Return Output.ToString
    End Function

    Private Class Request
        Inherits SimpleWorkerRequest
        Private ReadOnly Host As String

        Public Sub New(ByVal Url As Uri, ByVal Output As TextWriter)
            MyBase.New("/", AppDomain.CurrentDomain.BaseDirectory, Url.AbsolutePath.TrimStart("/"c), Url.Query.TrimStart("?"c), Output)
            Host = Url.Host
        End Sub

        Public Overrides Function GetServerName() As String
            Return Host
        End Function

        Public Overrides Function MapPath(ByVal virtualPath As String) As String
            Return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, virtualPath.TrimStart("/"c))
        End Function

        Public Overrides Function GetKnownRequestHeader(ByVal index As Integer) As String
            If index = HeaderHost Then Return Host
            Return MyBase.GetKnownRequestHeader(index)
        End Function
    End Class
End Class
