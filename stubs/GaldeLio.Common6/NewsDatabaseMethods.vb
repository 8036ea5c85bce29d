' Stand-in for the maker's GaldeLio.Common6 library (not served by any registry): the SQL Server
' helpers that part 009 (the news library) calls (reading columns with defaults, commands retried
' on transient failures, settings rows, database descriptions and versions, transaction scopes),
' plus small general helpers. They do their plain work with System.Data.SqlClient; no SQL Server
' runs here, so only the ones that need no server run in tests.
Imports System.Data
Imports System.Data.Common
Imports System.Data.SqlClient
Imports System.Runtime.CompilerServices
Imports System.Text.RegularExpressions
Imports System.Transactions

Namespace GaldeLio.Common6

    Partial Public Module DatabaseMethods

        <Flags>
        Public Enum CheckSQLDbOptionsFlags
            None = 0
            ReadCommittedSnapshot = 1
            Broker = 2
            All = 3
        End Enum

#Region "Reading columns"
        ''' <summary>The column's value as T, or defaultValue when the column is missing, null or not convertible.</summary>
        <Extension>
        Public Function SafeItem(Of T)(record As IDataRecord, name As String, Optional defaultValue As T = Nothing) As T
            Try
                Dim ordinal = record.GetOrdinal(name)
                If record.IsDBNull(ordinal) Then Return defaultValue
                Return ConvertValue(record.GetValue(ordinal), defaultValue)
            Catch ex As IndexOutOfRangeException
                Return defaultValue
            End Try
        End Function

        ''' <summary>The column's value, or defaultValue (Nothing when not given) when missing or null.</summary>
        <Extension>
        Public Function SafeItem(record As IDataRecord, name As String, Optional defaultValue As Object = Nothing) As Object
            Return SafeItem(Of Object)(record, name, defaultValue)
        End Function

        <Extension>
        Public Function SafeItem(row As DataRow, name As String, Optional defaultValue As Object = Nothing) As Object
            Return SafeItem(Of Object)(row, name, defaultValue)
        End Function

        <Extension>
        Public Function SafeItem(Of T)(row As DataRow, name As String, Optional defaultValue As T = Nothing) As T
            If row Is Nothing OrElse Not row.Table.Columns.Contains(name) OrElse row.IsNull(name) Then Return defaultValue
            Return ConvertValue(row(name), defaultValue)
        End Function

        Private Function ConvertValue(Of T)(value As Object, defaultValue As T) As T
            If TypeOf value Is T Then Return DirectCast(value, T)
            Try
                Dim target = If(Nullable.GetUnderlyingType(GetType(T)), GetType(T))
                If target Is GetType(Object) Then Return CType(value, T)
                If target.IsEnum Then Return CType([Enum].ToObject(target, value), T)
                If target Is GetType(Guid) Then Return CType(CObj(Guid.Parse(value.ToString)), T)
                Return CType(Convert.ChangeType(value, target, Globalization.CultureInfo.InvariantCulture), T)
            Catch ex As Exception When TypeOf ex Is InvalidCastException OrElse TypeOf ex Is FormatException OrElse TypeOf ex Is OverflowException OrElse TypeOf ex Is ArgumentException
                Return defaultValue
            End Try
        End Function
#End Region

