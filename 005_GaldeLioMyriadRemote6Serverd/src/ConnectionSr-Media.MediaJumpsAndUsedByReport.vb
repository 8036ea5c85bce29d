' These SignalR hub methods read and write media jump lists and run a media "used by" report for
' the calling client. Each method finds the remote connection from the SignalR connection id,
' updates its last-message time, then checks for an open database or a logged-in user with the
' right permission. Shared jumps live in a JumpSets.xml file in the database's media folder.
' Personal jumps live in the same file name under a MediaWall folder in the user's media base
' directory. Exceptions raised inside the Try blocks come back to the client as result objects.
Imports System.Drawing
Imports System.IO
Imports GaldeLio.Common6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadDatabaseCore6
Imports GaldeLio.MyriadDatabaseCore6.Media.Jump
Imports GaldeLio.MyriadDatabaseCore6.Reports
Imports GaldeLio.MyriadRemote6.Serverd.My.Resources
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadMediaEngineCore6.DownloadCallbacks
Imports GaldeLio.MyriadPlayoutCore6.Connections.RES
Imports GaldeLio.MyriadRemote6.Core
Imports Microsoft.AspNet.SignalR

Partial Public Class ConnectionSr
    Inherits Hub(Of ICallbackSr)
    Implements IConnectionSr

#Region "Priority step 2"

