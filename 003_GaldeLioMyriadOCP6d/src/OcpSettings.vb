' Holds one profile's settings, loading them from and saving them to an OcpSettings.xml file in
' that profile's local files directory. LoadProfileAsync must run first: it sets the file path,
' copies the Myriad5 file across if the current one is absent, reads the startup values and
' station ids, then calls ReadStationsAsync to look each id up in the database. SaveProfile writes
' the startup values and the ids of the loaded Stations back into the same file. The property
' setters raise PropertyChanged only when a value really changes.
Imports System.ComponentModel
Imports System.IO

Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadMediaEngineCore6.MediaEngCoreShared
Imports System.Xml.Linq

Public Class OcpSettings
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Default name, overwritten by LoadProfileAsync, which also falls back to this same name when
    ''' given a blank one.
    ''' </summary>
    Public ProfileName As String = "Profile1"
    ''' <summary>
    ''' The reference is read-only, but its contents are cleared and refilled on each load.
    ''' </summary>
    Public ReadOnly StationIds As New List(Of Integer)

    ''' <summary>
    ''' Stays empty until LoadProfileAsync sets it, and while empty SaveProfile returns False
    ''' without writing.
    ''' </summary>
    Private _SettingsFileName As String = ""
    Private _Stations As New List(Of StationInfo)
    Private _InitialDatabase As String = ""
    Private _MinimiseToSystemTray As Boolean = True

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged
    Protected Friend Sub NotifyPropertyChanged(propName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propName))
    End Sub


    Public Function GetSettingsFilename() As String
        Return _SettingsFileName
    End Function

    ''' <summary>
    ''' The setter swaps the whole list and raises no PropertyChanged.
    ''' </summary>
    Public Property Stations As List(Of StationInfo)
        Get
            Return _Stations
        End Get
        Set(value As List(Of StationInfo))
            _Stations = value
        End Set
    End Property

    ''' <summary>
    ''' to update settings file when a setting is changed
    ''' </summary>
    Public Function SaveProfile() As Boolean
        If _SettingsFileName = "" Then Return False
        BRDebug.EnterMethod()
        Dim xDoc As XDocument = Nothing
        ' The existing file is loaded first so that other elements under its root are kept. The
        ' share flags allow the read even while another handle has the file open. A failed read is
        ' ignored and a new document is built instead.
        If File.Exists(_SettingsFileName) Then
            Try
                Using fs = File.Open(_SettingsFileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete)
                    xDoc = XDocument.Load(fs)
                End Using
            Catch ex As Exception
            End Try
        End If
        If xDoc Is Nothing Then
            xDoc = New XDocument
            xDoc.Add(New XElement("sharedSettings", ""))
        End If
        Dim ocp As XElement = xDoc.Root

        ' The startup element is emptied and rebuilt, so only these two values remain in it.
        Dim setElem As XElement = XmlFn.GetOrCreateElement(ocp, "startup")
        setElem.RemoveAll()

        setElem.Add(XmlFn.ToXElement(Me.InitialDatabase, "initialDatabase"))

        setElem.Add(XmlFn.ToXElement(Me.MinimiseToSystemTray, "minimiseToSystemTray"))

        ' Ids are taken from the loaded _Stations, not StationIds, so ids that ReadStationsAsync
        ' dropped are not saved. For example, ids 1, 2 and 3 with station 2 disabled are saved as
        ' 1 and 3.
        setElem = XmlFn.GetOrCreateElement(ocp, "stations")
        setElem.RemoveAll()
        For Each stn In _Stations
            setElem.Add(New XElement("station", New XElement("stationId", stn.StationId)))
        Next

        Try
            ocp.Save(_SettingsFileName)
            Return True
        Catch ex As Exception
            ' On failure the error is reported, silently when the command line asks for silent
            ' mode.
            BRDebug.ReportError(String.Format(My.Resources.GeneralResources.SavingSettingsToFilenameErrorText, _SettingsFileName), ex, My.Application.CmdLineSilent)
            BRDebug.ExitMethod("Failed")
            Return False
        End Try
    End Function

    Public Property InitialDatabase As String
        Get
            Return _InitialDatabase
        End Get
        Set(value As String)
            ' While the field is Nothing, any assignment is stored and raises a notification.
            ' Otherwise assigning an equal string does nothing.
            If _InitialDatabase Is Nothing OrElse Not _InitialDatabase.Equals(value) Then
                _InitialDatabase = value
                NotifyPropertyChanged("InitialDatabase")
            End If
        End Set
    End Property
    Public Property MinimiseToSystemTray As Boolean
        Get
            Return _MinimiseToSystemTray
        End Get
        Set(value As Boolean)
            If Not _MinimiseToSystemTray.Equals(value) Then
                _MinimiseToSystemTray = value
                NotifyPropertyChanged("MinimiseToSystemTray")
            End If
        End Set
    End Property


    Public Shared ReadOnly SharedHkcuRegistryKey As String = "SOFTWARE\GaldeLio\Profiles\(Shared)\Myriad v5\OCP"

    ''' <summary>
    ''' Returns False when the directory cannot be created, the file cannot be read, or no file
    ''' exists. Otherwise it returns True once the stations are read.
    ''' </summary>
    Public Overloads Async Function LoadProfileAsync(profName As String, silentMode As Boolean) As Task(Of Boolean)

        BRDebug.EnterMethod("ProfileName:" & profName)

        If String.IsNullOrWhiteSpace(profName) Then profName = "Profile1"
        ProfileName = profName

        Dim ocpLFD As String = MediaEngCoreShared.GetMyriadLocalFilesDirectory(profName, MyriadVersionEnum.Myriad6)
        Try
            If Not Directory.Exists(ocpLFD) Then
                BRDebug.Append("Creating " & ocpLFD)
                Directory.CreateDirectory(ocpLFD)
            End If
        Catch ex As Exception
            BRDebug.ReportError(String.Format(My.Resources.GeneralResources.CreatingTheFileLocationValueErrorText, ocpLFD), ex, silentMode)
            BRDebug.ExitMethod()
            Return False
        End Try

        ' The path is set before the file is checked, so after a False result for a missing file,
        ' SaveProfile can still create the file.
        _SettingsFileName = ocpLFD & "\OcpSettings.xml"

        If Not IO.File.Exists(_SettingsFileName) Then
            ' A copy that fails is ignored, which leaves the file missing and makes the load
            ' return False.
            Dim oldFn As String = Path.Combine(MediaEngCoreShared.GetMyriadLocalFilesDirectory(profName, MyriadVersionEnum.Myriad5), "OcpSettings.xml")
            If CheckFileExists(oldFn) Then
                Try
                    IO.File.Copy(oldFn, _SettingsFileName)
                Catch ex As Exception
                End Try
            End If
        End If

        If File.Exists(_SettingsFileName) Then
            Dim xDoc As XDocument
            Try
                Using fs = File.Open(_SettingsFileName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite Or FileShare.Delete)
                    xDoc = XDocument.Load(fs)
                End Using
            Catch ex As Exception
                BRDebug.ReportError(String.Format(My.Resources.GeneralResources.ReadingSettingsFromFilenameErrorText, _SettingsFileName), ex, silentMode)
                BRDebug.ExitMethod()
                Return False
            End Try

            If xDoc Is Nothing Then
                BRDebug.ExitMethod("no settings found")
                Return False
            End If

            Dim ocpElem As XElement
            ' Only the first startup element is read. Missing values fall back to an empty
            ' database name and True for the tray setting.
            ocpElem = Enumerable.FirstOrDefault(xDoc.Root.Elements("startup"))
            If ocpElem IsNot Nothing Then
                Me.InitialDatabase = XmlFn.ReadXmlValue(Of String)(ocpElem, "initialDatabase", "")
                Me.MinimiseToSystemTray = XmlFn.ReadXmlValue(Of Boolean)(ocpElem, "minimiseToSystemTray", True)
            End If

            ' The list is cleared even when there is no stations element, so such a file loads no
            ' ids.
            StationIds.Clear()
            ocpElem = Enumerable.FirstOrDefault(xDoc.Root.Elements("stations"))
            If ocpElem IsNot Nothing Then
                Const StationIdTagname = "stationId"
                Dim qry As IEnumerable(Of XElement) = ocpElem.Elements("station")
                For Each elem As XElement In qry
                    Dim stationId As Integer = XmlFn.ReadSettingFromXml(Of Integer)(elem, StationIdTagname, -1)
                    ' An id that is missing or unreadable becomes -1 and is skipped, while 0 is
                    ' kept. StationIds is cleared first, so each load replaces it.
                    If stationId > -1 Then
                        StationIds.Add(stationId)
                    End If
                Next
            End If

            Await ReadStationsAsync(silentMode)
        Else
            BRDebug.ExitMethod("no settings found")
            Return False
        End If

        Dim result As Boolean = True
        BRDebug.ExitMethod("result:" & result.ToString)
        Return result
    End Function


    Public Overloads Async Function ReadStationsAsync(silentMode As Boolean) As Task

        ' The list is filled only when it is Nothing or empty, so a second load with different ids
        ' leaves Stations unchanged.
        If _Stations Is Nothing OrElse _Stations.Count = 0 Then
            ' With no database open, Stations is left as it is.
            If My.Application.MyriadDatabase Is Nothing Then Return
            If _Stations Is Nothing Then _Stations = New List(Of StationInfo)

            For Each stationId In StationIds
                Dim stationInfo As StationInfo = Await My.Application.MyriadDatabase.ReadStationInfoAsync(stationId, silentMode)
                ' Ids that return no station, or a disabled one, are skipped.
                If stationInfo IsNot Nothing AndAlso stationInfo.IsEnabled Then
                    _Stations.Add(stationInfo)
                End If
            Next
        End If
    End Function
End Class
