' Keeps the AutoImporter's startup options (initial database, start minimized, minimize to tray)
' for one profile and stores them in an XML file in that profile's local files directory.
' LoadProfile must run first. It settles the profile name, creates the directory, copies the file
' from the Version52 location when none exists yet, and fixes the path that SaveProfile and
' GetSettingsFilename rely on. Loaded values go through the property setters, so bound views get
' PropertyChanged for each value that differs. SaveProfile rewrites only the startup element and
' keeps everything else already in the file.
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports System.ComponentModel
Imports System.IO

Namespace AutoImporter

  Public Class Settings
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Raises PropertyChanged with the given name; the setters below call it only when the value
    ''' really changes.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(propName As String)
      RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

    ''' <summary>
    ''' Stays empty until LoadProfile gets as far as building the path; SaveProfile treats empty as
    ''' "no profile loaded" and returns False.
    ''' </summary>
    Private _SettingsFileName As String = ""
    Private _MinimizeToSystemTray As Boolean = True
    Private _StartMinimized As Boolean
    Private _InitialDatabase As String = ""

    Public Function GetSettingsFilename() As String
      Return _SettingsFileName
    End Function

    ''' <summary>
    ''' Returns True once the settings file exists and parses, even when it has no startup element,
    ''' in which case the properties keep their current values. Returns False when the directory
    ''' cannot be created, the file cannot be read, or no file exists. silentMode is passed on to
    ''' error reporting.
    ''' </summary>
    Public Function LoadProfile(profileName As String, silentMode As Boolean) As Boolean

      ___BRDebug.EnterMethod("ProfileName:" & profileName)
      ' A null or empty name falls back to Profile1, the same default as the ProfileName field.
      If String.IsNullOrEmpty(profileName) OrElse profileName = "" Then profileName = "Profile1"
      Me.ProfileName = profileName
      Dim location = MediaEngCoreShared.GetMyriadLocalFilesDirectory(profileName, MediaEngCoreShared.MyriadVersionEnum.VersionCur)
      Try
        If Not Directory.Exists(location) Then
          ___BRDebug.Append("Creating " & location, DebugMode.Info, DebugIndent.None)
          Directory.CreateDirectory(location)
        End If
      Catch ex As Exception
        ___BRDebug.ReportError(String.Format(My.Resources.GeneralResources.CreatingTheFileLocationValueErrorText, location), ex, silentMode)
        ___BRDebug.ExitMethod()
        Return False
      End Try

      _SettingsFileName = IO.Path.Combine(location, "AutoImporterSettings.xml")

      ' When the current-version file is missing, the file from the Version52 location of the same
      ' profile is copied across. A failed copy is ignored, so the method then finds no file and
      ' returns False.
      If Not File.Exists(_SettingsFileName) Then
        Dim oldProfileName = Path.Combine(MediaEngCoreShared.GetMyriadLocalFilesDirectory(profileName, MediaEngCoreShared.MyriadVersionEnum.Version52), "AutoImporterSettings.xml")
        If ___BRGeneral.CheckFileExists(oldProfileName) Then
          Try
            File.Copy(oldProfileName, _SettingsFileName)
          Catch ex As Exception

          End Try
        End If

      End If

      If File.Exists(_SettingsFileName) Then
        Dim doc As XDocument
        Try
          ' The FileShare flags let other processes keep the file open for reading, writing or
          ' deletion while it is read here.
          Using stream As FileStream = File.Open(_SettingsFileName, FileMode.Open, FileAccess.Read, FileShare.Delete Or FileShare.Read Or FileShare.Write)
            doc = XDocument.Load(stream)
          End Using
        Catch ex As Exception
          ___BRDebug.ReportError(String.Format(My.Resources.GeneralResources.ReadingSettingsFromFilenameErrorText, _SettingsFileName), ex, silentMode)
          ___BRDebug.ExitMethod()
          Return False
        End Try
        If doc IsNot Nothing Then
          'Reading the active database and station settings to begin with
          Dim xdoc As XElement

          ' Only the first startup element under the root is read. Each value falls back to the
          ' default given here when absent, and these defaults match the field initialisers.
          xdoc = doc.Root.Elements("startup").FirstOrDefault

          If xdoc IsNot Nothing Then
            InitialDatabase = XmlFn.ReadXmlValue(xdoc, "initialDatabase", "")

            StartMinimized = XmlFn.ReadXmlValue(Of Boolean)(xdoc, "startMinimized", False)
            MinimizeToSystemTray = XmlFn.ReadXmlValue(Of Boolean)(xdoc, "minimizeToSystemTray", True)

          End If

          ___BRDebug.ExitMethod("result:" & True.ToString)
          Return True
        End If

      End If
      ___BRDebug.ExitMethod("no settings found")
      Return False
    End Function

    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Public ProfileName As String = "Profile1"

    Public Function SaveProfile() As Boolean
      ___BRDebug.EnterMethod()
      ' LoadProfile must have run first; without a path there is nowhere to save.
      If _SettingsFileName = "" Then
        ___BRDebug.ExitMethod()
        Return False
      End If
      Dim doc As XDocument = Nothing
      ' The existing document is reloaded so that elements other than startup survive the save; an
      ' unreadable file is replaced by a fresh document.
      If File.Exists(_SettingsFileName) Then

        Try
          Using stream As FileStream = File.Open(_SettingsFileName, FileMode.Open, FileAccess.Read, FileShare.Delete Or FileShare.Read Or FileShare.Write)
            doc = XDocument.Load(stream)
          End Using
        Catch ex As Exception
          'Fine we'll just create a new one
        End Try
      End If

      If doc Is Nothing Then
        doc = New XDocument()
        ' A new document gets a sharedSettings root element with empty text.
        doc.Add(New XElement("sharedSettings",
                       ""))

      End If

      Dim xroot = doc.Root

      Dim elem = xroot.GetOrCreateElement("startup")

      ' Clearing the startup element before adding its three children keeps exactly one of each,
      ' so repeated saves do not pile up duplicates.
      elem.RemoveAll()
      elem.Add(XmlFn.ToXElement(InitialDatabase, "initialDatabase"))
      elem.Add(XmlFn.ToXElement(MinimizeToSystemTray, "minimizeToSystemTray"))
      elem.Add(XmlFn.ToXElement(StartMinimized, "startMinimized"))
      Try
        ' Saving the root element writes the whole tree back to the file. Failures are reported
        ' with silent mode off, whatever LoadProfile was given.
        xroot.Save(_SettingsFileName)

        ___BRDebug.ExitMethod()
        Return True
      Catch ex As Exception
        ___BRDebug.ReportError(String.Format(My.Resources.GeneralResources.SavingSettingsToFilenameErrorText, _SettingsFileName), ex, False)
        ___BRDebug.ExitMethod("Failed")
      End Try

      Return False
    End Function


    Public Property MinimizeToSystemTray As Boolean
      Get
        Return _MinimizeToSystemTray
      End Get
      Set(value As Boolean)
        If Not _MinimizeToSystemTray.Equals(value) Then
          _MinimizeToSystemTray = value
          NotifyPropertyChanged("MinimizeToSystemTray")
        End If
      End Set
    End Property

    Public Property StartMinimized As Boolean
      Get
        Return _StartMinimized
      End Get
      Set(value As Boolean)
        If Not _StartMinimized.Equals(value) Then
          _StartMinimized = value
          NotifyPropertyChanged("StartMinimized")
        End If
      End Set
    End Property

    Public Property InitialDatabase As String
      Get
        Return _InitialDatabase
      End Get
      Set(value As String)
        ' A null backing field always counts as changed. Setting Nothing over "" also raises the
        ' event, because "".Equals(Nothing) is False.
        If _InitialDatabase Is Nothing OrElse Not _InitialDatabase.Equals(value) Then
          _InitialDatabase = value
          NotifyPropertyChanged("InitialDatabase")
        End If
      End Set
    End Property

    Public Shared ReadOnly SharedHkcuRegistryKey As String = "SOFTWARE\GaldeLio\Profiles\(Shared)\Myriad v6\AutoImporter"

  End Class

End Namespace
