' Stand-in for the IniFile library (not served by any registry): an INI document of sections and
' properties that part 009 (the news library) builds and saves for the CMS publisher. It writes
' the plain INI text for real.
Namespace IniFile

    Public Class Ini
        Inherits List(Of Section)

        ''' <summary>Writes "[Section]" lines followed by "Name=Value" lines.</summary>
        Public Sub SaveTo(fileName As String)
            IO.File.WriteAllText(fileName, ToString())
        End Sub

        Public Overrides Function ToString() As String
            Dim sb As New Text.StringBuilder
            For Each s In Me
                sb.AppendLine($"[{s.Name}]")
                For Each p In s
                    sb.AppendLine($"{p.Name}={p.Value}")
                Next
                sb.AppendLine()
            Next
            Return sb.ToString()
        End Function

    End Class

    Public Class Section
        Inherits List(Of [Property])

        Public Sub New(name As String)
            Me.Name = name
        End Sub

        Public ReadOnly Property Name As String

    End Class

    Public Class [Property]

        Public Sub New(name As String, value As Object)
            Me.Name = name
            Me.Value = If(value Is Nothing, "", Convert.ToString(value, Globalization.CultureInfo.InvariantCulture))
        End Sub

        Public ReadOnly Property Name As String
        Public ReadOnly Property Value As String

    End Class

End Namespace
