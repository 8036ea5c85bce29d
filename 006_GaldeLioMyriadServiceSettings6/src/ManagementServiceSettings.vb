' Keeps one profile's service start-up options (initial database, a manual task-start flag, which
' daemons to start and their station IDs) in an XML file inside that profile's local files
' directory. LoadProfile must run first: it resolves the profile directory, creates it if needed,
' renames a file with the older name, records the file path and fills the properties. SaveProfile
' writes the properties back to that path. Every property setter raises PropertyChanged only when
' the value changes, so a bound UI sees loaded values. The daemon path helpers find each daemon
' executable next to the application folder, and the IsXxxInstalled properties depend on them.
Imports System.ComponentModel
Imports GaldeLio.Common6
Imports System.Xml
Imports System.Xml.Linq
Imports GaldeLio.MyriadMediaEngineCore6
Imports System.IO

Public Class ManagementServiceSettings
    Implements INotifyPropertyChanged

#Region "Property Changed"
    ''' <summary>
    ''' Raised only by NotifyPropertyChanged, which each property setter calls after its stored
    ''' value changes.
    ''' </summary>
    Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    '''  Notifies any clients that a particular property value has changed, eg. <code>MyClass.NotifyPropertyChanged("SomeProperty")</code>
    ''' </summary>
    ''' <param name="propName">The name of the property that has changed.</param>
    Protected Friend Sub NotifyPropertyChanged(ByVal propName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propName))
    End Sub
#End Region

    ''' <summary>
    ''' A plain field, so changing it raises no PropertyChanged. LoadProfile overwrites it with the
    ''' name it used, after applying the default.
    ''' </summary>
    Public ProfileName As String = "Profile1"

#Region "IO"
    ''' <summary>
    ''' Stays empty until LoadProfile gets past creating the directory. SaveProfile returns False
    ''' while it is empty, so a failed or skipped load also stops saving.
    ''' </summary>
    Private _SettingsFileName As String = ""
    Public Function GetSettingsFilename() As String
        Return _SettingsFileName
    End Function

    ''' <summary>
    ''' Returns True only when a settings file exists and parses. A missing file gives False with no
    ''' error, but the file path is still recorded, so a later SaveProfile creates the file.
    ''' Directory, read and parse failures return a BooleanResult built from the exception, carrying
    ''' the ReportError text.
    ''' </summary>
    Public Function LoadProfile(profileName As String) As BooleanResult
        Dim msg As String = "ProfileName:" & profileName
        EnterMethod(msg)

        ' Null or empty input falls back to "Profile1", the same default the ProfileName field
        ' starts with.
        If String.IsNullOrEmpty(profileName) OrElse profileName = "" Then
            profileName = "Profile1"
        End If
        Me.ProfileName = profileName

        Dim myriadServicePath As String = MediaEngCoreShared.GetMyriadLocalFilesDirectory(profileName, MediaEngCoreShared.MyriadVersionEnum.Myriad_v6)
        Try
            If Directory.Exists(myriadServicePath) = False Then
                msg = "Creating " & myriadServicePath
                Append(msg, DebugMode.Info, DebugIndent.None)
                Directory.CreateDirectory(myriadServicePath)
            End If
        Catch ex As Exception
            ' Returns before _SettingsFileName is set, so SaveProfile keeps refusing after this
            ' failure.
            Dim result As String = ReportError(String.Format(Localisation.My.Resources.GeneralResources.CreatingTheFileLocationValueErrorText, myriadServicePath), ex, True)
            ExitMethod()
            Return New BooleanResult(ex) With {.FailMessage = result}
        End Try

        _SettingsFileName = Path.Combine(myriadServicePath, "ManagementServiceSettings.xml")
        ' Migration: a file with the older name is renamed to the new name only when no new-named
        ' file exists yet. That keeps an existing new file from being overwritten.
        If File.Exists(_SettingsFileName) = False Then
            Dim oldFName As String = Path.Combine(myriadServicePath, "PlayoutManagementServiceSettings.xml")
            If File.Exists(oldFName) Then
                File.Move(oldFName, _SettingsFileName)
            End If
        End If

        If File.Exists(_SettingsFileName) Then
            Dim doc As XDocument
            Try
                ' FileShare.ReadWrite Or Delete lets the file be read while another process holds
                ' it open for writing or deleting.
                Using stream As FileStream = File.Open(_SettingsFileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete)
                    doc = XDocument.Load(stream)
                End Using
            Catch ex As Exception
                Dim result As String = ReportError("reading the settings from " & _SettingsFileName, ex, True)
                ExitMethod()
                Return New BooleanResult(ex) With {.FailMessage = result}
            End Try
            If doc IsNot Nothing Then
                ' Each section is optional. A missing section leaves the matching properties at
                ' their current values rather than resetting them to the defaults below.
                Dim e As XElement = doc.Root.Elements("startup").FirstOrDefault
                If e IsNot Nothing Then
                    InitialDatabase = ReadXmlValue(e, "initialDatabase", "")
                End If

                e = doc.Root.Elements("myriadTasks").FirstOrDefault
                If e IsNot Nothing Then
                    EnableManualMyriadTaskStart = ReadXmlValue(Of Boolean)(e, "enableManualMyriadTaskStart", False)
                End If

                Const DaemonsElementName As String = "daemons"
                e = doc.Root.Elements(DaemonsElementName).FirstOrDefault
                If e IsNot Nothing Then
                    StartPlayoutDaemon = ReadXmlValue(Of Boolean)(e, "startPlayout", False)
                    ' Defaults to True, which matches the field initialiser of
                    ' _StartPlayoutLogPlaying.
                    StartPlayoutLogPlaying = ReadXmlValue(Of Boolean)(e, "startPlayoutLogPlaying", True)
                    PlayoutStationId = ReadXmlValue(Of Integer)(e, "playoutStationId", 0)
                    StartResDaemon = ReadXmlValue(Of Boolean)(e, "startRes", False)
                    StartAutoImporterDaemon = ReadXmlValue(Of Boolean)(e, "startAutoImporter", False)
                    StartOcpDaemon = ReadXmlValue(Of Boolean)(e, "startOcp", False)
                    ' Cleared only when the daemons section exists. Without that section the list
                    ' keeps whatever it held before.
                    OcpStationIds.Clear()
                    Dim idsList As String = ReadXmlValue(e, "ocpStationIds", "")
                    ' A string comparison: every non-empty string sorts above "", so this tests
                    ' for a non-empty list.
                    If idsList > "" Then
                        Dim ids As String() = idsList.Split(","c)
                        For Each sid In ids
                            ' Val reads the leading number and skips spaces. For "3, 5,x" it gives
                            ' 3, 5 and 0, because text that is not a number reads as 0.
                            OcpStationIds.Add(CInt(Val(sid)))
                        Next
                    End If
                    ' An empty or absent list becomes the single ID 0, so after a load with a
                    ' daemons section the list always has at least one entry.
                    If OcpStationIds.Count = 0 Then
                        OcpStationIds.Add(0)
                    End If
                End If

                Dim result As Boolean = True
                msg = "result:" & result.ToString
                ExitMethod(msg)
                Return New BooleanResult(result)
            End If
        End If

        msg = "no settings found"
        ExitMethod(msg)
        Return New BooleanResult(False)
    End Function

    ''' <summary>
    ''' Rewrites only the three sections this class owns. Any other elements already under the root
    ''' are kept, because the existing file is loaded and edited rather than replaced.
    ''' </summary>
    Public Function SaveProfile() As BooleanResult
        EnterMethod()
        If _SettingsFileName = "" Then
            ExitMethod()
            Return New BooleanResult(False)
        End If

        ' An unreadable or corrupt file is dropped silently, and a new document with a
        ' serviceSettings root is used instead.
        Dim doc As XDocument = Nothing
        If File.Exists(_SettingsFileName) Then
            Try
                Using stream As FileStream = File.Open(_SettingsFileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete)
                    doc = XDocument.Load(stream)
                End Using
            Catch ex As Exception
                'Do Nothing Just make a new doc
            End Try
        End If
        If doc Is Nothing Then
            doc = New XDocument()
            doc.Add(New XElement("serviceSettings", ""))
        End If

        Dim settings As XElement = doc.Root
        Dim element As XElement = GetOrCreateElement(settings, "startup")
        ' RemoveAll clears each section's children and attributes first, so values no longer
        ' written do not linger next to the new ones.
        element.RemoveAll()
        element.Add(ToXElement(InitialDatabase, "initialDatabase"))

        element = GetOrCreateElement(settings, "myriadTasks")
        element.RemoveAll()
        element.Add(ToXElement(EnableManualMyriadTaskStart, "enableManualMyriadTaskStart"))

        element = GetOrCreateElement(settings, "daemons")
        element.RemoveAll()
        element.Add(ToXElement(StartPlayoutDaemon, "startPlayout"))
        element.Add(ToXElement(StartPlayoutLogPlaying, "startPlayoutLogPlaying"))
        element.Add(ToXElement(PlayoutStationId, "playoutStationId"))
        element.Add(ToXElement(StartResDaemon, "startRes"))
        element.Add(ToXElement(StartAutoImporterDaemon, "startAutoImporter"))
        element.Add(ToXElement(StartOcpDaemon, "startOcp"))
        ' Written as a comma-joined list, such as "3,5,0", which is the form LoadProfile splits on
        ' commas.
        element.Add(ToXElement(String.Join(",", OcpStationIds), "ocpStationIds"))

        Try
            ' Saves the root element, which writes it to the file as the whole document.
            settings.Save(_SettingsFileName)
        Catch ex As Exception
            Dim result As String = ReportError(String.Format(Localisation.My.Resources.GeneralResources.SavingSettingsToFilenameErrorText, _SettingsFileName), ex, False)
            ExitMethod("Failed")
            Return New BooleanResult(ex) With {.FailMessage = result}
        End Try
        ExitMethod()
        Return New BooleanResult(True)
    End Function

#End Region

#Region "Reliability Settings"

    Public Shared ReadOnly SharedHkcuRegistryKey As String = "SOFTWARE\GaldeLio\Profiles\(Shared)\Myriad v6\PlayoutManagementService"

#End Region

#Region "Startup"

    Private _InitialDatabase As String = ""
    Public Property InitialDatabase As String
        Get
            Return _InitialDatabase
        End Get
        Set(value As String)
            ' When the stored value is Nothing this always assigns and notifies, even if the new
            ' value is also Nothing.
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

#End Region

#Region "Daemons"

    Private _StartPlayoutDaemon As Boolean
    ''' <summary>
    ''' Starts as True so it matches the value LoadProfile uses when the element is missing.
    ''' </summary>
    Private _StartPlayoutLogPlaying As Boolean = True
    Private _PlayoutStationId As Integer
    Private _StartResDaemon As Boolean
    Private _StartAutoImporterDaemon As Boolean
    Private _StartOcpDaemon As Boolean
    Private _OcpStationIds As List(Of Integer)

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

    Public Property OcpStationIds As List(Of Integer)
        Get
            ' Created lazily, so the getter never returns Nothing, even after the setter stores
            ' Nothing. LoadProfile relies on this when it calls Clear and Add directly.
            If _OcpStationIds Is Nothing Then
                _OcpStationIds = New List(Of Integer)
            End If
            Return _OcpStationIds
        End Get
        Set(value As List(Of Integer))
            ' List.Equals compares references, so assigning a different list with the same
            ' contents still notifies. Changing the list in place through Add or Clear raises no
            ' notification.
            If _OcpStationIds Is Nothing OrElse Not _OcpStationIds.Equals(value) Then
                _OcpStationIds = value
                NotifyPropertyChanged("OcpStationIds")
            End If
        End Set
    End Property

    Public Function GetOcpDPath() As String
        ' Looks first in a "Myriad Daemons" folder beside the application's own folder. If that
        ' fails it tries a fixed fallback folder, and it returns "" when neither path exists.
        Dim fpath As String = Path.Combine(Directory.GetParent(My.Application.Info.DirectoryPath).FullName, "Myriad Daemons", "MyriadOCP", "MyriadOCP6d.exe")
        If CheckFileExists(fpath) = False Then
            fpath = Path.Combine("C:\GaldeLioPreviews\Myriad Playout v6\Daemons\Debug\OCPd", "MyriadOCP6d.exe")
            If CheckFileExists(fpath) = False Then
                fpath = ""
            End If
        End If
        ' With a debugger attached, the result is replaced by a fixed build-output path whether or
        ' not that file exists.
        If System.Diagnostics.Debugger.IsAttached Then
            fpath = "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadOCP6d\bin\Debug\MyriadOCP6d.exe"
        End If
        Return fpath
    End Function

    ''' <summary>
    ''' Same three-step lookup as GetOcpDPath, using the auto-importer's folder and executable name.
    ''' </summary>
    Public Function GetAutoImporterDPath() As String
        Dim fpath As String = Path.Combine(Directory.GetParent(My.Application.Info.DirectoryPath).FullName, "Myriad Daemons", "MyriadAutoImporter", "MyriadAutoImporter6d.exe")
        If CheckFileExists(fpath) = False Then
            fpath = Path.Combine("C:\GaldeLioPreviews\Myriad Playout v6\Daemons\Debug\AutoImporterd", "MyriadAutoImporter6d.exe")
            If CheckFileExists(fpath) = False Then
                fpath = ""
            End If
        End If
        If System.Diagnostics.Debugger.IsAttached Then
            fpath = "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadAutoImporter6d\bin\Debug\MyriadAutoImporter6d.exe"
        End If
        Return fpath
    End Function

    ''' <summary>
    ''' Same three-step lookup and debugger override, using the RES folder and executable name.
    ''' </summary>
    Public Function GetResDPath() As String
        Dim fpath As String = Path.Combine(Directory.GetParent(My.Application.Info.DirectoryPath).FullName, "Myriad Daemons", "MyriadRES", "MyriadRES6d.exe")
        If CheckFileExists(fpath) = False Then
            fpath = Path.Combine("C:\GaldeLioPreviews\Myriad Playout v6\Daemons\Debug\RESd", "MyriadRES6d.exe")
            If CheckFileExists(fpath) = False Then
                fpath = ""
            End If
        End If
        If System.Diagnostics.Debugger.IsAttached Then
            fpath = "D:\Developer\Repos\MyriadPlayout6\Tools\MyriadRES6d\bin\Debug\MyriadRES6d.exe"
        End If
        Return fpath
    End Function

    ''' <summary>
    ''' Same lookup again, for the playout executable. Its debugger path sits outside the Tools
    ''' folder the other three use.
    ''' </summary>
    Public Function GetPlayoutDPath() As String
        Dim fpath As String = Path.Combine(Directory.GetParent(My.Application.Info.DirectoryPath).FullName, "Myriad Daemons", "MyriadPlayout", "MyriadPlayout6d.exe")
        If CheckFileExists(fpath) = False Then
            fpath = Path.Combine("C:\GaldeLioPreviews\Myriad Playout v6\Daemons\Debug\Playoutd", "MyriadPlayout6d.exe")
            If CheckFileExists(fpath) = False Then
                fpath = ""
            End If
        End If
        If System.Diagnostics.Debugger.IsAttached Then
            fpath = "D:\Developer\Repos\MyriadPlayout6\MyriadPlayout6d\bin\Debug\MyriadPlayout6d.exe"
        End If
        Return fpath
    End Function


    ''' <summary>
    ''' Resolves the path again on every read, so the answer follows the file system at the time of
    ''' the call.
    ''' </summary>
    Public ReadOnly Property IsPlayoutDaemonInstalled As Boolean
        Get
            Return CheckFileExists(GetPlayoutDPath)
        End Get
    End Property

    Public ReadOnly Property IsResDaemonInstalled As Boolean
        Get
            Return CheckFileExists(GetResDPath)
        End Get
    End Property

    Public ReadOnly Property IsOcpDaemonInstalled As Boolean
        Get
            Return CheckFileExists(GetOcpDPath)
        End Get
    End Property

    Public ReadOnly Property IsAutoImporterDaemonInstalled As Boolean
        Get
            Return CheckFileExists(GetAutoImporterDPath)
        End Get
    End Property

    ''' <summary>
    ''' True as soon as any one of the four daemons is found. It checks playout, RES, auto-importer
    ''' and then OCP, and stops at the first hit.
    ''' </summary>
    Public ReadOnly Property IsDaemonsInstalled As Boolean
        Get
            If CheckFileExists(GetPlayoutDPath) Then
                Return True
            End If
            If CheckFileExists(GetResDPath) Then
                Return True
            End If
            If CheckFileExists(GetAutoImporterDPath) Then
                Return True
            End If
            If CheckFileExists(GetOcpDPath) Then
                Return True
            End If
            Return False
        End Get
    End Property

#End Region

End Class
