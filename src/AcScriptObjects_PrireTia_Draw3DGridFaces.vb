' Builds 3D faces over a grid of points taken from a shared grid store and, optionally, contour
' polylines cut from those faces, all inside one transaction on model space. drawGrid3D drives the
' run: fill3DGaps turns each usable grid cell into a my3DFace, whose two possible triangle splits
' are held as my3DSubFace pairs linked through my3DEdge objects. Faces are then oriented from the
' flattest to the steepest, so each choice can lean on neighbours already fixed. Face entities and
' contour pieces are produced in parallel into concurrent bags and appended to the database
' afterwards on the calling thread. Contour pieces are joined per elevation by connectContours,
' put on a major or minor layer, and can be thinned by streightenContours.
Option Compare Text

Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput
Imports Teigha.DatabaseServices
Imports TORTERIOBricsCADTextLesbar
Imports Teigha.Colors
Imports Teigha.Geometry
Imports System.Math
Imports System.ComponentModel
Imports System.Windows.Forms
Imports TORTERIO.CBox.AcScriptObjects_PrireTia_CreateGrid

<Serializable()> Public Class AcScriptObjects_PrireTia_Draw3DGridFaces
    Inherits TORTERIO.CBox.CBoxBase

    ''' <summary>
    ''' When True, the orientation pass also draws diagonal lines, their angle sums and a running
    ''' counter as text on separate debug layers; those entities go through the same transaction and
    ''' are committed with the result.
    ''' </summary>
    Private pDebug As Boolean = False

    ''' <summary>
    ''' Reloaded from cSharedData.Arr at the start of every drawGrid3D run; the point objects are
    ''' shared with the store, so the Connections cleared and rebuilt during a run stay on those
    ''' points afterwards.
    ''' </summary>
    Private pSharedPntArray(,) As AcScriptObjects_PrireTia_CreateGrid.myArrayPnt

    ''' <summary>
    ''' Each display string picks the German text when LanguageCodeShort starts with "DE" in any
    ''' letter case, and the English text for every other language code.
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemName As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Raster 3D Darstellung"
            Else
                Return "Draw grid in 3D"
            End If
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemDescription As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return Me.AcScriptItemGroupName & ": " & vbCrLf & "Raster 3D Darstellung"
            Else
                Return Me.AcScriptItemGroupName & ": " & vbCrLf & "Draw grid in 3D"
            End If
        End Get
    End Property
    ''' <summary>
    ''' The group name is looked up by the numeric language code, not by the short code the other
    ''' properties test.
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemGroupName As String
        Get
            Return CBoxToolsCAD.CBoxConstants.CBoxGroupName_CADDIV(LanguageCodeAsInt)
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
                Return "Raster 3D Darstellung"
            Else
                Return "Draw grid in 3D"
            End If
        End Get
    End Property
    ''' <summary>
    ''' Both language variants state that the grid creation function has to run first, which
    ''' drawGrid3D enforces through cSharedData.isValid.
    ''' </summary>
    Public Overrides Function AcScriptItemDescriptionsLong() As String
        Dim tLog As String = ""
        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
            tLog = "Rechnet 3D-Flächen zwischen den Rasterpunkten und optional Höhenlinien in den angegebenen Intervallen."
            tLog &= vbCrLf & "Funktion 'Raster Erstellung' muss zuerst ausgeführt worden sein"
        Else
            tLog = "Calculates 3D-faces between the grid points and optionally contour lines at set intervals"
            tLog &= vbCrLf & "Function 'Create Grid' must be executed first"
        End If
        Return tLog
    End Function
    Public Overrides ReadOnly Property ModuleLimitedToCompanies() As String
        Get
            Return "TORTERIO_*"
        End Get
    End Property
    Public Overrides ReadOnly Property DateFunctionIntroduction() As String
        Get
            Return "2021-12-07"
        End Get
    End Property
    Public Overrides ReadOnly Property DateFunctionLastUpdate() As String
        Get
            Return "2021-12-07"
        End Get
    End Property

    Public Overrides ReadOnly Property TORTERIORegAppName As String = "CBox_Advanced"
    Public Overrides ReadOnly Property TORTERIORegAppID As String = "5930"

    ''' <summary>
    ''' Returns True unless the body throws; nothing is prepared when the assembly loads.
    ''' </summary>
    Public Overrides Function initAssembly(Path As String) As Boolean    'wird nach Laden des Assemblies ausgeführt
        Dim Weiter As Boolean = False
        Try

            Weiter = True

        Catch ex As Exception
        End Try
        Return Weiter
    End Function

    ''' <summary>
    ''' Entry point: all drawing work happens in drawGrid3D, which takes its own document lock and
    ''' transaction; this wrapper turns any exception that escapes it into a localized debug message
    ''' and a False result.
    ''' </summary>
    Public Overrides Function executeFunction(AcadDoc As Document) As Boolean
        Dim Weiter As Boolean = True
        If Weiter Then
            Using AcTrans As Transaction = Nothing
                Using AcadDocLock As DocumentLock = Nothing
                    Try
                        Weiter = drawGrid3D(AcadDoc)
                    Catch ex As Exception
                        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei 3D Darstellung.", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Debug, False, Nothing)
                        Else
                            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error displaying 3D grid.", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Debug, False, Nothing)
                        End If
                        Weiter = False
                    End Try
                End Using
            End Using
        Else
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Modul nicht aktiviert (" & TORTERIORegAppName & "/" & Reflection.Assembly.GetExecutingAssembly.GetName.Name & ").", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Debug, False, Nothing)
            Else
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Module not activated (" & TORTERIORegAppName & "/" & Reflection.Assembly.GetExecutingAssembly.GetName.Name & ").", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Debug, False, Nothing)
            End If
            Weiter = False
        End If
        Return Weiter
    End Function
    ''' <summary>
    ''' Runs the whole pipeline under one document lock and one transaction: check the shared grid
    ''' and the contour intervals, build faces and edges, orient the faces, generate entities, then
    ''' append faces and joined contours to model space. It returns False on any failure, and the
    ''' transaction is committed only when every step succeeded. Messages logged during the run are
    ''' shown together at the end.
    ''' </summary>
    Function drawGrid3D(ByRef AcadDoc As Document) As Boolean
        ' The last debug message ID at entry marks where this run's messages begin, so the final
        ' MessagesShow lists only messages added by this run.
        Dim lastMessageID As Long = TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Debug)
        Dim Weiter As Boolean = True
        ' The store has to report the grid as valid for this document; otherwise nothing is drawn
        ' and the user is told the drawing changed since the grid was created.
        If cSharedData.isValid(AcadDoc) Then
            pSharedPntArray = cSharedData.Arr
            Dim acCurDb As Database = AcadDoc.Database
            Dim ed As Editor = AcadDoc.Editor
            Dim AcadDocLock As DocumentLock = Nothing
            Dim TrAct As Transaction = Nothing
            If Weiter Then
                Try
                    ' Lock first, then transaction; the Finally block disposes them in the reverse
                    ' order.
                    AcadDocLock = AcadDoc.LockDocument
                    TrAct = AcadDoc.Database.TransactionManager.StartTransaction
                    ' Model space is opened for write in this transaction; every face, contour and
                    ' debug entity of the run is appended to it.
                    Dim SpaceCur As BlockTableRecord = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(TrAct, acCurDb, OpenMode.ForWrite)
                    Dim ContourPnts As New Dictionary(Of Double, DBObjectCollection)
                    ' Both intervals are scaled by 100 and rounded before Mod, so whole hundredths
                    ' compare as whole numbers. Example: 1 and 0.2 give 100 Mod 20 = 0, which
                    ' passes. 1 and 0.3 give 100 Mod 30 = 10, which fails.
                    Dim MajorLine As Boolean = Round(pContourIntervalMjr * 100) Mod Round(pContourIntervalMnr * 100) = 0
                    ' When the intervals don't divide evenly, Weiter turns False and the following
                    ' "If Weiter" skips all face and contour work, so the run draws nothing.
                    If MajorLine = False Then
                        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Major contour interval (" & pContourIntervalMjr & ") ist kein Vielfaches von minor contour interval (" & pContourIntervalMnr & ")", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Debug, False, Nothing)
                        Else
                            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Major contour interval (" & pContourIntervalMjr & ") is not a multiple of minor contour interval (" & pContourIntervalMnr & ")", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Debug, False, Nothing)
                        End If
                        Weiter = False
                    End If
                    ' Same upper bounds as the point array; fill3DGaps stores each face at the
                    ' index of its first corner, so the last row and the last column stay Nothing.
                    Dim pSharedFaceArray(pSharedPntArray.GetUpperBound(0), pSharedPntArray.GetUpperBound(1)) As my3DFace
                    ' Edge dictionary keyed by edge ID, new for every run; the my3DFace
                    ' constructors look edges up in it and fill3DGaps adds each face's edges after
                    ' the face is built.
                    Dim pSharedEdges As New Dictionary(Of Integer, my3DEdge)
                    ' Connections of an earlier run name edges that pSharedEdges does not hold.
                    For Each tPnt As myArrayPnt In pSharedPntArray
                        ' Grid cells without a point hold Nothing and are skipped.
                        If tPnt IsNot Nothing Then tPnt.Connections.Clear()
                    Next
                    ' Nothing from fill3DGaps means an exception there, already logged; the run
                    ' then stops without drawing.
                    Dim Faces As List(Of my3DFace) = fill3DGaps(pSharedPntArray, pSharedFaceArray, pSharedEdges)
                    If Faces Is Nothing Then Weiter = False
                    'Orientierung der Flächen ermitteln
                    If Weiter Then
                        'ermitteln von Abneigung und höchsten Delta Z
                        Dim tmaxDeltaZ As Double = Double.MinValue, tminDeltaZ As Double = Double.MaxValue
                        For Each tFace In Faces
                            Dim tDeltaZ As Double = tFace.deltaZ
                            If tDeltaZ > tmaxDeltaZ Then tmaxDeltaZ = tDeltaZ
                            If tDeltaZ < tminDeltaZ Then tminDeltaZ = tDeltaZ
                        Next
                        ' Faces whose deltaZ is at or below this value count as flat and take
                        ' orientation 0 without being scored.
                        Dim tThresh As Double = pFlatThreshhold
                        'alle Flächen in Liste, aufsteigend sortieren nach Delta Z
                        Faces.Sort(Function(x, y) x.deltaZ.CompareTo(y.deltaZ))
                        'abarbeiten der Liste, ab Threshhold Z-Abweichung bereich beginnen Seitenverhältnis zu evaluieren
                        Dim Evaluated As Boolean = False
                        ' Only numbers the debug labels, in the order faces get scored.
                        Dim tCount As Integer = 0
                        ' Repeats full passes over the sorted list until one pass meets no face
                        ' with Evaluated False. Because Faces is sorted by ascending deltaZ,
                        ' flatter faces are fixed first in each pass and steeper faces then
                        ' compare against those neighbours. A face that evaluateFaceOrientation
                        ' leaves unresolved stays unevaluated and is tried again in the next pass,
                        ' when more neighbours may be fixed.
                        While Evaluated = False
                            Evaluated = True
                            For Each tFace In Faces
                                If tFace.Evaluated = False Then
                                    Evaluated = False
                                    Dim tDelta As Double = tFace.deltaZ
                                    ' Example with the default threshold 0.1: a face with deltaZ
                                    ' 0.05 takes the flat branch, one with deltaZ 0.3 is scored by
                                    ' comparing both splits.
                                    If tDelta > tThresh Then
                                        evaluateFaceOrientation(tFace, pSharedFaceArray, pSharedEdges, SpaceCur, TrAct)
                                        If pDebug Then
                                            Dim ttext As New DBText
                                            Dim tID As ObjectId = CBoxToolsCAD.createLayer(TrAct, acCurDb, "CBoxDebugCounter", False)
                                            ttext.SetLayerId(tID, True)
                                            ttext.Position = tFace.Center.TransformBy(Matrix3d.Displacement(New Vector3d(0, 0, 0.1)))
                                            ttext.Height = 0.01
                                            ttext.TextString = tCount.ToString
                                            SpaceCur.AppendEntity(ttext)
                                            TrAct.AddNewlyCreatedDBObject(ttext, True)
                                            tCount += 1
                                        End If
                                    Else
                                        ' Flat faces use the P1–P3 diagonal; SetOrientation also
                                        ' marks those two triangles valid, so they count as fixed
                                        ' neighbours for the steeper faces scored later.
                                        tFace.SetOrientation(0)
                                        tFace.Evaluated = True
                                    End If
                                End If
                            Next
                        End While
                        ' The face layer name is needed even when only contours are wanted,
                        ' because all face and contour output sits inside this branch.
                        If String.IsNullOrWhiteSpace(pFaceLayerName) = False Then
                            'Flächen in Flächenlayer zeichnen
                            Dim tFaceID As ObjectId = CBoxToolsCAD.createLayer(TrAct, acCurDb, pFaceLayerName, False)
                            Dim tContourColl As New System.Collections.Concurrent.ConcurrentBag(Of DBObject)
                            ' Left as empty ObjectIds when contours are off; they are only used
                            ' when pCreateContours is True.
                            Dim tMjrLayerID As ObjectId = New ObjectId
                            Dim tMnrLayerID As ObjectId = New ObjectId
                            'Höhenlinienlayer (sofern vorhanden) vorbereiten
                            If pCreateContours = True Then
                                tMjrLayerID = CBoxToolsCAD.createLayer(TrAct, SpaceCur.Database, pContourMjrLayerName, False)
                                tMnrLayerID = CBoxToolsCAD.createLayer(TrAct, SpaceCur.Database, pContourMnrLayerName, False)
                            End If
                            Dim tFaceColl As New System.Collections.Concurrent.ConcurrentBag(Of DBObject)
                            ' This loop uses every processor; connectContours instead leaves
                            ' pExcludedCores of them free.
                            Dim tPOP As New ParallelOptions
                            tPOP.MaxDegreeOfParallelism = Environment.ProcessorCount
                            ' Entities and contour pieces are created in parallel but not added to
                            ' the database inside the loop; results go into the thread-safe
                            ' ConcurrentBag collections and are appended after the loop on this
                            ' thread.
                            System.Threading.Tasks.Parallel.ForEach(Faces, Sub(tMy3DFace As my3DFace)
                                                                               ' Style 0 gives one quad Face per my3DFace, styles 1
                                                                               ' and 2 give the two triangles of the chosen
                                                                               ' orientation.
                                                                               Dim tDBColl As DBObjectCollection = tMy3DFace.generateFaces(pFaceStyle)
                                                                               For Each EntFace As Face In tDBColl
                                                                                   ' An exception on one entity skips only that entity;
                                                                                   ' the other entities of the same face are still
                                                                                   ' handled.
                                                                                   Try
                                                                                       ' Contours are cut from each entity generateFaces
                                                                                       ' returned, so with styles 1 and 2 they follow the
                                                                                       ' chosen triangle split, while style 0 cuts the
                                                                                       ' untriangulated quad.
                                                                                       If pCreateContours = True AndAlso MajorLine = True Then
                                                                                           'Höhenlinien erstellen
                                                                                           Dim ContourLineColl As DBObjectCollection = drawContours(TrAct, SpaceCur, EntFace, tMjrLayerID, tMnrLayerID)
                                                                                           If ContourLineColl IsNot Nothing AndAlso ContourLineColl.Count > 0 Then
                                                                                               'Höhenlinien in Collection schieben
                                                                                               For Each ContourPolyline As DBObject In ContourLineColl
                                                                                                   tContourColl.Add(ContourPolyline)
                                                                                               Next
                                                                                           End If
                                                                                       End If
                                                                                       If pDraw3DFaces = True Then
                                                                                           ' Style 2 adds nothing here; its single quad is
                                                                                           ' built below from getCombinedFace.
                                                                                           If pFaceStyle = 0 OrElse pFaceStyle = 1 Then tFaceColl.Add(EntFace)
                                                                                       End If
                                                                                   Catch ex As Exception

                                                                                   End Try
                                                                               Next
                                                                               If pDraw3DFaces = True Then
                                                                                   If pFaceStyle = 2 Then
                                                                                       Try
                                                                                           ' getCombinedFace orders the four corners by the
                                                                                           ' orientation chosen earlier.
                                                                                           Dim tFaceCom As Face = tMy3DFace.getCombinedFace
                                                                                           tFaceColl.Add(tFaceCom)
                                                                                       Catch ex As Exception

                                                                                       End Try
                                                                                   End If
                                                                               End If
                                                                           End Sub)
                            ' Layer and database ownership are assigned here, after the parallel
                            ' part, one face at a time on the calling thread.
                            For Each tDrawFace As Face In tFaceColl
                                tDrawFace.SetLayerId(tFaceID, True)
                                SpaceCur.AppendEntity(tDrawFace)
                                TrAct.AddNewlyCreatedDBObject(tDrawFace, True)
                            Next
                            If pCreateContours = True Then
                                If MajorLine = True Then
                                    If tContourColl IsNot Nothing AndAlso tContourColl.Count > 0 Then
                                        'Höhenlinien verbinden und in Layer zeichnen
                                        Dim tResColl As DBObjectCollection = connectContours(tContourColl)
                                        If tResColl IsNot Nothing AndAlso tResColl.Count > 0 Then
                                            'AufräumColl und Verbindungscoll in Layer zeichnen
                                            For Each tPolyline As Polyline In tResColl
                                                SpaceCur.AppendEntity(tPolyline)
                                                TrAct.AddNewlyCreatedDBObject(tPolyline, True)
                                                'check ob es eine Schichtenlinie oder Zwischenwert (min/max) der schichtenlinie sein soll
                                                If System.Math.Round(tPolyline.Elevation * 100) Mod System.Math.Round(pContourIntervalMjr * 100) = 0 Then tPolyline.SetLayerId(tMjrLayerID, True) Else tPolyline.SetLayerId(tMnrLayerID, True)
                                                If pReduceVertCount = True Then
                                                    ' Runs on the polyline after it is in the database,
                                                    ' so vertex removal edits the stored entity.
                                                    streightenContours(TrAct, tPolyline, pMaxContourAngle)
                                                End If
                                            Next
                                        End If
                                    End If
                                Else
                                    If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Major contour interval (" & pContourIntervalMjr & ") ist kein Vielfaches von minor contour interval (" & pContourIntervalMnr & ")", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Debug, False, Nothing)
                                    Else
                                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Major contour interval (" & pContourIntervalMjr & ") is not a multiple of minor contour interval (" & pContourIntervalMnr & ")", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Debug, False, Nothing)
                                    End If
                                End If
                            End If
                            ' Only drops the references; the appended entities now belong to the
                            ' database.
                            Faces = Nothing
                            tContourColl = Nothing
                            ContourPnts = Nothing
                        Else
                            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Konnte 3D-Flächen nicht erstellen, invalider Layername: '" & pFaceLayerName & "'", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Debug, False, Nothing)
                            Else
                                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Could not draw 3D faces, invalid layername: '" & pFaceLayerName & "'", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Debug, False, Nothing)
                            End If
                            ' No commit follows, so nothing of this run stays in the drawing.
                            Weiter = False
                        End If
                        ' Disposing a transaction that was not committed aborts it, so any failure
                        ' before this line leaves the drawing as it was, layers included.
                        If Weiter Then TrAct.Commit()
                    End If
                Catch ex As Exception
                    If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Funktion fehlgeschlagen", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Debug, False, Nothing)
                    Else
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("function error", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Debug, False, Nothing)
                    End If
                    Weiter = False
                Finally
                    ' Runs on success and on failure, so the lock is always released.
                    If TrAct IsNot Nothing Then
                        TrAct.Dispose()
                        TrAct = Nothing
                    End If
                    If AcadDocLock IsNot Nothing Then
                        AcadDocLock.Dispose()
                        AcadDocLock = Nothing
                    End If
                End Try
            End If
        Else
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("DWG wurde seit erstellen des Rasters gewechselt, Funktion abgebrochen", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Debug, False, Nothing)
            Else
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("DWG was changed since creating the grid, function canceled", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Debug, False, Nothing)
            End If
            Weiter = False
        End If
        ' MessagesShow is only called when this run added at least one debug message.
        If lastMessageID < TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesLastID(TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Debug) Then
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessagesShow(lastMessageID, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Debug, Nothing, False, False, False)
        End If
        Return Weiter
    End Function
    ''' <summary>
    ''' Removes nearly straight vertices from a contour polyline. Each candidate vertex gets the
    ''' angle between the directions to its two neighbours, 180 meaning straight. While the largest
    ''' angle reaches pMaxContourAngle, the vertex with the smallest angle still at or above it is
    ''' removed, the keys behind it move down by one, and the angles next to the gap are recomputed.
    ''' Returns False for Nothing, fewer than three vertices or an exception, which is logged.
    ''' </summary>
    Private Function streightenContours(ByRef TrAct As Transaction, Polyline As Polyline, MaxAngle As Double) As Boolean
        Dim ReturnValue As Boolean = True
        Try
            If Polyline IsNot Nothing Then
                Dim vertCount As Integer = Polyline.NumberOfVertices
                Dim closed As Boolean = Polyline.Closed
                If vertCount >= 3 Then
                    ' For an open polyline start runs from 1 to n-2, so the two end vertices never
                    ' get an angle and are never removed; a closed polyline also visits n-1 and n,
                    ' wrapping to vertex 0.
                    Dim start As Integer = 1
                    Dim VerticesSortedColl As New List(Of KeyValuePair(Of Integer, Double))
                    ' Example, closed with n = 5: start runs 1 to 5; start 4 uses vertices (3, 4,
                    ' 0), and start 5 uses (4, 0, 1) and is stored under key 0.
                    While (closed = True AndAlso start <= vertCount) OrElse (closed = False AndAlso start <= vertCount - 2)
                        Dim vertA As Integer = 0
                        Dim vertB As Integer = 0
                        Dim vertC As Integer = 0
                        If start <= vertCount - 2 Then
                            vertA = start - 1
                            vertB = start
                            vertC = start + 1
                        Else
                            If start = vertCount - 1 Then
                                vertA = start - 1
                                vertB = start
                                vertC = 0
                            ElseIf start = vertCount Then
                                vertA = start - 1
                                vertB = 0
                                vertC = 1
                            End If
                        End If
                        Dim tAngle As Double = angleCalc(vertA, vertB, vertC, Polyline)
                        tAngle = System.Math.Round(tAngle, 5)
                        'begin erg zu sammeln, list beginnt bei 0
                        If start = vertCount Then
                            Dim tkey As Integer = 0
                            VerticesSortedColl.Add(New KeyValuePair(Of Integer, Double)(tkey, tAngle))
                        Else
                            VerticesSortedColl.Add(New KeyValuePair(Of Integer, Double)(start, tAngle))
                        End If

                        start += 1
                    End While
                    If VerticesSortedColl.Count > 0 Then
                        ' Sorted ascending by angle, so the last entry holds the largest angle,
                        ' which the While condition checks.
                        VerticesSortedColl.Sort(Function(val1, val2) val1.Value.CompareTo(val2.Value))
                        Polyline.UpgradeOpen()
                        ' Each pass removes exactly one vertex; the loop ends once the largest
                        ' remaining angle is below the limit or the list is empty.
                        While VerticesSortedColl.Count > 0 AndAlso VerticesSortedColl(VerticesSortedColl.Count - 1).Value >= pMaxContourAngle
                            Dim MoveColl As New List(Of KeyValuePair(Of Integer, Double))
                            ' On the ascending list this is the first entry at or above the limit,
                            ' i.e. the least straight of the removable vertices.
                            Dim tsmallestAngle As KeyValuePair(Of Integer, Double) = smallestAng(VerticesSortedColl, pMaxContourAngle)
                            ' After removal the old next vertex takes this index, so the entries
                            ' with keys tdeleteitem - 1 and tdeleteitem are the two whose angles
                            ' changed.
                            Dim tdeleteitem As Integer = tsmallestAngle.Key
                            'entfernen des kleinsten winkels
                            Polyline.RemoveVertexAt(tsmallestAngle.Key)
                            'entfernen des wertes in der liste
                            VerticesSortedColl.Remove(tsmallestAngle)
                            'hochzählen aller index nach dem gelöschten wert um 1
                            Dim RemoveColl As New List(Of KeyValuePair(Of Integer, Double)) 'zu entfernende index
                            Dim MoveCol As New List(Of KeyValuePair(Of Integer, Double)) 'hochzurchnende index
                            ' Example: removing vertex 2 of 6 turns keys 3, 4 and 5 into 2, 3 and
                            ' 4; changes are gathered first and applied in the next two loops
                            ' because the list can't be altered while it is enumerated.
                            For Each Tangle As KeyValuePair(Of Integer, Double) In VerticesSortedColl
                                If Tangle.Key > tsmallestAngle.Key Then
                                    Dim tval As Double = Tangle.Value
                                    Dim tkey As Integer = Tangle.Key - 1
                                    Dim tnewItem As New KeyValuePair(Of Integer, Double)(tkey, tval)
                                    RemoveColl.Add(Tangle)
                                    MoveCol.Add(tnewItem)
                                End If
                            Next
                            'aus gehobene werte entfernen
                            For Each tangle As KeyValuePair(Of Integer, Double) In RemoveColl
                                VerticesSortedColl.Remove(tangle)
                            Next
                            'in hoch gezählte werte einfughen
                            For Each tAngle As KeyValuePair(Of Integer, Double) In MoveCol
                                VerticesSortedColl.Add(tAngle)
                            Next
                            ' A closed polyline needs wrap-around triples when the gap sits next
                            ' to vertex 0 or next to the last vertex.
                            If closed = True Then
                                For Each tAngle As KeyValuePair(Of Integer, Double) In VerticesSortedColl
                                    Dim LastIndex As Integer = tAngle.Key
                                    'ansteigende indexes
                                    Dim Val1 As Double = 0 'int verticeval
                                    Dim vert1 As Integer = 0  'winkel berechnung eckpunkt 1
                                    Dim vert2 As Integer = 0  'winkel berechnung eckpunkt 2
                                    Dim vert3 As Integer = 0  'winkel berechnung eckpunkt 3
                                    ' Example: a closed polyline that had 6 vertices loses vertex
                                    ' 0 and now has 5; the previous vertex has key 4 and is scored
                                    ' with (3, 4, 0), and the vertex now at 0 is scored with (4,
                                    ' 0, 1) in the next branch.
                                    If tAngle.Key = tdeleteitem - 1 Or (tdeleteitem = 0 AndAlso tAngle.Key = Polyline.NumberOfVertices - 1) Then
                                        vert1 = tdeleteitem - 2
                                        vert2 = tdeleteitem - 1
                                        vert3 = tdeleteitem
                                        If tdeleteitem = Polyline.NumberOfVertices Or tdeleteitem = 0 Then
                                            vert1 = Polyline.NumberOfVertices - 2
                                            vert2 = Polyline.NumberOfVertices - 1
                                            vert3 = 0
                                        ElseIf tdeleteitem = 1 Then
                                            vert1 = Polyline.NumberOfVertices - 1
                                            vert2 = 0
                                            vert3 = 1
                                        End If
                                        Val1 = angleCalc(vert1, vert2, vert3, Polyline)
                                        Dim tNewItem As New KeyValuePair(Of Integer, Double)(LastIndex, Val1)
                                        MoveColl.Add(tNewItem)
                                    ElseIf tAngle.Key = tdeleteitem Or (tdeleteitem = Polyline.NumberOfVertices AndAlso tAngle.Key = 0) Then
                                        vert1 = tdeleteitem - 1
                                        vert2 = tdeleteitem
                                        vert3 = tdeleteitem + 1
                                        If tdeleteitem = Polyline.NumberOfVertices Or tdeleteitem = 0 Then
                                            vert1 = Polyline.NumberOfVertices - 1
                                            vert2 = 0
                                            vert3 = 1
                                        ElseIf tdeleteitem = 1 Then
                                            vert1 = 0
                                            vert2 = 1
                                            vert3 = 2
                                        End If
                                        Val1 = angleCalc(vert1, vert2, vert3, Polyline)
                                        Dim tNewItem As New KeyValuePair(Of Integer, Double)(LastIndex, Val1)
                                        MoveColl.Add(tNewItem)

                                    End If
                                Next
                            ElseIf closed = False Then
                                For Each tAngle As KeyValuePair(Of Integer, Double) In VerticesSortedColl
                                    Dim LastIndex As Integer = tAngle.Key
                                    'ansteigende indexes
                                    Dim Val1 As Double = 0
                                    Dim vert1 As Integer = 0
                                    Dim vert2 As Integer = 0
                                    Dim vert3 As Integer = 0
                                    ' Open polylines need no wrap-around; the neighbours of the
                                    ' gap keep their plain triples.
                                    If tAngle.Key = tdeleteitem - 1 Then
                                        vert1 = tdeleteitem - 2
                                        vert2 = tdeleteitem - 1
                                        vert3 = tdeleteitem
                                        If tdeleteitem = 1 Then
                                            vert1 = Polyline.NumberOfVertices - 1
                                            vert2 = 0
                                            vert3 = 1
                                        End If
                                        Val1 = angleCalc(vert1, vert2, vert3, Polyline)
                                        Dim tNewItem As New KeyValuePair(Of Integer, Double)(LastIndex, Val1)
                                        MoveColl.Add(tNewItem)

                                    ElseIf tAngle.Key = tdeleteitem Then
                                        vert1 = tdeleteitem - 1
                                        vert2 = tdeleteitem
                                        vert3 = tdeleteitem + 1
                                        Val1 = angleCalc(vert1, vert2, vert3, Polyline)
                                        Dim tNewItem As New KeyValuePair(Of Integer, Double)(LastIndex, Val1)
                                        MoveColl.Add(tNewItem)
                                    End If
                                Next
                            End If
                            'aktualisieren der werte
                            For Each tmove As KeyValuePair(Of Integer, Double) In MoveColl
                                ' The first entry with the recomputed key is swapped for the new
                                ' value; the list is then re-sorted so its last entry is again the
                                ' largest angle.
                                Dim FoundList As New List(Of KeyValuePair(Of Integer, Double))
                                Dim CurVal As New KeyValuePair(Of Integer, Double)
                                For Each testval As KeyValuePair(Of Integer, Double) In VerticesSortedColl
                                    If testval.Key = tmove.Key Then
                                        FoundList.Add(testval)
                                        Exit For
                                    End If
                                Next
                                For Each founditem As KeyValuePair(Of Integer, Double) In FoundList
                                    Dim tkey As Integer = founditem.Key
                                    Dim tval As Double = founditem.Value
                                    CurVal = New KeyValuePair(Of Integer, Double)(tkey, tval)
                                Next
                                VerticesSortedColl.Remove(CurVal)
                                VerticesSortedColl.Add(tmove)
                            Next
                            'neu sortieren der werte
                            VerticesSortedColl.Sort(Function(val1, val2) val1.Value.CompareTo(val2.Value))
                        End While
                    Else
                        ReturnValue = False
                    End If
                Else
                    ReturnValue = False
                End If
            Else
                ReturnValue = False
            End If
        Catch ex As Exception
            ReturnValue = False
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Could not streighten Polyline with ObjectID '" & Polyline.ObjectId.ToString & "' " & ex.Message, Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Debug, False, Nothing)
        End Try
        Return ReturnValue
    End Function
    ''' <summary>
    ''' Angle in degrees at vertB between the directions to vertA and vertC, folded into 0 to 180;
    ''' only X and Y are used. Example: A(0,0), B(1,0), C(2,0.1): BA points at 180°, BC at about
    ''' 5.71°, the difference is about 174.29°, which the default limit of 170 treats as removable.
    ''' </summary>
    Private Function angleCalc(ByVal vertA As Integer, ByVal vertB As Integer, ByVal vertC As Integer, ByVal poly As Polyline) As Double
        Dim angle As Double = 0
        Dim pntA As Point2d = poly.GetPoint2dAt(vertA)
        Dim pntB As Point2d = poly.GetPoint2dAt(vertB)
        Dim pntC As Point2d = poly.GetPoint2dAt(vertC)
        Dim vecAB As Vector2d = pntB.GetVectorTo(pntA)
        Dim vecBC As Vector2d = pntB.GetVectorTo(pntC)
        Dim angA As Double = vecAB.Angle
        Dim angB As Double = vecBC.Angle
        Dim testa As Double = Abs(angA - angB)
        angle = (testa / PI) * 180
        ' Vector2d.Angle lies between 0 and 2π, so a raw difference above 180° is measured the
        ' other way round.
        If angle > 180 Then
            angle = 360 - angle
        End If
        Return angle
    End Function
    ''' <summary>
    ''' Returns the first entry whose angle is at least minAngle, which on a list sorted ascending
    ''' is the smallest such angle; with no such entry the default pair (key 0, angle 0) comes back,
    ''' but streightenContours only calls it when the last entry qualifies.
    ''' </summary>
    Private Function smallestAng(ByVal List As List(Of KeyValuePair(Of Integer, Double)), ByVal minAngle As Double) As KeyValuePair(Of Integer, Double)
        Dim ReturnValue As New KeyValuePair(Of Integer, Double)
        For Each tval As KeyValuePair(Of Integer, Double) In List
            If tval.Value < minAngle Then
            Else
                ReturnValue = tval
                Exit For
            End If
        Next
        Return ReturnValue
    End Function

    ''' <summary>
    ''' Scales each channel of maxColor by where Value sits between minDelta and maxDelta: minDelta
    ''' gives black, maxDelta gives maxColor. Example: maxColor (200, 100, 0) and Value halfway give
    ''' (100, 50, 0).
    ''' </summary>
    Private Function deltaZColor(Value As Double, maxColor As Color, minDelta As Double, maxDelta As Double) As Color
        Dim retColor As Color = Nothing

        Dim tvalue As Double = (Value - minDelta) / (maxDelta - minDelta)
        Dim R As Byte = Round(tvalue * maxColor.Red, 0)
        Dim G As Byte = Round(tvalue * maxColor.Green, 0)
        Dim B As Byte = Round(tvalue * maxColor.Blue, 0)

        retColor = Color.FromRgb(R, G, B)

        Return retColor
    End Function
    ''' <summary>
    ''' Reads vertices 0 to 3 and keeps distinct points only, so a triangle Face, whose fourth
    ''' vertex repeats the third, yields three corners and a quad yields four; an exception while
    ''' reading stops the loop and returns what was gathered.
    ''' </summary>
    Private Function getFaceCorners(Face As Face) As Point3dCollection
        Dim retPnts As New Point3dCollection
        'Ermitteln der Eckpunkte von Face mit den Punkten 0, 1, 2 und 3 (doppelte Punkte werden übersprungen)
        Dim tFaceVert As Integer = 3
        Try
            For i As Integer = 0 To tFaceVert
                Dim tPnt As Point3d = Face.GetVertexAt(CShort(i))
                If retPnts.Contains(tPnt) = False Then retPnts.Add(tPnt)
            Next
        Catch
        End Try
        Return retPnts
    End Function
    ''' <summary>
    ''' Cuts one Face at minor-interval elevations between its lowest and highest corner and returns
    ''' one polyline per elevation that touches the face; the pieces are not added to the database.
    ''' Each elevation is tested against the face's edge lines, the crossing point on each edge
    ''' becomes a vertex, and the finished polyline is lifted to that elevation. Layers are set
    ''' later by drawGrid3D.
    ''' </summary>
    Private Function drawContours(ByRef TrAct As Transaction, ByRef Space As BlockTableRecord, ByVal Face As Face, ByVal MjrLayID As ObjectId, ByVal MnrLayID As ObjectId) As DBObjectCollection
        Dim retColl As New DBObjectCollection
        Dim ReturnValue As Boolean = True
        Dim maxZ As Double = Double.MinValue
        Dim minZ As Double = Double.MaxValue
        Dim Corners As Point3dCollection = getFaceCorners(Face)
        For Each tPnt As Point3d In Corners
            If tPnt.Z > maxZ Then maxZ = tPnt.Z
            If tPnt.Z < minZ Then minZ = tPnt.Z
        Next
        ' A face with no readable corners leaves both extremes at their start values and returns
        ' an empty collection.
        If maxZ = Double.MinValue OrElse minZ = Double.MaxValue Then ReturnValue = False
        If ReturnValue = True Then
            ' Starts one interval below the multiple at or under minZ. Example: minZ 3.37 with
            ' interval 0.2: Floor(16.85) = 16, minus 1 gives 15, so the first elevation is 3.0,
            ' which lies below the face and cuts nothing.
            Dim Startheight As Double = Round((Floor(minZ / pContourIntervalMnr) - 1) * pContourIntervalMnr, 8)
            Dim Lines As New DBObjectCollection
            ' Builds a closed ring of edge lines, the last corner joined back to the first: three
            ' edges for a triangle, four for a quad.
            For i As Integer = 0 To Corners.Count - 1
                If i = Corners.Count - 1 Then
                    Lines.Add(New Line(Corners(i), Corners(0)))
                Else
                    Lines.Add(New Line(Corners(i), Corners(i + 1)))
                End If
            Next
            ' Elevations equal to maxZ are not cut; the last cut lies strictly below the highest
            ' corner.
            While Startheight < maxZ
                Dim tContourLine As New Polyline
                Dim tPlane As New Plane(New Point3d(0, 0, Startheight), Vector3d.ZAxis)
                Dim vertCount As Integer = 0
                For Each tLine As Line In Lines
                    Dim reverse As Boolean = False
                    Dim highZ As Double = Double.MinValue
                    Dim lowZ As Double = Double.MaxValue
                    ' reverse is True when the StartPoint is the higher end.
                    highZ = tLine.EndPoint.Z
                    lowZ = tLine.EndPoint.Z
                    If tLine.StartPoint.Z > highZ Then
                        highZ = tLine.StartPoint.Z
                        reverse = True
                    End If
                    If tLine.StartPoint.Z < lowZ Then
                        lowZ = tLine.StartPoint.Z
                    End If
                    ' Both ends are inclusive, so an edge whose end lies exactly on the elevation
                    ' still gives a vertex.
                    If highZ >= Startheight AndAlso lowZ <= Startheight Then
                        'ermitteln param
                        Dim tparam As Double = 1
                        If highZ <> lowZ Then
                            ' Fraction from the low end. Example: an edge from 3.1 at the start to
                            ' 3.5 at the end cut at 3.2 gives (3.2 - 3.1) / 0.4 = 0.25; if the
                            ' start is the high end, reverse turns it into 0.75, measured from the
                            ' start.
                            tparam = (Startheight - lowZ) / (highZ - lowZ)
                            If reverse = True Then tparam = 1 - tparam
                            ' The fraction is scaled over the line's parameter span and the point
                            ' is converted to 2D in the horizontal plane at this elevation,
                            ' because Polyline vertices are 2D.
                            tContourLine.AddVertexAt(tContourLine.NumberOfVertices, tLine.GetPointAtParameter((tLine.EndParam - tLine.StartParam) * tparam).Convert2d(tPlane), 0, 0, 0)
                        Else
                            ' A horizontal edge lying exactly on this elevation adds both of its
                            ' endpoints.
                            tContourLine.AddVertexAt(tContourLine.NumberOfVertices, tLine.StartPoint.Convert2d(tPlane), 0, 0, 0)
                            tContourLine.AddVertexAt(tContourLine.NumberOfVertices, tLine.EndPoint.Convert2d(tPlane), 0, 0, 0)
                        End If
                        vertCount += 1
                    End If
                Next
                Try
                    If vertCount > 0 Then
                        ' The new polyline sits at elevation 0; this displacement lifts it to
                        ' Startheight, which connectContours reads as ZLevel and drawGrid3D uses
                        ' to choose the layer.
                        tContourLine.TransformBy(Matrix3d.Displacement(New Vector3d(0, 0, Startheight)))
                        retColl.Add(tContourLine)
                    Else
                        ' Elevations that cross no edge produce no polyline.
                        tContourLine.Dispose()
                    End If
                Catch ex As Exception
                End Try
                ' Repeated addition of the interval can drift by rounding; ZLevel and the layer
                ' check round the elevation again.
                Startheight += pContourIntervalMnr
            End While
            ' The edge lines only served the cutting and never go to the database.
            For Each tLine As Line In Lines
                tLine.Dispose()
            Next
        End If
        Return retColl
    End Function
    ''' <summary>
    ''' Joins contour pieces that share an end point into longer polylines, grouped by elevation
    ''' rounded to 8 decimals. Levels run in parallel; within a level each unused piece is cloned,
    ''' then the level's list is scanned again for an unused piece whose start or end matches an end
    ''' of the growing polyline, which is joined before the scan restarts, until none fits. The
    ''' result holds the joined clones, and every input piece is disposed.
    ''' </summary>
    Private Function connectContours(ByRef ContourLineColl As System.Collections.Concurrent.ConcurrentBag(Of DBObject)) As DBObjectCollection
        Dim retColl As New DBObjectCollection
        Dim pResColl As New System.Collections.Concurrent.ConcurrentBag(Of DBObject)
        Dim dicContourLines As New Dictionary(Of Double, List(Of MyContourLine))
        For Each tPoly As Polyline In ContourLineColl
            ' Pieces whose start and end coincide, such as a single vertex, are never grouped and
            ' so never reach the result.
            If tPoly.StartPoint.IsEqualTo(tPoly.EndPoint) = False Then
                Dim tCont As New MyContourLine(tPoly)
                If dicContourLines.ContainsKey(tCont.ZLevel) = False Then
                    dicContourLines.Add(tCont.ZLevel, New List(Of MyContourLine))
                End If
                dicContourLines(tCont.ZLevel).Add(tCont)
            End If
        Next
        Dim tCount As Integer = 0
        Dim testPar As New ParallelOptions
        ' Leaves pExcludedCores processors free; with the default 0 every processor is used.
        testPar.MaxDegreeOfParallelism = Environment.ProcessorCount - pExcludedCores
        ' Each level's list is handled by one task only, so its isUsed flags are not shared
        ' between tasks.
        System.Threading.Tasks.Parallel.ForEach(dicContourLines, testPar, Sub(tIndex As KeyValuePair(Of Double, List(Of MyContourLine)))
                                                                              For Each ContourLine As MyContourLine In tIndex.Value
                                                                                  If ContourLine.isUsed = False Then
                                                                                      Dim checkMore As Boolean = True
                                                                                      ' The clone becomes the result polyline, so the
                                                                                      ' original pieces can be disposed afterwards.
                                                                                      Dim tPoly As Polyline = ContourLine.Poly.Clone
                                                                                      ContourLine.isUsed = True
                                                                                      tCount += 1
                                                                                      Dim tStartPnt As Point3d = tPoly.StartPoint
                                                                                      Dim tEndPnt As Point3d = tPoly.EndPoint
                                                                                      Dim tLevel As Double = Round(ContourLine.ZLevel, 8)
                                                                                      While checkMore = True
                                                                                          checkMore = False
                                                                                          For Each tCont As MyContourLine In tIndex.Value
                                                                                              If tCont.isUsed = False Then
                                                                                                  If Round(tCont.ZLevel, 8) = tLevel Then
                                                                                                      ' Pnts holds only the piece's original start and
                                                                                                      ' end, so a match means the two pieces touch end to
                                                                                                      ' end.
                                                                                                      If tCont.Pnts.Contains(tStartPnt) OrElse tCont.Pnts.Contains(tEndPnt) Then
                                                                                                          'joinen von polylines
                                                                                                          Try
                                                                                                              ' If the join throws, the piece stays unused and the
                                                                                                              ' scan goes on with the next one.
                                                                                                              tPoly.JoinEntity(tCont.Poly)
                                                                                                              tCont.isUsed = True
                                                                                                              tCount += 1
                                                                                                              tStartPnt = tPoly.StartPoint
                                                                                                              tEndPnt = tPoly.EndPoint
                                                                                                              ' The ends have moved, so the scan restarts from the
                                                                                                              ' first piece of the level.
                                                                                                              checkMore = True
                                                                                                              Exit For
                                                                                                          Catch ex As Exception

                                                                                                          End Try
                                                                                                      End If
                                                                                                  End If
                                                                                              End If
                                                                                          Next
                                                                                      End While
                                                                                      pResColl.Add(tPoly)
                                                                                  End If
                                                                              Next
                                                                          End Sub)
        ' The pieces were cloned and joined above; none of them goes to the database.
        For Each tPiece As DBObject In ContourLineColl
            tPiece.Dispose()
        Next
        For Each tPoly As DBObject In pResColl
            retColl.Add(tPoly)
        Next
        Return retColl
    End Function

    ''' <summary>
    ''' With pMultiThread False, builds one my3DFace for each grid cell whose four corners exist and
    ''' are marked inside, taking the corners around the cell as (l, c), (l, c+1), (l+1, c+1), (l+1,
    ''' c). Each face is listed, stored in FaceArray at its first corner's index with ArrPos set to
    ''' match, and its four edges are added to Edges under their IDs. On any exception it logs the
    ''' error and returns Nothing.
    ''' </summary>
    Private Function fill3DGaps(Array(,) As myArrayPnt, ByRef FaceArray(,) As my3DFace, ByRef Edges As Dictionary(Of Integer, my3DEdge)) As List(Of my3DFace)
        Dim retList As New List(Of my3DFace)
        Dim LongCount As Integer = Array.GetLength(0)
        Dim CrossCount As Integer = Array.GetLength(1)
        Try
            If pMultiThread Then
            Else
                For longIdx As Integer = 0 To LongCount - 2
                    For crossIdx As Integer = 0 To CrossCount - 2
                        Dim pFaceColl As New SortedList(Of Integer, myArrayPnt)
                        Try
                            ' An exception while reading the corners leaves fewer than four
                            ' entries, so that cell is skipped.
                            If Array(longIdx, crossIdx) IsNot Nothing AndAlso Array(longIdx, crossIdx).IsInside = True Then pFaceColl.Add(0, Array(longIdx, crossIdx))
                            If Array(longIdx, crossIdx + 1) IsNot Nothing AndAlso Array(longIdx, crossIdx + 1).IsInside = True Then pFaceColl.Add(1, Array(longIdx, crossIdx + 1))
                            If Array(longIdx + 1, crossIdx + 1) IsNot Nothing AndAlso Array(longIdx + 1, crossIdx + 1).IsInside = True Then pFaceColl.Add(2, Array(longIdx + 1, crossIdx + 1))
                            If Array(longIdx + 1, crossIdx) IsNot Nothing AndAlso Array(longIdx + 1, crossIdx).IsInside = True Then pFaceColl.Add(3, Array(longIdx + 1, crossIdx))
                        Catch ex As Exception
                        End Try
                        ' A cell with a missing or outside corner gets no face, so the triangles
                        ' on its border have no neighbour across that edge.
                        If pFaceColl.Count = 4 Then
                            'Berechnung der mittleren Farbe
                            Dim mColor As Color = getFaceColor(pFaceColl)
                            Dim tNewFace As New my3DFace(pFaceColl(0), pFaceColl(1), pFaceColl(2), pFaceColl(3), mColor, Edges)
                            ' getEdges returns the list the constructor already built, so these
                            ' are the same edge objects the subfaces reference.
                            For Each tEdge As my3DEdge In tNewFace.getEdges(Edges)
                                If Edges.ContainsKey(tEdge.ID) = False Then Edges.Add(tEdge.ID, tEdge)
                            Next
                            retList.Add(tNewFace)
                            FaceArray.SetValue(tNewFace, longIdx, crossIdx)
                            tNewFace.ArrPos = {longIdx, crossIdx}
                        End If
                    Next
                Next
            End If
        Catch ex As Exception
            retList = Nothing
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("3D-Flächen Erstellung wurde abgebrochen: " & ex.Message, Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Debug, False, Nothing)
            Else
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error while generating 3D-Faces: " & ex.Message, Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Debug, False, Nothing)
            End If
        End Try
        Return retList
    End Function
    ''' <summary>
    ''' Sums, over the triangle's two grid edges, the angle between its normal and the normal of the
    ''' valid triangle across that edge, in radians folded to 0 to π/2. An edge with no valid
    ''' triangle across adds nothing, so a face without fixed neighbours scores 0. Example: one
    ''' neighbour tilted 5° adds about 0.087. Returns -1 when an opposite triangle is found but not
    ''' valid.
    ''' </summary>
    Private Function evaluateSubFace(SubFace As my3DSubFace) As Double
        Dim ReturnValue As Double = -1
        Dim isValid As Boolean = True
        Dim AngleDiffSum As Double = 0
        For Each Edge As my3DEdge In SubFace.Edges.Values
            Dim tOppo As my3DSubFace = Edge.getOpposite(SubFace.ID)
            If tOppo IsNot Nothing Then
                If tOppo.isValid = True Then
                    AngleDiffSum += Abs(getFaceAngleDiff(SubFace.Face, tOppo.Face))
                Else
                    isValid = False
                    Exit For
                End If
            End If
        Next
        If isValid = True Then ReturnValue = AngleDiffSum
        Return ReturnValue
    End Function
    ''' <summary>
    ''' Scores both splits of a face by adding evaluateSubFace over the two triangles of each, and
    ''' keeps the split with the lower total, i.e. the one that bends less against neighbours
    ''' already fixed. A -1 sets that split's total to Double.MaxValue. Example: split 0 totals 0.12
    ''' and split 1 totals 0.05, so orientation 1 (diagonal P2–P4) is chosen.
    ''' </summary>
    Private Sub evaluateFaceOrientation(ByRef Face As my3DFace, ByRef FaceArray(,) As my3DFace, ByRef Edges As Dictionary(Of Integer, my3DEdge), ByRef Space As BlockTableRecord, ByRef TrAct As Transaction)
        Dim Orientation As Integer = -1
        Dim Orient0AngleDiff As Double = 0 'Flächenverzerrung je subface
        Dim Orient1AngleDiff As Double = 0
        Dim tArrPos() As Integer = Face.ArrPos
        'Durchlaufen der Subfaces 0
        For Each tSubFace In Face.SubFaces0
            Dim tEval As Double = evaluateSubFace(tSubFace)
            If tEval >= 0 Then
                Orient0AngleDiff += tEval
            Else
                Orient0AngleDiff = Double.MaxValue
            End If
        Next
        For Each tSubFace In Face.SubFaces1
            Dim tEval As Double = evaluateSubFace(tSubFace)
            If tEval >= 0 Then
                Orient1AngleDiff += tEval
            Else
                Orient1AngleDiff = Double.MaxValue
            End If
        Next

        ' Debug labels: the split 0 total is written at the midpoint of the P1–P3 diagonal and the
        ' split 1 total at the midpoint of P2–P4.
        If pDebug Then
            Dim tline As New Line(Face.Pnt1.Pnt, Face.Pnt3.Pnt)
            Dim ttext As New DBText
            ttext.Position = New Point3d((tline.StartPoint.X + tline.EndPoint.X) / 2, (tline.StartPoint.Y + tline.EndPoint.Y) / 2, (tline.StartPoint.Z + tline.EndPoint.Z) / 2)
            ttext.Height = 0.005
            ttext.TextString = Round(Orient0AngleDiff, 3).ToString
            Dim tline2 As New Line(Face.Pnt2.Pnt, Face.Pnt4.Pnt)
            Dim ttext2 As New DBText
            ttext2.Position = New Point3d((tline2.StartPoint.X + tline2.EndPoint.X) / 2, (tline2.StartPoint.Y + tline2.EndPoint.Y) / 2, (tline2.StartPoint.Z + tline2.EndPoint.Z) / 2)
            ttext2.Height = 0.005
            ttext2.TextString = Round(Orient1AngleDiff, 3).ToString
            Dim tID As ObjectId = CBoxToolsCAD.createLayer(TrAct, Space.Database, "CBoxDebugValues", False)
            tline.SetLayerId(tID, True)
            ttext.SetLayerId(tID, True)
            tline2.SetLayerId(tID, True)
            ttext2.SetLayerId(tID, True)
            Space.AppendEntity(tline)
            Space.AppendEntity(ttext)
            Space.AppendEntity(tline2)
            Space.AppendEntity(ttext2)
            TrAct.AddNewlyCreatedDBObject(tline, True)
            TrAct.AddNewlyCreatedDBObject(ttext, True)
            TrAct.AddNewlyCreatedDBObject(tline2, True)
            TrAct.AddNewlyCreatedDBObject(ttext2, True)
        End If
        If Orient0AngleDiff < Orient1AngleDiff Then
            Face.SetOrientation(0)
            Face.Evaluated = True
        ElseIf Orient1AngleDiff < Orient0AngleDiff Then
            Face.SetOrientation(1)
            Face.Evaluated = True
        ElseIf Orient1AngleDiff = Orient0AngleDiff Then
            ' Equal totals pick split 0, except when both are Double.MaxValue; then Evaluated
            ' stays False and drawGrid3D's loop comes back to this face.
            If Orient0AngleDiff <> Double.MaxValue Then
                Face.SetOrientation(0)
                Face.Evaluated = True
            End If
        End If
    End Sub
    ''' <summary>
    ''' Angle between the two face normals folded into 0 to π/2, so the winding order of either
    ''' triangle doesn't matter. Example: normals 170° apart count as 10°. Returns 0 when either
    ''' Face is Nothing.
    ''' </summary>
    Private Function getFaceAngleDiff(Face1 As Face, Face2 As Face) As Double
        Dim ReturnVal As Double = 0
        If Face1 IsNot Nothing AndAlso Face2 IsNot Nothing Then
            Dim FaceNorm1 As Vector3d = getFaceNormal(Face1)
            Dim FaceNorm2 As Vector3d = getFaceNormal(Face2)
            Dim tAng As Double = FaceNorm1.GetAngleTo(FaceNorm2)
            If tAng >= PI Then
                ReturnVal = tAng - PI
            ElseIf tAng > PI / 2 Then
                ReturnVal = PI - tAng
            Else
                ReturnVal = tAng
            End If
        End If
        Return ReturnVal
    End Function
    ''' <summary>
    ''' Cross product of the edges from vertex 0 to 1 and from 1 to 2; it is not normalized, which
    ''' is enough because only its direction is compared.
    ''' </summary>
    Private Function getFaceNormal(Face As Face) As Vector3d
        Dim Winkel As Double = 0
        Dim vecA As Vector3d = Face.GetVertexAt(0).GetVectorTo(Face.GetVertexAt(1))
        Dim vecB As Vector3d = Face.GetVertexAt(1).GetVectorTo(Face.GetVertexAt(2))
        Return vecA.CrossProduct(vecB)
    End Function
    ''' <summary>
    ''' Averages the RGB channels of the corner colors. Example: red channels 255, 255, 0 and 0 give
    ''' 127.5, which Round takes to 128; fill3DGaps calls it only with four corners.
    ''' </summary>
    Private Function getFaceColor(Corners As SortedList(Of Integer, myArrayPnt)) As Color
        Dim ReturnColor As New Color
        Dim R As Double = 0
        Dim G As Double = 0
        Dim B As Double = 0
        For Each Corner As myArrayPnt In Corners.Values
            R += Corner.Color.R
            G += Corner.Color.G
            B += Corner.Color.B
        Next
        Dim Anzahl As Integer = Corners.Count

        ' Averages of values in the byte range stay between 0 and 255, which FromArgb requires.
        Dim tAvgColor As System.Drawing.Color = System.Drawing.Color.FromArgb(CInt(Round(R / Anzahl, 0)), CInt(Round(G / Anzahl, 0)), CInt(Round(B / Anzahl, 0)))
        ReturnColor = Color.FromRgb(tAvgColor.R, tAvgColor.G, tAvgColor.B)
        Return ReturnColor
    End Function
    ''' <summary>
    ''' Major interval in drawing units; drawGrid3D uses it for the divisibility check and, through
    ''' the elevation, to pick the major layer.
    ''' </summary>
    Private pContourIntervalMjr As Double = 1
    ''' <summary>
    ''' Step between contour elevations in drawContours and the base of the divisibility check.
    ''' </summary>
    Private pContourIntervalMnr As Double = 0.2
    Private pContourMnrLayerName As String = "CBoxContourMnr"
    Private pContourMjrLayerName As String = "CBoxContourMjr"
    Private pFaceLayerName As String = "CBoxRasterFace"
    Private pCreateContours As Boolean = False
    ''' <summary>
    ''' Compared with my3DFace.deltaZ to decide which faces skip orientation scoring.
    ''' </summary>
    Private pFlatThreshhold As Double = 0.1
    Private pDraw3DFaces As Boolean = False
    ''' <summary>
    ''' 0 quad faces, 1 oriented triangles, 2 oriented quads; the FaceStyle setter keeps it in that
    ''' range.
    ''' </summary>
    Private pFaceStyle As Integer = 0
    Private pReduceVertCount As Boolean = False
    ''' <summary>
    ''' In degrees; streightenContours removes vertices whose angle reaches this value.
    ''' </summary>
    Private pMaxContourAngle As Double = 170
    Private pMultiThread As Boolean = False
    ''' <summary>
    ''' Processors left free when connectContours joins pieces.
    ''' </summary>
    Private pExcludedCores As Integer = 0

    ''' <summary>
    ''' Contours are only cut when this is on, the face layer name is not blank and the major
    ''' interval is a multiple of the minor one.
    ''' </summary>
    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DisplayName("Draw Contours")>
    <System.ComponentModel.Description("Whether contour lines should be drawn" & vbCrLf & "Ob Höhenlinien gezeichnet werden sollen")>
    <System.ComponentModel.Category("Function-Details")>
    Public Property CreateContours As Boolean
        Get
            Return pCreateContours
        End Get
        Set(value As Boolean)
            pCreateContours = value
        End Set
    End Property
    ''' <summary>
    ''' When off, faces are still built and used for contour cutting, but none are appended to the
    ''' drawing.
    ''' </summary>
    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DisplayName("Draw 3D Faces")>
    <System.ComponentModel.Description("Whether contour lines should be drawn" & vbCrLf & "Ob Höhenlinien gezeichnet werden sollen")>
    <System.ComponentModel.Category("Function-Details")>
    Public Property Draw3DFaces As Boolean
        Get
            Return pDraw3DFaces
        End Get
        Set(value As Boolean)
            pDraw3DFaces = value
        End Set
    End Property

    ''' <summary>
    ''' The setter rejects values outside 0 to 2 with a message box and keeps the previous style.
    ''' </summary>
    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DisplayName("Face Style")>
    <System.ComponentModel.Description("0 = unadjusted 4-point faces, 1 = triangular faces adjusted to best orientation, 2 = adjusted faces turned back into 4-point faces " & vbCrLf & ".")>
    <System.ComponentModel.Category("Function-Details")>
    Public Property FaceStyle As Integer
        Get
            Return pFaceStyle
        End Get
        Set(value As Integer)
            If value <= 2 AndAlso value >= 0 Then
                pFaceStyle = value
            Else
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    MsgBox("Wert muss zwischen 0 und 2 liegen")
                Else
                    MsgBox("Value must be betweem 0 and 2")
                End If
            End If
        End Set
    End Property


    ''' <summary>
    ''' Must not be blank; drawGrid3D checks it before drawing any face or contour.
    ''' </summary>
    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DisplayName("3D Face Layer")>
    <System.ComponentModel.Description("Layer the 3D Faces will be drawn on " & vbCrLf & "Layer auf dem 3D-Flächen gezeichnet werden")>
    <System.ComponentModel.Category("Function-Details")>
    Public Property FaceLayerName As String
        Get
            Return pFaceLayerName
        End Get
        Set(value As String)
            pFaceLayerName = value
        End Set
    End Property

    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DisplayName("Major Contour Layer")>
    <System.ComponentModel.Description("Layer the major contour lines will be drawn on " & vbCrLf & "Layer auf dem die haupt Höhenlinien gezeichnet werden sollen")>
    <System.ComponentModel.Category("Function-Details")>
    Public Property ContourMjrLayerName As String
        Get
            Return pContourMjrLayerName
        End Get
        Set(value As String)
            pContourMjrLayerName = value
        End Set
    End Property
    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DisplayName("Minor Contour Layer")>
    <System.ComponentModel.Description("Layer the minor contour lines will be drawn on " & vbCrLf & "Layer auf dem die neben Höhenlinien gezeichnet werden sollen")>
    <System.ComponentModel.Category("Function-Details")>
    Public Property ContourMnrLayerName As String
        Get
            Return pContourMnrLayerName
        End Get
        Set(value As String)
            pContourMnrLayerName = value
        End Set
    End Property
    ''' <summary>
    ''' Both interval setters accept only values above zero; anything else shows a message box and
    ''' keeps the previous value.
    ''' </summary>
    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DisplayName("Major Contour Interval")>
    <System.ComponentModel.Description("Major contour line interval " & vbCrLf & "Haupt Höhenlinien Intervall")>
    <System.ComponentModel.Category("Function-Details")>
    Public Property ContourIntervalMjr As Double
        Get
            Return pContourIntervalMjr
        End Get
        Set(value As Double)
            If value > 0 Then
                pContourIntervalMjr = value
            Else
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    MsgBox("Wert muss >=0 sein")
                Else
                    MsgBox("Value must be >=0")
                End If
            End If
        End Set
    End Property
    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DisplayName("Minor Countour Interval")>
    <System.ComponentModel.Description("Minor contour line interval " & vbCrLf & "Neben Höhenlinien Intervall")>
    <System.ComponentModel.Category("Function-Details")>
    Public Property ContourIntervalMnr As Double
        Get
            Return pContourIntervalMnr
        End Get
        Set(value As Double)
            If value > 0 Then
                pContourIntervalMnr = value
            Else
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    MsgBox("Wert muss >=0 sein")
                Else
                    MsgBox("Value must be >=0")
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Zero is accepted, in which case only faces with deltaZ exactly 0 count as flat.
    ''' </summary>
    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DisplayName("Flat Surface Threshhold")>
    <System.ComponentModel.Description("Max. difference between highest and lowest point of surface where it is considered flat " & vbCrLf & "Max. Differenz zwischen höchstem und niedrigsten Punkt einer Fläche, bei der sie als flach gewertet wird.")>
    <System.ComponentModel.Category("Function-Details")>
    Public Property FlatThreashhold As Double
        Get
            Return pFlatThreshhold
        End Get
        Set(value As Double)
            If value >= 0 Then
                pFlatThreshhold = value
            Else
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    MsgBox("Wert muss >=0 sein")
                Else
                    MsgBox("Value must be >=0")
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Turns on streightenContours for every joined contour.
    ''' </summary>
    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DisplayName("Reduce Cont. Vertex Count")>
    <System.ComponentModel.Description(" " & vbCrLf & ".")>
    <System.ComponentModel.Category("Function-Details")>
    Public Property ReduceVerCount As Boolean
        Get
            Return pReduceVertCount
        End Get
        Set(value As Boolean)
            pReduceVertCount = value
        End Set
    End Property

    ''' <summary>
    ''' No range check; at 180 only vertices measuring exactly straight after rounding to five
    ''' decimals are removed.
    ''' </summary>
    <System.ComponentModel.Browsable(True)>
    <System.ComponentModel.DisplayName("Streighten Angle")>
    <System.ComponentModel.Description(" " & vbCrLf & ".")>
    <System.ComponentModel.Category("Function-Details")>
    Public Property StreightenThreshhold As Double
        Get
            Return pMaxContourAngle
        End Get
        Set(value As Double)
            pMaxContourAngle = value
        End Set
    End Property
    ''' <summary>
    ''' Wraps one contour piece with its original end points and its elevation; isUsed marks pieces
    ''' already taken into a joined polyline.
    ''' </summary>
    Friend Class MyContourLine
        Private pID As Integer
        Private pisUsed As Boolean = False
        Private pPoly As Polyline
        Private pPnts As Point3dCollection
        Private pZLevel As Double
        Private pLayerID As ObjectId
        ''' <summary>
        ''' Shared by every instance and never reset, so IDs keep rising across runs.
        ''' </summary>
        Private Shared pNextID As Integer = 0
        Public Sub New(Polyline As Polyline)
            pID = pNextID
            pNextID = pNextID + 1
            pPnts = New Point3dCollection
            pPnts.Add(Polyline.StartPoint)
            pPnts.Add(Polyline.EndPoint)
            pPoly = Polyline
            ' Pieces from drawContours are flat, so the start point's Z is the piece's elevation;
            ' rounding to 8 decimals lets equal levels meet in one dictionary key.
            pZLevel = Round(Polyline.StartPoint.Z, 8)
        End Sub
        Friend Property Pnts As Point3dCollection
            Get
                Return pPnts
            End Get
            Set(value As Point3dCollection)
                pPnts = value
            End Set
        End Property
        Friend Property ID As Integer
            Get
                Return pID
            End Get
            Set(value As Integer)
                pID = value
            End Set
        End Property
        Friend Property Poly As Polyline
            Get
                Return pPoly
            End Get
            Set(value As Polyline)
                pPoly = value
            End Set
        End Property
        Friend Property isUsed As Boolean
            Get
                Return pisUsed
            End Get
            Set(value As Boolean)
                pisUsed = value
            End Set
        End Property
        Public ReadOnly Property ZLevel As Double
            Get
                Return pZLevel
            End Get
        End Property
    End Class
    ''' <summary>
    ''' One grid side between two points, with the triangles of every split that use it; getOpposite
    ''' uses that list to find the fixed triangle across the side.
    ''' </summary>
    Friend Class my3DEdge
        Private pID As Integer
        Private pFaces As Dictionary(Of Integer, my3DSubFace)
        Private pLine As Line
        Private pPnt1 As Point3d
        Private pPnt2 As Point3d
        Private pPnt1ID As Integer
        Private pPnt2ID As Integer
        Private pPnts As List(Of Integer)
        Private Shared pNextID As Integer = 0
        Public Sub New(Pnt1 As myArrayPnt, Pnt2 As myArrayPnt)
            pID = pNextID
            pNextID = pNextID + 1
            pPnts = New List(Of Integer)
            pPnt1 = Pnt1.Pnt
            pPnts.Add(Pnt1.ID)
            pPnt2 = Pnt2.Pnt
            pPnts.Add(Pnt2.ID)
            pFaces = New Dictionary(Of Integer, my3DSubFace)
        End Sub
        Friend Sub addFace(ByRef Face As my3DSubFace)
            ' A subface is registered once per edge; an edge can collect triangles from both
            ' splits of each face beside it.
            If pFaces.ContainsKey(Face.ID) = False Then pFaces.Add(Face.ID, Face)
        End Sub
        ''' <summary>
        ''' Returns the first valid subface other than the one asking, or Nothing when none is
        ''' valid.
        ''' </summary>
        Friend Function getOpposite(SubFaceID As Integer) As my3DSubFace
            Dim retSubFace As my3DSubFace = Nothing
            For Each tSubFace In pFaces
                If tSubFace.Key <> SubFaceID Then
                    If tSubFace.Value.isValid = True Then
                        retSubFace = tSubFace.Value
                        Exit For
                    End If
                End If
            Next
            Return retSubFace
        End Function
        ''' <summary>
        ''' IDs of the two end points, in construction order.
        ''' </summary>
        Public ReadOnly Property Points As List(Of Integer)
            Get
                Return pPnts
            End Get
        End Property
        Public ReadOnly Property ID As Integer
            Get
                Return pID
            End Get
        End Property
        Public ReadOnly Property Line As Line
            Get
                ' Built on first use and never added to the database.
                If pLine Is Nothing Then
                    pLine = New Line(pPnt1, pPnt2)
                End If
                Return pLine
            End Get
        End Property
        Public ReadOnly Property SubFaces As Dictionary(Of Integer, my3DSubFace)
            Get
                Return pFaces
            End Get
        End Property
        Public ReadOnly Property Pnt1 As Point3d
            Get
                Return pPnt1
            End Get
        End Property
        Public ReadOnly Property Pnt2 As Point3d
            Get
                Return pPnt2
            End Get
        End Property
    End Class
    ''' <summary>
    ''' One triangle of a split, built from two grid edges that share a point; the constructor
    ''' registers it on both edges, and isValid marks whether its split is the chosen one.
    ''' </summary>
    Friend Class my3DSubFace
        Private pID As Integer
        Private pEdges As Dictionary(Of Integer, my3DEdge)
        Private pColor As Color
        Private pFace As Face
        Private pIsValid As Boolean = False
        Private pPnts As Point3dCollection
        Private Shared pNextID As Integer = 0
        Public Sub New(Edge1 As my3DEdge, Edge2 As my3DEdge, Color As Color)
            pPnts = New Point3dCollection
            pID = pNextID
            pNextID = pNextID + 1
            pColor = Color
            pEdges = New Dictionary(Of Integer, my3DEdge)
            pEdges.Add(Edge1.ID, Edge1)
            pEdges.Add(Edge2.ID, Edge2)
            Edge1.addFace(Me)
            Edge2.addFace(Me)
            ' Two edges with one common point give three distinct points; the Face property builds
            ' a triangle only when exactly three were found.
            For Each tEdge As my3DEdge In pEdges.Values
                If pPnts.Contains(tEdge.Pnt1) = False Then pPnts.Add(tEdge.Pnt1)
                If pPnts.Contains(tEdge.Pnt2) = False Then pPnts.Add(tEdge.Pnt2)
            Next
        End Sub
        Friend ReadOnly Property ID As Integer
            Get
                Return pID
            End Get
        End Property
        Friend Property isValid As Boolean
            Get
                Return pIsValid
            End Get
            Set(value As Boolean)
                pIsValid = value
            End Set
        End Property
        Public ReadOnly Property Edges As Dictionary(Of Integer, my3DEdge)
            Get
                Return pEdges
            End Get
        End Property
        ''' <summary>
        ''' Built once and cached, so every caller gets the same Face object, which drawGrid3D may
        ''' append to the database.
        ''' </summary>
        Public ReadOnly Property Face As Face
            Get
                If pFace Is Nothing Then
                    If pPnts.Count = 3 Then
                        pFace = New Face(pPnts(0), pPnts(1), pPnts(2), False, False, False, False)
                        pFace.MakeEdgeVisibleAt(0)
                        pFace.MakeEdgeVisibleAt(1)
                        pFace.MakeEdgeVisibleAt(2)
                        Try
                            ' The call on the fourth edge is allowed to throw on a triangle; the
                            ' exception is ignored.
                            pFace.MakeEdgeVisibleAt(3)
                        Catch ex As Exception

                        End Try
                        pFace.Color = pColor
                    End If
                End If
                Return pFace
            End Get
        End Property

    End Class
    ''' <summary>
    ''' One grid cell with its corners P1 to P4, its four edges and both triangle splits;
    ''' SetOrientation picks the split and marks its triangles valid for the neighbours' scoring.
    ''' </summary>
    Friend Class my3DFace
        Private pID As Integer
        Private pEdges As List(Of my3DEdge)
        Private pPnt1 As myArrayPnt
        Private pPnt2 As myArrayPnt
        Private pPnt3 As myArrayPnt
        Private pPnt4 As myArrayPnt
        Private pArrPos() As Integer
        Private pOrientation As Integer = 0
        Private pSubFaces0 As List(Of my3DSubFace)
        Private pSubFaces1 As List(Of my3DSubFace)
        Private pColor As Color
        Private pFace As Face
        Private pDeltaZ As Double
        Private pEvaluated As Boolean = False
        Private Shared pNextID As Integer = 0
        Public Sub New(P1 As myArrayPnt, P2 As myArrayPnt, P3 As myArrayPnt, P4 As myArrayPnt, Color As Color, ByRef Edges As Dictionary(Of Integer, my3DEdge))
            pID = pNextID
            pNextID = pNextID + 1
            pPnt1 = P1
            pPnt2 = P2
            pPnt3 = P3
            pPnt4 = P4
            ' -1 marks deltaZ as not yet computed; the real value is never negative.
            pDeltaZ = -1
            pColor = Color
            pSubFaces0 = New List(Of my3DSubFace)
            pSubFaces1 = New List(Of my3DSubFace)
            ' The constructor already builds edges and subfaces, so Edges must be the run's shared
            ' dictionary before the first face is created.
            generateSubFaces(Edges)
        End Sub
        ''' <summary>
        ''' Orientation 1 starts the quad at P2, so the P2–P4 pair becomes the first and third
        ''' vertices, matching the diagonal chosen for that split.
        ''' </summary>
        Friend Function getCombinedFace() As Face
            Dim retFace As Face = Nothing
            If pOrientation = 0 Then
                retFace = New Face(pPnt1.Pnt, pPnt2.Pnt, pPnt3.Pnt, pPnt4.Pnt, True, True, True, True)
            ElseIf pOrientation = 1 Then
                retFace = New Face(pPnt2.Pnt, pPnt3.Pnt, pPnt4.Pnt, pPnt1.Pnt, True, True, True, True)
            End If
            retFace.Color = pColor
            Return retFace
        End Function
        ''' <summary>
        ''' Style 0 builds a new quad each call; styles 1 and 2 return the cached triangle Faces of
        ''' the chosen split; any other style returns an empty collection.
        ''' </summary>
        Friend Function generateFaces(Style As Integer) As DBObjectCollection
            Dim retColl As New DBObjectCollection
            If Style = 0 Then
                'Eine unverzerrte Face wird gezogen
                Dim tFace As New Face(pPnt1.Pnt, pPnt2.Pnt, pPnt3.Pnt, pPnt4.Pnt, True, True, True, True)
                tFace.Color = pColor
                retColl.Add(tFace)
            ElseIf Style = 1 OrElse Style = 2 Then
                If pOrientation = 0 Then
                    For Each tsubFace In SubFaces0
                        retColl.Add(tsubFace.Face)
                    Next
                ElseIf pOrientation = 1 Then
                    For Each tsubFace In SubFaces1
                        retColl.Add(tsubFace.Face)
                    Next
                End If
            End If
            Return retColl
        End Function
        ''' <summary>
        ''' Split 0 is P1-P2-P3 plus P3-P4-P1 (diagonal P1–P3); split 1 is P1-P2-P4 plus P2-P3-P4
        ''' (diagonal P2–P4).
        ''' </summary>
        Private Sub generateSubFaces(ByRef Edges As Dictionary(Of Integer, my3DEdge))
            Dim tEdges As List(Of my3DEdge) = getEdges(Edges)
            Dim tsubFace1 As New my3DSubFace(tEdges(0), tEdges(1), pColor)
            Dim tsubFace2 As New my3DSubFace(tEdges(2), tEdges(3), pColor)
            Dim tsubFace3 As New my3DSubFace(tEdges(0), tEdges(3), pColor)
            Dim tsubFace4 As New my3DSubFace(tEdges(1), tEdges(2), pColor)
            pSubFaces0.Add(tsubFace1)
            pSubFaces0.Add(tsubFace2)
            pSubFaces1.Add(tsubFace3)
            pSubFaces1.Add(tsubFace4)
        End Sub
        ''' <summary>
        ''' After the first call the four edges are cached in pEdges, so generateSubFaces and
        ''' fill3DGaps get the same instances. An edge a neighbour already made (found through the
        ''' points' Connections in EdgeColl) is shared; each new edge's ID is recorded in its
        ''' points' Connections.
        ''' </summary>
        Friend Function getEdges(ByRef EdgeColl As Dictionary(Of Integer, my3DEdge)) As List(Of my3DEdge)
            Dim retList As New List(Of my3DEdge)
            If pEdges IsNot Nothing Then
                retList = pEdges
            Else
                Dim Edge1 As my3DEdge = Nothing
                Dim Edge2 As my3DEdge = Nothing
                Dim Edge3 As my3DEdge = Nothing
                Dim Edge4 As my3DEdge = Nothing
                Dim tedge1 As my3DEdge = Nothing
                Dim tedge2 As my3DEdge = Nothing
                Dim tedge3 As my3DEdge = Nothing
                Dim tedge4 As my3DEdge = Nothing
                If EdgeColl IsNot Nothing AndAlso EdgeColl.Count > 0 Then
                    '1er Kante Pnt1 Pnt2
                    If pPnt1.Connections.ContainsKey(pPnt2) Then
                        If EdgeColl.ContainsKey(pPnt1.Connections(pPnt2)) Then
                            tedge1 = EdgeColl(pPnt1.Connections(pPnt2))
                        End If
                    End If
                    If pPnt2.Connections.ContainsKey(pPnt3) Then
                        If EdgeColl.ContainsKey(pPnt2.Connections(pPnt3)) Then
                            tedge2 = EdgeColl(pPnt2.Connections(pPnt3))
                        End If
                    End If
                    If pPnt3.Connections.ContainsKey(pPnt4) Then
                        If EdgeColl.ContainsKey(pPnt3.Connections(pPnt4)) Then
                            tedge3 = EdgeColl(pPnt3.Connections(pPnt4))
                        End If
                    End If
                    If pPnt4.Connections.ContainsKey(pPnt1) Then
                        If EdgeColl.ContainsKey(pPnt4.Connections(pPnt1)) Then
                            tedge4 = EdgeColl(pPnt4.Connections(pPnt1))
                        End If
                    End If
                End If
                Edge1 = tedge1
                Edge2 = tedge2
                Edge3 = tedge3
                Edge4 = tedge4
                ' A new edge is created only for a side no lookup found, and its ID is recorded on
                ' its start point.
                If Edge1 Is Nothing Then
                    Edge1 = New my3DEdge(pPnt1, pPnt2)
                    pPnt1.addConnection(pPnt2, Edge1.ID)
                End If
                If Edge2 Is Nothing Then
                    Edge2 = New my3DEdge(pPnt2, pPnt3)
                    pPnt2.addConnection(pPnt3, Edge2.ID)
                End If
                If Edge3 Is Nothing Then
                    Edge3 = New my3DEdge(pPnt3, pPnt4)
                    pPnt3.addConnection(pPnt4, Edge3.ID)
                End If
                If Edge4 Is Nothing Then
                    Edge4 = New my3DEdge(pPnt4, pPnt1)
                    pPnt4.addConnection(pPnt1, Edge4.ID)
                End If
                retList.Add(Edge1)
                retList.Add(Edge2)
                retList.Add(Edge3)
                retList.Add(Edge4)
                pEdges = retList
            End If
            Return retList
        End Function
        ''' <summary>
        ''' Difference between the mean heights of the two diagonals, cached after the first call.
        ''' Example: Z values 0, 1, 2, 1 for P1 to P4 give means 1 and 1, so deltaZ is 0 and the
        ''' cell counts as flat; 0, 0, 2, 0 give 1 and 0, so deltaZ is 1.
        ''' </summary>
        Friend Function deltaZ() As Double
            Dim retVal As Double = 0
            If pDeltaZ >= 0 Then
                retVal = pDeltaZ
            Else
                Dim diagZ1 As Double = (pPnt1.Pnt.Z + pPnt3.Pnt.Z) / 2
                Dim diagZ2 As Double = (pPnt2.Pnt.Z + pPnt4.Pnt.Z) / 2

                retVal = Abs(diagZ1 - diagZ2)
                pDeltaZ = retVal
            End If
            Return retVal
        End Function
        ''' <summary>
        ''' Plain average of the four corner heights.
        ''' </summary>
        Private Function getZPos() As Double
            Dim retVal As Double = 0
            Dim Summe As Double = 0
            Summe += pPnt1.Pnt.Z
            Summe += pPnt2.Pnt.Z
            Summe += pPnt3.Pnt.Z
            Summe += pPnt4.Pnt.Z
            retVal = Summe / 4
            Return retVal
        End Function
        ''' <summary>
        ''' Orientation 0 marks SubFaces0 valid and SubFaces1 invalid, orientation 1 the reverse;
        ''' any other value only stores the number.
        ''' </summary>
        Friend Sub SetOrientation(Orientation As Integer)
            pOrientation = Orientation
            If Orientation = 0 Then
                For Each tFace In pSubFaces0
                    tFace.isValid = True
                Next
                For Each tFace In pSubFaces1
                    tFace.isValid = False
                Next
            ElseIf Orientation = 1 Then
                For Each tFace In pSubFaces1
                    tFace.isValid = True
                Next
                For Each tFace In pSubFaces0
                    tFace.isValid = False
                Next
            End If
        End Sub
        Public ReadOnly Property SubFaces0 As List(Of my3DSubFace)
            Get
                Return pSubFaces0
            End Get
        End Property
        Public ReadOnly Property SubFaces1 As List(Of my3DSubFace)
            Get
                Return pSubFaces1
            End Get
        End Property
        Friend Property Evaluated As Boolean
            Get
                Return pEvaluated
            End Get
            Set(value As Boolean)
                pEvaluated = value
            End Set
        End Property
        Friend Property ArrPos As Integer()
            Get
                Return pArrPos
            End Get
            Set(value As Integer())
                pArrPos = value
            End Set
        End Property
        Public ReadOnly Property Edges As List(Of my3DEdge)
            Get
                Return pEdges
            End Get
        End Property
        Public ReadOnly Property Color As Color
            Get
                Return pColor
            End Get
        End Property
        Public ReadOnly Property Pos As Double
            Get
                Return getZPos()
            End Get
        End Property
        Public ReadOnly Property Pnt1 As myArrayPnt
            Get
                Return pPnt1
            End Get
        End Property
        Public ReadOnly Property Pnt2 As myArrayPnt
            Get
                Return pPnt2
            End Get
        End Property
        Public ReadOnly Property Pnt3 As myArrayPnt
            Get
                Return pPnt3
            End Get
        End Property
        Public ReadOnly Property Pnt4 As myArrayPnt
            Get
                Return pPnt4
            End Get
        End Property
        ''' <summary>
        ''' Midpoint of the P1–P3 diagonal, not the mean of all four corners; drawGrid3D places the
        ''' debug counter here.
        ''' </summary>
        Public ReadOnly Property Center As Point3d
            Get
                Dim retPnt As Point3d = New Point3d((pPnt1.Pnt.X + pPnt3.Pnt.X) / 2, (pPnt1.Pnt.Y + pPnt3.Pnt.Y) / 2, (pPnt1.Pnt.Z + pPnt3.Pnt.Z) / 2)
                Return retPnt
            End Get
        End Property
        ''' <summary>
        ''' A new collection on every call, in corner order P1 to P4.
        ''' </summary>
        Public ReadOnly Property Corners As Point3dCollection
            Get
                Dim retColl As New Point3dCollection
                retColl.Add(pPnt1.Pnt)
                retColl.Add(pPnt2.Pnt)
                retColl.Add(pPnt3.Pnt)
                retColl.Add(pPnt4.Pnt)
                Return retColl
            End Get
        End Property
    End Class
End Class
