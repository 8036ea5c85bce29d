' Adds to the partial RemoteEditEngine class a nested enumeration with two connection modes,
' RemoteLogEditor and OnAirStudioRemote.
Imports System.ComponentModel

Partial Public Class RemoteEditEngine

    Implements INotifyPropertyChanged

#Region "NESTED ENUMERATORS"

    Public Enum SanitiseLogItemConnModeEnum
        RemoteLogEditor
        OnAirStudioRemote
    End Enum

#End Region

End Class
