' Stand-in for the maker's GaldeLio.Common6 library (not served by any registry): a value result made
' from another result's outcome (its success, failure text and exception; no value), as part 005's
' station pieces hand a failed read on.
Namespace GaldeLio.Common6

    Partial Public Class ObjectResult(Of T)
        Public Sub New(fromResult As ResultBase)
            If fromResult Is Nothing Then
                SetError("No result", Nothing)
            Else
                Success = fromResult.Success
                ErrorMessage = fromResult.ErrorMessage
                Exception = fromResult.Exception
            End If
        End Sub
    End Class

End Namespace
