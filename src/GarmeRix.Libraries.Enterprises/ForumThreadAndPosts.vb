' Models a forum's per-language categories, threads and posts, and loads them through stored
' procedures run by a DataProvider that each class creates for itself. Every query builds its
' parameters as pipe-separated strings in an ArrayList and hands them to
' DataProvider.GetDataTable, then copies columns from the returned DataTable into properties or
' into new objects. Language is filled by its constructor and can be refreshed with GetSomeData.
' Thread and Post hold values and list the language/culture pairs a thread offers. Posts fills
' itself with Post objects when it is constructed. A Post loaded by Posts can then write its title
' and keywords into a page header.
Imports System.Web
Imports System.Web.Mail
Imports System.Web.UI
Imports System.Web.UI.Page
Imports System.Web.HttpContext
Imports System.Web.UI.WebControls

Imports GarmeRix.Libraries.DataProviders
Imports Microsoft.VisualBasic

Imports System.Xml.XPath
Imports System.Data.SqlClient

Imports System.Net.Mail

Imports System.IO.File
Imports GarmeRix.Libraries

Imports System.Globalization
Imports System.Web.UI.WebControls.Image

Imports System.Math

Imports System.Drawing
Imports System.Drawing.Imaging

Imports System.Collections.Generic

Imports System.Data
Imports System.Data.Sql
Imports GarmeRix.Libraries.Common
Imports GarmeRix.Libraries.Languages

Partial Public Class Enterprise

#Region "Domain"
    Partial Public Class Domain


#Region "Classes"

#Region "Forum"
        Partial Public Class Forum

#Region "Category"
            Partial Public Class Category

#Region "Language"
                Partial Public Class Language
                    Inherits Enterprise.Domain.Forum.Category

#Region "Initialization"
                    ''' <summary>
                    ''' Builds a language-specific view of a category in one step. The first ten
                    ''' arguments go unchanged to the base Category constructor, and the rest are
                    ''' stored on this instance, so callers must supply both the shared category
                    ''' values and the per-language ones together.
                    ''' </summary>
                    Public Sub New(ByVal DomainId As Integer, _
                                   ByVal ForumId As Integer, _
                                   ByVal CategoryId As Integer, _
                                   ByVal ParentCategoryId As Nullable(Of Integer), _
                                   ByVal Name As String, _
                                   ByVal OrderInt As Integer, _
                                   ByVal Level As Integer, _
                                   ByVal CategoryChilds As Integer, _
                                   ByVal HaveWritePermissionsUserTypes As List(Of System.Web.UI.WebControls.ListItem), _
                                   ByVal ListModeratorsIds As List(Of System.Web.UI.WebControls.ListItem), _
                                   ByVal LanguageId As String, _
                                   ByVal CultureId As String, _
                                   ByVal NameTranslated As String, _
                                   ByVal DescriptionTranslated As String, _
                                   ByVal LanguageOrderInt As Integer, _
                                   ByVal HaveWritePermissionsPerLanguageUserTypes As List(Of System.Web.UI.WebControls.ListItem), _
                                   ByVal ListModeratorsPerLanguageIds As List(Of System.Web.UI.WebControls.ListItem), _
                                   ByVal Sort As String, _
                                   ByVal PictureUrl As String, _
                                   ByVal MetaTitle As String, _
                                   ByVal MetaDescription As String, _
                                   ByVal MetaKeywords As String, _
                                   ByVal AllowAnonymousPosts As Boolean, _
                                   ByVal AllowAnonymousThreads As Boolean, _
                                   ByVal UseVirtualUrls As Boolean)

                        ' Call the MyBase constructor
                        MyBase.New(DomainId, ForumId, CategoryId, ParentCategoryId, _
                                      Name, OrderInt, Level, CategoryChilds, _
                                      HaveWritePermissionsUserTypes, ListModeratorsIds)
                        ' Language and culture identify which translation the remaining values
                        ' belong to. GetSomeData takes its own identifiers as arguments and does
                        ' not read these two.
                        Me.LanguageId = LanguageId
                        Me.CultureId = CultureId
                        Me.Sort = Sort
                        Me.PictureUrl = PictureUrl
                        Me.MetaTitle = MetaTitle
                        Me.MetaDescription = MetaDescription
                        Me.MetaKeywords = MetaKeywords
                        ' The two anonymous-posting flags and UseVirtualUrls are copied as given.
                        ' UseVirtualUrls can later be overwritten by GetSomeData.
                        Me.AllowAnonymousPosts = AllowAnonymousPosts
                        Me.AllowAnonymousThreads = AllowAnonymousThreads
                        Me.UseVirtualUrls = UseVirtualUrls

                        ' Handle this class' constructor
                        Me.NameTranslated = NameTranslated
                        Me.DescriptionTranslated = DescriptionTranslated
                        Me.LanguageOrderInt = LanguageOrderInt
                        ' These per-language permission and moderator lists sit alongside the
                        ' lists passed to MyBase.New: one pair belongs to the category, the other
                        ' to this language.
                        Me.HaveWritePermissionsPerLanguageUserTypes = HaveWritePermissionsPerLanguageUserTypes
                        Me.ListModeratorsPerLanguageIds = ListModeratorsPerLanguageIds
                    End Sub
