Imports System.Web.UI.WebControls
Imports DotNetNuke
Imports DotNetNuke.Common

''' <summary>
''' The module's main view: shows the list template that the Template setting names ("Default" when
''' unset) and, unless ShowSearch is "False", a search box that reloads the page with SearchTerm.
''' </summary>
Public Class ArticleList
    Inherits Entities.Modules.PortalModuleBase

    Protected WithEvents pnlSearch As Panel
    Protected WithEvents txtSearch As TextBox
    Protected WithEvents cmdSearch As Button
    Protected WithEvents phTemplate As PlaceHolder

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        LoadTemplate(Me, phTemplate, "ArticleList.ascx")
        pnlSearch.Visible = Settings("ShowSearch") <> "False"
        If Not IsPostBack Then txtSearch.Text = Request.QueryString("SearchTerm")
    End Sub

    ''' <summary>
    ''' Loads Templates/&lt;Template setting&gt;/fileName into the place holder with the view's own
    ''' ModuleConfiguration, which the template's Init needs for its settings.
    ''' </summary>
    Friend Shared Sub LoadTemplate(ByVal view As Entities.Modules.PortalModuleBase, ByVal placeHolder As PlaceHolder, ByVal fileName As String)
        Dim template As String = Convert.ToString(view.Settings("Template"))
        If template = "" Then template = "Default"
        Dim control As Entities.Modules.PortalModuleBase = CType(view.LoadControl("Templates/" & template & "/" & fileName), Entities.Modules.PortalModuleBase)
        control.ModuleConfiguration = view.ModuleConfiguration
        placeHolder.Controls.Add(control)
    End Sub

    Private Sub cmdSearch_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSearch.Click
        Response.Redirect(NavigateURL() & "&SearchTerm=" & Server.UrlEncode(txtSearch.Text), True)
    End Sub

End Class
