' Builds an output from an INI file whose [General] Type value picks the output class, and returns
' Nothing for any type it does not build. Only IP serial and HTTP outputs are produced, with their
' settings read from the same file.
Imports System.IO
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.OCP
Imports GaldeLio.MyriadDatabaseCore6.OCP.Outputs

Namespace Outputs
Public Class CustomOutputFactory
	Public Shared Function CreateFromFile(ByVal filename As String, ByVal silentMode As Boolean) As OcpOutputBase
		If Not File.Exists(filename) Then Return Nothing

		Dim f As New cINIFile(filename)

		Dim tOut As MyriadDatabaseCore6.OCP.OutputTypeEnum
		' Enum.TryParse also accepts numeric text, so a number that names no member parses and
		' then falls through the Select Case to Nothing.
		If Not [Enum].TryParse(Of MyriadDatabaseCore6.OCP.OutputTypeEnum)(f.ReadString("General", "Type", -1), tOut) Then Return Nothing
		If tOut = MyriadDatabaseCore6.OCP.OutputTypeEnum.SapTicode Then Return Nothing
		Select Case tOut
			Case MyriadDatabaseCore6.OCP.OutputTypeEnum.IpSerialOut
				Return New IpSerialOutput With {
					.Settings = MyriadDatabaseCore6.OCP.OcpShared.CreateSettingsFromFile(tOut, f, silentMode)
				}
			Case MyriadDatabaseCore6.OCP.OutputTypeEnum.Http
				Return New HttpOutput With {
					.Settings = MyriadDatabaseCore6.OCP.OcpShared.CreateSettingsFromFile(tOut, f, silentMode)
				}
		End Select

		Return Nothing
	End Function
End Class
End Namespace
