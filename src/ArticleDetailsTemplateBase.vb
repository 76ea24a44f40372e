Imports DotNetNuke
Imports DotNetNuke.Common
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Entities
Imports DotNetNuke.Framework
Imports DotNetNuke.Services
Imports DotNetNuke.Services.Exceptions
Imports DotNetNuke.Services.Localization
Imports DotNetNuke.Security


''' <summary>
''' Shows one article in a portal module and serves as the base for article detail templates.
''' Page_Load reads the article ID from the ItemID query parameter or from ViewState, and sets
''' Authorized from the AuthorizedRoles setting. On the first request only, it loads the article,
''' counts a view, and fills the labels, author, keywords, image and return address. On every
''' request, including postbacks, it adds the comments control when comments are allowed. ViewState
''' holds ArticleID, AuthorEmail and UrlReferrer, so the comments section and cmdReturn still work
''' on postbacks after the first load.
''' </summary>
Public MustInherit Class ArticleDetailsTemplateBase
    Inherits Entities.Modules.PortalModuleBase

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub


    ''' <summary>
    ''' Localized text is taken from the ArticleDetails.ascx resource file, whatever the deriving
    ''' template is called.
    ''' </summary>
    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()

        'Set the Localized Resource File
        LocalResourceFile = DotNetNuke.Services.Localization.Localization.GetResourceFile(Me, "ArticleDetails.ascx")
    End Sub
#End Region

#Region " Web Form Controls "

    Protected WithEvents hypUser As System.Web.UI.WebControls.HyperLink
    Protected WithEvents cmdReturn As System.Web.UI.WebControls.LinkButton
    Protected WithEvents lblArticle As System.Web.UI.WebControls.Label
    Protected WithEvents lblSubhead As System.Web.UI.WebControls.Label
    Protected WithEvents hypDatePosted As System.Web.UI.WebControls.HyperLink
    Protected WithEvents lblDatePosted As System.Web.UI.WebControls.Label
    Protected WithEvents lblViews As System.Web.UI.WebControls.Label
    Protected WithEvents imgArticleImage As System.Web.UI.WebControls.Image
    Protected WithEvents phComments As System.Web.UI.WebControls.PlaceHolder
    Protected WithEvents lblUnauthorized As System.Web.UI.WebControls.Label
    Protected WithEvents lblTitle As System.Web.UI.WebControls.Label
    Protected WithEvents lblDescription As System.Web.UI.WebControls.Label

#End Region

#Region " Members "

    ''' <summary>
    ''' Stays -1 until Page_Load sets it from ItemID or from ViewState.
    ''' </summary>
    Public ArticleID As Integer = -1
    ''' <summary>
    ''' Becomes True when AuthorizedRoles is empty or the current user is in those roles; otherwise
    ''' it keeps False.
    ''' </summary>
    Public Authorized As Boolean = False

#End Region

