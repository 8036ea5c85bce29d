' Stand-in for the maker's GaldeLio.Directory6 library (directory and security database client,
' not served by any registry): what part 004 (the auto-importer) does with the directory: open it
' for its product, log its start and add events. No directory server runs here: opening succeeds,
' events and settings are kept in memory, and nobody is logged in.
Imports Microsoft.VisualBasic.ApplicationServices

Namespace GaldeLio.Directory6

    ''' <summary>Who is opening the directory: licence name, product code, program name and product id.</summary>
    Partial Public Class ProductInfo

        Public Property LicenseName As String
        Public Property ProductCode As String
        Public Property ApplicationName As String
        Public Property ProductId As Integer

        Public Sub New(licenseName As String, productCode As String, applicationName As String, productId As Integer)
            Me.LicenseName = licenseName
            Me.ProductCode = productCode
            Me.ApplicationName = applicationName
            Me.ProductId = productId
        End Sub

    End Class

    Partial Public Class DirectoryContact

        Public Property Reference As Integer

    End Class

    Partial Public Class EventItem

        Public Property ContactReference As Integer
        Public Property Description As String = ""
        Public Property EventDateUtc As Date = Date.UtcNow

    End Class

    Partial Public Class DirectoryDatabase

        Public ReadOnly Property ProductInfo As ProductInfo
        Public Property ProfileName As String = ""
        Public Property SqlConnectionSettings As GaldeLio.Common6.SqlConnectionSettings
        Public Property DatabaseName As String = "MyriadDirectory"
        Public ReadOnly Property IsOpen As Boolean
        ''' <summary>The logged-in directory user: nobody, since no one logs in here.</summary>
        Public ReadOnly Property CurrentUser As DirectoryContact
        ''' <summary>Events added so far, oldest first.</summary>
        Public ReadOnly Property Events As New List(Of EventItem)

        Public Sub New()
        End Sub

        Public Sub New(productInfo As ProductInfo)
            _ProductInfo = productInfo
        End Sub

        Public Function LoadProfile(profileName As String, Optional silentMode As Boolean = False) As Boolean
            Me.ProfileName = If(profileName, "")
            Return True
        End Function

        ''' <summary>Re-reads the directory's settings; there are none kept here beyond the profile.</summary>
        Public Function ReadSettings(Optional silentMode As Boolean = False) As Boolean
            Return True
        End Function

        Public Function OpenDefaultDatabaseAsync(Optional createIfMissing As Boolean = True, Optional silentMode As Boolean = False) As Task(Of Boolean)
            _IsOpen = True
            Current = Me
            Return Task.FromResult(True)
        End Function

        Public Function LogApplicationLoadedAsync(info As AssemblyInfo, Optional logEvent As Boolean = True) As Task
            If logEvent Then Return AddEventAsync(New EventItem With {.Description = $"{info?.ProductName} {info?.Version} loaded"})
            Return Task.CompletedTask
        End Function

        Public Function AddEventAsync(item As EventItem) As Task
            If item IsNot Nothing Then
                SyncLock Events
                    Events.Add(item)
                End SyncLock
            End If
            Return Task.CompletedTask
        End Function

        Public Function CloseDatabaseAsync(Optional silentMode As Boolean = False) As Task
            _IsOpen = False
            Return Task.CompletedTask
        End Function

    End Class

    Partial Public Class DirectoryShared

        Public Shared Property DebugConfig As GaldeLio.Common6.DebugConfig

        Public Shared Sub SetDebugMode(config As GaldeLio.Common6.DebugConfig)
            DebugConfig = config
        End Sub

    End Class

End Namespace
