' Holds the remote edit server's per-profile settings, reads them from and writes them to an XML
' file in the profile's local files directory, and raises PropertyChanged when a value actually
' changes. LoadProfile must run first: it chooses the profile, fixes the file path that
' SaveProfile later writes to, copies a v5 file across when no v6 file exists, reads the
' databases, serverConfiguration, security and openApi sections, and makes sure a staging
' directory exists. SaveProfile rereads the file and rewrites only those four sections, so any
' other elements in it survive. Security and OpenApi are nested objects with their own change
' events; each is created once per instance and filled in place by loading. The API keys come from
' a shared cryptographic generator at construction, and again whenever the file lacks them.
Imports System.ComponentModel
Imports System.IO
Imports System.Xml
Imports GaldeLio.MyriadMediaEngineCore6.MediaEngCoreShared
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadPublicData.Core
Imports GaldeLio.MyriadRemote6.Core.RemoteLogging

Public Class RESSettings
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Set by LoadProfile before any file work, so it holds the requested name even when loading
    ''' fails. As a plain field it raises no change event.
    ''' </summary>
    Public ProfileName As String = "Profile1"
    ''' <summary>
    ''' Empty until LoadProfile has run. After that it holds the full path even when the file does
    ''' not exist yet, which lets a first SaveProfile create the file.
    ''' </summary>
    Public Function GetSettingsFilename() As String
        Return _SettingsFileName
    End Function
    Private _SettingsFileName As String = ""

