' Holds the news database's connection details, file locations, current user and media engine
' settings. It also exposes them as properties that raise PropertyChanged only when the stored
' value changes. The Setting indexer reads and writes name/value rows in the SettingsV5 table,
' opening a fresh connection through GetNewDbConnection on every access. The parameterised
' constructor runs the parameterless one first, then records the settings, file locations,
' upper-cased computer name and Windows login. CloseDatabase releases the housekeeping timer and
' the Myriad database. Further helpers answer priority lookups, HTML template listing and media-id
' range checks.
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Threading
Imports GaldeLio.Common6
Imports GaldeLio.Common6.Metrics
Imports GaldeLio.Directory6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.News.Enums
Imports GaldeLio.MyriadDatabaseCore6.News.Database
Imports GaldeLio.MyriadDatabaseCore6.News.SendTo
Imports GaldeLio.MyriadDatabaseCore6.News.Stories
Imports GaldeLio.MyriadMediaEngineCore6
Imports System.Xml.Linq
Imports GaldeLio.Common6.ExceptionExtensions
Imports GaldeLio.MyriadNewsDatabaseCore6.Database

Namespace Database

    Partial Public Class NewsDatabase
        Implements INewsDatabase, INotifyPropertyChanged

        ''' <summary>
        ''' Used by GetNewDbConnection to record connection-open failures under a fixed name.
        ''' </summary>
        Private MetricsWatcher As ObjectWatcher = New ObjectWatcher(Me)

        Private _MyriadDatabaseName As String = ""
        Private _CurrentLogin As String = ""
        Private _ComputerName As String = ""
        Private _DatabaseSettings As NewsDatabaseSettings = New NewsDatabaseSettings
        ''' <summary>The connection string used to access the database.</summary>
        ''' <remarks>
        ''' Typically something like: "server=myriadSQL;database=myNewsDB;Trusted_Connection=SSPI"
        ''' </remarks>
        Private _DatabaseConnectionString As String = ""
        ''' <summary>The connection string used to connect to the server. Used to run server wide queries</summary>
        ''' <remarks>Typically something like: "server=myriadSQL;Trusted_Connection=SSPI"</remarks>
        Private _ServerConnectionString As String = ""
        ''' <summary>Current user of the database.</summary>
        Private _CurrentUser As MyriadUser
        Private _FileLocations As SharedSettings.FileLocationsClass
        ''' <summary>
        ''' Declared WithEvents so handlers can attach through Handles clauses; CloseDatabase
        ''' disposes it.
        ''' </summary>
        Private WithEvents _HouseKeepingTimer As Timers.Timer

        ''' <summary>
        ''' Indexer fo reach and every setting in the database
        ''' </summary>
        ''' <param name="settingName">Setting name in the database</param>
        ''' <param name="defaultValue">Value of this setting if it not present in the database</param>
        ''' <returns>The setting or the default value of the setting is not present in the database</returns>
        ''' <remarks>Returns and empty string if setting is not present and no default value has been specified</remarks>
        Default Public Property Setting(settingName As String, defaultValue As String) As String Implements INewsDatabase.Setting
            Get
                ' A missing default becomes an empty string, so every failure path below returns a
                ' string rather than Nothing.
                If defaultValue Is Nothing Then defaultValue = ""

                Try

                    ' If the connection cannot even be opened, the outer Catch turns that into the
                    ' default value.
                    Using conn As SqlConnection = GetNewDbConnection()
                        'retrieve the setting
                        Dim str As String = "SELECT [Value] FROM [SettingsV5] WHERE [Item]=@settingName"
                        Using cmd As SqlCommand = New SqlCommand(str, conn)
                            cmd.Parameters.Add("@settingName", SqlDbType.NVarChar).Value = settingName
                            Try
                                ' ExecuteScalar gives the first column of the first row, or
                                ' Nothing when no row matches the name.
                                Dim result = cmd.ExecuteScalar()
                                If result Is Nothing OrElse IsDBNull(result) Then
                                    Return defaultValue
                                End If
                                ' A value that is not already a String is not converted; the
                                ' default is returned instead.
                                Dim value = TryCast(result, String)
                                If value Is Nothing Then
                                    Return defaultValue
                                End If
                                Return value
                            Catch ex As Exception
                                Return defaultValue 'default value when fail
                            Finally
                                ' This Finally runs even after the Return statements above.
                                conn.Close()
                            End Try

                        End Using

                    End Using
                Catch ex As Exception
                    Return defaultValue 'default value when fail
                End Try
            End Get
            Set(value As String)

                If value Is Nothing Then value = ""
                If defaultValue Is Nothing Then defaultValue = ""

                Try
                    Using conn As SqlConnection = GetNewDbConnection()

                        ' Storing a value equal to the default removes the row, so later reads
                        ' fall back to whatever default the reader passes. For example, writing
                        ' "5" with default "5" deletes the item. String.Equals here is ordinal and
                        ' case-sensitive.
                        If value.Equals(defaultValue) Then
                            Dim str As String = "DELETE FROM [SettingsV5] WHERE [Item]=@settingName"
                            Using cmd As SqlCommand = New SqlCommand(str, conn)
                                cmd.Parameters.Add("@settingName", SqlDbType.NVarChar).Value = settingName
                                Try
                                    cmd.ExecuteNonQuery()
                                Catch ex As Exception
                                    ' The rethrown error reaches the outer Catch, which logs it
                                    ' and throws again.
                                    Throw
                                End Try
                            End Using
                        Else

                            'update the setting

                            Dim str1 As String = "UPDATE [SettingsV5] SET [Value]=@value WHERE [Item]=@settingName"
                            Using cmd As SqlCommand = New SqlCommand(str1, conn)
                                cmd.Parameters.Add("@value", SqlDbType.NVarChar).Value = value
                                cmd.Parameters.Add("@settingName", SqlDbType.NVarChar).Value = settingName
                                'command returns 0 if the update fails..
                                If cmd.ExecuteNonQuery = 0 Then
                                    ' No row matched, so the setting is new and is inserted.
                                    ' Insert failures are logged and dropped; every other failure
                                    ' in the setter is logged and rethrown.
                                    Using cmd2 As SqlCommand = New SqlCommand("INSERT INTO [SettingsV5] ([Item],[Value]) VALUES (@settingName,@value)", conn)
                                        cmd2.Parameters.Add("@value", SqlDbType.NVarChar).Value = value
                                        cmd2.Parameters.Add("@settingName", SqlDbType.NVarChar).Value = settingName
                                        Try
                                            cmd2.ExecuteNonQuery()
                                        Catch ex As Exception
                                            __BRDebug.AppendException(ex)
                                        End Try
                                    End Using
                                End If
                            End Using
                        End If

                        conn.Close()
                    End Using
                Catch ex As Exception
                    __BRDebug.AppendException(ex)
                    Throw
                End Try


            End Set
        End Property


        Public Property DatabaseName As String Implements INewsDatabase.DatabaseName
            Get
                Return _DatabaseName
            End Get
            Set(value As String)
                ' Calling Equals on a Nothing field would fail, so a Nothing field always takes
                ' the new value and raises the notification, even when the new value is also
                ' Nothing.
                If _DatabaseName Is Nothing OrElse Not _DatabaseName.Equals(value) Then
                    _DatabaseName = value
                    NotifyPropertyChanged("DatabaseName")
                End If
            End Set
        End Property

        Public Property DatabaseDescription As DatabaseDescription Implements INewsDatabase.DatabaseDescription
            Get
                Return _DatabaseDescription
            End Get
            Set(Value As DatabaseDescription)
                ' Same guard as DatabaseName, but the comparison uses the type's own Equals.
                If _DatabaseDescription Is Nothing OrElse Not _DatabaseDescription.Equals(Value) Then
                    _DatabaseDescription = Value
                    NotifyPropertyChanged("DatabaseDescription")
                End If
            End Set
        End Property

        Public Function GetDatabaseConnectionString() As String Implements INewsDatabase.GetDatabaseConnectionString
            ' This is the same string GetNewDbConnection opens, so both always point at the same
            ' database.
            Return _DatabaseConnectionString
        End Function

        Public Property ServerConnectionString As String
            Get
                Return _ServerConnectionString
            End Get
            Private Set(value As String)
                If _ServerConnectionString Is Nothing OrElse Not _ServerConnectionString.Equals(value) Then
                    _ServerConnectionString = value
                    NotifyPropertyChanged("ServerConnectionString")
                End If
            End Set
        End Property

        Public ReadOnly Property AttachmentsRoot As String Implements INewsDatabase.AttachmentsRoot
            Get
                ' The path comes from the Myriad database's file locations, not this class's
                ' FileLocations property. For example, a News folder of D:\News gives
                ' D:\News\StoryFiles. Without a Myriad database or its file locations, the result
                ' is an empty string.
                If MyriadDatabase?.FileLocations IsNot Nothing Then
                    Return Path.Combine(MyriadDatabase.FileLocations.News, "StoryFiles")
                End If
                Return ""
            End Get
        End Property

        Public Property CurrentUser As MyriadUser Implements INewsDatabase.CurrentUser
            Get
                Return _CurrentUser
            End Get
            Set(Value As MyriadUser)
                If _CurrentUser Is Nothing OrElse Not _CurrentUser.Equals(Value) Then
                    _CurrentUser = Value
                    NotifyPropertyChanged("CurrentUser")
                End If
            End Set
        End Property

        Public Property MediaEngineSettings As MediaEngineSettings Implements INewsDatabase.MediaEngineSettings
            Get
                Return _MediaEngineSettings
            End Get
            Private Set(value As MediaEngineSettings)
                ' Unlike the other setters, this compares by reference, so an equal but distinct
                ' settings object still replaces the field and notifies.
                If _MediaEngineSettings IsNot value Then
                    _MediaEngineSettings = value
                    NotifyPropertyChanged("MediaEngineSettings")
                End If
            End Set
        End Property

        Public Property FileLocations As SharedSettings.FileLocationsClass
            Get
                Return _FileLocations
            End Get
            Set(Value As SharedSettings.FileLocationsClass)
                If _FileLocations Is Nothing OrElse Not _FileLocations.Equals(Value) Then
                    _FileLocations = Value
                    NotifyPropertyChanged("FileLocations")
                End If
            End Set
        End Property


        Public Sub New()
            ' The parameterless constructor only sets the default sample story as an XML literal
            ' and sets _licenseChecked; it loads no settings or connection.
            DEFAULT_BR_STORY = <span style="font-face:tahoma">
                                   <p>This is a sample story demonstrating some of the features of the latest version of Myriad News from GaldeLio.</p>
                                   <p>Amongst Myriad News's new features are:</p>
                                   <ul>
                                       <li>Captures from many new wire services such as IRN, INN, Sky News etc.</li>
                                       <li>Each different user can customise Myriad News to look the way they want it to, as well as having personal edit ranges.</li>
                                       <li>Myriad News is available now from GaldeLio. Visit our website at <a href="http://www.vendor.example">www.vendor.example</a></li>
                                       <li></li>
                                       <li></li>
                                   </ul>
                                   <p></p>
                               </span>
            _licenseChecked = True
        End Sub

        Public Sub New(ByVal mediaEngineSettings As MediaEngineSettings, ByVal fileLocations As SharedSettings.FileLocationsClass)
            ' Chaining to the parameterless constructor first ensures the default story and
            ' _licenseChecked are set before the other properties.
            Me.New()
            Me.MediaEngineSettings = mediaEngineSettings
            Me.FileLocations = fileLocations
            Me.ComputerName = My.Computer.Name.ToUpper
            ' The Windows identity is loaded into My.User before its Name is read as the current
            ' login.
            My.User.InitializeWithWindowsUser()
            Me.CurrentLogin = My.User.Name
        End Sub

        Public Sub CloseDatabase() Implements INewsDatabase.CloseDatabase
            ' Null-conditional calls let this run when the timer or Myriad database was never
            ' created. Clearing the reference afterwards makes later calls do nothing more and
            ' makes CanAutoAlterAudio return False.
            _HouseKeepingTimer?.Dispose()
            MyriadDatabase?.CloseDatabase()
            MyriadDatabase = Nothing
        End Sub

        Public Function GetPriorityFromId(id As Integer) As Category
            ' Returns the first priority whose Reference equals id, or Nothing when none matches.
            Return DatabaseSettings.StoryPriorities.Where(Function(p) p.Reference = id).FirstOrDefault
        End Function


        ''' <summary>
        ''' Read the file names of HTML templates in folder, the search is case insensitive
        ''' </summary>
        ''' <returns></returns>
        Public Function ReadHtmlTemplateFiles() As List(Of String)
            __BRDebug.EnterMethod
            Dim templates As List(Of String) = New List(Of String)
            Try
                ' Searches only the top level of the HtmlDocs folder for .htm and .html files. It
                ' keeps lower-cased file names without their folder path, so callers can compare
                ' names case-insensitively. Any failure, such as unset file locations or a missing
                ' folder, is logged and yields an empty list.
                Dim docs = My.Computer.FileSystem.GetFiles(Path.Combine(Me.FileLocations.News, "HtmlDocs"), FileIO.SearchOption.SearchTopLevelOnly, "*.htm", "*.html")
                templates.AddRange(docs.Select(Function(f) New FileInfo(f).Name.ToLower).ToList())
            Catch ex As Exception
                __BRDebug.Append(, $"Failed to read HTML template files: {ex.Message}")
            Finally
                __BRDebug.ExitMethod
            End Try
            Return templates
        End Function

        Public Function GetNewDbConnection() As SqlConnection
            ' The connection comes back already open, and the caller owns it and must dispose it.
            ' If opening fails, it is tracked, disposed here and the exception is rethrown.
            Dim conn = New SqlConnection(_DatabaseConnectionString)
            Try
                conn.Open()
            Catch ex As Exception
                MetricsWatcher.TrackException(ex, "gettingNewDbConnection")
                conn.Dispose()
                Throw
            End Try
            Return conn
        End Function


        ''' <summary>
        ''' Check if an audio item is inside an edit range defined by a user
        ''' </summary>
        ''' <param name="mediaId">MediaId of the audio item</param>
        ''' <returns>True if the audio is within an edit range of the user</returns>
        Public Function CanAutoAlterAudio(mediaId As Integer) As BooleanResult Implements INewsDatabase.CanAutoAlterAudio
            ' Without a media store the answer is always False, before any user check.
            If MyriadDatabase?.Media Is Nothing Then
                Return New BooleanResult(False)
            End If
            'if no user is logged in or its a super user then return true
            If CurrentUser Is Nothing OrElse (CurrentUser.Reference > 0 AndAlso CurrentUser.IsSystemAccount) Then
                Return New BooleanResult(True)
            End If
            ' Only a missing user or a system account with a reference above zero skips this lookup. For everyone
            ' else the answer is True when the current user owns a range that holds the media id.
            Dim ranges = MyriadDatabase.Media.ReadMediaRanges.Where(Function(r) r.UserReference = CurrentUser.Reference AndAlso mediaId >= r.StartId AndAlso mediaId <= r.EndId).ToList
            Return New BooleanResult(ranges.Any)
        End Function

        ''' <summary>
        ''' Check if an audio media id is within the audio capture range, typically 1000 to 2000
        ''' </summary>
        ''' <param name="mediaId">Media id of the audio</param>
        ''' <returns></returns>
        Public Function AudioIsInCaptureRange(mediaId As Integer) As BooleanResult Implements INewsDatabase.AudioIsInCaptureRange
            ' Both bounds are inclusive. With a start of 1000 and an end of 2000, id 2000 is in
            ' range and 2001 is not.
            Return New BooleanResult(mediaId >= DatabaseSettings.AudioCaptureRangeStart AndAlso mediaId <= DatabaseSettings.AudioCaptureRangeEnd)
        End Function

        ''' <summary>Get priorities</summary>
        ''' <returns></returns>
        Public Function GetStoryPriorities() As ObjectResult(Of List(Of Category)) Implements INewsDatabase.GetStoryPriorities
            ' The result wraps the priority list held in DatabaseSettings; nothing is read from
            ' the database here.
            Return New ObjectResult(Of List(Of Category))(DatabaseSettings.StoryPriorities)
        End Function


        Public Function GetSendToLocations() As ObjectResult(Of List(Of SendToLocation)) Implements INewsDatabase.GetSendToLocations
            ' Like GetStoryPriorities, this wraps the list already held in DatabaseSettings
            ' without querying.
            Return New ObjectResult(Of List(Of SendToLocation))(DatabaseSettings.SendToLocations)
        End Function

    End Class

End Namespace
