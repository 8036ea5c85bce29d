Imports GaldeLio.MyriadAutoImporter6d
Imports GaldeLio.Common6.Updates
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6

Imports System.IO
Imports System.ComponentModel
Imports Newtonsoft.Json
Imports System.Xml
Imports System.Xml.Linq

Namespace Global.GaldeLio.MyriadPlayout6.Tools

    ''' <summary>
    ''' Defines the globally settings for the Tools (mainly xxx6.exe)
    ''' </summary>
    Public Class ToolsSharedSettings
        Implements INotifyPropertyChanged

        ''' <summary>
        ''' The profile group key for shared settings
        ''' </summary>
        Public Shared ReadOnly SharedHkcuRegistryKey As String = "SOFTWARE\GaldeLio\Profiles\(Shared)\Myriad v6\Tools"

        ' This defines an instance that can be accessed across the app.
        Public Shared ReadOnly Current As New ToolsSharedSettings

        ''' <summary>
        ''' These defaults hold until LoadProfile reads a stored profile.
        ''' </summary>
        Public Sub New()
            ' init updates settings
            Updates.Settings.IsEnabled = True
            Updates.Settings.CheckFrequency = CheckFrequencyEnum.Daily
        End Sub

        ''' <summary>
        ''' Gets the settings filename for this instance
        ''' </summary>
        ''' <returns>The last known settings filename, or blank if the LoadProfile has not been run</returns>
        Public Function GetSettingsFilename() As String
            ' Blank until LoadProfile has got past creating the profile folder.
            Return _SettingsFileName
        End Function

        ''' <summary>
        ''' Loads a settings profile. Replace this with the function that loads your profile values from your application folders or registry.
        ''' </summary>
        ''' <param name="profileName">The name of the profile</param>
        ''' <returns>True if successful</returns>
        Public Function LoadProfile(profileName As String, silentMode As Boolean) As Boolean
            Dim methodName As String = "ProfileName:" & profileName
            Call ___BRDebug.EnterMethod(methodName)

            ' A null or empty name falls back to "Profile1", matching the ProfileName default.
            If String.IsNullOrEmpty(profileName) OrElse profileName = "" Then
                profileName = "Profile1" ' support loading settings without a profile specified.
            End If
            Me.ProfileName = profileName
            ' setup the file settings (in the profile sub folder)
            Dim appDataFolder As String = MediaEngCoreShared.GetMyriadLocalFilesDirectory(profileName, MyriadMediaEngineCore6.MediaEngCoreShared.MyriadVersionEnum.Version6)
            Try
                ' The folder is created even when no settings file exists yet, so a later
                ' SaveProfile has somewhere to write.
                If Not Directory.Exists(appDataFolder) Then
                    methodName = "Creating " & appDataFolder
                    Call ___BRDebug.Append(methodName, DebugMode.Details)
                    Call Directory.CreateDirectory(appDataFolder)
                End If
            Catch ex As Exception
                Call ___BRDebug.ReportError(String.Format(Localisation.My.Resources.GeneralResources.CreatingTheFileLocationValueErrorText, appDataFolder), ex, silentMode)
                Call ___BRDebug.ExitMethod()
                Return False
            End Try

            _SettingsFileName = Path.Combine(appDataFolder, "ToolsSharedSettings.xml")
            ' When the file is missing, the method returns False but the filename is already set,
            ' so SaveProfile can still create the file.
            If File.Exists(_SettingsFileName) Then
                Dim pathDoc As XDocument
                ' if file already exist then use that.
                Try
                    ' Sharing ReadWrite and Delete lets the read succeed while another tool holds
                    ' the file open for writing or removal.
                    Using fstream As FileStream = File.Open(_SettingsFileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete)
                        ' recreate a stream while open.
                        pathDoc = XDocument.Load(fstream)
                    End Using
                Catch ex As Exception
                    Call ___BRDebug.ReportError(String.Format(Localisation.My.Resources.GeneralResources.ReadingSettingsFromFilenameErrorText, _SettingsFileName), ex, silentMode)
                    Call ___BRDebug.ExitMethod()
                    Return False
                End Try

                If pathDoc IsNot Nothing Then

                    ' Load the updates settings.
                    Dim updateSettings As String = XmlFn.ReadSettingFromXml(pathDoc, "./updates/settings")
                    ' Any non-empty string compares greater than "", and a missing value compares
                    ' as "", so only absent or blank settings fall through to the defaults.
                    If updateSettings > "" Then
                        ' The flag is set before parsing, so JSON that fails to deserialize still
                        ' counts as configured and leaves the current settings in place.
                        Me.Updates.IsSettingsConfigured = True
                        Try
                            Me.Updates.Settings = JsonConvert.DeserializeObject(Of UpdatesSettings)(updateSettings)
                        Catch ex As Exception
                            ' use the default settings
                        End Try
                    Else
                        ' With no stored settings, updates go back to enabled and daily, the same
                        ' defaults the constructor sets.
                        Me.Updates.Settings.IsEnabled = True
                        Me.Updates.Settings.CheckFrequency = CheckFrequencyEnum.Daily
                    End If

                    Dim result As Boolean = True
                    methodName = "result:" & result.ToString
                    Call ___BRDebug.ExitMethod(methodName)
                    Return result

                End If

            End If

            methodName = "no settings found"
            Call ___BRDebug.ExitMethod(methodName)
            Return False
        End Function

        ''' <summary>
        ''' Saves a settings profile. Replace this with the function that saves your profile.
        ''' </summary>
        ''' <returns>true if successful</returns>
        Public Function SaveProfile() As Boolean
            Call ___BRDebug.EnterMethod()
            ' The filename is set only by LoadProfile once the profile folder exists, so saving
            ' before that writes nothing.
            If _SettingsFileName = "" Then
                Call ___BRDebug.ExitMethod()
                Return False
            End If

            ' existing settings.
            Dim pathDoc As XDocument = Nothing
            Dim root As XElement

            ' if file already exist then load it. otherwise create a new document.
            If File.Exists(_SettingsFileName) Then
                Try
                    Using fstream As FileStream = File.Open(_SettingsFileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete)
                        ' recreate a stream while open.
                        pathDoc = XDocument.Load(fstream)
                    End Using
                Catch ex As Exception
                End Try
            End If

            ' A missing or unparseable file is replaced by a fresh document, so any content of an
            ' unreadable file is lost on save.
            If pathDoc Is Nothing Then
                pathDoc = New XDocument
                pathDoc.Add(<sharedSettings></sharedSettings>)
            End If

            root = pathDoc.Root

            If Me.Updates IsNot Nothing Then
                ' Save the updates settings - move into shared settings
                Dim updatesElement As XElement = XmlFn.GetOrCreateElement(root, XName.Get("updates"))
                ' Clearing the element first keeps exactly one settings child, however many
                ' earlier saves wrote.
                updatesElement.RemoveAll()
                ' IgnoreAndPopulate leaves out properties that equal their default, so the stored
                ' JSON holds only changed values.
                updatesElement.Add(XmlFn.ToXElementCData(JsonConvert.SerializeObject(Me.Updates.Settings, New JsonSerializerSettings With {.DefaultValueHandling = DefaultValueHandling.IgnoreAndPopulate}), XName.Get("settings")))
            End If

            Try
                root.Save(_SettingsFileName)
                Me.Updates.IsSettingsConfigured = True
                Call ___BRDebug.ExitMethod()
                Return True
            Catch ex As Exception
                Call ___BRDebug.ReportError(String.Format(Localisation.My.Resources.GeneralResources.SavingSettingsToFilenameErrorText, _SettingsFileName), ex)
                Call ___BRDebug.ExitMethod("Failed")
                Return False
            End Try
        End Function

#Region "Properties"

        Public ProfileName As String = "Profile1"
        Private _SettingsFileName As String = ""

        Public ReadOnly Property Updates As New MyriadUpdateSettings

#End Region

#Region "Events"

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Protected Friend Sub NotifyPropertyChanged(propName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
        End Sub

#End Region

    End Class

End Namespace
