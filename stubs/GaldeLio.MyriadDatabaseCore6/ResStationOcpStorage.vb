' Stand-in for the maker's GaldeLio.MyriadDatabaseCore6 library (not served by any registry): a
' station's now-playing outputs as part 005's OCP pieces list, read, write and delete them in the
' OCP store (kept in memory, beside the stations' OCP settings), the output kinds a station can add
' under the output rules, and an output kind's name in words.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6.OCP.Outputs
Imports Newtonsoft.Json.Linq

Namespace GaldeLio.MyriadDatabaseCore6.OCP

    Partial Public Class OcpStorage

        Private Class StoredOutput
            Public Property StationId As Integer
            Public Property OutputType As OutputTypeEnum
            Public Property Settings As OcpOutputSettingsBase
        End Class

        Private ReadOnly _Outputs As New Concurrent.ConcurrentDictionary(Of Integer, StoredOutput)
        Private _LastOutputReference As Integer

        ''' <summary>The station's outputs, as the output list shows them.</summary>
        Public Function ReadOutputInfosAsync(stationId As Integer) As Task(Of ObjectResult(Of List(Of OCPOutputInfo)))
            Dim infos = _Outputs.Where(Function(o) o.Value.StationId = stationId).OrderBy(Function(o) o.Key).
                                 Select(Function(o) New OCPOutputInfo With {.Reference = o.Key, .StationId = stationId, .OutputType = o.Value.OutputType,
                                                                           .OutputTypeReference = If(o.Value.Settings?.OutputTypeReference, ""),
                                                                           .Description = If(o.Value.Settings?.Name, ""), .IsEnabled = True}).ToList()
            Return Task.FromResult(New ObjectResult(Of List(Of OCPOutputInfo))(infos))
        End Function

        ''' <summary>The output's settings; Nothing when no output has the reference.</summary>
        Public Function ReadOutputSettingsAsync(reference As Integer) As Task(Of OcpOutputSettingsBase)
            Dim output As StoredOutput = Nothing
            Return Task.FromResult(If(_Outputs.TryGetValue(reference, output), output.Settings, Nothing))
        End Function

        ''' <summary>Writes an output's settings (a new output when their reference is 0) and answers the output's reference.</summary>
        Public Function WriteOutputSettingsAsync(stationId As Integer, outputType As OutputTypeEnum, settings As Object, params As WriteOcpOutputParams) As Task(Of Integer)
            Dim typed = TryCast(settings, OcpOutputSettingsBase)
            If typed Is Nothing AndAlso TypeOf settings Is JObject Then
                typed = CType(DirectCast(settings, JObject).ToObject(If(OcpShared.CreateSettingsOfType(outputType)?.GetType(), GetType(OcpOutputSettingsBase))), OcpOutputSettingsBase)
            End If
            If typed Is Nothing Then Return Task.FromResult(0)
            If typed.Reference <= 0 Then typed.Reference = Threading.Interlocked.Increment(_LastOutputReference)
            _Outputs(typed.Reference) = New StoredOutput With {.StationId = stationId, .OutputType = outputType, .Settings = typed}
            Return Task.FromResult(typed.Reference)
        End Function

        Public Function DeleteOutputAsync(reference As Integer) As Task(Of Boolean)
            Dim removed As StoredOutput = Nothing
            Return Task.FromResult(_Outputs.TryRemove(reference, removed))
        End Function

    End Class

    ''' <summary>A kind of output a station can add: its kind, its name and the output's ini file, if any.</summary>
    Public Class OutputTypeInfo
        Public Property Type As OutputTypeEnum
        Public Property Text As String = ""
        Public Property IniFilename As String = ""
        Public Property Icon As Object
    End Class

    Partial Public Class OutputTypeSummaryInfo
        Public Sub New()
        End Sub

        Public Sub New(info As OutputTypeInfo)
            OutputType = info.Type
            BaseOutputType = info.Type
            OutputTypeReference = If(info.IniFilename, "")
        End Sub
    End Class

    Partial Public Class OcpShared

        ''' <summary>The settings class of an output kind, new; Nothing for a kind without settings.</summary>
        Public Shared Function CreateSettingsOfType(outputType As OutputTypeEnum) As OcpOutputSettingsBase
            Return CreateSettings(outputType)
        End Function

        ''' <summary>The output kinds the output rules still allow beside the station's existing outputs.</summary>
        Public Shared Function GetOutputTypesAsync(isProMode As Boolean, existing As List(Of OutputTypeSummaryInfo)) As Task(Of List(Of OutputTypeInfo))
            Dim kinds = [Enum].GetValues(GetType(OutputTypeEnum)).Cast(Of OutputTypeEnum).Distinct().Where(Function(t) t <> OutputTypeEnum.None).
                              Where(Function(t) IsOutputAllowed(isProMode, existing, t, t, "") = OutputIsAllowedResultEnum.Allowed).
                              Select(Function(t) New OutputTypeInfo With {.Type = t, .Text = t.ToEnglish()}).ToList()
            Return Task.FromResult(kinds)
        End Function

    End Class

    Public Module OutputTypeExtensions
        ''' <summary>The output kind's name in words (its enum name).</summary>
        <Runtime.CompilerServices.Extension>
        Public Function ToEnglish(outputType As OutputTypeEnum) As String
            Return outputType.ToString()
        End Function
    End Module

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.OCP.Outputs

    Partial Public Class OcpOutputSettingsBase
        ''' <summary>The output these settings are stored as (0 until first written).</summary>
        Public Property Reference As Integer
    End Class

End Namespace
