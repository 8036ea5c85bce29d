' Stand-in for the maker's GaldeLio.MyriadRemote6.Core library (not served by any registry): a
' remote user's preferences, kept as JSON in the user's folder. Loading and saving do the file work
' for real with Newtonsoft.Json.
Imports GaldeLio.Common6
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

Namespace GaldeLio.MyriadRemote6.Core

    Partial Public Class RemotePreferences

        ''' <summary>The text preferences by key.</summary>
        Public Property Strings As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        ''' <summary>The number preferences by key.</summary>
        Public Property Numbers As New Dictionary(Of String, Double)(StringComparer.OrdinalIgnoreCase)

        Public Function GetPreferenceString(key As String, defaultValue As String) As StringResult
            Dim value As String = Nothing
            Return New StringResult(If(key IsNot Nothing AndAlso Strings.TryGetValue(key, value), value, defaultValue))
        End Function

        Public Function GetPreferenceNumber(key As String, defaultValue As Double) As DoubleResult
            Dim value As Double
            Return New DoubleResult(If(key IsNot Nothing AndAlso Numbers.TryGetValue(key, value), value, defaultValue))
        End Function

        Public Function SetPreferenceString(key As String, value As String) As BooleanResult
            If String.IsNullOrEmpty(key) Then Return New BooleanResult(False, "No key")
            Strings(key) = value
            Save()
            Return New BooleanResult(True)
        End Function

        Public Function SetPreferenceNumber(key As String, value As Double) As BooleanResult
            If String.IsNullOrEmpty(key) Then Return New BooleanResult(False, "No key")
            Numbers(key) = value
            Save()
            Return New BooleanResult(True)
        End Function

        Public Function DeletePreferenceString(key As String) As BooleanResult
            Dim removed = key IsNot Nothing AndAlso Strings.Remove(key)
            If removed Then Save()
            Return New BooleanResult(removed)
        End Function

        Public Function DeletePreferenceNumber(key As String) As BooleanResult
            Dim removed = key IsNot Nothing AndAlso Numbers.Remove(key)
            If removed Then Save()
            Return New BooleanResult(removed)
        End Function

        Public Function ClearAllPreferences() As BooleanResult
            Strings.Clear()
            Numbers.Clear()
            Save()
            Return New BooleanResult(True)
        End Function

    End Class

End Namespace
