' Stand-in for the DotNetNuke host page (Default.aspx): loads the modules of the asked tab by control
' key, the Settings key inside an Update/Cancel frame, Edit and Settings only for editors. Sign-in
' stand-in: ?signin=<username> keeps that user in a cookie with no password; ?signin= signs out.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports DotNetNuke.Common
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Data
Imports DotNetNuke.Entities.Modules
Imports DotNetNuke.Entities.Portals
Imports DotNetNuke.Entities.Tabs
Imports DotNetNuke.Security

Namespace Framework

    Public Class CDefault
        Inherits Page

        ''' <summary>Goes into the page's meta keywords.</summary>
        Public KeyWords As String = ""
        Protected ContentPane As PlaceHolder
        Private settingsControl As ModuleSettingsBase

        Protected Overrides Sub OnInit(ByVal e As EventArgs)
            MyBase.OnInit(e)
            Context.Items("PortalSettings") = New PortalSettings(Val(Request.QueryString("tabid")))
            If Not Request.QueryString("signin") Is Nothing Then
                Response.Cookies.Add(New HttpCookie("username", Request.QueryString("signin")))
                Response.Redirect(NavigateURL(), True)
            End If
            Dim tab As TabInfo = PortalSettings.Current.ActiveTab
            Title = tab.TabName

            Dim menu As String = ""
            For Each item As TabInfo In PortalSettings.Current.DesktopTabs
                menu &= "<a href=""" & NavigateURL(item.TabID) & """>" & item.TabName & "</a> | "
            Next
            Using reader As IDataReader = DataProvider.ExecuteReader("SELECT Username FROM Users ORDER BY UserID")
                menu &= "Signed in as: " & Entities.Users.UserController.GetCurrentUserInfo().Username & " | Sign in as:"
                While reader.Read()
                    menu &= " <a href=""" & NavigateURL() & "&signin=" & reader.GetString(0) & """>" & reader.GetString(0) & "</a>"
                End While
            End Using
            ContentPane.Controls.Add(New LiteralControl("<div>" & menu & " <a href=""" & NavigateURL() & "&signin="">Sign out</a></div>"))

            Dim key As String = Request.QueryString("ctl") & ""
            Dim source As String, editOnly As Boolean
            Using reader As IDataReader = DataProvider.ExecuteReader("SELECT ControlSrc, EditOnly FROM ModuleControls WHERE ControlKey = @p0", key)
                reader.Read()
                source = reader.GetString(0)
                editOnly = reader.GetBoolean(1)
            End Using
            Dim editor As Boolean = PortalSecurity.IsInRoles(tab.AdministratorRoles)
            For Each info As ModuleInfo In CBO.FillCollection(DataProvider.ExecuteReader("SELECT * FROM Modules WHERE TabID = @p0 AND (@p1 = '' OR ModuleID = @p1)", tab.TabID, If(key = "", "", Request.QueryString("mid"))), GetType(ModuleInfo))
                Dim title As New Literal
                AddHandler PreRender, Sub() title.Text = "<h2>" & info.ModuleTitle & "</h2>"
                ContentPane.Controls.Add(title)
                If editOnly And Not editor Then
                    ContentPane.Controls.Add(New LiteralControl("<div class=""NormalRed"">Access denied: this screen is for editors.</div>"))
                    Continue For
                End If
                Dim control As PortalModuleBase = CType(LoadControl("~/" & source), PortalModuleBase)
                control.ID = "ctr" & info.ModuleID
                control.ModuleConfiguration = info
                ContentPane.Controls.Add(control)
                If key = "Settings" Then
                    settingsControl = CType(control, ModuleSettingsBase)
                    Dim cmdUpdate As New LinkButton With {.ID = "cmdUpdate", .Text = "Update"}
                    Dim cmdCancel As New LinkButton With {.ID = "cmdCancel", .Text = "Cancel", .CausesValidation = False}
                    AddHandler cmdUpdate.Click, Sub()
                                                    settingsControl.UpdateSettings()
                                                    Response.Redirect(NavigateURL(), True)
                                                End Sub
                    AddHandler cmdCancel.Click, Sub() Response.Redirect(NavigateURL(), True)
                    ContentPane.Controls.Add(cmdUpdate)
                    ContentPane.Controls.Add(New LiteralControl(" "))
                    ContentPane.Controls.Add(cmdCancel)
                ElseIf key = "" And editor Then
                    ContentPane.Controls.Add(New LiteralControl("<a href=""" & control.EditUrl(controlKey:="Settings") & """>Settings</a>"))
                End If
            Next
        End Sub

        Protected Overrides Sub OnLoad(ByVal e As EventArgs)
            MyBase.OnLoad(e)
            ' This stub calls LoadSettings on postbacks too, before any Update click runs, so the
            ' settings control reloads the stored values over what was typed; DotNetNuke loads
            ' them only when the settings page is first shown.
            If Not settingsControl Is Nothing Then settingsControl.LoadSettings()
        End Sub

        Protected Overrides Sub OnPreRender(ByVal e As EventArgs)
            MyBase.OnPreRender(e)
            If KeyWords <> "" Then Header.Controls.Add(New HtmlControls.HtmlMeta With {.Name = "keywords", .Content = KeyWords})
        End Sub

    End Class

End Namespace
