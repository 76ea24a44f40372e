Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Data

''' <summary>
''' Reads and writes the module's articles and their comments.
''' </summary>
Public Class ArticleController

    Private Const SelectArticles As String = "SELECT a.*, IFNULL(u.Username, '') AS UserName FROM Articles a LEFT JOIN Users u ON u.UserID = a.UserId WHERE "
    Private Shared ReadOnly SortFields As String() = {"CreatedDate", "PublishDate", "ExpireDate", "NumberOfViews", "Title"}

    Public Function GetArticle(ByVal itemId As Integer) As ArticleInfo
        Return CType(CBO.FillObject(DataProvider.ExecuteReader(SelectArticles & "a.ItemId = @p0", itemId), GetType(ArticleInfo)), ArticleInfo)
    End Function

    ''' <summary>
    ''' Every match, as the list pages the result itself (articlesPerPage is not applied here). A
    ''' moduleId of -1 takes every module of the portal, a dateRange of -1 any publish date. Readers get
    ''' published articles that have not expired (expired ones too with ignoreExpired); admin gets all.
    ''' </summary>
    Public Function GetArticles(ByVal portalId As Integer, ByVal moduleId As Integer, ByVal categoryList As String, ByVal articlesPerPage As Integer, ByVal dateRange As Integer, ByVal showAuthOnly As Boolean, ByVal featured As Boolean, ByVal admin As Boolean, ByVal ignoreExpired As Boolean, ByVal sortField As String) As ArrayList
        Return FillArticles("a.PortalId = @p0 AND (@p1 = -1 OR a.ModuleId = @p1)" _
            & " AND (@p2 = '' OR EXISTS (SELECT 1 FROM Categories c WHERE instr(',' || @p2 || ',', ',' || c.CategoryId || ',') AND instr(',' || a.Categories || ',', ',' || c.CategoryId || ',')))" _
            & " AND (@p3 = -1 OR a.PublishDate >= @p4) AND (@p5 = 0 OR a.Authed = 1) AND (@p6 = 0 OR a.Featured = 1)" _
            & " AND (@p7 = 1 OR (a.PublishDate <= @p9 AND (@p8 = 1 OR a.ExpireDate IS NULL OR a.ExpireDate > @p9)))", _
            sortField, portalId, moduleId, categoryList, dateRange, Today.AddDays(-dateRange), showAuthOnly, featured, admin, ignoreExpired, Now)
    End Function

    ''' <summary>Runs the CustomSelect setting's SQL as given.</summary>
    Public Function GetArticles(ByVal sql As String) As ArrayList
        Return CBO.FillCollection(DataProvider.ExecuteReader(sql), GetType(ArticleInfo))
    End Function

    ''' <summary>Approved, published and unexpired articles of the portal with the term in their title, description, details or keywords.</summary>
    Public Function SearchArticles(ByVal portalId As Integer, ByVal searchTerm As String, ByVal sortField As String) As ArrayList
        Return FillArticles("a.PortalId = @p0 AND a.Authed = 1 AND a.PublishDate <= @p2 AND (a.ExpireDate IS NULL OR a.ExpireDate > @p2)" _
            & " AND (a.Title || ' ' || a.Description || ' ' || a.Article || ' ' || a.Keywords) LIKE '%' || @p1 || '%'", _
            sortField, portalId, searchTerm, Now)
    End Function

    ''' <summary>Titles sort A to Z; dates and views newest or most first. An unknown field sorts by CreatedDate.</summary>
    Private Function FillArticles(ByVal filter As String, ByVal sortField As String, ByVal ParamArray values As Object()) As ArrayList
        If Array.IndexOf(SortFields, sortField) = -1 Then sortField = "CreatedDate"
        Return CBO.FillCollection(DataProvider.ExecuteReader(SelectArticles & filter & " ORDER BY a." & sortField & If(sortField = "Title", "", " DESC"), values), GetType(ArticleInfo))
    End Function

    ''' <summary>The names of the article's categories, e.g. "News, Sport".</summary>
    Public Function GetCategoryList(ByVal itemId As Integer) As String
        Return CStr(DataProvider.ExecuteScalar("SELECT IFNULL(group_concat(c.Name, ', '), '') FROM Articles a, Categories c WHERE a.ItemId = @p0 AND instr(',' || a.Categories || ',', ',' || c.CategoryId || ',')", itemId))
    End Function

    Public Function AddArticle(ByVal objArticle As ArticleInfo) As Integer
        With objArticle
            Return CInt(DataProvider.ExecuteScalar("INSERT INTO Articles (PortalId, ModuleId, UserId, Title, SubHead, Description, Article, Keywords, ImageFile, Categories, Featured, Authed, PublishDate, ExpireDate, CreatedDate)" _
                & " VALUES (@p0, @p1, @p2, @p3, @p4, @p5, @p6, @p7, @p8, @p9, @p10, @p11, @p12, @p13, @p14); SELECT last_insert_rowid()", _
                .PortalId, .ModuleId, .UserId, .Title, .SubHead, .Description, .Article, .Keywords, .ImageFile, .Categories, .Featured, .Authed, .PublishDate, .ExpireDate, Now))
        End With
    End Function

    ''' <summary>The author, creation date and view count stay as they were.</summary>
    Public Sub UpdateArticle(ByVal objArticle As ArticleInfo)
        With objArticle
            DataProvider.ExecuteScalar("UPDATE Articles SET Title = @p1, SubHead = @p2, Description = @p3, Article = @p4, Keywords = @p5, ImageFile = @p6, Categories = @p7," _
                & " Featured = @p8, Authed = @p9, PublishDate = @p10, ExpireDate = @p11 WHERE ItemId = @p0", _
                .ItemId, .Title, .SubHead, .Description, .Article, .Keywords, .ImageFile, .Categories, .Featured, .Authed, .PublishDate, .ExpireDate)
        End With
    End Sub

    Public Sub DeleteArticle(ByVal itemId As Integer)
        DataProvider.ExecuteScalar("DELETE FROM ArticleComments WHERE ItemId = @p0; DELETE FROM Articles WHERE ItemId = @p0", itemId)
    End Sub

    Public Sub UpdateArticleView(ByVal itemId As Integer)
        DataProvider.ExecuteScalar("UPDATE Articles SET NumberOfViews = NumberOfViews + 1 WHERE ItemId = @p0", itemId)
    End Sub

    Public Function GetComments(ByVal itemId As Integer) As ArrayList
        Return CBO.FillCollection(DataProvider.ExecuteReader("SELECT * FROM ArticleComments WHERE ItemId = @p0 ORDER BY CommentId", itemId), GetType(CommentInfo))
    End Function

    Public Sub AddComment(ByVal objComment As CommentInfo)
        With objComment
            DataProvider.ExecuteScalar("INSERT INTO ArticleComments (ItemId, UserId, UserName, Comment, CreatedDate) VALUES (@p0, @p1, @p2, @p3, @p4)", .ItemId, .UserId, .UserName, .Comment, Now)
        End With
    End Sub

End Class
