Imports GaldeLio.Common6

''' <summary>
''' The two housekeeping runs that RunHousekeeping (ConnectionSr.StagingCommandsAndHousekeeping) starts
''' on the thread pool: the Myriad database's, as the Database API's RunHousekeeping runs it, and the
''' security (directory) database's.
''' </summary>
Partial Public Class ConnectionSr

    Private Function MyriadDbHouseKeeping(stationId As Integer, userName As String) As Task(Of BooleanResult)
        Return RemoteEditEngine.Current.InternalMyriadDatabase.CheckAndRunHousekeepingAsync(True, stationId)
    End Function

    Private Function RESDbHouseKeeping(stationId As Integer) As Task
        Return My.Application.DirectoryDatabase.RunHouseKeepingAsync()
    End Function

End Class
