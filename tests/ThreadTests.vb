Imports System.Web.UI.WebControls
Imports Forum = GarmeRix.Libraries.Enterprises.Enterprise.Domain.Forum
Imports Threads = GarmeRix.Libraries.Enterprises.Enterprise.Domain.Forum.Category.Threads

''' <summary>
''' Enterprises, the forum: threads, posts, ratings and member sign-in, against the forum of
''' example.com in seed.sql.
''' </summary>
Public Class ThreadTests
    Inherits WebTest

    ''' <summary>
    ''' Flattens each item to Text=Value so a whole list compares in one assertion, e.g. text EN
    ''' with value ALL gives EN=ALL.
    ''' </summary>
    Private Shared Function Pairs(ByVal Items As List(Of ListItem)) As String()
        Return Items.Select(Function(I) I.Text & "=" & I.Value).ToArray()
    End Function

    <Fact>
    Public Sub ThreadsOfALanguagePagedInTheOrderAskedWithCountsOfEveryMatch()
        Dim English As New Threads.Languages(1, "EN", "ALL")
        Assert.Equal({2, 1}, English.Cast(Of Forum.Category.Thread.Language).Select(Function(T) T.ThreadId))
        ' Both counts are 2 here, but at 72 they are 3 and 2, so the two counts need not agree.
        Assert.Equal({2, 2}, {English.CountNr, English.CountNrAsPerUniqueThreads})
        Dim First As Forum.Category.Thread.Language = English(1)
        Assert.Equal({"Welcome thread", "Member", "General"}, {First.Thread, First.Creator, First.CategoryName})
        ' Overall figures (4 posts, 10 views) sit beside the figures for this language and culture
        ' (3 posts, 7 views).
        Assert.Equal({4, 10, 3, 7}, {First.PostsNr, First.Views, First.PostsNrPerLangCult, First.ViewsPerLangCult})
        ' Ordered by per-culture views ascending, this call returns a single thread while its
        ' counts report 3 and 2, so the counts cover every match and not just the rows returned.
        Dim ByViews As Threads.Languages = New Forum.Category(1, "EN").GetThreads(Nothing, Nothing, 2, Threads.Languages.eOrderBy.ViewsPerLangCult, "ASC", 1)
        Assert.Equal({3, 2}, {ByViews.CountNr, ByViews.CountNrAsPerUniqueThreads})
        Assert.Equal("Second thread", Assert.Single(ByViews.Cast(Of Forum.Category.Thread.Language)).Thread)
        ' A thread whose creator is absent reads CreatorId as 0 instead of failing.
        Assert.Equal(0, English(0).CreatorId)
        Dim ByPosts As New Threads.Languages(1, "EN", "ALL", 1, Threads.Languages.eOrderBy.PostsNrPerLangCult, "ASC")
        ' Ordering by per-culture posts ascending still puts thread 2 before thread 1.
        Assert.Equal({2, 1}, ByPosts.Cast(Of Forum.Category.Thread.Language).Select(Function(T) T.ThreadId))
    End Sub

    <Fact>
    Public Sub LanguagesOfAThreadAndOfARepliesCategory()
        ' Each language comes back with the native name and code as text and the culture as value.
        Assert.Equal({"English|EN=ALL", "español|ES=ALL"}, Pairs(New Forum.Category.Thread().GetAvailableLanguagesCulturesWithNativeName(1)))
        Dim Post As New Forum.Category.Thread.Post()
        Assert.Equal({"EN=ALL", "ES=ALL"}, Pairs(Post.GetAvailableLanguagesCulturesPerThreadToReply(1, 1)))
        ' A third argument changes the Spanish culture offered from ALL to MX.
        Assert.Equal({"EN=ALL", "ES=MX"}, Pairs(Post.GetAvailableLanguagesCulturesPerThreadToReply(1, 3, 3)))
        ' No languages to reply in gives an empty list, not Nothing.
        Assert.Empty(Post.GetAvailableLanguagesCulturesPerThreadToReply(2, 1, 1))
    End Sub

    <Fact>
    Public Sub PostsOfAThreadPagedWithTheirTotal()
        Dim Page As New Forum.Category.Thread.Posts(1, "EN", "ALL", 2, 1)
        Dim Welcome As Forum.Category.Thread.Post = Page.Cast(Of Forum.Category.Thread.Post).Single()
        ' The total counts every post of the thread in that language and culture, not just the one
        ' post on this page.
        Assert.Equal(3, Page.CountNrTotalPerThreadPerLangPerCult)
        Assert.Equal({2, 1, 2}, {Welcome.PostId, Welcome.PostIdToReply, Welcome.CreatorId})
        ' The stored keywords keep the apostrophe; at 115 the written tag has it dropped inside
        ' the single-quoted attribute.
        Assert.Equal({"Welcome thread", "Mod", "welcome, it's hello"}, {Welcome.Thread, Welcome.Creator, Welcome.MetaKeywords})
        Dim Guests As New Forum.Category.Thread.Posts(1, "EN", "ALL", 3)
        Dim Guest As Forum.Category.Thread.Post = Guests(0)
        ' A guest post has CreatorId 0 and at 98 a Creator of Nothing; Spanish with no culture
        ' still counts one post.
        Assert.Equal({0, 1}, {Guest.CreatorId, New Forum.Category.Thread.Posts(1, "ES", Nothing).CountNrTotalPerThreadPerLangPerCult})
        Assert.Null(Guest.Creator)
    End Sub

    <Fact>
    Public Sub RelatedPostsWithAndWithoutTheCreator()
        Assert.Equal({2, 3}, New Forum.Category.Thread.Posts(1, 1).Cast(Of Forum.Category.Thread.Post).Select(Function(P) P.PostId))
        ' With the third argument, one related post remains, and the fields that call leaves
        ' unread stay at CreatorId 0 and an empty Thread.
        Dim ByMod As Forum.Category.Thread.Post = New Forum.Category.Thread.Posts(1, 1, 2).Cast(Of Forum.Category.Thread.Post).Single()
        Assert.Equal({2, 0}, {ByMod.PostId, ByMod.CreatorId})
        Assert.Equal("", ByMod.Thread)
    End Sub

    <Fact>
    Public Sub PostWritesTheTitleAndKeywords()
        Dim First As New Forum.Category.Thread.Posts(1, "EN", "ALL", 1, 1)
        Dim Welcome As Forum.Category.Thread.Post = First(0)
        Dim Html As String = ForumTests.RenderedWith(Sub(Page) Welcome.WriteMetaTags(Page))
        ' The pattern allows whitespace around the title text.
        Assert.Matches("<title>\s*Welcome thread\s*</title>", Html)
        Assert.Contains("<meta name='keywords' lang='EN' content='welcome, its hello'/>", Html)
    End Sub

    <Fact>
    Public Sub RatingRecordsAScoreOncePerAddressAndRefusesOthers()
        ' Records a score of 4 for thread 3, so the average is 4 from one rating dated today.
        Dim Rated As New Forum.Category.Thread.Rating(3, 4, "127.0.0.31", 3)
        Assert.Equal({3, 4, 1}, {Rated.ThreadId, Rated.Average, Rated.TotalRatings})
        Assert.Equal(Date.Today, Rated.LastRatingDate.Date)
        ' Refusal shows as ThreadId 0: a second rating from the same address, a score of 9 and an
        ' unknown thread all get it.
        Assert.Equal(0, New Forum.Category.Thread.Rating(3, 5, "127.0.0.31").ThreadId)
        Assert.Equal(0, New Forum.Category.Thread.Rating(3, 9, "127.0.0.32").ThreadId)
        Assert.Equal(0, New Forum.Category.Thread.Rating(99, 3, "127.0.0.33").ThreadId)
    End Sub

    <Fact>
    Public Sub RatingReadsTheFiguresAlsoOfAThreadNotRatedYet()
        ' The one-argument form only reads; thread 1 averages 4 over two ratings.
        Dim Welcome As New Forum.Category.Thread.Rating(1)
        Assert.Equal({1, 4, 2}, {Welcome.ThreadId, Welcome.Average, Welcome.TotalRatings})
        Assert.Equal(New Date(2026, 1, 6), Welcome.LastRatingDate)
        Dim Second As New Forum.Category.Thread.Rating(2)
        ' A thread not rated yet gives zeros and Date.MinValue instead of an exception.
        Assert.Equal({2, 0, 0}, {Second.ThreadId, Second.Average, Second.TotalRatings})
        Assert.Equal(Date.MinValue, Second.LastRatingDate)
    End Sub

    <Fact>
    Public Sub MemberSignsInWithProfileTypeAndCustomFields()
        Dim Member As New Forum.User(1, 1, "member@example.com", "secret", "EN", "ALL")
        ' The member's user type is the one of this forum, 4 in forum 1.
        Assert.Equal({3, 4, 1}, {Member.UserId, Member.UserTypeIdForThisForumId, Member.ForumId})
        Assert.Equal({"Member", "Lisbon", "Cheers", "127.0.0.13"}, {Member.Name, Member.Location, Member.Signature, Member.LastLogonIP})
        Assert.Equal({"France", "Mem"}, {Member.CustomFieldsWithValues(0).CustomValue, Member.CustomFieldsWithValues(1).Valuee})
        ' Without language and culture, the custom fields are left as Nothing.
        Assert.Null(New Forum.User(1, 1, "member@example.com", "secret").CustomFieldsWithValues)
        ' A wrong password gives UserId 0 rather than an exception.
        Assert.Equal(0, New Forum.User(1, 1, "member@example.com", "wrong").UserId)
    End Sub
End Class
