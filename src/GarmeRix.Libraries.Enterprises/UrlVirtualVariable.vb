' Rewrites a URL so it carries a category segment such as "/c12/" or "/category12-some-title/".
' The constructor picks the segment name and delimiters, strips any existing segment, then inserts
' the new one and stores the result in ResultingUrl. The removal and insertion functions read only
' the instance's name and delimiter properties, so those must be set before either is called, and
' the constructor sets them in that order. The segment name comes either from a fixed short name
' or from a per-language table held in a DropDownList subclass.
Imports System.Web.UI
Imports GarmeRix.Libraries.Common

Public Class UrlVirtualVariable
    Dim HTMLTools As New Common.HtmlTools
    ''' <summary>
    ''' Overwritten by the constructor. Basic uses the short name "c", Language looks the name up
    ''' per language, and LanguageAndCulture produces no URL.
    ''' </summary>
    Dim LanguageMode As eUrlVirtualVariableLanguageMode = eUrlVirtualVariableLanguageMode.Language
    Property UrlVariableType As eUrlVariableType
    Property NameInUrlDelimiterStart As String
    Property NameInUrl As String
    Property NameInUrlDelimiterEnd As String
    Property ValueInUrlDelimiter As String
    Property ExtraStringInUrlDelimiterStart As String
    Property ExtraStringInUrlDelimiterEnd As String
    ''' <summary>
    ''' Set only by the parameterized constructor, and only when UrlVariableType is Category and
    ''' LanguageMode is not LanguageAndCulture; otherwise it stays Nothing.
    ''' </summary>
    Property ResultingUrl As String

    Public Sub New()

    End Sub

    ''' <summary>
    ''' nCategory and nCategoryLanguage are declared further down, but field initializers run before
    ''' this body, so the lookups below can use them.
    ''' </summary>
    Public Sub New(CurrentUrl As String, _UrlVariableType As eUrlVariableType, _
                   Value As String, _
                   Optional ExtraString As String = Nothing, _
                   Optional _LanguageMode As eUrlVirtualVariableLanguageMode = eUrlVirtualVariableLanguageMode.Language, _
                   Optional LanguageId As String = Nothing, Optional CultureId As String = Nothing)
        LanguageMode = _LanguageMode
        UrlVariableType = _UrlVariableType
        If LanguageMode <> eUrlVirtualVariableLanguageMode.LanguageAndCulture Then
            Select Case UrlVariableType
                Case eUrlVariableType.Category
                    NameInUrlDelimiterStart = Nothing
                    Select Case LanguageMode
                        Case eUrlVirtualVariableLanguageMode.Basic
                            NameInUrl = nCategory
                        Case eUrlVirtualVariableLanguageMode.Language
                            ' A missing language falls back to the "ALL" entry, which maps to
                            ' "category".
                            If IsNothing(LanguageId) Then LanguageId = "ALL"
                            ' For example, LanguageId "ES" gives NameInUrl "categoria". An id not
                            ' in the table yields Nothing through ?. and the next line throws.
                            NameInUrl = nCategoryLanguage.Items.FindByValue(LanguageId)?.Text
                            If NameInUrl Is Nothing Then Throw New Exception
                    End Select
                    ' VB compares an empty string and Nothing as equal, so either way the removal
                    ' searches for "/" + NameInUrl and the insertion places the segment right
                    ' after the URL's last "/".
                    NameInUrlDelimiterStart = ""
                    NameInUrlDelimiterEnd = ""
                    ' VB compares a Nothing string as "", so an empty ExtraString counts as none.
                    ' With a title the segment becomes name+value+"-"+title+"/"; without one it
                    ' becomes name+value+"/".
                    If Not ExtraString = Nothing Then
                        ValueInUrlDelimiter = "-"
                        ExtraStringInUrlDelimiterStart = ""
                        ExtraStringInUrlDelimiterEnd = "/"
                    Else
                        ValueInUrlDelimiter = "/"
                        ExtraStringInUrlDelimiterStart = ""
                        ExtraStringInUrlDelimiterEnd = ""
                    End If
                    ' Removal runs first so an existing category segment is replaced rather than
                    ' duplicated. Both calls depend on the delimiter properties set just above.
                    Dim TmpResultString As String = RemoveVirtualVariableAndValueFromUrl(CurrentUrl, LanguageMode, LanguageId, CultureId)
                    Dim FormattedExtraString As String = HTMLTools.FormatForUrlValid(ExtraString)
                    ResultingUrl = AddVirtualVariableAndValueFromUrl(TmpResultString, Value, FormattedExtraString, LanguageMode, LanguageId, CultureId)
            End Select
        Else
        End If
    End Sub
    Function RemoveVirtualVariableAndValueFromUrl(url As String, _
                                                    Optional ByVal _LanguageMode As eUrlVirtualVariableLanguageMode = eUrlVirtualVariableLanguageMode.Language, _
                                                    Optional LanguageId As String = Nothing, Optional CultureId As String = Nothing) As String

        Dim tmpResultString As String = ""
        Dim NameInUrlToSearch As String = NameInUrlDelimiterStart
        If NameInUrlToSearch = "" Then
            NameInUrlToSearch = "/"
        End If
        NameInUrlToSearch += NameInUrl
        ' The match is the first place "/"+NameInUrl occurs followed by a digit of its value, so a
        ' segment that only begins with NameInUrl, such as "/contact/" for "/c", stays. Only that
        ' first occurrence is removed.
        Dim NameMatch As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(url, System.Text.RegularExpressions.Regex.Escape(NameInUrlToSearch) & "[0-9]")
        If NameMatch.Success Then
            ' Keeps everything before the slash that starts the matched segment.
            tmpResultString = url.Substring(0, NameMatch.Index)
            If (NameInUrlDelimiterStart = "" Or IsNothing(NameInUrlDelimiterStart)) Then
                If (ExtraStringInUrlDelimiterStart = Nothing Or ExtraStringInUrlDelimiterStart = "") And (ExtraStringInUrlDelimiterEnd = Nothing Or ExtraStringInUrlDelimiterEnd = "") Then
                    ' Example: with url "/shop/c12/page" and NameInUrl "c", the match is at index
                    ' 5, and the search for "/" from index 7 finds index 9, giving "/shop" +
                    ' "/page". If no delimiter follows the value, IndexOf returns -1 and Substring
                    ' throws.
                    tmpResultString += url.Substring(url.IndexOf(ValueInUrlDelimiter, NameMatch.Index + NameInUrlToSearch.Length))
                Else
                    ' With a title, the search runs past "12-my-title" to its closing "/", so
                    ' "/shop/c12-my-title/page" also becomes "/shop/page".
                    tmpResultString += url.Substring(url.IndexOf(ExtraStringInUrlDelimiterEnd, NameMatch.Index + NameInUrlToSearch.Length))
                End If
            Else
                If (ExtraStringInUrlDelimiterStart = Nothing Or ExtraStringInUrlDelimiterStart = "") And (ExtraStringInUrlDelimiterEnd = Nothing Or ExtraStringInUrlDelimiterEnd = "") Then
                    tmpResultString += url.Substring(url.IndexOf(ValueInUrlDelimiter, NameMatch.Index + NameInUrlToSearch.Length))
                Else
                    ' With a title, everything up to and including the ExtraStringInUrlDelimiterEnd
                    ' that AddVirtualVariableAndValueFromUrl appended after it is skipped.
                    tmpResultString += url.Substring(url.IndexOf(ExtraStringInUrlDelimiterEnd, NameMatch.Index + NameInUrlToSearch.Length) + ExtraStringInUrlDelimiterEnd.Length)
                End If
            End If
        Else
            ' When no segment is found, the URL is returned unchanged.
            tmpResultString = url
        End If
        Return tmpResultString
    End Function

    Function AddVirtualVariableAndValueFromUrl(url As String, value As String, _
                                                Optional ExtraString As String = Nothing, _
                                                Optional _LanguageMode As eUrlVirtualVariableLanguageMode = eUrlVirtualVariableLanguageMode.Language, _
                                                Optional LanguageId As String = Nothing, Optional CultureId As String = Nothing) As String

        Dim tmpResultString As String = ""
        If (IsNothing(ExtraStringInUrlDelimiterEnd) OrElse ExtraStringInUrlDelimiterEnd.Equals("")) AndAlso (Not IsNothing(ExtraStringInUrlDelimiterStart) AndAlso ExtraStringInUrlDelimiterEnd <> "") Then
        Else
            If (ExtraStringInUrlDelimiterStart = Nothing Or ExtraStringInUrlDelimiterStart = "") And (ExtraStringInUrlDelimiterEnd = Nothing Or ExtraStringInUrlDelimiterEnd = "") Then
                If NameInUrlDelimiterStart = "" Or IsNothing(NameInUrlDelimiterStart) Then
                    ' Inserts the segment after the last "/": "/shop/page" with value "12" becomes
                    ' "/shop/" + "c12/" + "page". A URL with no "/" gets the segment at its start,
                    ' because LastIndexOf returns -1.
                    tmpResultString = url.Substring(0, url.LastIndexOf("/") + 1) + NameInUrl + value + ValueInUrlDelimiter
                    tmpResultString += url.Substring(url.LastIndexOf("/") + 1)
                Else
                    ' When a start delimiter is set, the segment is appended to the end of the URL
                    ' instead of being inserted.
                    tmpResultString = url + NameInUrlDelimiterStart + NameInUrl + value + ValueInUrlDelimiter
                End If
            Else
                If NameInUrlDelimiterStart = "" Or IsNothing(NameInUrlDelimiterStart) Then
                    ' Keeps the URL only up to its last "/" and replaces whatever followed. For
                    ' example, "/shop/page" with value "12" and title "my-title" becomes
                    ' "/shop/c12-my-title/".
                    tmpResultString = url.Substring(0, url.LastIndexOf("/") + 1) + NameInUrl + value + ValueInUrlDelimiter + ExtraString + ExtraStringInUrlDelimiterEnd
                Else
                    tmpResultString = url + NameInUrlDelimiterStart + NameInUrl + value + ValueInUrlDelimiter + ExtraString + ExtraStringInUrlDelimiterEnd
                End If
            End If
        End If
        Return tmpResultString
    End Function

    ''' <summary>
    ''' Only Category is handled by the constructor; the other values leave ResultingUrl unset.
    ''' </summary>
    Enum eUrlVariableType
        Language
        Culture
        Category
        Thread
        PageOfPagination
    End Enum
    Enum eUrlVirtualVariableLanguageMode
        Basic
        Language
        LanguageAndCulture
    End Enum

    Dim nCategory As String = "c"
    ''' <summary>
    ''' Each entry has the form "KEY=text". The key is matched against the item's Value, and the
    ''' text is used as the segment name.
    ''' </summary>
    Dim nCategoryLanguage As New ArrValuePerLanguage("ALL=category,EN=category,ES=categoria,IT=lacategoria,FR=categorie,PT=acategoria,DA=kategori,NL=socategorie,FI=luokka,NO=velgkategori,HU=kategoria,PL=plKategoria,RO=rocategoria,SR=Kategorija,SV=svkategori,TR=Statu")
    ''' <summary>
    ''' A DropDownList used only for its ListItem collection, so that FindByValue can serve as a
    ''' language-to-name lookup.
    ''' </summary>
    Private Class ArrValuePerLanguage
        Inherits WebControls.DropDownList
        Sub New(arrLanguageValues As String)
            For Each LanguageValues As String In arrLanguageValues.Split(",")
                ' Each entry must contain "=". Index 1 becomes the item text and index 0 its
                ' value, and an entry without "=" throws IndexOutOfRangeException.
                Me.Items.Add(New WebControls.ListItem(LanguageValues.Split("=")(1), LanguageValues.Split("=")(0)))
            Next
        End Sub
    End Class
End Class
