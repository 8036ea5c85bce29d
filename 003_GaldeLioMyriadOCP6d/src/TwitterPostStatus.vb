' A status code and text, shaped for JSON.
Option Explicit On
Option Strict On

Imports Newtonsoft.Json

Public Class TwitterPostStatus
    Public Property Code As Integer
    Public Property Text As String
End Class 'TwitterPostStatus
