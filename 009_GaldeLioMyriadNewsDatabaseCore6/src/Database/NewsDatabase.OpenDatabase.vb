' Opens a News database on SQL Server and readies this object to use it. The method checks its
' inputs, connects, validates the schema and database options, and starts SQL notifications. It
' then makes sure a description row exists and, when the stored version is below
' NEWS6_DB_VERSIONNUMBER, upgrades the schema while holding a row lock. Afterwards it loads
' settings, creates the news folders, caches icons, inserts default data into new databases and
' starts a housekeeping timer. Connection details, name, settings, description, timer and
' application type are stored in fields and properties as side effects, and passwords are masked
' before any connection string is logged or shown.
Imports System.Data.SqlClient
Imports System.Windows
Imports GaldeLio.Common6
Imports GaldeLio.Common6.CommonMethods
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.News
Imports GaldeLio.MyriadDatabaseCore6.News.Database
Imports GaldeLio.MyriadDatabaseCore6.News.Enums
Imports GaldeLio.MyriadNewsDatabaseCore6.Database.NewsDbCoreShared
Imports GaldeLio.MyriadNewsDatabaseCore6.News.Statistics

Namespace Database

    Partial Public Class NewsDatabase
        Implements System.ComponentModel.INotifyPropertyChanged, INewsDatabase

        ''' <summary>
        ''' Returns a BooleanResult: False with a message or exception at the first fatal step, True
        ''' only after every step has run. Failures in notifications, stats, settings, folder
        ''' creation and the version write are not fatal. The connection is opened, used for every
        ''' step and closed in this call.
        ''' </summary>
        Public Async Function OpenDatabaseAsync(databaseName As String, databaseConnect As String, appType As NewsApplicationTypeEnum, silentMode As Boolean) As Task(Of BooleanResult) Implements INewsDatabase.OpenDatabaseAsync

            Const procName As String = NameOf(OpenDatabaseAsync)
            ' Logs entry with the password masked, so the raw connect string never reaches the
            ' debug log.
            BRDebug.EnterMethod2(DebugMode.Full,
                                 $"DatabaseName:'{databaseName}',DatabaseConnect:'{MaskConnectionStringPassword(databaseConnect)}'",
                                 procName)

            ' In VB a Nothing string compares equal to "", so a missing argument is rejected here
            ' the same way as an empty one.
            If databaseName = "" Then
                BRDebug.ExitMethod2(DebugMode.Full, "No databaseName specified", procName)
                Return New BooleanResult(False, My.Resources.DatabaseResources.NoDatabaseNameSpecifiedFailureText)
            ElseIf databaseConnect = "" Then
                BRDebug.ExitMethod2(DebugMode.Full, "No databaseConnect specified", procName)
                Return New BooleanResult(False, My.Resources.NewsResources.NoDatabaseConnectSpecifiedErrorText)
            Else
                'build connection string to the db server
                Try
                    ' A failure to set up the HTML helper is ignored so that it cannot stop the
                    ' database from opening.
                    If NewsDbCoreShared.HtmlHelper Is Nothing Then NewsDbCoreShared.InitHtmlHelper()
                Catch ex As Exception
                    ' NOP
                End Try

                ' ServerConnectionString keeps the server-level string without a catalog, and the
                ' database string adds Initial Catalog for this database.
                Dim dbConnectionString As String = DatabaseMethods.SanitiseConnectionString(databaseConnect)
                ServerConnectionString = dbConnectionString
                dbConnectionString &= $"Initial Catalog={databaseName};"

                ' The Using block disposes the connection on every return path below, including
                ' the early failure returns.
                Using Conn As New SqlConnection
                    Conn.ConnectionString = dbConnectionString
                    Try
                        ' _DatabaseConnectionString is set only once Open succeeds and is cleared
                        ' on failure, so no earlier value survives a failed open.
                        ' SqlDependency.Start below uses it.
                        Conn.Open()
                        _DatabaseConnectionString = dbConnectionString
                    Catch ex As Exception
                        _DatabaseConnectionString = ""
                        Dim failMessage As String = BRDebug.ReportError(
                            String.Format(My.Resources.NewsResources.ConnectingToTheDatabaseValueErrorText, MaskConnectionStringPassword(dbConnectionString)), ex, silentMode)
                        BRDebug.ExitMethod2(DebugMode.Full, "Could not connect to the database", ex.Message)
                        ' The failure result carries both the exception and the reported message,
                        ' so callers can show either.
                        Return New BooleanResult(False, ex) With {.FailMessage = failMessage}
                    End Try

                    'check that this database is a News database schema
                    Dim dbVersion As Single = 0
                    ' Stops if the connected database is not recognised as a News schema.
                    If Not Databases.ValidateDatabase(Conn, DatabaseDescription.DatabaseTypeEnum.News, silentMode) Then
                        BRDebug.ExitMethod2(DebugMode.Full, "Failed to validate database", procName)
                        Return New BooleanResult(False, My.Resources.DatabaseResources.FailedToValidateDatabaseText)
                    End If
                    ' All option checks are requested, and any failure stops the open.
                    If Not DatabaseMethods.CheckSQLDatabaseOptions(Conn, databaseName, DatabaseMethods.CheckSQLDbOptionsFlags.All, silentMode) Then
                        BRDebug.ExitMethod2(DebugMode.Full, "Failed to check DB options", procName)
                        Return New BooleanResult(False, My.Resources.NewsResources.FailedToCheckDBOptionsErrorText)
                    End If

                    ' Notification start errors are reported but not fatal. A SqlException gets a
                    ' general message, and other exceptions get a message that names the database.
                    Try
                        SqlDependency.Start(_DatabaseConnectionString)
                    Catch ex As SqlException
                        BRDebug.ReportError(My.Resources.DatabaseResources.EnablingSqlNotificationsForDatabaseErrorText,
                                            ex, silentMode)
                    Catch ex As Exception
                        BRDebug.ReportError(
                            String.Format(My.Resources.DatabaseResources.StartingSqlNotificationsForDatabaseValueErrorText,
                                          databaseName), ex, silentMode)
                    End Try

                    ' Only a warning: opening continues without notifications, and the message box
                    ' is skipped in silent mode.
                    If (Not DatabaseMethods.CanRequestNotifications()) AndAlso (Not silentMode) Then
                        HelperWpf.TopMostMessageBox.Show(
                            String.Format(My.Resources.DatabaseResources.MyriadDatabaseDoesNotSupportSqlNotificationsWarningText,
                                          _DatabaseConnectionString),
                            "Open Myriad Database", MessageBoxButton.OK, MessageBoxImage.Warning)
                    End If

                    ' Each entry holds a label (a script file name or ""), the SQL text, and a
                    ' flag. The flag is False in every entry added here and is not read in this
                    ' method. Entries run in list order.
                    Dim databaseAlterations As New List(Of Tuple(Of String, String, Boolean))

                    ' If this returns Nothing, the whole version block is skipped and dbVersion
                    ' stays 0. That later triggers InsertDefaultDataAsync.
                    Dim myDescrList As List(Of DatabaseDescription) =
                        Databases.ReadDatabaseDescriptions(Conn, Nothing, silentMode)

                    If myDescrList IsNot Nothing Then
                        ' No description rows means a blank database: a News row with version 0
                        ' and null last-access values is inserted, then the list is read again.
                        If myDescrList.Count = 0 Then
                            'no information about this database - insert default DB description
                            Using sc As New SqlCommand("INSERT INTO DescriptionV5 ([Type],[SubType],[Description],[Version]," &
                                                       "[LastAccessedDateUtc],[LastAccessedSoftware]) " &
                                                       " VALUES (@Type,@SubType,@Description,@Version,@LastAccessedDateUtc,@LastAccessedSoftware)",
                                                       Conn)
                                With sc.Parameters
                                    .Add("@Type", SqlDbType.Int).Value = DatabaseDescription.DatabaseTypeEnum.News
                                    .Add("@SubType", SqlDbType.Int).Value = 0
                                    .Add("@Description", SqlDbType.NVarChar).Value = My.Resources.DatabaseResources.MyStationsDatabaseText
                                    .Add("@Version", SqlDbType.Real).Value = 0
                                    .Add("@LastAccessedDateUtc", SqlDbType.Date).Value = DBNull.Value
                                    .Add("@LastAccessedSoftware", SqlDbType.NVarChar).Value = DBNull.Value
                                End With
                                sc.ExecuteNonQuery()
                            End Using
                            ' The re-read picks up the row just inserted. If the list is still
                            ' empty, the count test below skips the upgrade.
                            myDescrList = Databases.ReadDatabaseDescriptions(Conn, Nothing, silentMode)
                        End If
                        If myDescrList.Count > 0 Then
                            ' SingleOrDefault gives 0 when no News row with subtype 0 exists and
                            ' throws if more than one matches. A 0 result is treated as a new
                            ' database further down.
                            dbVersion = (From d In myDescrList
                                         Where d.DatabaseType = DatabaseDescription.DatabaseTypeEnum.News AndAlso
                                               d.DatabaseSubType = 0
                                         Select d.Version).SingleOrDefault
                            ' Only a stored version below the current constant triggers an
                            ' upgrade. An equal or higher version opens the database with no
                            ' schema change.
                            If dbVersion < NEWS6_DB_VERSIONNUMBER Then
                                'this DB version is less than the current version
                                'need to do the upgrade -
                                'obtain Write access lock on DB and do required alterations to DB
                                BRDebug.Append("Checking for write access to the Myriad News Database to update the database schema",
                                                DebugMode.Full, DebugIndent.None)

                                ' Write access is tested before the lock is taken. If it is
                                ' refused, the open fails with a wait-and-retry message, shown in
                                ' a message box unless silent.
                                If Not IsSuccess(DatabaseDescriptionRowLocker.TestWriteAccessToDescriptionRow(dbConnectionString,
                                                                                                              DatabaseDescription.DatabaseTypeEnum.News)) Then
                                    BRDebug.Append("Could not get write access to the Myriad News Database", DebugMode.Full, DebugIndent.None)

                                    Dim failMessage As String = My.Resources.DatabaseResources.NewsDatabaseCouldNotBeUpgradedAnotherAppMakingChangesWaitFewMinutesTryAgainText
                                    If Not silentMode Then
                                        Dim appTitle As String = GetApplicationTitle()
                                        MessageBox.Show(failMessage, appTitle, MessageBoxButton.OK, MessageBoxImage.Exclamation)
                                    End If
                                    Return New BooleanResult(False) With {.FailMessage = failMessage}
                                End If

                                BRDebug.Append("Requesting write access lock on the Myriad News Database", DebugMode.Full, DebugIndent.None)

                                ' The locker is given the target version. It is disposed at End
                                ' Using on every path, and CommitVersionChange is reached only if
                                ' every alteration succeeds.
                                Using upgradeDBLock As New DatabaseDescriptionRowLocker(dbConnectionString, DatabaseDescription.DatabaseTypeEnum.News,
                                                                                        NEWS6_DB_VERSIONNUMBER)
                                    'Work out any changes to be made to the database for the upgrade
                                    Dim scriptFileList As New List(Of String)
                                    ' Version 1 or lower (including a new database at 0) gets the
                                    ' full set of table-creation scripts. Later versions get only
                                    ' the incremental changes below.
                                    If dbVersion <= 1 Then
                                        'this DB is version 1 - read DB creation SQL scripts
                                        scriptFileList.AddRange(New String() {
                                            "dbo.BulletinCategories.Table.sql",
                                            "dbo.BulletinItems.Table.sql",
                                            "dbo.Bulletins.Table.sql",
                                            "dbo.DatabaseSettings.Table.sql",
                                            "dbo.Destinations.Table.sql",
                                            "dbo.EditHistory.Table.sql",
                                            "dbo.SendTo.Table.sql",
                                            "dbo.Sources.Table.sql",
                                            "dbo.SourceInfo.Table.sql",
                                            "dbo.Stories.Table.sql",
                                            "dbo.StoryMedia.Table.sql",
                                            "dbo.StoryAttachments.Table.sql",
                                            "dbo.StoryCategories.Table.sql",
                                            "dbo.StoryDestinations.Table.sql",
                                            "dbo.StoryPriorities.Table.sql",
                                            "dbo.TwitterRssFeeds.Table.sql"})
                                    Else
                                        ' Each threshold is checked separately, so an old database
                                        ' collects every later change. For example, dbVersion
                                        ' 6.0002 gets the Sources script and both ALTER TABLE
                                        ' statements, while 6.001 (above 6.00021) gets only the
                                        ' ALTERs. Script files are read later and appended, so
                                        ' they run after these statements.
                                        If dbVersion < 6.00021 Then
                                            'the Sources table has been updated - update the CREATE SQl script
                                            scriptFileList.Add("dbo.Sources.Table--6.21.sql")
                                        End If

                                        If dbVersion < 6.00301 Then
                                            'Add Write to Script file field to Story Categories table
                                            databaseAlterations.Add(New Tuple(Of String, String, Boolean)(
                                                "", "ALTER TABLE [dbo].[StoryCategories]  ADD [WriteToScriptFile] int NULL;", False))
                                            'Add Write to Script file field to Bulletin Categories table
                                            databaseAlterations.Add(New Tuple(Of String, String, Boolean)(
                                                    "", "ALTER TABLE [dbo].[BulletinCategories]  ADD [WriteToScriptFile] int NULL;", False))

                                        End If

                                        ' This repeats the outer test against the same unchanged
                                        ' dbVersion, so the index statement is added whenever this
                                        ' branch runs.
                                        If dbVersion < NEWS6_DB_VERSIONNUMBER Then
                                            databaseAlterations.Add(New Tuple(Of String, String, Boolean)(
                                                "", "CREATE NONCLUSTERED INDEX [Stories$Guid] ON [dbo].[Stories]
                                    (
                                        [GUID] ASC
                                    ) WITH (PAD_INDEX = OFF, STATISTICS_NORECOMPUTE = OFF, SORT_IN_TEMPDB = OFF, DROP_EXISTING = OFF, ONLINE = OFF, ALLOW_ROW_LOCKS = ON, ALLOW_PAGE_LOCKS = ON);", False))
                                        End If
                                    End If

                                    'Read sql scripts to create any missing database objects
                                    If scriptFileList.Count > 0 Then
                                        For Each scriptFile As String In scriptFileList
                                            Try
                                                ' Embedded resource names are the root namespace
                                                ' plus the file name, so a script must be embedded
                                                ' under exactly this name.
                                                Dim scriptResourceName As String = "GaldeLio.MyriadNewsDatabaseCore6." & scriptFile
                                                Using manifestStream As IO.Stream =
                                                    Reflection.Assembly.GetExecutingAssembly.GetManifestResourceStream(scriptResourceName)

                                                    ' A missing script resource fails the whole open
                                                    ' before any alteration has run.
                                                    If manifestStream Is Nothing Then
                                                        Dim failMessage As String =
                                                                BRDebug.ReportError(
                                                                    $"finding the database creation script resource '{scriptFile}'",
                                                                    Nothing, silentMode)
                                                        BRDebug.ExitMethod2(DebugMode.Full, "Failed to find sql script", procName)
                                                        Return New BooleanResult(False, failMessage)
                                                    End If

                                                    Dim sqlScript As String = ""
                                                    Using reader As New IO.StreamReader(manifestStream)
                                                        sqlScript = reader.ReadToEnd
                                                    End Using
                                                    ' Only non-empty scripts are queued, with the file
                                                    ' name as the label.
                                                    If (sqlScript > "") Then databaseAlterations.Add(New Tuple(Of String, String, Boolean)(scriptFile, sqlScript, False))
                                                End Using
                                            Catch ex As Exception
                                                Dim failMessage As String = BRDebug.ReportError(
                                                    $"reading the database creation script resource '{scriptFile}'", ex, silentMode)
                                                BRDebug.ExitMethod2(DebugMode.Full, "Failed to read sql script", procName)
                                                Return New BooleanResult(False, failMessage)
                                            End Try
                                        Next
                                    End If

                                    'Perform the database alterations 
                                    For Each alteration As Tuple(Of String, String, Boolean) In databaseAlterations
                                        ' Entries with no SQL text are skipped.
                                        If String.IsNullOrEmpty(alteration.Item2) Then Continue For
                                        ' Alterations run one at a time on the open connection,
                                        ' and the first failure returns its result. Statements
                                        ' already run before it are not undone here.
                                        Dim result As BooleanResult =
                                                Await DatabaseMethods.ExecuteSqlScriptAsync(Conn, alteration.Item2, DbCoreMethods.GetSqlScriptTimeoutSeconds(False))
                                        If Not IsSuccess(result) Then
                                            BRDebug.ExitMethod2(DebugMode.Full, "Failed to execute SQL script part", procName)
                                            Return result
                                        End If
                                    Next

                                    ' The new version is committed through the lock before
                                    ' disposal. After the lock is released, the version is also
                                    ' written to the description row.
                                    upgradeDBLock.CommitVersionChange()
                                End Using
                                'update the version number in the database description
                                DatabaseMethods.SetDatabaseVersion(Conn, DatabaseDescription.DatabaseTypeEnum.News, 0, NEWS6_DB_VERSIONNUMBER, silentMode)
                            End If
                        End If
                    End If

                    ' The isolation level is reset and the pool for this connection string is
                    ' cleared, so later pooled connections do not inherit settings from the
                    ' upgrade.
                    DatabaseMethods.ResetIsolationLevel(Conn)
                    SqlConnection.ClearPool(Conn)

                    'send stats to server
                    Dim statsPostExtras = New Dictionary(Of String, String)
                    statsPostExtras.Add("reason", "firstRun")
                    ' This call is not awaited, so statistics are sent in the background while
                    ' opening continues.
                    SendDatabaseStatisticsAsync(statsPostExtras, silentMode)

                    ' DatabaseName is set only after the connection, validation and any upgrade
                    ' have succeeded.
                    Me.DatabaseName = databaseName

                    ' Reads the linked Myriad database name, with "" as the default when the
                    ' setting is absent.
                    MyriadDatabaseName = DatabaseMethods.ReadSettingFromDatabase(Conn, "MyriadDatabase.Name", "", False)

                    ' A settings read failure is logged and, unless silent, reported.
                    ' DatabaseSettings then keeps whatever value it already had, and the open
                    ' still succeeds.
                    Dim myDatabaseSettingsResult = Await NewsDbCoreShared.ReadDatabaseSettingsAsync(Me)
                    If myDatabaseSettingsResult.FailOrExceptionMessage() = "" Then
                        DatabaseSettings = myDatabaseSettingsResult.Result
                    Else
                        BRDebug.Append2(BRDebug.DebugMode, $"Error reading Database Settings: {myDatabaseSettingsResult.FailOrExceptionMessage()}")
                        If Not silentMode Then
                            BRDebug.ReportError(My.Resources.NewsResources.ReadingNewsDatabaseSettingsErrorText, myDatabaseSettingsResult.FailOrExceptionMessage(), False)
                        End If
                    End If


                    'For the News source database make sure that the Source directories exist

                    Dim dirList As New List(Of String)
                    ' The Sources, StoryFiles and Icons folders under the News file location are
                    ' created if missing. A failure is only logged.
                    dirList.Add(IO.Path.Combine(_FileLocations.News, "Sources"))
                    dirList.Add(IO.Path.Combine(_FileLocations.News, "StoryFiles"))
                    Dim iconDir As String = IO.Path.Combine(_FileLocations.News, "Icons")
                    dirList.Add(iconDir)

                    For Each aDir As String In dirList
                        Try
                            If Not IO.Directory.Exists(aDir) Then
                                IO.Directory.CreateDirectory(aDir)
                            End If
                        Catch ex As Exception
                            BRDebug.Append2(DebugMode.Full,
                                            $"Failed to create directory '{aDir}'")
                        End Try
                    Next

                    ' Icons are cached from the Icons folder just ensured above.
                    CacheCategoryIcons(iconDir, False)

                    ' dbVersion is still 0 for a newly inserted description row, when no
                    ' descriptions could be read, or when no matching News row was found. In each
                    ' case default data is inserted.
                    If dbVersion = 0 Then
                        'a new DB has been created, insert any default data into the new DB
                        Await InsertDefaultDataAsync(Conn)
                    End If

                    BRDebug.Append("Creating MyriadMedia Object", DebugMode.Full, DebugIndent.None)

                    BRDebug.Append("Reading DB Description", DebugMode.Full, DebugIndent.None)

                    ' The descriptions are read again to pick up any version change. The first row
                    ' becomes DatabaseDescription, and if the read returns Nothing, a minimal
                    ' description is built from the arguments.
                    If (Databases.ReadDatabaseDescriptions(Conn, Nothing, silentMode) IsNot Nothing) Then
                        'Get the first returned database descriptor
                        DatabaseDescription = Databases.ReadDatabaseDescriptions(Conn, Nothing, silentMode).FirstOrDefault
                    Else
                        DatabaseDescription = New DatabaseDescription With {
                            .DBName = databaseName,
                            .DBConnect = databaseConnect
                            }
                    End If

                    'Update the database last accessed date and software and local computer name
                    UpdateDatabaseLastAccessedAsync(silentMode)

                    ' The housekeeping timer fires every 10,000 ms and keeps repeating because
                    ' AutoReset is True.
                    _HouseKeepingTimer = New Timers.Timer(10000) With {.AutoReset = True}
                    _HouseKeepingTimer.Start()

                    ' The application type is stored only on a successful open, after the
                    ' connection is closed.
                    Conn.Close()
                    _ApplicationType = appType
                End Using
            End If
            ' Reached only when no earlier step returned a failure.
            BRDebug.ExitMethod2(DebugMode.Full, "Opened successfully", procName)

            Return New BooleanResult(True)
        End Function

        ''' <summary>
        ''' Parses the string and replaces a non-empty password with asterisks, then returns the
        ''' string rebuilt by the builder, whose key names may be normalised. For example,
        ''' "Server=s;User ID=u;Password=x" becomes "Data Source=s;User ID=u;Password=*****". A
        ''' string that cannot be parsed returns "", so the original text is never echoed.
        ''' </summary>
        Private Shared Function MaskConnectionStringPassword(connectionString As String) As String
            Try
                Dim builder As New SqlConnectionStringBuilder(connectionString)
                If builder.Password <> "" Then builder.Password = "*****"
                Return builder.ConnectionString
            Catch ex As Exception
                Return ""
            End Try
        End Function
    End Class
End Namespace
