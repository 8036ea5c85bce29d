' Opens a Myriad news database over SQL Server and hands out further connections to it, inside a
' partial class that implements the news database, property-change and news source interfaces.
' OpenDatabaseAsync adds the database name to a sanitised connection string and opens a
' connection. It then checks that the database is a news database, seeds a description row if none
' exists, and loads the description, the settings and the category icons. The working connection
' string is stored in _DatabaseConnectionString, which GetNewDbConnectionAsync later reads.
' OpenDatabaseAsync must therefore have opened a connection before GetNewDbConnectionAsync is
' called.
Imports System.IO
Imports System.Net.Http
Imports GaldeLio.Common6
Imports GaldeLio.Common6.DatabaseDescription
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.News.Database
Imports GaldeLio.MyriadDatabaseCore6.News.Sections
Imports GaldeLio.MyriadDatabaseCore6.News.Stories
Imports GaldeLio.MyriadNewsDatabaseCore6.Sources
Imports GaldeLio.MyriadNewsDatabaseCore6.My.Resources
Imports System.Data.SqlClient
Imports System.Drawing
Imports GaldeLio.Common6.LoggingFramework
Imports GaldeLio.Localisation
Imports GaldeLio.MyriadDatabaseCore6.News.Enums
Imports GaldeLio.MyriadDatabaseCore6.News.Media
Imports Newtonsoft.Json

Namespace LegacyMyriad4
Partial Public Class MyriadNewsDatabase4
    Implements INewsDatabase
    Implements System.ComponentModel.INotifyPropertyChanged
    Implements INewsSr6

#Region "Database Load Save"
    Public Function StartNewsSource(reference As Integer) As Task(Of BooleanResult) Implements INewsSr6.StartNewsSource
        Throw New NotImplementedException()
    End Function

    Public Function StopNewsSource(reference As Integer) As Task(Of BooleanResult) Implements INewsSr6.StopNewsSource
        Throw New NotImplementedException()
    End Function

    Public Function CheckNewsSourceForStories(reference As Integer) As Task(Of BooleanResult) Implements INewsSr6.CheckNewsSourceForStories
        Throw New NotImplementedException()
    End Function

    Public Function AddNewsSource(template As SourceTemplateInfo, source As NewsSource) As Task(Of IntegerResult) Implements INewsSr6.AddNewsSource
        Throw New NotImplementedException()
    End Function

    Public Function ReadNewsSourceConfiguration(template As SourceTemplateInfo) As Task(Of ObjectResult(Of NewsSourceConfiguration)) Implements INewsSr6.ReadNewsSourceConfiguration
        Throw New NotImplementedException()
    End Function
