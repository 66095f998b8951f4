Imports CYVANIX.HTMLNewsletter
Imports DotNetNuke.Entities.Modules
Imports DotNetNuke.Services.Mail
Imports ITCrossing
Imports Xunit

' The stand-ins keep their state in Shared collections, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Each test starts on a fresh site and calls the provider as the example host does.
Public MustInherit Class SiteTest
    ''' <summary>
    ''' xUnit makes a new instance for each test, so each test gets its own provider and a fresh
    ''' Setup.
    ''' </summary>
    Protected objProvider As IPublishable = New metaPostHTMLNewsletterProvider

    Public Sub New()
        Site.Setup()
    End Sub

    ''' <summary>
    ''' Every post is published on newsletter module 71. Categories are given by name, such as
    ''' "Yourself" or "News ~ Events", as the category tree names them.
    ''' </summary>
    Protected Function Post(ByVal strTitle As String, ByVal strContent As String, ByVal ParamArray strCategories() As String) As String
        Return objProvider.NewItem(NewsletterTabModuleID, Writer, Portal, New Item With {.Title = strTitle, .Summary = "summary", .Content = strContent, .Publish = True, .Categories = strCategories})
    End Function

    ''' <summary>
    ''' Only ids are sent, the way the blog-publishing host sets an item's categories.
    ''' </summary>
    Protected Function SetCategories(ByVal strItemID As String, ByVal ParamArray strIDs() As String) As Boolean
        Return objProvider.SetItemCategories(strItemID, strIDs.Select(Function(strID) New ItemCategory With {.CategoryId = strID}).ToArray(), Writer, Portal)
    End Function

    ''' <summary>
    ''' The string id is converted to Integer for the lookup. An unknown id gives Nothing, which the
    ''' delete test relies on.
    ''' </summary>
    Protected Function Newsletter(ByVal strItemID As String) As NewsletterInfo
        Return New NewsletterController().GetNewsletterbyID(strItemID)
    End Function
End Class

Public Class NewsletterJobTests
    Inherits SiteTest

    <Fact>
    Public Sub ListsTheNewsletterModulesOnly()
        ' Of the two modules on the site, only the newsletter's tab-module id 71 is expected.
        Assert.Equal({"71"}, objProvider.GetModulesForUser(Writer, Portal, objProvider.ProviderKey).Select(Function(m) m.ModuleLevelId))
    End Sub

    <Fact>
    Public Sub NewThenGetMakesRootRelativeLinksAbsolute()
        Dim strID As String = Post("Spring", "<img src=""/logo.png""><a href=""/about"">us</a>")
        Dim objItem As Item = objProvider.GetItem(strID, Writer, Portal, ItemBase.ItemType.Page)
        Assert.Equal("Spring", objItem.Title)
        Assert.Equal("summary", objItem.Summary)
        Assert.Equal("<img src=""http://news.example.org/logo.png""><a href=""http://news.example.org/about"">us</a>", objItem.Content)
        ' The link is expected to use the portal's active tab 55 and the item's id.
        Assert.Equal("~/Default.aspx?tabid=55&ViewID=" & strID, objItem.Link)
    End Sub

    <Fact>
    Public Sub RecentGivesThatModulesNewestFirstAtMostN()
        Dim strFirst As String = Post("one", "")
        Dim strSecond As String = Post("two", "")
        Dim strThird As String = Post("three", "")
        ' This newsletter is written straight into the stub on module 999 and has the newest id,
        ' yet it must not be listed. Recent items are per module, and a count of 2 leaves the
        ' third post and the second post.
        Call New HTMLNewsletterEdit().AddNewsletter("", "", "elsewhere", 1, 999, 0, 0, True, Nothing)
        Dim objItems() As Item = objProvider.GetRecentItems(NewsletterTabModuleID, Writer, Portal, 2, IPublishable.RecentItemsRequestType.Posts, objProvider.ProviderKey)
        Assert.Equal({strThird, strSecond}, objItems.Select(Function(i) i.ItemId))
    End Sub

    <Fact>
    Public Sub EditChangesTheNewsletterAndAnUnknownIdAnswersFalse()
        Dim strID As String = Post("old", "<p>old</p>")
        ' Only ItemId, Title, Content and an empty category list are given; the edit still answers
        ' True.
        Assert.True(objProvider.EditItem(NewsletterTabModuleID, Writer, Portal, New Item With {.ItemId = strID, .Title = "new", .Content = "<p>new</p>", .Categories = {}}))
        Assert.Equal("new", Newsletter(strID).NewsletterDesc)
        Assert.Equal("<p>new</p>", Newsletter(strID).NewsletterBody)
        ' An id with no newsletter gives False rather than an exception.
        Assert.False(objProvider.EditItem(NewsletterTabModuleID, Writer, Portal, New Item With {.ItemId = "999", .Content = "", .Categories = {}}))
    End Sub

    <Fact>
    Public Sub DeleteRemovesTheNewsletterAndAnUnknownIdAnswersFalse()
        Dim strID As String = Post("gone", "")
        Assert.True(objProvider.DeleteItem(strID, Writer, Portal, ItemBase.ItemType.Page))
        Assert.Null(Newsletter(strID))
        ' A second delete of the same id finds nothing and gives False.
        Assert.False(objProvider.DeleteItem(strID, Writer, Portal, ItemBase.ItemType.Page))
    End Sub
End Class

Public Class CategoryJobTests
    Inherits SiteTest

    <Fact>
    Public Sub CategoriesFormTheTree()
        ' Each entry reads "id<parent name".
        Dim strTree() As String = objProvider.GetCategories(NewsletterTabModuleID, Writer, Portal).Select(Function(c) c.CategoryId & "<" & c.ParentId & " " & c.CategoryName).ToArray()
        ' Roles sit at 500000000 + RoleID under Roles (3). News module 72 gets 72 * 1000 +
        ' 1000000000 = 1000072000 under Publish To. Its categories 1 and 2 add their ids
        ' (1000072001, 1000072002) and are named "module title ~ category".
        Assert.Equal({"1<0 Email To", "2<1 Yourself", "3<1 Roles", "500000000<3 Administrators", "500000001<3 Subscribers",
                      "1000000000<0 Publish To", "1000072000<1000000000 News", "1000072001<1000072000 News ~ Events", "1000072002<1000072000 News ~ Offers"}, strTree)
    End Sub

    <Fact>
    Public Sub YourselfAndARoleMailTheWriterAndEachMemberOnceButADraftNoRole()
        ' Category 2 mails the writer, and category 500000001 (role 1, Subscribers) mails ann and
        ' bob. The writer, not being a Subscriber, gets just one mail, and cy gets none.
        Assert.True(SetCategories(Post("Issue", "<p>body</p>"), "2", "500000001"))
        Assert.Equal({"writer@example.org", "ann@example.org", "bob@example.org"}, Mail.Messages.Select(Function(m) m.To.ToString))
        ' The subject is expected to be the post's title.
        Assert.Equal("Issue", Mail.Messages(0).Subject)
        Mail.Messages.Clear()
        ' Publish is left False, so this newsletter is a draft, and the role send mails no one.
        Dim strDraft As String = objProvider.NewItem(NewsletterTabModuleID, Writer, Portal, New Item With {.Title = "Draft", .Content = "", .Categories = {}})
        SetCategories(strDraft, "500000001")
        Assert.Empty(Mail.Messages)
    End Sub

    <Fact>
    Public Sub ItemCategoriesAreThoseLastSet()
        Dim strID As String = Post("Issue", "")
        SetCategories(strID, "2", "500000001")
        ' The second call replaces the first set: Yourself (2) is no longer listed, and the role's
        ' name comes from its role.
        SetCategories(strID, "500000001")
        Dim objCategories() As ItemCategory = objProvider.GetItemCategories(strID, Writer, Portal)
        Assert.Equal({"500000001 Subscribers"}, objCategories.Select(Function(c) c.CategoryId & " " & c.CategoryName))
    End Sub

    <Fact>
    Public Sub NewsCategoryIsTakenApart()
        ' GetNACategoryInfo is called on the concrete class, because IPublishable does not declare
        ' it. 1000072001 - 1000000000 = 72001, giving tab-module 72 (module 380, titled "News")
        ' and category 1, named "(1) Events" as the news stub names it.
        Dim objInfo As metaPostHTMLNewsletterProvider.NACategoryInfo = New metaPostHTMLNewsletterProvider().GetNACategoryInfo("1000072001", "", Writer, Portal)
        Assert.Equal("72", objInfo.NAmoduleLevelID)
        Assert.Equal(380, objInfo.NAModuleID)
        Assert.Equal("News", objInfo.NAModuleTitle)
        Assert.Equal("(1) Events", objInfo.NACategoryName)
    End Sub
End Class

Public Class ArticleJobTests
    Inherits SiteTest

    <Fact>
    Public Sub NewWithANewsCategoryMakesAnArticle()
        ' The name "News ~ Events" is expected to create one article in module 380, with the
        ' category under the news stub's name "(1) Events", and to link the newsletter to that
        ' article's id.
        Dim objNewsletter As NewsletterInfo = Newsletter(Post("Open day", "<p>Saturday</p>", "Yourself", "News ~ Events"))
        Dim objArticle As ArticleInfo = metaPostVentrianNewsArticleProvider.Articles.Single()
        Assert.Equal(objArticle.ArticleID, objNewsletter.ArticleID)
        Assert.Equal(380, objNewsletter.ArticleModuleID)
        Assert.Equal(380, objArticle.ModuleID)
        Assert.Equal("Open day", objArticle.Title)
        Assert.Equal({"(1) Events"}, objArticle.Categories)
    End Sub

    <Fact>
    Public Sub EditChangesTheSameNewsletterAndItsArticle()
        ' Three other newsletters are written first, so the check below shows that the edit
        ' changed only the one with this id.
        For intPost As Integer = 1 To 3
            Post("other", "")
        Next
        Dim strID As String = Post("Open day", "", "News ~ Events")
        Dim objItem As New Item With {.ItemId = strID, .Title = "Open day, new date", .Content = "", .Categories = {"News ~ Events"}}
        Assert.True(objProvider.EditItem(NewsletterTabModuleID, Writer, Portal, objItem))
        Assert.Equal("Open day, new date", Newsletter(strID).NewsletterDesc)
        ' Single shows that the edit updated the existing article rather than adding a second one.
        Assert.Equal("Open day, new date", metaPostVentrianNewsArticleProvider.Articles.Single().Title)
        Assert.Equal(3, NewsletterController.Newsletters.Where(Function(n) n.NewsletterDesc = "other").Count())
    End Sub

    <Fact>
    Public Sub CategoriesWithoutTheNewsCategoryDeleteTheArticleAndTheLink()
        Dim strID As String = Post("Open day", "", "News ~ Events")
        ' The categories are first set with the news category and then without it. The article
        ' must be gone, and both of the newsletter's article fields must be back to 0.
        SetCategories(strID, "1000072001")
        SetCategories(strID, "2")
        Assert.Empty(metaPostVentrianNewsArticleProvider.Articles)
        Assert.Equal(0, Newsletter(strID).ArticleID)
        Assert.Equal(0, Newsletter(strID).ArticleModuleID)
    End Sub

    <Fact>
    Public Sub DeletingTheNewsletterDeletesItsArticle()
        Dim strID As String = Post("Open day", "", "News ~ Events")
        Assert.True(objProvider.DeleteItem(strID, Writer, Portal, ItemBase.ItemType.Page))
        Assert.Empty(metaPostVentrianNewsArticleProvider.Articles)
    End Sub

    <Fact>
    Public Sub WithNoNewsModuleThereIsNoPublishTo()
        ' With no news module on the site, the tree is expected to have no Publish To branch and
        ' no news categories.
        ModuleController.Modules.RemoveAll(Function(m) m.DefinitionName = "News Articles")
        Dim strNames() As String = objProvider.GetCategories(NewsletterTabModuleID, Writer, Portal).Select(Function(c) c.CategoryName).ToArray()
        Assert.Equal({"Email To", "Yourself", "Roles", "Administrators", "Subscribers"}, strNames)
    End Sub
End Class
