Imports GaldeLio.Common6
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.IO
Imports System.Reflection
Imports GaldeLio.Common6.DatabaseMethods
Imports GaldeLio.Common6.StringConversion

Namespace LegacyMyriad4

''' <summary>
''' Class providing a service for interacting with a myriad news database.
''' </summary>
Partial Public Class MyriadNewsDatabase4

	''' <summary>
	''' Handler for the event raised when a story is saved; the argument wraps the saved news item.
	''' </summary>
	Public Delegate Sub StoryWrittenEventHandler(sender As Object, e As GaldeLio.MyriadDatabaseCore6.UnitaryEventArgs(Of GaldeLio.MyriadDatabaseCore6.News.NewsItemBase))

	Public Async Function ReadNewsLocationNames() As Task(Of ObjectResult(Of List(Of String))) Implements News.Database.INewsDatabase.ReadNewsLocationNames

		Dim outValue As New List(Of String)
		Try

			Using connection = Await GetNewDbConnectionAsync(), getComputerNames = New SqlCommand("SELECT DISTINCT [ComputerName] AS Location FROM [EditHistory] ORDER BY [ComputerName]", connection)

				Using newsReader = Await getComputerNames.ExecuteReaderRetryAsync(5, 250)

					Do While Await newsReader.ReadAsync()
						outValue.Add(newsReader.SafeItem("Location", Nothing))
					Loop

				End Using

			End Using

			Return New ObjectResult(Of List(Of String))(outValue)

		Catch ex As Exception
			' Failures come back inside the result rather than being thrown, so callers must check
			' the result.
			Return New ObjectResult(Of List(Of String))(ex)
		End Try

	End Function


	''' <summary>
	''' Copies the news related icons for categories to a specified directory.
	''' </summary>
	''' <param name="destFolder">The folder to copy the icons to.</param>
	Public Shared Async Function CopyNewsCategoryIconsTo(destFolder As String) As Task

		Try

			'List of icons to copy
			Dim iconNames As New List(Of String) From {"cd.png", "clipboard.png", "clipboardclock.png", "download.png", "filing.png", "irn.png", "page.png", "rss.png", "sky.png", "twitter.png", "waveform.png"}

			'Naming convention for the stream
			Const resFilePrefix = "GaldeLio.MyriadRemote6.Server."

			If Not Directory.Exists(destFolder) Then
				Try
					Directory.CreateDirectory(destFolder)
				Catch ex As Exception
					' If the folder cannot be created, nothing is copied and the caller sees no
					' error.
					Return
				End Try
			End If

			'Loop through each desired icon
			For Each iconName In iconNames

				'Identify the steam
				Dim iconResPath = resFilePrefix & iconName
				Using resFileStream = Assembly.GetExecutingAssembly().GetManifestResourceStream(iconResPath)

					' Icons not embedded under the prefixed resource name are skipped.
					If resFileStream Is Nothing Then
						Continue For
					End If

					Try

						'Copy to file
						Dim iconFile = Path.Combine(destFolder, iconName)
						If CheckFileExists(iconFile) Then
							Continue For
						End If

						' CreateNew fails if the file appeared after the check above, so an
						' existing icon is never overwritten; that IOException is caught and the
						' icon is skipped.
						Using file = New FileStream(iconFile, FileMode.CreateNew, FileAccess.Write)
							Await resFileStream.CopyToAsync(file)
						End Using
					Catch ex As IOException

					Catch ex As Exception

					End Try

				End Using
			Next

		Catch ex As Exception

		End Try

	End Function

End Class
End Namespace
