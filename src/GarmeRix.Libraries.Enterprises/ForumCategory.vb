' Represents one forum category and loads its data through stored procedures, using a DataProvider
' that each instance owns. Besides the empty constructor, there are three ways to build a
' category. One copies caller-supplied counts and then loads moderators. One reads the category
' row by id and then loads moderators and write-permission user types. One only copies values,
' including prebuilt permission and moderator lists. Query helpers return language/culture pairs
' as ListItems, GetThreads hands paging to Threads.Languages, and WriteMetaTags writes the stored
' meta values into a page header. LastPosts is a typed collection filled from one of two
' procedures, and Language adds translated fields on top of Category.
Imports System.Linq
Imports System.Collections.Generic

Partial Public Class Enterprise

    Partial Public Class Domain

        Partial Public Class Forum

            Partial Public Class Category

                ''' <summary>
                ''' This is a field initializer, so every instance gets its own DataProvider before
                ''' any constructor body runs. That includes instances from the parameterless and
                ''' in-memory constructors, which never query. Every query method below uses this
                ''' one instance.
                ''' </summary>
                Private DataProvider As New DataProviders.DataProvider

                ''' <summary>
                ''' The database constructor fills this from the AllowAnonymousThreads column; the
                ''' long argument constructor fills it from its parameter.
                ''' </summary>
                Public Property AllowAnonymousThreads() As Boolean
                    Get
                        Return _AllowAnonymousThreads
                    End Get
                    Set(ByVal value As Boolean)
                        _AllowAnonymousThreads = value
                    End Set
                End Property

                Public Property UseVirtualUrls() As Boolean
                    Get
                        Return _UseVirtualUrls
                    End Get
                    Set(ByVal value As Boolean)
                        _UseVirtualUrls = value
                    End Set
                End Property

                ''' <summary>
                ''' Only the database constructor sets this. WriteMetaTags leaves the page title
                ''' alone when it is Nothing.
                ''' </summary>
                Public Property MetaTitle() As String
                    Get
                        Return _MetaTitle
                    End Get
                    Set(ByVal value As String)
                        _MetaTitle = value
                    End Set
                End Property

                ''' <summary>
                ''' WriteMetaTags removes single quotes from this value before writing it into the
                ''' description tag.
                ''' </summary>
                Public Property MetaDescription() As String
                    Get
                        Return _MetaDescription
                    End Get
                    Set(ByVal value As String)
                        _MetaDescription = value
                    End Set
                End Property

                Public Property MetaKeywords() As String
                    Get
                        Return _MetaKeywords
                    End Get
                    Set(ByVal value As String)
                        _MetaKeywords = value
                    End Set
                End Property

                ''' <summary>
                ''' WriteMetaTags uses this as the lang attribute of both meta tags. Only the
                ''' database constructor sets it, and only when its argument is not Nothing.
                ''' </summary>
                Public Property LanguageId() As String
                    Get
                        Return _LanguageId
                    End Get
                    Set(ByVal value As String)
                        _LanguageId = value
                    End Set
                End Property

                Public Property CultureId() As String
                    Get
                        Return _CultureId
                    End Get
                    Set(ByVal value As String)
                        _CultureId = value
                    End Set
                End Property

                ''' <summary>
                ''' Runs no query and leaves every field at its default. Language reaches it through
                ''' MyBase.New.
                ''' </summary>
                Public Sub New()

                End Sub

                ''' <summary>
                ''' Copies caller-supplied counts and flags without querying the category, then
                ''' queries moderators. The Threads argument is stored in ThreadsNr. LanguageId and
                ''' CultureId go only to LoadModerators, so the LanguageId and CultureId properties
                ''' stay unset, and HaveWritePermissionsUserTypes is not loaded.
                ''' </summary>
                Public Sub New(ByVal DomainId As Integer, ByVal ForumId As Integer, ByVal CategoryId As Integer, ByVal ParentCategoryId As Nullable(Of Integer), ByVal Name As String, ByVal Description As String, ByVal Level As Integer, ByVal CategoryChilds As Integer, ByVal Threads As Integer, ByVal PostsUniques As Integer, ByVal PostsPerLanguages As Integer, ByVal PostsPerLanguagesAndCultures As Integer, ByVal ThreadsPerCurrentLanguageCulture As Integer, ByVal PostsPerCurrentLanguageCulture As Integer, ByVal PostsTotals As Integer, ByVal LanguageId As String, ByVal CultureId As String, ByVal AllowAnonymousPosts As Boolean, ByVal AllowAnonymousThreads As Boolean, ByVal UseVirtualUrls As Boolean)
                    Me.DomainId = DomainId
                    Me.ForumId = ForumId
                    Me.CategoryId = CategoryId
                    ' When no parent is given, ParentCategoryId keeps its default value and is not
                    ' assigned.
                    If ParentCategoryId.HasValue Then
                        Me.ParentCategoryId = ParentCategoryId
                    End If
                    Me.Name = Name
                    Me.Description = Description
                    Me.Level = Level
                    Me.CategoryChilds = CategoryChilds
                    Me.ThreadsNr = Threads
                    Me.PostsUniques = PostsUniques
                    Me.PostsPerLanguages = PostsPerLanguages
                    Me.PostsPerLanguagesAndCultures = PostsPerLanguagesAndCultures
                    Me.ThreadsPerCurrentLanguageCulture = ThreadsPerCurrentLanguageCulture
                    Me.PostsPerCurrentLanguageCulture = PostsPerCurrentLanguageCulture
                    Me.PostsTotals = PostsTotals

                    Me.AllowAnonymousPosts = AllowAnonymousPosts
                    Me.AllowAnonymousThreads = AllowAnonymousThreads
                    Me.UseVirtualUrls = UseVirtualUrls

                    ' This must come after ForumId and CategoryId are set, because LoadModerators
                    ' sends them as its keys.
                    LoadModerators(LanguageId, CultureId)
                End Sub

                ''' <summary>
                ''' Loads one category row by id, with counts for the requested language and
                ''' culture. The procedure must return at least one row: Rows(0) on an empty table
                ''' throws, and any rows after the first are ignored.
                ''' </summary>
                Public Sub New(ByVal CategoryId As Integer, ByVal LanguageId As String, Optional ByVal CultureId As String = Nothing)

                    Dim ParamsForDataProvider As New ArrayList

                    ' Each parameter is one pipe-separated string holding the name, the value, the
                    ' SqlDbType name and an optional size. For example, CategoryId 7 becomes
                    ' "@CategoryId|7|System.Data.SqlDbType.Int".
                    ParamsForDataProvider.Add("@CategoryId|" & CategoryId & "|System.Data.SqlDbType.Int")

                    ' Both Nothing and "" leave the parameter out, so the procedure applies its
                    ' own handling for a missing language.
                    If Not LanguageId Is Nothing AndAlso Not LanguageId.Equals("") Then
                        ParamsForDataProvider.Add("@LanguageId|" & LanguageId & "|System.Data.SqlDbType.NChar|2")
                    End If

                    If Not CultureId Is Nothing AndAlso Not CultureId.Equals("") Then
                        ParamsForDataProvider.Add("@CultureId|" & CultureId & "|System.Data.SqlDbType.NVarChar|16")
                    End If

                    Dim DT As DataTable
                    DT = DataProvider.GetDataTable("[Forums.Categories.SelectByCategoryIdWithInfo]", CommandType.StoredProcedure, ParamsForDataProvider, True)

                    Me.DomainId = DT.Rows(0)("DomainId")
                    Me.ForumId = DT.Rows(0)("ForumId")
                    Me.CategoryId = DT.Rows(0)("CategoryId")
                    Me.ParentCategoryId = If(IsDBNull(DT.Rows(0)("ParentCategoryId")), Nothing, CInt(DT.Rows(0)("ParentCategoryId")))
                    Me.Name = DT.Rows(0)("Name")
                    ' IIf evaluates both branches and returns Object. A DBNull description is
                    ' stored as Nothing.
                    Me.Description = IIf(IsDBNull(DT.Rows(0)("Description")), Nothing, DT.Rows(0)("Description"))
                    ' The row carries no tree position, so this constructor fixes Level and
                    ' CategoryChilds at 0.
                    Me.Level = 0
                    Me.CategoryChilds = 0
                    Me.ThreadsNr = DT.Rows(0)("Threads")
                    Me.PostsUniques = DT.Rows(0)("PostsUniques")
                    Me.PostsPerLanguages = DT.Rows(0)("PostsPerLanguages")
                    Me.PostsPerLanguagesAndCultures = DT.Rows(0)("PostsPerLanguagesAndCultures")
                    Me.ThreadsPerCurrentLanguageCulture = DT.Rows(0)("ThreadsPerCurrentLanguageCulture")
                    Me.PostsPerCurrentLanguageCulture = DT.Rows(0)("PostsPerCurrentLanguageCulture")
                    Me.PostsTotals = DT.Rows(0)("PostsTotals")

                    Me.AllowAnonymousThreads = DT.Rows(0)("AllowAnonymousThreads")
                    Me.AllowAnonymousPosts = DT.Rows(0)("AllowAnonymousPosts")
                    Me.UseVirtualUrls = DT.Rows(0)("UseVirtualUrls")

                    ' These three columns are assigned with no DBNull check, so the procedure must
                    ' return non-null values for them.
                    Me.MetaTitle = DT.Rows(0)("MetaTitle")
                    Me.MetaDescription = DT.Rows(0)("MetaDescription")
                    Me.MetaKeywords = DT.Rows(0)("MetaKeywords")

                    ' Unlike the parameter test above, this excludes only Nothing, so an empty
                    ' string is stored as the LanguageId.
                    If Not IsNothing(LanguageId) Then
                        Me.LanguageId = LanguageId
                    End If

                    If Not IsNothing(CultureId) Then
                        Me.CultureId = CultureId
                    End If

                    ' Both loaders key on the ForumId and CategoryId read from the row, so they
                    ' must run last. LoadModerators tests only for Nothing, so an empty LanguageId
                    ' is sent to it as "".
                    LoadModerators(LanguageId, CultureId)
                    LoadHWS(LanguageId, CultureId)

                End Sub

                ''' <summary>
                ''' Fills the moderator fields from the coalesce procedure for the current ForumId
                ''' and CategoryId. Every row is visited and each non-null column overwrites its
                ''' field, so the last row with a value wins. Null columns keep whatever value was
                ''' there before, including one from an earlier call.
                ''' </summary>
                Public Sub LoadModerators(ByVal LanguageId As String, ByVal CultureId As String)

                    Dim DT As DataTable

                    Dim ParamsForDataProvider As New ArrayList
                    ParamsForDataProvider.Add("@ForumId|" & Me.ForumId & "|System.Data.SqlDbType.Int")
                    ParamsForDataProvider.Add("@CategoryId|" & Me.CategoryId & "|System.Data.SqlDbType.Int")

                    ' Only Nothing leaves the parameter out; an empty string is still sent.
                    If Not IsNothing(LanguageId) Then
                        ParamsForDataProvider.Add("@LanguageId|" & LanguageId & "|System.Data.SqlDbType.NChar|2")
                    End If

                    If Not IsNothing(CultureId) Then
                        ParamsForDataProvider.Add("@CultureId|" & CultureId & "|System.Data.SqlDbType.NVarChar|16")
                    End If

                    DT = DataProvider.GetDataTable("[Forums.Categories.Languages.SelectCoalesceModerators]", CommandType.StoredProcedure, ParamsForDataProvider, True)

                    For Each DR As DataRow In DT.Rows

                        If Not IsDBNull(DR("Moderators")) Then
                            Me.Moderators = DR("Moderators")
                        End If

                        If Not IsDBNull(DR("ModeratorsIds")) Then
                            Me.ModeratorsIds = DR("ModeratorsIds")
                        End If

                        If Not IsDBNull(DR("ModeratorsPerLanguage")) Then
                            Me.ModeratorsPerLanguage = DR("ModeratorsPerLanguage")
                        End If

                        If Not IsDBNull(DR("ModeratorsPerLanguageIds")) Then
                            Me.ModeratorsPerLanguageIds = DR("ModeratorsPerLanguageIds")
                        End If

                    Next

                End Sub

                ''' <summary>
                ''' Rebuilds HaveWritePermissionsUserTypes from the write-permission procedure for
                ''' the current ForumId and CategoryId. The LanguageId and CultureId arguments are
                ''' not sent to the procedure.
                ''' </summary>
                Public Sub LoadHWS(ByVal LanguageId As String, ByVal CultureId As String)

                    Dim DT As DataTable

                    Dim ParamsForDataProvider As New ArrayList

                    ParamsForDataProvider.Add("@ForumId|" & Me.ForumId & "|System.Data.SqlDbType.Int")
                    ParamsForDataProvider.Add("@CategoryId|" & Me.CategoryId & "|System.Data.SqlDbType.Int")

                    DT = DataProvider.GetDataTable("[Forums.Categories.SelectCoalesceHWs]", CommandType.StoredProcedure, ParamsForDataProvider, True)

                    ' A new list is created on every call, so repeated calls replace the entries
                    ' instead of adding to them. With no rows, or only null ids, the list is empty
                    ' rather than Nothing.
                    Me.HaveWritePermissionsUserTypes = New Generic.List(Of System.Web.UI.WebControls.ListItem)

                    Dim LI As System.Web.UI.WebControls.ListItem
                    For Each DR As DataRow In DT.Rows
                        If Not IsDBNull(DR("HWsIds")) Then
                            ' HWs and HWsIds are parallel comma-separated lists paired by
                            ' position, and the number of HWsIds parts sets the loop count. For
                            ' example, HWs "Admin,Member" with HWsIds "3,5" gives the items
                            ' Admin/3 and Member/5. HWs must have at least as many parts as
                            ' HWsIds, or the index throws.
                            For i As Integer = 0 To DR("HWsIds").ToString.Split(",").Count - 1
                                LI = New System.Web.UI.WebControls.ListItem(DR("HWs").ToString.Split(",")(i), DR("HWsIds").ToString.Split(",")(i))
                                Me.HaveWritePermissionsUserTypes.Add(LI)
                            Next
                        End If
                    Next

                End Sub

                ''' <summary>
                ''' Hands paging to Threads.Languages for this CategoryId. With the defaults it asks
                ''' for 10 threads starting from record 1, ordered by creation date, newest first.
                ''' </summary>
                Public Function GetThreads(ByVal LanguageId As String, ByVal CultureId As String, Optional ByVal StartFromRecord As Integer = 1, Optional ByVal OrderBy As Threads.Languages.eOrderBy = Threads.Languages.eOrderBy.DateCreated, Optional ByVal OrderDirection As String = "DESC", Optional ByVal MaxRecords As Integer = 10) As Threads.Languages
                    Return New Threads.Languages(Me.CategoryId, LanguageId, CultureId, StartFromRecord, OrderBy, OrderDirection, MaxRecords)
                End Function

                ''' <summary>
                ''' Lists the language/culture pairs that exist for this category, using the
                ''' instance's ForumId and CategoryId. Each ListItem has LanguageId as its text and
                ''' CultureId as its value.
                ''' </summary>
                Public Function GetAvailableLanguagesCultures() As Generic.List(Of System.Web.UI.WebControls.ListItem)

                    Dim ParamsForDataProvider As New ArrayList
                    ParamsForDataProvider.Add("@ForumId|" & Me.ForumId & "|System.Data.SqlDbType.Int")
                    ParamsForDataProvider.Add("@CategoryId|" & Me.CategoryId & "|System.Data.SqlDbType.Int")

                    Dim DT As DataTable
                    DT = DataProvider.GetDataTable("[Forums.Categories.Languages.GetAvailableLanguagesCultures]", CommandType.StoredProcedure, ParamsForDataProvider, True)

                    Dim LI As New Generic.List(Of System.Web.UI.WebControls.ListItem)

                    For Each DR As DataRow In DT.Rows
                        LI.Add(New System.Web.UI.WebControls.ListItem(DR("LanguageId"), DR("CultureId")))
                    Next

                    Return LI

                End Function

                Public Function GetAvailableLanguagesCultures(ByVal _CategoryId As Integer) As Generic.List(Of System.Web.UI.WebControls.ListItem)

                    Dim ParamsForDataProvider As New ArrayList
                    ParamsForDataProvider.Add("@CategoryId|" & _CategoryId & "|System.Data.SqlDbType.Int")

                    Dim DT As DataTable
                    DT = DataProvider.GetDataTable("[Forums.Categories.Languages.GetAvailableLanguagesCultures]", CommandType.StoredProcedure, ParamsForDataProvider, True)

                    Dim LI As New Generic.List(Of System.Web.UI.WebControls.ListItem)

                    For Each DR As DataRow In DT.Rows
                        LI.Add(New System.Web.UI.WebControls.ListItem(DR("LanguageId"), DR("CultureId")))
                    Next

                    Return LI

                End Function

                ''' <summary>
                ''' Same as the instance overload but with explicit ids, so it can be called on a
                ''' Category built with the empty constructor.
                ''' </summary>
                Public Function GetAvailableLanguagesCultures(ByVal _ForumId As Integer, ByVal _CategoryId As Integer) As Generic.List(Of System.Web.UI.WebControls.ListItem)

                    Dim ParamsForDataProvider As New ArrayList
                    ParamsForDataProvider.Add("@ForumId|" & _ForumId & "|System.Data.SqlDbType.Int")
                    ParamsForDataProvider.Add("@CategoryId|" & _CategoryId & "|System.Data.SqlDbType.Int")

                    Dim DT As DataTable
                    DT = DataProvider.GetDataTable("[Forums.Categories.Languages.GetAvailableLanguagesCultures]", CommandType.StoredProcedure, ParamsForDataProvider, True)

                    Dim LI As New Generic.List(Of System.Web.UI.WebControls.ListItem)

                    For Each DR As DataRow In DT.Rows
                        LI.Add(New System.Web.UI.WebControls.ListItem(DR("LanguageId"), DR("CultureId")))
                    Next

                    Return LI

                End Function

                ''' <summary>
                ''' Like the category-only overload, but the item text is the language's native
                ''' name, a pipe and the code; for example "fr" gives "français|fr". The value stays
                ''' CultureId. A LanguageId that CultureInfo cannot resolve throws
                ''' CultureNotFoundException.
                ''' </summary>
                Public Function GetAvailableLanguagesCulturesWithNativeName(ByVal _CategoryId As Integer) As Generic.List(Of System.Web.UI.WebControls.ListItem)

                    Dim ParamsForDataProvider As New ArrayList
                    ParamsForDataProvider.Add("@CategoryId|" & _CategoryId & "|System.Data.SqlDbType.Int")

                    Dim DT As DataTable
                    DT = DataProvider.GetDataTable("[Forums.Categories.Languages.GetAvailableLanguagesCultures]", CommandType.StoredProcedure, ParamsForDataProvider, True)

                    Dim LI As New Generic.List(Of System.Web.UI.WebControls.ListItem)
                    Dim CI As System.Globalization.CultureInfo

                    For Each DR As DataRow In DT.Rows
                        CI = New System.Globalization.CultureInfo(CStr(DR("LanguageId")))
                        LI.Add(New System.Web.UI.WebControls.ListItem(CI.NativeName & "|" & DR("LanguageId"), DR("CultureId")))
                    Next

                    Return LI

                End Function

                ''' <summary>
                ''' Builds a category purely from caller values, with no query. The two lists are
                ''' stored as the same objects that were passed in, so later changes the caller
                ''' makes to them show through here. Counts, flags and moderator text stay at their
                ''' defaults.
                ''' </summary>
                Public Sub New(ByVal DomainId As Integer, ByVal ForumId As Integer, ByVal CategoryId As Integer, ByVal ParentCategoryId As Nullable(Of Integer), ByVal Name As String, ByVal OrderInt As Integer, ByVal Level As Integer, ByVal CategoryChilds As Integer, ByVal HaveWritePermissionsUserTypes As Generic.List(Of System.Web.UI.WebControls.ListItem), ByVal ListModeratorsIds As Generic.List(Of System.Web.UI.WebControls.ListItem))
                    Me.DomainId = DomainId
                    Me.ForumId = ForumId
                    Me.CategoryId = CategoryId
                    If ParentCategoryId.HasValue Then
                        Me.ParentCategoryId = ParentCategoryId
                    End If
                    Me.Name = Name
                    Me.OrderInt = OrderInt
                    Me.Level = Level
                    Me.CategoryChilds = CategoryChilds
                    Me.HaveWritePermissionsUserTypes = HaveWritePermissionsUserTypes
                    Me.ListModeratorsIds = ListModeratorsIds
                End Sub

                ''' <summary>
                ''' Writes the title and the description/keywords meta tags into the page header.
                ''' The page needs a server-side head element; otherwise Page.Header is Nothing.
                ''' </summary>
                Public Sub WriteMetaTags(ByVal Page As Web.UI.Page)
                    If Not IsNothing(MetaTitle) Then
                        Page.Header.Title = Me.MetaTitle
                    End If
                    ' One Literal collects both tags. It is added even when both values are
                    ' Nothing, and then it renders nothing.
                    Dim MetaTagsLiteral As New Web.UI.WebControls.Literal
                    If Not IsNothing(MetaDescription) Then
                        With MetaTagsLiteral
                            ' Single quotes are removed from the content because the attribute
                            ' itself is delimited with single quotes. For example, "Bob's forum"
                            ' becomes "Bobs forum".
                            .Text += "<meta name='description' lang='" & LanguageId & "' content='" & Me.MetaDescription.Replace("'", "") & "'/>"
                        End With
                    End If
                    If Not IsNothing(Me.MetaKeywords) Then
                        With MetaTagsLiteral
                            .Text += "<meta name='keywords' lang='" & LanguageId & "' content='" & Me.MetaKeywords.Replace("'", "") & "'/>"
                        End With
                    End If
                    Page.Header.Controls.Add(MetaTagsLiteral)
                End Sub

                ''' <summary>
                ''' A typed CollectionBase of Thread.Language.LastPost whose entries are all added
                ''' by its constructor.
                ''' </summary>
                Public Class LastPosts
                    Inherits CollectionBase

                    Private DataProvider As New DataProviders.DataProvider

                    ''' <summary>
                    ''' CultureId is sent whenever it is non-empty, even when no language is given.
                    ''' In that case the all-languages procedure below receives it.
                    ''' </summary>
                    Public Sub New(ByVal CategoryId As Integer, Optional ByVal LanguageId As String = Nothing, Optional ByVal CultureId As String = Nothing)

                        Dim ParamsForDataProvider As New ArrayList
                        ParamsForDataProvider.Add("@CategoryId" & "|" & CategoryId & "|System.Data.SqlDbType.Int")

                        If Not IsNothing(LanguageId) AndAlso Not LanguageId = "" Then
                            ParamsForDataProvider.Add("@LanguageId" & "|" & LanguageId & "|System.Data.SqlDbType.NChar|2")
                        End If

                        If Not IsNothing(CultureId) AndAlso Not CultureId = "" Then
                            ParamsForDataProvider.Add("@CultureId" & "|" & CultureId & "|System.Data.SqlDbType.NVarChar|16")
                        End If

                        Dim DT As DataTable = Nothing
                        ' A non-empty LanguageId selects the per-language procedure; otherwise the
                        ' all-languages procedure runs.
                        If Not IsNothing(LanguageId) AndAlso Not LanguageId = "" Then
                            DT = DataProvider.GetDataTable("[Forums.Category.LastPosts]", CommandType.StoredProcedure, ParamsForDataProvider, True)
                        Else
                            DT = DataProvider.GetDataTable("[Forums.Category.LastPostsAllLangCult]", CommandType.StoredProcedure, ParamsForDataProvider, True)
                        End If

                        Dim LP As Thread.Language.LastPost
                        Dim PostCreatorUsername As String
                        Dim PostCreatorId As Nullable(Of Integer)
                        Dim ThreadCreatorUsername As String
                        Dim ThreadCreatorId As Nullable(Of Integer)
                        For Each DR As DataRow In DT.Rows
                            ThreadCreatorId = Nothing
                            ThreadCreatorUsername = "Anonymous"
                            If Not IsDBNull(DR("ThreadCreatorId")) Then
                                ThreadCreatorId = DR("ThreadCreatorId")
                            Else
                                ThreadCreatorId = 0
                            End If
                            ' PostCreatorUsername is always "Anonymous" here, and a missing
                            ' PostCreatorId becomes 0 instead of Nothing.
                            PostCreatorId = Nothing
                            PostCreatorUsername = "Anonymous"
                            If Not IsDBNull(DR("PostCreatorId")) Then
                                PostCreatorId = DR("PostCreatorId")
                            Else
                                PostCreatorId = 0
                            End If
                            ' The argument order must match the LastPost constructor. Only IP is
                            ' checked for DBNull, so every other column read here must be
                            ' non-null.
                            LP = New Thread.Language.LastPost(DR("DomainId"), DR("ForumId"), DR("CategoryId"), DR("ThreadId"), DR("Thread"), DR("PostLanguageId"), DR("PostCultureId"), DR("PostId"), DR("Post"), DR("PostDateCreated"), DR("PostDateLastUpdate"), PostCreatorUsername, PostCreatorId, DR("PostsNrPerLangCult"), DR("PostsNr"), DR("ViewsPerLangCult"), DR("Views"), IIf(IsDBNull(DR("IP")), Nothing, DR("IP")), DR("UseVirtualUrls"))
                            Add(LP)
                        Next

                    End Sub

                    ''' <summary>
                    ''' The underlying list checks Index and throws ArgumentOutOfRangeException when
                    ''' it is out of range.
                    ''' </summary>
                    Default Public ReadOnly Property Item(ByVal Index As Integer) As Thread.Language.LastPost
                        Get
                            Return Me.List(Index)
                        End Get
                    End Property

                    Sub Add(ByVal LastPost As Thread.Language.LastPost)
                        MyBase.List.Add(LastPost)
                    End Sub

                    ''' <summary>
                    ''' Containment is decided by the Equals of the stored LastPost objects.
                    ''' </summary>
                    Function Contains(ByVal LastPost As Thread.Language.LastPost)
                        Return MyBase.List.Contains(LastPost)
                    End Function

                End Class

                Partial Public Class Language
                    Inherits Category

                    ''' <summary>
                    ''' Language inherits Category, so each instance also carries all of Category's
                    ''' fields and its own DataProvider. These fields hold the translated name and
                    ''' description and a per-language sort value, which this class only stores.
                    ''' </summary>
                    Private _NameTranslated As String
                    Private _DescriptionTranslated As String
                    Private _LanguageOrderInt As Integer

                    Public Property NameTranslated() As String
                        Get
                            Return _NameTranslated
                        End Get
                        Set(ByVal value As String)
                            _NameTranslated = value
                        End Set
                    End Property

                    Public Property DescriptionTranslated() As String
                        Get
                            Return _DescriptionTranslated
                        End Get
                        Set(ByVal value As String)
                            _DescriptionTranslated = value
                        End Set
                    End Property

                    Public Property LanguageOrderInt() As Integer
                        Get
                            Return _LanguageOrderInt
                        End Get
                        Set(ByVal value As Integer)
                            _LanguageOrderInt = value
                        End Set
                    End Property

                    ''' <summary>
                    ''' These are per-language versions of the category-wide permission and
                    ''' moderator lists. Nothing in this class fills them; they stay Nothing until a
                    ''' caller assigns them.
                    ''' </summary>
                    Private _HaveWritePermissionsPerLanguageUserTypes As Generic.List(Of System.Web.UI.WebControls.ListItem)
                    Private _ListModeratorsPerLanguageIds As Generic.List(Of System.Web.UI.WebControls.ListItem)

                    Public Property HaveWritePermissionsPerLanguageUserTypes() As Generic.List(Of System.Web.UI.WebControls.ListItem)
                        Get
                            Return _HaveWritePermissionsPerLanguageUserTypes
                        End Get
                        Set(ByVal value As Generic.List(Of System.Web.UI.WebControls.ListItem))
                            _HaveWritePermissionsPerLanguageUserTypes = value
                        End Set
                    End Property

                    Public Property ListModeratorsPerLanguageIds() As Generic.List(Of System.Web.UI.WebControls.ListItem)
                        Get
                            Return _ListModeratorsPerLanguageIds
                        End Get
                        Set(ByVal value As Generic.List(Of System.Web.UI.WebControls.ListItem))
                            _ListModeratorsPerLanguageIds = value
                        End Set
                    End Property

                    ''' <summary>
                    ''' Calls the parameterless Category constructor, so no query runs and every
                    ''' inherited field starts at its default.
                    ''' </summary>
                    Public Sub New()
                        MyBase.New()
                    End Sub

                End Class

            End Class

        End Class

    End Class

End Class
