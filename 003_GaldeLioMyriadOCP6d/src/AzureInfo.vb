' Supplies the Azure vault app id, password and tenant id from environment variables, or from
' built-in defaults when none are set. Only AZURE_VAULT_APPID is probed, in process, then user,
' then machine scope, and the first scope holding it is cached in a shared field. Every getter
' then reads its variable from that one scope. A variable missing there yields its default, and no
' other scope is tried.
Imports GaldeLio.MyriadOCP6d.My.Resources

Public Class AzureInfo


    ''' <summary>
    ''' The real scopes reuse the EnvironmentVariableTarget numbers, so they can be passed straight
    ''' to GetEnvironmentVariable. The negative members mean no scope.
    ''' </summary>
    Public Enum AzureKeySource
        Unknown = -2
        Defaults = -1
        Process = EnvironmentVariableTarget.Process
        UserEnvironment = EnvironmentVariableTarget.User
        MachineEnvironment = EnvironmentVariableTarget.Machine
    End Enum

    Const DEFAULT_AZURE_VAULT_APPID As String = "00000000-0000-0000-0000-000000000000"
    Const DEFAULT_AZURE_VAULT_PASSWORD As String = "YOUR_AZURE_VAULT_PASSWORD"
    Const DEFAULT_AZURE_TENANT_ID As String = "00000000-0000-0000-0000-000000000000"


    ''' <summary>
    ''' Unknown means the scope has not been probed yet. It is never returned by
    ''' LocateAzureKeySource, so after the first probe the cache is reused.
    ''' </summary>
    Private Shared _AzureKeySource As AzureKeySource = AzureKeySource.Unknown
    Friend Shared Function ResolveAzureKeySource(forceCheck As Boolean) As AzureKeySource
        ' Passing forceCheck re-probes the environment and prints the console message again.
        If (_AzureKeySource = AzureKeySource.Unknown) Or forceCheck Then
            _AzureKeySource = LocateAzureKeySource()
        End If
        Return _AzureKeySource
    End Function

    Friend Shared Function LocateAzureKeySource() As AzureKeySource
        If Environment.GetEnvironmentVariable("AZURE_VAULT_APPID", EnvironmentVariableTarget.Process) IsNot Nothing Then
            Console.WriteLine(DatabaseResources.FoundAzureDetailsInProcessEnvironmentVariablesText)
            Console.WriteLine()

            Return AzureKeySource.Process
        ElseIf Environment.GetEnvironmentVariable("AZURE_VAULT_APPID", EnvironmentVariableTarget.User) IsNot Nothing Then
            Console.WriteLine(DatabaseResources.FoundAzureDetailsInUserEnvironmentVariablesText)
            Console.WriteLine()

            Return AzureKeySource.UserEnvironment
        ElseIf Environment.GetEnvironmentVariable("AZURE_VAULT_APPID", EnvironmentVariableTarget.Machine) IsNot Nothing Then
            Console.WriteLine(DatabaseResources.FoundAzureDetailsInMachineEnvironmentVariablesText)
            Console.WriteLine()

            Return AzureKeySource.MachineEnvironment
        Else
            Console.WriteLine(DatabaseResources.UsingDefaultAzureDetailsText)
            Console.WriteLine()
            Return AzureKeySource.Defaults
        End If
    End Function

    Private Shared Function GetEnvVar(varName As String, defaultValue As String) As String
        Dim keySource As AzureKeySource = ResolveAzureKeySource(False)

        ' Only the three real scopes are 0 or above. For example, UserEnvironment (1) reads the
        ' User target, while Defaults (-1) goes straight to the default.
        If keySource >= 0 Then
            Dim v = Environment.GetEnvironmentVariable(varName, keySource)

            If v IsNot Nothing Then
                Return v
            End If
        End If

        Return defaultValue

    End Function

    Friend Shared Function GetVaultAppId() As String
        GetVaultAppId = GetEnvVar("AZURE_VAULT_APPID", DEFAULT_AZURE_VAULT_APPID)
    End Function

    Friend Shared Function GetVaultPassword() As String
        GetVaultPassword = GetEnvVar("AZURE_VAULT_PASSWORD", DEFAULT_AZURE_VAULT_PASSWORD)
    End Function


    Friend Shared Function GetVaultTenantId() As String
        GetVaultTenantId = GetEnvVar("AZURE_TENANT_ID", DEFAULT_AZURE_TENANT_ID)
    End Function

End Class
