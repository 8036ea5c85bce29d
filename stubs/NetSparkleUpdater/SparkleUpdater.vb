' Stand-in for the NetSparkle updater library (NetSparkleUpdater and its WPF UI), which no registry
' serves here: the updater, signature checker, registry configuration and UI factory that part 006's
' update handler (Application.xaml.Updates.vb) sets up. No update feed is reachable here: a check
' finds no update, and nothing is downloaded or installed.
Imports System.ComponentModel
Imports System.Net
Imports System.Windows
Imports System.Windows.Media
Imports NetSparkleUpdater.Configurations
Imports NetSparkleUpdater.Enums
Imports NetSparkleUpdater.Interfaces

Namespace NetSparkleUpdater

    ''' <summary>The result of an update check.</summary>
    Public Class UpdateInfo
        Public Property Status As UpdateStatus

        Public Sub New(status As UpdateStatus)
            Me.Status = status
        End Sub
    End Class

    Public Delegate Sub CancelEventHandler(sender As Object, e As CancelEventArgs)
    Public Delegate Sub CloseApplication()

    ''' <summary>Checks an appcast feed for updates of the running program.</summary>
    Public Class SparkleUpdater
        Implements IDisposable

        Public Property AppCastUrl As String
        Public ReadOnly Property SignatureVerifier As ISignatureVerifier
        Public Property Configuration As Configuration
        Public Property UIFactory As IUIFactory
        Public Property ShowsUIOnMainThread As Boolean
        Public Property SecurityProtocolType As SecurityProtocolType

        ''' <summary>Raised before the program exits to install an update (older API).</summary>
        Public Event PreparingToExit As CancelEventHandler
        ''' <summary>Raised before the program exits to install an update (newer API).</summary>
        Public Event PreparingToExitAsync As CancelEventHandler
        ''' <summary>Raised when the program should close for an update to install.</summary>
        Public Event CloseApplication As CloseApplication

        Public Sub New(appcastUrl As String, signatureVerifier As ISignatureVerifier)
            Me.AppCastUrl = appcastUrl
            _SignatureVerifier = signatureVerifier
        End Sub

        ''' <summary>No feed can be read here: no update is available.</summary>
        Public Function CheckForUpdatesQuietly(Optional ignoreSkippedVersions As Boolean = False) As Task(Of UpdateInfo)
            Return Task.FromResult(New UpdateInfo(UpdateStatus.UpdateNotAvailable))
        End Function

        ''' <summary>No feed can be read here: no update is available.</summary>
        Public Function CheckForUpdatesAtUserRequest(Optional ignoreSkippedVersions As Boolean = False) As Task(Of UpdateInfo)
            Return Task.FromResult(New UpdateInfo(UpdateStatus.UpdateNotAvailable))
        End Function

        ''' <summary>Shows the update window; there is never an update to show here.</summary>
        Public Sub ShowUpdateNeededUI(Optional isUpdateAlreadyDownloaded As Boolean = False)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub

    End Class

End Namespace

Namespace NetSparkleUpdater.Enums

    Public Enum UpdateStatus
        UpdateAvailable = 0
        UpdateNotAvailable = 1
        UserSkipped = 2
        CouldNotDetermine = 3
    End Enum

    Public Enum SecurityMode
        UseIfPossible = 0
        Strict = 1
        Unsafe = 2
    End Enum

End Namespace

Namespace NetSparkleUpdater.Interfaces

    Public Interface ISignatureVerifier
        Property SecurityMode As SecurityMode
    End Interface

    Public Interface IAssemblyAccessor
        ReadOnly Property AssemblyVersion As String
    End Interface

    Public Interface IUIFactory
    End Interface

End Namespace

Namespace NetSparkleUpdater.SignatureVerifiers

    ''' <summary>Checks DSA signatures of downloads against a public key (given, or in a file).</summary>
    Public Class DSAChecker
        Implements ISignatureVerifier

        Public Property SecurityMode As SecurityMode Implements ISignatureVerifier.SecurityMode
        Public ReadOnly Property PublicKey As String
        Public ReadOnly Property PublicKeyFile As String

        Public Sub New(mode As SecurityMode, Optional publicKey As String = Nothing, Optional publicKeyFile As String = "NetSparkle_DSA.pub")
            SecurityMode = mode
            Me.PublicKey = publicKey
            Me.PublicKeyFile = publicKeyFile
        End Sub

    End Class

End Namespace

Namespace NetSparkleUpdater.AssemblyAccessors

    ''' <summary>Reads the version of an assembly (the entry assembly when none is named).</summary>
    Public Class AssemblyReflectionAccessor
        Implements IAssemblyAccessor

        Private ReadOnly _AssemblyName As String

        Public Sub New(assemblyName As String)
            _AssemblyName = assemblyName
        End Sub

        Public ReadOnly Property AssemblyVersion As String Implements IAssemblyAccessor.AssemblyVersion
            Get
                Dim asm = If(String.IsNullOrEmpty(_AssemblyName), Reflection.Assembly.GetEntryAssembly(), Reflection.Assembly.LoadFrom(_AssemblyName))
                Return asm?.GetName().Version?.ToString()
            End Get
        End Property

    End Class

End Namespace

Namespace NetSparkleUpdater.Configurations

    ''' <summary>Where the updater keeps its state.</summary>
    Public MustInherit Class Configuration

        Public ReadOnly Property AssemblyAccessor As IAssemblyAccessor

        Protected Sub New(accessor As IAssemblyAccessor)
            AssemblyAccessor = accessor
        End Sub

    End Class

    ''' <summary>State kept under a registry key, whose path subclasses give.</summary>
    Public Class RegistryConfiguration
        Inherits Configuration

        Public Sub New(accessor As IAssemblyAccessor)
            MyBase.New(accessor)
        End Sub

        Public Overridable Function BuildRegistryPath() As String
            Return "Software\NetSparkle"
        End Function

    End Class

End Namespace

Namespace NetSparkleUpdater.UI.WPF

    ''' <summary>Makes the updater's WPF windows.</summary>
    Public Class UIFactory
        Implements IUIFactory

        Public ReadOnly Property ApplicationIcon As ImageSource
        Public Property ProcessWindowAfterInit As Action(Of Window, UIFactory)

        Public Sub New(applicationIcon As ImageSource)
            _ApplicationIcon = applicationIcon
        End Sub

    End Class

    Public NotInheritable Class IconUtilities

        Private Sub New()
        End Sub

        ''' <summary>The icon as a WPF image.</summary>
        Public Shared Function ToImageSource(icon As System.Drawing.Icon) As ImageSource
            If icon Is Nothing Then Return Nothing
            Return Interop.Imaging.CreateBitmapSourceFromHIcon(icon.Handle, Int32Rect.Empty, Imaging.BitmapSizeOptions.FromEmptyOptions())
        End Function

    End Class

End Namespace
