''' <summary>
''' One comment on an article.
''' </summary>
Public Class CommentInfo
    Public Property CommentId As Integer
    Public Property ItemId As Integer
    Public Property UserId As Integer
    Public Property UserName As String
    Public Property Comment As String
    Public Property CreatedDate As Date
End Class
