' Serves as a news database over Myriad v4 data, holding the current user, settings, description
' and linked MyriadDatabase as properties that raise change notifications. Category trees are
' built recursively from a DataTable whose rows point to their parent through ParentItemNumber,
' and the getter methods wrap the cached category and send-to lists in result objects. New stories
' take their defaults from the current user, the settings and the news file location passed to the
' constructor. Media checks either read the linked database's media ranges or compare an id with
' the capture range in the settings.
Imports System.ComponentModel
Imports System.Drawing
Imports System.Net.Http
Imports System.Transactions
Imports GaldeLio.Common6
Imports GaldeLio.Directory6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.News
Imports GaldeLio.MyriadDatabaseCore6.News.Database
Imports GaldeLio.MyriadDatabaseCore6.News.Legacy4
Imports GaldeLio.MyriadDatabaseCore6.News.SendTo
Imports GaldeLio.MyriadDatabaseCore6.News.Stories
Imports GaldeLio.MyriadDatabaseCore6.SharedSettings
Imports FluentFTP
Imports HtmlAgilityPack
Imports Microsoft.Win32

Namespace LegacyMyriad4
    Partial Public Class MyriadNewsDatabase4
        Implements INewsDatabase
        Implements INewsSr6
        Implements INotifyPropertyChanged

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' Protected Friend, so other code in this assembly, including the class's other parts, can
        ''' raise PropertyChanged with the name of the property that changed.
        ''' </summary>
        Protected Friend Sub NotifyPropertyChanged(propName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
        End Sub

#Region "Variables"

        ''' <summary>
        ''' Cleared to an empty string by CloseDatabase without raising a notification.
        ''' </summary>
        Private _DatabaseConnectionString As String = ""
        Public Event StoryWritten As StoryWrittenEventHandler
        Private ReadOnly _FileLocations As FileLocationsClass
        Private _StoryCategories As New List(Of Category)
        Private _StoryPriorities As New List(Of Category)
        Private _BulletinCategories As New List(Of Category)
        Private _SendToLocations As New List(Of SendToLocation)
        ''' <summary>
        ''' Keyed by the lowercased PNG file name without its extension; ReadCategoryIcons sets it
        ''' to Nothing when the folder itself cannot be read.
        ''' </summary>
        Private _CategoryIcons As New Dictionary(Of String, Byte())
        Private _CurrentUser As MyriadUser
        Private _DatabaseSettings As NewsDatabaseSettings
        Private _DatabaseDescription As DatabaseDescription
        Private _MyriadDatabase As MyriadDatabase

        Public Property CurrentUser As MyriadUser Implements INewsDatabase.CurrentUser
            Get
                Return _CurrentUser
            End Get
            Set(value As MyriadUser)
                ' Notifies only on a real change, but a field that is still Nothing always counts
                ' as changed, so assigning Nothing to an unset user still raises the event.
                If _CurrentUser Is Nothing OrElse Not _CurrentUser.Equals(value) Then
                    _CurrentUser = value
                    NotifyPropertyChanged("CurrentUser")
                End If
            End Set
        End Property

#End Region

#Region "Properties"

        Public Property DatabaseSettings As NewsDatabaseSettings Implements INewsDatabase.DatabaseSettings
            Get
                Return _DatabaseSettings
            End Get
            Set(value As NewsDatabaseSettings)
                If _DatabaseSettings Is Nothing OrElse Not _DatabaseSettings.Equals(value) Then
                    _DatabaseSettings = value
                    NotifyPropertyChanged("DatabaseSettings")
                End If
            End Set
        End Property

        Public Property DatabaseDescription As DatabaseDescription Implements INewsDatabase.DatabaseDescription
            Get
                Return _DatabaseDescription
            End Get
            Set(value As DatabaseDescription)
                If _DatabaseDescription Is Nothing OrElse Not _DatabaseDescription.Equals(value) Then
                    _DatabaseDescription = value
                    NotifyPropertyChanged("DatabaseDescription")
                End If
            End Set
        End Property

        Public Property MyriadDatabase As MyriadDatabase Implements INewsDatabase.MyriadDatabase
            Get
                Return _MyriadDatabase
            End Get
            Set(value As MyriadDatabase)
                If _MyriadDatabase Is Nothing OrElse Not _MyriadDatabase.Equals(value) Then
                    _MyriadDatabase = value
                    NotifyPropertyChanged("MyriadDatabase")
                End If
            End Set
        End Property


#End Region

#Region "Procedures"

        ''' <summary>
        ''' Each property is cleared through its setter, and a setter treats a Nothing field as
        ''' changed, so all three notifications fire on every call, even when nothing was open.
        ''' </summary>
        Public Sub CloseDatabase() Implements INewsDatabase.CloseDatabase
            MyriadDatabase = Nothing
            DatabaseSettings = Nothing
            DatabaseDescription = Nothing
            _DatabaseConnectionString = ""
        End Sub


        ''' <summary>
        ''' Searches depth-first. Exit Sub leaves only the current frame, so sibling subtrees are
        ''' still searched after a match, and the last match visited wins. If nothing matches,
        ''' categoryOut keeps whatever value the caller passed in.
        ''' </summary>
        Private Sub FindCategory(reference As Integer, category As Category,
                                 ByRef categoryOut As Category) Implements INewsDatabase.FindCategory
            If category.Reference = reference Then
                categoryOut = category
                Exit Sub
            End If
            For Each cat As Category In category.Categories
                FindCategory(reference, cat, categoryOut)
            Next
        End Sub

        ''' <summary>
        ''' Collects references in pre-order, root first; for a root 1 with children 2 and 3, where
        ''' 2 has child 4, the list grows by 1, 2, 4, 3.
        ''' </summary>
        Private Sub GetDescendantCategories(category As Category,
                                            ByRef outCategories As List(Of Integer))
            outCategories.Add(category.Reference)
            For Each cat As Category In category.Categories
                GetDescendantCategories(cat, outCategories)
            Next
        End Sub

#End Region


        Public Sub New(fileLocations As FileLocationsClass)

            _FileLocations = fileLocations
        End Sub

        ''' <summary>
        ''' Each call gives a new GUID. The null-conditional reads leave Author and WordsPerMinute
        ''' without a source value when no user or settings are loaded.
        ''' </summary>
        Public Function GetNewStory() As ObjectResult(Of Story) Implements INewsDatabase.GetNewStory
            Dim s As New Story
            With s
                .Category = Category.NewCategory
                .Author = CurrentUser?.Name
                .WordsPerMinute = DatabaseSettings?.ReadWordsPerMinute
                .GUID = Guid.NewGuid
                .AttachmentBase = IO.Path.Combine(_FileLocations.News, "StoryFiles")
            End With
            Return New ObjectResult(Of Story)(s)
        End Function

        ''' <summary>
        ''' The default BooleanResult is returned when no database or media store is linked;
        ''' otherwise the result is true when any media range has this id, for example ranges for
        ''' ids 5 and 9 with mediaId 9.
        ''' </summary>
        Public Function CanAutoAlterAudio(mediaId As Integer) As BooleanResult Implements INewsDatabase.CanAutoAlterAudio
            Dim result As New BooleanResult
            If MyriadDatabase?.Media Is Nothing Then Return result

            Dim mediaRanges = MyriadDatabase.Media.ReadMediaRanges.Where(Function(d) d.MediaId = mediaId).ToList
            result.Result = mediaRanges.Any
            Return result

        End Function

        ''' <summary>
        ''' The range is inclusive at both ends: with start 1000 and end 1999, ids 1000 and 1999 are
        ''' in range and 2000 is not. DatabaseSettings must be loaded, because it is not checked for
        ''' Nothing.
        ''' </summary>
        Public Function AudioIsInCaptureRange(mediaId As Integer) As BooleanResult Implements INewsDatabase.AudioIsInCaptureRange
            Return New BooleanResult(mediaId >= DatabaseSettings.AudioCaptureRangeStart AndAlso mediaId <= DatabaseSettings.AudioCaptureRangeEnd)
        End Function

        ''' <summary>
        ''' Adds the direct children of root, then fills each child's subtree through
        ''' FillNewsStoryCategoriesFromv4DataTableEx, so only the top level is built here.
        ''' </summary>
        Private Sub FillNewsCategoriesFromv4DataTableEx(dt As DataTable, ByRef root As Category, indentLevel As Integer, sortChildren As Boolean)
            Dim rootReference = root.Reference
            ' Rows are picked by ParentItemNumber equal to the root's reference and taken in
            ' SortKey order; the recursion follows these links down, so the rows must form a tree.
            For Each dr As DataRow In (From d As DataRow In dt.Rows Where CType(d("ParentItemNumber"), Integer) = rootReference).OrderBy(Function(d) d("SortKey"))
                Dim cat As New Category
                Dim ref = CType(dr("ItemNumber"), Integer)
                cat.Reference = ref
                cat.ParentReference = CType(dr("ParentItemNumber"), Integer)
                cat.ParentCategory = root.Reference
                cat.SortKey = CType(dr("SortKey"), Integer)
                ' Concatenating an empty string turns a DBNull description into an empty string
                ' rather than failing the cast.
                cat.Description = CType(dr("Description") & "", String)
                cat.BackColour = CType(dr("BackColour"), Integer)
                cat.ForeColour = CType(dr("ForeColour"), Integer)
                ' Val reads the leading numeric part of the column value as a Double.
                cat.KillHours = Val(dr("KillHours"))
                cat.UserLong = Val(dr("UserLong"))
                cat.IndentLevel = indentLevel
                cat.IconReference = CType(dr("IconReference"), String)
                cat.IsEdited = False
                root.Categories.Add(cat)
                ' A parent whose own SortKey is 1 keeps its children sorted by description without
                ' regard to case, re-sorting after each add; otherwise the SortKey order of the
                ' query stands.
                If root.SortKey = 1 Then root.Categories.Sort(Function(a, b) String.Compare(a.Description, b.Description, True))
            Next
            ' Depth goes up by one per level: children of a root filled at level 0 get 0, their
            ' children get 1, and so on.
            For Each cat As Category In root.Categories
                FillNewsStoryCategoriesFromv4DataTableEx(dt, cat, indentLevel + 1, cat.SortKey)
            Next

            ' Reset after the children are added, so a freshly loaded tree does not look edited.
            root.IsEdited = False
        End Sub

        ''' <summary>
        ''' Follows the same row rules as FillNewsCategoriesFromv4DataTableEx but recurses into
        ''' itself for every deeper level.
        ''' </summary>
        Private Sub FillNewsStoryCategoriesFromv4DataTableEx(dt As DataTable, ByRef root As Category, indentLevel As Integer, sortChildren As Boolean)
            Dim rootReference = root.Reference
            For Each dr As DataRow In (From d As DataRow In dt.Rows Where CType(d("ParentItemNumber"), Integer) = rootReference).OrderBy(Function(d)
                                                                                                                                             Return d("SortKey")
                                                                                                                                         End Function)
                Dim cat As New Category
                Dim ref = CType(dr("ItemNumber"), Integer)
                cat.Reference = ref
                cat.ParentReference = CType(dr("ParentItemNumber"), Integer)
                cat.ParentCategory = root.Reference
                cat.SortKey = CType(dr("SortKey"), Integer)
                cat.Description = CType(dr("Description") & "", String)
                cat.BackColour = CType(dr("BackColour"), Integer)
                cat.ForeColour = CType(dr("ForeColour"), Integer)
                cat.KillHours = Val(dr("KillHours"))
                cat.UserLong = Val(dr("UserLong"))
                cat.IndentLevel = indentLevel
                cat.IconReference = CType(dr("IconReference"), String)
                cat.IsEdited = False
                root.Categories.Add(cat)
                If root.SortKey = 1 Then root.Categories.Sort(Function(a, b) String.Compare(a.Description, b.Description, True))
            Next
            For Each cat As Category In root.Categories
                FillNewsStoryCategoriesFromv4DataTableEx(dt, cat, indentLevel + 1, cat.SortKey)
            Next

            root.IsEdited = False
        End Sub

        ''' <summary>
        ''' Loads top-level PNG files into memory as PNG bytes. A file that fails to load or to be
        ''' added is skipped on its own, and only a failure to list the folder clears the cache.
        ''' </summary>
        Friend Sub ReadCategoryIcons(imagesDir As String)
            Dim iconDict As New Dictionary(Of String, Byte())
            Try
                Dim result = My.Computer.FileSystem.GetFiles(imagesDir, FileIO.SearchOption.SearchTopLevelOnly, "*.png")
                For Each item As String In result
                    Dim ext As String = IO.Path.GetFileNameWithoutExtension(item).ToLower
                    Try
                        Using img = Image.FromFile(item)
                            ' Icons wider or taller than 32 pixels are left out; Continue For
                            ' still disposes the image as it leaves the Using block.
                            If img.Width > 32 OrElse img.Height > 32 Then Continue For
                            Using ms As New IO.MemoryStream
                                img.Save(ms, System.Drawing.Imaging.ImageFormat.Png)
                                ' The stream must be rewound after Save, or Read would start at
                                ' the end and copy nothing.
                                ms.Seek(0, IO.SeekOrigin.Begin)
                                ' VB array bounds are upper indexes, so Length - 1 gives exactly
                                ' Length bytes.
                                Dim iconByte(ms.Length - 1) As Byte
                                ms.Read(iconByte, 0, iconByte.Length)
                                iconDict.Add(ext, iconByte)
                            End Using
                        End Using
                    Catch ex As Exception
                    End Try
                Next
                ' The cache is replaced only after the loop, so callers never see a half-built
                ' dictionary.
                _CategoryIcons = iconDict
            Catch ex As Exception
                ___BRDebug.AppendException2(ex)
                _CategoryIcons = Nothing
            End Try
        End Sub

        ''' <summary>
        ''' Returns bare file names, without folders, of the .htm and .html files directly under the
        ''' News HtmlDocs folder; on any failure the error is logged and the list comes back empty.
        ''' </summary>
        Private Function ReadHtmlTemplateFiles(silentMode As Boolean) As List(Of String)
            ___BRDebug.EnterMethod2(DebugMode.Debug)
            Dim l As New List(Of String)
            Try
                Dim result = My.Computer.FileSystem.GetFiles(IO.Path.Combine(_FileLocations.News, "HtmlDocs"),
                                                         FileIO.SearchOption.SearchTopLevelOnly, "*.htm", "*.html")
                l.AddRange(result.Select(Function(f) IO.Path.GetFileName(f)).ToList)
            Catch ex As Exception
                ___BRDebug.Append2(DebugMode.Debug, String.Format("Failed to read HTML template files: {0}", ex.Message))
            Finally
                ___BRDebug.ExitMethod2(DebugMode.Debug)
            End Try
            Return l
        End Function

        ''' <summary>
        ''' The three category getters and GetSendToLocations wrap the current cached lists in a
        ''' result object, reading no data of their own.
        ''' </summary>
        Public Function GetBulletinCategories() As ObjectResult(Of List(Of Category)) Implements INewsDatabase.GetBulletinCategories
            Return New ObjectResult(Of List(Of Category))(_BulletinCategories)
        End Function

        Public Function GetStoryCategories() As ObjectResult(Of List(Of Category)) Implements INewsDatabase.GetStoryCategories
            Return New ObjectResult(Of List(Of Category))(_StoryCategories)
        End Function
        Public Function GetStoryPriorities() As ObjectResult(Of List(Of Category)) Implements INewsDatabase.GetStoryPriorities
            Return New ObjectResult(Of List(Of Category))(_StoryPriorities)
        End Function


        Public Function GetSendToLocations() As ObjectResult(Of List(Of SendToLocation)) Implements INewsDatabase.GetSendToLocations
            Return New ObjectResult(Of List(Of SendToLocation))(_SendToLocations)
        End Function
    End Class

End Namespace
