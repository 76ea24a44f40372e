' Stand-in for the DotNetNuke host's common helpers, written from what the module calls.
Imports System.Reflection
Imports System.Web
Imports DotNetNuke.Entities.Portals
Imports DotNetNuke.Entities.Tabs

Namespace Common

    Public Module Globals

        Public Function NavigateURL() As String
            Return NavigateURL(PortalSettings.Current.ActiveTab.TabID)
        End Function

        Public Function NavigateURL(ByVal tabId As Integer) As String
            Return VirtualPathUtility.ToAbsolute("~/Default.aspx") & "?tabid=" & tabId
        End Function

        ''' <summary>The portal's tabs, after a "None Specified" entry (TabID -1) when asked. The stand-in has no hidden tabs.</summary>
        Public Function GetPortalTabs(ByVal tabs As ArrayList, ByVal includeNoneSpecified As Boolean, ByVal includeHidden As Boolean) As ArrayList
            Dim result As New ArrayList(tabs)
            If includeNoneSpecified Then result.Insert(0, New TabInfo With {.TabID = -1, .TabName = "<None Specified>"})
            Return result
        End Function

    End Module

End Namespace

Namespace Common.Utilities

    Public Class Null

        Public Shared Function GetNull(ByVal type As Type) As Object
            If type Is GetType(Date) Then Return Date.MinValue
            If type Is GetType(Integer) Then Return -1
            If type Is GetType(String) Then Return ""
            If type Is GetType(Boolean) Then Return False
            Return Nothing
        End Function

        Public Shared Function IsNull(ByVal value As Object) As Boolean
            Return value Is Nothing OrElse IsDBNull(value) OrElse value.Equals(GetNull(value.GetType()))
        End Function

    End Class

    ''' <summary>Fills objects from data readers, column by property name.</summary>
    Public Class CBO

        Public Shared Function InitializeObject(ByVal obj As Object, ByVal type As Type) As Object
            For Each prop As PropertyInfo In type.GetProperties()
                If prop.CanWrite Then prop.SetValue(obj, Null.GetNull(prop.PropertyType), Nothing)
            Next
            Return obj
        End Function

        Public Shared Function FillCollection(ByVal reader As IDataReader, ByVal type As Type) As ArrayList
            Dim list As New ArrayList
            Using reader
                While reader.Read()
                    Dim obj As Object = InitializeObject(Activator.CreateInstance(type), type)
                    For i As Integer = 0 To reader.FieldCount - 1
                        Dim prop As PropertyInfo = type.GetProperty(reader.GetName(i), BindingFlags.IgnoreCase Or BindingFlags.Public Or BindingFlags.Instance)
                        If Not prop Is Nothing AndAlso Not reader.IsDBNull(i) Then prop.SetValue(obj, Convert.ChangeType(reader.GetValue(i), prop.PropertyType), Nothing)
                    Next
                    list.Add(obj)
                End While
            End Using
            Return list
        End Function

        Public Shared Function FillObject(ByVal reader As IDataReader, ByVal type As Type) As Object
            Dim list As ArrayList = FillCollection(reader, type)
            Return If(list.Count = 0, Nothing, list(0))
        End Function

    End Class

    Public Class Calendar

        ''' <summary>A script address that asks for a date and puts it into the field.</summary>
        Public Shared Function InvokePopupCal(ByVal field As Web.UI.WebControls.TextBox) As String
            ' This stub asks for the date through a plain browser prompt and puts the typed text
            ' in unchecked, unlike DotNetNuke, which opens its pop-up calendar window.
            Return "javascript:var d=prompt('Date (yyyy-mm-dd)');if(d)document.getElementById('" & field.ClientID & "').value=d;"
        End Function

    End Class

End Namespace
