' Resolves a requested domain, path, page file and language to stored page content, builds the
' HTML that is served, and then expands menu and last-pages controls embedded in that HTML.
' Language's constructor calls a stored procedure. With no row it builds a bilingual refresh page.
' Otherwise it copies columns from the first row, wraps the page Code inside its theme between
' body markers, and passes the result to AddCss, which replaces the page's stylesheet links with
' those listed for the path. Render.RenderPage is a separate step over finished page code: it runs
' RenderMenu and then RenderLastPages, and each one finds comment-wrapped controls by tag text and
' replaces them with generated markup. Every database call passes its parameters to
' DataProvider.GetDataTable as "name|value|type" or "name|value|type|size" strings.
#Region " Imports "

Imports System.Data
Imports System.Data.SqlDbType

Imports GarmeRix.Libraries.Tools.Web
Imports GarmeRix.Libraries.Enterprises.Enterprise
Imports GarmeRix.Libraries.DataProviders

#End Region

Partial Public Class Enterprise

    Partial Public Class Domain

        Partial Public Class Page

            Partial Public Class Language

                ''' <summary>
                ''' Each Language object has its own provider, used by the constructor's page lookup
                ''' and by every AddCss call.
                ''' </summary>
                Private DataProvider As New DataProvider

#Region " Properties "

                Private _DomainId As Integer
                Private _PathId As Integer
                Private _LanguageId As String
                Private _CultureId As String
                Private _RedirectTo As String = Nothing
                Private _RedirectLanguageId As String = Nothing
                Private _RedirectCultureId As String = Nothing
                Private _Theme As Boolean = False

