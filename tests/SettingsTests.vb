Imports Xunit

''' <summary>
''' The settings screen of tab 1's module, signed in as the administrator, and the list that follows it.
''' </summary>
<Collection("Site")>
Public Class SettingsTests

    ''' <summary>
    ''' These tests save the settings screen of module 1 on tab 1 and check what an anonymous reader
    ''' sees afterwards. The admin and reader browsers keep separate cookies, so only admin is
    ''' signed in. Configure(11) with no pairs clears tab-module 11's settings before each test.
    ''' Save posts the screen and returns the reader's page.
    ''' </summary>
    Private ReadOnly admin As New Browser
    Private ReadOnly reader As New Browser

    Public Sub New()
        Site.Configure(11)
        admin.Open("/Default.aspx?tabid=1&signin=admin")
    End Sub

    ''' <summary>Saves the settings screen with the changes (id, value, ...) and gives back the list a reader sees.</summary>
    Private Function Save(ByVal ParamArray changes As String()) As String
        admin.Open("/Default.aspx?tabid=1&mid=1&ctl=Settings")
        For i As Integer = 0 To changes.Length - 1 Step 2
            ' Ids are given bare and prefixed in place, e.g. "drpNumber" becomes "ctr1$drpNumber";
            ' the values at odd positions are left alone.
            changes(i) = "ctr1$" & changes(i)
        Next
        admin.PostBack("cmdUpdate", changes)
        Return reader.Open("/Default.aspx?tabid=1")
    End Function

    <Fact>
    Public Sub SavedSettingsComeBack_AndTheListFollowsThem()
        ' Two articles a page force a second page, so the list is expected to show a CurrentPage=2
        ' link. drpPage 2 is expected to point More Articles at tab 2.
        Dim html As String = Save("drpNumber", "2", "drpSortField", "Title", "chkAllowComments", "on", "chkMoreArticles", "on", "drpPage", "2")
        Assert.Contains("CurrentPage=2", html)
        Assert.DoesNotContain("More on the news page", html)
        Assert.Contains("Comments (", html)
        Assert.Contains("href=""/Default.aspx?tabid=2"">More Articles...</a>", html)
        admin.Open("/Default.aspx?tabid=1&mid=1&ctl=Settings")
        Assert.Contains("<option selected=""selected"" value=""Title"">", admin.Html)
        Assert.Contains("name=""ctr1$chkMoreArticles"" checked=""checked""", admin.Html)

        ' Each Save starts from the stored settings, so only chkFeatured changes here; the
        ' featured-only list keeps Boats and drops Cup final.
        html = Save("chkFeatured", "on")
        Assert.Contains("Boats in the harbour", html)
        Assert.DoesNotContain("Cup final", html)
        ' A value of Nothing removes the check box from the post, which unticks it.
        Assert.Contains("Spring in the meadow", Save("chkFeatured", Nothing, "chkSiteWide", "on", "drpNumber", "10"))

        admin.Open("/Default.aspx?tabid=1&mid=1&ctl=Settings")
        ' Ticking the category filter posts back first; the check boxes looked up on the next line
        ' are expected in the page it returns.
        admin.PostBack("", "ctr1$chkFilterByCategory", "on")
        admin.PostBack("cmdUpdate", admin.Name("ctlCategories\$1"), "2")
        html = reader.Open("/Default.aspx?tabid=1")
        Assert.Contains("Cup final", html)
        Assert.DoesNotContain("Boats in the harbour", html)
    End Sub

    <Fact>
    Public Sub RequireApproval_HidesAnAuthorsArticleFromReaders_UntilTheAdministratorApprovesIt()
        Save("drpNumber", "10", "chkRequireApproval", "on")
        Dim author As New Browser
        author.Open("/Default.aspx?tabid=1&signin=author")
        ' The author's edit screen is expected to contain something disabled.
        Assert.Contains("disabled", author.Open("/Default.aspx?tabid=1&mid=1&ctl=Edit"))
        author.PostBack(author.Name("cmdUpdate"), author.Name("txtTitle"), "Pending news", author.Name("teDescription"), "Waiting")
        Assert.DoesNotContain("Pending news", reader.Open("/Default.aspx?tabid=1"))
        Assert.Contains("Pending news", admin.Open("/Default.aspx?tabid=1"))

        Dim itemId As Integer = CType(New ArticleController().GetArticles("SELECT * FROM Articles WHERE Title = 'Pending news'")(0), ArticleInfo).ItemId
        admin.Open("/Default.aspx?tabid=1&mid=1&ctl=Edit&ItemID=" & itemId)
        admin.PostBack(admin.Name("cmdUpdate"), admin.Name("chkApproved"), "on")
        Assert.Contains("Pending news", reader.Open("/Default.aspx?tabid=1"))
        ' The database is shared with later tests, so the approved article is removed.
        Call New ArticleController().DeleteArticle(itemId)
    End Sub

End Class
