' Stand-in for the maker's GaldeLio.MyriadRemote6.Core library (kept in this lower stand-in, as both the
' playout manager hub's contract and the remote edit server name it), which no registry serves: the
' kinds of client application that sign in to part 005's hub and to part 001's hub PlayoutManager.
' Plain data.
Namespace GaldeLio.MyriadRemote6.Core

    Public Enum ClientApplicationTypeEnum
        MyriadRemoteEditor
        MyriadPlaylistManager
        MyriadRemoteOnAirStudio
        Reserved_Directory
        Reserved_News_Replication
        Reserved_Schedule_Replication
        MyriadPlaylistManager6
        MyriadRemoteEditor6
        MyriadRemoteOnAirStudio6
        MyriadPlayout
        Unknown
        None
        [Default]
        MyriadPlayoutRemotePro
        MyriadPlayoutAnywhere
        MyriadPlayoutAnywhereDisplay
        AnywhereApplet
        AnywhereView
        OrcaStudioPro
        OrcaStudioAnywherePlusPro
        AnywhereSignalR
        AnywhereWebsite
    End Enum

End Namespace