#Region "Commands retried on transient failures"
        <Extension>
        Public Async Function ExecuteReaderRetryAsync(cmd As SqlCommand, Optional retries As Integer = 5, Optional delayMs As Integer = 250) As Task(Of SqlDataReader)
            Return Await RetryAsync(Function() cmd.ExecuteReaderAsync(), retries, delayMs)
        End Function

        <Extension>
        Public Async Function ExecuteNonQueryRetryAsync(cmd As SqlCommand, Optional retries As Integer = 5, Optional delayMs As Integer = 250) As Task(Of Integer)
            Return Await RetryAsync(Function() cmd.ExecuteNonQueryAsync(), retries, delayMs)
        End Function

        <Extension>
        Public Async Function ExecuteScalarRetryAsync(cmd As SqlCommand, Optional retries As Integer = 5, Optional delayMs As Integer = 250) As Task(Of Object)
            Return Await RetryAsync(Function() cmd.ExecuteScalarAsync(), retries, delayMs)
        End Function

        ''' <summary>Runs the action, trying again after delayMs on a SqlException (deadlock, timeout), up to retries times.</summary>
        Private Async Function RetryAsync(Of T)(action As Func(Of Task(Of T)), retries As Integer, delayMs As Integer) As Task(Of T)
            Dim attempt As Integer = 0
            Do
                Try
                    Return Await action()
                Catch ex As SqlException When attempt < retries
                    attempt += 1
                End Try
                Await Task.Delay(delayMs)
            Loop
        End Function

        ''' <summary>A scope that flows across awaits, with the isolation level given.</summary>
        Public Function CreateTransactionScope(isolationLevel As Transactions.IsolationLevel) As TransactionScope
            Return New TransactionScope(TransactionScopeOption.Required,
                                        New TransactionOptions With {.IsolationLevel = isolationLevel, .Timeout = TransactionManager.DefaultTimeout},
                                        TransactionScopeAsyncFlowOption.Enabled)
        End Function

        Public Sub ResetIsolationLevel(conn As SqlConnection)
            Using cmd As New SqlCommand("SET TRANSACTION ISOLATION LEVEL READ COMMITTED", conn)
                cmd.ExecuteNonQuery()
            End Using
        End Sub

        ''' <summary>Runs a script batch by batch (batches split at GO lines).</summary>
        Public Async Function ExecuteSqlScriptAsync(conn As SqlConnection, script As String, timeoutSeconds As Integer) As Task(Of BooleanResult)
            Try
                For Each batch In Regex.Split(script, "^\s*GO\s*$", RegexOptions.Multiline Or RegexOptions.IgnoreCase)
                    If String.IsNullOrWhiteSpace(batch) Then Continue For
                    Using cmd As New SqlCommand(batch, conn) With {.CommandTimeout = timeoutSeconds}
                        Await cmd.ExecuteNonQueryAsync()
                    End Using
                Next
                Return New BooleanResult(True)
            Catch ex As SqlException
                Return New BooleanResult(False, ex)
            End Try
        End Function
#End Region

#Region "Connection strings and database options"
        ''' <summary>The connection string without a database name, ending with ";" so that "Initial Catalog=..." can follow.</summary>
        Public Function SanitiseConnectionString(connectionString As String) As String
            Dim builder As New SqlConnectionStringBuilder(If(connectionString, ""))
            builder.Remove("Initial Catalog")
            Dim text = builder.ConnectionString
            If text.Length > 0 AndAlso Not text.EndsWith(";") Then text &= ";"
            Return text
        End Function

        ''' <summary>Here the options are taken as set (the server makes the real check when it is used).</summary>
        Public Function CheckSQLDatabaseOptions(conn As SqlConnection, databaseName As String, flags As CheckSQLDbOptionsFlags, silentMode As Boolean) As Boolean
            Return conn IsNot Nothing
        End Function

        ''' <summary>True when the client may request query notifications (SqlDependency).</summary>
        Public Function CanRequestNotifications() As Boolean
            Try
                Call New SqlClientPermission(Security.Permissions.PermissionState.Unrestricted).Demand()
                Return True
            Catch ex As Security.SecurityException
                Return False
            End Try
        End Function
#End Region