#Region "PropertyChanged Fn"

    'Use this function to handle loading and saving 
    '(NB: When loading, you should clear events on variables first)
    Public Event PropertyChanged(ByVal sender As Object, ByVal E As PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Notifies the property changed.
    ''' </summary>
    ''' <param name="propName">Name of the property.</param>
    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        ' Handlers run synchronously on the caller's thread, so every subscriber has finished
        ' before the property setter returns.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub

#End Region


#Region "Constructors"

    ''' <summary>
    ''' Gives a fresh instance two 20-character keys before any file is read. LoadProfile replaces
    ''' them with the stored keys when the file has them.
    ''' </summary>
    Public Sub New()
        'Security tokens
        OpenApi.ReadKey = OpenApiSettings.GetRandomString(20)
        OpenApi.WriteKey = OpenApiSettings.GetRandomString(20)
    End Sub

#End Region

#Region "Load/Save Settings"

    Public Function LoadProfile(ByVal newProfileName As String, ByVal silentMode As Boolean) As Boolean

        ' Debug tracing only; it brackets the method together with the ExitMethod calls on each
        ' return path.
        ___BRDebug.EnterMethod("ProfileName:" & newProfileName)

        ' A null or empty name falls back to "Profile1", the same value the ProfileName field
        ' starts with.
        If String.IsNullOrEmpty(newProfileName) OrElse newProfileName = "" Then newProfileName = "Profile1"

        ProfileName = newProfileName

        'NB: Settings now shared between MGC and RES
        Dim profileDir = GetMyriadLocalFilesDirectory(newProfileName, MyriadVersionEnum.v6)

        ' Creating the profile directory first means that a later SaveProfile can write into it
        ' even when no settings file exists yet.
        Try
            If Directory.Exists(profileDir) = False Then
                ___BRDebug.Append("Creating " & profileDir)
                Directory.CreateDirectory(profileDir)
            End If
        Catch ex As Exception
            ' The caller's silentMode is passed through to error reporting here and for read
            ' errors below. Save errors further down always pass False instead.
            ___BRDebug.ReportError(String.Format(My.Resources.GeneralResources.CreatingTheFileLocationValueErrorText, profileDir), ex, silentMode)
            ___BRDebug.ExitMethod()
            Return False
        End Try

        'Try and load the file
        _SettingsFileName = profileDir & "\RemoteEditServerSettings.xml"

        ' Migration runs only when no v6 file exists, so an existing v6 file is never overwritten
        ' by v5 data.
        If Not File.Exists(_SettingsFileName) Then
            'Look for settings from v5, and copy then to this file if found
            Dim settingsV5 = Path.Combine(GetMyriadLocalFilesDirectory(newProfileName, MyriadVersionEnum.v5), "RemoteEditServerSettings.xml")
            If CheckFileExists(settingsV5) Then
                Try
                    ' File.Copy without the overwrite flag. A failed copy is swallowed and loading
                    ' simply continues, taking the "no settings found" path if the file is still
                    ' missing.
                    File.Copy(settingsV5, _SettingsFileName)
                Catch ex As Exception
                    'do nothing
                End Try
            End If
        End If

        If File.Exists(_SettingsFileName) Then
            Dim XMLDoc As XDocument
            Try
                'Nb: Need full file access to load the file (even though we're using a single thread app, there may be a 
                'temporary change of row where we're reading configuration from a URL where the file already exists, but
                'we don't have access to it)
                Using stream = File.Open(_SettingsFileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete)
                    XMLDoc = XDocument.Load(stream)
                End Using
            Catch ex As Exception
                ___BRDebug.ReportError(String.Format(My.Resources.GeneralResources.ReadingSettingsFromFilenameErrorText, _SettingsFileName), ex, silentMode)
                ___BRDebug.ExitMethod()
                Return False
            End Try

            If Not XMLDoc Is Nothing Then

                ' Only the first databases element is read. When the section is missing, the
                ' current property values stay as they are instead of being reset.
                Dim databases = XMLDoc.Root.Elements("databases").FirstOrDefault

                If Not databases Is Nothing Then
                    ' Each default passed to ReadXmlValue here and below matches the initialiser
                    ' of the backing field, so a missing element and a new instance end up with
                    ' the same value. Keep the two in step when changing either.
                    SingleDatabaseName = XmlFn.ReadXmlValue(databases, "singleDatabaseName", "")

                    UseNewsDatabase = XmlFn.ReadXmlValue(databases, "useNewsDatabase", False)
                    ' The news database name and legacy flag are read only when the news database
                    ' is on, which mirrors SaveProfile: it writes those two elements only in that
                    ' case.
                    If UseNewsDatabase Then
                        NewsDatabaseName = XmlFn.ReadXmlValue(databases, "NewsDatabaseName", "")
                        ' Defaults to True when the news database is enabled but the element is
                        ' absent, whereas the field itself starts as False.
                        IsLegacyNewsSEDatabase = XmlFn.ReadXmlValue(databases, "useLegacyNewsDatabase", True)
                    Else
                        ' Turning the news database off also clears the legacy flag.
                        ' NewsDatabaseName is left untouched and keeps its previous value.
                        IsLegacyNewsSEDatabase = False
                    End If
                End If

                Dim serverConfiguration = XMLDoc.Root.Elements("serverConfiguration").FirstOrDefault

                If Not serverConfiguration Is Nothing Then
                    ' Default ports are 6947 for the main listener and 6941 for the test one.
                    ' Setting WebControlPort also raises a change for OpenApiSwaggerUrl.
                    WebControlPort = XmlFn.ReadXmlValue(serverConfiguration, "webControlPort", 6947)
                    OpenTestWebControlPort = XmlFn.ReadXmlValue(serverConfiguration, "openTestWebControlPort", False)
                    TestWebControlPort = XmlFn.ReadXmlValue(serverConfiguration, "testWebControlPort", 6941)
                    MaxConnections = XmlFn.ReadXmlValue(serverConfiguration, "maxConnections", 50) 'Max Connections
                    MinimiseToTray = XmlFn.ReadXmlValue(serverConfiguration, "minimiseToTray", True)
                    ' An empty value here is what makes CreateStagingDirectory choose a drive
                    ' later in this method.
                    StagingDirectory = XmlFn.ReadXmlValue(serverConfiguration, "stagingDirectory", "")

                    ' The XML element names use a "vt" prefix while the properties say VoiceLink.
                    ' Renaming either side breaks files already written by SaveProfile.
                    VoiceLinkProcessingIsEnabled = XmlFn.ReadXmlValue(serverConfiguration, "vtProcessingIsEnabled", False)
                    VoiceLinkProcessingFile = XmlFn.ReadXmlValue(serverConfiguration, "vtProcessingCommand", "")
                    VoiceLinkProcessingArgs = XmlFn.ReadXmlValue(serverConfiguration, "vtProcessingArgs", "")
                    VoiceLinkProcessingSuccessExitCode = XmlFn.ReadXmlValue(serverConfiguration, "vtProcessingSuccessExitCode", 0)
                    VoiceLinkProcessingTimeout = XmlFn.ReadXmlValue(serverConfiguration, "vtProcessingTimeout", 15)
                    VoiceLinkProcessingConcurrency = XmlFn.ReadXmlValue(serverConfiguration, "vtProcessingConcurrency", 2)
                End If

                'Security
                Dim securityElement = XMLDoc.Root.Elements("security").FirstOrDefault
                If securityElement IsNot Nothing Then
                    ' These values are written into the existing Security object, so handlers
                    ' attached to its PropertyChanged event see each change.
                    Me.Security.UseIpRateLimiter = XmlFn.ReadXmlValue(securityElement, "useIpRateLimiter", True)
                    Me.Security.AllowSimplePasswords = XmlFn.ReadXmlValue(securityElement, "allowSimplePasswords", False)
                    Me.Security.UseScheduledLogPreConnectMinutes = XmlFn.ReadXmlValue(securityElement, "useScheduledLogPreConnectMinutes", True)
                    Me.Security.ScheduledLogPreConnectMinutes = XmlFn.ReadXmlValue(securityElement, "scheduledLogPreConnectMinutes", 10)
                End If


                ' Unlike the other sections, this one is fetched through GetOrCreateElement rather
                ' than FirstOrDefault.
                Dim openApiElement = XmlFn.GetOrCreateElement(XMLDoc.Root, "openApi")
                If openApiElement Is Nothing = False Then
                    ' A Nothing default lets a missing key come through as blank, which the check
                    ' below treats the same as an empty value.
                    OpenApi.ReadKey = XmlFn.ReadXmlValue(openApiElement, "readKey", Nothing)
                    OpenApi.WriteKey = XmlFn.ReadXmlValue(openApiElement, "writeKey", Nothing)
                End If

                'Make sure secure elements are filled
                If openApiElement Is Nothing OrElse String.IsNullOrWhiteSpace(OpenApi.ReadKey) OrElse String.IsNullOrWhiteSpace(OpenApi.WriteKey) Then
                    If String.IsNullOrWhiteSpace(OpenApi.ReadKey) Then OpenApi.ReadKey = OpenApiSettings.GetRandomString(20)
                    If String.IsNullOrWhiteSpace(OpenApi.WriteKey) Then OpenApi.WriteKey = OpenApiSettings.GetRandomString(20)

                    'NB: Must be in this order for correct reference below
                    openApiElement.RemoveAll()
                    openApiElement.Add(XmlFn.ToXElement(OpenApi.ReadKey, "readKey"))
                    openApiElement.Add(XmlFn.ToXElement(OpenApi.WriteKey, "writeKey"))
                    ' Any staging path picked here is not put into the serverConfiguration element
                    ' of this document. It stays in memory until SaveProfile writes it.
                    CreateStagingDirectory()
                    Try
                        ' Saves the whole reloaded document, so every other section is written
                        ' back as it was read.
                        XMLDoc.Save(_SettingsFileName)
                        ___BRDebug.ExitMethod("result:True")
                        Return True
                    Catch ex As Exception
                        ___BRDebug.ReportError(String.Format(My.Resources.GeneralResources.SavingSettingsToFilenameErrorText, _SettingsFileName), ex, False)
                        ___BRDebug.ExitMethod("Failed")
                        Return False
                    End Try
                Else
                    ' The BooleanResult is discarded, so True here means the file was read, not
                    ' that the staging directory exists.
                    CreateStagingDirectory()

                    Dim result = True
                    ___BRDebug.ExitMethod("result:" & result.ToString)
                    Return result
                End If
            Else
                'no settings found
                CreateStagingDirectory()
                ___BRDebug.ExitMethod("no settings found")
                Return False
            End If
        Else
            'no settings found
            CreateStagingDirectory()
            ___BRDebug.ExitMethod("no settings found")
            Return False
        End If

    End Function

    ''' <summary>
    ''' Picks a drive only when StagingDirectory is blank; a configured path is used as it is. In
    ''' both cases the directory is then created, and the outcome is reported as a BooleanResult
    ''' rather than thrown.
    ''' </summary>
    Friend Function CreateStagingDirectory() As BooleanResult

        ___BRDebug.EnterMethod2(5, "")

        If String.IsNullOrWhiteSpace(StagingDirectory) Then

            ' Fixed, ready drives are sorted by ascending free space, so the loop picks the drive
            ' with the least room that still clears the threshold. The query is lazy, so Any and
            ' Last below enumerate the drives again.
            Dim availableDrives = My.Computer.FileSystem.Drives.Where(Function(d) d.DriveType = System.IO.DriveType.Fixed AndAlso d.IsReady = True).OrderBy(Function(d) d.AvailableFreeSpace)

            For Each fixedDrive In availableDrives
                ' The threshold is 1000 × 1,048,576 \ 4 = 262,144,000 bytes, which still fits in
                ' an Integer. Example: with C at 100 MB, D at 300 MB and E at 900 MB free, the
                ' order is C, D, E; C fails, so D is chosen and the path becomes D:\Myriad
                ' v6\RES\Staging.
                If fixedDrive.AvailableFreeSpace >= (1000 * CInt(1024 ^ 2)) \ 4 Then 'available storage should be at least 250M
                    ___BRDebug.Append2(5, String.Format("Setting Staging Directory to {0} as not already set", fixedDrive.RootDirectory.FullName))
                    ' Path.Combine inserts the separators. The three folder names are the same in
                    ' both branches, so only the drive root differs.
                    StagingDirectory = System.IO.Path.Combine(fixedDrive.RootDirectory.FullName, "Myriad v6", "RES", "Staging")
                    Exit For
                End If
            Next

            ' This Else branch runs only when no fixed, ready drive exists at all. If drives exist
            ' but none has 250 MB free, the last in the ascending order is used, which is the one
            ' with the most free space.
            If availableDrives.Any Then
                ' Blank here means the loop found no drive at or above the threshold. Example: C
                ' with 100 MB and D with 200 MB free gives D, the last one in ascending order.
                If String.IsNullOrWhiteSpace(StagingDirectory) Then
                    Dim fallbackDrive = availableDrives.Last
                    ' The "0,000" format adds group separators and pads to at least four digits;
                    ' for example 123456789 prints as 123,456,789 in a culture that uses commas.
                    ___BRDebug.Append2(5, String.Format("Staging Directory not set, setting to {0}, {1} bytes free", fallbackDrive.RootDirectory.FullName, fallbackDrive.AvailableFreeSpace.ToString("0,000")))
                    StagingDirectory = System.IO.Path.Combine(fallbackDrive.RootDirectory.FullName, "Myriad v6", "RES", "Staging")
                End If
            Else
                'Can't find any drives with more than 250M
                Dim failResult = New BooleanResult With {.FailMessage = My.Resources.RemoteResources.CouldNotFindDriveCreateStagingDirectoryErrorText}
                ___BRDebug.Append(failResult.FailMessage)
                ' Returned before any directory is created, and StagingDirectory stays blank.
                Return failResult
            End If
        End If

        Try
            ' CreateDirectory builds any missing parent folders and does nothing if the folder
            ' already exists, so calling this on every load is harmless.
            Directory.CreateDirectory(StagingDirectory)
            Return BooleanResult.TrueResult
        Catch ex As Exception
            ___BRDebug.AppendException(5, ex)
            ' The exception is wrapped in the result for the caller rather than rethrown.
            Return New BooleanResult(False, ex)
        End Try

    End Function

    ''' <summary>
    ''' Returns False when LoadProfile has not yet set a file name or when the write fails. When the
    ''' existing file can't be parsed, a new document is started instead.
    ''' </summary>
    Public Function SaveProfile() As Boolean

        ___BRDebug.EnterMethod()

        ' Precondition: LoadProfile must have run, since it alone sets the file name.
        If _SettingsFileName = "" Then Return False

        Dim XMLDoc As XDocument = Nothing
        If File.Exists(_SettingsFileName) Then
            Try
                'Nb: Need full file access to load the file (even though we're using a single thread app, there may be a 
                'temporary change of row where we're reading configuration from a URL where the file already exists, but
                'we don't have access to it)
                Using stream = File.Open(_SettingsFileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete)
                    ' The file is reread so that elements this method does not manage survive the
                    ' save. A parse failure is ignored and leads to a new document below.
                    XMLDoc = XDocument.Load(stream)
                End Using
            Catch ex As Exception
            End Try
        End If


        'Create a default profile
        If XMLDoc Is Nothing Then
            XMLDoc = New XDocument
            ' LoadProfile reads through Root without checking its name, so "sharedSettings" is
            ' simply the name given to a newly created file.
            XMLDoc.Add(New XElement("sharedSettings", ""))
        End If

        Dim XMLRoot As XElement = XMLDoc.Root

        Dim databases = XmlFn.GetOrCreateElement(XMLRoot, "databases")

        ' Each managed section is emptied and rebuilt, so children that are no longer written,
        ' such as the news elements after the news database is turned off, are dropped.
        databases.RemoveAll()
        databases.Add(XmlFn.ToXElement(SingleDatabaseName, "singleDatabaseName"))

        databases.Add(XmlFn.ToXElement(UseNewsDatabase, "useNewsDatabase"))
        If UseNewsDatabase Then
            ' Written only when the news database is on, matching the read side in LoadProfile.
            databases.Add(XmlFn.ToXElement(NewsDatabaseName, "NewsDatabaseName"))
            databases.Add(XmlFn.ToXElement(IsLegacyNewsSEDatabase, "useLegacyNewsDatabase"))
        End If

        Dim serverConfiguration = XmlFn.GetOrCreateElement(XMLRoot, "serverConfiguration")

        serverConfiguration.RemoveAll()
        serverConfiguration.Add(XmlFn.ToXElement(Me.WebControlPort, "webControlPort"))
        serverConfiguration.Add(XmlFn.ToXElement(OpenTestWebControlPort, "openTestWebControlPort"))
        serverConfiguration.Add(XmlFn.ToXElement(Me.TestWebControlPort, "testWebControlPort"))
        serverConfiguration.Add(XmlFn.ToXElement(MaxConnections, "maxConnections"))
        serverConfiguration.Add(XmlFn.ToXElement(MinimiseToTray, "minimiseToTray"))
        serverConfiguration.Add(XmlFn.ToXElement(StagingDirectory, "stagingDirectory"))

        serverConfiguration.Add(XmlFn.ToXElement(VoiceLinkProcessingIsEnabled, "vtProcessingIsEnabled"))
        ' The command and its arguments go through the CDATA helper rather than the plain one used
        ' for the other values.
        serverConfiguration.Add(XmlFn.ToXElementCData(VoiceLinkProcessingFile, "vtProcessingCommand"))
        serverConfiguration.Add(XmlFn.ToXElementCData(VoiceLinkProcessingArgs, "vtProcessingArgs"))
        serverConfiguration.Add(XmlFn.ToXElement(VoiceLinkProcessingSuccessExitCode, "vtProcessingSuccessExitCode"))
        serverConfiguration.Add(XmlFn.ToXElement(VoiceLinkProcessingTimeout, "vtProcessingTimeout"))
        serverConfiguration.Add(XmlFn.ToXElement(VoiceLinkProcessingConcurrency, "vtProcessingConcurrency"))

        'Security
        Dim securityElement = XmlFn.GetOrCreateElement(XMLRoot, "security")
        securityElement.RemoveAll()
        securityElement.Add(XmlFn.ToXElement(Me.Security.UseIpRateLimiter, "useIpRateLimiter"))
        securityElement.Add(XmlFn.ToXElement(Me.Security.AllowSimplePasswords, "allowSimplePasswords"))
        securityElement.Add(XmlFn.ToXElement(Me.Security.UseScheduledLogPreConnectMinutes, "useScheduledLogPreConnectMinutes"))
        securityElement.Add(XmlFn.ToXElement(Me.Security.ScheduledLogPreConnectMinutes, "scheduledLogPreConnectMinutes"))

        ' LoggingLevel, DirectoryDatabaseName and MaxCacheSizeBytes are neither written here nor
        ' read by LoadProfile, so they keep only their in-memory values.
        Dim openApiElement = XmlFn.GetOrCreateElement(XMLRoot, "openApi")
        openApiElement.RemoveAll()
        openApiElement.Add(XmlFn.ToXElement(OpenApi.ReadKey, "readKey"))
        openApiElement.Add(XmlFn.ToXElement(OpenApi.WriteKey, "writeKey"))

        Try
            ' Saves through the root element, to the same path LoadProfile read from.
            XMLRoot.Save(_SettingsFileName)
            Return True
        Catch ex As Exception
            ___BRDebug.ReportError(String.Format(My.Resources.GeneralResources.SavingSettingsToFilenameErrorText, _SettingsFileName), ex, False)
            ___BRDebug.ExitMethod("Failed")
            Return False
        End Try

    End Function

#End Region

#Region "VoiceLink and Light Editor Processing"

    Public Property VoiceLinkProcessingIsEnabled As Boolean
        Get
            Return _VoiceLinkProcessingIsEnabled
        End Get
        Set(value As Boolean)
            ' Like every setter here, it raises PropertyChanged only when the value differs, so
            ' assigning the same value again notifies no one.
            If _VoiceLinkProcessingIsEnabled.Equals(value) = False Then
                _VoiceLinkProcessingIsEnabled = value
                NotifyPropertyChanged("VoiceLinkProcessingIsEnabled")
            End If
        End Set
    End Property
    Private _VoiceLinkProcessingIsEnabled As Boolean

    Public Property VoiceLinkProcessingFile As String
        Get
            Return _VoiceLinkProcessingFile
        End Get
        Set(value As String)
            ' A Nothing backing value always counts as changed. Example: setting Nothing stores
            ' Nothing and notifies, and every later assignment, even another Nothing, notifies
            ' again.
            If _VoiceLinkProcessingFile Is Nothing OrElse _VoiceLinkProcessingFile.Equals(value) = False Then
                _VoiceLinkProcessingFile = value
                NotifyPropertyChanged("VoiceLinkProcessingFile")
            End If
        End Set
    End Property
    Private _VoiceLinkProcessingFile As String = ""

    Public Property VoiceLinkProcessingArgs As String
        Get
            Return _VoiceLinkProcessingArgs
        End Get
        Set(value As String)
            If _VoiceLinkProcessingArgs Is Nothing OrElse _VoiceLinkProcessingArgs.Equals(value) = False Then
                _VoiceLinkProcessingArgs = value
                NotifyPropertyChanged("VoiceLinkProcessingArgs")
            End If
        End Set
    End Property
    Private _VoiceLinkProcessingArgs As String = ""

    Public Property VoiceLinkProcessingSuccessExitCode As Integer
        Get
            Return _VoiceLinkProcessingSuccessExitCode
        End Get
        Set(value As Integer)
            If _VoiceLinkProcessingSuccessExitCode.Equals(value) = False Then
                _VoiceLinkProcessingSuccessExitCode = value
                NotifyPropertyChanged("VoiceLinkProcessingSuccessExitCode")
            End If
        End Set
    End Property
    Private _VoiceLinkProcessingSuccessExitCode As Integer

    Public Property VoiceLinkProcessingConcurrency As Integer
        Get
            Return _VoiceLinkProcessingConcurrency
        End Get
        Set(value As Integer)
            If _VoiceLinkProcessingConcurrency.Equals(value) = False Then
                _VoiceLinkProcessingConcurrency = value
                NotifyPropertyChanged("VoiceLinkProcessingConcurrency")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Default of 2, matching the fallback LoadProfile uses for vtProcessingConcurrency.
    ''' </summary>
    Private _VoiceLinkProcessingConcurrency As Integer = 2

    Public Property VoiceLinkProcessingTimeout As Integer
        Get
            Return _VoiceLinkProcessingTimeout
        End Get
        Set(value As Integer)
            If _VoiceLinkProcessingTimeout.Equals(value) = False Then
                _VoiceLinkProcessingTimeout = value
                NotifyPropertyChanged("VoiceLinkProcessingTimeout")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Default of 15, matching the fallback LoadProfile uses for vtProcessingTimeout. The shown
    ''' code gives no unit.
    ''' </summary>
    Private _VoiceLinkProcessingTimeout As Integer = 15

