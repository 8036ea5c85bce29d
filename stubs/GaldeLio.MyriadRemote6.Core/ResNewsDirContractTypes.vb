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

        Class WriteDirectorySettingsParams
            Public Property LastModifiedDateUtc As Date?
        End Class

        ''' <summary>What the directory history search asks for.</summary>
        Class ReadDirectoryHistoryParams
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
