Imports Teigha.DatabaseServices
Imports Teigha.Geometry

Namespace Global.TORTERIO.TORTERIOAcadConn

    ''' <summary>
    ''' The outline of a closed curve in plan, for inside tests that ignore Z: a circle is kept as
    ''' centre and radius, any other curve as points along it (16 per polyline segment, else 256).
    ''' </summary>
    Public Class MPolygon_TORTERIO

        Private pCircle As Circle
        Private pPoints As New List(Of Point2d)

        Public Sub New(ByVal Crv As Curve)
            pCircle = TryCast(Crv, Circle)
            If pCircle IsNot Nothing Then Return
            Dim steps As Integer = If(TypeOf Crv Is Polyline, CInt(Math.Round(Crv.EndParam - Crv.StartParam)) * 16, 256)
            For i As Integer = 0 To steps - 1
                Dim p As Point3d = Crv.GetPointAtParameter(Crv.StartParam + (Crv.EndParam - Crv.StartParam) * i / steps)
                pPoints.Add(New Point2d(p.X, p.Y))
            Next
        End Sub

        ''' <summary>True when the point lies inside the outline in plan (even-odd rule for polygons).</summary>
        Public Function isInside2D(ByVal Pnt As Point3d) As Boolean
            If pCircle IsNot Nothing Then
                Return New Point2d(Pnt.X, Pnt.Y).GetDistanceTo(New Point2d(pCircle.Center.X, pCircle.Center.Y)) < pCircle.Radius
            End If
            Dim inside As Boolean = False
            For i As Integer = 0 To pPoints.Count - 1
                Dim a As Point2d = pPoints(i), b As Point2d = pPoints((i + 1) Mod pPoints.Count)
                If (a.Y > Pnt.Y) <> (b.Y > Pnt.Y) AndAlso Pnt.X < a.X + (Pnt.Y - a.Y) * (b.X - a.X) / (b.Y - a.Y) Then inside = Not inside
            Next
            Return inside
        End Function

    End Class

End Namespace
