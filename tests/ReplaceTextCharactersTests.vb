Imports Teigha.DatabaseServices
Imports TORTERIO.CBox

Public Class ReplaceTextCharactersTests

    ''' <summary>
    ''' The block Room has no attribute definitions; its reference carries two attribute references
    ''' of its own. The MText holds a \P sequence directly before an ä.
    ''' </summary>
    Private Const Drawing As String =
        "<Drawing><BlockTable><BlockTableRecord Name=""Room"" /></BlockTable>" &
        "<DBText TextString=""Straße"" /><DBText TextString=""Gärten"" /><MText Contents=""Größe\Päh"" />" &
        "<BlockReference Name=""Room""><AttributeReference Tag=""NAME"" TextString=""Bäder"" />" &
        "<AttributeReference Tag=""FLOOR"" TextString=""Erdgeschoß"" /></BlockReference></Drawing>"

    ''' <summary>The texts, mtext contents and attribute values of model space, in drawing order.</summary>
    Private Shared Function Texts(db As Database) As String()
        ' Every model space entity that is neither DBText nor MText is cast to BlockReference, so
        ' this helper only fits drawings that contain these three kinds.
        Return ModelSpace(db).SelectMany(Function(e) As IEnumerable(Of String)
                                             If TypeOf e Is DBText Then Return {CType(e, DBText).TextString}
                                             If TypeOf e Is MText Then Return {CType(e, MText).Contents}
                                             Return CType(e, BlockReference).AttributeCollection.Cast(Of ObjectId)().Select(Function(id) Look(Of AttributeReference)(id).TextString)
                                         End Function).ToArray()
    End Function

    <Fact>
    Public Sub ReplacesInTextsMTextsAndAttributes()
        Dim doc = OpenDrawing(Drawing)
        ' Pairs take the form "from|to", separated by semicolons, and a space after a semicolon is
        ' accepted.
        Dim item As New AcScriptObjects_PrireTia_ReplaceTextCharacters With {.CharacterList = "ä|ae; ß|ss"}

        Assert.True(item.replaceTextChar(doc))

        ' ö is not in the list, so "Grösse" keeps it; the \P in the MText survives, while the ä
        ' after it becomes "ae". Attribute values inside the block reference are replaced too.
        Assert.Equal({"Strasse", "Gaerten", "Grösse\Paeh", "Baeder", "Erdgeschoss"}, Texts(doc.Database))
    End Sub

    <Fact>
    Public Sub WarnsOfBadAndDuplicateItemsAndKeepsTheFirstEntry()
        Dim doc = OpenDrawing(Drawing)
        ' "x" has no bar, "ä|a" repeats ä, "ö|" has an empty replacement and " |y" has a blank
        ' source; only "ä|ae" and "ß|ss" are usable.
        Dim item As New AcScriptObjects_PrireTia_ReplaceTextCharacters With {.CharacterList = "x;ä|ae;ä|a;ö|; |y;ß|ss"}

        ' Warnings about bad entries do not fail the run; it still returns True.
        Dim messages = MessagesOf(Sub() Assert.True(item.replaceTextChar(doc)))

        Assert.Contains("Invalid syntax: 'x'", messages)
        Assert.Contains("Duplicate entry for 'ä'", messages)
        Assert.Contains("Invalid syntax: 'ö|'", messages)
        Assert.Contains("Invalid syntax: ' |y'", messages)
        ' The result matches the first test, so the first ä entry ("ae") wins over the later "a",
        ' and the invalid entries are skipped.
        Assert.Equal({"Strasse", "Gaerten", "Grösse\Paeh", "Baeder", "Erdgeschoss"}, Texts(doc.Database))
    End Sub

    <Fact>
    Public Sub ReplacesTextsOfADrawingWithoutBlockReferences()
        ' The drawing defines no blocks and holds no block references, so only the text and mtext
        ' paths are exercised.
        Dim doc = OpenDrawing("<Drawing><DBText TextString=""Straße"" /><MText Contents=""Gärten"" /></Drawing>")

        Assert.True(New AcScriptObjects_PrireTia_ReplaceTextCharacters With {.CharacterList = "ä|ae;ß|ss"}.replaceTextChar(doc))

        Assert.Equal({"Strasse", "Gaerten"}, Texts(doc.Database))
    End Sub

End Class
