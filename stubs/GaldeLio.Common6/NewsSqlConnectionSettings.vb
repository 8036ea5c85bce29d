' Stand-in for the maker's GaldeLio.Common6 library (not served by any registry): opening a
' connection to a named database on the configured SQL Server, as part 009 (the news library) does.
Imports System.Data.SqlClient

Namespace GaldeLio.Common6

    Partial Public Class SqlConnectionSettings

        ''' <summary>An open connection to the named database on this connection string's server.</summary>
        Public Async Function GetDatabaseConnectionAsync(databaseName As String, Optional silentMode As Boolean = False) As Task(Of SqlConnection)
            Dim conn As New SqlConnection(BuildConnectionString(databaseName))
            Await conn.OpenAsync()
            Return conn
        End Function

        Public Function GetDatabaseConnection(databaseName As String, Optional silentMode As Boolean = False) As SqlConnection
            Dim conn As New SqlConnection(BuildConnectionString(databaseName))
            conn.Open()
            Return conn
        End Function

        Private Function BuildConnectionString(databaseName As String) As String
            Dim builder As New SqlConnectionStringBuilder(If(ConnectionString, ""))
            If Not String.IsNullOrEmpty(databaseName) Then builder.InitialCatalog = databaseName
            Return builder.ConnectionString
        End Function

    End Class

End Namespace
