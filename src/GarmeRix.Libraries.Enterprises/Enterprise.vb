' Holds enterprise identifiers and nests data classes for stylesheets, domains and per-domain user
' custom field names, which load from or write to stored procedures through
' DataProvider.GetDataTable. Each call builds an ArrayList of pipe-delimited strings of the form
' name|value|SqlDbType name, with an optional trailing size, and copies columns of the returned
' DataTable into fields. Domain keeps one parameter list and one DataTable per instance, and
' Insert, Delete and GetDomainIdByUrl clear or overwrite them, so one instance should run one call
' at a time. Domain.Insert also builds a nested folder path under /Files from the ids the insert
' returns and creates that folder. Languages turns every row of its query into a Language object.
Imports System.Collections.Generic
Imports GarmeRix.Libraries.DataProviders
Imports System.Web
Imports System.Data
Imports System.Collections
Imports System.IO

Partial Public Class Enterprise
#Region " Private Members "

    ''' <summary>
    ''' Backing field for EnterpriseId; the constructor never sets it, so it stays 0 until the
    ''' property is assigned.
    ''' </summary>
    Private _EnterpriseId As Integer
    ''' <summary>
    ''' Backing field for ParentEnterpriseId; it stays 0 unless the property setter is used.
    ''' </summary>
    Private _ParentEnterpriseId As Integer

#End Region
#Region " Public Methods "

    Public Property EnterpriseId() As Integer
        Get
            Return Me._EnterpriseId
        End Get
        Set(ByVal Value As Integer)
            Me._EnterpriseId = Value
        End Set
    End Property

    Public Property ParentEnterpriseId() As Integer
        Get
            Return Me._ParentEnterpriseId
        End Get
        Set(ByVal Value As Integer)
            Me._ParentEnterpriseId = Value
        End Set
    End Property

    Public Sub New(ByVal EnterpriseId As Integer)
    End Sub

#End Region
#Region " Subclass Css "

    ''' <summary>
    ''' Stylesheet record for one enterprise, filled once from the [Css.Select] procedure by its
    ''' only constructor; every property is read and written with no checks.
    ''' </summary>
    Public Class Css
        ''' <summary>
        ''' Each Css instance creates its own DataProvider, which the constructor uses for its
        ''' single query.
        ''' </summary>
        Private DataProvider As New DataProvider
#Region " Private Members "
        Private _EnterpriseId As Integer
        Private _Id As Integer
        Private _Name As String
        Private _Version As Integer
        Private _StyleSheet As String
#End Region
#Region " Public Methods "
        Public Property EnterpriseId() As Integer
            Get
                Return Me._EnterpriseId
            End Get
            Set(ByVal Value As Integer)
                Me._EnterpriseId = Value
            End Set
        End Property
        Public Property Id() As Integer
            Get
                Return Me._Id
            End Get
            Set(ByVal Value As Integer)
                Me._Id = Value
            End Set
        End Property
        Public Property Name() As String
            Get
                Return Me._Name
            End Get
            Set(ByVal Value As String)
                Me._Name = Value
            End Set
        End Property
        Public Property Version() As Integer
            Get
                Return Me._Version
            End Get
            Set(ByVal Value As Integer)
                Me._Version = Value
            End Set
        End Property
        Public Property StyleSheet() As String
            Get
                Return Me._StyleSheet
            End Get
            Set(ByVal Value As String)
                Me._StyleSheet = Value
            End Set
        End Property
        ''' <summary>
        ''' Takes the id as a String but sends it as an Int parameter and stores it in the Integer
        ''' Id, so the text must hold a whole number. For example "7" becomes 7, while text such as
        ''' "abc" fails the conversion.
        ''' </summary>
        Public Sub New(ByVal CssId As String)
            Dim DT As Data.DataTable
            Dim QueryParameters As New ArrayList

            ' The parameter string reads "@CssId|" followed by the id text and then the SqlDbType
            ' name, so CssId "7" gives "@CssId|7|System.Data.SqlDbType.Int"; Int carries no size
            ' segment.
            QueryParameters.Add("@CssId" & "|" & CssId & "|" & "System.Data.SqlDbType.Int")
            ' Only row 0 of the result is read. If the procedure returns no row, Rows(0) throws,
            ' and the constructor fails instead of returning a half-filled object.
            DT = DataProvider.GetDataTable("[Css.Select]", Data.CommandType.StoredProcedure, QueryParameters, True)
            ' The columns are converted implicitly with no IsDBNull checks, so a DBNull in
            ' EnterpriseId, CssName, CssVersion or StyleSheet raises a cast error.
            Me.EnterpriseId = DT.Rows(0).Item("EnterpriseId")
            ' Id comes from the argument rather than from the row, so it matches what the caller
            ' asked for even though the query result has no id column read here.
            Me.Id = CssId
            Me.Name = DT.Rows(0).Item("CssName")
            Me.Version = DT.Rows(0).Item("CssVersion")
            Me.StyleSheet = DT.Rows(0).Item("StyleSheet")
        End Sub

#End Region
    End Class

