Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports GarmeRix.Libraries.DataProviders

Partial Public Class Enterprise

    Partial Public Class Domain

        Partial Class User

            Partial Class CustomField

                Partial Class Name

                    Partial Class Value
                        Inherits Name.Language

                        ''' <summary>
                        ''' The first eleven parameters go unchanged, in the same order, to the
                        ''' Name.Language base constructor. The last four are kept on this instance,
                        ''' so one object carries both the field's definition and the user's stored
                        ''' value for it.
                        ''' </summary>
                        Public Sub New(ByVal Name As String, ByVal IsMandatory As Boolean, ByVal NameTranslated As String, ByVal CustomFieldId As Integer, ByVal DataTypeId As Integer, ByVal DataType As String, ByVal CustomDataTypeId As Integer, ByVal CustomDataType As String, ByVal Lenght As Integer, ByVal Description As String, ByVal DefaultBitValue As Boolean, ByVal Value As String, ByVal CustomValueId As Integer, ByVal CustomValue As String, ByVal CustomValueTranslated As String)
                            MyBase.New(Name, IsMandatory, NameTranslated, CustomFieldId, DataTypeId, DataType, CustomDataTypeId, CustomDataType, Lenght, Description, DefaultBitValue)
                            ' The Value parameter is stored in the member named Valuee, not in a
                            ' member named Value.
                            Valuee = Value
                            Me.CustomValueId = CustomValueId
                            Me.CustomValue = CustomValue
                            Me.CustomValueTranslated = CustomValueTranslated
                        End Sub
                    End Class
                End Class

                Public Class Names

                    ''' <summary>
                    ''' A typed list of Name.Value, filled entirely in its constructor. Only a
                    ''' parameterized constructor is declared, so every instance queries the
                    ''' database once when it is created.
                    ''' </summary>
                    Public Class Values
                        Inherits System.Collections.CollectionBase
                        ''' <summary>
                        ''' A field initializer runs before the constructor body, so this provider
                        ''' already exists when New issues its query.
                        ''' </summary>
                        Private DataProvider As New DataProvider

                        Default Public ReadOnly Property Item(ByVal Index As Integer) As Name.Value
                            Get
                                ' DirectCast throws if the stored item is not a Name.Value. An
                                ' index outside 0 to Count-1 makes CollectionBase throw
                                ' ArgumentOutOfRangeException.
                                Return DirectCast(Me.List.Item(Index), Name.Value)
                            End Get
                        End Property

                        Public Sub Add(ByVal Value As Name.Value)
                            ' Goes through List rather than InnerList, so CollectionBase's insert
                            ' hooks run for each added item.
                            Me.List.Add(Value)
                        End Sub

                        Public Function Contains(ByVal Value As Name.Value)
                            ' Matching uses the item's Equals through the underlying list.
                            Return Me.List.Contains(Value)
                        End Function

                        ''' <summary>
                        ''' The four arguments select one user's custom-field values in one domain,
                        ''' with names and values translated for the given language and culture.
                        ''' </summary>
                        Public Sub New(ByVal DomainId As Integer, ByVal UserId As Integer, ByVal LanguageId As String, ByVal CultureId As String)
                            Dim QueryParameters As New ArrayList
                            Dim DT As DataTable
                            ' Each entry is "name|value|SqlDbType name", with a size appended for
                            ' text types. For example, DomainId 5 becomes
                            ' "@DomainId|5|System.Data.SqlDbType.Int".
                            QueryParameters.Add("@DomainId|" & DomainId & "|System.Data.SqlDbType.Int")
                            QueryParameters.Add("@UserId|" & UserId & "|System.Data.SqlDbType.Int")
                            ' LanguageId is declared as NChar of length 2 and CultureId as
                            ' NVarChar of length 16; the size is the fourth pipe-separated
                            ' segment.
                            QueryParameters.Add("@LanguageId|" & LanguageId & "|System.Data.SqlDbType.NChar|2")
                            QueryParameters.Add("@CultureId|" & CultureId & "|System.Data.SqlDbType.NVarChar|16")
                            ' The procedure name contains dots, so it is wrapped in square
                            ' brackets to be read as a single SQL Server identifier.
                            DT = DataProvider.GetDataTable("[Users.CustomFields.Names.Values.Select]", CommandType.StoredProcedure, QueryParameters, True)
                            For Each dr As DataRow In DT.Rows
                                ' Columns are passed by position to the fifteen constructor
                                ' parameters as Object values and converted at the call. A DBNull
                                ' in a column bound to a String, Integer or Boolean parameter
                                ' makes that conversion throw, and no object is added for that
                                ' row.
                                Dim Name = New Name.Value(dr("Name"), dr("IsMandatory"), dr("NameTranslated"), dr("CustomFieldId"), dr("DatatypeId"), dr("DataType"), dr("CustomDataTypeId"), dr("CustomDataType"), dr("Lenght"), dr("Description"), dr("DefaultBitValue"), dr("Value"), dr("CustomValueId"), dr("CustomValue"), dr("CustomValueTranslated"))
                                ' Rows are added in the order the procedure returns them, so list
                                ' indexes follow that order.
                                Me.Add(Name)
                            Next

                        End Sub


                    End Class

                End Class

            End Class

        End Class

        ''' <summary>
        ''' Holds the domains returned for one domain id by the hierarchy procedure, filled in the
        ''' constructor. IEnumerable(Of Domain) lets For Each and LINQ see typed Domain items
        ''' instead of Object.
        ''' </summary>
        Public Class DomainCollection
            Inherits System.Collections.CollectionBase
            Implements IEnumerable(Of Domain),
                        IEnumerator(Of Domain),
                        IDisposable

            ''' <summary>
            ''' Each collection owns its own provider and parameter list. DT keeps the last query's
            ''' table after construction.
            ''' </summary>
            Private DataProvider As New DataProvider
            Private QueryParameters As New ArrayList
            Private DT As DataTable = Nothing

            Public Sub New(ByVal _DomainId As Integer)

                ' The parameter list is a field, so it is cleared before the single DomainId entry
                ' is added.
                Me.QueryParameters.Clear()
                Me.QueryParameters.Add("@DomainId|" & _DomainId & "|System.Data.SqlDbType.Int")

                ' One call returns every domain of the hierarchy around the given id, above and
                ' below it, as separate rows.
                Me.DT = Me.DataProvider.GetDataTable("[Domains.SelectHierarchyUpAndDown]", CommandType.StoredProcedure, Me.QueryParameters, True)
                For Each dr As DataRow In DT.Rows
                    ' Nullable columns are boxed with CObj so that a DBNull row yields Nothing
                    ' rather than a value. Without the box, If(cond, Nothing, CInt(x)) would be
                    ' typed Integer, and a null ParentDomainId would arrive as 0. Columns passed
                    ' as dr(...) directly, such as DomainId, Url and Name, have no DBNull check.
                    ' Title and SubTitle use IIf, which evaluates both branches before choosing
                    ' one.
                    Dim _Domain As New Domain(dr("EnterpriseId"), dr("DomainId"), If(IsDBNull(dr("DomainsGroupId")), Nothing, CObj(CInt(dr("DomainsGroupId")))), If(IsDBNull(dr("ParentDomainId")), Nothing, CObj(CInt(dr("ParentDomainId")))), If(IsDBNull(dr("ParentDomainsGroupId")), Nothing, CObj(CInt(dr("ParentDomainsGroupId")))), If(IsDBNull(dr("SubDomainId")), Nothing, CObj(CInt(dr("SubDomainId")))), If(IsDBNull(dr("AffiliedOfDomainId")), Nothing, CObj(CInt(dr("AffiliedOfDomainId")))), If(IsDBNull(dr("AllowSubDomains")), Nothing, CObj(CBool(dr("AllowSubDomains")))), If(IsDBNull(dr("AllowAffiliedSubDomains")), Nothing, CObj(CBool(dr("AllowAffiliedSubDomains")))), dr("DefaultLanguageId"), dr("DefaultCultureId"), dr("Url"), dr("Name"), If(IsDBNull(dr("LanguageRedirectEnabled")), Nothing, CObj(CBool(dr("LanguageRedirectEnabled")))), If(IsDBNull(dr("PathLanguageRedirectEnabled")), Nothing, CObj(CBool(dr("PathLanguageRedirectEnabled")))), _Theme:=If(IsDBNull(dr("Theme")), Nothing, CObj(CBool(dr("Theme")))), _Title:=IIf(IsDBNull(dr("Title")), Nothing, dr("Title")), _SubTitle:=IIf(IsDBNull(dr("SubTitle")), Nothing, dr("SubTitle")))
                    Me.Add(_Domain)
                Next

            End Sub

            Default Public ReadOnly Property Item(ByVal Index As Integer) As Domain
                Get
                    ' An index outside 0 to Count-1 makes CollectionBase throw
                    ' ArgumentOutOfRangeException.
                    Return DirectCast(Me.List.Item(Index), Domain)
                End Get
            End Property

            Public Sub Add(ByVal Domain As Domain)
                Me.List.Add(Domain)
            End Sub

            Public Function Contains(ByVal Domain As Domain)
                Return Me.List.Contains(Domain)
            End Function

            ''' <summary>
            ''' Each call wraps the inner list in a fresh Cast(Of Domain) enumerator. Nested or
            ''' repeated For Each loops therefore keep separate positions, and enumeration throws if
            ''' a non-Domain item was placed in the list.
            ''' </summary>
            Public Function GetEnumerator() As System.Collections.Generic.IEnumerator(Of Domain) Implements System.Collections.Generic.IEnumerable(Of Domain).GetEnumerator
                Return Me.InnerList.Cast(Of Domain)().GetEnumerator()
            End Function

            Public ReadOnly Property Current() As Domain Implements System.Collections.Generic.IEnumerator(Of Domain).Current
                Get

                End Get
            End Property

            ReadOnly Property IEnumerator_Current() As Object Implements System.Collections.IEnumerator.Current
                Get

                End Get
            End Property

            Public Function MoveNext() As Boolean Implements System.Collections.IEnumerator.MoveNext

            End Function

            Public Sub Reset() Implements System.Collections.IEnumerator.Reset

            End Sub

            Private disposedValue As Boolean = False        ' To detect redundant calls

            ''' <summary>
            ''' The flag is set on the first call whatever the disposing argument is, so later calls
            ''' skip the inner block.
            ''' </summary>
            Protected Overridable Sub Dispose(ByVal disposing As Boolean)
                If Not Me.disposedValue Then
                    If disposing Then
                    End If
                End If
                Me.disposedValue = True
            End Sub

            ' This code added by Visual Basic to correctly implement the disposable pattern.
            Public Sub Dispose() Implements IDisposable.Dispose
                ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
                Dispose(True)
                GC.SuppressFinalize(Me)
            End Sub

        End Class

        Partial Public Class Forum


            'Domain Router for a specific Domain
            'And Forum Rounter for a specific Forum
            ' At this moment only one forum for a domain is allowed

            Private DataProvider As New DataProvider
            ''' <summary>
            ''' The identifiers and text fields below are filled from the first row in the main
            ''' constructor; the parameterless constructor leaves them at their defaults.
            ''' </summary>
            Private _DomainId As Integer
            Private _ForumId As Integer
            ''' <summary>
            ''' The constructor replaces this only when the
            ''' ShowCategoriesOnlyForBrowserOrSpecificLanguage column is non-null; otherwise True
            ''' stays.
            ''' </summary>
            Private _ShowCategoriesOnlyForBrowserOrSpecificLanguage As Boolean = True ' True = browser language and language of content | False= Show all content languages
            ''' <summary>
            ''' Like the field above, this keeps False when its column comes back DBNull.
            ''' </summary>
            Private _ShowCategoriesOnlyForBrowserOrSpecificLanguageCulture As Boolean = False
            Private _DefaultDomainLanguageId As String = "EN" ' if True , Select Language Or use DefultDomain Language

            Private _PathId As Integer
            Private _PathStr As String
            Private _Name As String

            Private _LogoUrl As String
            Private _Description As String
            Private _MetaTitle As String
            Private _MetaDescription As String
            Private _MetaKeywords As String
            ''' <summary>
            ''' These two stay Nothing unless passed to the constructor; they are not read from the
            ''' query row.
            ''' </summary>
            Private _LanguageId As String
            Private _CultureId As String

            Public Property DomainId() As Integer
                Set(ByVal Value As Integer)
                    Me._DomainId = Value
                End Set
                Get
                    Return Me._DomainId
                End Get
            End Property

            Public Property ForumId() As Integer
                Set(ByVal Value As Integer)
                    Me._ForumId = Value
                End Set
                Get
                    Return Me._ForumId
                End Get
            End Property

            Public Property ShowCategoriesOnlyForBrowserOrSpecificLanguage() As Boolean
                Set(ByVal Value As Boolean)
                    Me._ShowCategoriesOnlyForBrowserOrSpecificLanguage = Value
                End Set
                Get
                    Return Me._ShowCategoriesOnlyForBrowserOrSpecificLanguage
                End Get
            End Property

            Public Property ShowCategoriesOnlyForBrowserOrSpecificLanguageCulture() As Boolean
                Set(ByVal Value As Boolean)
                    Me._ShowCategoriesOnlyForBrowserOrSpecificLanguageCulture = Value
                End Set
                Get
                    Return Me._ShowCategoriesOnlyForBrowserOrSpecificLanguageCulture
                End Get
            End Property

            Public Property DefaultDomainLanguageId() As String
                Set(ByVal Value As String)
                    Me._DefaultDomainLanguageId = Value
                End Set
                Get
                    Return Me._DefaultDomainLanguageId
                End Get
            End Property

            Public Property PathId() As Integer
                Set(ByVal Value As Integer)
                    Me._PathId = Value
                End Set
                Get
                    Return Me._PathId
                End Get
            End Property

            Public Property PathStr() As String
                Set(ByVal Value As String)
                    Me._PathStr = Value
                End Set
                Get
                    Return Me._PathStr
                End Get
            End Property

            Public Property Name() As String
                Set(ByVal Value As String)
                    Me._Name = Value
                End Set
                Get
                    Return Me._Name
                End Get
            End Property

            Public Property LogoUrl() As String
                Set(ByVal Value As String)
                    Me._LogoUrl = Value
                End Set
                Get
                    Return Me._LogoUrl
                End Get
            End Property

            Public Property Description() As String
                Set(ByVal Value As String)
                    Me._Description = Value
                End Set
                Get
                    Return Me._Description
                End Get
            End Property

            Public Property MetaTitle() As String
                Set(ByVal Value As String)
                    Me._MetaTitle = Value
                End Set
                Get
                    Return Me._MetaTitle
                End Get
            End Property


            Public Property MetaDescription() As String
                Set(ByVal Value As String)
                    Me._MetaDescription = Value
                End Set
                Get
                    Return Me._MetaDescription
                End Get
            End Property

            Public Property MetaKeywords() As String
                Set(ByVal Value As String)
                    Me._MetaKeywords = Value
                End Set
                Get
                    Return Me._MetaKeywords
                End Get
            End Property

            ''' <summary>
            ''' WriteMetaTags writes this into the lang attribute of each meta tag. When it is
            ''' Nothing, the concatenation gives an empty attribute, lang=''.
            ''' </summary>
            Public Property LanguageId() As String
                Set(ByVal Value As String)
                    Me._LanguageId = Value
                End Set
                Get
                    Return Me._LanguageId
                End Get
            End Property

            Public Property CultureId() As String
                Set(ByVal Value As String)
                    Me._CultureId = Value
                End Set
                Get
                    Return Me._CultureId
                End Get
            End Property

            Public Sub New(ByVal DomainId As Integer, ByVal PathStr As String, ByVal Page As Web.UI.Page, Optional ByVal LanguageId As String = Nothing, Optional ByVal CultureId As String = Nothing)
                'Domain Router for a specific Domain
                'And Forum Rounter for a specific Forum
                ' At this moment only one forum for a domain is allowed

                Dim QueryParameters As New ArrayList
                Dim DT As DataTable
                QueryParameters.Add("@DomainId|" & DomainId & "|System.Data.SqlDbType.Int")
                QueryParameters.Add("@PathStr|" & PathStr & "|System.Data.SqlDbType.NVarChar|128")
                ' Optional values are added only when supplied, so the procedure is called with
                ' two, three or four parameters.
                If Not IsNothing(LanguageId) Then QueryParameters.Add("@LanguageId|" & LanguageId & "|System.Data.SqlDbType.NChar|2")
                If Not IsNothing(CultureId) Then QueryParameters.Add("@CultureId|" & CultureId & "|System.Data.SqlDbType.NVarChar|16")
                ' PathStr is declared as NVarChar of length 128, so longer paths are sent under
                ' that declared size.
                DT = Me.DataProvider.GetDataTable("[Forums.SelectByDomainIdByPathStr]", CommandType.StoredProcedure, QueryParameters, True)

                ' If the query returns no rows, Rows(0) throws IndexOutOfRangeException here,
                ' before any property is set. DomainId and ForumId are taken from the row, not
                ' from the arguments.
                Me.DomainId = DT.Rows(0)("DomainId")
                Me.ForumId = DT.Rows(0)("ForumId")
                ' The two flags and the default language are guarded against DBNull, so a null
                ' column keeps the field's initial value.
                If Not IsDBNull(DT.Rows(0)("ShowCategoriesOnlyForBrowserOrSpecificLanguage")) Then Me.ShowCategoriesOnlyForBrowserOrSpecificLanguage = DT.Rows(0)("ShowCategoriesOnlyForBrowserOrSpecificLanguage")
                If Not IsDBNull(DT.Rows(0)("ShowCategoriesOnlyForBrowserOrSpecificLanguageCulture")) Then Me.ShowCategoriesOnlyForBrowserOrSpecificLanguageCulture = DT.Rows(0)("ShowCategoriesOnlyForBrowserOrSpecificLanguageCulture")
                If Not IsDBNull(DT.Rows(0)("DefaultLanguageId")) Then Me.DefaultDomainLanguageId = DT.Rows(0)("DefaultLanguageId")
                ' PathId through MetaKeywords are read without a DBNull check. Each of these
                ' columns must hold a value, or the assignment to the typed property throws.
                Me.PathId = DT.Rows(0)("PathId")
                Me.PathStr = DT.Rows(0)("PathStr")
                Me.Name = DT.Rows(0)("Name")

                Me.LogoUrl = DT.Rows(0)("LogoUrl")

                Me.Description = DT.Rows(0)("Description")

                Me.MetaTitle = DT.Rows(0)("MetaTitle")
                Me.MetaDescription = DT.Rows(0)("MetaDescription")
                Me.MetaKeywords = DT.Rows(0)("MetaKeywords")
                ' Only an explicitly passed language or culture is stored. Otherwise these
                ' properties stay Nothing even though the row was loaded.
                If Not IsNothing(LanguageId) Then Me.LanguageId = LanguageId
                If Not IsNothing(CultureId) Then Me.CultureId = CultureId

                ' Adding the copyright notice if not added
                Dim Copyright As HtmlControls.HtmlGenericControl = Page.FindControl("GarmeRix.Forum.Copyright")
                If IsNothing(Copyright) Then
                    Dim DivCopyright As New System.Web.UI.HtmlControls.HtmlGenericControl("div")
                    DivCopyright.Style.Add("text-align", "center")
                    DivCopyright.Style.Add("font-size", "11px")
                    DivCopyright.ID = "GarmeRix.Forum.Copyright"
                    ' An explicit LanguageId is matched exactly as given. For example, "es" does
                    ' not match "ES" and falls to Case Else, the English text.
                    If Not IsNothing(LanguageId) Then ' translate
                        Select Case LanguageId
                            Case "ES"
                                DivCopyright.InnerHtml = "<br/><a href='http://forum.codeplex.com/'>Código de Foro ASP.NET</a> proporcionado por <a href='http://www.devtools.example/'>GarmeRix</a> developer tools<br/><br/>"
                            Case "EN"
                                DivCopyright.InnerHtml = "<br/><a href='http://forum.codeplex.com/'>ASP.Net Forum sotware</a> Powered by <a href='http://www.devtools.example/'>GarmeRix</a> developer tools<br/><br/>"
                            Case Else
                                DivCopyright.InnerHtml = "<br/><a href='http://forum.codeplex.com/'>ASP.Net Forum sotware</a> Powered by <a href='http://www.devtools.example/'>GarmeRix</a> developer tools<br/><br/>"
                        End Select
                    Else
                        ' The default language is upper-cased before matching. A stored "es" with
                        ' no LanguageId argument therefore becomes "ES" and selects the Spanish
                        ' text.
                        Select Case Me.DefaultDomainLanguageId.ToString.ToUpper
                            Case "ES"
                                DivCopyright.InnerHtml = "<br/><a href='http://forum.codeplex.com/'>Código de Foro ASP.NET</a> proporcionado por <a href='http://www.devtools.example/'>GarmeRix</a> developer tools<br/><br/>"
                            Case "EN"
                                DivCopyright.InnerHtml = "<br/><a href='http://forum.codeplex.com/'>ASP.Net Forum sotware</a> Powered by <a href='http://www.devtools.example/'>GarmeRix</a> developer tools<br/><br/>"
                            Case "IT"
                                ' translate
                            Case "FR"
                                ' translate
                            Case Else
                                DivCopyright.InnerHtml = "<br/><a href='http://forum.codeplex.com/'>ASP.Net Forum sotware</a> Powered by <a href='http://www.devtools.example/'>GarmeRix</a> developer tools<br/><br/>"
                        End Select
                    End If

                    ' Inserts the div just before the page's last top-level control. With three
                    ' controls it goes at index 2, after the second control. A page with no
                    ' controls gives index -1, and AddAt throws.
                    Page.Controls.AddAt(Page.Controls.Count - 1, DivCopyright)
                End If

            End Sub

            ''' <summary>
            ''' Runs no query, so the integer properties are 0, the flags and
            ''' DefaultDomainLanguageId hold their field defaults, and the strings are Nothing.
            ''' GetAvailableLanguagesCulturesWithNativeName still works on such an instance because
            ''' it uses only DataProvider and its argument.
            ''' </summary>
            Public Sub New()
                ' Dummy constructor for Page Constructor secuence 
            End Sub

            ''' <summary>
            ''' The parameter _ForumId shadows the field of the same name, so the query uses the
            ''' argument, not this instance's ForumId.
            ''' </summary>
            Public Function GetAvailableLanguagesCulturesWithNativeName(ByVal _ForumId As Integer) As List(Of ListItem)

                ' SelectAvailable Languages Culture of atached to this forum
                Dim QueryParameters As New ArrayList
                Dim DT As DataTable
                QueryParameters.Add("@ForumId|" & _ForumId & "|System.Data.SqlDbType.Int")
                DT = Me.DataProvider.GetDataTable("[Forums.GetAvailableLanguagesCultures]", CommandType.StoredProcedure, QueryParameters, True)

                Dim LanguagesCultures As New List(Of ListItem)
                For Each dr As DataRow In DT.Rows
                    ' LanguageId must be a culture name that CultureInfo accepts, or construction
                    ' throws CultureNotFoundException and the whole call fails.
                    Dim _CultureInfo As New Globalization.CultureInfo(CStr(dr("LanguageId")))
                    ' Text is the native language name and the language id joined by a pipe, and
                    ' Value is the CultureId. For example, LanguageId "es" gives the text
                    ' "español|es".
                    LanguagesCultures.Add(New ListItem(_CultureInfo.NativeName & "|" & dr("LanguageId"), dr("CultureId")))
                Next

                ' The list follows the row order of the procedure and is empty when the forum has
                ' no rows.
                Return LanguagesCultures

            End Function

            ''' <summary>
            ''' Call after the loading constructor has filled the meta properties. Page.Header is
            ''' Nothing when the page has no server-side head, and the first access to it then
            ''' throws.
            ''' </summary>
            Public Sub WriteMetaTags(ByVal Page As Web.UI.Page)
                ' The page title is overwritten only when MetaTitle is not Nothing; otherwise the
                ' page keeps its own title.
                If Not IsNothing(Me.MetaTitle) Then Page.Header.Title = Me.MetaTitle
                Dim Metas As New System.Web.UI.WebControls.Literal
                If Not IsNothing(Me.MetaDescription) Then
                    ' Single quotes are removed because the content attribute is delimited by
                    ' single quotes. For example, "Bob's forum" is written as "Bobs forum".
                    Metas.Text &= "<meta name='description' lang='" & Me.LanguageId & "' content='" & Me.MetaDescription.Replace("'", "") & "'/>"
                End If
                If Not IsNothing(Me.MetaKeywords) Then
                    Metas.Text &= "<meta name='keywords' lang='" & Me.LanguageId & "' content='" & Me.MetaKeywords.Replace("'", "") & "'/>"
                End If

                ' The literal is added even when both meta values are Nothing; it then renders no
                ' text.
                Page.Header.Controls.Add(Metas)
            End Sub

            Partial Public Class Category

                ''' <summary>
                ''' Plain storage for one category's identity, counts and moderator data; nothing in
                ''' this class fills it.
                ''' </summary>
                Private _DomainId As Integer
                Private _ForumId As Integer
                Private _CategoryId As Integer
                Private _ParentCategoryId As Integer
                Private _Name As String
                Private _OrderInt As Integer
                ''' <summary>
                ''' Neither list is created here, so both are Nothing until a caller assigns one.
                ''' </summary>
                Private _HaveWritePermissionsUserTypes As List(Of ListItem)
                Private _ListModeratorsIds As List(Of ListItem)
                Private _Sort As String
                Private _PictureUrl As String
                Private _Description As String
                Private _Level As Integer
                Private _CategoryChilds As Integer
                Private _ThreadsNr As Integer
                Private _PostsUniques As Integer
                Private _PostsPerLanguages As Integer
                Private _PostsPerLanguagesAndCultures As Integer
                Private _ThreadsPerCurrentLanguageCulture As Integer
                Private _PostsPerCurrentLanguageCulture As Integer
                Private _PostsTotals As Integer
                ''' <summary>
                ''' The moderator names and ids are held as single strings, separate from the
                ''' ListModeratorsIds list.
                ''' </summary>
                Private _Moderators As String
                Private _ModeratorsIds As String
                Private _ModeratorsPerLanguage As String
                Private _ModeratorsPerLanguageIds As String
                Private _AllowAnonymousPosts As Boolean
                Private _AllowAnonymousThreads As Boolean
                Private _UseVirtualUrls As Boolean

                Private _MetaTitle As String
                Private _MetaDescription As String
                Private _MetaKeywords As String
                Private _LanguageId As String
                Private _CultureId As String

                Public Property DomainId() As Integer
                    Set(ByVal Value As Integer)
                        Me._DomainId = Value
                    End Set
                    Get
                        Return Me._DomainId
                    End Get
                End Property

                Public Property ForumId() As Integer
                    Set(ByVal Value As Integer)
                        Me._ForumId = Value
                    End Set
                    Get
                        Return Me._ForumId
                    End Get
                End Property

                Public Property CategoryId() As Integer
                    Set(ByVal Value As Integer)
                        Me._CategoryId = Value
                    End Set
                    Get
                        Return Me._CategoryId
                    End Get
                End Property

                Public Property ParentCategoryId() As Integer
                    Set(ByVal Value As Integer)
                        Me._ParentCategoryId = Value
                    End Set
                    Get
                        Return Me._ParentCategoryId
                    End Get
                End Property

                Public Property Name() As String
                    Set(ByVal Value As String)
                        Me._Name = Value
                    End Set

                    Get
                        Return Me._Name
                    End Get
                End Property

                Public Property OrderInt() As Integer
                    Set(ByVal Value As Integer)
                        Me._OrderInt = Value
                    End Set
                    Get
                        Return Me._OrderInt
                    End Get
                End Property

                ''' <summary>
                ''' The getter returns the stored list reference itself, so a caller that changes
                ''' the returned list changes this category's list.
                ''' </summary>
                Public Property HaveWritePermissionsUserTypes() As List(Of ListItem)
                    Set(ByVal Value As List(Of ListItem))
                        Me._HaveWritePermissionsUserTypes = Value
                    End Set
                    Get
                        Return Me._HaveWritePermissionsUserTypes
                    End Get
                End Property

                ''' <summary>
                ''' Like HaveWritePermissionsUserTypes, this shares the caller's list reference
                ''' rather than keeping a separate list.
                ''' </summary>
                Public Property ListModeratorsIds() As List(Of ListItem)
                    Set(ByVal Value As List(Of ListItem))
                        Me._ListModeratorsIds = Value
                    End Set
                    Get
                        Return Me._ListModeratorsIds
                    End Get
                End Property

                Public Property Sort() As String
                    Set(ByVal Value As String)
                        Me._Sort = Value
                    End Set
                    Get
                        Return Me._Sort
                    End Get
                End Property

                Public Property PictureUrl() As String
                    Set(ByVal Value As String)
                        Me._PictureUrl = Value
                    End Set
                    Get
                        Return Me._PictureUrl
                    End Get
                End Property

                Public Property Description() As String
                    Set(ByVal Value As String)
                        Me._Description = Value
                    End Set
                    Get
                        Return Me._Description
                    End Get
                End Property

                ''' <summary>
                ''' Level and CategoryChilds are stored exactly as assigned; no code here computes
                ''' them or checks them against ParentCategoryId.
                ''' </summary>
                Public Property Level() As Integer
                    Set(ByVal Value As Integer)
                        Me._Level = Value
                    End Set
                    Get
                        Return Me._Level
                    End Get
                End Property

                Public Property CategoryChilds() As Integer
                    Set(ByVal Value As Integer)
                        Me._CategoryChilds = Value
                    End Set
                    Get
                        Return Me._CategoryChilds
                    End Get
                End Property

                ''' <summary>
                ''' The thread and post counters are independent integers, with no totals derived or
                ''' kept consistent between them.
                ''' </summary>
                Public Property ThreadsNr() As Integer
                    Set(ByVal Value As Integer)
                        Me._ThreadsNr = Value
                    End Set
                    Get
                        Return Me._ThreadsNr
                    End Get
                End Property

                Public Property PostsUniques() As Integer
                    Set(ByVal Value As Integer)
                        Me._PostsUniques = Value
                    End Set
                    Get
                        Return Me._PostsUniques
                    End Get
                End Property

                Public Property PostsPerLanguages() As Integer
                    Set(ByVal Value As Integer)
                        Me._PostsPerLanguages = Value
                    End Set
                    Get
                        Return Me._PostsPerLanguages
                    End Get
                End Property

                Public Property PostsPerLanguagesAndCultures() As Integer
                    Set(ByVal Value As Integer)
                        Me._PostsPerLanguagesAndCultures = Value
                    End Set
                    Get
                        Return Me._PostsPerLanguagesAndCultures
                    End Get
                End Property

                Public Property ThreadsPerCurrentLanguageCulture() As Integer
                    Set(ByVal Value As Integer)
                        Me._ThreadsPerCurrentLanguageCulture = Value
                    End Set
                    Get
                        Return Me._ThreadsPerCurrentLanguageCulture
                    End Get
                End Property

                Public Property PostsPerCurrentLanguageCulture() As Integer
                    Set(ByVal Value As Integer)
                        Me._PostsPerCurrentLanguageCulture = Value
                    End Set
                    Get
                        Return Me._PostsPerCurrentLanguageCulture
                    End Get
                End Property

                Public Property PostsTotals() As Integer
                    Set(ByVal Value As Integer)
                        Me._PostsTotals = Value
                    End Set
                    Get
                        Return Me._PostsTotals
                    End Get
                End Property

                Public Property Moderators() As String
                    Set(ByVal Value As String)
                        Me._Moderators = Value
                    End Set
                    Get
                        Return Me._Moderators
                    End Get
                End Property

                Public Property ModeratorsIds() As String
                    Set(ByVal Value As String)
                        Me._ModeratorsIds = Value
                    End Set
                    Get
                        Return Me._ModeratorsIds
                    End Get
                End Property

                Public Property ModeratorsPerLanguage() As String
                    Set(ByVal Value As String)
                        Me._ModeratorsPerLanguage = Value
                    End Set
                    Get
                        Return Me._ModeratorsPerLanguage
                    End Get
                End Property

                Public Property ModeratorsPerLanguageIds() As String
                    Set(ByVal Value As String)
                        Me._ModeratorsPerLanguageIds = Value
                    End Set
                    Get
                        Return Me._ModeratorsPerLanguageIds
                    End Get
                End Property


                ''' <summary>
                ''' Set only by callers; this property stays False until one assigns it.
                ''' </summary>
                Public Property AllowAnonymousPosts() As Boolean
                    Set(ByVal Value As Boolean)
                        Me._AllowAnonymousPosts = Value
                    End Set
                    Get
                        Return Me._AllowAnonymousPosts
                    End Get
                End Property


            End Class
        End Class
    End Class
End Class
