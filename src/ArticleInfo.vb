''' <summary>
''' One article. Article holds the details: HTML, or "internal:" plus a tab id, "external:" plus an
''' address, or "nolink:". Categories holds the category ids, e.g. "3,7".
''' </summary>
Public Class ArticleInfo
    Public Property ItemId As Integer
    Public Property PortalId As Integer
    Public Property ModuleId As Integer
    Public Property UserId As Integer
    Public Property UserName As String
    Public Property Title As String
    Public Property SubHead As String
    Public Property Description As String
    Public Property Article As String
    Public Property Keywords As String
    Public Property ImageFile As String
    Public Property Categories As String
    Public Property Featured As Boolean
    Public Property Authed As Boolean
    Public Property NumberOfViews As Integer
    Public Property PublishDate As Date
    Public Property ExpireDate As Date
    Public Property CreatedDate As Date
End Class
