' Loads and saves the news-capture settings for one profile as an XML file in that profile's
' local-files directory, and exposes them as bindable properties. LoadProfile must run first,
' because it works out and stores the file path that SaveProfile writes to, creating the directory
' if needed. Setters that hold real settings go through NotifyEditedPropertyChanged, so changing
' one sets IsEdited, and LoadProfile clears that flag after reading. SaveProfile reloads the
' existing document so that root elements it does not manage survive, then rewrites its own
' sections and saves.
Imports System.ComponentModel
Imports System.IO

Imports GaldeLio.MyriadMediaEngineCore6

Namespace Capture
Public Class CaptureSettings
  Implements INotifyPropertyChanged

#Region "Constants"
  Public Shared ReadOnly SharedHkcuRegistryKey As String = "SOFTWARE\GaldeLio\Profiles\(Shared)\Myriad v5\NewsCapture"
#End Region

  ' A copy of the profile name that was used when the settings were loaded.
  Public ProfileName As String = "Profile1"

  Private _SettingsFileName As String = ""

  ''' <summary>
  ''' Returns True only when the settings file exists and can be parsed. A missing file returns
  ''' False but still leaves the path stored. Directory or read errors are reported through
  ''' ___BRDebug.ReportError with silentMode passed on, and then False is returned.
  ''' </summary>
  Public Function LoadProfile(profileName As String, silentMode As Boolean) As Boolean
    Const cFunctionName As String = NameOf(LoadProfile)
    ___BRDebug.EnterMethod("ProfileName:" + profileName)

    ' A blank or whitespace name falls back to Profile1, and ProfileName keeps that normalised
    ' name.
    If String.IsNullOrWhiteSpace(profileName) Then
      profileName = "Profile1"
    End If
    Me.ProfileName = profileName

    ' Get the LocalFiles location (whether it exists or not)
    Dim MyriadLocalFilesDirectory As String = MediaEngCoreShared.GetMyriadLocalFilesDirectory(profileName, MediaEngCoreShared.MyriadVersionEnum.v6)

    ' Create directory if it does not exist
    Try
      If Directory.Exists(MyriadLocalFilesDirectory) = False Then
        ___BRDebug.Append("Creating " + MyriadLocalFilesDirectory, DebugMode.Info, DebugIndent.None)
        Directory.CreateDirectory(MyriadLocalFilesDirectory)
      End If
    Catch ex As Exception
      ___BRDebug.ReportError(String.Format(Localisation.My.Resources.GeneralResources.CreatingTheFileLocationValueErrorText, MyriadLocalFilesDirectory), ex, silentMode)
      ___BRDebug.ExitMethod()
      Return False
    End Try

    ' Does the file exist?
    _SettingsFileName = MyriadLocalFilesDirectory + "\NewsCaptureSettings.xml"

    If File.Exists(_SettingsFileName) Then
      ' Open XML file
      Dim doc As XDocument
      Try
        ' Note: The Using statement disposes of the fileStream even if an exception occurs
        Using fileStream As FileStream = File.Open(_SettingsFileName, FileMode.Open, FileAccess.Read, FileShare.Read Or FileShare.Write Or FileShare.Delete)
          doc = XDocument.Load(fileStream)
        End Using
      Catch ex As Exception
        ___BRDebug.ReportError(String.Format(Localisation.My.Resources.GeneralResources.ReadingSettingsFromFilenameErrorText, _SettingsFileName), ex, silentMode)
        ___BRDebug.ExitMethod()
        Return False
      End Try

      If doc IsNot Nothing Then
        ' startup
        Dim startupNode As XElement = doc.Root.Elements("startup").FirstOrDefault()
        If startupNode IsNot Nothing Then
          InitialDatabase = XmlFn.ReadXmlValue(startupNode, "initialDatabase", "")
          MinimiseToSystemTray = XmlFn.ReadXmlValue(startupNode, "minimiseToSystemTray", False)
        End If

        ' Notification
        Dim notificationNode As XElement = doc.Root.Elements("notification").FirstOrDefault()

        ' Capture settings
        Dim captureNode As XElement = doc.Root.Elements("capture").FirstOrDefault()

        ' Assigning the properties above marks the object as edited, so the flag is cleared only
        ' after all values are read. Moving this line earlier would leave a freshly loaded profile
        ' flagged as changed.
        IsEdited = False

        ___BRDebug.ExitMethod("result:" & True.ToString)
        Return True
      End If

    End If

    ___BRDebug.ExitMethod("no settings found")
    Return False

  End Function

  ''' <summary>
  ''' Returns False without touching the disk if LoadProfile has not yet stored a file path.
  ''' </summary>
  Public Function SaveProfile() As Boolean
    Const cFunctionName As String = NameOf(SaveProfile)
    ___BRDebug.EnterMethod()

    ' Check for new file
    If _SettingsFileName = "" Then
      Return False
    End If

    ' Open XML file
    Dim doc As XDocument = Nothing
    ' An unreadable or malformed file is ignored here and replaced by a new document with a
    ' newsCaptureSettings root, so its old content is discarded.
    If File.Exists(_SettingsFileName) Then
      Try
        ' Note: The Using statement disposes of the fileStream even if an exception occurs
        Using fileStream As FileStream = File.Open(_SettingsFileName, FileMode.Open, FileAccess.Read, FileShare.Read Or FileShare.Write Or FileShare.Delete)
          doc = XDocument.Load(fileStream)
        End Using
      Catch ex As Exception
        ' Ignore it - we'll create the file instead
      End Try
    End If

    ' If no XML file exists, then create it
    If doc Is Nothing Then
      doc = New XDocument(New XElement("newsCaptureSettings", ""))
    End If

    Dim rootNode As XElement = doc.Root

    ' Startup settings
    Dim startupNode As XElement = XmlFn.GetOrCreateElement(rootNode, "startup")
    ' RemoveAll clears both child elements and attributes, so each section is written fresh from
    ' the current property values rather than merged with what was there.
    startupNode.RemoveAll()
    startupNode.Add(XmlFn.ToXElement(InitialDatabase, "initialDatabase"))
    startupNode.Add(XmlFn.ToXElement(MinimiseToSystemTray, "minimiseToSystemTray"))

    ' Notification settings
    Dim notificationNode As XElement = XmlFn.GetOrCreateElement(rootNode, "notification")
    notificationNode.RemoveAll()

    ' Capture settings
    Dim captureNode As XElement = XmlFn.GetOrCreateElement(rootNode, "capture")
    captureNode.RemoveAll()

    Try
      ' Save failures are reported with silent mode off, whatever mode LoadProfile was called
      ' with.
      rootNode.Save(_SettingsFileName)
      Return True

    Catch ex As Exception
      ___BRDebug.ReportError(String.Format(Localisation.My.Resources.GeneralResources.SavingSettingsToFilenameErrorText, _SettingsFileName), ex, False)
      ___BRDebug.ExitMethod("Failed")
      Return False
    End Try
  End Function

  Private _IsEdited As Boolean
  Public Property IsEdited As Boolean
    Get
      Return _IsEdited
    End Get

    Set(ByVal value As Boolean)
      ' Raises IsEdited only on an actual change, so after the first edit, further edits produce
      ' no more IsEdited notifications.
      If _IsEdited.Equals(value) = False Then
        _IsEdited = value
        NotifyPropertyChanged("IsEdited")
      End If
    End Set
  End Property

  Private _InitialDatabase As String = ""
  Public Property InitialDatabase As String
    Get
      Return _InitialDatabase
    End Get

    Set(ByVal value As String)
      ' While the stored value is Nothing, every assignment counts as a change. Otherwise the
      ' comparison is case-sensitive, so changing only the letter case still marks the settings as
      ' edited.
      If _InitialDatabase Is Nothing OrElse _InitialDatabase.Equals(value) = False Then
        _InitialDatabase = value
        NotifyEditedPropertyChanged("InitialDatabase")
      End If
    End Set
  End Property

  Private _MinimiseToSystemTray As Boolean
  Public Property MinimiseToSystemTray As Boolean
    Get
      Return _MinimiseToSystemTray
    End Get

    Set(ByVal value As Boolean)
      If _MinimiseToSystemTray.Equals(value) = False Then
        _MinimiseToSystemTray = value
        NotifyEditedPropertyChanged("MinimiseToSystemTray")
      End If
    End Set
  End Property

#Region "Notification events"
  Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

  Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
  End Sub

  ''' <summary>
  ''' Sets IsEdited before raising the named property, so listeners already see IsEdited as True
  ''' when the property notification arrives.
  ''' </summary>
  Protected Friend Sub NotifyEditedPropertyChanged(ByVal propName As String)
    IsEdited = True
    ' Dont: .IsEdited property will raise event
    ' Act as trigger to set Edited property to true
    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
  End Sub
#End Region

  ''' <summary>
  ''' Stays empty until LoadProfile has got past creating the directory.
  ''' </summary>
  Public ReadOnly Property GetSettingsFilename As String
    Get
      Return _SettingsFileName
    End Get
  End Property

End Class
End Namespace
