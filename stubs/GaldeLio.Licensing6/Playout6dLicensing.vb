' Stand-in for the maker's GaldeLio.Licensing6 library (licence client), which no registry serves:
' the rest of what part 001 (the playout engine daemon) calls. No licence is ever granted here, so
' none of these events is ever raised; the names and shapes are what the daemon's handlers take.
Namespace GaldeLio.Licensing6

    ''' <summary>The licence provider that re-authenticates in the background.</summary>
    Public Class AuthenticatedLicenseProvider
    End Class

    Public Class BackgroundReauthenticationFailedEventArgs
        Inherits EventArgs
    End Class

    Partial Public Class LicenseManager

        Public Class EvaluationLicenseRunExpiredParams
            Inherits EventArgs
        End Class

        Public Class LicenseExpiryPeriodicUpdateEventArgs
            Inherits EventArgs
            Public Property LicenseType As GaldeLio.Licensing6.LicenseTypeEnum
            Public Property TimeLeft As TimeSpan
        End Class

        ''' <summary>Text the application adds to what it reports with its licence.</summary>
        Public Shared Property SharedLicenseApplicationData As String = ""

        Public Event BackgroundReauthenticationFailed(licenseProvider As AuthenticatedLicenseProvider, e As BackgroundReauthenticationFailedEventArgs)
        Public Event EvaluationLicenseRunExpired(sender As LicenseManager, e As EvaluationLicenseRunExpiredParams)
        Public Event LicenseExpiryPeriodicUpdate(sender As Object, e As LicenseExpiryPeriodicUpdateEventArgs)

        Public ReadOnly Property IsEvaluationLicense As Boolean
            Get
                Return LicenseType = LicenseTypeEnum.EvaluationLicense
            End Get
        End Property

        Public ReadOnly Property EvaluationDaysDescription As String = ""
        Public ReadOnly Property LicenseName As String = ""
        Public ReadOnly Property PSQUID As String = ""
        Public ReadOnly Property FeaturesCode As String = ""

        ''' <summary>Background re-authentication needs a licence; with none granted there is nothing to renew.</summary>
        Public Sub StartBackgroundAuthentication()
        End Sub

        Public Function ShutdownLicensingAsync() As Task
            Return Task.CompletedTask
        End Function

    End Class

End Namespace
