' Stand-in for the CAD program's regions (namespace Teigha.DatabaseServices): a planar region kept
' as closed loops of points in world coordinates (one face per loop, see Solids.vb), made from
' closed curves or 3D faces; its COM object gives the centroid.
Imports Teigha.Geometry

Namespace Teigha.DatabaseServices

    ''' <summary>A planar region: one face per closed loop of points in world coordinates (the first point is not repeated).</summary>
    Partial Public Class Region
        Inherits FacetedEntity

        Public Sub New()
        End Sub

        ''' <summary>One region, outside the database, for each closed curve or 3D face of the set; one that bounds no area throws.</summary>
        Public Shared Function CreateFromCurves(curveSegments As DBObjectCollection) As DBObjectCollection
            Dim regions As New DBObjectCollection
            For Each o As DBObject In curveSegments
                Dim c As Curve = TryCast(o, Curve), f As Face = TryCast(o, Face)
                Dim pts As IEnumerable(Of Point3d)
                If f IsNot Nothing Then
                    pts = f.mVertices
                ElseIf c IsNot Nothing AndAlso c.Closed Then
                    pts = c.PathPoints()
                Else
                    Continue For
                End If
                Dim r As New Region With {.mLayer = CType(o, Entity).mLayer}
                r.mFaces.Add(Facets.Clean(pts))
                If r.mFaces(0).Length < 3 OrElse Facets.Area(r.mFaces(0)) < Facets.Tol Then Throw New ArgumentException("eInvalidInput: the loop bounds no area")
                regions.Add(r)
            Next
            Return regions
        End Function

        ''' <summary>Unite adds the other region's loops, turned to this one's side; regions in different planes throw.</summary>
        Public Sub BooleanOperation(operation As BooleanOperationType, otherRegion As Region)
            If operation <> BooleanOperationType.BoolUnite Then Throw New InvalidOperationException("eNotImplementedYet")
            Dim pl As Plane = GetPlane()
            For Each f As Point3d() In otherRegion.mFaces
                Dim n As Vector3d = Facets.Normal(f)
                If n.CrossProduct(pl.Normal).Length > 0.000001 OrElse f.Any(Function(p) Math.Abs(pl.PointOnPlane.GetVectorTo(p).DotProduct(pl.Normal)) > 0.000001) Then
                    Throw New InvalidOperationException("eNonCoplanarGeometry")
                End If
            Next
            mFaces.AddRange(otherRegion.mFaces.Select(Function(f) If(Facets.Normal(f).DotProduct(pl.Normal) < 0, f.Reverse().ToArray(), f)))
            otherRegion.mFaces.Clear()
        End Sub

        ''' <summary>The edges of its loops as lines.</summary>
        Public Overrides Sub Explode(entitySet As DBObjectCollection)
            For Each f As Point3d() In mFaces
                For i As Integer = 0 To f.Length - 1
                    entitySet.Add(New Line(f(i), f((i + 1) Mod f.Length)) With {.mLayer = mLayer, .mColor = mColor})
                Next
            Next
        End Sub

        ''' <summary>Where a ray crosses the region (the first point of each face it meets).</summary>
        Public Sub IntersectWith(entityPointer As Entity, intersectType As Intersect, points As Point3dCollection, thisGraphicSystemMarker As IntPtr, otherGraphicSystemMarker As IntPtr)
            Dim r As Ray = TryCast(entityPointer, Ray)
            If r Is Nothing Then Return
            For Each f As Point3d() In mFaces
                Dim t As Double = Facets.FirstHit(f, r.BasePoint, r.UnitDir)
                If t >= 0 Then points.Add(r.BasePoint + r.UnitDir * t)
            Next
        End Sub

        ''' <summary>The region's COM object, read by late binding.</summary>
        Public ReadOnly Property AcadObject As Object
            Get
                Return New AcadRegion(Me)
            End Get
        End Property

        ''' <summary>The COM side of a region: Centroid as X, Y, Z.</summary>
        Public Class AcadRegion
            Private ReadOnly mRegion As Region

            Friend Sub New(region As Region)
                mRegion = region
            End Sub

            ''' <summary>The area-weighted centre of the first loop: a fan of triangles from the first point, each weighted along the loop's normal.</summary>
            Public ReadOnly Property Centroid As Double()
                Get
                    Dim p As IList(Of Point3d) = mRegion.mFaces(0)
                    Dim crosses As New List(Of Vector3d)
                    Dim normal As New Vector3d(0, 0, 0)
                    For i As Integer = 1 To p.Count - 2
                        crosses.Add(p(0).GetVectorTo(p(i)).CrossProduct(p(0).GetVectorTo(p(i + 1))))
                        normal = normal + crosses(i - 1)
                    Next
                    Dim sumWeights As Double = 0, sum As New Vector3d(0, 0, 0)
                    For i As Integer = 1 To p.Count - 2
                        Dim w As Double = crosses(i - 1).DotProduct(normal)
                        sumWeights += w
                        sum = sum + (p(0).GetAsVector() + p(i).GetAsVector() + p(i + 1).GetAsVector()) * (w / 3)
                    Next
                    sum = sum / sumWeights
                    Return {sum.X, sum.Y, sum.Z}
                End Get
            End Property
        End Class
    End Class

End Namespace
