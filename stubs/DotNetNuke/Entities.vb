' Stand-in for the DotNetNuke host's portals, tabs, modules and users, read from the site database.
Imports System.Web
Imports System.Web.UI
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Data
Imports DotNetNuke.Entities.Tabs
Imports DotNetNuke.Entities.Users
Imports DotNetNuke.Security

Namespace Entities.Tabs

    Public Class TabInfo
        Public Property TabID As Integer
        Public Property TabName As String
        Public Property AdministratorRoles As String
    End Class

End Namespace

Namespace Entities.Portals

    ''' <summary>The one portal of the stand-in site, with the tab that the request asked for.</summary>
    Public Class PortalSettings
        ''' <summary>
        ''' These values are fixed in this stub, unlike DotNetNuke, which reads the portal's id,
        ''' home folder and administrator role from the portal's record.
        ''' </summary>
        Public Property PortalId As Integer = 0
        Public Property HomeDirectory As String = "/Portals/0/"
        Public Property AdministratorRoleId As Integer = 0
        Public Property AdministratorRoleName As String = "Administrators"
        Public Property DesktopTabs As ArrayList
        Public Property ActiveTab As TabInfo

        Public Sub New(ByVal tabId As Integer)
            DesktopTabs = CBO.FillCollection(DataProvider.ExecuteReader("SELECT * FROM Tabs WHERE PortalID = @p0 ORDER BY TabID", PortalId), GetType(TabInfo))
            ActiveTab = DesktopTabs(0)
            For Each tab As TabInfo In DesktopTabs
                If tab.TabID = tabId Then ActiveTab = tab
            Next
        End Sub

        Public Shared ReadOnly Property Current() As PortalSettings
            Get
                Return CType(HttpContext.Current.Items("PortalSettings"), PortalSettings)
            End Get
        End Property
    End Class

End Namespace

Namespace Entities.Users

    Public Class UserMembership
        Public Property Email As String
    End Class

    Public Class UserInfo
        Public Property UserID As Integer = -1
        Public Property Username As String = ""
        Public Property FullName As String = ""
        ''' <summary>The user's role names, separated by ";".</summary>
        Public Property Roles As String = ""
        Public Property Membership As New UserMembership
    End Class

    ''' <summary>Users of the Users table; the sign-in stand-in keeps the current user's name in a cookie.</summary>
    Public Class UserController

        Public Function GetUser(ByVal portalId As Integer, ByVal userId As Integer) As UserInfo
            Return ReadUser("UserID = @p1", portalId, userId)
        End Function

        Public Function GetUserByUsername(ByVal portalId As Integer, ByVal username As String) As UserInfo
            Return ReadUser("Username = @p1", portalId, username)
        End Function

        Private Function ReadUser(ByVal filter As String, ByVal ParamArray values As Object()) As UserInfo
            Using reader As IDataReader = DataProvider.ExecuteReader("SELECT UserID, Username, FullName, Roles, Email FROM Users WHERE PortalID = @p0 AND " & filter, values)
                If Not reader.Read() Then Return Nothing
                Dim user As New UserInfo With {.UserID = reader.GetInt32(0), .Username = reader.GetString(1), .FullName = reader.GetString(2), .Roles = reader.GetString(3)}
                user.Membership.Email = reader.GetString(4)
                Return user
            End Using
        End Function

        ''' <summary>
        ''' In this stub the sign-in rests on the username cookie alone, with portal 0 assumed,
        ''' unlike DotNetNuke, which takes the user from forms authentication; a missing cookie or
        ''' unknown name gives a new UserInfo with UserID -1.
        ''' </summary>
        Public Shared Function GetCurrentUserInfo() As UserInfo
            Dim context As HttpContext = HttpContext.Current
            If context.Items("UserInfo") Is Nothing Then
                Dim cookie As HttpCookie = context.Request.Cookies("username")
                Dim user As UserInfo = Nothing
                If Not cookie Is Nothing Then user = New UserController().GetUserByUsername(0, cookie.Value)
                context.Items("UserInfo") = If(user, New UserInfo)
            End If
            Return CType(context.Items("UserInfo"), UserInfo)
        End Function

    End Class

End Namespace

