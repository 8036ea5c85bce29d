Imports Newtonsoft.Json.Linq

Namespace LDRS

    Partial Public Class LDRSNewsStory

        ''' <summary>
        ''' The story's associations (images, audio) read from the raw "associations" JSON: an
        ''' object of named associations or an array of them. Empty when there are none.
        ''' </summary>
        Public ReadOnly Property Associations As List(Of LDRSAssociation)
            Get
                Dim list As New List(Of LDRSAssociation)
                Dim token = TryCast(_associationsRaw, JToken)
                If token Is Nothing Then Return list
                Dim items As IEnumerable(Of JToken) = If(token.Type = JTokenType.Object,
                                                          DirectCast(token, JObject).Properties().Select(Function(p) p.Value),
                                                          If(token.Type = JTokenType.Array, token.Children(), Enumerable.Empty(Of JToken)()))
                For Each item In items
                    If item.Type <> JTokenType.Object Then Continue For
                    Dim association = item.ToObject(Of LDRSAssociation)()
                    If association.Renditions Is Nothing Then association.Renditions = New List(Of NinJSRendition)
                    list.Add(association)
                Next
                Return list
            End Get
        End Property

    End Class

End Namespace
