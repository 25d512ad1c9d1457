' Builds a grid of points in memory, aligned to a direction the user gives and clipped to a closed
' border; the grid is not drawn. createGrid locks the document and opens one transaction. It takes
' the border from getBorderPoly and the direction from getAngle. It then rotates and shifts a copy
' of the border so the grid direction lies along X and the border's extents start at the origin.
' getGridPnts lays nodes at GridSize spacing over those extents, marks each one with isInsidePoly,
' maps it back to drawing coordinates and returns a two-dimensional array of myArrayPnt, which is
' stored through cSharedData.setArr. Layer names, spacing and threading are settings exposed as
' browsable properties.
Imports System.Reflection
Imports Bricscad.ApplicationServices
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports Bricscad.EditorInput
Imports Teigha.Colors
Imports System.Windows.Forms
Imports teighaCompat
Imports System.Runtime.CompilerServices
Imports TORTERIO.TORTERIOTools
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports TORTERIO.TORTERIOAcadConn
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcTools
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcConn
Imports System.ComponentModel
Imports System.Drawing

''' <summary>
''' Fits into the CBoxBase item framework through overridden name, description and grouping
''' properties. Each bilingual text switches to German when LanguageCodeShort, upper-cased, starts
''' with DE, so de, De and DE all count.
''' </summary>
<Serializable()> Public Class AcScriptObjects_PrireTia_CreateGrid
    Inherits CBoxBase

    Private Const tDebug As Boolean = False
    ''' <summary>
    ''' Layer that createTestEnt puts its debug entities on, through createLayer.
    ''' </summary>
    Private Const tPntDebugLayerName As String = "CBoxGridPntDebug"

    Public Sub New()
        MyBase.New
    End Sub
    ''' <summary>
    ''' Returns the same text as AcScriptItemName_DISPLAY, chosen by the same language test.
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemName() As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
                Return "Raster Erstellung"
            Else
                Return "Grid Creation"
            End If
        End Get
    End Property
    ''' <summary>
    ''' Puts the group name from AcScriptItemGroupName first, then the item name on a new line.
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemDescription() As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
                Return AcScriptItemGroupName & ": " & vbNewLine & "Raster Erstellung"
            Else
                Return AcScriptItemGroupName & ": " & vbNewLine & "Grid Creation"
            End If
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemGroupName() As String
        Get
            ' The group name is looked up with LanguageCodeAsInt as the index, so that value must
            ' have an entry in the shared table.
            Return CBoxToolsCAD.CBoxConstants.CBoxGroupName_CADDIV.Item(LanguageCodeAsInt)
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemEnabled() As Boolean
        Get
            ' The item is reported as enabled unconditionally; nothing is checked here.
            Return True
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemName_DISPLAY() As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
                Return "Raster Erstellung"
            Else
                Return "Grid Creation"
            End If
        End Get
    End Property
    ''' <summary>
    ''' Builds the long description in two parts, the purpose and then the list of grid functions,
    ''' joined by a line break.
    ''' </summary>
    Public Overrides Function AcScriptItemDescriptionsLong() As String
        Dim Result As String = ""
        If LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
            Result = "Erstellt einen Raster mit angegebenen Abständen und Winkel im Speicher, welcher für folgende Funktionen verwendet werden kann:"
            Result &= vbNewLine & "'Raster Anpassung', 'Erweiterte Raster Anpassung', 'Raster 3D Darstellung'"
        Else
            Result = "Creates a grid with a set distance and angle in memory to be used for the following functions"
            Result &= vbNewLine & "'Grid Adjustment', 'Enhanced Grid Adjustment', 'Draw grid in 3D'"
        End If
        Return Result
    End Function
    Public Overrides ReadOnly Property ModuleLimitedToCompanies As String
        Get
            Return "TORTERIO_*"
        End Get
    End Property
    Public Overrides ReadOnly Property DateFunctionIntroduction() As String
        Get
            Return "2021-10-22"
        End Get
    End Property
    Public Overrides ReadOnly Property DateFunctionLastUpdate() As String
        Get
            Return "2021-11-08"
        End Get
    End Property
    Public Overrides ReadOnly Property TORTERIORegAppName As String = "CBox_Advanced"
    Public Overrides ReadOnly Property TORTERIORegAppID As String = "5930"
    ''' <summary>
    ''' One grid node. It holds its position in the aligned grid frame and in drawing coordinates,
    ''' its column and row index, the direction angle, whether it lies inside the border, two-way
    ''' links to other nodes and a cached height colour.
    ''' </summary>
    Public Class myArrayPnt
        ''' <summary>
        ''' Shared by every instance of every grid, so IDs keep rising from one grid run to the
        ''' next; nothing here resets the counter.
        ''' </summary>
        Private Shared pNextPntID As Integer = 0
        Private pID As Integer
        Private pPnt00 As Point3d 'Unmodified point
        Private pPnt As Point3d 'Modified point - contains the real 3d coordinate of the point on the grid
        Private pAngle As Double
        Private pIsInside As Boolean
        Private pArrayX As Integer
        Private pArrayY As Integer
        Private pColor As System.Drawing.Color
        Private pRefPntList As String
        ''' <summary>
        ''' Maps each linked node to the edge ID of that link; addConnection keeps both ends of a
        ''' link in step.
        ''' </summary>
        Private pConnections As Dictionary(Of myArrayPnt, Integer)
        ''' <summary>
        ''' This flag, together with pColorCached_Z and pColorCached_Args, records which inputs
        ''' produced pColorCachedValue, so getColor can tell when the stored colour is stale.
        ''' </summary>
        Private pColorCached As Boolean = False
        Private pColorCached_Z As Double = Double.MinValue
        Private pColorCachedValue As teigha.Colors.Color = Nothing
        Private pColorCached_Args As Object = Nothing

        ''' <summary>
        ''' Pnt3D goes to Pnt and Pnt00 to Pnt00. getGridPnts passes the drawing-coordinate point
        ''' first and the aligned-frame point second.
        ''' </summary>
        Public Sub New(ByVal Pnt3D As Point3d,
                    ByVal Pnt00 As Point3d,
                    ByVal Angle As Double,
                    ByVal isInside As Boolean,
                    ByVal ArrayX As Integer,
                    ByVal ArrayY As Integer)
            ' Interlocked.Increment returns the new value, so subtracting one makes the first ID
            ' 0. The atomic step keeps IDs unique when getGridPnts builds nodes on several
            ' threads; in that case ID order no longer follows rows and columns.
            pID = System.Threading.Interlocked.Increment(pNextPntID) - 1
            pPnt = Pnt3D
            pArrayX = ArrayX
            pArrayY = ArrayY
            pPnt00 = Pnt00
            pAngle = Angle
            pIsInside = isInside
            ' Each node starts with no links. The dictionary is keyed by node reference, since
            ' myArrayPnt does not override equality.
            pConnections = New Dictionary(Of myArrayPnt, Integer)
        End Sub
        Friend Property Pnt As Point3d
            Set(value As Point3d)
                pPnt = value
            End Set
            Get
                Return pPnt
            End Get
        End Property
        Friend Property Pnt00 As Point3d
            Set(ByVal value As Point3d)
                pPnt00 = value
            End Set
            Get
                Return pPnt00
            End Get
        End Property
        Friend Property ArrayX As Integer
            Set(value As Integer)
                pArrayX = value
            End Set
            Get
                Return pArrayX
            End Get
        End Property
        Friend Property ArrayY As Integer
            Set(value As Integer)
                pArrayY = value
            End Set
            Get
                Return pArrayY
            End Get
        End Property
        Friend Property IsInside As Boolean
            Set(value As Boolean)
                pIsInside = value
            End Set
            Get
                Return pIsInside
            End Get
        End Property
        Friend Property Angle As Double
            Set(value As Double)
                pAngle = value
            End Set
            Get
                Return pAngle
            End Get
        End Property

        Friend Property RefPntList As String
            Set(value As String)
                pRefPntList = value
            End Set
            Get
                Return pRefPntList
            End Get
        End Property
        ''' <summary>
        ''' Black until getColor has stored a value. After that it is the last stored colour,
        ''' converted by its red, green and blue parts, so it reflects the most recent getColor call
        ''' rather than the current Z.
        ''' </summary>
        Friend ReadOnly Property Color As System.Drawing.Color
            Get
                Dim retColor = System.Drawing.Color.Black
                If pColorCachedValue IsNot Nothing Then retColor = System.Drawing.Color.FromArgb(pColorCachedValue.Red, pColorCachedValue.Green, pColorCachedValue.Blue)
                Return retColor
            End Get
        End Property
        Friend ReadOnly Property ID As Integer
            Get
                Return pID
            End Get
        End Property
        Friend ReadOnly Property Connections As Dictionary(Of myArrayPnt, Integer)
            Get
                Return pConnections
            End Get
        End Property
        ''' <summary>
        ''' Stores the link on both nodes with the same EdgeID. An existing link on either side is
        ''' left unchanged, so a repeat call with another EdgeID does not alter it.
        ''' </summary>
        Friend Sub addConnection(ByRef Pnt As myArrayPnt, EdgeID As Integer)
            If pConnections.ContainsKey(Pnt) = False Then
                'Add Connection
                pConnections.Add(Pnt, EdgeID)
            End If
            If Pnt.Connections.ContainsKey(Me) = False Then
                Pnt.Connections.Add(Me, EdgeID)
            End If
        End Sub
        ''' <summary>
        ''' Interpolates a colour from the node's Z within ZMin..ZMax. Example: ZMin 0, ZMax 10, Z
        ''' 5, ColMin red 200, ColMax red 0 give deltaR 200, ratio 0.5 and red 0 + 0.5 × 200 = 100;
        ''' Z 0 gives ColMax and Z 10 gives ColMin. A Z outside the range, such as 15, gives red
        ''' 300, so Convert.ToByte throws and the catch returns black with a message.
        ''' </summary>
        Friend Function getColor(ByVal ZMin As Double, ByVal ZMax As Double, ByVal ColMin As System.Drawing.Color, ByVal ColMax As System.Drawing.Color) As teigha.Colors.Color
            Dim retColor As New teigha.Colors.Color
            ' The cached color holds only for the Z, range and colors it was computed from.
            Dim tColorArgs = Tuple.Create(ZMin, ZMax, ColMin, ColMax)
            'the color of the point
            If pColorCached = False OrElse pColorCached_Z <> pPnt.Z OrElse Not tColorArgs.Equals(pColorCached_Args) Then
                ' The recompute path runs on the first call, after the node's Z has changed, or
                ' when any of the four arguments differs from the cached tuple, compared component
                ' by component.
                Try
                    Dim curColor As System.Drawing.Color = Drawing.Color.Yellow
                    Dim Z As Double = pPnt.Z
                    Dim deltaR As Double
                    Dim deltaG As Double
                    Dim deltaB As Double
                    Dim deltaZ As Double
                    Dim deltaZPrev As Double
                    Dim PrevProzZ As Double
                    Dim curProzZ As Double
                    'calculate the difference between the two colors
                    deltaR = Val(ColMin.R) - Val(ColMax.R)
                    ' Val turns each byte channel into a Double, so a difference may be negative.
                    ' Each channel below starts from ColMax and moves toward ColMin by the Z
                    ' ratio.
                    deltaG = Val(ColMin.G) - Val(ColMax.G)
                    deltaB = Val(ColMin.B) - Val(ColMax.B)
                    'difference just in the Z-value
                    deltaZ = ZMax - ZMin
                    ' calculate the "percentage" of the value Z in the range ZMax and ZMin when ZMin = 100% and ZMax = 0%
                    curProzZ = (Z - ZMin) / (ZMax - ZMin)
                    'calculate the value for each color
                    Dim r As Byte = Convert.ToByte(Math.Round(ColMax.R + (curProzZ * deltaR), 0))
                    Dim g As Byte = Convert.ToByte(Math.Round(ColMax.G + (curProzZ * deltaG), 0))
                    Dim b As Byte = Convert.ToByte(Math.Round(ColMax.B + (curProzZ * deltaB), 0))
                    'create the new whole color
                    retColor = Teigha.Colors.Color.FromRgb(r, g, b)
                    pColorCachedValue = retColor
                    pColorCached = True
                    pColorCached_Z = pPnt.Z
                    pColorCached_Args = tColorArgs
                Catch ex As Exception
                    ' On failure the stored value becomes black but pColorCached is left as it
                    ' was, so a later call with the same inputs runs the computation again.
                    retColor = Teigha.Colors.Color.FromRgb(0, 0, 0)
                    pColorCachedValue = retColor
                    If LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
                        TORTERIOMessaging.MessageAdd2("Farbe konnte nicht zugewiesen werden, Wert: " & pPnt.Z.ToString)
                    Else
                        TORTERIOMessaging.MessageAdd2("Color could not be assigned, value: " & pPnt.Z.ToString)
                    End If
                End Try
            Else
                ' A cache hit, meaning the same Z and the same four arguments, returns the stored
                ' colour without recomputing.
                retColor = pColorCachedValue
            End If
            Return retColor
        End Function
    End Class
    ''' <summary>
    ''' Does no setup and returns True whenever it is called.
    ''' </summary>
    Public Overrides Function initAssembly(ByVal Path As String) As Boolean
        Dim Result As Boolean = False
        Try
            Result = True
        Catch ex As Exception
        End Try
        Return Result
    End Function
    ''' <summary>
    ''' Entry point for the item. It runs createGrid and turns any exception that escapes it into a
    ''' logged message and a False result.
    ''' </summary>
    Public Overrides Function executeFunction(ByVal AcadDoc As Bricscad.ApplicationServices.Document) As Boolean
        Dim Result As Boolean = True
        If Result Then
            Dim TrAct As Transaction = Nothing
            Dim tDocLock As Bricscad.ApplicationServices.DocumentLock = Nothing
            Try
                Result = createGrid(AcadDoc)
            Catch ex As Exception
                If LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
                    TORTERIOMessaging.MessageAdd2("Fehler bei Rastererstellung.", ex)
                Else
                    TORTERIOMessaging.MessageAdd2("Error during grid creation.", ex)
                End If
                Result = False
            Finally
                If TrAct IsNot Nothing Then
                    TrAct.Dispose()
                    TrAct = Nothing
                End If
                If tDocLock IsNot Nothing Then tDocLock.Dispose()
            End Try
        Else
            If LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
                TORTERIOMessaging.MessageAdd2("Modul nicht aktiviert (" & TORTERIORegAppName & "/" & Assembly.GetExecutingAssembly.GetName.Name & ").")
            Else
                TORTERIOMessaging.MessageAdd2("Module not activated (" & TORTERIORegAppName & "/" & Assembly.GetExecutingAssembly.GetName.Name & ").")
            End If
            Result = False
        End If
        Return Result
    End Function
    ''' <summary>
    ''' Runs the whole interaction in one transaction under a document lock. The transaction is
    ''' committed only when a grid with at least one inside node was built. Otherwise it is disposed
    ''' uncommitted, which aborts it, so a border or angle line drawn from picked points is
    ''' discarded as well.
    ''' </summary>
    Public Function createGrid(ByRef AcadDoc As Bricscad.ApplicationServices.Document) As Boolean
        Dim AcadDB As Database = AcadDoc.Database()
        Dim Editor As Bricscad.EditorInput.Editor = AcadDoc.Editor
        Dim tDocLock As Bricscad.ApplicationServices.DocumentLock = Nothing
        Dim TrAct As Transaction = Nothing
        Dim Result As Boolean = True
        If Result Then
            Try
                ' The lock is taken before the transaction and released after it in the Finally
                ' block, so all database work happens while it is held.
                tDocLock = AcadDoc.LockDocument
                TrAct = AcadDoc.Database.TransactionManager.StartTransaction
                'my space is the block model space in the current document
                Dim mySpace As BlockTableRecord = getModelSpace(TrAct, AcadDB, OpenMode.ForWrite)
                'Standard polygon for border 
                Dim TestBoundePoly As Curve = Nothing
                If Result Then
                    'Get the border
                    TestBoundePoly = getBorderPoly(TrAct, mySpace, Editor)
                    ' A Nothing border means nothing usable was on the layer and the user
                    ' cancelled drawing one; every later step is then skipped.
                    If TestBoundePoly Is Nothing Then
                        Result = False
                    End If
                End If
                Dim AngleStart As Double = 0.0#
                'Get the direction Angle 
                If Result Then
                    AngleStart = getAngle(TrAct, Editor, False)
                    ' getAngle signals failure with Double.MaxValue, so any real angle passes this
                    ' test.
                    Result = AngleStart < Double.MaxValue
                End If
                If Result Then
                    Dim angle As Double = 0.0#
                    Dim angle2 As Double = 0.0#
                    ' angle and angle2 are the two grid directions, AngleStart and AngleStart plus
                    ' a right angle; the quadrant decides which is which. Example: AngleStart 0.3
                    ' rad is in neither tested range, so angle2 is 0.3 and angle about 1.87.
                    ' AngleStart 2.0 lies between π/2 and π, so angle is 2.0 and angle2 about
                    ' 3.57.
                    If AngleStart > (3 / 2) * Math.PI OrElse (AngleStart <= Math.PI AndAlso AngleStart > Math.PI / 2) Then
                        angle = AngleStart
                        angle2 = AngleStart + Math.PI / 2
                    Else
                        angle2 = AngleStart
                        angle = AngleStart + Math.PI / 2
                    End If
                    'Translate Curve to "origin" based on the start angle
                    Dim matrixOrg As Matrix3d = Matrix3d.Rotation(-AngleStart, Vector3d.ZAxis, Point3d.Origin)
                    ' Works on a transformed copy, so the border entity in the drawing keeps its
                    ' position.
                    Dim CenteredPoly As Curve = TestBoundePoly.GetTransformedCopy(matrixOrg)
                    'get the extens from the border
                    Dim extents As Extents3d = CenteredPoly.GeometricExtents
                    'Move to ModelSpace Origin
                    Dim Translationmatrix As Matrix3d = Matrix3d.Displacement(extents.MinPoint.GetVectorTo(Point3d.Origin))
                    CenteredPoly.TransformBy(Translationmatrix)
                    ' Extents are read again because the translation moved them; after this,
                    ' MinPoint is the origin.
                    extents = CenteredPoly.GeometricExtents
                    Dim maxPoint As Point3d = extents.MaxPoint
                    Dim minPoint As Point3d = extents.MinPoint
                    'Gridsize
                    Dim PntDist As Double = pGridSize
                    'the extent polygon is needed for further checks
                    Dim OutP As New Polyline(4)
                    OutP.AddVertexAt(0, New Point2d(extents.MinPoint.X, extents.MinPoint.Y), 0, 0, 0)
                    OutP.AddVertexAt(1, New Point2d(extents.MinPoint.X, extents.MaxPoint.Y), 0, 0, 0)
                    OutP.AddVertexAt(2, New Point2d(extents.MaxPoint.X, extents.MaxPoint.Y), 0, 0, 0)
                    OutP.AddVertexAt(3, New Point2d(extents.MaxPoint.X, extents.MinPoint.Y), 0, 0, 0)
                    ' Closing it makes the four corners a rectangle around the extents, passed on
                    ' as ExtPoly.
                    OutP.Closed = True
                    Dim doDrawOnEndDeb As Boolean = False
                    Dim doAbort As Boolean = False
                    'create to direction-vecors based on the border an the startangle
                    Dim CalcPoint00 As Point3d = Point3d.Origin
                    Dim VectorMinGrid As Vector3d = CalcPoint00.GetVectorTo(getPolarPoint(CalcPoint00, PntDist, angle2))
                    Dim vectorMajGrid As Vector3d = CalcPoint00.GetVectorTo(getPolarPoint(CalcPoint00, PntDist, angle))
                    'Get all "candiate pnts
                    Dim myArr(,) As myArrayPnt = getGridPnts(TrAct, mySpace, extents, OutP, CenteredPoly, AngleStart, matrixOrg, Translationmatrix, PntDist)
                    ' Length counts every cell of the array. That includes points outside the
                    ' border and the last row and column, which getGridPnts leaves as Nothing.
                    ' getGridPnts returns Nothing when no node lies inside the border.
                    If myArr IsNot Nothing AndAlso myArr.Length > 0 Then
                        ' Only a grid with at least one node inside the border reaches this point.
                        ' It is stored together with the document through cSharedData.setArr;
                        ' nothing is drawn for it.
                        cSharedData.setArr(AcadDoc, myArr)
                        If LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
                            ' The German count goes through AcSendMessage and the English one
                            ' through MessageAdd2, so the two languages report on different
                            ' channels.
                            AcSendMessage(myArr.Length.ToString & " Rasterpunkte ermittelt.", True, False, True)
                        Else
                            TORTERIOMessaging.MessageAdd2(myArr.Length.ToString & " Rasterpoints evaluated.")
                        End If
                    Else
                        If LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
                            TORTERIOMessaging.MessageAdd2("Rasterpunkte konnten nicht ermittelt werden.")
                        Else
                            TORTERIOMessaging.MessageAdd2("Rasterpoints could not be evaluated.")
                        End If
                        Result = False
                    End If
                Else
                    Result = False
                End If
                If Result Then
                    ' Commit is the only step that keeps entities created during the prompts.
                    ' Every failure path above leaves Result False and skips it.
                    TrAct.Commit()
                End If
            Catch ex As Exception
                If LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
                    TORTERIOMessaging.MessageAdd2("Funktion fehlgeschlagen", ex)
                Else
                    TORTERIOMessaging.MessageAdd2("Error running function", ex)
                End If
                Result = False
            Finally
                ' The transaction is disposed before the lock, so no database work is still open
                ' when the lock is released.
                If TrAct IsNot Nothing Then
                    TrAct.Dispose()
                    TrAct = Nothing
                End If
                If tDocLock IsNot Nothing Then
                    tDocLock.Dispose()
                    tDocLock = Nothing
                End If
            End Try
        End If
        Return Result
    End Function

    ''' <summary>
    ''' Uses the border layer's content when that layer holds exactly one object and it is a closed
    ''' polyline without arc segments. In any other case the user draws a border point by point. A
    ''' drawn border goes on the border layer and is added to Space in the caller's transaction.
    ''' Nothing is returned only when the user cancels at the first point.
    ''' </summary>
    Private Function getBorderPoly(ByRef TrAct As Transaction, ByRef Space As BlockTableRecord, Editor As Editor) As Curve
        Dim returnCurve As Curve = Nothing
        Dim captText As String = ""
        If LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
            captText = "Raster Grenzlinie wählen"
        Else
            captText = "Select grid border line"
        End If
        Dim SuccessObjSel As Boolean = False
        Dim CurveCollSel As ObjectIdCollection = selectMultipleCurves(TrAct, Editor.Document, captText, pBorderLayer, True, OpenMode.ForRead, True, False, False, False)
        If CurveCollSel IsNot Nothing AndAlso CurveCollSel.Count = 1 Then
            Dim CurveId As ObjectId = CurveCollSel.Item(0)
            If CurveId.IsValid = True AndAlso CurveId.IsErased = False Then
                Dim TestPoly As Polyline = TryCast(TrAct.GetObject(CurveId, OpenMode.ForRead), Polyline)
                If TestPoly IsNot Nothing Then
                    'check if curve is closed
                    If TestPoly.Closed = True Then
                        'check if curve contains arcs
                        Dim curveContainsArcs As Boolean = False
                        ' A nonzero bulge at any vertex marks an arc segment. On a closed polyline
                        ' the bulge at the last vertex belongs to the closing segment, so checking
                        ' every vertex covers every segment.
                        For iCurve = 0 To TestPoly.NumberOfVertices - 1
                            If TestPoly.GetBulgeAt(iCurve) <> 0.0# Then
                                'curve contains arcs
                                curveContainsArcs = True
                                Exit For
                            End If
                        Next
                        If Not curveContainsArcs Then
                            returnCurve = TestPoly
                            SuccessObjSel = True
                        Else
                            If LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
                                TORTERIOMessaging.MessageAdd2("Angegebene Grenzlinie enthält Bögen (aktuell nicht unterstützt).")
                            Else
                                TORTERIOMessaging.MessageAdd2("Selected border contains arcs (currently not supported).")
                            End If
                        End If
                    Else
                        If LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
                            TORTERIOMessaging.MessageAdd2("Angegebene Grenzlinie ist nicht geschlossen.")
                        Else
                            TORTERIOMessaging.MessageAdd2("Selected border is not closed.")
                        End If
                    End If
                Else
                    If LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
                        TORTERIOMessaging.MessageAdd2("Grenzlinie nicht gefunden.")
                    Else
                        TORTERIOMessaging.MessageAdd2("Border not found.")
                    End If
                End If
            Else
                If LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
                    TORTERIOMessaging.MessageAdd2("Angegebene Grenzlinie existiert nicht.")
                Else
                    TORTERIOMessaging.MessageAdd2("Selected border does not exist.")
                End If
            End If
        Else
            ' Reached for zero objects and for several objects alike. Every failing branch, here
            ' and above, falls through to manual drawing below.
            If LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
                AcSendMessage("Angegebener Layer entählt keine oder mehrere Objekte.", True, False, True)
            Else
                AcSendMessage("Selected layer contains none or multiple objects.", True, False, True)
            End If
        End If
        If Not SuccessObjSel Then
            'no object was found - try  to "generate" a closed object
            Dim BorderStartPointText As String = ""
            Dim BorderNextPointText As String = ""
            If LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
                BorderStartPointText = "Erster Punkt für Grenzlinie: "
                BorderNextPointText = "Nächster Punkt für Grenzlinie: "
            Else
                BorderStartPointText = "Select First Point for border: "
                BorderNextPointText = "Select Next Point for border"
            End If
            ' createLayer supplies the ObjectId of pBorderLayer, which the drawn polyline is put
            ' on.
            Dim BorderLayerId As ObjectId = CBoxToolsCAD.createLayer(TrAct, Space.Database, pBorderLayer, False)
            Dim CurPoly As New Polyline
            Dim StartPnt As PromptPointResult = Editor.GetPoint(BorderStartPointText)
            If StartPnt.Status = PromptStatus.OK Then
                Dim NextPntOpt As New PromptPointOptions(BorderNextPointText)
                NextPntOpt.BasePoint = StartPnt.Value
                NextPntOpt.UseBasePoint = True
                ' Any non-OK status ends the loop, Enter and Esc alike. The border is kept
                ' with however many points were picked, even if the first pick was the only
                ' one. The loop adds each pick once, the first one included.
                Do While StartPnt.Status = PromptStatus.OK
                    ' Convert2d with a default Plane projects each pick onto the world XY plane
                    ' and drops its Z.
                    CurPoly.AddVertexAt(CurPoly.NumberOfVertices, StartPnt.Value.Convert2d(New Plane()), 0.0#, 0.0#, 0.0#)
                    NextPntOpt.BasePoint = StartPnt.Value
                    StartPnt = Editor.GetPoint(NextPntOpt)
                Loop
                ' Closing the drawn polyline makes it a closed outline, like the borders accepted
                ' from the layer.
                If CurPoly.Closed = False Then
                    CurPoly.Closed = True
                End If
                CurPoly.LayerId = BorderLayerId
                Space.AppendEntity(CurPoly)
                TrAct.AddNewlyCreatedDBObject(CurPoly, True)
                returnCurve = CurPoly
                SuccessObjSel = True
            End If
        End If
        If SuccessObjSel = False Then
            'no object was found
            If LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
                TORTERIOMessaging.MessageAdd2("Kein Grenze angegeben")
            Else
                TORTERIOMessaging.MessageAdd2("No border defined.")
            End If
            returnCurve = Nothing
        End If
        Return returnCurve
    End Function
    ''' <summary>
    ''' Returns the grid direction in radians, measured in the XY plane. It comes from the single
    ''' curve on the angle layer, as its tangent at the start point, or else from two picked points,
    ''' in which case the line is kept on the angle layer. Double.MaxValue is the failure value that
    ''' createGrid tests for.
    ''' </summary>
    Private Function getAngle(ByRef TrAct As Transaction, ByRef Editor As Editor, Debug As Boolean) As Double
        Dim returnVal As Double = 0.0#
        Dim captText As String = ""
        If LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
            captText = "Linie für Rasterwinkel wählen"
        Else
            captText = "Select grid angle line"
        End If
        Dim SuccessObjSel As Boolean = False
        Dim CurveCollSel As ObjectIdCollection = selectMultipleCurves(TrAct, Editor.Document, captText, pAngleLayer, True, OpenMode.ForRead, False, False, False, False)
        If CurveCollSel IsNot Nothing AndAlso CurveCollSel.Count = 1 Then
            Dim CurveId As ObjectId = CurveCollSel.Item(0)
            If CurveId.IsValid = True AndAlso CurveId.IsErased = False Then
                Dim TestCurve As Curve = TryCast(TrAct.GetObject(CurveId, OpenMode.ForRead), Curve)
                If TestCurve IsNot Nothing Then
                    ' The first derivative at the start point is the start tangent. AngleOnPlane
                    ' with a default Plane measures it in the world XY plane, so a curve that
                    ' bends further on does not change the result.
                    returnVal = TestCurve.GetFirstDerivative(TestCurve.StartPoint).AngleOnPlane(New Plane)
                    SuccessObjSel = True
                End If
            End If
        End If
        If SuccessObjSel = False Then
            'no object was found
            Dim AngleFirstText As String = ""
            Dim AngleSecondText As String = ""
            If LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
                AngleFirstText = "Erster Punkt für Rasterwinkel: "
                AngleSecondText = "Zweiter Punkt für Rasterwinkel: "
            Else
                AngleFirstText = "Select First Point for Angle: "
                AngleSecondText = "Select Second Point for Angle"
            End If
            Dim AngleLayerId As ObjectId = CBoxToolsCAD.createLayer(TrAct, Editor.Document.Database, pAngleLayer, False)
            Dim AngleLine As New Line
            Dim FirstPnt As PromptPointResult = Editor.GetPoint(AngleFirstText)
            If FirstPnt.Status = PromptStatus.OK Then
                AngleLine.StartPoint = FirstPnt.Value
                Dim SecondPntOpt As New PromptPointOptions(AngleSecondText)
                SecondPntOpt.BasePoint = FirstPnt.Value
                SecondPntOpt.UseBasePoint = True
                FirstPnt = Editor.GetPoint(SecondPntOpt)
                If FirstPnt.Status = PromptStatus.OK Then
                    AngleLine.EndPoint = FirstPnt.Value
                    ' Line.Angle is the direction from the first pick to the second in the XY
                    ' plane.
                    returnVal = AngleLine.Angle
                    AngleLine.LayerId = AngleLayerId
                    SuccessObjSel = True
                    ' The angle line is always added to model space here, while the border goes
                    ' into whatever space the caller passed.
                    Dim myMS As BlockTableRecord = getModelSpace(TrAct, Editor.Document.Database, OpenMode.ForWrite)
                    myMS.AppendEntity(AngleLine)
                    TrAct.AddNewlyCreatedDBObject(AngleLine, True)
                Else
                    SuccessObjSel = False
                End If
            Else
                SuccessObjSel = False
            End If
        End If
        If SuccessObjSel = False Then
            If LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
                TORTERIOMessaging.MessageAdd2("Kein Rasterwinkel angegeben")
            Else
                TORTERIOMessaging.MessageAdd2("No angle for raster defined.")
            End If
            returnVal = Double.MaxValue
        End If
        Return returnVal
    End Function
    ''' <summary>
    ''' Builds nodes in the aligned frame, where the rotated border's extents start at the origin.
    ''' Each node is mapped back to drawing coordinates with the inverses of DisplMatrix and
    ''' RotMatrix. Returns Nothing when no node lies inside OuterCurve00.
    ''' </summary>
    Private Function getGridPnts(ByRef TrAct As Transaction,
                                    ByRef Space As BlockTableRecord,
                                    Extents As Extents3d,
                                    ByRef ExtPoly As Polyline,
                                    ByRef OuterCurve00 As Curve,
                                    Angle As Double,
                                    ByVal RotMatrix As Matrix3d,
                                    ByVal DisplMatrix As Matrix3d,
                                    PntDist As Double) As myArrayPnt(,)
        Dim myArr(,) As myArrayPnt = Nothing
        ' Rounds the width to whole spacings and adds one for the first node. Example: width 10.4
        ' with spacing 1 gives Round(10.4) = 10, so 11 columns; height 5.6 gives 6 spacings, so 7
        ' rows. Math.Round rounds halves to even, and the last node may fall up to half a spacing
        ' inside or outside the extents.
        Dim NumPnts As Integer = CInt(Math.Round((Extents.MaxPoint.X - Extents.MinPoint.X) / PntDist, 0)) + 1
        Dim NumPntsPerColumn As Integer = CInt(Math.Round((Extents.MaxPoint.Y - Extents.MinPoint.Y) / PntDist, 0)) + 1
        ' ReDim takes upper indexes, so the array is one cell larger than the node count in each
        ' dimension.
        ReDim myArr(NumPnts, NumPntsPerColumn)
        'calculate the middle of the rectangle
        Dim TestPnt As New Point3d((Extents.MinPoint.X + Extents.MaxPoint.X) / 2,
                                    (Extents.MinPoint.Y + Extents.MaxPoint.Y) / 2, 0)
        ' The border's vertices are copied once and only read by every isInsidePoly call,
        ' including the parallel ones.
        Dim OuterCurve00Poly As Polyline = TryCast(OuterCurve00, Polyline)
        Dim vertexCol As New Point3dCollection
        For iPnt = 0 To OuterCurve00Poly.NumberOfVertices - 1
            'add all points of the closed outer polyline to the collection
            vertexCol.Add(OuterCurve00Poly.GetPoint3dAt(iPnt))
        Next
        ' After createGrid's translation this is the origin of the aligned frame.
        Dim CalcPoint00 As Point3d = Extents.MinPoint
        '----------------------------------------------
        If pMultithread Then
            Dim po As New ParallelOptions
            ' Leaves ExcludedCores processors free but allows at least one task. With 8 processors
            ' and 2 excluded, 6 tasks run; with 2 and 2, only one does.
            po.MaxDegreeOfParallelism = Math.Max(1, Environment.ProcessorCount - pExcludedCores)
            ' Rows run one after another, and only the columns within a row run in parallel. Each
            ' task writes its own cell, so no two tasks share one.
            For y = 0 To NumPntsPerColumn - 1
                Parallel.For(0, NumPnts, po, Sub(tXPos As Integer)
                                                 'get curposition on grid "array" 0-based
                                                 Dim curVect As New Vector3d(tXPos * PntDist, y * PntDist, 0.0#)
                                                 'offset point 
                                                 Dim TestPnt2D As Point3d = CalcPoint00.TransformBy(Matrix3d.Displacement(curVect))
                                                 'Unrotate and unmove
                                                 Dim TestPnt2D00 As Point3d = TestPnt2D.TransformBy(DisplMatrix.Inverse)
                                                 TestPnt2D00 = TestPnt2D00.TransformBy(RotMatrix.Inverse)
                                                 ' The inside test uses the aligned-frame point
                                                 ' because vertexCol comes from the rotated and
                                                 ' shifted border.
                                                 Dim isInside = isInsidePoly(vertexCol, TestPnt2D)
                                                 ' By the constructor's parameter order, Pnt receives
                                                 ' the drawing-coordinate point and Pnt00 the
                                                 ' aligned-frame point.
                                                 Dim myAPnt As New myArrayPnt(TestPnt2D00, TestPnt2D, Angle, isInside, tXPos, y)
                                                 myArr.SetValue(myAPnt, tXPos, y)
                                                 '-------------------------------------------
                                             End Sub)
            Next
        Else
            For y = 0 To NumPntsPerColumn - 1
                For tXPos = 0 To NumPnts - 1
                    'get curposition on grid "array" 0-based
                    Dim curVect As New Vector3d(tXPos * PntDist, y * PntDist, 0.0#)
                    'offset point 
                    Dim TestPnt2D As Point3d = CalcPoint00.TransformBy(Matrix3d.Displacement(curVect))
                    'Unrotate and unmove
                    Dim TestPnt2D00 As Point3d = TestPnt2D.TransformBy(DisplMatrix.Inverse)
                    TestPnt2D00 = TestPnt2D00.TransformBy(RotMatrix.Inverse)
                    Dim isInside = isInsidePoly(vertexCol, TestPnt2D)
                    Dim myAPnt As New myArrayPnt(TestPnt2D00, TestPnt2D, Angle, isInside, tXPos, y)
                    myArr.SetValue(myAPnt, tXPos, y)
                Next
            Next
        End If
        Dim NumPntsInSide As Integer = 0
        ' For Each over a two-dimensional array visits every cell, so the unset last row and
        ' column appear as Nothing and are skipped.
        For Each pA As myArrayPnt In myArr
            If pA IsNot Nothing Then
                If pA.IsInside = True Then
                    NumPntsInSide += 1
                End If
            End If
        Next
        ' A grid with no node inside the border is no grid.
        If NumPntsInSide = 0 Then myArr = Nothing
        Return myArr
    End Function
    ''' <summary>
    ''' Winding test: adds up the turn of the direction from Pnt to each vertex in order, then back
    ''' to the first, and divides by a full circle. Pnt counts as inside only when that ratio is
    ''' within 0.0001 of 1 or of −1, so both vertex orders work. A ratio near 0, or a double winding
    ''' near 2, counts as outside. Item 0 is read unconditionally, so at least one vertex is
    ''' required.
    ''' </summary>
    Private Function isInsidePoly(ByRef CurvePnts As Point3dCollection, ByRef Pnt As Point3d) As Boolean
        Dim retVal As Boolean = False
        'calculate the difference in angle between any given "Point representative" of a line portion and the angle before during the full circle
        Dim dVal As Double = 0.0#
        Dim CurAngle As Double = TORTERIOAcTools.getAngle(Pnt, CurvePnts.Item(0))
        Dim NewAngle As Double = 0.0#
        For iPoly = 1 To CurvePnts.Count - 1
            NewAngle = TORTERIOAcTools.getAngle(Pnt, CurvePnts.Item(iPoly))
            dVal += TORTERIOAcTools.getAngleDiff(NewAngle, CurAngle)
            CurAngle = NewAngle
        Next
        'add the difference between the first portion and the last portion as well
        NewAngle = TORTERIOAcTools.getAngle(Pnt, CurvePnts.Item(0))
        dVal += TORTERIOAcTools.getAngleDiff(NewAngle, CurAngle)
        'get a ratio out of the diff in degree and a full circle ("/ 2 pi")
        dVal = dVal / (2 * Math.PI)
        If Math.Abs(Math.Abs(dVal) - 1) < 0.0001 Then
            retVal = True
        Else
            retVal = False
        End If
        Return retVal
    End Function
    ''' <summary>
    ''' Adds Ent to Space on the layer that createLayer returns for tPntDebugLayerName, inside the
    ''' caller's transaction, so Ent persists only if that transaction is committed.
    ''' </summary>
    Private Sub createTestEnt(ByRef TrAct As Transaction, ByRef Space As BlockTableRecord, ByRef Ent As Entity)
        Dim TestLayer As ObjectId = CBoxToolsCAD.createLayer(TrAct, Space.Database, tPntDebugLayerName, False)
        Ent.LayerId = TestLayer
        Space.AppendEntity(Ent)
        TrAct.AddNewlyCreatedDBObject(Ent, True)
    End Sub
#Region "Properties"
    '########################################
    'properties of the object
    Private pBorderLayer As String = "CBoxRasterBorder"
    ''' <summary>
    ''' This layer is searched for the single border polyline and also receives a border drawn from
    ''' picks. The attributes set how the setting appears in a property grid.
    ''' </summary>
    <Browsable(True)>
    <DisplayName("Border Layer")>
    <Description("Layer the border is on " & vbNewLine & "Layer auf dem die Grenzlinie liegt")>
    <Category("Function-Details")>
    Public Property BorderLayer() As String
        Get
            Return pBorderLayer
        End Get
        Set(ByVal value As String)
            pBorderLayer = value
        End Set
    End Property
    Private pAngleLayer As String = "CBoxRasterAngle"
    ''' <summary>
    ''' This layer is searched for the single angle-defining curve and also receives a line drawn
    ''' from two picks.
    ''' </summary>
    <Browsable(True)>
    <DisplayName("Angle Layer")>
    <Description("Layer the angle-defining line is on" & vbNewLine & "Layer auf dem die Winkel bestimmende Linie liegt")>
    <Category("Function-Details")>
    Public Property AngleLayer() As String
        Get
            Return pAngleLayer
        End Get
        Set(ByVal value As String)
            pAngleLayer = value
        End Set
    End Property

    ''' <summary>
    ''' Spacing between nodes in drawing units. It is also the divisor of the node counts in
    ''' getGridPnts, and the setter keeps it above zero.
    ''' </summary>
    Private pGridSize As Double = 1.0#
    <Browsable(True)>
    <DisplayName("Grid Size")>
    <Description("Distance between grid lines." & vbNewLine & "Abstand zwischen Rasterlinien.")>
    <Category("Function-Details")>
    Public Property GridSize() As Double
        Get
            Return pGridSize
        End Get
        Set(ByVal value As Double)
            ' Zero or negative input shows a message box and keeps the previous value, so the
            ' division in getGridPnts never receives zero.
            If value > 0.0# Then
                pGridSize = value
            Else
                If LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
                    MsgBox("Wert muss >0 sein")
                Else
                    MsgBox("Value must be >0")
                End If
            End If
        End Set
    End Property
    ''' <summary>
    ''' Selects the Parallel.For path in getGridPnts. The nodes come out the same either way; only
    ''' their ID order differs.
    ''' </summary>
    Private pMultithread As Boolean = False
    <Browsable(True)>
    <DisplayName("Use Multithreading")>
    <Description("Uses multithreading to calculate the Z-coordinate for each position on the grid if set to true" & vbNewLine & "Verwendet Multithreading um die Z-Koordinate für jede Position am Raster zu berechnen.")>
    <Category("Function-Details")>
    Public Property Multithread() As Boolean
        Get
            Return pMultithread
        End Get
        Set(ByVal value As Boolean)
            pMultithread = value
        End Set
    End Property
    ''' <summary>
    ''' Subtracted from the processor count to cap the number of parallel tasks. A value above the
    ''' count still leaves one task.
    ''' </summary>
    Private pExcludedCores As Integer = 2
    <Browsable(True)>
    <DisplayName("Excluded Cores")>
    <Description("Number of cores to not use" & vbNewLine & "Anzahl an Kernen die nicht verwendet werden sollen")>
    <Category("Function-Details")>
    Public Property ExcludedCores() As Integer
        Get
            Return pExcludedCores
        End Get
        Set(ByVal value As Integer)
            ' Negative input shows a message box and keeps the previous value.
            If value >= 0 Then
                pExcludedCores = value
            Else
                If LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
                    MsgBox("Wert muss >=0 sein")
                Else
                    MsgBox("Value must be >=0")
                End If
            End If
        End Set
    End Property
#End Region
End Class
