' Stand-in for the maker's GaldeLio.MyriadCore6 library (not served by any registry): the split group
' ranges and the login-with-code answer that part 005's hub core carries. Plain data.
Imports GaldeLio.Common6

Namespace GaldeLio.MyriadCore6.Splits

    ''' <summary>A range of split group numbers and its name.</summary>
    Public Class SplitGroupRange
        Public Property StartGroup As Integer
        Public Property EndGroup As Integer
        Public Property Name As String = ""
    End Class

End Namespace

Namespace GaldeLio.MyriadCore6.Connections.RES

    Partial Public Interface IConnectionBase

        ''' <summary>A login's answer when a one-time code may be asked for.</summary>
        Class LoginWithOTPCodeResult
            Inherits BooleanResult
        End Class

    End Interface

End Namespace

Namespace GaldeLio.MyriadCore6.Connections.RES

    Partial Public Interface IConnectionBase

        Partial Class LoginWithOTPCodeResult
            ''' <summary>The key a client reconnects with after this login.</summary>
            Public Property ReconnectKey As String = ""
        End Class

    End Interface

End Namespace

Namespace GaldeLio.MyriadCore6.CoreClasses

    ''' <summary>The kinds of remote edit program a version belongs to.</summary>
    Public NotInheritable Class RemoteApplicationVersion
        Public Enum ApplicationTypeEnum
            Unknown = 0
            Server = 1
            Client = 2
        End Enum
    End Class

    Partial Public Class ApplicationVersion
        Public Property ApplicationType As RemoteApplicationVersion.ApplicationTypeEnum
        Public Property IsCloudBased As Boolean
    End Class

End Namespace

Namespace GaldeLio.MyriadCore6.ServiceMessaging

    Partial Public Class TopicStructure

        ''' <summary>A topic narrowed to one item of its kind (such as a station id).</summary>
        Public Property SubTopic As String = ""

        Public Sub New(topic As TopicEnum, subTopic As String)
            Me.Topic = topic
            Me.SubTopic = If(subTopic, "")
        End Sub

    End Class

End Namespace

Namespace GaldeLio.MyriadCore6.CoreClasses

    ''' <summary>A caption and the reference it stands for.</summary>
    Public Class HeaderWithReference
        Public Property Header As String = ""
        Public Property Reference As Integer
    End Class

End Namespace

Namespace GaldeLio.MyriadCore6.Splits

    ''' <summary>A split group: its number and name.</summary>
    Public Class SplitGroup
        Public Property GroupNumber As Integer
        Public Property Name As String = ""
    End Class

End Namespace

Namespace GaldeLio.MyriadCore6

    ''' <summary>
    ''' What a log read fills in besides the items, under the name part 005's Log API gives it
    ''' (MyriadCore6.LogItemAdditionalInfoEnum), with the database library's values; kept in a module so
    ''' that the parts' unqualified name stays the database library's.
    ''' </summary>
    <Microsoft.VisualBasic.HideModuleName>
    Public Module CoreLogReads
        Public Enum LogItemAdditionalInfoEnum
            None = 0
            AllInfoRequested = -1
        End Enum
    End Module

End Namespace
