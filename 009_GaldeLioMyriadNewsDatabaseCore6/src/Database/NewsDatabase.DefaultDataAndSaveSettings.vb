' Seeds a new news database with default bulletin and story categories, one sample story and a set
' of story priorities, and saves the database name as a setting. Each seeding group runs in its
' own Try block, so a failure is only logged and the later groups still run. When a group is
' written without error, the same objects are then copied into DatabaseSettings, which keeps the
' in-memory settings matching what was stored. Category references use fixed ranges: bulletin 1,
' local stories 100 to 103, wire feeds 200 to 216, RSS 500 and archive 900.
Imports System.Data.SqlClient
Imports System.Windows.Media
Imports GaldeLio.Common6
Imports GaldeLio.Common6.ImportExport.Base
Imports GaldeLio.MyriadDatabaseCore6.News
Imports GaldeLio.MyriadDatabaseCore6.News.Contacts
Imports GaldeLio.MyriadDatabaseCore6.News.Database
Imports GaldeLio.MyriadDatabaseCore6.News.Devices
Imports GaldeLio.MyriadDatabaseCore6.News.Groups
Imports GaldeLio.MyriadDatabaseCore6.News.Payments
Imports GaldeLio.MyriadDatabaseCore6.News.Publish
Imports GaldeLio.MyriadDatabaseCore6.News.SendToQueues
Imports GaldeLio.MyriadDatabaseCore6.News.StoryLinkLists
Imports GaldeLio.MyriadDatabaseCore6.News.Stories
Imports GaldeLio.MyriadDatabaseCore6.News.Stories.Enums
Imports GaldeLio.MyriadDatabaseCore6.News.Vendors

