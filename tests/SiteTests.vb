Imports System.IO
Imports System.Net
Imports GarmeRix.Libraries
Imports GarmeRix.Libraries.Enterprises

''' <summary>
''' VirtualProvider and the site: requests to the example site started by site/services.sh (domain
''' localhost, data in site/example.sql), and the path and theme classes it rests on.
''' </summary>
Public Class SiteTests
    Inherits WebTest

    ''' <summary>
    ''' The example site's own links use localhost without a port, as the expected HTML below shows.
    ''' </summary>
    Private Const Site As String = "http://localhost:18080/"

    ''' <summary>
    ''' Redirects are not followed, so a test can read the 302 status and its Location header.
    ''' Passing Nothing for Language sends no Accept-Language header at all.
    ''' </summary>
    Private Shared Function Fetch(ByVal Page As String, Optional ByVal Language As String = "en-US,en;q=0.8") As HttpWebResponse
        Dim Request As HttpWebRequest = CType(WebRequest.Create(Site & Page), HttpWebRequest)
        If Language IsNot Nothing Then Request.Headers.Add("Accept-Language", Language)
        Request.AllowAutoRedirect = False
        Return CType(Request.GetResponse(), HttpWebResponse)
    End Function

    Private Shared Function Text(ByVal Page As String, Optional ByVal Language As String = "en-US,en;q=0.8") As String
        Using Response As HttpWebResponse = Fetch(Page, Language), Reader As New StreamReader(Response.GetResponseStream())
            Return Reader.ReadToEnd()
        End Using
    End Function

    <Fact>
    Public Sub StoredPageIsServedInItsThemeWithItsPathsStylesheets()
        ' The stored page arrives wrapped in its theme. The head starts with the stylesheet
        ' marker, followed by one link per stylesheet id, 50 and 51, and no old.css link. The page
        ' code ends at the body-end marker, which is followed by the theme's footer.
        Dim English As String = Text("Default.html")
        Assert.StartsWith("<html><head><!-- Head Css Auto-->", English)
        Assert.Contains("<link rel=""stylesheet"" href=""/path.css&cssid=50""", English)
        Assert.Contains("<link rel=""stylesheet"" href=""/path.css&cssid=51""", English)
        Assert.DoesNotContain("/old.css", English)
        Assert.Contains("<title>Example site</title></head><body><h1>Example site</h1><h2>Pages served from the database</h2>", English)
        Assert.Contains("<h3>Welcome to the example site</h3><!--GarmeRix:BodyEnd--><p>Example footer</p>", English)
        Assert.EndsWith("<p>Example footer</p></body></html>", English)
        ' Without Accept-Language the page comes in the domain's language, with its stylesheets.
        Dim Unnamed As String = Text("Default.html", Nothing)
        ' Without the header, the English content and stylesheet 50 are still served.
        Assert.Contains("<h3>Welcome to the example site</h3>", Unnamed)
        Assert.Contains("<link rel=""stylesheet"" href=""/path.css&cssid=50""", Unnamed)
        ' For es-ES, the page and its footer come translated, and stylesheet 51 is not linked.
        Dim Spanish As String = Text("Default.html", "es-ES")
        Assert.Contains("<h3>Bienvenido al sitio de ejemplo</h3><!--GarmeRix:BodyEnd--><p>Pie de página</p>", Spanish)
        Assert.DoesNotContain("cssid=51", Spanish)
    End Sub

    <Fact>
    Public Sub PageRedirectingToItsOwnFileIsRenderedWithMenuAndLastPages()
        ' The menu control groups pages under bold headings, indents the grouped ones and leaves
        ' ungrouped ones unstyled. The last-pages control lists two pages, each followed by its
        ' code, and ends with its end marker. No menu tag is left in the output.
        Dim News As String = Text("news.html")
        Assert.Contains("<h3>News</h3><div style='font-weight:bold'>Company</div><div style='padding-left:20px;'><a href='http://localhost/about.html'>About us</a></div>" &
                        "<div style='font-weight:bold'>General</div><div style='padding-left:20px;'><a href='http://localhost/Default.html'>Home</a></div>" &
                        "<div style='padding-left:20px;'><a href='http://localhost/news.html'>News</a></div><div style=''><a href='http://localhost/forum/default.aspx'>Forum</a></div>" &
                        "<div style=''><a href='http://localhost/docs/guide.html'>Guide</a></div>", News)
        Assert.Contains("<h3>Latest</h3><a href='http://localhost/about.html'>About us</a><hr/><p>About the example</p><br/><br/>" &
                        "<a href='http://localhost/Default.html'>Home</a><hr/><h3>Welcome to the example site</h3><br/><br/><!--GarmeRix:Ctrls:LastPages:Items:End-->", News)
        Assert.DoesNotContain("<GarmeRix:Menu", News)
        ' Without Accept-Language the controls take the page's language.
        Assert.Contains("<h3>Latest</h3><a href='http://localhost/about.html'>About us</a>", Text("news.html", Nothing))
    End Sub

    <Fact>
    Public Sub RedirectsAndAResponseEndedForAnotherCulture()
        ' old.html answers 302 to the domain root. acerca.html, asked for with an English
        ' Accept-Language, redirects to about.html.
        Using Old As HttpWebResponse = Fetch("old.html")
            Assert.Equal(HttpStatusCode.Found, Old.StatusCode)
            Assert.Equal("http://localhost/", Old.Headers("Location"))
        End Using
        Using Spanish As HttpWebResponse = Fetch("acerca.html")
            Assert.Equal(HttpStatusCode.Found, Spanish.StatusCode)
            Assert.Equal("http://localhost/about.html", Spanish.Headers("Location"))
        End Using
        ' The response is ended early, so its body is exactly this text and nothing from the
        ' theme.
        Assert.Equal("<h2><br/>:CASO 1</h2> FIN", Text("mexico.html"))
    End Sub

    <Fact>
    Public Sub UnknownPageGivesTheNoticeForItsDomain()
        ' An unknown page gets a notice that refreshes to the domain root and names the requested
        ' path and file.
        Dim Missing As String = Text("docs/missing.html")
        Assert.Contains("url=http://localhost/'", Missing)
        Assert.Contains("Page not exists, redirecting to domain default", Missing)
        Assert.Contains("PathSt: /docs/<br/>Page: missing.html", Missing)
    End Sub

    <Fact>
    Public Sub StylesheetIsServedByItsLinkAndAPlainOneFromDisk()
        ' A stylesheet link is answered with the stored stylesheet's text. A .css file with no
        ' stored stylesheet is read from the site folder on disk, four levels above the test
        ' binaries; the file is written for the test and deleted in Finally.
        Assert.Equal("body { font-family: sans-serif; margin: 2em; }", Text("path.css&cssid=50"))
        Dim Plain As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", "..", "site", "plain.css")
        File.WriteAllText(Plain, "p { margin: 0; }")
        Try
            Assert.Equal("p { margin: 0; }", Text("plain.css"))
        Finally
            File.Delete(Plain)
        End Try
    End Sub

    <Fact>
    Public Sub MenusAreRenderedWhenAnEmptyOneComesFirst()
        ' Each menu is a commented-out tag followed by empty Start and End item markers, and {0}
        ' sets getPages. The first menu, with getPages false, renders as its End marker alone. The
        ' second renders its one item, then the End marker.
        Dim Menu As String = "<!--<GarmeRix:Menu getPages=""{0}"" getPosts=""false"" maxitems=""1"" order=""0"" subitems=""false"" istyle="""" istyleC="""" istyleD="""" />--><!--GarmeRix:Ctrls:Menu:Items:Start--><!--GarmeRix:Ctrls:Menu:Items:End-->"
        Dim Code As String = "<h3>Menus</h3>" & String.Format(Menu, "false") & "<hr/>" & String.Format(Menu, "true")
        Assert.Equal("<h3>Menus</h3><!--GarmeRix:Ctrls:Menu:Items:End--><hr/><div style=''><a href='http://localhost/Default.html'>Home</a></div><!--GarmeRix:Ctrls:Menu:Items:End-->",
                     New Enterprise.Domain.Page.Render().RenderPage(Code, 50, 50, "EN", "en-us"))
    End Sub

    <Fact>
    Public Sub GetHTMLSourceRemovesTabsAndLineFeedsAndGivesASpaceWhenUnreachable()
        ' The stylesheet comes back with its tabs and line feeds removed. An address nobody
        ' answers, given 2000 as its timeout, yields a single space instead of an exception.
        Dim Utility As New VirtualProvider.DBUtility
        Assert.Equal("h1 {color: navy;}", Utility.GetHTMLSource(Site & "path.css&cssid=51"))
        Assert.Equal(" ", Utility.GetHTMLSource("http://localhost:1/Default.html", 2000))
    End Sub

    <Fact>
    Public Sub ForumPageOpensWithItsHeadLinksAndBaseControls()
        ' A postback of the page, with its view state and a hidden field's value.
        Dim Page As String = Text("forum/default.aspx"), Fields As String = "hUserId=7"
        ' The view state and event validation values are copied from the first GET, so the POST is
        ' accepted as a postback of that page. They are URL-escaped for the form body.
        For Each Hidden As String In {"__VIEWSTATE", "__EVENTVALIDATION"}
            Fields &= "&" & Hidden & "=" & Uri.EscapeDataString(System.Text.RegularExpressions.Regex.Match(Page, "id=""" & Hidden & """ value=""([^""]*)""").Groups(1).Value)
        Next
        Dim Forum As String
        Using Client As New WebClient
            Client.Headers.Add("Accept-Language", "en-US")
            Client.Headers.Add("Content-Type", "application/x-www-form-urlencoded")
            Forum = Client.UploadString(Site & "forum/default.aspx", Fields)
        End Using
        ' The posted hidden value comes back, showing that the postback and its fields were
        ' accepted.
        Assert.Contains("id=""hUserId"" type=""hidden"" value=""7""", Forum)
        ' The head carries the forum's stylesheet and validation script, the AJAX script resource
        ' and the begin-request handler.
        Assert.Contains("<link rel=""Stylesheet"" href=""/Forum/Forum.css""></link>", Forum)
        Assert.Contains("<script type=""text/Javascript"" src=""/Forum/Validations.js""></script>", Forum)
        Assert.Contains("/ScriptResource.axd?", Forum)
        Assert.Contains("Sys.WebForms.PageRequestManager.getInstance().add_beginRequest(AjaxBeginRequest);", Forum)
        For Each Hidden As String In {"hUploadType", "hUploadTypeName", "hUploadTypeLanguage", "hUserId", "hErrorText"}
            Assert.Contains("id=""" & Hidden & """ type=""hidden""", Forum)
        Next
        ' These resource texts are in English, following the request's Accept-Language.
        For Each Resource As String In {"Please wait...", "Your request is being processed.", "Upload a picture", "Choose a picture from your computer"}
            Assert.Contains(Resource, Forum)
        Next
        Assert.Contains("var f = $get('pnlControls_UPLOADS'), t = $get('lnkControls_UPLOADS')", Forum)
        Assert.Contains("<input id=""AsyncFileUpload1"" type=""file"" name=""AsyncFileUpload1"" onchange=""document.getElementById(&#39;Throbber&#39;)", Forum)
    End Sub

    <Fact>
    Public Sub PathLanguagesForAForumADomainAndADomainLessAForum()
        ' The three overloads give different sets: with 50 alone, only the forum path's language;
        ' with 50 and an empty string, all 5 path languages, including the forum name and
        ' stylesheet 51; with 50 and 50, 4 of them, without path 52.
        Dim Forum As New Enterprise.Domain.Paths.Languages(50)
        Assert.Equal("/forum/", Assert.Single(Forum.Cast(Of Enterprise.Domain.Path.Language)).Path)
        Dim Domain As New Enterprise.Domain.Paths.Languages(50, "")
        Assert.Equal(5, Domain.Count)
        Assert.Equal("Example forum", Domain(4).ForumName)
        Assert.Equal(51, Domain(1).CssId)
        Dim Others As New Enterprise.Domain.Paths.Languages(50, 50)
        Assert.Equal(4, Others.Count)
        Assert.DoesNotContain(Others.Cast(Of Enterprise.Domain.Path.Language), Function(P) P.PathId = 52)
    End Sub

    <Fact>
    Public Sub ThemeLanguageFillsItsPlaceholders()
        ' Asked for ES with es-es, the theme language returned has culture ALL and holds the
        ' Spanish theme code with its title and headings.
        Dim Theme As New Enterprise.Domain.Theme.Language(50, 50, "ES", "es-es")
        Assert.Equal("ES", Theme.LanguageId)
        Assert.Equal("ALL", Theme.CultureId)
        Assert.Contains("<title>Example site</title></head><body><h1>Example site</h1><h2>Pages served from the database</h2>", Theme.Code)
    End Sub
End Class
