' Stand-in for the maker's GaldeLio.MyriadDatabaseCore6 library (not served by any registry): the
' Web API pieces that part 004 (the auto-importer) uses: the API-key check on its actions and the
' status it answers Application/GetStatus with. The key check does its plain work for real: a
' request whose X-API-Key header holds one of the keys given to it is signed in. A program that has
' given it no key asks callers for none: parts 003 and 004 give none, and part 005's hub calls to
' their Web APIs carry none (as part 005 adds a location's key only when the location has one).
Imports System.Security.Principal
Imports System.Threading
Imports System.Web.Http.Filters
Imports GaldeLio.Common6

Namespace GaldeLio.MyriadDatabaseCore6.Connections

    <AttributeUsage(AttributeTargets.Class Or AttributeTargets.Method, AllowMultiple:=False)>
    Partial Public Class AuthorizeByApiKeyAttribute
        Inherits Attribute
        Implements IAuthenticationFilter

        Public Const ApiKeyHeaderName As String = "X-API-Key"

        ''' <summary>Keys that may call the actions that only read.</summary>
        Public Shared ReadOnly Property ReadAuthorizationApiKeys As New List(Of String)
        ''' <summary>Keys that may call every action.</summary>
        Public Shared ReadOnly Property WriteAuthorizationApiKeys As New List(Of String)

        ''' <summary>True when the action changes something, so only a write key will do.</summary>
        Public Property NeedsWritePermission As Boolean

        Public ReadOnly Property AllowMultiple As Boolean Implements IFilter.AllowMultiple
            Get
                Return False
            End Get
        End Property

        ''' <summary>True when the key may call an action that needs (or does not need) write permission, or when no key has been given.</summary>
        Public Shared Function IsKeyAllowed(apiKey As String, needsWritePermission As Boolean) As Boolean
            If WriteAuthorizationApiKeys.Count = 0 AndAlso ReadAuthorizationApiKeys.Count = 0 Then Return True
            If String.IsNullOrEmpty(apiKey) Then Return False
            SyncLock WriteAuthorizationApiKeys
                If WriteAuthorizationApiKeys.Contains(apiKey) Then Return True
            End SyncLock
            If needsWritePermission Then Return False
            SyncLock ReadAuthorizationApiKeys
                Return ReadAuthorizationApiKeys.Contains(apiKey)
            End SyncLock
        End Function

        ''' <summary>Signs the request in when its X-API-Key header holds an allowed key (or none is needed); [Authorize] turns the rest away.</summary>
        Public Function AuthenticateAsync(context As HttpAuthenticationContext, cancellationToken As CancellationToken) As Task Implements IAuthenticationFilter.AuthenticateAsync
            Dim values As IEnumerable(Of String) = Nothing
            context.Request.Headers.TryGetValues(ApiKeyHeaderName, values)
            If IsKeyAllowed(values?.FirstOrDefault(), NeedsWritePermission) Then
                context.Principal = New GenericPrincipal(New GenericIdentity("ApiKey", ApiKeyHeaderName), {If(NeedsWritePermission, "Write", "Read")})
            End If
            Return Task.CompletedTask
        End Function

        Public Function ChallengeAsync(context As HttpAuthenticationChallengeContext, cancellationToken As CancellationToken) As Task Implements IAuthenticationFilter.ChallengeAsync
            Return Task.CompletedTask
        End Function

    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.ImporterGroups

    ''' <summary>The auto-importer's status: the program's and each importer group's. Plain data.</summary>
    Partial Public Class AutoImporterApplicationStatus
        Inherits ApplicationStatusBase

        Public Property ApplicationStartTimeUtc As Date
        Public Property Groups As New List(Of AutoImporterGroupStatus)

        Public Sub New()
        End Sub

        Public Sub New(failMessage As String, ex As Exception)
            MyBase.New(failMessage, ex)
        End Sub

        Partial Public Class AutoImporterGroupStatus

            Public Property GroupName As String
            Public Property Reference As Integer
            Public Property Status As ImporterGroups.ImporterGroup.StatusEnum
            Public Property TimeToNextCheck As String
            Public Property LastImportedMediaId As Integer
            Public Property LastCheckedDateUtc As Date
            Public Property LastImportDateUtc As Object
            Public Property IsEnabled As Boolean
            Public Property Progress As Integer
            Public Property CheckingInProgress As Boolean

        End Class

    End Class

End Namespace
