' Reads and writes forum categories, threads and thread ratings through a DataProvider that runs
' stored procedures. Parameters are passed as an ArrayList of pipe-delimited strings (name, value,
' SqlDbType name and an optional size), and results come back as a DataTable. Rating either loads
' a thread's rating summary or inserts a score and reads the new totals. Threads.Languages first
' runs a counts query and then a paged, ordered query that reuses the same filter parameters,
' building one Thread.Language per row. Categories loads a forum's categories, and
' LastThreadsAndPosts builds last-post summaries using the forum of the first category it is
' given.
Imports GarmeRix.Libraries.DataProviders

Partial Public Class Enterprise

    Partial Public Class Domain

        Partial Public Class Forum


            Partial Public Class Category


                Partial Public Class Thread


                    Partial Public Class Rating

                        ''' <summary>
                        ''' Each Rating creates its own DataProvider. Each constructor uses it once
                        ''' to run a stored procedure and then reads only the first row of the
                        ''' returned DataTable.
                        ''' </summary>
                        Private DataProvider As New DataProvider
                        ''' <summary>
                        ''' Starts at 0 and stays 0 when the loaded average is DBNull or when an
                        ''' insert is not accepted. So 0 can mean either that there are no ratings
                        ''' yet or that nothing was loaded.
                        ''' </summary>
                        Private _Average As Integer = 0

                        Public Property Average() As Integer
                            Get
                                Return _Average
                            End Get
                            Set(ByVal value As Integer)
                                _Average = value
                            End Set
                        End Property

                        Public Property TotalRatings() As Integer
                            Get
                                Return _TotalRatings
                            End Get
                            Set(ByVal value As Integer)
                                _TotalRatings = value
                            End Set
                        End Property

                        Public Property LastRatingDate() As Date
                            Get
                                Return _LastRatingDate
                            End Get
                            Set(ByVal value As Date)
                                _LastRatingDate = value
                            End Set
                        End Property

                        Public Sub New(ByVal ThreadId As Integer)
                            Dim oDataTable As DataTable
                            Dim xParams As New ArrayList
                            xParams.Add("@ThreadId|" & ThreadId & "|System.Data.SqlDbType.Int")
                            oDataTable = DataProvider.GetDataTable("[Forums.Categories.Threads.Ratings.SelectByThreadId]", _
                                                                    Data.CommandType.StoredProcedure, _
                                                                    xParams, True)
                            Me.ThreadId = ThreadId
                            ' Rows(0) is read without checking the row count, so the procedure
                            ' must return one row even for a thread that has never been rated. A
                            ' DBNull average leaves Average at 0.
                            If Not IsDBNull(oDataTable.Rows(0)("Average")) Then
                                Average = CType(oDataTable.Rows(0)("Average"), Integer)
                            End If
                            ' This column has no DBNull guard, unlike Average and DateScored, so
                            ' the procedure must always return a number for it. The implicit
                            ' conversion relies on Option Strict being off.
                            TotalRatings = oDataTable.Rows(0)("TotalRatings")
                            ' When DateScored is DBNull, LastRatingDate keeps its default Date
                            ' value.
                            If Not IsDBNull(oDataTable.Rows(0)("DateScored")) Then _
                                LastRatingDate = CType(oDataTable.Rows(0)("DateScored"), Date)
                        End Sub

                        ''' <summary>
                        ''' Insert the received rating and return the new average and total ratings and the date the score was inserted
                        ''' </summary>
                        Public Sub New(ByVal ThreadId As Integer, _
                                        ByVal Score As Integer, _
                                        ByVal IP As String, _
                                        Optional ByVal UserId As Integer = 0)
                            ' Builds the insert parameters, runs the insert procedure and fills
                            ' the object from the single row it returns.
                            Dim oDataTable As DataTable
                            Dim xParams As New ArrayList
                            xParams.Add("@ThreadId|" & ThreadId & "|System.Data.SqlDbType.Int")
                            xParams.Add("@Score|" & Score & "|System.Data.SqlDbType.Int")
                            ' The IP goes as NVarChar with size 45. The size travels as a fourth
                            ' pipe-separated field, which only string-length parameters in this
                            ' code carry.
                            xParams.Add("@IP|" & IP & "|System.Data.SqlDbType.NVarChar|45")
                            ' A UserId of 0 means no user, so the @UserId parameter is left out
                            ' entirely rather than sent as 0.
                            If Not UserId = 0 Then
                                xParams.Add("@UserId|" & UserId & "|System.Data.SqlDbType.Int")
                            End If

                            oDataTable = DataProvider.GetDataTable("[Forums.Categories.Threads.Ratings.Insert]", _
                                                                    Data.CommandType.StoredProcedure, _
                                                                    xParams, True)
                            ' Any Result other than "OK" sets ThreadId to 0, which lets callers
                            ' tell that the score was not stored. In that case Average,
                            ' TotalRatings and LastRatingDate are left at their defaults.
                            If Not oDataTable.Rows(0)("Result") = "OK" Then
                                Me.ThreadId = 0
                            Else
                                Me.ThreadId = ThreadId
                                ' In the success branch, Average, TotalRatings and DateScored are
                                ' read without DBNull checks, so after an accepted insert the
                                ' procedure has to return all three.
                                Average = oDataTable.Rows(0)("Average")
                                TotalRatings = oDataTable.Rows(0)("TotalRatings")
                                LastRatingDate = CType(oDataTable.Rows(0)("DateScored"), Date)
                            End If
                        End Sub

                    End Class

                    ''' <summary>
                    ''' One Language is a Thread and Post in a specific language (LanguageId - CultureId)
                    ''' </summary>
                    Public Class Language
                        Inherits Thread

                        ''' <summary>
                        ''' These fields hold one thread as seen in a single LanguageId/CultureId
                        ''' pair. The PerLangCult counters sit alongside the inherited PostsNr and
                        ''' Views, which receive separate values from the caller.
                        ''' </summary>
                        Private _LanguageId As String
                        Private _CultureId As String
                        Private _Thread As String
                        Private _DateCreated As Date
                        Private _PostsNrPerLangCult As Integer
                        Private _ViewsPerLangCult As Integer

                        Public Property LanguageId() As String
                            Get
                                Return Me._LanguageId
                            End Get
                            Set(ByVal value As String)
                                Me._LanguageId = value
                            End Set
                        End Property

                        Public Property CultureId() As String
                            Get
                                Return Me._CultureId
                            End Get
                            Set(ByVal value As String)
                                Me._CultureId = value
                            End Set
                        End Property

                        Public Property Thread() As String
                            Get
                                Return Me._Thread
                            End Get
                            Set(ByVal value As String)
                                Me._Thread = value
                            End Set
                        End Property

                        Public Property DateCreated() As Date
                            Get
                                Return Me._DateCreated
                            End Get
                            Set(ByVal value As Date)
                                Me._DateCreated = value
                            End Set
                        End Property

                        Public Property PostsNrPerLangCult() As Integer
                            Get
                                Return Me._PostsNrPerLangCult
                            End Get
                            Set(ByVal value As Integer)
                                Me._PostsNrPerLangCult = value
                            End Set
                        End Property

                        Public Property ViewsPerLangCult() As Integer
                            Get
                                Return Me._ViewsPerLangCult
                            End Get
                            Set(ByVal value As Integer)
                                Me._ViewsPerLangCult = value
                            End Set
                        End Property

                        ''' <summary>
                        ''' Builds one language variant of a thread from values that have already
                        ''' been loaded, as Threads.Languages does per row. The base constructor
                        ''' gets 0 for its last two arguments. After that, CategoryId, PostsNr,
                        ''' Views, ThreadId and UseVirtualUrls are assigned again through
                        ''' properties, so the values set here replace whatever the base constructor
                        ''' stored.
                        ''' </summary>
                        Public Sub New(ByVal LanguageId As String, _
                                        ByVal CultureId As String, _
                                        ByVal ThreadId As Integer, _
                                        ByVal Thread As String, _
                                        ByVal CreatorId As Integer, _
                                        ByVal Creator As String, _
                                        ByVal DateCreated As Date, _
                                        ByVal CategoryId As Integer, _
                                        ByVal CategoryName As String, _
                                        ByVal PostNr As Integer, _
                                        ByVal Views As Integer, _
                                        ByVal PostNrPerLangCult As Integer, _
                                        ByVal ViewsPerLangCult As Integer, _
                                        Optional ByVal UseVirtualUrls As Boolean = False, _
                                        Optional ByVal MovedToCategoryId As Integer = 0, _
                                        Optional ByVal MovedToThreadId As Integer = 0)
                            MyBase.New(CategoryId, ThreadId, CreatorId, Creator, PostNr, Views, UseVirtualUrls, 0, 0)
                            Me.LanguageId = LanguageId
                            Me.CultureId = CultureId
                            Me.Thread = Thread
                            Me.DateCreated = DateCreated
                            Me.CategoryId = CategoryId
                            Me.CategoryName = CategoryName
                            Me.PostsNr = PostNr
                            Me.Views = Views
                            Me.PostsNrPerLangCult = PostNrPerLangCult
                            Me.ViewsPerLangCult = ViewsPerLangCult
                            Me.ThreadId = ThreadId
                            Me.UseVirtualUrls = UseVirtualUrls
                            ' IsNothing on an Integer argument is never true, because a boxed
                            ' Integer is never Nothing. Both moved ids are therefore always
                            ' assigned, and they are 0 when the caller omits them.
                            If Not IsNothing(MovedToCategoryId) Then Me.MovedToCategoryId = MovedToCategoryId
                            If Not IsNothing(MovedToThreadId) Then Me.MovedToThreadId = MovedToThreadId
                        End Sub

                        ''' <summary>
                        ''' A Post built from a thread's latest post data. It adds no members of its
                        ''' own and only forwards its arguments to the Post constructor.
                        ''' </summary>
                        Public Class LastPost
                            Inherits Post

                            Public Sub New(ByVal DomainId As Integer, _
                                            ByVal ForumId As Integer, _
                                            ByVal CategoryId As Integer, _
                                            ByVal ThreadId As Integer, _
                                            ByVal Thread As String, _
                                            ByVal LanguageId As String, _
                                            ByVal CultureId As String, _
                                            ByVal PostId As Integer, _
                                            ByVal Post As String, _
                                            ByVal DateCreated As Date, _
                                            ByVal DateLastupdate As Date, _
                                            ByVal Creator As String, _
                                            ByVal CreatorId As Integer?, _
                                            ByVal ThreadPostsNrPerLangCult As Integer, _
                                            ByVal ThreadPostsNr As Integer, _
                                            ByVal ThreadViewsPerLangCult As Integer, _
                                            ByVal ThreadViews As Integer, _
                                            ByVal IP As String, _
                                            ByVal UseVirtualUrls As Boolean)
                                ' The base call moves CreatorId and Creator ahead of PostId, so
                                ' its argument order differs from this constructor's parameter
                                ' order. When either signature changes, this mapping has to be
                                ' kept in step.
                                MyBase.New(DomainId, ForumId, CategoryId, ThreadId, Thread, LanguageId, CultureId, _
                                            CreatorId, Creator, PostId, Post, DateCreated, DateLastupdate, _
                                            ThreadPostsNrPerLangCult, ThreadPostsNr, ThreadViewsPerLangCult, ThreadViews, _
                                            IP, UseVirtualUrls)
                            End Sub

                        End Class
                    End Class

                End Class

                ''' <summary>
                ''' A typed wrapper over CollectionBase. The indexer casts each stored item back to
                ''' Thread, and Add and Contains take only Thread, so filling it through these
                ''' members keeps the list uniform.
                ''' </summary>
                Public Class Threads
                    Inherits System.Collections.CollectionBase

                    ''' <summary>
                    ''' An index outside 0 to Count-1 throws from List. An item that is not a Thread
                    ''' would make the CType cast throw.
                    ''' </summary>
                    Default Public ReadOnly Property Items(ByVal Index As Integer) As Thread
                        Get
                            Return CType(List(Index), Thread)
                        End Get
                    End Property

                    Public Sub Add(ByVal Thread As Thread)
                        List.Add(Thread)
                    End Sub

                    ''' <summary>
                    ''' Contains declares no return type, so it returns an Object holding the
                    ''' Boolean from List.Contains. That check compares items with Equals, which is
                    ''' reference equality unless Thread overrides it.
                    ''' </summary>
                    Public Function Contains(ByVal Thread As Thread)
                        Return List.Contains(Thread)
                    End Function

                    ''' <summary>
                    ''' The CategoryId argument is not used and nothing is queried, so a new Threads
                    ''' collection stays empty until Add is called.
                    ''' </summary>
                    Public Sub New(ByVal CategoryId As Integer)

                    End Sub


                    ''' <summary>
                    ''' Holds one page of thread language variants for a category, plus the overall
                    ''' counts a caller needs for paging.
                    ''' </summary>
                    Public Class Languages
                        Inherits System.Collections.CollectionBase

                        Private DataProvider As New DataProvider

                        ''' <summary>
                        ''' Set from the first column of the counts query. That query sees only the
                        ''' category and language/culture filter, so the number does not depend on
                        ''' StartFromRecord or MaxRecords.
                        ''' </summary>
                        Private _CountNr As Integer
                        Public Property CountNr() As Integer
                            Get
                                Return _CountNr
                            End Get
                            Set(ByVal value As Integer)
                                _CountNr = value
                            End Set
                        End Property

                        ''' <summary>
                        ''' Set from the second column of the same counts row, next to CountNr.
                        ''' </summary>
                        Private _CountNrAsPerUniqueThreads As Integer
                        Public Property CountNrAsPerUniqueThreads() As Integer
                            Get
                                Return _CountNrAsPerUniqueThreads
                            End Get
                            Set(ByVal value As Integer)
                                _CountNrAsPerUniqueThreads = value
                            End Set
                        End Property

                        Default Public ReadOnly Property Items(ByVal Index As Integer) As Thread.Language
                            Get
                                Return CType(List(Index), Thread.Language)
                            End Get
                        End Property

                        Public Sub Add(ByVal Language As Thread.Language)
                            List.Add(Language)
                        End Sub

                        Public Function Contains(ByVal Language As Thread.Language)
                            Return List.Contains(Language)
                        End Function

                        ''' <summary>
                        ''' The two queries run in a fixed order. The counts query runs while the
                        ''' ArrayList holds only the filter parameters. Paging and ordering
                        ''' parameters are then appended to the same list for the page query.
                        ''' Reusing the list keeps both queries on the same filter, and running the
                        ''' count first keeps the paging values out of it.
                        ''' </summary>
                        Public Sub New(ByVal CategoryId As Integer, _
                                        ByVal ShowLanguageId As String, _
                                        ByVal ShowCultureId As String, _
                                        Optional ByVal StartFromRecord As Integer = 1, _
                                        Optional ByVal OrderBy As eOrderBy = eOrderBy.DateCreated, _
                                        Optional ByVal OrderDirection As String = "DESC", _
                                        Optional ByVal MaxRecords As Integer = 10)
                            Dim oDataTable As DataTable
                            Dim oRow As DataRow
                            Dim oThread As Thread.Language
                            Dim oDataTablecounts As DataTable
                            Dim xParams As New ArrayList
                            xParams.Add("@CategoryId|" & CategoryId & "|System.Data.SqlDbType.Int")
                            ' A null or empty ShowLanguageId leaves @LanguageId out, and the same
                            ' rule applies to ShowCultureId, so each filter is optional on its
                            ' own. LanguageId is sent as NChar size 2 and CultureId as NVarChar
                            ' size 16.
                            If Not ShowLanguageId Is Nothing AndAlso Not ShowLanguageId.Equals("") Then _
                                xParams.Add("@LanguageId|" & ShowLanguageId & "|System.Data.SqlDbType.NChar|2")
                            If Not ShowCultureId Is Nothing AndAlso Not ShowCultureId.Equals("") Then
                                xParams.Add("@CultureId|" & ShowCultureId & "|System.Data.SqlDbType.NVarChar|16")
                            End If
                            oDataTablecounts = _
                                DataProvider.GetDataTable("[Forums.Categories.Threads.Languages.SelectByCategoryIdByCustomOrderCounts]", _
                                                            Data.CommandType.StoredProcedure, _
                                                            xParams, True)
                            ' Row 0 is read without a check, so the counts procedure must always
                            ' return one row. Its two columns are read by position, not by name.
                            Me.CountNr = oDataTablecounts.Rows(0)(0)
                            Me.CountNrAsPerUniqueThreads = oDataTablecounts.Rows(0)(1)

                            ' StartFromRecord defaults to 1 and MaxRecords to 10, so a call with
                            ' only the first three arguments requests the first page with the
                            ' default ordering.
                            xParams.Add("@StartFromRecord|" & StartFromRecord & "|System.Data.SqlDbType.Int")
                            xParams.Add("@MaxRecords|" & MaxRecords & "|System.Data.SqlDbType.Int")
                            ' OrderBy is sent by its enum name, not its number. For example,
                            ' eOrderBy.PostsNrPerLangCult becomes "PostsNrPerLangCult", which is
                            ' 18 characters and exactly fills the NVarChar size of 18.
                            ' OrderDirection defaults to "DESC", which fills its size of 4.
                            xParams.Add("@OrderBy|" & OrderBy.ToString & "|System.Data.SqlDbType.NVarChar|18")
                            xParams.Add("@OrderDirection|" & OrderDirection & "|System.Data.SqlDbType.NVarChar|4")
                            oDataTable = _
                                DataProvider.GetDataTable("[Forums.Categories.Threads.Languages.SelectByCategoryIdByCustomOrder]", _
                                                            Data.CommandType.StoredProcedure, _
                                                            xParams, True)
                            ' A DBNull Thread title becomes Nothing, and UseVirtualUrls is always
                            ' False here. The other columns, including MovedToCategoryId and
                            ' MovedToThreadId, are converted implicitly with no DBNull check.
                            ' Items are added in the order the procedure returns them.
                            For Each oRow In oDataTable.Rows
                                oThread = New Thread.Language(oRow("LanguageId"), oRow("CultureId"), oRow("ThreadId"), If(IsDBNull(oRow("Thread")), Nothing, CStr(oRow("Thread"))), _
                                                        oRow("CreatorId"), oRow("Creator"), oRow("DateCreated"), oRow("CategoryId"), oRow("CategoryName"), _
                                                        oRow("PostsNr"), oRow("Views"), oRow("PostsNrPerLangCult"), oRow("ViewsPerLangCult"), False, oRow("MovedToCategoryId"), oRow("MovedToThreadId"))
                                Add(oThread)
                            Next
                        End Sub

                        Public Enum eOrderBy
                            DateCreated = 0
                            PostsNrPerLangCult = 1
                            PostsNr = 2
                            ViewsPerLangCult = 3
                            Views = 4
                        End Enum

                    End Class

                End Class

                ''' <summary>
                ''' Related to a Thread, keeps the last post information
                ''' </summary>
                Public Class LastThreadAndPost

                    ''' <summary>
                    ''' Plain value holder for one category's latest thread and post. It is filled
                    ''' once by its constructor and has no database access of its own.
                    ''' </summary>
                    Private _CategoryId As Integer
                    Private _ThreadId As Integer
                    Private _Thread As String
                    Private _ThreadCreatorId As Integer
                    Private _ThreadCreator As String
                    Private _PostId As Integer
                    Private _Post As String
                    Private _PostCreateDate As Date
                    Private _PostCreatorId As Integer
                    Private _PostCreator As String
                    Private _PostLanguageId As String
                    Private _PostCultureId As String
                    Public Property CategoryId() As Integer
                        Get
                            Return _CategoryId
                        End Get
                        Set(ByVal value As Integer)
                            _CategoryId = value
                        End Set
                    End Property
                    Public Property ThreadId() As Integer
                        Get
                            Return _ThreadId
                        End Get
                        Set(ByVal value As Integer)
                            _ThreadId = value
                        End Set
                    End Property
                    Public Property Thread() As String
                        Get
                            Return _Thread
                        End Get
                        Set(ByVal value As String)
                            _Thread = value
                        End Set
                    End Property
                    Public Property ThreadCreatorId() As Integer
                        Get
                            Return _ThreadCreatorId
                        End Get
                        Set(ByVal value As Integer)
                            _ThreadCreatorId = value
                        End Set
                    End Property
                    Public Property ThreadCreator() As String
                        Get
                            Return _ThreadCreator
                        End Get
                        Set(ByVal value As String)
                            _ThreadCreator = value
                        End Set
                    End Property
                    Public Property PostId() As Integer
                        Get
                            Return _PostId
                        End Get
                        Set(ByVal value As Integer)
                            _PostId = value
                        End Set
                    End Property
                    Public Property Post() As String
                        Get
                            Return _Post
                        End Get
                        Set(ByVal value As String)
                            _Post = value
                        End Set
                    End Property
                    Public Property PostCreateDate() As Date
                        Get
                            Return _PostCreateDate
                        End Get
                        Set(ByVal value As Date)
                            _PostCreateDate = value
                        End Set
                    End Property
                    Public Property PostCreatorId() As Integer
                        Get
                            Return _PostCreatorId
                        End Get
                        Set(ByVal value As Integer)
                            _PostCreatorId = value
                        End Set
                    End Property
                    Public Property PostCreator() As String
                        Get
                            Return _PostCreator
                        End Get
                        Set(ByVal value As String)
                            _PostCreator = value
                        End Set
                    End Property
                    Public Property PostLanguageId() As String
                        Get
                            Return _PostLanguageId
                        End Get
                        Set(ByVal value As String)
                            _PostLanguageId = value
                        End Set
                    End Property
                    Public Property PostCultureId() As String
                        Get
                            Return _PostCultureId
                        End Get
                        Set(ByVal value As String)
                            _PostCultureId = value
                        End Set
                    End Property

                    ''' <summary>
                    ''' ThreadCreatorId and PostCreatorId are nullable. When one has no value, both
                    ''' that id and its matching creator name are skipped and keep their defaults, 0
                    ''' and Nothing. So a null id also discards any name passed with it.
                    ''' </summary>
                    Public Sub New(ByVal CategoryId As Integer, _
                                    ByVal ThreadId As Integer, _
                                    ByVal Thread As String, _
                                    ByVal PostId As Integer, _
                                    ByVal Post As String, _
                                    ByVal PostCreateDate As Date, _
                                    ByVal ThreadCreatorId As Integer?, _
                                    ByVal ThreadCreator As String, _
                                    ByVal PostCreatorId As Integer?, _
                                    ByVal PostCreator As String, _
                                    ByVal PostLanguageId As String, _
                                    ByVal PostCultureId As String)
                        Me.CategoryId = CategoryId
                        Me.ThreadId = ThreadId
                        Me.Thread = Thread
                        Me.PostId = PostId
                        Me.Post = Post
                        Me.PostCreateDate = PostCreateDate

                        ' IsNothing on an Integer? without a value is true, because boxing an
                        ' empty nullable gives Nothing. The CType then only runs when a value is
                        ' present.
                        If Not IsNothing(ThreadCreatorId) Then
                            Me.ThreadCreatorId = CType(ThreadCreatorId, Integer)
                            Me.ThreadCreator = ThreadCreator
                        End If
                        If Not IsNothing(PostCreatorId) Then
                            Me.PostCreatorId = CType(PostCreatorId, Integer)
                            Me.PostCreator = PostCreator
                        End If
                        Me.PostLanguageId = PostLanguageId
                        Me.PostCultureId = PostCultureId
                    End Sub

                End Class

            End Class

            Partial Public Class Categories
                Inherits System.Collections.CollectionBase

                ''' <summary>
                ''' Used only by the loading constructor to run the category query.
                ''' </summary>
                Private DataProvider As New DataProvider

                ''' <summary>
                ''' Creates an empty collection without querying, for callers that fill it through
                ''' Add.
                ''' </summary>
                Public Sub New()
                End Sub

                ''' <summary>
                ''' Loads all categories of a forum with their counters in a single stored procedure
                ''' call and adds one Category per row, in row order. The default language and
                ''' culture are sent to the procedure and are also passed unchanged to every
                ''' Category.
                ''' </summary>
                Public Sub New(ByVal ForumId As Integer, _
                                ByVal DefaultLanguageId As String, _
                                ByVal DefaultCultureId As String)
                    Dim oDataTable As DataTable
                    Dim xParams As New ArrayList
                    xParams.Add("@ForumId|" & ForumId & "|System.Data.SqlDbType.Int")
                    xParams.Add("@LanguageId|" & DefaultLanguageId & "|System.Data.SqlDbType.NChar|2")
                    xParams.Add("@CultureId|" & DefaultCultureId & "|System.Data.SqlDbType.NVarChar|16")
                    oDataTable = DataProvider.GetDataTable("[Forums.Categories.SelectAllWithInfo]", _
                                                            Data.CommandType.StoredProcedure, _
                                                            xParams, True)

                    Dim oCategory As Category
                    For Each oRow As DataRow In oDataTable.Rows
                        ' RowForumId is taken from the row and is separate from the ForumId
                        ' argument.
                        Dim DomainId As Integer = oRow("DomainId")
                        Dim RowForumId As Integer = oRow("ForumId")
                        Dim CategoryId As Integer = oRow("CategoryId")
                        ' A DBNull parent becomes an Integer? with no value, which keeps the
                        ' absence of a parent distinct from an id of 0. Otherwise the cell is
                        ' converted with CInt.
                        Dim ParentCategoryId As Integer? = If(IsDBNull(oRow("ParentCategoryId")), Nothing, CType(CInt(oRow("ParentCategoryId")), Integer?))
                        ' Description uses IIf to turn DBNull into Nothing, and the three flags
                        ' are converted to Boolean explicitly. The remaining columns, such as Name
                        ' and the counters, have no DBNull check and rely on implicit conversion.
                        oCategory = New Category(DomainId, _
                                                    RowForumId, _
                                                    CategoryId, _
                                                    ParentCategoryId, _
                                                    oRow("Name"), _
                                                    IIf(IsDBNull(oRow("Description")), Nothing, oRow("Description")), _
                                                    oRow("Level"), _
                                                    oRow("CategoryChilds"), _
                                                    oRow("Threads"), _
                                                    oRow("PostsUniques"), _
                                                    oRow("PostsPerLanguages"), _
                                                    oRow("PostsPerLanguagesAndCultures"), _
                                                    oRow("ThreadsPerCurrentLanguageCulture"), _
                                                    oRow("PostsPerCurrentLanguageCulture"), _
                                                    oRow("PostsTotals"), _
                                                    DefaultLanguageId, _
                                                    DefaultCultureId, _
                                                    CType(oRow("AllowAnonymousPosts"), Boolean), _
                                                    CType(oRow("AllowAnonymousThreads"), Boolean), _
                                                    CType(oRow("UseVirtualUrls"), Boolean))
                        ' Categories are added in the order the procedure returns them, so any
                        ' hierarchy or sort order comes from the query, not from this code.
                        Add(oCategory)
                    Next
                End Sub

                ''' <summary>
                ''' An index outside 0 to Count-1 throws from List. Callers such as
                ''' LastThreadsAndPosts rely on index 0 being present.
                ''' </summary>
                Default Public ReadOnly Property Items(ByVal Index As Integer) As Category
                    Get
                        Return CType(List(Index), Category)
                    End Get
                End Property
                Public Sub Add(ByVal Category As Category)
                    List.Add(Category)
                End Sub
                Public Function Contains(ByVal Category As Category)
                    Return List.Contains(Category)
                End Function

                ''' <summary>
                ''' Builds the latest thread-and-post summary rows for a forum, one
                ''' LastThreadAndPost per returned row.
                ''' </summary>
                Public Class LastThreadsAndPosts
                    Inherits System.Collections.CollectionBase

                    Private DataProvider As New DataProvider

                    ''' <summary>
                    ''' The forum comes from the first item of Categories, so the collection passed
                    ''' in must hold at least one category; an empty one makes Categories(0) throw.
                    ''' Only that first category's ForumId is used, and the other categories play no
                    ''' part.
                    ''' </summary>
                    Public Sub New(ByVal Categories As Categories, _
                                    Optional ByVal LanguageId As String = Nothing, _
                                    Optional ByVal CultureId As String = Nothing)
                        Dim oRow As DataRow
                        Dim oCategory As Category
                        Dim oDataTable As DataTable
                        Dim xParams As New ArrayList
                        oCategory = Categories(0)

                        xParams.Add("@ForumId|" & oCategory.ForumId & "|System.Data.SqlDbType.Int")
                        ' Null and empty strings both count as no value. LanguageId goes as NChar
                        ' size 2 and CultureId as NVarChar size 16.
                        If Not IsNothing(LanguageId) AndAlso Not LanguageId = "" Then _
                            xParams.Add("@LanguageId|" & LanguageId & "|System.Data.SqlDbType.NChar|2")
                        If Not IsNothing(CultureId) AndAlso Not CultureId = "" Then _
                            xParams.Add("@CultureId|" & CultureId & "|System.Data.SqlDbType.NVarChar|16")
                        oDataTable = Nothing
                        ' The procedure is chosen by LanguageId alone. With a language such as
                        ' "en", the filtered procedure runs. Without one, the AllLangCult
                        ' procedure runs and still receives @CultureId when a culture was given.
                        ' For example, LanguageId Nothing with CultureId "en-US" sends @ForumId
                        ' and @CultureId to the AllLangCult procedure.
                        If Not IsNothing(LanguageId) AndAlso Not LanguageId = "" Then
                            oDataTable = DataProvider.GetDataTable("[Forums.Categories.LastThreadsAndPosts]", _
                                                                    Data.CommandType.StoredProcedure, _
                                                                    xParams, True)
                        Else
                            oDataTable = DataProvider.GetDataTable("[Forums.Categories.LastThreadsAndPostsAllLangCult]", _
                                                                    Data.CommandType.StoredProcedure, _
                                                                    xParams, True)
                        End If
                        For Each oRow In oDataTable.Rows
                            ' Creator ids are read into nullable integers so that a DBNull cell
                            ' becomes a missing value rather than a failed cast. LastThreadAndPost
                            ' then skips the id and its name together.
                            Dim ThreadCreatorId As Integer? = Nothing
                            If Not IsDBNull(oRow("ThreadCreatorId")) Then
                                ThreadCreatorId = oRow("ThreadCreatorId")
                            End If
                            Dim PostCreatorId As Integer? = Nothing
                            If Not IsDBNull(oRow("PostCreatorId")) Then
                                PostCreatorId = oRow("PostCreatorId")
                            End If
                            ' ThreadCreator and PostCreator go through IIf to turn DBNull into
                            ' Nothing; IIf evaluates both branches, which is harmless here because
                            ' reading a cell has no side effects. Thread, Post, PostDateCreated
                            ' and the language columns have no DBNull check.
                            Dim Thread As New Category.LastThreadAndPost(oRow("CategoryId"), _
                                                                    oRow("ThreadId"), _
                                                                    oRow("Thread"), _
                                                                    oRow("PostId"), _
                                                                    oRow("Post"), _
                                                                    oRow("PostDateCreated"), _
                                                                    ThreadCreatorId, _
                                                                    IIf(IsDBNull(oRow("ThreadCreator")), Nothing, oRow("ThreadCreator")), _
                                                                    PostCreatorId, _
                                                                    IIf(IsDBNull(oRow("PostCreator")), Nothing, oRow("PostCreator")), _
                                                                    oRow("PostLanguageId"), _
                                                                    oRow("PostCultureId"))
                            Add(Thread)
                        Next
                    End Sub

                    ''' <summary>
                    ''' Casts each stored item back to LastThreadAndPost. An out-of-range index
                    ''' throws from List.
                    ''' </summary>
                    Default Public ReadOnly Property Items(ByVal Index As Integer) As Category.LastThreadAndPost
                        Get
                            Return CType(List(Index), Category.LastThreadAndPost)
                        End Get
                    End Property

                    Public Sub Add(ByVal Thread As Category.LastThreadAndPost)
                        List.Add(Thread)
                    End Sub

                    Public Function Contains(ByVal Thread As Category.LastThreadAndPost)
                        Return List.Contains(Thread)
                    End Function

                End Class

                ''' <summary>
                ''' The list of the Languages
                ''' </summary>
                Partial Public Class Languages
                    Inherits System.Collections.CollectionBase


                    ''' <summary>
                    ''' Typed access over CollectionBase for Category.Language items; these members
                    ''' give no loading constructor, so items arrive through Add.
                    ''' </summary>
                    Default Public ReadOnly Property Items(ByVal Index As Integer) As Category.Language
                        Get
                            Return CType(List(Index), Category.Language)
                        End Get
                    End Property

                    Public Sub Add(ByVal Language As Category.Language)
                        List.Add(Language)
                    End Sub

                    ''' <summary>
                    ''' Returns an Object holding the Boolean from List.Contains, since no return
                    ''' type is declared.
                    ''' </summary>
                    Public Function Contains(ByVal Language As Category.Language)
                        Return List.Contains(Language)
                    End Function
                End Class

            End Class

        End Class

    End Class

End Class
