' Stand-in for the CAD program's bodies (namespace Teigha.DatabaseServices): solids, planar
' surfaces, polyface and subdivision meshes, planar-faced like regions (Region.vb). Each keeps its faces as
' point loops in world coordinates; there is no curved-surface kernel. A union of solids keeps
' both bodies.
Imports Teigha.Geometry

Namespace Teigha.DatabaseServices

    Public Enum BooleanOperationType
        BoolUnite = 0
        BoolIntersect = 1
        BoolSubtract = 2
    End Enum

    Public Enum Intersect
        OnBothOperands = 0
        ExtendThis = 1
        ExtendArgument = 2
        ExtendBoth = 3
    End Enum

    Public Structure SubentityId
    End Structure

    Public Class SweepOptions
    End Class

    Public Structure Solid3dMassProperties
        Public ReadOnly Property Volume As Double
        Friend Sub New(volume As Double)
            Me.Volume = volume
        End Sub
    End Structure

    ''' <summary>
    ''' A body of planar faces, each a closed loop of points in world coordinates (the first point
    ''' is not repeated). Written in the drawing file as Faces="x,y,z;x,y,z;...|x,y,z;...".
    ''' </summary>
    Public MustInherit Class FacetedEntity
        Inherits Entity

        Friend mFaces As New List(Of Point3d())

        ''' <summary>The faces; each array is never changed once made.</summary>
        Friend ReadOnly Property Faces As List(Of Point3d())
            Get
                Return mFaces
            End Get
        End Property

        Public Overrides ReadOnly Property GeometricExtents As Extents3d
            Get
                Return Extents3d.Of3d(mFaces.SelectMany(Function(f) f))
            End Get
        End Property

        Public Overrides Sub TransformBy(m As Matrix3d)
            mFaces = mFaces.Select(Function(f) f.Select(Function(p) p.TransformBy(m)).ToArray()).ToList()
        End Sub

        ''' <summary>The plane of the first face.</summary>
        Public Function GetPlane() As Plane
            Return New Plane(mFaces(0)(0), Facets.Normal(mFaces(0)))
        End Function

        ''' <summary>A new body of the type with the faces, on this one's layer and colour.</summary>
        Friend Function Piece(Of T As {FacetedEntity, New})(faces As IEnumerable(Of Point3d())) As T
            Dim p As New T With {.mLayer = mLayer, .mColor = mColor}
            p.mFaces.AddRange(faces)
            Return p
        End Function

        Friend Overrides Sub Persist(io As DwgIO)
            MyBase.Persist(io)
            io.Value("Faces", mFaces)
        End Sub
    End Class

    ''' <summary>A polyhedron: its faces face outward when it was made by extrusion.</summary>
    Partial Public Class Solid3d
        Inherits FacetedEntity

        Public Sub New()
        End Sub

        ''' <summary>Becomes the body swept by the planar region or surface along the vector.</summary>
        Public Sub CreateExtrudedSolid(profile As Entity, direction As Vector3d, options As SweepOptions)
            Dim src As FacetedEntity = TryCast(profile, FacetedEntity)
            If src Is Nothing OrElse src.mFaces.Count = 0 Then Throw New ArgumentException("eInvalidInput")
            Dim faces As New List(Of Point3d())
            For Each f As Point3d() In src.mFaces
                Dim d As Double = Facets.Normal(f).DotProduct(direction)
                If Math.Abs(d) < 0.000000001 Then Throw New ArgumentException("eInvalidInput: the direction lies in the profile's plane")
                Dim loopUp As Point3d() = If(d > 0, f, f.Reverse().ToArray())
                faces.Add(loopUp.Reverse().ToArray())
                faces.Add(loopUp.Select(Function(p) p + direction).ToArray())
                For i As Integer = 0 To loopUp.Length - 1
                    Dim a As Point3d = loopUp(i), b As Point3d = loopUp((i + 1) Mod loopUp.Length)
                    faces.Add({a, b, b + direction, a + direction})
                Next
            Next
            mFaces = faces
        End Sub

        ''' <summary>Becomes a box of the sizes centred on the origin.</summary>
        Public Sub CreateBox(xLen As Double, yLen As Double, zLen As Double)
            Dim base As Point3d() = {New Point3d(-xLen / 2, -yLen / 2, -zLen / 2), New Point3d(xLen / 2, -yLen / 2, -zLen / 2), New Point3d(xLen / 2, yLen / 2, -zLen / 2), New Point3d(-xLen / 2, yLen / 2, -zLen / 2)}
            Dim r As New Region()
            r.mFaces.Add(base)
            CreateExtrudedSolid(r, New Vector3d(0, 0, zLen), New SweepOptions())
        End Sub

        ''' <summary>Unite keeps the other solid's faces beside its own (one body of several lumps) and empties the other.</summary>
        Public Sub BooleanOperation(operation As BooleanOperationType, solid As Solid3d)
            If operation <> BooleanOperationType.BoolUnite Then Throw New InvalidOperationException("eNotImplementedYet")
            mFaces.AddRange(solid.mFaces)
            solid.mFaces.Clear()
        End Sub

        Public ReadOnly Property MassProperties As Solid3dMassProperties
            Get
                Return New Solid3dMassProperties(Facets.Volume(mFaces))
            End Get
        End Property

        ''' <summary>One region per face.</summary>
        Public Overrides Sub Explode(entitySet As DBObjectCollection)
            For Each f As Point3d() In mFaces
                entitySet.Add(Piece(Of Region)({f}))
            Next
        End Sub
    End Class

    ''' <summary>A planar surface, one face per loop.</summary>
    Partial Public Class Surface
        Inherits FacetedEntity

        Public Sub New()
        End Sub

        Public Function ConvertToRegion() As Entity()
            Return {Piece(Of Region)(mFaces)}
        End Function

        ''' <summary>The distances along the ray to the faces it meets.</summary>
        Public Sub RayTest(rayBasePoint As Point3d, rayDir As Vector3d, rayRadius As Double, ByRef subEntIds As SubentityId(), ByRef parameters As DoubleCollection)
            parameters = New DoubleCollection
            parameters.AddRange(mFaces.Select(Function(f) Facets.FirstHit(f, rayBasePoint, rayDir)).Where(Function(t) t >= 0))
            subEntIds = parameters.Select(Function(t) New SubentityId()).ToArray()
        End Sub
    End Class

    ''' <summary>A mesh of faces of 3 or 4 vertices.</summary>
    Partial Public Class PolyFaceMesh
        Inherits FacetedEntity

        Public Sub New()
        End Sub

        ''' <summary>One 3D face per mesh face.</summary>
        Public Overrides Sub Explode(entitySet As DBObjectCollection)
            For Each f As Point3d() In mFaces
                entitySet.Add(New Face(f(0), f(1), f(2), f(f.Length - 1), True, True, True, True) With {.mLayer = mLayer, .mColor = mColor})
            Next
        End Sub
    End Class

    ''' <summary>A mesh of planar faces (not smoothed).</summary>
    Partial Public Class SubDMesh
        Inherits FacetedEntity

        Public Sub New()
        End Sub

        ''' <summary>A surface outside the database with the mesh's faces.</summary>
        Public Function ConvertToSurface(bConvertAsSmooth As Boolean, optimize As Boolean) As Surface
            Return Piece(Of Surface)(mFaces)
        End Function
    End Class

    ''' <summary>Plane geometry of point loops, shared by the bodies, their Breps and sections.</summary>
    Friend Module Facets

        Friend Const Tol As Double = 0.0000001
        ''' <summary>How near two computed points count as one when pieces are joined.</summary>
        Friend ReadOnly JoinTol As New Tolerance(0.000001, 0.000001)

        ''' <summary>The unit normal of the loop (Newell's method): counter-clockwise seen from its tip.</summary>
        Friend Function Normal(f As IList(Of Point3d)) As Vector3d
            Dim x, y, z As Double
            For i As Integer = 0 To f.Count - 1
                Dim a As Point3d = f(i), b As Point3d = f((i + 1) Mod f.Count)
                x += (a.Y - b.Y) * (a.Z + b.Z) : y += (a.Z - b.Z) * (a.X + b.X) : z += (a.X - b.X) * (a.Y + b.Y)
            Next
            Return New Vector3d(x, y, z).GetNormal()
        End Function

        ''' <summary>The loop without repeated points and without the closing point.</summary>
        Friend Function Clean(pts As IEnumerable(Of Point3d)) As Point3d()
            Dim l As New List(Of Point3d)
            For Each p As Point3d In pts
                If l.Count = 0 OrElse Not l(l.Count - 1).IsEqualTo(p) Then l.Add(p)
            Next
            While l.Count > 1 AndAlso l(0).IsEqualTo(l(l.Count - 1))
                l.RemoveAt(l.Count - 1)
            End While
            Return l.ToArray()
        End Function

        ''' <summary>The area of the planar loop.</summary>
        Friend Function Area(f As IList(Of Point3d)) As Double
            Dim v As New Vector3d(0, 0, 0)
            For i As Integer = 0 To f.Count - 1
                v = v + f(i).GetAsVector().CrossProduct(f((i + 1) Mod f.Count).GetAsVector())
            Next
            Return v.Length / 2
        End Function

        ''' <summary>How many of the other loops hold the first point of loop i.</summary>
        Friend Function Depth(loops As List(Of Point3d()), i As Integer) As Integer
            Return Enumerable.Range(0, loops.Count).Count(Function(j) j <> i AndAlso Contains(loops(j), loops(i)(0)))
        End Function

        ''' <summary>The enclosed volume (divergence theorem over the faces); faces all turned inward count too.</summary>
        Friend Function Volume(faces As IEnumerable(Of Point3d())) As Double
            Dim v As Double = 0
            For Each f As Point3d() In faces
                For i As Integer = 1 To f.Length - 2
                    v += f(0).GetAsVector().DotProduct(f(i).GetAsVector().CrossProduct(f(i + 1).GetAsVector()))
                Next
            Next
            Return Math.Abs(v) / 6
        End Function

        ''' <summary>Whether the point lies on the face: in its plane, inside the loop or on its edge.</summary>
        Friend Function Contains(f As Point3d(), p As Point3d) As Boolean
            Dim pl As New Plane(f(0), Normal(f))
            If Math.Abs(pl.PointOnPlane.GetVectorTo(p).DotProduct(pl.Normal)) > Tol Then Return False
            Dim q As Point2d = p.Convert2d(pl)
            Dim inside As Boolean = False
            For i As Integer = 0 To f.Length - 1
                Dim a As Point2d = f(i).Convert2d(pl), b As Point2d = f((i + 1) Mod f.Length).Convert2d(pl)
                Dim ab As Vector2d = a.GetVectorTo(b), aq As Vector2d = a.GetVectorTo(q)
                Dim cross As Double = ab.X * aq.Y - ab.Y * aq.X, dot As Double = ab.X * aq.X + ab.Y * aq.Y
                If Math.Abs(cross) <= Tol * Math.Max(1, ab.Length) AndAlso dot >= -Tol AndAlso dot <= ab.X * ab.X + ab.Y * ab.Y + Tol Then Return True
                If (a.Y > q.Y) <> (b.Y > q.Y) AndAlso q.X < a.X + (q.Y - a.Y) * ab.X / ab.Y Then inside = Not inside
            Next
            Return inside
        End Function

        ''' <summary>
        ''' The distance along the ray (start, unit direction) to its first point on the face, 0 when it
        ''' starts on it; -1 when it misses. A ray in the face's plane meets it where it enters the loop.
        ''' </summary>
        Friend Function FirstHit(f As Point3d(), start As Point3d, dir As Vector3d) As Double
            If Contains(f, start) Then Return 0
            Dim n As Vector3d = Normal(f)
            Dim d As Double = n.DotProduct(dir)
            If Math.Abs(d) > Tol Then
                Dim t As Double = start.GetVectorTo(f(0)).DotProduct(n) / d
                Return If(t >= 0 AndAlso Contains(f, start + dir * t), t, -1)
            End If
            If Math.Abs(start.GetVectorTo(f(0)).DotProduct(n)) > Tol Then Return -1
            ' In the plane: the nearest crossing of the ray with an edge.
            Dim best As Double = -1
            For i As Integer = 0 To f.Length - 1
                Dim a As Point3d = f(i), e As Vector3d = a.GetVectorTo(f((i + 1) Mod f.Length))
                Dim c As Vector3d = dir.CrossProduct(e), ap As Vector3d = start.GetVectorTo(a)
                Dim ts As New List(Of Double)
                If c.Length > Tol Then
                    Dim t As Double = ap.CrossProduct(e).DotProduct(c) / c.DotProduct(c)
                    Dim u As Double = ap.CrossProduct(dir).DotProduct(c) / c.DotProduct(c)
                    If u >= -Tol AndAlso u <= 1 + Tol Then ts.Add(t)
                ElseIf ap.CrossProduct(dir).Length <= Tol Then
                    ts.Add(ap.DotProduct(dir)) : ts.Add((ap + e).DotProduct(dir))
                End If
                For Each t As Double In ts
                    If t >= 0 AndAlso (best < 0 OrElse t < best) Then best = t
                Next
            Next
            Return best
        End Function

    End Module

End Namespace
