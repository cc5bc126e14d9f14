' Builds and strips forum URL markers for a UrlVirtualVariable, and holds the forum User record
' and the Page and Page.Language data classes. RemoveVirtualVariableAndValueFromUrl and
' AddVirtualVariableAndValueFromUrl read the same instance properties: NameInUrlDelimiterStart,
' NameInUrl, ValueInUrlDelimiter and the two ExtraString delimiters. So a change to the layout in
' a branch of one needs the matching change in the other. User is filled once, in its constructor,
' from the first row of a stored-procedure lookup by domain, forum, email and password, and a
' UserId of 0 marks a failed lookup. Page and Page.Language are property bags whose nullable
' fields use Nothing for a value not set.
Imports System.Web.UI.WebControls
Imports GarmeRix.Libraries.Common
Imports GarmeRix.Libraries.DataProviders
Partial Public Class Enterprise
    Partial Public Class Domain
        Partial Public Class Forum
            Partial Public Class UrlVirtualVariable

                ''' <summary>
                ''' Cuts the marker (name plus value) out of url and keeps the text before it and
                ''' the text from the closing delimiter on. When extra-string delimiters are set,
                ''' the extra string is cut as well. Where the cut ends depends on which delimiters
                ''' are set, so the four branches below differ only in that end point.
                ''' </summary>
                Public Function RemoveVirtualVariableAndValueFromUrl(ByVal url As String, Optional ByVal _LanguageMode As eUrlVirtualVariableLanguageMode = eUrlVirtualVariableLanguageMode.Language, Optional ByVal LanguageId As String = Nothing, Optional ByVal CultureId As String = Nothing) As String
                    ' Collects the result: first the text before the marker, then the kept tail
                    ' after the value.
                    Dim strStart As String = ""
                    Dim strName As String = NameInUrlDelimiterStart
                    ' VB's string = treats Nothing as equal to "", so a null or an empty start
                    ' delimiter both make the marker begin with "/". That slash is then cut along
                    ' with the name.
                    If strName = "" Then strName = "/"
                    strName &= NameInUrl
                    ' Only the first occurrence of the marker is removed. For the class's own id
                    ' markers (category, thread, page) it must be followed by a digit of its
                    ' value, so a segment that merely begins with NameInUrl, such as
                    ' "/company/" for "/c", stays. A URL without it is returned unchanged.
                    Dim IdMarker As Boolean = NameInUrl = nCategory OrElse NameInUrl = nThread OrElse NameInUrl = nPageOfPagination
                    ' Regex.Escape makes delimiter characters such as "." or "?" match literally.
                    ' For an id marker the pattern becomes, e.g., "/c[0-9]", and Match returns the
                    ' leftmost hit.
                    Dim NameMatch As System.Text.RegularExpressions.Match = System.Text.RegularExpressions.Regex.Match(url, System.Text.RegularExpressions.Regex.Escape(strName) & If(IdMarker, "[0-9]", ""))
                    If NameMatch.Success Then
                        ' Everything before the start delimiter, or before the default "/", is
                        ' kept unchanged.
                        strStart = url.Substring(0, NameMatch.Index)
                        ' Same test as the default above, so in this branch the marker began with
                        ' the "/" put in by that default.
                        If NameInUrlDelimiterStart = "" Or IsNothing(NameInUrlDelimiterStart) Then
                            ' In VB, comparing a string to Nothing with = is the same test as
                            ' comparing it to "", so each delimiter counts as unset when null or
                            ' empty. Only when both are unset is the value closed by
                            ' ValueInUrlDelimiter alone.
                            If (ExtraStringInUrlDelimiterStart = Nothing Or ExtraStringInUrlDelimiterStart = "") AndAlso (ExtraStringInUrlDelimiterEnd = Nothing Or ExtraStringInUrlDelimiterEnd = "") Then
                                ' Resumes at the first ValueInUrlDelimiter after the name and
                                ' keeps that delimiter, so the path stays joined. With NameInUrl
                                ' "c" and ValueInUrlDelimiter "/", "/forum/c12/t5/" matches at 6,
                                ' strStart is "/forum", IndexOf("/", 8) is 10, and the result is
                                ' "/forum/t5/". If no delimiter follows, IndexOf returns -1 and
                                ' Substring throws ArgumentOutOfRangeException.
                                strStart &= url.Substring(url.IndexOf(ValueInUrlDelimiter, NameMatch.Index + strName.Length))
                            Else
                                ' The cut runs up to ExtraStringInUrlDelimiterEnd, and that end
                                ' delimiter itself is kept in the result. The branch with a start
                                ' delimiter steps past it instead.
                                strStart &= url.Substring(url.IndexOf(ExtraStringInUrlDelimiterEnd, NameMatch.Index + strName.Length))
                            End If
                        Else
                            ' With a start delimiter set, the cut starts at ValueInUrlDelimiter.
                            ' With extra-string delimiters set, everything up to and including
                            ' ExtraStringInUrlDelimiterEnd goes, so the extra string that
                            ' AddVirtualVariableAndValueFromUrl appended goes with the value.
                            If (ExtraStringInUrlDelimiterStart = Nothing Or ExtraStringInUrlDelimiterStart = "") AndAlso (ExtraStringInUrlDelimiterEnd = Nothing Or ExtraStringInUrlDelimiterEnd = "") Then
                                ' Keeps ValueInUrlDelimiter right after the text that preceded the
                                ' start delimiter. With start "-", name "p" and
                                ' ValueInUrlDelimiter ".", "list-p3.aspx" matches at 4,
                                ' IndexOf(".", 6) is 7, and the result is "list.aspx".
                                strStart &= url.Substring(url.IndexOf(ValueInUrlDelimiter, NameMatch.Index + strName.Length))
                            Else
                                ' Adding ExtraStringInUrlDelimiterEnd.Length steps past the end
                                ' delimiter. The start delimiter, name, value, extra string and
                                ' end delimiter all leave the url together.
                                strStart &= url.Substring(url.IndexOf(ExtraStringInUrlDelimiterEnd, NameMatch.Index + strName.Length) + ExtraStringInUrlDelimiterEnd.Length)
                            End If
                        End If
                    Else
                        strStart = url
                    End If

                    Return strStart

                End Function
                ''' <summary>
                ''' Writes NameInUrl and value into url, closed by ValueInUrlDelimiter, and, when
                ''' extra-string delimiters are set, followed by ExtraString and
                ''' ExtraStringInUrlDelimiterEnd. Whether the marker goes after the last "/" or at
                ''' the end of url depends on NameInUrlDelimiterStart.
                ''' RemoveVirtualVariableAndValueFromUrl reads the same layout on the same instance.
                ''' </summary>
                Public Function AddVirtualVariableAndValueFromUrl(ByVal url As String, ByVal value As String, Optional ByVal ExtraString As String = Nothing, Optional ByVal _LanguageMode As eUrlVirtualVariableLanguageMode = eUrlVirtualVariableLanguageMode.Language, Optional ByVal LanguageId As String = Nothing, Optional ByVal CultureId As String = Nothing) As String
                    Dim strStart As String = ""

                    If (IsNothing(ExtraStringInUrlDelimiterEnd) OrElse ExtraStringInUrlDelimiterEnd.Equals("")) AndAlso Not IsNothing(ExtraStringInUrlDelimiterStart) AndAlso ExtraStringInUrlDelimiterEnd <> "" Then

                    ElseIf (ExtraStringInUrlDelimiterStart = Nothing Or ExtraStringInUrlDelimiterStart = "") AndAlso (ExtraStringInUrlDelimiterEnd = Nothing Or ExtraStringInUrlDelimiterEnd = "") Then
                        If NameInUrlDelimiterStart = "" Or IsNothing(NameInUrlDelimiterStart) Then
                            ' Without a start delimiter the marker becomes a path segment right
                            ' after the last "/", and the text after that slash follows it. With
                            ' NameInUrl "c", value "12" and ValueInUrlDelimiter "/",
                            ' "/forum/index.aspx" has its last "/" at 6, giving
                            ' "/forum/c12/index.aspx". With no "/" at all, LastIndexOf gives -1,
                            ' the prefix is empty and the marker goes in front.
                            strStart = url.Substring(0, url.LastIndexOf("/") + 1) & Me.NameInUrl & value & ValueInUrlDelimiter
                            strStart &= url.Substring(url.LastIndexOf("/") + 1)
                        Else
                            ' With a start delimiter the marker is appended at the very end of
                            ' url. With start "-", name "p", value "3" and ValueInUrlDelimiter
                            ' ".", "list" becomes "list-p3.".
                            Dim res() As String = {url, NameInUrlDelimiterStart, NameInUrl, value, ValueInUrlDelimiter}
                            strStart = String.Concat(res)
                        End If
                    Else
                        ' At least one extra-string delimiter is set here. String.Concat writes a
                        ' Nothing element as empty, so a missing ExtraString leaves just the end
                        ' delimiter after the value.
                        If Me.NameInUrlDelimiterStart = "" Or IsNothing(NameInUrlDelimiterStart) Then
                            ' Only the part up to and including the last "/" is kept. Any text
                            ' after that slash is not carried over, unlike the plain layout above.
                            Dim res() As String = {url.Substring(0, url.LastIndexOf("/") + 1), NameInUrl, value, ValueInUrlDelimiter, ExtraString, ExtraStringInUrlDelimiterEnd}
                            strStart = String.Concat(res)
                        Else
                            ' The whole url is kept and the start delimiter, name, value, value
                            ' delimiter, extra string and end delimiter are appended in that
                            ' order.
                            Dim res() As String = {url, Me.NameInUrlDelimiterStart, NameInUrl, value, ValueInUrlDelimiter, ExtraString, ExtraStringInUrlDelimiterEnd}
                            strStart = String.Concat(res)
                        End If
                    End If

                    Return strStart

                End Function

                ''' <summary>
                ''' A DropDownList filled from a single string of comma-separated "value=text"
                ''' pairs.
                ''' </summary>
                Private Class ArrValuePerLanguage
                    Inherits DropDownList
                    ''' <summary>
                    ''' Each pair is split on "=": the part before it becomes the item's value and
                    ''' the part after it becomes the text. So "en=English,es=Spanish" yields items
                    ''' shown as English and Spanish, with values "en" and "es", in string order. A
                    ''' pair without "=" makes index 1 out of range and throws
                    ''' IndexOutOfRangeException, as does an empty string. Text after a second "="
                    ''' is dropped. Spaces after a comma stay in the value.
                    ''' </summary>
                    Public Sub New(ByVal arrLanguageValues As String)
                        For Each strLng As String In arrLanguageValues.Split(","c)
                            Me.Items.Add(New ListItem(strLng.Split("="c)(1), strLng.Split("="c)(0)))
                        Next
                    End Sub
                End Class

                ''' <summary>
                ''' Members carry explicit Integer values, so reordering or inserting members does
                ''' not change the number each existing one converts to.
                ''' </summary>
                Public Enum eForumAction As Integer
                    Home = 0
                    Threads = 1
                    Posts = 2
                End Enum

                ''' <summary>
                ''' Values are set explicitly, so the Integer for each variable kind stays fixed
                ''' when members are added.
                ''' </summary>
                Public Enum eUrlVariableType As Integer
                    Language = 0
                    Culture = 1
                    Category = 2
                    Thread = 3
                    PageOfPagination = 4
                    BusinessIdType = 5
                    ThreadIdType = 6
                    PageOfPaginationIdType = 7
                End Enum

                ''' <summary>
                ''' Both URL methods above take this as their optional _LanguageMode parameter, with
                ''' Language (1) as the default.
                ''' </summary>
                Public Enum eUrlVirtualVariableLanguageMode As Integer
                    Basic = 0
                    Language = 1
                    LanguageAndCulture = 2
                    Language_CulturePerLanguage = 3
                End Enum
            End Class


            ''' <summary>
            '''You can decide to add a user to this software that is only valid for this domain or append to some Enterprise of Domains
            '''In that case the user will be valid under every Domain of that Enterprise
            ''' </summary>
            ''' <remarks></remarks>
            Public Class User

