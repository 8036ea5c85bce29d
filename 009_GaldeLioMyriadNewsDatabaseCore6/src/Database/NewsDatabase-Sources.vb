' Writes the enabled flag of each given news source back to the Sources table as one batch of
' UPDATE statements sent over one connection, logging entry, exit and any error.
Option Explicit On
Option Strict On

Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Text
Imports GaldeLio.Common6.DatabaseMethods
Imports GaldeLio.MyriadDatabaseCore6.News.Database
Imports GaldeLio.MyriadNewsDatabaseCore6.Sources
Imports CompressionMode = System.IO.Compression.CompressionMode


Namespace Database
Partial Public Class NewsDatabase

#Region " Sources "

    ''' <summary>Updates the <see cref="NewsSource.IsEnabled"/> setting.</summary>
    Public Async Function SaveSourcesEnabledAsync(sources As IEnumerable(Of NewsSource)) As Task Implements INewsDatabase.SaveSourcesEnabledAsync
        DebugEnterMethod()
        Try
            ' An empty collection returns before any connection is opened.
            If sources?.Count = 0 Then Exit Function
            Using cn As SqlConnection = Await GetNewDbConnectionAsync()
                Dim sb As New StringBuilder
                For Each source In sources
                    ' CInt turns True into -1 and False into 0; each source adds one UPDATE keyed
                    ' on its Reference, so two sources give a two-statement batch.
                    sb.AppendLine($"UPDATE [Sources] SET [IsEnabled] = {CInt(source.IsEnabled)} WHERE [Reference] = {source.Reference};")
                Next
                Using cmd As New SqlCommand(sb.ToString, cn)
                    Await ExecuteNonQueryRetryAsync(cmd, 5, 250)
                End Using
            End Using
        Catch ex As Exception
            ' Errors are logged and then passed on to the caller.
            DebugAppendException(ex)
            ' Throw without an argument keeps the original stack trace, and the Finally block
            ' records the exit on both paths.
            Throw
        Finally
            DebugExitMethod()
        End Try
    End Function

#End Region

End Class
End Namespace
