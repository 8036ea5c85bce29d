' Stand-in for the maker's GaldeLio.MyriadRemote6.Core library (not served by any registry): the
' remote edit service contract whose feature flags part 009's INewsSr6 names. Part 005's hub
' implements the contract; its members are declared where that part is built.
Namespace GaldeLio.MyriadRemote6.Core

    Partial Public Interface IDatabaseSr

        ''' <summary>The features a station can be asked to have.</summary>
        <Flags>
        Enum FeatureCapableFlags
            None = 0
            News = 1
            VoiceTracking = 2
            RemoteEdit = 4
            EditSchedule = 8
            NewText = 16
            Play = 32
        End Enum

    End Interface

End Namespace
