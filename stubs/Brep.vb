' Stand-in for the CAD program's boundary representation (namespace Teigha.BoundaryRepresentation):
' the faces, loops, edges and vertices of a planar-faced region, surface or solid (see Solids.vb),
' and where a line meets them.
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

Namespace Teigha.BoundaryRepresentation

    ''' <summary>The topology of a body: one face per point loop, each with one loop of edges.</summary>
    Public Class Brep
        Implements IDisposable
        Private ReadOnly mFaces As List(Of Point3d())

        Public Sub New(entity As Entity)
            Dim body As FacetedEntity = TryCast(entity, FacetedEntity)
            If body Is Nothing Then Throw New ArgumentException("eInvalidInput")
            mFaces = body.Faces.ToList()
        End Sub

        Public ReadOnly Property Faces As IEnumerable(Of Face)
            Get
                Return mFaces.Select(Function(f) New Face(New BoundaryLoop(f)))
            End Get
        End Property

        Public ReadOnly Property Edges As IEnumerable(Of Edge)
            Get
                Return mFaces.SelectMany(Function(f) New BoundaryLoop(f).Edges)
            End Get
        End Property

        ''' <summary>The faces as a planar surface outside the database.</summary>
        Public ReadOnly Property Surf As Surface
            Get
                Dim s As New Surface()
                s.mFaces.AddRange(mFaces)
                Return s
            End Get
        End Property

        ''' <summary>
        ''' Where the line meets the body: the nearest point along it on any face (its start when it
        ''' starts on one); an empty array when it misses.
        ''' </summary>
        Public Function GetLineContainment(line As Ray3d, numHitsWanted As Integer) As Hit()
            Dim dir As Vector3d = line.Direction.GetNormal()
            Dim ts As List(Of Double) = mFaces.Select(Function(f) Facets.FirstHit(f, line.StartPoint, dir)).Where(Function(t) t >= 0).OrderBy(Function(t) t).ToList()
            Return ts.Take(numHitsWanted).Select(Function(t) New Hit(line.StartPoint + dir * t)).ToArray()
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Public Class Face
        Private ReadOnly mLoop As BoundaryLoop
        Friend Sub New(boundary As BoundaryLoop)
            mLoop = boundary
        End Sub
        Public ReadOnly Property Loops As IEnumerable(Of BoundaryLoop)
            Get
                Return {mLoop}
            End Get
        End Property
    End Class

    Public Class BoundaryLoop
        Private ReadOnly mPoints As Point3d()
        Friend Sub New(points As Point3d())
            mPoints = points
        End Sub
        Public ReadOnly Property Vertices As IEnumerable(Of Vertex)
            Get
                Return mPoints.Select(Function(p) New Vertex(p))
            End Get
        End Property
        Public ReadOnly Property Edges As IEnumerable(Of Edge)
            Get
                Return mPoints.Select(Function(p) New Edge(Me))
            End Get
        End Property
    End Class

    Public Class Edge
        Private ReadOnly mLoop As BoundaryLoop
        Friend Sub New(owner As BoundaryLoop)
            mLoop = owner
        End Sub
        ''' <summary>The loops the edge bounds (here the one of its face).</summary>
        Public ReadOnly Property Loops As IEnumerable(Of BoundaryLoop)
            Get
                Return {mLoop}
            End Get
        End Property
    End Class

    Public Class Vertex
        Public ReadOnly Property Point As Point3d
        Friend Sub New(p As Point3d)
            Point = p
        End Sub
    End Class

    Public Class Hit
        Public ReadOnly Property Point As Point3d
        Friend Sub New(p As Point3d)
            Point = p
        End Sub
    End Class

End Namespace
