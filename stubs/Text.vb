' Stand-in for the CAD program's texts and block references (namespace Teigha.DatabaseServices):
' TEXT, MTEXT, block references with their attributes, attribute definitions. A text's box is
' estimated from its height and character count (0.8 x height a character).
Imports System.Text.RegularExpressions
Imports Teigha.Geometry

Namespace Teigha.DatabaseServices

    ''' <summary>
    ''' Models single-line text, multiline text, attribute definitions, attribute references and
    ''' block references as entities whose data sits in Friend fields, which each class's Persist
    ''' override writes and reads through DwgIO after its base class. Both text kinds get their
    ''' extents from DBText.TurnedBoxExtents, which builds an upright box, turns it about a pivot
    ''' and takes the extents of the four turned corners. A block reference maps block coordinates
    ''' to world through BlockTransform, which Explode and GeometricExtents both use. Its attributes
    ''' are ids in mAttributes, added by AttributeCollection.AppendAttribute, which throws unless
    ''' the reference already has a database. A clone holds attribute copies in mCarried until
    ''' AppendCarried adds them to the drawing.
    ''' </summary>
    Public Enum TextHorizontalMode
        TextLeft = 0
        TextCenter = 1
        TextRight = 2
        TextAlign = 3
        TextMid = 4
        TextFit = 5
    End Enum

    Public Enum TextVerticalMode
        TextBase = 0
        TextBottom = 1
        TextVerticalMid = 2
        TextTop = 3
    End Enum

    Public Enum AttachmentPoint
        TopLeft = 1
        TopCenter = 2
        TopRight = 3
        MiddleLeft = 4
        MiddleCenter = 5
        MiddleRight = 6
        BottomLeft = 7
        BottomCenter = 8
        BottomRight = 9
    End Enum

    Partial Public Class DBText
        Inherits Entity
        Friend mPosition, mAlignment As Point3d
        Friend mHeight As Double = 2.5
        Friend mRotation As Double
        Friend mWidthFactor As Double = 1
        Friend mText As String = ""
        Friend mHMode As TextHorizontalMode = TextHorizontalMode.TextLeft
        Friend mVMode As TextVerticalMode = TextVerticalMode.TextBase
        Friend mTextStyle As ObjectId

        Public Property TextStyleId As ObjectId
            Get
                Return mTextStyle
            End Get
            Set(value As ObjectId)
                mTextStyle = value
            End Set
        End Property

        Public Property TextString As String
            Get
                Return mText
            End Get
            Set(value As String)
                mText = value
            End Set
        End Property

        Public Property Position As Point3d
            Get
                Return mPosition
            End Get
            Set(value As Point3d)
                mPosition = value
            End Set
        End Property

        Public Property AlignmentPoint As Point3d
            Get
                Return mAlignment
            End Get
            Set(value As Point3d)
                mAlignment = value
            End Set
        End Property

        Public Property Height As Double
            Get
                Return mHeight
            End Get
            Set(value As Double)
                mHeight = value
            End Set
        End Property

        ''' <summary>Radians.</summary>
        Public Property Rotation As Double
            Get
                Return mRotation
            End Get
            Set(value As Double)
                mRotation = value
            End Set
        End Property

        Public Property WidthFactor As Double
            Get
                Return mWidthFactor
            End Get
            Set(value As Double)
                mWidthFactor = value
            End Set
        End Property

        Public Property HorizontalMode As TextHorizontalMode
            Get
                Return mHMode
            End Get
            Set(value As TextHorizontalMode)
                mHMode = value
            End Set
        End Property

        Public Property VerticalMode As TextVerticalMode
            Get
                Return mVMode
            End Get
            Set(value As TextVerticalMode)
                mVMode = value
            End Set
        End Property

        Public ReadOnly Property IsDefaultAlignment As Boolean
            Get
                Return mHMode = TextHorizontalMode.TextLeft AndAlso mVMode = TextVerticalMode.TextBase
            End Get
        End Property

        ''' <summary>The lower left corner of the text box, before the rotation, and the point it turns about.</summary>
        Private Function BoxCorner(ByRef pivot As Point3d) As Point3d
            pivot = If(IsDefaultAlignment, mPosition, mAlignment)
            Dim w As Double = mText.Length * mHeight * 0.8 * mWidthFactor
            Dim dx As Double = 0, dy As Double = 0
            ' TextAlign and TextFit take no offset here, so their box starts at the alignment
            ' point with a width from the character count, whereas in the CAD program these modes
            ' spread the text between Position and AlignmentPoint.
            Select Case mHMode
                Case TextHorizontalMode.TextCenter, TextHorizontalMode.TextMid : dx = -w / 2
                Case TextHorizontalMode.TextRight : dx = -w
            End Select
            Select Case mVMode
                Case TextVerticalMode.TextVerticalMid : dy = -mHeight / 2
                Case TextVerticalMode.TextTop : dy = -mHeight
            End Select
            If mHMode = TextHorizontalMode.TextMid AndAlso mVMode = TextVerticalMode.TextBase Then dy = -mHeight / 2
            Return pivot + New Vector3d(dx, dy, 0)
        End Function

        Public Overrides ReadOnly Property GeometricExtents As Extents3d
            Get
                Dim pivot As Point3d
                Dim c As Point3d = BoxCorner(pivot)
                Dim w As Double = Math.Max(mText.Length, 1) * mHeight * 0.8 * mWidthFactor
                Return TurnedBoxExtents(c, w, mHeight, mRotation, pivot)
            End Get
        End Property

        ''' <summary>Extents of the w x h box from the corner c, turned about Z by the angle around the pivot.</summary>
        Friend Shared Function TurnedBoxExtents(c As Point3d, w As Double, h As Double, angle As Double, pivot As Point3d) As Extents3d
            Dim turn As Matrix3d = Matrix3d.Rotation(angle, Vector3d.ZAxis, pivot)
            Return Extents3d.Of3d({c, c + New Vector3d(w, 0, 0), c + New Vector3d(w, h, 0), c + New Vector3d(0, h, 0)}.Select(Function(p) p.TransformBy(turn)))
        End Function

        ''' <summary>Moves the points; the rotation and height follow the transformed text direction.</summary>
        Public Overrides Sub TransformBy(m As Matrix3d)
            Dim dirX As Vector3d = New Vector3d(Math.Cos(mRotation), Math.Sin(mRotation), 0).TransformBy(m)
            Dim dirY As Vector3d = New Vector3d(-Math.Sin(mRotation), Math.Cos(mRotation), 0).TransformBy(m)
            mPosition = mPosition.TransformBy(m)
            mAlignment = mAlignment.TransformBy(m)
            mRotation = New Vector2d(dirX.X, dirX.Y).Angle
            mHeight *= dirY.Length
        End Sub

        Friend Overrides Sub Persist(io As DwgIO)
            MyBase.Persist(io)
            io.Value("TextString", mText)
            io.Value("Position", mPosition)
            io.Value("AlignmentPoint", mAlignment)
            io.Value("Height", mHeight, 2.5)
            io.Value("Rotation", mRotation)
            io.Value("WidthFactor", mWidthFactor, 1)
            io.EnumValue("HorizontalMode", mHMode, TextHorizontalMode.TextLeft)
            io.EnumValue("VerticalMode", mVMode, TextVerticalMode.TextBase)
            io.Id("TextStyleId", mTextStyle)
        End Sub
    End Class

    Partial Public Class AttributeDefinition
        Inherits DBText
        Friend mTag As String = ""
        Friend mPrompt As String = ""
        Friend mInvisible, mConstant As Boolean

        Public Property Tag As String
            Get
                Return mTag
            End Get
            Set(value As String)
                mTag = value
            End Set
        End Property

        Public Property Prompt As String
            Get
                Return mPrompt
            End Get
            Set(value As String)
                mPrompt = value
            End Set
        End Property

        Public Property Invisible As Boolean
            Get
                Return mInvisible
            End Get
            Set(value As Boolean)
                mInvisible = value
            End Set
        End Property

        Public Property Constant As Boolean
            Get
                Return mConstant
            End Get
            Set(value As Boolean)
                mConstant = value
            End Set
        End Property

        Friend Overrides Sub Persist(io As DwgIO)
            MyBase.Persist(io)
            io.Value("Tag", mTag)
            io.Value("Prompt", mPrompt)
            io.Value("Invisible", mInvisible)
            io.Value("Constant", mConstant)
        End Sub
    End Class

    Partial Public Class AttributeReference
        Inherits DBText
        Friend mTag As String = ""
        Friend mInvisible As Boolean

        Public Sub New()
        End Sub

        Public Sub New(position As Point3d, text As String, tag As String, style As ObjectId)
            mPosition = position : mText = text : mTag = tag : mTextStyle = style
        End Sub

        Public Property Tag As String
            Get
                Return mTag
            End Get
            Set(value As String)
                mTag = value
            End Set
        End Property

        Public Property Invisible As Boolean
            Get
                Return mInvisible
            End Get
            Set(value As Boolean)
                mInvisible = value
            End Set
        End Property

        ''' <summary>Takes tag, text, look and place from the definition, placed by the block transform.</summary>
        Public Sub SetAttributeFromBlock(definition As AttributeDefinition, blockTransform As Matrix3d)
            mTag = definition.mTag : mText = definition.mText : mInvisible = definition.mInvisible
            mPosition = definition.mPosition : mAlignment = definition.mAlignment
            mHeight = definition.mHeight : mRotation = definition.mRotation : mWidthFactor = definition.mWidthFactor
            mHMode = definition.mHMode : mVMode = definition.mVMode
            mLayer = definition.mLayer : mColor = definition.mColor
            TransformBy(blockTransform)
        End Sub

        Friend Overrides Sub Persist(io As DwgIO)
            MyBase.Persist(io)
            io.Value("Tag", mTag)
            io.Value("Invisible", mInvisible)
        End Sub
    End Class

    Partial Public Class MText
        Inherits Entity
        Friend mLocation As Point3d
        Friend mContents As String = ""
        Friend mTextHeight As Double = 2.5
        Friend mWidth As Double
        Friend mDirection As Vector3d = Vector3d.XAxis
        Friend mAttachment As AttachmentPoint = AttachmentPoint.TopLeft

        ''' <summary>The raw string with its format codes.</summary>
        Public Property Contents As String
            Get
                Return mContents
            End Get
            Set(value As String)
                mContents = value
            End Set
        End Property

        ''' <summary>The plain text: format codes removed, paragraph breaks as new lines.</summary>
        Public ReadOnly Property Text As String
            Get
                Dim s As String = mContents.Replace("\\", ChrW(1)).Replace("\{", ChrW(2)).Replace("\}", ChrW(3))
                s = Regex.Replace(s, "\\P", vbCrLf)
                s = Regex.Replace(s, "\\[ACFHQTWfhpq][^;]*;", "")
                s = Regex.Replace(s, "\\[LlOoKk]", "")
                s = Regex.Replace(s, "\\S([^;]*)[/#^]([^;]*);", "$1/$2")
                s = s.Replace("{", "").Replace("}", "")
                Return s.Replace(ChrW(1), "\").Replace(ChrW(2), "{").Replace(ChrW(3), "}")
            End Get
        End Property

        Public Property Location As Point3d
            Get
                Return mLocation
            End Get
            Set(value As Point3d)
                mLocation = value
            End Set
        End Property

        Public Property TextHeight As Double
            Get
                Return mTextHeight
            End Get
            Set(value As Double)
                mTextHeight = value
            End Set
        End Property

        Public Property Width As Double
            Get
                Return mWidth
            End Get
            Set(value As Double)
                mWidth = value
            End Set
        End Property

        Public Property Direction As Vector3d
            Get
                Return mDirection
            End Get
            Set(value As Vector3d)
                mDirection = value.GetNormal()
            End Set
        End Property

        Public Property Rotation As Double
            Get
                Return New Vector2d(mDirection.X, mDirection.Y).Angle
            End Get
            Set(value As Double)
                mDirection = New Vector3d(Math.Cos(value), Math.Sin(value), 0)
            End Set
        End Property

        Public Property Attachment As AttachmentPoint
            Get
                Return mAttachment
            End Get
            Set(value As AttachmentPoint)
                mAttachment = value
            End Set
        End Property

        ''' <summary>The text box: lines of the plain text, 0.8 x height a character, placed by the attachment point.</summary>
        Public Overrides ReadOnly Property GeometricExtents As Extents3d
            Get
                Dim lines() As String = Text.Split({vbCrLf}, StringSplitOptions.None)
                ' The width comes from the longest line alone and mWidth plays no part, unlike the
                ' CAD program, where an MText with a nonzero Width wraps its lines to that width.
                Dim w As Double = Math.Max(1, lines.Max(Function(l) l.Length)) * mTextHeight * 0.8
                Dim h As Double = lines.Length * mTextHeight
                Dim col As Integer = (mAttachment - 1) Mod 3, row As Integer = (mAttachment - 1) \ 3
                Dim corner As Point3d = mLocation + New Vector3d(-w * col / 2, -h + h * row / 2, 0)
                Return DBText.TurnedBoxExtents(corner, w, h, Rotation, mLocation)
            End Get
        End Property

        Public Overrides Sub TransformBy(m As Matrix3d)
            Dim dirY As Vector3d = Vector3d.ZAxis.CrossProduct(mDirection).TransformBy(m)
            mLocation = mLocation.TransformBy(m)
            mDirection = mDirection.TransformBy(m).GetNormal()
            mTextHeight *= dirY.Length
        End Sub

        Friend Overrides Sub Persist(io As DwgIO)
            MyBase.Persist(io)
            io.Value("Contents", mContents)
            io.Value("Location", mLocation)
            io.Value("TextHeight", mTextHeight, 2.5)
            io.Value("Width", mWidth)
            io.Value("Direction", mDirection, Vector3d.XAxis)
            io.EnumValue("Attachment", mAttachment, AttachmentPoint.TopLeft)
        End Sub
    End Class

    ''' <summary>A block reference's attribute references, as ids.</summary>
    Public Class AttributeCollection
        Implements IEnumerable
        Private ReadOnly mOwner As BlockReference

        Friend Sub New(owner As BlockReference)
            mOwner = owner
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return mOwner.mAttributes.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As ObjectId
            Get
                Return mOwner.mAttributes(index)
            End Get
        End Property

        ''' <summary>Adds the attribute to the drawing, owned by the (database) block reference.</summary>
        Public Function AppendAttribute(att As AttributeReference) As ObjectId
            Dim db As Database = mOwner.Database
            If db Is Nothing Then Throw New InvalidOperationException("eNoDatabase")
            db.Touch(mOwner)
            Dim id As ObjectId = db.AddObject(att, mOwner.ObjectId)
            If att.mLayer.IsNull Then att.mLayer = mOwner.mLayer
            mOwner.mAttributes.Add(id)
            Return id
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return mOwner.mAttributes.ToList().GetEnumerator()
        End Function
    End Class

    Partial Public Class BlockReference
        Inherits Entity
        Friend mPosition As Point3d
        Friend mBlock As ObjectId
        Friend mRotation As Double
        Friend mScale As New Scale3d(1)
        ''' <summary>The Z axis of the plane the block lies in (its X and Y axes by the arbitrary axis rule).</summary>
        Friend mNormal As Vector3d = Vector3d.ZAxis
        Friend mAttributes As New List(Of ObjectId)
        ''' <summary>Only on a clone outside the database: copies of the attributes, which join the drawing with it.</summary>
        Friend mCarried As List(Of AttributeReference)

        Public Sub New()
        End Sub

        Public Sub New(position As Point3d, blockTableRecord As ObjectId)
            mPosition = position : mBlock = blockTableRecord
        End Sub

        Public ReadOnly Property BlockTableRecord As ObjectId
            Get
                Return mBlock
            End Get
        End Property

        ''' <summary>The name of the referenced block.</summary>
        Public ReadOnly Property Name As String
            Get
                Dim b As BlockTableRecord = TryCast(mBlock.Obj(), BlockTableRecord)
                Return If(b Is Nothing, "", b.Name)
            End Get
        End Property

        Public Property Position As Point3d
            Get
                Return mPosition
            End Get
            Set(value As Point3d)
                mPosition = value
            End Set
        End Property

        ''' <summary>Radians, about Z.</summary>
        Public Property Rotation As Double
            Get
                Return mRotation
            End Get
            Set(value As Double)
                mRotation = value
            End Set
        End Property

        Public Property ScaleFactors As Scale3d
            Get
                Return mScale
            End Get
            Set(value As Scale3d)
                mScale = value
            End Set
        End Property

        Public ReadOnly Property AttributeCollection As AttributeCollection
            Get
                Return New AttributeCollection(Me)
            End Get
        End Property

        ''' <summary>Block coordinates to world: scale, turn, lay into the plane of the normal, move the block's origin to the position.</summary>
        Public ReadOnly Property BlockTransform As Matrix3d
            Get
                Dim b As BlockTableRecord = TryCast(mBlock.Obj(), BlockTableRecord)
                Dim origin As Point3d = If(b Is Nothing, Point3d.Origin, b.Origin)
                Dim scale As New Matrix3d({mScale.X, 0, 0, 0, 0, mScale.Y, 0, 0, 0, 0, mScale.Z, 0})
                Return Matrix3d.Displacement(mPosition.GetAsVector()) * Ocs() * Matrix3d.Rotation(mRotation, Vector3d.ZAxis, Point3d.Origin) * scale * Matrix3d.Displacement(-origin.GetAsVector())
            End Get
        End Property

        ''' <summary>World axes onto the axes of the normal's plane.</summary>
        Private Function Ocs() As Matrix3d
            Dim pl As New Plane(Point3d.Origin, mNormal)
            Return Matrix3d.AlignCoordinateSystem(Point3d.Origin, Vector3d.XAxis, Vector3d.YAxis, Vector3d.ZAxis, Point3d.Origin, pl.XAxis, pl.YAxis, pl.Normal)
        End Function

        ''' <summary>The block's entities as copies outside the database, in world coordinates; nested references stay references.</summary>
        Public Overrides Sub Explode(entitySet As DBObjectCollection)
            Dim b As BlockTableRecord = CType(mBlock.Obj(), BlockTableRecord)
            Dim m As Matrix3d = BlockTransform
            For Each id As ObjectId In b
                Dim e As Entity = TryCast(id.Obj(), Entity)
                If e Is Nothing OrElse TypeOf e Is AttributeDefinition Then Continue For
                entitySet.Add(e.GetTransformedCopy(m))
            Next
        End Sub

        ''' <summary>The box of the block's content (an xref's drawing) in world coordinates, with the attributes.</summary>
        Public Overrides ReadOnly Property GeometricExtents As Extents3d
            Get
                Dim pts As New List(Of Point3d)
                Dim b As BlockTableRecord = CType(mBlock.Obj(), BlockTableRecord).Content()
                Dim m As Matrix3d = BlockTransform
                For Each id As ObjectId In b
                    Dim e As Entity = TryCast(id.Obj(), Entity)
                    If e Is Nothing OrElse TypeOf e Is AttributeDefinition Then Continue For
                    Try
                        Dim x As Extents3d = e.GeometricExtents
                        For Each c As Point3d In Corners(x)
                            pts.Add(c.TransformBy(m))
                        Next
                    Catch ex As InvalidOperationException
                    End Try
                Next
                For Each id As ObjectId In mAttributes
                    Dim a As AttributeReference = TryCast(id.Obj(), AttributeReference)
                    If a IsNot Nothing AndAlso Not a.IsErased AndAlso Not a.Invisible Then pts.AddRange(Corners(a.GeometricExtents))
                Next
                Return Extents3d.Of3d(pts)
            End Get
        End Property

        Friend Shared Function Corners(x As Extents3d) As Point3d()
            Dim a As Point3d = x.MinPoint, b As Point3d = x.MaxPoint
            Return {a, New Point3d(b.X, a.Y, a.Z), New Point3d(a.X, b.Y, a.Z), New Point3d(b.X, b.Y, a.Z),
                    New Point3d(a.X, a.Y, b.Z), New Point3d(b.X, a.Y, b.Z), New Point3d(a.X, b.Y, b.Z), b}
        End Function

        ''' <summary>A copy outside the database that carries copies of the attributes; AppendEntity adds them.</summary>
        Public Overrides Function Clone() As Object
            Dim c As BlockReference = CType(MyBase.Clone(), BlockReference)
            c.mCarried = mAttributes.Select(Function(id) id.Obj()).Where(Function(a) a IsNot Nothing AndAlso Not a.IsErased).
                Concat(If(mCarried, New List(Of AttributeReference))).Select(Function(a) CType(a.Clone(), AttributeReference)).ToList()
            c.mAttributes = New List(Of ObjectId)
            Return c
        End Function

        ''' <summary>Appends the attributes a clone carries, once it is in the database.</summary>
        Friend Sub AppendCarried()
            If mCarried Is Nothing Then Return
            For Each a As AttributeReference In mCarried
                AttributeCollection.AppendAttribute(a)
            Next
            mCarried = Nothing
        End Sub

        ''' <summary>Moves and turns the reference (also out of its plane), and its attributes with it.</summary>
        Public Overrides Sub TransformBy(m As Matrix3d)
            Dim dirX As Vector3d = New Vector3d(Math.Cos(mRotation), Math.Sin(mRotation), 0).TransformBy(Ocs()).TransformBy(m)
            mPosition = mPosition.TransformBy(m)
            mNormal = mNormal.TransformBy(m).GetNormal()
            Dim inPlane As Vector3d = dirX.TransformBy(Ocs().Inverse())
            mRotation = New Vector2d(inPlane.X, inPlane.Y).Angle
            Dim f As Double = dirX.Length
            mScale = New Scale3d(mScale.X * f, mScale.Y * f, mScale.Z * f)
            For Each id As ObjectId In mAttributes
                Dim a As DBObject = id.Obj()
                If a Is Nothing Then Continue For
                a.Database.Touch(a)
                CType(a, AttributeReference).TransformBy(m)
            Next
            If mCarried IsNot Nothing Then mCarried.ForEach(Sub(a) a.TransformBy(m))
        End Sub

        Public Overrides Sub [Erase](erasing As Boolean)
            MyBase.Erase(erasing)
            For Each id As ObjectId In mAttributes
                If id.Obj() IsNot Nothing Then id.Obj().Erase(erasing)
            Next
        End Sub

        Friend Overrides Sub Persist(io As DwgIO)
            MyBase.Persist(io)
            io.Block("Name", mBlock)
            io.Value("Position", mPosition)
            io.Value("Rotation", mRotation)
            io.Value("Normal", mNormal, Vector3d.ZAxis)
            Dim s As String = DwgIO.Num(mScale.X) & "," & DwgIO.Num(mScale.Y) & "," & DwgIO.Num(mScale.Z)
            io.Value("ScaleFactors", s, "1,1,1")
            If io.Reading Then
                Dim n() As Double = DwgIO.Nums(s)
                mScale = New Scale3d(n(0), n(1), n(2))
            End If
            PersistDynamic(io)
        End Sub

        Friend Overrides Function OwnedIds() As IEnumerable(Of ObjectId)
            Return mAttributes.Concat(MyBase.OwnedIds())
        End Function

        Friend Overrides Sub AttachChild(child As DBObject, el As Xml.Linq.XElement)
            If TypeOf child Is AttributeReference Then mAttributes.Add(child.ObjectId)
        End Sub
    End Class

End Namespace
