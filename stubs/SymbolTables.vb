' Stand-in for the CAD program's symbol tables (namespace Teigha.DatabaseServices): blocks, layers,
' linetypes, dimension and text styles, for the plug-in to run outside the CAD program.
Imports Teigha.Colors
Imports Teigha.Geometry

Namespace Teigha.DatabaseServices

    ''' <summary>A table of named records; erased records do not count.</summary>
    Partial Public MustInherit Class SymbolTable
        Inherits DBObject
        Implements IEnumerable(Of ObjectId)

        Friend mRecords As New List(Of ObjectId)

        Friend Function Lookup(name As String) As ObjectId
            For Each id As ObjectId In mRecords
                Dim r As SymbolTableRecord = CType(id.Obj(), SymbolTableRecord)
                If r IsNot Nothing AndAlso Not r.IsErased AndAlso String.Equals(r.Name, name, StringComparison.OrdinalIgnoreCase) Then Return id
            Next
            Return ObjectId.Null
        End Function

        Public Function Has(name As String) As Boolean
            Return Not Lookup(name).IsNull
        End Function

        Default Public ReadOnly Property Item(name As String) As ObjectId
            Get
                Dim id As ObjectId = Lookup(name)
                If id.IsNull Then Throw New ArgumentException("eKeyNotFound: " & name)
                Return id
            End Get
        End Property

        Public Function Add(record As SymbolTableRecord) As ObjectId
            If Has(record.Name) Then Throw New ArgumentException("eDuplicateRecordName: " & record.Name)
            Database.Touch(Me)
            Dim id As ObjectId = Database.AddObject(record, ObjectId)
            mRecords.Add(id)
            Return id
        End Function

        Public Function GetEnumerator() As IEnumerator(Of ObjectId) Implements IEnumerable(Of ObjectId).GetEnumerator
            Return mRecords.Where(Function(id) id.IsValid AndAlso Not id.IsErased).ToList().GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function

        Friend Overrides Function OwnedIds() As IEnumerable(Of ObjectId)
            Return mRecords.Concat(MyBase.OwnedIds())
        End Function

        Friend Overrides Sub AttachChild(child As DBObject, el As Xml.Linq.XElement)
            If TypeOf child Is SymbolTableRecord Then mRecords.Add(child.ObjectId)
        End Sub
    End Class

    Partial Public MustInherit Class SymbolTableRecord
        Inherits DBObject
        Friend mName As String = ""

        Public Property Name As String
            Get
                Return mName
            End Get
            Set(value As String)
                ' The name is stored unchecked in this stub, so a record can take a name another
                ' record of its table already has, or characters that symbol names may not hold;
                ' the CAD program's own records reject such names with an error.
                mName = value
            End Set
        End Property

        Friend Overrides Sub Persist(io As DwgIO)
            io.Value("Name", mName)
            MyBase.Persist(io)
        End Sub
    End Class

    Partial Public Class BlockTable
        Inherits SymbolTable
    End Class

    ''' <summary>A block definition, or model or paper space: an ordered list of entities.</summary>
    Partial Public Class BlockTableRecord
        Inherits SymbolTableRecord
        Implements IEnumerable(Of ObjectId)

        Public Const ModelSpace As String = "*Model_Space"
        Public Const PaperSpace As String = "*Paper_Space"

        Friend mEntities As New List(Of ObjectId)
        Friend mOrigin As Point3d
        Friend mIsXref, mIsOverlay, mIsProxy As Boolean

        Public Property Origin As Point3d
            Get
                Return mOrigin
            End Get
            Set(value As Point3d)
                mOrigin = value
            End Set
        End Property

        Public ReadOnly Property IsLayout As Boolean
            Get
                ' This stub decides by the name's prefix, so "*Paper_Space0" also counts; the CAD
                ' program's records answer by whether a layout is attached to the block.
                Return mName.StartsWith(ModelSpace, StringComparison.OrdinalIgnoreCase) OrElse mName.StartsWith(PaperSpace, StringComparison.OrdinalIgnoreCase)
            End Get
        End Property

        Public ReadOnly Property IsAnonymous As Boolean
            Get
                Return mName.StartsWith("*") AndAlso Not IsLayout
            End Get
        End Property

        Public ReadOnly Property IsFromExternalReference As Boolean
            Get
                Return mIsXref
            End Get
        End Property

        Public ReadOnly Property IsFromOverlayReference As Boolean
            Get
                Return mIsOverlay
            End Get
        End Property

        ''' <summary>A record that an application not loaded here made.</summary>
        Public ReadOnly Property IsAProxy As Boolean
            Get
                Return mIsProxy
            End Get
        End Property

        Public Function AppendEntity(e As Entity) As ObjectId
            If Database Is Nothing Then Throw New InvalidOperationException("eNoDatabase")
            Database.Touch(Me)
            Dim id As ObjectId = Database.AddObject(e, ObjectId)
            If e.mLayer.IsNull Then e.mLayer = Database.Clayer
            mEntities.Add(id)
            If TypeOf e Is BlockReference Then CType(e, BlockReference).AppendCarried()
            Return id
        End Function

        ''' <summary>The entities in database order, erased ones left out.</summary>
        Public Function GetEnumerator() As IEnumerator(Of ObjectId) Implements IEnumerable(Of ObjectId).GetEnumerator
            Return mEntities.Where(Function(id) id.IsValid AndAlso Not id.IsErased).ToList().GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function

        Friend Overrides Sub Persist(io As DwgIO)
            MyBase.Persist(io)
            io.Value("Origin", mOrigin)
            io.Value("IsFromExternalReference", mIsXref)
            io.Value("IsFromOverlayReference", mIsOverlay)
            io.Value("IsAProxy", mIsProxy)
            PersistDynamic(io)
            io.Value("PathName", mPathName)
        End Sub

        Friend Overrides Function OwnedIds() As IEnumerable(Of ObjectId)
            Return mEntities.Concat(MyBase.OwnedIds())
        End Function

        Friend Overrides Sub AttachChild(child As DBObject, el As Xml.Linq.XElement)
            If TypeOf child Is Entity Then mEntities.Add(child.ObjectId)
        End Sub
    End Class

    Partial Public Class LayerTable
        Inherits SymbolTable
    End Class

    Partial Public Class LayerTableRecord
        Inherits SymbolTableRecord
        Friend mColor As Color = Color.FromColorIndex(ColorMethod.ByAci, 7)
        Friend mLocked, mFrozen, mOff As Boolean
        Friend mTransparency As Byte = 255
        Friend mLinetype As String = "Continuous"

        Public Property Color As Color
            Get
                Return mColor
            End Get
            Set(value As Color)
                mColor = value
            End Set
        End Property

        Public Property IsLocked As Boolean
            Get
                Return mLocked
            End Get
            Set(value As Boolean)
                mLocked = value
            End Set
        End Property

        Public Property IsFrozen As Boolean
            Get
                Return mFrozen
            End Get
            Set(value As Boolean)
                mFrozen = value
            End Set
        End Property

        Public Property IsOff As Boolean
            Get
                Return mOff
            End Get
            Set(value As Boolean)
                mOff = value
            End Set
        End Property

        Public Property Transparency As Transparency
            Get
                Return New Transparency(mTransparency)
            End Get
            Set(value As Transparency)
                mTransparency = value.Alpha
            End Set
        End Property

        Friend Overrides Sub Persist(io As DwgIO)
            MyBase.Persist(io)
            io.Value("Color", mColor)
            io.Value("IsLocked", mLocked)
            io.Value("IsFrozen", mFrozen)
            io.Value("IsOff", mOff)
            io.Value("Transparency", mTransparency, 255)
            io.Value("Linetype", mLinetype, "Continuous")
        End Sub
    End Class

    Partial Public Class LinetypeTable
        Inherits SymbolTable
    End Class

    Partial Public Class LinetypeTableRecord
        Inherits SymbolTableRecord
    End Class

    Partial Public Class DimStyleTable
        Inherits SymbolTable
    End Class

    Partial Public Class DimStyleTableRecord
        Inherits SymbolTableRecord
    End Class

    Partial Public Class TextStyleTable
        Inherits SymbolTable
    End Class

    Partial Public Class TextStyleTableRecord
        Inherits SymbolTableRecord
    End Class

End Namespace
