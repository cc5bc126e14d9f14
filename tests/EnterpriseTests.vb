Imports System.IO
Imports System.Net.Mail
Imports GarmeRix.Libraries.Enterprises

''' <summary>
''' Enterprises: stylesheets, domains, custom data, languages and e-mail, against the seed rows of
''' seed.sql.
''' </summary>
Public Class EnterpriseTests
    Inherits WebTest

    <Fact>
    Public Sub CssLoadsOneStylesheetAndAnUnknownIdThrows()
        ' The stylesheet is loaded by its id given as text. An id with no row fails with
        ' IndexOutOfRangeException instead of giving an empty object.
        Dim Css As New Enterprise.Css("1")
        Assert.Equal("Main", Css.Name)
        Assert.Equal(3, Css.Version)
        Assert.Equal("body { color: black; }", Css.StyleSheet)
        Assert.Throws(Of IndexOutOfRangeException)(Function() New Enterprise.Css("999"))
    End Sub

    <Fact>
    Public Sub DomainLoadsByHostNameKeepingNulls()
        ' The domain is looked up by host name. Its null columns come back in different forms: 0
        ' for the integer DomainsGroupId, an empty Nullable for AllowSubDomains and Nothing for
        ' Title. ParentDomainId 1 places it under the top domain.
        Dim Blog As New Enterprise.Domain("blog.example.com")
        Assert.Equal(2, Blog.DomainId)
        Assert.Equal(1, Blog.ParentDomainId)
        Assert.Equal(0, Blog.DomainsGroupId)
        Assert.False(Blog.AllowSubDomains.HasValue)
        Assert.Null(Blog.Title)
        Assert.Equal("ES", Blog.DefaultLanguageId)
        ' The top domain, unlike the blog, has AllowSubDomains set to True.
        Assert.True(New Enterprise.Domain("example.com").AllowSubDomains)
    End Sub

    <Fact>
    Public Sub InsertCreatesATopDomainAndASubdomainWithTheirFolders()
        Dim Top As New Enterprise.Domain()
        Dim Shop As New Enterprise.Domain()
        ' Both inserts run inside a request. The subdomain passes the top domain's DomainId and
        ' DomainsGroupId as its parent and group, and AddDefaultPage:=False keeps it without a
        ' default page.
        InRequest("http://example.com/domains.aspx",
                  Sub()
                      Assert.True(Top.Insert(1, 1, "EN", "US", "shop.example.net", Nothing, Nothing, Nothing, Nothing, Nothing))
                      Assert.True(Shop.Insert(1, 1, "ES", "ES", "tienda.shop.example.net", Nothing, Top.DomainId, Top.DomainsGroupId, Nothing, Nothing, Title:="Tienda", AddDefaultPage:=False))
                  End Sub)
        Dim Files As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Files")
        ' Under Files, both domains share the _E1, _G and _P folders named with the top domain's
        ' id, and the last two levels carry each domain's own id. For example, a top id of 5 gives
        ' _E1/_G5/_P5/_L5/_D5, and a subdomain with id 6 gets _E1/_G5/_P5/_L6/_D6.
        Assert.True(Directory.Exists(Path.Combine(Files, "_E1", "_G" & Top.DomainId, "_P" & Top.DomainId, "_L" & Top.DomainId, "_D" & Top.DomainId)))
        Assert.True(Directory.Exists(Path.Combine(Files, "_E1", "_G" & Top.DomainId, "_P" & Top.DomainId, "_L" & Shop.DomainId, "_D" & Shop.DomainId)))
        Assert.Equal(Shop.DomainId, New Enterprise.Domain().GetDomainIdByUrl("tienda.shop.example.net"))
        Assert.Equal("Tienda", New Enterprise.Domain("tienda.shop.example.net").Title)
        ' The top domain received a default page: Default.html in EN, culture ALL, with a fixed
        ' comment as its code. The subdomain was inserted without one, so its lookup gives a
        ' Nothing FileName.
        Dim Home As New Enterprise.Domain.Page.Language("shop.example.net", "/", "Default.html", "EN")
        Assert.Equal({"Default.html", "EN", "ALL", "<!-- By GarmeRix -->"}, {Home.FileName, Home.LanguageId, Home.CultureId, Home.Code})
        Assert.Null(New Enterprise.Domain.Page.Language("tienda.shop.example.net", "/", "Default.html", "ES").FileName)
        ' Setting ClassificationId to Nothing on a loaded page leaves it Nothing, so the property
        ' takes null.
        Assert.Null(New Enterprise.Domain.Page(Home.PageId) With {.ClassificationId = Nothing}.ClassificationId)
    End Sub

    <Fact>
    Public Sub DeleteRemovesTheDomain()
        Dim Gone As New Enterprise.Domain()
        InRequest("http://example.com/domains.aspx", Sub() Gone.Insert(1, 1, "EN", "US", "gone.example.net", Nothing, Nothing, Nothing, Nothing, Nothing))
        ' Delete takes the domain id plus the same two leading ids given to Insert. Afterwards,
        ' looking the host up throws IndexOutOfRangeException, just as for an id that never
        ' existed.
        Assert.True(Gone.Delete(Gone.DomainId, 1, 1))
        Assert.Throws(Of IndexOutOfRangeException)(Function() New Enterprise.Domain().GetDomainIdByUrl("gone.example.net"))
    End Sub

    <Fact>
    Public Sub DomainCollectionGivesTheHierarchyUpAndDown()
        ' The collection for the top domain 1 and the one for its subdomain 2 hold the same list,
        ' 1 then 2. It therefore walks up to the parent as well as down to the children.
        For Each DomainId As Integer In {1, 2}
            Dim Ids As New List(Of Integer)
            For Each Domain As Enterprise.Domain In New Enterprise.Domain.DomainCollection(DomainId)
                Ids.Add(Domain.DomainId)
            Next
            Assert.Equal({1, 2}, Ids)
        Next
        Dim Hierarchy As New Enterprise.Domain.DomainCollection(2)
        Dim Blog As Enterprise.Domain = Hierarchy(1)
        Assert.Equal(1, Blog.ParentDomainId)
        Assert.Equal({"ES", "blog.example.com", "Blog"}, {Blog.DefaultCultureId, Blog.Url, Blog.Name})
        Dim Unnamed As New Enterprise.Domain()
        ' The seventh Insert argument is the parent, as in the subdomain insert above, so this
        ' domain goes under 3. The collection gives its missing name as an empty string, not
        ' Nothing.
        InRequest("http://example.com/domains.aspx", Sub() Unnamed.Insert(1, 1, "EN", "GB", "unnamed.example.org", Nothing, 3, Nothing, Nothing, Nothing))
        Dim Other As New Enterprise.Domain.DomainCollection(3)
        Assert.Equal({"Other", "example.org", "", "unnamed.example.org"}, {Other(0).Name, Other(0).Url, Other(1).Name, Other(1).Url})
    End Sub

    <Fact>
    Public Sub CustomFieldNamesWithAndWithoutLanguage()
        ' In Spanish with culture ALL, the collection holds 2 names with their translation,
        ' description and data type. With Nothing for language and culture, all 4 names come back.
        Dim Spanish As New Enterprise.Domain.User.CustomField.Name.Languages(1, "ES", "ALL")
        Assert.Equal(2, Spanish.Count)
        Assert.Equal("País", Spanish(0).NameTranslated)
        Assert.Equal("", Spanish(0).Description)
        Assert.Equal("Countries", Spanish(0).CustomDataType)
        Assert.Equal(4, New Enterprise.Domain.User.CustomField.Name.Languages(1, Nothing, Nothing).Count)
    End Sub

    <Fact>
    Public Sub CustomFieldValuesOfAUser()
        ' A field bound to a data type gives the value's id, its stored text and the translation.
        ' A free-text field gives its text in Valuee, together with the translated field name.
        Dim Values As New Enterprise.Domain.User.CustomField.Names.Values(1, 1, "ES", "ALL")
        Assert.Equal(1, Values(0).CustomValueId)
        Assert.Equal("Spain", Values(0).CustomValue)
        Assert.Equal("España", Values(0).CustomValueTranslated)
        Assert.Equal("Sam", Values(1).Valuee)
        Assert.Equal("Apodo", Values(1).NameTranslated)
    End Sub

    <Fact>
    Public Sub CustomDataTypeValuesWithAndWithoutLanguage()
        ' In ES with culture MX only the Mexican wording of one value comes back; without a
        ' language, all 5 values are listed.
        Dim Mexican As New Enterprise.CustomDataType.Values.Languages(1, "ES", "MX")
        Assert.Equal(1, Mexican.Count)
        Assert.Equal("Francia de México", Mexican(0).Valuee)
        Assert.Equal("Countries", Mexican(0).CustomDataType)
        Assert.Equal(5, New Enterprise.CustomDataType.Values.Languages(1).Count)
    End Sub

    <Fact>
    Public Sub LanguagesGivesEveryLanguage()
        ' All 4 rows are listed, and a language whose name is null yields Nothing rather than an
        ' empty string.
        Dim All As New Languages
        Assert.Equal(4, All.Count)
        Assert.Equal("Español", All(2).Language)
        Assert.Null(All(3).Language)
    End Sub

    <Fact>
    Public Sub EmailSendsAnHtmlMessageToTwoRecipientsAndAFailedDeliveryThrows()
        Dim Recipients As New MailAddressCollection From {New MailAddress("ann@example.com"), New MailAddress("bob@example.com")}
        ' The receiver is created before Send so that it is listening when the message goes out;
        ' Session.Result then holds what it received, including both RCPT TO lines and the HTML
        ' body.
        Dim Receiver As New SmtpReceiver
        Assert.True(New Email().Send(Nothing, New MailAddress("site@example.com"), Recipients, "Welcome", "<b>Hello</b>"))
        Dim Message As String = Receiver.Session.Result
        Assert.Contains("RCPT TO:<ann@example.com>", Message)
        Assert.Contains("RCPT TO:<bob@example.com>", Message)
        Assert.Contains("text/html", Message)
        Assert.Contains("<b>Hello</b>", Message)
        ' This second Send has no receiver waiting for it, so the failed delivery throws
        ' SmtpException instead of returning False.
        Assert.Throws(Of SmtpException)(Function() New Email().Send(Nothing, New MailAddress("site@example.com"), Recipients, "Welcome", "<b>Hello</b>"))
    End Sub
End Class
