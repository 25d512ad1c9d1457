Imports OfficeOpenXml
Imports Teigha.DatabaseServices
Imports TORTERIO.CBox

Public Class WBlockToFoldersTests

    ''' <summary>
    ''' Each test gets a new instance and so a fresh temp folder named by a new GUID; the workbook,
    ''' the source drawings and the exported out files all live there, so tests never see each
    ''' other's files.
    ''' </summary>
    Private ReadOnly Dir As String = IO.Directory.CreateDirectory(NewPath("")).FullName

    ''' <summary>Writes sheet "Rooms": headers in row 2, the rows from row 3 (x, y, width, height, room, layer).</summary>
    Private Function Workbook(ParamArray rows As Object()()) As String
        ' Every call rewrites the same rooms.xlsx in the test folder, so a test holds one workbook
        ' at a time.
        Dim path = IO.Path.Combine(Dir, "rooms.xlsx")
        Using p As New ExcelPackage(New IO.FileInfo(path))
            Dim ws = p.Workbook.Worksheets.Add("Rooms")
            Dim headers = {"POS_X", "POS_Y", "WIDTH", "HEIGHT", "ROOM", "LAYER", "PATH", "ZIEL_WBLOCK", "ZIEL_DATEINAME"}
            For c = 1 To 9
                ws.Cells(2, c).Value = headers(c - 1)
            Next
            ' Data row r lands on sheet row r + 3 and exports to out<r>.dwg in the test folder;
            ' the second data row is therefore sheet row 4 and file out1.dwg.
            For r = 0 To rows.Length - 1
                For c = 1 To 6
                    ws.Cells(r + 3, c).Value = rows(r)(c - 1)
                Next
                ws.Cells(r + 3, 7).Value = Dir : ws.Cells(r + 3, 8).Value = Dir : ws.Cells(r + 3, 9).Value = "out" & r
            Next
            p.Save()
        End Using
        Return path
    End Function

    ''' <summary>
    ''' Writes its answer through a local because Visual Basic does not let a lambda use a ByRef
    ''' parameter; the empty active drawing is only the document the export runs from.
    ''' </summary>
    Private Function Run(item As AcScriptObjects_XLSX_ExportWBlockToFolders, file As String, ByRef result As Boolean) As String
        Dim doc = OpenDrawing("<Drawing />")
        Dim ok As Boolean
        item.FilePath = file : item.SheetName = "Rooms"
        Dim messages = MessagesOf(Sub() ok = item.WBlockToFolders(doc))
        result = ok
        Return messages
    End Function

    ''' <summary>
    ''' Reads an exported file from the test folder, where the workbook's PATH and ZIEL_WBLOCK
    ''' columns point.
    ''' </summary>
    Private Function Output(name As String) As Database
        Dim db As Database = ReadDrawing(IO.Path.Combine(Dir, name))
        Return db
    End Function

    <Fact>
    Public Sub WritesTheEntitiesInsideTheRectangleOnTheLayerWithTheBlocksTheyUse()
        ' Against the 0..10 square: the line from 1,1 to 9,9 and the Door insert at 4,4 lie
        ' inside; the line to 15,5 crosses the right edge, the one from 1,-5 to 9,-1 lies below
        ' it, and the last line sits on layer Doors.
        IO.File.WriteAllText(IO.Path.Combine(Dir, "room.dwg"),
            "<Drawing Insunits=""Meters""><LinetypeTable><LinetypeTableRecord Name=""Dashed"" /></LinetypeTable>" &
            "<BlockTable><BlockTableRecord Name=""Door""><Line Layer=""Frame"" Linetype=""Dashed"" StartPoint=""0,0"" EndPoint=""1,0"" /></BlockTableRecord></BlockTable>" &
            "<Line Layer=""Walls"" StartPoint=""1,1"" EndPoint=""9,9"" /><BlockReference Layer=""Walls"" Name=""Door"" Position=""4,4"" />" &
            "<Line Layer=""Walls"" StartPoint=""5,5"" EndPoint=""15,5"" /><Line Layer=""Walls"" StartPoint=""1,-5"" EndPoint=""9,-1"" />" &
            "<Line Layer=""Doors"" StartPoint=""2,2"" EndPoint=""3,3"" /></Drawing>")
        Dim ok As Boolean
        ' The first row names the layer as "walls", so matching the entities' "Walls" is expected
        ' to ignore case; the second row names a drawing that does not exist.
        Dim messages = Run(New AcScriptObjects_XLSX_ExportWBlockToFolders,
                           Workbook({0, 0, 10, 10, "room.dwg", "walls"}, {0, 0, 10, 10, "missing.dwg", "Walls"}), ok)

        Assert.True(ok)
        ' The failed row is reported by its sheet row, 4, while the run as a whole still returns
        ' True.
        Assert.Contains("could not be used in the function: 4", messages)
        Assert.False(IO.File.Exists(IO.Path.Combine(Dir, "out1.dwg")))
        Dim db = Output("out0.dwg")
        Assert.Equal(UnitsValue.Meters, db.Insunits)
        Dim ents = ModelSpace(db)
        ' The crossing and outside lines are gone, and the two kept entities keep their order and
        ' layer.
        Assert.Equal({"Line Walls", "BlockReference Walls"}, ents.Select(Function(e) e.GetType().Name & " " & e.Layer))
        Assert.Equal(New Teigha.Geometry.Point3d(9, 9, 0), CType(ents(0), Line).EndPoint)
        ' The inserted block's definition must come along with its own line, that line's layer and
        ' linetype, and the linetype table entry it uses.
        Dim door = Look(Of BlockTableRecord)(CType(ents(1), BlockReference).BlockTableRecord)
        Dim frame = Look(Of Line)(door.Cast(Of ObjectId).Single())
        Assert.Equal({"Door", "Frame", "Dashed"}, {door.Name, frame.Layer, frame.Linetype})
        Assert.True(Look(Of LinetypeTable)(db.LinetypeTableId).Has("Dashed"))
    End Sub

    <Fact>
    Public Sub PointsAndFacesInsideTheRectangleAreExported()
        ' The second point at 12,3 lies outside; the face has two vertices at z = 2 and is still
        ' expected, so height along z does not take it out of the square.
        IO.File.WriteAllText(IO.Path.Combine(Dir, "room.dwg"), "<Drawing><DBPoint Layer=""Walls"" Position=""2,3"" /><DBPoint Layer=""Walls"" Position=""12,3"" />" &
            "<Face Layer=""Walls"" Vertex0=""1,1"" Vertex1=""4,1"" Vertex2=""4,4,2"" Vertex3=""1,4,2"" /></Drawing>")
        Dim ok As Boolean
        Run(New AcScriptObjects_XLSX_ExportWBlockToFolders, Workbook({0, 0, 10, 10, "room.dwg", "Walls"}), ok)

        Assert.Equal({"DBPoint", "Face"}, ModelSpace(Output("out0.dwg")).Select(Function(e) e.GetType().Name))
    End Sub

    <Fact>
    Public Sub AlwaysIncludeXRefsExportsXrefInsertsByTheirDrawingsExtents()
        IO.File.WriteAllText(IO.Path.Combine(Dir, "plan.dwg"), "<Drawing><Line StartPoint=""1,1"" EndPoint=""2,2"" /></Drawing>")
        ' Inserted at 3,3, the xref's line from 1,1 to 2,2 lands at 4,4 to 5,5, inside the square;
        ' the insert has no Layer attribute and the row's layer is "*".
        IO.File.WriteAllText(IO.Path.Combine(Dir, "room.dwg"),
            "<Drawing><BlockTable><BlockTableRecord Name=""plan"" IsFromExternalReference=""true"" PathName=""plan.dwg"" /></BlockTable><BlockReference Name=""plan"" Position=""3,3"" /></Drawing>")
        Dim ok As Boolean
        Run(New AcScriptObjects_XLSX_ExportWBlockToFolders With {.AlwaysIncludeXRefs = True}, Workbook({0, 0, 10, 10, "room.dwg", "*"}), ok)

        Dim ref = CType(ModelSpace(Output("out0.dwg")).Single(), BlockReference)
        Assert.True(Look(Of BlockTableRecord)(ref.BlockTableRecord).IsFromExternalReference)
    End Sub

    <Fact>
    Public Sub ARowWithTextForANumberIsListedAndTheOtherRowsAreExported()
        IO.File.WriteAllText(IO.Path.Combine(Dir, "room.dwg"), "<Drawing><Line Layer=""Walls"" StartPoint=""1,1"" EndPoint=""9,9"" /></Drawing>")
        Dim ok As Boolean
        ' Text in POS_X makes the first data row, sheet row 3, unusable, so out0 is never written
        ' while the second row still exports.
        Dim messages = Run(New AcScriptObjects_XLSX_ExportWBlockToFolders,
                           Workbook({"left", 0, 10, 10, "room.dwg", "Walls"}, {0, 0, 10, 10, "room.dwg", "Walls"}), ok)

        Assert.True(ok)
        Assert.Contains("could not be used in the function: 3", messages)
        Assert.False(IO.File.Exists(IO.Path.Combine(Dir, "out0.dwg")))
        Assert.Single(ModelSpace(Output("out1.dwg")))
    End Sub

    <Fact>
    Public Sub WidthAndHeightAreReadFromTheColumnsNamedByTheirHeaders()
        IO.File.WriteAllText(IO.Path.Combine(Dir, "room.dwg"), "<Drawing><Line Layer=""Walls"" StartPoint=""1,1"" EndPoint=""9,9"" /></Drawing>")
        ' With WIDTH and HEIGHT of 2, the square would not hold a line reaching 9,9; columns 10
        ' and 11 get the headers SCALE_X and SCALE_Y and the value 10 in the data row, and the
        ' line is then expected in out0.
        Dim file = Workbook({0, 0, 2, 2, "room.dwg", "Walls"})
        Using p As New ExcelPackage(New IO.FileInfo(file))
            Dim ws = p.Workbook.Worksheets("Rooms")
            ws.Cells(2, 10).Value = "SCALE_X" : ws.Cells(2, 11).Value = "SCALE_Y"
            ws.Cells(3, 10).Value = 10 : ws.Cells(3, 11).Value = 10
            p.Save()
        End Using
        Dim ok As Boolean
        Run(New AcScriptObjects_XLSX_ExportWBlockToFolders, file, ok)

        Assert.Single(ModelSpace(Output("out0.dwg")))
    End Sub

    <Fact>
    Public Sub AWorkbookPathWithUserProfileIsFound()
        IO.File.WriteAllText(IO.Path.Combine(Dir, "room.dwg"), "<Drawing><Line Layer=""Walls"" StartPoint=""1,1"" EndPoint=""9,9"" /></Drawing>")
        Workbook({0, 0, 10, 10, "room.dwg", "Walls"})
        Dim old = Environment.GetEnvironmentVariable("USERPROFILE")
        ' The workbook path is passed with %USERPROFILE% unexpanded and must resolve to the test
        ' folder; the old value is put back in Finally because the variable is process-wide.
        Environment.SetEnvironmentVariable("USERPROFILE", Dir)
        Dim ok As Boolean
        Try
            Run(New AcScriptObjects_XLSX_ExportWBlockToFolders, IO.Path.Combine("%USERPROFILE%", "rooms.xlsx"), ok)
        Finally
            Environment.SetEnvironmentVariable("USERPROFILE", old)
        End Try

        Assert.Single(ModelSpace(Output("out0.dwg")))
    End Sub

    <Fact>
    Public Sub MissingWorkbookIsReportedAsNotFound()
        Dim ok As Boolean
        Dim messages = Run(New AcScriptObjects_XLSX_ExportWBlockToFolders, IO.Path.Combine(Dir, "none.xlsx"), ok)

        Assert.Contains("File '" & IO.Path.Combine(Dir, "none.xlsx") & "' not found.", messages)
        ' No sheet message may follow, so a missing file ends the run before any sheet is looked
        ' up.
        Assert.DoesNotContain("Sheet", messages)
    End Sub

    <Fact>
    Public Sub RefusesWithoutActivation()
        Dim item As New AcScriptObjects_XLSX_ExportWBlockToFolders With {.FilePath = Workbook({0, 0, 10, 10, "room.dwg", "*"}), .SheetName = "Rooms"}
        ' Starts True so the assertion shows executeFunction really returned False, unlike the
        ' direct WBlockToFolders calls above, which skip the activation check.
        Dim result As Boolean = True

        Dim messages = MessagesOf(Sub() result = item.executeFunction(OpenDrawing("<Drawing />")))

        Assert.False(result)
        Assert.Contains("Module not activated (CBox_Advanced/TORTERIOCBox).", messages)
        Assert.False(IO.File.Exists(IO.Path.Combine(Dir, "out0.dwg")))
    End Sub

End Class
