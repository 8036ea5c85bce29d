' Manages news categories and stories on top of a Myriad database. Category lists come from
' DatabaseSettings, and the recursive helpers walk the category trees by integer reference to find
' nodes, locate a root and allocate references for new categories. Small PNG icons are cached in a
' shared dictionary keyed by lowercase file name. Most property setters raise PropertyChanged only
' when the value changes. Log events raised by the attached MyriadDatabase are forwarded to the
' directory.
#Region "Imports"

Option Explicit On
Option Strict On

Imports System.ComponentModel
Imports System.Data.SqlClient
Imports System.IO
Imports System.Linq
Imports System.Transactions
Imports System.Xml.Linq
Imports System.Web

Imports GaldeLio.Common6
Imports GaldeLio.Common6.Metrics
Imports GaldeLio.Common6.Metrics.Database
Imports GaldeLio.Directory6
Imports GaldeLio.Directory6.Client
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Database.Sharing
Imports GaldeLio.MyriadDatabaseCore6.News
Imports GaldeLio.MyriadDatabaseCore6.News.Attachments
Imports GaldeLio.MyriadDatabaseCore6.News.Database
Imports GaldeLio.MyriadDatabaseCore6.News.Enums
Imports GaldeLio.MyriadDatabaseCore6.News.MediaContent
Imports GaldeLio.MyriadDatabaseCore6.News.Stories
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadMediaEngineCore6.Snapshots

#End Region

Namespace Database
Partial Public Class NewsDatabase
	Implements INewsDatabase
#Disable Warning CS0067 'Incorrectly said to be unused

