' Stand-in for the maker's GaldeLio.Licensing6 library (licence client), which no registry serves:
' what part 006 (the settings program) calls. The licence server cannot be reached here and no
' licence is ever granted: GetValidLicenseAsync always answers False and the licence type stays
' NoLicense. The features handler is still asked for its texts, as the real client asks it.
Imports System.Windows

Namespace GaldeLio.Licensing6

    ''' <summary>The kind of licence, as the features handler sees it.</summary>
    Public Enum LicenseTypeEnum
        NoLicense = 0
        EvaluationLicense = 1
        FullLicense = 2
        Expired = 3
        SiteLicense = 4
    End Enum

    ''' <summary>Asks the program for the texts of a licence's feature code.</summary>
    Partial Public Class RequestFeaturesEventArgs
        Inherits EventArgs

        Public Property FeaturesCode As String
        Public Property LicenseType As LicenseTypeEnum
        Public Property LicenseTypeInfo As String = ""
        Public Property Features As String = ""
    End Class

    Public Class LicenseInstalledEventArgs
        Inherits EventArgs
    End Class

    Public Delegate Sub RequestFeaturesHandler(sender As Object, e As RequestFeaturesEventArgs)

    ''' <summary>Which program a licence is for.</summary>
    Public Class LicensedAppDetails
        Public Property AppProductId As Integer
        Public Property ApplicationTitle As String = ""
        Public Property AppAssemblyName As String = ""
    End Class

    ''' <summary>The licence client. This stand-in always refuses.</summary>
    Partial Public Class LicenseManager

        Public Enum LicenseTypeEnum
            NoLicense = 0
            EvaluationLicense = 1
            FullLicense = 2
            Expired = 3
        End Enum

        Public Property RequestFeaturesDelegate As RequestFeaturesHandler
        Public Property SuppressSupportExpiredWarningUntilUtc As Date
        Public ReadOnly Property LicenseType As LicenseTypeEnum = LicenseTypeEnum.NoLicense
        Public ReadOnly Property LicenseTypeInfo As String = ""
        Public ReadOnly Property Features As String = ""

        Public Event LicenseInstalled(sender As Object, e As LicenseInstalledEventArgs)

        Public Sub New(licenseDetails As String, legacyProductName As String, allowEvaluation As Boolean, allowOnline As Boolean)
        End Sub

        ''' <summary>Always False: no licence is granted here. The features handler gets the no-licence texts.</summary>
        Public Function GetValidLicenseAsync(productId As Integer, assemblyName As String, silentMode As Boolean, showUi As Boolean) As Task(Of Boolean)
            Dim e As New RequestFeaturesEventArgs With {.FeaturesCode = "", .LicenseType = GaldeLio.Licensing6.LicenseTypeEnum.NoLicense}
            RequestFeaturesDelegate?.Invoke(Me, e)
            _LicenseTypeInfo = e.LicenseTypeInfo
            _Features = e.Features
            Return Task.FromResult(False)
        End Function

    End Class

    ''' <summary>Shows the licence state of a program.</summary>
    Public Class LicenseDetailsWindow
        Inherits Window

        Public ReadOnly Property LicenseManager As LicenseManager
        Public ReadOnly Property AppDetails As LicensedAppDetails

        Public Sub New(licenseManager As LicenseManager, appDetails As LicensedAppDetails)
            _LicenseManager = licenseManager
            _AppDetails = appDetails
            Title = appDetails?.ApplicationTitle
            Content = licenseManager?.Features
        End Sub

    End Class

End Namespace
