' Restyles block references in the drawing from an .xlsx table keyed by material code.
' StyleByMaterial reads the worksheet named in the property grid and finds its columns by header
' text. It then builds a dictionary of Material rows and, under one document lock and one
' transaction, walks each eligible block definition, collecting its references, including those of
' anonymous dynamic variants. For each reference carrying the material attribute,
' applyMaterialToBlock moves it to the layer named by the row and sets that layer's colour and
' transparency plus the dynamic hatch properties, while markErrorBlocks draws a line to the origin
' from references whose code is not in the table. executeFunction is the entry point; it checks
' the licence first and turns exceptions into messages.
Imports System.ComponentModel
Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports Teigha.Colors
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcTools
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging


<Serializable()>
Public Class AcScriptObjects_StyleByMaterialCode
    Inherits CBoxBase
    Const tDebug As Boolean = False

    Public Overrides ReadOnly Property AcScriptItemName As String
        Get
            ' Every language switch in this class tests the upper-cased short code for a DE
            ' prefix, so "de-CH" or "DE" give German and anything else gives English.
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Stil über Materialcode definieren"
            Else
                Return "Style by material Code"
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemDescription As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                ' The group name comes first and is followed by a line break, so the function
                ' title appears on a second line.
                Return AcScriptItemGroupName & ": " & vbCrLf & "Stil über Materialcode definieren"
            Else
                Return AcScriptItemGroupName & ": " & vbCrLf & "Style by material Code"
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemGroupName As String
        Get
            ' The base class's language code picks the group name from the shared constant table.
            Return CBoxToolsCAD.CBoxConstants.CBoxGroupName_USERSPECLISTGC(LanguageCodeAsInt)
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
                Return "Stil über Materialcode definieren"
            Else
                Return "Style by material Code"
            End If
        End Get
    End Property

    Public Overrides Function AcScriptItemDescriptionsLong() As String
        ' Only the German branch has a long description; every other language returns an empty
        ' string.
        Dim sRet As String = ""

        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
            sRet = "Passt Schraffur- und Layerstile laut Materialcodes und Exceltabelle in der Zeichnung an."

            sRet = sRet & ""
        Else
            sRet = ""

        End If

        Return sRet
    End Function

    Public Overrides ReadOnly Property ModuleLimitedToCompanies As String
        Get
            Return "TORTERIO_*;EVLEVIO"
        End Get
    End Property

    Public Overrides ReadOnly Property DateFunctionIntroduction As String
        Get
            Return "2023-11-14"
        End Get
    End Property

    Public Overrides ReadOnly Property DateFunctionLastUpdate As String
        Get
            Return "2024-09-18"
        End Get
    End Property

    ''' <summary>
    ''' This name also appears in the not-activated message that executeFunction builds.
    ''' </summary>
    Public Overrides ReadOnly Property TORTERIORegAppName As String = "CBox_Advanced"
    Public Overrides ReadOnly Property TORTERIORegAppID As String = "5930"

    Public Overrides Function initAssembly(Path As String) As Boolean
        Dim blnRetOK As Boolean = False

        Try
            blnRetOK = True
        Catch ex As Exception
            '
        End Try

        Return blnRetOK

    End Function


    Public Overrides Function executeFunction(AcadDoc As Bricscad.ApplicationServices.Document) As Boolean
        ' A module without a licence never touches the drawing; the message names the reg app and
        ' the running assembly so the missing licence can be identified.
        If isModuleLicensed() = True Then

            Try
                ' Any exception escaping StyleByMaterial is turned into a message here and the
                ' call reports False, so the caller never receives the exception.
                executeFunction = StyleByMaterial(AcadDoc)
            Catch ex As Exception
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    TORTERIOMessageAdd("Fehler", ex)
                Else
                    TORTERIOMessageAdd("Error", ex)
                End If

                executeFunction = False

            End Try

        Else
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIOMessageAdd("Modul nicht aktiviert (" & TORTERIORegAppName & "/" & System.Reflection.Assembly.GetExecutingAssembly.GetName.Name & ").")
            Else
                TORTERIOMessageAdd("Module not activated (" & TORTERIORegAppName & "/" & System.Reflection.Assembly.GetExecutingAssembly.GetName.Name & ").")
            End If

            executeFunction = False
        End If

    End Function

    ''' <summary>
    ''' Holds one table row. TransparencyPercent is used as a fraction, so 0 maps to alpha 255 (opaque)
    ''' and 1 to alpha 0.
    ''' </summary>
    Private Class Material
        Sub New(MaterialCode As String, LayerPrefix As String, RGB As Color, HatchType As String, Transparency As Double, Scale As Double)
            pMatCode = MaterialCode
            pLayerPrefix = LayerPrefix
            pRGB = RGB
            pHatch = HatchType
            pTransparency = Transparency
            pScale = Scale
        End Sub

        Private pMatCode As String
        Friend Property MatCode As String
            Get
                Return pMatCode
            End Get
            Set(value As String)
                pMatCode = value
            End Set
        End Property

        Private pLayerPrefix As String
        Friend Property LayerPrefix As String
            Get
                Return pLayerPrefix
            End Get
            Set(value As String)
                pLayerPrefix = value
            End Set
        End Property

        Private pRGB As Color
        Friend Property RGB As Color
            Get
                Return pRGB
            End Get
            Set(value As Color)
                pRGB = value
            End Set
        End Property

        Private pHatch As String
        Friend Property Hatch As String
            Get
                Return pHatch
            End Get
            Set(value As String)
                pHatch = value
            End Set
        End Property

        Private pTransparency As Double
        Friend Property TransparencyPercent As Double
            Get
                Return pTransparency
            End Get
            Set(value As Double)
                pTransparency = value
            End Set
        End Property

        Private pScale As Double
        Friend Property Scale As Double
            Get
                Return pScale
            End Get
            Set(value As Double)
                pScale = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' Returns True only when the file and sheet were found and no exception escaped; references
    ''' marked for an unknown code do not make the result False. The whole table is read before the
    ''' drawing is locked, so an error in the data, such as a repeated material code, aborts before
    ''' any drawing change.
    ''' </summary>
    Public Function StyleByMaterial(ByRef AcadDoc As Bricscad.ApplicationServices.Document) As Boolean
        Dim db As Database = AcadDoc.Database
        Dim ed As Editor = AcadDoc.Editor
        Dim docLock As DocumentLock = Nothing
        Dim ta As Transaction = Nothing
        Dim package As OfficeOpenXml.ExcelPackage = Nothing
        Dim endOK As Boolean = True

        Try


            ' The expansion is written back into the field, so after the first run the property
            ' holds the expanded path. Other variables in the same string are expanded too, but
            ' only when %USERPROFILE% is present, which is checked without regard to case.
            If pFilePath.ToUpper.Contains("%USERPROFILE%") Then
                pFilePath = Environment.ExpandEnvironmentVariables(pFilePath)
            End If

            'check validity of input
            If Not String.IsNullOrWhiteSpace(pFilePath) AndAlso System.IO.File.Exists(pFilePath) Then

                'Read the Register file
                Dim wsheet As OfficeOpenXml.ExcelWorksheet = Nothing

                Try
                    ' If opening fails, for example because another program holds the file, wsheet
                    ' stays Nothing. The abort message below is then followed by the
                    ' sheet-not-found message as well. A sheet name that does not exist also
                    ' leaves wsheet Nothing.
                    package = New OfficeOpenXml.ExcelPackage(New IO.FileInfo(pFilePath))
                    wsheet = package.Workbook.Worksheets(pSheetName)

                Catch ex As Exception
                    If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        TORTERIOMessageAdd("Funktion abgebrochen. Excel Datei muss geschlossen sein.", ex) '* sonst werden nachfolgende Werte nicht korrekt übertragen
                    Else
                        TORTERIOMessageAdd("Function aborted. Excel file must be closed.", ex) '* otherwise, subsequent values will not be transferred correctly
                    End If

                    endOK = False

                End Try

                If Not wsheet Is Nothing Then

                    ' These positions stay in use for any header not found in the header row, so a
                    ' sheet without the expected headers is read as columns A to F in this order.
                    Dim colMatCode As Integer = 1
                    Dim colLayer As Integer = 2
                    Dim colRGB As Integer = 3
                    Dim colHatch As Integer = 4
                    Dim colTransparency As Integer = 5
                    Dim colScale As Integer = 6

                    'read header in headerrow and assign indices of the required values

                    For i As Integer = 1 To wsheet.Dimension.End.Column
                        Dim cell As String
                        ' Header cells are compared whole with =, so extra spaces or other wording
                        ' leave the default column in place. Each cell sets at most one column,
                        ' and if the same header text appears twice, the right-most column wins.
                        cell = wsheet.GetValue(pHeaderRow, i)?.ToString

                        If cell = pColNameHatch Then
                            colHatch = i
                            Continue For
                        End If

                        If cell = pColNameMatCode Then
                            colMatCode = i
                            Continue For
                        End If

                        If cell = pColNameLayer Then
                            colLayer = i
                            Continue For
                        End If

                        If cell = pColNameRGB Then
                            colRGB = i
                            Continue For
                        End If

                        If cell = pColNameScale Then
                            colScale = i
                            Continue For
                        End If

                        If cell = pColNameTransparency Then
                            colTransparency = i
                            Continue For
                        End If

                    Next

                    'read values
                    Dim matList As New Dictionary(Of String, Material)

                    ' If StartRow is not below HeaderRow, the header row is read as data too: its
                    ' material code cell, for example "Materialcode", becomes a key like any
                    ' other.
                    For i As Integer = pStartRow To wsheet.Dimension.End.Row

                        Dim matcode As String = wsheet.GetValue(i, colMatCode)?.ToString
                        ' Rows whose material code cell is empty are skipped, so the table may
                        ' contain gaps.
                        If matcode Is Nothing Then Continue For

                        Dim layerprefix As String = wsheet.GetValue(i, colLayer)?.ToString
                        ' An empty RGB cell gives black, as an unreadable one does.
                        Dim rgb As Color = ColorFromRGBString(wsheet.GetValue(i, colRGB)?.ToString)
                        Dim hatch As String = wsheet.GetValue(i, colHatch)?.ToString
                        ' A decimal comma becomes a point before Val, so "0,25" gives 0.25. An
                        ' empty cell gives 0, and so does text that does not start with a number.
                        Dim trnsp As Double = Val(wsheet.GetValue(i, colTransparency)?.ToString.Replace(",", "."))
                        Dim scale As Double = Val(wsheet.GetValue(i, colScale)?.ToString.Replace(",", "."))

                        Dim newMat As New Material(matcode, layerprefix, rgb, hatch, trnsp, scale)
                        ' Keys are the cell text as written and the dictionary compares them
                        ' case-sensitively, so "B25" and "b25" are different materials. A repeated
                        ' code throws here, and since no transaction is open yet, the drawing
                        ' stays unchanged.
                        matList.Add(newMat.MatCode, newMat)
                    Next

                    ' Lock and transaction are taken only after the table is complete. All edits
                    ' below, including the marker lines, belong to this single transaction and
                    ' persist only if it commits.
                    docLock = AcadDoc.LockDocument
                    ta = AcadDoc.Database.TransactionManager.StartTransaction
                    ' Marker lines for unknown codes are appended to this space.
                    Dim space As BlockTableRecord = getModelSpace(ta, db, OpenMode.ForWrite)

                    Dim bt As BlockTable = ta.GetObject(AcadDoc.Database.BlockTableId, OpenMode.ForRead)

                    For Each btrId As ObjectId In bt

                        If btrId.IsValid AndAlso Not btrId.IsErased Then

                            Dim btr As BlockTableRecord = ta.GetObject(btrId, OpenMode.ForRead)

                            ' Anonymous definitions are skipped because their references are
                            ' reached through their dynamic parent below. External references,
                            ' overlays and proxies are never restyled.
                            If Not btr.IsAnonymous AndAlso Not btr.IsAProxy AndAlso Not btr.IsFromExternalReference AndAlso Not btr.IsFromOverlayReference Then

                                ' The filter is rebuilt for each definition. An empty filter
                                ' becomes "*", and commas and semicolons both separate entries, so
                                ' "WALL*,SLAB" and "WALL*;SLAB" give the same list.
                                Dim filter As String = pBlockFilter.ToUpper
                                If String.IsNullOrWhiteSpace(filter) Then filter = "*"
                                Dim filterA As String() = filter.Replace(",", ";").Split(";")

                                ' The name and the list are both upper-cased, so the filter
                                ' ignores case; how entries match is left to isStringPartOfList.
                                If Not CBoxToolsCAD.isStringPartOfList(btr.Name.ToUpper, filterA, False) Then
                                    Continue For 'block is not in the list of blocks to handle. do nothing
                                End If


                                'find the block references in which these settings should be updated
                                Dim storerefs As ObjectIdCollection = btr.GetBlockReferenceIds(False, True)
                                ' GetBlockReferenceIds is called with directOnly False, so
                                ' references nested inside other blocks are collected too. The
                                ' empty collection lets the dynamic additions below work when
                                ' there are no direct references.
                                If storerefs Is Nothing Then storerefs = New ObjectIdCollection


                                ' A dynamic reference whose properties differ from the defaults
                                ' points at an anonymous definition, so the references of each
                                ' anonymous variant are added to the same collection.
                                If btr.IsDynamicBlock Then
                                    Dim anonrefs As ObjectIdCollection = btr.GetAnonymousBlockIds
                                    If Not anonrefs Is Nothing AndAlso anonrefs.Count > 0 Then
                                        For Each blid As ObjectId In anonrefs
                                            Dim anonbtr As BlockTableRecord = ta.GetObject(blid, OpenMode.ForRead)
                                            Dim brefs As ObjectIdCollection = anonbtr.GetBlockReferenceIds(False, True)
                                            If Not brefs Is Nothing AndAlso brefs.Count > 0 Then
                                                For Each blrefid As ObjectId In brefs
                                                    storerefs.Add(blrefid)
                                                Next
                                            End If
                                        Next
                                    End If
                                End If

                                If Not storerefs Is Nothing AndAlso storerefs.Count > 0 Then
                                    For Each id As ObjectId In storerefs
                                        ' Stale or erased ids are passed over rather than opened.
                                        If id.IsValid AndAlso Not id.IsErased Then
                                            Dim bref As BlockReference = ta.GetObject(id, OpenMode.ForRead)

                                            ' Only a reference that actually has this attribute
                                            ' reaches the dictionary lookup below; blocks without
                                            ' it get neither styling nor a marker.
                                            Dim matcode As String = BlockRefGetAttValue(ta, bref.AttributeCollection, pAttNameMaterial)

                                            'the attrib value may be empty
                                            If Not BlockRefGetAttRef(ta, bref.AttributeCollection, pAttNameMaterial, OpenMode.ForRead) Is Nothing Then
                                                'check if the material code exists in the material list
                                                If matList.ContainsKey(matcode) Then

                                                    ' Every reference with this code gets the same layer
                                                    ' and settings; a value that differs only in case is
                                                    ' not found and is marked instead.
                                                    Dim mat As Material = matList.Item(matcode)
                                                    'apply mat settings to the blockreference
                                                    applyMaterialToBlock(ta, db, mat, bref)
                                                Else
                                                    'mark block
                                                    'create lines pointing at the block to mark it
                                                    markErrorBlocks(ta, space, bref)
                                                End If
                                            End If
                                        End If
                                    Next
                                End If
                            End If
                        End If
                    Next
                Else
                    If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        TORTERIOMessageAdd("Arbeitsblatt '" & pSheetName & "' konnte nicht gefunden werden.")
                    Else
                        TORTERIOMessageAdd("Worksheet '" & pSheetName & "' could not be found.")
                    End If

                    endOK = False
                End If

            Else
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    TORTERIOMessageAdd("Datei '" & pFilePath & "' konnte nicht gefunden werden.")
                Else
                    TORTERIOMessageAdd("File '" & pFilePath & "' could not be found.")
                End If
                endOK = False
            End If

            ' Reached only when no exception was thrown. ta is Nothing when the file or sheet was
            ' missing, so nothing is committed then. After an exception the transaction is
            ' disposed uncommitted, which discards every change from this run.
            ta?.Commit()

        Catch ex As Exception
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIOMessageAdd("Funktion fehlgeschlagen", ex)
            Else
                TORTERIOMessageAdd("Error running function", ex)
            End If

            endOK = False
        Finally

            ' The transaction is disposed before the document lock is released, in reverse
            ' order of acquisition; the workbook is released on every path.
            ta?.Dispose()
            docLock?.Dispose()
            package?.Dispose()

        End Try

        Return endOK

    End Function

    ''' <summary>
    ''' Puts the reference on the layer named by the material's layer value, then styles the layer
    ''' rather than the reference. Every reference on that layer name therefore ends up with the
    ''' colour and transparency of the last material applied to it.
    ''' </summary>
    Private Sub applyMaterialToBlock(ByRef TrAct As Transaction, ByRef DB As Database, Material As Material, ByRef BlockRef As BlockReference)

        Try
            If Not BlockRef Is Nothing AndAlso Not Material Is Nothing Then


                ' The caller opened the reference for read; upgrading it here lets the same
                ' transaction change it without reopening.
                BlockRef.UpgradeOpen()

                ' The whole layer cell value is used as the layer name; nothing is appended to it.
                Dim layerName As String = Material.LayerPrefix

                ' The layer record is opened for write because colour and transparency are set on
                ' the layer itself, not on the reference.
                Dim lid As ObjectId = CBoxToolsCAD.createLayer(TrAct, DB, layerName, False)
                Dim ltr As LayerTableRecord = TrAct.GetObject(lid, OpenMode.ForWrite)
                BlockRef.LayerId = lid

                ' The opaque part (1 - transparency) is scaled to a byte alpha, and the conversion
                ' rounds half to even: 0.5 gives 127.5, stored as 128, and 0.3 gives 178.5, stored
                ' as 178; an empty cell (0) stays opaque. A value above 1 or below 0 throws
                ' OverflowException, which the Catch below only prints; by then the reference is
                ' already on the new layer, but the layer colour and hatch are not set.
                Dim trans As Byte = 255 * (1 - Material.TransparencyPercent)
                ltr.Transparency = New Transparency(trans)
                ltr.Color = Material.RGB

                ' Records whether the dynamic branch ran; only references that are not dynamic
                ' reach the thaw below.
                Dim _IsDynamicBlockDone As Boolean = False

                If BlockRef.IsDynamicBlock Then
                    _IsDynamicBlockDone = True
                    ' Both property names are compared upper-cased, so the grid values may use any
                    ' case; properties with other names are left alone.
                    For Each dynProp As DynamicBlockReferenceProperty In BlockRef.DynamicBlockReferencePropertyCollection

                        If dynProp.PropertyName.ToUpper = pDynPropNameHatchPattern.ToUpper Then
                            Dim allowed As Object() = dynProp.GetAllowedValues
                            For Each v As Object In allowed
                                ' The comparison is case-insensitive. If no allowed value
                                ' matches the material's hatch type (or its cell is empty), the
                                ' pattern is left unchanged.
                                If v.ToString.ToUpper = Material.Hatch?.ToUpper Then
                                    dynProp.Value = v
                                End If
                            Next

                        ElseIf dynProp.PropertyName.ToUpper = pDynPropNameHatchScale.ToUpper Then
                            ' The scale is written exactly as read, so an empty scale cell writes
                            ' 0.
                            dynProp.Value = Material.Scale
                        End If
                    Next
                End If

                'fringe case with dynamic blocks: the layer is thawed, so the block shows.
                If Not _IsDynamicBlockDone Then
                    ' A layer reached only through dynamic references therefore keeps its frozen
                    ' state.
                    ltr.IsFrozen = False
                End If
            End If

        Catch ex As Exception
            ' Errors are only written to the debug output. Whatever changed before the failure
            ' stays in the transaction and is committed with the rest, and StyleByMaterial still
            ' returns True.
            Debug.Print(ex.Message)
        End Try

    End Sub

    ''' <summary>
    ''' Draws one line from the reference's insertion point to the origin, so unknown codes show as
    ''' lines converging on 0,0,0. Position is in the coordinates of the space that owns the
    ''' reference. For a reference nested in another block, the line therefore starts at the
    ''' reference's position inside that block's definition.
    ''' </summary>
    Private Sub markErrorBlocks(ByRef TrAct As Transaction, ByRef Space As BlockTableRecord, Block As BlockReference)
        Dim l As Line = New Line

        l.StartPoint = Block.Position
        l.EndPoint = New Point3d(0, 0, 0)
        ' Colour index 256 is ByLayer, so the line takes the red of its layer.
        l.ColorIndex = 256

        ' The layer is looked up on every call and set to red each time, so a colour changed by
        ' hand is reset on the next run.
        Dim layerId As ObjectId = CBoxToolsCAD.createLayer(TrAct, Block.Database, pErrorLineLayer, False)
        Dim ltr As LayerTableRecord = TrAct.GetObject(layerId, OpenMode.ForWrite)
        l.LayerId = layerId

        'show the error line layer in red
        ltr.Color = Color.FromRgb(255, 0, 0)

        Space.AppendEntity(l)
        ' Registers the new line with the transaction, so it is committed or discarded together
        ' with the other changes.
        TrAct.AddNewlyCreatedDBObject(l, True)

    End Sub

    ''' <summary>
    ''' The input may use ';' or ',' as the separator. A parse error keeps the components read
    ''' so far and leaves the rest at 0, so "255;abc;10" gives (255,0,0) and "10;20" gives
    ''' (10,20,0). A component above 255 fails to parse, and Nothing gives (0,0,0).
    ''' </summary>
    Private Function ColorFromRGBString(RGB As String) As Color
        Dim s As String = RGB?.Replace(",", ";")
        Dim r As Byte = 0
        Dim g As Byte = 0
        Dim b As Byte = 0

        Try
            ' A Nothing input makes Split throw, which leaves all three at 0. Components after the
            ' third are ignored, and Byte.Parse allows spaces around each number, so "10; 20; 30;
            ' 40" gives (10,20,30).
            r = Byte.Parse(s.Split(";")(0))
            g = Byte.Parse(s.Split(";")(1))
            b = Byte.Parse(s.Split(";")(2))
        Catch ex As Exception

        End Try

        Return Color.FromRgb(r, g, b)
    End Function

    ''' <summary>
    ''' Backing field for FilePath; StyleByMaterial reads it directly and may replace it with the
    ''' expanded path.
    ''' </summary>
    Dim pFilePath As String = ""
    <Browsable(True)>
    <DisplayName("File Path")>
    <Description("Excel Vorlagedatei Pfad" & vbNewLine & "Excel Template Path")>
    <CategoryAttribute("Function-Details")>
    <System.ComponentModel.Editor(GetType(CBoxToolsCAD.CBoxTypeConverters.FileSelectTypeEditor_XLSX_CREATE), GetType(System.Drawing.Design.UITypeEditor))>
    Public Property FilePath As String
        Get
            Return pFilePath
        End Get
        Set(value As String)
            ' The trimmed value is stored before any check, so the message boxes only warn; an
            ' invalid or missing path stays set and StyleByMaterial reports it when run. For
            ' example, ".xlsx" gives the not-valid message and "plan.xls" the extension message. A
            ' well-formed path to a missing file is kept without any message.
            pFilePath = value.Trim

            If value.Trim.Length = 0 OrElse value.Trim.ToUpper.Replace(".XLSX", "") = "" Then
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    MsgBox("Dateiname 'FileName (to read from)' nicht gültig/nicht angegeben.")
                Else
                    MsgBox("Filename in 'FileName (to read from)' not valid/not specified.")
                End If
                Exit Property
            ElseIf Not pFilePath.ToUpper.EndsWith(".XLSX") Then
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    MsgBox("Angegebener Dateiname 'FileName (to read from)' ist kein gültiger Typ (zulässig: *.XLSX).")
                Else
                    MsgBox("File specified in 'FileName (to read from)' does not have an allowed extension (allowed: .XLSX).")
                End If
                Exit Property
            ElseIf Not My.Computer.FileSystem.FileExists(value.Trim) Then
                Exit Property
            End If
        End Set
    End Property

    Dim pSheetName As String = "Tabelle 1"
    <Browsable(True)>
    <DisplayName("Sheet Name")>
    <Description("Excel Vorlagedatei Arbeitsblattname" & vbNewLine & "Excel Template Worksheet Name")>
    <CategoryAttribute("Function-Details")>
    Public Property SheetName As String
        Get
            Return pSheetName
        End Get
        Set(value As String)
            ' The name is stored even when empty; after the warning, the empty name is still used
            ' for the worksheet lookup.
            pSheetName = value.Trim

            If value.Trim.Length = 0 Then
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    MsgBox("Arbeitsblattname '" & value & "' nicht gültig/nicht angegeben.")
                Else
                    MsgBox("Sheetname in '" & value & "' not valid/not specified.")
                End If
            End If
        End Set
    End Property

    Dim pStartRow As Integer = 2
    <Browsable(True)>
    <DisplayName("StartRow")>
    <Description("Reihennummer mit welcher die Daten anfangen." & vbNewLine & "Number of first row that contains data.")>
    <CategoryAttribute("Function-Details")>
    Public Property StartRow As Integer
        Get
            Return pStartRow
        End Get
        Set(value As Integer)
            ' No range check is made. The data loop starts at this row and runs to the last used
            ' row, so a value beyond that reads no rows at all.
            pStartRow = value
        End Set
    End Property

    Dim pHeaderRow As Integer = 1
    <Browsable(True)>
    <DisplayName("Header Row")>
    <Description("Reihennummer welche die Spalten-Header enthält." & vbNewLine & "Number of row containing the column headers.")>
    <CategoryAttribute("Function-Details")>
    Public Property HeaderRow As Integer
        Get
            Return pHeaderRow
        End Get
        Set(value As Integer)
            ' This value is also unchecked; it selects the row whose cells are compared with the
            ' header names below.
            pHeaderRow = value
        End Set
    End Property


    Dim pBlockFilter As String = ""
    <Browsable(True)>
    <DisplayName("Block Filter")>
    <Description("Optionaler Filter für Blocknamen." & vbNewLine & "Optional filter for block names.")>
    <CategoryAttribute("Function-Details")>
    Public Property BlockFilter As String
        Get
            Return pBlockFilter
        End Get
        Set(value As String)
            ' An empty filter selects every block definition, because StyleByMaterial substitutes
            ' "*".
            pBlockFilter = value.Trim
        End Set
    End Property

    Dim pDynPropNameHatchPattern As String = "HATCHPATTERN"
    <Browsable(True)>
    <DisplayName("Dynamic Property Hatch Pattern")>
    <Description("Name der dynamischen Eigenschaft welche das Schraffurmuster bestimmt." & vbNewLine & "Name of the dynamic property which controls the hatch pattern.")>
    <CategoryAttribute("Function-Details")>
    Public Property DynAttNameHatchPattern As String
        Get
            Return pDynPropNameHatchPattern
        End Get
        Set(value As String)
            pDynPropNameHatchPattern = value.Trim
        End Set
    End Property

    Dim pDynPropNameHatchScale As String = "HATCHSCALE"
    <Browsable(True)>
    <DisplayName("Dynamic Property Hatch Scale")>
    <Description("Name der dynamischen Eigenschaft welche die Schraffurskalierung bestimmt." & vbNewLine & "Name of the dynamic property which controls the hatch scale.")>
    <CategoryAttribute("Function-Details")>
    Public Property DynAttNameHatchScale As String
        Get
            Return pDynPropNameHatchScale
        End Get
        Set(value As String)
            pDynPropNameHatchScale = value.Trim
        End Set
    End Property

    ''' <summary>
    ''' markErrorBlocks passes this name to createLayer and forces the layer's colour to red there.
    ''' </summary>
    Dim pErrorLineLayer As String = "TORTERIO_MATCode_Fehler"
    <Browsable(True)>
    <DisplayName("Error Line Layer")>
    <Description("Layer auf welchen Linien gezeichnet werden, die fehlerhafte Blöcke anzeigen." & vbNewLine & "Layer on which lines will be drawn to point out faulty blocks.")>
    <CategoryAttribute("Function-Details")>
    Public Property ErrorLineLayer As String
        Get
            Return pErrorLineLayer
        End Get
        Set(value As String)
            pErrorLineLayer = value.Trim
        End Set
    End Property

    ''' <summary>
    ''' These fields do not appear in the grid. They hold the attribute tag read from each reference
    ''' and the header texts searched for in the header row; a header must equal the cell text for
    ''' its column to be found.
    ''' </summary>
    Dim pAttNameMaterial As String = "MAT"
    Dim pColNameMatCode As String = "Materialcode"
    Dim pColNameLayer As String = "Layer-praefix"
    Dim pColNameRGB As String = "RGB-code"
    Dim pColNameHatch As String = "Hatching type"
    Dim pColNameTransparency As String = "Transparency"
    Dim pColNameScale As String = "Scale"

End Class
