' The part's My extension, as Visual Basic's WPF template writes it: My.Computer and My.User
' (the code reads the computer name, the file system, the network state and the Windows user).
' This library has no Application of its own, so My.Application is left out.
Namespace My

    <Global.Microsoft.VisualBasic.HideModuleName()>
    Module MyWpfExtension

        Private ReadOnly s_Computer As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.Devices.Computer)
        Private ReadOnly s_User As New ThreadSafeObjectProvider(Of Global.Microsoft.VisualBasic.ApplicationServices.User)

        Friend ReadOnly Property Computer() As Global.Microsoft.VisualBasic.Devices.Computer
            Get
                Return s_Computer.GetInstance()
            End Get
        End Property

        Friend ReadOnly Property User() As Global.Microsoft.VisualBasic.ApplicationServices.User
            Get
                Return s_User.GetInstance()
            End Get
        End Property

    End Module

    ''' <summary>One instance of T per thread, as the template's provider gives.</summary>
    Friend NotInheritable Class ThreadSafeObjectProvider(Of T As New)
        <Global.System.ThreadStatic()> Private Shared s_Value As T

        Friend Function GetInstance() As T
            If s_Value Is Nothing Then s_Value = New T
            Return s_Value
        End Function
    End Class

End Namespace
