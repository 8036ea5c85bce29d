' Stand-in for the maker's GaldeLio.Common6 library (not served by any registry): the shared
' check of a result, doing its plain work for real.
Namespace GaldeLio.Common6

    Partial Public Class CommonMethods

        ''' <summary>True for a result that is there and succeeded.</summary>
        Public Shared Function IsSuccess(result As ResultBase) As Boolean
            Return result IsNot Nothing AndAlso result.Success
        End Function

    End Class

End Namespace
