' Stand-in for the maker's GaldeLio.MyriadPlayoutCore6 library (not served by any registry): a custom
' OCP output preset (an .ini file in the CustomOutputs folder) read into the settings of its output
' kind, as part 005's OCP pieces make a new output from a preset.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6.OCP
Imports GaldeLio.MyriadDatabaseCore6.OCP.Outputs

Namespace GaldeLio.MyriadPlayoutCore6.Helpers

    Public Module OcpOutputPresets

        ''' <summary>The preset's settings: its [General] Type names the output kind; Nothing for a missing file or an unknown kind.</summary>
        Public Function CreateFromFile(fileName As String) As OcpOutputSettingsBase
            If Not IO.File.Exists(fileName) Then Return Nothing
            Dim file As New cINIFile(fileName)
            Dim outputType As OutputTypeEnum
            If Not [Enum].TryParse(file.ReadString("General", "Type", ""), True, outputType) Then Return Nothing
            Return OcpShared.CreateSettingsFromFile(outputType, file)
        End Function

    End Module

End Namespace