#Region "Variables"

	' Support INotifyPropertyChanged Implementation:
	Public Event PropertyChanged As PropertyChangedEventHandler Implements INewsDatabase.PropertyChanged
	' This Method Raises the PropertyChanged Event:
	Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
		' RaiseEvent does nothing when no handler is attached, so callers need no null check
		' before notifying.
		RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
	End Sub

	' PRIVATE VARIABLES

	Private Const ROOT_CATEGORY_DESC As String = "##!##CATROOT##!##"

	Private _DatabaseName As String
	Private _DatabaseDescription As DatabaseDescription
	Private _MediaEngineSettings As MediaEngineSettings

	Private Const PRODUCT_NAME As String = "BR.MyriadNewsDatabaseCore5"
	Private Shared _lastDesignContext As LicenseContext
	Private Const NEWS6_DB_VERSIONNUMBER As Single = 6.00303F

	Private _IsHousekeeping As Boolean
	Private _LastHousekeepingUtc As DateTime?
	Private _LastDatabaseAccessedTimerUtc As DateTime
	''' <summary>
	''' The interval is in seconds, so 120 is two minutes.
	''' </summary>
	Private Const UPDATE_LASTACCESSED_INTERVALSECS As Integer = 120
	Private DEFAULT_BR_STORY As XElement

	Private Shared _licenseChecked As Boolean = False
#End Region

#Region "Public Methods"

	''' <summary>
	''' Requires DatabaseSettings to be set, otherwise the property access throws.
	''' </summary>
	Public Function GetBulletinCategories() As ObjectResult(Of List(Of Category)) Implements INewsDatabase.GetBulletinCategories
		Return New ObjectResult(Of List(Of Category))(DatabaseSettings.BulletinCategories)
	End Function

	Public Function GetStoryCategories() As ObjectResult(Of List(Of Category)) Implements INewsDatabase.GetStoryCategories
		Return New ObjectResult(Of List(Of Category))(DatabaseSettings.StoryCategories)
	End Function

	''' <summary>
	''' Shared by all instances; keys are lowercase file names without extension, values are
	''' PNG-encoded bytes.
	''' </summary>
	Private Shared _CategoryIcons As New Dictionary(Of String, Byte())

	Friend Shared Sub CacheCategoryIcons(imagesDir As String, forceReload As Boolean)
		' Reloads when forced or when the cache is empty or Nothing, so a cache that failed to
		' load is retried on the next call.
		If forceReload OrElse _CategoryIcons Is Nothing OrElse _CategoryIcons.Count <= 0 Then
			' Load image file lists and their byte content:
			Dim imgFiles As New Dictionary(Of String, Byte())
			Try
				Dim fileList As System.Collections.ObjectModel.ReadOnlyCollection(Of String) = My.Computer.FileSystem.GetFiles(imagesDir, FileIO.SearchOption.SearchTopLevelOnly, "*.png")
				For Each imgFile As String In fileList
					' Lowercasing makes lookups case-insensitive; a second file mapping to the
					' same key makes Add throw, and the inner Catch skips that file.
					Dim imgName As String = Path.GetFileNameWithoutExtension(imgFile).ToLower()
					Try
						Using img As System.Drawing.Image = System.Drawing.Image.FromFile(imgFile)
							' Images larger than 32x32 in either dimension are skipped silently.
							If img.Width <= 32 AndAlso img.Height <= 32 Then	' This is the size of the image
								Using ms As New MemoryStream
									' Re-encoding means the cached bytes are always PNG, whatever
									' the file contained.
									img.Save(ms, System.Drawing.Imaging.ImageFormat.Png)
									' The stream must be rewound after Save, or Read would start
									' at the end and copy nothing.
									ms.Seek(0, SeekOrigin.Begin)
									' VB arrays take an upper bound, so a 1200-byte stream gives
									' imgData(1199), which is 1200 elements.
									Dim imgData(CInt(ms.Length - 1)) As Byte
									ms.Read(imgData, 0, imgData.Length)
									imgFiles.Add(imgName, imgData)
								End Using
							End If
						End Using
					Catch ex As Exception
					End Try
				Next imgFile
				' The new dictionary is swapped in only after every file is processed, so readers
				' never see a half-filled cache.
				_CategoryIcons = imgFiles
			Catch ex As Exception
				___BRDebug.AppendException2(ex)
				' Failing to list the directory clears the cache so the next call reloads it.
				_CategoryIcons = Nothing
			End Try
		End If
	End Sub
	''' <summary>
	''' Searches story categories only, flattened with all descendants; returns Nothing when no
	''' reference matches.
	''' </summary>
	Public Function GetCategoryByReference(reference As Integer) As Category Implements INewsDatabase.GetCategoryByReference
		' Create a List so we can search the story categories and their descendants together
		Dim querySet As New List(Of Category)
		' Iterate through Story Categories:
		For Each category As Category In DatabaseSettings.StoryCategories
			' Obtain Self and Descendants and put in array
			querySet.AddRange(category.GetSelfAndDescendants)
		Next
		' Return version that matches reference specified: (Singular)
		Return (From cat As Category In querySet Where cat.Reference = reference).FirstOrDefault
	End Function

	''' <summary>
	''' Depth-first search. categoryOut is left untouched when nothing matches, so callers should
	''' pass it in as Nothing. Sibling subtrees are still searched after a match, so if references
	''' repeat, the last match in depth-first order is kept.
	''' </summary>
	Public Sub FindCategory(ByVal reference As Integer, ByVal category As Category, ByRef categoryOut As Category) Implements INewsDatabase.FindCategory

		If category.Reference = reference Then
			categoryOut = category
			Exit Sub
		End If
		For Each childCategory In category.Categories
			FindCategory(reference, childCategory, categoryOut)
		Next
	End Sub

	''' <summary>
	''' Collects the reference of the category and every descendant, in pre-order.
	''' </summary>
	Private Sub GetDescendantCategories(ByVal category As Category, ByRef outCategories As List(Of Integer))
		outCategories.Add(category.Reference)
		For Each childCategory In category.Categories
			GetDescendantCategories(childCategory, outCategories)
		Next
	End Sub

	''' <summary>
	''' Root categories get the highest root reference plus 100, stepping by a further 100 past any
	''' reserved value. For example, roots 100 and 200 give 300, or 400 if 300 were reserved. A
	''' child gets the highest reference in its whole root subtree plus one: root 300 with children
	''' 301 and 302 gives 303. The result is 0 when the root cannot be found.
	''' </summary>
	Public Function GetNewCategoryReference(ByVal catType As CategoryTypeEnum, ByVal newCategory As Category, rootCategories As List(Of Category)) As Integer Implements INewsDatabase.GetNewCategoryReference

		Dim allCats As New List(Of Integer)
		Dim reference As Integer

		If catType = CategoryTypeEnum.Story Then
			' The cast relies on the enum's underlying type being Integer; these default story
			' keys are then excluded from new root references.
			allCats.AddRange(CType([Enum].GetValues(GetType(DefaultStoryCategoryKeyEnum)), IEnumerable(Of Integer)))
		End If
		' 0 is reserved because a ParentReference of 0 marks a root category.
		If Not allCats.Contains(0) Then allCats.Add(0)

		If newCategory.ParentReference = 0 Then
			' We are looking for a root reference
			reference = (From cat As Category In rootCategories Order By cat.Reference Descending Select catRef = cat.Reference Take 1).FirstOrDefault
			reference += 100
			While allCats.Contains(reference)
				reference += 100
			End While
		Else
			Dim rootCat As Category = GetRootCategory(newCategory, rootCategories)
			If rootCat IsNot Nothing Then
				Dim descendants As New List(Of Integer)
				GetDescendantCategories(rootCat, descendants)
				reference = (From d As Integer In descendants Order By d Descending Take 1).FirstOrDefault
				reference += 1
			End If
		End If

		Return reference
	End Function
	''' <summary>
	''' Climbs from the new category's parent up through ParentReference links until it reaches a
	''' category whose parent is 0. For example, a parent of 302 whose parent is root 300 returns
	''' category 300.
	''' </summary>
	Private Function GetRootCategory(ByVal category As Category, ByVal fromCategories As List(Of Category)) As Category
		Dim rootCategory As Category = Nothing

		Dim searchReference As Integer = category.ParentReference
		Dim resultCat As Category = Nothing
		For Each rootCat In fromCategories
			Do
				FindCategory(searchReference, rootCat, resultCat)
				If resultCat IsNot Nothing Then
					If resultCat.ParentReference = 0 Then
						' Success. We are only interested in the root
						rootCategory = resultCat
						Exit For
					Else
						searchReference = resultCat.ParentReference
					End If
				Else
					' The reference is not in this tree, so the search moves on to the next root
					' category.
					Exit Do
				End If
			Loop
		Next

		Return rootCategory
	End Function

	''' <summary>
	''' Adds the category itself and every descendant to count, which is passed ByRef, so callers
	''' should start it at 0. A root with two children, one of which has a child, gives 4.
	''' </summary>
	Public Function GetCategoryDescendantCount(ByVal cat As Category, ByRef count As Integer) As Integer Implements INewsDatabase.GetCategoryDescendantCount
		' Increment count due to self
		count += 1
		' Loop through children and increment count if they contain children also
		For Each childCat As Category In cat.Categories
			GetCategoryDescendantCount(childCat, count)
		Next
		Return count
	End Function

#End Region

#Region "New Functions"

	''' <summary>
	''' Initialisation routine for a new Story
	''' </summary>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Function GetNewStory() As ObjectResult(Of Story) Implements INewsDatabase.GetNewStory
		' Builds an unsaved story with defaults: a fresh GUID, the reading speed from the loaded
		' settings and an attachment folder under the news file location.
		Dim newStory As New Story()
		With newStory
			.Category = 100	' Unsorted
			' Author is Nothing when no user is logged in.
			.Author = CurrentUser?.Name
			If DatabaseSettings IsNot Nothing Then ' We have a database Loaded
				.WordsPerMinute = _DatabaseSettings.ReadWordsPerMinute
			End If
			.GUID = Guid.NewGuid
			' AttachmentBase stays unset when no MyriadDatabase or file locations are available.
			If MyriadDatabase?.FileLocations IsNot Nothing Then
				.AttachmentBase = Path.Combine(MyriadDatabase.FileLocations.News, "StoryFiles")
			End If

		End With
		Return New ObjectResult(Of Story)(newStory)
	End Function

