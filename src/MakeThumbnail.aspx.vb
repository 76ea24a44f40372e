Imports System.Drawing

''' <summary>
''' Gives back the image at the site path Image scaled to the width w, its aspect kept, as PNG.
''' </summary>
Public Class MakeThumbnail
    Inherits System.Web.UI.Page

    Private Sub Page_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim width As Integer = Integer.Parse(Request.QueryString("w"))
        Using original As New Bitmap(Server.MapPath(Request.QueryString("Image")))
            Using thumbnail As New Bitmap(original, width, CInt(original.Height * width / original.Width)), stream As New IO.MemoryStream
                thumbnail.Save(stream, Imaging.ImageFormat.Png)
                Response.ContentType = "image/png"
                Response.BinaryWrite(stream.ToArray())
            End Using
        End Using
        Response.End()
    End Sub

End Class
