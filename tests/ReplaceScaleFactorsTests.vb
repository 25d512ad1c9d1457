Imports Teigha.DatabaseServices
Imports TORTERIO.CBox

Public Class ReplaceScaleFactorsTests

    ''' <summary>
    ''' The drawing holds three scales; only 1:1 appears in the keep lists used below.
    ''' </summary>
    Private Const Drawing As String =
        "<Drawing>" &
        "<AnnotationScale Name=""1:1"" PaperUnits=""1"" DrawingUnits=""1"" />" &
        "<AnnotationScale Name=""1:3"" PaperUnits=""1"" DrawingUnits=""3"" />" &
        "<AnnotationScale Name=""1:100"" PaperUnits=""1"" DrawingUnits=""100"" />" &
        "</Drawing>"

    Private Shared Function Scales(db As Database) As List(Of AnnotationScale)
        ' The annotation scales are read from the ACDB_ANNOTATIONSCALES context collection, in the
        ' order that collection returns them.
        Return db.ObjectContextManager.GetContextCollection("ACDB_ANNOTATIONSCALES").Cast(Of AnnotationScale)().ToList()
    End Function

    <Fact>
    Public Sub KeepsListedScalesAndAddsMissingOnes()
        Dim doc = OpenDrawing(Drawing)
        ' Entries are separated by semicolons, and a space after a semicolon is accepted. 1:50 is
        ' not in the drawing yet.
        Dim item As New AcScriptObjects_PrireTia_ReplaceScaleFactors With {.ScalesToKeep = "1:1; 1:50"}

        ' ReplaceScaleFactors is called directly, skipping the activation check that
        ' executeFunction applies in the next test.
        Assert.True(item.ReplaceScaleFactors(doc))

        Dim kept = Scales(doc.Database)
        ' 1:3 and 1:100 are removed, and the missing 1:50 is added after 1:1.
        Assert.Equal({"1:1", "1:50"}, kept.Select(Function(s) s.Name))
        ' A name of the form 1:50 gives 1 paper unit to 50 drawing units.
        Assert.Equal(50.0, kept(1).DrawingUnits)
        Assert.Equal(1.0, kept(1).PaperUnits)
    End Sub

    <Fact>
    Public Sub RefusesWithoutActivationAndLeavesTheDrawing()
        Dim doc = OpenDrawing(Drawing)
        Dim item As New AcScriptObjects_PrireTia_ReplaceScaleFactors With {.ScalesToKeep = "1:1"}
        Dim result As Boolean = True

        Dim messages = MessagesOf(Sub() result = item.executeFunction(doc))

        Assert.False(result)
        Assert.Contains("Module not activated (CBox_Advanced/TORTERIOCBox).", messages)
        ' The refused run leaves all three scales untouched.
        Assert.Equal({"1:1", "1:3", "1:100"}, Scales(doc.Database).Select(Function(s) s.Name))
    End Sub

    <Fact>
    Public Sub CboxListsTheItemAndRunsItFromTypedAnswers()
        Dim path = NewPath(".dwg")
        IO.File.WriteAllText(path, Drawing)

        ' The answer "Scale List=1:1;1:50" sets the property by its prompt name, and the empty
        ' answer that follows runs the item.
        Dim output = RunCommandLine(path, "CBOX", "Replace scale factors", "Scale List=1:1;1:50", "", "QSAVE")

        Assert.Matches("\d+  CAD, various: Replace scale factors", output)
        ' The listing shows the default ScalesToKeep before the answer is applied.
        Assert.Contains("Scale List (ScalesToKeep) = 1:1; 1:2;", output)
        Assert.Contains("Module not activated (CBox_Advanced/TORTERIOCBox).", output)
        Dim saved As Database = ReadDrawing(path)
        ' Reading the saved file back proves that activation refusal stopped any change from being
        ' written.
        Assert.Equal({"1:1", "1:3", "1:100"}, Scales(saved).Select(Function(s) s.Name))
    End Sub

End Class
