' Stand-in for the host program's geometry API (CamBam.Geom): only what the plug-in calls.
Namespace CamBam.Geom

    Public Structure Point2F
        Public X, Y As Double
    End Structure

    Public Structure Point3F
        Public X, Y, Z As Double

        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x
            Me.Y = y
            Me.Z = z
        End Sub
    End Structure

End Namespace