#End Region
#Region " Subclass Domain "

    Partial Public Class Domain

        ''' <summary>
        ''' DataProvider, QueryParameters and DT are per-instance state shared by the constructors
        ''' and by Insert, Delete and GetDomainIdByUrl; each method overwrites them instead of
        ''' making new ones.
        ''' </summary>
        Private DataProvider As New DataProvider
        ''' <summary>
        ''' Insert, Delete and GetDomainIdByUrl empty this list at the start of each call, so
        ''' parameters never carry over from one call to the next.
        ''' </summary>
        Private QueryParameters As New ArrayList
        ''' <summary>
        ''' Holds the last result table. The string constructor and each method replace it, so its
        ''' rows belong to whichever of them ran last.
        ''' </summary>
        Private DT As Data.DataTable = Nothing

#Region " Private Members "

        Private _EnterpriseId As Integer
        Private _DomainId As Integer
        Private _DomainsGroupId As Integer
        Private _ParentDomainId As Integer
        Private _ParentDomainsGroupId As Integer
        Private _SubDomainId As Integer
        Private _AffiliedOfDomainId As Integer
        ''' <summary>
        ''' The flag fields are Nullable so that a DBNull column from the lookup constructor can
        ''' stay unset (Nothing) rather than be forced to False.
        ''' </summary>
        Private _AllowSubDomains As Nullable(Of Boolean)
        Private _AllowAffiliedSubDomains As Nullable(Of Boolean)
        ''' <summary>
        ''' Language and culture ids are kept as text; Insert sends the language as NChar of length
        ''' 2 and the culture as NVarChar of length 16.
        ''' </summary>
        Private _DefaultLanguageId As String
        Private _DefaultCultureId As String
        Private _Url As String
        Private _Name As String
        Private _LanguageRedirectEnabled As Nullable(Of Boolean)
        Private _RedirectEnabled As Nullable(Of Boolean)
        Private _Themed As Nullable(Of Boolean)
        Private _Title As String
        Private _SubTitle As String
        Private _UserId As Integer

#End Region

#Region "Public Methods and Properties"

        Public Property EnterpriseId() As Integer
            Get
                Return Me._EnterpriseId
            End Get
            Set(ByVal value As Integer)
                Me._EnterpriseId = value
            End Set
        End Property

        Public Property DomainId() As Integer
            Get
                Return Me._DomainId
            End Get
            Set(ByVal value As Integer)
                Me._DomainId = value
            End Set
        End Property

        Public Property ParentDomainId() As Integer
            Get
                Return Me._ParentDomainId
            End Get
            Set(ByVal value As Integer)
                Me._ParentDomainId = value
            End Set
        End Property


        Public Property DomainsGroupId() As Integer
            Get
                Return Me._DomainsGroupId
            End Get
            Set(ByVal value As Integer)
                Me._DomainsGroupId = value
            End Set
        End Property

        Public Property ParentDomainsGroupId() As Integer
            Get
                Return Me._ParentDomainsGroupId
            End Get
            Set(ByVal value As Integer)
                Me._ParentDomainsGroupId = value
            End Set
        End Property

        Public Property SubDomainId() As Integer
            Get
                Return Me._SubDomainId
            End Get
            Set(ByVal value As Integer)
                Me._SubDomainId = value
            End Set
        End Property

        Public Property AffiliedOfDomainId() As Integer
            Get
                Return Me._AffiliedOfDomainId
            End Get
            Set(ByVal value As Integer)
                Me._AffiliedOfDomainId = value
            End Set
        End Property

        ''' <summary>
        ''' Nothing here means the value was not read or was NULL in the database, which is
        ''' different from an explicit False.
        ''' </summary>
        Public Property AllowSubDomains() As Nullable(Of Boolean)
            Get
                Return Me._AllowSubDomains
            End Get
            Set(ByVal value As Nullable(Of Boolean))
                Me._AllowSubDomains = value
            End Set
        End Property
        Public Property AllowAffiliedSubDomains() As Nullable(Of Boolean)
            Get
                Return Me._AllowAffiliedSubDomains
            End Get
            Set(ByVal value As Nullable(Of Boolean))
                Me._AllowAffiliedSubDomains = value
            End Set
        End Property

        Public Property DefaultLanguageId() As String
            Get
                Return Me._DefaultLanguageId
            End Get
            Set(ByVal value As String)
                Me._DefaultLanguageId = value
            End Set
        End Property

        Public Property DefaultCultureId() As String
            Get
                Return Me._DefaultCultureId
            End Get
            Set(ByVal value As String)
                Me._DefaultCultureId = value
            End Set
        End Property

        Public Property Url() As String
            Get
                Return Me._Url
            End Get
            Set(ByVal value As String)
                Me._Url = value
            End Set
        End Property

        Public Property Name() As String
            Get
                Return Me._Name
            End Get
            Set(ByVal value As String)
                Me._Name = value
            End Set
        End Property

        Public Property LanguageRedirectEnabled() As Nullable(Of Boolean)
            Get
                Return Me._LanguageRedirectEnabled
            End Get
            Set(ByVal value As Nullable(Of Boolean))
                Me._LanguageRedirectEnabled = value
            End Set
        End Property

        Public Property RedirectEnabled() As Nullable(Of Boolean)
            Get
                Return Me._RedirectEnabled
            End Get
            Set(ByVal value As Nullable(Of Boolean))
                Me._RedirectEnabled = value
            End Set
        End Property

        Public Property UserId() As Integer
            Get
                Return Me._UserId
            End Get
            Set(ByVal value As Integer)
                Me._UserId = value
            End Set
        End Property

        Public Property Themed() As Nullable(Of Boolean)
            Get
                Return Me._Themed
            End Get
            Set(ByVal value As Nullable(Of Boolean))
                Me._Themed = value
            End Set
        End Property

        Public Property Title() As String
            Get
                Return Me._Title
            End Get
            Set(ByVal value As String)
                Me._Title = value
            End Set
        End Property

        Public Property SubTitle() As String
            Get
                Return Me._SubTitle
            End Get
            Set(ByVal value As String)
                Me._SubTitle = value
            End Set
        End Property

        Public Sub New()
        End Sub

        Public Sub New(ByVal _DomainId As Integer)

        End Sub

        Public Sub New(ByVal EnterpriseId As Integer, ByVal DomainId As Integer)

        End Sub

        ''' <summary>
        ''' Loads a domain by the text the caller passes, through [Domains.GetByDomainStr]. Only row
        ''' 0 is read, so an empty result throws at Rows(0).
        ''' </summary>
        Public Sub New(ByVal DomainStr As String)

            ' This local list hides the QueryParameters field, so building this query leaves the
            ' shared list unchanged; DT, however, is the instance field.
            Dim QueryParameters As New ArrayList

            ' DomainStr is sent as NVarChar with a size segment of 128 appended after the type
            ' name, for example "@DomainStr|example.org|System.Data.SqlDbType.NVarChar|128".
            QueryParameters.Add("@DomainStr" & "|" & DomainStr & "|" & "System.Data.SqlDbType.NVarChar|" & "128")
            DT = DataProvider.GetDataTable("[Domains.GetByDomainStr]", Data.CommandType.StoredProcedure, QueryParameters, True)
            ' EnterpriseId and DomainId are copied with no IsDBNull guard, so these columns must
            ' never be NULL in the result.
            Me._EnterpriseId = DT.Rows(0).Item("EnterpriseId")
            Me._DomainId = DT.Rows(0).Item("DomainId")
            ' Each optional column is copied only when it is not DBNull; otherwise the field keeps
            ' its default, 0 for the Integer ids and Nothing for strings and Nullable flags.
            If Not IsDBNull(DT.Rows(0).Item("DomainsGroupId")) Then Me._DomainsGroupId = DT.Rows(0).Item("DomainsGroupId")
            If Not IsDBNull(DT.Rows(0).Item("ParentDomainId")) Then Me._ParentDomainId = DT.Rows(0).Item("ParentDomainId")
            If Not IsDBNull(DT.Rows(0).Item("ParentDomainsGroupId")) Then Me._ParentDomainsGroupId = DT.Rows(0).Item("ParentDomainsGroupId")
            If Not IsDBNull(DT.Rows(0).Item("SubDomainId")) Then Me._SubDomainId = DT.Rows(0).Item("SubDomainId")
            If Not IsDBNull(DT.Rows(0).Item("AffiliedOfDomainId")) Then Me._AffiliedOfDomainId = DT.Rows(0).Item("AffiliedOfDomainId")
            ' A non-null bit column goes into the Nullable(Of Boolean) field, so the property then
            ' has a value; a NULL column leaves it Nothing.
            If Not IsDBNull(DT.Rows(0).Item("AllowSubDomains")) Then Me._AllowSubDomains = DT.Rows(0).Item("AllowSubDomains")
            If Not IsDBNull(DT.Rows(0).Item("AllowAffiliedSubDomains")) Then Me._AllowAffiliedSubDomains = DT.Rows(0).Item("AllowAffiliedSubDomains")
            ' The two default ids are assigned without a DBNull check, so a NULL in either column
            ' raises a cast error.
            Me._DefaultLanguageId = DT.Rows(0).Item("DefaultLanguageId")
            Me._DefaultCultureId = DT.Rows(0).Item("DefaultCultureId")
            If Not IsDBNull(DT.Rows(0).Item("Url")) Then Me._Url = DT.Rows(0).Item("Url")
            If Not IsDBNull(DT.Rows(0).Item("Name")) Then Me._Name = DT.Rows(0).Item("Name")
            ' RedirectEnabled and Themed are not read from this result, so they stay Nothing after
            ' this constructor.
            If Not IsDBNull(DT.Rows(0).Item("LanguageRedirectEnabled")) Then Me._LanguageRedirectEnabled = DT.Rows(0).Item("LanguageRedirectEnabled")
            If Not IsDBNull(DT.Rows(0).Item("Title")) Then Me._Title = DT.Rows(0).Item("Title")
            If Not IsDBNull(DT.Rows(0).Item("SubTitle")) Then Me._SubTitle = DT.Rows(0).Item("SubTitle")

        End Sub

        'Insert domain (TopDomain or SubDomain)
        Public Sub New(ByVal UserId As Integer, _
                        ByVal EnterpriseId As Integer, _
                        ByVal DefaultLanguageId As String, _
                        ByVal DefaultCultureId As String, _
                        ByVal Url As String, _
                        Optional ByVal DomainsGroupId As Integer = 0, _
                        Optional ByVal ParentDomainId As Integer = 0, _
                        Optional ByVal ParentDomainsGroupId As Integer = 0, _
                        Optional ByVal SubDomainId As Integer = 0, _
                        Optional ByVal AffiliedOfDomainId As Integer = 0, _
                        Optional ByVal AllowSubDomains As Boolean = False, _
                        Optional ByVal AllowAffiliedSubDomains As Boolean = False, _
                        Optional ByVal ClassificationId As Integer = 0, _
                        Optional ByVal LanguageRedirectEnabled As Boolean = False, _
                        Optional ByVal PathLanguageRedirectEnabled As Boolean = False, _
                        Optional ByVal PublicAccess As Integer = 1, _
                        Optional ByVal PublicComments As Integer = 0, _
                        Optional ByVal Theme As Boolean = True, _
                        Optional ByVal Title As String = Nothing, _
                        Optional ByVal SubTitle As String = Nothing)
        End Sub

        'Get single domain
        Public Sub New(ByVal _EnterpriseId As Integer, _
                        ByVal _DomainId As Integer, _
                        ByVal DomainsGroupId As Nullable(Of Integer), _
                        ByVal ParentDomainId As Nullable(Of Integer), _
                        ByVal ParentDomainsGroupId As Nullable(Of Integer), _
                        ByVal _SubDomainId As Nullable(Of Integer), _
                        ByVal _AffiliedOfDomainId As Nullable(Of Integer), _
                        ByVal _AllowSubDomains As Nullable(Of Boolean), _
                        ByVal _AllowAffiliedSubDomains As Nullable(Of Boolean), _
                        ByVal _DefaultLanguageId As String, _
                        ByVal DefaultCultureId As String, _
                        ByVal _Url As String, _
                        ByVal Name As String, _
                        ByVal _LanguageRedirectEnabled As Nullable(Of Boolean), _
                        ByVal _PathLanguageRedirectEnabled As Nullable(Of Boolean), _
                        ByVal _Theme As Nullable(Of Boolean), _
                        ByVal _Title As String, _
                        ByVal _SubTitle As String)


            ' Copies the arguments into the properties. The Nullable(Of Integer) arguments are
            ' narrowed into Integer properties, so each of them must have a value, because
            ' converting one that is Nothing throws; the Nullable Boolean flags keep Nothing as
            ' they are.
            Me.EnterpriseId = _EnterpriseId
            Me.DomainId = _DomainId
            ' DomainsGroupId, ParentDomainId and ParentDomainsGroupId go through the same
            ' narrowing, so passing Nothing for any of them fails before the object is complete.
            Me.DomainsGroupId = DomainsGroupId
            Me.ParentDomainId = ParentDomainId
            Me.ParentDomainsGroupId = ParentDomainsGroupId
            Me.SubDomainId = _SubDomainId
            Me.AffiliedOfDomainId = _AffiliedOfDomainId
            ' These flags are copied as Nullable(Of Boolean), so Nothing stays Nothing instead of
            ' turning into False.
            Me.AllowSubDomains = _AllowSubDomains
            Me.AllowAffiliedSubDomains = _AllowAffiliedSubDomains
            Me.DefaultLanguageId = _DefaultLanguageId
            Me.DefaultCultureId = DefaultCultureId
            Me.Url = _Url
            Me.Name = Name
            Me.LanguageRedirectEnabled = _LanguageRedirectEnabled
            ' The _Theme argument sets the Themed property. _PathLanguageRedirectEnabled is
            ' accepted but not stored in any property.
            Me.Themed = _Theme
            Me.Title = _Title
            Me.SubTitle = _SubTitle

        End Sub

#End Region

#Region " Private and Public Method "

        ''' <summary>
        ''' Inserts a domain through [Domains.Insert], reloads its identifiers from the first
        ''' returned row, and creates the matching folder. It returns True only after all of this
        ''' succeeds, because any failure throws instead of returning False. The Nullable id
        ''' arguments are sent only when they have a value, so the procedure decides what a missing
        ''' one means.
        ''' </summary>
        Public Function Insert(ByVal UserId As Integer, _
                                    ByVal EnterpriseId As Integer, _
                                    ByVal DefaultLanguageId As String, _
                                    ByVal DefaultCultureId As String, _
                                    ByVal Url As String, _
                                    ByVal DomainsGroupId As Nullable(Of Integer), _
                                    ByVal ParentDomainId As Nullable(Of Integer), _
                                    ByVal ParentDomainsGroupId As Nullable(Of Integer), _
                                    ByVal SubDomainId As Nullable(Of Integer), _
                                    ByVal AffiliedOfDomainId As Nullable(Of Integer), _
                                    Optional ByVal AllowSubDomains As Boolean = False, _
                                    Optional ByVal AllowAffiliedSubDomains As Boolean = False, _
                                    Optional ByVal ClassificationId As Integer = 0, _
                                    Optional ByVal LanguageRedirectEnabled As Boolean = False, _
                                    Optional ByVal PathLanguageRedirectEnabled As Boolean = False, _
                                    Optional ByVal PublicAccess As Integer = 1, _
                                    Optional ByVal PublicComments As Integer = 0, _
                                    Optional ByVal Theme As Boolean = True, _
                                    Optional ByVal Title As String = Nothing, _
                                    Optional ByVal SubTitle As String = Nothing, _
                                    Optional ByVal AddDefaultPage As Boolean = True) As Boolean

            'Ssp Params
            QueryParameters.Clear()
            ' The five required values are always added first. Strings get a size segment after
            ' the type name, for example "@DefaultLanguageId|en|System.Data.SqlDbType.NChar|2".
            QueryParameters.Add("@UserId" & "|" & UserId & "|" & "System.Data.SqlDbType.Int")
            QueryParameters.Add("@EnterpriseId" & "|" & EnterpriseId & "|" & "System.Data.SqlDbType.Int")
            QueryParameters.Add("@DefaultLanguageId" & "|" & DefaultLanguageId & "|" & "System.Data.SqlDbType.NChar|2")
            QueryParameters.Add("@DefaultCultureId" & "|" & DefaultCultureId & "|" & "System.Data.SqlDbType.NVarChar|16")
            ' Url is sent with a size of 64, although GetDomainIdByUrl sends its Url parameter
            ' with a size of 128.
            QueryParameters.Add("@Url" & "|" & Url & "|" & "System.Data.SqlDbType.NVarChar|64")


            ' Each Nullable id is added only when HasValue is true, and concatenating it then
            ' gives its number, for example 5 becomes
            ' "@DomainsGroupId|5|System.Data.SqlDbType.Int".
            If DomainsGroupId.HasValue Then
                QueryParameters.Add("@DomainsGroupId" & "|" & DomainsGroupId & "|" & "System.Data.SqlDbType.Int")
            End If

            If ParentDomainId.HasValue Then
                QueryParameters.Add("@ParentDomainId" & "|" & ParentDomainId & "|" & "System.Data.SqlDbType.Int")
            End If

            If ParentDomainsGroupId.HasValue Then
                QueryParameters.Add("@ParentDomainsGroupId" & "|" & ParentDomainsGroupId & "|" & "System.Data.SqlDbType.Int")
            End If

            If SubDomainId.HasValue Then
                QueryParameters.Add("@SubDomainId" & "|" & SubDomainId & "|" & "System.Data.SqlDbType.Int")
            End If

            If AffiliedOfDomainId.HasValue Then
                QueryParameters.Add("@AffiliedOfDomainId" & "|" & AffiliedOfDomainId & "|" & "System.Data.SqlDbType.Int")
            End If

            ' Booleans concatenate as their text names, so False gives
            ' "@AllowSubDomains|False|System.Data.SqlDbType.Bit".
            QueryParameters.Add("@AllowSubDomains" & "|" & AllowSubDomains & "|" & "System.Data.SqlDbType.Bit")
            QueryParameters.Add("@AllowAffiliedSubDomains" & "|" & AllowAffiliedSubDomains & "|" & "System.Data.SqlDbType.Bit")

            ' ClassificationId is an Integer, so IsNothing is never true for it and the parameter
            ' is added on every call, including the default 0.
            If Not IsNothing(ClassificationId) Then
                QueryParameters.Add("@ClassificationId" & "|" & ClassificationId & "|" & "System.Data.SqlDbType.Int")
            End If

            ' These flags and counts are always sent, using the optional defaults when the caller
            ' omits them; for example PublicAccess 1, PublicComments 0 and Theme True.
            QueryParameters.Add("@LanguageRedirectEnabled" & "|" & LanguageRedirectEnabled & "|" & "System.Data.SqlDbType.Bit")
            QueryParameters.Add("@PathLanguageRedirectEnabled" & "|" & PathLanguageRedirectEnabled & "|" & "System.Data.SqlDbType.Bit")
            QueryParameters.Add("@PublicAccess" & "|" & PublicAccess & "|" & "System.Data.SqlDbType.Int")
            QueryParameters.Add("@PublicComments" & "|" & PublicComments & "|" & "System.Data.SqlDbType.Int")
            QueryParameters.Add("@Theme" & "|" & Theme & "|" & "System.Data.SqlDbType.Bit")

            ' Title and SubTitle are added only when they are not Nothing. An empty string is
            ' still sent.
            If Not IsNothing(Title) Then
                QueryParameters.Add("@Title" & "|" & Title & "|" & "System.Data.SqlDbType.NVarChar|64")
            End If

            If Not IsNothing(SubTitle) Then
                QueryParameters.Add("@SubTitle" & "|" & SubTitle & "|" & "System.Data.SqlDbType.NVarChar|128")
            End If

            ' AddDefaultPage is always sent, and it is True unless the caller passes False.
            QueryParameters.Add("@AddDefaultPage" & "|" & AddDefaultPage & "|" & "System.Data.SqlDbType.Bit")
            'Exec Ssp :
            DT = DataProvider.GetDataTable("[Domains.Insert]", Data.CommandType.StoredProcedure, QueryParameters, True)

            'Create/Map related directory
            Me.EnterpriseId = DT.Rows(0).Item("EnterpriseId")
            ' EnterpriseId and DomainId come from the returned row with no DBNull check, so the
            ' procedure must return both for the folder path to be built.
            Me.DomainId = DT.Rows(0).Item("DomainId")

            ' When a group or parent column is NULL, the new DomainId takes its place. IIf
            ' evaluates both branches, which works here only because DomainId was already set on
            ' the line above. For example, DomainId 12 with all three columns NULL sets all three
            ' to 12.
            Me.DomainsGroupId = IIf(Not IsDBNull(DT.Rows(0).Item("DomainsGroupId")), DT.Rows(0).Item("DomainsGroupId"), Me.DomainId)
            Me.ParentDomainId = IIf(Not IsDBNull(DT.Rows(0).Item("ParentDomainId")), DT.Rows(0).Item("ParentDomainId"), Me.DomainId)
            Me.ParentDomainsGroupId = IIf(Not IsDBNull(DT.Rows(0).Item("ParentDomainsGroupId")), DT.Rows(0).Item("ParentDomainsGroupId"), Me.DomainId)
            ' Builds a path of the form
            ' _E{EnterpriseId}/_G{ParentDomainsGroupId}/_P{ParentDomainId}/_L{DomainsGroupId}/_D{DomainId};
            ' EnterpriseId 3 and DomainId 12 with NULL parents give
            ' /Files/_E3/_G12/_P12/_L12/_D12. This needs HttpContext.Current, so it works only
            ' while a web request is running.
            Dim strDirectoryPath As String = HttpContext.Current.Server.MapPath("/Files/_E" & Me.EnterpriseId & "/_G" & Me.ParentDomainsGroupId & "/_P" & Me.ParentDomainId & "/_L" & Me.DomainsGroupId & "/_D" & Me.DomainId)

            ' Directory.CreateDirectory also creates any missing parent folders, and the Exists
            ' check lets an insert that repeats an existing path pass without error.
            If Not Directory.Exists(strDirectoryPath) Then
                Directory.CreateDirectory(strDirectoryPath)
            End If

            ' True means that the insert and the folder step both completed; there is no False
            ' path.
            Return True

        End Function

        ''' <summary>
        ''' Deletes a domain through [Domains.Delete] using the domain, enterprise and user ids. It
        ''' reads row 0 of the result, so a result with no rows throws instead of returning.
        ''' </summary>
        Public Function Delete(ByVal DomainId As Integer, ByVal EnterpriseId As Integer, ByVal UserId As Integer) As Boolean
            ' Ssp Params
            QueryParameters.Clear()
            ' Parameters are added in the order DomainId, EnterpriseId, UserId, which is not the
            ' order of the method arguments.
            QueryParameters.Add("@DomainId" & "|" & DomainId & "|" & "System.Data.SqlDbType.Int")
            QueryParameters.Add("@EnterpriseId" & "|" & EnterpriseId & "|" & "System.Data.SqlDbType.Int")
            QueryParameters.Add("@UserId" & "|" & UserId & "|" & "System.Data.SqlDbType.Int")

            'Exec Ssp :
            DT = DataProvider.GetDataTable("[Domains.Delete]", Data.CommandType.StoredProcedure, QueryParameters, True)
            ' HasDomainsGroup must be present in the first row and not NULL, or this conversion
            ' throws before the method returns.
            Dim hasDG As Boolean = DT.Rows(0).Item("HasDomainsGroup")
            Return True

        End Function

        ''' <summary>
        ''' Looks up a domain id from a URL through [Domains.GetDomainIdByUrl] and returns the first
        ''' column of the first row.
        ''' </summary>
        Public Function GetDomainIdByUrl(ByVal DomainUrl As String) As Integer
            ' Ssp Params
            QueryParameters.Clear()
            ' The URL is sent as NVarChar with a size of 128.
            QueryParameters.Add("@Url" & "|" & DomainUrl & "|" & "System.Data.SqlDbType.NVarChar|128")

            DT = DataProvider.GetDataTable("[Domains.GetDomainIdByUrl]", Data.CommandType.StoredProcedure, QueryParameters, True)

            ' An empty result throws at Rows(0), and a DBNull value fails the implicit conversion
            ' to Integer, so a URL that matches nothing ends in an exception rather than returning
            ' 0.
            Return DT.Rows(0)(0)

        End Function

