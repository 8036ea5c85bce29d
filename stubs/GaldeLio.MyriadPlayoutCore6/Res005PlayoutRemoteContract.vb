' Stand-in for the maker's GaldeLio.MyriadPlayoutCore6 library (not served by any registry): the
' playout manager contract members that part 005's remote playout pieces (PlayoutRemote .ReadLocations, .QuickPlayAndActiveLoop, .SplitsManager)
' implement and part 001's hub PlayoutManager implements too: the locations read, and the split
' registrations and notices of the hub-side split manager contract (ISplitManager under the
' remote-edit namespace, which those pieces name; the playout library's split manager of the same
' name is Splits.ISplitManager). The registration both name is declared once, on a base both inherit.
' Declarations only.
Imports GaldeLio.Common6
Imports GaldeLio.MyriadDatabaseCore6

Namespace GaldeLio.MyriadPlayoutCore6.Splits

    ''' <summary>The registration a hub client sends to a split manager, named by both split manager contracts.</summary>
    Public Interface ISplitsRegistration

        ''' <summary>What a hub client sends when it registers as split controller or split player.</summary>
        Class SplitsRegisterInformation
            Public Property ExternalReference As String
            Public Property CurrentStatus As SplitStatus
        End Class

    End Interface

    Partial Public Interface ISplitManager
        Inherits ISplitsRegistration
    End Interface

End Namespace

Namespace GaldeLio.MyriadPlayoutCore6.Connections.RES

    ''' <summary>What a playout's manager hub offers split controllers and split players.</summary>
    Public Interface ISplitManager
        Inherits Splits.ISplitsRegistration
        Function SplitsRegisterAsController(info As SplitsRegisterInformation) As Task(Of BooleanResult)
        Function SplitsUnRegisterAsController() As Task(Of BooleanResult)
        Function SplitsRegisterAsSlave(info As SplitsRegisterInformation) As Task(Of BooleanResult)
        Function SplitsUnRegisterAsSlave() As Task(Of BooleanResult)
        Function SplitsSplitGroupNotification(e As Splits.SplitGroupNotificationEventArgs) As Task(Of BooleanResult)
        Function SplitsSplitBreakNotification(e As SplitBreakNotificationEventArgs) As Task(Of BooleanResult)
    End Interface

End Namespace

Namespace GaldeLio.MyriadPlayoutCore6.Connections.SignalR

    Partial Public Interface IPlayoutManager
        Inherits RES.ISplitManager
        Function ReadPlayoutLocations() As Task(Of ObjectResult(Of List(Of LocationInfo)))
        Function ReadLocations(softwareTypes As List(Of LocationInfo.SoftwareTypeEnum)) As Task(Of ObjectResult(Of List(Of LocationInfo)))
    End Interface

End Namespace
