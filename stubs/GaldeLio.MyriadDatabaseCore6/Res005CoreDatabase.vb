' Stand-in for the maker's GaldeLio.MyriadDatabaseCore6 library (not served by any registry): the
' database members part 005's start path and hub core call. SQL Server cannot be reached here:
' credentials and stations written through them are kept in memory for the database's name and read
' back; a station's active attribute types are those its media items carry; what nothing wrote reads
' as empty; history lines and bulk-change marks are only noted.
Imports System.Collections.Concurrent
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6.Credentials
Imports GaldeLio.MyriadDatabaseCore6.MyriadTasks

Namespace GaldeLio.MyriadDatabaseCore6.Credentials

    ''' <summary>A database's stored credentials, kept in memory by reference.</summary>
    Public Class CredentialsStorage

        Private ReadOnly _Items As New ConcurrentDictionary(Of Integer, Credential)
        Private _LastReference As Integer

        Public Function ReadDatabaseCredentialsAsync(credentialType As CredentialTypeEnum, includeSecrets As Boolean) As Task(Of ObjectResult(Of List(Of CredentialInfo)))
            Return Task.FromResult(New ObjectResult(Of List(Of CredentialInfo))(Select_(Function(c) c.StationId = 0 AndAlso c.CredentialType = credentialType, includeSecrets)))
        End Function

        Public Function ReadStationCredentialsAsync(stationId As Integer, credentialType As CredentialTypeEnum, includeSecrets As Boolean) As Task(Of ObjectResult(Of List(Of CredentialInfo)))
            Return Task.FromResult(New ObjectResult(Of List(Of CredentialInfo))(Select_(Function(c) c.StationId = stationId AndAlso c.CredentialType = credentialType, includeSecrets)))
        End Function

        Public Function ReadCredentialInfoAsync(reference As Integer) As Task(Of ObjectResult(Of CredentialInfo))
            Dim found = Select_(Function(c) c.Reference = reference, False).FirstOrDefault
            Return Task.FromResult(New ObjectResult(Of CredentialInfo)(found))
        End Function

        ''' <summary>Writes the credential (a new one when its reference is 0) and answers its reference.</summary>
        Public Function WriteCredentialAsync(credential As Credential) As Task(Of IntegerResult)
            If credential Is Nothing Then Return Task.FromResult(New IntegerResult(0, "No credential", Nothing))
            If credential.Reference <= 0 Then credential.Reference = Threading.Interlocked.Increment(_LastReference)
            _Items(credential.Reference) = credential
            Return Task.FromResult(New IntegerResult(credential.Reference))
        End Function

        Public Function DeleteCredentialAsync(reference As Integer) As Task(Of BooleanResult)
            Dim removed As Credential = Nothing
            Return Task.FromResult(New BooleanResult(_Items.TryRemove(reference, removed)))
        End Function

        Private Function Select_(test As Func(Of Credential, Boolean), includeSecrets As Boolean) As List(Of CredentialInfo)
            Return _Items.Values.Where(test).OrderBy(Function(c) c.Reference).Select(Function(c) New CredentialInfo With {
                .Reference = c.Reference, .StationId = c.StationId, .CredentialType = c.CredentialType, .Name = c.Name,
                .UserName = c.UserName, .Secret = If(includeSecrets, c.Secret, "")}).ToList
        End Function

    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6

    Partial Public Class MyriadDatabase

        ''' <summary>The database's stored credentials (those of every instance opened on its name).</summary>
        Public ReadOnly Property CredentialsStorage As CredentialsStorage
            Get
                Return StationData.Credentials
            End Get
        End Property

        ''' <summary>The database's task storage (tasks are kept in memory, see MyriadTaskStorage).</summary>
        Public ReadOnly Property Tasks As New MyriadTaskStorage With {.MyriadDatabase = Me}

        Public Sub New(fileLocations As SharedSettings.FileLocationsClass, databaseName As String, user As MyriadUser, silentMode As Boolean)
            Me.New(Nothing, fileLocations, Nothing)
            _DatabaseName = If(databaseName, "")
            CurrentUser = user
        End Sub

        ''' <summary>Opens the database this instance was made for (the session is only noted).</summary>
        Public Function OpenDatabaseAsync(sessionId As String) As Task(Of Boolean)
            Return OpenDatabaseAsync(DatabaseName, ConnectionString, Nothing)
        End Function

        ''' <summary>No SQL Server is here: a connection object stands for the in-memory database.</summary>
        Public Function GetNewDbConnection() As Data.SqlClient.SqlConnection
            Return New Data.SqlClient.SqlConnection(ConnectionString)
        End Function

        Public Function CreateStationAsync(params As CreateStationParams, progress As Object) As Task(Of BooleanResult)
            Dim info = params?.StationInfo
            If info Is Nothing OrElse info.StationId <= 0 Then Return Task.FromResult(New BooleanResult(False, "No station given"))
            Return Task.FromResult(New BooleanResult(StationData.Stations.TryAdd(info.StationId, info)))
        End Function

        Public Function DeleteStationAsync(stationId As Integer) As Task(Of BooleanResult)
            Dim removed As StationInfo = Nothing
            Return Task.FromResult(New BooleanResult(StationData.Stations.TryRemove(stationId, removed)))
        End Function

        ''' <summary>The action is written to the debug log (no history table is here).</summary>
        Public Sub LogActionToHistory(area As SecurityLogging.AppAreaIdsEnum, eventId As SecurityLogging.EventIdsEnum, text As String, Optional detail As String = "", Optional silentMode As Boolean = True)
            Debug.WriteLine($"History {area}/{eventId}: {text} {detail}")
        End Sub

        ''' <summary>The station's attributes written to this database (none until some are).</summary>
        Public Function ReadStationAttributes(stationId As Integer, itemType As Integer, attributeType As Integer, silentMode As Boolean) As List(Of StationAttribute)
            Return ReadStoredStationAttributes(stationId, itemType, attributeType)
        End Function

        Public Function ReadStationAttributesAsync(stationId As Integer, itemType As Integer, attributeType As Integer, silentMode As Boolean) As Task(Of List(Of StationAttribute))
            Return Task.FromResult(ReadStationAttributes(stationId, itemType, attributeType, silentMode))
        End Function

        ''' <summary>The attribute types the station's items carry.</summary>
        Public Function ReadActiveStationAttributesAsync(stationId As Integer, silentMode As Boolean) As Task(Of List(Of MyriadDatabaseBase.AttributeType))
            Return Task.FromResult(Media.ItemsWithStationAttributes(stationId).SelectMany(Function(i) i.ItemAttributes.Where(Function(a) a.StationId = stationId).Select(Function(a) a.AttributeType)).
                Distinct.OrderBy(Function(t) t).Select(Function(t) New MyriadDatabaseBase.AttributeType With {.AttributeType = CType(t, AttributeTypeInfo.AttributesTypeEnum)}).ToList)
        End Function

        ''' <summary>What a new station is created with.</summary>
        Partial Public Class CreateStationParams
            Public Property StationInfo As StationInfo
        End Class

    End Class

    Partial Public Class MyriadDatabaseBase


        Partial Public Class DatabaseSettingsClass
            Public Sub SetLastReplicationConnectDate(dateUtc As Date)
                LastReplicationConnectUtc = dateUtc
            End Sub
        End Class

        Partial Public Class MediaSettings
            Public Property PermanentlyProcessMediaDuringImport As Boolean
        End Class

    End Class

    Partial Public Class SecurityLogging
        Public Enum AppAreaIdsEnum
            Unknown = 0
            DatabaseGeneralSettings = 1
            DatabaseSettings = DatabaseGeneralSettings
            RemoteEditing = 2
            PlayoutLogEditor
        End Enum

        Public Enum EventIdsEnum
            Unknown = 0
            AccessToModifySettingsRightNow = 1
        End Enum
    End Class

    Partial Public Class MyriadUser
        Public Property LoginDisableMFA As Boolean
        Public Property LoginCanChangePassword As Boolean = True
        Public Property UseADAccountName As Boolean
        Public Property AuthenticatedViaMethods As Integer
    End Class

End Namespace
