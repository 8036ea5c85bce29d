' Works out the reference for a new child story category. It takes the largest reference among
' categories with the same parent, or the table's largest when that parent has none, then adds
' one. Exceptions are recorded with AppendException and rethrown.
#Region "Imports"

Imports System.Threading.Tasks
Imports GaldeLio.Common6
Imports GaldeLio.Common6.FileLocationItem
Imports GaldeLio.MyriadDatabaseCore6.News.Database
Imports System.Data.SqlClient
Imports GaldeLio.MyriadDatabaseCore6.News.Rundowns

#End Region

Namespace Database
Partial Public Class NewsDatabase

	Public Async Function GetNextChildStoryCategoryReference(category As Category, silentMode As Boolean) As Task(Of Integer) Implements MyriadDatabaseCore6.News.Database.INewsDatabase.GetNextChildStoryCategoryReference

		Using dtMain As New DebugTimer()

			Try

				Using con = Await FileLocations.SqlConnectionSettings.GetDatabaseConnectionAsync(DatabaseName, silentMode)

					' Example: siblings 12 and 15 give 16; no siblings with a table maximum of 40
					' gives 41; an empty table gives 2.
					Const scriptBase As String = "SELECT ISNULL((SELECT MAX([Reference]) FROM [StoryCategories] WHERE [ParentReference] = @ParentRef), " &
												  "(SELECT ISNULL(MAX([Reference]),1) FROM [StoryCategories]))"

					Using sc As New SqlCommand(scriptBase, con)
						sc.Parameters.AddWithValue("@ParentRef", category.ParentReference)

						Dim nextRef = Await sc.ExecuteScalarRetryAsync

						Return CInt(Val(nextRef) + 1)
					End Using

				End Using

			Catch ex As Exception
				AppendException(ex)
				Throw
			End Try

		End Using

	End Function

End Class
End Namespace
