' Copies geometry from source drawings into new drawing files, with one export per row of an Excel
' sheet. The sheet is opened with EPPlus, and the header row is scanned to map column names to
' column indices. Each data row is then checked by validateRowData. For each valid row the source
' DWG is read into a side database, and model-space entities that pass isOnLayer and isInBounds
' are collected. They are cloned into a fresh database and saved under the row's target folder and
' name. Failed rows, unresolved xrefs and a missing file or sheet are reported through
' TORTERIOMessaging. AbortOnError decides whether the first failure ends the run.
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.ComponentModel.Design
Imports System.Reflection
Imports CBoxToolsCAD
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcTools
Imports TORTERIO.TORTERIOTools
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports Teigha.Geometry
Imports Teigha.DatabaseServices
Imports Bricscad.EditorInput
Imports Bricscad.ApplicationServices
Imports System.IO
Imports OfficeOpenXml
Imports System.Xml.XPath
Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices
Imports System.Drawing.Design
Imports System.Reflection.Emit

''' <summary>
''' A script item whose runtime settings are the properties in the settings regions, shown in a
''' property grid through the Browsable, Category and Editor attributes. The column index fields are
''' rewritten by each run's header scan, so they keep the last mapping found.
''' </summary>
<Serializable()> Public Class AcScriptObjects_XLSX_ExportWBlockToFolders
    Inherits CBoxBase

    Const tDebug As Boolean = False

#Region " ALL PUBLIC SETTINGS VIEWABLE AT A SINGLE OBJECT"


#Region " OBJECT PROPERTIES"

    Public Overrides ReadOnly Property AcScriptItemName As String
        Get
            ' A language code starting with "DE" selects the German text; every other code falls
            ' back to English, and the same choice repeats in each localized message.
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "XLSX Blöcke in Datei exportieren"
            Else
                Return "XLSX Export Blocks To Files"
            End If
        End Get
    End Property
    ''' <summary>
    ''' The description is the group name, a line break and then the same localized title that
    ''' AcScriptItemName returns.
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemDescription As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return AcScriptItemGroupName & ": " & vbNewLine & "XLSX Blöcke in Datei exportieren"
            Else
                Return AcScriptItemGroupName & ": " & vbNewLine & "XLSX Export Blocks To Files"
            End If
        End Get
    End Property
    ''' <summary>
    ''' The group name comes from a table that is indexed by the numeric language code rather than
    ''' by the "DE" prefix test.
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemGroupName As String
        Get
            Return CBoxConstants.CBoxGroupName_USERSPECLISTGC(LanguageCodeAsInt)
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemEnabled As Boolean
        Get
            Return True
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemName_DISPLAY As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "XLSX Blöcke in Datei exportieren"
            Else
                Return "XLSX Export Blocks To Files"
            End If
        End Get
    End Property

#End Region

    ''' <summary>
    ''' The long description uses the same two-way language switch and returns only the text for the
    ''' current language.
    ''' </summary>
    Public Overrides Function AcScriptItemDescriptionsLong() As String
        Dim tStr As String = ""
        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
            tStr = "Exportiert Blöcke in vorgegebenen Layern und Bereichen von einer DWG in eine neue DWG laut vorgaben einer Excel Tabelle"
        Else
            tStr = "Exprts blocks from given layers and coordinates from one DWG into another DWG according to an Excel file"
        End If

        Return tStr

    End Function

    ''' <summary>
    ''' The semicolon-separated value allows a trailing asterisk as a wildcard entry.
    ''' </summary>
    Public Overrides ReadOnly Property ModuleLimitedToCompanies As String
        Get
            Return "TORTERIO_*;EVLEVIO"
        End Get
    End Property
    Public Overrides ReadOnly Property DateFunctionIntroduction As String
        Get
            Return "2023-08-01"
        End Get
    End Property
    Public Overrides ReadOnly Property DateFunctionLastUpdate As String
        Get
            Return "2024-09-18"
        End Get
    End Property

    Public Overrides ReadOnly Property TORTERIORegAppName As String = "CBox_Advanced"
    Public Overrides ReadOnly Property TORTERIORegAppID As String = "5930"

