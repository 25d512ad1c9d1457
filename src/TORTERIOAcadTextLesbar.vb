Imports Teigha.DatabaseServices
Imports Teigha.Geometry

Namespace Global.TORTERIO.TORTERIOAcadTextLesbar

    ''' <summary>Turns texts so that they read upright ("lesbar").</summary>
    Public Module TextLesbarNET

        ''' <summary>
        ''' Turns each attribute of the reference by half a turn about the middle of its text when it
        ''' would read upside down in a view turned by viewAngle (radians): seen there at its rotation
        ''' plus viewAngle, a text reads when that lies within a quarter turn of horizontal. Readable
        ''' texts are left, so a second call changes nothing.
        ''' </summary>
        Public Sub TextLesbarNET_Type0(ByVal tr As Transaction, ByVal blockRef As BlockReference, ByVal viewAngle As Double)
            For Each id As ObjectId In blockRef.AttributeCollection
                Dim att As AttributeReference = tr.GetObject(id, OpenMode.ForWrite)
                Dim seen As Double = Math.IEEERemainder(att.Rotation + viewAngle, 2 * Math.PI)
                If Math.Abs(seen) > Math.PI / 2 + 0.000000001 Then
                    Dim box As Extents3d = att.GeometricExtents
                    Dim middle As Point3d = box.MinPoint + (box.MaxPoint - box.MinPoint) / 2
                    att.TransformBy(Matrix3d.Rotation(Math.PI, Vector3d.ZAxis, middle))
                End If
            Next
        End Sub

    End Module

End Namespace
