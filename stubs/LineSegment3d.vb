' Stand-in for the CAD program's geometry lines (namespace Teigha.Geometry): the bounded line
' segment with its on-test, and the unbounded line as a type.
Namespace Teigha.Geometry

    Public Class Line3d
    End Class

    Public Class LineSegment3d
        Public ReadOnly Property StartPoint As Point3d
        Public ReadOnly Property EndPoint As Point3d

        Public Sub New(startPoint As Point3d, endPoint As Point3d)
            Me.StartPoint = startPoint : Me.EndPoint = endPoint
        End Sub

        ''' <summary>True when the point lies on the segment within the global point tolerance.</summary>
        Public Function IsOn(point As Point3d) As Boolean
            Return DatabaseServices.Curve.SegmentFoot(StartPoint, EndPoint, point).IsEqualTo(point)
        End Function
    End Class

End Namespace
