Imports System.Web.UI.WebControls
Imports DotNetNuke

''' <summary>
''' The comments under an article's details: lists them and takes new ones, from signed-in users
''' always and from anonymous ones when AllowAnonymous. Each new comment is mailed to the author.
''' </summary>
Public Class Comments
    Inherits Entities.Modules.PortalModuleBase

    ''' <summary>
    ''' Read only in Page_Load: when True, the add panel shows to visitors who are not signed in as
    ''' well.
    ''' </summary>
    Public AllowAnonymous As Boolean
    ''' <summary>
    ''' Empty or Nothing sends no mail; otherwise this one address is both the sender and the
    ''' receiver of the notice.
    ''' </summary>
    Public ArticleAuthorEmail As String

    Protected WithEvents lstComments As Repeater
    Protected WithEvents lblMessage As Label
    Protected WithEvents pnlAddComment As Panel
    Protected WithEvents txtComment As TextBox
    Protected WithEvents cmdAddComment As LinkButton

    ''' <summary>
    ''' Parsed anew on each read from the ItemID request value; Integer.Parse throws when that value
    ''' is missing or not a whole number.
    ''' </summary>
    Private ReadOnly Property ArticleID() As Integer
        Get
            Return Integer.Parse(Request.Params("ItemID"))
        End Get
    End Property

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' A UserID of -1 means no one is signed in, so without AllowAnonymous the panel hides and
        ' the message shows in its place.
        pnlAddComment.Visible = AllowAnonymous Or UserInfo.UserID <> -1
        lblMessage.Visible = Not pnlAddComment.Visible
        ' Binds on every load, postbacks included; the add handler binds again after saving
        ' because Load runs before the click event.
        BindComments()
    End Sub

    Private Sub BindComments()
        lstComments.DataSource = New ArticleController().GetComments(ArticleID)
        lstComments.DataBind()
    End Sub

    Private Sub cmdAddComment_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdAddComment.Click
        If Page.IsValid Then
            Dim objComment As New CommentInfo
            objComment.ItemId = ArticleID
            objComment.UserId = UserInfo.UserID
            ' An anonymous comment keeps UserId -1 and is stored under the fixed name Anonymous.
            objComment.UserName = If(UserInfo.UserID = -1, "Anonymous", UserInfo.FullName)
            objComment.Comment = txtComment.Text
            Call New ArticleController().AddComment(objComment)

            If ArticleAuthorEmail <> "" Then DotNetNuke.Services.Mail.Mail.SendMail(ArticleAuthorEmail, ArticleAuthorEmail, "New comment on your article", _
                objComment.UserName & " wrote:" & vbCrLf & objComment.Comment & vbCrLf & Request.Url.ToString())
            txtComment.Text = ""
            BindComments()
        End If
    End Sub

End Class
