' Stand-in for the maker's GaldeLio.MyriadDatabaseCore6 library (not served by any registry): what
' part 003 (the now-playing outputs daemon) answers and reads about a station besides its outputs:
' the current-info answer of its Web API, and the hash of an image file sent (plain work: MD5 of the file). Plain data.
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadCore6.NowPlaying
Imports GaldeLio.MyriadCore6.Ocp.Station

Namespace GaldeLio.MyriadDatabaseCore6.OCP

    Public Class OcpOutputStatus
        Public Property Reference As Integer
        Public Property OutputType As OutputTypeEnum
        Public Property Status As UpdateStatusEnum
        Public Property Destination As String = ""
    End Class

    ''' <summary>What a station is showing: its items, show, social posts and outputs.</summary>
    Public Class OcpCurrentInfo
        Public Property ShowInfo As ShowInformation
        Public Property ShowPresenters As List(Of Directory6.Contact)
        Public Property PreviousItems As List(Of LogItem)
        Public Property CurrentItem As LogItem
        Public Property NextItems As List(Of LogItem)
        Public Property LastSocialReference As String
        Public Property LastFacebookPost As String
        Public Property FacebookStatus As String
        Public Property LastTwitterPost As String
        Public Property TwitterStatus As String
        Public Property LastBlueskyPost As String
        Public Property BlueskyStatus As String
        Public Property AppNotificationStatus As String
        Public Property LastAppNotificationMessage As String
        Public Property RunningStatus As OcpStationRunningStatusEnum
        Public Property TravelFlagIsActive As Boolean
        Public Property Controller As LocationInfo
        Public Property OutputStatuses As List(Of OcpOutputStatus)
    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6

    ''' <summary>A hash of an item's image file, so an image already sent is not sent again. Plain work: MD5 of the file.</summary>
    Public Class ImageFileHasher
        Implements IDisposable

        Public Class FileHash
            Public Property HashGuid As Guid
            Public Property FileLength As Long
        End Class

        Public Property MediaId As Integer
        Public Property MediaItemLastModifiedDateTime As Date?
        Public Property SourceFile As String = ""
        Public Property HashFile As String = ""
        Public ReadOnly Property BufferSize As Integer

        Public Sub New(image As MyriadMediaEngineCore6.MediaImage, bufferSize As Integer)
            SourceFile = If(image?.Location, "")
            Me.BufferSize = bufferSize
        End Sub

        Public Function GetFileHashAsync(forceRecalculate As Boolean) As Task(Of FileHash)
            If Not IO.File.Exists(SourceFile) Then Return Task.FromResult(Of FileHash)(Nothing)
            Using md5 = Security.Cryptography.MD5.Create(), stream = IO.File.OpenRead(SourceFile)
                Return Task.FromResult(New FileHash With {.HashGuid = New Guid(md5.ComputeHash(stream)), .FileLength = stream.Length})
            End Using
        End Function

        ''' <summary>The image file's bytes; Nothing when there is no file.</summary>
        Public Function GetImageByteArray() As Byte()
            If Not IO.File.Exists(SourceFile) Then Return Nothing
            Return IO.File.ReadAllBytes(SourceFile)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

    End Class

End Namespace