#End Region

    ''' <summary>
    ''' Opens the Myriad news database at the highest version possible
    ''' </summary>
    ''' <param name="databaseName"></param>
    ''' <param name="databaseConnect"></param>
    ''' <param name="appType"></param>
    ''' <param name="silentMode"></param>
    ''' <returns></returns>
    Public Async Function OpenDatabaseAsync(databaseName As String,
                                            databaseConnect As String,
                                            appType As NewsApplicationTypeEnum,
                                            silentMode As Boolean) As Task(Of BooleanResult) _
        Implements INewsDatabase.OpenDatabaseAsync
        ' Entry trace for this method; the matching exit trace in the Finally block runs on every
        ' way out, including the early returns below.
        ___BRDebug.EnterMethod2(DebugMode.Database, "", "OpenDatabaseAsync", "D:\Developer\Repos\MyriadPlayout6\MyriadNewsDatabaseCore6\Legacy\MyriadNewsDatabase4.vb", 115)
        Try

            ' The caller's connect string is sanitised first, so the catalog clause is appended to
            ' the cleaned text and not to the raw input.
            Dim connectionString = DatabaseMethods.SanitiseConnectionString(databaseConnect)

            ' Names the target database, so a database name of News ends the string with "Initial
            ' Catalog=News;".
            connectionString &= "Initial Catalog=" & databaseName & ";"

            Using dbConnect As New SqlConnection
                dbConnect.ConnectionString = connectionString

                Try

                    ' A synchronous open; any failure here jumps to the inner Catch, which reports
                    ' the connection string with its password removed.
                    dbConnect.Open()

                    'This connection string works, so save it for everything else
                    _DatabaseConnectionString = connectionString


                    'validate the database is a news database
                    If _
                        Not Databases.ValidateDatabase(dbConnect, DatabaseTypeEnum.MyriadNews, silentMode) _
                        Then

                        ' Validation failed, so an exit trace is written and a failure carrying
                        ' the localised validation message is returned without reading settings or
                        ' icons.
                        ___BRDebug.ExitMethod2(DebugMode.Database, "Failed to validate database", "OpenDatabaseAsync", "D:\Developer\Repos\MyriadPlayout6\MyriadNewsDatabaseCore6\Legacy\MyriadNewsDatabase4.vb", 137)
                        Return New BooleanResult(False, DatabaseResources.FailedToValidateDatabaseText)
                    End If


                    'Now if there was no database version at all, create one for us! - the idiot database!
                    Dim dbDescriptions = Await Databases.ReadDatabaseDescriptionsAsync(dbConnect,
                                                                                       Nothing,
                                                                                       silentMode)
                    ' If no description rows come back, a default row is inserted and the
                    ' descriptions are read again so the list includes the new row.
                    If dbDescriptions IsNot Nothing Then
                        If dbDescriptions.Count = 0 Then

                            'Add a default description!
                            Using addDesc As New SqlCommand(
                                    "INSERT INTO DescriptionV5 " & _
                        "([Type],[SubType],[Description],[Version],[LastAccessedDateUtc],[LastAccessedSoftware]) " & _
                        " VALUES (@Type,@SubType,@Description,@Version,@LastAccessedDateUtc,@LastAccessedSoftware)",
                                    dbConnect)
                                ' The seeded row has type MyriadNews, subtype 0, version 0 and
                                ' null last-accessed date and software.
                                With addDesc.Parameters
                                    .Add("@Type", SqlDbType.Int).Value = DatabaseTypeEnum.MyriadNews
                                    .Add("@SubType", SqlDbType.Int).Value = 0
                                    .Add("@Description", SqlDbType.NVarChar).Value = "My station's database"
                                    .Add("@Version", SqlDbType.Real).Value = 0
                                    .Add("@LastAccessedDateUtc", SqlDbType.Date).Value = DBNull.Value
                                    .Add("@LastAccessedSoftware", SqlDbType.NVarChar).Value = DBNull.Value
                                End With
                                ' Runs on the same open connection before the descriptions are
                                ' read again.
                                addDesc.ExecuteNonQuery()
                            End Using

                            dbDescriptions = Await Databases.ReadDatabaseDescriptionsAsync(dbConnect,
                                                                                           Nothing,
                                                                                           silentMode)

                        End If

                        If dbDescriptions.Count > 0 Then
                            Dim thisDescription = (From d In dbDescriptions
                                                   Where d.DatabaseType = DatabaseTypeEnum.News AndAlso
                                                         d.DatabaseSubType = 0
                                                   Select d.Version).SingleOrDefault

                        End If
                    End If

                    ' Uses the first description read; if the list is empty, a fallback is built
                    ' from the database name and the caller's unsanitised connect string.
                    Me.DatabaseDescription = If(dbDescriptions.FirstOrDefault,
                                                New DatabaseDescription With {
                                                    .DBName = databaseName,
                                                    .DBConnect = databaseConnect,
                                                    .DatabaseType = DatabaseTypeEnum.News})

                    'Read database settings
                    Me.DatabaseSettings = Await ReadDatabaseSettingsInternalAsync()

                    'Load the icons to the category pictures:
                    ReadCategoryIcons(Path.Combine(_FileLocations.News, "Icons"))


                    ' Success is returned only after validation, the description, the settings and
                    ' the icons have all completed.
                    Return New BooleanResult(True)
                Catch ex As Exception
                    ' The Password key is removed from a parsed copy of the connection string
                    ' before it is put into the error message.
                    Dim safeConnectionString As New SqlConnectionStringBuilder(connectionString)
                    safeConnectionString.Remove("Password")
                    ' silentMode is passed through, so the caller controls whether this connection
                    ' error is shown or only recorded.
                    Dim failMessage = ___BRDebug.ReportError(
                            String.Format(NewsResources.ConnectingToTheDatabaseValueErrorText, safeConnectionString.ConnectionString), ex,
                            silentMode)
                    ' The exception message is traced in place of the method name on this path.
                    ___BRDebug.ExitMethod2(DebugMode.Database, "Could not connect to the database", ex.Message, "D:\Developer\Repos\MyriadPlayout6\MyriadNewsDatabaseCore6\Legacy\MyriadNewsDatabase4.vb", 188)
                    ' The failure result keeps both the exception and the message returned by
                    ' ReportError.
                    Return New BooleanResult(False, ex) With {
                        .FailMessage = failMessage}

                End Try
            End Using 'Using dbConnect As New SqlConnection 

        Catch ex As Exception
            ' The outer handler records the exception and reports with silent mode forced on,
            ' whatever the caller asked for.
            ___BRDebug.AppendException2(ex)
            Return New BooleanResult(False, ex) With {
                .FailMessage = ___BRDebug.ReportError(NewsResources.OpeningMyriadNewsDatabaseValueErrorText, ex, True)}
        Finally
            ' Runs after every return above, so each path leaves an exit trace.
            ___BRDebug.ExitMethod2(DebugMode.Database, "", "OpenDatabaseAsync", "D:\Developer\Repos\MyriadPlayout6\MyriadNewsDatabaseCore6\Legacy\MyriadNewsDatabase4.vb", 204)
        End Try
    End Function


    ''' <summary>
    ''' Returns a new database connection with the correct parameters for this database type.
    ''' </summary>
    ''' <returns></returns>
    Public Async Function GetNewDbConnectionAsync() As Task(Of SqlConnection)
        ' Builds the connection from the string saved by OpenDatabaseAsync. The connection is
        ' returned already open, and the caller owns it and must close or dispose it.
        Dim dbConn As New SqlConnection(_DatabaseConnectionString)
        Await dbConn.OpenAsync


        Return dbConn

    End Function

End Class

End Namespace
