Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports TORTERIO.CBox

''' <summary>
''' Tests for the 3D cross-section work function, which cuts a model file at a template block and
''' writes the outlines into a target drawing, and for two test commands.
''' </summary>
Public Class Crossection3DTests

    ''' <summary>
    ''' xUnit creates a new instance for each test, so each test writes its files into its own fresh
    ''' directory.
    ''' </summary>
    Private ReadOnly Dir As String = IO.Directory.CreateDirectory(NewPath("")).FullName

    ''' <summary>An axis-parallel box on the layer as a Solid3d element.</summary>
    Private Shared Function Box(layer As String, x0 As Double, y0 As Double, x1 As Double, y1 As Double, h As Double) As String
        ' Corners 0 to 3 are the bottom at z = 0 and corners 4 to 7 are the top at z = h, in the
        ' same order.
        Dim c = {x0 & "," & y0 & ",0", x1 & "," & y0 & ",0", x1 & "," & y1 & ",0", x0 & "," & y1 & ",0",
                 x0 & "," & y0 & "," & h, x1 & "," & y0 & "," & h, x1 & "," & y1 & "," & h, x0 & "," & y1 & "," & h}
        ' Each face string lists four corner digits; AscW(ch) - 48 turns the character '5' into
        ' index 5. Points are joined with ";" and faces with "|".
        Dim faces = {"0321", "4567", "0154", "3762", "0473", "1265"}.Select(Function(q) String.Join(";", q.Select(Function(ch) c(AscW(ch) - 48))))
        Return "<Solid3d Layer=""" & layer & """ Faces=""" & String.Join("|", faces) & """ />"
    End Function

    ''' <summary>
    ''' Writes the model (two boxes, and model after them) and the 2D template (reference block at
    ''' 1000,500), and opens a drawing with a template block looking +X through both boxes at x = 50,
    ''' its attributes as given.
    ''' </summary>
    Private Function Open(direction As String, targetDir As String, Optional blocks As String = "", Optional model As String = "") As Bricscad.ApplicationServices.Document
        ' Box 1 spans y 0..50 with height 30, and box 2 spans y 80..120 with height 60; both cross
        ' the cut plane x = 50.
        IO.File.WriteAllText(IO.Path.Combine(Dir, "model.dwg"), "<Drawing>" & Box("Steel", 0, 0, 100, 50, 30) & Box("Steel", 0, 80, 100, 120, 60) & model & "</Drawing>")
        IO.File.WriteAllText(IO.Path.Combine(Dir, "ref2d.dwg"), "<Drawing><BlockTable><BlockTableRecord Name=""Mark"" /></BlockTable>" &
                             "<BlockReference Layer=""Refs"" Name=""Mark"" Position=""1000,500,0"" /></Drawing>")
        ' These are tag/value pairs: source file, target folder, target name "out", view
        ' direction, and the folder and file name of the reference template.
        Dim atts = {"QUELLE_DATEINAMEN", IO.Path.Combine(Dir, "model.dwg"), "ZIEL_DATEIPFAD", targetDir, "ZIEL_DATEINAME", "out",
                    "RICHTUNG", direction, "REF_PFAD", Dir, "REF_NAME", "ref2d.dwg"}
        ' The template reference sits at x = 50 with normal +X and scale 140,80,200; its six
        ' invisible attributes are taken from atts(2i) and atts(2i+1).
        Return OpenDrawing("<Drawing><BlockTable><BlockTableRecord Name=""Schnittblock""><Line EndPoint=""1,1,1"" /></BlockTableRecord>" & blocks & "</BlockTable>" &
            "<BlockReference Layer=""T"" Name=""Schnittblock"" Position=""50,-5,-5"" Normal=""1,0,0"" ScaleFactors=""140,80,200"">" &
            String.Concat(Enumerable.Range(0, 6).Select(Function(i) "<AttributeReference Invisible=""true"" Tag=""" & atts(2 * i) & """ TextString=""" & atts(2 * i + 1) & """ />")) &
            "</BlockReference></Drawing>")
    End Function

    ''' <summary>
    ''' Returns the name of every record in the given symbol table, in table order.
    ''' </summary>
    Private Shared Function Names(table As ObjectId) As String()
        Return Look(Of SymbolTable)(table).Cast(Of ObjectId).Select(Function(id) Look(Of SymbolTableRecord)(id).Name).ToArray()
    End Function

    <Fact>
    Public Sub WritesTheBoxesOutlinesAsABlockAtTheReferenceBlockTurnedForTheDirection()
        Dim doc = Open("+X", Dir)
        Dim layers = Names(doc.Database.LayerTableId)
        ' The linetype is given in lower case, yet HIDDEN is found, so the name lookup ignores
        ' case.
        Dim item As New AcScriptObjects_Crossection3D With {.HiddenLinetype = "hidden", .TargetRefBlockLayer = "Refs"}

        Assert.True(item.Crossection3D(doc))

        Dim db As Database = ReadDrawing(IO.Path.Combine(Dir, "out.dwg"))
        Dim ref = ModelSpace(db).OfType(Of BlockReference).Single(Function(r) r.Layer = "SectionInsert")
        Dim parts = Look(Of BlockTableRecord)(ref.BlockTableRecord).Cast(Of ObjectId).Select(Function(id) Look(Of Entity)(id)).ToList()
        ' Each piece goes on its source layer with "_Schnittgeometrie" appended.
        Assert.All(parts, Sub(e) Assert.Equal("Steel_Schnittgeometrie", e.Layer))
        ' Cut at x = 50 and seen along +X: world (y, z) lands at (1000 + z, y) in the template.
        Dim corners = parts.OfType(Of Line).Select(Function(l) l.StartPoint.TransformBy(ref.BlockTransform)).
            Select(Function(p) Math.Round(p.X) & "," & Math.Round(p.Y) & "," & Math.Round(p.Z)).Distinct().OrderBy(Function(s) s)
        ' These are the strings sorted as text, so "1000,120,0" comes before "1000,50,0"; box 1
        ' spans z 0..30 and y 0..50, and box 2 spans z 0..60 and y 80..120.
        Assert.Equal({"1000,0,0", "1000,120,0", "1000,50,0", "1000,80,0", "1030,0,0", "1030,50,0", "1060,120,0", "1060,80,0"}, corners)
        ' The hatch areas are the two cut rectangles: 50 x 30 = 1500 and 40 x 60 = 2400.
        Assert.Equal({1500.0, 2400.0}, parts.OfType(Of Hatch).Select(Function(h) Math.Round(h.Area, 6)))
        ' The active drawing keeps only the linetype.
        Assert.Equal(layers, Names(doc.Database.LayerTableId))
        ' Blocks brought in during the run do not stay in the active drawing; anonymous "*"
        ' records are left out of the comparison.
        Assert.Equal({"Schnittblock"}, Names(doc.Database.BlockTableId).Where(Function(n) Not n.StartsWith("*")))
        Assert.Contains("HIDDEN", Names(doc.Database.LinetypeTableId))
        ' Model space still holds only the template reference.
        Assert.Single(ModelSpace(doc.Database))
    End Sub

    <Fact>
    Public Sub ABlockAlreadyNamedLikeTheModelIsCut()
        ' A block named like the model file, holding only box 1, is already defined in the active
        ' drawing.
        Dim doc = Open("+X", Dir, "<BlockTableRecord Name=""model"">" & Box("Steel", 0, 0, 100, 50, 30) & "</BlockTableRecord>")

        Assert.True(New AcScriptObjects_Crossection3D With {.HiddenLinetype = "HIDDEN", .TargetRefBlockLayer = "Refs"}.Crossection3D(doc))

        Dim db As Database = ReadDrawing(IO.Path.Combine(Dir, "out.dwg"))
        Dim ref = ModelSpace(db).OfType(Of BlockReference).Single(Function(r) r.Layer = "SectionInsert")
        Dim hatch = Look(Of BlockTableRecord)(ref.BlockTableRecord).Cast(Of ObjectId).Select(Function(id) Look(Of Entity)(id)).OfType(Of Hatch).Single()
        ' A single hatch of 1500 means the existing block's content was cut instead of the two
        ' boxes in the file.
        Assert.Equal(1500.0, hatch.Area, 6)
        Assert.Single(ModelSpace(doc.Database))
        Assert.False(Look(Of LayerTable)(doc.Database.LayerTableId).Has("ModelInsert"))
    End Sub

    <Fact>
    Public Sub AModelEntityWithoutExtentsDoesNotStopTheSection()
        ' An unbounded ray is appended to the model file.
        Dim doc = Open("+X", Dir, model:="<Ray Layer=""Aux"" BasePoint=""0,0,0"" UnitDir=""1,0,0"" />")

        Assert.True(New AcScriptObjects_Crossection3D With {.HiddenLinetype = "HIDDEN", .TargetRefBlockLayer = "Refs"}.Crossection3D(doc))

        Dim db As Database = ReadDrawing(IO.Path.Combine(Dir, "out.dwg"))
        Dim ref = ModelSpace(db).OfType(Of BlockReference).Single(Function(r) r.Layer = "SectionInsert")
        Dim hatches = Look(Of BlockTableRecord)(ref.BlockTableRecord).Cast(Of ObjectId).Select(Function(id) Look(Of Entity)(id)).OfType(Of Hatch)
        ' Both box sections are still produced despite the ray.
        Assert.Equal({1500.0, 2400.0}, hatches.Select(Function(h) Math.Round(h.Area, 6)))
    End Sub

    <Fact>
    Public Sub InvalidTemplateBlockIsReportedAndWritesNothing()
        ' This setup gives an unknown direction and a target folder that does not exist.
        Dim doc = Open("sideways", IO.Path.Combine(Dir, "missing"))
        Dim item As New AcScriptObjects_Crossection3D With {.HiddenLinetype = "HIDDEN", .TargetRefBlockLayer = "Refs"}

        Dim messages = MessagesOf(Sub() item.Crossection3D(doc))

        ' Each bad attribute is reported on its own, then the block is reported by handle.
        Assert.Contains("Target directory '" & IO.Path.Combine(Dir, "missing") & "' not found.", messages)
        Assert.Contains("Unknown view direction 'sideways'.", messages)
        Assert.Contains("Invalid data in block with handle '", messages)
        Assert.False(IO.File.Exists(IO.Path.Combine(Dir, "missing", "out.dwg")))
        Assert.Single(ModelSpace(doc.Database))
    End Sub

    <Fact>
    Public Sub HiddenLinetypeMustBeSetAndFoundInTheLinetypeFile()
        Dim doc = Open("+X", Dir)
        For Each name In {"", "NOSUCH"}
            Dim result As Boolean = True
            Dim messages = MessagesOf(Sub() result = New AcScriptObjects_Crossection3D With {.HiddenLinetype = name}.Crossection3D(doc))

            Assert.False(result)
            ' Both the empty name and an unknown name stop the run with this message.
            Assert.Contains("Linentyp '" & name & "' does not exist, function stopped", messages)
            Assert.False(IO.File.Exists(IO.Path.Combine(Dir, "out.dwg")))
        Next
    End Sub

    <Fact>
    Public Sub SectionTestCommandDrawsTheCutOfEachPickedSolidAndPassesOverTheRest()
        Dim path = NewPath(".dwg")
        ' Solid A0 spans x 0..10 and y -5..5 with height 3; line A3 is not a solid.
        IO.File.WriteAllText(path, "<Drawing>" & Box("S", 0, -5, 10, 5, 3).Replace("<Solid3d", "<Solid3d Handle=""A0""") &
                             "<Line Handle=""A3"" StartPoint=""0,-9"" EndPoint=""9,9"" /></Drawing>")

        ' Both handles are picked in one answer.
        RunCommandLine(path, "BCAD_SectionTest", "A0 A3", "QSAVE")

        Dim db As Database = ReadDrawing(path)
        Dim ents = ModelSpace(db)
        ' The cut in the plane y = 0 is 10 x 3.
        Assert.Equal(10 * 3, ents.OfType(Of Hatch).Single(Function(h) h.Layer = "Section_BG").Area, 6)
        ' Lines on layer 0, including A3, are left out.
        Dim lines = ents.OfType(Of Line).Where(Function(l) l.Layer <> "0").ToList()
        ' The four lines are the cut rectangle's outline, all lying at Y = 0.
        Assert.Equal(4, lines.Count)
        Assert.All(lines, Sub(l) Assert.True(l.Layer = "Section_Fill" AndAlso l.StartPoint.Y = 0 AndAlso l.EndPoint.Y = 0))
    End Sub

    <Fact>
    Public Sub LoadUnloadXRefTestCommandAttachesTheFixedDrawingFromTheWorkingFolderAndRemovesIt()
        Dim cwd = Environment.CurrentDirectory
        Environment.CurrentDirectory = Dir
        Try
            ' The command loads this fixed path, so the test creates it before running.
            IO.Directory.CreateDirectory("C:/Work/ixlano/3D_Schnitt")
            IO.File.WriteAllText("C:/Work/ixlano/3D_Schnitt/E4_20220613.dwg", "<Drawing>" & Box("S", 0, 0, 1, 1, 1) & "</Drawing>")
            Dim path = IO.Path.Combine(Dir, "host.dwg")
            ' A Section entity B0 in the host drawing is what the command is given.
            IO.File.WriteAllText(path, "<Drawing><Section Handle=""B0"" Vertices=""0,0,0;1,0,0"" /></Drawing>")

            RunCommandLine(path, "BCAD_LoadUnloadXRefTest", "B0", "QSAVE")

            Dim db As Database = ReadDrawing(path)
            ' After the run, only the temporary block remains among named blocks and the attached
            ' drawing is gone.
            Assert.Equal({"tempblock"}, Names(db.BlockTableId).Where(Function(n) Not n.StartsWith("*")))
            Assert.All(ModelSpace(db).OfType(Of BlockReference), Sub(r) Assert.Equal("tempblock", r.Name))
        Finally
            ' Restoring the working folder keeps later tests in the same process unaffected.
            Environment.CurrentDirectory = cwd
        End Try
    End Sub

End Class
