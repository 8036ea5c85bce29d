' Stand-in for the maker's GaldeLio.Localisation library, which no registry serves: part 006's
' ManagementServiceSettingsWindow.xaml takes its title from GeneralResources in the namespace
' My.Resources of this assembly (not GaldeLio.Localisation.My.Resources, where the other texts are).
' The value is the plain words of the name, as for every resource string.

Namespace Global.My.Resources

    Public NotInheritable Class GeneralResources

        Private Sub New()
        End Sub

        Public Shared ReadOnly Property ManagementServiceSettingsWindowTitle As String
            Get
                Return "Management service settings window title"
            End Get
        End Property

    End Class

End Namespace