#Region "properties"
                ''' <summary>
                ''' Each User creates its own DataProvider, which the constructor uses for its
                ''' single lookup.
                ''' </summary>
                Private DataProvider As New DataProvider
                ''' <summary>
                ''' Integer fields default to 0, and after a failed lookup they all stay 0.
                ''' </summary>
                Private _DomainId, _UserId, _DefaultCourseId, _GMT, _Privacy, _ForumId, _UserTypeIdForThisForumId As Integer
                Private _Name, _Email, _Password, _DefaultLanguageId, _DefaultCultureId, _RegistreredIP, _LastLogonIP, _IM_Yahoo, _IM_ICQ, _IM_AOL, _IM_MSN, _IM_Skype, _IM_Other As String
                Private _Newsletters As Boolean
                Private _RegistreredDateTime, _LastLogonDateTime As DateTime
                Private _CustomUserTitle, _Location, _Occupation, _Hobbies, _HomepageUrl, _AvatarPictureUrl, _ProfilePictureUrl, _Signature As String
                Private _EnableInvisibleMode, _AutomaticThreadSubscription, _AllowMembersSendMeEmail As Boolean
                Private _AllowMembersSendMePM, _ReceiveNotificationsOfNewPM, _ShowPopUpOfNewPM As Boolean
                ''' <summary>
                ''' Stays Nothing unless the constructor receives both a language id and a culture
                ''' id.
                ''' </summary>
                Private _CustomFieldsWithValues As Domain.User.CustomField.Names.Values
#End Region


                ''' <summary>
                ''' Get the Domain Reference ID
                ''' </summary>
                ''' <value></value>
                ''' <returns></returns>
                ''' <remarks></remarks>
                Public Property DomainId() As Integer
                    Get
                        Return _DomainId
                    End Get
                    Set(ByVal val As Integer)
                        _DomainId = val
                    End Set
                End Property
                ''' <summary>
                ''' Get the User ID
                ''' </summary>
                ''' <value></value>
                ''' <returns></returns>
                ''' <remarks></remarks>
                Public Property UserId() As Integer
                    Get
                        Return _UserId
                    End Get
                    Set(ByVal val As Integer)
                        ' The constructor sets 0 here to mark a failed lookup, so assigning 0
                        ' later makes the object look unfound.
                        _UserId = val
                    End Set
                End Property
                Public Property Name() As String
                    Get
                        Return _Name
                    End Get
                    Set(ByVal val As String)
                        _Name = val
                    End Set
                End Property
                Public Property Email() As String
                    Get
                        Return _Email
                    End Get
                    Set(ByVal val As String)
                        _Email = val
                    End Set
                End Property
                Public Property Password() As String
                    Get
                        Return _Password
                    End Get
                    Set(ByVal val As String)
                        _Password = val
                    End Set
                End Property
                Public Property Newsletters() As Boolean
                    Get
                        Return _Newsletters
                    End Get
                    Set(ByVal val As Boolean)
                        _Newsletters = val
                    End Set
                End Property
                Public Property DefaultLanguageId() As String
                    Get
                        Return _DefaultLanguageId
                    End Get
                    Set(ByVal val As String)
                        _DefaultLanguageId = val
                    End Set
                End Property
                Public Property DefaultCultureId() As String
                    Get
                        Return _DefaultCultureId
                    End Get
                    Set(ByVal val As String)
                        _DefaultCultureId = val
                    End Set
                End Property
                Public Property RegistreredDateTime() As DateTime
                    Get
                        Return _RegistreredDateTime
                    End Get
                    Set(ByVal val As DateTime)
                        _RegistreredDateTime = val
                    End Set
                End Property
                Public Property RegistreredIP() As String
                    Get
                        Return _RegistreredIP
                    End Get
                    Set(ByVal val As String)
                        _RegistreredIP = val
                    End Set
                End Property
                Public Property LastLogonDateTime() As DateTime
                    Get
                        Return _LastLogonDateTime
                    End Get
                    Set(ByVal val As DateTime)
                        _LastLogonDateTime = val
                    End Set
                End Property
                Public Property LastLogonIP() As String
                    Get
                        Return _LastLogonIP
                    End Get
                    Set(ByVal val As String)
                        _LastLogonIP = val
                    End Set
                End Property
                Public Property GMT() As Integer
                    Get
                        Return _GMT
                    End Get
                    Set(ByVal val As Integer)
                        _GMT = val
                    End Set
                End Property
                ''' <summary>
                ''' The constructor fills this from the Privacy column through CStr and then CInt.
                ''' </summary>
                Public Property Privacy() As Integer
                    Get
                        Return _Privacy
                    End Get
                    Set(ByVal val As Integer)
                        _Privacy = val
                    End Set
                End Property
                Public Property IM_Yahoo() As String
                    Get
                        Return _IM_Yahoo
                    End Get
                    Set(ByVal val As String)
                        _IM_Yahoo = val
                    End Set
                End Property
                Public Property IM_ICQ() As String
                    Get
                        Return _IM_ICQ
                    End Get
                    Set(ByVal val As String)
                        _IM_ICQ = val
                    End Set
                End Property
                Public Property IM_AOL() As String
                    Get
                        Return _IM_AOL
                    End Get
                    Set(ByVal val As String)
                        _IM_AOL = val
                    End Set
                End Property
                Public Property IM_MSN() As String
                    Get
                        Return _IM_MSN
                    End Get
                    Set(ByVal val As String)
                        _IM_MSN = val
                    End Set
                End Property
                Public Property IM_Skype() As String
                    Get
                        Return _IM_Skype
                    End Get
                    Set(ByVal val As String)
                        _IM_Skype = val
                    End Set
                End Property
                Public Property IM_Other() As String
                    Get
                        Return _IM_Other
                    End Get
                    Set(ByVal val As String)
                        _IM_Other = val
                    End Set
                End Property
                Public Property CustomUserTitle() As String
                    Get
                        Return _CustomUserTitle
                    End Get
                    Set(ByVal val As String)
                        _CustomUserTitle = val
                    End Set
                End Property
                Public Property Location() As String
                    Get
                        Return _Location
                    End Get
                    Set(ByVal val As String)
                        _Location = val
                    End Set
                End Property
                Public Property Occupation() As String
                    Get
                        Return _Occupation
                    End Get
                    Set(ByVal val As String)
                        _Occupation = val
                    End Set
                End Property
                Public Property Hobbies() As String
                    Get
                        Return _Hobbies
                    End Get
                    Set(ByVal val As String)
                        _Hobbies = val
                    End Set
                End Property
                Public Property HomepageUrl() As String
                    Get
                        Return _HomepageUrl
                    End Get
                    Set(ByVal val As String)
                        _HomepageUrl = val
                    End Set
                End Property
                Public Property AvatarPictureUrl() As String
                    Get
                        Return _AvatarPictureUrl
                    End Get
                    Set(ByVal val As String)
                        _AvatarPictureUrl = val
                    End Set
                End Property
                Public Property ProfilePictureUrl() As String
                    Get
                        Return _ProfilePictureUrl
                    End Get
                    Set(ByVal val As String)
                        _ProfilePictureUrl = val
                    End Set
                End Property
                Public Property Signature() As String
                    Get
                        Return _Signature
                    End Get
                    Set(ByVal val As String)
                        _Signature = val
                    End Set
                End Property
                Public Property EnableInvisibleMode() As Boolean
                    Get
                        Return _EnableInvisibleMode
                    End Get
                    Set(ByVal val As Boolean)
                        _EnableInvisibleMode = val
                    End Set
                End Property
                Public Property AutomaticThreadSubscription() As Boolean
                    Get
                        Return _AutomaticThreadSubscription
                    End Get
                    Set(ByVal val As Boolean)
                        _AutomaticThreadSubscription = val
                    End Set
                End Property
                Public Property AllowMembersSendMeEmail() As Boolean
                    Get
                        Return _AllowMembersSendMeEmail
                    End Get
                    Set(ByVal val As Boolean)
                        _AllowMembersSendMeEmail = val
                    End Set
                End Property
                Public Property AllowMembersSendMePM() As Boolean
                    Get
                        Return _AllowMembersSendMePM
                    End Get
                    Set(ByVal val As Boolean)
                        _AllowMembersSendMePM = val
                    End Set
                End Property
                Public Property ReceiveNotificationsOfNewPM() As Boolean
                    Get
                        Return _ReceiveNotificationsOfNewPM
                    End Get
                    Set(ByVal val As Boolean)
                        _ReceiveNotificationsOfNewPM = val
                    End Set
                End Property
                Public Property ShowPopUpOfNewPM() As Boolean
                    Get
                        Return _ShowPopUpOfNewPM
                    End Get
                    Set(ByVal val As Boolean)
                        _ShowPopUpOfNewPM = val
                    End Set
                End Property
                ''' <summary>
                ''' Get the Forum ID where this user is enabled to post
                ''' </summary>
                ''' <value></value>
                ''' <returns></returns>
                ''' <remarks></remarks>
                Public Property ForumId() As Integer
                    Get
                        Return _ForumId
                    End Get
                    Set(ByVal val As Integer)
                        _ForumId = val
                    End Set
                End Property
                ''' <summary>
                ''' Get the type of user under the secuence of Super User, Admin User, Moderator User and Regular User only for this Forum ID
                ''' </summary>
                ''' <value></value>
                ''' <returns></returns>
                ''' <remarks></remarks>
                Public Property UserTypeIdForThisForumId() As Integer
                    Get
                        Return _UserTypeIdForThisForumId
                    End Get
                    Set(ByVal val As Integer)
                        _UserTypeIdForThisForumId = val
                    End Set
                End Property

                ''' <summary>
                ''' Setting UserId or DomainId afterwards does not reload these values, which stay
                ''' as built or as last assigned.
                ''' </summary>
                Public Property CustomFieldsWithValues() As Domain.User.CustomField.Names.Values
                    Get
                        Return _CustomFieldsWithValues
                    End Get
                    Set(ByVal val As Domain.User.CustomField.Names.Values)
                        _CustomFieldsWithValues = val
                    End Set
                End Property

                ''' <summary>
                ''' Looks up one user by domain, forum, email and password through the stored
                ''' procedure [Users.SelectFromForumByDomainIdEmailAndPassword] and copies the first
                ''' returned row into the properties. With no match every property keeps its default
                ''' and UserId is 0, which lets callers detect a failed lookup. DomainId and ForumId
                ''' are not set in that case either.
                ''' </summary>
                Public Sub New(ByVal DomainId As Integer, ByVal ForumId As Integer, ByVal Email As String, ByVal Password As String, Optional ByVal LanguageId As String = Nothing, Optional ByVal CultureId As String = Nothing)
                    Dim dt As DataTable
                    Dim arr As New ArrayList
                    ' Each parameter is a single string joining name, value and SqlDbType name
                    ' with "|". The NVarChar ones also get a length: 128 for email, 64 for
                    ' password. Integers are concatenated as their decimal text.
                    arr.Add("@DomainId|" & DomainId & "|System.Data.SqlDbType.Int")
                    arr.Add("@ForumId|" & ForumId & "|System.Data.SqlDbType.Int")
                    arr.Add("@Email|" & Email & "|System.Data.SqlDbType.NVarChar|128")
                    arr.Add("@Password|" & Password & "|System.Data.SqlDbType.NVarChar|64")
                    dt = DataProvider.GetDataTable("[Users.SelectFromForumByDomainIdEmailAndPassword]", CommandType.StoredProcedure, arr, True)
                    ' Only the row count and the first row are read, so any further rows are
                    ' ignored.
                    If dt.Rows.Count = 0 Then
                        Me.UserId = 0
                    Else
                        ' DomainId and ForumId come from the arguments, not from the row, and are
                        ' set only on a match.
                        Me.DomainId = DomainId
                        ' Every column read below must hold a value, because converting DBNull to
                        ' String, Integer, Boolean or DateTime throws InvalidCastException and
                        ' aborts construction.
                        Me.UserId = dt.Rows(0)("UserId")
                        Me.Name = dt.Rows(0)("Name")
                        Me.Email = dt.Rows(0)("Email")
                        Me.Password = dt.Rows(0)("Password")
                        Me.Newsletters = dt.Rows(0)("Newsletters")
                        Me.DefaultLanguageId = dt.Rows(0)("DefaultLanguageId")
                        Me.DefaultCultureId = dt.Rows(0)("DefaultCultureId")
                        Me.RegistreredDateTime = dt.Rows(0)("RegistreredDateTime")
                        Me.RegistreredIP = dt.Rows(0)("RegistreredIP")
                        Me.LastLogonDateTime = dt.Rows(0)("LastLogonDateTime")
                        Me.LastLogonIP = dt.Rows(0)("LastLogonIP")
                        Me.GMT = dt.Rows(0)("GMT")
                        ' Reading through CStr then CInt accepts either a numeric column or
                        ' numeric text, e.g. "2" becomes 2. Non-numeric text throws
                        ' InvalidCastException.
                        Me.Privacy = CInt(CStr(dt.Rows(0)("Privacy")))
                        Me.IM_Yahoo = dt.Rows(0)("IM_Yahoo")
                        Me.IM_ICQ = dt.Rows(0)("IM_ICQ")
                        Me.IM_AOL = dt.Rows(0)("IM_AOL")
                        Me.IM_MSN = dt.Rows(0)("IM_MSN")
                        Me.IM_Skype = dt.Rows(0)("IM_Skype")
                        Me.IM_Other = dt.Rows(0)("IM_Other")
                        Me.CustomUserTitle = dt.Rows(0)("CustomUserTitle")
                        Me.Location = dt.Rows(0)("Location")
                        Me.Occupation = dt.Rows(0)("Occupation")
                        Me.Hobbies = dt.Rows(0)("Hobbies")
                        Me.HomepageUrl = dt.Rows(0)("HomepageUrl")
                        Me.AvatarPictureUrl = dt.Rows(0)("AvatarPictureUrl")
                        Me.ProfilePictureUrl = dt.Rows(0)("ProfilePictureUrl")
                        Me.Signature = dt.Rows(0)("Signature")
                        Me.EnableInvisibleMode = dt.Rows(0)("EnableInvisibleMode")
                        Me.AutomaticThreadSubscription = dt.Rows(0)("AutomaticThreadSubscription")
                        Me.AllowMembersSendMeEmail = dt.Rows(0)("AllowMembersSendMeEmail")
                        Me.AllowMembersSendMePM = dt.Rows(0)("AllowMembersSendMePM")
                        Me.ReceiveNotificationsOfNewPM = dt.Rows(0)("ReceiveNotificationsOfNewPM")
                        Me.ShowPopUpOfNewPM = dt.Rows(0)("ShowPopUpOfNewPM")
                        Me.ForumId = ForumId
                        ' The row's UserTypeId column lands in UserTypeIdForThisForumId, since the
                        ' lookup was made for this one forum.
                        Me.UserTypeIdForThisForumId = dt.Rows(0)("UserTypeId")
                        ' Custom field values are built from DomainId and the UserId just read,
                        ' and only when both LanguageId and CultureId are given. If either is
                        ' missing, CustomFieldsWithValues stays Nothing.
                        If Not IsNothing(LanguageId) AndAlso Not IsNothing(CultureId) Then Me.CustomFieldsWithValues = New Domain.User.CustomField.Names.Values(DomainId, UserId, LanguageId, CultureId)
                    End If

                End Sub
            End Class
        End Class
        Partial Public Class Page
            ''' <summary>
            ''' Each Page creates its own DataProvider instance together with the object.
            ''' </summary>
            Private DataProvider As New DataProvider
            ''' <summary>
            ''' These ids are plain Integers, so each reads 0 until assigned.
            ''' </summary>
            Private _DomainId, _PathId, _PageId, _ParentPageId As Integer
            ''' <summary>
            ''' ClassificationId and the include flags are nullable, so Nothing (not set) stays
            ''' distinct from 0 or False.
            ''' </summary>
            Private _ClassificationId As Nullable(Of Integer)
            Private _IncludeMetasFromParentPages As Nullable(Of Boolean)
            Private _IncludeMetasInParentPages As Nullable(Of Boolean)
            Private _IncludeLinkAlternateOfParentPages As Nullable(Of Boolean)
            Private _IncludeLinkAlternateToParentPages As Nullable(Of Boolean)
            Public Property DomainId() As Integer
                Get
                    Return _DomainId
                End Get
                Set(ByVal val As Integer)
                    _DomainId = val
                End Set
            End Property
            Public Property PathId() As Integer
                Get
                    Return _PathId
                End Get
                Set(ByVal val As Integer)
                    _PathId = val
                End Set
            End Property
            Public Property PageId() As Integer
                Get
                    Return _PageId
                End Get
                Set(ByVal val As Integer)
                    _PageId = val
                End Set
            End Property
            Public Property ParentPageId() As Integer
                Get
                    Return _ParentPageId
                End Get
                Set(ByVal val As Integer)
                    _ParentPageId = val
                End Set
            End Property
            Public Property ClassificationId() As Nullable(Of Integer)
                Get
                    Return _ClassificationId
                End Get
                Set(ByVal val As Nullable(Of Integer))
                    _ClassificationId = val
                End Set
            End Property
            ''' <summary>
            ''' Tri-state flag: True, False, or Nothing when not set, which a caller must test with
            ''' HasValue before reading Value.
            ''' </summary>
            Public Property IncludeMetasFromParentPages() As Nullable(Of Boolean)
                Get
                    Return _IncludeMetasFromParentPages
                End Get
                Set(ByVal val As Nullable(Of Boolean))
                    _IncludeMetasFromParentPages = val
                End Set
            End Property
            Public Property IncludeMetasInParentPages() As Nullable(Of Boolean)
                Get
                    Return _IncludeMetasInParentPages
                End Get
                Set(ByVal val As Nullable(Of Boolean))
                    _IncludeMetasInParentPages = val
                End Set
            End Property
            Public Property IncludeLinkAlternateOfParentPages() As Nullable(Of Boolean)
                Get
                    Return _IncludeLinkAlternateOfParentPages
                End Get
                Set(ByVal val As Nullable(Of Boolean))
                    _IncludeLinkAlternateOfParentPages = val
                End Set
            End Property

            Partial Public Class Language
                ''' <summary>
                ''' Page.Language keeps its own _PageId field, apart from the outer Page's.
                ''' </summary>
                Private _PageId As Integer
                Private _Name As String
                Private _FileName As String
                Private _Code As String
                Private _FullCode As String
                ''' <summary>
                ''' The four cache settings are nullable Integers, so Nothing marks one as not set,
                ''' distinct from 0.
                ''' </summary>
                Private _Cached, _Cache, _CacheWithIncludeFiles, _CacheMode As Nullable(Of Integer)
                Public Property DomainId() As Integer
                    Get
                        Return _DomainId
                    End Get
                    Set(ByVal val As Integer)
                        _DomainId = val
                    End Set
                End Property
                Public Property PathId() As Integer
                    Get
                        Return _PathId
                    End Get
                    Set(ByVal val As Integer)
                        _PathId = val
                    End Set
                End Property
                Public Property PageId() As Integer
                    Get
                        Return _PageId
                    End Get
                    Set(ByVal val As Integer)
                        _PageId = val
                    End Set
                End Property
                Public Property LanguageId() As String
                    Get
                        Return _LanguageId
                    End Get
                    Set(ByVal val As String)
                        _LanguageId = val
                    End Set
                End Property
                Public Property CultureId() As String
                    Get
                        Return _CultureId
                    End Get
                    Set(ByVal val As String)
                        _CultureId = val
                    End Set
                End Property
                Public Property Name() As String
                    Get
                        Return _Name
                    End Get
                    Set(ByVal val As String)
                        _Name = val
                    End Set
                End Property
                Public Property FileName() As String
                    Get
                        Return _FileName
                    End Get
                    Set(ByVal val As String)
                        _FileName = val
                    End Set
                End Property
                Public Property Code() As String
                    Get
                        Return _Code
                    End Get
                    Set(ByVal val As String)
                        _Code = val
                    End Set
                End Property
                Public Property Cached() As Nullable(Of Integer)
                    Get
                        Return _Cached
                    End Get
                    Set(ByVal val As Nullable(Of Integer))
                        _Cached = val
                    End Set
                End Property
                Public Property Cache() As Nullable(Of Integer)
                    Get
                        Return _Cache
                    End Get
                    Set(ByVal val As Nullable(Of Integer))
                        _Cache = val
                    End Set
                End Property
                Public Property CacheWithIncludeFiles() As Nullable(Of Integer)
                    Get
                        Return _CacheWithIncludeFiles
                    End Get
                    Set(ByVal val As Nullable(Of Integer))
                        _CacheWithIncludeFiles = val
                    End Set
                End Property
                Public Property CacheMode() As Nullable(Of Integer)
                    Get
                        Return _CacheMode
                    End Get
                    Set(ByVal val As Nullable(Of Integer))
                        _CacheMode = val
                    End Set
                End Property

                Public Property RedirectTo() As String
                    Get
                        Return _RedirectTo
                    End Get
                    Set(ByVal val As String)
                        _RedirectTo = val
                    End Set
                End Property
                Public Property RedirectLanguageId() As String
                    Get
                        Return _RedirectLanguageId
                    End Get
                    Set(ByVal val As String)
                        _RedirectLanguageId = val
                    End Set
                End Property
                Public Property RedirectCultureId() As String
                    Get
                        Return _RedirectCultureId
                    End Get
                    Set(ByVal val As String)
                        _RedirectCultureId = val
                    End Set
                End Property

                ''' <summary>
                ''' Theme is a plain Boolean, unlike the nullable settings above, so it reads False
                ''' until set.
                ''' </summary>
                Public Property Theme() As Boolean
                    Get
                        Return _Theme
                    End Get
                    Set(ByVal val As Boolean)
                        _Theme = val
                    End Set
                End Property
                ''' <summary>
                ''' FullCode is stored separately from Code, and neither is derived from the other
                ''' here.
                ''' </summary>
                Public Property FullCode() As String
                    Get
                        Return _FullCode
                    End Get
                    Set(ByVal val As String)
                        _FullCode = val
                    End Set
                End Property
            End Class
            Public Sub New(ByVal PageId As Integer)

            End Sub
        End Class
    End Class
End Class
