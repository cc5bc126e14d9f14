Imports System.Web

'*************************************************************************** 
'* 
'* Virtual Path Provider Implementation 
'* 
'* This is an implementation of  VirtualPathProvider for ASP.NET applications. 
'* 
'* This implementation allows you to recognize physical files as well as virtual files. 

''' <summary> 
''' Virtual Path Provider Utility 
''' </summary> 
Public Class VirtualProvider
    Private m_VirtualPathProvider As System.Web.Hosting.VirtualPathProvider

    ' *** This is the only property you need 
    Public Property VirtualPathProvider As System.Web.Hosting.VirtualPathProvider
        Get
            Return m_VirtualPathProvider
        End Get
        Set(ByVal value As System.Web.Hosting.VirtualPathProvider)
            m_VirtualPathProvider = value
        End Set
    End Property

    Public Sub New()
        ' Creating the provider here does not register it. Registration goes through
        ' HostingEnvironment.RegisterVirtualPathProvider, as in AppInitialize.
        VirtualPathProvider = New _VirtualPathProvider()
    End Sub

    Public Class DBUtility

        Dim Render As New Enterprises.Enterprise.Domain.Page.Render()

        Public Function GetVirtualFiles() As DataSet
            Return Nothing
        End Function

        Public Function GetFileContents(ByVal VirPath As String) As String
            Dim Result As String = ""
            Dim WhatTreatment As String = Nothing
            If VirPath.Contains(".css") Then
                WhatTreatment = "CSS"
            End If
            If VirPath.Contains(".html") Then
                WhatTreatment = "HTML"
            End If
            ' Order matters: ".html" also contains ".htm", so this overwrites "HTML" with "HTM",
            ' and ".aspx" wins over both. All three go to GetPageContent, so the outcome is the
            ' same.
            If VirPath.Contains(".htm") Then
                WhatTreatment = "HTM"
            End If
            If VirPath.Contains(".aspx") Then
                WhatTreatment = "ASPX"
            End If

            If Not IsNothing(WhatTreatment) Then

                Select Case WhatTreatment.ToUpper
                    Case "CSS"
                        Result = GetCssContent(VirPath)
                    Case "HTML" : Result = GetPageContent(VirPath)
                    Case "HTM" : Result = GetPageContent(VirPath)
                    Case "ASPX" : Result = GetPageContent(VirPath)

                    Case Else
                End Select

            Else

                ' A path with none of the four extensions returns this fixed marker text as its
                ' content instead of an empty string.
                Result = "CACAA3" ' NO ES UN FICHERO VALIDO
            End If

            Return Result
        End Function

        Public Function GetPageContent(ByVal VirPath As String) As String

            Dim Lang As String = Nothing
            Dim LanguageId As String = Nothing
            Dim UserLanguages As String() = HttpContext.Current.Request.UserLanguages
            ' The first Accept-Language entry is used. Without one, LanguageId and Lang stay
            ' Nothing and the page comes in the domain's default language.
            Dim FirstUserLanguage As String = If(IsNothing(UserLanguages), Nothing, UserLanguages(0).ToLowerInvariant.Trim)

            ' LanguageId is always Nothing at this point, so it always comes from the browser
            ' language.
            If IsNothing(LanguageId) Then
                LanguageId = FirstUserLanguage
            End If
            If Not IsNothing(LanguageId) AndAlso Not LanguageId.Contains("-") Then
                ' A bare code is doubled, so "en" becomes "en-EN".
                LanguageId = LanguageId.ToLower & "-" & LanguageId.ToUpper
            End If
            If IsNothing(Lang) And Not IsNothing(LanguageId) Then
                ' Lang is the part before the dash in upper case, so "en-us" gives "EN".
                Lang = LanguageId.Substring(0, LanguageId.IndexOf("-")).ToUpper
            End If

            ' Ponemos el nombre del subdominio
            Dim SubDomain As String = HttpContext.Current.Request.ServerVariables("HTTP_HOST")
            ' Drop the port so the host matches stored domains, for example "site.com:8080"
            ' becomes "site.com".
            If SubDomain.Contains(":") Then
                SubDomain = SubDomain.Substring(0, SubDomain.IndexOf(":"))
            End If

            ' Obtenemos la ruta virtual del acceso.
            Dim DirToFind As String = VirPath.Replace("www.", "")
            DirToFind = DirToFind.Replace("http://", "")
            DirToFind = DirToFind.Replace(":80", "")
            DirToFind = DirToFind.Substring(DirToFind.IndexOf("/"), DirToFind.LastIndexOf("/") - DirToFind.IndexOf("/") + 1)

            ' Ponemos el nombre del fichero
            Dim FileToFind As String = VirPath.Substring(VirPath.LastIndexOf("/") + 1)
            ' Check ".html" before ".htm" so "list.html" is not cut to "list.htm". Anything after
            ' the extension is dropped, so "list.html;x" becomes "list.html".
            If FileToFind.Contains(".html") Then
                FileToFind = FileToFind.Substring(0, FileToFind.IndexOf(".html")) & ".html"
            Else


                If FileToFind.Contains(".htm") Then
                    FileToFind = FileToFind.Substring(0, FileToFind.IndexOf(".htm")) & ".htm"
                Else
                    If FileToFind.Contains(".aspx") Then
                        FileToFind = FileToFind.Substring(0, FileToFind.IndexOf(".aspx")) & ".aspx"
                    End If
                End If

            End If

            ' Pedimos por ADO la página



            Dim Page As New Enterprises.Enterprise.Domain.Page.Language(SubDomain, DirToFind, FileToFind, Lang, LanguageId)
            If Not IsNothing(Page.RedirectTo) Then
                ' RedirectCultureId must be set whenever RedirectTo is.
                If Page.RedirectCultureId.ToUpper = "ALL" Then
                    ' With no file name the page is a pure redirect, and a trailing
                    ' "/Default.html" is shortened to "/".
                    If IsNothing(Page.FileName) Then
                        HttpContext.Current.Response.Write("Redirigiendo a http://" & HttpUtility.HtmlEncode(Page.RedirectTo) & "<br/>Redirecting to http://" & HttpUtility.HtmlEncode(Page.RedirectTo))
                        ' Response.Redirect(url) ends the request, so the Return below is normally
                        ' not reached.
                        HttpContext.Current.Response.Redirect("http://" & Page.RedirectTo.Replace("/Default.html", "/"))
                        Return Nothing
                    Else
                        ' The file name is compared case-insensitively. A match renders the stored
                        ' page in place, and anything else redirects.
                        If Page.FileName.ToLower = FileToFind.ToLower Then
                            ' The store holds line breaks as the literal text "vbcrlf", which is
                            ' turned back into CR LF here. Without a browser language, the
                            ' controls take the page's own language and culture.
                            Return Render.RenderPage(Page.FullCode.Replace("vbcrlf", vbCrLf), Page.DomainId, Page.PathId, If(Lang, Page.LanguageId), If(LanguageId, Page.CultureId))
                        Else
                            HttpContext.Current.Response.Redirect("http://" & Page.RedirectTo)
                        End If
                    End If
                Else
                    HttpContext.Current.Response.Write("<h2><br/>:CASO 1</h2>")
                End If
            Else
                ' OK
                Return Page.FullCode.Replace("vbcrlf", vbCrLf)
            End If
            ' This is reached for a redirect culture other than "ALL". Response.End stops the
            ' request here.
            HttpContext.Current.Response.Write(" FIN")
            HttpContext.Current.Response.End()
            Return Nothing
        End Function

        Public Function GetCssContent(ByVal VirPath As String) As String
            Dim Result As String = Nothing
            If VirPath.Contains("cssid") Then
                ' The 6 is the length of "cssid=". For example, "/s.css?cssid=12" gives "12", and
                ' everything to the end of the path is taken.
                Dim pos As Integer = VirPath.IndexOf("cssid=") + 6
                Dim IdParam As String = VirPath.Substring(pos, VirPath.Length - pos)
                Dim cs As New Enterprises.Enterprise.Css(IdParam)
                Result = cs.StyleSheet
            End If
            Return Result
        End Function
        Function GetHTMLSource(ByVal url As String, Optional ByVal TimeOutMs As Integer = 20000) As String
            Try
                url = url.Replace(vbTab, "")
                Dim req As System.Net.HttpWebRequest = System.Net.HttpWebRequest.Create(url)
                ' The timeout is in milliseconds, so the default 20000 is 20 seconds.
                req.Timeout = TimeOutMs
                Using resp As System.Net.WebResponse = req.GetResponse, s As New System.IO.StreamReader(resp.GetResponseStream)
                    ' Tabs and line feeds are removed, but carriage returns are kept.
                    Dim LiteralResult As String = s.ReadToEnd.Replace(vbTab, "").Replace(vbLf, "")
                    resp.Close()
                    Return LiteralResult
                End Using
            Catch
                Return " "
            End Try
        End Function
    End Class

    <AspNetHostingPermission(System.Security.Permissions.SecurityAction.Demand, Level:=AspNetHostingPermissionLevel.Minimal), _
     AspNetHostingPermission(System.Security.Permissions.SecurityAction.InheritanceDemand, Level:=AspNetHostingPermissionLevel.Minimal)> _
    Private Class _VirtualDirectory
        Inherits System.Web.Hosting.VirtualDirectory

        Private VPP As _VirtualPathProvider
        Public Sub New(ByVal virtualDir As String, ByVal provider As _VirtualPathProvider)
            MyBase.New(virtualDir)
            VPP = provider
        End Sub

        Private _Children As New ArrayList
        Public Overrides ReadOnly Property Children() As IEnumerable
            Get
                Return _Children
            End Get
        End Property
        Private _Directories As New ArrayList
        Public Overrides ReadOnly Property Directories() As IEnumerable
            Get
                Return _Directories
            End Get
        End Property

        Private _Files As New ArrayList
        Public Overrides ReadOnly Property Files() As IEnumerable
            Get
                Return _Files
            End Get
        End Property
    End Class

    Private Class _VirtualFile
        Inherits System.Web.Hosting.VirtualFile

        Private VPP As _VirtualPathProvider
        Private VirPath As String
        Public Sub New(ByVal VirtualPath As String, ByVal Provider As _VirtualPathProvider)
            MyBase.New(VirtualPath)
            VPP = Provider
            VirPath = VirtualPath
        End Sub

        ''' <summary> 
        ''' This method is called when ASP.NET tries to read the file 
        ''' contents. This's where you create the stream and hand it back 
        ''' to the runtime. 
        ''' </summary> 
        ''' <returns></returns> 
        Public Overrides Function Open() As System.IO.Stream

            Dim Content As String = VPP.GetFileContents(VirPath)

            Dim stream As IO.Stream = New IO.MemoryStream

            ' This is true for any non-null string, including an empty one, so only Nothing yields
            ' an empty stream.
            If (Not String.IsNullOrEmpty(Content) Or String.Equals(Content, String.Empty)) Then
                Dim writer As New IO.StreamWriter(stream)
                writer.Write(Content)
                writer.Flush()
                ' Rewind so ASP.NET reads from the first byte. The writer is not disposed, because
                ' disposing it would close the stream.
                stream.Seek(0, IO.SeekOrigin.Begin)
            End If

            Return stream

        End Function
    End Class

    ''' <summary> 
    ''' Virtual Path Provider implementation for reading folders 
    ''' and files from a Database table. 
    ''' </summary> 
    Private Class _VirtualPathProvider
        Inherits System.Web.Hosting.VirtualPathProvider
        Public Shared Sub AppInitialize()
            ' Once registered, the provider that came before it becomes Previous, and every
            ' fallback call goes to it.
            System.Web.Hosting.HostingEnvironment.RegisterVirtualPathProvider(New _VirtualPathProvider())
        End Sub
        Dim Utility As New DBUtility
        Private VirtualFiles As DataSet
        ''' <summary> 
        ''' Determine which type of file 
        ''' </summary> 
        ''' <param name="VirtualPath">Current VirtualPath for Request</param> 
        ''' <returns></returns> 
        Private Function IsPathVirtual(ByVal VirtualPath As String) As Boolean
            Try

                ' Only a path that maps without error and has no file on disk counts as virtual. A
                ' MapPath failure counts as physical, and an existing directory still counts as
                ' virtual because File.Exists is false for it.
                If System.IO.File.Exists(System.Web.HttpContext.Current.Server.MapPath(VirtualPath)) Then
                    Return False
                End If

            Catch ex As Exception


                Return False
            End Try

            Return True
        End Function

        ''' <summary> 
        ''' Return a file object if path is a virtual path 
        ''' </summary> 
        ''' <param name="VirtualPath"></param> 
        ''' <returns></returns> 
        Public Overrides Function FileExists(ByVal VirtualPath As String) As Boolean
            ' SearchOnDb is fixed at False, so existence is always decided by the previous
            ' provider.
            Dim SearchOnDb As Boolean = False
            If SearchOnDb Then
                If System.IO.File.Exists(System.Web.HttpContext.Current.Server.MapPath(VirtualPath)) Then
                    Return Previous.FileExists(VirtualPath)
                End If
                Return True
            Else
                Return Previous.FileExists(VirtualPath)
            End If
        End Function

        ''' <summary> 
        ''' Return a directory for a specific virtual path 
        ''' </summary> 
        ''' <param name="VirtualDir">Path to return directory info for</param> 
        ''' <returns></returns> 
        Public Overrides Function DirectoryExists(ByVal VirtualDir As String) As Boolean
            ' A virtual directory is always reported as existing, whether or not the store holds
            ' it.
            If IsPathVirtual(VirtualDir) Then
                Return True
            Else
                Return Previous.DirectoryExists(VirtualDir)
            End If
        End Function

        ''' <summary> 
        ''' Return an actual CustomVirtualFile object if IsVirtualFile is true 
        ''' for the filename 
        ''' </summary> 
        ''' <param name="VirtualPath">Path to the file to check</param> 
        ''' <returns></returns> 
        Public Overrides Function GetFile(ByVal VirtualPath As String) As System.Web.Hosting.VirtualFile
            Dim SearchOnDb As Boolean = False
            ' Only pages and the stylesheets named by a cssid come from the database. Any other
            ' file, such as a user control, a master page or a plain stylesheet, is read from disk.
            If Not (VirtualPath.Contains(".htm") OrElse VirtualPath.Contains(".aspx") OrElse VirtualPath.Contains("cssid")) Then Return Previous.GetFile(VirtualPath)
            ' SearchOnDb is fixed at False, so every such file, even one on disk, is served
            ' through _VirtualFile and GetFileContents.
            If (Not SearchOnDb OrElse System.IO.File.Exists(System.Web.HttpContext.Current.Server.MapPath(VirtualPath))) Then
                Return New _VirtualFile(VirtualPath, Me)
            Else
                If (Not System.IO.File.Exists(System.Web.HttpContext.Current.Server.MapPath(VirtualPath))) Then
                    VirtualPath = "/forum/default.aspx"
                End If

                ' in a real world implementation you might use a custom route here 
                Return Previous.GetFile(VirtualPath)
            End If
        End Function

        ''' <summary> 
        ''' Return a CustomVirtualDirectory VirtualDirectory object 
        ''' if this is a virtual path. 
        ''' </summary> 
        ''' <param name="VirtualDir">path to check for virtual dir</param> 
        ''' <returns></returns> 
        Public Overrides Function GetDirectory(ByVal VirtualDir As String) As System.Web.Hosting.VirtualDirectory
            ' Returns an empty directory, because Children, Directories and Files are never
            ' filled.
            If IsPathVirtual(VirtualDir) Then
                Return New _VirtualDirectory(VirtualDir, Me)
            Else

                Return Previous.GetDirectory(VirtualDir)
            End If
        End Function

        ''' <summary> 
        ''' This method is used to check whether you want to create a cache key 
        ''' for a virtual file and store it in cache. I'll always say yes here 
        ''' and handle everything myself so I return null for the call so the 
        ''' actual file the dependencies don't matter. 
        ''' 
        ''' Alternately instead of null you can pass a dependency. 
        ''' In this example I return a CacheDependency from the database 
        ''' </summary> 
        ''' <param name="virtualPath">path to file</param> 
        ''' <param name="virtualPathDependencies">other dependencies to check</param> 
        ''' <param name="utcStart">relevent start time</param> 
        ''' <returns>Typically null or a CacheDependency</returns> 
        Public Overrides Function GetCacheDependency(ByVal virtualPath As String, ByVal virtualPathDependencies As IEnumerable, ByVal utcStart As DateTime) As System.Web.Caching.CacheDependency

            ' Virtual paths get a database dependency, and physical ones keep the previous
            ' provider's dependency.
            If IsPathVirtual(virtualPath) Then
                Using connection As New SqlClient.SqlConnection("Data Source=.\;Integrated Security=True;Initial Catalog=GarmeRix;")

                    Dim command As SqlClient.SqlCommand = New SqlClient.SqlCommand("SELECT 1", connection)
                    command.Connection.Open()


                    ' The dependency must be created before the command runs, because
                    ' SqlCacheDependency attaches its notification to that execution; running
                    ' ExecuteScalar first would leave it with nothing to watch.
                    Dim cacheDependency As New System.Web.Caching.SqlCacheDependency(command)
                    command.ExecuteScalar()
                    command.Connection.Close()

                    Return cacheDependency
                End Using
            Else
                Return Previous.GetCacheDependency(virtualPath, virtualPathDependencies, utcStart)
            End If

        End Function

        ''' <summary> 
        ''' Needed to map multiple files to a single cache key when using CacheDepencies 
        ''' can just return null in many scenarios. 
        ''' </summary> 
        ''' <param name="virtualPath"></param> 
        ''' <param name="virtualPathDependencies"></param> 
        ''' <returns></returns> 
        Public Overrides Function GetFileHash(ByVal virtualPath As String, ByVal virtualPathDependencies As IEnumerable) As String
            Return MyBase.GetFileHash(virtualPath, virtualPathDependencies)
        End Function

        Public Function GetFileContents(ByVal VirPath As String) As String
            Return Utility.GetFileContents(VirPath)
        End Function

        Public Property GetVirtualData() As DataSet
            Get
                Return VirtualFiles
            End Get
            Set(ByVal value As DataSet)
                VirtualFiles = value
            End Set
        End Property

    End Class

End Class
