Imports GaldeLio.MyriadDatabaseCore6.AzureMethods
Imports GaldeLio.MyriadRemote6.Core.RemoteLogging

''' <summary>
''' The remote edit server's settings as they are kept in Azure (JSON): the debug settings every
''' Azure-hosted program shares, plus the server's logging level and cache size.
''' </summary>
Public Class AzResSettings
  Inherits AzureAppSettingsBase

  Public Property LoggingLevel As LoggingLevelEnum = LoggingLevelEnum.Normal
  Public Property MaxCacheSizeBytes As Long

End Class
