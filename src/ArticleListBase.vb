#Region " Namespaces "

Imports System
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports system.Configuration
Imports DotNetNuke
Imports DotNetNuke.Entities
Imports DotNetNuke.Security
Imports DotNetNuke.Services
Imports DotNetNuke.Services.Exceptions
Imports DotNetNuke.Services.Localization

#End Region


#Region " Class Declaration "

''' -----------------------------------------------------------------------------
''' <summary>
''' The ArticleListBase UserControl is an Modular User Control which allows you to define Article lists.
''' </summary>
''' <remarks>
''' </remarks>
''' -----------------------------------------------------------------------------
Public MustInherit Class ArticleListBase
    Inherits Entities.Modules.PortalModuleBase

#End Region


    Protected MaxImageWidth As String = "200"
    Protected ImagePosition As String = "Left"
    Protected bAllowComments As Boolean = False
    Protected bShowCategories As Boolean

    Protected bShowReadMore As Boolean = True
    Protected bMoreArticles As Boolean = False
    Protected nImageAlignment As Integer
    Protected CategoryList As String = ""
    Protected FilterByCategory As Boolean = False
    Protected SiteWide As Boolean = False
    Protected Featured As Boolean = False
    Protected SortField As String = ""
    Protected ArticlesPerPage As Integer = 10
    Protected DateRange As Integer = -1
    Protected PublishDate As Date
    Protected ExpireDate As Date
    Protected IgnoreExpired As Boolean = False
    Protected SearchTerm As String = String.Empty
    Protected AutoBind As Boolean = True
    Protected CustomSelect As String = ""
    Protected bShowAuthOnly As Boolean = True
    Protected bRequireApproval As Boolean = True
    Protected bShowImage As Boolean = True
    Protected bShowDescription As Boolean = True
    Private CurrentPage As Integer
    Private TotalArticles As Integer

    Protected WithEvents lblMessage As Label
    Protected WithEvents lstArticles As DataList
    Public WithEvents ctlPagingControl As DotNetNuke.UI.WebControls.PagingControl

    '''<summary>
    '''Page_Load runs when the control is loaded
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) _
            Handles MyBase.Load
        'select settings such as sortfield, date range, and articles per page.

        'Load settings

        Try

            ' When ArticlesPerPage is zero or not set, nothing in this block is read, and the
            ' field defaults above stay in force (10 per page, approval required, no date
            ' range).
            If Not Settings("ArticlesPerPage") = 0 Then

                FilterByCategory = Settings("FilterByCategory") = "True"
                If FilterByCategory = True Then

                    CategoryList = CType(Settings("CategoryID"), String)

                End If

                'Visible Settings : Add DNN limit to 2 user settings
                ctlPagingControl.Visible = (Not Settings("HidePaging") = "True")

                CustomSelect = CType(Settings("CustomSelect"), String)
                SiteWide = CType(Settings("SiteWide"), Boolean)  'Load from Settings
                Featured = CType(Settings("Featured"), Boolean)  'Load from Settings

                ' Convert.ToString turns a missing setting into "", so sorting falls back to
                ' CreatedDate.
                If Convert.ToString(Settings("SortField")) = "" Then
                    SortField = "CreatedDate"
                Else
                    SortField = CType(Settings("SortField"), String)
                End If

                bRequireApproval = CType(Settings("RequireApproval"), Boolean)
                ArticlesPerPage = CType(Settings("ArticlesPerPage"), Integer)
                DateRange = CType(Settings("DateRange"), Integer)

                'Check for priviledge to show AuthOnly
                If bRequireApproval = False Or (PortalSecurity.IsInRoles(PortalSettings.AdministratorRoleId.ToString) Or PortalSecurity.IsInRoles(PortalSettings.ActiveTab.AdministratorRoles.ToString)) Then
                    ' Unapproved articles are shown when approval is off, or when the user is
                    ' in the portal or tab administrator roles; the flag goes straight to the
                    ' controller query.
                    bShowAuthOnly = False
                End If

            End If

            SearchTerm = Request("SearchTerm")

            ' check for "ShowAll" querystring parameter
            'this allows for the display of all articles in the list. not category specific, or site wide.
            If Request("ShowAll") = "True" Then
                CategoryList = ""
                SiteWide = True
                Featured = False
                DateRange = -1
                IgnoreExpired = True
            End If

            ' This check comes after ShowAll, so a CategoryID in the request still narrows a
            ' ShowAll list to that one category.
            If Request("CategoryID") <> "" Then
                CategoryList = Integer.Parse(Request("CategoryID"))
                ModuleConfiguration.ModuleTitle = "Viewing  Category"
            End If

            CurrentPage = 1

            ' Only the query string is checked for the page number. Without one, the list
            ' starts at page 1.
            If Request.QueryString("CurrentPage") <> "" Then
                CurrentPage = Request.QueryString("CurrentPage")
            End If

            If SearchTerm <> "" Then
                ' This carries the search term into the paging links, so later pages stay
                ' within the search results.
                ctlPagingControl.QuerystringParams = "&SearchTerm=" & Server.UrlEncode(SearchTerm)
            End If

            ctlPagingControl.PageSize = ArticlesPerPage
            ctlPagingControl.CurrentPage = CurrentPage

            'pass the tabid for various paging stuff
            ctlPagingControl.TabID = TabId

            ' Paging runs before the bind because GetDataPage sets the record total and may
            ' hide the paging control.
            'BindDataset
            lstArticles.DataSource = GetDataPage()
            lstArticles.DataBind()

        Catch exc As Exception  'Module failed to load
            ProcessModuleLoadException("Error Loading the Article List:", Me, exc, True)
        End Try

    End Sub


    Private Function GetDataPage() As ArrayList

        Dim allArticles As ArrayList = GetData()
        Dim currentCount As Integer
        Dim pageStartIndex As Integer
        Dim pageEndIndex As Integer
        Dim PageArticles As ArrayList

        TotalArticles = allArticles.Count

        ctlPagingControl.TotalRecords = TotalArticles

        'first determine if this type of paging is enabled
        'Note: ArticlesPerPage observes the paging setting. if ArticlesPerpage is 0,
        'then that means that no paging should be done. So, in this case, don't
        'do any more calculations is it invalidates the list.

        If TotalArticles > ArticlesPerPage Then
            ' Zero-based bounds of the current page. For example, page 3 at 10 per page gives
            ' indices 20 to 29.
            pageStartIndex = (CurrentPage - 1) * ArticlesPerPage
            pageEndIndex = (CurrentPage * ArticlesPerPage) - 1

            ' Clamp the last page to the real count. With 25 articles, page 3 becomes 20 to
            ' 24.
            If pageEndIndex > allArticles.Count - 1 Then
                pageEndIndex = allArticles.Count - 1
            End If

            ' If CurrentPage is past the last page, the start is beyond the end, the loop
            ' never runs and an empty page is returned.
            currentCount = pageStartIndex

            PageArticles = New ArrayList()

            'accumulate articles in a new arraylist
            Do While currentCount <= pageEndIndex
                PageArticles.Add(allArticles(currentCount))
                currentCount += 1
            Loop

            ' return the new temp arraylist filtered for the current page
            GetDataPage = PageArticles

        Else
            ' this article list is not paged, or there aren't enough articles
            'to warrant paging. in this case, don't show the paging control.
            ctlPagingControl.Visible = False

            ' return the entire arraylist if the page size is larger than the number
            ' of articles available
            GetDataPage = allArticles

        End If

    End Function

    Private Function GetData() As ArrayList

        ' The result stays an empty list when the controller call throws and the exception
        ' is handled below.
        GetData = New ArrayList

        Try  'bind Search results or All or selected Categories

            Dim Controller As New Articles.ArticleController

            Dim bAdmin As Boolean = Me.IsEditable

            ' check for custom select statement
            If CustomSelect <> "" Then
                ' Source priority is custom select, then search, then site-wide, then this
                ' module's own articles. Only the first that applies is used.
                Return Controller.GetArticles(CustomSelect)

            ElseIf SearchTerm <> "" Then 'show search results as highest priority
                Return Controller.SearchArticles(PortalId, SearchTerm, SortField)

            ElseIf SiteWide Then 'site
                ' A module id of -1 asks for articles from every module in the portal.
                Return Controller.GetArticles(PortalID, -1, CategoryList, ArticlesPerPage, DateRange, bShowAuthOnly, Featured, bAdmin, IgnoreExpired, SortField)

            Else 'module
                Return Controller.GetArticles(PortalID, ModuleID, CategoryList, ArticlesPerPage, DateRange, bShowAuthOnly, Featured, bAdmin, IgnoreExpired, SortField)

            End If

        Catch exc As Exception
            ProcessModuleLoadException(Localization.GetString("ArticleBindingError.Text", LocalResourceFile), Me, exc, True)
        End Try

        Exit Function

    End Function

    Protected Sub Item_Bound(ByVal sender As System.Object, _
                    ByVal e As DataListItemEventArgs)

        ' Only data rows carry an article. The footer gets the paging and more-articles parts,
        ' and header and separator rows are left alone.
        If e.Item.ItemType = ListItemType.Item _
          Or e.Item.ItemType = ListItemType.AlternatingItem Then

            ' Hook up the link and bind the header
            ' Me refers to this class, so I can call my procedures
            ShowArticles(e)
            ShowComments(e)

        End If

        If e.Item.ItemType = ListItemType.Footer Then
            ShowPagination(e)
            ShowMoreArticles(e)
        End If

    End Sub

    Private Sub ShowArticles(ByVal e As DataListItemEventArgs)

        Dim ReadMore As HyperLink = e.Item.FindControl("lnkReadMore")
        Dim TitleLink As HyperLink = e.Item.FindControl("titleLink")
        Dim articleUrl As String

        ' A template without this link gets a detached HyperLink, so the assignments below
        ' still run without a null check and render nothing.
        If ReadMore Is Nothing Then
            ReadMore = New HyperLink
        End If

        If TitleLink Is Nothing Then
            TitleLink = New HyperLink
        End If

        ' Check if we've been given a URL to link to; if so, then use that
        ' Otherwise, see if there was an image defined; in either case pop-up a detail
        articleUrl = Convert.ToString(DataBinder.Eval(e.Item.DataItem, "article"))
        ' An empty value or "nolink:" leaves both links without a URL, and the read-more
        ' visibility is left as the template set it.
        If Not (articleUrl = "" Or articleUrl = "nolink:") Then

            If articleUrl.StartsWith("external:") Then
                ' Assign Hyperlink to External site URL here
                ReadMore.NavigateUrl = articleUrl.Substring(Len("external:"))
                ReadMore.Target = "_new"
                TitleLink.NavigateUrl = articleUrl.Substring(Len("external:"))
                TitleLink.Target = "_new"
                ReadMore.Visible = bShowReadMore
            ElseIf articleUrl.StartsWith("internal:") Then
                ' Assign Hyperlink to internal tab
                ReadMore.NavigateUrl = Common.Globals.NavigateURL(CType(articleUrl.Substring(Len("internal:")), Integer))
                TitleLink.NavigateUrl = Common.Globals.NavigateURL(CType(articleUrl.Substring(Len("internal:")), Integer))
                ReadMore.Visible = bShowReadMore
            Else
                ReadMore.Visible = bShowReadMore
                ' Plain articles link to this module's Details control, keyed by ItemID.
                ReadMore.NavigateUrl = EditUrl("ItemID", Convert.ToString(DataBinder.Eval(e.Item.DataItem, "ItemID")), "Details")
                TitleLink.NavigateUrl = EditUrl("ItemID", Convert.ToString(DataBinder.Eval(e.Item.DataItem, "ItemID")), "Details")
            End If

        End If

        If bShowCategories = True Then
            Dim CatList As Label = e.Item.FindControl("lblCategories")
            If Not CatList Is Nothing Then
                Dim obj As New ArticleController
                ' This makes one controller call per row, so the cost grows with the page
                ' size.
                CatList.Text = obj.GetCategoryList(Convert.ToInt32(DataBinder.Eval(e.Item.DataItem, "ItemId")))
            End If
        End If

        ' The 'ShowImage' setting had little purpose other than showing the image
        ' if there was an associated file and resource link (if configured)

        ' GetImage() (below) is the key to selecting whether an image is displayed
        ' If the ArticleItem passed in has all the information to display an image
        ' then GetImage will determine (including file & thumb) whether to show the image

        Dim Image As Image = e.Item.FindControl("imgArticleImage")
        If Not Image Is Nothing Then
            Image.ImageUrl = Me.GetImage(Convert.ToString(DataBinder.Eval(e.Item.DataItem, "ImageFile")))
            ' GetImage yields an empty URL when there is no file or it cannot be found, and
            ' the image is then hidden instead of rendered broken.
            If Image.ImageUrl = "" Then Image.Visible = False

            ' If the selected alignment is defined mixed then use Alternating Images
            ' otherwise set the image location to that defined.
            If nImageAlignment = -1 Then
                If e.Item.ItemType = ListItemType.AlternatingItem Then
                    Image.ImageAlign = WebControls.ImageAlign.Right
                Else
                    Image.ImageAlign = WebControls.ImageAlign.Left
                End If
            Else
                ' A numeric setting is taken as the ImageAlign enum value itself.
                Image.ImageAlign = nImageAlignment
            End If

        End If

    End Sub

    Private Sub ShowComments(ByVal e As DataListItemEventArgs)
        If bAllowComments Then
            Try
                Dim obj As New ArticleController
                Dim colComments As ArrayList = obj.GetComments(Convert.ToInt32(DataBinder.Eval(e.Item.DataItem, "ItemId")))
                Dim Comments As HyperLink = e.Item.FindControl("lnkComments")
                ' The count is appended to the localized label, for example three comments
                ' give the label followed by " (3)".
                Comments.Text = Localization.GetString("Comments.Text", LocalResourceFile) & " (" & colComments.Count & ")"
                Comments.NavigateUrl = EditUrl("ItemID", Convert.ToString(DataBinder.Eval(e.Item.DataItem, "ItemID")), "Details")
            Catch exc As Exception 'Comments not available
                ProcessModuleLoadException("Error: Unable to load Comments:", Me, exc, True)
            End Try
        End If

    End Sub

    Private Sub ShowMoreArticles(ByVal e As DataListItemEventArgs)
        Dim MoreArticles As HyperLink = e.Item.FindControl("lnkMoreArticles")
        ' MoreArticlesPage must hold a numeric tab id when this link is enabled.
        If bMoreArticles Then 'More Articles Link
            MoreArticles.Visible = True
            MoreArticles.NavigateUrl = Common.Globals.NavigateURL(CType(Settings("MoreArticlesPage"), Integer))
        Else
            MoreArticles.Visible = False
        End If
    End Sub

    Private Sub ShowPagination(ByVal e As DataListItemEventArgs)
        If Settings("HidePaging") <> "True" Then
            Dim strSearchTerm As String = ""
            If Request.QueryString("SearchTerm") <> "" Then
                strSearchTerm = "&SearchTerm=" & Request.QueryString("SearchTerm")
            End If

        End If

    End Sub

    Private Function GetImage(ByVal ImageFile As String) As String
        Try
            If ImageFile <> "" Then
                Dim objFileController As New FileSystem.FileController
                Dim objFileInfo As FileSystem.FileInfo

                If ImageFile.StartsWith("FileID=") Then
                    ' "FileID=" is 7 characters, so "FileID=42" looks up file 42 in this
                    ' portal.
                    objFileInfo = objFileController.GetFileById(CInt(ImageFile.Substring(7)), PortalId)
                Else
                    ' Any other value is looked up as a file path within the portal.
                    objFileInfo = objFileController.GetFile(ImageFile, PortalId, "")
                End If

                If Not objFileInfo Is Nothing Then
                    ' The full path is URL-encoded because it is passed inside the query
                    ' string. The width comes from the ImageWidth setting or defaults to 200.
                    Return "~/DesktopModules/Articles/MakeThumbnail.aspx?Image=" & Server.UrlEncode(PortalSettings.HomeDirectory & objFileInfo.Folder & objFileInfo.FileName) & "&w=" & Me.MaxImageWidth
                Else
                    Return ""
                End If

            End If
        Catch exc As Exception
            ProcessModuleLoadException(Me, exc)
        End Try

    End Function


    '''<summary>
    '''Page_Init runs when the control is initialised
    ''' </summary>
    ''' -----------------------------------------------------------------------------
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    ''' <summary>
    ''' These settings are read at Init, before Page_Load binds the list, because Item_Bound
    ''' depends on them.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()

        'Load settings
        bShowCategories = Settings("ShowCategory") = "True"
        ' Read-more is on unless the setting is exactly "False". The other flags here are off
        ' unless they are exactly "True".
        bShowReadMore = Not Settings("ShowReadMore") = "False"
        bAllowComments = Settings("AllowComments") = "True"
        bMoreArticles = CType(Settings("MoreArticles"), Boolean)

        ' IMPORTANT: don't override ids for translation purposes
        LocalResourceFile = Localization.GetResourceFile(Me, "ArticleList.ascx")

        ' A missing or non-numeric width keeps the default of 200.
        If IsNumeric(Me.Settings("ImageWidth")) Then
            MaxImageWidth = CType(Settings("ImageWidth"), String)
        End If

        ' An empty setting means Left, "Alternate" maps to the -1 marker, and anything else
        ' must convert to an integer.
        If Me.Settings("ImageAlignment") = "" Then
            Me.nImageAlignment = WebControls.ImageAlign.Left
        ElseIf Me.Settings("ImageAlignment") = "Alternate" Then
            Me.nImageAlignment = -1 ' Mixed left & right theme
        Else
            Me.nImageAlignment = Convert.ToInt32(Me.Settings("ImageAlignment"))
        End If


    End Sub

#Region " Optional Interfaces "

#End Region

End Class

#Region " Help Classes "


#End Region
