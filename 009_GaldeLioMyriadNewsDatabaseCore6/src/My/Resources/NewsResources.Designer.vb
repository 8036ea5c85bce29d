Option Strict On
Option Explicit On

Imports System

Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "18.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Public Class NewsResources
        
        Private Shared resourceMan As Global.System.Resources.ResourceManager
        
        Private Shared resourceCulture As Global.System.Globalization.CultureInfo
        
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")>  _
        Friend Sub New()
            MyBase.New
        End Sub
        
        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("GaldeLio.MyriadNewsDatabaseCore6.NewsResources", GetType(NewsResources).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Public Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property
        
        Public Shared ReadOnly Property AddACategoryCodeTooltip() As String
            Get
                Return ResourceManager.GetString("AddACategoryCodeTooltip", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AddACategoryTooltip() As String
            Get
                Return ResourceManager.GetString("AddACategoryTooltip", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AddADestinationTooltip() As String
            Get
                Return ResourceManager.GetString("AddADestinationTooltip", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AddAnRSSFeedTooltip() As String
            Get
                Return ResourceManager.GetString("AddAnRSSFeedTooltip", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AddASendToTooltip() As String
            Get
                Return ResourceManager.GetString("AddASendToTooltip", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AddAttachmentValueToNewsStoryTitleErrorText() As String
            Get
                Return ResourceManager.GetString("AddAttachmentValueToNewsStoryTitleErrorText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AddedAttachmentValueText() As String
            Get
                Return ResourceManager.GetString("AddedAttachmentValueText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AddedMediaIdToStoryValueText() As String
            Get
                Return ResourceManager.GetString("AddedMediaIdToStoryValueText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AddNewsSourceMenuText() As String
            Get
                Return ResourceManager.GetString("AddNewsSourceMenuText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AddPriorityTooltip() As String
            Get
                Return ResourceManager.GetString("AddPriorityTooltip", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AddStoryCategoryText() As String
            Get
                Return ResourceManager.GetString("AddStoryCategoryText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AddTheItemToTheMyriadDatabaseText() As String
            Get
                Return ResourceManager.GetString("AddTheItemToTheMyriadDatabaseText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AdvancedConfigurationEllipsisText() As String
            Get
                Return ResourceManager.GetString("AdvancedConfigurationEllipsisText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AdvisoryCategoryText() As String
            Get
                Return ResourceManager.GetString("AdvisoryCategoryText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AllBulletinCategoriesTabCaptionText() As String
            Get
                Return ResourceManager.GetString("AllBulletinCategoriesTabCaptionText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AllDestinationsText() As String
            Get
                Return ResourceManager.GetString("AllDestinationsText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AllowImagesToBeAttachedToStoriesText() As String
            Get
                Return ResourceManager.GetString("AllowImagesToBeAttachedToStoriesText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AlreadyAPriorityWithTheNameValueText() As String
            Get
                Return ResourceManager.GetString("AlreadyAPriorityWithTheNameValueText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AlreadyConfigFileAnotherSourceErrorText() As String
            Get
                Return ResourceManager.GetString("AlreadyConfigFileAnotherSourceErrorText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AlsoDeleteConfigurationFileForNewsSourcePromptText() As String
            Get
                Return ResourceManager.GetString("AlsoDeleteConfigurationFileForNewsSourcePromptText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AlsoImportImagesFromOldNewsDatabasePromptText() As String
            Get
                Return ResourceManager.GetString("AlsoImportImagesFromOldNewsDatabasePromptText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AlwaysSortByTitleAndShowAllItemsText() As String
            Get
                Return ResourceManager.GetString("AlwaysSortByTitleAndShowAllItemsText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ArchiveAudioRangeStartNotLessThanRangeEndErrorText() As String
            Get
                Return ResourceManager.GetString("ArchiveAudioRangeStartNotLessThanRangeEndErrorText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ArchivedAudioWillBeMovedIntoTheRangeColonText() As String
            Get
                Return ResourceManager.GetString("ArchivedAudioWillBeMovedIntoTheRangeColonText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ArchivedValueStoriesText() As String
            Get
                Return ResourceManager.GetString("ArchivedValueStoriesText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ArchivingStoriesInValueText() As String
            Get
                Return ResourceManager.GetString("ArchivingStoriesInValueText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AreYouHappyToContinueText() As String
            Get
                Return ResourceManager.GetString("AreYouHappyToContinueText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AskingUserToSelectNewsDatabaseEllipsisText() As String
            Get
                Return ResourceManager.GetString("AskingUserToSelectNewsDatabaseEllipsisText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AtLeastOneFieldToSearchInMustBeSpecifiedText() As String
            Get
                Return ResourceManager.GetString("AtLeastOneFieldToSearchInMustBeSpecifiedText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AudioCaptureText() As String
            Get
                Return ResourceManager.GetString("AudioCaptureText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AudioImportSettingsText() As String
            Get
                Return ResourceManager.GetString("AudioImportSettingsText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AudioLocationColonText() As String
            Get
                Return ResourceManager.GetString("AudioLocationColonText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AudioSourceColonText() As String
            Get
                Return ResourceManager.GetString("AudioSourceColonText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AudioSourceText() As String
            Get
                Return ResourceManager.GetString("AudioSourceText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AutoArchiveAfterColonText() As String
            Get
                Return ResourceManager.GetString("AutoArchiveAfterColonText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AutoAssignAudioCutsToStoriesText() As String
            Get
                Return ResourceManager.GetString("AutoAssignAudioCutsToStoriesText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AutoCreatePreviewFilesForCapturedAudioRecommendedText() As String
            Get
                Return ResourceManager.GetString("AutoCreatePreviewFilesForCapturedAudioRecommendedText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AutoDeleteAfterColonText() As String
            Get
                Return ResourceManager.GetString("AutoDeleteAfterColonText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property AutomaticallyUpdateMediaItemsWithStoryInfoText() As String
            Get
                Return ResourceManager.GetString("AutomaticallyUpdateMediaItemsWithStoryInfoText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property BackgroundColonText() As String
            Get
                Return ResourceManager.GetString("BackgroundColonText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property BasePathUrlCannotBeEmptyErrorText() As String
            Get
                Return ResourceManager.GetString("BasePathUrlCannotBeEmptyErrorText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property BasePathUrlColonText() As String
            Get
                Return ResourceManager.GetString("BasePathUrlColonText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property BasePathUrlMustStartWithFtpOrSftpErrorText() As String
            Get
                Return ResourceManager.GetString("BasePathUrlMustStartWithFtpOrSftpErrorText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property BasePathUrlMustStartWithSlashesOrDriveLetterErrorText() As String
            Get
                Return ResourceManager.GetString("BasePathUrlMustStartWithSlashesOrDriveLetterErrorText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property BodyHasChangedButNotTheWebBodyText() As String
            Get
                Return ResourceManager.GetString("BodyHasChangedButNotTheWebBodyText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property BodyText() As String
            Get
                Return ResourceManager.GetString("BodyText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property GaldeLioDefaultStoryNotesText() As String
            Get
                Return ResourceManager.GetString("GaldeLioDefaultStoryNotesText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property BulletinCategoriesTabCaptionText() As String
            Get
                Return ResourceManager.GetString("BulletinCategoriesTabCaptionText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property BulletinCategoryText() As String
            Get
                Return ResourceManager.GetString("BulletinCategoryText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property BulletinDeletedText() As String
            Get
                Return ResourceManager.GetString("BulletinDeletedText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property BulletinMovedToCategoryValueText() As String
            Get
                Return ResourceManager.GetString("BulletinMovedToCategoryValueText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property BulletinNotFoundText() As String
            Get
                Return ResourceManager.GetString("BulletinNotFoundText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property BulletinSavedText() As String
            Get
                Return ResourceManager.GetString("BulletinSavedText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property BulletinsDestinationsTabCaptionText() As String
            Get
                Return ResourceManager.GetString("BulletinsDestinationsTabCaptionText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property BulletinValueMovedToCategoryValueText() As String
            Get
                Return ResourceManager.GetString("BulletinValueMovedToCategoryValueText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property BulletinValueSavedText() As String
            Get
                Return ResourceManager.GetString("BulletinValueSavedText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property BusinessCityCategoryText() As String
            Get
                Return ResourceManager.GetString("BusinessCityCategoryText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property CannotDeleteCategoryAsBulletinsAssignedToItText() As String
            Get
                Return ResourceManager.GetString("CannotDeleteCategoryAsBulletinsAssignedToItText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property CannotDeleteDestinationAsStoriesAssignedToItText() As String
            Get
                Return ResourceManager.GetString("CannotDeleteDestinationAsStoriesAssignedToItText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property CannotDeleteThisCategoryAsStoriesAssignedToItErrorText() As String
            Get
                Return ResourceManager.GetString("CannotDeleteThisCategoryAsStoriesAssignedToItErrorText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property CapturedText() As String
            Get
                Return ResourceManager.GetString("CapturedText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property CapturedTextFormatColonText() As String
            Get
                Return ResourceManager.GetString("CapturedTextFormatColonText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property CaptureHistoryText() As String
            Get
                Return ResourceManager.GetString("CaptureHistoryText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property CaptureImagesText() As String
            Get
                Return ResourceManager.GetString("CaptureImagesText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property CaptureMediaRangeNotEntirelyWithinMediaRangeErrorText() As String
            Get
                Return ResourceManager.GetString("CaptureMediaRangeNotEntirelyWithinMediaRangeErrorText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property CaptureMediaRangeStartMustBeLessThanRangeEndErrorText() As String
            Get
                Return ResourceManager.GetString("CaptureMediaRangeStartMustBeLessThanRangeEndErrorText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property CaptureMediaRangeText() As String
            Get
                Return ResourceManager.GetString("CaptureMediaRangeText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property CaptureRangeColonText() As String
            Get
                Return ResourceManager.GetString("CaptureRangeColonText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property CaptureRangesInUseEllipsisText() As String
            Get
                Return ResourceManager.GetString("CaptureRangesInUseEllipsisText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property CategoryCodeSettingsText() As String
            Get
                Return ResourceManager.GetString("CategoryCodeSettingsText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property CategoryCodeText() As String
            Get
                Return ResourceManager.GetString("CategoryCodeText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property CategoryNameCannotBeEmptyText() As String
            Get
                Return ResourceManager.GetString("CategoryNameCannotBeEmptyText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property CategoryNotFoundMoveStoryIntoColonText() As String
            Get
                Return ResourceManager.GetString("CategoryNotFoundMoveStoryIntoColonText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property CategoryPriorityRoutingText() As String
            Get
                Return ResourceManager.GetString("CategoryPriorityRoutingText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property CategoryRoutingText() As String
            Get
                Return ResourceManager.GetString("CategoryRoutingText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property CellText() As String
            Get
                Return ResourceManager.GetString("CellText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ChangeDatabaseNewsCaptureIsUsingPromptText() As String
            Get
                Return ResourceManager.GetString("ChangeDatabaseNewsCaptureIsUsingPromptText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ChangeNewsDatabaseMenuText() As String
            Get
                Return ResourceManager.GetString("ChangeNewsDatabaseMenuText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property CharactersFilenamesMustEndWithColonText() As String
            Get
                Return ResourceManager.GetString("CharactersFilenamesMustEndWithColonText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property CharactersFilenamesMustStartWithColonText() As String
            Get
                Return ResourceManager.GetString("CharactersFilenamesMustStartWithColonText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property CharactersThatFilenamesMustEndWithContainsInvalidCharactersErrorText() As String
            Get
                Return ResourceManager.GetString("CharactersThatFilenamesMustEndWithContainsInvalidCharactersErrorText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property CharactersThatFilenamesMustStartWithContainsInvalidCharactersErrorText() As String
            Get
                Return ResourceManager.GetString("CharactersThatFilenamesMustStartWithContainsInvalidCharactersErrorText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property CharactersToAddToStartOfFilenameColonText() As String
            Get
                Return ResourceManager.GetString("CharactersToAddToStartOfFilenameColonText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property CharactersToAppendToFilenameColonText() As String
            Get
                Return ResourceManager.GetString("CharactersToAppendToFilenameColonText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property CheckingCommandLineNewsDatabaseValueExistsEllipsisText() As String
            Get
                Return ResourceManager.GetString("CheckingCommandLineNewsDatabaseValueExistsEllipsisText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property CheckingForNewsDatabaseEllipsisText() As String
            Get
                Return ResourceManager.GetString("CheckingForNewsDatabaseEllipsisText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property CheckingForNewStoriesErrorText() As String
            Get
                Return ResourceManager.GetString("CheckingForNewStoriesErrorText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property CheckingImportingValuesText() As String
            Get
                Return ResourceManager.GetString("CheckingImportingValuesText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property CheckingNewsDatabaseInSettingsValueExistsEllipsisText() As String
            Get
                Return ResourceManager.GetString("CheckingNewsDatabaseInSettingsValueExistsEllipsisText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property CheckingRSSFeedsEllipsisText() As String
            Get
                Return ResourceManager.GetString("CheckingRSSFeedsEllipsisText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property CheckingStoryValueEllipsisText() As String
            Get
                Return ResourceManager.GetString("CheckingStoryValueEllipsisText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property CheckingValueEllipsisText() As String
            Get
                Return ResourceManager.GetString("CheckingValueEllipsisText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property CheckSourceEveryColonText() As String
            Get
                Return ResourceManager.GetString("CheckSourceEveryColonText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property CodeText() As String
            Get
                Return ResourceManager.GetString("CodeText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ConfigurationFileValueNotFoundErrorText() As String
            Get
                Return ResourceManager.GetString("ConfigurationFileValueNotFoundErrorText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ConnectingToNewsDatabaseValueEllipsisText() As String
            Get
                Return ResourceManager.GetString("ConnectingToNewsDatabaseValueEllipsisText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ConnectingToTheDatabaseValueErrorText() As String
            Get
                Return ResourceManager.GetString("ConnectingToTheDatabaseValueErrorText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ContributorsColonText() As String
            Get
                Return ResourceManager.GetString("ContributorsColonText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property CopyingAudioValueEllipsisText() As String
            Get
                Return ResourceManager.GetString("CopyingAudioValueEllipsisText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property CopyingTheConfigurationFileText() As String
            Get
                Return ResourceManager.GetString("CopyingTheConfigurationFileText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property CouldNotDownloadTheRSSFeedValueErrorText() As String
            Get
                Return ResourceManager.GetString("CouldNotDownloadTheRSSFeedValueErrorText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property CouldNotReadStoryReferenceValueErrorText() As String
            Get
                Return ResourceManager.GetString("CouldNotReadStoryReferenceValueErrorText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property CreateANewConfigurationFileTooltip() As String
            Get
                Return ResourceManager.GetString("CreateANewConfigurationFileTooltip", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property CreateConfigurationFileText() As String
            Get
                Return ResourceManager.GetString("CreateConfigurationFileText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property CreateNewEllipsisText() As String
            Get
                Return ResourceManager.GetString("CreateNewEllipsisText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property CreatingConfigurationFileValueErrorText() As String
            Get
                Return ResourceManager.GetString("CreatingConfigurationFileValueErrorText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property CreatingSqlCommandToReadNewsSourceErrorText() As String
            Get
                Return ResourceManager.GetString("CreatingSqlCommandToReadNewsSourceErrorText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property CurrentlyUsingOlderVersionOfWindowsUpgradeToWindows10Info1Text() As String
            Get
                Return ResourceManager.GetString("CurrentlyUsingOlderVersionOfWindowsUpgradeToWindows10Info1Text", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property CurrentlyUsingOlderVersionOfWindowsUpgradeToWindows10Info2Text() As String
            Get
                Return ResourceManager.GetString("CurrentlyUsingOlderVersionOfWindowsUpgradeToWindows10Info2Text", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property CurrentlyUsingOlderVersionOfWindowsUpgradeToWindows10Info3Text() As String
            Get
                Return ResourceManager.GetString("CurrentlyUsingOlderVersionOfWindowsUpgradeToWindows10Info3Text", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property CurrentlyUsingOlderVersionOfWindowsUpgradeToWindows10Info4Text() As String
            Get
                Return ResourceManager.GetString("CurrentlyUsingOlderVersionOfWindowsUpgradeToWindows10Info4Text", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DefaultMyriadCategoryColonText() As String
            Get
                Return ResourceManager.GetString("DefaultMyriadCategoryColonText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DeleteBulletinCategoryValueAndAllItsChildCategoriesPromptText() As String
            Get
                Return ResourceManager.GetString("DeleteBulletinCategoryValueAndAllItsChildCategoriesPromptText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DeleteDestinationValueAndAllItsChildCategoriesPromptText() As String
            Get
                Return ResourceManager.GetString("DeleteDestinationValueAndAllItsChildCategoriesPromptText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DeletedItemValueText() As String
            Get
                Return ResourceManager.GetString("DeletedItemValueText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DeleteFilesAfterImportText() As String
            Get
                Return ResourceManager.GetString("DeleteFilesAfterImportText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DeleteMediaItemsInTheRangeBelowAssociatedWithStoryText() As String
            Get
                Return ResourceManager.GetString("DeleteMediaItemsInTheRangeBelowAssociatedWithStoryText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DeleteNewsSourceValuePromptText() As String
            Get
                Return ResourceManager.GetString("DeleteNewsSourceValuePromptText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DeletePriorityValuePromptText() As String
            Get
                Return ResourceManager.GetString("DeletePriorityValuePromptText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DeleteRSSFeedValuePromptText() As String
            Get
                Return ResourceManager.GetString("DeleteRSSFeedValuePromptText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DeletesCategoryCodePromptText() As String
            Get
                Return ResourceManager.GetString("DeletesCategoryCodePromptText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DeleteSourceMenuText() As String
            Get
                Return ResourceManager.GetString("DeleteSourceMenuText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DeleteStoryCategoryValueAndAllItsChildCategoriesPromptText() As String
            Get
                Return ResourceManager.GetString("DeleteStoryCategoryValueAndAllItsChildCategoriesPromptText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DeleteStoryCategoryValuePromptText() As String
            Get
                Return ResourceManager.GetString("DeleteStoryCategoryValuePromptText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DeleteTheBulletinCategoryValuePromptText() As String
            Get
                Return ResourceManager.GetString("DeleteTheBulletinCategoryValuePromptText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DeleteTheDestinationValuePromptText() As String
            Get
                Return ResourceManager.GetString("DeleteTheDestinationValuePromptText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DeleteTheSendToLocationValuePromptText() As String
            Get
                Return ResourceManager.GetString("DeleteTheSendToLocationValuePromptText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DeleteTooltip() As String
            Get
                Return ResourceManager.GetString("DeleteTooltip", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DeletingNewsSourceValueErrorText() As String
            Get
                Return ResourceManager.GetString("DeletingNewsSourceValueErrorText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DeletingSourceText() As String
            Get
                Return ResourceManager.GetString("DeletingSourceText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DeletingStoryErrorText() As String
            Get
                Return ResourceManager.GetString("DeletingStoryErrorText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DestinationDetailsText() As String
            Get
                Return ResourceManager.GetString("DestinationDetailsText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DestinationNameCannotBeEmptyText() As String
            Get
                Return ResourceManager.GetString("DestinationNameCannotBeEmptyText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DestinationsColonText() As String
            Get
                Return ResourceManager.GetString("DestinationsColonText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DiscardingStoryBelowMinLengthText() As String
            Get
                Return ResourceManager.GetString("DiscardingStoryBelowMinLengthText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DiscardStoryLengthLessThanColonText() As String
            Get
                Return ResourceManager.GetString("DiscardStoryLengthLessThanColonText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DownloadingStoryAttachmentValueErrorText() As String
            Get
                Return ResourceManager.GetString("DownloadingStoryAttachmentValueErrorText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DownloadingValueSpeedEllipsisText() As String
            Get
                Return ResourceManager.GetString("DownloadingValueSpeedEllipsisText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DuplicatePriorityRoutingEntriesValueText() As String
            Get
                Return ResourceManager.GetString("DuplicatePriorityRoutingEntriesValueText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DuplicateRSSFeedsInSourceMustBeUniqueErrorText() As String
            Get
                Return ResourceManager.GetString("DuplicateRSSFeedsInSourceMustBeUniqueErrorText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property DuplicateSourceMenuText() As String
            Get
                Return ResourceManager.GetString("DuplicateSourceMenuText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property EditCategoryText() As String
            Get
                Return ResourceManager.GetString("EditCategoryText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property EditColourTooltip() As String
            Get
                Return ResourceManager.GetString("EditColourTooltip", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property EditDestinationText() As String
            Get
                Return ResourceManager.GetString("EditDestinationText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property EditHighlightFontText() As String
            Get
                Return ResourceManager.GetString("EditHighlightFontText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property EditHighlightWordsTooltip() As String
            Get
                Return ResourceManager.GetString("EditHighlightWordsTooltip", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property EditSourceMenuText() As String
            Get
                Return ResourceManager.GetString("EditSourceMenuText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property EditStoryFontTooltip() As String
            Get
                Return ResourceManager.GetString("EditStoryFontTooltip", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property EditTooltip() As String
            Get
                Return ResourceManager.GetString("EditTooltip", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property EmbargoedUntilDateText() As String
            Get
                Return ResourceManager.GetString("EmbargoedUntilDateText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property EndMediaIdText() As String
            Get
                Return ResourceManager.GetString("EndMediaIdText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property EntertainmentCategoryText() As String
            Get
                Return ResourceManager.GetString("EntertainmentCategoryText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ErrorDownloadingAudioForStoryValueErrorText() As String
            Get
                Return ResourceManager.GetString("ErrorDownloadingAudioForStoryValueErrorText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ErrorDownloadingImageForStoryValueErrorText() As String
            Get
                Return ResourceManager.GetString("ErrorDownloadingImageForStoryValueErrorText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ErrorOccurredDownloadingAttachmentForStoryErrorText() As String
            Get
                Return ResourceManager.GetString("ErrorOccurredDownloadingAttachmentForStoryErrorText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ErrorProcessingStoryValueErrorText() As String
            Get
                Return ResourceManager.GetString("ErrorProcessingStoryValueErrorText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ErrorReadingRSSFeedErrorText() As String
            Get
                Return ResourceManager.GetString("ErrorReadingRSSFeedErrorText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ErrorRetrievingStoryValueErrorText() As String
            Get
                Return ResourceManager.GetString("ErrorRetrievingStoryValueErrorText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ExcludeFoldersEllipsisText() As String
            Get
                Return ResourceManager.GetString("ExcludeFoldersEllipsisText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ExcludeFoldersText() As String
            Get
                Return ResourceManager.GetString("ExcludeFoldersText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ExtensionsOfFilesToImportCommaSeparatedParenthesesText() As String
            Get
                Return ResourceManager.GetString("ExtensionsOfFilesToImportCommaSeparatedParenthesesText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property FailedToAddMediaIdToStoryErrorText() As String
            Get
                Return ResourceManager.GetString("FailedToAddMediaIdToStoryErrorText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property FailedToCheckDBOptionsErrorText() As String
            Get
                Return ResourceManager.GetString("FailedToCheckDBOptionsErrorText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property FailedToDeleteRemoteSourceFileValueErrorText() As String
            Get
                Return ResourceManager.GetString("FailedToDeleteRemoteSourceFileValueErrorText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property FailedToDeleteSourceFileValueErrorText() As String
            Get
                Return ResourceManager.GetString("FailedToDeleteSourceFileValueErrorText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property FailedToReadStoryValueFromValueAfterValueAttemptsRequestText() As String
            Get
                Return ResourceManager.GetString("FailedToReadStoryValueFromValueAfterValueAttemptsRequestText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property FailedToReturnVersionText() As String
            Get
                Return ResourceManager.GetString("FailedToReturnVersionText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property FailedToSaveMediaItemValueUnknownErrorText() As String
            Get
                Return ResourceManager.GetString("FailedToSaveMediaItemValueUnknownErrorText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property FailedToSaveStoryValueErrorText() As String
            Get
                Return ResourceManager.GetString("FailedToSaveStoryValueErrorText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property FeedText() As String
            Get
                Return ResourceManager.GetString("FeedText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property FeedURLColonText() As String
            Get
                Return ResourceManager.GetString("FeedURLColonText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property FieldsToSearchColonText() As String
            Get
                Return ResourceManager.GetString("FieldsToSearchColonText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property FileDoesNotConformToNewsMLG2ErrorText() As String
            Get
                Return ResourceManager.GetString("FileDoesNotConformToNewsMLG2ErrorText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property FilenameFormatColonText() As String
            Get
                Return ResourceManager.GetString("FilenameFormatColonText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property FilenameNotValidText() As String
            Get
                Return ResourceManager.GetString("FilenameNotValidText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property FilenamesCanContainSpecialCharactersInfo1Text() As String
            Get
                Return ResourceManager.GetString("FilenamesCanContainSpecialCharactersInfo1Text", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property FilenamesCanContainSpecialCharactersInfo2Text() As String
            Get
                Return ResourceManager.GetString("FilenamesCanContainSpecialCharactersInfo2Text", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property FilenamesCanContainSpecialCharactersInfo3Text() As String
            Get
                Return ResourceManager.GetString("FilenamesCanContainSpecialCharactersInfo3Text", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property FilenamesCanContainSpecialCharactersInfo4Text() As String
            Get
                Return ResourceManager.GetString("FilenamesCanContainSpecialCharactersInfo4Text", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property FilenamesCanContainSpecialCharactersInfo5Text() As String
            Get
                Return ResourceManager.GetString("FilenamesCanContainSpecialCharactersInfo5Text", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property FilenamesCanContainSpecialCharactersInfo6Text() As String
            Get
                Return ResourceManager.GetString("FilenamesCanContainSpecialCharactersInfo6Text", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property FileTypeColonText() As String
            Get
                Return ResourceManager.GetString("FileTypeColonText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property FlashPriorityText() As String
            Get
                Return ResourceManager.GetString("FlashPriorityText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property FlashStoryValueText() As String
            Get
                Return ResourceManager.GetString("FlashStoryValueText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property FolderNamesCannotAppearInBothIncludesAndExcludeFoldersAudioErrorText() As String
            Get
                Return ResourceManager.GetString("FolderNamesCannotAppearInBothIncludesAndExcludeFoldersAudioErrorText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property FolderNamesCannotAppearInBothIncludesAndExcludeFoldersTextErrorText() As String
            Get
                Return ResourceManager.GetString("FolderNamesCannotAppearInBothIncludesAndExcludeFoldersTextErrorText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property FollowingMediaRangesAreConfiguredInMyriadDatabaseText() As String
            Get
                Return ResourceManager.GetString("FollowingMediaRangesAreConfiguredInMyriadDatabaseText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property FollowingMediaRangesAreInUseErrorText() As String
            Get
                Return ResourceManager.GetString("FollowingMediaRangesAreInUseErrorText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ForceStoryBodyToBeStandardFontText() As String
            Get
                Return ResourceManager.GetString("ForceStoryBodyToBeStandardFontText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property FormatText() As String
            Get
                Return ResourceManager.GetString("FormatText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property FoundValueNewsSourcesText() As String
            Get
                Return ResourceManager.GetString("FoundValueNewsSourcesText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property FoundValueStoriesInNewsSEDatabaseToImportText() As String
            Get
                Return ResourceManager.GetString("FoundValueStoriesInNewsSEDatabaseToImportText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property FullPathColonText() As String
            Get
                Return ResourceManager.GetString("FullPathColonText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property GeneralStorySettingsColonText() As String
            Get
                Return ResourceManager.GetString("GeneralStorySettingsColonText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property GettingDatabaseConnectionUpdateLastCheckedInfoErrorText() As String
            Get
                Return ResourceManager.GetString("GettingDatabaseConnectionUpdateLastCheckedInfoErrorText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property HeadlinesCategoryText() As String
            Get
                Return ResourceManager.GetString("HeadlinesCategoryText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property HighlightWordsText() As String
            Get
                Return ResourceManager.GetString("HighlightWordsText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property IfNoCutNumberSetItToColonText() As String
            Get
                Return ResourceManager.GetString("IfNoCutNumberSetItToColonText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ImportAllArchivedStoriesFromNewsSEMenuText() As String
            Get
                Return ResourceManager.GetString("ImportAllArchivedStoriesFromNewsSEMenuText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ImportAllStoriesFromArchiveCategoryPromptText() As String
            Get
                Return ResourceManager.GetString("ImportAllStoriesFromArchiveCategoryPromptText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ImportAllStoriesFromDatabasePromptText() As String
            Get
                Return ResourceManager.GetString("ImportAllStoriesFromDatabasePromptText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ImportAllStoriesFromNewsSEMenuText() As String
            Get
                Return ResourceManager.GetString("ImportAllStoriesFromNewsSEMenuText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ImportantPriorityText() As String
            Get
                Return ResourceManager.GetString("ImportantPriorityText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ImportantStoryValueText() As String
            Get
                Return ResourceManager.GetString("ImportantStoryValueText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ImportAudioFileExtensionsText() As String
            Get
                Return ResourceManager.GetString("ImportAudioFileExtensionsText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ImportedNewsAudioValueIntoMediaValueText() As String
            Get
                Return ResourceManager.GetString("ImportedNewsAudioValueIntoMediaValueText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ImportedTitleReferenceParenthesesText() As String
            Get
                Return ResourceManager.GetString("ImportedTitleReferenceParenthesesText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ImportedValueIntoMediaForStoryText() As String
            Get
                Return ResourceManager.GetString("ImportedValueIntoMediaForStoryText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ImportedValueStoriesFromArchiveCategoryText() As String
            Get
                Return ResourceManager.GetString("ImportedValueStoriesFromArchiveCategoryText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ImportedValueStoriesText() As String
            Get
                Return ResourceManager.GetString("ImportedValueStoriesText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ImportFromMyriadNewsV4MenuText() As String
            Get
                Return ResourceManager.GetString("ImportFromMyriadNewsV4MenuText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ImportingStoriesFromNewsSEDatabaseText() As String
            Get
                Return ResourceManager.GetString("ImportingStoriesFromNewsSEDatabaseText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ImportingStoriesFromTheNewsSEDatabaseErrorText() As String
            Get
                Return ResourceManager.GetString("ImportingStoriesFromTheNewsSEDatabaseErrorText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ImportingStoryCategoriesFromNewsSEErrorText() As String
            Get
                Return ResourceManager.GetString("ImportingStoryCategoriesFromNewsSEErrorText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ImportingValueEllipsisText() As String
            Get
                Return ResourceManager.GetString("ImportingValueEllipsisText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ImportStoryCategoriesFromNewsSEMenuText() As String
            Get
                Return ResourceManager.GetString("ImportStoryCategoriesFromNewsSEMenuText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property IncludeExcludeFoldersWithCertainNamesColonText() As String
            Get
                Return ResourceManager.GetString("IncludeExcludeFoldersWithCertainNamesColonText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property IncludeFoldersEllipsisText() As String
            Get
                Return ResourceManager.GetString("IncludeFoldersEllipsisText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property IncludeFoldersText() As String
            Get
                Return ResourceManager.GetString("IncludeFoldersText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property InsertingNewValueForDatabaseSettingErrorText() As String
            Get
                Return ResourceManager.GetString("InsertingNewValueForDatabaseSettingErrorText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property InternationalCategoryText() As String
            Get
                Return ResourceManager.GetString("InternationalCategoryText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property InvalidCharacterInStoryBodyText() As String
            Get
                Return ResourceManager.GetString("InvalidCharacterInStoryBodyText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property InvalidCharacterInStoryTitleText() As String
            Get
                Return ResourceManager.GetString("InvalidCharacterInStoryTitleText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property InvalidItemTypeErrorText() As String
            Get
                Return ResourceManager.GetString("InvalidItemTypeErrorText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property InvalidLocationIDText() As String
            Get
                Return ResourceManager.GetString("InvalidLocationIDText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property InvalidStoryReferenceErrorText() As String
            Get
                Return ResourceManager.GetString("InvalidStoryReferenceErrorText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property JobsCategoryText() As String
            Get
                Return ResourceManager.GetString("JobsCategoryText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property KeywordText() As String
            Get
                Return ResourceManager.GetString("KeywordText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LastAudioColonText() As String
            Get
                Return ResourceManager.GetString("LastAudioColonText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LastStoryColonText() As String
            Get
                Return ResourceManager.GetString("LastStoryColonText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LineText() As String
            Get
                Return ResourceManager.GetString("LineText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LocalBulletinsCategoryText() As String
            Get
                Return ResourceManager.GetString("LocalBulletinsCategoryText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LocalStoriesCategoryText() As String
            Get
                Return ResourceManager.GetString("LocalStoriesCategoryText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LogInMenuText() As String
            Get
                Return ResourceManager.GetString("LogInMenuText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LogoutOfMyriadNewsCapturePromptText() As String
            Get
                Return ResourceManager.GetString("LogoutOfMyriadNewsCapturePromptText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property LookInColonText() As String
            Get
                Return ResourceManager.GetString("LookInColonText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property MatchTypeColonText() As String
            Get
                Return ResourceManager.GetString("MatchTypeColonText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property MatchTypeText() As String
            Get
                Return ResourceManager.GetString("MatchTypeText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property MaximumNumberOfImagesColonText() As String
            Get
                Return ResourceManager.GetString("MaximumNumberOfImagesColonText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property MayNeedRestartMyriadNewsCaptureForFileLocationChangesText() As String
            Get
                Return ResourceManager.GetString("MayNeedRestartMyriadNewsCaptureForFileLocationChangesText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property MediaIdValueToValueText() As String
            Get
                Return ResourceManager.GetString("MediaIdValueToValueText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property MediaMenuText() As String
            Get
                Return ResourceManager.GetString("MediaMenuText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property MoveDownTooltip() As String
            Get
                Return ResourceManager.GetString("MoveDownTooltip", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property MoveMediaToArchiveAudioPromptText() As String
            Get
                Return ResourceManager.GetString("MoveMediaToArchiveAudioPromptText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property MoveUpTooltip() As String
            Get
                Return ResourceManager.GetString("MoveUpTooltip", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property MultipleFeedsText() As String
            Get
                Return ResourceManager.GetString("MultipleFeedsText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property MustAddAtLeastOneRSSFeedToThisSourceErrorText() As String
            Get
                Return ResourceManager.GetString("MustAddAtLeastOneRSSFeedToThisSourceErrorText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property MustGiveSendToANameText() As String
            Get
                Return ResourceManager.GetString("MustGiveSendToANameText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property MustMoveExistingNewsSEImagesText() As String
            Get
                Return ResourceManager.GetString("MustMoveExistingNewsSEImagesText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property MustSelectAConfigurationFileErrorText() As String
            Get
                Return ResourceManager.GetString("MustSelectAConfigurationFileErrorText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property MustSelectAPriorityForRSSFeedErrorText() As String
            Get
                Return ResourceManager.GetString("MustSelectAPriorityForRSSFeedErrorText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property MustSelectCategoryForRSSFeedErrorText() As String
            Get
                Return ResourceManager.GetString("MustSelectCategoryForRSSFeedErrorText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property MustSpecifyAnOutputPathText() As String
            Get
                Return ResourceManager.GetString("MustSpecifyAnOutputPathText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property MyriadDatabaseSettingsMenuText() As String
            Get
                Return ResourceManager.GetString("MyriadDatabaseSettingsMenuText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property MyriadNewsCaptureIsAutoCapturingIntoThisRangeColonText() As String
            Get
                Return ResourceManager.GetString("MyriadNewsCaptureIsAutoCapturingIntoThisRangeColonText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property MyriadNewsCaptureSettingsText() As String
            Get
                Return ResourceManager.GetString("MyriadNewsCaptureSettingsText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property MyriadNewsCaptureVersionHistoryMenuText() As String
            Get
                Return ResourceManager.GetString("MyriadNewsCaptureVersionHistoryMenuText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property MyriadNewsMediaRangesEllipsisText() As String
            Get
                Return ResourceManager.GetString("MyriadNewsMediaRangesEllipsisText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property MyriadNewsMediaRangesText() As String
            Get
                Return ResourceManager.GetString("MyriadNewsMediaRangesText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property NameContainsCharactersWhichAreNotAllowedText() As String
            Get
                Return ResourceManager.GetString("NameContainsCharactersWhichAreNotAllowedText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property NameTheInstanceOfValuePromptText() As String
            Get
                Return ResourceManager.GetString("NameTheInstanceOfValuePromptText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property NameTheNewConfigurationFilePromptText() As String
            Get
                Return ResourceManager.GetString("NameTheNewConfigurationFilePromptText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property NeedToLoginViaSecurityMenuBeforeEditSettingsText() As String
            Get
                Return ResourceManager.GetString("NeedToLoginViaSecurityMenuBeforeEditSettingsText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property NeedToRestartNewsCaptureText() As String
            Get
                Return ResourceManager.GetString("NeedToRestartNewsCaptureText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property NewsCaptureCannotAddExampleSourcesNoNewsMediaRangesInDatabaseText() As String
            Get
                Return ResourceManager.GetString("NewsCaptureCannotAddExampleSourcesNoNewsMediaRangesInDatabaseText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property NewsCaptureIsRunningTaskbarText() As String
            Get
                Return ResourceManager.GetString("NewsCaptureIsRunningTaskbarText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property NewsCaptureSettingsText() As String
            Get
                Return ResourceManager.GetString("NewsCaptureSettingsText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property NewsDatabaseSettingsMenuText() As String
            Get
                Return ResourceManager.GetString("NewsDatabaseSettingsMenuText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property NewsDatabaseSettingsText() As String
            Get
                Return ResourceManager.GetString("NewsDatabaseSettingsText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property NewsSourceAdvancedSettingsText() As String
            Get
                Return ResourceManager.GetString("NewsSourceAdvancedSettingsText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property NewsSourceSettingsText() As String
            Get
                Return ResourceManager.GetString("NewsSourceSettingsText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property NewsSourcesText() As String
            Get
                Return ResourceManager.GetString("NewsSourcesText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property NewsTemplatesText() As String
            Get
                Return ResourceManager.GetString("NewsTemplatesText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property NoBasePathUrlSpecifiedErrorText() As String
            Get
                Return ResourceManager.GetString("NoBasePathUrlSpecifiedErrorText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property NoConfigurationFileSpecifiedErrorText() As String
            Get
                Return ResourceManager.GetString("NoConfigurationFileSpecifiedErrorText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property NoDatabaseConnectSpecifiedErrorText() As String
            Get
                Return ResourceManager.GetString("NoDatabaseConnectSpecifiedErrorText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property NoFreeMediaItemsInArchiveAudioRangeText() As String
            Get
                Return ResourceManager.GetString("NoFreeMediaItemsInArchiveAudioRangeText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property NoMediaRangesConfiguredInMyriadDatabaseErrorText() As String
            Get
                Return ResourceManager.GetString("NoMediaRangesConfiguredInMyriadDatabaseErrorText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property NoMediaRangesInUseText() As String
            Get
                Return ResourceManager.GetString("NoMediaRangesInUseText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property NoNetworkConnectivityErrorText() As String
            Get
                Return ResourceManager.GetString("NoNetworkConnectivityErrorText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property NoNewsDatabaseOrSettingsSpecifiedText() As String
            Get
                Return ResourceManager.GetString("NoNewsDatabaseOrSettingsSpecifiedText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property NoNewsDatabaseSpecified() As String
            Get
                Return ResourceManager.GetString("NoNewsDatabaseSpecified", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property NoNewsItemsFoundInFileText() As String
            Get
                Return ResourceManager.GetString("NoNewsItemsFoundInFileText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property NoNewsItemsInNewsMLFileErrorText() As String
            Get
                Return ResourceManager.GetString("NoNewsItemsInNewsMLFileErrorText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property NormalPriorityText() As String
            Get
                Return ResourceManager.GetString("NormalPriorityText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property NormalStoriesWillAppearInThisFontText() As String
            Get
                Return ResourceManager.GetString("NormalStoriesWillAppearInThisFontText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property NoSendToLocationsFoundText() As String
            Get
                Return ResourceManager.GetString("NoSendToLocationsFoundText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property NoStoryToSaveText() As String
            Get
                Return ResourceManager.GetString("NoStoryToSaveText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property OpeningConnectionToDatabaseToReadNewsSourceErrorText() As String
            Get
                Return ResourceManager.GetString("OpeningConnectionToDatabaseToReadNewsSourceErrorText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property OpeningMyriadNewsDatabaseValueErrorText() As String
            Get
                Return ResourceManager.GetString("OpeningMyriadNewsDatabaseValueErrorText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property OpenMyriadNewsCaptureV6TaskbarMenuText() As String
            Get
                Return ResourceManager.GetString("OpenMyriadNewsCaptureV6TaskbarMenuText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property OpenMyriadNewsDatabaseText() As String
            Get
                Return ResourceManager.GetString("OpenMyriadNewsDatabaseText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property OtherSettingsColonText() As String
            Get
                Return ResourceManager.GetString("OtherSettingsColonText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property OutputPathColonText() As String
            Get
                Return ResourceManager.GetString("OutputPathColonText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property OverridesText() As String
            Get
                Return ResourceManager.GetString("OverridesText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property PackagesCategoryText() As String
            Get
                Return ResourceManager.GetString("PackagesCategoryText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property PoliticsCategoryText() As String
            Get
                Return ResourceManager.GetString("PoliticsCategoryText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property PrefixText() As String
            Get
                Return ResourceManager.GetString("PrefixText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property PrefixTheMediaItemTitleWithColonText() As String
            Get
                Return ResourceManager.GetString("PrefixTheMediaItemTitleWithColonText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property PrefixTheStoryAuthorWithColonText() As String
            Get
                Return ResourceManager.GetString("PrefixTheStoryAuthorWithColonText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property PrefixTheStoryTitleWithColonText() As String
            Get
                Return ResourceManager.GetString("PrefixTheStoryTitleWithColonText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property PrioritiesText() As String
            Get
                Return ResourceManager.GetString("PrioritiesText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property PriorityColonText() As String
            Get
                Return ResourceManager.GetString("PriorityColonText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property PriorityNameCannotBeEmptyText() As String
            Get
                Return ResourceManager.GetString("PriorityNameCannotBeEmptyText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property PriorityRoutingText() As String
            Get
                Return ResourceManager.GetString("PriorityRoutingText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property PriorityStillNotFoundSetItToColonText() As String
            Get
                Return ResourceManager.GetString("PriorityStillNotFoundSetItToColonText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ProcessingAudioEllipsisText() As String
            Get
                Return ResourceManager.GetString("ProcessingAudioEllipsisText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ProcessingNewStoriesText() As String
            Get
                Return ResourceManager.GetString("ProcessingNewStoriesText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ProcessingStoriesValueOfCountText() As String
            Get
                Return ResourceManager.GetString("ProcessingStoriesValueOfCountText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ProcessingTabCaptionText() As String
            Get
                Return ResourceManager.GetString("ProcessingTabCaptionText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ProspectsCategoryText() As String
            Get
                Return ResourceManager.GetString("ProspectsCategoryText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property PublishBasePathHelpText() As String
            Get
                Return ResourceManager.GetString("PublishBasePathHelpText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property PurgedValueBulletinsText() As String
            Get
                Return ResourceManager.GetString("PurgedValueBulletinsText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property PurgedValueExpiredStoriesText() As String
            Get
                Return ResourceManager.GetString("PurgedValueExpiredStoriesText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property PurgingBulletinEditHistoryText() As String
            Get
                Return ResourceManager.GetString("PurgingBulletinEditHistoryText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property PurgingBulletinEditHistoryValueItemsText() As String
            Get
                Return ResourceManager.GetString("PurgingBulletinEditHistoryValueItemsText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property PurgingBulletinsText() As String
            Get
                Return ResourceManager.GetString("PurgingBulletinsText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property PurgingEditHistoryText() As String
            Get
                Return ResourceManager.GetString("PurgingEditHistoryText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property PurgingEditHistoryValueItemsText() As String
            Get
                Return ResourceManager.GetString("PurgingEditHistoryValueItemsText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property PurgingStoryEditHistoryText() As String
            Get
                Return ResourceManager.GetString("PurgingStoryEditHistoryText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property RawAudioCategoryText() As String
            Get
                Return ResourceManager.GetString("RawAudioCategoryText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ReadingBasicDatabaseStoryStatisticsErrorText() As String
            Get
                Return ResourceManager.GetString("ReadingBasicDatabaseStoryStatisticsErrorText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ReadingMediaRangesInUseByNewsSourcesErrorText() As String
            Get
                Return ResourceManager.GetString("ReadingMediaRangesInUseByNewsSourcesErrorText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ReadingNewsDatabaseSettingsErrorText() As String
            Get
                Return ResourceManager.GetString("ReadingNewsDatabaseSettingsErrorText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ReadingNewsSourceFromDatabaseErrorText() As String
            Get
                Return ResourceManager.GetString("ReadingNewsSourceFromDatabaseErrorText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ReadingSourceConfigurationErrorText() As String
            Get
                Return ResourceManager.GetString("ReadingSourceConfigurationErrorText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ReadingStoryPrioritiesFromTheDatabaseErrorText() As String
            Get
                Return ResourceManager.GetString("ReadingStoryPrioritiesFromTheDatabaseErrorText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ReadingTotalNumberOfStoriesFromDatabaseErrorText() As String
            Get
                Return ResourceManager.GetString("ReadingTotalNumberOfStoriesFromDatabaseErrorText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ReadValueStoriesToCheckIfImportNeededText() As String
            Get
                Return ResourceManager.GetString("ReadValueStoriesToCheckIfImportNeededText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property RecommendedMinCheckIntervalPromptText() As String
            Get
                Return ResourceManager.GetString("RecommendedMinCheckIntervalPromptText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property RemovingDefaultValueForDBSettingErrorText() As String
            Get
                Return ResourceManager.GetString("RemovingDefaultValueForDBSettingErrorText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property RequireCredentialsIsEnabledButPasswordIsEmptyErrorText() As String
            Get
                Return ResourceManager.GetString("RequireCredentialsIsEnabledButPasswordIsEmptyErrorText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property RequireCredentialsIsEnabledButUsernameIsEmptyErrorText() As String
            Get
                Return ResourceManager.GetString("RequireCredentialsIsEnabledButUsernameIsEmptyErrorText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property RestrictImageSizeToColonText() As String
            Get
                Return ResourceManager.GetString("RestrictImageSizeToColonText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property RSSFeedCouldNotBeRetrievedAfterAllottedTimeSaveAnywayPromptText() As String
            Get
                Return ResourceManager.GetString("RSSFeedCouldNotBeRetrievedAfterAllottedTimeSaveAnywayPromptText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property RSSFeedSettingsText() As String
            Get
                Return ResourceManager.GetString("RSSFeedSettingsText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property RSSFeedsText() As String
            Get
                Return ResourceManager.GetString("RSSFeedsText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property RSSFeedText() As String
            Get
                Return ResourceManager.GetString("RSSFeedText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property RSSFeedURLCannotBeEmptyText() As String
            Get
                Return ResourceManager.GetString("RSSFeedURLCannotBeEmptyText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property RunningTheSendToCMSApplicationErrorText() As String
            Get
                Return ResourceManager.GetString("RunningTheSendToCMSApplicationErrorText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property SavingTheAdvancedConfigurationForNewsSourceValueErrorText() As String
            Get
                Return ResourceManager.GetString("SavingTheAdvancedConfigurationForNewsSourceValueErrorText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property SavingTheDatabaseSettingsErrorText() As String
            Get
                Return ResourceManager.GetString("SavingTheDatabaseSettingsErrorText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property SavingTheNewConfigurationFileErrorText() As String
            Get
                Return ResourceManager.GetString("SavingTheNewConfigurationFileErrorText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ScanningForAudioEllipsisText() As String
            Get
                Return ResourceManager.GetString("ScanningForAudioEllipsisText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ScanningForAudioValueEllipsisText() As String
            Get
                Return ResourceManager.GetString("ScanningForAudioValueEllipsisText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ScanningForStoriesEllipsisText() As String
            Get
                Return ResourceManager.GetString("ScanningForStoriesEllipsisText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ScanningStoriesEllipsisText() As String
            Get
                Return ResourceManager.GetString("ScanningStoriesEllipsisText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ScanningValueForStoriesEllipsisText() As String
            Get
                Return ResourceManager.GetString("ScanningValueForStoriesEllipsisText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property SelectNewsDatabaseText() As String
            Get
                Return ResourceManager.GetString("SelectNewsDatabaseText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property SendToLocationCouldNotBeFoundErrorText() As String
            Get
                Return ResourceManager.GetString("SendToLocationCouldNotBeFoundErrorText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property SendToLocationDoesNotHaveAValidCMSNameErrorText() As String
            Get
                Return ResourceManager.GetString("SendToLocationDoesNotHaveAValidCMSNameErrorText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property SendToLocationDoesNotHaveVaLidCMSSettingsText() As String
            Get
                Return ResourceManager.GetString("SendToLocationDoesNotHaveVaLidCMSSettingsText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property SendToLocationNotFoundText() As String
            Get
                Return ResourceManager.GetString("SendToLocationNotFoundText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property SendToLocationsColonText() As String
            Get
                Return ResourceManager.GetString("SendToLocationsColonText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property SendToLocationText() As String
            Get
                Return ResourceManager.GetString("SendToLocationText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property SendToThisDestinationByDefaultText() As String
            Get
                Return ResourceManager.GetString("SendToThisDestinationByDefaultText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property SetTheFontOfNewStoriesToColonText() As String
            Get
                Return ResourceManager.GetString("SetTheFontOfNewStoriesToColonText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property SettingsChangedReloadingSourcesText() As String
            Get
                Return ResourceManager.GetString("SettingsChangedReloadingSourcesText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property SettingsThatAffectHowStoriesAndAudioAreLinkedText() As String
            Get
                Return ResourceManager.GetString("SettingsThatAffectHowStoriesAndAudioAreLinkedText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ShowAllMediaRangesConfiguredInMyriadDatabaseTooltip() As String
            Get
                Return ResourceManager.GetString("ShowAllMediaRangesConfiguredInMyriadDatabaseTooltip", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ShowAllMediaRangesUsedByAllOtherNewsSourcesTooltip() As String
            Get
                Return ResourceManager.GetString("ShowAllMediaRangesUsedByAllOtherNewsSourcesTooltip", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ShowOptionsForWhichHoursAStoryUsedText() As String
            Get
                Return ResourceManager.GetString("ShowOptionsForWhichHoursAStoryUsedText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property SourceNameCannotBeEmptyErrorText() As String
            Get
                Return ResourceManager.GetString("SourceNameCannotBeEmptyErrorText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property SourceNameColonText() As String
            Get
                Return ResourceManager.GetString("SourceNameColonText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property SourceNotFoundText() As String
            Get
                Return ResourceManager.GetString("SourceNotFoundText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property SourcesMenuText() As String
            Get
                Return ResourceManager.GetString("SourcesMenuText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property SourceStillActiveDefinitelyDeletePromptText() As String
            Get
                Return ResourceManager.GetString("SourceStillActiveDefinitelyDeletePromptText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property SourceValueIsDisabledText() As String
            Get
                Return ResourceManager.GetString("SourceValueIsDisabledText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property SourceValueIsEnabledText() As String
            Get
                Return ResourceManager.GetString("SourceValueIsEnabledText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property SpecialEventsCategoryText() As String
            Get
                Return ResourceManager.GetString("SpecialEventsCategoryText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property SportCategoryText() As String
            Get
                Return ResourceManager.GetString("SportCategoryText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property StartMediaIdText() As String
            Get
                Return ResourceManager.GetString("StartMediaIdText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property StoreRSSFeedInSeparateCategoryPromptText() As String
            Get
                Return ResourceManager.GetString("StoreRSSFeedInSeparateCategoryPromptText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property StoriesAudioParenthesesText() As String
            Get
                Return ResourceManager.GetString("StoriesAudioParenthesesText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property StoriesTextParenthesesText() As String
            Get
                Return ResourceManager.GetString("StoriesTextParenthesesText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property StoryArchiveCategoryText() As String
            Get
                Return ResourceManager.GetString("StoryArchiveCategoryText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property StoryArchivedText() As String
            Get
                Return ResourceManager.GetString("StoryArchivedText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property StoryCategoriesText() As String
            Get
                Return ResourceManager.GetString("StoryCategoriesText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property StoryCategoriesWereImportedText() As String
            Get
                Return ResourceManager.GetString("StoryCategoriesWereImportedText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property StoryDeletedText() As String
            Get
                Return ResourceManager.GetString("StoryDeletedText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property StoryEditHistoryEntryText() As String
            Get
                Return ResourceManager.GetString("StoryEditHistoryEntryText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property StoryFailedToReadText() As String
            Get
                Return ResourceManager.GetString("StoryFailedToReadText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property StoryFileExceedsMaxSizeErrorText() As String
            Get
                Return ResourceManager.GetString("StoryFileExceedsMaxSizeErrorText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property StoryFontSizeColonText() As String
            Get
                Return ResourceManager.GetString("StoryFontSizeColonText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property StoryFontSizeText() As String
            Get
                Return ResourceManager.GetString("StoryFontSizeText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property StoryFontStyleKeywordsText() As String
            Get
                Return ResourceManager.GetString("StoryFontStyleKeywordsText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property StoryGuidNotValidText() As String
            Get
                Return ResourceManager.GetString("StoryGuidNotValidText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property StoryIDNotValidText() As String
            Get
                Return ResourceManager.GetString("StoryIDNotValidText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property StoryLinksCategoryText() As String
            Get
                Return ResourceManager.GetString("StoryLinksCategoryText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property StoryMediaArchivedFromToParenthesesText() As String
            Get
                Return ResourceManager.GetString("StoryMediaArchivedFromToParenthesesText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property StoryMovedToCategoryValueText() As String
            Get
                Return ResourceManager.GetString("StoryMovedToCategoryValueText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property StoryNotFoundInValueHTTP404StoryHeadlineText() As String
            Get
                Return ResourceManager.GetString("StoryNotFoundInValueHTTP404StoryHeadlineText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property StoryPriorityNotFoundColonText() As String
            Get
                Return ResourceManager.GetString("StoryPriorityNotFoundColonText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property StoryValueMovedToCategoryValueText() As String
            Get
                Return ResourceManager.GetString("StoryValueMovedToCategoryValueText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property SubPathColonText() As String
            Get
                Return ResourceManager.GetString("SubPathColonText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property SuffixText() As String
            Get
                Return ResourceManager.GetString("SuffixText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property SysAdminOneTimePINInfo1Text() As String
            Get
                Return ResourceManager.GetString("SysAdminOneTimePINInfo1Text", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property SysAdminOneTimePINInfo2Text() As String
            Get
                Return ResourceManager.GetString("SysAdminOneTimePINInfo2Text", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property SysAdminOneTimePINInfo3Text() As String
            Get
                Return ResourceManager.GetString("SysAdminOneTimePINInfo3Text", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property TestBasePathUrlAndCredentialsTooltip() As String
            Get
                Return ResourceManager.GetString("TestBasePathUrlAndCredentialsTooltip", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property TestingConnectionToSourceAtValueErrorText() As String
            Get
                Return ResourceManager.GetString("TestingConnectionToSourceAtValueErrorText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property TextAndAudioTabCaptionText() As String
            Get
                Return ResourceManager.GetString("TextAndAudioTabCaptionText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property TextCaptureText() As String
            Get
                Return ResourceManager.GetString("TextCaptureText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property TextListText() As String
            Get
                Return ResourceManager.GetString("TextListText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property TextMatchSettingsText() As String
            Get
                Return ResourceManager.GetString("TextMatchSettingsText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property TextMatchText() As String
            Get
                Return ResourceManager.GetString("TextMatchText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property TextSourceColonText() As String
            Get
                Return ResourceManager.GetString("TextSourceColonText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property TextSourceText() As String
            Get
                Return ResourceManager.GetString("TextSourceText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property TextToMatchCannotBeEmptyText() As String
            Get
                Return ResourceManager.GetString("TextToMatchCannotBeEmptyText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property TextToMatchColonText() As String
            Get
                Return ResourceManager.GetString("TextToMatchColonText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property TheFollowingMediaRangesAreDefinedForNewsText() As String
            Get
                Return ResourceManager.GetString("TheFollowingMediaRangesAreDefinedForNewsText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ThereIsNoOutCueText() As String
            Get
                Return ResourceManager.GetString("ThereIsNoOutCueText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ThereIsNoStoryBodyText() As String
            Get
                Return ResourceManager.GetString("ThereIsNoStoryBodyText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ThereIsNoWebStoryBodyShortSummaryParenthesesText() As String
            Get
                Return ResourceManager.GetString("ThereIsNoWebStoryBodyShortSummaryParenthesesText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ThereIsNoWebStoryBodyText() As String
            Get
                Return ResourceManager.GetString("ThereIsNoWebStoryBodyText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ThereIsNoWebStorySubtitleText() As String
            Get
                Return ResourceManager.GetString("ThereIsNoWebStorySubtitleText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ThereIsNoWebStoryTitleText() As String
            Get
                Return ResourceManager.GetString("ThereIsNoWebStoryTitleText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ThisIsSetAutomaticallyAndCannotBeEditedParenthesesText() As String
            Get
                Return ResourceManager.GetString("ThisIsSetAutomaticallyAndCannotBeEditedParenthesesText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property TitleHasChangedButNotTheWebTitleText() As String
            Get
                Return ResourceManager.GetString("TitleHasChangedButNotTheWebTitleText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property TitleTruncatedFullTitleText() As String
            Get
                Return ResourceManager.GetString("TitleTruncatedFullTitleText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property TypeOfSendToLocationIsNotSupportedErrorText() As String
            Get
                Return ResourceManager.GetString("TypeOfSendToLocationIsNotSupportedErrorText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property UntitledNewsSourceText() As String
            Get
                Return ResourceManager.GetString("UntitledNewsSourceText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property UntitledSourceText() As String
            Get
                Return ResourceManager.GetString("UntitledSourceText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property UntitledStoryText() As String
            Get
                Return ResourceManager.GetString("UntitledStoryText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property UpdatingLastCheckedInfoForNewsSourceErrorText() As String
            Get
                Return ResourceManager.GetString("UpdatingLastCheckedInfoForNewsSourceErrorText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property UpdatingValueForDatabaseSettingValueErrorText() As String
            Get
                Return ResourceManager.GetString("UpdatingValueForDatabaseSettingValueErrorText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property UrgentSnapCategoryText() As String
            Get
                Return ResourceManager.GetString("UrgentSnapCategoryText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property UseHighRateAudioInTheBulletinReaderText() As String
            Get
                Return ResourceManager.GetString("UseHighRateAudioInTheBulletinReaderText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ValueEllipsisText() As String
            Get
                Return ResourceManager.GetString("ValueEllipsisText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property ValueHasDuplicatesText() As String
            Get
                Return ResourceManager.GetString("ValueHasDuplicatesText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property WaitingForAudioValueEllipsisText() As String
            Get
                Return ResourceManager.GetString("WaitingForAudioValueEllipsisText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property WarnWhenSavingAStoryIfColonText() As String
            Get
                Return ResourceManager.GetString("WarnWhenSavingAStoryIfColonText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property WarnWhenStoriesHaveAudioInCaptureRangeText() As String
            Get
                Return ResourceManager.GetString("WarnWhenStoriesHaveAudioInCaptureRangeText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property WeatherCategoryText() As String
            Get
                Return ResourceManager.GetString("WeatherCategoryText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property WhatIsTheNameForTheCategoryPromptText() As String
            Get
                Return ResourceManager.GetString("WhatIsTheNameForTheCategoryPromptText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property WhenCreatingMovingOrDeletingAMediaItemColonText() As String
            Get
                Return ResourceManager.GetString("WhenCreatingMovingOrDeletingAMediaItemColonText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property WhenDeletingAStoryColonText() As String
            Get
                Return ResourceManager.GetString("WhenDeletingAStoryColonText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property WhenOpeningAStoryColonText() As String
            Get
                Return ResourceManager.GetString("WhenOpeningAStoryColonText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property WhenSavingAStoryColonText() As String
            Get
                Return ResourceManager.GetString("WhenSavingAStoryColonText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property WhenUsingMyriadAnywhereNewsColonText() As String
            Get
                Return ResourceManager.GetString("WhenUsingMyriadAnywhereNewsColonText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property WirefeedsCategoryText() As String
            Get
                Return ResourceManager.GetString("WirefeedsCategoryText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property WordsInStoriesHighlightedUsingThisFontColonText() As String
            Get
                Return ResourceManager.GetString("WordsInStoriesHighlightedUsingThisFontColonText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property WriteTheLatestSavedStoryToATextFileInTheScriptsFolderText() As String
            Get
                Return ResourceManager.GetString("WriteTheLatestSavedStoryToATextFileInTheScriptsFolderText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property WritingNewsSourceToDatabaseErrorText() As String
            Get
                Return ResourceManager.GetString("WritingNewsSourceToDatabaseErrorText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property WritingStoryCategoriesToTheDatabaseErrorText() As String
            Get
                Return ResourceManager.GetString("WritingStoryCategoriesToTheDatabaseErrorText", resourceCulture)
            End Get
        End Property
        
        Public Shared ReadOnly Property WrittenStoryCategoriesToNewsDatabaseText() As String
            Get
                Return ResourceManager.GetString("WrittenStoryCategoriesToNewsDatabaseText", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