#Region " Event Handlers "

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
        'Find out what item we are going to display.
        If Not Request.Params("ItemID") Is Nothing Then
            ' A non-numeric ItemID makes Integer.Parse throw, which is handled by the Catch at the
            ' end of Page_Load.
            ArticleID = Integer.Parse(Request.Params("ItemID"))
            ViewState("ArticleID") = ArticleID
        Else
            ' A postback without ItemID restores the ID saved on the first load; if nothing was
            ' saved, CType of Nothing gives 0.
            ArticleID = CType(ViewState("ArticleID"), Integer)
        End If

        If Me.Settings.Item("AuthorizedRoles") = "" Then
            Authorized = True
        Else
            If PortalSecurity.IsInRoles(CType(Me.Settings.Item("AuthorizedRoles"), String)) Then
                Authorized = True
            End If
        End If

            ' Load Controls only on First Page Load -- don't load again on PostBacks
            If Not Page.IsPostBack Then

                ' Get Article Data from Database
                Dim objArticleController As ArticleController = New ArticleController
                Dim objArticle As ArticleInfo = objArticleController.GetArticle(ArticleID)

                ' The view count goes up once per first load, because postbacks skip this block.
                objArticleController.UpdateArticleView(ArticleID)

                ' populate details from Database
                lblTitle.Text = objArticle.Title
                lblSubhead.Text = objArticle.SubHead
                lblDescription.Text = Server.HtmlDecode(objArticle.Description)
                ' The nolink: marker is tested first and clears the body. Substring(9) removes
                ' nine characters, the length of both "internal:" and "external:", so
                ' "internal:42" becomes NavigateURL("42").
                If objArticle.Article.IndexOf("nolink:") <> -1 Then
                    lblArticle.Text = ""
                ElseIf objArticle.Article.IndexOf("internal:") <> -1 Then
                    lblArticle.Text = "<a href='" & NavigateURL(objArticle.Article.Substring(9)) & "'>Read more...</a>"
                ElseIf objArticle.Article.IndexOf("external:") <> -1 Then
                    lblArticle.Text = "<a href='" & objArticle.Article.Substring(9) & "' target='new'>" & objArticle.Article.Substring(9) & "</a>"
                Else
                    lblArticle.Text = Server.HtmlDecode(objArticle.Article)
                End If

                ' get author details
                Dim objUserController As New Users.UserController
                Dim objUser As Users.UserInfo = objUserController.GetUser(PortalId, objArticle.UserId)

                ' An author whose account is gone leaves the name and the comment mail empty.
                If Not objUser Is Nothing Then
                    hypUser.Text = objUser.FullName
                    ' The email is looked up by the article's UserName, although the author check
                    ' above used UserId.
                    ViewState("AuthorEmail") = GetUserEmail(objArticle.UserName)
                End If
                lblViews.Text = objArticle.NumberOfViews
                lblDatePosted.Text = objArticle.CreatedDate.ToShortDateString

                'add page keywords to header
                If objArticle.Keywords <> "" Then
                    BasePage.KeyWords = objArticle.Keywords

                End If

                If objArticle.ImageFile <> "" Then
                    Dim objFileController As New DotNetNuke.Services.FileSystem.FileController
                    Dim dnnFile As DotNetNuke.Services.FileSystem.FileInfo
                    ' "FileID=" is seven characters, so "FileID=15" becomes GetFileById(15); a
                    ' non-numeric remainder makes CInt throw into the Catch.
                    If objArticle.ImageFile.StartsWith("FileID=") Then
                        dnnFile = objFileController.GetFileById(CInt(objArticle.ImageFile.Substring(7)), PortalId)
                    Else
                        dnnFile = objFileController.GetFile(objArticle.ImageFile, PortalId, "")
                    End If


                    ' An image whose file is no longer in the store is hidden.
                    If dnnFile Is Nothing Then
                        imgArticleImage.Visible = False
                    Else
                        ' The thumbnail address joins the portal home directory, the file's folder
                        ' and its name, and asks for a width of 400.
                        imgArticleImage.ImageUrl = "~/DesktopModules/Articles/MakeThumbnail.aspx?Image=" & PortalSettings.HomeDirectory & dnnFile.Folder & dnnFile.FileName & "&w=400"
                    End If
                Else
                    imgArticleImage.Visible = False
                End If

                'Remember the referring page for the return link
                If Not Request.UrlReferrer Is Nothing Then
                    ' The referrer is saved only on the first load, so postbacks, whose referrer
                    ' is this page, do not replace it. Without a referrer, NavigateURL() gives the
                    ' current page.
                    ViewState("UrlReferrer") = Request.UrlReferrer.ToString
                Else
                    ViewState("UrlReferrer") = NavigateURL()
                End If

                Me.DataBind()
            End If

            ' This runs outside the IsPostBack block because dynamically added controls must be
            ' added again on every request to handle postback events.
            If Me.Settings.Item("AllowComments") = "True" Then
                LoadComments()
            End If
        Catch ex As Exception
            ProcessModuleLoadException("Error: Unable to load the Article Details page.", Me, ex, True)
        End Try
    End Sub


    Private Sub LoadComments()
        Dim section As Comments = CType(LoadControl("~/DesktopModules/Articles/Comments.ascx"), Comments)

        If Not section Is Nothing Then
            section.AllowAnonymous = (Me.Settings.Item("AnonymousComments") = "True")
            section.ModuleConfiguration = Me.ModuleConfiguration
            ' The value is Nothing when the author account was not found on the first load.
            section.ArticleAuthorEmail = CType(ViewState("AuthorEmail"), String)
            phComments.Controls.Add(section)
        Else
            ' This is reached only if LoadControl returns Nothing; a control of another type fails
            ' in CType instead.
            Throw New Exception("Unable to load control.")
        End If
    End Sub

    Private Function GetUserEmail(ByVal username As String) As String
        Dim objUserCtrl As New Users.UserController
        Dim objUser As Users.UserInfo = objUserCtrl.GetUserByUsername(PortalId, username)

        ' Returns the membership email of the user found by username in the current portal.
        Return objUser.Membership.Email
    End Function


    ''' <summary>
    ''' Goes back to the address saved on the first load.
    ''' </summary>
    Private Sub cmdReturn_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdReturn.Click
        'Redirect back to the referring page
        Response.Redirect(CType(ViewState("UrlReferrer"), String))
    End Sub


    Protected Function GetUserID() As Integer
        ' Administrators get -2 instead of their own ID; every other user gets UserInfo.UserID.
        If PortalSecurity.IsInRoles(PortalSettings.AdministratorRoleName) Then
            Return -2
        Else
            Return UserInfo.UserID
        End If

    End Function

    Public ReadOnly Property BasePage() As CDefault
        Get
            ' The cast fails when the hosting page is not a CDefault; Page_Load uses this property
            ' to set the page keywords.
            Return CType(Page, CDefault)
        End Get
    End Property

#End Region

End Class
