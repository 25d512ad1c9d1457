Imports OfficeOpenXml
Imports Teigha.Colors
Imports Teigha.DatabaseServices
Imports TORTERIO.CBox

Public Class StyleByMaterialCodeTests

    ''' <summary>
    ''' Wall is a static block; Door is dynamic, with HATCHPATTERN (SOLID or ANSI31) and HATCHSCALE
    ''' properties; *U1 is an anonymous block of the dynamic Door.
    ''' </summary>
    Private Const Blocks As String =
        "<BlockTable><BlockTableRecord Name=""Wall""><AttributeDefinition Tag=""MAT"" /></BlockTableRecord>" &
        "<BlockTableRecord Name=""Door"" DynamicProperties=""HATCHPATTERN=SOLID,ANSI31;HATCHSCALE=1""><AttributeDefinition Tag=""MAT"" /></BlockTableRecord>" &
        "<BlockTableRecord Name=""*U1"" DynamicBlock=""Door"" /></BlockTable>"

    ''' <summary>A workbook with the two materials and any more rows, headers in row 1 (columns not in the default order).</summary>
    Private Shared Function WriteSheet(ParamArray more As Object()()) As String
        Dim path = NewPath(".xlsx")
        Using p As New ExcelPackage(New IO.FileInfo(path))
            Dim ws = p.Workbook.Worksheets.Add("Mat")
            ' The concrete row writes its numbers as text with decimal commas ("0,3", "2,5") and
            ' its RGB separated by semicolons; the brick row uses commas for RGB and real numbers
            ' for the rest.
            Dim rows = {New Object() {"Layer-praefix", "Materialcode", "RGB-code", "Hatching type", "Transparency", "Scale"},
                        New Object() {"M_Concrete", "BET", "200;200;200", "solid", "0,3", "2,5"},
                        New Object() {"M_Brick", "ZIE", "180,60,40", "ANSI31", 0.5, 1}}.Concat(more).ToArray()
            For r = 0 To rows.Length - 1
                ' Every row passed in through more must have at least six entries, one per header
                ' column.
                For c = 0 To 5
                    ws.Cells(r + 1, c + 1).Value = rows(r)(c)
                Next
            Next
            p.Save()
        End Using
        Return path
    End Function

    Private Shared Function Refs(db As Database) As List(Of BlockReference)
        Return ModelSpace(db).OfType(Of BlockReference)().ToList()
    End Function

    Private Shared Function Layer(db As Database, name As String) As LayerTableRecord
        Return Look(Of LayerTableRecord)(Look(Of LayerTable)(db.LayerTableId)(name))
    End Function

    <Fact>
    Public Sub MovesReferencesToTheMaterialLayerAndSetsTheDynamicHatch()
        Dim doc = OpenDrawing("<Drawing>" & Blocks &
            "<BlockReference Name=""Wall""><AttributeReference Tag=""MAT"" TextString=""ZIE"" /></BlockReference>" &
            "<BlockReference Name=""Door""><AttributeReference Tag=""MAT"" TextString=""BET"" /></BlockReference>" &
            "<BlockReference Name=""*U1""><AttributeReference Tag=""MAT"" TextString=""ZIE"" /></BlockReference></Drawing>")
        Dim item As New AcScriptObjects_StyleByMaterialCode With {.FilePath = WriteSheet(), .SheetName = "Mat"}

        Assert.True(item.StyleByMaterial(doc))

        Dim r = Refs(doc.Database)
        ' Each reference moves to the layer of its MAT code; the anonymous *U1 reference is
        ' handled like the others.
        Assert.Equal({"M_Brick", "M_Concrete", "M_Brick"}, r.Select(Function(b) b.Layer))
        Dim concrete = r(1).DynamicBlockReferencePropertyCollection
        ' "solid" in the sheet arrives as the property value SOLID.
        Assert.Equal("SOLID", concrete(0).Value)
        ' The text "2,5" is read as the number 2.5.
        Assert.Equal(2.5, concrete(1).Value)
        ' The anonymous *U1 reference gets the dynamic properties too: ANSI31 and scale 1 from the
        ' brick row.
        Assert.Equal({"ANSI31", "1"}, r(2).DynamicBlockReferencePropertyCollection.Select(Function(p) p.Value.ToString()))
        Dim brick = Layer(doc.Database, "M_Brick")
        ' "180,60,40" becomes a true RGB colour on the material layer.
        Assert.Equal(Color.FromRgb(180, 60, 40), brick.Color)
        ' A transparency of 0.5 gives alpha 128, and "0,3" gives 178, so a higher transparency
        ' means a lower alpha.
        Assert.Equal(128, brick.Transparency.Alpha)
        Assert.Equal(178, Layer(doc.Database, "M_Concrete").Transparency.Alpha)
        ' No marker lines are drawn, because every code was found in the sheet.
        Assert.Empty(ModelSpace(doc.Database).OfType(Of Line)())
    End Sub

    <Fact>
    Public Sub EmptyCellsLeaveTheMaterialLayerOpaqueVisibleAndTheRunGoing()
        Dim doc = OpenDrawing("<Drawing>" & Blocks &
            "<BlockReference Name=""Wall""><AttributeReference Tag=""MAT"" TextString=""PUT"" /></BlockReference>" &
            "<BlockReference Name=""Door""><AttributeReference Tag=""MAT"" TextString=""PUT"" /></BlockReference></Drawing>")
        ' The plaster row leaves RGB, hatching and transparency empty and sets only the scale, 3.
        Dim item As New AcScriptObjects_StyleByMaterialCode With {.FilePath = WriteSheet(New Object() {"M_Plaster", "PUT", Nothing, Nothing, Nothing, 3}), .SheetName = "Mat"}

        Assert.True(item.StyleByMaterial(doc))

        Dim r = Refs(doc.Database)
        Assert.Equal({"M_Plaster", "M_Plaster"}, r.Select(Function(b) b.Layer))
        ' The Door reference keeps SOLID as its hatch and takes the scale 3.
        Assert.Equal({"SOLID", "3"}, r(1).DynamicBlockReferencePropertyCollection.Select(Function(p) p.Value.ToString()))
        Dim plaster = Layer(doc.Database, "M_Plaster")
        ' Alpha 255 means fully opaque.
        Assert.Equal(255, plaster.Transparency.Alpha)
        Assert.False(plaster.IsFrozen)
    End Sub

    <Fact>
    Public Sub AWorkbookPathWithUserProfileIsFound()
        Dim doc = OpenDrawing("<Drawing>" & Blocks & "<BlockReference Name=""Wall""><AttributeReference Tag=""MAT"" TextString=""ZIE"" /></BlockReference></Drawing>")
        Dim sheet = WriteSheet()
        Dim old = Environment.GetEnvironmentVariable("USERPROFILE")
        ' USERPROFILE is pointed at the folder of the workbook for this test only.
        Environment.SetEnvironmentVariable("USERPROFILE", IO.Path.GetDirectoryName(sheet))
        Try
            ' The path keeps the literal %USERPROFILE%, so the item itself has to expand it.
            Dim item As New AcScriptObjects_StyleByMaterialCode With {.FilePath = IO.Path.Combine("%USERPROFILE%", IO.Path.GetFileName(sheet)), .SheetName = "Mat"}
            Assert.True(item.StyleByMaterial(doc))
        Finally
            ' The old value is restored in Finally, so a failing assertion cannot leak the change
            ' into other tests.
            Environment.SetEnvironmentVariable("USERPROFILE", old)
        End Try

        Assert.Equal("M_Brick", Refs(doc.Database)(0).Layer)
    End Sub

    <Fact>
    Public Sub MarksUnknownCodesInFilteredBlocksWithALineToTheOrigin()
        Dim doc = OpenDrawing("<Drawing>" & Blocks &
            "<BlockReference Name=""Wall"" Position=""30,10""><AttributeReference Tag=""MAT"" TextString=""XYZ"" /></BlockReference>" &
            "<BlockReference Name=""Door"" Position=""5,5""><AttributeReference Tag=""MAT"" TextString=""XYZ"" /></BlockReference></Drawing>")
        ' The filter is comma-separated and "wall" still matches the block Wall; Door is not in
        ' the filter, so its unknown code is not marked.
        Dim item As New AcScriptObjects_StyleByMaterialCode With {.FilePath = WriteSheet(), .SheetName = "Mat", .BlockFilter = "Beam, wall"}

        Assert.True(item.StyleByMaterial(doc))

        Dim l = Assert.Single(ModelSpace(doc.Database).OfType(Of Line)())
        ' The line starts at the Wall reference's position (30,10) and ends at the origin.
        Assert.Equal({30.0, 10, 0, 0, 0, 0}, {l.StartPoint.X, l.StartPoint.Y, l.StartPoint.Z, l.EndPoint.X, l.EndPoint.Y, l.EndPoint.Z})
        Assert.Equal("TORTERIO_MATCode_Fehler", l.Layer)
        Assert.Equal(Color.FromRgb(255, 0, 0), Layer(doc.Database, l.Layer).Color)
    End Sub

    <Fact>
    Public Sub AMissingWorkbookIsReportedAndTheGateRefuses()
        Dim doc = OpenDrawing("<Drawing>" & Blocks & "<BlockReference Name=""Wall""><AttributeReference Tag=""MAT"" TextString=""XYZ"" /></BlockReference></Drawing>")
        Dim missing = NewPath(".xlsx")
        Dim item As New AcScriptObjects_StyleByMaterialCode With {.FilePath = missing, .SheetName = "Mat"}
        Dim result As Boolean = True

        Assert.Contains("File '" & missing & "' could not be found.", MessagesOf(Sub() result = item.StyleByMaterial(doc)))
        Assert.False(result)
        item.FilePath = WriteSheet()
        ' With a workbook that now exists, executeFunction still refuses because the module is not
        ' activated.
        Assert.Contains("Module not activated (CBox_Advanced/TORTERIOCBox).", MessagesOf(Sub() result = item.executeFunction(doc)))
        Assert.False(result)
        ' Neither call added anything, so the Wall reference is still the only entity.
        Assert.Single(ModelSpace(doc.Database))
    End Sub

End Class
