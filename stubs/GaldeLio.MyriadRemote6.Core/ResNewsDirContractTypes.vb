' Stand-in for the maker's GaldeLio.MyriadPlayoutCore6 library (not served by any registry): the
' parameter and answer types nested in the directory contract that part 005's hub implements.
' Plain data.
Imports GaldeLio.Common6

Namespace GaldeLio.MyriadPlayoutCore6.Connections.RES

    Partial Public Interface IDirectorySr

        ''' <summary>The last-modified date a list write records once it is written.</summary>
        Class WritePropertiesParams
            Public Property LastModifiedDateUtc As Date?
        End Class

        ''' <summary>Whether a directory settings write also writes the sign-in provider (multi-factor) settings.</summary>
        Class WriteDirectorySettingsParams
            Public Property WriteAuthProviderSettings As Boolean
        End Class

        ''' <summary>What the directory history search asks for.</summary>
        Class ReadDirectoryHistoryParams
            Public Property ApplicationAreaId As Integer
            Public Property EventId As Integer
            Public Property StartDateTimeUtc As Date?
            Public Property EndDateTimeUtc As Date?
            Public Property ContactReference As Integer
            Public Property LocationName As String
            Public Property StationName As String
            Public Property Notes As String
            Public Property NotesIsWholeWord As Boolean
            Public Property EventType As Directory6.EventTypeFilterEnum
            Public Property AffectedHourUtc As Date?
            Public Property ItemReference As String
            Public Property SuccessType As Directory6.DirectoryEventStatusEnum?
        End Class

        ''' <summary>How many user accounts the subscription allows and how many are enabled.</summary>
        Class DirectoryUserCounts
            Public Property MaximumNumberOfUserAccounts As Integer
            Public Property NumberCurrentlyEnabledUserAccounts As Integer
        End Class

        ''' <summary>A software account's creation: its secret key, or why it failed.</summary>
        Class CreateAccountResult
            Inherits BooleanResult

            Public Property SecretKey As String = ""

            Public Sub New(secretKey As String)
                MyBase.New(True)
                Me.SecretKey = secretKey
            End Sub

            Public Sub New(Optional sErrorDescription As String = "", Optional ex As Exception = Nothing)
                MyBase.New(False, sErrorDescription, ex)
            End Sub

            Public Sub New(ex As Exception)
                MyBase.New(ex)
            End Sub
        End Class

    End Interface

End Namespace
