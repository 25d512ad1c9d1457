' Reads rows of block filter, layer filter, layer suffix and action from the first worksheet of a
' spreadsheet and selects the matching block references in the drawing. Each source block gets a
' rotated copy on a layer named after the source layer plus the suffix. Source and copy are linked
' both ways through xrecords in their extension dictionaries. Later runs use these links to find
' existing copies, erase copies whose source is gone, sync attribute values, and skip sources that
' already have a correct copy. All work runs in one transaction under a document lock, and it is
' committed only when no step reported failure.
Imports Bricscad.ApplicationServices
Imports Teigha.DatabaseServices
Imports Bricscad.EditorInput
Imports TORTERIO.TORTERIOAcadConn
Imports Teigha.Geometry
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports OfficeOpenXml
Imports System.Text.RegularExpressions
Imports TORTERIO.CBoxToolsCAD
Imports TORTERIO.TORTERIOAcadTextLesbar
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcConn
Imports Teigha.LayerManager

''' <summary>
''' Script item whose settings are the browsable properties at the end of the class: spreadsheet
''' path, column and row numbers, rotation, layer group name and regenerate flag. The form field is
''' marked NonSerialized, so the dialog object does not travel with a serialized instance.
''' </summary>
<Serializable>
Public Class AcScriptObjects_PrireTia_SymbRotToLayout
    Inherits CBoxBase

    Private Const tDebug As Boolean = False

    ''' <summary>
    ''' View rotation in degrees, held as a multiple of 90 by the RotDeg setter. It fills the suffix
    ''' placeholder, sets the quarter-turn count in performAction and decides the 90 or 180 case in
    ''' rotateSymbols.
    ''' </summary>
    Private pRotDeg As Double = 90
    <NonSerialized()> Private pAppForm As F_SymbRotToLayout = Nothing
    ''' <summary>
    ''' Spreadsheet path. When it is empty or names no file, rotateSymbols substitutes the drawing's
    ''' directory name, which IO.File.Exists does not accept as a file, so the run stops with the
    ''' not-found message.
    ''' </summary>
    Private pSymbolFile As String = ""
    Private pVPFile As String = ""
    ''' <summary>
    ''' Row and column numbers that readSheet passes to GetValue. The default start row 2 leaves row
    ''' 1 for headings. Columns 1 to 4 hold block filter, layer filter, suffix and action.
    ''' </summary>
    Private pStartRow As Integer = 2
    Private pBlockFilterCol As Integer = 1
    Private pLayerFilterCol As Integer = 2
    Private pSuffixCol As Integer = 3
    Private pActionCol As Integer = 4
    Private pVPStartRow As Integer = 2
    Private pVPNameCol As Integer = 1
    Private pVPActionCol As Integer = 2
    ''' <summary>
    ''' The repair and creation pass in rotateSymbols runs only while this is False. That pass
    ''' erases orphans, syncs attributes, creates copies, fills the layer group and relocks copy
    ''' layers.
    ''' </summary>
    Private pShowDialog As Boolean = False
    ''' <summary>
    ''' When True, copies that fail isCorrectCopy are erased and their handles removed from the
    ''' source's CopyHandles record. When False they stay in the drawing, but they still do not
    ''' count as correct, so a new copy is made beside them.
    ''' </summary>
    Private pRegenerateAll As Boolean = False
    ''' <summary>
    ''' Every suffix spelling built by rotateSymbols: the raw text, plus the placeholder filled with
    ''' 90, 180 and 270. findBlRefAtPos reads it to tell copies from sources, so rotateSymbols fills
    ''' it before any source lookup.
    ''' </summary>
    Private pSuffixColl As New List(Of String)


    ''' <summary>
    ''' One spreadsheet row, fixed at construction. All four values are cell text exactly as read,
    ''' with no trimming or validation. The action is matched case-insensitively in performAction
    ''' but as written in rotateSymbols.
    ''' </summary>
    Private Class SymbolFilter

        ''' <summary>
        ''' These defaults are always overwritten, because the only constructor sets all four
        ''' fields.
        ''' </summary>
        Private pBlockFilter As String = "*"
        Private pLayerFilter As String = "*"
        Private pSuffix As String = ""
        Private pAction As String = ""


        Public Sub New(ByVal BlockFilter As String, ByVal LayerFilter As String,
                       ByVal Suffix As String, ByVal Action As String)
            pBlockFilter = BlockFilter
            pLayerFilter = LayerFilter
            pSuffix = Suffix
            pAction = Action
        End Sub

        Friend ReadOnly Property BlockFilter As String
            Get
                Return pBlockFilter
            End Get
        End Property
        Friend ReadOnly Property LayerFilter As String
            Get
                Return pLayerFilter
            End Get
        End Property
        Friend ReadOnly Property Suffix As String
            Get
                Return pSuffix
            End Get
        End Property
        Friend ReadOnly Property Action As String
            Get
                Return pAction
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Ties a source block reference to the filter row that selected it and to the copies found for
    ''' it, keyed by copy handle. rotateSymbols keeps one instance per source handle in CopyDict and
    ''' later checks or recreates copies from it.
    ''' </summary>
    Private Class SourceSymbol

        Private pFilter As SymbolFilter
        Private pBlockRef As BlockReference
        ''' <summary>
        ''' Holds the caller's dictionary itself, so copies added through addCopy are visible to
        ''' anyone else holding that dictionary.
        ''' </summary>
        Private pCopies As Dictionary(Of Handle, BlockReference)

        Public Sub New(ByVal Filter As SymbolFilter, ByVal BlockRef As BlockReference,
                       ByVal CopyDict As Dictionary(Of Handle, BlockReference))
            pFilter = Filter
            pBlockRef = BlockRef
            pCopies = CopyDict
        End Sub

        ''' <summary>
        ''' Creates the dictionary on first use and ignores a handle already present, so adding the
        ''' same copy twice leaves one entry.
        ''' </summary>
        Friend Sub addCopy(ByVal BlockRef As BlockReference)
            If pCopies Is Nothing Then pCopies = New Dictionary(Of Handle, BlockReference)
            If Not pCopies.ContainsKey(BlockRef.Handle) Then pCopies.Add(BlockRef.Handle, BlockRef)
        End Sub

        Friend ReadOnly Property Copies As Dictionary(Of Handle, BlockReference)
            Get
                Return pCopies
            End Get
        End Property

        Friend ReadOnly Property BlockRef As BlockReference
            Get
                Return pBlockRef
            End Get
        End Property

        Friend ReadOnly Property Filter As SymbolFilter
            Get
                Return pFilter
            End Get
        End Property

    End Class


    ''' <summary>
    ''' Xrecord names in extension dictionaries. SourceProps sits on a copy and holds the source
    ''' handle, an empty string and the source position. HasCopies, CopyHandles and CopyDWGs sit on
    ''' the source: a True flag, the list of copy handles, and the name of the drawing the latest
    ''' copy was made in.
    ''' </summary>
    Private Const XRecName_SourceProps As String = "TORTERIOExcelImport_SourceProps"
    Private Const XRecName_HasCopies As String = "TORTERIOExcelImport_HasCopies"
    Private Const XRecName_CopyHandles As String = "TORTERIOExcelImport_CopyHandles"
    Private Const XRecName_CopyDWGs As String = "TORTERIOExcelImport_CopyDWGs"
    ''' <summary>
    ''' Name of the layer group that collects the layers of source blocks. It can be changed through
    ''' SourceLayerGrpName.
    ''' </summary>
    Private pSourceLayerGroupName As String = "TORTERIOExcelImport_SourceLayers"

    ''' <summary>
    ''' Keywords for the action column. performAction upper-cases the cell before matching.
    ''' rotateSymbols tests an earlier row's action as written, looking for the text 90 or 180
    ''' inside it.
    ''' </summary>
    Private Const Action_Nothing As String = "NOTHING"
    Private Const Action_Att180 As String = "ROTATE_ATT_180"
    Private Const Action_Block180 As String = "ROTATE_BLOCK_180"
    Private Const Action_Att90 As String = "ROTATE_ATT_90"
    Private Const Action_Block90 As String = "ROTATE_BLOCK_90"
    Private Const Action_AttReadable As String = "ROTATE_ATT_READABLE"
    Private Const Action_BlockReadable As String = "ROTATE_BLOCK_READABLE"

    Private Const MissingSource As String = "NO SOURCE"

    ''' <summary>
    ''' Any language code starting with DE gives the German text; every other code gives English.
    ''' The same test picks the language of every message in this class.
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemName As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Symbole Rotieren"
            Else
                Return "Rotate Symbols"
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemDescription As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return Me.AcScriptItemGroupName & ": " & vbNewLine & "Symbole Rotieren"
            Else
                Return Me.AcScriptItemGroupName & ": " & vbNewLine & "Rotate Symbols"
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemGroupName As String
        Get
            Return CBoxToolsCAD.CBoxConstants.CBoxGroupName_CADDIV(CBoxBase.LanguageCodeAsInt)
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
                Return "Symbole Rotieren"
            Else
                Return "Rotate Symbols"
            End If
        End Get
    End Property

    ''' <summary>
    ''' The action keywords are inserted from the constants, so the help text names exactly the
    ''' strings performAction matches.
    ''' </summary>
    Public Overrides Function AcScriptItemDescriptionsLong() As String
        Dim ReturnVal As String = ""
        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
            ReturnVal = "Liest aus einer Tabelle eine Liste von Blockfiltern und erstellt für diese Blöcke eine rotierte Kopie laut angegebener Rotation der neuen Ansicht und"
            ReturnVal &= vbNewLine & "Aktionsangabe in der Tabelle. Der Layer des rotierten Blocks erhält einen Suffix je nach durchgeführter Aktion."
            ReturnVal &= vbNewLine & "Mögliche Aktionen: " & Action_Block90 & ", Block wird nur bei 90° Drehungen der Ansicht gedreht; "
            ReturnVal &= vbNewLine & Action_Block180 & ", Block wird nur bei 180° Drehungen der Ansicht gedreht; "
            ReturnVal &= vbNewLine & Action_Att90 & ", Attribute werden nur bei 90° Drehungen der Ansicht gedreht; "
            ReturnVal &= vbNewLine & Action_Att180 & ", Attribute werden nur bei 180° Drehungen der Ansicht gedreht"
            ReturnVal &= vbNewLine & Action_AttReadable & ", Attribute werden auf eine lesbare Richtung gedreht"
            ReturnVal &= vbNewLine & Action_Nothing & ", Block und Attribute werden nie gedreht"
        Else
            ReturnVal = "Collects a list of blockfilters from a datasheet and creates rotated copies based on given rotation of the view and the corresponding action in the table."
            ReturnVal &= vbNewLine & "The layer of the rotated block will get a suffix based on the executed action"
            ReturnVal &= vbNewLine & "Possible Actions: " & Action_Block90 & ", Block will only be rotaded if the view is rotated by 90°"
            ReturnVal &= vbNewLine & Action_Block180 & ", Block will only be rotaded if the view is rotated by 180°"
            ReturnVal &= vbNewLine & Action_Att90 & ", Attributes will only be rotaded if the view is rotated by 90°"
            ReturnVal &= vbNewLine & Action_Att180 & ", Attributes will only be rotaded if the view is rotated by 180°"
            ReturnVal &= vbNewLine & Action_AttReadable & ", Attributes will be rotated into a readable orientation"
            ReturnVal &= vbNewLine & Action_Nothing & ", Block and attributes will never be rotated"
        End If
        Return ReturnVal
    End Function

    Public Overrides ReadOnly Property ModuleLimitedToCompanies As String
        Get
            Return "*"
        End Get
    End Property
    Public Overrides ReadOnly Property DateFunctionIntroduction As String
        Get
            Return "2022-02-16"
        End Get
    End Property

    Public Overrides ReadOnly Property DateFunctionLastUpdate As String
        Get
            Return "2022-02-16"
        End Get
    End Property

    Public Overrides ReadOnly Property TORTERIORegAppName As String = "CBox_Advanced"

    Public Overrides ReadOnly Property TORTERIORegAppID As String = "5930"

    ''' <summary>
    ''' Needs no setup and reports success.
    ''' </summary>
    Public Overrides Function initAssembly(ByVal Path As String) As Boolean
        Dim ReturnValue As Boolean = False
        Try
            ReturnValue = True
        Catch ex As System.Exception

        End Try
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Entry point called with the active document. Any exception escaping rotateSymbols becomes a
    ''' message and a False result, so the caller never sees the exception itself.
    ''' </summary>
    Public Overrides Function executeFunction(ByVal AcadDoc As Document) As Boolean
        Dim ReturnValue As Boolean = True
        If ReturnValue = True Then
            Dim AcTrans As Teigha.DatabaseServices.Transaction = Nothing
            Dim AcDocLock As Bricscad.ApplicationServices.DocumentLock = Nothing
            Try
                ReturnValue = rotateSymbols(AcadDoc)

            Catch ex As System.Exception
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    MessageAdd2("Fehler bei Rastererstellung.", ex)
                Else
                    MessageAdd2("Error during grid creation.", ex)
                End If
                ReturnValue = False
            Finally
                If AcTrans IsNot Nothing Then
                    AcTrans.Dispose()
                    AcTrans = Nothing
                End If
                If AcDocLock IsNot Nothing Then AcDocLock.Dispose()
            End Try
        Else
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                MessageAdd2("Modul nicht aktiviert (" & Me.TORTERIORegAppName & "/" & System.Reflection.Assembly.GetExecutingAssembly.GetName.Name & ").")
            Else
                MessageAdd2("Module not activated (" & Me.TORTERIORegAppName & "/" & System.Reflection.Assembly.GetExecutingAssembly.GetName.Name & ").")
            End If
            ReturnValue = False
        End If

        Return ReturnValue
    End Function

    ''' <summary>
    ''' Main run. It reads the filter rows, builds the suffix list, and collects sources and
    ''' existing copies row by row into CopyDict and NewHandleDict. With pShowDialog False it then
    ''' repairs or erases existing copies, creates missing ones, groups the source layers and
    ''' relocks copy layers. It returns False when the file is missing or unreadable or when an
    ''' exception occurs. Only a True result commits the transaction.
    ''' </summary>
    Public Function rotateSymbols(ByRef AcadDoc As Bricscad.ApplicationServices.Document) As Boolean
        Dim AcDB As Teigha.DatabaseServices.Database = AcadDoc.Database
        Dim AcActEd As Bricscad.EditorInput.Editor = AcadDoc.Editor

        Dim AcDocLock As Bricscad.ApplicationServices.DocumentLock = Nothing
        Dim AcTrans As Teigha.DatabaseServices.Transaction = Nothing
        Dim ReturnValue As Boolean = True

        Dim nrCopies As Integer = 0

        If ReturnValue Then

            Try
                ' Every object change below happens inside this one transaction. If it is disposed
                ' in Finally without Commit, all of those changes are discarded.
                AcDocLock = AcadDoc.LockDocument
                AcTrans = AcadDoc.Database.TransactionManager.StartTransaction
                Dim AcMsSpace As BlockTableRecord = getModelSpace(AcTrans, AcDB, OpenMode.ForWrite)

                Dim ExcelFilePath As String = ""
                If ReturnValue = True Then
                    If Not String.IsNullOrWhiteSpace(pSymbolFile) AndAlso IO.File.Exists(pSymbolFile) Then
                        ExcelFilePath = pSymbolFile
                    Else
                        ExcelFilePath = IO.Path.GetDirectoryName(AcadDoc.Name)
                    End If
                    ' The test runs on whichever path was chosen. Without a usable SourceFile the
                    ' run ends here with ReturnValue False and nothing is committed.
                    If Not IO.File.Exists(ExcelFilePath) Then
                        ReturnValue = False
                        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                            MessageAdd2("Excel-Datei nicht gefunden")
                        Else
                            MessageAdd2("Excel-File not found")
                        End If
                    End If
                End If
                Dim ExcelData As New ExcelPackage
                If ReturnValue = True Then
                    Try
                        ' Any exception while opening is reported as the file being open
                        ' elsewhere. ReturnValue False then prevents the commit.
                        ExcelData = New ExcelPackage(New IO.FileInfo(ExcelFilePath))
                    Catch ex As System.Exception
                        ReturnValue = False
                        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                            MessageAdd2("Excel Datei konnte nicht geöffnet werden. Datei muss geschlossen sein.")
                        Else
                            MessageAdd2("Data Sheet could not be opened. File has to be closed.")
                        End If
                    End Try
                End If

                ' Only the first worksheet of the workbook is read.
                Dim SymbolSheet As OfficeOpenXml.ExcelWorksheet = ExcelData.Workbook.Worksheets(1)

                If SymbolSheet IsNot Nothing Then
                    ' The package is released as soon as the rows are in SymbolFilterColl, because
                    ' nothing later reads the sheet.
                    Dim SymbolFilterColl As List(Of SymbolFilter) = readSheet(SymbolSheet)
                    ExcelData.Dispose()
                    pAppForm = New F_SymbRotToLayout


                    pAppForm.DataGridView1.Rows.Clear()
                    pAppForm.DataGridView1.Columns.Clear()
                    Dim SuffixColl = New List(Of String)
                    ' Each suffix is added in four spellings: raw, and with every %...% pair
                    ' replaced by 90, 180 and 270. Example: "_R%DEG%" yields "_R%DEG%", "_R90",
                    ' "_R180" and "_R270". The lazy pattern replaces each pair of percent signs on
                    ' its own, and no spelling with 0 is added. Duplicates across rows are
                    ' skipped.
                    For Each SymbFilter As SymbolFilter In SymbolFilterColl
                        Dim TestSuffix As String = SymbFilter.Suffix
                        Dim Suffix90 As String = Regex.Replace(SymbFilter.Suffix, "%(.*?)%", "90")
                        Dim Suffix180 As String = Regex.Replace(SymbFilter.Suffix, "%(.*?)%", "180")
                        Dim Suffix270 As String = Regex.Replace(SymbFilter.Suffix, "%(.*?)%", "270")
                        If Not SuffixColl.Contains(TestSuffix) Then SuffixColl.Add(TestSuffix)
                        If Not SuffixColl.Contains(Suffix90) Then SuffixColl.Add(Suffix90)
                        If Not SuffixColl.Contains(Suffix180) Then SuffixColl.Add(Suffix180)
                        If Not SuffixColl.Contains(Suffix270) Then SuffixColl.Add(Suffix270)
                    Next
                    ' Shared with findBlRefAtPos, which getSourceBlRef calls further down in this
                    ' run.
                    pSuffixColl = SuffixColl

                    If SymbolFilterColl.Count > 0 Then

                        pAppForm = New F_SymbRotToLayout
                        ' CopyDict maps a source handle to its SourceSymbol. NewHandleDict maps
                        ' each existing copy's handle to its source's handle, or to an empty
                        ' handle when no source was found.
                        Dim CopyDict As New Dictionary(Of Handle, SourceSymbol)
                        Dim NewHandleDict As New Dictionary(Of Handle, Handle)

                        ' Layers of existing copies. They are unlocked for editing during
                        ' collection and locked again at the end of the run.
                        Dim CopyLayerList As New List(Of LayerTableRecord)
                        For Each SymbolFilter As SymbolFilter In SymbolFilterColl

                            ' Candidate sources are block references matching the row's block
                            ' filter and layer filter. The last GetObject argument lets them be
                            ' opened for write even on locked layers.
                            Dim AcSSetBlock As SelectionSet = getSelectionSet_ByBlockNames(AcActEd, SymbolFilter.BlockFilter,
                                                                                           SymbolFilter.LayerFilter, True, False, "")

                            Dim AcBlockColl As DBObjectCollection = Nothing

                            If AcSSetBlock IsNot Nothing Then
                                AcBlockColl = New DBObjectCollection
                                For Each ObjId As ObjectId In AcSSetBlock.GetObjectIds
                                    AcBlockColl.Add(AcTrans.GetObject(ObjId, OpenMode.ForWrite, False, True))
                                Next
                            End If

                            ' Replacing the placeholder with * turns the suffix into a wildcard,
                            ' so the selection finds copies of any rotation. Example: layer filter
                            ' "EL_*" with suffix "_R%DEG%" selects layers matching "EL_*_R*".
                            Dim TempSuffix As String = Regex.Replace(SymbolFilter.Suffix, "%(.*?)%", "*")
                            Dim AcSSetSuffix As SelectionSet = getSelectionSet_ByBlockNames(AcActEd, SymbolFilter.BlockFilter,
                                                                                            SymbolFilter.LayerFilter & TempSuffix, False, False, "")
                            Dim AcObjColl As DBObjectCollection = New DBObjectCollection

                            If AcSSetSuffix IsNot Nothing Then
                                ' Each copy's layer is unlocked before the copy is opened for
                                ' write, and the layer is remembered in CopyLayerList. An object
                                ' that cannot be reached is reported for the filter row and
                                ' skipped, and the rest of the selection is still processed.
                                For Each Obj As SelectedObject In AcSSetSuffix
                                    Try
                                        Dim CopyLayer As LayerTableRecord = getObjectLayer(AcTrans, AcDB, Obj.ObjectId)
                                        CopyLayer.IsLocked = False
                                        AcObjColl.Add(AcTrans.GetObject(Obj.ObjectId, OpenMode.ForWrite))
                                        If Not CopyLayerList.Contains(CopyLayer) Then
                                            CopyLayerList.Add(CopyLayer)
                                        End If
                                    Catch ex As System.Exception
                                        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                                            MessageAdd2("Auf manche Objekte für den Blockfilter '" & SymbolFilter.BlockFilter &
                                                        "' und Layerfilter '" & SymbolFilter.LayerFilter & "' konnten nicht zugegriffen werden")
                                        Else
                                            MessageAdd2("Some objects for the blockfilter '" & SymbolFilter.BlockFilter &
                                                        "' and layerfilter '" & SymbolFilter.LayerFilter & "' could not be accessed")
                                        End If
                                    End Try
                                Next
                            End If

                            If AcBlockColl IsNot Nothing Then
                                ' A block whose layer already ends with any suffix spelling,
                                ' ignoring case, is a copy rather than a source. This matters
                                ' because a layer filter such as "EL_*" also matches copy layers
                                ' such as "EL_X_R90".
                                For Each AcBlRef As BlockReference In AcBlockColl
                                    Dim ShouldCreateCopy As Boolean = True
                                    For Each Suffix As String In SuffixColl
                                        If AcBlRef.Layer.ToUpper.EndsWith(Suffix.ToUpper) Then
                                            ShouldCreateCopy = False
                                            Exit For
                                        End If
                                    Next
                                    If ShouldCreateCopy Then
                                        Dim ActionString As String = ""
                                        ' RotDeg 0 or 180 counts as the 180 case; 90 or 270 counts
                                        ' as the 90 case.
                                        If pRotDeg Mod 180 = 0 Then
                                            ActionString = "180"
                                        Else
                                            ActionString = "90"
                                        End If
                                        ' When an earlier row already claimed this source, that
                                        ' row stays if its action contains the current case text
                                        ' or is exactly NOTHING. Otherwise the current row
                                        ' replaces it. Example: with RotDeg 90 an earlier
                                        ' ROTATE_BLOCK_90 row is kept. An earlier
                                        ' ROTATE_ATT_READABLE row, which contains neither 90 nor
                                        ' 180, gives way to this row.
                                        If CopyDict.ContainsKey(AcBlRef.Handle) Then
                                            Dim ExistingActionString = CopyDict(AcBlRef.Handle).Filter.Action
                                            If ExistingActionString.Contains(ActionString) Then
                                                ShouldCreateCopy = False
                                            ElseIf ExistingActionString = Action_Nothing Then
                                                ShouldCreateCopy = False
                                            Else
                                                CopyDict.Remove(AcBlRef.Handle)
                                            End If
                                        End If
                                        If ShouldCreateCopy Then
                                            Dim CopyDict1 As New Dictionary(Of Handle, BlockReference)
                                            If hasCopies(AcTrans, AcBlRef) Then
                                            End If
                                            ' The source starts with an empty copy dictionary.
                                            ' Existing copies are attached to it while AcObjColl
                                            ' is scanned below.
                                            Dim SourceSymb As SourceSymbol = New SourceSymbol(SymbolFilter, AcBlRef, CopyDict1)
                                            CopyDict.Add(AcBlRef.Handle, SourceSymb)
                                        End If
                                    End If
                                Next
                            End If

                            Dim EmptyHandle As Handle = Nothing
                            If AcObjColl IsNot Nothing Then
                                ' Each existing copy is traced back to its source. A found source
                                ' gets the copy attached; if that source was not already a
                                ' candidate, a SourceSymbol is created for it with this row. A
                                ' copy with no source is mapped to an empty handle, overwriting
                                ' any source an earlier row found, which marks it for erasing.
                                For Each AcBlRef As BlockReference In AcObjColl
                                    Dim SourceBlRef As BlockReference = getSourceBlRef(AcTrans, AcBlRef, SymbolFilter)
                                    If SourceBlRef IsNot Nothing Then
                                        Dim SourceName As String = SourceBlRef.Name
                                        If Not NewHandleDict.ContainsKey(AcBlRef.Handle) Then
                                            NewHandleDict.Add(AcBlRef.Handle, SourceBlRef.Handle)
                                        End If
                                        If CopyDict.ContainsKey(SourceBlRef.Handle) Then
                                            If Not CopyDict(SourceBlRef.Handle).Copies.ContainsValue(AcBlRef) Then
                                                CopyDict(SourceBlRef.Handle).addCopy(AcBlRef)
                                            End If
                                        Else
                                            Dim NewCopyDict As New Dictionary(Of Handle, BlockReference)
                                            NewCopyDict.Add(AcBlRef.Handle, AcBlRef)
                                            Dim SourceSymb As SourceSymbol = New SourceSymbol(SymbolFilter, SourceBlRef, NewCopyDict)
                                            CopyDict.Add(SourceBlRef.Handle, SourceSymb)
                                        End If
                                    Else
                                        If Not NewHandleDict.ContainsKey(AcBlRef.Handle) Then
                                            NewHandleDict.Add(AcBlRef.Handle, EmptyHandle)
                                        Else
                                            NewHandleDict(AcBlRef.Handle) = EmptyHandle
                                        End If
                                    End If
                                Next
                            End If
                        Next
                        If pShowDialog = False Then
                            For Each NewHdl As KeyValuePair(Of Handle, Handle) In NewHandleDict
                                ' Each existing copy is reopened by handle. A zero source handle
                                ' marks an orphan, and the orphan is erased.
                                Dim currObj As DBObject = getObjectByHandle(AcTrans, AcDB, NewHdl.Key.ToString, OpenMode.ForWrite)
                                Dim currLayer As LayerTableRecord = getLayerDef(AcTrans, AcDB, getLayerNameFromObject(AcTrans, currObj.ObjectId), OpenMode.ForWrite)
                                If NewHdl.Value.Value = 0 Then
                                    currObj.Erase()
                                    currObj.Dispose()
                                Else
                                    ' For a linked copy, a missing SourceProps record is written
                                    ' from the found source. Later runs can then check the stored
                                    ' handle and position directly instead of searching by
                                    ' position.
                                    Dim currBlRef As BlockReference = currObj
                                    Dim ProperArray As TypedValue() = getBlRefXRecDataArray(AcTrans, currBlRef, XRecName_SourceProps)
                                    Dim BlRefToRotate As BlockReference = getObjectByHandle(AcTrans, AcDB, NewHdl.Value.ToString, OpenMode.ForWrite)
                                    If ProperArray Is Nothing OrElse ProperArray.Length <= 0 Then
                                        Dim DataArray As TypedValue() = New TypedValue(2) {}
                                        DataArray(0) = New TypedValue(DxfCode.ExtendedDataHandle, NewHdl.Value)
                                        DataArray(1) = New TypedValue(DxfCode.ExtendedDataAsciiString, "")
                                        DataArray(2) = New TypedValue(DxfCode.XCoordinate, BlRefToRotate.Position)
                                        setBlRefXRecData(AcTrans, currBlRef, DataArray, XRecName_SourceProps)
                                    End If
                                    ' Attribute values flow from source to copy by tag. A tag the
                                    ' copy already has receives the source's text. A tag it lacks
                                    ' is appended as a new attribute at the copy's insertion
                                    ' point, with empty text and the source attribute's layer,
                                    ' alignment, rotation, colour and height.
                                    For Each attHandle As ObjectId In BlRefToRotate.AttributeCollection
                                        Dim attRef As AttributeReference = AcTrans.GetObject(attHandle, OpenMode.ForRead)
                                        Dim BufferRef As AttributeReference = BlockRefGetAttRef(AcTrans, currBlRef.AttributeCollection, attRef.Tag, OpenMode.ForWrite)
                                        If BufferRef IsNot Nothing Then
                                            BlockRefSetAttValue(AcTrans, currBlRef.AttributeCollection, attRef.Tag, attRef.TextString, False, False)
                                        Else
                                            Dim newAttRef As New AttributeReference(currBlRef.Position, "", attRef.Tag, attRef.TextStyleId)
                                            newAttRef.Layer = attRef.Layer
                                            newAttRef.HorizontalMode = attRef.HorizontalMode
                                            newAttRef.VerticalMode = attRef.VerticalMode
                                            newAttRef.Rotation = attRef.Rotation
                                            newAttRef.Color = attRef.Color
                                            newAttRef.Height = attRef.Height
                                            currBlRef.AttributeCollection.AppendAttribute(newAttRef)
                                            AcTrans.AddNewlyCreatedDBObject(newAttRef, True)
                                        End If
                                    Next
                                    ' getBlRefXRecDataArray returns an empty array, not
                                    ' Nothing, when the record is missing, so Length is safe
                                    ' to read. A copy handle already listed is not added again.
                                    ' Otherwise ReDim Preserve to Length grows the array by one
                                    ' slot: 2 entries become indices 0 to 2, and the copy
                                    ' handle goes into the last slot.
                                    Dim HandleArray As TypedValue() = getBlRefXRecDataArray(AcTrans, BlRefToRotate, XRecName_CopyHandles)
                                    If Not HandleArray.Any(Function(Hdl) Convert.ToString(Hdl.Value) = currBlRef.Handle.ToString) Then
                                        If HandleArray.Length = 0 Then
                                            HandleArray = New TypedValue(0) {}
                                        Else
                                            ReDim Preserve HandleArray(HandleArray.Length)
                                        End If
                                        HandleArray(HandleArray.Length - 1) = New TypedValue(DxfCode.Handle, currBlRef.Handle)
                                    End If

                                    ' setBlRefXRecData puts a new xrecord under the name, so the
                                    ' whole handle list is written back each time. The HasCopies
                                    ' flag is then set on the source.
                                    setBlRefXRecData(AcTrans, BlRefToRotate, HandleArray, XRecName_CopyHandles)
                                    Dim HasCopiesValue As New TypedValue(DxfCode.Bool, True)
                                    setBlRefXRecData(AcTrans, BlRefToRotate, HasCopiesValue, XRecName_HasCopies)
                                End If
                            Next


                            ' For each source, the copies already linked are checked with
                            ' isCorrectCopy, and if at least one passes, no new copy is made.
                            ' Otherwise, or when the source has no HasCopies flag, createCopy adds
                            ' one. Copies erased in the pass above report IsErased and are
                            ' skipped. Example: with RotDeg 180 and copies on "..._R90" and
                            ' "..._R180", one copy is correct, so nothing is created.
                            For Each CopyDictEntry As KeyValuePair(Of Handle, SourceSymbol) In CopyDict
                                Dim pBlockFilter = CopyDictEntry.Value.Filter
                                Dim AcBlockToCopy As BlockReference = CopyDictEntry.Value.BlockRef
                                Dim BaseRotPt = AcBlockToCopy.Position
                                If hasCopies(AcTrans, AcBlockToCopy) Then
                                    Dim copyColl = CopyDictEntry.Value.Copies
                                    Dim NrCorrectCopies = 0
                                    For Each AcValue As BlockReference In copyColl.Values
                                        If AcValue IsNot Nothing AndAlso Not AcValue.IsErased Then
                                            Dim correctCopy = isCorrectCopy(AcTrans, AcValue, AcBlockToCopy, CopyDictEntry.Value.Filter)
                                            If correctCopy Then
                                                NrCorrectCopies += 1
                                            Else
                                                If pRegenerateAll = True Then
                                                    Dim values(0) As TypedValue
                                                    values(0) = New TypedValue(DxfCode.Handle, AcValue.Handle)
                                                    removeFromXrecData(AcTrans, AcBlockToCopy, XRecName_CopyHandles, values)
                                                    AcValue.Erase()
                                                End If
                                            End If
                                        Else
                                        End If
                                    Next
                                    If Not NrCorrectCopies > 0 Then
                                        Dim NewBlRef As BlockReference = createCopy(AcTrans, AcBlockToCopy, pBlockFilter)
                                        nrCopies += 1
                                    End If
                                Else
                                    Dim NewBlRef As BlockReference = createCopy(AcTrans, AcBlockToCopy, pBlockFilter)
                                    nrCopies += 1
                                End If
                            Next

                            ' Each source block reference is added once; createLayerGroup then
                            ' puts their layers into the named group.
                            Dim AcObjCollGroup As New DBObjectCollection
                            For Each KeyVal As KeyValuePair(Of Handle, SourceSymbol) In CopyDict
                                If Not AcObjCollGroup.Contains(KeyVal.Value.BlockRef) Then
                                    AcObjCollGroup.Add(KeyVal.Value.BlockRef)
                                End If
                            Next

                            createLayerGroup(pSourceLayerGroupName, AcDB, AcObjCollGroup)

                            ' Copy layers unlocked during collection are locked again. Layers made
                            ' by createCopy were already locked there.
                            For Each LayerToLock As LayerTableRecord In CopyLayerList
                                LayerToLock.IsLocked = True
                            Next
                        End If


                    End If
                End If


                ' The commit and the success message happen only when no step set ReturnValue
                ' False. Otherwise Dispose in Finally ends the transaction uncommitted.
                If ReturnValue Then
                    AcTrans.Commit()
                    If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("Symbolkopien wurden erstellt.", True, False, True)
                    Else
                        TORTERIO.TORTERIOAcadConn.TORTERIOAcConn.AcSendMessage("Copies created successfully.", True, False, True)
                    End If
                End If

            Catch ex As System.Exception
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    MessageAdd2("Funktion fehlgeschlagen", ex)
                Else
                    MessageAdd2("Error running function", ex)
                End If
                ReturnValue = False
            Finally
                ' The transaction is disposed before the document lock is released.
                If AcTrans IsNot Nothing Then
                    AcTrans.Dispose()
                    AcTrans = Nothing
                End If
                If AcDocLock IsNot Nothing Then
                    AcDocLock.Dispose()
                    AcDocLock = Nothing
                End If
            End Try
        End If

        Return ReturnValue
    End Function

    ''' <summary>
    ''' Reads one SymbolFilter per row from StartRow to the last used row. An empty sheet has no
    ''' Dimension, and a row with an empty cell cannot be read, so either throws and the run
    ''' ends in the catch of rotateSymbols.
    ''' </summary>
    Private Function readSheet(ByVal Sheet As OfficeOpenXml.ExcelWorksheet) As List(Of SymbolFilter)
        Dim ReturnValue As New List(Of SymbolFilter)

        For rownumber As Integer = pStartRow To Sheet.Dimension.End.Row
            Try
                Dim BlockFilter As String = ""
                Dim LayerFilter As String = ""
                Dim Suffix As String = ""
                Dim Action As String = ""
                ' An empty cell gives Nothing and ToString throws. The catch then reports the row,
                ' clears every filter read so far and passes the error on, so no row is used.
                BlockFilter = Sheet.GetValue(rownumber, pBlockFilterCol).ToString
                LayerFilter = Sheet.GetValue(rownumber, pLayerFilterCol).ToString
                Suffix = Sheet.GetValue(rownumber, pSuffixCol).ToString
                Action = Sheet.GetValue(rownumber, pActionCol).ToString

                ' Cell text is stored as read, with no trimming or check of the action. An unknown
                ' action is reported only when performAction reaches it.
                Dim newSymbFilter As New SymbolFilter(BlockFilter, LayerFilter, Suffix, Action)
                ReturnValue.Add(newSymbFilter)
            Catch ex As System.Exception
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    MessageAdd2("Fehler beim auslesen von Reihe " & rownumber)
                Else
                    MessageAdd2("Could not read sheet on row " & rownumber)
                End If
                ReturnValue.Clear()
                Throw
            End Try
        Next

        Return ReturnValue
    End Function

    ''' <summary>
    ''' Adds nine text columns with German headers to the passed grid and returns that same grid
    ''' object.
    ''' </summary>
    Private Function generateChangesDGV(ByRef DGV As DataGridView) As DataGridView
        DGV.Columns.Add("block", "Block")
        DGV.Columns.Add("layer", "Layer")
        DGV.Columns.Add("copies", "Kopien")
        DGV.Columns.Add("source", "Quelle")
        DGV.Columns.Add("color", "Farbe")
        DGV.Columns.Add("linetype", "Linientyp")
        DGV.Columns.Add("lineweight", "Linienstärke")
        DGV.Columns.Add("suffix", "Suffix")
        DGV.Columns.Add("attributes", "Attribute")
        Return DGV
    End Function

    ''' <summary>
    ''' Builds one row for the passed grid: the source's block name and layer, followed by seven
    ''' flags. Each flag starts True and only turns False on a mismatch. A source without the
    ''' HasCopies flag, or whose copy list fails getCopiesStatusSingle, therefore keeps the
    ''' remaining flags True. Each listed copy is compared with the source on colour, linetype,
    ''' lineweight, suffix and attributes.
    ''' </summary>
    Private Function addChangesToDGV(ByRef TrAct As Transaction, ByVal Symbol As SymbolFilter,
                                     ByVal SourceBlRef As BlockReference,
                                     ByRef DGV As DataGridView) As DataGridViewRow
        Dim BlName As String = SourceBlRef.Name
        Dim LayerName As String = SourceBlRef.Layer
        Dim Suffix As String = Symbol.Suffix
        Dim Color As Teigha.Colors.Color = SourceBlRef.Color
        Dim Linetype As String = SourceBlRef.Linetype
        Dim SourceLineweight As LineWeight = SourceBlRef.LineWeight
        Dim AttributeColl As AttributeCollection = SourceBlRef.AttributeCollection

        Dim copiesOK As Boolean = True
        Dim ColorOK As Boolean = True
        Dim LinetypeOK As Boolean = True
        Dim LineweightOK As Boolean = True
        Dim SuffixOK As Boolean = True
        Dim NameOK As Boolean = True
        Dim AttributesOK As Boolean = True
        If hasCopies(TrAct, SourceBlRef) Then
            Dim copyColl As New DBObjectCollection
            ' Fills copyColl with the listed copies, or leaves it empty and returns False as soon
            ' as one listed copy is erased.
            copiesOK = getCopiesStatusSingle(TrAct, copyColl, SourceBlRef)
            If copiesOK Then
                For Each copy As BlockReference In copyColl
                    If NameOK Then
                    End If
                    If ColorOK Then
                        If copy.Color <> Color Then
                            ColorOK = False
                        End If
                    End If
                    If LinetypeOK Then
                        If copy.Linetype <> Linetype Then
                            LinetypeOK = False
                        End If
                    End If
                    If LineweightOK Then
                        If copy.LineWeight <> SourceLineweight Then
                            LineweightOK = False
                        End If
                    End If
                    If SuffixOK Then
                        If Not copy.Name.EndsWith(Suffix) Then
                            SuffixOK = False
                        End If
                    End If
                    ' Attributes must match position by position: same count, and at each index
                    ' the same tag and text, ignoring case. Example: tags A,B on the source and
                    ' B,A on the copy fail at index 0.
                    If AttributesOK Then
                        Dim copyAttColl As AttributeCollection = copy.AttributeCollection
                        If copyAttColl.Count = AttributeColl.Count Then
                            For i As Integer = 0 To AttributeColl.Count - 1
                                Dim CurrOrigAtt As AttributeReference = TrAct.GetObject(AttributeColl(i), OpenMode.ForRead)
                                Dim currCopyAtt As AttributeReference = TrAct.GetObject(copyAttColl(i), OpenMode.ForRead)
                                If CurrOrigAtt.Tag.ToUpper <> currCopyAtt.Tag.ToUpper Then
                                    AttributesOK = False
                                    Exit For
                                Else
                                    If CurrOrigAtt.TextString.ToUpper <> currCopyAtt.TextString.ToUpper Then
                                        AttributesOK = False
                                        Exit For
                                    End If
                                End If
                            Next
                        Else
                            AttributesOK = False
                        End If
                    End If
                Next
            Else
            End If
        Else
        End If

        ' CreateCells takes the cell layout from DGV, and SetValues fills the cells in that column
        ' order.
        Dim ReturnB As New DataGridViewRow
        ReturnB.CreateCells(DGV)
        ReturnB.SetValues(BlName, LayerName, copiesOK, NameOK, ColorOK, LinetypeOK, LineweightOK, SuffixOK, AttributesOK)
        Return ReturnB
    End Function

    ''' <summary>
    ''' A copy counts as correct when its layer ends, in any case, with the raw suffix or with
    ''' the suffix filled in with RotDeg, and its colour, linetype, lineweight and attribute
    ''' tags match the source. Position and rotation are not checked. Example: suffix "_R%A%" with RotDeg 180
    ''' gives "_R180", so a copy on a layer ending in "_R90" fails.
    ''' </summary>
    Private Function isCorrectCopy(ByRef TrAct As Transaction, ByRef CopyBlRef As BlockReference,
                                   ByVal SourceBlRef As BlockReference,
                                   ByVal Filter As SymbolFilter) As Boolean
        Dim ReturnValue As Boolean = True

        ' A missing, erased or invalid copy is never correct. The checks below stop at the first
        ' one that fails.
        If CopyBlRef Is Nothing OrElse CopyBlRef.ObjectId.IsErased OrElse Not CopyBlRef.ObjectId.IsValid Then
            ReturnValue = False
        Else
            Dim BlName As String = SourceBlRef.Name
            Dim LayerName As String = SourceBlRef.Layer
            Dim Suffix As String = Filter.Suffix
            Dim FilterAsString As String = Regex.Replace(Suffix, "%(.*?)%", RotDeg.ToString)
            Dim Color As Teigha.Colors.Color = SourceBlRef.Color
            Dim Linetype As String = SourceBlRef.Linetype
            Dim SourceLineweight As LineWeight = SourceBlRef.LineWeight
            Dim Rotation As Double = SourceBlRef.Rotation
            Dim CopyLayerName = CopyBlRef.Layer
            Dim CopyLayerTrimmedName As String = CopyLayerName.TrimEnd
            If ReturnValue Then
                ' Both the raw suffix and the filled one are accepted, so a suffix without a
                ' placeholder also works.
                ReturnValue = CopyLayerName.ToUpper.EndsWith(Suffix.ToUpper) OrElse CopyLayerName.ToUpper.EndsWith(FilterAsString.ToUpper)
                Dim LayerContainsOrgin As Boolean = CopyLayerName.ToUpper.Contains(SourceBlRef.Layer)
            End If
            If ReturnValue Then
                ReturnValue = CopyBlRef.Color = Color
            End If
            If ReturnValue Then
                ReturnValue = CopyBlRef.Linetype = Linetype
            End If
            If ReturnValue Then
                ReturnValue = CopyBlRef.LineWeight = SourceLineweight
            End If
            If ReturnValue Then
                Dim AttCollOrg As AttributeCollection = SourceBlRef.AttributeCollection
                Dim AttCollCopy As AttributeCollection = CopyBlRef.AttributeCollection
                If AttCollCopy Is Nothing OrElse AttCollOrg Is Nothing Then
                    ReturnValue = False
                Else
                    ' Tags are checked in one direction only. The counts must match, and every
                    ' copy tag must exist among the source tags, ignoring case. Attribute text is
                    ' not compared.
                    If AttCollCopy.Count = AttCollOrg.Count Then
                        Dim AttDict As New Dictionary(Of String, AttributeReference)
                        For Each Att As ObjectId In AttCollOrg
                            Dim CurrAtt As AttributeReference = TrAct.GetObject(Att, OpenMode.ForRead)
                            If Not AttDict.ContainsKey(CurrAtt.Tag.ToUpper) Then AttDict.Add(CurrAtt.Tag.ToUpper, CurrAtt)
                        Next
                        For Each Att As ObjectId In AttCollCopy
                            Dim CurrAtt As AttributeReference = TrAct.GetObject(Att, OpenMode.ForRead)
                            If AttDict.ContainsKey(CurrAtt.Tag.ToUpper) Then
                            Else
                                ReturnValue = False
                                Exit For
                            End If
                        Next
                    Else
                        ReturnValue = False
                    End If
                End If
            End If
        End If
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Finds the source of a copy. With a SourceProps record of at least three entries, the stored
    ''' handle is resolved. It is accepted only if it is a live block reference still at the stored
    ''' position and isCorrectCopy passes. Otherwise, or without the record, findBlRefAtPos searches
    ''' by the copy's block name. An invalid or erased copy gives Nothing.
    ''' </summary>
    Private Function getSourceBlRef(ByRef TrAct As Transaction, ByRef CopyBlRef As BlockReference,
                                    ByVal Filter As SymbolFilter) As BlockReference
        Dim ReturnValue As BlockReference = Nothing
        If CopyBlRef.ObjectId.IsValid AndAlso Not CopyBlRef.IsErased Then

            Dim SourceProps As TypedValue() = getBlRefXRecDataArray(TrAct, CopyBlRef, XRecName_SourceProps)
            If SourceProps IsNot Nothing AndAlso SourceProps.Length >= 3 Then
                ' Entry 2 holds the source position saved when the copy was made. A source moved
                ' since then fails the position test below.
                Dim sourcePos As Point3d = SourceProps(2).Value

                ' The stored handle is read as hexadecimal text. Example: "1A3" parses to 419.
                Dim SourceHandle As New Handle(Convert.ToInt64(SourceProps(0).Value.ToString, 16))
                Dim SourceObj As DBObject = getObjectByHandle(TrAct, CopyBlRef.Database, SourceHandle.ToString, OpenMode.ForRead)
                If SourceObj IsNot Nothing Then
                    If Not SourceObj.IsErased AndAlso
                        Not SourceObj.ObjectId.IsErased AndAlso SourceObj.ObjectId.IsValid AndAlso
                    TypeOf SourceObj Is BlockReference Then
                        Dim SourceBlRef As BlockReference = SourceObj
                        Dim SourceObjPos = SourceBlRef.Position
                        If SourceObjPos.IsEqualTo(sourcePos) Then
                            If isCorrectCopy(TrAct, CopyBlRef, SourceBlRef, Filter) Then
                                ReturnValue = SourceBlRef
                            Else
                                ReturnValue = Nothing
                            End If
                        Else
                            ReturnValue = Nothing
                        End If
                    Else
                        ReturnValue = Nothing
                    End If
                Else
                    ReturnValue = Nothing
                End If
                ' The fallback searches at the stored position, so a moved source is found only if
                ' another reference of the same block sits there. If it is not found,
                ' rotateSymbols treats the copy as an orphan.
                If ReturnValue Is Nothing Then
                    ReturnValue = findBlRefAtPos(TrAct, CopyBlRef.Database, sourcePos, CopyBlRef.Name)
                End If
            Else
                ' Without the record, the copy's own position is searched. This finds a source
                ' only when the copy still shares the source's insertion point.
                ReturnValue = findBlRefAtPos(TrAct, CopyBlRef.Database, CopyBlRef.Position, CopyBlRef.Name)
            End If
        Else
            ReturnValue = Nothing
        End If
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Returns the first live reference of the named block exactly at Pos whose layer ends with
    ''' none of the spellings in pSuffixColl. The comparison here is case-sensitive. With an empty
    ''' pSuffixColl the inner loop never assigns, so nothing is found.
    ''' </summary>
    Private Function findBlRefAtPos(ByRef TrAct As Transaction, ByRef DB As Database,
                                    ByVal Pos As Point3d, ByVal BlockName As String) As BlockReference
        Dim ReturnValue As BlockReference = Nothing
        ' if no source information is available within current drawing, try to find an appropriate block.
        Dim BlRefColl As ObjectIdCollection = getBlockRefsByName(TrAct, DB, BlockName)

        For Each ObjID As ObjectId In BlRefColl
            Dim BlRef As BlockReference = TrAct.GetObject(ObjID, OpenMode.ForRead)
            If BlRef.ObjectId.IsValid AndAlso Not BlRef.IsErased Then
                If BlRef.Position.IsEqualTo(Pos) Then
                    Dim layername As String = BlRef.Layer
                    Dim IsOrg As Boolean = True
                    ' The candidate is set on each suffix that does not match, and cleared with an
                    ' exit on the first one that does. It therefore survives only if no suffix
                    ' matches.
                    For Each suffix As String In pSuffixColl
                        If layername.EndsWith(suffix) Then
                            ReturnValue = Nothing
                            Exit For
                        Else
                            ReturnValue = BlRef
                        End If
                    Next
                    If ReturnValue IsNot Nothing Then
                        Exit For
                    End If
                End If
            End If
        Next
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Reads the first value of the HasCopies record. A missing record gives an empty array and
    ''' therefore False.
    ''' </summary>
    Private Function hasCopies(ByRef TrAct As Transaction, ByVal SourceBlRef As BlockReference) As Boolean
        Dim ReturnValue As Boolean = False
        Dim HasCopiesData As TypedValue() = getBlRefXRecDataArray(TrAct, SourceBlRef, XRecName_HasCopies)
        If HasCopiesData IsNot Nothing Then
            If HasCopiesData.Length > 0 Then
                ReturnValue = CBool(HasCopiesData(0).Value)
            End If
        End If
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Gives False when a listed copy of any source resolves to an erased object. A source without
    ''' a CopyHandles record gives an empty array and passes. CopyBlRefColl is only tested for
    ''' Nothing and is never filled.
    ''' </summary>
    Private Function getCopiesStatus(ByRef TrAct As Transaction, ByRef CopyBlRefColl As DBObjectCollection,
                                    ByVal SourceBlRefColl As DBObjectCollection) As Boolean
        Dim ReturnValue As Boolean = True
        If CopyBlRefColl IsNot Nothing Then
            For Each SourceBlRef As BlockReference In SourceBlRefColl
                Dim CopyHandles As TypedValue() = getBlRefXRecDataArray(TrAct, SourceBlRef, XRecName_CopyHandles)
                If CopyHandles IsNot Nothing Then
                    For i As Integer = 0 To CopyHandles.Length - 1
                        ' Stored handle values print as hexadecimal text, so they are parsed with
                        ' base 16.
                        Dim hdl As Handle = New Handle(Convert.ToInt64(CopyHandles(i).Value.ToString, 16))
                        Dim copyObj As DBObject = getObjectByHandle(TrAct, SourceBlRef.Database, hdl.ToString, OpenMode.ForRead)
                        If copyObj.IsErased Then
                            ReturnValue = False
                            Exit For
                        End If
                    Next
                Else
                    ReturnValue = False
                    Exit For
                End If
            Next
        Else
            ReturnValue = False
        End If
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Collects the source's listed copies into CopyBlRefColl, each one only once. On the first
    ''' erased copy it clears the collection and returns False, so callers get either the full list
    ''' or nothing. A source without the record returns True with an empty collection.
    ''' </summary>
    Private Function getCopiesStatusSingle(ByRef TrAct As Transaction, ByRef CopyBlRefColl As DBObjectCollection,
                                    ByVal SourceBlRef As BlockReference) As Boolean
        Dim ReturnValue As Boolean = True
        Dim CopyHandles As TypedValue() = getBlRefXRecDataArray(TrAct, SourceBlRef, XRecName_CopyHandles)
        If CopyHandles IsNot Nothing Then
            For i As Integer = 0 To CopyHandles.Length - 1
                Dim hdl As Handle = New Handle(Convert.ToInt64(CopyHandles(i).Value.ToString, 16))
                Dim copyObj As DBObject = getObjectByHandle(TrAct, SourceBlRef.Database, hdl.ToString, OpenMode.ForRead)
                If copyObj.IsErased Then
                    ReturnValue = False
                    CopyBlRefColl.Clear()
                    Exit For
                Else
                    If Not CopyBlRefColl.Contains(copyObj) Then CopyBlRefColl.Add(copyObj)
                End If
            Next

        Else
            ReturnValue = False
        End If
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Returns the live listed copies keyed by handle. It skips blank entries, unresolved or erased
    ''' objects and repeated handles. An entry that is not a block reference is stored as Nothing by
    ''' TryCast.
    ''' </summary>
    Private Function getCopiesSingle(ByRef TrAct As Transaction,
                                    ByVal SourceBlRef As BlockReference) As Dictionary(Of Handle, BlockReference)
        Dim ReturnValue As Dictionary(Of Handle, BlockReference) = New Dictionary(Of Handle, BlockReference)
        Dim CopyHandles As TypedValue() = getBlRefXRecDataArray(TrAct, SourceBlRef, XRecName_CopyHandles)
        If CopyHandles IsNot Nothing Then
            For i As Integer = 0 To CopyHandles.Length - 1
                Dim copyHdl As String = CopyHandles(i).Value.ToString
                If Not String.IsNullOrWhiteSpace(copyHdl) Then
                    Dim hdl As Handle = New Handle(Convert.ToInt64(CopyHandles(i).Value.ToString, 16))
                    Dim copyObj As DBObject = getObjectByHandle(TrAct, SourceBlRef.Database, hdl.ToString, OpenMode.ForRead)
                    If copyObj IsNot Nothing AndAlso Not copyObj.IsErased AndAlso copyObj.ObjectId.IsValid Then
                        If Not ReturnValue.ContainsKey(hdl) Then
                            ReturnValue.Add(hdl, TryCast(copyObj, BlockReference))
                        End If
                    Else

                    End If
                End If
            Next
        Else
            ReturnValue = Nothing
        End If
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Applies a filter row's action to a newly made copy. The pivot is the centre of the copy's
    ''' extents. The drawing rotation is turned into a count of quarter turns, and the block or its
    ''' attributes are turned back by that count when the action's 90 or 180 case fits. Empty or
    ''' unknown actions are reported. An invalid or erased copy is left untouched.
    ''' </summary>
    Private Sub performAction(ByRef TrAct As Transaction, ByRef BlockRefCopy As BlockReference,
                              ByVal Action As String, ByVal RotCenter As Point3d, ByVal DrawingRotDeg As Double)
        Dim ReturnValue As Boolean = True
        Dim BlRefCopyHandle As ObjectId = BlockRefCopy.ObjectId
        If BlRefCopyHandle.IsValid AndAlso Not BlockRefCopy.IsErased Then
            If Not String.IsNullOrWhiteSpace(Action) Then
                Dim minpt As Point3d = Point3d.Origin
                Dim maxpt As Point3d = Point3d.Origin
                ' Extents without attributes are tried first. The two getBlockRefExtents calls
                ' follow only on failure. As a last resort, any result with both corners off the
                ' origin is accepted.
                ReturnValue = getBlockRefExtentsWithoutAttReferences(BlockRefCopy, minpt, maxpt)
                If ReturnValue = False Then
                    ReturnValue = getBlockRefExtents(TrAct, BlockRefCopy, False, minpt, maxpt, True)
                    If ReturnValue = False Then
                        ReturnValue = getBlockRefExtents(TrAct, BlockRefCopy, True, minpt, maxpt, True)
                    End If
                    If ReturnValue = False Then
                        ReturnValue = Not (maxpt = Point3d.Origin) AndAlso Not (minpt = Point3d.Origin)
                    End If
                End If
                If ReturnValue Then
                    Dim RotCenterPt As New Point3d(((maxpt.X + minpt.X) / 2),
                                                    ((maxpt.Y + minpt.Y) / 2),
                                                    ((maxpt.Z + minpt.Z) / 2))
                    Dim BlRefAttColl As AttributeCollection = BlockRefCopy.AttributeCollection
                    Dim rotMult4 As Integer = 0
                    ' rotMult4 counts quarter turns. Zero or a multiple of 360 gives 0, another
                    ' multiple of 180 gives 2, and another multiple of 90 gives the rounded
                    ' quotient. Example: 90 gives 1, 270 gives 3, -90 gives -1. An angle that is
                    ' not a multiple of 90 leaves 0, so nothing turns.
                    If DrawingRotDeg = 0 OrElse DrawingRotDeg Mod 360 = 0 Then
                        rotMult4 = 0
                    ElseIf DrawingRotDeg Mod 180 = 0 Then
                        rotMult4 = 2
                    ElseIf DrawingRotDeg Mod 90 = 0 Then
                        rotMult4 = CInt(Math.Round(DrawingRotDeg / 90, 0))
                        Do While rotMult4 > 3
                            rotMult4 = rotMult4 - 2
                        Loop
                    Else

                    End If
                    ' The negated angle is applied below, so the copy turns against the view.
                    ' Example: with RotDeg 90 the angle is pi/2, and the block turns a quarter
                    ' clockwise about the pivot.
                    Dim AngRad As Double = (Math.PI / 2) * rotMult4
                    Select Case Action.ToUpper
                        Case Action_Block180
                            ' Turns the whole copy, but only for a half-turn view.
                            If rotMult4 = 2 Then
                                rotateObject(BlockRefCopy, -AngRad, RotCenterPt)
                            End If
                        Case Action_Att180
                            ' Each attribute turns about the centre of its own extents. If its
                            ' extents cannot be computed, the block's pivot is used instead.
                            If rotMult4 = 2 Then
                                For Each attHandle As ObjectId In BlRefAttColl
                                    Dim attRef As AttributeReference = TrAct.GetObject(attHandle, OpenMode.ForWrite)
                                    Dim AttRotCenterPt As New Point3d(RotCenterPt.X, RotCenterPt.Y, RotCenterPt.Z)
                                    Try
                                        Dim minpt2 As Point3d = attRef.GeometricExtents.MinPoint
                                        Dim maxpt2 As Point3d = attRef.GeometricExtents.MaxPoint
                                        AttRotCenterPt = New Point3d(((maxpt2.X + minpt2.X) / 2), ((maxpt2.Y + minpt2.Y) / 2), ((maxpt2.Z + minpt2.Z) / 2))
                                    Catch ex As System.Exception

                                    End Try
                                    rotateObject(attRef, -AngRad, AttRotCenterPt)
                                Next
                            End If
                        Case Action_Block90
                            ' Acts only for odd quarter-turn counts, that is 90, 270 or -90.
                            If (rotMult4) Mod 2 <> 0 Then
                                rotateObject(BlockRefCopy, -AngRad, RotCenterPt)
                            End If
                        Case Action_Att90
                            If (rotMult4) Mod 2 <> 0 Then
                                For Each attHandle As ObjectId In BlRefAttColl
                                    Dim attRef As AttributeReference = TrAct.GetObject(attHandle, OpenMode.ForWrite)
                                    Dim AttRotCenterPt As New Point3d(RotCenterPt.X, RotCenterPt.Y, RotCenterPt.Z)
                                    Try
                                        Dim minpt2 As Point3d = attRef.GeometricExtents.MinPoint
                                        Dim maxpt2 As Point3d = attRef.GeometricExtents.MaxPoint
                                        AttRotCenterPt = New Point3d(((maxpt2.X + minpt2.X) / 2), ((maxpt2.Y + minpt2.Y) / 2), ((maxpt2.Z + minpt2.Z) / 2))
                                    Catch ex As System.Exception

                                    End Try
                                    rotateObject(attRef, -AngRad, AttRotCenterPt)
                                Next
                            End If
                        Case Action_AttReadable
                            ' Hands the whole copy and the angle to TextLesbarNET_Type0, once for
                            ' each attribute.
                            For Each attHandle As ObjectId In BlRefAttColl
                                Dim attRef As AttributeReference = TrAct.GetObject(attHandle, OpenMode.ForWrite)
                                TextLesbarNET_Type0(TrAct, BlockRefCopy, AngRad)
                            Next
                        Case Action_BlockReadable
                            ' The copy is turned half a turn if any attribute would point leftward
                            ' after the view angle is added. The angle is first brought into the
                            ' range -2pi to 2pi. Within -3pi/2 to 3pi/2, anything beyond plus or
                            ' minus pi/2 counts as unreadable; angles past plus or minus 3pi/2
                            ' count as readable. Example: attribute rotation 0.3 with RotDeg 90
                            ' gives about 1.87, which is above 1.57, so the block turns by pi.
                            Dim nonreadable As Boolean = False
                            For Each attHandle As ObjectId In BlRefAttColl
                                Dim attRef As AttributeReference = TrAct.GetObject(attHandle, OpenMode.ForWrite)
                                Dim usable As Boolean = False
                                Dim attAngle As Double = attRef.Rotation + AngRad
                                Do While attAngle > (2 * Math.PI)
                                    attAngle -= (2 * Math.PI)
                                Loop
                                Do While attAngle < (-2 * Math.PI)
                                    attAngle += (2 * Math.PI)
                                Loop
                                If Not (attAngle < -(3 * Math.PI / 2) OrElse attAngle > (3 * Math.PI / 2)) Then
                                    If attAngle < -(Math.PI / 2) OrElse attAngle > (Math.PI / 2) Then
                                        nonreadable = True
                                        Exit For
                                    End If
                                End If
                            Next
                            If nonreadable Then
                                rotateObject(BlockRefCopy, Math.PI, RotCenterPt)
                            End If
                        Case Action_Nothing
                            ' No Action...
                        Case Else
                            ' An action matching no keyword is reported and the copy stays as
                            ' cloned.
                            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                                MessageAdd2("Unbekannte Aktion: '" & Action & "'")
                            Else
                                MessageAdd2("Unknown action: '" & Action & "'")
                            End If
                    End Select
                End If
            Else
                ' An empty or blank action cell is reported the same way as an unknown one.
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    MessageAdd2("Unbekannte Aktion: '" & Action & "'")
                Else
                    MessageAdd2("Unknown action: '" & Action & "'")
                End If
            End If
        Else

        End If

    End Sub

    ''' <summary>
    ''' Rotates about the Z axis through Point; a positive angle turns counterclockwise.
    ''' </summary>
    Private Function rotateObject(ByRef BlockRef As BlockReference,
                                  ByVal AngRad As Double, ByVal Point As Point3d) As Boolean
        BlockRef.TransformBy(Matrix3d.Rotation(AngRad, Vector3d.ZAxis, Point))
    End Function

    Private Function rotateObject(ByRef Attribute As AttributeReference,
                          ByVal AngRad As Double, ByVal Point As Point3d) As Boolean
        Attribute.TransformBy(Matrix3d.Rotation(AngRad, Vector3d.ZAxis, Point))
    End Function

    ''' <summary>
    ''' Returns the named xrecord's data from the block's extension dictionary. Any failed guard,
    ''' from a blank name to a missing dictionary or entry, falls through to the initial zero-length
    ''' array.
    ''' </summary>
    Private Function getBlRefXRecDataArray(ByRef TrAct As Transaction, ByVal BlockRef As BlockReference, ByVal XRecName As String) As TypedValue()
        Dim ReturnValue As TypedValue() = New TypedValue(-1) {}
        If Not String.IsNullOrWhiteSpace(XRecName) Then
            If BlockRef IsNot Nothing AndAlso BlockRef.ObjectId.IsValid AndAlso Not BlockRef.ObjectId.IsErased Then
                If BlockRef.ExtensionDictionary.IsValid Then
                    Dim ExtDic As DBDictionary = TrAct.GetObject(BlockRef.ExtensionDictionary, OpenMode.ForRead)
                    If ExtDic IsNot Nothing AndAlso ExtDic.Count > 0 Then
                        If ExtDic.Contains(XRecName) AndAlso ExtDic.GetAt(XRecName).IsValid Then
                            Dim XRec As Xrecord = TrAct.GetObject(ExtDic.GetAt(XRecName), OpenMode.ForRead)
                            If XRec IsNot Nothing AndAlso XRec.Data IsNot Nothing Then
                                ReturnValue = XRec.Data.AsArray
                            End If
                        End If
                    End If
                End If
            End If
        End If
        Return ReturnValue
    End Function
    ''' <summary>
    ''' Writes Data under XRecName and creates the extension dictionary when it is absent. A new
    ''' Xrecord replaces whatever entry had that name, so the contents are overwritten, not merged.
    ''' Nothing as Data leaves the block untouched.
    ''' </summary>
    Private Sub setBlRefXRecData(ByRef TrAct As Transaction, ByRef BlRef As BlockReference,
                                 ByVal Data As TypedValue(), ByVal XRecName As String)
        If Data IsNot Nothing Then
            If Not BlRef.ExtensionDictionary.IsValid Then
                BlRef.CreateExtensionDictionary()
            End If
            Dim extDic As DBDictionary = TrAct.GetObject(BlRef.ExtensionDictionary, OpenMode.ForWrite)
            Dim cpData As New ResultBuffer(Data)
            Dim XRec As New Xrecord
            extDic.SetAt(XRecName, XRec)
            TrAct.AddNewlyCreatedDBObject(XRec, True)
            XRec.Data = cpData
        End If
    End Sub
    ''' <summary>
    ''' Single-value form, used for the HasCopies flag. It skips the write when the value is
    ''' Nothing.
    ''' </summary>
    Private Sub setBlRefXRecData(ByRef TrAct As Transaction, ByRef BlRef As BlockReference,
                                 ByVal Data As TypedValue, ByVal XRecName As String)
        If Data.Value IsNot Nothing Then
            If Not BlRef.ExtensionDictionary.IsValid Then
                BlRef.CreateExtensionDictionary()
            End If
            Dim extDic As DBDictionary = TrAct.GetObject(BlRef.ExtensionDictionary, OpenMode.ForWrite)
            Dim cpData As New ResultBuffer(Data)
            Dim XRec As New Xrecord
            extDic.SetAt(XRecName, XRec)
            TrAct.AddNewlyCreatedDBObject(XRec, True)
            XRec.Data = cpData
        End If
    End Sub
    ''' <summary>
    ''' Uses the same guards as getBlRefXRecDataArray, so nothing happens for a blank name, an
    ''' invalid or erased block, or a missing dictionary or entry.
    ''' </summary>
    Private Sub clearXrecData(ByRef TrAct As Transaction, ByRef BlockReference As BlockReference, ByVal XRecName As String)
        If Not String.IsNullOrWhiteSpace(XRecName) Then
            If BlockReference IsNot Nothing AndAlso BlockReference.ObjectId.IsValid AndAlso Not BlockReference.ObjectId.IsErased Then
                If BlockReference.ExtensionDictionary.IsValid Then

                    Dim ExtDic As DBDictionary = TrAct.GetObject(BlockReference.ExtensionDictionary, OpenMode.ForRead)
                    If ExtDic IsNot Nothing AndAlso ExtDic.Count > 0 Then
                        If ExtDic.Contains(XRecName) AndAlso ExtDic.GetAt(XRecName).IsValid Then
                            Dim XRec As Xrecord = TrAct.GetObject(ExtDic.GetAt(XRecName), OpenMode.ForRead)
                            If XRec IsNot Nothing AndAlso XRec.Data IsNot Nothing Then
                                XRec.Data = Nothing
                            End If
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the record's data without the values that match a removal value on both type code
    ''' and string form. The result is then written as the CopyHandles record. Example with one
    ''' removal value: handles h1, h2, h3 minus h2 leave h1, h3. rotateSymbols passes a single
    ''' value.
    ''' </summary>
    Private Sub removeFromXrecData(ByRef TrAct As Transaction, ByRef BlockReference As BlockReference, ByVal XRecName As String, ByVal Values As TypedValue())
        If Not String.IsNullOrWhiteSpace(XRecName) Then
            If BlockReference IsNot Nothing AndAlso BlockReference.ObjectId.IsValid AndAlso Not BlockReference.ObjectId.IsErased Then

                If BlockReference.ExtensionDictionary.IsValid Then
                    Dim ExtDic As DBDictionary = TrAct.GetObject(BlockReference.ExtensionDictionary, OpenMode.ForRead)

                    If ExtDic IsNot Nothing AndAlso ExtDic.Count > 0 Then
                        If ExtDic.Contains(XRecName) AndAlso ExtDic.GetAt(XRecName).IsValid Then
                            Dim XRec As Xrecord = TrAct.GetObject(ExtDic.GetAt(XRecName), OpenMode.ForRead)
                            If XRec IsNot Nothing AndAlso XRec.Data IsNot Nothing Then
                                Dim newValues(-1) As TypedValue
                                For Each RemoveValue As TypedValue In Values
                                    For Each ResBufValue As TypedValue In XRec.Data
                                        If ResBufValue.TypeCode = RemoveValue.TypeCode AndAlso ResBufValue.Value.ToString = RemoveValue.Value.ToString Then
                                        Else
                                            ReDim Preserve newValues(newValues.Length)
                                            newValues(newValues.Length - 1) = ResBufValue
                                        End If
                                    Next
                                Next
                                setBlRefXRecData(TrAct, BlockReference, newValues, XRecName_CopyHandles)
                            End If
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Clones the source into the active document's current space, on a layer named from the source
    ''' layer plus the filled suffix. It then applies the row's action and records the link on both
    ''' objects. Example: layer "EL_LIGHT", suffix "_R%DEG%" and RotDeg 270 give layer
    ''' "EL_LIGHT_R270". The database comes from the active document, so the source is expected to
    ''' belong to it. Returns Nothing for an invalid or erased source.
    ''' </summary>
    Private Function createCopy(ByRef TrAct As Transaction, ByRef SourceBlRef As BlockReference,
                                ByVal Filter As SymbolFilter) As BlockReference
        Dim ReturnValue As BlockReference = Nothing

        Dim ActDoc As Bricscad.ApplicationServices.Document = Bricscad.ApplicationServices.Application.DocumentManager.MdiActiveDocument
        Dim AcDB As Database = ActDoc.Database
        Dim ActMSpace As BlockTableRecord = getActiveSpace(TrAct, AcDB, OpenMode.ForWrite)

        Dim SourceBlockID As ObjectId = SourceBlRef.ObjectId
        If SourceBlockID.IsValid AndAlso Not SourceBlockID.IsErased Then
            Dim SourceBlRefOpen As BlockReference = TrAct.GetObject(SourceBlockID, OpenMode.ForRead)
            Dim FilterAsString As String = Regex.Replace(Filter.Suffix, "%(.*?)%", RotDeg.ToString)
            Dim copyLayerId As ObjectId = createLayer(TrAct, AcDB, SourceBlRefOpen.Layer & FilterAsString, False)
            Dim copyLayer As LayerTableRecord = TrAct.GetObject(copyLayerId, OpenMode.ForWrite)
            ' The copy layer takes the colour of the source block's layer.
            copyLayer.Color = getLayerDef(TrAct, AcDB, SourceBlRef.Layer, OpenMode.ForWrite).Color

            ' The clone becomes part of the drawing only after AppendEntity and
            ' AddNewlyCreatedDBObject, so it gets a handle only after those calls.
            Dim TempCopyBlRef As BlockReference = SourceBlRefOpen.Clone
            TempCopyBlRef.LayerId = copyLayerId
            ActMSpace.AppendEntity(TempCopyBlRef)
            TrAct.AddNewlyCreatedDBObject(TempCopyBlRef, True)
            ' The action is applied before the copy's layer is locked.
            performAction(TrAct, TempCopyBlRef, Filter.Action, SourceBlRefOpen.Position, RotDeg)
            copyLayer.IsLocked = True

            Dim BaseAttPosition As Point3d = SourceBlRefOpen.Position
            If Not TempCopyBlRef.ExtensionDictionary.IsValid Then
                TempCopyBlRef.CreateExtensionDictionary()
            End If
            Dim extDic As DBDictionary = TrAct.GetObject(TempCopyBlRef.ExtensionDictionary, OpenMode.ForWrite)

            ' SourceProps layout read back by getSourceBlRef: index 0 holds the source handle,
            ' index 1 an empty string, index 2 the source position.
            Dim SourceValues(2) As TypedValue
            SourceValues(0) = New TypedValue(DxfCode.ExtendedDataHandle, SourceBlRefOpen.Handle)
            SourceValues(1) = New TypedValue(DxfCode.ExtendedDataAsciiString, "")
            SourceValues(2) = New TypedValue(DxfCode.XCoordinate, BaseAttPosition)
            Dim cpDataSOURCE As New ResultBuffer(SourceValues)

            Dim XrecSOURCE As New Xrecord
            extDic.SetAt(XRecName_SourceProps, XrecSOURCE)
            TrAct.AddNewlyCreatedDBObject(XrecSOURCE, True)
            XrecSOURCE.Data = cpDataSOURCE

            If Not SourceBlRefOpen.ExtensionDictionary.IsValid Then
                SourceBlRefOpen.CreateExtensionDictionary()
            End If
            extDic = TrAct.GetObject(SourceBlRefOpen.ExtensionDictionary, OpenMode.ForWrite)

            Dim cpDataCOPY As New TypedValue(DxfCode.Bool, True)
            Dim valuesCOPYHANDLE(-1) As TypedValue
            Dim valuesCOPYDWG(-1) As TypedValue
            ' The existing handle list grows by one slot for the new copy. Example: two stored
            ' handles become three, with the new one last. CopyDWGs is not read back, so it always
            ' holds only the current drawing's name.
            valuesCOPYHANDLE = getBlRefXRecDataArray(TrAct, SourceBlRefOpen, XRecName_CopyHandles)
            If valuesCOPYHANDLE.Length = 0 Then
                ReDim valuesCOPYHANDLE(0)
                ReDim valuesCOPYDWG(0)
            Else
                ReDim Preserve valuesCOPYHANDLE(valuesCOPYHANDLE.Length)
                ReDim Preserve valuesCOPYDWG(valuesCOPYDWG.Length)
            End If

            valuesCOPYHANDLE(valuesCOPYHANDLE.Length - 1) = New TypedValue(DxfCode.Handle, TempCopyBlRef.Handle)
            valuesCOPYDWG(valuesCOPYDWG.Length - 1) = New TypedValue(DxfCode.ExtendedDataAsciiString, ActDoc.Name)

            Dim cpDataHASCOPIES As New ResultBuffer(cpDataCOPY)
            Dim cpDataCOPYHANDLE As New ResultBuffer(valuesCOPYHANDLE)
            Dim cpDataCOPYDWG As New ResultBuffer(valuesCOPYDWG)

            Dim Xrec1 As New Xrecord
            Dim Xrec2 As New Xrecord
            Dim Xrec3 As New Xrecord

            ' All three records on the source are replaced each time, and HasCopies is set to
            ' True.
            extDic.SetAt(XRecName_HasCopies, Xrec1)
            extDic.SetAt(XRecName_CopyHandles, Xrec2)
            extDic.SetAt(XRecName_CopyDWGs, Xrec3)
            TrAct.AddNewlyCreatedDBObject(Xrec1, True)
            TrAct.AddNewlyCreatedDBObject(Xrec2, True)
            TrAct.AddNewlyCreatedDBObject(Xrec3, True)

            Xrec1.Data = cpDataHASCOPIES
            Xrec2.Data = cpDataCOPYHANDLE
            Xrec3.Data = cpDataCOPYDWG

            ReturnValue = TempCopyBlRef
        End If
        Return ReturnValue
    End Function

    Private Function createLayerGroup(ByVal GroupName As String, ByRef DataBase As Database, ByVal ObjColl As DBObjectCollection) As Boolean
        Dim ReturnValue As Boolean = True
        ' A group of that name is updated; the tree counts only once set back on the database.
        Dim FilterTree As LayerFilterTree = DataBase.LayerFilters
        Dim LayerGrp As LayerGroup = Nothing
        ' Only top-level filters are searched, by name and ignoring case. If several match, the
        ' last one found is used.
        For Each Filter As LayerFilter In FilterTree.Root.NestedFilters
            If TypeOf Filter Is LayerGroup AndAlso Filter.Name.ToUpper = GroupName.ToUpper Then LayerGrp = Filter
        Next
        ' When no group matches, a new group with this name is added at the root.
        If LayerGrp Is Nothing Then
            LayerGrp = New LayerGroup With {.Name = GroupName}
            FilterTree.Root.NestedFilters.Add(LayerGrp)
        End If
        ' Each entity's layer is added once, so entities sharing a layer add nothing more.
        For Each Ent As Entity In ObjColl
            If Not LayerGrp.LayerIds.Contains(Ent.LayerId) Then LayerGrp.LayerIds.Add(Ent.LayerId)
        Next
        DataBase.LayerFilters = FilterTree
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Opens the object's layer record for write. Any failure gives Nothing, which rotateSymbols
    ''' then meets as an exception inside its per-object catch.
    ''' </summary>
    Private Function getObjectLayer(ByRef TrAct As Transaction, ByRef DB As Database, ByVal ObjID As ObjectId) As LayerTableRecord
        Dim ReturnValue As LayerTableRecord = Nothing
        Try
            ReturnValue = getLayerDef(TrAct, DB, getLayerNameFromObject(TrAct, ObjID), OpenMode.ForWrite)
        Catch ex As System.Exception

        End Try
        Return ReturnValue
    End Function

    ''' <summary>
    ''' The setter subtracts 360 until the value is below 360 and ignores an unchanged value. It
    ''' stores only multiples of 90; any other value is reported and the old value kept. Example:
    ''' 450 becomes 90 and is stored, while 45 is rejected. Negative values are not raised, so -90
    ''' is stored as is.
    ''' </summary>
    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DisplayName("Rotation")>
    <System.ComponentModel.Description("Winkel (in Grad) der Ansicht, für die die Blöcke rotiert werden sollen" & vbNewLine & "Angle (in degrees) of the new view for which the blocks will be rotated")>
    <System.ComponentModel.Category("Function-Details")>
    Public Property RotDeg As Double
        Get
            Return pRotDeg
        End Get
        Set(value As Double)
            Do While value >= 360
                value -= 360
            Loop
            If value <> pRotDeg Then
                If value Mod 90 = 0 Then
                    pRotDeg = value
                Else
                    If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        MessageAdd2("Rotation muss ein vielfaches von 90 sein")
                    Else
                        MessageAdd2("Rotation must be a multiple of 90")
                    End If
                End If

            End If
        End Set
    End Property

    ''' <summary>
    ''' Spreadsheet path, picked through a file dialog editor for xlsx files. rotateSymbols uses it
    ''' only when the file exists.
    ''' </summary>
    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DisplayName("Source File")>
    <System.ComponentModel.Description("Name/Pfad der Excel-Datei mit blocknamen und dazugehörigen Aktionen und Layersuffix " & vbNewLine & "Excel path/file containing the block filters and corresponding action and layer suffix")>
    <System.ComponentModel.Category("Function-Details")>
    <System.ComponentModel.Editor(GetType(CBoxToolsCAD.CBoxTypeConverters.FileSelectTypeEditor_XLSX_OPEN), GetType(System.Drawing.Design.UITypeEditor))>
    Public Property SourceFile As String
        Get
            Return pSymbolFile
        End Get
        Set(value As String)
            If value <> pSymbolFile Then
                pSymbolFile = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Column number of the block filter cell in each row, as passed to GetValue.
    ''' </summary>
    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DisplayName("BlockFilterCol")>
    <System.ComponentModel.Description("Nummer der Spalte mit Blocknamenfiltern" & vbNewLine & "Number of column containing the blockfilter")>
    <System.ComponentModel.Category("Function-Details")>
    Public Property BlockFilterCol As Integer
        Get
            Return pBlockFilterCol
        End Get
        Set(value As Integer)
            If value <> pBlockFilterCol Then pBlockFilterCol = value
        End Set
    End Property

    ''' <summary>
    ''' Column number of the layer filter cell. rotateSymbols appends the wildcard suffix to this
    ''' filter when selecting copies.
    ''' </summary>
    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DisplayName("LayerFilterCol")>
    <System.ComponentModel.Description("Nummer der Spalte mit Layernamenfilter" & vbNewLine & "Number of column containing the layerfilter")>
    <System.ComponentModel.Category("Function-Details")>
    Public Property LayerFilterCol As Integer
        Get
            Return pLayerFilterCol
        End Get
        Set(value As Integer)
            If value <> pLayerFilterCol Then pLayerFilterCol = value
        End Set
    End Property

    ''' <summary>
    ''' Text in this column may hold %...% pairs, each replaced by the rotation in degrees when a
    ''' copy layer is named or checked.
    ''' </summary>
    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DisplayName("SuffixCol")>
    <System.ComponentModel.Description("Nummer der Spalte mit Layersuffix. Layersuffix wird an den Layernamen der Kopien angehängt" & vbNewLine & "Number of column containing the layersuffix. Layersuffix will be appended to the layername of copies")>
    <System.ComponentModel.Category("Function-Details")>
    Public Property SuffixCol As Integer
        Get
            Return pSuffixCol
        End Get
        Set(value As Integer)
            If value <> pSuffixCol Then pSuffixCol = value
        End Set
    End Property

    ''' <summary>
    ''' Column number of the action cell, matched against the action keywords.
    ''' </summary>
    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DisplayName("ActionCol")>
    <System.ComponentModel.Description("Nummer der Spalte mit Aktion" & vbNewLine & "Number of column containing the action to perform")>
    <System.ComponentModel.Category("Function-Details")>
    Public Property ActionCol As Integer
        Get
            Return pActionCol
        End Get
        Set(value As Integer)
            If value <> pActionCol Then pActionCol = value
        End Set
    End Property

    ''' <summary>
    ''' First data row; readSheet reads from here down to the last used row.
    ''' </summary>
    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DisplayName("StartRow")>
    <System.ComponentModel.Description("Nummer der ersten Zeile mit Daten" & vbNewLine & "Number of first row containing data")>
    <System.ComponentModel.Category("Function-Details")>
    Public Property StartRow As Integer
        Get
            Return pStartRow
        End Get
        Set(value As Integer)
            If value <> pStartRow Then pStartRow = value
        End Set
    End Property

    ''' <summary>
    ''' Name of the source layer group. An existing group with this name, in any case, is extended
    ''' rather than duplicated.
    ''' </summary>
    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DisplayName("Source Layergroup name")>
    <System.ComponentModel.Description("Eine Layergruppe wird mit diesem Namen erstellt, und enthält alle Layer aus denen ein Block kopiert wurde" & vbNewLine & "A layergroup containing all layers, from which a block has been copied, will be created with this name.")>
    <System.ComponentModel.Category("Function-Details")>
    Public Property SourceLayerGrpName As String
        Get
            Return pSourceLayerGroupName
        End Get
        Set(value As String)
            If value <> pSourceLayerGroupName Then pSourceLayerGroupName = value
        End Set
    End Property

    ''' <summary>
    ''' Exposes pRegenerateAll in the property grid.
    ''' </summary>
    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DisplayName("Always Regenerate")>
    <System.ComponentModel.Description("Regeneriert alle existierenden Blöcke beim Ausführen" & vbNewLine & "Regenerate all existing blocks")>
    <System.ComponentModel.Category("Function-Details")>
    Public Property RegenerateAll As Boolean
        Get
            Return pRegenerateAll
        End Get
        Set(value As Boolean)
            If value <> pRegenerateAll Then pRegenerateAll = value
        End Set
    End Property


End Class