#End Region

#Region "Get data"
                    ''' <summary>
                    ''' Refreshes UseVirtualUrls and NameTranslated from the
                    ''' [Forums.Category.Language.GetSomeData] procedure. The category, language and
                    ''' culture come from the arguments, not from this instance's properties, so the
                    ''' values read may belong to a different category or translation than the one
                    ''' this object was built for.
                    ''' </summary>
                    Public Sub GetSomeData(ByVal CategoryId As Integer, ByVal LanguageId As String, ByVal CultureId As String)
                        Dim dt As DataTable
                        ' --
                        Dim myArrayList As New ArrayList
                        ' Each parameter is one pipe-separated string holding the name, the value
                        ' and the SqlDbType name as text. For example, CategoryId 42 gives
                        ' "@CategoryId|42|System.Data.SqlDbType.Int".
                        myArrayList.Add("@CategoryId|" & CategoryId & "|System.Data.SqlDbType.Int")
                        ' String parameters carry a fourth part, the declared length: 2 for the
                        ' NChar language code here and 16 for the NVarChar culture code below.
                        myArrayList.Add("@LanguageId|" & LanguageId & "|System.Data.SqlDbType.NChar|2")
                        myArrayList.Add("@CultureId|" & CultureId & "|System.Data.SqlDbType.NVarChar|16")
                        ' --
                        dt = DataProvider.GetDataTable("[Forums.Category.Language.GetSomeData]", CommandType.StoredProcedure, myArrayList, True)
                        ' --
                        Me.UseVirtualUrls = dt.Rows(0).Item(0)
                        ' Both values come from row 0 by column position, so the procedure's
                        ' column order must stay UseVirtualUrls first and NameTranslated second.
                        ' An empty result throws IndexOutOfRangeException before either property
                        ' changes.
                        Me.NameTranslated = dt.Rows(0).Item(1)
                    End Sub
#End Region

                End Class
#End Region


#Region "Thread"
                Partial Public Class Thread

                    ''' <summary>
                    ''' Each Thread creates its own DataProvider along with the instance. Within
                    ''' Thread itself, only GetAvailableLanguagesCulturesWithNativeName uses it; the
                    ''' nested classes create their own.
                    ''' </summary>
                    Private DataProvider As New DataProvider
#Region "Fields/Properties"
                    Private _CategoryId As Integer
                    Public Property CategoryId() As Integer
                        Get
                            Return _CategoryId
                        End Get
                        Set(ByVal Value As Integer)
                            _CategoryId = Value
                        End Set
                    End Property

                    Private _CategoryName As String
                    Public Property CategoryName() As String
                        Get
                            Return _CategoryName
                        End Get
                        Set(ByVal Value As String)
                            _CategoryName = Value
                        End Set
                    End Property

                    Private _ThreadId As Integer
                    Public Property ThreadId() As Integer
                        Get
                            Return _ThreadId
                        End Get
                        Set(ByVal Value As Integer)
                            _ThreadId = Value
                        End Set
                    End Property

                    Private _CreatorId As Integer
                    Public Property CreatorId() As Integer
                        Get
                            Return _CreatorId
                        End Get
                        Set(ByVal Value As Integer)
                            _CreatorId = Value
                        End Set
                    End Property

                    Private _Creator As String
                    Public Property Creator() As String
                        Get
                            Return _Creator
                        End Get
                        Set(ByVal Value As String)
                            _Creator = Value
                        End Set
                    End Property

                    ''' <summary>
                    ''' PostsNr and Views are set only from constructor arguments or by callers.
                    ''' Nothing in this class recomputes them from the database.
                    ''' </summary>
                    Private _PostsNr As Integer
                    Public Property PostsNr() As Integer
                        Get
                            Return _PostsNr
                        End Get
                        Set(ByVal Value As Integer)
                            _PostsNr = Value
                        End Set
                    End Property

                    Private _Views As Integer
                    Public Property Views() As Integer
                        Get
                            Return _Views
                        End Get
                        Set(ByVal Value As Integer)
                            _Views = Value
                        End Set
                    End Property

                    Private _UseVirtualUrls As Boolean
                    Public Property UseVirtualUrls() As Boolean
                        Get
                            Return _UseVirtualUrls
                        End Get
                        Set(ByVal Value As Boolean)
                            _UseVirtualUrls = Value
                        End Set
                    End Property

                    ''' <summary>
                    ''' Starts at 0, and the constructor assigns only a nonzero argument, so a
                    ''' thread built without a target category keeps 0.
                    ''' </summary>
                    Private _MovedToCategoryId As Integer = 0
                    Public Property MovedToCategoryId() As Integer
                        Get
                            Return _MovedToCategoryId
                        End Get
                        Set(ByVal Value As Integer)
                            _MovedToCategoryId = Value
                        End Set
                    End Property

                    Private _MovedToThreadId As Integer = 0
                    Public Property MovedToThreadId() As Integer
                        Get
                            Return _MovedToThreadId
                        End Get
                        Set(ByVal Value As Integer)
                            _MovedToThreadId = Value
                        End Set
                    End Property
