Imports System.Net
Imports System.Text.RegularExpressions
Imports DotNetNuke.Data
Imports Xunit

''' <summary>
''' Starts the site's host on a fresh database for the tests, which share it one after another.
''' </summary>
Public Class Site
    Implements IDisposable

    ''' <summary>
    ''' Site is the fixture shared by the "Site" collection. Its constructor deletes the database
    ''' file and starts the host under mono on port 18080. It then polls the root page until the
    ''' host answers, and points DataProvider at the same file, so tests read and write the rows the
    ''' site serves. Configure rewrites a tab-module's settings between tests. Dispose stops the
    ''' host. Browser is the client every test uses to reach the site.
    ''' </summary>
    Public Shared ReadOnly Root As String = IO.Path.GetFullPath(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../stubs/site"))
    Private ReadOnly host As Process

    Public Sub New()
        ' Without the file, the host's Runner installs a new database on start, so every run
        ' begins from the same data.
        If IO.File.Exists(IO.Path.Combine(Root, "App_Data/site.db")) Then IO.File.Delete(IO.Path.Combine(Root, "App_Data/site.db"))
        host = Process.Start(New ProcessStartInfo("mono", """" & Root & "/bin/DotNetNuke.dll"" 18080") With {.UseShellExecute = False})
        ' Each WebException means the listener is not up yet; the loop waits a second and retries,
        ' for at most 60 tries.
        For attempt As Integer = 1 To 60
            Try
                Call New Browser().Open("/")
                Exit For
            Catch exc As WebException
                Threading.Thread.Sleep(1000)
            End Try
        Next
        ' The connection string is set only after the host has answered.
        DataProvider.ConnectionString = "Data Source=" & IO.Path.Combine(Root, "App_Data/site.db")
    End Sub

    ''' <summary>Replaces a tab-module's settings with the given names and values.</summary>
    Public Shared Sub Configure(ByVal tabModuleId As Integer, ByVal ParamArray settings As String())
        ' Every setting of the tab-module is deleted before the pairs are written. The settings
        ' must come as name, value pairs, e.g. ("DateRange", "-1").
        DataProvider.ExecuteScalar("DELETE FROM TabModuleSettings WHERE TabModuleID = @p0", tabModuleId)
        For i As Integer = 0 To settings.Length - 1 Step 2
            Call New DotNetNuke.Entities.Modules.ModuleController().UpdateTabModuleSetting(tabModuleId, settings(i), settings(i + 1))
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        host.Kill()
    End Sub

End Class

''' <summary>
''' Classes tagged Collection("Site") share one Site instance, and xUnit runs the tests of one
''' collection one after another.
''' </summary>
<CollectionDefinition("Site")>
Public Class SiteCollection
    Implements ICollectionFixture(Of Site)
End Class

''' <summary>Opens pages and posts their forms back with their current values, as a browser does.</summary>
Public Class Browser

    Public Html As String
    Private ReadOnly cookies As New CookieContainer

    ''' <summary>
    ''' Each Browser keeps its own cookies, so a sign-in lasts across its calls. A body turns the
    ''' request into a form-encoded POST, and the page is kept in Html for Name and PostBack.
    ''' </summary>
    Public Function Open(ByVal path As String, Optional ByVal body As String = Nothing) As String
        Dim request As HttpWebRequest = CType(WebRequest.Create("http://127.0.0.1:18080" & path), HttpWebRequest)
        request.CookieContainer = cookies
        request.UserAgent = "Mozilla/5.0 (X11; Linux x86_64) Gecko/20100101"
        If Not body Is Nothing Then
            request.Method = "POST"
            request.ContentType = "application/x-www-form-urlencoded"
            Dim data As Byte() = Text.Encoding.UTF8.GetBytes(body)
            request.GetRequestStream().Write(data, 0, data.Length)
        End If
        Using response As WebResponse = request.GetResponse(), reader As New IO.StreamReader(response.GetResponseStream())
            Html = reader.ReadToEnd()
        End Using
        Return Html
    End Function

    ''' <summary>The full name of the page's field or button whose id is given.</summary>
    Public Function Name(ByVal id As String) As String
        ' For id "txtTitle", the first run of word characters and "$" ending in "$txtTitle" is
        ' matched. \b rejects longer ids, and a missing field gives "".
        Return Regex.Match(Html, "[\w$]*\$" & id & "\b").Value
    End Function

    ''' <summary>Posts the form with target as __EVENTTARGET and the changes (name, value, ...); a value of Nothing clears a field.</summary>
    Public Function PostBack(ByVal target As String, ByVal ParamArray changes As String()) As String
        Dim fields As New Dictionary(Of String, String)
        For Each input As Match In Regex.Matches(Html, "<input [^>]*>")
            Dim attributes As New Dictionary(Of String, String)
            For Each attribute As Match In Regex.Matches(input.Value, "(\w+)=""([^""]*)""")
                attributes(attribute.Groups(1).Value) = WebUtility.HtmlDecode(attribute.Groups(2).Value)
            Next
            ' A check box or radio without a value attribute posts "on". A text box without one
            ' posts "". Other inputs count only when checked, as a browser sends them.
            Dim value As String = If(attributes.ContainsKey("value"), attributes("value"), If(attributes("type") = "text", "", "on"))
            If attributes("type") = "text" Or attributes("type") = "hidden" Or attributes.ContainsKey("checked") Then fields(attributes("name")) = value
        Next
        For Each area As Match In Regex.Matches(Html, "<textarea [^>]*name=""([^""]+)""[^>]*>([^<]*)</textarea>")
            ' A leading line break inside a textarea is not part of its value in HTML, so it is
            ' trimmed.
            fields(area.Groups(1).Value) = WebUtility.HtmlDecode(area.Groups(2).Value).TrimStart(ControlChars.Cr, ControlChars.Lf)
        Next
        For Each list As Match In Regex.Matches(Html, "<select name=""([^""]+)""[^>]*>(.*?)</select>", RegexOptions.Singleline)
            Dim selected As Match = Regex.Match(list.Groups(2).Value, "<option selected=""selected"" value=""([^""]*)""")
            ' With no selected option, the first option is posted, as a browser does.
            If Not selected.Success Then selected = Regex.Match(list.Groups(2).Value, "<option value=""([^""]*)""")
            fields(list.Groups(1).Value) = WebUtility.HtmlDecode(selected.Groups(1).Value)
        Next
        fields("__EVENTTARGET") = target
        For i As Integer = 0 To changes.Length - 1 Step 2
            ' A change replaces the scraped field. A value of Nothing leaves the field out
            ' entirely, which unticks a check box.
            fields.Remove(changes(i))
            If Not changes(i + 1) Is Nothing Then fields(changes(i)) = changes(i + 1)
        Next
        Dim action As String = WebUtility.HtmlDecode(Regex.Match(Html, "<form [^>]*action=""([^""]*)""").Groups(1).Value)
        ' The form's action is relative, so "/" is put in front, and every name and value is
        ' percent-encoded.
        Return Open("/" & action, String.Join("&", fields.Select(Function(field) Uri.EscapeDataString(field.Key) & "=" & Uri.EscapeDataString(field.Value))))
    End Function

End Class