#Region "Media Jumps"

    ''' <summary>
    ''' Returns the shared jump list, or a null list with a message when the connection has no
    ''' database open.
    ''' </summary>
    Public Async Function ReadSharedMediaJumps() As Task(Of ObjectResult(Of List(Of MediaJumpItem))) Implements IMediaSr.ReadSharedMediaJumps
        Debug.EnterMethod()

        ' This await finishes at once, so the rest of the body runs synchronously.
        Await Task.CompletedTask

        Try
            ' If the lookup or any later step throws, the Catch below turns the exception into a
            ' failed result.
            Dim connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            connection.UpdateMessageReceivedDate()

            If connection.MyriadDatabase Is Nothing Then _
                Return New ObjectResult(Of List(Of MediaJumpItem))(Nothing, DatabaseResources.NoDatabaseOpenText)

            Dim mediaJumps As New MediaItemJumpSet(DbCoreShared.MediaItemJumpSetTypeEnum.Shared)
            ' This path must match the one WriteSharedMediaJumps saves to, or reads and writes
            ' would use different files.
            Dim mediaJumpsPath = $"{connection.MyriadDatabase.FileLocations.Media}\JumpSets.xml"

            mediaJumps.LoadFromFile(mediaJumpsPath)

            Dim jumps As New List(Of MediaJumpItem)
            ' When the loaded set has no items, the caller gets an empty list, not null. Entries
            ' without a JumpItem are dropped.
            If mediaJumps?.Items IsNot Nothing Then
                For Each item In mediaJumps.Items
                    If item.JumpItem IsNot Nothing Then _
                        jumps.Add(item.JumpItem)
                Next
            End If
            Return New ObjectResult(Of List(Of MediaJumpItem))(jumps)
        Catch ex As Exception
            Dim message = Debug.ReportError("couldn't find connection", ex)
            Return New ObjectResult(Of List(Of MediaJumpItem))(message, ex)
        Finally
            Debug.ExitMethod()
        End Try
    End Function

    ''' <summary>
    ''' Replaces the caller's personal jumps with the supplied list. A null list, no logged-in user,
    ''' or no personal-jump edit permission each return False with a message before any file is
    ''' touched.
    ''' </summary>
    Public Async Function WritePersonalMediaJumps(jumps As List(Of MediaJumpItem)) As Task(Of BooleanResult) Implements IMediaSr.WritePersonalMediaJumps
        Debug.EnterMethod()

        Await Task.CompletedTask

        Try
            If jumps Is Nothing Then _
                Return New BooleanResult(False) With {.FailMessage = PlayoutStringResources.NoJumpsSuppliedToWriteToThePersonalJumpsText}

            Dim connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            connection.UpdateMessageReceivedDate()

            If connection.MyriadUser Is Nothing Then
                Return New BooleanResult(False) With {.FailMessage = PlayoutStringResources.UserNotLoggedInText}
            End If

            If Not connection.MyriadUser.MyriadPermissions.MediaItems.CanEditPersonalJumps Then
                Return New BooleanResult(False) With {.FailMessage = PlayoutStringResources.NoPermissionToUpdateYourPersonalJumpsText}
            End If

            Dim mediaJumps As New MediaItemJumpSet(DbCoreShared.MediaItemJumpSetTypeEnum.Personal)
            Dim folder = $"{connection.MyriadUser.Preferences.MediaItems.BaseDirectory}\MediaWall"

            ' The folder must exist before the save below. A False return stops the write.
            If Not SharedMethods.CreateDirectory(folder, True) Then _
                Return New BooleanResult(False) With {.FailMessage = PlayoutStringResources.CouldNotCreateStorageForPersonalMediaJumpsText}

            Dim personalJumps = Path.Combine(folder, "JumpSets.xml")

            ' The file is loaded before its items are cleared. Anything else the set reads from
            ' the file is kept, and only the item list is replaced.
            mediaJumps.LoadFromFile(personalJumps)

            mediaJumps.Items.Clear()

            For Each item In jumps
                ' Entries with MediaId 0 are skipped. For example, jumps with ids 12, 0 and 40
                ' save as two items.
                If item.MediaId = 0 Then Continue For
                mediaJumps.Items.Add(New MediaJumpItemViewModel(item))
            Next

            ' The save result goes back to the caller unchanged. The metric is recorded whether or
            ' not the save succeeded.
            Dim result = mediaJumps.SaveToFile(personalJumps)
            _Metrics.TrackEvent("WritePersonalMediaJumps")

            Return result
        Catch ex As Exception
            Dim message = Debug.ReportError("couldn't find connection", ex)
            Return New BooleanResult(ex) With {.FailMessage = message}
        Finally
            Debug.ExitMethod()
        End Try
    End Function

    ''' <summary>
    ''' Works like WritePersonalMediaJumps, but writes the database's shared file and needs the
    ''' shared-jump edit permission.
    ''' </summary>
    Public Async Function WriteSharedMediaJumps(jumps As List(Of MediaJumpItem)) As Task(Of BooleanResult) Implements IMediaSr.WriteSharedMediaJumps
        Debug.EnterMethod()

        Await Task.CompletedTask

        Try
            If jumps Is Nothing Then _
                Return New BooleanResult(False) With {.FailMessage = PlayoutStringResources.NoJumpsSuppliedToWriteToTheSharedJumpsText}

            Dim connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            connection.UpdateMessageReceivedDate()

            If connection.MyriadUser Is Nothing Then
                Return New BooleanResult(False) With {.FailMessage = PlayoutStringResources.UserNotLoggedInText}
            End If

            If Not connection.MyriadUser.MyriadPermissions.MediaItems.CanEditSharedJumps Then
                Return New BooleanResult(False) With {.FailMessage = PlayoutStringResources.NoPermissionToUpdateTheSharedJumpsText}
            End If

            Dim mediaJumps As New MediaItemJumpSet(DbCoreShared.MediaItemJumpSetTypeEnum.Shared)
            Dim mediaJumpsPath = $"{connection.MyriadDatabase.FileLocations.Media}\JumpSets.xml"

            mediaJumps.LoadFromFile(mediaJumpsPath)
            ' An empty supplied list saves a set with no items, which clears all shared jumps.
            mediaJumps.Items.Clear()

            For Each item In jumps
                If item.MediaId = 0 Then Continue For
                mediaJumps.Items.Add(New MediaJumpItemViewModel(item))
            Next

            Dim result = mediaJumps.SaveToFile(mediaJumpsPath)
            _Metrics.TrackEvent("WriteSharedMediaJumps")

            Return result
        Catch ex As Exception
            Dim message = Debug.ReportError("couldn't find connection", ex)
            Return New BooleanResult(ex) With {.FailMessage = message}
        Finally
            Debug.ExitMethod()
        End Try
    End Function

#End Region

#Region "Usage"

    ''' <summary>
    ''' Builds the "used by" report for one media id. It requires a directory database and directory
    ''' permissions on the logged-in user.
    ''' </summary>
    Public Async Function ReadMediaUsedByReport(mediaId As Integer) As Task(Of ObjectResult(Of List(Of ReportItem))) Implements IMediaSr.ReadMediaUsedByReport
        Debug.EnterMethod()

        Try
            Dim connection = RemoteConnectionManager.GetFromSessionId(Context.ConnectionId)
            connection.UpdateMessageReceivedDate()

            If connection.DirectoryDatabase Is Nothing OrElse connection.MyriadUser?.DirectoryPermissions Is Nothing Then
                Debug.Append("Not logged in")
                Return New ObjectResult(Of List(Of ReportItem))(Nothing, GeneralResources.NotLoggedInText)
            End If

            connection.AddToLog(PlayoutStringResources.ReadingMediaUsedByReportText, AppLogItemStruct.SourceTypeEnum.General, RemoteLogging.LoggingLevelEnum.Normal)

            ' The report works on the connection's media database. SilentMode is set before the
            ' report runs.
            Dim report As New Global.GaldeLio.MyriadDatabaseCore6.Reports.Media.MediaUsedByReport With {
                .Media = connection.MyriadDatabase.Media,
                .MediaId = mediaId,
                .SilentMode = True
            }

            Dim reportItems As New List(Of ReportItem)
            Try
                ' The report fills reportItems in place, and that same list is returned.
                Await report.CreateReportWorkAsync(reportItems, Nothing, Nothing)

                Return New ObjectResult(Of List(Of ReportItem))(reportItems)
            Catch ex As Exception
                ' A report failure comes back without going through Debug.ReportError. The outer
                ' Catch handles failures before the report runs, such as the connection lookup.
                Return New ObjectResult(Of List(Of ReportItem))(ex)
            End Try
        Catch ex As Exception
            Debug.ReportError("couldn't find connection", ex)
            Return New ObjectResult(Of List(Of ReportItem))(ex)
        Finally
            Debug.ExitMethod()
        End Try
    End Function

#End Region

#End Region

End Class
