' Stand-in for the DotNetNuke host's data access: one SQLite file (Mono.Data.Sqlite) in place of
' SQL Server, found through the "SiteSqlServer" connection string of the site's web.config.
Imports Mono.Data.Sqlite

Namespace Data

    Public Class DataProvider

        ''' <summary>Set by tests; read from web.config when left empty.</summary>
        Public Shared ConnectionString As String

        Public Shared Function Open() As SqliteConnection
            If ConnectionString Is Nothing Then
                ConnectionString = Configuration.ConfigurationManager.ConnectionStrings("SiteSqlServer").ConnectionString _
                    .Replace("|DataDirectory|", Web.HttpRuntime.AppDomainAppPath & "App_Data")
            End If
            Dim connection As New SqliteConnection(ConnectionString)
            connection.Open()
            Return connection
        End Function

        ''' <summary>Values are bound in order as @p0, @p1, ...; an empty date is stored as NULL.</summary>
        Private Shared Function CreateCommand(ByVal sql As String, ByVal values As Object()) As SqliteCommand
            Dim command As SqliteCommand = Open().CreateCommand()
            command.CommandText = sql
            For i As Integer = 0 To values.Length - 1
                Dim value As Object = values(i)
                If TypeOf value Is Date AndAlso Common.Utilities.Null.IsNull(value) Then value = DBNull.Value
                command.Parameters.AddWithValue("@p" & i, value)
            Next
            Return command
        End Function

        Public Shared Function ExecuteReader(ByVal sql As String, ByVal ParamArray values As Object()) As IDataReader
            Return CreateCommand(sql, values).ExecuteReader(CommandBehavior.CloseConnection)
        End Function

        Public Shared Function ExecuteScalar(ByVal sql As String, ByVal ParamArray values As Object()) As Object
            Using command As SqliteCommand = CreateCommand(sql, values), connection As SqliteConnection = command.Connection
                Return command.ExecuteScalar()
            End Using
        End Function

        ''' <summary>
        ''' Fills an empty database as the installer does: each module's scripts under DesktopModules,
        ''' then the host's own tables and seed rows under Install.
        ''' </summary>
        Public Shared Sub Install(ByVal siteRoot As String)
            If CInt(ExecuteScalar("SELECT COUNT(*) FROM sqlite_master")) > 0 Then Return
            Dim scripts As New List(Of String)
            For Each folder As String In IO.Directory.GetDirectories(IO.Path.Combine(siteRoot, "DesktopModules"))
                scripts.AddRange(IO.Directory.GetFiles(folder, "*.sql"))
            Next
            scripts.AddRange(IO.Directory.GetFiles(IO.Path.Combine(siteRoot, "Install"), "*.sql"))
            For Each script As String In scripts
                ExecuteScalar(IO.File.ReadAllText(script))
            Next
        End Sub

    End Class

End Namespace