#End Region

                ''' <summary>
                ''' Only the first row of [Pages.Languages.SelectByStrs] is used; any further rows
                ''' are ignored. LanguageId and CultureId may be Nothing, and a Nothing value is
                ''' then left out of the lookup. Afterwards FullCode holds one of three things: the
                ''' redirect page, the themed page with CSS adjusted, or nothing set by this
                ''' constructor when rows came back without a Code column.
                ''' </summary>
                Public Sub New(ByVal DomainStr As String, ByVal PathStr As String, ByVal PageFileName As String, ByVal LanguageId As String, Optional ByVal CultureId As String = Nothing)

                    Dim tableDT As DataTable
                    ' Collects parameter descriptors as pipe-separated strings of name, value and
                    ' SqlDbType name, which GetDataTable reads.
                    Dim QueryParameters As New ArrayList

                    QueryParameters.Add("@DomainStr|" & _
                                        DomainStr.Replace("www.", "") & _
                                        "|System.Data.SqlDbType.NVarChar")

                    QueryParameters.Add("@PathStr|" & PathStr & "|System.Data.SqlDbType.NVarChar")

                    QueryParameters.Add("@PageFileName|" & PageFileName & "|System.Data.SqlDbType.NVarChar")

                    ' The language and culture filters are sent only when the caller supplied
                    ' them.
                    If Not (IsNothing(LanguageId)) Then
                        QueryParameters.Add("@LanguageId|" & LanguageId & "|System.Data.SqlDbType.NChar")
                    End If

                    If Not (IsNothing(CultureId)) Then
                        QueryParameters.Add("@CultureId|" & CultureId & "|System.Data.SqlDbType.NVarChar")
                    End If

                    tableDT = DataProvider.GetDataTable("[Pages.Languages.SelectByStrs]", CommandType.StoredProcedure, QueryParameters, True)

                    ' A Nothing table and an empty table are handled the same way. Both produce a
                    ' redirect page instead of stored content, and no other property is set.
                    If IsNothing(tableDT) OrElse tableDT.Rows.Count <= 0 Then

                        ' The root path is sent to the fixed portal address, and any other path to
                        ' the root of the requested domain. Both pages refresh after one second
                        ' and also call location.replace on load. They echo the request values
                        ' HTML-encoded, so request text cannot add markup.
                        If PathStr = "/" Then
                            'No esta en Pages.Languages, miramos si existe la pagina: '-!404!-'
                            Code = "<HTML><HEAD><meta http-equiv='content-type' content='text/html;charset=utf-8'><TITLE>Redirecting / Redirigiendo</TITLE>" & _
                                    "<META HTTP-EQUIV='refresh' content='1; url=http://portal.example/'></META>" & _
                                    "<BODY onLoad=""location.replace('http://portal.example/')"">Página no existente, redirigiendo .." & _
                                    "<br/><br/>Page not exists, redirecting<br/><br/><br/>" & _
                                    "DomainSt: " & System.Web.HttpUtility.HtmlEncode(DomainStr) & _
                                    "<br/>PathSt: " & System.Web.HttpUtility.HtmlEncode(PathStr) & _
                                    "<br/>Page: " & System.Web.HttpUtility.HtmlEncode(PageFileName) & _
                                    "<br/>Lang: " & System.Web.HttpUtility.HtmlEncode(LanguageId) & _
                                    "<br/>Cult:" & System.Web.HttpUtility.HtmlEncode(CultureId) & _
                                    "</BODY></meta>"


                        Else
                            Code = "<HTML><HEAD><meta http-equiv='content-type' content='text/html;charset=utf-8'><TITLE>Redirecting / Redirigiendo</TITLE>" & _
                                "<META HTTP-EQUIV='refresh' content='1; url=http://" & System.Web.HttpUtility.HtmlEncode(DomainStr) & "/'></META>" & _
                                "<BODY onLoad=""location.replace('http://" & System.Web.HttpUtility.HtmlEncode(System.Web.HttpUtility.JavaScriptStringEncode(DomainStr)) & "/')"">Página no existente, redirigiendo al dominio principal" & _
                                "<br/><br/>Page not exists, redirecting to domain default<br/><br/><br/>" & _
                                "DomainST: " & System.Web.HttpUtility.HtmlEncode(DomainStr) & _
                                "<br/>PathSt: " & System.Web.HttpUtility.HtmlEncode(PathStr) & _
                                "<br/>Page: " & System.Web.HttpUtility.HtmlEncode(PageFileName) & _
                                "<br/>Lang: " & System.Web.HttpUtility.HtmlEncode(LanguageId) & _
                                "<br/>Cult:" & System.Web.HttpUtility.HtmlEncode(CultureId) & _
                                "</BODY></meta>"
                        End If

                        ' Without a stored page there is no theme or CSS step, so FullCode is
                        ' exactly the redirect markup.
                        FullCode = Code
                    Else

                        ' Redirect values are read only when a RedirectTo column exists and holds
                        ' a value. RedirectLanguageId and RedirectCultureId then come from the
                        ' same row, each kept only when not DBNull. A redirect does not stop the
                        ' page from being built below.
                        If tableDT.Columns.Contains("RedirectTo") AndAlso Not IsDBNull(tableDT.Rows(0).Item("RedirectTo")) Then
                            RedirectTo = CType(tableDT.Rows(0).Item("RedirectTo"), String)
                            If Not (IsDBNull(tableDT.Rows(0).Item("RedirectLanguageId"))) Then
                                RedirectLanguageId = CType(tableDT.Rows(0).Item("RedirectLanguageId"), String)
                            End If
                            If Not (IsDBNull(tableDT.Rows(0).Item("RedirectCultureId"))) Then
                                RedirectCultureId = CType(tableDT.Rows(0).Item("RedirectCultureId"), String)
                            End If
                        End If

                        ' A result without a Code column is not treated as a page. FileName is
                        ' cleared, and no other column, theme or CSS step is applied.
                        If Not tableDT.Columns.Contains("Code") Then
                            Me.FileName = Nothing
                        Else

                            ' Each column below is copied only when it exists and is not DBNull. A
                            ' missing or null column leaves the matching property as it was.
                            If tableDT.Columns.Contains("PathId") Then
                                If Not (IsDBNull(tableDT.Rows(0).Item("PathId"))) Then
                                    PathId = CInt(tableDT.Rows(0).Item("PathId"))
                                End If
                            End If

                            If tableDT.Columns.Contains("PageId") AndAlso Not IsDBNull(tableDT.Rows(0).Item("PageId")) Then
                                PageId = CInt(tableDT.Rows(0).Item("PageId"))
                            End If

                            If tableDT.Columns.Contains("LanguageId") AndAlso Not IsDBNull(tableDT.Rows(0).Item("LanguageId")) Then
                                Me.LanguageId = tableDT.Rows(0).Item("LanguageId").ToString
                            End If

                            If tableDT.Columns.Contains("CultureId") AndAlso Not IsDBNull(tableDT.Rows(0).Item("CultureId")) Then
                                Me.CultureId = CType(tableDT.Rows(0).Item("CultureId"), String)
                            End If

                            If tableDT.Columns.Contains("Name") AndAlso Not IsDBNull(tableDT.Rows(0).Item("Name")) Then
                                Name = CType(tableDT.Rows(0).Item("Name"), String)
                            End If

                            If tableDT.Columns.Contains("FileName") AndAlso Not IsDBNull(tableDT.Rows(0).Item("FileName")) Then
                                Me.FileName = CType(tableDT.Rows(0).Item("FileName"), String)
                            End If

                            If tableDT.Columns.Contains("Cached") AndAlso Not IsDBNull(tableDT.Rows(0).Item("Cached")) Then
                                ' Cached, Cache, CacheWithIncludeFiles and CacheMode take the raw
                                ' cell objects without CType, so each is converted implicitly to
                                ' its property's type on assignment.
                                Me.Cached = tableDT.Rows(0).Item("Cached")
                            End If

                            If tableDT.Columns.Contains("Cache") AndAlso Not IsDBNull(tableDT.Rows(0).Item("Cache")) Then
                                Me.Cache = tableDT.Rows(0).Item("Cache")
                            End If

                            If tableDT.Columns.Contains("CacheWithIncludeFiles") AndAlso Not IsDBNull(tableDT.Rows(0).Item("CacheWithIncludeFiles")) Then
                                Me.CacheWithIncludeFiles = tableDT.Rows(0).Item("CacheWithIncludeFiles")
                            End If

                            If tableDT.Columns.Contains("CacheMode") AndAlso Not IsDBNull(tableDT.Rows(0).Item("CacheMode")) Then
                                Me.CacheMode = tableDT.Rows(0).Item("CacheMode")
                            End If


                            If tableDT.Columns.Contains("Code") AndAlso Not IsDBNull(tableDT.Rows(0).Item("Code")) Then
                                ' Every Code that comes from the database is given the marker
                                ' comment in front. A DBNull Code leaves Code as it was.
                                Code = "<!-- By GarmeRix -->" & tableDT.Rows(0).Item("Code")
                            End If

                            If tableDT.Columns.Contains("DomainId") AndAlso Not IsDBNull(tableDT.Rows(0).Item("DomainId")) Then
                                ' DomainId must be set before the theme step, because
                                ' Theme.Language is built from DomainId, PathId, LanguageId and
                                ' CultureId as they stand on the object at that point.
                                DomainId = CType(tableDT.Rows(0).Item("DomainId"), Integer)
                            End If

                            ' Every stored page, with or without RedirectTo, is wrapped in
                            ' its theme when it has one before AddCss runs.
                                If tableDT.Columns.Contains("Theme") Then
                                    If IsDBNull(tableDT.Rows(0).Item("Theme")) Then
                                        ' A Theme column holding DBNull means the page is shown
                                        ' without a theme, and Me.Theme is left unchanged.
                                        FullCode = Code
                                    Else
                                        Me.Theme = tableDT.Rows(0).Item("Theme")
                                        ' The theme is looked up with the object's values as read
                                        ' from the row, not with the constructor arguments that
                                        ' AddCss may receive below.
                                        Dim ThemeLanguage As New Theme.Language(Me.DomainId, Me.PathId, Me.LanguageId, Me.CultureId)
                                        Dim FullTHCode As String = ThemeLanguage.Code

                                        ' Both markers are found by a case-sensitive search for
                                        ' their first occurrence in the theme code.
                                        Dim PBodyS As Integer = FullTHCode.IndexOf("<!--GarmeRix:BodyStart-->")
                                        Dim PBodyE As Integer = FullTHCode.IndexOf("<!--GarmeRix:BodyEnd-->")

                                        ' 25 is the length of "<!--GarmeRix:BodyStart-->", so
                                        ' PBodyS + 25 is the first character after the start
                                        ' marker, and the end marker must begin at or after it.
                                        ' Example: with the start marker at 100 and the end marker
                                        ' at 140, 15 characters are removed from index 125 and
                                        ' Code is inserted at 125, so both markers stay around the
                                        ' page code. If a marker is missing or the two are out of
                                        ' order, the theme is dropped and Code alone is used.
                                        If PBodyS >= 0 AndAlso PBodyE >= PBodyS + 25 Then
                                            'Añadimos el Code en el theme
                                            FullTHCode = FullTHCode.Remove(PBodyS + 25, PBodyE - (PBodyS + 25))
                                            FullTHCode = FullTHCode.Insert(PBodyS + 25, Code)
                                            FullCode = FullTHCode
                                        Else
                                            'No hay Theme, Insertamos el code
                                            FullCode = Code
                                        End If
                                    End If
                                Else
                                    FullCode = Code
                                End If

                            ' AddCss receives the constructor's LanguageId and CultureId
                            ' arguments. Where an argument is Nothing, it receives the value
                            ' read from the row into Me instead.
                            FullCode = AddCss(FullCode, Me.DomainId, Me.PathId, If(LanguageId, Me.LanguageId), If(CultureId, Me.CultureId))

                        End If
                    End If

                End Sub

                ''' <summary>
                ''' Each call runs one query, [Paths.Languages.SelectCss]. It removes every
                ''' stylesheet link the pattern matches and adds one link for each non-zero CssId
                ''' returned, in row order. Example: rows with CssId 0, 5 and 7 give links to
                ''' /path.css&amp;cssid=5 and /path.css&amp;cssid=7. Other markup passes through
                ''' unchanged.
                ''' </summary>
                Public Function AddCss(Code As String, _DomainId As Integer, _PathId As Integer, _LanguageId As String, _CultureId As String) As String

                    Dim FullCode As String = Code

                    Dim PathCssDT As DataTable
                    Dim QueryParameters As New ArrayList

                    QueryParameters.Add("@DomainId|" & _DomainId & "|System.Data.SqlDbType.Int")
                    QueryParameters.Add("@PathId|" & _PathId & "|System.Data.SqlDbType.Int")
                    ' LanguageId and CultureId are sent with sizes 2 and 16. A Nothing value
                    ' concatenates as an empty string, so the descriptor then carries an empty
                    ' value.
                    QueryParameters.Add("@LanguageId|" & _LanguageId & "|System.Data.SqlDbType.NChar|2")
                    QueryParameters.Add("@CultureId|" & _CultureId & "|System.Data.SqlDbType.NVarChar|16")

                    PathCssDT = DataProvider.GetDataTable("[Paths.Languages.SelectCss]", CommandType.StoredProcedure, QueryParameters, True)


                    Dim sb As New System.Text.StringBuilder
                    ' The block starts with two line breaks, so a marker comment and blank lines
                    ' are inserted even when no CSS id qualifies.
                    sb.AppendLine("")

                    sb.AppendLine("")

                    Dim NoCss As Boolean = False
                    Dim CssHref As String = Nothing

                    If PathCssDT.Rows.Count >= 1 Then
                        For Each row As DataRow In PathCssDT.Rows
                            ' A CssId of "0" adds no stylesheet for that row. Every other id gets
                            ' its own link tag.
                            If Not row("CssId") = "0" Then
                                CssHref = "/path.css&cssid=" & row("CssId")
                                sb.AppendLine("<link rel=""stylesheet"" href=""" & CssHref & """ media=""all"" type=""text/css"" />")
                                NoCss = True
                            End If
                        Next
                    End If

                    ' Existing links are removed before the new ones are inserted. The generated
                    ' tags also match this pattern ("<link", a space, then rel="stylesheet"), so
                    ' the other order would remove them as well. The pattern needs at least one
                    ' character between "<link" and "rel=", uses \2 to require the same quote on
                    ' both sides of stylesheet, and is case-sensitive. So "<LINK", or
                    ' rel=stylesheet without quotes, is kept.
                    FullCode = System.Text.RegularExpressions.Regex.Replace(FullCode, "(<link[^>]+rel=([\'\""])stylesheet\2[^>]*>)", "").ToString()

                    ' Only a lowercase "<head>" with no attributes is recognised, and
                    ' String.Replace inserts the block after every such tag. Without one, the
                    ' block is put before the whole code.
                    If FullCode.Contains("<head>") Then
                        FullCode = FullCode.Replace("<head>", "<head><!-- Head Css Auto-->" & sb.ToString)
                    Else
                        FullCode = "<!-- Css Auto  -->" & sb.ToString & FullCode
                    End If

                    Return FullCode

                End Function

            End Class

            Partial Public Class Render
                ''' <summary>
                ''' QueryParameters and DT are shared by every LoadMenu call on the same Render
                ''' object. LoadMenu clears the list before each query, and DT keeps the last menu
                ''' result until the next one.
                ''' </summary>
                Private DataProvider As New DataProvider
                Private QueryParameters As New ArrayList
                Private DT As DataTable = Nothing

                ''' <summary>
                ''' Runs two passes in a fixed order, menus first and then last pages. Each tag is
                ''' tested with a case-sensitive IndexOf on the original FullPageCode, and the
                ''' second pass works on the first pass's output. Code with neither tag is returned
                ''' unchanged.
                ''' </summary>
                Public Function RenderPage(ByVal FullPageCode As String, ByVal DomainId As Integer, ByVal PathId As Integer, ByVal LanguageId As String, ByVal CultureId As String) As String
                    Dim tcode As String = FullPageCode
                    Dim GarmeRixLastPages As String
                    Dim GarmeRixMenu As String
                    GarmeRixMenu = "<!--<GarmeRix:Menu"
                    GarmeRixLastPages = "<!--<GarmeRix:LastPages"

                    If FullPageCode.IndexOf(GarmeRixMenu) >= 0 Then
                        tcode = RenderMenu(tcode, DomainId, PathId, LanguageId, CultureId)
                    End If

                    If FullPageCode.IndexOf(GarmeRixLastPages) >= 0 Then
                        tcode = RenderLastPages(tcode, DomainId, PathId, LanguageId, CultureId)
                    End If

                    Return tcode

                End Function


                ''' <summary>
                ''' Renderiza todos los menús del FullPageCode
                ''' </summary>
                ''' <param name="FullPageCode">FullPageCode completo del que se obtendrán los menus y se renderizarán</param>
                ''' <param name="DomainId">Id del dominio actual</param>
                ''' <param name="PathId">Id de la ruta actual</param>
                ''' <param name="LanguageId">Id del idioma actual</param>
                ''' <param name="CultureId">Id de la cultura actual</param>
                Private Function RenderMenu(ByVal FullPageCode As String, ByVal DomainId As Integer, ByVal PathId As Integer, ByVal LanguageId As String, ByVal CultureId As String) As String

                    Dim tcode As String = FullPageCode 'ceación del código de retorno

                    Dim GarmeRixStartTag = "<!--<GarmeRix:Menu"
                    Dim GarmeRixEndInternal = "<!--GarmeRix:Ctrls:Menu:Items:End-->"


                    Dim GarmeRixAttGetPagesFlag = "<GarmeRix:Menu getPages="""
                    Dim GarmeRixAttGetPostsFlag = "getPosts="""
                    Dim GarmeRixAttMaxItemsFlag = "maxitems="""
                    Dim GarmeRixAttOrderFlag = "order="""
                    Dim GarmeRixAttSubItemsFlag = "subitems="""
                    Dim GarmeRixAttIStyleFlag = "istyle="""
                    Dim GarmeRixAttIStyleCFlag = "istyleC="""
                    Dim GarmeRixAttIStyleDFlag = "istyleD="""

                    Dim GarmeRixEnd = "<!--GarmeRix:Ctrls:Menu:Items:End-->"

                    ' The regex counts controls case-insensitively, but every position below comes
                    ' from a case-sensitive IndexOf, so the count only decides how many passes the
                    ' loop makes. The tag holds no regex metacharacters and matches literally.
                    Dim regex As New System.Text.RegularExpressions.Regex(GarmeRixStartTag, System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                    Dim matches As System.Text.RegularExpressions.MatchCollection
                    Dim totalmatches As Integer
                    matches = regex.Matches(tcode)
                    totalmatches = matches.Count - 1

                    ' StartDetected is the point from which each pass looks for its control and
                    ' that control's attributes.
                    Dim StartDetected As Integer = tcode.IndexOf(GarmeRixStartTag)

                    While totalmatches >= 0

                        'GetPages
                        Dim wInit As Integer = tcode.IndexOf(GarmeRixAttGetPagesFlag, StartDetected) + GarmeRixAttGetPagesFlag.Length
                        Dim wClose As Integer = tcode.IndexOf("""", tcode.IndexOf(GarmeRixAttGetPagesFlag, StartDetected) + GarmeRixAttGetPagesFlag.Length)
                        ' For each attribute, wInit is the index just after name=" and wClose is
                        ' the next double quote, so the value is the text between them;
                        ' getPages="true" yields "true". getPages must follow "<GarmeRix:Menu "
                        ' directly, since that prefix is part of its flag. Each search runs
                        ' forward from StartDetected and is not limited to the current control, so
                        ' every control needs all eight attributes.
                        Dim GetPages As String = tcode.Substring(wInit, wClose - wInit)

                        'GetPosts
                        wInit = tcode.IndexOf(GarmeRixAttGetPostsFlag, StartDetected) + GarmeRixAttGetPostsFlag.Length
                        wClose = tcode.IndexOf("""", tcode.IndexOf(GarmeRixAttGetPostsFlag, StartDetected) + GarmeRixAttGetPostsFlag.Length)
                        Dim GetPosts As String = tcode.Substring(wInit, wClose - wInit)

                        'MaxItems
                        wInit = tcode.IndexOf(GarmeRixAttMaxItemsFlag, StartDetected) + GarmeRixAttMaxItemsFlag.Length
                        wClose = tcode.IndexOf("""", tcode.IndexOf(GarmeRixAttMaxItemsFlag, StartDetected) + GarmeRixAttMaxItemsFlag.Length)
                        Dim MaxItems As String = tcode.Substring(wInit, wClose - wInit)

                        'Order
                        wInit = tcode.IndexOf(GarmeRixAttOrderFlag, StartDetected) + GarmeRixAttOrderFlag.Length
                        wClose = tcode.IndexOf("""", tcode.IndexOf(GarmeRixAttOrderFlag, StartDetected) + GarmeRixAttOrderFlag.Length)
                        Dim Order As String = tcode.Substring(wInit, wClose - wInit)

                        'SubItems
                        wInit = tcode.IndexOf(GarmeRixAttSubItemsFlag, StartDetected) + GarmeRixAttSubItemsFlag.Length
                        wClose = tcode.IndexOf("""", tcode.IndexOf(GarmeRixAttSubItemsFlag, StartDetected) + GarmeRixAttSubItemsFlag.Length)
                        Dim SubItems As String = tcode.Substring(wInit, wClose - wInit)

                        'IStyle
                        wInit = tcode.IndexOf(GarmeRixAttIStyleFlag, StartDetected) + GarmeRixAttIStyleFlag.Length
                        wClose = tcode.IndexOf("""", tcode.IndexOf(GarmeRixAttIStyleFlag, StartDetected) + GarmeRixAttIStyleFlag.Length)
                        ' The flag istyle=" does not match inside istyleC=" or istyleD=", because
                        ' the quote must follow istyle directly. This lets the three style
                        ' attributes be read independently.
                        Dim IStyle As String = tcode.Substring(wInit, wClose - wInit)

                        'IStyleC
                        wInit = tcode.IndexOf(GarmeRixAttIStyleCFlag, StartDetected) + GarmeRixAttIStyleCFlag.Length
                        wClose = tcode.IndexOf("""", tcode.IndexOf(GarmeRixAttIStyleCFlag, StartDetected) + GarmeRixAttIStyleCFlag.Length)
                        Dim IStyleC As String = tcode.Substring(wInit, wClose - wInit)

                        'IStyleD
                        wInit = tcode.IndexOf(GarmeRixAttIStyleDFlag, StartDetected) + GarmeRixAttIStyleDFlag.Length
                        wClose = tcode.IndexOf("""", tcode.IndexOf(GarmeRixAttIStyleDFlag, StartDetected) + GarmeRixAttIStyleDFlag.Length)
                        Dim IStyleD As String = tcode.Substring(wInit, wClose - wInit)

                        'Preparación de parámetros
                        Dim SDomainId As String = DomainId.ToString
                        ' The ids become strings because LoadMenu only places them into parameter
                        ' descriptors.
                        Dim SPathId As String = PathId.ToString

                        'InternalCode = aquí tenemos todo el código GarmeRix de el control actual.
                        Dim wInsStart As Integer = tcode.IndexOf(GarmeRixStartTag, StartDetected)

                        ' A control that starts at index 0 is not replaced, because this test
                        ' needs a position greater than zero.
                        If wInsStart > 0 Then
                            Dim wInsEnd As Integer = tcode.IndexOf(GarmeRixEndInternal, wInsStart + GarmeRixStartTag.Length)

                            Dim wInternalCode As String = tcode.Substring(wInsStart, wInsEnd - wInsStart)
                            ' wInternalCode runs from the start tag up to, but not including,
                            ' the Items:End marker, so that marker stays in tcode for the
                            ' search for the next control. Replace swaps every occurrence of the same text,
                            ' so identical controls are all filled in one pass. GetPages,
                            ' GetPosts and SubItems are passed as strings to Boolean
                            ' parameters, so they must be text VB converts to Boolean, such as
                            ' "true" or "false".
                            tcode = tcode.Replace(wInternalCode, LoadMenu(GetPages, GetPosts, MaxItems, Order, SubItems, SDomainId, SPathId, LanguageId, CultureId, IStyle, IStyleC, IStyleD))

                        End If

                        'Prepara el siguiente control
                        StartDetected = tcode.IndexOf(GarmeRixEnd, StartDetected)

                        ' Searching for the end marker from the old StartDetected lands on the
                        ' marker that now follows the generated menu, so the next pass looks for a
                        ' start tag after it. The counter drops by one on every pass, whether or
                        ' not a replacement happened.
                        totalmatches = totalmatches - 1
                    End While

                    Return tcode

                End Function

                ''' <summary>
                ''' Builds the HTML for one menu from [Pages.SelectForMenu]. When GetPages and
                ''' GetPosts are both False, no query runs and Nothing is returned. Order "" or "0"
                ''' gives a flat list, and "c" groups rows under Classification headings.
                ''' </summary>
                Function LoadMenu(ByVal GetPages As Boolean, ByVal GetPosts As Boolean, ByVal MaxItems As String, ByVal Order As String, ByVal SubItems As Boolean, ByVal DomainId As String, ByVal PathId As String, ByVal LanguageId As String, ByVal CultureId As String, ByVal Style As String, Optional ByVal GroupCStyle As String = "", Optional ByVal GroupDStyle As String = "") As String

                    Dim bloque As String = Nothing
                    Dim Order1 As String = Order
                    Dim Order2 As String = ""


                    ' A two-character order is split into two one-character keys for the
                    ' procedure; for example, "cd" sends Order "c" and Order2 "d". The branches
                    ' below still test the whole Order string.
                    If Order.Length = 2 Then
                        Order1 = Order.Substring(0, 1)
                        Order2 = Order.Substring(1, 1)
                    End If

                    ' An empty maxitems is sent as "0", so the Int parameter always gets a number.
                    If MaxItems.Equals("") Then MaxItems = "0"

                    If GetPages Or GetPosts Then 'Opera
                        QueryParameters.Clear()

                        QueryParameters.Add("@DomainId|" & DomainId & "|System.Data.SqlDbType.Int")
                        QueryParameters.Add("@PathId|" & PathId & "|System.Data.SqlDbType.Int")
                        QueryParameters.Add("@LanguageId|" & LanguageId & "|System.Data.SqlDbType.NChar|2")
                        QueryParameters.Add("@CultureId|" & CultureId & "|System.Data.SqlDbType.NVarChar|16")

                        ' Booleans concatenate as "True" or "False" inside the descriptor strings.
                        QueryParameters.Add("@GetPages|" & GetPages & "|System.Data.SqlDbType.Bit")
                        QueryParameters.Add("@GetPosts|" & GetPosts & "|System.Data.SqlDbType.Bit")
                        QueryParameters.Add("@SubItems|" & SubItems & "|System.Data.SqlDbType.Bit")
                        QueryParameters.Add("@MaxItems|" & MaxItems & "|System.Data.SqlDbType.Int")
                        QueryParameters.Add("@Order|" & Order1 & "|System.Data.SqlDbType.NVarChar|64")
                        QueryParameters.Add("@Order2|" & Order2 & "|System.Data.SqlDbType.NVarChar|64")

                        DT = DataProvider.GetDataTable("[Pages.SelectForMenu]", CommandType.StoredProcedure, QueryParameters, True)
                        If Order = "" Or Order = "0" Then
                            For Each row As DataRow In DT.Rows
                                bloque = bloque & "<div style='" & Style & "'><a" & IIf(Style.Equals(""), "", " style='" & Style & "'") & " href='http://" & row("Link") & "'>" & row("Name") & "</a></div>"
                            Next
                        Else
                            If Order = "c" Then
                                Dim i As Integer
                                Dim z As Integer
                                Dim pc As String
                                Dim n As Boolean
                                Dim linktext As String
                                ' Rows are handled in the order the procedure returns them. A
                                ' classification heading is written only at the first row that
                                ' carries that value.
                                For i = 0 To DT.Rows.Count - 1
                                    pc = Nothing
                                    n = True
                                    ' The link markup is built once per row and reused by
                                    ' whichever branch writes the row.
                                    linktext = "<a" & IIf(Style.Equals(""), "", " style='" & Style & "'") & " href='http://" & DT.Rows(i)("Link") & "'>" & DT.Rows(i)("Name") & "</a>"

                                    ' Rows whose Classification is DBNull get no heading and no
                                    ' indent.
                                    If Not IsDBNull(DT.Rows(i)("Classification")) Then
                                        pc = CStr(DT.Rows(i)("Classification"))
                                        If i = 0 Then
                                            bloque = bloque & "<div style='" & GroupCStyle & "'>" & pc & "</div>" & _
                                                              "<div style='padding-left:20px;" & Style & "'>" & linktext & "</div>"
                                        Else 'Vamos a ver si se ha escrito anteriormente
                                            ' Earlier rows are scanned to see whether this
                                            ' classification already had a heading. Example:
                                            ' Classifications A, B, A and DBNull give heading A
                                            ' with an indented item, heading B with an indented
                                            ' item, then an indented item with no new heading
                                            ' (which appears after B's item), and finally an
                                            ' unindented item.
                                            For z = 0 To i - 1
                                                If Not IsDBNull(DT.Rows(z)("Classification")) Then
                                                    If pc = DT.Rows(z)("Classification") Then n = False
                                                End If
                                            Next
                                            If n Then 'lo escribimos
                                                bloque = bloque & "<div style='" & GroupCStyle & "'>" & pc & "</div>" & _
                                                                  "<div style='padding-left:20px;" & Style & "'>" & linktext & "</div>"
                                            Else 'Sólo primer nivel
                                                bloque = bloque & "<div style='padding-left:20px;" & Style & "'>" & linktext & "</div>"
                                            End If
                                        End If
                                    Else
                                        bloque = bloque & "<div style='" & Style & "'>" & linktext & "</div>"
                                    End If
                                Next
                            ElseIf Order = "d" Then
                                bloque = bloque & ""

                            ElseIf Order = "cd" Then
                                bloque = bloque & ""

                            ElseIf Order = "dc" Then
                                bloque = bloque & ""
                                bloque = bloque & ""

                            End If
                        End If
                    End If

                    Return bloque

                End Function

#Region "LastPages"

                ''' <summary>
                ''' Replaces each &lt;!--&lt;GarmeRix:LastPages control, up to its Items:End
                ''' marker, with the output of LoadLastPages.
                ''' </summary>
                Private Function RenderLastPages(ByVal FullPageCode As String, ByVal DomainId As Integer, ByVal PathId As Integer, ByVal LanguageId As String, ByVal CultureId As String) As String

                    Dim tcode As String = FullPageCode 'ceación del código de retorno

                    Dim GarmeRixStartTag = "<!--<GarmeRix:LastPages"
                    Dim GarmeRixEndInternal = "<!--GarmeRix:Ctrls:LastPages:Items:End-->"


                    ' maxitems must follow "<GarmeRix:LastPages " directly, since that prefix is
                    ' part of its flag. The three attributes are read the same way as in
                    ' RenderMenu, and each control needs all three.
                    Dim GarmeRixAttMaxItemsFlag = "<GarmeRix:LastPages maxitems="""
                    Dim GarmeRixAttOrderFlag = "order="""
                    Dim GarmeRixAttSubItemsFlag = "subitems="""

                    Dim GarmeRixEnd = "<!--GarmeRix:Ctrls:LastPages:Items:End-->"

                    ' As in RenderMenu, the case-insensitive count sets how many passes run, while
                    ' positions come from case-sensitive searches.
                    Dim regex As New System.Text.RegularExpressions.Regex(GarmeRixStartTag, System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                    Dim matches As System.Text.RegularExpressions.MatchCollection
                    Dim totalmatches As Integer
                    matches = regex.Matches(tcode)
                    totalmatches = matches.Count - 1

                    Dim StartDetected As Integer = tcode.IndexOf(GarmeRixStartTag)

                    While totalmatches >= 0

                        'MaxItems
                        Dim winit As Integer = tcode.IndexOf(GarmeRixAttMaxItemsFlag, StartDetected) + GarmeRixAttMaxItemsFlag.Length
                        Dim wClose As Integer = tcode.IndexOf("""", tcode.IndexOf(GarmeRixAttMaxItemsFlag, StartDetected) + GarmeRixAttMaxItemsFlag.Length)
                        Dim MaxItems As String = tcode.Substring(winit, wClose - winit)


                        'Order
                        winit = tcode.IndexOf(GarmeRixAttOrderFlag, StartDetected) + GarmeRixAttOrderFlag.Length
                        wClose = tcode.IndexOf("""", tcode.IndexOf(GarmeRixAttOrderFlag, StartDetected) + GarmeRixAttOrderFlag.Length)
                        Dim Order As String = tcode.Substring(winit, wClose - winit)

                        'SubItems
                        winit = tcode.IndexOf(GarmeRixAttSubItemsFlag, StartDetected) + GarmeRixAttSubItemsFlag.Length
                        wClose = tcode.IndexOf("""", tcode.IndexOf(GarmeRixAttSubItemsFlag, StartDetected) + GarmeRixAttSubItemsFlag.Length)
                        Dim SubItems As String = tcode.Substring(winit, wClose - winit)

                        'Preparación de parámetros
                        Dim SDomainId As String = DomainId.ToString
                        Dim SPathId As String = PathId.ToString

                        'InternalCode = aquí tenemos todo el código GarmeRix de el control actual.
                        Dim wInsStart As Integer = tcode.IndexOf(GarmeRixStartTag, StartDetected)
                        ' As in RenderMenu, the Items:End marker is left in tcode so the next
                        ' search for the next control finds it. Equal control texts are all replaced by
                        ' the one Replace call.
                        Dim wInsEnd As Integer = tcode.IndexOf(GarmeRixEndInternal, wInsStart + GarmeRixStartTag.Length)

                        ' Unlike RenderMenu, there is no check on wInsStart here, so a control at
                        ' index 0 is replaced too. SubItems is passed to LoadLastPages as the raw
                        ' attribute text.
                        Dim wInternalCode As String = tcode.Substring(wInsStart, wInsEnd - wInsStart)
                        tcode = tcode.Replace(wInternalCode, LoadLastPages(MaxItems, Order, SubItems, SDomainId, SPathId, LanguageId, CultureId))

                        'Prepara el siguiente control
                        StartDetected = tcode.IndexOf(GarmeRixEnd, StartDetected)
                        ' StartDetected moves to the end marker that now follows the output of
                        ' LoadLastPages, and the counter drops by one on every pass.
                        totalmatches = totalmatches - 1
                    End While

                    Return tcode

                End Function

#End Region

            End Class

        End Class

    End Class

End Class
