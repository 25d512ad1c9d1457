Imports Teigha.DatabaseServices
Imports Teigha.LayerManager
Imports TORTERIO.CBox

Public Class SymbRotToLayoutTests

    ''' <summary>
    ''' Layer EL has colour 1; layer SAN is not in the layer table. Each reference carries its NR
    ''' attribute 3 units above its position.
    ''' </summary>
    Private Const Drawing As String =
        "<Drawing><LayerTable><LayerTableRecord Name=""EL"" Color=""1"" /></LayerTable><BlockTable>" &
        "<BlockTableRecord Name=""SYM""><Line StartPoint=""0,0"" EndPoint=""4,0"" /><Line StartPoint=""4,0"" EndPoint=""4,2"" />" &
        "<AttributeDefinition Tag=""NR"" Position=""0,3"" /></BlockTableRecord></BlockTable>" &
        "<BlockReference Handle=""A1"" Name=""SYM"" Layer=""EL"" Position=""10,10""><AttributeReference Tag=""NR"" TextString=""1"" Layer=""EL"" Position=""10,13"" /></BlockReference>" &
        "<BlockReference Handle=""A2"" Name=""SYM"" Layer=""SAN"" Position=""30,10""><AttributeReference Tag=""NR"" TextString=""2"" Layer=""SAN"" Position=""30,13"" /></BlockReference>" &
        "</Drawing>"

    ''' <summary>Runs rotateSymbols with a sheet of rows (block, layer, suffix, action) under a header row.</summary>
    Private Shared Function Run(doc As Bricscad.ApplicationServices.Document, ParamArray rows As String()()) As Boolean
        ' Every run here uses 90 degrees.
        Return New AcScriptObjects_PrireTia_SymbRotToLayout With {.SourceFile = Sheet(rows), .RotDeg = 90}.rotateSymbols(doc)
    End Function

    Private Shared Function Sheet(ParamArray rows As String()()) As String
        Dim path = NewPath(".xlsx")
        Using p As New OfficeOpenXml.ExcelPackage(New IO.FileInfo(path))
            Dim ws = p.Workbook.Worksheets.Add("Symbols")
            For r = 0 To rows.Length - 1
                For c = 0 To 3
                    ' Rows start at sheet row 2, leaving row 1 for the header. A Nothing in a row
                    ' leaves its cell empty.
                    ws.Cells(r + 2, c + 1).Value = rows(r)(c)
                Next
            Next
            p.Save()
        End Using
        Return path
    End Function

    Private Shared Function Copies(doc As Bricscad.ApplicationServices.Document) As List(Of BlockReference)
        ' Copies are found by the layer suffix "_R90"; the EndsWith test is case-sensitive, so a
        ' lowercase suffix is not found by this helper.
        Return ModelSpace(doc.Database).OfType(Of BlockReference)().Where(Function(b) b.Layer.EndsWith("_R90")).ToList()
    End Function

    Private Shared Function XrecordOf(obj As DBObject, name As String) As TypedValue()
        ' This reads the named Xrecord from the object's extension dictionary.
        Return Look(Of Xrecord)(Look(Of DBDictionary)(obj.ExtensionDictionary).GetAt(name)).Data.AsArray()
    End Function

    Private Shared Function AttText(blockRef As BlockReference) As String
        Return Look(Of AttributeReference)(blockRef.AttributeCollection(0)).TextString
    End Function

    <Fact>
    Public Sub CopiesTurnedOntoLockedSuffixLayersAndLinked()
        Dim doc = OpenDrawing(Drawing)

        ' The first row takes block SYM on EL with ROTATE_BLOCK_90; the second takes any block
        ' ("*") on SAN with ROTATE_BLOCK_180.
        Assert.True(Run(doc, {"SYM", "EL", "_R%A%", "ROTATE_BLOCK_90"}, {"*", "SAN", "_R%A%", "ROTATE_BLOCK_180"}))

        Dim made = Copies(doc)
        ' "_R%A%" becomes "_R90", with %A% replaced by RotDeg.
        Assert.Equal({"EL_R90", "SAN_R90"}, made.Select(Function(b) b.Layer).OrderBy(Function(n) n))
        Dim el = made.Single(Function(b) b.Layer = "EL_R90"), san = made.Single(Function(b) b.Layer = "SAN_R90")
        ' The two actions give different turns: the EL copy ends at 3π/2, the SAN copy at 0.
        Assert.Equal(3 * Math.PI / 2, el.Rotation, 9)
        Assert.True(el.Position.IsEqualTo(New Teigha.Geometry.Point3d(11, 13, 0)))
        Assert.Equal(0.0, san.Rotation)
        Assert.Equal("1", AttText(el))
        Dim layer = Look(Of LayerTableRecord)(el.LayerId)
        ' The suffix layer is locked and takes EL's colour 1.
        Assert.True(layer.IsLocked)
        Assert.Equal("1", layer.Color.ToString())
        ' The link runs both ways: the copy's SourceProps holds the source handle A1, and A1's
        ' CopyHandles holds the copy's handle.
        Assert.Equal("A1", XrecordOf(el, "TORTERIOExcelImport_SourceProps")(0).Value.ToString())
        Dim source = Look(Of BlockReference)(doc.Database.GetObjectId(False, New Handle(&HA1), 0))
        Assert.Equal(el.Handle.ToString(), XrecordOf(source, "TORTERIOExcelImport_CopyHandles")(0).Value.ToString())
    End Sub

    <Fact>
    Public Sub LaterRunOnLockedSourceLayersPushesAttributeValuesAndErasesOrphans()
        Dim doc = OpenDrawing(Drawing)
        ' The "*" in the layer column lets the row match both EL and SAN.
        Dim row = {"SYM", "*", "_R%A%", "ROTATE_BLOCK_90"}
        Run(doc, row)
        Dim db = doc.Database
        Using tr = db.TransactionManager.StartTransaction()
            ' Before the second run, A1's attribute changes to "1b", A2 is erased, and both source
            ' layers are locked.
            Dim a1 = CType(tr.GetObject(db.GetObjectId(False, New Handle(&HA1), 0), OpenMode.ForWrite), BlockReference)
            CType(tr.GetObject(a1.AttributeCollection(0), OpenMode.ForWrite), AttributeReference).TextString = "1b"
            tr.GetObject(db.GetObjectId(False, New Handle(&HA2), 0), OpenMode.ForWrite).Erase()
            For Each name In {"EL", "SAN"}
                CType(tr.GetObject(CType(tr.GetObject(db.LayerTableId, OpenMode.ForRead), LayerTable)(name), OpenMode.ForWrite), LayerTableRecord).IsLocked = True
            Next
            tr.Commit()
        End Using

        Assert.True(Run(doc, row))

        ' Only A1's copy remains, since the copy of the erased A2 is gone, and it carries the
        ' updated value "1b" even though the source layers are locked.
        Assert.Equal({"1b"}, Copies(doc).Select(Function(b) AttText(b)))
    End Sub

    <Fact>
    Public Sub SourceLayersGoToOneLayerGroup()
        Dim doc = OpenDrawing(Drawing)
        Dim row = {"SYM", "*", "_R%A%", "ROTATE_BLOCK_90"}
        Run(doc, row)

        ' After two runs there is still a single group, holding both source layers.
        Assert.True(Run(doc, row))

        Dim group = CType(Assert.Single(doc.Database.LayerFilters.Root.NestedFilters), LayerGroup)
        Assert.Equal("TORTERIOExcelImport_SourceLayers", group.Name)
        Assert.Equal({"EL", "SAN"}, group.LayerIds.Select(Function(id) Look(Of LayerTableRecord)(id).Name).OrderBy(Function(n) n))
    End Sub

    <Fact>
    Public Sub LaterRunAppendsAMissingAttributeAtTheSourceAngle()
        Dim doc = OpenDrawing(Drawing)
        Dim row = {"SYM", "EL", "_R%A%", "ROTATE_BLOCK_90"}
        Run(doc, row)
        Dim db = doc.Database
        Using tr = db.TransactionManager.StartTransaction()
            Dim a1 = CType(tr.GetObject(db.GetObjectId(False, New Handle(&HA1), 0), OpenMode.ForWrite), BlockReference)
            ' The block SYM has no ROOM definition, so this attribute exists only on A1, turned to
            ' 0.5 radians.
            Dim room As New AttributeReference(New Teigha.Geometry.Point3d(10, 15, 0), "R1", "ROOM", ObjectId.Null) With {.Rotation = 0.5}
            a1.AttributeCollection.AppendAttribute(room)
            tr.AddNewlyCreatedDBObject(room, True)
            tr.Commit()
        End Using

        Assert.True(Run(doc, row))

        Dim atts = Copies(doc).Single().AttributeCollection.Cast(Of ObjectId)().Select(Function(id) Look(Of AttributeReference)(id))
        ' The copy gains the ROOM attribute at the source's 0.5 radians, not at a turned angle.
        Assert.Equal(0.5, atts.Single(Function(a) a.Tag = "ROOM").Rotation, 9)
    End Sub

    <Fact>
    Public Sub LaterRunKeepsCopiesOfALowercaseSuffix()
        Dim doc = OpenDrawing(Drawing)
        ' The lowercase suffix gives the layer EL_r90, which the Copies helper would miss, so the
        ' count below checks the layer name directly.
        Dim row = {"SYM", "EL", "_r%A%", "ROTATE_BLOCK_90"}
        Run(doc, row)

        Assert.True(Run(doc, row))

        ' The second run recognises the lowercase copy and does not add a second one.
        Assert.Equal(1, ModelSpace(doc.Database).OfType(Of BlockReference)().Count(Function(b) b.Layer = "EL_r90"))
    End Sub

    <Fact>
    Public Sub RegeneratedCopyIsTheOnlyHandleOfItsSource()
        Dim doc = OpenDrawing(Drawing)
        Dim row = {"SYM", "EL", "_R%A%", "ROTATE_BLOCK_90"}
        Run(doc, row)
        Dim db = doc.Database
        Dim a1Id = db.GetObjectId(False, New Handle(&HA1), 0)
        Using tr = db.TransactionManager.StartTransaction()
            ' Changing the source's colour gives the regeneration something to differ on.
            CType(tr.GetObject(a1Id, OpenMode.ForWrite), BlockReference).ColorIndex = 3
            tr.Commit()
        End Using

        Assert.True(New AcScriptObjects_PrireTia_SymbRotToLayout With {.SourceFile = Sheet(row), .RotDeg = 90, .RegenerateAll = True}.rotateSymbols(doc))

        Dim copy = Copies(doc).Single()
        ' After regeneration, CopyHandles holds only the new copy's handle; the old copy is no
        ' longer listed.
        Assert.Equal({copy.Handle.ToString()}, XrecordOf(Look(Of BlockReference)(a1Id), "TORTERIOExcelImport_CopyHandles").Select(Function(v) Convert.ToString(v.Value)))
    End Sub

    <Fact>
    Public Sub RowWithAnEmptyCellFailsTheRun()
        Dim doc = OpenDrawing(Drawing)

        ' The empty suffix cell in the middle row fails the whole run, and not even the valid
        ' first row produces a copy.
        Assert.False(Run(doc, {"SYM", "EL", "_R%A%", "ROTATE_BLOCK_90"}, {"SYM", "EL", Nothing, "ROTATE_BLOCK_90"}, {"*", "SAN", "_R%A%", "ROTATE_BLOCK_180"}))

        Assert.Empty(Copies(doc))
    End Sub

    <Fact>
    Public Sub RefusedRotationIsShownThroughCBox()
        Dim path = NewPath(".dwg")
        IO.File.WriteAllText(path, Drawing)

        ' The RotDeg=45 answer is refused, and the message reaches the command line output.
        Assert.Contains("Rotation must be a multiple of 90", RunCommandLine(path, "CBOX", "Rotate Symbols", "RotDeg=45", ""))
    End Sub

    <Fact>
    Public Sub RotationTakesOnlyMultiplesOf90()
        Dim item As New AcScriptObjects_PrireTia_SymbRotToLayout
        ' A refused value leaves RotDeg at its previous 90.
        Assert.Contains("Rotation must be a multiple of 90", MessagesOf(Sub() item.RotDeg = 45))
        Assert.Equal(90.0, item.RotDeg)
        ' 630 is stored as 270, i.e. 630 − 360.
        item.RotDeg = 630
        Assert.Equal(270.0, item.RotDeg)
    End Sub

End Class
