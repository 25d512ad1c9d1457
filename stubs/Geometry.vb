' Stand-in for the CAD program's geometry library (namespace Teigha.Geometry): points, vectors,
' matrices and planes with real math, for the plug-in to run outside the CAD program.
Namespace Teigha.Geometry

    Public Class Tolerance
        Public ReadOnly Property EqualVector As Double
        Public ReadOnly Property EqualPoint As Double
        Public Sub New(equalVector As Double, equalPoint As Double)
            Me.EqualVector = equalVector
            Me.EqualPoint = equalPoint
        End Sub
        Public Shared ReadOnly Property [Global] As New Tolerance(0.000000000001, 0.0000000001)
    End Class

    Public Structure Point2d
        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double
        Public Sub New(x As Double, y As Double)
            Me.X = x : Me.Y = y
        End Sub
        Public Function GetVectorTo(p As Point2d) As Vector2d
            Return New Vector2d(p.X - X, p.Y - Y)
        End Function
        Public Function GetDistanceTo(p As Point2d) As Double
            Return GetVectorTo(p).Length
        End Function
        Public Function IsEqualTo(p As Point2d) As Boolean
            Return IsEqualTo(p, Tolerance.Global)
        End Function
        Public Function IsEqualTo(p As Point2d, tol As Tolerance) As Boolean
            Return GetDistanceTo(p) <= tol.EqualPoint
        End Function
        Public Shared Operator +(p As Point2d, v As Vector2d) As Point2d
            Return New Point2d(p.X + v.X, p.Y + v.Y)
        End Operator
        Public Shared Operator -(p As Point2d, v As Vector2d) As Point2d
            Return New Point2d(p.X - v.X, p.Y - v.Y)
        End Operator
        Public Shared Operator -(a As Point2d, b As Point2d) As Vector2d
            Return b.GetVectorTo(a)
        End Operator
        Public Overrides Function ToString() As String
            Return String.Format(Globalization.CultureInfo.InvariantCulture, "({0},{1})", X, Y)
        End Function
    End Structure

    Public Structure Vector2d
        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double
        Public Sub New(x As Double, y As Double)
            Me.X = x : Me.Y = y
        End Sub
        Public ReadOnly Property Length As Double
            Get
                Return Math.Sqrt(X * X + Y * Y)
            End Get
        End Property
        ''' <summary>Angle from +X, counter-clockwise, 0 to 2 pi.</summary>
        Public ReadOnly Property Angle As Double
            Get
                Dim a As Double = Math.Atan2(Y, X)
                Return If(a < 0, a + 2 * Math.PI, a)
            End Get
        End Property
        Public Shared Operator *(v As Vector2d, d As Double) As Vector2d
            Return New Vector2d(v.X * d, v.Y * d)
        End Operator
    End Structure

    Public Structure Point3d
        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double
        Public ReadOnly Property Z As Double
        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub
        Public Sub New(xyz As Double())
            Me.New(xyz(0), xyz(1), xyz(2))
        End Sub
        Public Shared ReadOnly Property Origin As New Point3d(0, 0, 0)
        Public Function GetVectorTo(p As Point3d) As Vector3d
            Return New Vector3d(p.X - X, p.Y - Y, p.Z - Z)
        End Function
        Public Function DistanceTo(p As Point3d) As Double
            Return GetVectorTo(p).Length
        End Function
        Public Function GetAsVector() As Vector3d
            Return New Vector3d(X, Y, Z)
        End Function
        Public Function IsEqualTo(p As Point3d) As Boolean
            Return IsEqualTo(p, Tolerance.Global)
        End Function
        Public Function IsEqualTo(p As Point3d, tol As Tolerance) As Boolean
            Return DistanceTo(p) <= tol.EqualPoint
        End Function
        Public Function TransformBy(m As Matrix3d) As Point3d
            Return m.Apply(Me, 1)
        End Function
        Public Function Add(v As Vector3d) As Point3d
            Return Me + v
        End Function
        ''' <summary>Coordinates in the plane's own 2-D system.</summary>
        Public Function Convert2d(pl As Plane) As Point2d
            Dim v As Vector3d = pl.PointOnPlane.GetVectorTo(Me)
            Return New Point2d(v.DotProduct(pl.XAxis), v.DotProduct(pl.YAxis))
        End Function
        Public Shared Operator +(p As Point3d, v As Vector3d) As Point3d
            Return New Point3d(p.X + v.X, p.Y + v.Y, p.Z + v.Z)
        End Operator
        Public Shared Operator -(p As Point3d, v As Vector3d) As Point3d
            Return New Point3d(p.X - v.X, p.Y - v.Y, p.Z - v.Z)
        End Operator
        Public Shared Operator -(a As Point3d, b As Point3d) As Vector3d
            Return b.GetVectorTo(a)
        End Operator
        Public Shared Operator =(a As Point3d, b As Point3d) As Boolean
            Return a.IsEqualTo(b)
        End Operator
        Public Shared Operator <>(a As Point3d, b As Point3d) As Boolean
            Return Not a.IsEqualTo(b)
        End Operator
        Public Overrides Function Equals(obj As Object) As Boolean
            Return TypeOf obj Is Point3d AndAlso IsEqualTo(CType(obj, Point3d))
        End Function
        Public Overrides Function GetHashCode() As Integer
            Return 0
        End Function
        Public Overrides Function ToString() As String
            Return String.Format(Globalization.CultureInfo.InvariantCulture, "({0},{1},{2})", X, Y, Z)
        End Function
    End Structure

    Public Structure Vector3d
        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double
        Public ReadOnly Property Z As Double
        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub
        Public Shared ReadOnly Property XAxis As New Vector3d(1, 0, 0)
        Public Shared ReadOnly Property YAxis As New Vector3d(0, 1, 0)
        Public Shared ReadOnly Property ZAxis As New Vector3d(0, 0, 1)
        Public ReadOnly Property Length As Double
            Get
                Return Math.Sqrt(X * X + Y * Y + Z * Z)
            End Get
        End Property
        Public Function GetNormal() As Vector3d
            Dim l As Double = Length
            Return If(l = 0, Me, Me / l)
        End Function
        Public Function DotProduct(v As Vector3d) As Double
            Return X * v.X + Y * v.Y + Z * v.Z
        End Function
        Public Function CrossProduct(v As Vector3d) As Vector3d
            Return New Vector3d(Y * v.Z - Z * v.Y, Z * v.X - X * v.Z, X * v.Y - Y * v.X)
        End Function
        ''' <summary>Angle between the vectors, 0 to pi.</summary>
        Public Function GetAngleTo(v As Vector3d) As Double
            Return Math.Atan2(CrossProduct(v).Length, DotProduct(v))
        End Function
        ''' <summary>Angle of the vector's projection onto the plane, counter-clockwise from the plane's X axis, 0 to 2 pi.</summary>
        Public Function AngleOnPlane(pl As Plane) As Double
            Return New Vector2d(DotProduct(pl.XAxis), DotProduct(pl.YAxis)).Angle
        End Function
        Public Function IsCodirectionalTo(v As Vector3d) As Boolean
            Return IsCodirectionalTo(v, Tolerance.Global)
        End Function
        Public Function IsCodirectionalTo(v As Vector3d, tol As Tolerance) As Boolean
            Return (GetNormal() - v.GetNormal()).Length <= tol.EqualVector
        End Function
        Public Function TransformBy(m As Matrix3d) As Vector3d
            Dim p As Point3d = m.Apply(New Point3d(X, Y, Z), 0)
            Return New Vector3d(p.X, p.Y, p.Z)
        End Function
        Public Shared Operator +(a As Vector3d, b As Vector3d) As Vector3d
            Return New Vector3d(a.X + b.X, a.Y + b.Y, a.Z + b.Z)
        End Operator
        Public Shared Operator -(a As Vector3d, b As Vector3d) As Vector3d
            Return New Vector3d(a.X - b.X, a.Y - b.Y, a.Z - b.Z)
        End Operator
        Public Shared Operator -(a As Vector3d) As Vector3d
            Return New Vector3d(-a.X, -a.Y, -a.Z)
        End Operator
        Public Shared Operator *(a As Vector3d, d As Double) As Vector3d
            Return New Vector3d(a.X * d, a.Y * d, a.Z * d)
        End Operator
        Public Shared Operator *(d As Double, a As Vector3d) As Vector3d
            Return a * d
        End Operator
        Public Shared Operator /(a As Vector3d, d As Double) As Vector3d
            Return New Vector3d(a.X / d, a.Y / d, a.Z / d)
        End Operator
        Public Overrides Function ToString() As String
            Return String.Format(Globalization.CultureInfo.InvariantCulture, "({0},{1},{2})", X, Y, Z)
        End Function
    End Structure

    Public Structure Scale3d
        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double
        Public ReadOnly Property Z As Double
        Public Sub New(factor As Double)
            Me.New(factor, factor, factor)
        End Sub
        Public Sub New(x As Double, y As Double, z As Double)
            Me.X = x : Me.Y = y : Me.Z = z
        End Sub
    End Structure

    Public Structure Scale2d
        Public ReadOnly Property X As Double
        Public ReadOnly Property Y As Double
        Public Sub New(x As Double, y As Double)
            Me.X = x : Me.Y = y
        End Sub
    End Structure

    Public Structure CoordinateSystem3d
        Public ReadOnly Property Origin As Point3d
        Public ReadOnly Property Xaxis As Vector3d
        Public ReadOnly Property Yaxis As Vector3d
        Public ReadOnly Property Zaxis As Vector3d
        Public Sub New(origin As Point3d, xAxis As Vector3d, yAxis As Vector3d, zAxis As Vector3d)
            Me.Origin = origin : Me.Xaxis = xAxis : Me.Yaxis = yAxis : Me.Zaxis = zAxis
        End Sub
    End Structure

    ''' <summary>An affine 4 x 4 transformation; the default value is the identity.</summary>
    Public Structure Matrix3d
        ' Rows 0-2 of the matrix; row 3 is (0,0,0,1). Nothing stands for the identity.
        Private ReadOnly m As Double(,)

        ''' <summary>
        ''' Only values 0 to 11 are read, as rows 0 to 2, and the bottom row is always taken as
        ''' (0,0,0,1). The library's Matrix3d constructor takes sixteen values for a full 4 x 4
        ''' matrix. Here any values past the twelfth are ignored, so any projective bottom row
        ''' passed in is lost, and a twelve-value array is accepted.
        ''' </summary>
        Public Sub New(values As Double())
            Dim a(2, 3) As Double
            For r As Integer = 0 To 2
                For c As Integer = 0 To 3
                    a(r, c) = values(r * 4 + c)
                Next
            Next
            m = a
        End Sub

        Private Function Cell(r As Integer, c As Integer) As Double
            If m Is Nothing Then Return If(r = c, 1.0, 0.0)
            Return m(r, c)
        End Function

        Friend Function Apply(p As Point3d, w As Double) As Point3d
            Return New Point3d(Cell(0, 0) * p.X + Cell(0, 1) * p.Y + Cell(0, 2) * p.Z + Cell(0, 3) * w,
                               Cell(1, 0) * p.X + Cell(1, 1) * p.Y + Cell(1, 2) * p.Z + Cell(1, 3) * w,
                               Cell(2, 0) * p.X + Cell(2, 1) * p.Y + Cell(2, 2) * p.Z + Cell(2, 3) * w)
        End Function

        Public Shared Function Displacement(v As Vector3d) As Matrix3d
            Return New Matrix3d({1, 0, 0, v.X, 0, 1, 0, v.Y, 0, 0, 1, v.Z})
        End Function

        ''' <summary>Rotation by the angle about the axis through the centre, right-hand rule.</summary>
        Public Shared Function Rotation(angle As Double, axis As Vector3d, center As Point3d) As Matrix3d
            Dim u As Vector3d = axis.GetNormal()
            Dim c As Double = Math.Cos(angle), s As Double = Math.Sin(angle), t As Double = 1 - c
            Dim r As New Matrix3d({t * u.X * u.X + c, t * u.X * u.Y - s * u.Z, t * u.X * u.Z + s * u.Y, 0,
                                   t * u.X * u.Y + s * u.Z, t * u.Y * u.Y + c, t * u.Y * u.Z - s * u.X, 0,
                                   t * u.X * u.Z - s * u.Y, t * u.Y * u.Z + s * u.X, t * u.Z * u.Z + c, 0})
            Return Displacement(center.GetAsVector()) * r * Displacement(-center.GetAsVector())
        End Function

        ''' <summary>Maps the world system onto the given one.</summary>
        Public Shared Function AlignCoordinateSystem(fromOrigin As Point3d, fromX As Vector3d, fromY As Vector3d, fromZ As Vector3d,
                                                     toOrigin As Point3d, toX As Vector3d, toY As Vector3d, toZ As Vector3d) As Matrix3d
            Dim toM As New Matrix3d({toX.X, toY.X, toZ.X, toOrigin.X, toX.Y, toY.Y, toZ.Y, toOrigin.Y, toX.Z, toY.Z, toZ.Z, toOrigin.Z})
            Dim fromM As New Matrix3d({fromX.X, fromY.X, fromZ.X, fromOrigin.X, fromX.Y, fromY.Y, fromZ.Y, fromOrigin.Y, fromX.Z, fromY.Z, fromZ.Z, fromOrigin.Z})
            Return toM * fromM.Inverse()
        End Function

        Public Shared Operator *(a As Matrix3d, b As Matrix3d) As Matrix3d
            Dim v(11) As Double
            For r As Integer = 0 To 2
                For c As Integer = 0 To 3
                    v(r * 4 + c) = a.Cell(r, 0) * b.Cell(0, c) + a.Cell(r, 1) * b.Cell(1, c) + a.Cell(r, 2) * b.Cell(2, c) + If(c = 3, a.Cell(r, 3), 0.0)
                Next
            Next
            Return New Matrix3d(v)
        End Operator

        Public Function Inverse() As Matrix3d
            Dim a As Double = Cell(0, 0), b As Double = Cell(0, 1), c As Double = Cell(0, 2)
            Dim d As Double = Cell(1, 0), e As Double = Cell(1, 1), f As Double = Cell(1, 2)
            Dim g As Double = Cell(2, 0), h As Double = Cell(2, 1), i As Double = Cell(2, 2)
            Dim det As Double = a * (e * i - f * h) - b * (d * i - f * g) + c * (d * h - e * g)
            If det = 0 Then Throw New InvalidOperationException("Matrix is singular.")
            Dim n() As Double = {(e * i - f * h) / det, (c * h - b * i) / det, (b * f - c * e) / det,
                                 (f * g - d * i) / det, (a * i - c * g) / det, (c * d - a * f) / det,
                                 (d * h - e * g) / det, (b * g - a * h) / det, (a * e - b * d) / det}
            Dim t As New Point3d(Cell(0, 3), Cell(1, 3), Cell(2, 3))
            Dim v(11) As Double
            For r As Integer = 0 To 2
                v(r * 4) = n(r * 3) : v(r * 4 + 1) = n(r * 3 + 1) : v(r * 4 + 2) = n(r * 3 + 2)
                v(r * 4 + 3) = -(n(r * 3) * t.X + n(r * 3 + 1) * t.Y + n(r * 3 + 2) * t.Z)
            Next
            Return New Matrix3d(v)
        End Function

        Public ReadOnly Property CoordinateSystem3d As CoordinateSystem3d
            Get
                Return New CoordinateSystem3d(New Point3d(Cell(0, 3), Cell(1, 3), Cell(2, 3)),
                                              New Vector3d(Cell(0, 0), Cell(1, 0), Cell(2, 0)),
                                              New Vector3d(Cell(0, 1), Cell(1, 1), Cell(2, 1)),
                                              New Vector3d(Cell(0, 2), Cell(1, 2), Cell(2, 2)))
            End Get
        End Property
    End Structure

    Public Class Plane
        Public ReadOnly Property PointOnPlane As Point3d
        Public ReadOnly Property Normal As Vector3d
        Friend ReadOnly XAxis As Vector3d
        Friend ReadOnly YAxis As Vector3d

        ''' <summary>The world XY plane through the origin.</summary>
        Public Sub New()
            Me.New(Point3d.Origin, Vector3d.ZAxis)
        End Sub

        Public Sub New(origin As Point3d, normal As Vector3d)
            PointOnPlane = origin
            Me.Normal = normal.GetNormal()
            ' Arbitrary axis rule of the drawing format.
            If Math.Abs(Me.Normal.X) < 1 / 64.0 AndAlso Math.Abs(Me.Normal.Y) < 1 / 64.0 Then
                XAxis = Vector3d.YAxis.CrossProduct(Me.Normal).GetNormal()
            Else
                XAxis = Vector3d.ZAxis.CrossProduct(Me.Normal).GetNormal()
            End If
            YAxis = Me.Normal.CrossProduct(XAxis).GetNormal()
        End Sub
    End Class

    Public Class Point3dCollection
        Inherits List(Of Point3d)
        Public Sub New()
        End Sub
        Public Sub New(points As Point3d())
            MyBase.New(points)
        End Sub
        ''' <summary>Membership within the global tolerance.</summary>
        Public Shadows Function Contains(p As Point3d) As Boolean
            Return IndexOf(p) >= 0
        End Function
        Public Shadows Function IndexOf(p As Point3d) As Integer
            Return FindIndex(Function(q) q.IsEqualTo(p))
        End Function
        Public Shadows Function Add(p As Point3d) As Integer
            MyBase.Add(p)
            Return Count - 1
        End Function
    End Class

    Public Class DoubleCollection
        Inherits List(Of Double)
    End Class

    ''' <summary>A half-infinite line in space.</summary>
    Public Class Ray3d
        Implements IDisposable
        Public ReadOnly Property StartPoint As Point3d
        Public ReadOnly Property Direction As Vector3d
        Public Sub New(point As Point3d, vector As Vector3d)
            StartPoint = point : Direction = vector
        End Sub
        ''' <summary>
        ''' Dispose does nothing in this stub. The library's Ray3d wraps a native object that
        ''' Dispose releases.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
