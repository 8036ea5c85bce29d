' Stand-in for the maker's GaldeLio.Common6 library (not served by any registry): its theme helper
' for the Telerik controls. Telerik's themes are not here, so setting a theme only records it.
Imports System.Collections.ObjectModel
Imports System.Windows

Namespace GaldeLio.Common6.UI

    Partial Public Class TelerikMethods

        Public Enum ThemeEnum
            Light
            Dark
            ComputerSynchronised
        End Enum

        Public Shared ReadOnly Property Current As New TelerikMethods

        Public Property Theme As ThemeEnum

        Public ReadOnly Property IsDarkTheme As Boolean
            Get
                Return Theme = ThemeEnum.Dark
            End Get
        End Property

        Public Shared Sub SetTheme(theme As ThemeEnum, dictionaries As Collection(Of ResourceDictionary))
            Current.Theme = theme
        End Sub

    End Class

End Namespace
