' Holds the per-profile settings of a playout management service, loads and saves them as an XML
' file in the profile's local folder, and finds the daemon executables the service can start.
' LoadProfile must run before SaveProfile, because it is the only code that sets the settings file
' path that SaveProfile writes to. The XML keeps values in startup, myriadTasks and daemons
' sections under the root element. Loading copies their child values into the properties, and
' saving rewrites only those three sections. Every property setter raises PropertyChanged only
' when the stored value really changes, so bound views follow what LoadProfile applies.
Imports System.IO
Imports System.Xml.Linq
Imports GaldeLio.Common6
Imports GaldeLio.MyriadMediaEngineCore6.MediaEngCoreShared
Imports GaldeLio.XmlFn

Public Class ManagementServiceSettings
    Implements ComponentModel.INotifyPropertyChanged
    ''' <summary>
    ''' Starts as "Profile1" and is replaced by LoadProfile with the name it actually loaded, after
    ''' an empty name has fallen back to "Profile1".
    ''' </summary>
    Public ProfileName As String = "Profile1"
    ''' <summary>
    ''' Stays empty until LoadProfile builds the path. SaveProfile returns False while it is empty.
    ''' </summary>
    Private _SettingsFileName As String = ""

    ''' <summary>
    ''' Get the value of the shared HKCU registry key
    ''' </summary>
    Public Shared ReadOnly SharedHkcuRegistryKey As String = "SOFTWARE\GaldeLio\Profiles\(Shared)\Myriad v6\PlayoutManagementService"

    Public Event PropertyChanged As ComponentModel.PropertyChangedEventHandler Implements ComponentModel.INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Every property setter below calls this, passing its own property name.
    ''' </summary>
    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New ComponentModel.PropertyChangedEventArgs(propName))
    End Sub

    ''' <summary>
    ''' Returns an empty string until LoadProfile has run.
    ''' </summary>
    Public Function GetSettingsFilename() As String
        Return _SettingsFileName
    End Function

    ''' <summary>
    ''' Returns True only when a settings file existed and parsed. It returns False with no
    ''' exception when there is no file, and a failed result carrying the exception when folder
    ''' creation or reading fails.
    ''' </summary>
    Public Function LoadProfile(ByVal profileName As String) As BooleanResult
        EnterMethod("ProfileName:" & profileName)
        ' Nothing or an empty name both fall back to "Profile1" before the name is stored and used
        ' to locate the folder.
        If String.IsNullOrEmpty(profileName) OrElse profileName = "" Then profileName = "Profile1"
        Me.ProfileName = profileName
        'read the profile setting file. 
        Dim folder = GetMyriadLocalFilesDirectory(profileName, MyriadVersionEnum.Version6)
        ' A folder that cannot be created ends the load at once, and _SettingsFileName stays
        ' unset, so a later SaveProfile also refuses.
        Try
            If Not Directory.Exists(folder) Then
                Append("Creating " & folder)
                Directory.CreateDirectory(folder)
            End If
        Catch ex As Exception
            Dim msg = ReportError(String.Format(My.Resources.GeneralResources.CreatingTheFileLocationValueErrorText, folder), ex, True)
            ExitMethod()
            Return New BooleanResult(ex) With {.FailMessage = msg}
        End Try

        _SettingsFileName = Path.Combine(folder, "ManagementServiceSettings.xml")
        ' Migrates an older file name: when only PlayoutManagementServiceSettings.xml exists, it
        ' is renamed to the current name, so later loads and saves use one file.
        If Not File.Exists(_SettingsFileName) Then
            Dim altFilename = Path.Combine(folder, "PlayoutManagementServiceSettings.xml")
            If File.Exists(altFilename) Then File.Move(altFilename, _SettingsFileName)
        End If

        ' With no file, the properties keep their current values. _SettingsFileName is already
        ' set, so SaveProfile can still create the file.
        If File.Exists(_SettingsFileName) Then
            Dim _SettingsXmlDoc As XDocument
            Try
                ' The share flags add to 3 + 4 = 7, letting other processes read, write or delete
                ' the file while it is read here.
                Using fs As FileStream = File.Open(_SettingsFileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite + FileShare.Delete)
                    _SettingsXmlDoc = XDocument.Load(fs) 'read the xml doc.
                End Using
            Catch ex As Exception
                Dim msg = ReportError("reading the settings from " & _SettingsFileName, ex, True)
                ExitMethod()
                Return New BooleanResult(ex) With {.FailMessage = msg}
            End Try

            If _SettingsXmlDoc IsNot Nothing Then
                ' A missing section leaves its properties unchanged, and if a section repeats only
                ' the first copy is read.
                Dim xmlStartup = _SettingsXmlDoc.Root.Elements("startup").FirstOrDefault
                If xmlStartup IsNot Nothing Then
                    Me.InitialDatabase = ReadXmlValue(xmlStartup, "initialDatabase", "")
                End If
                Dim xmlmyriadTasks = _SettingsXmlDoc.Root.Elements("myriadTasks").FirstOrDefault
                If xmlmyriadTasks IsNot Nothing Then
                    Me.EnableManualMyriadTaskStart = ReadXmlValue(Of Boolean)(xmlmyriadTasks, "enableManualMyriadTaskStart", False)
                End If
                Dim xmlDaemons = _SettingsXmlDoc.Root.Elements("daemons").FirstOrDefault
                If xmlDaemons IsNot Nothing Then
                    Me.StartPlayoutDaemon = ReadXmlValue(Of Boolean)(xmlDaemons, "startPlayout", False)
                    Me.StartPlayoutLogPlaying = ReadXmlValue(Of Boolean)(xmlDaemons, "startPlayoutLogPlaying", True)
                    ' These defaults match the field initialisers, for example
                    ' StartPlayoutLogPlaying defaults to True in both places.
                    Me.PlayoutStationId = ReadXmlValue(Of Integer)(xmlDaemons, "playoutStationId", 0)
                    Me.StartResDaemon = ReadXmlValue(Of Boolean)(xmlDaemons, "startRes", False)
                    Me.StartAutoImporterDaemon = ReadXmlValue(Of Boolean)(xmlDaemons, "startAutoImporter", False)
                    Me.StartOcpDaemon = ReadXmlValue(Of Boolean)(xmlDaemons, "startOcp", False)
                    ' The list is cleared only when a daemons section exists, so the parsed ids
                    ' replace earlier ones rather than add to them.
                    Me.OcpStationIds.Clear()
                    Dim _OcpStationIds_xml = ReadXmlValue(xmlDaemons, "ocpStationIds", "")
                    If _OcpStationIds_xml > "" Then
                        ' Each comma-separated piece goes through Val, which reads its leading
                        ' number and ignores spaces. For example "3, 7,x" gives 3, 7 and 0,
                        ' because a non-numeric piece yields 0.
                        For Each s In _OcpStationIds_xml.Split(","c)
                            Me.OcpStationIds.Add(CInt(Val(s)))
                        Next
                    End If
                    ' Ensures the list always holds at least one id after a load that had a
                    ' daemons section, with 0 standing in for none given.
                    If Me.OcpStationIds.Count = 0 Then Me.OcpStationIds.Add(0)
                End If
                ' Reports success even if some or all sections were absent, as long as the file
                ' parsed.
                ExitMethod("result:" & Boolean.TrueString)
                Return New BooleanResult(True)
            End If
        End If
        ExitMethod("no settings found")
        Return New BooleanResult(False)
    End Function
    ''' <summary>
    ''' Rewrites the three managed sections into the file chosen by the last LoadProfile, keeping
    ''' any other content already in that file.
    ''' </summary>
    Public Function SaveProfile() As BooleanResult
        EnterMethod()
        If _SettingsFileName = "" Then
            'Profile hasn't been loaded - can't save to a blank filename
            ExitMethod()
            Return New BooleanResult(False)
        End If

        Dim _SettingsXmlDoc As XDocument = Nothing
        ' The existing document is reloaded so elements outside the three sections survive the
        ' save. A file that fails to read is replaced by a new document holding only the managed
        ' sections.
        If File.Exists(_SettingsFileName) Then
            Try
                Using fs As FileStream = File.Open(_SettingsFileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite + FileShare.Delete)
                    _SettingsXmlDoc = XDocument.Load(fs) 'read the xml doc.
                End Using
            Catch ex As Exception
                'create a new settings doc.
            End Try
        End If
        ' A new document gets a serviceSettings root, which LoadProfile reads through Root like
        ' any other root name.
        If _SettingsXmlDoc Is Nothing Then
            _SettingsXmlDoc = New XDocument
            _SettingsXmlDoc.Add(New XElement("serviceSettings", ""))
        End If

        Dim root = _SettingsXmlDoc.Root
        Dim xmlStartup = GetOrCreateElement(root, "startup")
        ' RemoveAll drops every child and attribute of the section, so elements no longer written
        ' do not linger from older saves.
        xmlStartup.RemoveAll()
        xmlStartup.Add(ToXElement(Me.InitialDatabase, "initialDatabase"))

        Dim xmlmyriadTasks = GetOrCreateElement(root, "myriadTasks")
        xmlmyriadTasks.RemoveAll()
        xmlmyriadTasks.Add(ToXElement(Me.EnableManualMyriadTaskStart, "enableManualMyriadTaskStart"))

        Dim xmlDaemons = GetOrCreateElement(root, "daemons")
        xmlDaemons.RemoveAll()
        xmlDaemons.Add(ToXElement(Me.StartPlayoutDaemon, "startPlayout"))
        xmlDaemons.Add(ToXElement(Me.StartPlayoutLogPlaying, "startPlayoutLogPlaying"))
        xmlDaemons.Add(ToXElement(Me.PlayoutStationId, "playoutStationId"))
        xmlDaemons.Add(ToXElement(Me.StartResDaemon, "startRes"))
        xmlDaemons.Add(ToXElement(Me.StartAutoImporterDaemon, "startAutoImporter"))
        xmlDaemons.Add(ToXElement(Me.StartOcpDaemon, "startOcp"))
        ' Ids are written comma-joined, for example a list of 3 and 7 becomes "3,7", which the
        ' Split in LoadProfile reads back.
        xmlDaemons.Add(ToXElement(String.Join(",", Me.OcpStationIds), "ocpStationIds"))

        Try
            ' Saving only the root element writes the whole document content to the same path that
            ' was read.
            root.Save(_SettingsFileName)
            ExitMethod()
            Return New BooleanResult(True)
        Catch ex As Exception
            ' A write failure is returned as a failed result with the message instead of being
            ' thrown to the caller.
            Dim msg = ReportError(String.Format(My.Resources.GeneralResources.SavingSettingsToFilenameErrorText, _SettingsFileName), ex, False)
            ExitMethod("Failed")
            Return New BooleanResult(ex) With {.FailMessage = msg}
        End Try
    End Function
    Private _InitialDatabase As String = ""
    Public Property InitialDatabase As String
        Get
            Return _InitialDatabase
        End Get
        Set(value As String)
            ' A Nothing backing field always takes the new value and notifies, which avoids
            ' calling Equals on Nothing.
            If _InitialDatabase Is Nothing OrElse Not _InitialDatabase.Equals(value) Then
                _InitialDatabase = value
                NotifyPropertyChanged("InitialDatabase")
            End If
        End Set
    End Property
    Private _EnableManualMyriadTaskStart As Boolean
    Public Property EnableManualMyriadTaskStart As Boolean
        Get
            Return _EnableManualMyriadTaskStart
        End Get
        Set(value As Boolean)
            If Not _EnableManualMyriadTaskStart.Equals(value) Then
                _EnableManualMyriadTaskStart = value
                NotifyPropertyChanged("EnableManualMyriadTaskStart")
            End If
        End Set
    End Property

    Private _StartPlayoutDaemon As Boolean
    Public Property StartPlayoutDaemon As Boolean
        Get
            Return _StartPlayoutDaemon
        End Get
        Set(value As Boolean)
            If Not _StartPlayoutDaemon.Equals(value) Then
                _StartPlayoutDaemon = value
                NotifyPropertyChanged("StartPlayoutDaemon")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Starts True, unlike the other flags, matching the True default that LoadProfile uses when
    ''' the element is missing.
    ''' </summary>
    Private _StartPlayoutLogPlaying As Boolean = True
    Public Property StartPlayoutLogPlaying As Boolean
        Get
            Return _StartPlayoutLogPlaying
        End Get
        Set(value As Boolean)
            If Not _StartPlayoutLogPlaying.Equals(value) Then
                _StartPlayoutLogPlaying = value
                NotifyPropertyChanged("StartPlayoutLogPlaying")
            End If
        End Set
    End Property
    Private _PlayoutStationId As Integer
    Public Property PlayoutStationId As Integer
        Get
            Return _PlayoutStationId
        End Get
        Set(value As Integer)
            If Not _PlayoutStationId.Equals(value) Then
                _PlayoutStationId = value
                NotifyPropertyChanged("PlayoutStationId")
            End If
        End Set
    End Property
    Private _StartResDaemon As Boolean
    Public Property StartResDaemon As Boolean
        Get
            Return _StartResDaemon
        End Get
        Set(value As Boolean)
            If Not _StartResDaemon.Equals(value) Then
                _StartResDaemon = value
                NotifyPropertyChanged("StartResDaemon")
            End If
        End Set
    End Property
    Private _StartAutoImporterDaemon As Boolean
    Public Property StartAutoImporterDaemon As Boolean
        Get
            Return _StartAutoImporterDaemon
        End Get
        Set(value As Boolean)
            If Not _StartAutoImporterDaemon.Equals(value) Then
                _StartAutoImporterDaemon = value
                NotifyPropertyChanged("StartAutoImporterDaemon")
            End If
        End Set
    End Property
    Private _StartOcpDaemon As Boolean
    Public Property StartOcpDaemon As Boolean
        Get
            Return _StartOcpDaemon
        End Get
        Set(value As Boolean)
            If Not _StartOcpDaemon.Equals(value) Then
                _StartOcpDaemon = value
                NotifyPropertyChanged("StartOcpDaemon")
            End If
        End Set
    End Property
    Private _OcpStationIds As List(Of Integer)
    Public Property OcpStationIds As List(Of Integer)
        Get
            ' Created lazily, so the getter never returns Nothing, even after Nothing was assigned
            ' through the setter.
            If _OcpStationIds Is Nothing Then _OcpStationIds = New List(Of Integer)
            Return _OcpStationIds
        End Get
        Set(value As List(Of Integer))
            ' List.Equals compares references, so assigning the same list instance raises no
            ' event. In-place edits, such as LoadProfile's Clear and Add, also raise none.
            If _OcpStationIds Is Nothing OrElse Not _OcpStationIds.Equals(value) Then
                _OcpStationIds = value
                NotifyPropertyChanged("OcpStationIds")
            End If
        End Set
    End Property
    ''' <summary>
    ''' Looks first in the parent of the application folder, for example app folder C:\Svc\Bin gives
    ''' C:\Svc plus the daemon subfolders. It then tries a fixed folder and returns an empty string
    ''' if neither file exists. The other three path getters follow the same order.
    ''' </summary>
    Public Function GetOcpDPath() As String
        Dim possibleFile As String
        possibleFile = Path.Combine(Directory.GetParent(My.Application.Info.DirectoryPath).FullName, "Myriad Daemons", "MyriadOCP", "MyriadOCP6d.exe")
        If Not CheckFileExists(possibleFile) Then
            possibleFile = Path.Combine("C:\GaldeLioPreviews\Myriad Playout v6\Daemons\Debug\OCPd", "MyriadOCP6d.exe")
            If Not CheckFileExists(possibleFile) Then possibleFile = ""
        End If
        ' With a debugger attached, this fixed path is returned whatever the earlier checks found,
        ' and its existence is not checked here.
        If Debugger.IsAttached Then possibleFile = "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadOCP6d\bin\Debug\MyriadOCP6d.exe"
        Return possibleFile
    End Function
    Public Function GetAutoImporterDPath() As String
        Dim possibleFile As String
        possibleFile = Path.Combine(Directory.GetParent(My.Application.Info.DirectoryPath).FullName, "Myriad Daemons", "MyriadAutoImporter", "MyriadAutoImporter6d.exe")
        If Not CheckFileExists(possibleFile) Then
            possibleFile = Path.Combine("C:\GaldeLioPreviews\Myriad Playout v6\Daemons\Debug\AutoImporterd", "MyriadAutoImporter6d.exe")
            If Not CheckFileExists(possibleFile) Then possibleFile = ""
        End If
        If Debugger.IsAttached Then possibleFile = "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadAutoImporter6d\bin\Debug\MyriadAutoImporter6d.exe"
        Return possibleFile
    End Function
    Public Function GetResDPath() As String
        Dim possibleFile As String
        possibleFile = Path.Combine(Directory.GetParent(My.Application.Info.DirectoryPath).FullName, "Myriad Daemons", "MyriadRES", "MyriadRES6d.exe")
        If Not CheckFileExists(possibleFile) Then
            possibleFile = Path.Combine("C:\GaldeLioPreviews\Myriad Playout v6\Daemons\Debug\RESd", "MyriadRES6d.exe")
            If Not CheckFileExists(possibleFile) Then possibleFile = ""
        End If
        If Debugger.IsAttached Then possibleFile = "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRES6d\bin\Debug\MyriadRES6d.exe"
        Return possibleFile
    End Function
    Public Function GetPlayoutDPath() As String
        Dim possibleFile As String
        possibleFile = Path.Combine(Directory.GetParent(My.Application.Info.DirectoryPath).FullName, "Myriad Daemons", "MyriadPlayout", "MyriadPlayout6d.exe")
        If Not CheckFileExists(possibleFile) Then
            possibleFile = Path.Combine("C:\GaldeLioPreviews\Myriad Playout v6\Daemons\Debug\Playoutd", "MyriadPlayout6d.exe")
            If Not CheckFileExists(possibleFile) Then possibleFile = ""
        End If
        If Debugger.IsAttached Then possibleFile = "D:\Developer\Repos\MyriadPlayout6\MyriadPlayout6d\bin\Debug\MyriadPlayout6d.exe"
        Return possibleFile
    End Function

    ''' <summary>
    ''' Re-checks the path returned by the getter, since under a debugger that path was never
    ''' checked for existence.
    ''' </summary>
    Public ReadOnly Property IsPlayoutDaemonInstalled As Boolean
        Get
            Return CheckFileExists(GetPlayoutDPath())
        End Get
    End Property
    Public ReadOnly Property IsResDaemonInstalled As Boolean
        Get
            Return CheckFileExists(GetResDPath())
        End Get
    End Property
    Public ReadOnly Property IsOcpDaemonInstalled As Boolean
        Get
            Return CheckFileExists(GetOcpDPath())
        End Get
    End Property
    Public ReadOnly Property IsAutoImporterDaemonInstalled As Boolean
        Get
            Return CheckFileExists(GetAutoImporterDPath())
        End Get
    End Property
    ''' <summary>
    ''' True as soon as any one daemon is found. The checks run in order and stop at the first
    ''' executable present.
    ''' </summary>
    Public ReadOnly Property IsDaemonsInstalled As Boolean
        Get
            If CheckFileExists(GetPlayoutDPath()) Then Return True
            If CheckFileExists(GetResDPath()) Then Return True
            If CheckFileExists(GetAutoImporterDPath()) Then Return True
            If CheckFileExists(GetOcpDPath()) Then Return True
            Return False
        End Get
    End Property
End Class