#End Region

#Region "Events"


	' Support Events:
	Public Event BulletinSaved As BulletinSavedEventHandler Implements INewsDatabase.BulletinSaved
	Public Event ItemDeleted As ItemDeletedEventHandler Implements INewsDatabase.ItemDeleted
	Public Event StoryWritten As StoryWrittenEventHandler Implements INewsDatabase.StoryWritten
	Public Event HouseKeepingStarted As HouseKeepingStartedEventHandler Implements INewsDatabase.HouseKeepingStarted
	Public Event HouseKeepingCategory As HouseKeepingCategoryEventHandler Implements INewsDatabase.HouseKeepingCategory
	Public Event HouseKeepingFinished As HouseKeepingFinishedEventHandler Implements INewsDatabase.HouseKeepingFinished

	
#End Region

#Region "Properties"

	Private _ApplicationType As NewsApplicationTypeEnum

	''' <summary>
	''' Gets or sets the SharedSettings of this NewsDatabase.
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Property SharedSettings As SharedSettings Implements INewsDatabase.SharedSettings
		Get
			Return _SharedSettings
		End Get
		Set(ByVal value As SharedSettings)
			' Assigning to an unset field always notifies, even when the new value is also
			' Nothing; otherwise Equals decides whether anything changed.
			If _SharedSettings Is Nothing OrElse Not _SharedSettings.Equals(value) Then
				_SharedSettings = value
				NotifyPropertyChanged("SharedSettings")
			End If
		End Set
	End Property
	Private _SharedSettings As SharedSettings

	''' <summary>
	''' Gets or sets MyriadDatabaseName.
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Property MyriadDatabaseName As String Implements INewsDatabase.MyriadDatabaseName
		Get
			Return _MyriadDatabaseName
		End Get
		Set(ByVal value As String)
			' String.Equals is ordinal and case-sensitive, so changing only the letter case still
			' raises a notification.
			If _MyriadDatabaseName Is Nothing OrElse Not _MyriadDatabaseName.Equals(value) Then
				_MyriadDatabaseName = value
				NotifyPropertyChanged("MyriadDatabaseName")
			End If
		End Set
	End Property

	''' <summary>
	''' Gets or Sets the DirectoryDatabase
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Property DirectoryDatabase As DirectoryDatabase Implements INewsDatabase.DirectoryDatabase
		Get
			Return _DirectoryDatabase
		End Get
		Set(ByVal value As DirectoryDatabase)
			If _DirectoryDatabase Is Nothing OrElse Not _DirectoryDatabase.Equals(value) Then
				_DirectoryDatabase = value
				NotifyPropertyChanged("DirectoryDatabase")
			End If
		End Set
	End Property
	Private _DirectoryDatabase As DirectoryDatabase

	''' <summary>
	''' Gets or sets the MyriadDatabase of this NewsDatabase.
	''' </summary>
	''' <value></value>
	''' <returns></returns>
	''' <remarks></remarks>
	Public Property MyriadDatabase As MyriadDatabase Implements INewsDatabase.MyriadDatabase
		Get
			Return _MyriadDatabase
		End Get
		Set(ByVal value As MyriadDatabase)
			If _MyriadDatabase Is Nothing OrElse Not _MyriadDatabase.Equals(value) Then
				_MyriadDatabase = value
				NotifyPropertyChanged("MyriadDatabase")
			End If
		End Set
	End Property
	''' <summary>
	''' WithEvents lets the Handles clause below follow whichever instance is assigned, unhooking
	''' the previous one automatically.
	''' </summary>
	Private WithEvents _MyriadDatabase As MyriadDatabase
	
	''' <summary>
	''' Only non-null log items are passed on, and AddEventToDirectoryAsync is called without Await,
	''' so this handler does not wait for it.
	''' </summary>
	Private Sub _MyriadDatabase_LogActionEvent(sender As MyriadDatabase, logItem As EventItem) Handles _MyriadDatabase.LogActionEvent
		If logItem IsNot Nothing Then
			Me.AddEventToDirectoryAsync(logItem)
		End If
	End Sub

	''' <summary>
	''' The setter is private and raises no PropertyChanged.
	''' </summary>
	Public Property CurrentLogin As String
		Get
			Return _CurrentLogin
		End Get
		Private Set(ByVal value As String)
			_CurrentLogin = value
		End Set
	End Property

	''' <summary>
	''' Like CurrentLogin, it is only set inside the class and raises no notification.
	''' </summary>
	Public Property ComputerName As String
		Get
			Return _ComputerName
		End Get
		Private Set(ByVal value As String)
			_ComputerName = value
		End Set
	End Property

	''' <summary>
	''' Most methods here read this property, so it must be set before categories or reading speeds
	''' are needed.
	''' </summary>
	Public Property DatabaseSettings As NewsDatabaseSettings Implements INewsDatabase.DatabaseSettings
		Get
			Return _DatabaseSettings
		End Get
		Set(ByVal value As NewsDatabaseSettings)
			If _DatabaseSettings Is Nothing OrElse Not _DatabaseSettings.Equals(value) Then
				_DatabaseSettings = value
				NotifyPropertyChanged("DatabaseSettings")
			End If
		End Set
	End Property

#End Region


End Class
End Namespace
