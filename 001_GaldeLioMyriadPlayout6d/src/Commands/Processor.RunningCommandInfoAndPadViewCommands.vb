' Adds to the partial Processor class a plain holder for a running command and an override of the
' pad view command handler. RunningCommandInfo keeps a command's caption, text, media item and
' origin, plus the executioner running it and its UTC start and end times. It has no logic of its
' own, and only code in the same assembly can set the media item, executioner and times. The
' handler ignores its verb and parameters and always returns a Failed result.
Option Strict On
Option Explicit On

Imports GaldeLio.Common6.UI
Imports GaldeLio.Licensing6
Imports GaldeLio.MyriadCore6
Imports GaldeLio.MyriadMediaEngineCore6
Imports GaldeLio.MyriadPlayoutCore6.Commands

Namespace Commands

    Partial Public Class Processor
        Inherits GaldeLio.MyriadPlayoutCore6.Commands.ProcessorBase

        ''' <summary>
        ''' Holds the start and end DateTime together with the command and command parameters and the Executioner.
        ''' </summary>
        Public Class RunningCommandInfo
            ''' <summary>
            ''' Plain backing fields with no validation, so any value, including Nothing for the
            ''' reference types, is stored as given.
            ''' </summary>
            Private _CommandCaption As String
            Private _CommandText As String
            Private _MediaItem As MediaItem
            Private _Source As CommandSourceEnum
            Private _SourceReference As Integer

            Private _Executioner As Executioner
            ''' <summary>
            ''' The two times stay at DateTime.MinValue until they are assigned, and nothing here
            ''' checks that the end comes after the start.
            ''' </summary>
            Private _StartDateTimeUtc As DateTime
            Private _EndDateTimeUtc As DateTime

            ''' <summary>
            ''' Gets/sets the name of the Playout Pad command to execute.
            ''' </summary>
            Public Property CommandCaption As String
                Get
                    Return _CommandCaption
                End Get
                Set(value As String)
                    _CommandCaption = value
                End Set
            End Property

            ''' <summary>
            ''' Gets/sets the text of the command to execute.
            ''' </summary>
            Public Property CommandText As String
                Get
                    Return _CommandText
                End Get
                Set(value As String)
                    _CommandText = value
                End Set
            End Property

            ''' <summary>
            ''' Gets/sets the MediaItem assigned to this event instance.
            ''' </summary>
            Friend Property MediaItem As MediaItem
                Get
                    Return _MediaItem
                End Get
                Set(value As MediaItem)
                    _MediaItem = value
                End Set
            End Property

            ''' <summary>
            ''' Source defaults to the enum's zero member and SourceReference to 0 until a caller
            ''' sets them.
            ''' </summary>
            Public Property Source As CommandSourceEnum
                Get
                    Return _Source
                End Get
                Set(value As CommandSourceEnum)
                    _Source = value
                End Set
            End Property

            Public Property SourceReference As Integer
                Get
                    Return _SourceReference
                End Get
                Set(value As Integer)
                    _SourceReference = value
                End Set
            End Property


            ''' <summary>
            ''' Friend keeps the executioner, media item and timestamps settable only inside this
            ''' assembly, while caption, text and source stay public.
            ''' </summary>
            Friend Property Executioner As Executioner
                Get
                    Return _Executioner
                End Get
                Set(value As Executioner)
                    _Executioner = value
                End Set
            End Property

            Friend Property StartDateTimeUtc As DateTime
                Get
                    Return _StartDateTimeUtc
                End Get
                Set(value As DateTime)
                    _StartDateTimeUtc = value
                End Set
            End Property

            Friend Property EndDateTimeUtc As DateTime
                Get
                    Return _EndDateTimeUtc
                End Get
                Set(value As DateTime)
                    _EndDateTimeUtc = value
                End Set
            End Property
        End Class

        ''' <summary>
        ''' Ignores objectVerb and parametersArray and refuses every pad view command.
        ''' </summary>
        Public Overrides Async Function HandlePadViewCommandAsync(objectVerb As String, parametersArray As String()) As Task(Of PerformResult)

            ' The enter and exit trace calls form a pair under the Commands debug mode, and the
            ' exit call records the refusal reason.
            ___BRDebug.EnterMethod2(DebugMode.Commands, "", "HandlePadViewCommandAsync", "D:\Developer\Repos\MyriadPlayout6\Shared\MyriadPlayoutEngineShared6\Commands\PadViewCommands.vb", 138)

            ' Gives the Async function an Await so it compiles without the warning for an Async
            ' method that has none; the awaited task is already complete, so the method still runs
            ' synchronously.
            Await Task.CompletedTask

            ___BRDebug.ExitMethod2(DebugMode.Commands, "failed, not supported in this edition of Myriad", "HandlePadViewCommandAsync", "D:\Developer\Repos\MyriadPlayout6\Shared\MyriadPlayoutEngineShared6\Commands\PadViewCommands.vb", 142)
            ' The Failed result carries the resource text saying the command is not supported in
            ' this edition.
            Return New PerformResult(PerformResult.ResultEnum.Failed, My.Resources.CommandResources.NotSupportedInThisEditionMyriadText)
        End Function
    End Class

End Namespace
