' Stand-in for the separate TelmeTro Categories module: the portal's categories, read from the
' Categories table of the site database.
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Data

Public Class CategoryInfo
    Public Property CategoryId As Integer
    Public Property Name As String
End Class

Public Class CategoryController

    Public Function GetCategories(ByVal portalId As Integer) As ArrayList
        Return CBO.FillCollection(DataProvider.ExecuteReader("SELECT CategoryId, Name FROM Categories WHERE PortalID = @p0 ORDER BY Name", portalId), GetType(CategoryInfo))
    End Function

End Class
