' Stand-in for the maker's GaldeLio.MyriadPlayoutCore6 library (not served by any registry): the
' members part 001's STATION command piece uses on the command processor base and on a station's
' BR Encoder connection. The encoder service is not reachable here, so no encoder connection is
' ever made: its proxy stays Nothing and its settings keep their defaults (control not allowed).
Namespace GaldeLio.MyriadPlayoutCore6.Commands

    Partial Public MustInherit Class ProcessorBase

        ''' <summary>The processor's class name, which its debug lines carry.</summary>
        Protected ReadOnly Property ThisClass As String
            Get
                Return Me.GetType().Name
            End Get
        End Property

    End Class

End Namespace

Namespace GaldeLio.MyriadPlayoutCore6.Connections

    ''' <summary>A BR Encoder connection's settings.</summary>
    Public Class BREncoder1ServiceSettings
        ''' <summary>Whether commands may start and stop the encoder.</summary>
        Public Property AllowEncoderControl As Boolean
    End Class

    ''' <summary>The proxy of a connected encoder: its start and stop commands.</summary>
    Public Class BREncoder1ServiceProxy
        Public Property StartEncoderCommand As Prism.Commands.DelegateCommand
        Public Property StopEncoderCommand As Prism.Commands.DelegateCommand
    End Class

    Partial Public Class BREncoder1ServiceConnection

        Public Property EncoderSettings As New BREncoder1ServiceSettings
        ''' <summary>The connected encoder's proxy; Nothing, since no encoder service is reached from here.</summary>
        Public ReadOnly Property SelectedEncoderConnectionProxy As BREncoder1ServiceProxy

    End Class

End Namespace
