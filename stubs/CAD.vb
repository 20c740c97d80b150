' Stand-in for the host program's drawing API (CamBam.CAD): only what the plug-in calls.
Imports CamBam.Geom
Imports CamBam.UI

Namespace CamBam.CAD

    ' Anything that a layer of the drawing holds.
    Public MustInherit Class Entity
    End Class

    Public Class PolylineItem
        Public Point As Point3F
    End Class

    Public Class Polyline
        Inherits Entity
        Public Closed As Boolean
        Public ReadOnly Points As New List(Of PolylineItem)

        Public Sub Add(x As Double, y As Double, z As Double)
            Points.Add(New PolylineItem With {.Point = New Point3F(x, y, z)})
        End Sub

        ' The view draws straight from Points, so there is nothing to recompute.
        Public Sub Update()
        End Sub
    End Class

    Public Class PointCollection
        Inherits List(Of Point3F)

        Public Overloads Sub Add(x As Double, y As Double)
            MyBase.Add(New Point3F(x, y, 0))
        End Sub
    End Class

    Public Class PointList
        Inherits Entity
        Public ReadOnly Points As New PointCollection

        Public Sub Add(x As Double, y As Double, z As Double)
            Points.Add(New Point3F(x, y, z))
        End Sub

        Public Sub Update()
        End Sub
    End Class

    Public Class Layer
        Public ReadOnly Entities As New List(Of Entity)
    End Class

    Public Class CADFile
        Public ReadOnly ActiveLayer As New Layer

        Public Sub Add(entity As Entity)
            ActiveLayer.Entities.Add(entity)
        End Sub

        Public Sub RemovePrimitive(entity As Entity)
            ActiveLayer.Entities.Remove(entity)
        End Sub
    End Class

    ' Asks the view for one point: a left click gives it (OnReturnOK), Escape gives it up (OnReturnCancel).
    Public Class PointSelectEditMode
        Public DefaultValue As Object
        Public Prompt As String
        Public Property ReturnValue As Point3F
        Public Event OnReturnOK As EventHandler
        Public Event OnReturnCancel As EventHandler

        Public Sub New(view As DrawingView)
        End Sub

        Friend Sub ReturnOK(point As Point3F)
            ReturnValue = point
            RaiseEvent OnReturnOK(Me, EventArgs.Empty)
        End Sub

        Friend Sub ReturnCancel()
            RaiseEvent OnReturnCancel(Me, EventArgs.Empty)
        End Sub
    End Class

End Namespace
