Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadPlayoutCore6

''' <summary>
''' Playout settings for the desktop build. The fixed values in ApplyRequiredSettings are
''' reapplied both on construction and after every XML load, so stored values for those three
''' settings never take effect.
''' </summary>
Public Class PlayoutSettings
    Inherits PlayoutEngineSettingsBase

    Protected Overrides Function LoadSettingsFromXML(ByVal xDoc As XDocument) As Boolean

        If xDoc Is Nothing Then Return False

        ' The base load must run first so that ApplyRequiredSettings overwrites the values it
        ' loaded.
        MyBase.LoadSettingsFromXML(xDoc)

        ApplyRequiredSettings()

        Return True

    End Function

    Private Sub ApplyRequiredSettings()
        'Apply the settings we need for desktop
        MyBase.OnAirControl.ControlMode = OnAirControl.ControlModeEnum.Web Or OnAirControl.ControlModeEnum.Desktop
        MyBase.Connections.ServiceHostHttpEnabled = True 'We must have the service host HTTP channel open in Playout for VM server commands
        MyBase.Startup.AutoOpenDatabase = True ' True for Playout D (but should be false for normal Playout).

    End Sub

    Protected Overrides Function StoreSettingsIntoXML(xml As XElement) As Boolean

        If xml Is Nothing Then Return False

        MyBase.StoreSettingsIntoXML(xml)

        Return True

    End Function

    Public Overrides Function LoadLegacyProfile(ByVal profile As String) As Boolean

        ' An empty profile returns the function's default value, False, without calling the
        ' base class.
        If profile = "" Then Exit Function 'New database - no settings here

        MyBase.LoadLegacyProfile(profile)

        Return True

    End Function

    ''' <summary>
    ''' Serialization gets a Playout software type. ApplyRequiredSettings is still applied when
    ''' the XML is loaded.
    ''' </summary>
    <Obsolete("This Is here For serialization, use the New overload With softwareType instead")>
    Public Sub New()
        MyBase.New(LocationInfo.SoftwareTypeEnum.Playout)
    End Sub

    ''' <summary>
    ''' The required settings are applied here as well as on load, so a fresh instance that
    ''' never loads XML also has them.
    ''' </summary>
    Public Sub New(softwareType As LocationInfo.SoftwareTypeEnum)
        MyBase.New(softwareType)

        'Hard code the settings we need
        ApplyRequiredSettings()

    End Sub

    Public Overrides Sub FillMetricsStatistics(props As Dictionary(Of String, String))

        MyBase.FillMetricsStatistics(props)

    End Sub

End Class
