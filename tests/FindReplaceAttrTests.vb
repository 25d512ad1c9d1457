Imports OfficeOpenXml
Imports Teigha.DatabaseServices
Imports TORTERIO.CBox

''' <summary>
''' Tests for attribute replacement driven by an Excel sheet of search pairs and a target attribute
''' and value.
''' </summary>
Public Class FindReplaceAttrTests

    ''' <summary>References of Room (one in paper space, one on layer X) and one of Door, each with NAME, LEVEL and AREA.</summary>
    Private Const Drawing As String =
        "<Drawing><BlockTable><BlockTableRecord Name=""Room"" /><BlockTableRecord Name=""Door"" />" &
        "<BlockTableRecord Name=""*Paper_Space""><BlockReference Name=""Room""><AttributeReference Tag=""NAME"" TextString=""Hall"" />" &
        "<AttributeReference Tag=""LEVEL"" TextString=""1"" /><AttributeReference Tag=""AREA"" /></BlockReference></BlockTableRecord></BlockTable>" &
        "<BlockReference Name=""Room""><AttributeReference Tag=""NAME"" TextString=""Kitchen"" />" &
        "<AttributeReference Tag=""LEVEL"" TextString=""0"" /><AttributeReference Tag=""AREA"" /></BlockReference>" &
        "<BlockReference Name=""Room"" Layer=""X""><AttributeReference Tag=""NAME"" TextString=""Kitchen"" />" &
        "<AttributeReference Tag=""LEVEL"" TextString=""0"" /><AttributeReference Tag=""AREA"" /></BlockReference>" &
        "<BlockReference Name=""Door""><AttributeReference Tag=""NAME"" TextString=""Kitchen"" />" &
        "<AttributeReference Tag=""LEVEL"" TextString=""0"" /><AttributeReference Tag=""AREA"" /></BlockReference></Drawing>"

    ''' <summary>Writes a workbook: the header row, then the data rows.</summary>
    Private Shared Function Sheet(ParamArray rows As Object()()) As String
        ' Each call writes a new workbook with sheet "Data"; rows(0) is the header row.
        Dim path = NewPath(".xlsx")
        Using pkg As New ExcelPackage(New IO.FileInfo(path))
            Dim ws = pkg.Workbook.Worksheets.Add("Data")
            For r = 0 To rows.Length - 1
                For c = 0 To rows(r).Length - 1
                    ' Cells are 1-based; a Nothing value leaves the cell empty.
                    ws.Cells(r + 1, c + 1).Value = rows(r)(c)
                Next
            Next
            pkg.Save()
        End Using
        Return path
    End Function

    ''' <summary>NAME:AREA of every reference, model space first, then paper space.</summary>
    Private Shared Function Areas(db As Database) As String()
        ' Every entity in both spaces of this drawing is a block reference, so the cast below
        ' holds here.
        Dim ids As New List(Of ObjectId)
        Using tr = db.TransactionManager.StartTransaction()
            Dim bt As BlockTable = tr.GetObject(db.BlockTableId, OpenMode.ForRead)
            For Each spaceName In {BlockTableRecord.ModelSpace, BlockTableRecord.PaperSpace}
                For Each id As ObjectId In CType(tr.GetObject(bt(spaceName), OpenMode.ForRead), BlockTableRecord)
                    ids.AddRange(CType(tr.GetObject(id, OpenMode.ForRead), BlockReference).AttributeCollection.Cast(Of ObjectId)())
                Next
            Next
        End Using
        Dim atts = ids.Select(Function(id) Look(Of AttributeReference)(id)).ToList()
        ' Each reference has three attributes in the order NAME, LEVEL, AREA, so index 3i is NAME
        ' and 3i+2 is AREA; integer division drops any remainder.
        Return Enumerable.Range(0, atts.Count \ 3).Select(Function(i) atts(3 * i).TextString & ":" & atts(3 * i + 2).TextString).ToArray()
    End Function

    <Fact>
    Public Sub SetsTargetValuesOfTheFirstRowWhoseSearchPairsAllMatch()
        Dim doc = OpenDrawing(Drawing)
        ' Row 1 fails on LEVEL (1 against 0), row 3 fails on a tag no block has, row 4 matches
        ' Hall with its second pair left blank, and the "later row" is never used because the
        ' first full match wins.
        Dim path = Sheet({"Such_Attribut", "Such_Wert", "Such_Attribut2", "Such_Wert2", "Ziel_Attribut", "Ziel_Wert"},
                         {"NAME", "Kitchen", "LEVEL", 1, "AREA", "wrong level"},
                         {"NAME", "Kitchen", "LEVEL", 0, "AREA", 12},
                         {"NAME", "Hall", "MISSING", "x", "AREA", "missing tag"},
                         {"NAME", "Hall", Nothing, Nothing, "AREA", 7},
                         {"NAME", "Hall", Nothing, Nothing, "AREA", "later row"})
        ' "R*" matches Room but not Door, and layer 0 excludes the Room on layer X.
        Dim item As New AcScriptObjects_PrireTia_FindReplaceAttr With {.SourceFilePath = path, .BlockName = "R*", .BlockLayerName = "0"}

        Assert.True(item.FindReplaceAttributes(doc))

        ' In order: the model-space Kitchen on layer 0, Kitchen on X, Door, then the paper-space
        ' Hall, which is also updated.
        Assert.Equal({"Kitchen:12", "Kitchen:", "Kitchen:", "Hall:7"}, Areas(doc.Database))
    End Sub

    <Fact>
    Public Sub AnUnpairedSearchColumnOrABlankRowLeavesTheOtherRowsConditions()
        Dim doc = OpenDrawing(Drawing)
        ' Such_Attribut2 has no Such_Wert2 column, and the first data row is empty; neither
        ' changes how the other rows match.
        Dim path = Sheet({"Such_Attribut", "Such_Wert", "Such_Attribut2", "Ziel_Attribut", "Ziel_Wert"},
                         {},
                         {"NAME", "Kitchen", "LEVEL", "AREA", 12},
                         {"NAME", "Hall", Nothing, "AREA", 7})
        Dim item As New AcScriptObjects_PrireTia_FindReplaceAttr With {.SourceFilePath = path, .BlockName = "R*", .BlockLayerName = "0"}

        Assert.True(item.FindReplaceAttributes(doc))

        Assert.Equal({"Kitchen:12", "Kitchen:", "Kitchen:", "Hall:7"}, Areas(doc.Database))
    End Sub

    <Fact>
    Public Sub MissingSheetFailsAndTheGateRefuses()
        Dim doc = OpenDrawing(Drawing)
        ' The file at this path is never written.
        Dim item As New AcScriptObjects_PrireTia_FindReplaceAttr With {.SourceFilePath = NewPath(".xlsx")}
        Dim result As Boolean = True

        Assert.Contains("Data Sheet not found", MessagesOf(Sub() result = item.FindReplaceAttributes(doc)))
        Assert.False(result)
        item.SourceFilePath = Sheet({"Such_Attribut", "Such_Wert", "Ziel_Attribut", "Ziel_Wert"}, {"NAME", "Kitchen", "AREA", 1})
        ' With a valid sheet, executeFunction still refuses at the module activation check before
        ' any change.
        Assert.Contains("Module not activated (CBox_Advanced/TORTERIOCBox).", MessagesOf(Sub() result = item.executeFunction(doc)))
        Assert.False(result)
        ' No AREA value was set by either call.
        Assert.Equal({"Kitchen:", "Kitchen:", "Kitchen:", "Hall:"}, Areas(doc.Database))
    End Sub

End Class
