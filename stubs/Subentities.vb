' Stand-in for the CAD program's subentity paths (namespace Teigha.DatabaseServices): the types and
' the graphics-marker query, which here finds no subentities.
Imports Teigha.Geometry

Namespace Teigha.DatabaseServices

    Public Enum SubentityType
        Null = 0
        Face = 1
        Edge = 2
        Vertex = 3
    End Enum

    Public Class FullSubentityPath
    End Class

    Partial Public Class Entity
        Public Function GetSubentityPathsAtGraphicsMarker(type As SubentityType, gsMarker As IntPtr, pickPoint As Point3d, viewTransform As Matrix3d, entityAndInsertStack As ObjectId()) As FullSubentityPath()
            Return New FullSubentityPath() {}
        End Function
    End Class

End Namespace
