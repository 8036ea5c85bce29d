' Stand-in for the maker's GaldeLio.MyriadDatabaseCore6 library (not served by any registry): the
' feature flags and limits of a station's enabler code as part 005 reads them. Plain data: nothing
' here reads a real code, so every feature reads as not enabled and no limit is set.
Namespace GaldeLio.MyriadDatabaseCore6.Stations

    Partial Public Class StationEnablerCodeInfo
        Public Property AiVoiceLinks As Boolean
        Public Property AnywhereCloud As Boolean
        Public Property AnywhereNews As Boolean
        Public Property AnywhereNewsMaxConcurrentUsers As Integer
        Public Property AnywhereNewsUserMaxSessions As Integer
        Public Property AnywherePlus As Boolean
        Public Property AnywherePro As Boolean
        Public Property AnywhereSchedule As Boolean
        Public Property AnywhereSelfHosted As Boolean
        Public Property AutoImporter As Boolean
        Public Property HasExpired As Boolean
        Public Property MaxClockCount As Integer?
        Public Property MaxStationRulesCount As Integer?
        Public Property MyriadCloudSubscription As Integer
        Public Property MaxUserCount As Integer
        Public Property PlayoutRemotePro As Boolean
        Public Property EnabledFeatures As EnablerCodeFeaturesFlags

        ''' <summary>Whether any of the given features is among the code's enabled features.</summary>
        Public Function HasAnyFeaturesEnabled(features As EnablerCodeFeaturesFlags) As Boolean
            Return (EnabledFeatures And features) <> EnablerCodeFeaturesFlags.None
        End Function
    End Class

End Namespace
