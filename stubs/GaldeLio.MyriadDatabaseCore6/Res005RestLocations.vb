' Stand-in for the maker's GaldeLio.MyriadDatabaseCore6 library (not served by any registry): the
' registered locations as part 005's Database controller reads them, of one kind of software or
' (none given) of every kind.
Namespace GaldeLio.MyriadDatabaseCore6

    Partial Public Class MyriadDatabase

        ''' <summary>The registered locations of a kind of software, or all of them when no kind is given (on the machine, when one is named).</summary>
        Public Function ReadLocationInfosAsync(softwareType As LocationInfo.SoftwareTypeEnum?, machineName As String, silentMode As Boolean) As Task(Of List(Of LocationInfo))
            If softwareType.HasValue Then Return ReadLocationInfosAsync(softwareType.Value, machineName, silentMode)
            Return Task.FromResult(ReadRegisteredLocationInfos.Where(Function(l) String.IsNullOrEmpty(machineName) OrElse
                String.Equals(l.NetworkName, machineName, StringComparison.OrdinalIgnoreCase)).ToList)
        End Function

    End Class

End Namespace
