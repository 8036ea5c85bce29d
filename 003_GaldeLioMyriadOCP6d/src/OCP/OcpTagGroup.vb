' Models a tree of tags, where groups hold titled lists of nested groups or name/tag items, told
' apart by IsGroup.
Namespace OCP
Public Class OcpTagGroupBase
    ''' <summary>
    ''' Defaults to False, so only the group constructor marks an entry as a group.
    ''' </summary>
    Public IsGroup As Boolean
End Class
Public Class OcpTagGroupItem
    Inherits OcpTagGroupBase

    Public Name As String
    Public Tag As String
    Public Sub New(name As String, tag As String)
        Me.Name = name
        Me.Tag = tag
    End Sub
End Class
Public Class OcpTagGroup
    Inherits OcpTagGroupBase

    Public Title As String
    Public Items As New List(Of OcpTagGroupBase)


    Public Sub New(title As String)
        Me.Title = title
        Me.IsGroup = True
    End Sub

    Public IsExpanded As Boolean


End Class
End Namespace
