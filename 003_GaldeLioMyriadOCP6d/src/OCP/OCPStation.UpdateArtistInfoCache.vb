' Keeps a memory cache of external info for the artists on the current and upcoming items, and
' adds any artist with a TwitterAcct entry to a Bluesky list. A semaphore lets only one run
' proceed at a time. Each run fetches info only for artists not already cached, caches it for a
' time that depends on what was found, then signs in once and adds each collected handle. On an
' exception, entries cached in that run are removed and the message is logged.
Imports System.ComponentModel
Imports System.Runtime.Caching
Imports GaldeLio.Common6
Imports GaldeLio.Common6.BasicTypes
Imports GaldeLio.Common6.UI
Imports GaldeLio.MyriadDatabaseCore6.OCP
Imports GaldeLio.MyriadDatabaseCore6.OCP.Outputs
Imports GaldeLio.MyriadDatabaseCore6.OCP.SharedMonitoring
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadOCP6d.Formats
Imports GaldeLio.MyriadOCP6d.Outputs
Imports GaldeLio.MyriadOCP6d.SocialMedia
Imports FishyFlip
Imports FishyFlip.Models
Imports System.Collections.Concurrent

Namespace OCP

    Partial Public Class OCPStation
        Implements INotifyPropertyChanged

        Private Async Sub UpdateArtistInfoCacheAsync()

            ' Unless an identity is set and list adding is enabled, the cache is not filled at
            ' all.
            If String.IsNullOrWhiteSpace(Me.Settings.BlueskyIdentity) OrElse Not Me.Settings.AddArtistsToBlueskyList Then
                Exit Sub
            End If

            ' If another run holds the semaphore for more than five seconds, this call gives up.
            ' The exit comes before Try, so Finally never releases a slot that was not taken.
            If Not Await _UpdateArtistInfoCacheSemaphore.WaitAsync(5000) Then
                Exit Sub
            End If

            Dim newlyCachedArtistIds As New List(Of Integer)

            Try
                Dim artistsToAdd As New List(Of String)
                Dim artistIds As List(Of Integer)

                Dim statusItems As New List(Of OcpLogItem)

                If Me.CurrentItem?.MediaItem IsNot Nothing Then
                    statusItems.Add(Me.CurrentItem)
                End If

                ' Upcoming items count only when they have a media item and a positive MediaId.
                Dim nextMediaItems = Me._NextItems.Where(Function(i) i.Value.MediaItem IsNot Nothing AndAlso i.Value.MediaId > 0).Select(Function(i) i.Value).ToList

                If ModGeneral.HasItems(nextMediaItems) Then
                    statusItems.AddRange(nextMediaItems)
                End If

                ' An artist shared by two items can appear twice here; the second time, the cache
                ' lookup finds it and skips it.
                artistIds = statusItems.Select(Function(i) i.MediaItem.Artists.Where(Function(a) a.ArtistId > 0).Select(Function(a) a.ArtistId).Distinct.ToList).Distinct.SelectMany(Function(list) list).ToList

                For Each artistId In artistIds

                    ' A cache hit skips the artist, so the database and Bluesky are only contacted
                    ' for new or expired entries.
                    Dim artistInfo As ArtistInfoCacheItem = DirectCast(Cache.Get(GetArtistInfoKeyCacheKey(artistId), Nothing), ArtistInfoCacheItem)

                    If artistInfo Is Nothing Then
                        artistInfo = New ArtistInfoCacheItem With {.ArtistId = artistId}
                    Else
                        Continue For
                    End If

                    ' Lifetime by outcome: 20 minutes with no external info, 6 hours with info but
                    ' no TwitterAcct entry, and 12 hours when that entry exists.
                    Dim cacheSpan As TimeSpan = TimeSpan.FromMinutes(20)

                    Dim externalInfoList As List(Of ArtistExternalInfo) = (Await Me._MyriadDatabase.Media.ReadArtistExternalInfoAsync(artistId))?.Result

                    If ModGeneral.HasItems(externalInfoList) Then

                        artistInfo.ExternalInfo = externalInfoList

                        cacheSpan = TimeSpan.FromHours(6)

                        Dim externalInfoItem = externalInfoList.Find(Function(externalInfo) externalInfo.ExternalInfoType = ArtistExternalInfo.ExternalInfoTypesEnum.TwitterAcct)

                        If externalInfoItem IsNot Nothing Then
                            cacheSpan = TimeSpan.FromHours(12)
                            artistsToAdd.Add(externalInfoItem.Information)
                        End If

                    End If

                    ' An artist with no info is still cached, so it is not queried again for 20
                    ' minutes.
                    Cache.Add(GetArtistInfoKeyCacheKey(artistId), artistInfo, New CacheItemPolicy With {.SlidingExpiration = cacheSpan}, Nothing)
                    newlyCachedArtistIds.Add(artistId)

                Next

                If artistsToAdd.Any Then

                    ' Sign-in happens once per run, and only when at least one handle was
                    ' collected.
                    Dim decryptedPassword As String = OcpShared.DecryptPassword(Me.Settings.BlueskyPassword)

                    Dim blueskyPoster As New BlueskyPoster(Me.Settings.BlueskyIdentity, decryptedPassword, Me.Settings.BlueskyViaUrl)

                    Dim result = Await blueskyPoster.AuthenticateAsync(Threading.CancellationToken.None)

                    If CommonMethods.IsSuccess(result) Then

                        For Each acct In artistsToAdd

                            Dim addResult = Await blueskyPoster.AddHandleToListAsync(New ATUri(Me.Settings.BlueskyArtistsListUri), acct, Threading.CancellationToken.None)

                            If addResult IsNot Nothing Then
                                ' A non-empty failure message logs a failure, a positive Result
                                ' logs success, and any other outcome is not logged.
                                If addResult.FailOrExceptionMessage > "" Then
                                    ' failed to add value
                                    Me.AddToLog(String.Format(My.Resources.OCPResources.FailedToAddValueToTheBlueskyListText, acct), True)
                                ElseIf addResult.Result > 0 Then
                                    Me.AddToLog(String.Format(My.Resources.OCPResources.AddedValueToTheBlueskyListText, acct), True)
                                End If
                            End If

                        Next

                    End If

                End If

            Catch ex As Exception

                ' Entries cached in this run are dropped so the next run tries them again.
                For Each cachedArtistId In newlyCachedArtistIds
                    Cache.Remove(GetArtistInfoKeyCacheKey(cachedArtistId))
                Next

                Me.AddToLog(ex.Message, True)

            Finally
                Me._UpdateArtistInfoCacheSemaphore.Release()
            End Try

        End Sub

    End Class

End Namespace
