-- Creates the [Stories] table of a new news database. Written for this build from the columns that
-- the news library's own SQL reads and writes (the original creation scripts are not in the source).
IF OBJECT_ID(N'[dbo].[Stories]', N'U') IS NULL
CREATE TABLE [dbo].[Stories] (
    [Reference] int IDENTITY(1,1) NOT NULL PRIMARY KEY,
    [GUID] uniqueidentifier NOT NULL DEFAULT NEWID(),
    [Title] nvarchar(255) NULL,
    [Author] nvarchar(255) NULL,
    [ApprovedBy] nvarchar(255) NULL,
    [Category] int NOT NULL DEFAULT 0,
    [Priority] int NOT NULL DEFAULT 0,
    [Flags] int NOT NULL DEFAULT 0,
    [Used] nvarchar(255) NULL,
    [Cut] nvarchar(255) NULL,
    [OutCue] nvarchar(255) NULL,
    [Body] nvarchar(max) NULL,
    [BodyShort] nvarchar(max) NULL,
    [WebTitle] nvarchar(255) NULL,
    [WebSubTitle] nvarchar(255) NULL,
    [WebBody] nvarchar(max) NULL,
    [WebBodyShort] nvarchar(max) NULL,
    [DABBody] nvarchar(max) NULL,
    [Notes] nvarchar(max) NULL,
    [Hyperlink] nvarchar(1024) NULL,
    [ExternalReference] nvarchar(1024) NULL,
    [OriginalAudioFile] nvarchar(1024) NULL,
    [SourceReference] int NOT NULL DEFAULT 0,
    [HasHighlightWords] bit NOT NULL DEFAULT 0,
    [CreateDateUtc] datetime2 NULL,
    [LastModifiedUtc] datetime2 NULL,
    [StartDateUtc] datetime2 NULL,
    [EndDateUtc] datetime2 NULL,
    [KillDateUtc] datetime2 NULL
);
