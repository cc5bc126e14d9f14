' Loads a forum's per-language category rows and per-language forum rows from stored procedures
' into typed collections, checks browser cookie support, and provides a base page that adds the
' forum's stylesheet and scripts to the page header. For category languages, the constructor reads
' one row per category and language. For each row it creates four empty lists, and
' LoadModeratorsAlsoPerLanguage fills them from a second procedure call before they are handed to
' the new object. Every stored-procedure argument is a pipe-separated string of parameter name,
' value, SQL type and, for text, a length. Cookie support is only reported once the browser
' returns a cookie set on an earlier response.
Option Explicit On
Option Strict On

Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class Enterprise

    Partial Public Class Domain

        Partial Public Class Forum


            Partial Public Class Categories
                Inherits CollectionBase

                Partial Public Class Languages
                    Inherits CollectionBase

                    ''' <summary>
                    ''' Each collection instance creates its own provider, used both by the
                    ''' constructor and by LoadModeratorsAlsoPerLanguage.
                    ''' </summary>
                    Dim DataProvider As New DataProviders.DataProvider

                    ''' <summary>
                    ''' Builds the collection from one procedure result, with one extra procedure
                    ''' call per row to fetch moderators and write permissions, so N rows cost N+1
                    ''' round trips.
                    ''' </summary>
                    Sub New(ByVal ForumId As Integer)

                        Dim dt As DataTable
                        Dim LanguagesRow As DataRow
                        Dim LanguageCategory As Forum.Category.Language
                        Dim ParentCategoryId As Integer?
                        Dim ListModeratorsIds As List(Of ListItem)
                        Dim ListModeratorsPerLanguageIds As List(Of ListItem)
                        Dim HaveWritePermissionsUserTypes As List(Of ListItem)
                        Dim HaveWritePermissionsPerLanguageUserTypes As List(Of ListItem)

                        Dim Args As New ArrayList
                        Args.Add("@ForumId|" & ForumId & "|System.Data.SqlDbType.Int")
                        dt = DataProvider.GetDataTable("[Forums.Categories.Languages.SelectByForumId]", CommandType.StoredProcedure, Args, True)

                        ' New lists are made on every pass because the same list objects are
                        ' handed to the row's Language object; reusing one set would make all
                        ' categories share and accumulate each other's moderators.
                        For Each LanguagesRow In dt.Rows

                            'reset moderators and usertypes
                            HaveWritePermissionsUserTypes = New List(Of ListItem)
                            HaveWritePermissionsPerLanguageUserTypes = New List(Of ListItem)
                            ListModeratorsIds = New List(Of ListItem)
                            ListModeratorsPerLanguageIds = New List(Of ListItem)
                            'load Moderators and UserTypes
                            LoadModeratorsAlsoPerLanguage(CInt(LanguagesRow("ForumId")), CInt(LanguagesRow("CategoryId")), CStr(LanguagesRow("LanguageId")), CStr(LanguagesRow("CultureId")), HaveWritePermissionsUserTypes, HaveWritePermissionsPerLanguageUserTypes, ListModeratorsIds, ListModeratorsPerLanguageIds)
                            ' A DBNull parent becomes an empty Integer?, so a top-level category
                            ' carries Nothing rather than 0.
                            ParentCategoryId = If(IsDBNull(LanguagesRow("ParentCategoryId")), New Integer?, CInt(LanguagesRow("ParentCategoryId")))
                            ' Only OrderInt has a DBNull fallback (0); any other column listed
                            ' here that comes back as DBNull makes its CStr, CInt or CBool
                            ' conversion throw InvalidCastException and aborts the whole
                            ' constructor.
                            LanguageCategory = New Forum.Category.Language(CInt(LanguagesRow("DomainId")), _
                                    CInt(LanguagesRow("ForumId")), CInt(LanguagesRow("CategoryId")), ParentCategoryId, CStr(LanguagesRow("Name")), _
                                    If(IsDBNull(LanguagesRow("OrderInt")), 0, CInt(LanguagesRow("OrderInt"))), CInt(LanguagesRow("Level")), CInt(LanguagesRow("CategoryChilds")), HaveWritePermissionsUserTypes, _
                                    ListModeratorsIds, CStr(LanguagesRow("LanguageId")), CStr(LanguagesRow("CultureId")), _
                                    CStr(LanguagesRow("NameTranslated")), CStr(LanguagesRow("DescriptionTranslated")), CInt(LanguagesRow("LanguageOrderInt")), _
                                    HaveWritePermissionsPerLanguageUserTypes, ListModeratorsPerLanguageIds, _
                                    CStr(LanguagesRow("Sort")), CStr(LanguagesRow("PictureUrl")), CStr(LanguagesRow("MetaTitle")), CStr(LanguagesRow("MetaDescription")), _
                                    CStr(LanguagesRow("MetaKeywords")), CBool(LanguagesRow("AllowAnonymousPosts")), CBool(LanguagesRow("AllowAnonymousThreads")), _
                                    CBool(LanguagesRow("UseVirtualUrls")))
                            ' Items are appended in the order the procedure returns its rows, so
                            ' the procedure's sort decides the collection order.
                            Me.Add(LanguageCategory)
                        Next

                    End Sub

                    ''' <summary>
                    ''' Fills the four caller-owned lists in place and only appends, never clears,
                    ''' so the caller must pass fresh lists to avoid duplicates.
                    ''' </summary>
                    Private Sub LoadModeratorsAlsoPerLanguage(ForumId As Integer, CategoryId As Integer, LanguageId As String, CultureId As String, _
                            HaveWritePermissionsUserTypes As List(Of ListItem), HaveWritePermissionsPerLanguageUserTypes As List(Of ListItem), _
                            ListModeratorsIds As List(Of ListItem), ListModeratorsPerLanguageIds As List(Of ListItem))

                        Dim dt As DataTable
                        Dim Args As New ArrayList
                        Dim ModeratorsRow As DataRow
                        Dim AuxInt As Integer

                        Args.Add("@ForumId|" & ForumId & "|System.Data.SqlDbType.Int")
                        Args.Add("@CategoryId|" & CategoryId & "|System.Data.SqlDbType.Int")

                        ' LanguageId and CultureId are optional parameters that are left out when
                        ' Nothing. Coming from the constructor they are CStr results of row
                        ' values, so both are always sent there.
                        If Not IsNothing(LanguageId) Then Args.Add("@LanguageId|" & LanguageId & "|System.Data.SqlDbType.NChar|2")
                        If Not IsNothing(CultureId) Then Args.Add("@CultureId|" & CultureId & "|System.Data.SqlDbType.NVarChar|16")

                        ' The procedure may return several rows, and each row's values are added
                        ' to the same lists.
                        dt = DataProvider.GetDataTable("[Forums.Categories.Languages.SelectCoalesceModeratorsAndWriteUsers]", CommandType.StoredProcedure, Args, True)

                        ' Each of the four column pairs is handled independently, and a DBNull ids
                        ' column skips that pair entirely.
                        For Each ModeratorsRow In dt.Rows

                            If Not IsDBNull(ModeratorsRow("ModeratorsIds")) Then

                                ' Names and ids arrive as parallel comma-separated strings paired
                                ' by position. For example, ids "3,7" with names "Ann,Bob" yield
                                ' the items (Ann, 3) and (Bob, 7). The names column must hold at
                                ' least as many entries as the ids column.
                                For AuxInt = 0 To ModeratorsRow("ModeratorsIds").ToString.Split(","c).Count - 1
                                    ListModeratorsIds.Add(New ListItem(Text:=ModeratorsRow("Moderators").ToString.Split(","c)(AuxInt), Value:=ModeratorsRow("ModeratorsIds").ToString.Split(","c)(AuxInt)))
                                Next

                            End If

                            ' Same positional pairing, for moderators that apply only to this
                            ' language.
                            If Not IsDBNull(ModeratorsRow("ModeratorsPerLanguageIds")) Then

                                For AuxInt = 0 To ModeratorsRow("ModeratorsPerLanguageIds").ToString.Split(","c).Count - 1
                                    ListModeratorsPerLanguageIds.Add(New ListItem(Text:=ModeratorsRow("ModeratorsPerLanguage").ToString.Split(","c)(AuxInt), Value:=ModeratorsRow("ModeratorsPerLanguageIds").ToString.Split(","c)(AuxInt)))
                                Next

                            End If

                            ' Same pairing for user types with write permission; the type name
                            ' becomes the item text and its id the value.
                            If Not IsDBNull(ModeratorsRow("WritePermissionsUserTypesIds")) Then

                                For AuxInt = 0 To ModeratorsRow("WritePermissionsUserTypesIds").ToString.Split(","c).Count - 1
                                    HaveWritePermissionsUserTypes.Add(New ListItem(Text:=ModeratorsRow("WritePermissionsUserTypes").ToString.Split(","c)(AuxInt), Value:=ModeratorsRow("WritePermissionsUserTypesIds").ToString.Split(","c)(AuxInt)))
                                Next

                            End If

                            ' Same pairing for user types whose write permission applies only to
                            ' this language.
                            If Not IsDBNull(ModeratorsRow("WritePermissionsPerLanguageUserTypesIds")) Then

                                For AuxInt = 0 To ModeratorsRow("WritePermissionsPerLanguageUserTypesIds").ToString.Split(","c).Count - 1
                                    HaveWritePermissionsPerLanguageUserTypes.Add(New ListItem(Text:=ModeratorsRow("WritePermissionsPerLanguageUserTypes").ToString.Split(","c)(AuxInt), Value:=ModeratorsRow("WritePermissionsPerLanguageUserTypesIds").ToString.Split(","c)(AuxInt)))
                                Next

                            End If

                        Next

                    End Sub

                End Class

            End Class

            ''' <summary>
            ''' A cookie round trip is used because browser capability data can only say cookies
            ''' might be supported, not that this browser actually stores and returns them.
            ''' </summary>
            Public Class Cookies

                'Check if cookies enabled
                Public Function CheckCookies(ByVal DomainStr As String) As Boolean
                    ' Stays False when the browser capabilities report no cookie support, so no
                    ' test cookie is set in that case.
                    Dim CookiesEnabled As Boolean = False

                    'Check if cookies enabled
                    If HttpContext.Current.Request.Browser.Cookies Then

                        ' Request.Cookies returns Nothing when no cookie of that name exists. It is
                        ' read before the cookie is added to the response, which on .NET also adds
                        ' it to the request's cookies, so only a cookie the browser sent back counts.
                        If Not IsNothing(HttpContext.Current.Request.Cookies("Developer.GarmeRix_ForumsOf_" & DomainStr)) Then
                            ' Only a cookie sent by the browser on a later request sets this, so a
                            ' visitor's first call always returns False.
                            CookiesEnabled = True
                        End If

                        'Create Cookie
                        HttpContext.Current.Response.Cookies.Add(New HttpCookie("Developer.GarmeRix_ForumsOf_" & DomainStr, "CookiesEnabled12345678910-12345678910-123456798910-12345678910"))

                    End If

                    ' The cookie is re-added on each supported call, so every response keeps
                    ' refreshing it. Its value is never read; only its presence under the
                    ' domain-specific name matters.
                    Return CookiesEnabled

                End Function

            End Class

            ''' <summary>
            ''' Holds one forum's presentation and meta data for a single language. Its constructor
            ''' sets members that this class does not declare itself.
            ''' </summary>
            Public Class Language
                Inherits Forum

                Sub New(ForumId As Integer, LanguageId As String, CultureId As String, LogoUrl As String, Description As String, MetaTitle As String, MetaDescription As String, MetaKeywords As String)
                    Me.ForumId = ForumId
                    Me.LanguageId = LanguageId
                    Me.CultureId = CultureId
                    Me.LogoUrl = LogoUrl
                    Me.Description = Description
                    Me.MetaTitle = MetaTitle
                    Me.MetaDescription = MetaDescription
                    Me.MetaKeywords = MetaKeywords
                End Sub

            End Class

            ''' <summary>
            ''' Typed list of per-language forum records, loaded entirely in the constructor from
            ''' one procedure call.
            ''' </summary>
            Public Class Languages
                Inherits CollectionBase

                Dim DataProvider As New DataProviders.DataProvider

                ''' <summary>
                ''' Casts the stored object back to Language; an index outside the list throws
                ''' ArgumentOutOfRangeException from the underlying list.
                ''' </summary>
                Default Public ReadOnly Property Item(ByVal Index As Integer) As Domain.Forum.Language
                    Get
                        Return CType(MyBase.List(Index), Domain.Forum.Language)
                    End Get
                End Property

                ''' <summary>
                ''' Shadows hides the base member so that only Language instances can be added
                ''' through this class.
                ''' </summary>
                Public Shadows Sub Add(ByVal Language As Domain.Forum.Language)
                    MyBase.List.Add(Language)
                End Sub

                ''' <summary>
                ''' Returns the list's Boolean result boxed as Object, so callers must convert it
                ''' before using it in a condition under Option Strict.
                ''' </summary>
                Public Shadows Function Contains(ByVal Language As Domain.Forum.Language) As Object
                    Return MyBase.List.Contains(Language)
                End Function

                ''' <summary>
                ''' One Language is added per returned row, in the procedure's row order.
                ''' </summary>
                Sub New(ByVal ForumId As Integer)

                    Dim dt As DataTable
                    Dim LanguagesRow As DataRow
                    Dim Language As Language

                    Dim Args As New ArrayList
                    Args.Add("@ForumId|" & ForumId & "|System.Data.SqlDbType.Int")
                    dt = DataProvider.GetDataTable("[Forums.Languages.SelectByForumId]", CommandType.StoredProcedure, Args, True)

                    For Each LanguagesRow In dt.Rows
                        ' Every column is converted with CStr or CInt without a DBNull check, so a
                        ' NULL logo, description or meta field in the database throws
                        ' InvalidCastException.
                        Language = New Language(CInt(LanguagesRow("ForumId")), CStr(LanguagesRow("LanguageId")), CStr(LanguagesRow("CultureId")), CStr(LanguagesRow("LogoUrl")), CStr(LanguagesRow("Description")), CStr(LanguagesRow("MetaTitle")), CStr(LanguagesRow("MetaDescription")), CStr(LanguagesRow("MetaKeywords")))
                        Me.Add(Language)
                    Next

                End Sub

            End Class

            Partial Public Class Page
                Inherits System.Web.UI.Page

                ''' <summary>
                ''' Each page instance creates its own Forum object.
                ''' </summary>
                Public Forum As New Domain.Forum

                'Options
                Const MultiLanguage As Boolean = True
                Const UseVirtualUrls As Boolean = False
                ''' <summary>
                ''' Chooses how a language is carried in virtual URLs; the comment on
                ''' DefaultLanguageMode applies only when this mode is not in use.
                ''' </summary>
                Const MyUrlVirtualVariableLanguageMode As UrlVirtualVariable.eUrlVirtualVariableLanguageMode = UrlVirtualVariable.eUrlVirtualVariableLanguageMode.Language
                Const OnNoVirtualUrlsUseSamePage As Boolean = True
                Const DefaultLanguageMode As String = "CurrentLanguage" 'CurrentLanguage, "English", "Spanish", "Deutch", etc... This will work when not using language virtual variables

                Dim HTMLTools As New Common.HtmlTools
                Dim BrowserTools As New Common.BrowserTools
                Dim Categories As Forum.Categories
                'Timers On Load
                Dim TIOnHomeCategories As New Timers.Timer
                ''' <summary>
                ''' Timer intervals are in milliseconds, so the home-categories timer first fires
                ''' after 1 second and then every 20 seconds.
                ''' </summary>
                Const TIOnHomeCategoriesFirstInterval As Integer = 1000
                ''' <summary>
                ''' These switches are compile-time constants, so turning a timer on needs a
                ''' rebuild.
                ''' </summary>
                Const UseTIOnHomeCategories As Boolean = False
                Const TIOnHomeCategoriesInterval As Integer = 20000
                Const TIOnHomeCategoriesIntervalRefreshLoading As Integer = 1000
                Const UseTIOnHomeCategory As Boolean = False
                Const TIOnCategoryFirstInterval As Integer = 1000
                Const TIOnCategoryInterval As Integer = 20000
                Const MoreOverflow As Boolean = False
                Const RedirectOnChangeLanguageMode As Boolean = True

                'Cookies
                Dim Cookies As New Forum.Cookies
                ''' <summary>
                ''' Must stay identical to the prefix that Cookies.CheckCookies uses, since both
                ''' build the same cookie name from it plus the domain string.
                ''' </summary>
                Dim CookiesStartName As String = "Developer.GarmeRix_ForumsOf_"

                'Query strings
                Const MaxThreadsPerPage As Integer = 10
                Const MaxPostsPerPage As Integer = 10
                Const ShowRatings As Boolean = True

                ''' <summary>
                ''' Query-string keys are kept to one or two letters to keep URLs short.
                ''' </summary>
                Const qsvLanguageIdShow As String = "l"
                Const qsvCultureIdShow As String = "cu"
                Const qsvCategory As String = "c"
                Const qsvThread As String = "t"
                Const qsvPost As String = "p"
                Const qsvDescription As String = "d"
                Const qsvPagination As String = "p"
                Const UseJSTables As Boolean = False
                Const AllowAnonymousThreads As Boolean = True
                Const AllowAnonymousPosts As Boolean = True
                Const AnonymousAllowsRating As Boolean = True
                Const AllowSubmitThreadsLanguages As Boolean = True
                Const AllowSubmitThreadsCultures As Boolean = True
                Const AllowSubmitPostsLanguages As Boolean = True
                Const AllowSubmitPostsCultures As Boolean = True
                ''' <summary>
                ''' Fallback language and culture ids used when the user's own cannot be determined.
                ''' The switch below chooses between these defaults and all languages and cultures.
                ''' </summary>
                Const DefaultLanguageId As String = "EN"
                Const DefaultCultureId As String = "ALL"
                Const UseDefaultLangAndDefCultInsteadOfAllLangAndCultIfNoUserLangFound As Boolean = False

                ''' <summary>
                ''' A new Literal is returned on every get because an ASP.NET control can belong to
                ''' only one parent. Adding a single shared instance several times would just move
                ''' it, leaving only the last line break in place.
                ''' </summary>
                Public ReadOnly Property LtlNewLine As Literal
                    Get
                        Dim ltl As New Literal
                        ltl.Text = vbNewLine
                        Return ltl
                    End Get
                End Property

                ''' <summary>
                ''' Same fresh-instance rule; it yields a line break plus a tab so the injected
                ''' header tags line up in the rendered HTML.
                ''' </summary>
                Public ReadOnly Property LtlNewLineAndTab As Literal
                    Get
                        Dim ltl As New Literal
                        ltl.Text = vbNewLine & vbTab
                        Return ltl
                    End Get
                End Property

                'HEADER
                Dim LinkForumCss As HtmlControls.HtmlGenericControl
                Dim ScriptForum As HtmlControls.HtmlGenericControl
                Dim ScriptValidations As HtmlControls.HtmlGenericControl

                ''' <summary>
                ''' Requires a server-side head element (Header not Nothing), otherwise the first
                ''' Add throws NullReferenceException. Calling it twice adds duplicate link and
                ''' script tags.
                ''' </summary>
                Sub AddHeaderControls()

                    Header.Controls.Add(LtlNewLineAndTab)
                    'Forum Style Link
                    LinkForumCss = New HtmlControls.HtmlGenericControl("link")
                    LinkForumCss.Attributes.Add("rel", "Stylesheet")
                    ' ResolveUrl turns the "~" application-root path into a client URL, so the
                    ' links work however deep the current page sits.
                    LinkForumCss.Attributes.Add("href", Page.ResolveUrl("~/Forum/Forum.css"))
                    Header.Controls.Add(LinkForumCss)

                    Header.Controls.Add(LtlNewLineAndTab)
                    'Forum Fun javascripts
                    ScriptForum = New HtmlControls.HtmlGenericControl("script")
                    ScriptForum.Attributes.Add("type", "text/Javascript")
                    ScriptForum.Attributes.Add("src", Page.ResolveUrl("~/Forum/Forum.js"))
                    ' Script tags run in document order, so Forum.js loads before Validations.js.
                    ' Code in the validations script that calls into Forum.js depends on this
                    ' order.
                    Header.Controls.Add(ScriptForum)

                    Header.Controls.Add(LtlNewLineAndTab)
                    'Forum Validator Checkers
                    ScriptValidations = New HtmlControls.HtmlGenericControl("script")
                    ScriptValidations.Attributes.Add("type", "text/Javascript")
                    ScriptValidations.Attributes.Add("src", Page.ResolveUrl("~/Forum/Validations.js"))
                    Header.Controls.Add(ScriptValidations)


                    ' The closing plain newline, without a tab, leaves the head's end tag on its
                    ' own line.
                    Header.Controls.Add(LtlNewLine)

                End Sub


                'SCRIPT MANAGER

                'Loading animation

                'Upload Animation

            End Class

        End Class

    End Class

End Class