#End Region

    ''' <summary>
    ''' Nothing inside the Try can throw, so this initialization reports success on every call.
    ''' </summary>
    Public Overrides Function initAssembly(Path As String) As Boolean
        Dim tResult As Boolean = False
        Try
            tResult = True
        Catch ex As Exception

        End Try

        Return tResult
    End Function

    ''' <summary>
    ''' The whole export runs only when IsActivated accepts the executing assembly; otherwise a
    ''' localized "not activated" message names the reg app and assembly, and False is returned.
    ''' </summary>
    Public Overrides Function executeFunction(AcadDoc As Bricscad.ApplicationServices.Document) As Boolean
        Dim tResult As Boolean = True

        If Me.IsActivated(Assembly.GetExecutingAssembly) = True Then

            ' Both Using variables start as Nothing, so the block ends without disposing anything;
            ' WBlockToFolders opens and disposes its own transactions.
            Using acTrans As Transaction = Nothing, _
                docloc As DocumentLock = Nothing
                Try
                    'Start to read the data from the posted in file/folder

                    tResult = WBlockToFolders(AcadDoc)

                Catch ex As Exception
                    ' An exception escaping WBlockToFolders is reported with its details and turns
                    ' the result False.
                    If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        TORTERIOMessaging.MessageAdd2("Fehler", ex)
                    Else
                        TORTERIOMessaging.MessageAdd2("Error", ex)
                    End If
                    tResult = False
                End Try


            End Using
        Else
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIOMessaging.MessageAdd2("Modul nicht aktiviert (" & TORTERIORegAppName & "/" & Assembly.GetExecutingAssembly.GetName.Name & ").")
            Else
                TORTERIOMessaging.MessageAdd2("Module not activated (" & TORTERIORegAppName & "/" & Assembly.GetExecutingAssembly.GetName.Name & ").")
            End If
            tResult = False
        End If
        Return tResult
    End Function

#Region " ALL FUNCTIONS stored at a single object"

    ''' <summary>
    ''' Drives the full run: it opens the workbook, maps the headers, then loops over the rows from
    ''' pStartRow to the sheet's last used row. Only a failure to open the workbook or an unexpected
    ''' exception sets the result to False. A missing file, a missing sheet and failed rows are
    ''' reported through messages, and tResult stays True in those cases.
    ''' </summary>
    Public Function WBlockToFolders(ByRef AcadDoc As Document) As Boolean
        Dim tResult As Boolean = True

        Dim xlPackage As ExcelPackage = Nothing
        Try
            ' The expanded path is written back to pFilePath, so the FilePath property shows the
            ' resolved path after the first run.
            If pFilePath.ToUpper.Contains("%USERPROFILE%") Then
                pFilePath = Environment.ExpandEnvironmentVariables(pFilePath)
            End If
            ' A blank or missing workbook path skips all processing and produces only the "not
            ' found" message at the end.
            If Not String.IsNullOrWhiteSpace(pFilePath) AndAlso IO.File.Exists(pFilePath) Then

                'EPLus Package öffnen
                Dim xlWorksheet As ExcelWorksheet = Nothing

                Try
                    ' Opening the package throws when the workbook is locked, for example while
                    ' Excel has it open, which is why the message asks for the file to be closed.
                    xlPackage = New ExcelPackage(New FileInfo(pFilePath))

                    ' The sheet is looked up by name. If no sheet has that name, xlWorksheet
                    ' stays Nothing and the run reports the missing sheet below.
                    xlWorksheet = xlPackage.Workbook.Worksheets(pSheetName)

                Catch ex As Exception
                    If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        TORTERIOMessaging.MessageAdd2("Funktion abgebrochen. Excel Datei muss geschlossen sein.", ex)
                    Else
                        TORTERIOMessaging.MessageAdd2("Function aborted. Excel file must be closed.", ex)
                    End If
                    tResult = False
                End Try

                'Data Lines and Colums
                '
                Dim tXRefErrors As New List(Of String)

                If tResult Then
                    If Not xlWorksheet Is Nothing Then
                        ' Dimension gives the last used row and column, and these bound both the
                        ' header scan and the row loop.
                        Dim tRowDataMax As Integer = xlWorksheet.Dimension.End.Row
                        Dim tColDataMax As Integer = xlWorksheet.Dimension.End.Column

                        'postition columns
                        For tX As Integer = 1 To tColDataMax
                            ' Header names are matched exactly and case-sensitively. For example,
                            ' "POS_X" in column 3 of the header row sets pColXPos to 3. A name
                            ' with no matching column keeps its current index, and if two columns
                            ' share a name, the later column wins.
                            If Not xlWorksheet.GetValue(Me.pHeaderRow, tX) Is Nothing Then

                                'this Is the column head
                                Dim colName As String = xlWorksheet.GetValue(Me.pHeaderRow, tX).ToString

                                If colName = pColNameXPos Then
                                    pColXPos = tX
                                ElseIf colName = pColNameYPos Then
                                    pColYPos = tX
                                ElseIf colName = pColNameXScale Then
                                    pColXScale = tX
                                ElseIf colName = pColNameYScale Then
                                    pColYScale = tX
                                ElseIf colName = pColNameSourceFile Then
                                    pColSourceFile = tX
                                ElseIf colName = pColNameLayer Then
                                    pColBlockLayer = tX
                                ElseIf colName = pColNameSourcePath Then
                                    pColSourcePath = tX
                                ElseIf colName = pColNameTargetPath Then
                                    pColTargetPath = tX
                                ElseIf colName = pColNameTargetFile Then
                                    pColTargetFile = tX
                                End If

                            End If
                        Next

                        Dim tRowsWithErrors As New List(Of Integer)

                        ' tError is shared across rows and must be cleared once the row is
                        ' handled. Otherwise every later row would be treated as
                        ' failed.
                        Dim tError As Boolean = False
                        'analyse each row
                        '
                        For tY As Integer = pStartRow To tRowDataMax

                            'init row variables
                            Dim tRowXPos As Double = 0.0
                            Dim tRowYPos As Double = 0.0
                            Dim tRowXScale As Double = 0.0
                            Dim tRowYScale As Double = 0.0
                            Dim tRowSourcePath As String = ""
                            Dim tRowSourceFile As String = ""
                            Dim tRowTargetPath As String = ""
                            Dim tRowTargetFile As String = ""
                            Dim tRowLayer As String = ""

                            'get ccontent from row and init variables
                            If validateRowData(xlWorksheet, tY, _
                                               tRowXPos, tRowYPos, _
                                               tRowXScale, tRowYScale, _
                                               tRowSourcePath, tRowSourceFile, _
                                               tRowTargetPath, tRowTargetFile, _
                                               tRowLayer) = True Then

                            Else
                                tError = True
                            End If

                            'process Row
                            '
                            If Not tError Then

                                ' Commas and semicolons both separate layer names. For example,
                                ' "WALL,DOOR;GLASS" becomes the three filters WALL, DOOR and
                                ' GLASS.
                                Dim tLayerFilter() As String = tRowLayer.Replace(",", ";").Split(";"c)

                                'open xref
                                Dim tXRefDB As New Database(False, True)
                                Try
                                    ' FileShare.Read lets the drawing be read while other
                                    ' readers have it open. An exception here is expected
                                    ' when it is open for writing.
                                    tXRefDB.ReadDwgFile(IO.Path.Combine(tRowSourcePath, tRowSourceFile), IO.FileShare.Read, True, "")
                                Catch ex2 As Exception
                                    ' This path leaves the row with Continue For or Exit For
                                    ' before the tError block, so the row is recorded only here.
                                    ' With AbortOnError the loop ends without the "Error in row"
                                    ' message.
                                    tRowsWithErrors.Add(tY) 'flag block import as concerning
                                    tXRefDB.Dispose()
                                    If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                                        TORTERIOMessaging.MessageAdd2("Quelldatei " & vbNewLine &
                                                                        IO.Path.Combine(tRowSourcePath, tRowSourceFile) & vbNewLine &
                                                                        " konnte nicht gelesen werden. Stellen Sie sicher, dass die Datei nicht geöffnet ist.")
                                    Else
                                        TORTERIOMessaging.MessageAdd2("Source file " & vbNewLine &
                                                                        IO.Path.Combine(tRowSourcePath, tRowSourceFile) & vbNewLine &
                                                                        " could not be read. Please ensure the file is closed.")
                                    End If
                                    If AbortOnError Then
                                        'stop function
                                        Exit For
                                    Else
                                        Continue For  'skip the row, try next row
                                    End If
                                End Try

                                'prepare blockObjectIdCollection
                                Dim acTrans As Transaction = Nothing
                                Dim acCurSpace As BlockTableRecord = Nothing
                                Dim acBlkTblXRef As BlockTable = Nothing
                                Try
                                    ' The source transaction is only read from and never
                                    ' committed; the Finally block below disposes it together with
                                    ' tXRefDB.
                                    acTrans = tXRefDB.TransactionManager.StartTransaction() ' only for reading
                                    acBlkTblXRef = acTrans.GetObject(tXRefDB.BlockTableId, OpenMode.ForRead)

                                    ' The source drawing's insertion units are kept so the new
                                    ' drawing can be given the same units before saving.
                                    Dim moduleUnit As UnitsValue = tXRefDB.Insunits

                                    'Collection of Objects to Copy, Note: only blocks can be copied (not entities)
                                    Dim tBlocksCol As New ObjectIdCollection

                                    ' This list stays empty unless pAlwaysIncludeXRefs is set,
                                    ' so the xref check in the loop below can only match in that mode.
                                    Dim tRowXRefsIDs As New List(Of String)

                                    'only in importMode Always = True add the XRef files to the collection of blocks to copy and skip blocks with same name
                                    If Me.pAlwaysIncludeXRefs Then

                                        ' getXRefIDs resolves the source's xrefs and returns the
                                        ' file names of those it could load, while unloaded ones
                                        ' are appended to tXRefErrors.
                                        tRowXRefsIDs = getXRefIDs(tXRefDB, tXRefErrors)

                                    End If

                                    'loop all entes in file
                                    'copy entities on layer + coordinates
                                    '
                                    getActiveSpace(acTrans, tXRefDB, OpenMode.ForRead)
                                    ' Model space of the source drawing is the only space scanned,
                                    ' so entities in paper space layouts are never exported.
                                    acCurSpace = getModelSpace(acTrans, tXRefDB, OpenMode.ForRead)
                                    For Each objId As ObjectId In acCurSpace

                                        ' Invalid or erased ids are skipped before opening, since
                                        ' they cannot be cloned.
                                        If objId.IsValid Then
                                            If objId.IsErased Then
                                                Continue For
                                            End If

                                            Dim acExEntity As Entity = CType(acTrans.GetObject(objId, OpenMode.ForRead), Entity)

                                            If Not acExEntity Is Nothing Then
                                                ' The cheaper layer test runs first, so geometric
                                                ' extents are computed only for entities on a wanted
                                                ' layer.
                                                If Me.isOnLayer(acExEntity, tLayerFilter) Then

                                                    'check for coordinates inside insertion field
                                                    Dim blkRefEnt As BlockReference = TryCast(acTrans.GetObject(objId, OpenMode.ForRead), BlockReference)

                                                    ' The row's POS values give the lower-left corner
                                                    ' and its SCALE values give the width and height of
                                                    ' the accepted rectangle.
                                                    If Me.isInBounds(acExEntity, New Point2d(tRowXPos, tRowYPos), New Scale2d(tRowXScale, tRowYScale)) = True Then
                                                        ' The reference's block name is compared with the
                                                        ' xref file names without extension that getXRefIDs
                                                        ' returned.
                                                        If Not blkRefEnt Is Nothing AndAlso tRowXRefsIDs.Contains(blkRefEnt.Name) Then
                                                            If pAlwaysIncludeXRefs Then
                                                                'nessesary nested block (XRef), copy to block table in memory
                                                            Else
                                                                'block is nested (XREF) and not in list -> Skip 
                                                                Continue For
                                                            End If
                                                        End If

                                                        'object inside bounds and on layer, keep
                                                        tBlocksCol.Add(objId)

                                                    Else
                                                        'outside bounds -> skip
                                                        Continue For
                                                    End If

                                                End If
                                            End If
                                        End If
                                    Next

                                    'paste block to new file
                                    '
                                    Dim newDB As New Database(True, True)
                                    Dim newTrans As Transaction = Nothing
                                    Try
                                        newTrans = newDB.TransactionManager.StartTransaction()

                                        newDB.Insunits = moduleUnit     'set new drawing units to original drawing units

                                        Dim ihm As New IdMapping
                                        ' Cloning goes straight into the new model space record,
                                        ' so the copied entities keep their source coordinates
                                        ' instead of being wrapped in a block.
                                        Dim newSpaceObj As ObjectId = getModelSpaceID(newDB)

                                        ' With DuplicateRecordCloning.Replace, symbol table
                                        ' records such as layers or block definitions that already
                                        ' exist by name in the new drawing are replaced by the
                                        ' source versions.
                                        tXRefDB.WblockCloneObjects(tBlocksCol, newSpaceObj, ihm, DuplicateRecordCloning.Replace, False)

                                        ' The new transaction is committed before SaveAs, so the
                                        ' cloned objects are part of the database that gets
                                        ' written.
                                        newTrans.Commit()

                                        'save file to disk
                                        Dim targetFileName As String = System.IO.Path.Combine(tRowTargetPath, tRowTargetFile & ".dwg")
                                        ' An existing target is deleted first so that SaveAs can
                                        ' write the file. If the delete or the save fails, for
                                        ' example because the file is open, the exception lands in
                                        ' exSave and the row is marked as failed.
                                        If System.IO.File.Exists(targetFileName) Then
                                            System.IO.File.Delete(targetFileName)
                                        End If
                                        newDB.SaveAs(targetFileName, DwgVersion.Current)
                                    Catch exSave As Exception
                                        tError = True
                                        If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                                            TORTERIOMessaging.MessageAdd2("Fehler beim Exportieren der Blöcke: " & exSave.Message)
                                        Else
                                            TORTERIOMessaging.MessageAdd2("Error exporting blocks: " & exSave.Message)
                                        End If
                                    Finally
                                        If Not newTrans Is Nothing Then
                                            newTrans.Dispose()
                                        End If
                                        newDB.Dispose()
                                    End Try

                                Catch ex As Exception
                                    tError = True
                                    If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                                        TORTERIOMessaging.MessageAdd2("Fehler beim Exportieren der Blöcke: " & ex.Message)
                                    Else
                                        TORTERIOMessaging.MessageAdd2("Error exporting blocks: " & ex.Message)
                                    End If
                                Finally
                                    ' The Finally block runs on success and failure alike, so the
                                    ' source drawing is released before the next row opens its own
                                    ' file.
                                    If Not acTrans Is Nothing Then
                                        acTrans.Dispose()
                                        acTrans = Nothing
                                    End If
                                    tXRefDB.Dispose()
                                End Try

                            End If

                            ' Reaching this point with tError set means validation, scanning or
                            ' saving failed; reading failures have already left the row earlier.
                            If tError = True Then
                                'assure reset of error
                                tError = False
                                'append row to list of failed rows
                                tRowsWithErrors.Add(tY)

                                ' With AbortOnError set, the rows already exported stay on
                                ' disk and no failed-row summary is shown.
                                If AbortOnError Then
                                    If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                                        TORTERIOMessaging.MessageAdd2("Fehler in Zeile " & CStr(tY) & ". Funktion abgebrochen")
                                    Else
                                        TORTERIOMessaging.MessageAdd2("Error in row " & CStr(tY) & ". Function aborted")
                                    End If
                                    Exit For

                                End If
                            Else
                                'row was fine, can remain in extraction
                            End If

                        Next

                        'Warnings
                        '
                        If tXRefErrors.Count > 0 Then
                            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                                TORTERIOMessaging.MessageAdd2("Folgende XRef-Quelldateien konnten nicht gefunden werden: " & vbNewLine &
                                                     String.Join("," & vbNewLine, tXRefErrors))
                            Else
                                TORTERIOMessaging.MessageAdd2("The following XRef-Sourcefiles could not be found: " & vbNewLine &
                                                     String.Join("," & vbNewLine, tXRefErrors))
                            End If
                        End If

                        ' The failed-row list is shown only when AbortOnError is off. For example,
                        ' failures in rows 4 and 9 produce "4,9".
                        If Not Me.AbortOnError AndAlso tRowsWithErrors.Count > 0 Then
                            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                                TORTERIOMessaging.MessageAdd2("Folgende Zeilen in der Tabelle könnten Fehler enthalten und konnten in der Funktion nicht erfolgreich verwendet werden: " &
                                     String.Join(Of Integer)(",", tRowsWithErrors))
                            Else
                                TORTERIOMessaging.MessageAdd2("The following rows in the table might contain errors and could not be used in the function: " &
                                     String.Join(Of Integer)(",", tRowsWithErrors))
                            End If
                        End If

                    Else
                        ' This is reached when the name passed to Worksheets matched no sheet.
                        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                            TORTERIOMessaging.MessageAdd2("Arbeitsblatt '" & pSheetName & "' nicht gefunden")
                        Else
                            TORTERIOMessaging.MessageAdd2("Sheet '" & pSheetName & "' not Found")
                        End If
                    End If

                End If

            Else
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    TORTERIOMessaging.MessageAdd2("Datei '" & pFilePath & "' nicht gefunden.")
                Else
                    TORTERIOMessaging.MessageAdd2("File '" & pFilePath & "' not found.")
                End If
            End If

        Catch ex As Exception
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIOMessaging.MessageAdd2("Funktion fehlgeschlagen.", ex)
            Else
                TORTERIOMessaging.MessageAdd2("Error running function.", ex)
            End If
            tResult = False
        Finally
            ' The package is disposed on every path, including when opening it failed partway.
            If Not xlPackage Is Nothing Then
                xlPackage.Dispose()
            End If
        End Try

        Return tResult
    End Function

    ''' <summary>
    ''' Returns the file names, without extension, of the xrefs attached directly to DB whose status
    ''' value is nonzero and whose database was loaded. Names of nodes without a loaded database go
    ''' to ErrorIDs. Only the root node's outgoing edges are visited, so xrefs nested inside other
    ''' xrefs are not listed.
    ''' </summary>
    Private Function getXRefIDs(ByVal DB As Database, ByRef ErrorIDs As List(Of String)) As List(Of String)
        Dim tNames As New List(Of String)
        'search for xrefs and add to Objectidcollection
        '
        DB.ResolveXrefs(True, False)
        ' The graph is built only after ResolveXrefs has run, so each node's Database reflects
        ' whether that xref could be loaded.
        Dim xrDbs As XrefGraph = DB.GetHostDwgXrefGraph(True)

        Dim root As GraphNode = xrDbs.RootNode
        For i As Integer = 0 To root.NumOut - 1
            Dim xrNode As XrefGraphNode = CType(root.Out(i), XrefGraphNode)
            If CInt(xrNode.XrefStatus) <> 0 Then 'Expected ENUM RxXrefStatus.Resolved, but its just not 
                If Not xrNode.Database Is Nothing Then
                    tNames.Add(IO.Path.GetFileNameWithoutExtension(xrNode.Database.Filename))
                Else
                    ErrorIDs.Add(xrNode.Name)
                End If

            End If

        Next

        Return tNames
    End Function

    ''' <summary>
    ''' Any "*" entry in the filter accepts every entity; otherwise layer names are compared after
    ''' trimming and upper-casing. For example, the filter " wall " matches layer "Wall". The result
    ''' is False when no entry matches.
    ''' </summary>
    Private Function isOnLayer(ByVal Entity As Entity, ByVal Layers() As String) As Boolean
        Dim result As Boolean = False

        Dim elxLayerName As String = Entity.Layer

        For Each tLayerLine As String In Layers
            If tLayerLine = "*" Then
                Return True
            End If

            If elxLayerName.Trim.ToUpper = tLayerLine.Trim.ToUpper Then
                Return True
            End If

        Next

        Return result

    End Function

    ''' <summary>
    ''' Accepts an entity only if it lies within the X range [X, X+ScaleX] and its Y extent
    ''' reaches no lower than Y and no higher than Y+ScaleY. Example: X=0, ScaleX=10, Y=5, ScaleY=2;
    ''' extents (1,5)-(9,7) pass, because 1&gt;=0, 5&gt;=5, 9&lt;=10 and 7&lt;=7.
    ''' </summary>
    Private Function isInBounds(ByVal Entity As Entity, ByVal StartPos As Point2d, ByVal Scale As Scale2d) As Boolean
        Dim tResult As Boolean = False

        Try
            Dim ext As Extents3d = Entity.GeometricExtents
            Dim ext1MinPt As Point3d = ext.MinPoint
            Dim ext1MaxPt As Point3d = ext.MaxPoint

            If ext1MinPt.X >= StartPos.X Then
                If ext1MinPt.Y >= StartPos.Y Then

                    '
                    If ext1MaxPt.X <= StartPos.X + Scale.X Then
                        If ext1MaxPt.Y <= StartPos.Y + Scale.Y Then

                            Return True

                        Else
                            Return False
                        End If
                    Else
                        Return False
                    End If
                Else
                    Return False
                End If
            Else
                Return False
            End If

        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Every field is read and checked even after one fails, and the result is False if any of them
    ''' fails. The numbers must be non-blank and parse as Double. The text fields only need a cell
    ''' value, but the source file must exist at the combined path and the target folder must
    ''' already exist, because it is never created.
    ''' </summary>
    Private Function validateRowData(ByVal Sheet As ExcelWorksheet, ByVal Row As Integer, _
                                      ByRef XPos As Double, ByRef YPos As Double, _
                                      ByRef XScale As Double, ByRef YScale As Double, _
                                      ByRef SourcePath As String, ByRef SourceFile As String, _
                                      ByRef TargetPath As String, ByRef TargetFile As String, _
                                      ByRef Layer As String) As Boolean

        Dim tResult As Boolean = True 'initial result is valid

        'read data
        Dim tXPosValue As Object = Sheet.GetValue(Row, pColXPos)
        Dim tYPosValue As Object = Sheet.GetValue(Row, pColYPos)
        Dim tXScaleValue As Object = Sheet.GetValue(Row, pColXScale)
        Dim tYScaleValue As Object = Sheet.GetValue(Row, pColYScale)
        Dim tSourcePathValue As Object = Sheet.GetValue(Row, pColSourcePath)
        Dim tSourceFileValue As Object = Sheet.GetValue(Row, pColSourceFile)
        Dim tTargetPathValue As Object = Sheet.GetValue(Row, pColTargetPath)
        Dim tTargetFileValue As Object = Sheet.GetValue(Row, pColTargetFile)
        Dim tLayerValue As Object = Sheet.GetValue(Row, pColBlockLayer)

        'validate/extract data
        'strings
        '
        If Not tXPosValue Is Nothing AndAlso Not String.IsNullOrWhiteSpace(tXPosValue.ToString.Trim) Then
            ' Double.TryParse uses the current culture; non-numeric text marks only this row
            ' as failed.
            If Not Double.TryParse(tXPosValue.ToString.Trim, XPos) Then tResult = False
        Else
            tResult = False
        End If
        If Not tYPosValue Is Nothing AndAlso Not String.IsNullOrWhiteSpace(tYPosValue.ToString.Trim) Then
            If Not Double.TryParse(tYPosValue.ToString.Trim, YPos) Then tResult = False
        Else
            tResult = False
        End If
        If Not tXScaleValue Is Nothing AndAlso Not String.IsNullOrWhiteSpace(tXScaleValue.ToString.Trim) Then
            If Not Double.TryParse(tXScaleValue.ToString.Trim, XScale) Then tResult = False
        Else
            tResult = False
        End If
        If Not tYScaleValue Is Nothing AndAlso Not String.IsNullOrWhiteSpace(tYScaleValue.ToString.Trim) Then
            If Not Double.TryParse(tYScaleValue.ToString.Trim, YScale) Then tResult = False
        Else
            tResult = False
        End If
        ' The check only looks for %USERPROFILE% without regard to case, but
        ' ExpandEnvironmentVariables then expands every %NAME% variable in the same text.
        If Not tSourcePathValue Is Nothing Then
            SourcePath = tSourcePathValue.ToString.Trim
            If SourcePath.ToUpper.Contains("%USERPROFILE%") Then
                SourcePath = Environment.ExpandEnvironmentVariables(SourcePath)
            End If
        Else
            tResult = False
        End If
        If Not tSourceFileValue Is Nothing Then
            SourceFile = tSourceFileValue.ToString.Trim
            If SourceFile.ToUpper.Contains("%USERPROFILE%") Then
                SourceFile = Environment.ExpandEnvironmentVariables(SourceFile)
            End If
        Else
            tResult = False
        End If
        If Not tTargetPathValue Is Nothing Then
            TargetPath = tTargetPathValue.ToString.Trim
            If TargetPath.ToUpper.Contains("%USERPROFILE%") Then
                TargetPath = Environment.ExpandEnvironmentVariables(TargetPath)
            End If
        Else
            tResult = False
        End If
        If Not tTargetFileValue Is Nothing Then
            TargetFile = tTargetFileValue.ToString.Trim
            If TargetFile.ToUpper.Contains("%USERPROFILE%") Then
                TargetFile = Environment.ExpandEnvironmentVariables(TargetFile)
            End If
        Else
            tResult = False
        End If
        If Not tLayerValue Is Nothing AndAlso Not String.IsNullOrWhiteSpace(tLayerValue.ToString.Trim) Then
            Layer = tLayerValue.ToString.Trim
        Else
            tResult = False
        End If

        'check if source file in "SourceFilename" exists
        If Not IO.File.Exists(IO.Path.Combine(SourcePath, SourceFile)) Then
            tResult = False
        End If

        'if Folder does not exist, return error -> false
        If Not IO.Directory.Exists(TargetPath) Then
            tResult = False
        End If

        Return tResult

    End Function

#End Region

#Region " FUNCTION SETTINGS"

#Region " FILE PATH"

    ''' <summary>
    ''' Backing field that WBlockToFolders reads directly and may overwrite with the expanded path.
    ''' </summary>
    Dim pFilePath As String = ""
    <Browsable(True), DisplayName("File Path"), _
    Description("Excel Vorlagedatei Pfad" & vbNewLine &
                "Excel Template Path"), _
    Editor(GetType(CBoxTypeConverters.FileSelectTypeEditor_XLSX_CREATE), GetType(UITypeEditor)), _
    Category("Function-Details")>
    Public Property FilePath() As String
        Get
            Return pFilePath
        End Get
        Set(ByVal Value As String)
            ' The trimmed value is stored before any check, so the messages below only warn the
            ' user and the value is kept either way.
            pFilePath = Value.Trim

            ' A name that is only the extension is also rejected. For example, ".xlsx" becomes
            ' empty after the ".XLSX" text is removed.
            If Value.Trim.Length = 0 OrElse Value.Trim.ToUpper.Replace(".XLSX", "") = "" Then
                'check for file,path or empty String in 'FileName (to read from)'
                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    MsgBox("Dateiname 'FileName (to read from)' nicht gültig/nicht angegeben.")
                Else
                    MsgBox("Filename in 'FileName (to read from)' not valid/not specified.")
                End If
                Return
            ElseIf Not pFilePath.ToUpper.EndsWith(".XLSX") Then
                'check for valid File suffix
                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    MsgBox("Angegebener Dateiname 'FileName (to read from)' ist kein gültiger Typ (zulässig: *.XLSX).")
                Else
                    MsgBox("File specified in 'FileName (to read from)' does not have an allowed extension (allowed: .XLSX).")
                End If
                Return
            ElseIf Not My.Computer.FileSystem.FileExists(Value.Trim) Then
                Return
            End If

        End Set
    End Property

    Dim pSheetName As String = ""
    <Browsable(True), DisplayName("Sheet Name"), _
    Description("Excel Vorlagedatei Arbeitsblattname" & vbNewLine &
                "Excel Template Worksheet Name"),
    Category("Function-Details")>
    Public Property SheetName() As String
        Get
            Return pSheetName
        End Get
        Set(ByVal Value As String)
            ' An empty sheet name is stored too, and it later leads to the "Sheet not found"
            ' message.
            pSheetName = Value.Trim

            If Value.Trim.Length = 0 Then
                'check for empty sheet name
                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    MsgBox("Arbeitsblattname '" & Value & "' nicht gültig/nicht angegeben.")
                Else
                    MsgBox("Sheetname in '" & Value & "' not valid/not specified.")
                End If
                Return
            Else
                'OK
            End If

        End Set
    End Property

    ''' <summary>
    ''' Default first data row, which is the row right after the default header row 2.
    ''' </summary>
    Dim pStartRow As Integer = 3
    <Browsable(True), DisplayName("Start Row"), _
    Description("Erste Zeile in der Tabelle die Daten enthält" & vbNewLine &
                "First row in the table containing data"), _
    Category("Function-Details")>
    Public Property StartRow() As Integer
        Get
            Return pStartRow
        End Get
        Set(ByVal Value As Integer)
            pStartRow = Value
        End Set
    End Property

    ''' <summary>
    ''' The row whose cell texts are compared with the pColName fields to find each column.
    ''' </summary>
    Dim pHeaderRow As Integer = 2
    <Browsable(True), DisplayName("Header Row"), _
    Description("Zeile in der Tabelle welche die Spaltennamen enthält" & vbNewLine &
                "Row which contains the column headers"), _
    Category("Function-Details")>
    Public Property HeaderRow() As Integer
        Get
            Return pHeaderRow
        End Get
        Set(ByVal Value As Integer)
            pHeaderRow = Value
        End Set
    End Property

    Dim pColNameEntFile As String = "_EntFileName"

    Dim pColNameRefFile As String = "_RefFileName"

    ''' <summary>
    ''' Header texts the scan compares with exactly. Source path and source file are found under the
    ''' headers "PATH" and "ROOM", not under headers with those names.
    ''' </summary>
    Dim pColNameXPos As String = "POS_X"

    Dim pColNameYPos As String = "POS_Y"

    Dim pColNameXScale As String = "SCALE_X"

    Dim pColNameYScale As String = "SCALE_Y"

    Dim pColNameLayer As String = "LAYER"

    Dim pColNameSourcePath As String = "PATH" 'SOURCEPATH

    Dim pColNameSourceFile As String = "ROOM" 'SOURCEFILE

    ''' <summary>
    ''' Headers for the target folder and for the target file name, which is given without the .dwg
    ''' extension.
    ''' </summary>
    Dim pColNameTargetPath As String = "ZIEL_WBLOCK"

    Dim pColNameTargetFile As String = "ZIEL_DATEINAME"

