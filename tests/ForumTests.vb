Imports System.Web.UI
Imports System.Web.UI.HtmlControls
Imports System.Web.UI.WebControls
Imports GarmeRix.Libraries.Enterprises
Imports Forum = GarmeRix.Libraries.Enterprises.Enterprise.Domain.Forum

''' <summary>
''' Enterprises, the forum: the forum of a path, its categories, languages, URLs and cookies,
''' against the forum of example.com in seed.sql.
''' </summary>
Public Class ForumTests
    Inherits WebTest

    ''' <summary>A page with a head and a form, whose Load runs Job.</summary>
    Private Class TestPage
        Inherits System.Web.UI.Page
        ''' <summary>
        ''' The work to run during Load, when the head and the form already exist.
        ''' </summary>
        Private ReadOnly Job As Action(Of System.Web.UI.Page)

        Public Sub New(ByVal Job As Action(Of System.Web.UI.Page))
            Me.Job = Job
        End Sub

        ''' <summary>
        ''' Adding a head and a form at initialisation gives the code under test what a page built
        ''' from markup would have: a place for the title and meta tags, and a form for controls.
        ''' </summary>
        Protected Overrides Sub FrameworkInitialize()
            MyBase.FrameworkInitialize()
            Controls.Add(New HtmlHead())
            Controls.Add(New HtmlForm())
        End Sub

        ''' <summary>
        ''' Job runs after the base Load, so the page's Load handlers have already run when it
        ''' starts.
        ''' </summary>
        Protected Overrides Sub OnLoad(ByVal e As EventArgs)
            MyBase.OnLoad(e)
            Job(Me)
        End Sub
    End Class

    ''' <summary>
    ''' Rendered, from WebTest, returns the page's output as text, so a test can check what the Job
    ''' wrote into the head and the body.
    ''' </summary>
    Friend Shared Function RenderedWith(ByVal Job As Action(Of System.Web.UI.Page)) As String
        Return Rendered(New TestPage(Job))
    End Function

    <Fact>
    Public Sub ForumOfAPathAddsTheNoticeOnceAndWritesItsMetaTags()
        Dim Html As String = RenderedWith(Sub(Page)
                                              ' With language ES and culture ALL, the description
                                              ' is the Spanish one. The second object, made
                                              ' without a language, gives the default description
                                              ' and reports EN as the domain's default language.
                                              Dim Spanish As New Forum(1, "/forum/", Page, "ES", "ALL")
                                              Assert.Equal(1, Spanish.ForumId)
                                              Assert.Equal(1, Spanish.PathId)
                                              Assert.Equal("El foro en español", Spanish.Description)
                                              Dim Domains As New Forum(1, "/forum/", Page)
                                              Assert.Equal("All about examples", Domains.Description)
                                              Assert.Equal("EN", Domains.DefaultDomainLanguageId)
                                              Domains.WriteMetaTags(Page)
                                          End Sub)
        ' Splitting on the marker gives one more piece than there are occurrences, so a length of
        ' 2 means exactly one notice.
        Assert.Equal(1, Html.Split({"GarmeRix.Forum.Copyright"}, StringSplitOptions.None).Length - 1)
        ' The notice is in Spanish, the language of the first forum object created, since the
        ' second one added nothing.
        Assert.Contains("Código de Foro ASP.NET</a> proporcionado por", Html)
        ' WriteMetaTags writes the title plus description and keywords meta tags. Their lang
        ' attribute is empty because this forum object has no language, and their text comes from
        ' meta fields that differ from Description.
        Assert.Matches("<title>\s*Example forum\s*</title>", Html)
        Assert.Contains("<meta name='description' lang='' content='The examples forum'/><meta name='keywords' lang='' content='example, forum'/>", Html)
    End Sub

    <Fact>
    Public Sub ForumLanguagesAndTheirNativeNames()
        ' The languages of forum 1 come in the order EN, ES, each with its own meta description.
        Dim Languages As New Forum.Languages(1)
        Assert.Equal({"EN", "ES"}, Languages.Cast(Of Forum.Language).Select(Function(L) L.LanguageId))
        Assert.Equal("It's the forum", Languages(0).MetaDescription)
        ' Each item's text is the native name and the language id joined by "|", and its value is
        ' the culture, here ALL.
        Dim Native As List(Of ListItem) = New Forum().GetAvailableLanguagesCulturesWithNativeName(1)
        Assert.Equal({"English|EN", "español|ES"}, Native.Select(Function(I) I.Text))
        Assert.Equal("ALL", Native(1).Value)
    End Sub

    <Fact>
    Public Sub CategoriesWithTheirStatisticsInTreeOrder()
        ' The categories are in tree order: category 1, then its child 2 at Level 1 with
        ' ParentCategoryId 1, then 3.
        Dim Categories As New Forum.Categories(1, "EN", "ALL")
        Assert.Equal({1, 2, 3}, Categories.Cast(Of Forum.Category).Select(Function(C) C.CategoryId))
        Dim General As Forum.Category = Categories(0)
        ' The eight statistics are compared as one array, in this order: threads, total posts,
        ' unique posts, posts per language, per language and culture, threads and posts in the
        ' current language and culture, and child categories. For example, 5 posts in total but 4
        ' in the current language and culture.
        Assert.Equal({2, 5, 3, 4, 4, 2, 4, 1}, {General.ThreadsNr, General.PostsTotals, General.PostsUniques, General.PostsPerLanguages,
                     General.PostsPerLanguagesAndCultures, General.ThreadsPerCurrentLanguageCulture, General.PostsPerCurrentLanguageCulture, General.CategoryChilds})
        Assert.Equal(1, Categories(1).Level)
        Assert.Equal(1, Categories(1).ParentCategoryId)
        ' Moderators is the names joined by commas, without spaces.
        Assert.Equal("Owner,Mod", General.Moderators)
        ' A null description comes back as Nothing, not as an empty string.
        Assert.Null(Categories(2).Description)
    End Sub

    <Fact>
    Public Sub LastThreadsAndPostsForOneLanguageAndForAll()
        Dim Categories As New Forum.Categories(1, "EN", "ALL")
        ' Only category 1 has a last thread and post in EN, so Single holds. That post has creator
        ' id 0 and a Nothing creator name.
        Dim English As New Forum.Categories.LastThreadsAndPosts(Categories, "EN")
        Dim Last As Forum.Category.LastThreadAndPost = English.Cast(Of Forum.Category.LastThreadAndPost).Single()
        Assert.Equal({1, 2, 5}, {Last.CategoryId, Last.ThreadId, Last.PostId})
        Assert.Equal("Second thread", Last.Thread)
        Assert.Equal(0, Last.PostCreatorId)
        Assert.Null(Last.PostCreator)
        ' Without a language, each category gives its last post in any language: 5, then 6, the
        ' latter by Mod in culture MX.
        Dim All As New Forum.Categories.LastThreadsAndPosts(Categories)
        Assert.Equal({5, 6}, All.Cast(Of Forum.Category.LastThreadAndPost).Select(Function(L) L.PostId))
        Assert.Equal("Mod", All(1).PostCreator)
        Assert.Equal("MX", All(1).PostCultureId)
    End Sub

    <Fact>
    Public Sub CategoryLanguagesPairModeratorsAndWritePermissionsByPosition()
        ' The per-language rows of the categories of forum 1 number 5, with English and Spanish
        ' rows of category 1 first.
        Dim Languages As New Forum.Categories.Languages(1)
        Assert.Equal(5, Languages.Count)
        Dim English As Forum.Category.Language = Languages(0)
        Dim Spanish As Forum.Category.Language = Languages(1)
        Assert.Equal({"ES", "Charla general", "General"}, {Spanish.LanguageId, Spanish.DescriptionTranslated, Spanish.Name})
        ' The moderator names and ids are paired by position into ListItems of name and id; for
        ' example, names "Owner,Mod" with ids "1,2" give Owner=1 and Mod=2. Write permissions pair
        ' user type names with their ids in the same way.
        Assert.Equal({"Owner=1", "Mod=2"}, English.ListModeratorsIds.Select(Function(I) I.Text & "=" & I.Value))
        Assert.Equal({"Administrator=1", "Registrered=4"}, English.HaveWritePermissionsUserTypes.Select(Function(I) I.Text & "=" & I.Value))
        ' English has no per-language moderators and gives an empty list, not Nothing. Spanish has
        ' one per-language moderator and one per-language user type with write permission.
        Assert.Empty(English.ListModeratorsPerLanguageIds)
        Assert.Equal({"Member=3"}, Spanish.ListModeratorsPerLanguageIds.Select(Function(I) I.Text & "=" & I.Value))
        Assert.Equal({"Moderator=3"}, Spanish.HaveWritePermissionsPerLanguageUserTypes.Select(Function(I) I.Text & "=" & I.Value))
    End Sub

    <Fact>
    Public Sub CategoryWithCountsModeratorsWritePermissionsAndLanguages()
        ' Loading category 1 on its own in EN with culture ALL gives the same counts as its entry
        ' in Categories.
        Dim General As New Forum.Category(1, "EN", "ALL")
        Assert.Equal({2, 5, 4}, {General.ThreadsNr, General.PostsTotals, General.PostsPerLanguages})
        Assert.Equal("1,2", General.ModeratorsIds)
        ' ModeratorsPerLanguage is Nothing in English and "Member" in Spanish, matching the
        ' per-language lists above.
        Assert.Null(General.ModeratorsPerLanguage)
        Assert.Equal("Member", New Forum.Category(1, "ES").ModeratorsPerLanguage)
        Assert.Equal({"Administrator=1", "Registrered=4"}, General.HaveWritePermissionsUserTypes.Select(Function(I) I.Text & "=" & I.Value))
        ' With no argument, each language pairs with ALL. With 3, Spanish carries MX. With (1, 3)
        ' two pairs come back, and with (2, 3) none.
        Assert.Equal({"EN=ALL", "ES=ALL"}, General.GetAvailableLanguagesCultures().Select(Function(I) I.Text & "=" & I.Value))
        Assert.Equal({"EN=ALL", "ES=MX"}, General.GetAvailableLanguagesCultures(3).Select(Function(I) I.Text & "=" & I.Value))
        Assert.Equal(2, General.GetAvailableLanguagesCultures(1, 3).Count)
        Assert.Empty(General.GetAvailableLanguagesCultures(2, 3))
        ' Native-name text is "name|id", as at forum level, and the value stays the culture.
        Assert.Equal({"English|EN=ALL", "español|ES=MX"}, General.GetAvailableLanguagesCulturesWithNativeName(3).Select(Function(I) I.Text & "=" & I.Value))
        ' Unlike the forum's tags, the category's title holds its name followed by the language,
        ' and each meta tag carries lang='EN'.
        Dim Html As String = RenderedWith(Sub(Page) General.WriteMetaTags(Page))
        Assert.Matches("<title>\s*General EN\s*</title>", Html)
        Assert.Contains("<meta name='description' lang='EN' content='Talk about anything, its free'/><meta name='keywords' lang='EN' content='general, talk'/>", Html)
    End Sub

    <Fact>
    Public Sub CategoryLastPostsWithAndWithoutALanguageAndSomeDataOfALanguage()
        ' In English, category 1's last posts are 5 and 3. Post 3 has creator id 0, and it carries
        ' its thread's post count, 4, the count in its language and culture, 3, and the IP it was
        ' sent from.
        Dim English As New Forum.Category.LastPosts(1, "EN")
        Assert.Equal({5, 3}, English.Cast(Of Forum.Category.Thread.Language.LastPost).Select(Function(P) P.PostId))
        Assert.Equal(0, English(1).CreatorId)
        Assert.Equal({4, 3, "127.0.0.14"}, {CObj(English(1).ThreadPostsNr), CObj(English(1).ThreadPostsNrPerLangCult), English(1).IP})
        ' Without a language, the second post is 4 instead of 3.
        Dim All As New Forum.Category.LastPosts(1)
        Assert.Equal({5, 4}, All.Cast(Of Forum.Category.Thread.Language.LastPost).Select(Function(P) P.PostId))
        ' GetSomeData fills a blank Language object for 3 in ES with culture MX, giving its
        ' translated name and its UseVirtualUrls flag.
        Dim Language As New Forum.Category.Language()
        Language.GetSomeData(3, "ES", "MX")
        Assert.Equal("Ayuda", Language.NameTranslated)
        Assert.False(Language.UseVirtualUrls)
    End Sub

    <Fact>
    Public Sub CookiesAreCheckedInARequest()
        ' The browser sends back the cookie that the first visit set.
        InRequest("http://example.com/forum/default.aspx",
                  Sub()
                      ' InRequest's third argument is the cookie the request carries; its name
                      ' ends in the domain. With the cookie present, CheckCookies returns True and
                      ' the response holds a cookie of that name with a value.
                      Assert.True(New Forum.Cookies().CheckCookies("example.com"))
                      Assert.NotNull(System.Web.HttpContext.Current.Response.Cookies("Developer.GarmeRix_ForumsOf_example.com").Value)
                  End Sub, "Developer.GarmeRix_ForumsOf_example.com=CookiesEnabled")
    End Sub

    <Fact>
    Public Sub UrlVirtualVariableParsesTheAddressAndTheRequestsQuery()
        InRequest("http://www.example.com/forum/c12-news/pg2/?l=es&cu=MX",
                  Sub()
                      ' The path is parsed as follows: c12 gives category 12 and the Threads
                      ' action, pg2 gives page 2, and everything after the id, up to the end,
                      ' becomes the description. The l and cu query values give the language and
                      ' culture as written.
                      Dim Category As New Forum.UrlVirtualVariable("/forum/c12-news/pg2/")
                      Assert.Equal(Forum.UrlVirtualVariable.eForumAction.Threads, Category.ActionRequested)
                      Assert.Equal({12, 2}, {Category.RequestedCategoryId, Category.RequestedPageOfPagination})
                      Assert.Equal("-news/pg2/", Category.RequestedDescription)
                      Assert.Equal({"es", "MX"}, {Category.RequestedLanguageId, Category.RequestedCultureId})
                      ' A path starting with t7 asks for the Posts action of thread 7.
                      Dim Thread As New Forum.UrlVirtualVariable("/forum/t7-topic/")
                      Assert.Equal(Forum.UrlVirtualVariable.eForumAction.Posts, Thread.ActionRequested)
                      Assert.Equal(7, Thread.RequestedThreadId)
                      ' Once a category segment is found, a later t5 inside its description is not
                      ' read as a thread: the action stays Threads and the thread id is 0.
                      Dim Described As New Forum.UrlVirtualVariable("/forum/c12-top-t5-tips/")
                      Assert.Equal(Forum.UrlVirtualVariable.eForumAction.Threads, Described.ActionRequested)
                      Assert.Equal({12, 0}, {Described.RequestedCategoryId, Described.RequestedThreadId})
                  End Sub)
    End Sub

    <Fact>
    Public Sub UrlVirtualVariableBuildsCategoryThreadAndPageSegments()
        ' With a description, the segment replaces the file name: "c", the id, "-", the URL-safe
        ' description and a closing slash. Without one, the segment is inserted before the file
        ' name.
        Assert.Equal("/forum/c12-cafe-news/", New Forum.UrlVirtualVariable("/forum/default.aspx", Forum.UrlVirtualVariable.eUrlVariableType.BusinessIdType, "12", "Café news").ResultingUrl)
        Assert.Equal("/forum/c12/default.aspx", New Forum.UrlVirtualVariable("/forum/default.aspx", Forum.UrlVirtualVariable.eUrlVariableType.BusinessIdType, "12", Nothing,
                                                                           Forum.UrlVirtualVariable.eUrlVirtualVariableLanguageMode.Language_CulturePerLanguage).ResultingUrl)
        ' A thread segment is added after the category segment already in the URL, and "Hello!"
        ' becomes "hello".
        Assert.Equal("/forum/c12/t7-hello/", New Forum.UrlVirtualVariable("/forum/c12/default.aspx", Forum.UrlVirtualVariable.eUrlVariableType.ThreadIdType, "7", "Hello!").ResultingUrl)
        ' An existing pg2 is replaced by pg3 rather than a second page segment being added.
        Assert.Equal("/forum/c12/pg3/default.aspx", New Forum.UrlVirtualVariable("/forum/c12/pg2/default.aspx", Forum.UrlVirtualVariable.eUrlVariableType.PageOfPaginationIdType, "3").ResultingUrl)
        ' In LanguageAndCulture mode, this URL with no file name gives Nothing.
        Assert.Null(New Forum.UrlVirtualVariable("/forum/", Forum.UrlVirtualVariable.eUrlVariableType.BusinessIdType, "12", Nothing,
                                                 Forum.UrlVirtualVariable.eUrlVirtualVariableLanguageMode.LanguageAndCulture).ResultingUrl)
        ' The segment goes right before the file name, whatever the depth of the path.
        Assert.Equal("/company/forum/c12/default.aspx", New Forum.UrlVirtualVariable("/company/forum/default.aspx", Forum.UrlVirtualVariable.eUrlVariableType.BusinessIdType, "12").ResultingUrl)
        ' With only NameInUrl set, the other delimiters keep their defaults, so the result matches
        ' the BusinessIdType case without a description.
        Dim Bare As New Forum.UrlVirtualVariable() With {.NameInUrl = "c"}
        Assert.Equal("/forum/c12/default.aspx", Bare.AddVirtualVariableAndValueFromUrl("/forum/default.aspx", "12"))
        ' With "?" as the start delimiter, the segment follows the file name: "?" + "c" + "12" +
        ' "-" + "news" + "/". Remove strips exactly that back off.
        Dim Query As New Forum.UrlVirtualVariable() With {.NameInUrlDelimiterStart = "?", .NameInUrl = "c", .ValueInUrlDelimiter = "-", .ExtraStringInUrlDelimiterStart = "", .ExtraStringInUrlDelimiterEnd = "/"}
        Assert.Equal("/forum/default.aspx?c12-news/", Query.AddVirtualVariableAndValueFromUrl("/forum/default.aspx", "12", "news"))
        Assert.Equal("/forum/default.aspx", Query.RemoveVirtualVariableAndValueFromUrl("/forum/default.aspx?c12-news/"))
        ' Empty delimiters and "lang-" as the name build a "lang-es/" segment inside an absolute
        ' URL, and Remove restores the original.
        Dim Language As New Forum.UrlVirtualVariable() With {.NameInUrl = "lang-", .NameInUrlDelimiterStart = "", .ValueInUrlDelimiter = "/", .ExtraStringInUrlDelimiterStart = "", .ExtraStringInUrlDelimiterEnd = ""}
        Assert.Equal("http://forum.example.test/foro/lang-es/default.aspx", Language.AddVirtualVariableAndValueFromUrl("http://forum.example.test/foro/default.aspx", "es"))
        Assert.Equal("http://forum.example.test/foro/default.aspx", Language.RemoveVirtualVariableAndValueFromUrl("http://forum.example.test/foro/lang-es/default.aspx"))
    End Sub

    <Fact>
    Public Sub TopLevelUrlVirtualVariableUsesTheWordOfTheLanguage()
        ' The top-level class picks the word for the category by language: "categoria" for ES and
        ' "luokka" for FI. Without a language but with a description, "category12-red-shoes/"
        ' replaces the file name. Basic mode uses plain "c".
        Assert.Equal("/shop/categoria12/page.aspx", New UrlVirtualVariable("/shop/page.aspx", UrlVirtualVariable.eUrlVariableType.Category, "12", Nothing,
                                                                          UrlVirtualVariable.eUrlVirtualVariableLanguageMode.Language, "ES").ResultingUrl)
        Assert.Equal("/shop/category12-red-shoes/", New UrlVirtualVariable("/shop/page.aspx", UrlVirtualVariable.eUrlVariableType.Category, "12", "Red Shoes").ResultingUrl)
        Assert.Equal("/shop/luokka12/page.aspx", New UrlVirtualVariable("/shop/page.aspx", UrlVirtualVariable.eUrlVariableType.Category, "12", Nothing,
                                                                       UrlVirtualVariable.eUrlVirtualVariableLanguageMode.Language, "FI").ResultingUrl)
        Assert.Equal("/shop/contact/c12/page.aspx", New UrlVirtualVariable("/shop/contact/page.aspx", UrlVirtualVariable.eUrlVariableType.Category, "12", Nothing,
                                                                          UrlVirtualVariable.eUrlVirtualVariableLanguageMode.Basic).ResultingUrl)
    End Sub
End Class