#End Region

    Public Property MinimiseToTray As Boolean
        Get
            Return _MinimiseToTray
        End Get
        Set(value As Boolean)
            If _MinimiseToTray.Equals(value) = False Then
                _MinimiseToTray = value
                NotifyPropertyChanged("MinimiseToTray")
            End If
        End Set
    End Property
    Private _MinimiseToTray As Boolean = True

    ''' <summary>
    ''' Not part of the XML file, so loading never changes it.
    ''' </summary>
    Public Property DirectoryDatabaseName As String
        Get
            Return _DirectoryDatabaseName
        End Get
        Set(value As String)
            If _DirectoryDatabaseName Is Nothing OrElse _DirectoryDatabaseName.Equals(value) = False Then
                _DirectoryDatabaseName = value
                NotifyPropertyChanged("DirectoryDatabaseName")
            End If
        End Set
    End Property
    Private _DirectoryDatabaseName As String = ""

    Public Property SingleDatabaseName As String
        Get
            Return _SingleDatabaseName
        End Get
        Set(value As String)
            If _SingleDatabaseName Is Nothing OrElse _SingleDatabaseName.Equals(value) = False Then
                _SingleDatabaseName = value
                NotifyPropertyChanged("SingleDatabaseName")
            End If
        End Set
    End Property
    Private _SingleDatabaseName As String = ""

    Public Property UseNewsDatabase As Boolean
        Get
            Return _UseNewsDatabase
        End Get
        Set(value As Boolean)
            If _UseNewsDatabase.Equals(value) = False Then
                _UseNewsDatabase = value
                NotifyPropertyChanged("UseNewsDatabase")
            End If
        End Set
    End Property
    Private _UseNewsDatabase As Boolean

    Public Property IsLegacyNewsSEDatabase As Boolean
        Get
            Return _IsLegacyNewsSEDatabase
        End Get
        Set(value As Boolean)
            If _IsLegacyNewsSEDatabase.Equals(value) = False Then
                _IsLegacyNewsSEDatabase = value
                NotifyPropertyChanged("IsLegacyNewsSEDatabase")
            End If
        End Set
    End Property
    Private _IsLegacyNewsSEDatabase As Boolean

    Public Property NewsDatabaseName As String
        Get
            Return _NewsDatabaseName
        End Get
        Set(value As String)
            If _NewsDatabaseName Is Nothing OrElse _NewsDatabaseName.Equals(value) = False Then
                _NewsDatabaseName = value
                NotifyPropertyChanged("NewsDatabaseName")
            End If
        End Set
    End Property
    Private _NewsDatabaseName As String = ""

    Public Property MaxConnections As Integer
        Get
            Return _MaxConnections
        End Get
        Set(value As Integer)
            If _MaxConnections.Equals(value) = False Then
                _MaxConnections = value
                NotifyPropertyChanged("MaxConnections")
            End If
        End Set
    End Property
    Private _MaxConnections As Integer = 50


    Public Property WebControlPort As Integer
        Get
            Return _WebControlPort
        End Get
        Set(value As Integer)
            If _WebControlPort.Equals(value) = False Then
                _WebControlPort = value
                NotifyPropertyChanged("WebControlPort")
                ' The Swagger URL is derived from this port, so its change is announced here too,
                ' letting bound views refresh it.
                NotifyPropertyChanged("OpenApiSwaggerUrl")
            End If
        End Set
    End Property
    Private _WebControlPort As Integer = 6947


    Public ReadOnly Property OpenApiSwaggerUrl As String
        Get
            ' Always points at the loopback address. The test variant below differs only in the
            ' port and in passing True as the third argument.
            Return GaldeLio.MyriadCore6.Connections.SharedFn.GetRemoteEditServerv6ServiceAddress("127.0.0.1", WebControlPort, False) & "/swagger"
        End Get
    End Property

    Public Property OpenTestWebControlPort As Boolean
        Get
            Return _OpenTestWebControlPort
        End Get
        Set(value As Boolean)
            If _OpenTestWebControlPort.Equals(value) = False Then
                _OpenTestWebControlPort = value
                NotifyPropertyChanged("OpenTestWebControlPort")
            End If
        End Set
    End Property
    Private _OpenTestWebControlPort As Boolean

    Public Property TestWebControlPort As Integer
        Get
            Return _TestWebControlPort
        End Get
        Set(value As Integer)
            If _TestWebControlPort.Equals(value) = False Then
                _TestWebControlPort = value
                NotifyPropertyChanged("TestWebControlPort")
                ' Same pattern as WebControlPort: the dependent test Swagger URL is notified
                ' together with the port.
                NotifyPropertyChanged("OpenApiSwaggerTestUrl")
            End If
        End Set
    End Property
    Private _TestWebControlPort As Integer = 6941

    Public ReadOnly Property OpenApiSwaggerTestUrl As String
        Get
            Return GaldeLio.MyriadCore6.Connections.SharedFn.GetRemoteEditServerv6ServiceAddress("127.0.0.1", TestWebControlPort, True) & "/swagger"
        End Get
    End Property

    ''' <summary>
    ''' Not saved or loaded by this class. It starts at the enum's zero value.
    ''' </summary>
    Public Property LoggingLevel As LoggingLevelEnum
        Get
            Return _LoggingLevel
        End Get
        Set(value As LoggingLevelEnum)
            If _LoggingLevel.Equals(value) = False Then
                _LoggingLevel = value
                NotifyPropertyChanged("LoggingLevel")
            End If
        End Set
    End Property
    Private _LoggingLevel As LoggingLevelEnum

    Public Property StagingDirectory As String
        Get
            Return _StagingDirectory
        End Get
        Set(value As String)
            If _StagingDirectory Is Nothing OrElse _StagingDirectory.Equals(value) = False Then
                _StagingDirectory = value
                NotifyPropertyChanged("StagingDirectory")
                ' TransportFilesDirectory is derived from this path, so listeners are told about
                ' both.
                NotifyPropertyChanged("TransportFilesDirectory")
            End If
        End Set
    End Property
    Private _StagingDirectory As String = ""

    ''' <summary>
    ''' Location of temporary files transported from MGC during event import/export
    ''' </summary>
    ''' <value></value>
    Public ReadOnly Property TransportFilesDirectory As String
        Get
            ' With an empty StagingDirectory, Path.Combine returns just "TransportFiles", a
            ' relative path.
            Return Path.Combine(StagingDirectory, "TransportFiles")
        End Get
    End Property