Namespace Entities.Modules

    Public Class ModuleInfo
        Public Property ModuleID As Integer
        Public Property TabID As Integer
        Public Property TabModuleID As Integer
        Public Property PortalID As Integer
        Public Property ModuleTitle As String
    End Class

    Public Class ModuleController

        Public Sub UpdateTabModuleSetting(ByVal tabModuleId As Integer, ByVal settingName As String, ByVal settingValue As String)
            DataProvider.ExecuteScalar("INSERT OR REPLACE INTO TabModuleSettings (TabModuleID, SettingName, SettingValue) VALUES (@p0, @p1, @p2)", tabModuleId, settingName, settingValue)
        End Sub

        ''' <summary>Reads the settings of one module (ModuleSettings by ModuleID) or one tab-module (TabModuleSettings by TabModuleID) into the table.</summary>
        Friend Function ReadSettings(ByVal table As String, ByVal idColumn As String, ByVal id As Integer, ByVal settings As Hashtable) As Hashtable
            Using reader As IDataReader = DataProvider.ExecuteReader("SELECT SettingName, SettingValue FROM " & table & " WHERE " & idColumn & " = @p0", id)
                While reader.Read()
                    settings(reader.GetString(0)) = reader.GetString(1)
                End While
            End Using
            Return settings
        End Function

    End Class

    ''' <summary>The base of the module's controls: its place on the page, settings, user and addresses.</summary>
    Public Class PortalModuleBase
        Inherits UserControl

        Private _settings As Hashtable

        Public Property ModuleConfiguration As ModuleInfo
        Public Property LocalResourceFile As String

        Public ReadOnly Property ModuleId() As Integer
            Get
                Return ModuleConfiguration.ModuleID
            End Get
        End Property

        Public ReadOnly Property TabModuleId() As Integer
            Get
                Return ModuleConfiguration.TabModuleID
            End Get
        End Property

        Public ReadOnly Property PortalId() As Integer
            Get
                Return ModuleConfiguration.PortalID
            End Get
        End Property

        Public ReadOnly Property TabId() As Integer
            Get
                Return ModuleConfiguration.TabID
            End Get
        End Property

        Public ReadOnly Property PortalSettings() As Portals.PortalSettings
            Get
                Return Portals.PortalSettings.Current
            End Get
        End Property

        Public ReadOnly Property UserInfo() As UserInfo
            Get
                Return UserController.GetCurrentUserInfo()
            End Get
        End Property

        ''' <summary>Editors are the tab's administrator roles.</summary>
        Public ReadOnly Property IsEditable() As Boolean
            Get
                Return PortalSecurity.IsInRoles(PortalSettings.ActiveTab.AdministratorRoles)
            End Get
        End Property

        ''' <summary>The module's settings, overlaid by those of this tab-module.</summary>
        Public ReadOnly Property Settings() As Hashtable
            Get
                If _settings Is Nothing Then
                    Dim controller As New ModuleController
                    _settings = controller.ReadSettings("TabModuleSettings", "TabModuleID", TabModuleId, controller.ReadSettings("ModuleSettings", "ModuleID", ModuleId, New Hashtable))
                End If
                Return _settings
            End Get
        End Property

        Public Function EditUrl(Optional ByVal keyName As String = "", Optional ByVal keyValue As String = "", Optional ByVal controlKey As String = "Edit") As String
            Dim url As String = Common.NavigateURL(TabId) & "&mid=" & ModuleId & "&ctl=" & controlKey
            If keyName <> "" Then url &= "&" & keyName & "=" & keyValue
            Return url
        End Function

    End Class

    Public Class ModuleSettingsBase
        Inherits PortalModuleBase

        Private _tabModuleSettings As Hashtable

        Public ReadOnly Property TabModuleSettings() As Hashtable
            Get
                If _tabModuleSettings Is Nothing Then _tabModuleSettings = New ModuleController().ReadSettings("TabModuleSettings", "TabModuleID", TabModuleId, New Hashtable)
                Return _tabModuleSettings
            End Get
        End Property

        Public Overridable Sub LoadSettings()
        End Sub

        Public Overridable Sub UpdateSettings()
        End Sub

    End Class

End Namespace
