' Declares AzAutoImporterSettings as an AzureAppSettingsBase subclass that adds no members.
Imports GaldeLio.MyriadDatabaseCore6.AzureMethods

Public Class AzAutoImporterSettings
  Inherits AzureAppSettingsBase


End Class