#Region "Security Settings"

    ''' <summary>
    ''' Raises its own PropertyChanged, separate from the outer class, so listeners must subscribe
    ''' to the Security object itself to see these changes.
    ''' </summary>
    Public Class SecuritySettings
        Implements INotifyPropertyChanged

        Public Property UseIpRateLimiter As Boolean
            Get
                Return _UseIpRateLimiter
            End Get
            Set(value As Boolean)
                If _UseIpRateLimiter.Equals(value) = False Then
                    _UseIpRateLimiter = value
                    NotifyPropertyChanged("UseIpRateLimiter")
                End If
            End Set
        End Property
        ''' <summary>
        ''' Defaults here (True, False, True, 10) match the fallbacks LoadProfile passes for the
        ''' security section.
        ''' </summary>
        Private _UseIpRateLimiter As Boolean = True

        Public Property AllowSimplePasswords As Boolean
            Get
                Return _AllowSimplePasswords
            End Get
            Set(value As Boolean)
                If _AllowSimplePasswords.Equals(value) = False Then
                    _AllowSimplePasswords = value
                    NotifyPropertyChanged("AllowSimplePasswords")
                End If
            End Set
        End Property
        Private _AllowSimplePasswords As Boolean

        Public Property UseScheduledLogPreConnectMinutes As Boolean
            Get
                Return _UseScheduledLogPreConnectMinutes
            End Get
            Set(value As Boolean)
                If _UseScheduledLogPreConnectMinutes.Equals(value) = False Then
                    _UseScheduledLogPreConnectMinutes = value
                    NotifyPropertyChanged("UseScheduledLogPreConnectMinutes")
                End If
            End Set
        End Property
        Private _UseScheduledLogPreConnectMinutes As Boolean = True

        Public Property ScheduledLogPreConnectMinutes As Integer
            Get
                Return _ScheduledLogPreConnectMinutes
            End Get
            Set(value As Integer)
                If _ScheduledLogPreConnectMinutes.Equals(value) = False Then
                    _ScheduledLogPreConnectMinutes = value
                    NotifyPropertyChanged("ScheduledLogPreConnectMinutes")
                End If
            End Set
        End Property
        Private _ScheduledLogPreConnectMinutes As Integer = 10