#End Region

#Region " ACTION SPECIFIC SETTINGS"

    ''' <summary>
    ''' When set, the first failed row ends the run, and the rows already exported stay on disk.
    ''' </summary>
    Dim pAbortOnError As Boolean = False

    <Browsable(True), DisplayName("Abort on Error"), _
    Description("Wenn aktiviert wird die Funktion abgebrochen sobald eine Zeile nicht korrekt ausgelesen wird. Wenn nicht wird die Zeile vorgemerkt und übersprungen." & vbNewLine &
                "If enabled the function will abort as soon as a row cannot be read correctly. If not the row will be noted and skipped."), _
    Category("Function-Details")>
    Public Property AbortOnError() As Boolean
        Get
            Return pAbortOnError
        End Get
        Set(ByVal Value As Boolean)
            pAbortOnError = Value
        End Set
    End Property

    ''' <summary>
    ''' When set, each row resolves the source drawing's xrefs through getXRefIDs, which can add
    ''' entries to the unresolved-xref warning.
    ''' </summary>
    Dim pAlwaysIncludeXRefs As Boolean = False
    <Browsable(True), DisplayName("Always Include XRefs"), _
    Description("Wenn deaktiviert werden XRefs übersprungen wenn kein Layerfilter verwendet wird ('*' als Filter)." & vbNewLine &
                "If deactivated, XRefs will be skipped if no layer filter is applied ('*' as filter)."), _
    Category("Function-Details")>
    Public Property AlwaysIncludeXRefs() As Boolean
        Get
            Return pAlwaysIncludeXRefs
        End Get
        Set(ByVal Value As Boolean)
            pAlwaysIncludeXRefs = Value
        End Set
    End Property

    ''' <summary>
    ''' Default column positions used when a header is missing. The scan overwrites these on the
    ''' instance, so a mapping found in one run carries over to later runs.
    ''' </summary>
    Dim pColXPos As Integer = 1
    Dim pColYPos As Integer = 2
    Dim pColXScale As Integer = 3
    Dim pColYScale As Integer = 4
    Dim pColSourceFile As Integer = 5
    Dim pColBlockLayer As Integer = 6
    Dim pColSourcePath As Integer = 7
    Dim pColTargetPath As Integer = 8
    Dim pColTargetFile As Integer = 9

#End Region


#End Region


End Class
