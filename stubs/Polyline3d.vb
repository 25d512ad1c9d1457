' Stand-in for the CAD program's 3D polyline (namespace Teigha.DatabaseServices): a polyline that
' owns its vertex objects, each with its own 3D position; the parameter is the vertex index.
Imports Teigha.Geometry

Namespace Teigha.DatabaseServices

    Partial Public Class Polyline3d
        Inherits Curve
        Friend mVertices As New List(Of ObjectId)
        Friend mClosed As Boolean

        Public Overrides Property Closed As Boolean
            Get
                Return mClosed
            End Get
            Set(value As Boolean)
                mClosed = value
            End Set
        End Property

        ''' <summary>Adds the vertex to the database, owned by this (resident) polyline, as its last one.</summary>
        Public Function AppendVertex(vertex As PolylineVertex3d) As ObjectId
            If mDb Is Nothing Then Throw New InvalidOperationException("eNoDatabase")
            mDb.Touch(Me)
            Dim id As ObjectId = mDb.AddObject(vertex, ObjectId)
            mVertices.Add(id)
            Return id
        End Function

        Friend Overrides Function PathPoints() As List(Of Point3d)
            Dim l As List(Of Point3d) = mVertices.Select(Function(id) CType(id.Obj(), PolylineVertex3d).mPosition).ToList()
            If mClosed AndAlso l.Count > 0 Then l.Add(l(0))
            Return l
        End Function

        Friend Overrides Sub Persist(io As DwgIO)
            MyBase.Persist(io)
            io.Value("Closed", mClosed)
        End Sub

        Friend Overrides Function OwnedIds() As IEnumerable(Of ObjectId)
            Return mVertices.Concat(MyBase.OwnedIds())
        End Function

        Friend Overrides Sub AttachChild(child As DBObject, el As Xml.Linq.XElement)
            If TypeOf child Is PolylineVertex3d Then mVertices.Add(child.ObjectId)
        End Sub
    End Class

    Partial Public Class PolylineVertex3d
        Inherits Entity
        Friend mPosition As Point3d

        Public Sub New()
        End Sub

        Public Sub New(position As Point3d)
            mPosition = position
        End Sub

        Friend Overrides Sub Persist(io As DwgIO)
            MyBase.Persist(io)
            io.Value("Position", mPosition)
        End Sub
    End Class

End Namespace
