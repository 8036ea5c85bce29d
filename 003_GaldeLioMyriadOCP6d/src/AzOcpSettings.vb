' Extends the shared Azure app settings base with a list of station ids.
Imports GaldeLio.MyriadDatabaseCore6.AzureMethods

Public Class AzOcpSettings
    Inherits AzureAppSettingsBase

    Public Property StationIDs As List(Of Integer)
End Class
