' Stand-in for the CAD program's section objects (namespace Teigha.DatabaseServices): a section
' plane through its section line (vertices 0-1) along its vertical direction, in Volume state
' bounded by the line's length and the heights above and below it, with its settings.
' GenerateSectionGeometry cuts the planar-faced bodies of Solids.vb: the outline where the plane
' cuts the body, as boundary lines and a fill hatch; no background, foreground or tangency lines.
Imports Teigha.Geometry

Namespace Teigha.DatabaseServices

    Public Enum SectionState
        Plane = 1
        Volume = 4
    End Enum

    Public Enum SectionType
        Section2d = 2
        Section3d = 4
    End Enum

    Public Enum SectionGeometry
        IntersectionBoundary = 1
        IntersectionFill = 2
        BackgroundGeometry = 4
        ForegroundGeometry = 8
        CurveTangencyLines = 16
    End Enum

    Public Enum SectionHeight
        HeightAboveSectionLine = 1
        HeightBelowSectionLine = 2
    End Enum

    Partial Public Class Section
        Inherits Entity
        Friend mVertices As New List(Of Point3d)
        Friend mVertical As Vector3d = Vector3d.ZAxis
        Friend mViewing As Vector3d
        Friend mState As SectionState = SectionState.Plane
        Friend mAbove, mBelow As Double
        Friend mSettings As ObjectId

        Friend Sub New()
        End Sub

        ''' <summary>A section plane through the points (the section line) along the vertical direction.</summary>
        Public Sub New(pts As Point3dCollection, verticalDir As Vector3d)
            mVertices.AddRange(pts) : mVertical = verticalDir
        End Sub

        Public Property State As SectionState
            Get
                Return mState
            End Get
            Set(value As SectionState)
                mState = value
            End Set
        End Property

        Public Property VerticalDirection As Vector3d
            Get
                Return mVertical
            End Get
            Set(value As Vector3d)
                mVertical = value
            End Set
        End Property

        Public Property ViewingDirection As Vector3d
            Get
                Return mViewing
            End Get
            Set(value As Vector3d)
                mViewing = value
            End Set
        End Property

        ''' <summary>Sets a vertex; the index after the last one adds a vertex.</summary>
        Public Sub SetVertex(nIndex As Integer, pt As Point3d)
            If nIndex = mVertices.Count Then mVertices.Add(pt) Else mVertices(nIndex) = pt
        End Sub

        Public Overrides ReadOnly Property GeometricExtents As Extents3d
            Get
                Return Extents3d.Of3d(mVertices)
            End Get
        End Property

        Public Sub SetHeight(nHeightType As SectionHeight, fHeight As Double)
            If nHeightType = SectionHeight.HeightAboveSectionLine Then mAbove = fHeight Else mBelow = fHeight
        End Sub

        ''' <summary>The section's settings, made when first asked for once the section is in a drawing.</summary>
        Public ReadOnly Property Settings As ObjectId
            Get
                If mSettings.IsNull AndAlso mDb IsNot Nothing Then
                    mDb.Touch(Me)
                    mSettings = mDb.AddObject(New SectionSettings(), ObjectId)
                End If
                Return mSettings
            End Get
        End Property

        ''' <summary>
        ''' The entities (outside the database, in world coordinates) where the plane cuts the body:
        ''' boundary lines and one fill hatch of the cut's loops (an island loop is not External),
        ''' in Volume state clipped to the section line and the heights; the other kinds stay empty.
        ''' An entity that is not a planar-faced body throws.
        ''' </summary>
        Public Sub GenerateSectionGeometry(pEnt As Entity, ByRef pIntBoundaryEnts As Array, ByRef pIntFillEnts As Array, ByRef pBackgroundEnts As Array,
                                           ByRef pForegroundEnts As Array, ByRef pCurveTangencyEnts As Array)
            Dim body As FacetedEntity = TryCast(pEnt, FacetedEntity)
            If body Is Nothing Then Throw New InvalidOperationException("eNotApplicable")
            Dim o As Point3d = mVertices(0)
            Dim e1 As Vector3d = o.GetVectorTo(mVertices(1))
            Dim length As Double = e1.Length
            e1 = e1.GetNormal()
            Dim up As Vector3d = mVertical.GetNormal()
            Dim e2 As Vector3d = (up - e1 * up.DotProduct(e1)).GetNormal()
            Dim n As Vector3d = e1.CrossProduct(e2)
            Dim toPlane As Func(Of Point3d, Point2d) = Function(p) New Point2d(o.GetVectorTo(p).DotProduct(e1), o.GetVectorTo(p).DotProduct(e2))
            Dim toWorld As Func(Of Point2d, Point3d) = Function(p) o + e1 * p.X + e2 * p.Y

            ' Each face crosses the plane in pairs of points along its line (a point on the plane counts as in front).
            Dim segs As New List(Of Point2d())
            For Each f As Point3d() In body.Faces
                Dim s() As Double = f.Select(Function(p) o.GetVectorTo(p).DotProduct(n)).Select(Function(d) If(Math.Abs(d) < Facets.Tol, 0, d)).ToArray()
                Dim hits As New List(Of Point3d)
                For i As Integer = 0 To f.Length - 1
                    Dim j As Integer = (i + 1) Mod f.Length
                    If (s(i) >= 0) <> (s(j) >= 0) Then hits.Add(f(i) + f(i).GetVectorTo(f(j)) * (s(i) / (s(i) - s(j))))
                Next
                Dim along As Vector3d = Facets.Normal(f).CrossProduct(n)
                hits = hits.OrderBy(Function(p) o.GetVectorTo(p).DotProduct(along)).ToList()
                For i As Integer = 0 To hits.Count - 2 Step 2
                    If Not hits(i).IsEqualTo(hits(i + 1)) Then segs.Add({toPlane(hits(i)), toPlane(hits(i + 1))})
                Next
            Next

            ' Segments joined end to end: closed loops, and the pieces of open ones.
            Dim loops As New List(Of List(Of Point2d))
            Dim pieces As New List(Of Point2d())
            While segs.Count > 0
                Dim chain As New List(Of Point2d)(segs(0))
                Dim used As New List(Of Point2d()) From {segs(0)}
                segs.RemoveAt(0)
                Do
                    Dim last As Point2d = chain(chain.Count - 1)
                    Dim k As Integer = segs.FindIndex(Function(sg) sg(0).IsEqualTo(last, Facets.JoinTol) OrElse sg(1).IsEqualTo(last, Facets.JoinTol))
                    If k < 0 Then Exit Do
                    chain.Add(If(segs(k)(0).IsEqualTo(last, Facets.JoinTol), segs(k)(1), segs(k)(0)))
                    used.Add(segs(k)) : segs.RemoveAt(k)
                Loop Until chain(chain.Count - 1).IsEqualTo(chain(0), Facets.JoinTol)
                If chain.Count > 3 AndAlso chain(chain.Count - 1).IsEqualTo(chain(0), Facets.JoinTol) Then
                    chain.RemoveAt(chain.Count - 1)
                    loops.Add(chain)
                Else
                    pieces.AddRange(used)
                End If
            End While

            If mState = SectionState.Volume Then
                ' Keeps u in 0..length and v in -below..above.
                Dim bounds() As Func(Of Point2d, Double) = {Function(p) p.X, Function(p) length - p.X, Function(p) p.Y + mBelow, Function(p) mAbove - p.Y}
                For Each d As Func(Of Point2d, Double) In bounds
                    loops = loops.Select(Function(l) ClipLoop(l, d)).ToList()
                    pieces = pieces.Select(Function(sg) ClipSegment(sg, d)).Where(Function(sg) sg IsNot Nothing).ToList()
                Next
                loops = loops.Where(Function(l) l.Count > 2 AndAlso Facets.Area(l.Select(toWorld).ToArray()) > Facets.Tol).ToList()
            End If

            Dim settings As SectionSettings = TryCast(mSettings.Obj(), SectionSettings)
            Dim boundary As New List(Of Entity)
            If settings Is Nothing OrElse settings.Visible(SectionGeometry.IntersectionBoundary) Then
                For Each l As List(Of Point2d) In loops
                    For i As Integer = 0 To l.Count - 1
                        pieces.Add({l(i), l((i + 1) Mod l.Count)})
                    Next
                Next
                For Each sg As Point2d() In pieces.Where(Function(x) Not x(0).IsEqualTo(x(1)))
                    boundary.Add(New Line(toWorld(sg(0)), toWorld(sg(1))) With {.mLayer = body.mLayer, .mColor = body.mColor})
                Next
            End If
            Dim fill As New List(Of Entity)
            If loops.Count > 0 AndAlso (settings Is Nothing OrElse settings.Visible(SectionGeometry.IntersectionFill)) Then
                Dim h As New Hatch With {.mLayer = body.mLayer, .mColor = body.mColor}
                h.mLoops = loops.Select(Function(l) l.Select(toWorld).ToArray()).ToList()
                h.mLoopTypes = Enumerable.Range(0, loops.Count).Select(Function(i) If(Facets.Depth(h.mLoops, i) Mod 2 = 0, HatchLoopTypes.External, HatchLoopTypes.Default)).ToList()
                fill.Add(h)
            End If
            pIntBoundaryEnts = boundary.ToArray()
            pIntFillEnts = fill.ToArray()
            pBackgroundEnts = New Entity() {}
            pForegroundEnts = New Entity() {}
            pCurveTangencyEnts = New Entity() {}
        End Sub

        ''' <summary>The part of the segment where d is not negative; Nothing when there is none.</summary>
        Private Shared Function ClipSegment(sg As Point2d(), d As Func(Of Point2d, Double)) As Point2d()
            Dim da As Double = d(sg(0)), db As Double = d(sg(1))
            If da < 0 AndAlso db < 0 Then Return Nothing
            Dim c As Point2d = Cut(sg(0), sg(1), da, db)
            Return If(da < 0, {c, sg(1)}, If(db < 0, {sg(0), c}, sg))
        End Function

        ''' <summary>The part of the closed loop where d is not negative, cut where d changes sign.</summary>
        Private Shared Function ClipLoop(pts As List(Of Point2d), d As Func(Of Point2d, Double)) As List(Of Point2d)
            Dim clipped As New List(Of Point2d)
            For i As Integer = 0 To pts.Count - 1
                Dim a As Point2d = pts(i), b As Point2d = pts((i + 1) Mod pts.Count)
                Dim da As Double = d(a), db As Double = d(b)
                If da >= 0 Then clipped.Add(a)
                If (da >= 0) <> (db >= 0) Then clipped.Add(Cut(a, b, da, db))
            Next
            Return clipped
        End Function

        ''' <summary>The point between a and b where d, da at a and db at b, reaches zero.</summary>
        Private Shared Function Cut(a As Point2d, b As Point2d, da As Double, db As Double) As Point2d
            Return a + a.GetVectorTo(b) * (da / (da - db))
        End Function

        Friend Overrides Sub Persist(io As DwgIO)
            MyBase.Persist(io)
            Dim s As String = String.Join(";", mVertices.Select(Function(p) DwgIO.PtText(p)))
            io.Value("Vertices", s)
            If io.Reading Then mVertices = s.Split({";"c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(p) DwgIO.Pt(p)).ToList()
            io.Value("VerticalDirection", mVertical, Vector3d.ZAxis)
            io.Value("ViewingDirection", mViewing, New Vector3d(0, 0, 0))
            io.EnumValue("State", mState, SectionState.Plane)
            io.Value("HeightAbove", mAbove)
            io.Value("HeightBelow", mBelow)
        End Sub

        Friend Overrides Function OwnedIds() As IEnumerable(Of ObjectId)
            Return If(mSettings.IsNull, MyBase.OwnedIds(), MyBase.OwnedIds().Concat({mSettings}))
        End Function

        Friend Overrides Sub AttachChild(child As DBObject, el As Xml.Linq.XElement)
            If TypeOf child Is SectionSettings Then mSettings = child.ObjectId
        End Sub
    End Class

    ''' <summary>Which kinds of section geometry the current section type shows (all, until switched off).</summary>
    Partial Public Class SectionSettings
        Inherits DBObject
        Friend mType As SectionType = SectionType.Section3d
        ''' <summary>"type.geometry" of each kind switched off.</summary>
        Friend mHidden As New List(Of String)

        Public Property CurrentSectionType As SectionType
            Get
                Return mType
            End Get
            Set(value As SectionType)
                mType = value
            End Set
        End Property

        Public Sub SetVisibility(nSecType As SectionType, nGeometry As SectionGeometry, bVisible As Boolean)
            Dim key As String = nSecType.ToString() & "." & nGeometry.ToString()
            mHidden.Remove(key)
            If Not bVisible Then mHidden.Add(key)
        End Sub

        Friend Function Visible(geometry As SectionGeometry) As Boolean
            Return Not mHidden.Contains(mType.ToString() & "." & geometry.ToString())
        End Function

        ''' <summary>The objects the section is for; the stand-in cuts the entity handed to GenerateSectionGeometry.</summary>
        Public Sub SetSourceObjects(nSecType As SectionType, ids As ObjectIdCollection)
        End Sub

        Friend Overrides Sub Persist(io As DwgIO)
            MyBase.Persist(io)
            io.EnumValue("CurrentSectionType", mType, SectionType.Section3d)
            Dim s As String = String.Join(",", mHidden)
            io.Value("Hidden", s)
            If io.Reading Then mHidden = s.Split({","c}, StringSplitOptions.RemoveEmptyEntries).ToList()
        End Sub
    End Class

End Namespace
