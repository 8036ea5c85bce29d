' Supplies the Azure vault app id, password and tenant id. The first lookup picks one environment
' scope by checking where AZURE_VAULT_APPID exists, caches that choice in a shared field and
' reports it on the console. Each getter then reads its own variable from that scope, or returns a
' built-in default.
Imports GaldeLio.MyriadAutoImporter6d.My.Resources.DatabaseResources

Public Class AzureInfo
    Private Const DEFAULT_AZURE_VAULT_APPID As String = "00000000-0000-0000-0000-000000000000"
    Private Const DEFAULT_AZURE_VAULT_PASSWORD As String = "YOUR_AZURE_VAULT_PASSWORD"
    Private Const DEFAULT_AZURE_TENANT_ID As String = "00000000-0000-0000-0000-000000000000"

    ''' <summary>
    ''' The non-negative members have the same numbers as EnvironmentVariableTarget (Process 0, User
    ''' 1, Machine 2), so GetEnvVar can pass one straight to Environment.GetEnvironmentVariable.
    ''' </summary>
    Public Enum AzureKeySource
        Unknown = -2
        Defaults = -1
        Process = 0
        UserEnvironment = 1
        MachineEnvironment = 2
    End Enum

    Private Shared _AzureKeySource As AzureKeySource = AzureKeySource.Unknown

    Friend Shared Function ResolveAzureKeySource(forceCheck As Boolean) As AzureKeySource
        ' A forced check rescans and overwrites the cached scope, which changes where later getter
        ' calls read from.
        If _AzureKeySource = AzureKeySource.Unknown Or forceCheck Then
            _AzureKeySource = LocateAzureKeySource()
        End If
        Return _AzureKeySource
    End Function

    ''' <summary>
    ''' Only AZURE_VAULT_APPID decides the scope. It checks process, then user, then machine, and
    ''' the first hit wins.
    ''' </summary>
    Friend Shared Function LocateAzureKeySource() As AzureKeySource
        If Environment.GetEnvironmentVariable("AZURE_VAULT_APPID", EnvironmentVariableTarget.Process) IsNot Nothing Then
            Console.WriteLine(FoundAzureDetailsInProcessEnvironmentVariablesText)
            Console.WriteLine()
            Return AzureKeySource.Process
        End If

        If Environment.GetEnvironmentVariable("AZURE_VAULT_APPID", EnvironmentVariableTarget.User) IsNot Nothing Then
            Console.WriteLine(FoundAzureDetailsInUserEnvironmentVariablesText)
            Console.WriteLine()
            Return AzureKeySource.UserEnvironment
        End If

        If Environment.GetEnvironmentVariable("AZURE_VAULT_APPID", EnvironmentVariableTarget.Machine) IsNot Nothing Then
            Console.WriteLine(FoundAzureDetailsInMachineEnvironmentVariablesText)
            Console.WriteLine()
            Return AzureKeySource.MachineEnvironment
        End If

        Console.WriteLine(UsingDefaultAzureDetailsText)
        Console.WriteLine()
        Return AzureKeySource.Defaults
    End Function

    Private Shared Function GetEnvVar(varName As String, defaultValue As String) As String
        Dim src As AzureKeySource = ResolveAzureKeySource(False)
        ' Other variables are read only from the scope where the app id was found. Example: the
        ' app id is set for the user and the password only for the machine. The user lookup
        ' returns Nothing, so the password default comes back.
        If src >= 0 Then
            Dim v As String = Environment.GetEnvironmentVariable(varName, src)
            If v IsNot Nothing Then Return v
        End If
        Return defaultValue
    End Function

    Friend Shared Function GetVaultAppId() As String
        Return GetEnvVar("AZURE_VAULT_APPID", DEFAULT_AZURE_VAULT_APPID)
    End Function

    Friend Shared Function GetVaultPassword() As String
        Return GetEnvVar("AZURE_VAULT_PASSWORD", DEFAULT_AZURE_VAULT_PASSWORD)
    End Function

    Friend Shared Function GetVaultTenantId() As String
        Return GetEnvVar("AZURE_TENANT_ID", DEFAULT_AZURE_TENANT_ID)
    End Function

End Class
