Imports Teigha.DatabaseServices
Imports TORTERIO.CBox

Public Class SolidsTests

    ' A 10 x 5 x 3 box, bottom face first.
    Private Const Box As String =
        "<Solid3d Layer=""S"" Faces=""0,0,0;0,5,0;10,5,0;10,0,0|0,0,3;10,0,3;10,5,3;0,5,3|0,0,0;10,0,0;10,0,3;0,0,3|" &
        "0,5,0;0,5,3;10,5,3;10,5,0|0,0,0;0,0,3;0,5,3;0,5,0|10,0,0;10,5,0;10,5,3;10,0,3"" />"

    Private Shared Function OnLayer(doc As Bricscad.ApplicationServices.Document, layer As String) As List(Of Entity)
        Return ModelSpace(doc.Database).Where(Function(e) e.Layer = layer).ToList()
    End Function

    <Fact>
    Public Sub BoxEdgesGoToLowestWallsAndOtherLayers()
        Dim doc = OpenDrawing("<Drawing>" & Box & "</Drawing>")
        ' A ZOffset of 1 lifts the output edges 1 above the solid's own Z values.
        Dim item As New AcScriptObjects_PrireTia_SolidToLowestEdge With {.SourceLayer = "S", .ZOffset = 1}

        Assert.True(item.SolidToEdge(doc))

        ' Output goes to layers named after the source layer with a suffix: _Lowest, _Walls or
        ' _Other.
        Dim lowest = OnLayer(doc, "S_Lowest").Cast(Of Line)().ToList()
        Assert.Equal(4, lowest.Count)
        ' The four bottom edges of the box lie at Z 0, so they come out at 0 + 1.
        Assert.All(lowest, Sub(l) Assert.Equal(1.0, l.StartPoint.Z))
        ' The four vertical edges each have length 3, the height of the box.
        Assert.All(OnLayer(doc, "S_Walls").Cast(Of Line)(), Sub(l) Assert.Equal(3.0, l.Length))
        Assert.Equal(4, OnLayer(doc, "S_Walls").Count)
        ' The four top edges lie at Z 3, so they come out at 3 + 1 = 4.
        Assert.All(OnLayer(doc, "S_Other").Cast(Of Line)(), Sub(l) Assert.Equal(4.0, l.EndPoint.Z))
        Assert.Equal(4, OnLayer(doc, "S_Other").Count)
    End Sub

    <Fact>
    Public Sub EmptySourceLayerIsReportedByBothJobs()
        ' Layer S holds only a line, so there is no solid to work on.
        Dim doc = OpenDrawing("<Drawing><Line Layer=""S"" StartPoint=""0,0"" EndPoint=""1,1"" /></Drawing>")
        Dim result As Boolean = True

        Dim messages = MessagesOf(Sub() result = New AcScriptObjects_PrireTia_SolidToLowestEdge With {.SourceLayer = "S"}.SolidToEdge(doc))
        Assert.False(result)
        Assert.Contains("Could not find solids on layer 'S'.", messages)

        ' Layer X holds nothing at all, and the surface job reports that in its own wording.
        messages = MessagesOf(Sub() result = New AcScriptObjects_PrireTia_SurfaceToSolid With {.SourceLayer = "X"}.SurfaceToSolid(doc))
        Assert.False(result)
        Assert.Contains("Could not find surfaces on layer 'X'.", messages)
    End Sub

    <Fact>
    Public Sub DeleteExistingErasesEarlierOutputFirst()
        ' The drawing already holds earlier output for S (one line on S_Lowest) and for R (one
        ' solid on R_Solids), plus output of source layer Q.
        Dim doc = OpenDrawing("<Drawing>" & Box &
            "<Line Layer=""S_Lowest"" StartPoint=""0,0"" EndPoint=""1,1"" /><Line Layer=""Q_Lowest"" StartPoint=""0,0"" EndPoint=""1,1"" />" &
            "<Region Layer=""R"" Faces=""0,0,0;1,0,0;1,1,0;0,1,0"" /><Solid3d Layer=""R_Solids"" Faces=""0,0,0;1,0,0;1,1,0"" />" &
            "<Solid3d Layer=""Q_Solids"" Faces=""0,0,0;1,0,0;1,1,0"" /></Drawing>")
        Dim edges As New AcScriptObjects_PrireTia_SolidToLowestEdge With {.SourceLayer = "S"}

        Assert.True(edges.SolidToEdge(doc))
        ' Running twice checks that each run erases the previous output, which is why exactly 4
        ' edges remain and the pre-existing S_Lowest line is gone.
        Assert.True(edges.SolidToEdge(doc))
        Assert.True(New AcScriptObjects_PrireTia_SurfaceToSolid With {.SourceLayer = "R"}.SurfaceToSolid(doc))

        Assert.Equal(4, OnLayer(doc, "S_Lowest").Count)
        ' The old R_Solids solid is replaced, not kept alongside the new one.
        Assert.Single(OnLayer(doc, "R_Solids"))
        ' The output of another source layer with the same suffixes stays.
        Assert.Single(OnLayer(doc, "Q_Lowest"))
        Assert.Single(OnLayer(doc, "Q_Solids"))
        ' With DeleteExisting off, the earlier 4 edges stay and 4 more are added, making 8.
        edges.DeleteExisting = False
        Assert.True(edges.SolidToEdge(doc))
        Assert.Equal(8, OnLayer(doc, "S_Lowest").Count)
    End Sub

    <Fact>
    Public Sub TwoRegionsBecomeOneSolidUpToTheCommonTop()
        ' The two 10 x 10 regions meet at x = 10 but lie at different heights, Z 0 and Z 1.
        Dim doc = OpenDrawing("<Drawing>" &
            "<Region Layer=""T"" Faces=""0,0,0;10,0,0;10,10,0;0,10,0"" />" &
            "<Region Layer=""T"" Faces=""10,0,1;20,0,1;20,10,1;10,10,1"" /></Drawing>")
        Dim item As New AcScriptObjects_PrireTia_SurfaceToSolid With {.SourceLayer = "T", .ZOffset = 5}

        Assert.True(item.SurfaceToSolid(doc))

        Dim solid = Assert.IsType(Of Solid3d)(Assert.Single(OnLayer(doc, "T_Solids")))
        ' Worked numbers: the top is at 1 + 5 + 0.1 = 6.1, so the region at Z 0, moved to 5, is
        ' 1.1 thick, and the region at Z 1, moved to 6, is 0.1 thick. That gives 110 + 10 = 120.
        Assert.Equal(10 * 10 * 1.1 + 10 * 10 * 0.1, solid.MassProperties.Volume, 6)
        Assert.Equal(5.0, solid.GeometricExtents.MinPoint.Z, 6)
        Assert.Equal(6.1, solid.GeometricExtents.MaxPoint.Z, 6)
    End Sub

    <Fact>
    Public Sub MeshFacesInOnePlaneAreUnitedAndOtherObjectsListed()
        ' The first two mesh faces are coplanar 5 x 5 squares at Z 0; the third is a triangle of
        ' area 12.5 at Z 1. The line, with handle 7A, cannot be evaluated.
        Dim doc = OpenDrawing("<Drawing>" &
            "<PolyFaceMesh Layer=""T"" Faces=""0,0,0;5,0,0;5,5,0;0,5,0|5,0,0;10,0,0;10,5,0;5,5,0|0,10,1;5,10,1;5,15,1"" />" &
            "<Line Handle=""7A"" Layer=""T"" StartPoint=""0,0"" EndPoint=""1,1"" /></Drawing>")
        Dim result As Boolean

        Dim messages = MessagesOf(Sub() result = New AcScriptObjects_PrireTia_SurfaceToSolid With {.SourceLayer = "T"}.SurfaceToSolid(doc))

        ' An object that cannot be evaluated is reported by its handle but does not fail the run.
        Assert.True(result)
        Assert.Contains("Could not evaluate objects with the following handles: 7A", messages)
        Dim solid As Solid3d = Assert.Single(OnLayer(doc, "T_Solids"))
        ' The united 50-unit area at Z 0 reaches up to the common top, 1.1 above it, and the
        ' triangle at Z 1 is 0.1 thick: 55 + 1.25.
        Assert.Equal(50 * 1.1 + 12.5 * 0.1, solid.MassProperties.Volume, 6)
    End Sub

    <Fact>
    Public Sub MeshFaceWithoutAreaKeepsTheFacesUnitedBefore()
        ' The third face has collinear corners (0,0,0), (5,0,0) and (10,0,0), so it has no area.
        Dim doc = OpenDrawing("<Drawing>" &
            "<PolyFaceMesh Layer=""T"" Faces=""0,0,0;5,0,0;5,5,0;0,5,0|5,0,0;10,0,0;10,5,0;5,5,0|0,0,0;5,0,0;10,0,0"" /></Drawing>")

        Assert.True(New AcScriptObjects_PrireTia_SurfaceToSolid With {.SourceLayer = "T"}.SurfaceToSolid(doc))

        Dim solid As Solid3d = Assert.Single(OnLayer(doc, "T_Solids"))
        ' Only the two united squares remain, with all faces at Z 0, so the solid is 50 × 0.1.
        Assert.Equal(50 * 0.1, solid.MassProperties.Volume, 6)
    End Sub

End Class
