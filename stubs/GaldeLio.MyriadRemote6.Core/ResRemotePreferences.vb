' Stand-in for the maker's GaldeLio.MyriadRemote6.Core library (not served by any registry): a
' remote user's preferences, kept as JSON in the user's folder. Loading and saving do the file work
' for real with Newtonsoft.Json.
Imports Newtonsoft.Json

Namespace GaldeLio.MyriadRemote6.Core

    Partial Public Class RemotePreferences

        <JsonIgnore>
        Public Property FileName As String = ""

        Public Sub New()
        End Sub

        Public Sub New(fileName As String)
            Me.FileName = fileName
        End Sub

        ''' <summary>Reads the preferences from a JSON file (Nothing when the file does not exist).</summary>
        Public Shared Async Function LoadFromFile(fileName As String) As Task(Of RemotePreferences)
            If Not IO.File.Exists(fileName) Then Return Nothing
            Dim text As String
            Using reader As New IO.StreamReader(fileName)
                text = Await reader.ReadToEndAsync().ConfigureAwait(False)
            End Using
            Dim result = JsonConvert.DeserializeObject(Of RemotePreferences)(text)
            If result IsNot Nothing Then result.FileName = fileName
            Return result
        End Function

        Public Sub Save()
            If String.IsNullOrEmpty(FileName) Then Exit Sub
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(FileName))
            IO.File.WriteAllText(FileName, JsonConvert.SerializeObject(Me, Formatting.Indented))
        End Sub

    End Class

End Namespace
