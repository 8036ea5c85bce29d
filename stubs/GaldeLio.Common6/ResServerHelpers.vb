' Stand-in for the maker's GaldeLio.Common6 library (not served by any registry): the application-log
' levels, live-metrics event and registry string read the remote edit server (part 005) uses. No
' live-metrics service is reached (the program's keys are placeholders); the registry read is real.
Imports Microsoft.Win32

Namespace GaldeLio.MyriadMediaEngineCore6

    Partial Public Structure AppLogItemStruct
        ''' <summary>The heading that marks an information line.</summary>
        Public Const InfoLevel As String = "info"
        ''' <summary>The heading that marks a warning line.</summary>
        Public Const WarnLevel As String = "warn"

        ''' <summary>The line's level or source, as given in its heading.</summary>
        Public ReadOnly Property SourceInfo As String
            Get
                Return If(Heading, "")
            End Get
        End Property
    End Structure

End Namespace

Namespace GaldeLio.Common6

    Partial Public Class Metrics

        ''' <summary>Writes the event as a debug line; no live-metrics service is reached here.</summary>
        Public Shared Sub LiveMetricsTrackEvent(eventName As String, properties As Dictionary(Of String, String))
            Debug.WriteLine($"Live metrics: {eventName}")
        End Sub

    End Class

    Partial Public Class BRRegistry

        ''' <summary>The string value, or <paramref name="defaultValue"/> when the key or value is missing.</summary>
        Public Shared Function ReadString(hive As HiveConstants, keyName As String, valueName As String, defaultValue As String) As String
            Return ReadValue(hive, keyName, valueName, defaultValue)
        End Function

    End Class

End Namespace
