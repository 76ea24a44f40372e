Imports Xunit

''' <summary>
''' The list, search, details, comments and thumbnail views of tab 1's module, through the running site.
''' </summary>
<Collection("Site")>
Public Class ViewTests

    ''' <summary>
    ''' A fresh ViewTests instance is built for each test, so this Browser starts clean every time;
    ''' each test's Name and PostBack calls act on whatever page this same Browser last opened.
    ''' </summary>
    Private ReadOnly reader As New Browser

    <Fact>
    Public Sub List_ShowsThisModulesArticles_WithLinksCategoriesAndThumbnails_InPages()
        ' Sorting by title with two per page puts "Boats in the harbour" and "Cup final" on page 1
        ' and pushes "More on the news page" to page 2, which is why those titles are asserted
        ' absent or present on each page.
        Site.Configure(11, "ArticlesPerPage", "2", "DateRange", "-1", "SortField", "Title", "ShowCategory", "True")
        Dim html As String = reader.Open("/Default.aspx?tabid=1")
        Assert.Contains("href=""/Default.aspx?tabid=1&amp;mid=1&amp;ctl=Details&amp;ItemID=1"">Boats in the harbour</a>", html)
        Assert.Contains("News, Travel", html)
        Assert.Contains("src=""DesktopModules/Articles/MakeThumbnail.aspx?Image=%2fPortals%2f0%2fImages%2fharbour.png&amp;w=200""", html)
        ' The match is literal, so the double quotes and target "_new" here differ deliberately
        ' from the single-quoted target 'new' that the details page is expected to emit.
        Assert.Contains("href=""http://example.com/cup-final"" target=""_new"">Cup final</a>", html)
        Assert.DoesNotContain("More on the news page", html)
        Assert.DoesNotContain("Spring in the meadow", html)
        html = reader.Open("/Default.aspx?tabid=1&CurrentPage=2")
        Assert.Contains("href=""/Default.aspx?tabid=2"">More on the news page</a>", html)
        Assert.DoesNotContain("Cup final", html)
    End Sub

    <Fact>
    Public Sub Search_ShowsTheMatches_AndItsPagesKeepTheTerm()
        ' With one article per page, the term "in the" matches both "Boats in the harbour" and
        ' "Spring in the meadow", so the results need a second page.
        Site.Configure(11, "ArticlesPerPage", "1", "DateRange", "-1")
        reader.Open("/Default.aspx?tabid=1")
        Dim html As String = reader.PostBack("", reader.Name("txtSearch"), "meadow", reader.Name("cmdSearch"), "Search")
        Assert.Contains("Spring in the meadow", html)
        Assert.DoesNotContain("Boats in the harbour", html)
        html = reader.PostBack("", reader.Name("txtSearch"), "in the", reader.Name("cmdSearch"), "Search")
        ' The page-2 link must carry the search term with its space encoded as "+", otherwise
        ' paging would drop the search.
        Assert.Contains("CurrentPage=2&amp;SearchTerm=in+the", html)
    End Sub

    <Fact>
    Public Sub ShowAllWidensTheList_AndCategoryIDNarrowsIt()
        Site.Configure(11)
        ' The "Spring in the meadow" check relies only on ShowAll=True.
        Assert.Contains("Spring in the meadow", reader.Open("/Default.aspx?tabid=1&ShowAll=True"))
        ' CategoryID=2 leaves "Cup final" as the only one of the three checked titles.
        Dim html As String = reader.Open("/Default.aspx?tabid=1&ShowAll=True&CategoryID=2")
        Assert.Contains("Cup final", html)
        Assert.DoesNotContain("Boats in the harbour", html)
        Assert.DoesNotContain("Spring in the meadow", html)
    End Sub

    <Fact>
    Public Sub CustomSelect_PicksTheList()
        ' The raw SQL replaces the list query; LIKE 'Spring%' admits only titles that begin with
        ' "Spring".
        Site.Configure(11, "ArticlesPerPage", "10", "DateRange", "-1", "CustomSelect", "SELECT * FROM Articles WHERE Title LIKE 'Spring%'")
        Dim html As String = reader.Open("/Default.aspx?tabid=1")
        Assert.Contains("Spring in the meadow", html)
        Assert.DoesNotContain("Boats in the harbour", html)
    End Sub

    <Fact>
    Public Sub Details_ShowTheArticle_CountTheView_AndPutTheKeywordsIntoTheHead()
        Site.Configure(11)
        ' The count is read before the visit: the page must display this old value, while the
        ' store must end one higher after both the open and the return postback.
        Dim views As Integer = New ArticleController().GetArticle(1).NumberOfViews
        Dim html As String = reader.Open("/Default.aspx?tabid=1&mid=1&ctl=Details&ItemID=1")
        Assert.Contains("<meta name=""keywords"" content=""harbour, boats""", html)
        Assert.Contains("<p>Forty boats came in this week.</p>", html)
        Assert.Contains(">Ann Author</a>", html)
        Assert.Contains("Views: <span id=""ctr1_ctl00_lblViews"">" & views & "</span>", html)
        Assert.Contains("MakeThumbnail.aspx?Image=/Portals/0/Images/harbour.png&amp;w=400", html)
        ' Returning posts back from the details page and lands on the list, identified here by the
        ' article's link text.
        Assert.Contains("Boats in the harbour</a>", reader.PostBack(reader.Name("cmdReturn")))
        Assert.Equal(views + 1, New ArticleController().GetArticle(1).NumberOfViews)
        Assert.Contains("<a href='http://example.com/cup-final' target='new'>", reader.Open("/Default.aspx?tabid=1&mid=1&ctl=Details&ItemID=2"))
        Assert.Contains("<a href='/Default.aspx?tabid=2'>Read more...</a>", reader.Open("/Default.aspx?tabid=1&mid=1&ctl=Details&ItemID=3"))

        ' An article whose author and image file are gone still shows, and takes comments.
        Dim orphan As ArticleInfo = New ArticleController().GetArticle(1)
        orphan.ModuleId = 99
        orphan.UserId = 99
        orphan.ImageFile = "FileID=99"
        orphan.ItemId = New ArticleController().AddArticle(orphan)
        Site.Configure(11, "AllowComments", "True")
        Dim admin As New Browser
        ' A separate Browser signs in, so reader stays anonymous.
        admin.Open("/Default.aspx?tabid=1&signin=admin")
        ' With the image reference not resolving, no thumbnail markup may appear.
        Assert.DoesNotContain("MakeThumbnail", admin.Open("/Default.aspx?tabid=1&mid=1&ctl=Details&ItemID=" & orphan.ItemId))
        Assert.Contains("Who wrote this?", admin.PostBack(admin.Name("cmdAddComment"), admin.Name("txtComment"), "Who wrote this?"))
        Call New ArticleController().DeleteArticle(orphan.ItemId)
    End Sub

    <Fact>
    Public Sub Comments_AreListedAndAdded_EmptyAndAnonymousOnesRefused_AndTheAuthorMailed()
        Site.Configure(11, "AllowComments", "True")
        Dim details As String = "/Default.aspx?tabid=1&mid=1&ctl=Details&ItemID=2"
        ' Article 2 may already have comments, so every later count is relative to this one.
        Dim count As Integer = New ArticleController().GetComments(2).Count
        Assert.Contains("Sign in to add a comment.", reader.Open(details))
        ' Name yields "" when no comment box is rendered for a visitor who is not signed in.
        Assert.Equal("", reader.Name("txtComment"))

        Dim admin As New Browser
        admin.Open("/Default.aspx?tabid=1&signin=admin")
        admin.Open(details)
        admin.PostBack(admin.Name("cmdAddComment"), admin.Name("txtComment"), "")
        ' The empty comment must not be stored.
        Assert.Equal(count, New ArticleController().GetComments(2).Count)
        Dim html As String = admin.PostBack(admin.Name("cmdAddComment"), admin.Name("txtComment"), "Great match")
        Assert.Contains("<b>Site Administrator</b>", html)
        Assert.Contains("Great match", html)
        ' Last with a predicate throws if no mail file contains the comment, which fails the test.
        Dim mail As String = IO.Directory.GetFiles(IO.Path.Combine(Site.Root, "App_Data/Mail")).Select(AddressOf IO.File.ReadAllText).Last(Function(text) text.Contains("Great match"))
        Assert.Contains("To: admin@example.com", mail)

        ' Enabling anonymous comments lets reader, never signed in, post.
        Site.Configure(11, "AllowComments", "True", "AnonymousComments", "True")
        reader.Open(details)
        Assert.Contains("<b>Anonymous</b>", reader.PostBack(reader.Name("cmdAddComment"), reader.Name("txtComment"), "Me too"))
        Assert.Equal(count + 2, New ArticleController().GetComments(2).Count)
        ' Addition binds tighter than &, so with count 3 the expected text is "Comments (5)".
        Assert.Contains("Comments (" & count + 2 & ")", reader.Open("/Default.aspx?tabid=1"))
    End Sub

    <Fact>
    Public Sub Thumbnail_ComesBackAtTheAskedWidth()
        ' This request bypasses Browser and fetches the handler's bytes directly from the local
        ' site.
        Dim data As Byte() = New Net.WebClient().DownloadData("http://127.0.0.1:18080/DesktopModules/Articles/MakeThumbnail.aspx?Image=/Portals/0/Images/meadow.png&w=120")
        Using image As New Drawing.Bitmap(New IO.MemoryStream(data))
            Assert.Equal(120, image.Width)
            ' A height of 80 at a width of 120 means the expected thumbnail has a 3:2 shape.
            Assert.Equal(80, image.Height)
        End Using
    End Sub

End Class
