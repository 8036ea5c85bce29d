' Stand-in for the maker's GaldeLio.Common6 library (not served by any registry): window helpers.
' WindowWatcher keeps a window's usage events in memory (the metrics hosts are not reachable);
' the dark background comes with Telerik's themes, which are not here; the profile picker takes
' the profile it is offered.
Imports System.Windows

Namespace GaldeLio.Common6.UI

    Partial Public Class WindowWatcher

        Public ReadOnly Property Window As Window
        Public ReadOnly Property TrackedEvents As New List(Of String)

        Public Sub New(window As Window, Optional trackWindowSize As Boolean = True)
            _Window = window
        End Sub

        Public Sub TrackEvent(eventName As String)
            SyncLock TrackedEvents
                TrackedEvents.Add(eventName)
            End SyncLock
        End Sub

    End Class

    Partial Public Class BackgroundColourManager

        Public Shared Sub HookWindowForBackground(window As Window)
        End Sub

    End Class

    Partial Public Class SelectProfileWindow

        ''' <summary>The picked profile's name, also left in <paramref name="param"/>; "" when none was offered.</summary>
        Public Shared Function Show(locationTypes As ProfileDescription.LocationTypeFlags, owner As Window, param As SelectProfileParams) As String
            Return If(param?.SelectedProfileName, "")
        End Function

    End Class

End Namespace
