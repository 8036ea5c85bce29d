' Private enums, nested in Processor so that only its partial parts can use them, list the actions
' that legacy log item, log view and IC commands can name.
Imports GaldeLio.MyriadPlayoutCore6.Commands

Namespace Commands

    Partial Public Class Processor
        Inherits ProcessorBase

#Region "Legacy Commands"
#Region "Log Item Command"

        Private Enum LegacyLogItemCommandEnum
            ''' <summary>
            ''' Unknown comes first, so it has the value zero and is what an unset variable of this
            ''' type holds.
            ''' </summary>
            Unknown
            Preview
            [Delete]
            ToggleDelete
            ToggleEnding
        End Enum
#End Region
#Region "Log View Command"

        Private Enum LegacyLogViewCommandEnum
            Unknown
            Home
            NextHour
            PrevHour
            PageUp
            PageDown
            ScrollUp
            ScrollDown
        End Enum
#End Region
#Region "IC Command"

        Private Enum LegacyICCommandEnum
            Unknown
            Play
            Cue
            Load
        End Enum

#End Region
#End Region

    End Class
End Namespace