#End Region


#Region "Initializations"
                    ''' <summary>
                    ''' Leaves every property at its type default: 0 for the integers, Nothing for
                    ''' the strings and False for UseVirtualUrls, with both Moved fields at their
                    ''' initial 0.
                    ''' </summary>
                    Public Sub New()
                        ' --
                    End Sub

                    ''' <summary>
                    ''' Fills every property from the arguments. The two Moved arguments are
                    ''' optional and default to 0.
                    ''' </summary>
                    Public Sub New(ByVal CategoryId As Integer, _
                                   ByVal ThreadId As Integer, _
                                   ByVal CreatorId As Integer, _
                                   ByVal Creator As String, _
                                   ByVal PostsNr As Integer, _
                                   ByVal Views As Integer, _
                                   ByVal UseVirtualUrls As Boolean, _
                                   Optional ByVal MovedToCategoryId As Integer = 0, _
                                   Optional ByVal MovedToThreadId As Integer = 0)

                        ' Handle this class' constructor
                        Me.CategoryId = CategoryId
                        Me.ThreadId = ThreadId
                        Me.CreatorId = CreatorId
                        Me.Creator = Creator
                        Me.PostsNr = PostsNr
                        Me.Views = Views
                        Me.UseVirtualUrls = UseVirtualUrls
                        ' Skipping a zero argument and assigning a nonzero one end in the same
                        ' value because the field already starts at 0. For example,
                        ' MovedToCategoryId 0 leaves 0, and 17 stores 17. The same holds for
                        ' MovedToThreadId below.
                        If (Not MovedToCategoryId = 0) Then
                            Me.MovedToCategoryId = MovedToCategoryId
                        End If
                        If (Not MovedToThreadId = 0) Then
                            Me.MovedToThreadId = MovedToThreadId
                        End If
                    End Sub
#End Region

#Region "Get data"
                    ''' <summary>
                    ''' Lists the thread's language/culture pairs, each as a ListItem whose Text is
                    ''' the language's native name joined to its code by a pipe and whose Value is
                    ''' the culture id. The argument is used rather than the ThreadId property,
                    ''' which this method neither reads nor changes.
                    ''' </summary>
                    Public Function GetAvailableLanguagesCulturesWithNativeName(ByVal _ThreadId As Integer) As List(Of System.Web.UI.WebControls.ListItem)
                        Dim dt As DataTable
                        ' --
                        Dim myArrayList As New ArrayList
                        myArrayList.Add("@ThreadId|" & _ThreadId & "|System.Data.SqlDbType.Int")
                        ' --
                        dt = DataProvider.GetDataTable("[Forums.Categories.Threads.Languages.GetAvailableLanguagesCultures]", CommandType.StoredProcedure, myArrayList, True)
                        Dim liResult As New List(Of System.Web.UI.WebControls.ListItem)
                        ' --
                        Dim ci As CultureInfo
                        ' Items follow the order the procedure returns its rows. An empty result
                        ' gives an empty list, not Nothing.
                        For Each r As DataRow In dt.Rows
                            ' The LanguageId column must hold a culture name CultureInfo accepts;
                            ' an unknown name throws and aborts the whole list. For "de",
                            ' NativeName is "Deutsch", so the item text becomes "Deutsch|de".
                            ci = New CultureInfo(CType(r.Item("LanguageId"), String))
                            ' --
                            liResult.Add(New ListItem(ci.NativeName & "|" & r.Item("LanguageId"), r.Item("CultureId")))
                        Next
                        Return liResult
                    End Function
#End Region

#Region "Predefined classes"

                    ''' <summary>
                    ''' Carries one post with its thread, language and culture context, the thread
                    ''' counters known when it was built, and its reply target. It can also query
                    ''' which languages a thread accepts replies in and write its title and keywords
                    ''' into a page header.
                    ''' </summary>
                    Public Class Post
                        ''' <summary>
                        ''' Used only by the two GetAvailableLanguagesCulturesPerThreadToReply
                        ''' overloads.
                        ''' </summary>
                        Private DataProvider As New DataProvider
#Region "Fields/Properties"
                        Private _DomainId As Integer
                        Public Property DomainId() As Integer
                            Get
                                Return _DomainId
                            End Get
                            Set(ByVal Value As Integer)
                                _DomainId = Value
                            End Set
                        End Property

                        Private _ForumId As Integer
                        Public Property ForumId() As Integer
                            Get
                                Return _ForumId
                            End Get
                            Set(ByVal Value As Integer)
                                _ForumId = Value
                            End Set
                        End Property

                        Private _CategoryId As Integer
                        Public Property CategoryId() As Integer
                            Get
                                Return _CategoryId
                            End Get
                            Set(ByVal Value As Integer)
                                _CategoryId = Value
                            End Set
                        End Property

                        Private _ThreadId As Integer
                        Public Property ThreadId() As Integer
                            Get
                                Return _ThreadId
                            End Get
                            Set(ByVal Value As Integer)
                                _ThreadId = Value
                            End Set
                        End Property

                        ''' <summary>
                        ''' The thread's title text, which WriteMetaTags uses as the page title when
                        ''' it is not Nothing.
                        ''' </summary>
                        Private _Thread As String
                        Public Property Thread() As String
                            Get
                                Return _Thread
                            End Get
                            Set(ByVal Value As String)
                                _Thread = Value
                            End Set
                        End Property

                        ''' <summary>
                        ''' LanguageId is written into the lang attribute of the keywords tag. Posts
                        ''' fills both identifiers from the database row.
                        ''' </summary>
                        Private _LanguageId As String
                        Public Property LanguageId() As String
                            Get
                                Return _LanguageId
                            End Get
                            Set(ByVal Value As String)
                                _LanguageId = Value
                            End Set
                        End Property

                        Private _CultureId As String
                        Public Property CultureId() As String
                            Get
                                Return _CultureId
                            End Get
                            Set(ByVal Value As String)
                                _CultureId = Value
                            End Set
                        End Property

                        ''' <summary>
                        ''' Starts as a Nullable holding 0, and the setter accepts only an Integer,
                        ''' so the conversion in the getter always has a value to return. A post
                        ''' with no known creator reads as CreatorId 0.
                        ''' </summary>
                        Private _CreatorId As New Nullable(Of Integer)(0)
                        Public Property CreatorId() As Integer
                            Get
                                Return CType(_CreatorId, Integer)
                            End Get
                            Set(ByVal Value As Integer)
                                _CreatorId = Value
                            End Set
                        End Property

                        Private _Creator As String
                        Public Property Creator() As String
                            Get
                                Return _Creator
                            End Get
                            Set(ByVal Value As String)
                                _Creator = Value
                            End Set
                        End Property

                        Private _PostId As Integer
                        Public Property PostId() As Integer
                            Get
                                Return _PostId
                            End Get
                            Set(ByVal Value As Integer)
                                _PostId = Value
                            End Set
                        End Property

                        Private _Post As String
                        Public Property Post() As String
                            Get
                                Return _Post
                            End Get
                            Set(ByVal Value As String)
                                _Post = Value
                            End Set
                        End Property

                        Private _DateCreated As DateTime
                        Public Property DateCreated() As DateTime
                            Get
                                Return _DateCreated
                            End Get
                            Set(ByVal Value As DateTime)
                                _DateCreated = Value
                            End Set
                        End Property

                        Private _DateLastUpdate As DateTime
                        Public Property DateLastUpdate() As DateTime
                            Get
                                Return _DateLastUpdate
                            End Get
                            Set(ByVal Value As DateTime)
                                _DateLastUpdate = Value
                            End Set
                        End Property

                        ''' <summary>
                        ''' The four thread counters below are filled only by the nineteen-argument
                        ''' constructor. The MetaKeywords constructor leaves them at 0.
                        ''' </summary>
                        Private _ThreadPostsNrPerLangCult As Integer
                        Public Property ThreadPostsNrPerLangCult() As Integer
                            Get
                                Return _ThreadPostsNrPerLangCult
                            End Get
                            Set(ByVal Value As Integer)
                                _ThreadPostsNrPerLangCult = Value
                            End Set
                        End Property

                        Private _ThreadPostsNr As Integer
                        Public Property ThreadPostsNr() As Integer
                            Get
                                Return _ThreadPostsNr
                            End Get
                            Set(ByVal Value As Integer)
                                _ThreadPostsNr = Value
                            End Set
                        End Property

                        Private _ThreadViewsPerLangCult As Integer
                        Public Property ThreadViewsPerLangCult() As Integer
                            Get
                                Return _ThreadViewsPerLangCult
                            End Get
                            Set(ByVal Value As Integer)
                                _ThreadViewsPerLangCult = Value
                            End Set
                        End Property

                        Private _ThreadViews As Integer
                        Public Property ThreadViews() As Integer
                            Get
                                Return _ThreadViews
                            End Get
                            Set(ByVal Value As Integer)
                                _ThreadViews = Value
                            End Set
                        End Property

                        ''' <summary>
                        ''' Nothing when the IP column is DBNull in either of Posts' loaders.
                        ''' </summary>
                        Private _IP As String
                        Public Property IP() As String
                            Get
                                Return _IP
                            End Get
                            Set(ByVal Value As String)
                                _IP = Value
                            End Set
                        End Property

                        ''' <summary>
                        ''' 0 when no reply target is passed or when the database column is DBNull.
                        ''' Only the MetaKeywords constructor sets it, apart from direct assignment.
                        ''' </summary>
                        Private _PostIdToReply As Integer
                        Public Property PostIdToReply() As Integer
                            Get
                                Return _PostIdToReply
                            End Get
                            Set(ByVal Value As Integer)
                                _PostIdToReply = Value
                            End Set
                        End Property

                        Private _UseVirtualUrls As Boolean
                        Public Property UseVirtualUrls() As Boolean
                            Get
                                Return _UseVirtualUrls
                            End Get
                            Set(ByVal Value As Boolean)
                                _UseVirtualUrls = Value
                            End Set
                        End Property

                        ''' <summary>
                        ''' Only the MetaKeywords constructor sets this. WriteMetaTags skips the
                        ''' keywords tag while it is Nothing.
                        ''' </summary>
                        Private _MetaKeywords As String
                        Public Property MetaKeywords() As String
                            Get
                                Return _MetaKeywords
                            End Get
                            Set(ByVal Value As String)
                                _MetaKeywords = Value
                            End Set
                        End Property
#End Region

#Region "Initializations"
                        ''' <summary>
                        ''' Leaves CreatorId at 0 and every other property at its type default.
                        ''' </summary>
                        Public Sub New()
                            ' --
                        End Sub

                        ''' <summary>
                        ''' Used where the thread counters and the virtual-URL flag are known. It
                        ''' takes no MetaKeywords or reply target, so those stay Nothing and 0.
                        ''' </summary>
                        Public Sub New(ByVal DomainId As Integer, _
                                       ByVal ForumId As Integer, _
                                       ByVal CategoryId As Integer, _
                                       ByVal ThreadId As Integer, _
                                       ByVal Thread As String, _
                                       ByVal LanguageId As String, _
                                       ByVal CultureId As String, _
                                       ByVal CreatorId As Nullable(Of Integer), _
                                       ByVal Creator As String, _
                                       ByVal PostId As Integer, _
                                       ByVal Post As String, _
                                       ByVal DateCreated As DateTime, _
                                       ByVal DateLastUpdate As DateTime, _
                                       ByVal ThreadPostsNrPerLangCult As Integer, _
                                       ByVal ThreadPostsNr As Integer, _
                                       ByVal ThreadViewsPerLangCult As Integer, _
                                       ByVal ThreadViews As Integer, _
                                       ByVal IP As String, _
                                       ByVal UseVirtualUrls As Boolean)
                            ' Handle this class' constructor
                            Me.DomainId = DomainId
                            Me.ForumId = ForumId
                            Me.CategoryId = CategoryId
                            Me.ThreadId = ThreadId
                            Me.Thread = Thread
                            Me.LanguageId = LanguageId
                            Me.CultureId = CultureId
                            ' A Nullable without a value boxes to Nothing, so IsNothing is True
                            ' and CreatorId keeps its initial 0. With a value, that integer is
                            ' stored.
                            If (Not IsNothing(CreatorId)) Then
                                Me.CreatorId = CType(CreatorId, Integer)
                                Me.Creator = Creator
                            End If
                            Me.Creator = Creator
                            Me.PostId = PostId
                            Me.Post = Post
                            Me.DateCreated = DateCreated
                            Me.DateLastUpdate = DateLastUpdate
                            Me.ThreadPostsNrPerLangCult = ThreadPostsNrPerLangCult
                            Me.ThreadPostsNr = ThreadPostsNr
                            Me.ThreadViewsPerLangCult = ThreadViewsPerLangCult
                            Me.ThreadViews = ThreadViews
                            Me.IP = IP
                            Me.UseVirtualUrls = UseVirtualUrls
                        End Sub

                        ''' <summary>
                        ''' The overload Posts uses when loading rows. It adds MetaKeywords and an
                        ''' optional reply target, and it leaves the four thread counters at 0 and
                        ''' UseVirtualUrls False.
                        ''' </summary>
                        Public Sub New(ByVal DomainId As Integer, _
                                        ByVal ForumId As Integer, _
                                        ByVal CategoryId As Integer, _
                                        ByVal ThreadId As Integer, _
                                        ByVal Thread As String, _
                                        ByVal MetaKeywords As String, _
                                        ByVal LanguageId As String, _
                                        ByVal CultureId As String, _
                                        ByVal CreatorId As Nullable(Of Integer), _
                                        ByVal Creator As String, _
                                        ByVal PostId As Integer, _
                                        ByVal Post As String, _
                                        ByVal DateCreated As DateTime, _
                                        ByVal DateLastUpdate As DateTime, _
                                        ByVal IP As String, _
                                        ByVal TEST As Integer, _
                                        Optional ByVal PostIdToReply As Integer = 0)
                            ' Handle this class' constructor
                            Me.DomainId = DomainId
                            Me.ForumId = ForumId
                            Me.CategoryId = CategoryId
                            Me.ThreadId = ThreadId
                            Me.Thread = Thread
                            Me.MetaKeywords = MetaKeywords
                            Me.LanguageId = LanguageId
                            Me.CultureId = CultureId
                            If (Not IsNothing(CreatorId)) Then
                                Me.CreatorId = CType(CreatorId, Integer)
                                Me.Creator = Creator
                            End If
                            Me.Creator = Creator
                            Me.PostId = PostId
                            Me.Post = Post
                            Me.DateCreated = DateCreated
                            Me.DateLastUpdate = DateLastUpdate
                            Me.IP = IP
                            ' PostIdToReply falls back to 0 when omitted, the same value Posts
                            ' passes for a DBNull column.
                            Me.PostIdToReply = PostIdToReply
                        End Sub
#End Region

#Region "Get data"
                        Public Function GetAvailableLanguagesCulturesPerThreadToReply(ByVal _CategoryId As Integer, _
                                                                                      ByVal _ThreadId As Integer) As List(Of System.Web.UI.WebControls.ListItem)
                            Dim dt As DataTable
                            ' --
                            Dim myArrayList As New ArrayList
                            myArrayList.Add("@CategoryId|" & _CategoryId & "|System.Data.SqlDbType.Int")
                            myArrayList.Add("@ThreadId|" & _ThreadId & "|System.Data.SqlDbType.Int")
                            ' --
                            dt = DataProvider.GetDataTable("[Forums.Categories.Threads.Languages.GetAvailableLanguagesCulturesPerThreadToReply]", CommandType.StoredProcedure, myArrayList, True)
                            Dim liResult As New List(Of System.Web.UI.WebControls.ListItem)
                            ' --
                            For Each r As DataRow In dt.Rows
                                ' Row values reach ListItem as Object and are converted to String
                                ' by late binding, so a DBNull in either column cannot be
                                ' converted and raises an error rather than giving an empty item.
                                liResult.Add(New ListItem(r.Item("LanguageId"), r.Item("CultureId")))
                            Next
                            Return liResult
                        End Function

                        Public Function GetAvailableLanguagesCulturesPerThreadToReply(ByVal _ForumId As Integer, _
                                                                                      ByVal _CategoryId As Integer, _
                                                                                      ByVal _ThreadId As Integer) As List(Of System.Web.UI.WebControls.ListItem)
                            Dim dt As DataTable
                            ' --
                            Dim myArrayList As New ArrayList
                            myArrayList.Add("@ForumId|" & _ForumId & "|System.Data.SqlDbType.Int")
                            myArrayList.Add("@CategoryId|" & _CategoryId & "|System.Data.SqlDbType.Int")
                            myArrayList.Add("@ThreadId|" & _ThreadId & "|System.Data.SqlDbType.Int")
                            ' --
                            dt = DataProvider.GetDataTable("[Forums.Categories.Threads.Languages.GetAvailableLanguagesCulturesPerThreadToReply]", CommandType.StoredProcedure, myArrayList, True)
                            Dim liResult As New List(Of System.Web.UI.WebControls.ListItem)
                            ' --
                            For Each r As DataRow In dt.Rows
                                liResult.Add(New ListItem(r.Item("LanguageId"), r.Item("CultureId")))
                            Next
                            Return liResult
                        End Function
#End Region


                        ''' <summary>
                        ''' Sets the page title from Thread and appends a keywords meta tag to the
                        ''' page head. The page must have a server-side head, because Page.Header is
                        ''' Nothing without one and the Controls.Add call below always runs.
                        ''' </summary>
                        Public Sub WriteMetaTags(ByVal Page As System.Web.UI.Page)

                            ' Title
                            If (Not IsNothing(Thread)) Then
                                Page.Header.Title = Thread
                            End If

                            Dim Html As New Literal
                            ' Meta Keywords
                            If (Not IsNothing(Me.MetaKeywords)) Then
                                ' Apostrophes are stripped because the content attribute is
                                ' single-quoted. For example, keywords "it's, forum" in language
                                ' "en" give <meta name='keywords' lang='en' content='its,
                                ' forum'/>.
                                Html.Text += "<meta name='keywords' lang='" & Me.LanguageId & "' content='" & Me.MetaKeywords.Replace("'", "") & "'/>"
                            End If
                            ' The Literal is added even when MetaKeywords is Nothing, leaving an
                            ' empty control. Each call adds another Literal, so calling twice
                            ' writes the tag twice.
                            Page.Header.Controls.Add(Html)
                        End Sub
                    End Class

                    ''' <summary>
                    ''' A typed collection of Post objects that loads itself in its constructor. One
                    ''' overload reads a page of a thread's posts plus a total count; the other
                    ''' reads the posts related to one post.
                    ''' </summary>
                    Public Class Posts
                        Inherits CollectionBase

#Region "Fields/Properties"
                        ''' <summary>
                        ''' Used by both constructors, which query the database as soon as the
                        ''' collection is created.
                        ''' </summary>
                        Private DataProvider As New DataProvider

                        ''' <summary>
                        ''' Items are stored as Object by CollectionBase and cast back to Post here.
                        ''' An Index outside 0 to Count - 1 throws ArgumentOutOfRangeException from
                        ''' the underlying list.
                        ''' </summary>
                        Default Public ReadOnly Property Item(ByVal Index As Integer) As Enterprise.Domain.Forum.Category.Thread.Post
                            Get
                                Return CType(List.Item(Index), Enterprise.Domain.Forum.Category.Thread.Post)
                            End Get
                        End Property


                        Public Sub Add(ByVal Post As Enterprise.Domain.Forum.Category.Thread.Post)
                            List.Add(Post)
                        End Sub


                        ''' <summary>
                        ''' Post does not override Equals, so this matches only the same instance,
                        ''' not another Post with equal field values.
                        ''' </summary>
                        Public Function Contains(ByVal Post As Enterprise.Domain.Forum.Category.Thread.Post)
                            Return (List.Contains(Post))
                        End Function

                        ''' <summary>
                        ''' Set only by the first constructor, from the count procedure. The second
                        ''' constructor leaves it at 0.
                        ''' </summary>
                        Private _CountNrTotalPerThreadPerLangPerCult As Integer
                        Public Property CountNrTotalPerThreadPerLangPerCult() As Integer
                            Get
                                Return _CountNrTotalPerThreadPerLangPerCult
                            End Get
                            Set(ByVal Value As Integer)
                                _CountNrTotalPerThreadPerLangPerCult = Value
                            End Set
                        End Property

