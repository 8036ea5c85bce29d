' Stand-in for the maker's GaldeLio.MyriadRemote6.Core library (not served by any registry): the
' result and parameter types the remote edit hub's contracts carry (time zone, MFA settings). Plain
' data.
Imports GaldeLio.Common6

Namespace GaldeLio.MyriadRemote6.Core

    Partial Public Interface IConnectionSr

        ''' <summary>The server's time zone and its offset from UTC now.</summary>
        Class TimeZoneResult
            Public Property TimeZoneInfo As TimeZoneInfo
            Public Property CurrentUtcOffset As TimeSpan
        End Class

    End Interface

    Partial Public Interface ISecuritySr

        ''' <summary>A directory's multi-factor authentication settings, or why they could not be read.</summary>
        Class MFASettingsResult
            Inherits ResultBase

            Public Sub New()
                Success = True
            End Sub

            Public Sub New(failMessage As String)
                Me.FailMessage = failMessage
            End Sub

            Public Sub New(ex As Exception)
                SetError(Nothing, ex)
            End Sub

            Public Property OTPIssuer As String = ""
            Public Property OTPLabel As String = ""
            Public Property IsMFAEnabled As Boolean
            Public Property IsMFAEnabledLocalAuth As Boolean
            Public Property IsMFAEnabledRemoteAuth As Boolean
            Public Property IsMFARequiredRemoteAuth As Boolean
        End Class

    End Interface

End Namespace
