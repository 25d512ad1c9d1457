' Stand-in for the CAD program's regions (namespace Teigha.DatabaseServices): a planar region kept
' as one closed loop of points in world coordinates, made from closed curves; its COM object
' gives the centroid.
Imports Teigha.Geometry

Namespace Teigha.DatabaseServices

    ''' <summary>A planar region: one closed loop of points in world coordinates (the first point is not repeated).</summary>
    Partial Public Class Region
        Inherits Entity
        Friend mLoop As New List(Of Point3d)

        Public Sub New()
        End Sub

        ''' <summary>One region, outside the database, for each closed curve of the set.</summary>
        Public Shared Function CreateFromCurves(curveSegments As DBObjectCollection) As DBObjectCollection
            Dim regions As New DBObjectCollection
            For Each o As DBObject In curveSegments
                Dim c As Curve = TryCast(o, Curve)
                If c Is Nothing OrElse Not c.Closed Then Continue For
                Dim r As New Region With {.mLoop = c.PathPoints()}
                r.mLoop.RemoveAt(r.mLoop.Count - 1)
                regions.Add(r)
            Next
            Return regions
        End Function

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

            ''' <summary>The area-weighted centre: a fan of triangles from the first point, each weighted along the loop's normal.</summary>
            Public ReadOnly Property Centroid As Double()
                Get
                    Dim p As List(Of Point3d) = mRegion.mLoop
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
