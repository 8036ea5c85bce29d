' Holds one monitor profile's settings and saves them to MonitorSettings.xml in that profile's
' local files directory. The settings are connection settings for playout, a primary and a
' secondary RES, and the management service, plus whether audio monitoring is on and its settings.
' LoadProfile must run before SaveProfile, because LoadProfile sets the file path that SaveProfile
' writes to; until then SaveProfile returns False. Loading writes into the existing connection
' objects and replaces the audio monitor settings through its property. Saving rewrites only the
' elements this class owns and keeps any others already in the file. Property setters raise
' PropertyChanged only when the new value differs, so bound displays refresh.
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutMonitor6.Connections
Imports System.ComponentModel
Imports System.IO
Imports GaldeLio.AudioMonitorCore6
Imports GaldeLio.Localisation

Namespace Monitor
  Public Class Settings
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Set by LoadProfile, which turns a null or empty name into "Profile1".
    ''' </summary>
    Public ProfileName As String = "Profile1"
    ''' <summary>
    ''' Stays empty until LoadProfile reaches its file-path step, and SaveProfile will not write
    ''' while it is empty.
    ''' </summary>
    Private _SettingsFileName As String = ""

    'Settings elements
    Private _PlayoutConnectionSettings As New ApplicationConnectionSettings With {.ApplicationType = ApplicationTypeEnum.Playout}
    Private _ResConnectionSettings As New ApplicationConnectionSettings With {.ApplicationType = ApplicationTypeEnum.RES}
    Private _SecondaryResConnectionSettings As New ApplicationConnectionSettings With {.ApplicationType = ApplicationTypeEnum.RES}
    Private _ManagementServiceConnectionSettings As New ApplicationConnectionSettings With {.ApplicationType = ApplicationTypeEnum.ManagementService}
    ''' <summary>
    ''' Starts as True, but LoadProfile sets it to False when the audioMonitorSettings element has
    ''' no parsable isEnabled attribute.
    ''' </summary>
    Private _IsAudioMonitorEnabled As Boolean = True
    Private _AudioMonitorSettings As New AudioMonitorSettings With {.DefaultCaption = "Myriad"}

    Public Sub New()

    End Sub

    ''' <summary>
    ''' PropertyChangedEvent is used for Binding so the displays update automatically when the setting changes.
    ''' Typical Notify property:
    '''         Public Property MyProperty As PropertyType
    '''             Get
    '''                 Return _MyProperty
    '''             End Get
    '''             Set(value As PropertyType)
    '''                 If _MyProperty <> value
    '''                     _MyProperty = value
    '''                     NotifyPropertyChanged("MyProperty")
    '''                 End If
    '''             End Set
    '''         End Property
    ''' 
    ''' </summary>
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <param name="propName">Name of the Property that changed</param>
    Protected Friend Sub NotifyPropertyChanged(propName As String)
      ' Raised on every call, so callers must check for a real change first, as the property
      ' setters below do.
      RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))

    End Sub

    Public Function GetSettingsFilename() As String
      Return _SettingsFileName
    End Function

    ''' <summary>
    ''' Loads the settings into this class based on the profileName
    ''' </summary>
    ''' <param name="profileName">Name of the profile being loaded</param>
    ''' <param name="silentMode">Is the MediaEngine currently in Silent Mode?</param>
    ''' <returns></returns>
    Public Function LoadProfile(profileName As String, silentMode As Boolean) As Boolean
      'Setup file location
      Dim Method = "ProfileName:" & profileName
      ' Returns True only when MonitorSettings.xml exists and parses. It returns False when the
      ' directory cannot be created, when the file cannot be read, or when there is no file yet;
      ' in that last case the path is still set, so a following SaveProfile creates the file.
      ___BRDebug.EnterMethod(Method)

      'If the profile name is blank, assume Default
      If String.IsNullOrEmpty(profileName) OrElse profileName = "" Then profileName = "Profile1"
      Me.ProfileName = profileName

      ' The directory is derived from the profile name, so each profile resolves to its own
      ' settings location.
      Dim basePath = MediaEngCoreShared.GetMyriadLocalFilesDirectory(profileName, MediaEngCoreShared.MyriadVersionEnum.v6)
      Try
        If Directory.Exists(basePath) = False Then
          Method = "Creating " & basePath
          ___BRDebug.Append(Method, DebugMode.Verbose, DebugIndent.None)
          Directory.CreateDirectory(basePath)
        End If
      Catch ex As Exception
        ' If the directory cannot be created, _SettingsFileName is cleared so SaveProfile does not
        ' write to a previously loaded profile's file.
        _SettingsFileName = ""
        ___BRDebug.ReportError(String.Format(Localisation.My.Resources.GeneralResources.CreatingTheFileLocationValueErrorText, basePath), ex, silentMode)
        ___BRDebug.ExitMethod()
        Return False
      End Try

      ' Set before the existence check, so a missing or unreadable file still leaves SaveProfile a
      ' target path.
      _SettingsFileName = Path.Combine(basePath, "MonitorSettings.xml")
      If File.Exists(_SettingsFileName) Then
        Dim xmlDoc As XDocument
        Try
          ' FileShare.ReadWrite Or FileShare.Delete lets the read succeed while another process
          ' has the file open for writing or deletion.
          Using FileStream = File.Open(_SettingsFileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete)
            xmlDoc = XDocument.Load(FileStream)
          End Using
        Catch ex As Exception
          ___BRDebug.ReportError(String.Format(Localisation.My.Resources.GeneralResources.ReadingSettingsFromFilenameErrorText, _SettingsFileName), ex, silentMode)
          ___BRDebug.ExitMethod()
          Return False
        End Try
        If xmlDoc IsNot Nothing Then
          For i = 0 To 3
            ' Index i pairs each connection object with its XML element. This order must match the
            ' element names in SaveProfile: playout, remoteEditServer, secondaryRemoteEditServer,
            ' managementService.
            Dim connection As ApplicationConnectionSettings = {PlayoutConnectionSettings, ResConnectionSettings, SecondaryResConnectionSettings, ManagementServiceConnectionSettings}(i)
            Dim xe As XElement = {xmlDoc.Root.Elements("playout").FirstOrDefault,
                                  xmlDoc.Root.Elements("remoteEditServer").FirstOrDefault,
                                  xmlDoc.Root.Elements("secondaryRemoteEditServer").FirstOrDefault,
                                  xmlDoc.Root.Elements("managementService").FirstOrDefault}(i)

            ' A missing element leaves that connection unchanged. Values go into the object the
            ' property already holds, so none of the four connection properties raises
            ' PropertyChanged here. A missing isEnabled reads as True, and a missing key or
            ' network name reads as empty.
            If xe IsNot Nothing Then
              connection.IsEnabled = XmlFn.ReadXmlValue(Of Boolean)(xe, "isEnabled", True)
              ' The applicationType from the file replaces the type set when the field was
              ' created. Without one, playout reads as PlayoutDaemon, as a first run sets it, and
              ' the others keep their current type.
              connection.ApplicationType = XmlFn.ReadXmlValue(Of ApplicationTypeEnum)(xe, "applicationType", If(i = 0, ApplicationTypeEnum.PlayoutDaemon, connection.ApplicationType))
              connection.XApiKey = XmlFn.ReadXmlValue(xe, "xApiKey", "")
              connection.NetworkName = XmlFn.ReadXmlValue(xe, "networkName", "")
            End If
          Next i

          'Audio Monitor
          Dim xmlAudioMon = xmlDoc.Root.Elements("audioMonitorSettings").FirstOrDefault
          If xmlAudioMon IsNot Nothing Then
            ' The property is passed ByRef and TryParse writes False when it fails. So an absent
            ' attribute (Value is Nothing) or text such as "yes" turns audio monitoring off, while
            ' "true" or "True" turns it on.
            Boolean.TryParse(xmlAudioMon.Attribute("isEnabled")?.Value, IsAudioMonitorEnabled)

            ' The first child node of audioMonitorSettings fills a new AudioMonitorSettings. That
            ' object then goes through the property setter, so listeners are notified if it
            ' differs.
            Dim AudioMonitorSettings As New AudioMonitorSettings
            AudioMonitorSettings.SetXml((xmlAudioMon?.FirstNode))
            Me.AudioMonitorSettings = AudioMonitorSettings
          End If

          Dim result = True
          ___BRDebug.ExitMethod("result:" & result.ToString)
          Return result
        End If
      End If
      ' Reached when the settings file does not exist; a read or parse failure has already
      ' returned.
      ___BRDebug.ExitMethod("no settings found")
      Return False
    End Function

    ''' <summary>
    ''' Saves the currently loaded profile settings to a file
    ''' </summary>
    ''' <returns></returns>
    Public Function SaveProfile() As Boolean
      'Setup file location
      ___BRDebug.EnterMethod()
      ' Empty when LoadProfile has not run or could not create the profile directory.
      If _SettingsFileName = "" Then
        ___BRDebug.ExitMethod()
        Return False
      End If

      Dim xmlDoc As XDocument = Nothing
      ' Starting from the existing document keeps its root and any other elements as they are;
      ' only the elements rewritten below change.
      If File.Exists(_SettingsFileName) Then
        'Read existing file to retain the details we are not editing this time
        Try
          Using FileStream = File.Open(_SettingsFileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete)
            xmlDoc = XDocument.Load(FileStream)
          End Using
        Catch ex As Exception
          'Do nothing - we will create a new blank document
        End Try
      End If

      ' A read failure falls back to a new document, so this save overwrites the unreadable file
      ' with only this class's settings.
      If xmlDoc Is Nothing Then
        'Either the doc didn't exist or we failed to read it - create a blank one
        xmlDoc = New XDocument
        xmlDoc.Add(New XElement("monitorSettings", ""))
      End If

      Dim settings As XElement = xmlDoc.Root

      For i = 0 To 3
        Dim connection As ApplicationConnectionSettings = {PlayoutConnectionSettings, ResConnectionSettings, SecondaryResConnectionSettings, ManagementServiceConnectionSettings}(i)
        Dim element = {"playout", "remoteEditServer", "secondaryRemoteEditServer", "managementService"}(i)

        Dim xe = XmlFn.GetOrCreateElement(settings, element)
        ' RemoveAll drops the element's old children and attributes, so stale values don't mix
        ' with the four written next.
        xe.RemoveAll()
        With connection
          xe.Add(XmlFn.ToXElement(.IsEnabled, "isEnabled"))
          xe.Add(XmlFn.ToXElement(DirectCast(.ApplicationType, [Enum]), "applicationType"))
          xe.Add(XmlFn.ToXElement(.XApiKey, "xApiKey"))
          xe.Add(XmlFn.ToXElement(.NetworkName, "networkName"))
        End With
      Next i

      ' Uses the same clear-and-rewrite step. The enabled flag goes in an attribute and the
      ' settings XML becomes the single child node, which is what LoadProfile reads back through
      ' FirstNode.
      Dim AMX = XmlFn.GetOrCreateElement(settings, "audioMonitorSettings")
      AMX.RemoveAll()
      AMX.SetAttributeValue("isEnabled", IsAudioMonitorEnabled)
      AMX.Add(AudioMonitorSettings.GetXml(True))

      Try
        ' Saving the root element writes the whole document to the path. Errors here are reported
        ' with silentMode False, while LoadProfile passes on its caller's flag.
        settings.Save(_SettingsFileName)
      Catch ex As Exception
        ___BRDebug.ReportError(String.Format(Localisation.My.Resources.GeneralResources.SavingSettingsToFilenameErrorText, _SettingsFileName), ex, False)
        ___BRDebug.ExitMethod("Failed")
        Return False
      End Try
      ___BRDebug.ExitMethod()
      Return True
    End Function


    Public Property PlayoutConnectionSettings As ApplicationConnectionSettings
      Get
        Return _PlayoutConnectionSettings
      End Get
      Set(value As ApplicationConnectionSettings)
        ' Replaces and notifies when the current value is Nothing or not Equal to the new one. An
        ' Equal value, including the same instance, raises nothing.
        If _PlayoutConnectionSettings Is Nothing OrElse _PlayoutConnectionSettings.Equals(value) = False Then
          _PlayoutConnectionSettings = value
          Me.NotifyPropertyChanged("PlayoutConnectionSettings")
        End If
      End Set
    End Property

    Public Property ResConnectionSettings As ApplicationConnectionSettings
      Get
        Return _ResConnectionSettings
      End Get
      Set(value As ApplicationConnectionSettings)
        If _ResConnectionSettings Is Nothing OrElse _ResConnectionSettings.Equals(value) = False Then
          _ResConnectionSettings = value
          Me.NotifyPropertyChanged("ResConnectionSettings")
        End If
      End Set
    End Property

    Public Property SecondaryResConnectionSettings As ApplicationConnectionSettings
      Get
        Return _SecondaryResConnectionSettings
      End Get
      Set(value As ApplicationConnectionSettings)
        If _SecondaryResConnectionSettings Is Nothing OrElse _SecondaryResConnectionSettings.Equals(value) = False Then
          _SecondaryResConnectionSettings = value
          Me.NotifyPropertyChanged("SecondaryResConnectionSettings")
        End If
      End Set
    End Property

    Public Property ManagementServiceConnectionSettings As ApplicationConnectionSettings
      Get
        Return _ManagementServiceConnectionSettings
      End Get
      Set(value As ApplicationConnectionSettings)
        If _ManagementServiceConnectionSettings Is Nothing OrElse _ManagementServiceConnectionSettings.Equals(value) = False Then
          _ManagementServiceConnectionSettings = value
          Me.NotifyPropertyChanged("ManagementServiceConnectionSettings")
        End If
      End Set
    End Property


    Public Property IsAudioMonitorEnabled As Boolean
      Get
        Return _IsAudioMonitorEnabled
      End Get
      Set(value As Boolean)
        ' Assigning the current value raises no event.
        If Me._IsAudioMonitorEnabled.Equals(value) = False Then
          Me._IsAudioMonitorEnabled = value
          Me.NotifyPropertyChanged("IsAudioMonitorEnabled")
        End If
      End Set
    End Property

    Public Property AudioMonitorSettings As AudioMonitorSettings
      Get
        Return _AudioMonitorSettings
      End Get
      Set(value As AudioMonitorSettings)
        ' Uses the same guard as the connection properties; LoadProfile replaces the audio monitor
        ' settings through here.
        If _AudioMonitorSettings Is Nothing OrElse Me._AudioMonitorSettings.Equals(value) = False Then
          _AudioMonitorSettings = value
          NotifyPropertyChanged("AudioMonitorSettings")
        End If
      End Set
    End Property


    Public Shared ReadOnly SharedHkcuRegistryKey As String = "SOFTWARE\GaldeLio\Profiles\(Shared)\Myriad v6\Monitor"

  End Class
End Namespace
