' Stand-in for the maker's GaldeLio.MyriadPlayoutCore6 library, which no registry serves: the
' helpers part 001's OCP6 connection calls as extensions (enum descriptions, adding to observable
' lists). Each does its plain work for real.
Imports System.Collections.ObjectModel
Imports System.Runtime.CompilerServices
Imports GaldeLio.Common6

Namespace GaldeLio.MyriadPlayoutCore6.Connections.Ocp

    Public Module OcpConnectionExtensions

        ''' <summary>The enum member's Description attribute, else its name.</summary>
        <Extension>
        Public Function EnumDescription(value As [Enum]) As String
            Return EnumFunctions.EnumDescription(value)
        End Function

        ''' <summary>Adds each item to the collection in turn.</summary>
        <Extension>
        Public Sub AddRange(Of T)(collection As ObservableCollection(Of T), items As IEnumerable(Of T))
            If items Is Nothing Then Return
            For Each item In items
                collection.Add(item)
            Next
        End Sub

    End Module

End Namespace
