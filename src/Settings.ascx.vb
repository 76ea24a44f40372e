' Shows and saves the per tab-module settings of a DotNetNuke module: LoadSettings copies stored
' values into the form controls, and UpdateSettings writes the controls back through
' ModuleController. On first load, BindCategories and BindPages fill the category dual list and
' the page dropdown before any selection is applied. BindCategories also stores a
' CategoriesInstalled flag in ViewState, which SetCategoryControlsVisibility and UpdateSettings
' read on later postbacks. Chosen categories are kept as one comma-separated string under the
' CategoryID key.
Imports System.Web.UI.WebControls
Imports DotNetNuke
Imports DotNetNuke.Common
Imports DotNetNuke.Services.Exceptions
Imports DotNetNuke.Services.Localization
Imports DotNetNuke.UI
Imports DotNetNuke.UI.UserControls
Imports DotNetNuke.Entities.Modules

Imports TelmeTro.Categories

Imports System.Web.UI
Imports System.Math
Imports System.Text.RegularExpressions

Public MustInherit Class Settings
	Inherits DotNetNuke.Entities.Modules.ModuleSettingsBase

#Region " Private Members "

       Private itemId As Integer = -1

#End Region

#Region " Constructors "

	Public Sub New()
	End Sub

#End Region

#Region " Controls "

	Protected WithEvents drpSortField As System.Web.UI.WebControls.DropDownList
	Protected WithEvents drpDateRange As System.Web.UI.WebControls.DropDownList
	Protected WithEvents drpNumber As System.Web.UI.WebControls.DropDownList

       Protected WithEvents chkFilterByCategory As System.Web.UI.WebControls.CheckBox
	Protected WithEvents lblNoCategories As System.Web.UI.WebControls.Label

       Protected WithEvents ctlCategories As DotNetNuke.UI.UserControls.DualListControl
       Protected WithEvents rblCategoryMatch As System.Web.UI.WebControls.RadioButtonList

	Protected WithEvents txtImageWidth As System.Web.UI.WebControls.TextBox
	Protected WithEvents drpImageAlignment As System.Web.UI.WebControls.DropDownList

	Protected WithEvents chkShowSearch As System.Web.UI.WebControls.CheckBox
	Protected WithEvents chkShowCategory As System.Web.UI.WebControls.CheckBox
	Protected WithEvents chkShowReadMore As System.Web.UI.WebControls.CheckBox
	Protected WithEvents chkSiteWide As System.Web.UI.WebControls.CheckBox
	Protected WithEvents chkRequireApproval As System.Web.UI.WebControls.CheckBox
	Protected WithEvents chkFeatured As System.Web.UI.WebControls.CheckBox
	Protected WithEvents txtCustomSelect As System.Web.UI.WebControls.TextBox

	Protected WithEvents drpTemplate As System.Web.UI.WebControls.DropDownList

	Protected WithEvents chkAllowComments As System.Web.UI.WebControls.CheckBox
	Protected WithEvents chkAnonymousComments As System.Web.UI.WebControls.CheckBox

	Protected WithEvents chkHidePaging As System.Web.UI.WebControls.CheckBox
	Protected WithEvents chkMoreArticles As System.Web.UI.WebControls.CheckBox
	Protected WithEvents drpPage As System.Web.UI.WebControls.DropDownList

#End Region

