' Turns 2D foundation drawings in a Bricscad document into new 3D polylines whose vertex heights
' come from height texts, and leaves the source curves as they are. executeFunction hands the
' document to Basement2Dto3D, which locks it, opens one transaction and branches on pManual and
' pSelectMode. Interactive mode 0 lifts picked polyline segments to the heights of picked texts.
' Interactive mode 1 builds a closed rectangle from a picked diagonal and a two-height text. The
' automatic branch pairs arrow blocks with their nearest texts and lifts the segments those arrows
' sit on. All text parsing goes through getSingleValueFromText and getMultValueFromText, which
' read the TextStart and TextSep options, and the p-prefixed fields carry these options from the
' property grid into every run.
Imports Bricscad.Runtime
Imports Bricscad.ApplicationServices
Imports Teigha.Runtime
Imports Bricscad.EditorInput
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcTools
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcConn
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports System.ComponentModel
Imports TORTERIO.CBoxToolsCAD
Imports TORTERIO.CBoxToolsCAD.CBoxConstants

''' <summary>
''' The overriding members describe the function to its host through CBoxBase (names, tooltip,
''' group, company filter, dates, registration), and executeFunction is the entry point that starts
''' each run.
''' </summary>
<Serializable()> Public Class AcScriptObjects_PrireTia_Basement2Dto3D
    Inherits CBoxBase

#Region "Parameter/Optionen"
    Private Const tDebug As Boolean = False
    ''' <summary>
    ''' pManual True, the default, selects the interactive branch of Basement2Dto3D, where the user
    ''' picks curves and texts; False runs the automatic, layer-based branch.
    ''' </summary>
    Private pManual As Boolean = True, pDiagonalAngleToggle As Boolean = True
    ''' <summary>
    ''' Marker that must appear in a height text; parsing takes what follows its last occurrence and
    ''' compares case-insensitively, so "fuk=2" matches too.
    ''' </summary>
    Private pTextStart As String = "FUK="
    ''' <summary>
    ''' Separator between the two heights of a diagonal text in interactive mode 1, matched
    ''' case-insensitively, as in "FUK= 1,0 bis 1,5".
    ''' </summary>
    Private pTextSep As String = "bis"
    ''' <summary>
    ''' pSelectMode picks the branch in Basement2Dto3D (0 or 1). The text, polyline and arrow layer
    ''' names and the arrow block name act as selection filters in the automatic branch.
    ''' </summary>
    Private pSelectMode As Integer = 0, pTextLayer As String = "TextLayer", pDiagLayer As String = "DiagLayer", pPolyLayer As String = "LineLayer", pArrowLayer As String = "ArrowLayer", pArrowBlockName As String = "*"
#End Region

#Region "Selbstbeschreibung"
    ''' <summary>
    ''' gibt den Namen der Funktion (R-Klick im CBox-Popup Fenster) an
    ''' </summary>
    ''' <returns>Funktionsname</returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property AcScriptItemName As String
        Get
            ' Every language code beginning with "DE", in any case, gets the German text and all
            ' other codes fall back to English; the same test recurs throughout the class.
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Fundament 2D zu 3D"
            Else
                Return "Basement 2D to 3D"
            End If
        End Get
    End Property

    ''' <summary>
    ''' gibt die Beschreibung der Funktion als Tooltip (R-Klick im CBox-Popup Fenster, über dem Funktionsname) an
    ''' </summary>
    ''' <returns>Hinweis zur Funktion</returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property AcScriptItemDescription As String
        Get
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                ' The tooltip is the group name, a line break, then the display name.
                Return AcScriptItemGroupName & ": " & vbNewLine & "Fundament 2D zu 3D"
            Else
                Return AcScriptItemGroupName & ": " & vbNewLine & "Basement 2D to 3D"
            End If
        End Get
    End Property

    ''' <summary>
    ''' zur Strukturierung der CBox-Funktionen beim R-Klick im CBox-Popup Fenster
    ''' </summary>
    ''' <returns>Gruppenname</returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property AcScriptItemGroupName As String
        Get
            ' The group name is looked up by the numeric language code, so the heading follows the
            ' host language like the other texts.
            Return CBoxConstants.CBoxGroupName_CADDIV(CBoxBase.LanguageCodeAsInt)
        End Get
    End Property

    ''' <summary>
    ''' Funktion aktiviert (true) bzw. inaktiv (false) schalten
    ''' </summary>
    ''' <returns>Status aktiv</returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property AcScriptItemEnabled As Boolean
        Get
            Return True
        End Get
    End Property

    ''' <summary>
    ''' Anzeigetext für Menu in der CBox-Befehlszeile 
    ''' </summary>
    ''' <returns>Anzeigetext Funktionsname</returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property AcScriptItemName_DISPLAY As String
        Get
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Fundament 2D zu 3D"
            Else
                Return "Basement 2D to 3D"
            End If
        End Get
    End Property

    ''' <summary>
    ''' Beschreibung der Funktion für die Hilfeanzeige über die CBox-Standardfunktion
    ''' </summary>
    ''' <returns>Beschreibungstext</returns>
    ''' <remarks></remarks>
    Public Overrides Function AcScriptItemDescriptionsLong() As String
        Dim myDescript As String = ""
        If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
            myDescript = "Erstellt aus Polylinien und Textelementen neue Polylinien mit Z-Werten laut den Textelementen"
        Else
            myDescript = "Creates new polylines from polylines and text elements with Z-values according to the text elements"
        End If
        Return myDescript
    End Function

    ''' <summary>
    ''' Begrenzungen für die Anzeige der Funktion in gewissen Firmenumgebungen
    ''' </summary>
    ''' <returns>Name der Firmen, für die die Funktion anzuzeigen ist (Wildcards möglich laut Wildcard-Suchmuster *,?,#)</returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property ModuleLimitedToCompanies As String
        Get
            Return "TORTERIO_*,TELDARIA"
        End Get
    End Property

    ''' <summary>
    ''' EInführungsdatum, kann zur Historie der Programmentwicklung entnommen werden
    ''' </summary>
    ''' <returns>Einführungsdatum in der Form 1.Dezember 2021 schreiben -> 2021-12-01</returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property DateFunctionIntroduction As String
        Get
            Return "2022-03-01"
        End Get
    End Property

    ''' <summary>
    ''' Letztes Änderungsdatum der Funktion, kann zur Historie der Programmentwicklung entnommen werden
    ''' </summary>
    ''' <returns>letztes Änderungsdatum in der Form 1.Dezember 2021 schreiben -> 2021-12-01</returns>
    ''' <remarks></remarks>
    Public Overrides ReadOnly Property DateFunctionLastUpdate As String
        Get
            Return "2022-03-01"
        End Get
    End Property

    ''' <summary>
    ''' Registration name and ID are returned by the two overrides below; the name also appears in
    ''' the not-activated message of executeFunction.
    ''' </summary>
    Private _TORTERIORegAppName As String = "CBox_Advanced"
    Private _TORTERIORegAppID As String = "5930"

    Public Overrides ReadOnly Property TORTERIORegAppName As String
        Get
            Return _TORTERIORegAppName
        End Get
    End Property

    Public Overrides ReadOnly Property TORTERIORegAppID As String
        Get
            Return _TORTERIORegAppID
        End Get
    End Property

#End Region

    ''' <summary>
    ''' Nothing in the Try can throw, so this always returns True and the module is always loaded.
    ''' </summary>
    Public Overrides Function initAssembly(Path As String) As Boolean
        'return = false -> init fehlerhaft, Modul wird nicht geladen!
        Dim myReturn As Boolean = False
        Try
            myReturn = True
        Catch ex As Exception

        End Try
        Return myReturn
    End Function

    ''' <summary>
    ''' Erstellt aus Polylinien und Textelementen neue Polylinien mit Z-Werten laut den Textelementen
    ''' </summary>
    ''' <param name="AcadDoc">aktuelle Zeichnung</param>
    ''' <returns>Ausführung der Funktion</returns>
    ''' <remarks></remarks>
    Public Overrides Function executeFunction(AcadDoc As Bricscad.ApplicationServices.Document) As Boolean
        Dim ret As Boolean = True
        If ret = True Then
            Dim TrBriCad As Transaction = Nothing
            Dim docLock As DocumentLock = Nothing
            Try
                ' Basement2Dto3D opens and disposes its own lock and transaction and catches its
                ' own exceptions, returning False on failure; this Catch only sees errors that
                ' escape it.
                ret = Basement2Dto3D(AcadDoc)
            Catch ex As Exception
                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Rastererstellung.", ex)
                Else
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error during grid creation.", ex)
                End If
                ret = False
            Finally
                If TrBriCad IsNot Nothing Then
                    TrBriCad.Dispose()
                    TrBriCad = Nothing
                End If
                If docLock IsNot Nothing Then docLock.Dispose()
            End Try
        Else
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Modul nicht aktiviert (" & TORTERIORegAppName & "/" & System.Reflection.Assembly.GetExecutingAssembly().GetName().Name & ").")
            Else
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Module not activated (" & TORTERIORegAppName & "/" & System.Reflection.Assembly.GetExecutingAssembly().GetName().Name & ").")
            End If
            ret = False
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Runs one complete invocation: every new entity is created inside TrBriCad and reaches the
    ''' drawing only through a Commit. Returns False when a required text could not be read or an
    ''' exception occurred. In that case the transaction is disposed without commit, which discards
    ''' its changes.
    ''' </summary>
    Public Function Basement2Dto3D(ByRef AcadDoc As Document) As Boolean
        Dim OpCanc As Boolean = False
        Dim AcadDB As Database = AcadDoc.Database
        Dim AcadEd As Editor = AcadDoc.Editor
        Dim DLock As DocumentLock = Nothing
        Dim TrBriCad As Transaction = Nothing
        Dim ret As Boolean = True
        If ret Then
            Try
                ' The lock is held for the whole run, across all prompts, and released in Finally
                ' after the transaction.
                DLock = AcadDoc.LockDocument
                TrBriCad = AcadDoc.Database.TransactionManager.StartTransaction

                ' Model space is opened for write once here, and every new polyline below is
                ' appended to it.
                Dim ModelSpace As BlockTableRecord = getModelSpace(TrBriCad, AcadDB, OpenMode.ForWrite)
                If pManual Then
                    ' Interactive edge mode: the user picks a top segment and its text, then a
                    ' bottom segment and its text, and one new closed 3D polyline is built from
                    ' the picked polyline's vertices.
                    If pSelectMode = 0 Then

                        '1. obere Linie
                        Dim CrvTop As Curve = Nothing
                        ' Returns the two vertex parameters of the picked segment as keys, or an
                        ' empty dictionary on cancel, which ends this mode without a new entity.
                        Dim Top_ZMoveCol As Dictionary(Of Double, Point3d) = getSegmentIDColl(TrBriCad, AcadEd, CrvTop)
                        If Top_ZMoveCol.Count > 0 Then
                            Dim Top_TextObj As DBObject = Nothing
                            ' True makes it prompt for a text. Double.MinValue comes back when no
                            ' text was chosen or the text is blank; that clears ret, so nothing is
                            ' committed.
                            Dim Top_Z As Double = getSingleValueFromText(TrBriCad, AcadDoc, True, Top_TextObj)
                            If Top_TextObj Is Nothing OrElse Top_Z = Double.MinValue Then
                                ret = False
                            End If
                            ' A displacement along Z only, so X and Y stay: with Top_Z = 1.5 the
                            ' vertex (10, 5, 0) becomes (10, 5, 1.5).
                            Dim ZMoveMatr_Top As Matrix3d = Matrix3d.Displacement(New Vector3d(0, 0, Top_Z))
                            If ret = True Then
                                '2. untere Linie
                                Dim Btm_ZMoveCol As Dictionary(Of Double, Point3d) = getSegmentIDColl(TrBriCad, AcadEd, CrvTop)
                                If Btm_ZMoveCol.Count > 0 Then
                                    Dim Btm_TextObj As DBObject = Nothing
                                    Dim Btm_Z As Double = getSingleValueFromText(TrBriCad, AcadDoc, True, Btm_TextObj)
                                    If Btm_TextObj Is Nothing OrElse Btm_Z = Double.MinValue Then
                                        ret = False
                                    End If
                                    Dim ZMoveMatr_Btm As Matrix3d = Matrix3d.Displacement(New Vector3d(0, 0, Btm_Z))

                                    If ret = True Then
                                        Dim PCol As New Point3dCollection
                                        If CrvTop.GetType = GetType(Polyline) Then
                                            ' For a lightweight polyline, parameter i is vertex i,
                                            ' so seg walks the vertices; an open one ends at vertex
                                            ' EndParam, a closed one at EndParam - 1.
                                            For seg As Double = 0 To CrvTop.EndParam - If(CrvTop.Closed, 1, 0)
                                                ' Top keys win over bottom keys: top segment 1 (keys
                                                ' 1, 2) and bottom segment 2 (keys 2, 3) give vertex
                                                ' 2 the top height. Vertices in neither keep the
                                                ' point the curve reports.
                                                If Top_ZMoveCol.ContainsKey(seg) Then
                                                    PCol.Add(CrvTop.GetPointAtParameter(seg).TransformBy(ZMoveMatr_Top))
                                                ElseIf Btm_ZMoveCol.ContainsKey(seg) Then
                                                    PCol.Add(CrvTop.GetPointAtParameter(seg).TransformBy(ZMoveMatr_Btm))
                                                Else
                                                    PCol.Add(CrvTop.GetPointAtParameter(seg))
                                                End If
                                            Next

                                        Else
                                        End If
                                        ' The result is always closed, and the source polyline is
                                        ' left as it is.
                                        Dim NewPoly As Polyline3d = draw3DPoly(TrBriCad, ModelSpace, PCol, True)
                                    Else

                                    End If
                                Else

                                End If
                            Else

                            End If
                        Else

                        End If
                    ElseIf pSelectMode = 1 Then
                        ' Interactive diagonal mode: the user picks an open diagonal and a text
                        ' holding two heights. A closed rectangle is drawn, and after a point pick
                        ' it may be replaced by a copy with a different pair of sloped edges.
                        Dim textSel_Ask As String = ""
                        If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                            textSel_Ask = vbNewLine & "Diagonale wählen"
                        Else
                            textSel_Ask = vbNewLine & "Select diagonal"
                        End If
                        Dim Diag As Curve = selectSingleCurve(TrBriCad, AcadDoc, textSel_Ask, OpenMode.ForRead, False)
                        ' Invalid or erased picks are skipped silently, and so are closed curves.
                        If Diag IsNot Nothing AndAlso Diag.ObjectId.IsValid AndAlso Not Diag.ObjectId.IsErased Then
                            If Not Diag.Closed Then
                                Dim TextObj As DBObject = Nothing
                                Dim myVertexes As DoubleCollection = getMultValueFromText(TrBriCad, AcadDoc, True, TextObj)
                                ' getMultValueFromText returns Nothing when a marker is missing
                                ' and an empty collection after a cancelled pick; both end this
                                ' mode.
                                If TextObj IsNot Nothing AndAlso myVertexes IsNot Nothing AndAlso myVertexes.Count > 0 Then

                                    'Richtung klären
                                    Dim TextVect As Vector3d = getTextVector(TextObj)
                                    ' Vector from the diagonal's start to its end, compared with
                                    ' the text's reading direction to decide which end gets the
                                    ' first height.
                                    Dim LineVect As Vector3d = Diag.StartPoint.GetVectorTo(Diag.EndPoint)
                                    'Wenn nicht Richtung von StartPnt zu EndPnt so soll mit umgekehrter Sortierung durchgelaufen werden -> istInvertedDirection = True
                                    Dim isInvDir As Boolean = True
                                    ' Tolerance(equal vector 0.5, equal point 0.00001). The order
                                    ' is kept only when the text runs from the diagonal's start
                                    ' towards its end within the vector tolerance. Any other text
                                    ' angle reverses it, and so does the zero vector returned for
                                    ' an unknown text type.
                                    Dim myTole As New Tolerance(0.5, 0.00001)
                                    If TextVect.IsCodirectionalTo(LineVect, myTole) Then
                                        isInvDir = False
                                    Else
                                        isInvDir = True
                                    End If
                                    ' Corners come back in the order start, (start X, end Y), end,
                                    ' (end X, start Y). The first height goes to the first two
                                    ' corners and the second height to the last two.
                                    Dim ptColl As Point3dCollection = getRectAngPnts(Diag, myVertexes, isInvDir)
                                    Dim Poly As Polyline3d = draw3DPoly(TrBriCad, ModelSpace, ptColl, True)

                                    ' Only the ObjectId survives the transaction change below,
                                    ' because the Poly reference belongs to the transaction being
                                    ' disposed.
                                    Dim hPoly_ID As ObjectId = Poly.ObjectId
                                    ' Committing here puts the rectangle into the drawing before
                                    ' the point prompt, so the user can see it; a failure later
                                    ' does not remove it. The fresh transaction needs model space
                                    ' reopened, as the old reference came from the disposed one.
                                    TrBriCad.Commit()
                                    TrBriCad.Dispose()

                                    TrBriCad = AcadDoc.Database.TransactionManager.StartTransaction
                                    ModelSpace = getModelSpace(TrBriCad, AcadDB, OpenMode.ForWrite)

                                    Dim textSel_Ask2 As String = ""
                                    If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                                        textSel_Ask2 = vbNewLine & "Punkt auf Horizontalem Segment wählen."
                                    Else
                                        textSel_Ask2 = vbNewLine & "Select point on horizontal section."
                                    End If

                                    ' Checked again because the entity was committed and is now
                                    ' reopened under a new transaction.
                                    If hPoly_ID.IsValid AndAlso Not hPoly_ID.IsErased Then
                                        Dim MustErase As Boolean = False
                                        Dim Pnt As New Point3d
                                        Dim PolyHor As Polyline3d = TrBriCad.GetObject(hPoly_ID, OpenMode.ForWrite)
                                        ' Any outcome other than a picked point marks the
                                        ' rectangle for erasure.
                                        If getPoint(AcadEd, textSel_Ask2, Pnt) Then
                                            Dim checkingPnt As Point3d = PolyHor.GetClosestPointTo(Pnt, False)
                                            ' The projected point's parameter, floored, is the
                                            ' segment index: parameter 2.4 lies on segment 2,
                                            ' between vertices 2 and 3.
                                            Dim SegID As Integer = Math.Floor(PolyHor.GetParameterAtPoint(checkingPnt))
                                            Dim pDict As New Dictionary(Of Integer, Point3d)
                                            If SegID >= 0 Then
                                                pDict = getPointsOfSegment(PolyHor, SegID)

                                                Dim isSameZ As Boolean = False
                                                Dim firstZVal As Double = Double.MinValue
                                                ' firstZVal uses Double.MinValue as "not yet set".
                                                ' With the two segment points, isSameZ is True only
                                                ' when both Z values are exactly equal, that is,
                                                ' when the picked edge is already level.
                                                For Each segPnt As Point3d In pDict.Values
                                                    If firstZVal = Double.MinValue Then
                                                        firstZVal = segPnt.Z
                                                    Else
                                                        If segPnt.Z = firstZVal Then
                                                            isSameZ = True
                                                        End If
                                                    End If
                                                Next
                                                ' A sloped pick triggers the replacement and erases
                                                ' the first rectangle; a level pick keeps the
                                                ' rectangle as drawn.
                                                If Not isSameZ Then
                                                    MustErase = True
                                                    'nur in diesem Fall kann und soll etwas im Modell angepasst werden
                                                    'alle Punkte des Polygons werden auf die entsprechende Höhe geändert
                                                    Dim myNewPoly As New Polyline3d
                                                    ' Appended to model space and registered before its
                                                    ' vertices, in the same order draw3DPoly uses.
                                                    ModelSpace.AppendEntity(myNewPoly)
                                                    TrBriCad.AddNewlyCreatedDBObject(myNewPoly, True)
                                                    Dim ptOffsetCorrFact As Double = 0
                                                    Dim PointColl As New Point3dCollection
                                                    ' Corners 1 and 3 swap heights: with rectangle
                                                    ' heights (1, 1, 2, 2) the copy gets (1, 2, 2, 1).
                                                    ' The edges that were sloped become level and the
                                                    ' level ones become sloped, and the picked edge is
                                                    ' among those that turn level.
                                                    For loop1 As Integer = 0 To ptColl.Count - 1
                                                        Dim ptToAd As New Point3d
                                                        If loop1 = 1 Then
                                                            ptToAd = New Point3d(ptColl(1).X, ptColl(1).Y, ptColl(3).Z)
                                                        ElseIf loop1 = 3 Then
                                                            ptToAd = New Point3d(ptColl(3).X, ptColl(3).Y, ptColl(1).Z)
                                                        Else
                                                            ptToAd = ptColl(loop1)
                                                        End If
                                                        Dim newPntPV As New PolylineVertex3d(ptToAd)
                                                        myNewPoly.AppendVertex(newPntPV)
                                                        TrBriCad.AddNewlyCreatedDBObject(newPntPV, True)
                                                    Next
                                                    ' Closed like the first rectangle, so the edge from
                                                    ' corner 3 back to corner 0 is kept.
                                                    myNewPoly.Closed = True
                                                End If
                                            Else
                                                MustErase = True
                                            End If
                                        Else
                                            MustErase = True
                                        End If

                                        ' The first rectangle is erased when replaced, when the
                                        ' point pick failed or when the segment index is negative;
                                        ' it is kept only when the picked edge was level.
                                        If MustErase Then
                                            If PolyHor IsNot Nothing AndAlso Not PolyHor.IsErased Then PolyHor.Erase()
                                        End If

                                    End If
                                Else

                                End If
                            Else

                            End If
                        Else

                        End If
                    End If
                Else
                    ' Automatic mode: arrows and texts are collected by layer, and each arrow is
                    ' tied to its nearest text. The user then selects the curves to convert, and
                    ' each matching segment is lifted to its arrow's height.
                    If pSelectMode = 0 Then
                        Dim arrs As List(Of Line3d) = getArrowsAsLines(AcadDoc, TrBriCad, AcadEd, pArrowLayer, pArrowBlockName)
                        ' Block references on the arrow layer, filtered by pArrowBlockName, opened
                        ' read-only because they are only measured.
                        Dim myArrows As SelectionSet = getSelectionSet_ByBlockNames(AcadEd, pArrowBlockName, pArrowLayer, True, False, "")
                        Dim myArrColl As DBObjectCollection = SelectionSet_to_DBObjectCollection(myArrows, TrBriCad, OpenMode.ForRead)
                        ' Text and MText entities on the text layer; the pairing below uses only
                        ' these.
                        Dim myTextObjs As SelectionSet = getSelectionSet_ByObjectType(AcadEd, "Text,MText", pTextLayer, True, False, "")
                        Dim myTextObjColl As DBObjectCollection = SelectionSet_to_DBObjectCollection(myTextObjs, TrBriCad, OpenMode.ForRead)
                        ' One DimensioningObject per arrow, each holding its nearest text. The
                        ' Used flags on these objects are shared across all selected curves, so an
                        ' arrow lifts at most one segment per run.
                        Dim myDimObjs As List(Of DimensioningObject) = getDimObjectList(myArrColl, myTextObjColl)
                        Dim mySelPolys As ObjectIdCollection = selectMultipleCurves(AcadDoc, "", pPolyLayer, True, False, False, False, False, False)
                        For Each pId As ObjectId In mySelPolys
                            Dim pClosedCheck As Boolean = False
                            ' Keys are positions in the output vertex list, and the point list is
                            ' later built from this dictionary's enumeration.
                            Dim myCreatGeometry As New Dictionary(Of Integer, Point3d)
                            Dim myExistPoly As Polyline = TryCast(TrBriCad.GetObject(pId, OpenMode.ForRead), Polyline)
                            If myExistPoly IsNot Nothing Then
                                '1. Polyline prüfen und zugehörige Texteinträge extrahieren
                                pClosedCheck = myExistPoly.Closed
                                Dim skippedVer As Integer = 0
                                ' Vertex vID is tested as the start of segment vID, which runs
                                ' from vertex vID to vertex vID + 1.
                                For vID As Integer = 0 To myExistPoly.NumberOfVertices - 1
                                    Dim ptToCheck As Point3d = myExistPoly.GetPoint3dAt(vID)
                                    Dim keyCountPreCheck As Integer = myCreatGeometry.Count
                                    For Each dimObj As DimensioningObject In myDimObjs
                                        If Not dimObj.Used Then
                                            ' The arrow's insertion point is tested against
                                            ' segment vID only, so an arrow lifts the segment it
                                            ' lies on.
                                            If pointOnPLine(myExistPoly, dimObj.Position, vID) Then
                                                ' A matched text without TextStart gives height 0
                                                ' here, and so does a blank text or none at all.
                                                Dim newPntZ As Double = getSingleValueFromText(TrBriCad, AcadDoc, False, dimObj.TextObj)
                                                If newPntZ = Double.MinValue Then newPntZ = 0
                                                Dim newPnt As Point3d = ptToCheck.TransformBy(Matrix3d.Displacement(New Vector3d(0, 0, newPntZ)))
                                                ' When the previous segment already stored this
                                                ' vertex at its own height, skippedVer shifts all
                                                ' later keys by one, so the vertex appears twice and
                                                ' forms a vertical step. Example: arrows with height
                                                ' 1 on segment 0 and height 2 on segment 1 give keys
                                                ' 0 (v0, z 1), 1 (v1, z 1), 2 (v1, z 2) and 3 (v2, z
                                                ' 2).
                                                If myCreatGeometry.ContainsKey(vID) Then
                                                    skippedVer += 1
                                                End If
                                                myCreatGeometry.Add(vID + skippedVer, newPnt)

                                                ' Only a closed polyline gets here, because
                                                ' pointOnPLine refuses the last index of an open
                                                ' one. Its closing segment ends at vertex 0, so key
                                                ' 0 is overwritten with vertex 0 at this height.
                                                If vID + 1 = myExistPoly.NumberOfVertices Then
                                                    myCreatGeometry(0) = myExistPoly.GetPoint3dAt(0).TransformBy(Matrix3d.Displacement(New Vector3d(0, 0, newPntZ)))
                                                Else
                                                    myCreatGeometry.Add(vID + skippedVer + 1, myExistPoly.GetPoint3dAt(vID + 1).TransformBy(Matrix3d.Displacement(New Vector3d(0, 0, newPntZ))))
                                                End If
                                                ' Marking the pair used and leaving the loop means
                                                ' one arrow lifts one segment and one segment takes
                                                ' one arrow.
                                                dimObj.Used = True
                                                Exit For
                                            End If
                                        End If
                                    Next
                                    ' No arrow matched this vertex, so it stays at its original
                                    ' height unless the end of the previous lifted segment already
                                    ' filled its key. Example: after segment 1 is lifted, vertex 2
                                    ' is already stored and is not added again at its flat height.
                                    If myCreatGeometry.Count = keyCountPreCheck Then
                                        If Not myCreatGeometry.ContainsKey(vID + skippedVer) Then
                                            myCreatGeometry.Add(vID + skippedVer, myExistPoly.GetPoint3dAt(vID))
                                        End If
                                    End If
                                Next
                            Else
                                '1. Linie prüfen und zugehörige Texteinträge extrahieren
                                Dim myExistLine As Line = TryCast(TrBriCad.GetObject(pId, OpenMode.ForRead), Line)
                                ' A plain line takes the first unused arrow lying on it and has
                                ' both ends lifted; without such an arrow it adds nothing and gets
                                ' no new polyline.
                                If myExistLine IsNot Nothing Then
                                    For Each dimObj As DimensioningObject In myDimObjs
                                        If Not dimObj.Used Then
                                            If pointOnPLine(myExistLine, dimObj.Position) Then
                                                Dim newPntZ As Double = getSingleValueFromText(TrBriCad, AcadDoc, False, dimObj.TextObj)
                                                If newPntZ = Double.MinValue Then newPntZ = 0
                                                myCreatGeometry.Add(0, myExistLine.StartPoint.TransformBy(Matrix3d.Displacement(New Vector3d(0, 0, newPntZ))))
                                                myCreatGeometry.Add(1, myExistLine.EndPoint.TransformBy(Matrix3d.Displacement(New Vector3d(0, 0, newPntZ))))
                                                dimObj.Used = True
                                                Exit For
                                            End If
                                        End If
                                    Next
                                End If
                            End If

                            ' A polyline always yields points, lifted or not; a line yields points
                            ' only when an arrow matched.
                            If myCreatGeometry.Count > 0 Then
                                '2. Geometrie erzeugen
                                Dim newPtcol As New Point3dCollection
                                For Each Pt In myCreatGeometry
                                    newPtcol.Add(Pt.Value)
                                Next
                                ' The closed flag of the source polyline is copied; lines leave
                                ' pClosedCheck False and give an open two-point polyline.
                                Dim newLine As Polyline3d = draw3DPoly(TrBriCad, ModelSpace, newPtcol, pClosedCheck)
                                ' Every generated polyline goes to a layer named TEMPLAYER,
                                ' obtained through createLayer.
                                newLine.LayerId = CBoxToolsCAD.createLayer(TrBriCad, AcadDB, "TEMPLAYER", False)
                            End If
                        Next
                    ElseIf pSelectMode = 1 Then
                    End If
                End If

                ' ret is False only after a missing text in interactive mode 0, and then nothing
                ' of this transaction is committed.
                If ret Then
                    TrBriCad.Commit()
                End If
            Catch ex As Exception
                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Funktion fehlgeschlagen", ex)
                Else
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error running function", ex)
                End If
                ret = False
            Finally
                ' Disposing without a preceding Commit discards the transaction's changes; after a
                ' Commit it just releases the transaction.
                If TrBriCad IsNot Nothing Then
                    TrBriCad.Dispose()
                    TrBriCad = Nothing
                End If
                If DLock IsNot Nothing Then
                    DLock.Dispose()
                    DLock = Nothing
                End If
            End Try
        End If
        Return ret
    End Function

    ''' <summary>
    ''' Prompts for a nested entity until a lightweight Polyline is picked or the prompt is
    ''' cancelled, and hands the picked curve back through RetCurve, opened for write. The result
    ''' maps the picked segment's two vertex parameters to their points through getPointsOfSegment,
    ''' or is empty on cancel.
    ''' </summary>
    Private Function getSegmentIDColl(ByRef TrAct As Transaction, ByRef Editor As Editor, ByRef RetCurve As Curve) As Dictionary(Of Double, Point3d)
        Dim res As New Dictionary(Of Double, Point3d)
        Dim ret As Boolean = True
        Dim myPointPickText As String = ""
        If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
            myPointPickText = vbNewLine & "Liniensegment Wählen"
        Else
            myPointPickText = vbNewLine & "Select polyline segment"
        End If
        Dim mPoptNested As New PromptNestedEntityOptions(myPointPickText)
        mPoptNested.AllowNone = False
        Dim mPres As PromptNestedEntityResult = Editor.GetNestedEntity(mPoptNested)
        If mPres.Status = PromptStatus.Cancel Then
            ret = False
        End If

        Dim IsPline As Boolean
        Dim myPickedEntityId As ObjectId
        If ret Then
            IsPline = True
            myPickedEntityId = mPres.ObjectId
            RetCurve = TryCast(TrAct.GetObject(myPickedEntityId, OpenMode.ForWrite), Curve)
            ' The type test is exact, so classes derived from Polyline are rejected as well.
            If RetCurve Is Nothing OrElse Not RetCurve.GetType = GetType(Polyline) Then IsPline = False
            ' A pick that is a curve but not a Polyline prints a message before the next prompt; a
            ' pick that is not a curve re-prompts silently.
            While Not IsPline
                mPres = Editor.GetNestedEntity(mPoptNested)
                If mPres.Status = PromptStatus.Cancel Then
                    ret = False
                End If

                If ret Then
                    myPickedEntityId = mPres.ObjectId
                    RetCurve = TryCast(TrAct.GetObject(myPickedEntityId, OpenMode.ForWrite), Curve)
                    If RetCurve Is Nothing Then
                        IsPline = False
                    Else
                        If RetCurve.GetType <> GetType(Polyline) Then
                            IsPline = False
                            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                                AcSendMessage(vbNewLine & "Linie muss eine Polylinie sein.", True, False, True)
                            Else
                                AcSendMessage(vbNewLine & "Line has to be a polylinie.", True, False, True)
                            End If
                        Else
                            IsPline = True
                        End If
                    End If
                Else
                    Exit While
                End If
            End While

        End If

        If ret Then
            ' The picked point is projected onto the curve and its parameter is floored to the
            ' segment index, as in the point pick of Basement2Dto3D.
            Dim SelPnt As Point3d = RetCurve.GetClosestPointTo(mPres.PickedPoint, False)
            Dim SegID As Integer = Math.Floor(RetCurve.GetParameterAtPoint(SelPnt))
            If SegID >= 0 Then
                Dim Segments As New Dictionary(Of Integer, Point3d)
                If RetCurve.GetType = GetType(Polyline) Then
                    Segments = getPointsOfSegment(RetCurve, SegID)
                    If Segments.Count > 0 Then
                        For Each item As KeyValuePair(Of Integer, Point3d) In Segments
                            ' Integer keys widen to Double here, matching the Double loop counter
                            ' that Basement2Dto3D uses to look them up.
                            res.Add(item.Key, item.Value)
                        Next
                    End If
                ElseIf RetCurve.GetType = GetType(Line) Then
                    'in diesem Fall keine Eingabe erwünscht. Stattdessen sollte der Befehl Basement2Dto3D im Sinne einer 3D-Diagonalenerstellung angewandt werden.
                    res.Clear()
                End If
            Else
                res.Clear()
            End If
        ElseIf mPres.Status = PromptStatus.Cancel Then
            res.Clear()
        End If

        Return res
    End Function
    ''' <summary>
    ''' Returns the two end points of segment SegmentID, keyed by their vertex parameters. The end
    ''' key is SegmentID+1; key 0 with the start point is used when SegmentID+1 lies beyond EndParam,
    ''' that is when the pick hit the last vertex of an open curve, and for the closing segment of a
    ''' closed curve. Example: an open polyline with 4 vertices (EndParam 3) picked at its end gives
    ''' keys 3 and 0; closed (EndParam 4), its closing segment 3 gives keys 3 and 0.
    ''' </summary>
    Private Function getPointsOfSegment(ByVal Curve As Curve, ByVal SegmentID As Integer) As Dictionary(Of Integer, Point3d)
        Dim RetPoints As New Dictionary(Of Integer, Point3d)
        RetPoints.Add(SegmentID, Curve.GetPointAtParameter(SegmentID))
        If SegmentID + 1 > Curve.EndParam OrElse (Curve.Closed AndAlso SegmentID + 1 = Curve.EndParam) Then
            RetPoints.Add(0, Curve.StartPoint)
        Else
            RetPoints.Add(SegmentID + 1, Curve.GetPointAtParameter(SegmentID + 1))
        End If
        Return RetPoints
    End Function
    ''' <summary>
    ''' gibt den Einzelwert als Zahl aus
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Private Function getSingleValueFromText(ByRef TrAct As Transaction, ByRef AcadDoc As Document, ByVal SelectManual As Boolean, Optional ByRef RetText As DBObject = Nothing) As Double
        ' Returns Double.MinValue when there is no text, an unsupported type or a blank string, 0
        ' when TextStart does not occur, and otherwise the number after the last TextStart.
        ' Example: "FUK= -1,25" leaves "-1,25", which becomes "-1.25" and yields -1.25.
        Dim ret As Double = Double.MinValue
        Dim doit As Boolean = True
        '1. wenn notwendig Text-Element auswählen und dann über Inhalt verarbeitung weitermachen
        If SelectManual Then

            Dim textSel_Ask As String = ""
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                textSel_Ask = vbNewLine & "Text Wählen"
            Else
                textSel_Ask = vbNewLine & "Select text"
            End If
            Dim TextTypes() As String = {"AcDbText", "AcDbMText"}
            Dim Text As DBObject = selectSingle_byGeomName(TrAct, AcadDoc, textSel_Ask, TextTypes, OpenMode.ForRead, True)
            ' With SelectManual set, the picked text replaces whatever RetText held, so callers
            ' get the chosen object back.
            RetText = Text
        End If


        '2. Text-Element Inhalt verarbeiten
        If RetText IsNot Nothing Then
            Dim TextStr As String = ""
            If RetText.GetType = GetType(MText) Then
                Dim Text As MText = RetText
                ' MText.Text gives the text without formatting codes, so markers inside formatted
                ' MText are still found.
                TextStr = Text.Text
            ElseIf RetText.GetType = GetType(DBText) Then
                Dim Text As DBText = RetText
                TextStr = Text.TextString
            Else

            End If
            If Not String.IsNullOrWhiteSpace(TextStr) Then
                If TextStr.ToUpper.Contains(TextStart.ToUpper) Then
                    'gefundener Text ist kompatibel und kann erst bearbeitet werden
                    Dim NewText As String = TextStr.Substring(TextStr.ToUpper.LastIndexOf(TextStart.ToUpper) + TextStart.Length).Trim()

                    ' Val reads a number with a period as the decimal mark and stops at the first
                    ' character it cannot use, hence the comma replacement: "2,5m" becomes 2.5,
                    ' and text with no leading digits gives 0.
                    ret = Val(NewText.Replace(",", "."))
                Else
                    ret = 0
                End If
            End If
        End If

        Return ret
    End Function
    ''' <summary>
    ''' Prompts only when RetText is Nothing and SelectManual is set; otherwise, or when the pick
    ''' is cancelled, an empty collection is returned and RetText is not read. Returns Nothing when
    ''' TextStart or TextSep is missing. Example: "FUK= 1,50 bis 2,00" is split on "BIS" into
    ''' "1,50 " and " 2,00", giving 1.5 and 2.0.
    ''' </summary>
    Private Function getMultValueFromText(ByRef TrAct As Transaction, ByRef AcadDoc As Document, ByVal SelectManual As Boolean, Optional ByRef RetText As DBObject = Nothing) As DoubleCollection
        Dim ret As New DoubleCollection
        Dim doit As Boolean = True
        '1. wenn notwendig Text-Element auswählen und dann über Inhalt verarbeitung weitermachen
        If RetText Is Nothing AndAlso SelectManual Then
            Dim textSel_Ask As String = ""
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                textSel_Ask = vbNewLine & "Text Wählen"
            Else
                textSel_Ask = vbNewLine & "Select text"
            End If
            Dim TextTypes() As String = {"AcDbText", "AcDbMText"}
            Dim Text As DBObject = selectSingle_byGeomName(TrAct, AcadDoc, textSel_Ask, TextTypes, OpenMode.ForRead, True)
            RetText = Text
        Else
            doit = False
        End If

        '2. Text-Element Inhalt verarbeiten
        If doit AndAlso RetText IsNot Nothing Then
            Dim TextStr As String = ""
            If RetText.GetType = GetType(MText) Then
                Dim Text As MText = RetText
                TextStr = Text.Text
            ElseIf RetText.GetType = GetType(DBText) Then
                Dim Text As DBText = RetText
                TextStr = Text.TextString
            Else

            End If
            If Not String.IsNullOrWhiteSpace(TextStr) Then
                If TextStr.ToUpper.Contains(TextStart.ToUpper) AndAlso TextStr.ToUpper.Contains(TextSep.ToUpper) Then
                    'gefundener Text ist kompatibel und kann erst bearbeitet werden
                    Dim NewText As String = TextStr.Substring(TextStr.ToUpper.LastIndexOf(TextStart.ToUpper) + TextStart.Length).Trim()

                    ' Splitting yields one value per separator plus one: "1 bis 2 bis 3" gives 1,
                    ' 2 and 3, and getRectAngPnts reads only the first two.
                    Dim NewList() As String = NewText.ToUpper.Split(New String() {pTextSep.ToUpper}, StringSplitOptions.None)
                    For Each item As String In NewList
                        Dim newVal As Double = Val(item.Replace(",", "."))
                        ret.Add(newVal)
                    Next
                Else
                    ret = Nothing
                End If

            End If
        End If

        Return ret
    End Function

    ''' <summary>
    ''' Appends an empty Polyline3d to Space and registers it with the transaction before adding the
    ''' vertices, each of which is also registered, so the entity and its vertices are owned by the
    ''' drawing when TrAct commits. Points are used in collection order, and Closed adds the edge
    ''' from the last vertex back to the first.
    ''' </summary>
    Private Function draw3DPoly(ByRef TrAct As Transaction, ByRef Space As BlockTableRecord, ByVal PntColl As Point3dCollection, ByVal Closed As Boolean) As Polyline3d
        Dim myReturn As New Polyline3d
        Space.AppendEntity(myReturn)
        TrAct.AddNewlyCreatedDBObject(myReturn, True)
        Dim newPoints As New Point3dCollection
        For Each Pt As Point3d In PntColl
            Dim newPntPV As New PolylineVertex3d(Pt)
            myReturn.AppendVertex(newPntPV)
            TrAct.AddNewlyCreatedDBObject(newPntPV, True)
        Next
        myReturn.Closed = Closed
        Return myReturn
    End Function

    ''' <summary>
    ''' Builds the four corners of the axis-aligned rectangle whose opposite corners are the
    ''' diagonal's ends, ignoring their Z. Example: diagonal (0,0) to (4,3) with heights 1 and 2,
    ''' not inverted, gives (0,0,1), (0,3,1), (4,3,2), (4,0,2); inverted, the ends swap and the
    ''' first corner becomes (4,3,1).
    ''' </summary>
    Private Function getRectAngPnts(ByVal Diagonal As Curve, ByVal EndPnts As DoubleCollection, ByVal Invert As Boolean) As Point3dCollection
        Dim erg As New Point3dCollection
        Dim StartPnt2 As Point3d, EndPnt2 As Point3d
        If Not Invert Then
            StartPnt2 = Diagonal.StartPoint
            EndPnt2 = Diagonal.EndPoint
        Else
            StartPnt2 = Diagonal.EndPoint
            EndPnt2 = Diagonal.StartPoint
        End If

        erg.Add(New Point3d(StartPnt2.X, StartPnt2.Y, EndPnts(0)))
        erg.Add(New Point3d(StartPnt2.X, EndPnt2.Y, EndPnts(0)))
        erg.Add(New Point3d(EndPnt2.X, EndPnt2.Y, EndPnts(1)))
        erg.Add(New Point3d(EndPnt2.X, StartPnt2.Y, EndPnts(1)))

        Return erg
    End Function
    ''' <summary>
    ''' Keeps corners 0 and 2, gives corner 1 the Z of corner 2 and gives corner 3 the Z of corner
    ''' 0, so heights (1, 1, 2, 2) become (1, 2, 2, 1).
    ''' </summary>
    Private Function flipOrientation(ByVal PntColl As Point3dCollection) As Point3dCollection
        Dim ret As New Point3dCollection
        Dim TopZ As Double = PntColl(0).Z
        Dim BtmZ As Double = PntColl(2).Z
        ret.Add(PntColl(0))
        ret.Add(New Point3d(PntColl(1).X, PntColl(1).Y, BtmZ))
        ret.Add(PntColl(2))
        ret.Add(New Point3d(PntColl(3).X, PntColl(3).Y, TopZ))
        Return ret
    End Function

    ''' <summary>
    ''' Pairs each diagonal with the text nearest to it, measured from the text's anchor to the
    ''' closest point on the diagonal. The anchor is the MText extents minimum, the DBText position,
    ''' or the origin for other types. Ties keep the earlier text, and an empty Texts collection
    ''' pairs every diagonal with Nothing.
    ''' </summary>
    Private Function matchTextDiag(ByRef TrAct As Transaction, ByVal Diagonals As ObjectIdCollection, ByVal Texts As DBObjectCollection) As Dictionary(Of ObjectId, DBObject)

        Dim res As New Dictionary(Of ObjectId, DBObject)

        For Each Diag_ID As ObjectId In Diagonals
            Dim Diag As Curve = TrAct.GetObject(Diag_ID, OpenMode.ForRead)

            Dim minDist As Double = Double.MaxValue
            Dim minText As DBObject = Nothing
            For Each txt As DBObject In Texts
                Dim pnt As Point3d = Point3d.Origin
                If txt.GetType = GetType(MText) Then
                    Dim newText As MText = txt
                    pnt = newText.GeometricExtents.MinPoint
                ElseIf txt.GetType = GetType(DBText) Then
                    Dim newText As DBText = txt
                    pnt = newText.Position
                End If

                Dim dist As Double = 0
                Dim ptCheck As Point3d = Diag.GetClosestPointTo(pnt, False)
                dist = ptCheck.DistanceTo(pnt)
                If dist < minDist Then
                    minDist = dist
                    minText = txt
                End If

            Next
            res.Add(Diag_ID, minText)
        Next

        Return res
    End Function

    ''' <summary>
    ''' Returns the text's reading direction: MText.Direction as stored, or for DBText the unit
    ''' vector of Rotation in radians, so Rotation π/2 gives (0, 1, 0). Any other object gives the
    ''' zero vector.
    ''' </summary>
    Private Function getTextVector(ByVal TextObj As DBObject) As Vector3d
        Dim retVect As New Vector3d
        If TextObj.GetType = GetType(MText) Then
            Dim newText As MText = TextObj
            retVect = newText.Direction
        ElseIf TextObj.GetType = GetType(DBText) Then
            Dim newText As DBText = TextObj
            Dim ang As Double = newText.Rotation
            retVect = New Vector3d(Math.Cos(ang), Math.Sin(ang), 0)
        End If
        Return retVect
    End Function

    Private Function getArrowsAsLines(ByRef AcadDoc As Document, ByVal TrAct As Transaction, ByRef Editor As Editor, ByVal ArrowLayer As String, Optional ByVal ArrowBlockName As String = "*") As List(Of Line3d)
        Dim retList As New List(Of Line3d)

        ' The same block selection that the automatic branch of Basement2Dto3D makes for its
        ' arrows.
        Dim mySS As SelectionSet = getSelectionSet_ByBlockNames(Editor, ArrowBlockName, ArrowLayer, True, False, "")
        Dim mySSColl As DBObjectCollection = SelectionSet_to_DBObjectCollection(mySS, TrAct, OpenMode.ForRead)
        For Each entity As BlockReference In mySSColl
        Next
        Return retList
    End Function

    ''' <summary>
    ''' Pairs every BlockReference in Arrows with the text whose anchor lies nearest the arrow's
    ''' insertion point. Other entity types are skipped, and one text may serve several arrows. If
    ''' either collection is Nothing the list is empty; with no texts, each arrow gets Nothing,
    ''' which later becomes height 0.
    ''' </summary>
    Private Function getDimObjectList(ByVal Arrows As DBObjectCollection, ByVal TextObjColl As DBObjectCollection) As List(Of DimensioningObject)
        Dim myReturn As New List(Of DimensioningObject)
        If Arrows IsNot Nothing AndAlso TextObjColl IsNot Nothing Then
            For Each entity As DBObject In Arrows
                If entity.GetType = GetType(BlockReference) Then
                    Dim myArrow As BlockReference = entity
                    Dim minDist As Double = Double.MaxValue
                    Dim minText As DBObject = Nothing
                    For Each txt As DBObject In TextObjColl
                        Dim pnt As Point3d = Point3d.Origin
                        If txt.GetType = GetType(MText) Then
                            Dim newText As MText = txt
                            ' MText is measured from the lower-left corner of its extents, DBText
                            ' from its position point, and other types from the origin.
                            pnt = newText.GeometricExtents.MinPoint
                        ElseIf txt.GetType = GetType(DBText) Then
                            Dim newText As DBText = txt
                            pnt = newText.Position
                        End If

                        Dim dist As Double = 0
                        dist = pnt.DistanceTo(myArrow.Position)
                        If dist < minDist Then
                            minDist = dist
                            minText = txt
                        End If

                    Next
                    myReturn.Add(New DimensioningObject(minText, myArrow))
                End If
            Next
        End If
        Return myReturn
    End Function


    ''' <summary>
    ''' Überprüft ob Punkt auf Polylinie liegt, oder einen Eckpunkt darstellt.
    ''' </summary>
    ''' <param name="PLine">Polylinie</param>
    ''' <param name="Pnt">zu prüfender 3D-Punkt</param>
    ''' <param name="RetSegment">LineSegment3d der von Punkt geschnitten wird</param>
    ''' <returns>true: Punkt liegt auf Polylinie oder einem Eckpunkt der Polylinie; false: kein Punkt liegt auf Polylinie oder einem Eckpunkt der Polylinie</returns>
    ''' <remarks>prüft, ob ein Punkt auf einer Polylinie liegt </remarks>
    Private Function pointOnPLine(ByVal PLine As Polyline, ByVal Pnt As Point3d, ByVal SegmentNum As Integer, Optional ByVal RetSegment As LineSegment3d = Nothing) As Boolean
        Dim res As Boolean = False
        Try
            If PLine IsNot Nothing Then
                ' An open polyline with n vertices has n - 1 segments and a closed one has n; any
                ' other SegmentNum returns False. Example: with 4 vertices, an open polyline
                ' accepts 0 to 2 and a closed one 0 to 3.
                Dim AddSub As Integer = 0
                If Not PLine.Closed Then
                    AddSub = -1
                End If
                If SegmentNum < PLine.NumberOfVertices + AddSub Then
                    RetSegment = PLine.GetLineSegmentAt(SegmentNum)
                    ' IsOn uses the default tolerance, and any exception in the Try is swallowed
                    ' and leaves False.
                    If RetSegment.IsOn(Pnt) Then
                        res = True
                    End If
                End If

            End If
        Catch ex As Exception

        End Try
        Return res
    End Function

    ''' <summary>
    ''' Überprüft ob Punkt auf Line liegt, oder einen Eckpunkt darstellt.
    ''' </summary>
    ''' <param name="Line">Polylinie</param>
    ''' <param name="Pnt">zu prüfender 3D-Punkt</param>
    ''' <returns>true: Punkt liegt auf Line ; false: kein Punkt liegt auf Line </returns>
    ''' <remarks>prüft, ob ein Punkt auf einer Line liegt </remarks>
    Private Function pointOnPLine(ByVal Line As Line, ByVal Pnt As Point3d) As Boolean
        Dim res As Boolean = False
        Try
            If Line IsNot Nothing Then
                ' The point counts as on the line when its projection equals it within the default
                ' tolerance; a point beyond either end projects onto that end and fails.
                If Line.GetClosestPointTo(Pnt, False).IsEqualTo(Pnt) Then
                    res = True
                End If
            End If
        Catch ex As Exception

        End Try
        Return res
    End Function

    ''' <summary>
    ''' nicht benötigt, nur für Testzwecke
    ''' </summary>
    Private Sub subEntTest(ByRef TrAct As Transaction, ByRef AcadDoc As Document)
        Dim textSel_Ask As String = ""
        If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
            textSel_Ask = vbNewLine & "Liniensegment Wählen"
        Else
            textSel_Ask = vbNewLine & "Select polyline segment"
        End If
        Dim GrEndPnt As Point3d = Point3d.Origin

        Dim Curv As Curve = selectSingleCurve(TrAct, AcadDoc, textSel_Ask, OpenMode.ForWrite, True)
        Dim Poly As Polyline = Curv
        Dim GeomSubentPath As New FullSubentityPath()
        Dim selObj As DBObject
        Dim retObjIds As ObjectId()
        Dim selParams As Double() = Nothing
        selObj = selectSingleNested_byGeomName(TrAct, AcadDoc, "", "*LINE*", OpenMode.ForWrite, "", selParams)
        retObjIds = New ObjectId() {}

        ' A displacement by the zero vector is the identity transform.
        Poly.GetSubentityPathsAtGraphicsMarker(SubentityType.Edge, IntPtr.Zero, GrEndPnt, Matrix3d.Displacement(New Vector3d(0, 0, 0)), retObjIds)
    End Sub


    ''' <summary>
    ''' Optionen des Höhentext (optional auch SubText)
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <BrowsableAttribute(True)>
    <DisplayNameAttribute("Text Start")>
    <DescriptionAttribute("Text am Anfang der Höhenangabe (z.B.: 'FUK= ')" & vbNewLine)>
    <CategoryAttribute("Function-Details")>
    Public Property TextStart() As String
        Get
            ' Read by both text parsers on every call, so a change applies to the next run.
            Return pTextStart
        End Get
        Set(ByVal value As String)
            pTextStart = value
        End Set
    End Property

    <BrowsableAttribute(True)>
    <DisplayNameAttribute("Text separator")>
    <DescriptionAttribute("Text zwischen zwei Höhenangaben (z.B.: 'bis')" & vbNewLine)>
    <CategoryAttribute("Function-Details")>
    Public Property TextSep() As String
        Get
            Return pTextSep
        End Get
        Set(ByVal value As String)
            ' getMultValueFromText tests this property but splits on pTextSep directly; both hold
            ' the same value.
            pTextSep = value
        End Set
    End Property

    ''' <summary>
    ''' Optionen der Horizontalen Linien und Diagonalen Auswahl
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    <BrowsableAttribute(True)>
    <DisplayNameAttribute("Select Mode")>
    <DescriptionAttribute("0 für einzelne Kanten Auswahl, 1 für Diagonalen Auswahl" & vbNewLine)>
    <CategoryAttribute("Function-Details")>
    Public Property SelectMode() As Integer
        Get
            ' With values other than 0 and 1, Basement2Dto3D runs neither branch and commits an
            ' empty transaction.
            Return pSelectMode
        End Get
        Set(ByVal value As Integer)
            If Not value = pSelectMode Then
                pSelectMode = value
            End If
        End Set
    End Property

    <BrowsableAttribute(True)>
    <DisplayNameAttribute("Text Layer")>
    <DescriptionAttribute("Layername des Layers auf dem sich die relevanten Textelemente befinden." & vbNewLine)>
    <CategoryAttribute("Function-Details")>
    Public Property TextLayer() As String
        Get
            ' Used only as the text layer filter in the automatic branch.
            Return pTextLayer
        End Get
        Set(ByVal value As String)
            pTextLayer = value
        End Set
    End Property

    <BrowsableAttribute(True)>
    <DisplayNameAttribute("Diagonal Layer")>
    <DescriptionAttribute("Layername des Layers auf dem sich die relevanten Diagonalen befinden." & vbNewLine)>
    <CategoryAttribute("Function-Details")>
    Public Property DiagLayer() As String
        Get
            Return pDiagLayer
        End Get
        Set(ByVal value As String)
            pDiagLayer = value
        End Set
    End Property

    <BrowsableAttribute(False)>
    <DisplayNameAttribute("Arrow Name")>
    <DescriptionAttribute("" & vbNewLine)>
    <CategoryAttribute("Function-Details")>
    Public Property ArrowName() As String
        Get
            ' Block-name filter for the arrow selection; hidden from the property grid, so it
            ' keeps its default unless set in code.
            Return pArrowBlockName
        End Get
        Set(ByVal value As String)
            pArrowBlockName = value
        End Set
    End Property

    <BrowsableAttribute(False)>
    <DisplayNameAttribute("Arrow Layer")>
    <DescriptionAttribute("" & vbNewLine)>
    <CategoryAttribute("Function-Details")>
    Public Property ArrowLayer() As String
        Get
            ' Layer filter for the arrow selection; hidden from the property grid, so it keeps its
            ' default unless set in code.
            Return pArrowLayer
        End Get
        Set(ByVal value As String)
            pArrowLayer = value
        End Set
    End Property

    <BrowsableAttribute(True)>
    <DisplayNameAttribute("Polyline Layer")>
    <DescriptionAttribute("Layername des Layers auf dem sich die Polylinien befinden die angepasst werden sollen." & vbNewLine)>
    <CategoryAttribute("Function-Details")>
    Public Property PolylineLayer() As String
        Get
            ' Passed to selectMultipleCurves as the layer filter in the automatic branch.
            Return pPolyLayer
        End Get
        Set(ByVal value As String)
            pPolyLayer = value
        End Set
    End Property

    <BrowsableAttribute(False)>
    <DisplayNameAttribute("Manual Selection")>
    <DescriptionAttribute("" & vbNewLine)>
    <CategoryAttribute("Function-Details")>
    Public Property ManualSelect() As Boolean
        Get
            ' Hidden from the property grid; with its default True the interactive branch runs
            ' unless code sets it otherwise.
            Return pManual
        End Get
        Set(ByVal value As Boolean)
            If Not value = pManual Then
                pManual = value
            End If
        End Set
    End Property

    <BrowsableAttribute(False)>
    <DisplayNameAttribute("Diagonal Angle Toggle")>
    <DescriptionAttribute("Wechselt, welche 2 Kanten auf der Z-Achse verschoben werden." & vbNewLine)>
    <CategoryAttribute("Function-Details")>
    Public Property DiagonalAngleToggle() As Boolean
        Get
            Return pDiagonalAngleToggle
        End Get
        Set(ByVal value As Boolean)
            If Not value = pDiagonalAngleToggle Then
                pDiagonalAngleToggle = value
            End If
        End Set
    End Property

    ''' <summary>
    ''' Ties one arrow block reference to the height text found for it. Position is the arrow's
    ''' insertion point captured at construction, so the constructor requires a BlockReference, and
    ''' CType throws for anything else. Used records that the pair has already lifted a segment.
    ''' </summary>
    Private Class DimensioningObject
        Private pUsesd As Boolean = False
        Private pTextObj As DBObject, pDimArrowObj As DBObject, pPosition As Point3d, pDimArrowLine As Line3d
        Public Sub New(ByVal TextObj As DBObject, ByVal ArrowObj As DBObject)
            pTextObj = TextObj
            pDimArrowObj = ArrowObj
            pPosition = CType(ArrowObj, BlockReference).Position
        End Sub
        Friend ReadOnly Property TextObj As DBObject
            Get
                Return pTextObj
            End Get
        End Property
        Friend ReadOnly Property Position As Point3d
            Get
                Return pPosition
            End Get
        End Property
        ''' <summary>
        ''' Text content for MText or DBText; any other type gives an empty string.
        ''' </summary>
        Friend ReadOnly Property Text As String
            Get
                Dim myret As String = ""
                If pTextObj.GetType = GetType(MText) Then
                    Dim newtext As MText = pTextObj
                    myret = newtext.Text
                ElseIf pTextObj.GetType = GetType(DBText) Then
                    Dim newtext As DBText = pTextObj
                    myret = newtext.TextString
                Else

                End If
                Return myret
            End Get
        End Property

        Friend Property Used() As Boolean
            Get
                Return pUsesd
            End Get
            Set(ByVal value As Boolean)
                If Not value = pUsesd Then
                    pUsesd = value
                End If
            End Set
        End Property
    End Class
End Class
