Imports Teigha.DatabaseServices
Imports TORTERIO.CBox

''' <summary>
''' Draw grid in 3D on the grid of GridTests.TenByFive adjusted to a slope: two thin depth markers,
''' at height 0.06 (inner edge x = 0.2) and 2.94 (x = 9.8), with every node between them, give each
''' node Z = 0.3 x, so that the contour at a level runs straight along Y at x = level / 0.3.
''' </summary>
Public Class Draw3DGridFacesTests

    Private Const Slope As String =
        "<Polyline Layer=""CBoxExcelPnt"" Closed=""true"" Elevation=""0.06"" Vertices=""0.1,-1;0.2,-1;0.2,6;0.1,6"" />" &
        "<Polyline Layer=""CBoxExcelPnt"" Closed=""true"" Elevation=""2.94"" Vertices=""9.8,-1;9.9,-1;9.9,6;9.8,6"" />"

    ''' <summary>Faces of each style are drawn on their layer through the nodes, quads in the mean colour of their corners.</summary>
    <Theory, InlineData(0, 31), InlineData(1, 62), InlineData(2, 31)>
    Public Sub FacesRunThroughTheAdjustedNodes(style As Integer, count As Integer)
        Dim doc = GridAdjustTests.Adjusted(GridTests.MakeGrid(Slope), New AcScriptObjects_PrireTia_AdjustGridHeights())
        Assert.True(New AcScriptObjects_PrireTia_DisplayGrid().displayGrid(doc))

        Assert.True(New AcScriptObjects_PrireTia_Draw3DGridFaces With {.Draw3DFaces = True, .FaceStyle = style}.drawGrid3D(doc))

        Dim nodes = ModelSpace(doc.Database).OfType(Of BlockReference)().Where(Function(r) r.Layer = "CBoxRasterBlock").ToList()
        Dim faces = ModelSpace(doc.Database).OfType(Of Face)().ToList()
        Assert.Equal(count, faces.Count)
        For Each f In faces
            Assert.Equal("CBoxRasterFace", f.Layer)
            Dim corners = Enumerable.Range(0, 4).Select(Function(i) f.GetVertexAt(CShort(i))).Distinct().
                Select(Function(p) nodes.Single(Function(r) r.Position.DistanceTo(p) < 0.000000001)).ToList()
            Dim mean = Function(pick As Func(Of Teigha.Colors.Color, Byte)) Math.Round(corners.Average(Function(r) CInt(pick(r.Color))))
            If style <> 1 Then Assert.Equal($"{mean(Function(c) c.Red)},{mean(Function(c) c.Green)},{mean(Function(c) c.Blue)}", f.Color.ToString())
        Next
    End Sub

    ''' <summary>Contours every 0.2, joined across cells, straightened, majors (multiples of 1) on their own layer.</summary>
    <Fact>
    Public Sub CboxContoursLieAtTheirLevelsJoinedAndStraight()
        Dim path = NewPath(".dwg")
        IO.File.WriteAllText(path, GridTests.TenByFive.Replace("</Drawing>", Slope & "</Drawing>"))

        RunCommandLine(path, "CBOX", "Grid Creation", "", "CBOX", "Grid Adjustment", "", "ALL",
                       "CBOX", "Draw grid in 3D", "CreateContours=true", "ReduceVerCount=true", "", "QSAVE")

        Dim saved As Database = ReadDrawing(path)
        Dim contours = ModelSpace(saved).OfType(Of Polyline)().Where(Function(p) p.Layer.StartsWith("CBoxContour")).ToList()
        Assert.Equal(Enumerable.Range(1, 14).Select(Function(i) i / 5), contours.Select(Function(p) Math.Round(p.Elevation, 9)).Distinct().OrderBy(Function(z) z))
        For Each p In contours
            Dim level = Math.Round(p.Elevation, 9)
            Assert.Equal(If(level Mod 1 = 0, "CBoxContourMjr", "CBoxContourMnr"), p.Layer)
            Assert.Equal(2, p.NumberOfVertices)
            Assert.All({p.StartPoint, p.EndPoint}, Sub(e) Assert.Equal(level / 0.3, e.X, 9))
            Assert.DoesNotContain(contours, Function(q) q IsNot p AndAlso Math.Round(q.Elevation, 9) = level AndAlso
                                      {q.StartPoint, q.EndPoint}.Any(Function(e) e.IsEqualTo(p.StartPoint) OrElse e.IsEqualTo(p.EndPoint)))
        Next
    End Sub

    ''' <summary>Minor 0.3 does not divide major 1: the run is refused with its message and draws nothing, faces included.</summary>
    <Fact>
    Public Sub MajorIntervalMustBeAMultipleOfTheMinorOne()
        Dim doc = GridTests.MakeGrid()
        Dim item As New AcScriptObjects_PrireTia_Draw3DGridFaces With {.Draw3DFaces = True, .CreateContours = True, .ContourIntervalMnr = 0.3}
        Dim drawn As Boolean = True

        Dim messages = MessagesOf(Sub() drawn = item.drawGrid3D(doc))

        Assert.False(drawn)
        Assert.Contains("Major contour interval (1) is not a multiple of minor contour interval (0.3)", messages)
        Assert.Empty(ModelSpace(doc.Database).OfType(Of Face)())
    End Sub

    ''' <summary>
    ''' A valley: a 6 x 6 grid (nodes 1 to 5), circle markers at Z = 0.05 + 0.5 |x + y - 6|. Run twice on the
    ''' grid, style 1 splits the valley cells along x + y = 6 and style 2 starts those quads on it: no triangle v0 v1 v2
    ''' or v0 v2 v3 of a face has corners on both sides of the valley.
    ''' </summary>
    <Fact>
    Public Sub ValleyCellsAreSplitAlongTheValleyOnEveryRun()
        Dim doc = OpenDrawing("<Drawing><Polyline Layer=""CBoxRasterBorder"" Closed=""true"" Vertices=""0,0;0,6;6,6;6,0"" />" &
            "<Line Layer=""CBoxRasterAngle"" StartPoint=""0,0"" EndPoint=""1,0"" />" &
            String.Concat(From x In Enumerable.Range(1, 5) From y In Enumerable.Range(1, 5) Select FormattableString.Invariant(
                $"<Circle Layer=""CBoxExcelPnt"" Center=""{x},{y},{0.05 + 0.5 * Math.Abs(x + y - 6)}"" Radius=""0.2"" />")) & "</Drawing>")
        Assert.True(New AcScriptObjects_PrireTia_CreateGrid().createGrid(doc))
        GridAdjustTests.Adjusted(doc, New AcScriptObjects_PrireTia_AdjustGridHeights())

        For Each style In {1, 2, 1, 2}
            Assert.True(New AcScriptObjects_PrireTia_Draw3DGridFaces With {.Draw3DFaces = True, .FaceStyle = style}.drawGrid3D(doc))
        Next

        Dim faces = ModelSpace(doc.Database).OfType(Of Face)().ToList()
        Assert.Equal(2 * (32 + 16), faces.Count)
        For Each f In faces
            Dim side = Enumerable.Range(0, 4).Select(Function(i) Math.Sign(Math.Round(f.GetVertexAt(CShort(i)).X + f.GetVertexAt(CShort(i)).Y - 6, 9))).ToArray()
            For Each t In {New Integer() {side(0), side(1), side(2)}, New Integer() {side(0), side(2), side(3)}}
                Assert.False(t.Contains(-1) AndAlso t.Contains(1))
            Next
        Next
    End Sub

    ''' <summary>Major interval 0.4 or 2.2 (220.00000000000003 hundredths) on the slope: its multiples (1.2 and 2.0 too) lie on the major layer, the other levels on the minor one.</summary>
    <Theory, InlineData(0.4, "0.4 0.8 1.2 1.6 2 2.4 2.8"), InlineData(2.2, "2.2")>
    Public Sub MultiplesOfTheMajorIntervalLieOnTheMajorLayer(major As Double, majors As String)
        Dim doc = GridAdjustTests.Adjusted(GridTests.MakeGrid(Slope), New AcScriptObjects_PrireTia_AdjustGridHeights())

        Assert.True(New AcScriptObjects_PrireTia_Draw3DGridFaces With {.CreateContours = True, .ContourIntervalMjr = major}.drawGrid3D(doc))

        Dim levels = Function(layer As String) ModelSpace(doc.Database).OfType(Of Polyline)().Where(Function(p) p.Layer = layer).
            Select(Function(p) Math.Round(p.Elevation, 9)).Distinct().OrderBy(Function(z) z)
        Dim expected = majors.Split(" "c).Select(Function(z) Double.Parse(z, Globalization.CultureInfo.InvariantCulture)).ToList()
        Assert.Equal(expected, levels("CBoxContourMjr"))
        Assert.Equal(Enumerable.Range(1, 14).Select(Function(i) i / 5).Except(expected), levels("CBoxContourMnr"))
    End Sub

End Class
