' Stand-in for the maker's GaldeLio.Common6 library (not served by any registry): the SQL Server
' database look-ups that part 004 (the auto-importer) makes when it picks its database. No SQL
' Server runs here: a named database opens (empty), and the server lists no databases.
Imports System.Threading

Namespace GaldeLio.Common6

    Partial Public Class DatabaseDescription

        Public Enum DatabaseTypeEnum
            Unknown
            MyriadPlayout6
            MyriadDatabase
            News
            MyriadNews
            MyriadMediaEngineContent
            MyriadDb
            MyriadRemote
        End Enum

        Public Property DBName As String = ""
        Public Property DatabaseType As DatabaseTypeEnum

    End Class

    Partial Public Class Databases

        ''' <summary>True for any named database: opening succeeds here, and an unknown one opens empty.</summary>
        Public Shared Function CheckDatabaseExistsAsync(connectionString As String, databaseName As String, Optional silentMode As Boolean = False) As Task(Of Boolean)
            Return Task.FromResult(Not String.IsNullOrWhiteSpace(databaseName))
        End Function

        ''' <summary>The databases of that type on the server: none, since nothing here has written one.</summary>
        Public Shared Function ReadAllDatabaseDescriptionsAsync(connectionString As String, databaseType As DatabaseDescription.DatabaseTypeEnum,
                                                                cancellationToken As CancellationToken, Optional timeoutSeconds As Integer = 2,
                                                                Optional silentMode As Boolean = False) As Task(Of List(Of DatabaseDescription))
            Return Task.FromResult(New List(Of DatabaseDescription))
        End Function

    End Class

End Namespace
