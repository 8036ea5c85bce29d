' Draws a small black triangle near the right edge of the adorned element: pointing up for
' ascending sort and down for descending.
Imports System.ComponentModel
Imports System.Windows.Documents
Imports System.Windows
Imports System.Windows.Media

Public Class SortAdorner
    Inherits Adorner

    Private m_Direction As ListSortDirection

    Public Property Direction As ListSortDirection
        Get
            Return m_Direction
        End Get
        Private Set(value As ListSortDirection)
            m_Direction = value
        End Set
    End Property

    ''' <summary>
    ''' Both triangles are 7 units wide and 4 tall.
    ''' </summary>
    Private Shared ReadOnly ascGeometry As Geometry = Geometry.Parse("M 0 4 L 3.5 0 L 7 4 Z")
    Private Shared ReadOnly descGeometry As Geometry = Geometry.Parse("M 0 0 L 3.5 4 L 7 0 Z")

    Public Sub New(ByVal element As UIElement, ByVal dir As ListSortDirection)
        MyBase.New(element)
        Me.Direction = dir
    End Sub

    Protected Overrides Sub OnRender(ByVal drawingContext As System.Windows.Media.DrawingContext)
        MyBase.OnRender(drawingContext)
        ' Elements narrower than 20 get no arrow.
        If AdornedElement.RenderSize.Width < 20 Then Return
        ' Example: a 100 × 25 header gives an offset of (85, 10), so the arrow covers x 85–92 and
        ' y 10–14, vertically centred.
        Dim transform As New TranslateTransform(AdornedElement.RenderSize.Width - 15, (AdornedElement.RenderSize.Height - 5) / 2)
        drawingContext.PushTransform(transform)

        Dim geometry As Geometry = ascGeometry
        If Me.Direction = ListSortDirection.Descending Then
            geometry = descGeometry
        End If
        drawingContext.DrawGeometry(Brushes.Black, Nothing, geometry)

        ' Pop undoes PushTransform; each push needs one pop.
        drawingContext.Pop()
    End Sub

End Class
