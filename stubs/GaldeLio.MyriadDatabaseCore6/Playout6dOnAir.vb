' Stand-in for the maker's GaldeLio.MyriadDatabaseCore6 library, which no registry serves: the
' on-air control modes and lock levels that part 001's playout settings carry. Plain data.
Namespace GaldeLio.MyriadDatabaseCore6

    Partial Public Class OnAirControl

        <Flags>
        Public Enum ControlModeEnum
            None = 0
            Desktop = 1
            Web = 2
            Unmanaged = 4
            DisabledAutomation = 8
            Disable = 16
            Local = 32
            PersonalControl = 64
        End Enum

        <Flags>
        Public Enum LockLevelEnum
            None = 0
            Low = 1
            High = 2
        End Enum

    End Class

End Namespace

Namespace GaldeLio.MyriadDatabaseCore6

    ''' <summary>
    ''' A station's on-air control: which location holds it. No database is reached here, so a
    ''' request is granted at once to the location that asks, and a release gives it up.
    ''' </summary>
    Partial Public Class OnAirControl

        Public Enum RequestReasonEnum
            Unknown = 0
            LocalInitiated = 1
            Remote = 2
            Manual = 3
            WebController = 4
            Silent = 5
        End Enum

        Public Enum ReleaseReasonEnum
            Unknown = 0
            ClosingStation = 1
            User = 2
            Manual = 3
            WebController = 4
            Forced = 5
            ConnectionReleased = 6
            Silent = 7
        End Enum

        Public Property LocationId As Integer
        Public Property ControlMode As ControlModeEnum
        Public Property LockLevel As LockLevelEnum
        Public Property IsSendingInformationUpdatesEnabled As Boolean
        Public Property DatabaseNotificationsEnabled As Boolean
        Public Property IsController As Boolean
        Public Property IsControlRequested As Boolean

        Public Sub ReadCurrentController(silentMode As Boolean)
        End Sub

        Public Sub RequestDatabaseNotifications()
            DatabaseNotificationsEnabled = True
        End Sub

        Public Function RequestOnAirControl(reason As RequestReasonEnum, silentMode As Boolean) As Boolean
            IsControlRequested = True
            IsController = True
            Status = StatusEnum.Controller
            Return True
        End Function

        Public Function ReleaseOnAirControl(reason As ReleaseReasonEnum, silentMode As Boolean) As Boolean
            IsControlRequested = False
            IsController = False
            Status = StatusEnum.NotController
            Return True
        End Function

    End Class


End Namespace

Namespace GaldeLio.MyriadDatabaseCore6.IQae


    Public Enum ChangeModeReasonEnum
        Unknown = 0
        User = 1
        AutoRestart = 2
        ClosingStation = 3
        Automatic = 4
        Api = 5
        Manual = 6
        OperatorShortcut = 7
    End Enum

    ''' <summary>How an automation engine's mode is to change.</summary>
    Public Class ChangeModeParams
        Public Property StartSequence As LogItemSequence
        Public Property NewMode As DbCoreShared.QaeModeEnum
        Public Property Reason As ChangeModeReasonEnum
        Public Property PromptStartAfterCurrent As Boolean
        Public Property ForceTakeOnAirControl As Boolean
        Public Property SilentMode As Boolean
        ''' <summary>The player whose item the new mode starts after (0: none).</summary>
        Public Property StartAfterItemInPlayer As Integer
    End Class

End Namespace
