Imports Xunit

''' <summary>
''' The edit screen of tab 2's module, signed in as the administrator, through the running site.
''' </summary>
<Collection("Site")>
Public Class EditTests

    ''' <summary>
    ''' These tests drive the edit screen of module 2 on tab 2 through the running site. The
    ''' constructor resets tab-module 12's settings and signs in through the query string. The
    ''' sign-in holds for later requests because the Browser keeps its cookies. Edit reopens the
    ''' edit control with an extra query such as "&amp;ItemID=n".
    ''' </summary>
    Private ReadOnly admin As New Browser

    Public Sub New()
        Site.Configure(12, "ArticlesPerPage", "10", "DateRange", "-1", "ShowCategory", "True")
        admin.Open("/Default.aspx?tabid=2&signin=admin")
    End Sub

    Private Function Edit(ByVal query As String) As String
        Return admin.Open("/Default.aspx?tabid=2&mid=2&ctl=Edit" & query)
    End Function

    <Fact>
    Public Sub AnArticleIsAdded_Updated_AndDeleted_AnEmptyTitleRefused()
        Edit("")
        ' Switching the detail type posts back first; the next call looks up txtExternal in the
        ' page this post-back returns.
        admin.PostBack("", admin.Name("rblDetailType"), "External")
        ' Name builds a regular expression, so the "$" before a check box's index is escaped.
        Dim html As String = admin.PostBack(admin.Name("cmdUpdate"), admin.Name("txtTitle"), "Regatta", admin.Name("teDescription"), "Sails everywhere", _
            admin.Name("ctlCategories\$0"), "1", admin.Name("ctlCategories\$2"), "3", admin.Name("ctlImage"), "FileID=1", admin.Name("txtExternal"), "http://example.com/regatta")
        Assert.Contains("href=""http://example.com/regatta"" target=""_new"">Regatta</a>", html)
        Assert.Contains("News, Travel", html)
        ' The new article's id is read from its edit link in the list returned after saving.
        Dim itemId As Integer = CInt(Text.RegularExpressions.Regex.Match(html, "ctl=Edit&amp;ItemID=(\d+)").Groups(1).Value)

        Edit("&ItemID=" & itemId)
        Assert.Contains(">Regatta 2026</a>", admin.PostBack(admin.Name("cmdUpdate"), admin.Name("txtTitle"), "Regatta 2026"))
        Dim saved As ArticleInfo = New ArticleController().GetArticle(itemId)
        ' An external link is stored in the Article field with an "external:" prefix.
        Assert.Equal("external:http://example.com/regatta", saved.Article)
        Assert.Equal("1,3", saved.Categories)
        Assert.Equal("FileID=1", saved.ImageFile)

        Edit("&ItemID=" & itemId)
        ' An empty title must leave the stored title as it was.
        admin.PostBack(admin.Name("cmdUpdate"), admin.Name("txtTitle"), "")
        Assert.Equal("Regatta 2026", New ArticleController().GetArticle(itemId).Title)
        Edit("&ItemID=" & itemId)
        Assert.Contains("Please enter a valid date.", admin.PostBack(admin.Name("cmdUpdate"), admin.Name("txtPublishDate"), "31/31/2026"))

        Edit("&ItemID=" & itemId)
        Assert.DoesNotContain("Regatta", admin.PostBack(admin.Name("cmdDelete")))
        Assert.Null(New ArticleController().GetArticle(itemId))
    End Sub

    <Fact>
    Public Sub AnotherModulesArticleIsSentBack_AndCancelReturns()
        ' Item 1 belongs to another module, so the request is expected to return the list instead
        ' of the form.
        Assert.DoesNotContain("txtTitle", Edit("&ItemID=1"))
        Assert.Contains("Spring in the meadow", admin.Html)
        Edit("&ItemID=4")
        Dim html As String = admin.PostBack(admin.Name("cmdCancel"), admin.Name("txtTitle"), "Changed")
        Assert.DoesNotContain("txtTitle", html)
        Assert.Contains("Spring in the meadow", html)
    End Sub

End Class
