' Stand-in for the maker's GaldeLio.AudioMonitorCore6 library (not served by any registry): the
' audio monitor's settings and sources. Audio capture (line in, loopback, remote TCP stream) needs
' Windows' audio stack, so the monitors here capture nothing; the settings and their XML form are
' plain data, written and read for real.
Imports System.Windows
Imports System.Xml.Linq

Namespace GaldeLio.AudioMonitorCore6

    Partial Public Class AudioMonitorSource

        Public Enum SourceTypeEnum
            LineIn
            LoopbackCapture
            RemoteTCPStream
        End Enum

        Public Property SourceType As SourceTypeEnum

    End Class

    Partial Public Class AudioMonitorSettings

        Public Property DefaultCaption As String = ""

        Public Property Source As New AudioMonitorSource

        ''' <summary>The settings as XML; the stand-in always writes every setting, whatever <paramref name="includeAll"/> asks.</summary>
        Public Function GetXml(includeAll As Boolean) As XElement
            Return New XElement("audioMonitor",
                                New XElement("defaultCaption", DefaultCaption),
                                New XElement("sourceType", Source.SourceType))
        End Function

        ''' <summary>Reads back what GetXml wrote; anything missing keeps its current value.</summary>
        Public Sub SetXml(xml As XNode)
            Dim root = TryCast(xml, XElement)
            If root Is Nothing Then Return
            DefaultCaption = XmlFn.ReadXmlValue(root, "defaultCaption", DefaultCaption)
            Source.SourceType = XmlFn.ReadXmlValue(root, "sourceType", Source.SourceType)
        End Sub

    End Class

    Partial Public MustInherit Class AudioMonitorBase

        Public ReadOnly Property Settings As AudioMonitorSettings

        Protected Sub New(settings As AudioMonitorSettings)
            _Settings = settings
        End Sub

    End Class

    Partial Public Class AudioMonitorLineIn
        Inherits AudioMonitorBase

        Public Sub New(settings As AudioMonitorSettings)
            MyBase.New(settings)
        End Sub

    End Class

    Partial Public Class AudioMonitorLoopbackCapture
        Inherits AudioMonitorBase

        Public Sub New(settings As AudioMonitorSettings)
            MyBase.New(settings)
        End Sub

    End Class

    Partial Public Class AudioMonitorRemoteTCP
        Inherits AudioMonitorBase

        Public Sub New(settings As AudioMonitorSettings)
            MyBase.New(settings)
        End Sub

    End Class

    Partial Public Class AudioMonitorMethods

        ''' <summary>
        ''' The settings dialog. Its audio device lists need Windows, so the stand-in shows nothing
        ''' and returns Nothing, as a cancelled dialog does.
        ''' </summary>
        Public Shared Function ShowSettings(owner As Window, settingsXml As XElement, showSource As Boolean, showCaption As Boolean) As XElement
            Return Nothing
        End Function

    End Class

End Namespace