#Region " Loader "

	''' <summary>
	''' Runs only on the first request, so values the user posts back are not overwritten.
	''' BindCategories must come before SetCategoryControlsVisibility because it sets the ViewState
	''' flag that method reads. BindPages must come before the drpPage selection so the items exist.
	''' </summary>
	Public Overrides Sub LoadSettings()

		If (Not IsPostBack) Then
			BindCategories()
               BindPages()

               ' A missing setting does not equal "True", so filtering starts unchecked.
               chkFilterByCategory.Checked = TabModuleSettings("FilterByCategory") = "True"
               SetCategoryControlsVisibility(chkFilterByCategory.Checked)

               ' Each stored value should match one of the list's item values for the selection to
               ' apply.
               drpNumber.SelectedValue = CType(TabModuleSettings("ArticlesPerPage"), String)
               drpSortField.SelectedValue = CType(TabModuleSettings("SortField"), String)
               drpDateRange.SelectedValue = CType(TabModuleSettings("DateRange"), String)
               txtImageWidth.Text = CType(TabModuleSettings("ImageWidth"), String)
               drpImageAlignment.SelectedValue = CType(TabModuleSettings("ImageAlignment"), String)

			' These three boxes start checked unless the stored value is exactly "False", so a
			' module with no saved setting shows them. SiteWide, RequireApproval and Featured
			' below work the other way and start unchecked.
			chkShowSearch.Checked = Not (TabModuleSettings("ShowSearch") = "False")
			chkShowCategory.Checked = Not (TabModuleSettings("ShowCategory") = "False")
			chkShowReadMore.Checked = Not (TabModuleSettings("ShowReadMore") = "False")
			chkSiteWide.Checked = TabModuleSettings("SiteWide") = "True"
			chkRequireApproval.Checked = TabModuleSettings("RequireApproval") = "True"
			chkFeatured.Checked = TabModuleSettings("Featured") = "True"
			txtCustomSelect.Text = CType(TabModuleSettings("CustomSelect"), String)

			drpTemplate.SelectedValue = CType(TabModuleSettings("Template"), String)

			' CType turns a missing setting into False and "True" or "False" into the matching
			' Boolean. Any other text throws InvalidCastException.
			chkAllowComments.Checked = CType(TabModuleSettings("AllowComments"), Boolean)
			chkAnonymousComments.Checked = CType(TabModuleSettings("AnonymousComments"), Boolean)

			chkHidePaging.Checked = CType(TabModuleSettings("HidePaging"), Boolean)
               chkMoreArticles.Checked = (CType(TabModuleSettings("MoreArticles"), Boolean))

               ' FindByValue returns Nothing when the saved page is not among the bound tabs. The
               ' guard then leaves the blank entry that BindPages put at index 0 selected.
               If Not (drpPage.Items.FindByValue(CType(TabModuleSettings("MoreArticlesPage"), String)) Is Nothing) Then
                   drpPage.Items.FindByValue(CType(TabModuleSettings("MoreArticlesPage"), String)).Selected = True
               End If

		End If

	End Sub

#End Region

#Region " Update Settings "

	''' <summary>
	''' Booleans are saved with ToString as "True" or "False", the same strings LoadSettings
	''' compares against. An exception goes to ProcessModuleLoadException, and settings written
	''' before the failure stay saved.
	''' </summary>
	Public Overrides Sub UpdateSettings()

		Try

			Dim objModules As New ModuleController

			' update ArticlesPerPage
			objModules.UpdateTabModuleSetting(TabModuleId, "ArticlesPerPage", drpNumber.SelectedValue)

			' update SortField
			objModules.UpdateTabModuleSetting(TabModuleId, "SortField", drpSortField.SelectedValue)
			' update DateRange
			objModules.UpdateTabModuleSetting(TabModuleId, "DateRange", drpDateRange.SelectedValue)

			' update ImageWidth
			objModules.UpdateTabModuleSetting(TabModuleId, "ImageWidth", txtImageWidth.Text)
			' update ImageAlignment
			objModules.UpdateTabModuleSetting(TabModuleId, "ImageAlignment", drpImageAlignment.SelectedValue)

			' update ShowSearch
			objModules.UpdateTabModuleSetting(TabModuleId, "ShowSearch", chkShowSearch.Checked.ToString)
			' update ShowCategory
			objModules.UpdateTabModuleSetting(TabModuleId, "ShowCategory", chkShowCategory.Checked.ToString)
			' update ShowReadMore
               objModules.UpdateTabModuleSetting(TabModuleId, "ShowReadMore", chkShowReadMore.Checked.ToString)
			' update SiteWide
               objModules.UpdateTabModuleSetting(TabModuleId, "SiteWide", chkSiteWide.Checked.ToString)
			' update RequireApproval
               objModules.UpdateTabModuleSetting(TabModuleId, "RequireApproval", chkRequireApproval.Checked.ToString)
			' update Featured
               objModules.UpdateTabModuleSetting(TabModuleId, "Featured", chkFeatured.Checked.ToString)

               ' update FilterByCategory
               objModules.UpdateTabModuleSetting(TabModuleId, "FilterByCategory", chkFilterByCategory.Checked.ToString)
               ' update CustomSelect
               objModules.UpdateTabModuleSetting(TabModuleId, "CustomSelect", txtCustomSelect.Text)

			' update Template
			objModules.UpdateTabModuleSetting(TabModuleId, "Template", drpTemplate.SelectedValue)

			' update AllowComments
			objModules.UpdateTabModuleSetting(TabModuleId, "AllowComments", chkAllowComments.Checked.ToString)
			' update AnonymousComments
               objModules.UpdateTabModuleSetting(TabModuleId, "AnonymousComments", chkAnonymousComments.Checked.ToString)

			' update HidePaging
			objModules.UpdateTabModuleSetting(TabModuleId, "HidePaging", chkHidePaging.Checked.ToString)
			' update MoreArticles
               objModules.UpdateTabModuleSetting(TabModuleId, "MoreArticles", chkMoreArticles.Checked.ToString)
			' update MoreArticlesPage
			objModules.UpdateTabModuleSetting(TabModuleId, "MoreArticlesPage", drpPage.SelectedValue)

               ' CategoryID is only rewritten when categories could be loaded and filtering is on.
               ' Otherwise the earlier stored list is kept unchanged.
               If CType(ViewState("CategoriesInstalled") And chkFilterByCategory.Checked, Boolean) Then
                   Dim categories As String
                   categories = ""
                   For Each item As ListItem In ctlCategories.Assigned
                       categories = categories & item.Value & ","
                   Next
                   ' With no assigned category the stored CategoryID is emptied. Otherwise the
                   ' trailing comma is cut, so "3,7," becomes "3,7".
                   If categories.Length > 1 Then
                       objModules.UpdateTabModuleSetting(TabModuleId, "CategoryID", categories.Substring(0, categories.Length - 1))
                   Else
                       objModules.UpdateTabModuleSetting(TabModuleId, "CategoryID", "")
                   End If
               End If

		Catch exc As Exception
               ' Module failed to load
               ProcessModuleLoadException(Me, exc)
		End Try

	End Sub