Namespace Database

  Partial Public Class NewsDatabase
    Implements System.ComponentModel.INotifyPropertyChanged, INewsDatabase

    ''' <summary>
    ''' Inserts the default data into the Database
    ''' </summary>
    Private Async Function InsertDefaultDataAsync(cn As SqlConnection) As Task
      ' Every Catch below logs and swallows its exception, so control always reaches the
      ' ExitMethod call at the end and the EnterMethod/ExitMethod pair stays balanced.
      Debugger.EnterMethod()

      'Insert Default Story Links List Categories
      Try
        Dim cat As New Category With {
          .Description = My.Resources.NewsResources.LocalBulletinsCategoryText,
          .BackColour = Colors.White.ToArgb,
          .UserLong = 1,
          .IconReference = "ClipboardClock",
          .Reference = 1
        }
        ' The bulletin category goes through the caller's open connection with an empty list of
        ' integers, unlike the later writes, which take no connection.
        Await WriteCategoryAsync(cn, CategoryTypeEnum.Bulletin, cat, New List(Of Integer))

        ' This line is reached only if the write did not throw, so the settings never list a
        ' bulletin category that failed to store; it replaces the whole list with this single
        ' entry.
        DatabaseSettings.BulletinCategories = {cat}.ToList()
      Catch ex As Exception
        Debugger.Append($"Failed to insert default Bulletin Categories: {ex.Message}")
      End Try

      'Insert default Story item
      Try
        Dim story As Story = GetNewStory().Result
        story.Title = "Myriad News v6 by GaldeLio"
        ' Category 100 is the reference given to the local stories category in the next block, so
        ' the sample story files under that category even though it is written before the
        ' categories exist.
        story.Category = 100
        story.Body = DEFAULT_BR_STORY.ToString
        story.Author = $"MyriadNews6.{ComputerName}"
        story.HyperLink = "http://www.galdelio.com"
        story.Notes = My.Resources.NewsResources.GaldeLioDefaultStoryNotesText
        Await WriteStoryAsync(story, False)
      Catch ex As Exception
        Debugger.Append($"Failed to insert default Story: {ex.Message}")
      End Try

      'Insert Default Story Categories
      Try
        Dim categories As New List(Of Category)

        Dim localStories As New Category With {
          .Description = My.Resources.NewsResources.LocalStoriesCategoryText,
          .BackColour = Colors.LimeGreen.ToArgb,
          .Reference = 100
        }
        categories.Add(localStories)

        ' These three children get references 100 + i, that is 101, 102 and 103, and are nested
        ' under localStories rather than added to the top-level list.
        For i As Integer = 1 To 3
          Dim localStory As New Category With {
            .Description = $"{My.Resources.NewsResources.LocalStoriesCategoryText} {i}",
            .BackColour = Colors.LimeGreen.ToArgb,
            .Reference = 100 + i
          }
          localStories.AddCategory(localStory)
        Next

        Dim wireFeeds As New Category With {
          .Description = My.Resources.NewsResources.WirefeedsCategoryText,
          .Reference = 200
        }
        categories.Add(wireFeeds)

        With wireFeeds
          .AddCategory(New Category() With {.Description = My.Resources.NewsResources.BulletinCategoryText, .KillHours = 240})
          .AddCategory(New Category() With {.Description = My.Resources.NewsResources.PackagesCategoryText, .KillHours = 240})
          .AddCategory(New Category() With {.Description = My.Resources.NewsResources.BusinessCityCategoryText, .KillHours = 240})
          .AddCategory(New Category() With {.Description = My.Resources.NewsResources.SportCategoryText, .KillHours = 240})
          .AddCategory(New Category() With {.Description = My.Resources.NewsResources.EntertainmentCategoryText, .KillHours = 240})
          .AddCategory(New Category() With {.Description = My.Resources.NewsResources.PoliticsCategoryText, .KillHours = 240})
          .AddCategory(New Category() With {.Description = My.Resources.NewsResources.StoryLinksCategoryText, .KillHours = 240})
          .AddCategory(New Category() With {.Description = My.Resources.NewsResources.AdvisoryCategoryText, .KillHours = 240})
          .AddCategory(New Category() With {.Description = My.Resources.NewsResources.ProspectsCategoryText, .KillHours = 240})
          .AddCategory(New Category() With {.Description = My.Resources.NewsResources.HeadlinesCategoryText, .KillHours = 240})
          .AddCategory(New Category() With {.Description = My.Resources.NewsResources.SpecialEventsCategoryText, .KillHours = 240})
          .AddCategory(New Category() With {.Description = My.Resources.NewsResources.InternationalCategoryText, .KillHours = 240})
          .AddCategory(New Category() With {.Description = My.Resources.NewsResources.WeatherCategoryText, .KillHours = 240})
          .AddCategory(New Category() With {.Description = My.Resources.NewsResources.UrgentSnapCategoryText, .KillHours = 240})
          .AddCategory(New Category() With {.Description = My.Resources.NewsResources.RawAudioCategoryText, .KillHours = 240})
          .AddCategory(New Category() With {.Description = My.Resources.NewsResources.JobsCategoryText, .KillHours = 240})
        End With

        ' References are assigned by position after all children are added, so the first child
        ' gets 201 and the sixteenth (the last) gets 216; reordering the AddCategory calls above
        ' changes which reference each description receives.
        For i As Integer = 0 To wireFeeds.Categories.Count - 1
          wireFeeds.Categories(i).Reference = 201 + i
        Next

        Dim rss As New Category With {
          .Description = "RSS",
          .Reference = 500,
          .IconReference = "Rss16Image",
          .BackColour = Colors.Orange.ToArgb
        }
        categories.Add(rss)

        Dim archive As New Category With {
          .Description = My.Resources.NewsResources.StoryArchiveCategoryText,
          .Reference = 900,
          .IconReference = "Filing16Image"
        }
        categories.Add(archive)

        ' Only four top-level categories are in the list; their children travel inside them, so
        ' the whole tree is written in one call.
        Await WriteCategoriesAsync(CategoryTypeEnum.Story, categories)
        DatabaseSettings.StoryCategories = categories
      Catch ex As Exception
        Debugger.Append($"Failed to insert default Story Categories: {ex.Message}")
      End Try

      'Insert Default Story Priorities
      Try
        Dim storyPriorities As New List(Of Category)

        ' Normal priority is fully transparent (alpha 0), so it carries no visible colour, while
        ' Important and Flash use orange and red.
        storyPriorities.Add(New Category With {.BackColour = Color.FromArgb(0, 0, 0, 0).ToArgb, .Description = My.Resources.NewsResources.NormalPriorityText})
        storyPriorities.Add(New Category With {.BackColour = Colors.Orange.ToArgb, .Description = My.Resources.NewsResources.ImportantPriorityText})
        storyPriorities.Add(New Category With {.BackColour = Colors.Red.ToArgb, .Description = My.Resources.NewsResources.FlashPriorityText})

        ' No Reference is set on the priorities, so the order of this list (Normal, Important,
        ' Flash) is the only thing that tells them apart.
        Await WriteStoryPrioritiesAsync(storyPriorities)
        DatabaseSettings.StoryPriorities = storyPriorities
      Catch ex As Exception
        Debugger.Append($"Failed to insert default Story Priorities: {ex.Message}")
      End Try

      Debugger.ExitMethod()
    End Function

#Region "Save Settings"
    Public Async Function SaveSettingsAsync() As Task
      Debugger.EnterMethod()
      Try
        ' A fresh connection is opened here and closed by Using even if the write throws,
        ' independent of any connection used during seeding.
        Using cn As SqlConnection = Await GetNewDbConnectionAsync()
          ' Only the database name is saved by this method; any other setting must be added here
          ' to be persisted.
          DatabaseMethods.WriteSettingToDatabase(cn, "MyriadDatabase.Name", MyriadDatabaseName, "", False)
        End Using
      Catch ex As Exception
        Debugger.Append(Debugger.DebugMode, $"Error writing settings: {ex.Message}")
      Finally
        ' Finally keeps ExitMethod paired with EnterMethod whether or not the write failed.
        Debugger.ExitMethod()
      End Try
    End Function


#End Region

  End Class

End Namespace
