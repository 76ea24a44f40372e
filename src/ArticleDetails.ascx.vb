Imports System.Web.UI.WebControls
Imports DotNetNuke

''' <summary>
''' The details view: shows the details template that the Template setting names.
''' </summary>
Public Class ArticleDetails
    Inherits Entities.Modules.PortalModuleBase

    Protected WithEvents phTemplate As PlaceHolder

    Private Sub Page_Init(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Init
        ArticleList.LoadTemplate(Me, phTemplate, "ArticleDetails.ascx")
    End Sub

End Class