#Region "Settings rows"
        ''' <summary>The text in valueColumn of the row whose [Item] is itemName, or defaultValue.</summary>
        Public Function ReadSettingFromDataTable(dataTable As DataTable, itemName As String, defaultValue As String, Optional valueColumn As String = "StringValue") As String
            Dim row = FindSettingRow(dataTable, itemName)
            If row Is Nothing OrElse row.IsNull(valueColumn) Then Return defaultValue
            Return row(valueColumn).ToString
        End Function

        Public Function ReadSettingFromDataTable(Of T As Structure)(dataTable As DataTable, itemName As String, defaultValue As T, Optional valueColumn As String = "StringValue") As T
            Dim text = ReadSettingFromDataTable(dataTable, itemName, CStr(Nothing), valueColumn)
            If text Is Nothing Then Return defaultValue
            If GetType(T).IsEnum Then
                Try
                    Return CType([Enum].Parse(GetType(T), text, True), T)
                Catch ex As ArgumentException
                    Return defaultValue
                End Try
            End If
            Return ConvertValue(text, defaultValue)
        End Function

        Public Function ReadNumericSettingFromDataTable(dataTable As DataTable, itemName As String, defaultValue As Double, Optional valueColumn As String = "NumericValue") As Double
            Dim row = FindSettingRow(dataTable, itemName)
            If row Is Nothing OrElse row.IsNull(valueColumn) Then Return defaultValue
            Return ConvertValue(row(valueColumn), defaultValue)
        End Function

        Private Function FindSettingRow(dataTable As DataTable, itemName As String) As DataRow
            If dataTable Is Nothing OrElse Not dataTable.Columns.Contains("Item") Then Return Nothing
            Return dataTable.Rows.Cast(Of DataRow).FirstOrDefault(Function(r) String.Equals(r("Item").ToString, itemName, StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>The [Value] of the [SettingsV5] row named settingName, or defaultValue.</summary>
        Public Function ReadSettingFromDatabase(conn As SqlConnection, settingName As String, defaultValue As String, silentMode As Boolean) As String
            Using cmd As New SqlCommand("SELECT [Value] FROM [SettingsV5] WHERE [Item]=@settingName", conn)
                cmd.Parameters.AddWithValue("@settingName", settingName)
                Dim value = cmd.ExecuteScalar()
                Return If(value Is Nothing OrElse IsDBNull(value), defaultValue, value.ToString)
            End Using
        End Function

        ''' <summary>
        ''' Writes a setting row of a legacy (v4) database's [Settings] table ([Item], [Value]); a
        ''' value equal to the default removes the row.
        ''' </summary>
        Public Function WriteSettingToDatabase(conn As SqlConnection, settingName As String, value As Object, defaultValue As Object, silentMode As Boolean) As Boolean
            Try
                Dim text = If(value Is Nothing, "", Convert.ToString(value, Globalization.CultureInfo.InvariantCulture))
                Dim defaultText = If(defaultValue Is Nothing, "", Convert.ToString(defaultValue, Globalization.CultureInfo.InvariantCulture))
                If text = defaultText Then
                    Using cmd As New SqlCommand("DELETE FROM [Settings] WHERE [Item]=@item", conn)
                        cmd.Parameters.AddWithValue("@item", settingName)
                        cmd.ExecuteNonQuery()
                    End Using
                    Return True
                End If
                Using cmd As New SqlCommand("UPDATE [Settings] SET [Value]=@value WHERE [Item]=@item", conn)
                    cmd.Parameters.AddWithValue("@item", settingName)
                    cmd.Parameters.AddWithValue("@value", text)
                    If cmd.ExecuteNonQuery() = 0 Then
                        Using ins As New SqlCommand("INSERT INTO [Settings] ([Item],[Value]) VALUES (@item,@value)", conn)
                            ins.Parameters.AddWithValue("@item", settingName)
                            ins.Parameters.AddWithValue("@value", text)
                            ins.ExecuteNonQuery()
                        End Using
                    End If
                End Using
                Return True
            Catch ex As SqlException
                ___BRDebug.ReportError(ex.Message, ex, silentMode)
                Return False
            End Try
        End Function
#End Region

#Region "Database description rows"
        Public Sub SetDatabaseVersion(conn As SqlConnection, databaseType As DatabaseDescription.DatabaseTypeEnum, subType As Integer, version As Double, silentMode As Boolean)
            Using cmd As New SqlCommand("UPDATE [DescriptionV5] SET [Version]=@version WHERE [Type]=@type AND [SubType]=@subType", conn)
                cmd.Parameters.AddWithValue("@version", version)
                cmd.Parameters.AddWithValue("@type", CInt(databaseType))
                cmd.Parameters.AddWithValue("@subType", subType)
                cmd.ExecuteNonQuery()
            End Using
        End Sub

        Public Async Function SetDatabaseLastAccessedAsync(connectionString As String, subType As Integer, dateUtc As Date, version As Double, silentMode As Boolean) As Task(Of Boolean)
            Try
                Using conn As New SqlConnection(connectionString)
                    Await conn.OpenAsync()
                    Using cmd As New SqlCommand("UPDATE [DescriptionV5] SET [LastAccessedDateUtc]=@date, [LastAccessedSoftware]=@software WHERE [SubType]=@subType", conn)
                        cmd.Parameters.AddWithValue("@date", dateUtc)
                        cmd.Parameters.AddWithValue("@software", $"{___BRGeneral.GetApplicationTitle()} {version.ToString(Globalization.CultureInfo.InvariantCulture)}")
                        cmd.Parameters.AddWithValue("@subType", subType)
                        Await cmd.ExecuteNonQueryAsync()
                    End Using
                End Using
                Return True
            Catch ex As SqlException
                ___BRDebug.ReportError(ex.Message, ex, silentMode)
                Return False
            End Try
        End Function
#End Region

    End Module

    Partial Public Class DatabaseDescription
        Public Property DBConnect As String = ""
        Public Property DatabaseSubType As Integer
        Public Property Version As Double
        Public Property Description As String = ""
    End Class

    Partial Public Class Databases

        ''' <summary>True when the database answers (its description table is read by the caller).</summary>
        Public Shared Function ValidateDatabase(conn As SqlConnection, databaseType As DatabaseDescription.DatabaseTypeEnum, silentMode As Boolean) As Boolean
            Return conn IsNot Nothing AndAlso conn.State = ConnectionState.Open
        End Function

        ''' <summary>The rows of [DescriptionV5], all of them or those of one type.</summary>
        Public Shared Function ReadDatabaseDescriptions(conn As SqlConnection, databaseType As DatabaseDescription.DatabaseTypeEnum?, silentMode As Boolean) As List(Of DatabaseDescription)
            Dim list As New List(Of DatabaseDescription)
            Using cmd As New SqlCommand("SELECT [Type],[SubType],[Description],[Version] FROM [DescriptionV5]", conn)
                Using reader = cmd.ExecuteReader()
                    While reader.Read()
                        Dim d As New DatabaseDescription With {
                            .DBName = conn.Database,
                            .DBConnect = conn.ConnectionString,
                            .DatabaseType = CType(reader.SafeItem(Of Integer)("Type", 0), DatabaseDescription.DatabaseTypeEnum),
                            .DatabaseSubType = reader.SafeItem(Of Integer)("SubType", 0),
                            .Description = reader.SafeItem(Of String)("Description", ""),
                            .Version = reader.SafeItem(Of Double)("Version", 0)}
                        If Not databaseType.HasValue OrElse d.DatabaseType = databaseType.Value Then list.Add(d)
                    End While
                End Using
            End Using
            Return list
        End Function

        Public Shared Function ReadDatabaseDescriptionsAsync(conn As SqlConnection, databaseType As DatabaseDescription.DatabaseTypeEnum?, silentMode As Boolean) As Task(Of List(Of DatabaseDescription))
            Return Task.FromResult(ReadDatabaseDescriptions(conn, databaseType, silentMode))
        End Function

    End Class

    ''' <summary>
    ''' Holds an update lock on a database's [DescriptionV5] row while its schema is upgraded, so
    ''' two programs do not upgrade at once.
    ''' </summary>
    Public Class DatabaseDescriptionRowLocker
        Implements IDisposable

        Private ReadOnly _conn As SqlConnection
        Private ReadOnly _transaction As SqlTransaction

        Public Sub New(connectionString As String, databaseType As DatabaseDescription.DatabaseTypeEnum, Optional timeoutSeconds As Integer = 30)
            _conn = New SqlConnection(connectionString)
            _conn.Open()
            _transaction = _conn.BeginTransaction()
            Using cmd As New SqlCommand("SELECT [Version] FROM [DescriptionV5] WITH (UPDLOCK, ROWLOCK) WHERE [Type]=@type", _conn, _transaction) With {.CommandTimeout = timeoutSeconds}
                cmd.Parameters.AddWithValue("@type", CInt(databaseType))
                cmd.ExecuteScalar()
            End Using
        End Sub

        ''' <summary>Success when the row can be locked at once (no other program holds it).</summary>
        Public Shared Function TestWriteAccessToDescriptionRow(connectionString As String, databaseType As DatabaseDescription.DatabaseTypeEnum) As BooleanResult
            Try
                Using New DatabaseDescriptionRowLocker(connectionString, databaseType, 5)
                End Using
                Return New BooleanResult(True)
            Catch ex As SqlException
                Return New BooleanResult(False, ex)
            End Try
        End Function

        ''' <summary>Commits the version change made under the lock (the lock is released too).</summary>
        Public Sub CommitVersionChange()
            _transaction?.Commit()
            _committed = True
        End Sub

        Private _committed As Boolean

        Public Sub Dispose() Implements IDisposable.Dispose
            If Not _committed Then _transaction?.Commit()
            _conn?.Dispose()
        End Sub

    End Class

    Partial Public Module ModGeneral


        ''' <summary>The first length characters (all of a shorter text; "" for Nothing).</summary>
        Public Function StringLeft(text As String, length As Integer) As String
            If text Is Nothing Then Return ""
            Return If(text.Length <= length, text, text.Substring(0, length))
        End Function

        ''' <summary>The text with characters that are not allowed in file names replaced by "_".</summary>
        Public Function SanitiseString(text As String) As String
            If text Is Nothing Then Return ""
            Dim invalid = IO.Path.GetInvalidFileNameChars()
            Return New String(text.Select(Function(c) If(invalid.Contains(c), "_"c, c)).ToArray)
        End Function

        ''' <summary>True for a collection (or text) holding at least one item.</summary>
        <Runtime.CompilerServices.Extension>
        Public Function HasItems(items As IEnumerable) As Boolean
            If items Is Nothing Then Return False
            Return items.GetEnumerator().MoveNext()
        End Function

        ''' <summary>value limited to the range low..high.</summary>
        Public Function ToRange(value As Double, low As Double, high As Double) As Double
            Return Math.Min(Math.Max(value, low), high)
        End Function




    End Module

    Partial Public Module ___BRGeneral

        Public Function GetTempFilename(extension As String) As String
            If String.IsNullOrEmpty(extension) Then extension = ".tmp"
            If Not extension.StartsWith(".") Then extension = "." & extension
            Return IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid.ToString("N") & extension)
        End Function

        ''' <summary>The file name with characters that are not allowed replaced by "_".</summary>
        Public Function SanitiseFilename(fileName As String, Optional replacement As String = "_") As String
            Dim invalid = IO.Path.GetInvalidFileNameChars()
            Return String.Concat(If(fileName, "").Select(Function(c) If(invalid.Contains(c), replacement, c.ToString)))
        End Function

        Public Function GetApplicationProductName() As String
            Return If(Reflection.Assembly.GetEntryAssembly()?.GetName().Name, "")
        End Function

        Public Function GetApplicationVersionString() As String
            Return If(Reflection.Assembly.GetEntryAssembly()?.GetName().Version?.ToString(), "")
        End Function

    End Module

    Partial Public Module GeneralEx

        Public Sub DFSDelete(path As String)
            Try
                If IO.File.Exists(path) Then IO.File.Delete(path)
            Catch ex As Exception When TypeOf ex Is IO.IOException OrElse TypeOf ex Is UnauthorizedAccessException
                ___BRDebug.ReportError(ex.Message, ex, True)
            End Try
        End Sub

    End Module

End Namespace
