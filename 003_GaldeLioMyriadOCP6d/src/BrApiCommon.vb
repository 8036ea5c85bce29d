' Shared helpers for calls to the server's API: a base address built from
' BroadcastDotRadio.ApiServerBaseUrl, the JSON shape of a success or error reply, and an async
' check that turns a failed reply into an exception. The check looks at the HTTP status first,
' then at the success field in the JSON body.
Imports System.Net.Http
Imports Newtonsoft.Json

Public Module BrApiCommon

    Public ReadOnly Property BaseUrl() As String
        Get
            ' Built anew on each read, so a change to ApiServerBaseUrl is picked up by the next
            ' call.
            Return $"{BroadcastDotRadio.ApiServerBaseUrl}/api"
        End Get
    End Property

    Public Class BRApiResponse
        <JsonProperty("success")>
        Public Success As Boolean

        <JsonProperty("error")>
        Public ErrorMessage As String
    End Class

    ''' <summary>
    ''' Makes sure an API respnse is successful.  If it's not successful, raises an OCP Exception with the server-given
    ''' explanation for the error.
    ''' </summary>
    Public Async Function ThrowOnApiErrorAsync(ByVal response As HttpResponseMessage) As Task
        ' A Nothing response skips both checks and returns with no error. A non-success status
        ' throws before the body is parsed, with a message made of the numeric code and reason,
        ' e.g. 404 Not Found.
        If Not response Is Nothing AndAlso Not response.IsSuccessStatusCode Then
            Dim responseContent As String = Await response.Content.ReadAsStringAsync
            Throw New OCPException($"{CInt(response.StatusCode)} {response.ReasonPhrase}", response.ReasonPhrase, responseContent, 0)
        End If

        Dim apiErrorText As String = Nothing
        Try
            If Not response Is Nothing Then
                Dim json As String = Await response.Content.ReadAsStringAsync
                If Not String.IsNullOrWhiteSpace(json) Then
                    ' Here the status was a success, yet the body can still report failure through
                    ' its success field.
                    Dim apiResonse As BRApiResponse = JsonConvert.DeserializeObject(Of BRApiResponse)(json)
                    If Not apiResonse Is Nothing Then
                        If Not apiResonse.Success Then apiErrorText = String.Format(My.Resources.GeneralResources.UpdateFailedValueErrorText, apiResonse.ErrorMessage)
                    End If
                End If
            End If
        Catch ex As Exception
            ' A body that isn't valid JSON is only logged, and the method then returns normally.
            ___BRDebug.Append2(DebugMode.Errors, $"Error parsing response from {response.RequestMessage.RequestUri}:")
            ___BRDebug.AppendException2(ex)
        End Try
        ' Thrown outside the Try so that the catch, which handles parse failures, cannot swallow
        ' it.
        If apiErrorText IsNot Nothing Then Throw New Exception(apiErrorText)
    End Function
    
End Module
