Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Data
Imports Xunit

''' <summary>
''' The rules of ArticleController, called as the module calls it, on articles of portal 5 alone.
''' </summary>
<Collection("Site")>
Public Class ArticleControllerTests

    ''' <summary>
    ''' These tests exercise ArticleController directly against the shared site database. Add fills
    ''' an ArticleInfo for portal 5 and saves it through AddArticle. List and Titles read articles
    ''' back as a comma-joined string of titles, always sorted by Title, so each expected string is
    ''' independent of insertion order. The constructor clears portal 5 first, so every test sees
    ''' only the articles it adds itself.
    ''' </summary>
    Private ReadOnly controller As New ArticleController

    ''' <summary>
    ''' xUnit builds a new instance for each Fact, so this delete runs before every test; rows of
    ''' other portals stay untouched.
    ''' </summary>
    Public Sub New()
        DataProvider.ExecuteScalar("DELETE FROM Articles WHERE PortalId = 5")
    End Sub

    ''' <summary>
    ''' published and expires count days from today: the default -1 publishes yesterday. expires:=-1
    ''' gives an article that expired yesterday. The return value is the new article's ItemId, which
    ''' the tests pass straight to GetArticle and DeleteArticle.
    ''' </summary>
    Private Function Add(ByVal title As String, Optional ByVal moduleId As Integer = 1, Optional ByVal authed As Boolean = True, Optional ByVal featured As Boolean = False, Optional ByVal categories As String = "", Optional ByVal published As Integer = -1, Optional ByVal expires As Integer = 0, Optional ByVal body As String = "") As Integer
        Dim article As ArticleInfo = CType(CBO.InitializeObject(New ArticleInfo, GetType(ArticleInfo)), ArticleInfo)
        article.PortalId = 5
        article.ModuleId = moduleId
        article.UserId = 2
        article.Title = title
        article.Article = body
        article.Authed = authed
        article.Featured = featured
        article.Categories = categories
        article.PublishDate = Today.AddDays(published)
        ' With expires left at 0, ExpireDate keeps the value InitializeObject gave it, which the
        ' update test expects to read back as null.
        If expires <> 0 Then article.ExpireDate = Today.AddDays(expires)
        Return controller.AddArticle(article)
    End Function

    Private Function Titles(ByVal articles As ArrayList) As String
        Return String.Join(",", articles.Cast(Of ArticleInfo)().Select(Function(article) article.Title))
    End Function

    ''' <summary>
    ''' dateRange -1 and an empty category list put no date or category limit on the list.
    ''' </summary>
    Private Function List(ByVal moduleId As Integer, Optional ByVal categories As String = "", Optional ByVal dateRange As Integer = -1, Optional ByVal authOnly As Boolean = False, Optional ByVal featured As Boolean = False, Optional ByVal admin As Boolean = False, Optional ByVal ignoreExpired As Boolean = False) As String
        Return Titles(controller.GetArticles(5, moduleId, categories, 10, dateRange, authOnly, featured, admin, ignoreExpired, "Title"))
    End Function

    ''' <summary>
    ''' A (module 1, featured, categories 1,3), B (module 2, category 2) and C (module 1, not
    ''' approved). Module 1 gives A,C, and -1 gives every module. authOnly drops C. Categories "2,3"
    ''' match any shared id: A through 3 and B through 2.
    ''' </summary>
    <Fact>
    Public Sub GetArticles_TakesOneOrEveryModule_ApprovedFeaturedAndCategories()
        Add("A", featured:=True, categories:="1,3")
        Add("B", moduleId:=2, categories:="2")
        Add("C", authed:=False)
        Assert.Equal("A,C", List(1))
        Assert.Equal("A,B,C", List(-1))
        Assert.Equal("A", List(1, authOnly:=True))
        Assert.Equal("A", List(-1, featured:=True))
        Assert.Equal("A,B", List(-1, categories:="2,3"))
        Assert.Equal("", List(1, categories:="2"))
    End Sub

    ''' <summary>
    ''' Readers miss Future (published in 3 days) and Expired (ended yesterday). dateRange 7 also
    ''' drops Old, published 30 days back. admin shows all five. ignoreExpired brings back Expired
    ''' but still hides Future.
    ''' </summary>
    <Fact>
    Public Sub GetArticles_ShowsReadersPublishedUnexpiredArticles_AndEditorsAll()
        Add("Old", published:=-30)
        Add("New", published:=-1)
        Add("Future", published:=3)
        Add("Expired", published:=-5, expires:=-1)
        Add("Expiring", published:=-5, expires:=2)
        Assert.Equal("Expiring,New,Old", List(1))
        Assert.Equal("Expiring,New", List(1, dateRange:=7))
        Assert.Equal("Expired,Expiring,Future,New,Old", List(1, admin:=True))
        Assert.Equal("Expired,Expiring,New,Old", List(1, ignoreExpired:=True))
    End Sub

    ''' <summary>
    ''' Beta's two views put it ahead of Alpha's none, so the NumberOfViews sort is expected to run
    ''' highest first, while Title runs A to Z.
    ''' </summary>
    <Fact>
    Public Sub GetArticles_SortsByTheField_AndViewsAreCounted()
        Dim first As Integer = Add("Alpha")
        Dim second As Integer = Add("Beta")
        controller.UpdateArticleView(second)
        controller.UpdateArticleView(second)
        Assert.Equal(2, controller.GetArticle(second).NumberOfViews)
        Assert.Equal("Beta,Alpha", Titles(controller.GetArticles(5, 1, "", 10, -1, False, False, False, False, "NumberOfViews")))
        Assert.Equal("Alpha,Beta", Titles(controller.GetArticles(5, 1, "", 10, -1, False, False, False, False, "Title")))
    End Sub

    ''' <summary>
    ''' Matches come from the title, the HTML body and the keywords set after adding. Hidden zebra
    ''' is left out only because it is not approved, and Plain lacks the term.
    ''' </summary>
    <Fact>
    Public Sub SearchArticles_FindsTheTermInEveryTextField_OfApprovedArticles()
        Add("Zebra crossing")
        Add("Body", body:="<p>a zebra</p>")
        Add("Hidden zebra", authed:=False)
        Add("Plain")
        Dim keywords As ArticleInfo = controller.GetArticle(Add("Keywords"))
        keywords.Keywords = "animals, zebra"
        controller.UpdateArticle(keywords)
        Assert.Equal("Body,Keywords,Zebra crossing", Titles(controller.SearchArticles(5, "zebra", "Title")))
    End Sub

    <Fact>
    Public Sub CustomSelect_RunsTheSqlAsGiven()
        Add("One")
        Add("Two")
        Assert.Equal("Two", Titles(controller.GetArticles("SELECT * FROM Articles WHERE PortalId = 5 AND Title LIKE 'T%'")))
    End Sub

    ''' <summary>
    ''' The author's name is expected to stay "author" although UserId is changed to 1. The category
    ''' ids 1 and 3 are expected to read back as the names News and Travel.
    ''' </summary>
    <Fact>
    Public Sub UpdateArticle_KeepsAuthorAndCreation_AndCategoriesNameTheArticle()
        Dim article As ArticleInfo = controller.GetArticle(Add("Draft", categories:="1"))
        article.Title = "Final"
        article.Categories = "1,3"
        article.UserId = 1
        controller.UpdateArticle(article)
        Dim saved As ArticleInfo = controller.GetArticle(article.ItemId)
        Assert.Equal("Final", saved.Title)
        Assert.Equal("author", saved.UserName)
        Assert.Equal(article.CreatedDate, saved.CreatedDate)
        Assert.True(Null.IsNull(saved.ExpireDate))
        Assert.Equal("News, Travel", controller.GetCategoryList(article.ItemId))
    End Sub

    ''' <summary>
    ''' Two comments go on the first article and one on the second; deleting the first must remove
    ''' only its own two.
    ''' </summary>
    <Fact>
    Public Sub Comments_AreKeptPerArticle_AndDeletedWithIt()
        Dim first As Integer = Add("First")
        Dim second As Integer = Add("Second")
        For Each itemId As Integer In {first, first, second}
            controller.AddComment(New CommentInfo With {.ItemId = itemId, .UserId = -1, .UserName = "Anonymous", .Comment = "Hello"})
        Next
        Assert.Equal(2, controller.GetComments(first).Count)
        Assert.Equal(1, controller.GetComments(second).Count)
        controller.DeleteArticle(first)
        Assert.Null(controller.GetArticle(first))
        Assert.Empty(controller.GetComments(first))
        Assert.Equal(1, controller.GetComments(second).Count)
    End Sub

End Class
