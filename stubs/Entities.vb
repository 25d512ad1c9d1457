' Stand-in for the CAD program's entities (namespace Teigha.DatabaseServices): the entity base with
' layer, colour and linetype, curves, lines, lightweight polylines, circles and points, with real geometry.
Imports Teigha.Colors
Imports Teigha.Geometry

Namespace Teigha.DatabaseServices

    Public Enum LineWeight
        ByLineWeightDefault = -3
        ByBlock = -2
        ByLayer = -1
        LineWeight000 = 0
        LineWeight013 = 13
        LineWeight025 = 25
        LineWeight050 = 50
        LineWeight100 = 100
    End Enum

    ''' <summary>The working database: where a layer name set on an entity outside any database is looked up.</summary>
    Public NotInheritable Class HostApplicationServices
        Public Shared Property WorkingDatabase As Database
    End Class

    Public Structure Extents3d
        Private mMin, mMax As Point3d
        Public Sub New(min As Point3d, max As Point3d)
            mMin = min : mMax = max
        End Sub
        Public ReadOnly Property MinPoint As Point3d
            Get
                Return mMin
            End Get
        End Property
        Public ReadOnly Property MaxPoint As Point3d
            Get
                Return mMax
            End Get
        End Property

        Friend Shared Function Of3d(points As IEnumerable(Of Point3d)) As Extents3d
            points = points.ToList()
            If Not points.Any() Then Throw New InvalidOperationException("eNullExtents")
            Return New Extents3d(New Point3d(points.Min(Function(p) p.X), points.Min(Function(p) p.Y), points.Min(Function(p) p.Z)),
                                 New Point3d(points.Max(Function(p) p.X), points.Max(Function(p) p.Y), points.Max(Function(p) p.Z)))
        End Function

        Public Sub AddExtents(other As Extents3d)
            AddPoint(other.mMin) : AddPoint(other.mMax)
        End Sub

        Public Sub AddPoint(p As Point3d)
            Dim e As Extents3d = Of3d({mMin, mMax, p})
            mMin = e.mMin : mMax = e.mMax
        End Sub
    End Structure

    Partial Public MustInherit Class Entity
        Inherits DBObject

        Friend mLayer As ObjectId
        Friend mColor As Color = New Color()
        Friend mLinetype As String = "ByLayer"
        Friend mLineWeight As LineWeight = LineWeight.ByLayer

        Public Property LayerId As ObjectId
            Get
                Return mLayer
            End Get
            Set(value As ObjectId)
                mLayer = value
            End Set
        End Property

        Public Sub SetLayerId(id As ObjectId, doSubents As Boolean)
            mLayer = id
        End Sub

        Public Property Layer As String
            Get
                Dim l As LayerTableRecord = TryCast(mLayer.Obj(), LayerTableRecord)
                Return If(l Is Nothing, "", l.Name)
            End Get
            Set(value As String)
                Dim db As Database = If(mDb, HostApplicationServices.WorkingDatabase)
                mLayer = CType(db.LayerTableId.Obj(), LayerTable)(value)
            End Set
        End Property

        Public Property Color As Color
            Get
                Return mColor
            End Get
            Set(value As Color)
                mColor = value
            End Set
        End Property

        Public Property ColorIndex As Integer
            Get
                Return mColor.ColorIndex
            End Get
            Set(value As Integer)
                mColor = Color.FromColorIndex(ColorMethod.ByAci, CShort(value))
            End Set
        End Property

        Public Property Linetype As String
            Get
                Return mLinetype
            End Get
            Set(value As String)
                mLinetype = value
            End Set
        End Property

        Public Property LineWeight As LineWeight
            Get
                Return mLineWeight
            End Get
            Set(value As LineWeight)
                mLineWeight = value
            End Set
        End Property

        ''' <summary>The world box around the entity; an entity without extents throws.</summary>
        Public Overridable ReadOnly Property GeometricExtents As Extents3d
            Get
                Throw New InvalidOperationException("eNullExtents")
            End Get
        End Property

        Public Overridable Sub TransformBy(m As Matrix3d)
            Throw New InvalidOperationException("eNotApplicable")
        End Sub

        ''' <summary>A copy outside the database, transformed.</summary>
        Public Function GetTransformedCopy(m As Matrix3d) As Entity
            Dim c As Entity = CType(Clone(), Entity)
            c.TransformBy(m)
            Return c
        End Function

        Public Overridable Sub Explode(entitySet As DBObjectCollection)
            Throw New InvalidOperationException("eNotApplicable")
        End Sub

        Friend Overrides Sub Persist(io As DwgIO)
            MyBase.Persist(io)
            io.Layer(mLayer)
            io.Value("Color", mColor)
            io.Value("Linetype", mLinetype, "ByLayer")
            Dim lw As Integer = mLineWeight
            io.Value("LineWeight", lw, -1)
            mLineWeight = CType(lw, LineWeight)
        End Sub
    End Class

    ''' <summary>
    ''' A curve made of straight pieces: PathPoints gives its points in order (a closed curve ends on
    ''' its first point again); point i sits at parameter i * ParamStep.
    ''' </summary>
    Partial Public MustInherit Class Curve
        Inherits Entity

        Friend MustOverride Function PathPoints() As List(Of Point3d)

        Friend Overridable ReadOnly Property ParamStep As Double
            Get
                Return 1
            End Get
        End Property

        Public Overridable Property StartPoint As Point3d
            Get
                Return PathPoints()(0)
            End Get
            Set(value As Point3d)
                Throw New InvalidOperationException("eNotApplicable")
            End Set
        End Property

        Public Overridable Property EndPoint As Point3d
            Get
                Dim p As List(Of Point3d) = PathPoints()
                Return p(p.Count - 1)
            End Get
            Set(value As Point3d)
                Throw New InvalidOperationException("eNotApplicable")
            End Set
        End Property

        Public Overridable Property Closed As Boolean
            Get
                Return False
            End Get
            Set(value As Boolean)
                Throw New InvalidOperationException("eNotApplicable")
            End Set
        End Property

        Public ReadOnly Property StartParam As Double
            Get
                Return 0
            End Get
        End Property

        Public Overridable ReadOnly Property EndParam As Double
            Get
                Return (PathPoints().Count - 1) * ParamStep
            End Get
        End Property

        Public Overridable Function GetPointAtParameter(param As Double) As Point3d
            Dim p As List(Of Point3d) = PathPoints()
            Dim t As Double = param / ParamStep
            Dim i As Integer = CInt(Math.Max(0, Math.Min(p.Count - 2, Math.Floor(t))))
            Return p(i) + p(i).GetVectorTo(p(i + 1)) * (t - i)
        End Function

        ''' <summary>The parameter of a point on the curve; a point off the curve throws.</summary>
        Public Overridable Function GetParameterAtPoint(point As Point3d) As Double
            Dim p As List(Of Point3d) = PathPoints()
            For i As Integer = 0 To p.Count - 2
                Dim t As Double = SegmentParam(p(i), p(i + 1), point)
                If (p(i) + p(i).GetVectorTo(p(i + 1)) * t).DistanceTo(point) <= 0.000001 Then Return (i + t) * ParamStep
            Next
            Throw New ArgumentException("eInvalidInput: point is not on the curve")
        End Function

        ''' <summary>
        ''' The extend argument is ignored: the nearest point is always looked for on the drawn
        ''' segments. A line therefore gives a point between its ends, where the real call with
        ''' extend True may give a point on the line's extension.
        ''' </summary>
        Public Overridable Function GetClosestPointTo(point As Point3d, extend As Boolean) As Point3d
            Dim p As List(Of Point3d) = PathPoints()
            Dim best As Point3d = p(0)
            For i As Integer = 0 To p.Count - 2
                Dim q As Point3d = SegmentFoot(p(i), p(i + 1), point)
                If q.DistanceTo(point) < best.DistanceTo(point) Then best = q
            Next
            Return best
        End Function

        Public Function GetDistanceAtParameter(param As Double) As Double
            Dim p As List(Of Point3d) = PathPoints()
            Dim t As Double = param / ParamStep, d As Double = 0
            For i As Integer = 0 To p.Count - 2
                Dim l As Double = p(i).DistanceTo(p(i + 1))
                If t <= i + 1 Then Return d + l * Math.Max(0, t - i)
                d += l
            Next
            Return d
        End Function

        Public Function GetPointAtDist(dist As Double) As Point3d
            Dim p As List(Of Point3d) = PathPoints()
            For i As Integer = 0 To p.Count - 2
                Dim l As Double = p(i).DistanceTo(p(i + 1))
                If dist <= l OrElse i = p.Count - 2 Then Return p(i) + p(i).GetVectorTo(p(i + 1)).GetNormal() * dist
                dist -= l
            Next
            Return p(0)
        End Function

        ''' <summary>The tangent at a point on the curve: the direction of its piece, per unit of parameter.</summary>
        Public Function GetFirstDerivative(point As Point3d) As Vector3d
            Dim p As List(Of Point3d) = PathPoints()
            Dim i As Integer = CInt(Math.Min(p.Count - 2, Math.Floor(GetParameterAtPoint(point) / ParamStep)))
            Return p(i).GetVectorTo(p(i + 1)) / ParamStep
        End Function

        ''' <summary>A copy outside the database, projected along the direction onto the plane.</summary>
        Public Function GetProjectedCurve(planeToProjectOn As Plane, projectionDirection As Vector3d) As Curve
            Dim n As Vector3d = planeToProjectOn.Normal, d As Vector3d = projectionDirection
            Dim k As Double = n.DotProduct(d), h As Double = n.DotProduct(planeToProjectOn.PointOnPlane.GetAsVector())
            ' p - d * (n.p - h) / k, row by row.
            Dim dir() As Double = {d.X, d.Y, d.Z}, v(11) As Double
            For r As Integer = 0 To 2
                v(r * 4) = If(r = 0, 1, 0) - dir(r) * n.X / k
                v(r * 4 + 1) = If(r = 1, 1, 0) - dir(r) * n.Y / k
                v(r * 4 + 2) = If(r = 2, 1, 0) - dir(r) * n.Z / k
                v(r * 4 + 3) = dir(r) * h / k
            Next
            Return CType(GetTransformedCopy(New Matrix3d(v)), Curve)
        End Function

        ''' <summary>The area enclosed in plan; zero for an open curve.</summary>
        Public Overridable ReadOnly Property Area As Double
            Get
                If Not Closed Then Return 0
                Dim p As List(Of Point3d) = PathPoints()
                Dim a As Double = 0
                For i As Integer = 0 To p.Count - 2
                    a += p(i).X * p(i + 1).Y - p(i + 1).X * p(i).Y
                Next
                Return Math.Abs(a) / 2
            End Get
        End Property

        Public Overrides ReadOnly Property GeometricExtents As Extents3d
            Get
                Return Extents3d.Of3d(PathPoints())
            End Get
        End Property

        ''' <summary>Where the point's foot lies on segment a-b, 0 to 1.</summary>
        Friend Shared Function SegmentParam(a As Point3d, b As Point3d, p As Point3d) As Double
            Dim v As Vector3d = a.GetVectorTo(b)
            Dim l2 As Double = v.DotProduct(v)
            If l2 = 0 Then Return 0
            Return Math.Max(0, Math.Min(1, a.GetVectorTo(p).DotProduct(v) / l2))
        End Function

        ''' <summary>The point of segment a-b closest to the point.</summary>
        Friend Shared Function SegmentFoot(a As Point3d, b As Point3d, p As Point3d) As Point3d
            Return a + a.GetVectorTo(b) * SegmentParam(a, b, p)
        End Function
    End Class

    Partial Public Class Line
        Inherits Curve
        Friend mStart, mEnd As Point3d

        Public Sub New()
        End Sub

        Public Sub New(pointer1 As Point3d, pointer2 As Point3d)
            mStart = pointer1 : mEnd = pointer2
        End Sub

        Public Overrides Property StartPoint As Point3d
            Get
                Return mStart
            End Get
            Set(value As Point3d)
                mStart = value
            End Set
        End Property

        Public Overrides Property EndPoint As Point3d
            Get
                Return mEnd
            End Get
            Set(value As Point3d)
                mEnd = value
            End Set
        End Property

        Public ReadOnly Property Length As Double
            Get
                Return mStart.DistanceTo(mEnd)
            End Get
        End Property

        ''' <summary>Angle of the line in plan, 0 to 2 pi.</summary>
        Public ReadOnly Property Angle As Double
            Get
                Return New Vector2d(mEnd.X - mStart.X, mEnd.Y - mStart.Y).Angle
            End Get
        End Property

        Friend Overrides Function PathPoints() As List(Of Point3d)
            Return New List(Of Point3d) From {mStart, mEnd}
        End Function

        ''' <summary>A line's parameter runs from 0 to its length.</summary>
        Friend Overrides ReadOnly Property ParamStep As Double
            Get
                Return Length
            End Get
        End Property

        Public Overrides Sub TransformBy(m As Matrix3d)
            mStart = mStart.TransformBy(m) : mEnd = mEnd.TransformBy(m)
        End Sub

        Friend Overrides Sub Persist(io As DwgIO)
            MyBase.Persist(io)
            io.Value("StartPoint", mStart)
            io.Value("EndPoint", mEnd)
        End Sub
    End Class

    ''' <summary>A lightweight polyline in the plane at its elevation (normal along Z); bulges are kept, arcs are drawn straight.</summary>
    Partial Public Class Polyline
        Inherits Curve

        Friend Structure Vertex
            Friend Pt As Point2d
            Friend Bulge, StartWidth, EndWidth As Double
        End Structure

        Friend mVertices As New List(Of Vertex)
        Friend mClosed As Boolean
        Friend mElevation As Double

        Public Sub New()
        End Sub

        Public Sub New(vertices As Integer)
        End Sub

        Public ReadOnly Property NumberOfVertices As Integer
            Get
                Return mVertices.Count
            End Get
        End Property

        Public Overrides Property Closed As Boolean
            Get
                Return mClosed
            End Get
            Set(value As Boolean)
                mClosed = value
            End Set
        End Property

        Public Property Elevation As Double
            Get
                Return mElevation
            End Get
            Set(value As Double)
                mElevation = value
            End Set
        End Property

        Public ReadOnly Property Normal As Vector3d
            Get
                Return Vector3d.ZAxis
            End Get
        End Property

        Public Sub AddVertexAt(index As Integer, pt As Point2d, bulge As Double, startWidth As Double, endWidth As Double)
            mVertices.Insert(index, New Vertex With {.Pt = pt, .Bulge = bulge, .StartWidth = startWidth, .EndWidth = endWidth})
        End Sub

        Public Sub RemoveVertexAt(index As Integer)
            mVertices.RemoveAt(index)
        End Sub

        ''' <summary>A vertex index out of range throws.</summary>
        Public Function GetPoint2dAt(index As Integer) As Point2d
            Return mVertices(index).Pt
        End Function

        Public Function GetPoint3dAt(index As Integer) As Point3d
            Dim p As Point2d = mVertices(index).Pt
            Return New Point3d(p.X, p.Y, mElevation)
        End Function

        Public Sub SetPointAt(index As Integer, pt As Point2d)
            Dim v As Vertex = mVertices(index)
            v.Pt = pt
            mVertices(index) = v
        End Sub

        Public Function GetBulgeAt(index As Integer) As Double
            Return mVertices(index).Bulge
        End Function

        ''' <summary>The straight segment from vertex index to the next (the first after the last); an arc segment throws.</summary>
        Public Function GetLineSegmentAt(index As Integer) As LineSegment3d
            If mVertices(index).Bulge <> 0 Then Throw New InvalidOperationException("eNotApplicable")
            Return New LineSegment3d(GetPoint3dAt(index), GetPoint3dAt((index + 1) Mod mVertices.Count))
        End Function

        ''' <summary>
        ''' Joins an open polyline that shares an end point (within the global tolerance) with this
        ''' open one, turning it round as needed; the shared vertex is kept once. Anything else throws.
        ''' </summary>
        Public Sub JoinEntity(secondaryEntity As Entity)
            ' The real polyline join also accepts lines and arcs; this stub joins only another
            ' polyline and throws for any other entity.
            Dim o As Polyline = TryCast(secondaryEntity, Polyline)
            If o Is Nothing OrElse o.NumberOfVertices = 0 OrElse NumberOfVertices = 0 OrElse mClosed OrElse o.mClosed Then Throw New InvalidOperationException("eNotApplicable")
            Dim fwd As List(Of Vertex) = o.mVertices.ToList(), back As New List(Of Vertex)
            For i As Integer = fwd.Count - 1 To 0 Step -1
                back.Add(New Vertex With {.Pt = fwd(i).Pt, .Bulge = If(i > 0, -fwd(i - 1).Bulge, 0), .StartWidth = fwd(i).EndWidth, .EndWidth = fwd(i).StartWidth})
            Next
            Dim add As List(Of Vertex) = If(EndPoint.IsEqualTo(o.StartPoint), fwd, If(EndPoint.IsEqualTo(o.EndPoint), back, Nothing))
            If add IsNot Nothing Then
                Dim v As Vertex = add(0)
                v.Pt = mVertices(mVertices.Count - 1).Pt
                mVertices(mVertices.Count - 1) = v
                mVertices.AddRange(add.Skip(1))
            ElseIf StartPoint.IsEqualTo(o.EndPoint) Then
                mVertices.InsertRange(0, fwd.Take(fwd.Count - 1))
            ElseIf StartPoint.IsEqualTo(o.StartPoint) Then
                mVertices.InsertRange(0, back.Take(back.Count - 1))
            Else
                Throw New InvalidOperationException("eNotApplicable")
            End If
        End Sub

        ''' <summary>
        ''' Length here, like Area, is measured on the straight chords between vertices, whereas the
        ''' real class follows the arcs. A polyline with bulged segments therefore comes out shorter
        ''' and encloses a different area. For example, a half circle of radius 1 drawn as one
        ''' segment with bulge 1 from (-1,0) to (1,0) gives 2 here instead of about 3.14.
        ''' </summary>
        Public ReadOnly Property Length As Double
            Get
                Return GetDistanceAtParameter(EndParam)
            End Get
        End Property

        Friend Overrides Function PathPoints() As List(Of Point3d)
            Dim l As New List(Of Point3d)
            For i As Integer = 0 To mVertices.Count - 1
                l.Add(GetPoint3dAt(i))
            Next
            If mClosed AndAlso l.Count > 0 Then l.Add(l(0))
            Return l
        End Function

        ''' <summary>Moves and turns the polyline; it stays level, at the Z that the point (0,0,elevation) moves to.</summary>
        Public Overrides Sub TransformBy(m As Matrix3d)
            For i As Integer = 0 To mVertices.Count - 1
                Dim p As Point3d = GetPoint3dAt(i).TransformBy(m)
                SetPointAt(i, New Point2d(p.X, p.Y))
            Next
            mElevation = New Point3d(0, 0, mElevation).TransformBy(m).Z
        End Sub

        Friend Overrides Sub Persist(io As DwgIO)
            MyBase.Persist(io)
            io.Value("Closed", mClosed)
            io.Value("Elevation", mElevation)
            Dim s As String = String.Join(";", mVertices.Select(Function(v) DwgIO.Num(v.Pt.X) & "," & DwgIO.Num(v.Pt.Y) &
                If(v.Bulge <> 0 OrElse v.StartWidth <> 0 OrElse v.EndWidth <> 0, "," & DwgIO.Num(v.Bulge) & "," & DwgIO.Num(v.StartWidth) & "," & DwgIO.Num(v.EndWidth), "")))
            io.Value("Vertices", s)
            If io.Reading Then
                mVertices.Clear()
                For Each part As String In s.Split({";"c}, StringSplitOptions.RemoveEmptyEntries)
                    Dim n() As Double = DwgIO.Nums(part)
                    AddVertexAt(mVertices.Count, New Point2d(n(0), n(1)), If(n.Length > 2, n(2), 0), If(n.Length > 3, n(3), 0), If(n.Length > 4, n(4), 0))
                Next
            End If
        End Sub
    End Class

    ''' <summary>A circle in a plane parallel to XY, drawn as a 64-sided polygon; its parameter runs from 0 to 2 pi.</summary>
    Partial Public Class Circle
        Inherits Curve
        Friend mCenter As Point3d
        Friend mRadius As Double

        Public Sub New()
        End Sub

        Public ReadOnly Property Center As Point3d
            Get
                Return mCenter
            End Get
        End Property

        Public ReadOnly Property Radius As Double
            Get
                Return mRadius
            End Get
        End Property

        Public Overrides Property Closed As Boolean
            Get
                Return True
            End Get
            Set(value As Boolean)
                Throw New InvalidOperationException("eNotApplicable")
            End Set
        End Property

        ''' <summary>
        ''' The curve members read these 65 points, so the stub differs from a true circle in three
        ''' ways. GetPointAtParameter gives points on the chords. Area gives the polygon's 32 *
        ''' sin(2 pi / 64) * r^2, about 3.1365 r^2, rather than pi r^2. GetParameterAtPoint throws
        ''' for a point on the circle between two vertices, because a chord lies up to r * (1 -
        ''' cos(pi / 64)), about 0.0012 r, inside the circle, far above the 0.000001 tolerance.
        ''' </summary>
        Friend Overrides Function PathPoints() As List(Of Point3d)
            Return Enumerable.Range(0, 65).Select(Function(i) mCenter + New Vector3d(Math.Cos(i * ParamStep), Math.Sin(i * ParamStep), 0) * mRadius).ToList()
        End Function

        Friend Overrides ReadOnly Property ParamStep As Double
            Get
                Return 2 * Math.PI / 64
            End Get
        End Property

        ''' <summary>The nearest point on the circle itself.</summary>
        Public Overrides Function GetClosestPointTo(point As Point3d, extend As Boolean) As Point3d
            Dim v As New Vector3d(point.X - mCenter.X, point.Y - mCenter.Y, 0)
            Return mCenter + If(v.Length = 0, Vector3d.XAxis, v.GetNormal()) * mRadius
        End Function

        Public Overrides Sub TransformBy(m As Matrix3d)
            mCenter = mCenter.TransformBy(m)
            ' The radius takes the scale of the X axis only. The real circle throws for a
            ' transform that scales unevenly, while here such a matrix gives a circle sized by its
            ' X scale.
            mRadius *= Vector3d.XAxis.TransformBy(m).Length
        End Sub

        Friend Overrides Sub Persist(io As DwgIO)
            MyBase.Persist(io)
            io.Value("Center", mCenter)
            io.Value("Radius", mRadius)
        End Sub
    End Class

    Partial Public Class DBPoint
        Inherits Entity
        Friend mPosition As Point3d

        Public Sub New()
        End Sub

        Public Sub New(position As Point3d)
            mPosition = position
        End Sub

        Public ReadOnly Property Position As Point3d
            Get
                Return mPosition
            End Get
        End Property

        Public Overrides Sub TransformBy(m As Matrix3d)
            mPosition = mPosition.TransformBy(m)
        End Sub

        Public Overrides ReadOnly Property GeometricExtents As Extents3d
            Get
                Return New Extents3d(mPosition, mPosition)
            End Get
        End Property

        Friend Overrides Sub Persist(io As DwgIO)
            MyBase.Persist(io)
            io.Value("Position", mPosition)
        End Sub
    End Class

    ''' <summary>A half-infinite line from its base point along its unit direction.</summary>
    Partial Public Class Ray
        Inherits Entity
        Friend mBase As Point3d
        Friend mDir As Vector3d = Vector3d.XAxis

        Public Property BasePoint As Point3d
            Get
                Return mBase
            End Get
            Set(value As Point3d)
                mBase = value
            End Set
        End Property

        Public Property UnitDir As Vector3d
            Get
                Return mDir
            End Get
            Set(value As Vector3d)
                mDir = value.GetNormal()
            End Set
        End Property

        Public Overrides Sub TransformBy(m As Matrix3d)
            mBase = mBase.TransformBy(m) : mDir = mDir.TransformBy(m).GetNormal()
        End Sub

        Friend Overrides Sub Persist(io As DwgIO)
            MyBase.Persist(io)
            io.Value("BasePoint", mBase)
            io.Value("UnitDir", mDir, Vector3d.XAxis)
        End Sub
    End Class

End Namespace
