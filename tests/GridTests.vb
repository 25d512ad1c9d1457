Imports Bricscad.ApplicationServices
Imports Teigha.DatabaseServices
Imports TORTERIO.CBox

Public Class GridTests

    ''' <summary>A 10 x 5 border on CBoxRasterBorder and a line at 30 degrees on CBoxRasterAngle.</summary>
    Public Const TenByFive As String =
        "<Drawing><Polyline Layer=""CBoxRasterBorder"" Closed=""true"" Vertices=""0,0;10,0;10,5;0,5"" />" &
        "<Line Layer=""CBoxRasterAngle"" StartPoint=""0,0"" EndPoint=""0.866025403784439,0.5"" /></Drawing>"

    ''' <summary>Opens TenByFive (with more entities, as drawing text) and makes its grid (GridSize 1, 13 x 11 cells, 49 nodes inside) for the grid chain.</summary>
    Public Shared Function MakeGrid(Optional more As String = "") As Document
        ' The extra entities are spliced in just before the closing tag, so they become part of
        ' the same drawing; with the default empty string the drawing is TenByFive unchanged.
        Dim doc = OpenDrawing(TenByFive.Replace("</Drawing>", more & "</Drawing>"))
        ' Every test that starts from MakeGrid depends on createGrid succeeding here, because
        ' display and adjustment work on the grid it leaves in cSharedData.
        Assert.True(New AcScriptObjects_PrireTia_CreateGrid().createGrid(doc))
        Return doc
    End Function

    Private Shared Function GridRefs(db As Database) As List(Of BlockReference)
        ' Only references on layer CBoxRasterBlock count as grid markers, so any other block
        ' reference in the drawing is left out of the counts below.
        Return ModelSpace(db).OfType(Of BlockReference)().Where(Function(r) r.Layer = "CBoxRasterBlock").ToList()
    End Function

    <Fact>
    Public Sub CreateGridKeepsTheTurnedGridForTheDrawing()
        Dim doc As Document = Nothing
        ' doc is assigned inside the lambda, so the messages written while the grid is created are
        ' captured along with the document.
        Dim messages = MessagesOf(Sub() doc = MakeGrid())

        ' 143 is 13 × 11, so every raster point of the array is evaluated, not only the 49 nodes
        ' that lie inside the border.
        Assert.Contains("143 Rasterpoints evaluated.", messages)
        ' The grid kept in shared data must be recognised as belonging to this drawing; the last
        ' test shows display refusing a grid made for another drawing.
        Assert.True(cSharedData.isValid(doc))
        ' Dimension 0 of Arr holds 13 entries and dimension 1 holds 11.
        Assert.Equal({13, 11}, {cSharedData.Arr.GetLength(0), cSharedData.Arr.GetLength(1)})
    End Sub

    <Fact>
    Public Sub DisplayGridMarksEachInsideNodeTurnedAndNumbered()
        Dim doc = MakeGrid()

        Assert.True(New AcScriptObjects_PrireTia_DisplayGrid().displayGrid(doc))

        Dim refs = GridRefs(doc.Database)
        Assert.Equal(49, refs.Count)
        Assert.All(refs, Sub(r)
                             ' The bounds 0.001 to 9.999 and 0.001 to 4.999 leave out nodes lying
                             ' on the 10 x 5 border itself, so they must not get a marker.
                             Assert.InRange(r.Position.X, 0.001, 9.999)
                             Assert.InRange(r.Position.Y, 0.001, 4.999)
                             ' π/6 is 30 degrees, the angle of the CBoxRasterAngle line from (0,0)
                             ' to (0.866…, 0.5), which is (cos 30°, sin 30°).
                             Assert.Equal(Math.PI / 6, r.Rotation, 9)
                             ' ByColor means each marker carries its own colour instead of
                             ' following its layer.
                             Assert.Equal(Teigha.Colors.ColorMethod.ByColor, r.Color.ColorMethod)
                         End Sub)
        Dim ids = refs.Select(Function(r) Look(Of AttributeReference)(r.AttributeCollection(0)).TextString)
        ' Sorting by CInt keeps the order numeric; as plain strings "10" would sort before "2".
        ' Each ID from 0 to 48 must occur exactly once.
        Assert.Equal(Enumerable.Range(0, 49).Select(Function(i) i.ToString()), ids.OrderBy(Function(s) CInt(s)))
        Using tr = doc.Database.TransactionManager.StartTransaction()
            Dim def As BlockTableRecord = tr.GetObject(refs(0).BlockTableRecord, OpenMode.ForRead)
            Assert.Equal("CBoxBlock_QUAD_ID_REF_Pnts", def.Name)
            ' Attribute definitions are listed by tag and every other entity by type name, so the
            ' marker block must hold a polyline followed by the ID and REF_PNTS attributes, in
            ' that order.
            Assert.Equal({"Polyline", "ID", "REF_PNTS"}, def.Cast(Of ObjectId)().Select(Function(id) tr.GetObject(id, OpenMode.ForRead)).
                         Select(Function(o) If(TypeOf o Is AttributeDefinition, CType(o, AttributeDefinition).Tag, o.GetType().Name)))
        End Using
    End Sub

    ''' <summary>Picked clockwise L-shaped border with its notch above (2.5, 2.5): nodes on the border or in the notch are outside.</summary>
    <Fact>
    Public Sub CboxGridFromPickedPointsKeepsNodesInsideAConcaveBorder()
        Dim path = NewPath(".dwg")
        ' The drawing starts empty, so the border and the angle both have to come from the picked
        ' points.
        IO.File.WriteAllText(path, "<Drawing />")

        ' The points (0,0), (0,4), (2.5,4), (2.5,2.5), (4,2.5), (4,0) trace the L clockwise, and
        ' the empty answer ends the border. The points 0,0 and 1,0 give an angle of zero, and
        ' QSAVE writes the markers to the file.
        Dim output = RunCommandLine(path, "CBOX", "Grid Creation", "", "0,0", "0,4", "2.5,4", "2.5,2.5", "4,2.5", "4,0", "", "0,0", "1,0",
                                    "CBOX", "Display Grid", "", "QSAVE")

        Assert.Contains("Select Second Point for Angle", output)
        Dim saved As Database = ReadDrawing(path)
        ' Of the nodes with x from 1 to 3 and y from 1 to 3, only (3,3) is left out, because it
        ' lies in the notch. Nodes at x = 0, x = 4, y = 0 or y = 4 lie on the border.
        Assert.Equal({"1,1", "1,2", "1,3", "2,1", "2,2", "2,3", "3,1", "3,2"},
                     GridRefs(saved).Select(Function(r) $"{r.Position.X},{r.Position.Y}").OrderBy(Function(s) s))
    End Sub

    ''' <summary>A second Grid adjustment with both colours blue leaves every height as it was and turns every node blue.</summary>
    <Fact>
    Public Sub SecondAdjustmentWithOtherColoursRecoloursTheNodes()
        ' The two CBoxExcelPnt circles, centred at Z -1 and Z -3, feed the first adjustment, which
        ' uses the default colours.
        Dim doc = GridAdjustTests.Adjusted(MakeGrid("<Circle Layer=""CBoxExcelPnt"" Center=""2,2,-1"" Radius=""0.5"" /><Circle Layer=""CBoxExcelPnt"" Center=""8,2,-3"" Radius=""0.5"" />"),
                                           New AcScriptObjects_PrireTia_AdjustGridHeights())

        ' With the minimum and maximum colour both set to blue, every node ends up blue whatever
        ' its height.
        GridAdjustTests.Adjusted(doc, New AcScriptObjects_PrireTia_AdjustGridHeights With {.MinColorRGB = Drawing.Color.Blue, .MaxColorRGB = Drawing.Color.Blue})
        Assert.True(New AcScriptObjects_PrireTia_DisplayGrid().displayGrid(doc))

        Assert.All(GridRefs(doc.Database), Sub(r) Assert.Equal("0,0,255", r.Color.ToString()))
    End Sub

    <Fact>
    Public Sub OpenBorderIsRefusedAndDisplayNeedsAGridOfThisDrawing()
        ' A grid is first created for a different drawing, so the shared data holds a grid that
        ' does not belong to doc.
        MakeGrid()
        ' Dropping the Closed attribute leaves the border polyline open.
        Dim doc = OpenDrawing(TenByFive.Replace("Closed=""true""", ""))
        Dim created As Boolean = True, shown As Boolean = True
        Dim messages As String = Nothing
        ' Prompts raised by either call are answered with *Cancel*, so both calls finish without
        ' further input.
        Answering(Sub() messages = MessagesOf(Sub()
                                                  created = New AcScriptObjects_PrireTia_CreateGrid().createGrid(doc)
                                                  shown = New AcScriptObjects_PrireTia_DisplayGrid().displayGrid(doc)
                                              End Sub), "*Cancel*")

        Assert.False(created)
        Assert.False(shown)
        Assert.Contains("Selected border is not closed.", messages)
        ' Display refuses because the grid still held in shared data was made for the first
        ' drawing, not for doc.
        Assert.Contains("DWG was changed since creating the grid, function canceled", messages)
        Assert.Empty(GridRefs(doc.Database))
    End Sub

End Class