#End Region

        Partial Public Class User
            Partial Public Class CustomField
                Partial Public Class Name

                    ''' <summary>
                    ''' Base record for one custom user field: its name, whether it is required, its
                    ''' data type and custom type, its length, and a default bit value. Language and
                    ''' Value extend it.
                    ''' </summary>
                    Private _Name As String
                    Private _IsMandatory As Boolean
                    Private _DataTypeId As Integer
                    Private _DataType As String
                    Private _CustomDataTypeId As Integer
                    Private _CustomDataType As String
                    ''' <summary>
                    ''' Holds the length that is read from the column named Lenght; the name has to
                    ''' match that column and the property that sets it.
                    ''' </summary>
                    Private _Lenght As Integer
                    ''' <summary>
                    ''' Defaults to False; the Language constructor also turns an omitted argument
                    ''' into False, because Nothing for a Boolean is False.
                    ''' </summary>
                    Private _DefaultBitValue As Boolean
                    Private _CustomFieldId As Integer

                    Public Property Name() As String
                        Get
                            Return Me._Name
                        End Get
                        Set(ByVal Value As String)
                            Me._Name = Value
                        End Set
                    End Property

                    Public Property IsMandatory() As Boolean
                        Get
                            Return Me._IsMandatory
                        End Get
                        Set(ByVal Value As Boolean)
                            Me._IsMandatory = Value
                        End Set
                    End Property

                    Public Property DataTypeId() As Integer
                        Get
                            Return Me._DataTypeId
                        End Get
                        Set(ByVal Value As Integer)
                            Me._DataTypeId = Value
                        End Set
                    End Property

                    Public Property DataType() As String
                        Get
                            Return Me._DataType
                        End Get
                        Set(ByVal Value As String)
                            Me._DataType = Value
                        End Set
                    End Property

                    Public Property CustomDataTypeId() As Integer
                        Get
                            Return Me._CustomDataTypeId
                        End Get
                        Set(ByVal Value As Integer)
                            Me._CustomDataTypeId = Value
                        End Set
                    End Property

                    Public Property CustomDataType() As String
                        Get
                            Return Me._CustomDataType
                        End Get
                        Set(ByVal Value As String)
                            Me._CustomDataType = Value
                        End Set
                    End Property

                    Public Property Lenght() As Integer
                        Get
                            Return Me._Lenght
                        End Get
                        Set(ByVal Value As Integer)
                            Me._Lenght = Value
                        End Set
                    End Property

                    Public Property DefaultBitValue() As Boolean
                        Get
                            Return Me._DefaultBitValue
                        End Get
                        Set(ByVal Value As Boolean)
                            Me._DefaultBitValue = Value
                        End Set
                    End Property

                    Public Property CustomFieldId() As Integer
                        Get
                            Return Me._CustomFieldId
                        End Get
                        Set(ByVal Value As Integer)
                            Me._CustomFieldId = Value
                        End Set
                    End Property

                    ''' <summary>
                    ''' Adds the translated name and a description to the base field record, and is
                    ''' the item type that Languages holds.
                    ''' </summary>
                    Public Class Language : Inherits Name

                        Private _NameTranslated As String
                        Private _Description As String

                        Public Property NameTranslated() As String
                            Get
                                Return Me._NameTranslated
                            End Get
                            Set(ByVal Value As String)
                                Me._NameTranslated = Value
                            End Set
                        End Property

                        Public Property Description() As String
                            Get
                                Return Me._Description
                            End Get
                            Set(ByVal Value As String)
                                Me._Description = Value
                            End Set
                        End Property

                        ''' <summary>
                        ''' Takes the values in the same order as the columns that Languages reads,
                        ''' so a change to this signature must match the New call in the Languages
                        ''' loop.
                        ''' </summary>
                        Public Sub New( _
                                        ByVal Name As String, _
                                        ByVal IsMandatory As Boolean, _
                                        ByVal NameTranslated As String, _
                                        ByVal CustomFieldId As Integer, _
                                        ByVal DataTypeId As Integer, _
                                        ByVal DataType As String, _
                                        ByVal CustomDataTypeId As Integer, _
                                        ByVal CustomDataType As String, _
                                        ByVal Lenght As Integer, _
                                        Optional ByVal Description As String = Nothing, _
                                        Optional ByVal DefaultBitValue As Boolean = Nothing)

                            ' Each argument maps to the property of the same name.
                            Me.Name = Name
                            ' Every setter is a plain store, so the order of these assignments has
                            ' no effect on the result.
                            Me.IsMandatory = IsMandatory
                            Me.NameTranslated = NameTranslated
                            Me.CustomFieldId = CustomFieldId
                            Me.DataTypeId = DataTypeId
                            Me.DataType = DataType
                            Me.CustomDataTypeId = CustomDataTypeId
                            Me.CustomDataType = CustomDataType
                            Me.Lenght = Lenght
                            Me.Description = Description
                            ' If the DefaultBitValue argument is omitted, this stores False.
                            Me.DefaultBitValue = DefaultBitValue

                        End Sub

                    End Class

                    ''' <summary>
                    ''' Typed collection of Language items for one domain, loaded entirely by its
                    ''' constructor from [Users.CustomFields.Names.Languages.Select].
                    ''' </summary>
                    Public Class Languages

                        Inherits CollectionBase

                        ''' <summary>
                        ''' Each collection has its own DataProvider, used only by the constructor.
                        ''' </summary>
                        Private DataProvider As New DataProvider

                        ''' <summary>
                        ''' Casts the stored item back to Language. DirectCast throws if an object
                        ''' of another type was put in the list, and an index outside 0 to Count-1
                        ''' throws from the list.
                        ''' </summary>
                        Default Public ReadOnly Property Item(ByVal Index As Integer) As Language
                            Get
                                Return DirectCast(List.Item(Index), Language)
                            End Get
                        End Property

                        ''' <summary>
                        ''' Adds the item to the list that CollectionBase keeps; duplicates are not
                        ''' checked.
                        ''' </summary>
                        Public Sub Add(ByVal Language As Language)

                            List.Add(Language)

                        End Sub

                        ''' <summary>
                        ''' Returns what List.Contains reports. That check uses each item's Equals,
                        ''' so two separate Language objects with equal values count as different.
                        ''' </summary>
                        Public Function Contains(ByVal Language As Language)

                            Contains = List.Contains(Language)

                        End Function

                        ''' <summary>
                        ''' Runs one query for a domain and fills the collection with one Language
                        ''' per returned row. An empty result leaves the collection empty and does
                        ''' not throw.
                        ''' </summary>
                        Public Sub New(ByVal DomainId As Integer, ByVal LanguageId As String, ByVal CultureId As String)
                            Dim DT As DataTable
                            Dim QueryParameters As New ArrayList

                            QueryParameters.Add("@DomainId" & "|" & DomainId & "|" & "System.Data.SqlDbType.Int")
                            ' LanguageId and CultureId act as optional filters: each is sent only
                            ' when it is neither Nothing nor empty, so passing "" for both sends
                            ' just @DomainId.
                            If Not LanguageId Is Nothing AndAlso Not LanguageId.Equals("") Then QueryParameters.Add("@LanguageId" & "|" & LanguageId & "|" & "System.Data.SqlDbType.NChar|2")
                            If Not CultureId Is Nothing AndAlso Not CultureId.Equals("") Then QueryParameters.Add("@CultureId" & "|" & CultureId & "|" & "System.Data.SqlDbType.NVarChar|16")

                            ' Every row value is passed to the Language constructor and converted
                            ' implicitly, so a DBNull in any column, including Description or
                            ' DefaultBitValue, raises a cast error while the collection is being
                            ' filled.
                            DT = DataProvider.GetDataTable("[Users.CustomFields.Names.Languages.Select]", Data.CommandType.StoredProcedure, QueryParameters, True)

                            'Populate collection: 
                            For Each DRow As DataRow In DT.Rows
                                'Create new Language Object:
                                Dim CustomFieldName As New Enterprise.Domain.User.CustomField.Name.Language(DRow.Item("Name"), DRow.Item("IsMandatory"), DRow.Item("NameTranslated"), DRow.Item("CustomFieldId"), DRow.Item("DatatypeId"), DRow.Item("DataType"), DRow.Item("CustomDatatypeId"), DRow.Item("CustomDataType"), DRow.Item("Lenght"), DRow.Item("Description"), DRow.Item("DefaultBitValue"))
                                'Add object to the collection:
                                Me.Add(CustomFieldName)
                            Next

                        End Sub

                    End Class

                    Partial Public Class Value : Inherits Enterprise.Domain.User.CustomField.Name.Language

                        ''' <summary>
                        ''' Value extends Language with a stored value and its custom and translated
                        ''' forms.
                        ''' </summary>
                        Private _UserId As Integer
                        Private _Valuee As String
                        Private _CustomValueId As Integer
                        Private _CustomValue As String
                        Private _CustomValueTranslated As String

                        ''' <summary>
                        ''' Valuee keeps the spelling of its backing field.
                        ''' </summary>
                        Public Property Valuee() As String
                            Get
                                Return _Valuee
                            End Get
                            Set(ByVal value As String)
                                _Valuee = value
                            End Set
                        End Property

                        ''' <summary>
                        ''' CustomValueId, CustomValue and CustomValueTranslated are plain stores,
                        ''' and nothing here fills them.
                        ''' </summary>
                        Public Property CustomValueId() As Integer
                            Get
                                Return _CustomValueId
                            End Get
                            Set(ByVal value As Integer)
                                _CustomValueId = value
                            End Set
                        End Property

                        Public Property CustomValue() As String
                            Get
                                Return _CustomValue
                            End Get
                            Set(ByVal value As String)
                                _CustomValue = value
                            End Set
                        End Property

                        Public Property CustomValueTranslated() As String
                            Get
                                Return _CustomValueTranslated
                            End Get
                            Set(ByVal value As String)
                                _CustomValueTranslated = value
                            End Set
                        End Property


                    End Class

                End Class
            End Class
        End Class

    End Class

#End Region

End Class
