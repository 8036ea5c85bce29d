' Stand-in for the maker's GaldeLio.MyriadDatabaseCore6 library (not served by any registry): the
' locations read by kinds of software, as part 005's hub (PlayoutRemote .ReadLocations) and part 001's hub read
' them: from the locations registered with the database (kept in memory).
Namespace GaldeLio.MyriadDatabaseCore6

    Partial Public Class MyriadDatabase

        ''' <summary>Which locations to read.</summary>
        Public Class ReadLocationParams
            Public Property SilentMode As Boolean
            ''' <summary>The kinds of software wanted; Nothing or empty: every kind.</summary>
            Public Property SoftwareTypes As List(Of LocationInfo.SoftwareTypeEnum)
        End Class

        ''' <summary>The registered locations of the kinds asked for.</summary>
        Public Function ReadLocationInfosAsync(params As ReadLocationParams) As Task(Of List(Of LocationInfo))
            Dim types = params?.SoftwareTypes
            Return Task.FromResult(ReadRegisteredLocationInfos.Where(Function(l) types Is Nothing OrElse types.Count = 0 OrElse types.Contains(l.SoftwareType)).ToList)
        End Function

    End Class

End Namespace
