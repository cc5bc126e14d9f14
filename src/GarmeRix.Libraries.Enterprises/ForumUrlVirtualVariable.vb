' Converts between forum URLs and forum requests, in both directions. The one-argument constructor
' reads a path such as /forum/c12-my-topic/pg3/: a marker letter followed by digits selects a
' category or thread, a /pg segment gives the page number, and the l and cu query values of the
' current request give the language and culture. The multi-argument constructor does the reverse.
' It picks the marker and delimiters for one variable type, passes CurrentUrl through
' RemoveVirtualVariableAndValueFromUrl and ExtraString through FormatForUrlValid, and leaves the
' result of AddVirtualVariableAndValueFromUrl in ResultingUrl. Both constructors rely on the
' marker fields at the end of the class.
Imports GarmeRix.Libraries.Common

Partial Public Class Enterprise
    Partial Public Class Domain

        Partial Public Class Forum

            Partial Public Class UrlVirtualVariable

                ''' <summary>
                ''' Supplies the current request URL to the parsing constructor and
                ''' FormatForUrlValid to the building one.
                ''' </summary>
                Private Tools As New HtmlTools()

                ''' <summary>
                ''' Only the building constructor sets this, so a parsed instance keeps the Language
                ''' default.
                ''' </summary>
                Private LanguageMode As eUrlVirtualVariableLanguageMode = eUrlVirtualVariableLanguageMode.Language
                Public Property UrlVariableType As eUrlVariableType
                Public Property NameInUrlDelimiterStart As String
                Public Property NameInUrl As String
                Public Property NameInUrlDelimiterEnd As String
                Public Property ValueInUrlDelimiter As String = "/"
                Public Property ExtraStringInUrlDelimiterStart As String
                Public Property ExtraStringInUrlDelimiterEnd As String
                ''' <summary>
                ''' Only the building constructor fills this, and only for the three variable types
                ''' its Select Case handles. In every other case it stays Nothing.
                ''' </summary>
                Public Property ResultingUrl As String

                ''' <summary>
                ''' The parsing constructor fills the Requested values below. Each one keeps its
                ''' default when the URL lacks the matching part: with no marker the action stays
                ''' Home and both ids stay 0, and with no /pg the page stays 1.
                ''' </summary>
                Public Property ActionRequested As eForumAction = eForumAction.Home
                Public Property RequestedCategoryId As Integer = 0
                Public Property RequestedThreadId As Integer = 0
                Public Property RequestedDescription As String
                Public Property RequestedPageOfPagination As Integer = 1
                Public Property RequestedLanguageId As String = Nothing
                Public Property RequestedCultureId As String = "ALL"

                ''' <summary>
                ''' Leaves every property at its declared default.
                ''' </summary>
                Public Sub New()

                End Sub

                ''' <summary>
                ''' Only text up to the last "/" is scanned, so Url needs a slash after its last
                ''' segment. A Url with no "/" at all skips all three scans, and only language and
                ''' culture are read.
                ''' </summary>
                Public Sub New(ByVal Url As String)
                    Dim PosLastFrontSlash As Integer = Url.LastIndexOf("/")
                    Dim PosFirstForumActionName As Integer = 0
                    Dim PosFirstPageVarName As Integer = 0
                    Dim PosAfterNumericId As Integer = 0

                    ' Keeps the last "/" before the final one that does not open a /pg segment,
                    ' and the marker scan starts there. For /forum/c12-my-topic/pg3/ the slashes
                    ' at 0 and 6 qualify and the one at 19 opens /pg, so the result is 6.
                    For i = 0 To PosLastFrontSlash - 1
                        If Url.Substring(i, 1) = "/" AndAlso Url.Substring(i, 1 + nPageOfPagination.Length) <> "/" & nPageOfPagination Then
                            PosFirstForumActionName = i
                        End If
                    Next
                    ' Keeps the index just past the last "/pg". The bound keeps Substring(i, 3)
                    ' from reading past the final slash. In /forum/c12-my-topic/pg3/ the match at
                    ' 19 gives 22, which is the position of "3".
                    For i = 0 To PosLastFrontSlash - 1
                        If i < PosLastFrontSlash - nPageOfPagination.Length Then
                            If Url.Substring(i, 1 + nPageOfPagination.Length) = ("/" & nPageOfPagination) Then
                                PosFirstPageVarName = i + 1 + nPageOfPagination.Length
                            End If
                        End If
                    Next
                    ActionRequested = eForumAction.Home
                    ' A category or thread is recognised only when its one-letter marker is
                    ' followed directly by a digit. The first one ends the scan, so the
                    ' description that follows it is not read as another marker.
                    For i = PosFirstForumActionName To PosLastFrontSlash
                        ' Trace for /forum/c12-my-topic/: the scan starts at 6 and finds c at 7
                        ' with 1 after it. It collects 12 and stops at the "-" at 10, so
                        ' RequestedCategoryId is 12. The digit loop always stops by the final
                        ' slash, which IsNumeric rejects, so PosAfterNumericId is set before it is
                        ' used.
                        If Url.Substring(i, 1) = nCategory Then
                            If IsNumeric(Url.Substring(i + 1, 1)) Then
                                ActionRequested = eForumAction.Threads
                                ' ParsedCategoryId is an Integer. Each step concatenates the
                                ' digit as text and converts the result back, so "1" then "2"
                                ' gives 12. More digits than an Integer can hold raise an
                                ' OverflowException.
                                Dim ParsedCategoryId As Integer = 0
                                For ii = i + 1 To PosLastFrontSlash
                                    If IsNumeric(Url.Substring(ii, 1)) Then
                                        ParsedCategoryId = ParsedCategoryId & Url.Substring(ii, 1)
                                    Else
                                        PosAfterNumericId = ii
                                        Exit For
                                    End If
                                Next
                                RequestedCategoryId = ParsedCategoryId
                                ' The description starts at the first character after the digits
                                ' and runs to the end of Url. In the example it is "-my-topic/",
                                ' and any trailing /pg3/ segment is included.
                                RequestedDescription = Url.Substring(PosAfterNumericId, Url.Length - PosAfterNumericId)
                                Exit For
                            End If
                        ElseIf Url.Substring(i, 1) = nThread Then
                            If IsNumeric(Url.Substring(i + 1, 1)) Then
                                ActionRequested = eForumAction.Posts
                                Dim ParsedThreadId As Integer = 0
                                For ii = i + 1 To PosLastFrontSlash
                                    If IsNumeric(Url.Substring(ii, 1)) Then
                                        ParsedThreadId = ParsedThreadId & Url.Substring(ii, 1)
                                    Else
                                        PosAfterNumericId = ii
                                        Exit For
                                    End If
                                Next
                                RequestedThreadId = ParsedThreadId
                                RequestedDescription = Url.Substring(PosAfterNumericId, Url.Length - PosAfterNumericId)
                                Exit For
                            End If
                        End If
                    Next

                    ' 0 means no /pg was found, since a match always sets at least 3. The
                    ' characters from here to the final slash must form a number: for pg3 this is
                    ' "3". An empty or non-numeric run makes CInt throw.
                    If PosFirstPageVarName <> 0 Then
                        Dim PageOfPaginationStr As String = ""
                        For i = PosFirstPageVarName To PosLastFrontSlash - 1
                            PageOfPaginationStr = PageOfPaginationStr & Url.Substring(i, 1)
                        Next
                        RequestedPageOfPagination = CInt(PageOfPaginationStr)
                    End If

                    ' Language and culture come from the current request URL that Tools returns,
                    ' not from Url. l counts only after "?", so it must be the first query value,
                    ' and cu counts only after "&". Each value runs to the next "&" or to the end,
                    ' so ?l=en&cu=GB gives en and GB. LastIndexOf makes the last occurrence win.
                    If Tools.GetCurrentUrl(HtmlTools.eDomainStrFormat.NoWww_Http_WithoutSlash).Contains("?l=") Then
                        Dim PosIniNumberLanguageId As Integer = Tools.GetCurrentUrl(HtmlTools.eDomainStrFormat.NoWww_Http_WithoutSlash).LastIndexOf("?l=") + 3
                        If Tools.GetCurrentUrl(HtmlTools.eDomainStrFormat.NoWww_Http_WithoutSlash).Substring(PosIniNumberLanguageId).Contains("&") Then
                            Dim PosEndNumberLanguageId As Integer = Tools.GetCurrentUrl(HtmlTools.eDomainStrFormat.NoWww_Http_WithoutSlash).IndexOf("&", PosIniNumberLanguageId)
                            RequestedLanguageId = Tools.GetCurrentUrl(HtmlTools.eDomainStrFormat.NoWww_Http_WithoutSlash).Substring(PosIniNumberLanguageId, PosEndNumberLanguageId - PosIniNumberLanguageId)
                        Else
                            RequestedLanguageId = Tools.GetCurrentUrl(HtmlTools.eDomainStrFormat.NoWww_Http_WithoutSlash).Substring(PosIniNumberLanguageId)
                        End If
                    End If
                    ' With no &cu= in the URL, RequestedCultureId stays "ALL", whereas a missing
                    ' ?l= leaves RequestedLanguageId Nothing.
                    If Tools.GetCurrentUrl(HtmlTools.eDomainStrFormat.NoWww_Http_WithoutSlash).Contains("&cu=") Then
                        Dim PosIniNumberCultureId As Integer = Tools.GetCurrentUrl(HtmlTools.eDomainStrFormat.NoWww_Http_WithoutSlash).LastIndexOf("&cu=") + 4
                        If Tools.GetCurrentUrl(HtmlTools.eDomainStrFormat.NoWww_Http_WithoutSlash).Substring(PosIniNumberCultureId).Contains("&") Then
                            Dim PosEndNumberCultureId As Integer = Tools.GetCurrentUrl(HtmlTools.eDomainStrFormat.NoWww_Http_WithoutSlash).IndexOf("&", PosIniNumberCultureId)
                            RequestedCultureId = Tools.GetCurrentUrl(HtmlTools.eDomainStrFormat.NoWww_Http_WithoutSlash).Substring(PosIniNumberCultureId, PosEndNumberCultureId - PosIniNumberCultureId)
                        Else
                            RequestedCultureId = Tools.GetCurrentUrl(HtmlTools.eDomainStrFormat.NoWww_Http_WithoutSlash).Substring(PosIniNumberCultureId)
                        End If
                    End If
                End Sub

                ''' <summary>
                ''' Each handled type follows the same order: choose NameInUrl and the delimiters,
                ''' then clear CurrentUrl, format ExtraString and add the value. The delimiters are
                ''' set as properties before the Remove and Add calls, which take no delimiter
                ''' arguments.
                ''' </summary>
                Public Sub New(ByVal CurrentUrl As String, ByVal _UrlVariableType As eUrlVariableType, ByVal Value As String, Optional ByVal ExtraString As String = Nothing, Optional ByVal _LanguageMode As eUrlVirtualVariableLanguageMode = eUrlVirtualVariableLanguageMode.Language, Optional ByVal LanguageId As String = Nothing, Optional ByVal CultureId As String = Nothing)
                    LanguageMode = _LanguageMode
                    UrlVariableType = _UrlVariableType
                    If LanguageMode = eUrlVirtualVariableLanguageMode.LanguageAndCulture Then
                    Else
                        Select Case UrlVariableType
                            Case eUrlVariableType.BusinessIdType
                                NameInUrlDelimiterStart = Nothing

                                Select Case LanguageMode

                                    Case eUrlVirtualVariableLanguageMode.Language
                                        NameInUrl = nCategory
                                    Case eUrlVirtualVariableLanguageMode.Language_CulturePerLanguage
                                        ' Only here does a missing LanguageId become "ALL", and
                                        ' the Remove and Add calls at the end of this case receive
                                        ' the changed parameter.
                                        If IsNothing(LanguageId) Then
                                            LanguageId = "ALL"
                                        End If
                                        NameInUrl = nCategory
                                        If NameInUrl Is Nothing Then Throw New Exception
                                    Case Else
                                        NameInUrl = nCategory
                                End Select
                                NameInUrlDelimiterStart = ""
                                NameInUrlDelimiterEnd = ""
                                ' VB's <> treats Nothing as an empty string, so both Nothing and
                                ' "" count as no extra text.
                                If ExtraString <> Nothing Then
                                    ValueInUrlDelimiter = "-"
                                    ExtraStringInUrlDelimiterStart = ""
                                    ExtraStringInUrlDelimiterEnd = "/"
                                Else
                                    ValueInUrlDelimiter = "/"
                                    ExtraStringInUrlDelimiterStart = ""
                                    ExtraStringInUrlDelimiterEnd = ""
                                End If
                                Dim ClearUrl As String = RemoveVirtualVariableAndValueFromUrl(CurrentUrl, LanguageMode, LanguageId, CultureId)
                                Dim ExtraStringValid As String = Tools.FormatForUrlValid(ExtraString)
                                ResultingUrl = AddVirtualVariableAndValueFromUrl(ClearUrl, Value, ExtraStringValid, LanguageMode, LanguageId, CultureId)
                            Case eUrlVariableType.ThreadIdType
                                ' Same as the category case but with the t marker. LanguageId is
                                ' passed on unchanged, even in Language_CulturePerLanguage mode.
                                NameInUrl = nThread
                                NameInUrlDelimiterStart = ""
                                NameInUrlDelimiterEnd = ""
                                If ExtraString <> Nothing Then
                                    ValueInUrlDelimiter = "-"
                                    ExtraStringInUrlDelimiterStart = ""
                                    ExtraStringInUrlDelimiterEnd = "/"
                                Else
                                    ValueInUrlDelimiter = "/"
                                    ExtraStringInUrlDelimiterStart = ""
                                    ExtraStringInUrlDelimiterEnd = ""
                                End If
                                Dim ClearUrl As String = RemoveVirtualVariableAndValueFromUrl(CurrentUrl, LanguageMode, LanguageId, CultureId)
                                Dim ExtraStringValid As String = Tools.FormatForUrlValid(ExtraString)
                                ResultingUrl = AddVirtualVariableAndValueFromUrl(ClearUrl, Value, ExtraStringValid, LanguageMode, LanguageId, CultureId)
                            Case eUrlVariableType.PageOfPaginationIdType
                                ' Uses the public pg marker, the same one the parsing constructor
                                ' looks for after a "/".
                                NameInUrl = nPageOfPagination
                                NameInUrlDelimiterStart = ""
                                NameInUrlDelimiterEnd = ""
                                If ExtraString <> Nothing Then
                                    ValueInUrlDelimiter = "-"
                                    ExtraStringInUrlDelimiterStart = ""
                                    ExtraStringInUrlDelimiterEnd = "/"
                                Else
                                    ValueInUrlDelimiter = "/"
                                    ExtraStringInUrlDelimiterStart = ""
                                    ExtraStringInUrlDelimiterEnd = ""
                                End If
                                Dim ClearUrl As String = RemoveVirtualVariableAndValueFromUrl(CurrentUrl, LanguageMode, LanguageId, CultureId)
                                Dim ExtraStringValid As String = Tools.FormatForUrlValid(ExtraString)
                                ResultingUrl = AddVirtualVariableAndValueFromUrl(ClearUrl, Value, ExtraStringValid, LanguageMode, LanguageId, CultureId)
                        End Select
                    End If
                End Sub

                ''' <summary>
                ''' Field initializers run before any constructor body, so these markers are set
                ''' when the constructors read them. A change alters both the URLs built and the
                ''' URLs recognised. The parser compares nCategory and nThread one character at a
                ''' time, so they must stay single letters.
                ''' </summary>
                Dim nCategory As String = "c"
                Dim nThread As String = "t"
                Public nPageOfPagination As String = "pg"

            End Class

        End Class

    End Class
End Class