#End Region

#Region "Get"
                        ''' <summary>
                        ''' Loads a page of a thread's posts, optionally limited to one language and
                        ''' culture. It then runs a second procedure to get the total number of
                        ''' posts that match the same filters.
                        ''' </summary>
                        Public Sub New(ByVal ThreadId As Integer, _
                                       ByVal ShowLanguageId As String, _
                                       ByVal ShowCultureId As String, _
                                       Optional ByVal StartFromRecord As Integer = 1, _
                                       Optional ByVal MaxRecords As Integer = 0)
                            ' --
                            Dim dt As DataTable
                            ' --
                            Dim myArrayList As New ArrayList
                            myArrayList.Add("@ThreadId|" & ThreadId & "|System.Data.SqlDbType.Int")
                            ' Nothing and an empty string are treated alike: the language and
                            ' culture parameters are left out entirely rather than sent empty.
                            If (Not ShowLanguageId Is Nothing AndAlso Not ShowLanguageId.Equals("")) Then myArrayList.Add("@LanguageId|" & ShowLanguageId & "|System.Data.SqlDbType.NChar|2")
                            If (Not ShowCultureId Is Nothing AndAlso Not ShowCultureId.Equals("")) Then myArrayList.Add("@CultureId|" & ShowCultureId & "|System.Data.SqlDbType.NVarChar|16")
                            ' StartFromRecord is always sent and defaults to 1. MaxRecords is sent
                            ' only when nonzero, so the default 0 leaves the page size to the
                            ' procedure.
                            myArrayList.Add("@StartFromRecord|" & StartFromRecord & "|System.Data.SqlDbType.Int")
                            If (Not MaxRecords = 0) Then myArrayList.Add("@MaxRecords|" & MaxRecords & "|System.Data.SqlDbType.Int")
                            ' --
                            dt = DataProvider.GetDataTable("[Forums.Categories.Threads.Languages.Posts.SelectByThreadIdByLangByCult]", CommandType.StoredProcedure, myArrayList, True)
                            Dim Post As Enterprise.Domain.Forum.Category.Thread.Post
                            ' Each row becomes a Post through the MetaKeywords constructor, with
                            ' the ThreadId argument used instead of a column. A DBNull CreatorId
                            ' reaches that constructor as 0, because the If expression's type is
                            ' Integer; this leaves CreatorId at 0, the same as a missing value
                            ' would. A DBNull Creator becomes Nothing.
                            For Each dr As DataRow In dt.Rows

                                ' The thread title comes from the ThreadLanguageName column. A
                                ' DBNull PostIdToReply becomes 0.
                                Post = New Enterprise.Domain.Forum.Category.Thread.Post(CType(dr.Item("DomainId"), Integer), _
                                                                                        CType(dr.Item("ForumId"), Integer), _
                                                                                        CType(dr.Item("CategoryId"), Integer), _
                                                                                        ThreadId, _
                                                                                        CType(dr.Item("ThreadLanguageName"), String), _
                                                                                        CType(dr.Item("MetaKeywords"), String), _
                                                                                        CType(dr.Item("LanguageId"), String), _
                                                                                        CType(dr.Item("CultureId"), String), _
                                                                                        If(IsDBNull(dr.Item("CreatorId")), _
                                                                                        Nothing, CType(dr.Item("CreatorId"), Integer)), _
                                                                                        If(IsDBNull(dr.Item("Creator")), _
                                                                                        Nothing, CType(dr.Item("Creator"), String)), _
                                                                                        CType(dr.Item("PostId"), Integer), _
                                                                                        CType(dr.Item("Post"), String), _
                                                                                        CType(dr.Item("DateCreated"), Date), _
                                                                                        CType(dr.Item("DateCreated"), Date), _
                                                                                        CType(IIf(IsDBNull(dr.Item("IP")), Nothing, dr.Item("IP")), String), _
                                                                                        9, _
                                                                                        If(IsDBNull(dr.Item("PostIdToReply")), 0, CType(dr.Item("PostIdToReply"), Integer)))
                                Me.Add(Post)
                            Next

                            ' Clearing and rebuilding the list keeps StartFromRecord and
                            ' MaxRecords out of the count call. It receives only the thread,
                            ' language and culture filters, so its total does not depend on which
                            ' page was fetched.
                            myArrayList.Clear()
                            myArrayList.Add("@ThreadId|" & ThreadId & "|System.Data.SqlDbType.Int")
                            If (Not ShowLanguageId Is Nothing AndAlso Not ShowLanguageId.Equals("")) Then myArrayList.Add("@LanguageId|" & ShowLanguageId & "|System.Data.SqlDbType.NChar|2")
                            If (Not ShowCultureId Is Nothing AndAlso Not ShowCultureId.Equals("")) Then myArrayList.Add("@CultureId|" & ShowCultureId & "|System.Data.SqlDbType.NVarChar|16")
                            ' --
                            dt = DataProvider.GetDataTable("[Forums.Categories.Threads.Languages.Posts.SelectByThreadIdByLangByCultCountTotal]", CommandType.StoredProcedure, myArrayList, True)
                            ' The count procedure must return at least one row, with the total in
                            ' its first column. An empty result throws IndexOutOfRangeException
                            ' after the page of posts has already been added.
                            CountNrTotalPerThreadPerLangPerCult = CType(dt.Rows(0).Item(0), Integer)
                        End Sub

                        ''' <summary>
                        ''' Loads the posts related to one post in a thread through the GetRelated
                        ''' procedure. A nonzero CreatorId adds a creator parameter, while the
                        ''' default 0 leaves it out. No count query runs here.
                        ''' </summary>
                        Public Sub New(ByVal PostId As Integer, _
                                       ByVal ThreadId As Integer, _
                                       Optional ByVal CreatorId As Integer = 0)
                            ' --
                            Dim dt As DataTable
                            ' --
                            Dim myArrayList As New ArrayList
                            ' PostId and ThreadId are always sent, in that order, whatever the
                            ' creator filter.
                            myArrayList.Add("@PostId|" & PostId & "|System.Data.SqlDbType.Int")
                            myArrayList.Add("@ThreadId|" & ThreadId & "|System.Data.SqlDbType.Int")
                            If (Not CreatorId = 0) Then myArrayList.Add("@CreatorId|" & CreatorId & "|System.Data.SqlDbType.Int")
                            ' --
                            dt = DataProvider.GetDataTable("[Forums.Categories.Threads.Languages.Posts.GetRelated]", CommandType.StoredProcedure, myArrayList, True)
                            Dim Post As Enterprise.Domain.Forum.Category.Thread.Post
                            For Each dr As DataRow In dt.Rows

                                ' The thread title and MetaKeywords are empty strings and both
                                ' creator arguments are Nothing, so these posts get CreatorId 0
                                ' and no Creator. WriteMetaTags on one of them would set an empty
                                ' title and write a keywords tag with empty content.
                                Post = New Enterprise.Domain.Forum.Category.Thread.Post(CType(dr.Item("DomainId"), Integer), _
                                                                                       CType(dr.Item("ForumId"), Integer), _
                                                                                       CType(dr.Item("CategoryId"), Integer), _
                                                                                       ThreadId, _
                                                                                       "", _
                                                                                       "", _
                                                                                       CType(dr.Item("LanguageId"), String), _
                                                                                       CType(dr.Item("CultureId"), String), _
                                                                                       Nothing, _
                                                                                       Nothing, _
                                                                                       CType(dr.Item("PostId"), Integer), _
                                                                                       CType(dr.Item("Post"), String), _
                                                                                       CType(dr.Item("DateCreated"), Date), _
                                                                                       CType(dr.Item("DateCreated"), Date), _
                                                                                       CType(IIf(IsDBNull(dr.Item("IP")), Nothing, dr.Item("IP")), String), _
                                                                                       0, _
                                                                                       If(IsDBNull(dr.Item("PostIdToReply")), 0, CType(dr.Item("PostIdToReply"), Integer)))
                                Me.Add(Post)
                            Next
                        End Sub
#End Region

                    End Class


#Region "Rating"
                    Partial Public Class Rating

#Region "Fields/Properties"
                        ''' <summary>
                        ''' Holds the thread id as a plain stored value; nothing in this class loads
                        ''' or uses it.
                        ''' </summary>
                        Private _ThreadId As Integer
                        Public Property ThreadId() As Integer
                            Get
                                Return _ThreadId
                            End Get
                            Set(ByVal Value As Integer)
                                _ThreadId = Value
                            End Set
                        End Property

                        Private _TotalRatings As Integer
                        Private _LastRatingDate As DateTime
#End Region

#Region "Initialization"

#End Region

#Region "Get data"

#End Region
                    End Class
#End Region

#End Region

                End Class
#End Region

            End Class
#End Region

        End Class
#End Region

#End Region

    End Class
#End Region

End Class
