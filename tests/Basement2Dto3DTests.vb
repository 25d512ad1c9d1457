Imports Teigha.DatabaseServices
Imports TORTERIO.CBox

''' <summary>
''' Tests for the Basement 2D to 3D work function: manual mode 0 (segment and text picked in pairs),
''' mode 1 (sloped rectangle over a diagonal line), and the automatic mode started through the CBOX
''' command line.
''' </summary>
Public Class Basement2Dto3DTests

    ''' <summary>
    ''' A 10 x 5 closed rectangle with one height text below its bottom edge and one above its top
    ''' edge; the tests read the comma as the decimal mark, so 1,50 is 1.5.
    ''' </summary>
    Private Const Plan As String =
        "<Polyline Handle=""A0"" Layer=""LineLayer"" Closed=""true"" Vertices=""0,0;10,0;10,5;0,5"" />" &
        "<DBText Handle=""A1"" Position=""5,-1"" TextString=""FUK= 1,50"" />" &
        "<DBText Handle=""A2"" Position=""5,6"" TextString=""FUK= 2,00"" />"

    ''' <summary>
    ''' A diagonal from (0,0) to (4,3) plus one text with the given rotation; 0.6435011087932844 is
    ''' atan(3/4), the direction of the line, so that text runs along it.
    ''' </summary>
    Private Shared Function Diagonal(rotation As String, text As String) As String
        Return "<Line Handle=""A0"" StartPoint=""0,0"" EndPoint=""4,3"" />" &
               "<DBText Handle=""A1"" Position=""1,1"" Rotation=""" & rotation & """ TextString=""" & text & """ />"
    End Function

    ''' <summary>Each 3D polyline of model space as "layer: (vertices) [closed]".</summary>
    Private Shared Function Polys(db As Database) As List(Of String)
        ' For a closed Polyline3d, EndParam equals the vertex count, so range 0..EndParam-1 yields
        ' each vertex once; an open one needs one more (a two-point open polyline has EndParam 1,
        ' giving parameters 0 and 1).
        Return ModelSpace(db).OfType(Of Polyline3d)().Select(Function(p) p.Layer & ": " &
            String.Join(" ", Enumerable.Range(0, CInt(p.EndParam) + If(p.Closed, 0, 1)).Select(Function(i) p.GetPointAtParameter(i))) & If(p.Closed, " closed", "")).ToList()
    End Function

    ''' <summary>Runs the work function on the drawing with the typed answers; returns the 3D polylines made.</summary>
    Private Shared Function Run(item As AcScriptObjects_PrireTia_Basement2Dto3D, xml As String, ParamArray answers As String()) As List(Of String)
        Dim doc = OpenDrawing("<Drawing>" & xml & "</Drawing>")
        ' The answers are consumed in order by the prompts the work function raises while it runs
        ' on the opened drawing.
        Answering(Sub() item.Basement2Dto3D(doc), answers)
        Return Polys(doc.Database)
    End Function

    <Fact>
    Public Sub Mode0RaisesEachPickedSegmentByItsText()
        ' Each edge pick names the polyline handle and a point on the edge, followed by the handle
        ' of the text that holds its height.
        Dim made = Run(New AcScriptObjects_PrireTia_Basement2Dto3D, Plan, "A0 5,0,0", "A1", "A0 5,5,0", "A2")

        ' The bottom edge's vertices get 1.5 and the top edge's get 2; the result is closed and on
        ' layer 0.
        Assert.Equal({"0: (0,0,1.5) (10,0,1.5) (10,5,2) (0,5,2) closed"}, made)
        ' Removing the Closed attribute gives the same closed output, so the result's closure does
        ' not follow the input polyline.
        Assert.Equal(made, Run(New AcScriptObjects_PrireTia_Basement2Dto3D, Plan.Replace(" Closed=""true""", ""), "A0 5,0,0", "A1", "A0 5,5,0", "A2"))
        ' Cancelling the last prompt discards the lift already chosen for the first edge, and
        ' nothing is drawn.
        Assert.Empty(Run(New AcScriptObjects_PrireTia_Basement2Dto3D, Plan, "A0 5,0,0", "A1", "A0 5,5,0", "*Cancel*"))
    End Sub

    <Fact>
    Public Sub Mode1DrawsSlopedRectangleAndLevelsThePickedEdge()
        Dim item As New AcScriptObjects_PrireTia_Basement2Dto3D With {.SelectMode = 1}
        Dim along As String = Diagonal("0.6435011087932844", "FUK= 1,50 bis 2,00")

        ' The rectangle covers the line's extents (0,0)-(4,3); the picked point 2,3 lies on the
        ' edge y = 3, which holds the diagonal's end and stays level at 2, while the opposite edge
        ' y = 0 takes 1.5.
        Assert.Equal({"0: (0,0,1.5) (0,3,2) (4,3,2) (4,0,1.5) closed"}, Run(item, along, "A0", "A1", "2,3"))
        ' Picking 0,1.5 levels the edge x = 0 instead, which holds the diagonal's start (0,0), so
        ' it gets 1.5 and the slope now runs along X.
        Assert.Equal({"0: (0,0,1.5) (0,3,1.5) (4,3,2) (4,0,2) closed"}, Run(item, along, "A0", "A1", "0,1.5"))
        ' Cancelling the edge pick draws nothing.
        Assert.Empty(Run(item, along, "A0", "A1", "*Cancel*"))
    End Sub

    <Fact>
    Public Sub Mode1TextAgainstTheDiagonalStartsAtItsEnd()
        Dim item As New AcScriptObjects_PrireTia_Basement2Dto3D With {.SelectMode = 1}

        ' With rotation 0 the text does not run along the line, so the heights are read from its
        ' end: x = 4 gets 1.5 and the picked edge x = 0 gets 2; the prefix and "BIS" are matched
        ' in any case.
        Assert.Equal({"0: (4,3,1.5) (4,0,1.5) (0,0,2) (0,3,2) closed"}, Run(item, Diagonal("0", "fuk=1,5 BIS 2"), "A0", "A1", "0,1.5"))
    End Sub

    <Fact>
    Public Sub AutomaticModeFromCboxRaisesSegmentsByTheTextNearestToTheirArrows()
        Dim path = NewPath(".dwg")
        ' Arrow blocks mark the bottom edge (5,0), the right edge (10,2.5) and the separate line
        ' (25,0); each marked segment takes the height of the nearest text, which may be DBText or
        ' MText.
        IO.File.WriteAllText(path, "<Drawing><BlockTable><BlockTableRecord Name=""Arrow"" /></BlockTable>" &
            "<Polyline Layer=""LineLayer"" Closed=""true"" Vertices=""0,0;10,0;10,5;0,5"" />" &
            "<Line Layer=""LineLayer"" StartPoint=""20,0"" EndPoint=""30,0"" />" &
            "<BlockReference Layer=""ArrowLayer"" Name=""Arrow"" Position=""5,0"" />" &
            "<BlockReference Layer=""ArrowLayer"" Name=""Arrow"" Position=""10,2.5"" />" &
            "<BlockReference Layer=""ArrowLayer"" Name=""Arrow"" Position=""25,0"" />" &
            "<DBText Layer=""TextLayer"" Position=""5,-1"" TextString=""FUK= 1,50"" />" &
            "<MText Layer=""TextLayer"" Location=""11,3"" Contents=""FUK= 2,00"" />" &
            "<DBText Layer=""TextLayer"" Position=""25,1"" TextString=""FUK= 3"" /></Drawing>")

        ' The empty answer accepts the ManualSelect=False setting, and QSAVE writes the drawing so
        ' it can be read back.
        RunCommandLine(path, "CBOX", "Basement 2D to 3D", "ManualSelect=False", "", "QSAVE")

        Dim saved As Database = ReadDrawing(path)
        ' Each marked segment gets its own pair of vertices, so the corner (10,0) appears twice,
        ' at 1.5 and at 2; vertex (0,5) belongs to no marked segment and stays at 0.
        Assert.Equal({"TEMPLAYER: (0,0,1.5) (10,0,1.5) (10,0,2) (10,5,2) (0,5,0) closed", "TEMPLAYER: (20,0,3) (30,0,3)"}, Polys(saved))
    End Sub

    <Fact>
    Public Sub HeightTextIsReadAfterTheLastPrefixInAnyCaseAndIsZeroWithoutIt()
        Dim xml As String = "<BlockTable><BlockTableRecord Name=""Arrow"" /></BlockTable>"
        ' These cases are a lower-case prefix with a unit after the number, two prefixes where the
        ' last one wins (2,5), MText formatting codes around the prefix, and a text with no
        ' prefix, which gives 0.
        Dim texts() As String = {"fuk= 2,35 m", "FUK=1 FUK=2,5", "{\fArial|b1;FUK= 0,75}", "Höhe 3"}
        For i As Integer = 0 To texts.Length - 1
            ' Text i gets its own 10-unit line at x = 100 i, with an arrow at the line's midpoint
            ' and the text 3 units above it.
            xml &= "<Line Layer=""LineLayer"" StartPoint=""" & i * 100 & ",0"" EndPoint=""" & i * 100 + 10 & ",0"" />" &
                   "<BlockReference Layer=""ArrowLayer"" Name=""Arrow"" Position=""" & i * 100 + 5 & ",0"" />" &
                   "<MText Layer=""TextLayer"" Location=""" & i * 100 + 5 & ",3"" Contents=""" & texts(i) & """ />"
        Next

        Dim made = Run(New AcScriptObjects_PrireTia_Basement2Dto3D With {.ManualSelect = False}, xml)

        ' Splitting "TEMPLAYER: (x,0,z) ..." on commas and ")" leaves the first vertex's Z at
        ' index 2, e.g. "(100,0,2.5)" gives "2.5".
        Assert.Equal({2.35, 2.5, 0.75, 0}, made.Select(Function(p) Double.Parse(p.Split(","c, ")"c)(2), Globalization.CultureInfo.InvariantCulture)))
    End Sub

    <Fact>
    Public Sub Mode0ClosingEdgeRaisesBothItsVertices()
        ' The left edge at x = 20 is the closing segment (20,6)-(20,0); the text beside the right
        ' edge carries no prefix.
        Dim xml As String = "<Polyline Handle=""A0"" Closed=""true"" Vertices=""20,0;30,0;30,6;20,6"" />" &
            "<DBText Handle=""A1"" Position=""19,3"" TextString=""fuk=0,75"" /><DBText Handle=""A2"" Position=""31,3"" TextString=""Kante"" />"

        Dim made = Run(New AcScriptObjects_PrireTia_Basement2Dto3D, xml, "A0 20,3", "A1", "A0 30,3", "A2")

        ' Both ends of the closing edge, the first and the last vertex, get 0.75; the right edge
        ' reads 0 from its prefix-less text.
        Assert.Equal({"0: (20,0,0.75) (30,0,0) (30,6,0) (20,6,0.75) closed"}, made)
    End Sub

End Class
