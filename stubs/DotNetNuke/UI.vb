' Stand-ins for the DotNetNuke host's user controls: plain ASP.NET controls that keep their state in
' view state across postbacks.
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports DotNetNuke.Data

Namespace UI.UserControls

    ''' <summary>Picks items from Available into Assigned: one check box an item, checked when assigned.</summary>
    Public Class DualListControl
        Inherits CheckBoxList

        Public WriteOnly Property Available() As ArrayList
            Set(ByVal value As ArrayList)
                AddItems(value, False)
            End Set
        End Property

        ''' <summary>Set with data objects; gives back the checked ListItems.</summary>
        Public Property Assigned() As ArrayList
            Get
                Dim items As New ArrayList
                For Each item As ListItem In Me.Items
                    If item.Selected Then items.Add(item)
                Next
                Return items
            End Get
            Set(ByVal value As ArrayList)
                AddItems(value, True)
            End Set
        End Property

        Private Sub AddItems(ByVal objects As ArrayList, ByVal selected As Boolean)
            For Each obj As Object In objects
                Items.Add(New ListItem(DataBinder.Eval(obj, DataTextField), DataBinder.Eval(obj, DataValueField)) With {.Selected = selected})
            Next
        End Sub

    End Class

    ''' <summary>A plain text area in place of the rich text editor.</summary>
    Public Class TextEditor
        Inherits TextBox

        Public Property Mode As String = "Basic"
        Public Property ChooseMode As Boolean = True

        Public Sub New()
            TextMode = TextBoxMode.MultiLine
            Rows = 6
            Columns = 60
        End Sub

    End Class

    ''' <summary>Picks one of the portal's files that fit FileFilter; Url gives "FileID=n".</summary>
    Public Class UrlControl
        Inherits DropDownList

        Public WriteOnly Property FileFilter() As String
            Set(ByVal value As String)
                Items.Add(New ListItem("", ""))
                Using reader As IDataReader = DataProvider.ExecuteReader("SELECT FileId, Folder || FileName FROM Files WHERE PortalID = @p0 ORDER BY 2", Entities.Portals.PortalSettings.Current.PortalId)
                    While reader.Read()
                        If ("," & value & ",").Contains("," & IO.Path.GetExtension(reader.GetString(1)).TrimStart("."c).ToLower() & ",") Then
                            Items.Add(New ListItem(reader.GetString(1), "FileID=" & reader.GetInt32(0)))
                        End If
                    End While
                End Using
            End Set
        End Property

        ''' <summary>Set with a file's path in the portal or its "FileID=n".</summary>
        Public Property Url() As String
            Get
                Return SelectedValue
            End Get
            Set(ByVal value As String)
                ClearSelection()
                Dim item As ListItem = If(Items.FindByText(value), Items.FindByValue(value))
                If Not item Is Nothing Then item.Selected = True
            End Set
        End Property

    End Class

    Public Class LabelControl
        Inherits Label
    End Class

    ''' <summary>Shows who created the item and when.</summary>
    Public Class ModuleAuditControl
        Inherits WebControl

        Public Property CreatedByUser() As String
            Get
                Return CStr(ViewState("CreatedByUser"))
            End Get
            Set(ByVal value As String)
                ViewState("CreatedByUser") = value
            End Set
        End Property

        Public Property CreatedDate() As String
            Get
                Return CStr(ViewState("CreatedDate"))
            End Get
            Set(ByVal value As String)
                ViewState("CreatedDate") = value
            End Set
        End Property

        Protected Overrides Sub RenderContents(ByVal writer As HtmlTextWriter)
            writer.Write(HttpUtility.HtmlEncode("Created by " & CreatedByUser & " on " & CreatedDate))
        End Sub

    End Class

End Namespace

Namespace UI.WebControls

    ''' <summary>Links to each page of a list: the tab's address with CurrentPage= and QuerystringParams.</summary>
    Public Class PagingControl
        Inherits WebControl

        Public Property TotalRecords As Integer
        Public Property PageSize As Integer
        Public Property CurrentPage As Integer
        Public Property TabID As Integer
        Public Property QuerystringParams As String = ""

        Protected Overrides Sub RenderContents(ByVal writer As HtmlTextWriter)
            For page As Integer = 1 To CInt(Math.Ceiling(TotalRecords / Math.Max(PageSize, 1)))
                If page = CurrentPage Then
                    writer.Write("<b>" & page & "</b> ")
                Else
                    writer.Write("<a href=""" & HttpUtility.HtmlAttributeEncode(Common.NavigateURL(TabID) & "&CurrentPage=" & page & QuerystringParams) & """>" & page & "</a> ")
                End If
            Next
        End Sub

    End Class

End Namespace
