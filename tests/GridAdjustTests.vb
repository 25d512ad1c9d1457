Imports Bricscad.ApplicationServices
Imports Teigha.DatabaseServices
Imports TORTERIO.CBox

''' <summary>Grid adjustment and Enhanced grid adjustment on the grid of GridTests.TenByFive (node P at 5.196, 3).</summary>
Public Class GridAdjustTests

    Private Const Px As Double = 5.196152422706631

    ''' <summary>GridTests.TenByFive with the angle line at 0 degrees: the nodes lie at whole coordinates.</summary>
    Private Shared ReadOnly Level As String = GridTests.TenByFive.Replace("0.866025403784439,0.5", "1,0")

    Private Shared Function MakeLevelGrid(more As String) As Document
        Dim doc = OpenDrawing(Level.Replace("</Drawing>", more & "</Drawing>"))
        Assert.True(New AcScriptObjects_PrireTia_CreateGrid().createGrid(doc))
        Return doc
    End Function

    ''' <summary>The Display grid marker at the node (x, y).</summary>
    Private Shared Function NodeRef(db As Database, x As Double, y As Double) As BlockReference
        Return ModelSpace(db).OfType(Of BlockReference)().Single(Function(r) r.Layer = "CBoxRasterBlock" AndAlso Math.Abs(r.Position.X - x) < 0.001 AndAlso Math.Abs(r.Position.Y - y) < 0.001)
    End Function

    ''' <summary>Runs the Grid adjustment job on the document's grid, picking every marker.</summary>
    Friend Shared Function Adjusted(doc As Document, job As AcScriptObjects_PrireTia_AdjustGridHeights) As Document
        Answering(Sub() Assert.True(job.adjustGridHeights(doc)), "ALL")
        Return doc
    End Function

    ''' <summary>Runs Grid adjustment on the document, picking every marker, then Display grid.</summary>
    Private Shared Sub AdjustAndDisplay(doc As Document, job As AcScriptObjects_PrireTia_AdjustGridHeights, ParamArray more As CBoxBase())
        Adjusted(doc, job)
        For Each item As CBoxBase In more
            Assert.True(item.executeFunction(doc))
        Next
        Assert.True(New AcScriptObjects_PrireTia_DisplayGrid().displayGrid(doc))
    End Sub

    ''' <summary>Three circles at depths -1, -2 and -3; nodes inside a circle take its depth, colours run yellow (highest) to red (deepest).</summary>
    <Fact>
    Public Sub CboxHeightsFollowTheMarkers()
        Dim path = NewPath(".dwg")
        IO.File.WriteAllText(path, GridTests.TenByFive.Replace("</Drawing>",
            "<Circle Layer=""CBoxExcelPnt"" Center=""2,2,-1"" Radius=""0.5"" /><Circle Layer=""CBoxExcelPnt"" Center=""5,3,-2"" Radius=""0.5"" />" &
            "<Circle Layer=""CBoxExcelPnt"" Center=""8,2,-3"" Radius=""0.5"" /></Drawing>"))

        RunCommandLine(path, "CBOX", "Grid Creation", "", "CBOX", "Grid Adjustment", "", "ALL", "CBOX", "Display Grid", "", "QSAVE")

        Dim saved As Database = ReadDrawing(path)
        Dim shallow = NodeRef(saved, 2.098076211353315, 2.36602540378444), deep = NodeRef(saved, 7.928203230275509, 2.267949192431123)
        Assert.Equal({-1.0, -2.0, -3.0}, {shallow.Position.Z, NodeRef(saved, Px, 3).Position.Z, deep.Position.Z})
        Assert.All(ModelSpace(saved).OfType(Of BlockReference)(), Sub(r) Assert.InRange(r.Position.Z, -3.0, -1.0))
        Assert.Equal("255,255,0", shallow.Color.ToString())
        Assert.Equal("255,0,0", deep.Color.ToString())
    End Sub

    ''' <summary>
    ''' Two units from P: a block holding a circle of radius 1 at depth -1; three units from P the
    ''' centre of a square at -4 whose edge is two units away. Formula 1 weighs the centres by 1/2
    ''' and 1/3, formula 2 the outlines by 1/1 and 1/2.
    ''' </summary>
    <Theory, InlineData(1, -2.2), InlineData(2, -2.0)>
    Public Sub FormulasWeighMarkerCentresOrOutlines(formula As Integer, expected As Double)
        Dim doc = GridTests.MakeGrid(
            "<BlockTable><BlockTableRecord Name=""Depth""><Circle Radius=""1"" /></BlockTableRecord></BlockTable>" &
            "<BlockReference Layer=""CBoxExcelPnt"" Name=""Depth"" Position=""3.464101615137754,2,-1"" />" &
            "<Polyline Layer=""CBoxExcelPnt"" Closed=""true"" Elevation=""-4"" Vertices=""7.196152422706631,2;9.196152422706631,2;9.196152422706631,4;7.196152422706631,4"" />")

        AdjustAndDisplay(doc, New AcScriptObjects_PrireTia_AdjustGridHeights With {.FormulaSwitch = formula})

        Assert.Equal(expected, NodeRef(doc.Database, Px, 3).Position.Z, 9)
    End Sub

    ''' <summary>Only node (5,3) at -7: smoothed from the heights before the run, 16·(-7)/112 there, half that beside it, 0 outside the 5 x 5 window; colours over the final range.</summary>
    <Fact>
    Public Sub EnhancedAdjustmentSmoothsASingleLoweredNode()
        For Each multithread As Boolean In {False, True}
            Dim doc = MakeLevelGrid("<Circle Layer=""CBoxExcelPnt"" Center=""5,2.5,0"" Radius=""20"" /><Circle Layer=""CBoxExcelPnt"" Center=""5,3,-7"" Radius=""0.3"" />")

            AdjustAndDisplay(doc, New AcScriptObjects_PrireTia_AdjustGridHeights(),
                             New AcScriptObjects_PrireTia_EnhancedGridHeightAdjustment With {.Multithread = multithread})

            Dim nodes = {NodeRef(doc.Database, 5, 3), NodeRef(doc.Database, 4, 3), NodeRef(doc.Database, 6, 3), NodeRef(doc.Database, 10, 0)}
            Assert.Equal({-1.0, -0.5, -0.5, 0.0}, nodes.Select(Function(r) r.Position.Z))
            Assert.Equal({"255,0,0", "255,128,0", "255,128,0", "255,255,0"}, nodes.Select(Function(r) r.Color.ToString()))
        Next
    End Sub

    ''' <summary>Circles, a point, a block holding a circle and a polyline at an elevation: the second run starts from the adjusted nodes.</summary>
    <Fact>
    Public Sub SecondAdjustmentGivesTheFirstHeights()
        Dim doc = MakeLevelGrid(
            "<BlockTable><BlockTableRecord Name=""Depth""><Circle Radius=""1"" /></BlockTableRecord></BlockTable>" &
            "<BlockReference Layer=""CBoxExcelPnt"" Name=""Depth"" Position=""7,4,-1.5"" /><Circle Layer=""CBoxExcelPnt"" Center=""2,2,-1"" Radius=""0.5"" />" &
            "<DBPoint Layer=""CBoxExcelPnt"" Position=""8.5,1.5,-3"" />" &
            "<Polyline Layer=""CBoxExcelPnt"" Closed=""true"" Elevation=""-2.5"" Vertices=""1,3.5;3,3.5;3,4.5;1,4.5"" />")

        AdjustAndDisplay(doc, New AcScriptObjects_PrireTia_AdjustGridHeights())
        AdjustAndDisplay(doc, New AcScriptObjects_PrireTia_AdjustGridHeights())

        Dim z = ModelSpace(doc.Database).OfType(Of BlockReference)().Where(Function(r) r.Layer = "CBoxRasterBlock").Select(Function(r) r.Position.Z).ToList()
        Assert.Equal(z.Take(64), z.Skip(64))
    End Sub

    ''' <summary>A radius-1 circle at -2 centred on node (5,3) runs through node (4,3).</summary>
    <Fact>
    Public Sub NodeOnAnOutlineTakesTheMarkersHeight()
        Dim doc = MakeLevelGrid("<Circle Layer=""CBoxExcelPnt"" Center=""5,3,-2"" Radius=""1"" /><Circle Layer=""CBoxExcelPnt"" Center=""2,2,-1"" Radius=""0.5"" />")

        AdjustAndDisplay(doc, New AcScriptObjects_PrireTia_AdjustGridHeights())

        Assert.Equal(-2.0, NodeRef(doc.Database, 4, 3).Position.Z, 6)
    End Sub

    ''' <summary>An open line on the marker layer has no centre: it alone leaves the nodes where they were.</summary>
    <Fact>
    Public Sub AMarkerWithoutACentreChangesNoHeight()
        Dim doc = MakeLevelGrid("<Line Layer=""CBoxExcelPnt"" StartPoint=""1,1,-2"" EndPoint=""4,1,-2"" />")

        AdjustAndDisplay(doc, New AcScriptObjects_PrireTia_AdjustGridHeights())

        Assert.Equal(0.0, NodeRef(doc.Database, 5, 3).Position.Z, 9)
    End Sub

    ''' <summary>Two block markers numbered A and B in their attribute PID: each saved grid marker lists both, the nearer first.</summary>
    <Fact>
    Public Sub CboxDisplayedGridCarriesEachNodesReferenceList()
        Dim path = NewPath(".dwg")
        IO.File.WriteAllText(path, Level.Replace("</Drawing>",
            "<BlockTable><BlockTableRecord Name=""Depth""><Circle Radius=""1"" /><AttributeDefinition Tag=""PID"" /></BlockTableRecord></BlockTable>" &
            "<BlockReference Layer=""CBoxExcelPnt"" Name=""Depth"" Position=""2,2,-1""><AttributeReference Tag=""PID"" TextString=""A"" /></BlockReference>" &
            "<BlockReference Layer=""CBoxExcelPnt"" Name=""Depth"" Position=""8,3,-2""><AttributeReference Tag=""PID"" TextString=""B"" /></BlockReference></Drawing>"))

        RunCommandLine(path, "CBOX", "Grid Creation", "", "CBOX", "Grid Adjustment", "DepthPointIDAttrName=PID", "", "ALL", "CBOX", "Display Grid", "", "QSAVE")

        Dim saved As Database = ReadDrawing(path)
        Dim grid = ModelSpace(saved).OfType(Of BlockReference)().Where(Function(r) r.Layer = "CBoxRasterBlock").ToList()
        Assert.Equal(64, grid.Count)
        Assert.All(grid, Sub(r)
                             Dim p = r.Position
                             Dim nearerA = (p.X - 2) ^ 2 + (p.Y - 2) ^ 2 < (p.X - 8) ^ 2 + (p.Y - 3) ^ 2
                             Assert.Equal(If(nearerA, "A;B", "B;A"), Look(Of AttributeReference)(r.AttributeCollection(1)).TextString)
                         End Sub)
    End Sub

    <Fact>
    Public Sub BothNeedAGridOfThisDrawing()
        Dim doc = OpenDrawing(GridTests.TenByFive)
        Dim results As New List(Of Boolean)
        Dim messages = MessagesOf(Sub()
                                      results.Add(New AcScriptObjects_PrireTia_AdjustGridHeights().executeFunction(doc))
                                      results.Add(New AcScriptObjects_PrireTia_EnhancedGridHeightAdjustment().executeFunction(doc))
                                  End Sub)

        Assert.Equal({False, False}, results)
        Assert.Equal(2, messages.Split({"Function to evaluate raster points was not started for this dwg-file (or failed)."}, StringSplitOptions.None).Length - 1)
    End Sub

End Class