#Region "PropertyChanged Fn"

        'Use this function to handle loading and saving 
        '(NB: When loading, you should clear events on variables first)
        Public Event PropertyChanged(ByVal sender As Object, ByVal E As PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        ''' <summary>
        ''' Notifies the property changed.
        ''' </summary>
        ''' <param name="propName">Name of the property.</param>
        Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
        End Sub

#End Region
    End Class

    ''' <summary>
    ''' Created once with its owner and never replaced, so subscriptions made on it stay valid
    ''' across LoadProfile, which only assigns its properties.
    ''' </summary>
    Public ReadOnly Property Security As New SecuritySettings

#End Region

    ''' <summary>
    ''' Holds the read and write keys and the random generator for them. Its change events are
    ''' separate from the outer class's.
    ''' </summary>
    Public Class OpenApiSettings
        Implements INotifyPropertyChanged

        Property ReadKey As String
            Get
                Return _ReadKey
            End Get
            Set(value As String)
                ' Both keys start as Nothing, so the first assignment always notifies, even when
                ' the constructor sets a value.
                If _ReadKey Is Nothing OrElse _ReadKey.Equals(value) = False Then
                    _ReadKey = value
                    NotifyPropertyChanged("ReadKey")
                End If
            End Set
        End Property
        Private _ReadKey As String

        Property WriteKey As String
            Get
                Return _WriteKey
            End Get
            Set(value As String)
                If _WriteKey Is Nothing OrElse _WriteKey.Equals(value) = False Then
                    _WriteKey = value
                    NotifyPropertyChanged("WriteKey")
                End If
            End Set
        End Property
        Private _WriteKey As String

        ''' <summary>
        ''' One generator is shared by every instance and used for every key generated in the
        ''' process.
        ''' </summary>
        Private Shared ReadOnly _RandomStringRandom As New System.Security.Cryptography.RNGCryptoServiceProvider
        ''' <summary>
        ''' Returns a random string of [length] characters from A-Z, a-z, 0-9
        ''' </summary>
        ''' <param name="length"></param>
        ''' <returns></returns>
        Public Shared Function GetRandomString(ByVal length As Integer) As String
            ' A zero or negative length gives an empty string rather than an error.
            If length <= 0 Then Return ""
            ' Repeat yields the 62-character alphabet once per output character. Each copy
            ' contributes one randomly chosen character, so length 20 gives 20 characters.
            Dim s = Enumerable.Repeat("ABCDEFGHIJKLMNOPQRSTUVWXYZabcdefghijklmnopqrstuvwxyz0123456789", length)
            Dim r = s.Select(Function(ss) ss(GetRandomIndex(ss.Length))).ToArray
            Return New String(r)
        End Function

        Private Shared Function GetRandomIndex(ByVal count As Integer) As Integer
            Dim buffer(3) As Byte
            _RandomStringRandom.GetBytes(buffer)
            ' Four random bytes become an unsigned 32-bit number, and Mod brings it into 0 to
            ' count − 1; for the 62-letter alphabet that is 0 to 61. The result is below count, so
            ' CInt can't overflow.
            Return CInt(BitConverter.ToUInt32(buffer, 0) Mod CUInt(count))
        End Function

#Region "PropertyChanged Fn"

        'Use this function to handle loading and saving 
        '(NB: When loading, you should clear events on variables first)
        Public Event PropertyChanged(ByVal sender As Object, ByVal E As PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
        ''' <summary>
        ''' Notifies the property changed.
        ''' </summary>
        ''' <param name="propName">Name of the property.</param>
        Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
        End Sub

#End Region

    End Class
    ''' <summary>
    ''' Created once per instance like Security. The constructor and LoadProfile fill in its keys in
    ''' place.
    ''' </summary>
    Public ReadOnly Property OpenApi As New OpenApiSettings

    ''' <summary>
    ''' 2 × 1024³ = 2,147,483,648 bytes, one more than Integer.MaxValue, so each factor carries the
    ''' L suffix to keep the arithmetic in Long.
    ''' </summary>
    Public Const DEFAULT_MAX_CACHE_SIZE_BYTES As Long = 2L * 1024L * 1024L * 1024L

    Public Property MaxCacheSizeBytes As Long
        Get
            Return _MaxCacheSizeBytes
        End Get
        Set(value As Long)
            ' Unlike the other setters, this one raises no PropertyChanged event.
            _MaxCacheSizeBytes = value
        End Set
    End Property
    Private _MaxCacheSizeBytes As Long = DEFAULT_MAX_CACHE_SIZE_BYTES


#Region "Shared Registry Keys"

    ''' <summary>
    ''' A key path with no hive prefix, so the code that opens it decides which registry root it is
    ''' under.
    ''' </summary>
    Public Shared ReadOnly SharedHkcuRegistryKey As String = "SOFTWARE\GaldeLio\Profiles\(Shared)\Myriad v6\RES"

#End Region

    ''' <summary>
    ''' The numeric values equal the channel count, so converting a member to Integer gives 1 for
    ''' mono and 2 for stereo.
    ''' </summary>
    Enum ChannelsEnum
        Mono = 1
        Stereo = 2
    End Enum


End Class
