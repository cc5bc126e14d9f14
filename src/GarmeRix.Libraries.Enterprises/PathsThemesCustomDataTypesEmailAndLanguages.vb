' Defines data holders and database-loaded collections for paths, themes, custom data types and
' languages, plus an HTML email sender and a builder for a "last pages" HTML snippet. Each
' collection inherits CollectionBase and fills itself in its constructor. It calls a stored
' procedure through DataProvider.GetDataTable with parameters written as
' "name|value|SqlDbType[|size]" strings, then maps each row into a typed object, putting 0 or
' Nothing in place of DBNull for selected columns. Nested types inherit from their outer types
' (Path.Language from Path, CustomDataType.Value from CustomDataType, Value.Language from Value),
' so each level adds its own fields and hands the rest to MyBase.New. Render's LoadLastPages works
' through the QueryParameters list, DT table and DataProvider that belong to its instance.
Imports GarmeRix.Libraries.DataProviders

Partial Public Class Enterprise

	Partial Public Class Domain

		Partial Public Class Page

			Partial Public Class Render

				''' <summary>
				''' Builds one HTML block from rows of the Pages.SelectForControlLastPages
				''' procedure. Order chooses pages, posts or both, and SubItems and MaxItems pass
				''' straight to the procedure. MaxItems and Order must not be Nothing, because
				''' Equals and Length are called on them directly. The result is Nothing when no row
				''' comes back.
				''' </summary>
				Public Function LoadLastPages(ByVal MaxItems As String, ByVal Order As String, ByVal SubItems As Boolean, ByVal DomainId As String, ByVal PathId As String, ByVal LanguageId As String, ByVal CultureId As String) As String

					Dim R As DataRow
					Dim LastPagesHtml As String = Nothing

					' An empty MaxItems falls back to five items. Any other text is passed on
					' unchecked and must convert to the Int parameter.
					If MaxItems.Equals("") Then MaxItems = "5"

					Dim Pages As Boolean = False
					Dim Posts As Boolean = False


					' Any two-character Order turns on both kinds, whatever its letters: "bw" and
					' "zz" both fetch pages and posts. Otherwise the checks ignore case, so "B"
					' fetches posts only, "w" fetches pages only, and "x" or "" fetches neither.
					If Order.Length = 2 Then

						Pages = True
						Posts = True

					Else

						If Order.ToLower.Contains("b") Then Posts = True
						If Order.ToLower.Contains("w") Then Pages = True

					End If

					' QueryParameters belongs to the instance, so clearing it drops entries left
					' by an earlier call before this call adds its own.
					QueryParameters.Clear()

					' Each entry is one string holding the parameter name, its value, the
					' SqlDbType name and an optional size, separated by "|".
					QueryParameters.Add("@DomainId|" & DomainId & "|System.Data.SqlDbType.Int")
					QueryParameters.Add("@PathId|" & PathId & "|System.Data.SqlDbType.Int")
					QueryParameters.Add("@LanguageId|" & LanguageId & "|System.Data.SqlDbType.NChar|2")
					QueryParameters.Add("@CultureId|" & CultureId & "|System.Data.SqlDbType.NVarChar|16")

					' Concatenating a Boolean writes "True" or "False" into the parameter string
					' for the Bit parameters.
					QueryParameters.Add("@GetPages|" & Pages & "|System.Data.SqlDbType.Bit")
					QueryParameters.Add("@GetPosts|" & Posts & "|System.Data.SqlDbType.Bit")
					QueryParameters.Add("@SubItems|" & SubItems & "|System.Data.SqlDbType.Bit")
					QueryParameters.Add("@MaxItems|" & MaxItems & "|System.Data.SqlDbType.Int")

					' The table is kept in Me.DT, so it stays on the instance after the function
					' returns.
					Me.DT = Me.DataProvider.GetDataTable("[Pages.SelectForControlLastPages]", CommandType.StoredProcedure, Me.QueryParameters, True)
					' LastPagesHtml starts as Nothing, so a result with no rows returns Nothing rather
					' than an empty string.
					For Each R In Me.DT.Rows
						LastPagesHtml &= "<a href='http://" & R("Link") & "'>" & R("Name") & "</a><hr/>" & R("Code") & "<br/><br/>"
					Next

					Return LastPagesHtml

				End Function

			End Class

		End Class

		Public Class PageCollection

			Public Sub New(ByVal PageId As Integer)

			End Sub

		End Class

		''' <summary>
		''' Holds one path of a domain: its ids, parent path, name and theme. Its constructor leaves
		''' ForumName as Nothing; only the longer Path.Language constructor sets it.
		''' </summary>
		Public Class Path

			Private _DomainId As Integer
			Public Property DomainId() As Integer
				Get
					Return Me._DomainId
				End Get
				Set(ByVal value As Integer)
					Me._DomainId = value
				End Set
			End Property

			Private _PathId As Integer
			Public Property PathId() As Integer
				Get
					Return Me._PathId
				End Get
				Set(ByVal value As Integer)
					Me._PathId = value
				End Set
			End Property

			Private _ParentPath As Integer
			Public Property ParentPath() As Integer
				Get
					Return Me._ParentPath
				End Get
				Set(ByVal value As Integer)
					Me._ParentPath = value
				End Set
			End Property

			Private _Name As String
			Public Property Name() As String
				Get
					Return Me._Name
				End Get
				Set(ByVal value As String)
					Me._Name = value
				End Set
			End Property

			Private _ThemeId As Integer
			Public Property ThemeId() As Integer
				Get
					Return Me._ThemeId
				End Get
				Set(ByVal value As Integer)
					Me._ThemeId = value
				End Set
			End Property

			Private _ForumName As String
			Public Property ForumName() As String
				Get
					Return Me._ForumName
				End Get
				Set(ByVal value As String)
					Me._ForumName = value
				End Set
			End Property


			Public Sub New(ByVal DomainId As Integer, ByVal PathId As Integer, ByVal ParentPathId As Integer, ByVal Name As String, ByVal ThemeId As Integer)
				Me.DomainId = DomainId
				Me.PathId = PathId
				Me.ParentPath = ParentPathId
				Me.Name = Name
				Me.ThemeId = ThemeId
			End Sub

			''' <summary>
			''' Adds language- and culture-specific data to a path. The two constructors are
			''' identical except that the second also stores ForumName.
			''' </summary>
			Public Class Language
				Inherits Enterprise.Domain.Path

				Private _LanguageId As String
				Public Property LanguageId() As String
					Get
						Return Me._LanguageId
					End Get
					Set(ByVal value As String)
						Me._LanguageId = value
					End Set
				End Property

				Private _CultureId As String
				Public Property CultureId() As String
					Get
						Return Me._CultureId
					End Get
					Set(ByVal value As String)
						Me._CultureId = value
					End Set
				End Property

				Private _CultureOrder As Integer
				Public Property CultureOrder() As Integer
					Get
						Return Me._CultureOrder
					End Get
					Set(ByVal value As Integer)
						Me._CultureOrder = value
					End Set
				End Property

				Private _NameTranslated As String
				Public Property NameTranslated() As String
					Get
						Return Me._NameTranslated
					End Get
					Set(ByVal value As String)
						Me._NameTranslated = value
					End Set
				End Property

				Private _Path As String
				Public Property Path() As String
					Get
						Return Me._Path
					End Get
					Set(ByVal value As String)
						Me._Path = value
					End Set
				End Property

				Private _CssId As Integer
				Public Property CssId() As Integer
					Get
						Return Me._CssId
					End Get
					Set(ByVal value As Integer)
						Me._CssId = value
					End Set
				End Property

				Public Sub New(ByVal DomainId As Integer, ByVal PathId As Integer, ByVal ParentPathId As Integer, ByVal Name As String, ByVal ThemeId As Integer, ByVal LanguageId As String, ByVal CultureId As String, ByVal CultureOrder As Integer, ByVal NameTranslated As String, ByVal Path As String, ByVal CssId As Integer)

					MyBase.New(DomainId, PathId, ParentPathId, Name, ThemeId)

					Me.LanguageId = LanguageId
					Me.CultureId = CultureId
					Me.CultureOrder = CultureOrder
					Me.NameTranslated = NameTranslated
					Me.Path = Path
					Me.CssId = CssId

				End Sub

				''' <summary>
				''' Used by the Paths.Languages loaders whose procedures return a ForumName column.
				''' </summary>
				Public Sub New(ByVal DomainId As Integer, ByVal PathId As Integer, ByVal ParentPathId As Integer, ByVal Name As String, ByVal ThemeId As Integer, ByVal LanguageId As String, ByVal CultureId As String, ByVal CultureOrder As Integer, ByVal NameTranslated As String, ByVal Path As String, ByVal CssId As Integer, ByVal ForumName As String)

					MyBase.New(DomainId, PathId, ParentPathId, Name, ThemeId)

					Me.LanguageId = LanguageId
					Me.CultureId = CultureId
					Me.CultureOrder = CultureOrder
					Me.NameTranslated = NameTranslated
					Me.Path = Path
					Me.CssId = CssId
					Me.ForumName = ForumName

				End Sub

			End Class

		End Class

		Public Class Paths

			''' <summary>
			''' Typed collection of Path.Language loaded from the database. Each of its three
			''' constructors runs a different stored procedure.
			''' </summary>
			Public Class Languages
				Inherits CollectionBase

				Private DataProvider As New DataProvider

				Public Sub Add(ByVal Language As Path.Language)
					MyBase.List.Add(Language)
				End Sub
				Default Public ReadOnly Property Item(ByVal Index As Integer) As Path.Language
					Get
						Return CType(MyBase.List.Item(Index), Path.Language)
					End Get
				End Property

				''' <summary>
				''' No return type is declared, so the Boolean comes back as Object. Matching uses
				''' Equals, and Path.Language does not override it.
				''' </summary>
				Public Function Contains(ByVal Language As Path.Language)
					Return MyBase.List.Contains(Language)
				End Function

				''' <summary>
				''' Loads the paths and languages linked to one forum. It uses the eleven-argument
				''' constructor, so ForumName stays Nothing on these items.
				''' </summary>
				Public Sub New(ByVal ForumId As Integer)
					Dim R As DataRow
					Dim L As Path.Language
					Dim Parameters As New ArrayList
					Parameters.Add("@ForumId|" & ForumId & "|System.Data.SqlDbType.Int")
					Dim DT As DataTable = Me.DataProvider.GetDataTable("[Forums.SelectPathsLanguages]", CommandType.StoredProcedure, Parameters, True)
					For Each R In DT.Rows
						' Only ParentPathId, ThemeId and CssId are checked for DBNull and turned
						' into 0; every other column is converted as it stands.
						L = New Path.Language(R("DomainId"), R("PathId"), IIf(IsDBNull(R("ParentPathId")), 0, R("ParentPathId")), R("Name"), IIf(IsDBNull(R("ThemeId")), 0, R("ThemeId")), R("LanguageId"), R("CultureId"), R("CultureOrder"), R("NameTranslated"), R("Path"), IIf(IsDBNull(R("CssId")), 0, R("CssId")))
						Me.Add(L)
					Next
				End Sub


				''' <summary>
				''' Sends both the domain and forum ids, and maps the ForumName column as well,
				''' through the twelve-argument constructor.
				''' </summary>
				Public Sub New(ByVal DomainId As Integer, ByVal ForumId As Integer)

					Dim R As DataRow
					Dim L As Path.Language
					Dim Parameters As New ArrayList
					Parameters.Add("@DomainId|" & DomainId & "|System.Data.SqlDbType.Int")
					Parameters.Add("@ForumId|" & ForumId & "|System.Data.SqlDbType.Int")
					Dim DT As DataTable = Me.DataProvider.GetDataTable("[Forums.SelectPathsLanguagesPerDomainMinusPathsPerForum]", CommandType.StoredProcedure, Parameters, True)
					For Each R In DT.Rows
						L = New Path.Language(R("DomainId"), R("PathId"), IIf(IsDBNull(R("ParentPathId")), 0, R("ParentPathId")), R("Name"), IIf(IsDBNull(R("ThemeId")), 0, R("ThemeId")), R("LanguageId"), R("CultureId"), R("CultureOrder"), R("NameTranslated"), R("Path"), IIf(IsDBNull(R("CssId")), 0, R("CssId")), R("ForumName"))
						Me.Add(L)
					Next

				End Sub

				''' <summary>
				''' The String second argument tells this overload apart from New(DomainId,
				''' ForumId). Only DomainId goes to the procedure.
				''' </summary>
				Public Sub New(ByVal DomainId As Integer, ByVal None As String)

					Dim R As DataRow
					Dim L As Path.Language
					Dim Parameters As New ArrayList
					Parameters.Add("@DomainId|" & DomainId & "|System.Data.SqlDbType.Int")
					Dim DT As DataTable = Me.DataProvider.GetDataTable("[Forums.SelectPathsLanguagesPerDomain]", CommandType.StoredProcedure, Parameters, True)
					For Each R In DT.Rows
						L = New Path.Language(R("DomainId"), R("PathId"), IIf(IsDBNull(R("ParentPathId")), 0, R("ParentPathId")), R("Name"), IIf(IsDBNull(R("ThemeId")), 0, R("ThemeId")), R("LanguageId"), R("CultureId"), R("CultureOrder"), R("NameTranslated"), R("Path"), IIf(IsDBNull(R("CssId")), 0, R("CssId")), R("ForumName"))
						Me.Add(L)
					Next

				End Sub
			End Class

		End Class

		Public Class Theme

			Private _DomainId As Integer
			Private _ThemeId As Integer
			Private _Theme As String

			Private _ImageUrl As String

			Public Sub New()

			End Sub


			''' <summary>
			''' Loads one theme's language-specific markup when constructed and fills in the domain
			''' title placeholders.
			''' </summary>
			Public Class Language
				Inherits Enterprise.Domain.Theme

				Private DataProvider As New DataProvider

				Private _LanguageId As String
				Public Property LanguageId() As String
					Get
						Return Me._LanguageId
					End Get
					Set(ByVal value As String)
						Me._LanguageId = value
					End Set
				End Property

				Private _CultureId As String
				Public Property CultureId() As String
					Get
						Return Me._CultureId
					End Get
					Set(ByVal value As String)
						Me._CultureId = value
					End Set
				End Property

				Private _Code As String
				Public Property Code() As String
					Get
						Return Me._Code
					End Get
					Set(ByVal value As String)
						Me._Code = value
					End Set
				End Property


				''' <summary>
				''' Reads only the first row, so the procedure must return at least one row; an
				''' empty table throws IndexOutOfRangeException at Rows(0).
				''' </summary>
				Public Sub New(ByVal _DomainId As Integer, ByVal _PathId As Integer, ByVal _LanguageId As String, ByVal _CultureId As String)

					Dim Parameters As New ArrayList
					Parameters.Add("@DomainId|" & _DomainId & "|System.Data.SqlDbType.Int")
					Parameters.Add("@PathId|" & _PathId & "|System.Data.SqlDbType.Int")
					Parameters.Add("@LanguageId|" & _LanguageId & "|System.Data.SqlDbType.NChar|2")
					Parameters.Add("@CultureId|" & _CultureId & "|System.Data.SqlDbType.NVarChar|16")

					Dim DT As DataTable = Me.DataProvider.GetDataTable("[Paths.SelectThemeLanguage]", CommandType.StoredProcedure, Parameters, True)

					Me.LanguageId = DT.Rows(0)("LanguageId")
					Me.CultureId = DT.Rows(0)("CultureId")
					Me.Code = DT.Rows(0)("Code")
					' Placeholders become the domain's Title and SubTitle, or an empty string when
					' the column is DBNull. For example, "<h1>[Domain.Title]</h1>" with Title
					' "News" becomes "<h1>News</h1>".
					Me.Code = Me.Code.Replace("[Domain.Title]", IIf(Not IsDBNull(DT.Rows(0)("Title")), DT.Rows(0)("Title"), ""))
					Me.Code = Me.Code.Replace("[Domain.SubTitle]", IIf(Not IsDBNull(DT.Rows(0)("SubTitle")), DT.Rows(0)("SubTitle"), ""))
				End Sub


			End Class

		End Class

		''' <summary>
		''' The constructor creates the _HTML object, but its Container, and that container's Main,
		''' stay Nothing until they are assigned.
		''' </summary>
		Public Class Newsletter

			Private __HTML As Newsletter._HTML
			Public Property HTML() As Newsletter._HTML
				Get
					Return Me.__HTML
				End Get
				Set(ByVal value As Newsletter._HTML)
					Me.__HTML = value
				End Set
			End Property

			Public Sub New()
				Me.HTML = New _HTML
			End Sub

			Public Class _HTML

				Private __Container As _Container
				Public Property Container() As _Container
					Get
						Return Me.__Container
					End Get
					Set(ByVal value As _Container)
						Me.__Container = value
					End Set
				End Property

				Public Sub New()

				End Sub

				Public Class _Container

					Private __Main As _Main
					Public Property Main() As _Main
						Get
							Return Me.__Main
						End Get
						Set(ByVal value As _Main)
							Me.__Main = value
						End Set
					End Property

					Public Sub New()

					End Sub

					''' <summary>
					''' Derives from the ASP.NET Panel control, so Main can hold child web controls.
					''' </summary>
					Public Class _Main
						Inherits System.Web.UI.WebControls.Panel

						Public Sub New()


						End Sub
					End Class
				End Class

			End Class

		End Class

	End Class

	''' <summary>
	''' Names one custom data type by id. Value and Value.Language inherit from it, so each value
	''' carries its type's id and name.
	''' </summary>
	Public Class CustomDataType

		Private _CustomDataTypeId As Integer
		Public Property CustomDataTypeId() As Integer
			Get
				Return Me._CustomDataTypeId
			End Get
			Set(ByVal value As Integer)
				Me._CustomDataTypeId = value
			End Set
		End Property

		Private _CustomDataType As String
		Public Property CustomDataType() As String
			Get
				Return Me._CustomDataType
			End Get
			Set(ByVal value As String)
				Me._CustomDataType = value
			End Set
		End Property

		Public Sub New(ByVal CustomDataTypeId As Integer, ByVal CustomDataType As String)
			Me.CustomDataTypeId = CustomDataTypeId
			Me.CustomDataType = CustomDataType
		End Sub

		Public Class Value
			Inherits Enterprise.CustomDataType

			Private _ValueId As Integer
			Public Property ValueId() As Integer
				Get
					Return Me._ValueId
				End Get
				Set(ByVal value As Integer)
					Me._ValueId = value
				End Set
			End Property

			Private _Valuee As String
			Public Property Valuee() As String
				Get
					Return Me._Valuee
				End Get
				Set(ByVal value As String)
					Me._Valuee = value
				End Set
			End Property

			''' <summary>
			''' CustomDataType is optional, so a value built without it has a Nothing type name.
			''' </summary>
			Public Sub New(ByVal CustomDataTypeId As Integer, ByVal ValueId As Integer, ByVal Valuee As String, Optional ByVal CustomDataType As String = Nothing)
				MyBase.New(CustomDataTypeId, CustomDataType)
				Me.ValueId = ValueId
				Me.Valuee = Valuee
			End Sub

			Public Class Language
				Inherits Enterprise.CustomDataType.Value

				Private _LanguageId As String
				Public Property LanguageId() As String
					Get
						Return Me._LanguageId
					End Get
					Set(ByVal value As String)
						Me._LanguageId = value
					End Set
				End Property

				Private _CultureId As String
				Public Property CultureId() As String
					Get
						Return Me._CultureId
					End Get
					Set(ByVal value As String)
						Me._CultureId = value
					End Set
				End Property

				Public Sub New(ByVal CustomDataTypeId As Integer, ByVal ValueId As Integer, ByVal Value As String, Optional ByVal CustomDataType As String = Nothing, Optional ByVal LanguageId As String = Nothing, Optional ByVal CultureId As String = Nothing)
					MyBase.New(CustomDataTypeId, ValueId, Value, CustomDataType)
					Me.LanguageId = LanguageId
					Me.CultureId = CultureId
				End Sub

			End Class

		End Class

		Public Class Values

			Public Class Languages
				Inherits CollectionBase

				Private DataProvider As New DataProvider

				Public Sub Add(ByVal Language As CustomDataType.Value.Language)
					MyBase.List.Add(Language)
				End Sub
				Default Public ReadOnly Property Item(ByVal Index As Integer) As CustomDataType.Value.Language
					Get
						Return CType(MyBase.List.Item(Index), CustomDataType.Value.Language)
					End Get
				End Property

				Public Function Contains(ByVal Language As CustomDataType.Value.Language)
					Return MyBase.List.Contains(Language)
				End Function


				Public Sub New(ByVal CustomDataTypeId As Integer, Optional ByVal LanguageId As String = Nothing, Optional ByVal CultureId As String = Nothing)

					Dim R As DataRow
					Dim Language As CustomDataType.Value.Language
					Dim Parameters As New ArrayList
					Parameters.Add("@CustomDataTypeId|" & CustomDataTypeId & "|System.Data.SqlDbType.Int")
					' A Nothing or empty filter is left out entirely, not sent as an empty
					' parameter.
					If Not (LanguageId Is Nothing OrElse LanguageId.Equals("")) Then
						Parameters.Add("@LanguageId|" & LanguageId & "|System.Data.SqlDbType.NChar|2")
					End If
					If Not (CultureId Is Nothing OrElse CultureId.Equals("")) Then
						Parameters.Add("@CultureId|" & CultureId & "|System.Data.SqlDbType.NVarChar|16")
					End If
					Dim DT As DataTable = Me.DataProvider.GetDataTable("[Enterprises.CustomDataTypes.Values.Select]", CommandType.StoredProcedure, Parameters, True)

					For Each R In DT.Rows
						' The type id, LanguageId and CultureId come from the arguments, not from
						' the row. Without filters, these items get Nothing for language and
						' culture.
						Language = New CustomDataType.Value.Language(CustomDataTypeId, R("ValueId"), R("Value"), R("CustomDataTypeName"), LanguageId, CultureId)
						Me.Add(Language)
					Next

				End Sub
			End Class

		End Class

	End Class

	Public Class CustomDataTypes


	End Class

End Class

Public Class Email

	''' <summary>
	''' Sends one HTML email to every address in TOs and returns True once SmtpClient.Send
	''' completes. A failed send raises an exception and does not return False.
	''' </summary>
	Public Function Send(ByVal SmtpCredentials As System.Net.NetworkCredential, ByVal FROM As System.Net.Mail.MailAddress, ByVal TOs As System.Net.Mail.MailAddressCollection, ByVal Subject As String, ByVal Body As String, Optional ByVal DeliveryMethod As System.Net.Mail.SmtpDeliveryMethod = Net.Mail.SmtpDeliveryMethod.Network, Optional ByVal SmtpHost As String = Nothing) As Boolean

		' A SmtpClient created with no arguments takes its host and port from the
		' application's mail settings. Those settings apply when SmtpHost is Nothing.
		' Both the client and the message are disposed when Send returns or throws.
		Using SmtpClient As New System.Net.Mail.SmtpClient
			SmtpClient.Credentials = SmtpCredentials
			SmtpClient.DeliveryMethod = DeliveryMethod
			If Not SmtpHost Is Nothing Then SmtpClient.Host = SmtpHost

			Using MailMessage As New System.Net.Mail.MailMessage
				MailMessage.From = FROM
				Dim MailAddress As System.Net.Mail.MailAddress
				' Recipients are added by their Address string only, so any display names in TOs
				' are not carried into the message.
				For Each MailAddress In TOs
					MailMessage.To.Add(MailAddress.Address)
				Next
				MailMessage.Subject = Subject
				' The body is always sent as HTML, so plain text must already be escaped or
				' formatted by the caller.
				MailMessage.IsBodyHtml = True
				MailMessage.Body = Body

				SmtpClient.Send(MailMessage)
				Return True
			End Using
		End Using

	End Function

End Class

Friend Class NamespaceDoc

End Class

''' <summary>
''' Holds a language id, the id of the language its name is translated into, and that name.
''' </summary>
Public Class Language

	Private _LanguageId As String
	Public Property LanguageId() As String
		Get
			Return Me._LanguageId
		End Get
		Set(ByVal value As String)
			Me._LanguageId = value
		End Set
	End Property

	Private _LanguageIdAsTranslatedTo As String
	Public Property LanguageIdAsTranslatedTo() As String
		Get
			Return Me._LanguageIdAsTranslatedTo
		End Get
		Set(ByVal value As String)
			Me._LanguageIdAsTranslatedTo = value
		End Set
	End Property

	Private _Language As String
	Public Property Language() As String
		Get
			Return Me._Language
		End Get
		Set(ByVal value As String)
			Me._Language = value
		End Set
	End Property

	Public Sub New(ByVal LanguageId As String, ByVal LanguageIdAsTranslatedTo As String, ByVal Language As String)
		Me.LanguageId = LanguageId
		Me.LanguageIdAsTranslatedTo = LanguageIdAsTranslatedTo
		Me.Language = Language
	End Sub

End Class

''' <summary>
''' Loads every language when constructed. The procedure gets an empty parameter list.
''' </summary>
Public Class Languages
	Inherits CollectionBase

	Private DataProvider As New DataProvider

	Public Sub Add(ByVal Language As Enterprises.Language)
		MyBase.List.Add(Language)
	End Sub
	Default Public ReadOnly Property Item(ByVal Index As Integer) As Enterprises.Language
		Get
			Return CType(MyBase.List.Item(Index), Enterprises.Language)
		End Get
	End Property

	Public Function Contains(ByVal Language As Enterprises.Language)
		Return MyBase.List.Contains(Language)
	End Function
	Public Sub New()
		Dim R As DataRow
		Dim L As Enterprises.Language
		Dim Parameters As New ArrayList
		Dim DT As DataTable = Me.DataProvider.GetDataTable("[Languages.Languages.Select]", CommandType.StoredProcedure, Parameters, True)
		For Each R In DT.Rows
			' LanguageIdAsTranslatedTo and Language become Nothing when DBNull. LanguageId is used
			' as it comes.
			L = New Enterprises.Language(R("LanguageId"), IIf(Not IsDBNull(R("LanguageIdAsTranslatedTo")), R("LanguageIdAsTranslatedTo"), Nothing), IIf(Not IsDBNull(R("Language")), R("Language"), Nothing))
			Me.Add(L)
		Next
	End Sub
End Class

''' <summary>
''' Wraps a single culture id string.
''' </summary>
Public Class Culture

	Private _CultureId As String
	Public Property CultureId() As String
		Get
			Return Me._CultureId
		End Get
		Set(ByVal value As String)
			Me._CultureId = value
		End Set
	End Property

	Public Sub New(ByVal CultureId As String)
		Me.CultureId = CultureId
	End Sub

End Class
