' Stands in for the maker's GaldeLio.MyriadDatabaseCore6 library: where a news source template file
' was found. Part 005's news-template code tags templates with it and part 009's SourceTemplateInfo
' carries it; no library here defines it.
Namespace GaldeLio.MyriadDatabaseCore6

    Public Enum NewsTemplateLocationTypeEnum
        Installed
        Existing
        ApplicationFolder
    End Enum

End Namespace
