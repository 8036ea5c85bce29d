' Stand-in for the maker's GaldeLio.MyriadCore6 library (not served by any registry): the media
' enums that part 009 (the news library) uses.
Namespace GaldeLio.MyriadCore6

    Public Enum ContentExistsEnum
        Unknown = 0
        Exists = 1
        OK = 1
        Yes = 1
        No = 2
        Missing = 2
        FullStorageLocation = 3
        LocalFile = 4
        None = 0
    End Enum

    <Flags>
    Public Enum MediaItemAdditionalInfoEnum
        None = 0
        Notes = 1
        AllAttributesRequested = 2
        ExpiryDate = 4
        All = &HFFFF
        AllInfoRequested = &HFFFF
        CustomIdsOnly = 8
        DuplicatesOnly = 16
        HasDuplicates = 32
        HasValidatedReports = 64
        IsDuplicate = 128
        LinkedItems = 256
        RelationshipsOnly = 512
        ValidatedReportsOnly = 1024
        Tracktion
        Attributes=AllAttributesRequested
        CopyrightInfo=2048
        CustomFields=4096
        Name=8192
        Scheduling=16384
        ShadowCopy=32768
    End Enum

    Public Enum MediaContentTypesEnum
        Unknown = 0
        News = 1
        Talk = 2
        Audio = 3
        BroadcastStream = 4
        Video = 5
        Command
        EpisodeMedia
        PodcastRecording
        RadioTrack
        Export
        Main
        PresentationLandscape
        PresentationPortrait
    End Enum

End Namespace