#End Region

#Region " Utility Methods "

	''' <summary>
	''' Splits every portal category into the assigned or the available side of the dual list by
	''' matching its CategoryId against the stored CategoryID list. For example, with CategoryID
	''' "3,7" and categories 3, 5 and 7, categories 3 and 7 are assigned and 5 is available. Stored
	''' IDs with no matching category are ignored.
	''' </summary>
	Private Sub BindCategories()
           Dim assignedCategories As New ArrayList()
           Dim availableCategories As New ArrayList()
           Dim allCategories As ArrayList
           Dim cc
           Try
               cc = New CategoryController
               ' If this call throws, the flag is set to False and the method returns before the
               ' dual list is filled.
               allCategories = CType(cc.GetCategories(PortalId), ArrayList)
           Catch objException As Exception
               ViewState("CategoriesInstalled") = False
               'if we are here then the categories module isn't there
               Exit Sub
           End Try
           ViewState("CategoriesInstalled") = True
           ' VB string comparison treats a missing setting (Nothing) as "", so an absent or empty
           ' list puts every category on the available side.
           If CType(TabModuleSettings("CategoryID"), String) = "" Then
               availableCategories = allCategories
           Else
               Dim assignedIDList As String
               assignedIDList = CType(TabModuleSettings("CategoryID"), String)
               Dim assignedIDs As New ArrayList
               assignedIDs.AddRange(assignedIDList.Split(","c))
               For Each ci As CategoryInfo In allCategories
                   ' The split parts are strings, so the ID is compared as a string. A part with
                   ' spaces, such as " 7" from "3, 7", would not match.
                   If assignedIDs.IndexOf(ci.CategoryId.ToString) <> -1 Then
                       'this item was originally selected
                       assignedCategories.Add(ci)
                   Else
                       availableCategories.Add(ci)
                   End If
               Next

           End If

           ctlCategories.Assigned = assignedCategories
           ctlCategories.Available = availableCategories
	End Sub

       ''' <summary>
       ''' Fills the page dropdown from the portal's desktop tabs. The blank item with value "-1" is
       ''' inserted after DataBind, because binding rebuilds the item list. "-1" is the value saved
       ''' when no page is picked.
       ''' </summary>
       Private Sub BindPages()
		drpPage.DataSource = Globals.GetPortalTabs(PortalSettings.DesktopTabs, False, False)
		drpPage.DataBind()

		drpPage.Items.Insert(0, New ListItem(" ", "-1"))
	End Sub

       ''' <summary>
       ''' When filtering is toggled on postback, shows or hides the category controls to match.
       ''' </summary>
       Private Sub chkFilterByCategory_Changed(ByVal sender As Object, ByVal e As EventArgs) Handles chkFilterByCategory.CheckedChanged
           SetCategoryControlsVisibility(chkFilterByCategory.Checked)
       End Sub

       ''' <summary>
       ''' When categories could not be loaded, only the notice label shows, whatever visible is.
       ''' Otherwise the dual list follows visible.
       ''' </summary>
       Private Sub SetCategoryControlsVisibility(ByVal visible As Boolean)
           If ViewState("CategoriesInstalled") = False Then
               rblCategoryMatch.Visible = False
               ctlCategories.Visible = False
               lblNoCategories.Visible = True
           Else
               lblNoCategories.Visible = False
               rblCategoryMatch.Visible = visible
               ctlCategories.Visible = visible
           End If
           'match type isn't working, so it stays hidden
           rblCategoryMatch.Visible = False
       End Sub

#End Region

#Region "Web Form Designer Generated Code"

	'This call is required by the Web Form Designer.
	<System.Diagnostics.DebuggerStepThrough()> _
	Private Sub InitializeComponent()

	End Sub

	''' <summary>
	''' Runs InitializeComponent during the control's Init phase, before LoadSettings is called.
	''' </summary>
	Private Sub Page_Init(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Init
		'CODEGEN: This method call is required by the Web Form Designer
		'Do not modify it using the code editor.
		InitializeComponent()
	End Sub

#End Region

End Class
