Imports System.ComponentModel
Imports GaldeLio.MyriadDatabaseCore6

Namespace Sources

    ''' <summary>
    ''' NewsSource's helpers: the shutdown wait, the default audio category filter, the
    ''' captured-audio caption and the debug print.
    ''' </summary>
    Partial Public Class NewsSource

        ''' <summary>A caption a window shows (the last audio file captured).</summary>
        Public Class CaptionTarget
            Implements INotifyPropertyChanged

            Private _Text As String = ""

            Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

            Public Property Text As String
                Get
                    Return _Text
                End Get
                Set(value As String)
                    _Text = value
                    RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(NameOf(Text)))
                End Set
            End Property
        End Class

        Public ReadOnly Property CapturedAudioTarget As New CaptionTarget

        ''' <summary>Waits (up to a minute) for a check in progress to finish.</summary>
        Private Sub Shutdown()
            _CanStopEvent?.Wait(TimeSpan.FromMinutes(1))
        End Sub

        ''' <summary>True for the station attribute that is this source's default audio category.</summary>
        Private Function BelongsToCategory(attribute As StationAttribute) As Boolean
            Return attribute IsNot Nothing AndAlso
                   attribute.AttributeType = AttributeTypeInfo.AttributesTypeEnum.ItemCategory AndAlso
                   attribute.Reference = Configuration.DefaultAudioCategory
        End Function

        Private Shared Sub DebugPrint(ParamArray parts() As String)
            Debug.WriteLine(String.Join(" ", parts))
        End Sub

    End Class

End Namespace
