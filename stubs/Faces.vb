' Stand-in for the CAD program's 3DFACE entity (Teigha.DatabaseServices.Face): three or four
' corners in space and the visibility of its four edges.
Imports Teigha.Geometry

Namespace Teigha.DatabaseServices

    ''' <summary>A 3DFACE: four corners (the three-corner form repeats the third) and its edges' visibility.</summary>
    Public Class Face
        Inherits Entity

        Friend mVertices(3) As Point3d
        ''' <summary>Bit i set: edge i (from vertex i to the next) is invisible.</summary>
        Friend mInvisible As Integer

        Public Sub New()
        End Sub

        Public Sub New(pointer1 As Point3d, pointer2 As Point3d, pointer3 As Point3d, pointer4 As Point3d,
                       edge1visibility As Boolean, edge2visibility As Boolean, edge3visibility As Boolean, edge4visibility As Boolean)
            mVertices = {pointer1, pointer2, pointer3, pointer4}
            Dim vis() As Boolean = {edge1visibility, edge2visibility, edge3visibility, edge4visibility}
            For i As Integer = 0 To 3
                If Not vis(i) Then mInvisible = mInvisible Or (1 << i)
            Next
        End Sub

        Public Sub New(pointer1 As Point3d, pointer2 As Point3d, pointer3 As Point3d,
                       edge1visibility As Boolean, edge2visibility As Boolean, edge3visibility As Boolean, edge4visibility As Boolean)
            Me.New(pointer1, pointer2, pointer3, pointer3, edge1visibility, edge2visibility, edge3visibility, edge4visibility)
        End Sub

        ''' <summary>Corner 0 to 3; another index throws.</summary>
        Public Function GetVertexAt(vertexIndex As Short) As Point3d
            If vertexIndex < 0 OrElse vertexIndex > 3 Then Throw New ArgumentException("eInvalidIndex")
            Return mVertices(vertexIndex)
        End Function

        Public Sub MakeEdgeVisibleAt(index As Short)
            If index < 0 OrElse index > 3 Then Throw New ArgumentException("eInvalidIndex")
            mInvisible = mInvisible And Not (1 << index)
        End Sub

        Public Overrides ReadOnly Property GeometricExtents As Extents3d
            Get
                Return Extents3d.Of3d(mVertices)
            End Get
        End Property

        Friend Overrides Sub Persist(io As DwgIO)
            MyBase.Persist(io)
            For i As Integer = 0 To 3
                io.Value("Vertex" & i, mVertices(i))
            Next
            io.Value("InvisibleEdges", mInvisible)
        End Sub
    End Class

End Namespace
