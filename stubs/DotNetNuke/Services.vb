' Stand-in for the DotNetNuke host's security, files, localization, errors and mail.
Imports System.Web
Imports System.Web.UI
Imports DotNetNuke.Common.Utilities
Imports DotNetNuke.Data
Imports DotNetNuke.Entities.Users

Namespace Security

    Public Class PortalSecurity

        ''' <summary>True when the current user holds one of the ";"-separated roles; "All Users" holds for anyone.</summary>
        Public Shared Function IsInRoles(ByVal roles As String) As Boolean
            Dim userRoles As String = ";" & UserController.GetCurrentUserInfo().Roles & ";"
            For Each role As String In roles.Split(";"c)
                If role <> "" AndAlso (role = "All Users" OrElse userRoles.Contains(";" & role & ";")) Then Return True
            Next
            Return False
        End Function

    End Class

End Namespace

Namespace Services.FileSystem

    ''' <summary>A file under the portal's home directory, registered in the Files table.</summary>
    Public Class FileInfo
        Public Property FileId As Integer
        Public Property Folder As String
        Public Property FileName As String
    End Class

    Public Class FileController

        Public Function GetFileById(ByVal fileId As Integer, ByVal portalId As Integer) As FileInfo
            Return CBO.FillObject(DataProvider.ExecuteReader("SELECT * FROM Files WHERE PortalID = @p0 AND FileId = @p1", portalId, fileId), GetType(FileInfo))
        End Function

        Public Function GetFile(ByVal fileName As String, ByVal portalId As Integer, ByVal folderPath As String) As FileInfo
            Return CBO.FillObject(DataProvider.ExecuteReader("SELECT * FROM Files WHERE PortalID = @p0 AND Folder || FileName = @p1", portalId, folderPath & fileName), GetType(FileInfo))
        End Function

    End Class

End Namespace

Namespace Services.Localization

    ''' <summary>Reads strings from .resx files; without a file, from the site's SharedResources.resx.</summary>
    Public Class Localization

        Public Shared Function GetResourceFile(ByVal control As Control, ByVal fileName As String) As String
            Return control.TemplateSourceDirectory & "/App_LocalResources/" & fileName & ".resx"
        End Function

        Public Shared Function GetString(ByVal key As String, Optional ByVal resourceFile As String = "~/SharedResources.resx") As String
            Dim document As New Xml.XmlDocument
            document.Load(HttpContext.Current.Server.MapPath(resourceFile))
            Dim node As Xml.XmlNode = document.SelectSingleNode("/root/data[@name='" & key & "']/value")
            Return If(node Is Nothing, "", node.InnerText)
        End Function

    End Class

End Namespace

Namespace Services.Exceptions

    Public Module Exceptions

        Public Sub ProcessModuleLoadException(ByVal control As Control, ByVal exc As Exception)
            ProcessModuleLoadException(exc.Message, control, exc, True)
        End Sub

        ''' <summary>Logs the error to the host's output and shows the message at the top of the module.</summary>
        Public Sub ProcessModuleLoadException(ByVal message As String, ByVal control As Control, ByVal exc As Exception, ByVal displayErrorMessage As Boolean)
            If TypeOf exc Is Threading.ThreadAbortException Then Return
            Console.Error.WriteLine(message & " " & exc.ToString())
            If displayErrorMessage Then control.Controls.AddAt(0, New LiteralControl("<div class=""NormalRed"">" & message & "</div>"))
        End Sub

    End Module

End Namespace

Namespace Services.Mail

    Public Class Mail

        ''' <summary>Stand-in for the SMTP server: each message is written to App_Data/Mail as an .eml file.</summary>
        Public Shared Sub SendMail(ByVal mailFrom As String, ByVal mailTo As String, ByVal subject As String, ByVal body As String)
            Dim folder As String = IO.Path.Combine(HttpRuntime.AppDomainAppPath, "App_Data", "Mail")
            IO.Directory.CreateDirectory(folder)
            Using client As New Net.Mail.SmtpClient With {.DeliveryMethod = Net.Mail.SmtpDeliveryMethod.SpecifiedPickupDirectory, .PickupDirectoryLocation = folder}
                client.Send(mailFrom, mailTo, subject, body)
            End Using
        End Sub

    End Class

End Namespace
