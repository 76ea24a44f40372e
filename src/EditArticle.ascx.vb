' Provides the add/edit form for one article in a portal module. Page_Load reads the ItemId query
' value and checks that the article belongs to this module. On first load it fills the dropdowns
' and binds an existing article, then loads categories into a dual list from the bound category
' string. The article body is stored as plain HTML or as a prefixed link marker: SetEditMode
' decodes it into the detail-type choice and cmdUpdate_Click encodes it back. EnableControls runs
' on every request to show only the editor that matches the chosen detail type.
Imports System
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports DotNetNuke
Imports DotNetNuke.Common
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Services.Exceptions
Imports DotNetNuke.Services.Localization
Imports DotNetNuke.Services.Search

Public Class EditArticle
    Inherits Entities.Modules.PortalModuleBase

#Region " Web Form Designer Generated Code "

    'This call is required by the Web Form Designer.
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()

    End Sub

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        'CODEGEN: This method call is required by the Web Form Designer
        'Do not modify it using the code editor.
        InitializeComponent()
    End Sub

#End Region

    ''' <summary>
    ''' Server controls declared on the markup; WithEvents lets the Handles clauses below bind
    ''' button clicks.
    ''' </summary>
    Protected WithEvents lblMessage As Label
    Protected WithEvents txtTitle As TextBox
    Protected WithEvents valTitle As RequiredFieldValidator
    Protected WithEvents lblNoCategories As Label
    Protected WithEvents rblDetailType As RadioButtonList
    Protected WithEvents ctlCategories As UI.UserControls.DualListControl
    Protected WithEvents teDescription As UI.UserControls.TextEditor
    Protected WithEvents valDescription As RequiredFieldValidator
    Protected WithEvents txtKeywords As TextBox
    Protected WithEvents ctlImage As UI.UserControls.UrlControl
    Protected WithEvents plDetails As UI.UserControls.LabelControl
    Protected WithEvents txtExternal As TextBox
    Protected WithEvents cboInternal As DropDownList
    Protected WithEvents teDetails As UI.UserControls.TextEditor
    Protected WithEvents chkApproved As CheckBox
    Protected WithEvents txtPublishDate As TextBox
    Protected WithEvents cmdCalendar As HyperLink
    Protected WithEvents txtExpireDate As TextBox
    Protected WithEvents cmdCalendar2 As HyperLink
    Protected WithEvents chkFeatured As CheckBox
    Protected WithEvents cmdEditCategories As HyperLink
    Protected WithEvents cmdUpdate As LinkButton
    Protected WithEvents cmdCancel As LinkButton
    Protected WithEvents cmdDelete As LinkButton
    Protected WithEvents ctlAudit As UI.UserControls.ModuleAuditControl
    Protected trCategories As System.Web.UI.HtmlControls.HtmlTableRow
    Protected trApproval As System.Web.UI.HtmlControls.HtmlTableRow

    ''' <summary>
    ''' Comma-separated category ids taken from the bound article; it stays Nothing for a new
    ''' article, so LoadCategories then offers every category as available.
    ''' </summary>
    Private sCategories As String
    ''' <summary>
    ''' -1 means a new article; any other value is the id from the query string, used for loading,
    ''' updating and deleting.
    ''' </summary>
    Private itemId As Integer = -1
    ''' <summary>
    ''' Read from module settings on every load; it decides whether the approval row is shown and
    ''' whether the checkbox value is saved.
    ''' </summary>
    Private bRequireApproval As Boolean = False
    ''' <summary>
    ''' Starts True and LoadCategories sets it True again; it gates saving the category list and the
    ''' visibility of the no-categories label.
    ''' </summary>
    Private bCategoriesInstalled As Boolean = True

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            ' A non-numeric ItemId makes Int32.Parse throw, which the outer Catch reports as a
            ' module load error.
            If Not (Request.Params("ItemId") Is Nothing) Then
                itemId = Int32.Parse(Request.Params("ItemId"))
            End If

            If Not (itemId = -1) Then
                Dim objOwnerController As New ArticleController
                Dim objOwnerArticle As ArticleInfo = objOwnerController.GetArticle(itemId)
                ' Stops editing through another module's page: a missing article, or one owned by
                ' a different module id, ends the request with a redirect.
                If objOwnerArticle Is Nothing OrElse objOwnerArticle.ModuleId <> ModuleId Then
                    Response.Redirect(NavigateURL(), True)
                End If
            End If

            ' A missing setting converts from Nothing to False, so approval is not required unless
            ' configured.
            bRequireApproval = CType(Settings("RequireApproval"), Boolean)

            If Not IsPostBack Then
                ' The client confirm returns false on Cancel, which suppresses the delete
                ' postback.
                cmdDelete.Attributes.Add("onClick", "javascript:return confirm('Are You Sure You Wish To Delete This Item ?');")

                cmdCalendar.NavigateUrl = Common.Utilities.Calendar.InvokePopupCal(txtPublishDate)
                cmdCalendar2.NavigateUrl = Common.Utilities.Calendar.InvokePopupCal(txtExpireDate)
                cboInternal.DataSource = Common.GetPortalTabs(PortalSettings.DesktopTabs, True, True)
                cboInternal.DataBind()

                trApproval.Visible = bRequireApproval
                ' Only administrators can toggle approval; for other users the checkbox keeps its
                ' bound value.
                chkApproved.Enabled = Security.PortalSecurity.IsInRoles(PortalSettings.AdministratorRoleName)

                ctlImage.FileFilter = "jpg,jpeg,jpe,gif,bmp,png,swf"

                ' New articles default to no detail link and hide the audit and delete controls.
                If itemId = -1 Then
                    rblDetailType.SelectedValue = "NoLink"
                    ctlAudit.Visible = False
                    cmdDelete.Visible = False
                Else
                    ' Runs before LoadCategories because it fills sCategories, which decides which
                    ' categories start as assigned.
                    BindArticle()
                End If

                Try
                    LoadCategories()
                Catch
                    ' Any failure while loading categories is rethrown as a message-bearing
                    ' exception, which the outer Catch passes to the module load handler.
                    Throw New Exception("You must have Bralalio's Categories Module installed and at least " & _
                                        "one Category added in order to use the Articles module." & _
                                        " <a href='http://www.modulevendor.example/Default.aspx?tabid=352' " & _
                                        "Target='new'>Learn More</a>.")
                End Try

                lblNoCategories.Visible = Not bCategoriesInstalled
            End If
            ' Called outside the IsPostBack block so detail-field visibility follows the current
            ' radio selection after each postback.
            EnableControls()
        Catch exc As Exception
            ProcessModuleLoadException("Error Adding or Editing Article", Me, exc, True)
        End Try
    End Sub

    Private Sub cmdUpdate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdUpdate.Click
        If Page.IsValid Then
            Dim objArticleInfo As New ArticleInfo()
            ' Initializes the new object's properties to the framework's null values, so fields
            ' such as ExpireDate remain null when left blank.
            objArticleInfo = CType(CBO.InitializeObject(objArticleInfo, GetType(ArticleInfo)), ArticleInfo)
            objArticleInfo.ItemId = itemId
            objArticleInfo.PortalId = PortalId
            objArticleInfo.ModuleId = ModuleId
            objArticleInfo.UserId = UserInfo.UserID

            objArticleInfo.Title = txtTitle.Text
            objArticleInfo.Description = teDescription.Text()
            objArticleInfo.Keywords = txtKeywords.Text

            ' A blank publish date becomes today's date, while a blank expiry date is simply left
            ' unset.
            If (txtPublishDate.Text = "") Then
                objArticleInfo.PublishDate = Today
            Else
                objArticleInfo.PublishDate = Convert.ToDateTime(txtPublishDate.Text)
            End If
            If Not (txtExpireDate.Text = "") Then
                objArticleInfo.ExpireDate = Convert.ToDateTime(txtExpireDate.Text)
            End If
            objArticleInfo.Featured = chkFeatured.Checked
            objArticleInfo.ImageFile = ctlImage.Url

            ' Without required approval every saved article is marked approved, whatever the
            ' checkbox shows.
            If bRequireApproval = True Then
                objArticleInfo.Authed = chkApproved.Checked
            Else
                objArticleInfo.Authed = True
            End If

            ' Encodes the detail choice into the Article field; SetEditMode reverses this, e.g.
            ' External with "x.com" is stored as "external:x.com".
            If rblDetailType.SelectedValue = "HTML" Then
                objArticleInfo.Article = teDetails.Text()
            ElseIf rblDetailType.SelectedValue = "Internal" Then
                objArticleInfo.Article = "internal:" & cboInternal.SelectedValue.ToString
            ElseIf rblDetailType.SelectedValue = "External" Then
                objArticleInfo.Article = "external:" & txtExternal.Text
            Else
                objArticleInfo.Article = "nolink:"
            End If

            If bCategoriesInstalled Then
                Dim categoryId As String = ""
                Dim objListItem As ListItem

                ' Builds the id list from assigned items: values 3 and 7 give "3,7,", and the
                ' trailing comma is removed to leave "3,7"; with none assigned the result is an
                ' empty string.
                For Each objListItem In ctlCategories.Assigned
                    categoryId += objListItem.Value.ToString() & ","
                Next

                If categoryId.EndsWith(",") Then
                    categoryId = categoryId.Remove((categoryId.Length - 1), 1)
                End If

                objArticleInfo.Categories = categoryId
            End If

            Dim objArticleController As New ArticleController
            ' The -1 sentinel picks insert versus update.
            If itemId = -1 Then
                objArticleController.AddArticle(objArticleInfo)
            Else
                objArticleController.UpdateArticle(objArticleInfo)
            End If

            Response.Redirect(NavigateURL(), True)
        End If
    End Sub

    Private Sub cmdDelete_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdDelete.Click
        Try
            ' Deleting with no item id does nothing except redirect back to the module.
            If Not (itemId = -1) Then
                Dim objArticleController As New ArticleController
                objArticleController.DeleteArticle(itemId)
            End If

            Response.Redirect(NavigateURL(), True)
        Catch exc As Exception
            ProcessModuleLoadException(Me, exc)
        End Try
    End Sub

    Private Sub cmdCancel_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCancel.Click
        Response.Redirect(NavigateURL(), True)
    End Sub

    Private Sub BindArticle()
        Dim objArticleController As New ArticleController
        Dim objArticle As ArticleInfo

        ' Page_Load has already redirected if this lookup returns Nothing or a foreign article, so
        ' the fields can be read without checks.
        objArticle = objArticleController.GetArticle(itemId)

        ' Sets the detail-type radio before the fields are filled so that EnableControls later
        ' shows the matching editor.
        SetEditMode(Convert.ToString(objArticle.Article))
        txtTitle.Text = objArticle.Title.ToString()
        teDescription.Text = Convert.ToString(objArticle.Description)
        sCategories = Convert.ToString(objArticle.Categories)
        txtKeywords.Text = objArticle.Keywords.ToString()
        ' The framework Null check keeps the text boxes empty for unset dates rather than showing
        ' a sentinel date.
        If Not Null.IsNull(objArticle.PublishDate) Then
            txtPublishDate.Text = objArticle.PublishDate.ToShortDateString
        End If
        If Not Null.IsNull(objArticle.ExpireDate) Then
            txtExpireDate.Text = objArticle.ExpireDate.ToShortDateString
        End If
        chkFeatured.Checked = objArticle.Featured
        chkApproved.Checked = objArticle.Authed

        If objArticle.ImageFile <> "" Then
            Dim objFiles As New DotNetNuke.Services.FileSystem.FileController
            Dim objFile As DotNetNuke.Services.FileSystem.FileInfo
            ' Image references are stored either as "FileID=" plus an id or as a path; "FileID=42"
            ' yields id 42, because the prefix is 7 characters.
            If objArticle.ImageFile.StartsWith("FileID=") Then
                objFile = objFiles.GetFileById(CInt(objArticle.ImageFile.Substring(7)), PortalId)
            Else
                objFile = objFiles.GetFile(objArticle.ImageFile, PortalId, "")
            End If
            ' If the file lookup fails, the image control stays empty.
            If Not objFile Is Nothing Then
                ctlImage.Url = objFile.Folder + objFile.FileName
            End If
        End If

        ctlAudit.CreatedByUser = objArticle.UserName.ToString()
        ' "g" formats as the general short date and short time.
        ctlAudit.CreatedDate = objArticle.CreatedDate.ToString("g")
        teDetails.Text = objArticle.Article
    End Sub

    Private Sub SetEditMode(ByVal articleText As String)
        ' Both "external:" and "internal:" are 9 characters, so Substring(9) returns the link
        ' target, e.g. "internal:55" gives "55".
        If articleText.StartsWith("external:") Then
            rblDetailType.SelectedValue = "External"
            txtExternal.Text = articleText.Substring(9)
        ElseIf articleText.StartsWith("internal:") Then
            rblDetailType.SelectedValue = "Internal"
            ' Selects the stored tab only if it is still in the dropdown; an unknown tab id leaves
            ' the default selection.
            If Not cboInternal.Items.FindByValue(articleText.Substring(9)) Is Nothing Then
                cboInternal.Items.FindByValue(articleText.Substring(9)).Selected = True
            End If
        ElseIf articleText.StartsWith("nolink:") Then
            rblDetailType.SelectedValue = "NoLink"
        Else
            ' Any value without a known prefix is treated as HTML, so the editors lock their mode
            ' choice and use rich mode when the browser check allows it.
            teDetails.ChooseMode = False
            teDescription.ChooseMode = False
            rblDetailType.SelectedValue = "HTML"
            If RTBSupport() Then
                teDetails.Mode = "Rich"
                teDescription.Mode = "Rich"
            Else
                teDetails.Mode = "Basic"
                teDescription.Mode = "Basic"
            End If
        End If
    End Sub

    ''' <summary>
    ''' Hides all three detail inputs first, then reveals only the one for the selected type; NoLink
    ''' also hides the details label.
    ''' </summary>
    Private Sub EnableControls()
        txtExternal.Visible = False
        cboInternal.Visible = False
        teDetails.Visible = False
        plDetails.Visible = True

        If rblDetailType.SelectedValue = "External" Then
            txtExternal.Visible = True
            plDetails.Text = DotNetNuke.Services.Localization.Localization.GetString("Details.External.Text")
        ElseIf rblDetailType.SelectedValue = "Internal" Then
            cboInternal.Visible = True
            plDetails.Text = DotNetNuke.Services.Localization.Localization.GetString("Details.Internal.Text")
        ElseIf rblDetailType.SelectedValue = "HTML" Then
            teDetails.Visible = True
            plDetails.Text = DotNetNuke.Services.Localization.Localization.GetString("Details.HTML.Text")
        Else
            plDetails.Visible = False
        End If
    End Sub

    ''' <summary>
    ''' Splits every category fetched for the portal into assigned and available lists by matching
    ''' its id against sCategories, e.g. "3,7" with categories 3, 5 and 7 assigns 3 and 7 and leaves
    ''' 5 available.
    ''' </summary>
    Private Sub LoadCategories()
        Dim objCategoryController As New TelmeTro.Categories.CategoryController
        Dim objCategories As ArrayList = objCategoryController.GetCategories(PortalId)
        Dim selectedItems As New ArrayList
        Dim availableItems As New ArrayList

        For Each objCategory As TelmeTro.Categories.CategoryInfo In objCategories
            Dim existsAsSelected As Boolean = False
            If sCategories = "" Then
                availableItems.Add(objCategory)
            Else
                Dim arr As String() = sCategories.Split(","c)
                Dim catId As String
                For Each catId In arr
                    ' Empty entries from stray commas are skipped so they match no category.
                    If Not catId = "" Then
                        If catId = objCategory.CategoryId.ToString() Then
                            selectedItems.Add(objCategory)
                            existsAsSelected = True
                        End If
                    End If
                Next

                ' A category not found in the stored list goes to the available side, so each
                ' category appears in exactly one list.
                If Not existsAsSelected Then
                    availableItems.Add(objCategory)
                End If
            End If
        Next

        ctlCategories.Assigned = selectedItems
        ctlCategories.Available = availableItems

        bCategoriesInstalled = True
    End Sub

    ''' <summary>
    ''' Decides rich versus basic editing from the request's user-agent string, checking for Gecko
    ''' and certain MSIE version markers together with Windows.
    ''' </summary>
    Private Function RTBSupport() As Boolean
        Return ((Request.UserAgent.IndexOf("Gecko") <> -1) _
                Or ((Request.UserAgent.IndexOf("MSIE 5") <> -1) _
                Or (Request.UserAgent.IndexOf("MSIE 6") <> -1) _
                Or (Request.UserAgent.IndexOf("MSIE 7") <> -1) _
                And (Request.UserAgent.IndexOf("Windows") <> -1)))
    End Function
End Class
