' Turns the 3D solids on one source layer into lines sorted onto three layers: lines that are
' vertical in plan, edges with nothing of their own solid below at least one end, and all other
' edges. SolidToEdge drives the work inside one document lock and transaction. It optionally
' erases earlier output, clones the selected solids, explodes each clone into planar regions and
' those into curves, and sorts each curve through lowestEdge, which fires downward rays against
' the solid's own exploded parts. For each solid it also wraps every region in a volumeFace and
' ray-tests the faces against each other to flag the lowest ones, which only feeds the optional
' surface and debug layers. The three line collections are shared by all solids and filled without
' duplicates through containsEqualLine and pointsEqual, then written by insertOffset, raised by
' the Z offset, and committed at the end.
#Region "Imports"

Imports System.Reflection
Imports System.ComponentModel
Imports TORTERIO.TORTERIOTools

Imports Bricscad.ApplicationServices
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports Bricscad.EditorInput
Imports Teigha.BoundaryRepresentation

Imports TORTERIO.TORTERIOAcadConn

#End Region 'Imports

#Region "TORTERIOAcScript"
''' <summary>
''' Marked serializable, so the settings held in the p-prefixed fields behind the public properties
''' can be stored with an instance; every run reads them afresh.
''' </summary>
<Serializable>
Public Class AcScriptObjects_PrireTia_SolidToLowestEdge
    Inherits CBoxBase

#Region "TORTERIOAcScript"

#Region "Constants & Variables"

#Region "  Meta-Data"
    Const tDebug As Boolean = False

    'Enter your textual Item name, used for Acad Script Function and the Xml-Script-File
    Public Overrides ReadOnly Property AcScriptItemName As String
        Get
            ' Any language code starting with DE, in any letter case, selects the German text and
            ' every other code falls back to English; the same test picks the language of every
            ' message in this class.
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Unterste Kanten von Körper"
            Else
                Return "Lowest edges of solid"
            End If
        End Get
    End Property
    'Enter a short description on what this function does
    Public Overrides ReadOnly Property AcScriptItemDescription As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                ' The description puts the group name and a line break in front of the short name,
                ' so it follows whatever group text is returned for the current language.
                Return Me.AcScriptItemGroupName & ": " & vbCrLf & "Unterste Kanten von Körper"
            Else
                Return Me.AcScriptItemGroupName & ": " & vbCrLf & "Lowest edges of solid"
            End If
        End Get
    End Property
    'Enter the group-name in which category the function in this reflection-Object belongs
    Public Overrides ReadOnly Property AcScriptItemGroupName As String
        Get
            ' The group text is looked up by the numeric form of the language code.
            Return CBoxToolsCAD.CBoxConstants.CBoxGroupName_CADDIV(LanguageCodeAsInt)
        End Get
    End Property
    'Define the active state: 
    '  set to true if the function should be executed
    '  set to false if it should not be executed (Module not visible in CAD-Box
    Public Overrides ReadOnly Property AcScriptItemEnabled As Boolean
        Get
            ' Always True, so the item is always offered and executed.
            Return True
        End Get
    End Property
    ''' <summary>
    ''' Display name, kept identical to AcScriptItemName in both languages.
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemName_DISPLAY As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Unterste Kanten von Körper"
            Else
                Return "Lowest edges of solid"
            End If
        End Get
    End Property
    ''' <summary>
    ''' Long help text, chosen by the same DE test; both texts describe the split into bottom,
    ''' vertical and other edges.
    ''' </summary>
    Public Overrides Function AcScriptItemDescriptionsLong() As String
        Dim tmpStr As String = ""
        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
            tmpStr = "Erstellt aus den Kanten von gegebenen Körpern Linien, und Kategorisiert diese (pro Körper) auf unterschiedliche Layer in zu unterst liegende, vertikale, und darüberliegenden Kanten."
        Else
            tmpStr = "Generates lines from the edges of given solids and sepperates them (per solid) into the bottom-most, vertical, and 'other' edges."
        End If
        Return tmpStr
    End Function

    Public Overrides ReadOnly Property ModuleLimitedToCompanies As String
        Get
            Return "TORTERIO_*,TELDARIA"
        End Get
    End Property

    Public Overrides ReadOnly Property DateFunctionIntroduction() As String
        Get
            Return "2022-07-25"
        End Get
    End Property

    Public Overrides ReadOnly Property DateFunctionLastUpdate() As String
        Get
            Return "2022-07-25"
        End Get
    End Property

    Public Overrides ReadOnly Property TORTERIORegAppName() As String = "CBox_Advanced"
    Public Overrides ReadOnly Property TORTERIORegAppID() As String = "5930"

#End Region '  Meta-Data

#Region "  Paremeters"
    ''' <summary>
    ''' Each suffix is joined to the source layer name with an underscore for line output, and after
    ''' "_Surfaces_" for region output; for example source layer Slab with this default gives
    ''' Slab_Lowest and Slab_Surfaces_Lowest.
    ''' </summary>
    Dim pLowestLayerSuffix As String = "Lowest"
    Dim pWallLayerSuffix As String = "Walls"
    Dim pOtherRegionsSuffix As String = "Other"
    ''' <summary>
    ''' Used twice: as the layer filter when selecting solids, and as the first part of every output
    ''' layer name and deletion pattern.
    ''' </summary>
    Dim pSourceLayer As String = ""
    ''' <summary>
    ''' Added to Z for every inserted line and region, and for the exploded and ray-point debug
    ''' output; the debug rays are inserted without it.
    ''' </summary>
    Dim pZOffset As Double = 0.0
    ''' <summary>
    ''' When True, each run first erases this source layer's earlier output and every layer matching
    ''' *Debug*, inside the same transaction.
    ''' </summary>
    Dim pDeleteExisting As Boolean = True
#Region "  Debug"
    ''' <summary>
    ''' Debug switches; each one only adds entities on Debug_ layers or on the surface layers and
    ''' never changes which layer a line goes to.
    ''' </summary>
    Dim pShowRays As Boolean = False
    Dim pShowExploded As Boolean = False
    Dim pShowRayPoints As Boolean = False
    Dim pShowSurfaces As Boolean = False
#End Region 'Debug

#End Region '  Paremeters

#End Region '  Constants & Variables

#Region "  Public Function"

    ''' <summary>
    ''' Needs no setup; the Try holds only the assignment, so the result is True.
    ''' </summary>
    Public Overrides Function initAssembly(Path As String) As Boolean
        Dim tRet As Boolean = False
        Try

            tRet = True
        Catch ex As Exception

        End Try
        Return tRet
    End Function
    ''' <summary>
    ''' Hands the document to SolidToEdge, which takes its own lock and transaction; an exception
    ''' escaping it is reported in the host's language and makes the result False.
    ''' </summary>
    Public Overrides Function executeFunction(AcadDoc As Document) As Boolean
        Dim tRet As Boolean = True

        If tRet Then

            Using tTransAct As Transaction = Nothing
                Using tDocLock As DocumentLock = Nothing
                    Try

                        ' It is recommended to call your logic from another place
                        '  to avoid a cluttered main function.
                        ' Optionaly you could also directly place your function here

                        tRet = SolidToEdge(AcadDoc)

                    Catch ex As Exception
                        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                            TORTERIOMessaging.MessageAdd2("Fehler", Error2:=ex)
                        Else
                            TORTERIOMessaging.MessageAdd2("Error", Error2:=ex)
                        End If
                        tRet = False
                    End Try

                End Using
            End Using

        Else
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIOMessaging.MessageAdd2("Modul nicht aktiviert (" & TORTERIORegAppName & "/" & System.Reflection.Assembly.GetExecutingAssembly.GetName.Name & ").")
            Else
                TORTERIOMessaging.MessageAdd2("Module not activated (" & TORTERIORegAppName & "/" & System.Reflection.Assembly.GetExecutingAssembly.GetName.Name & ").")
            End If
            tRet = False
        End If

        Return tRet
    End Function

    ''' <summary>
    ''' Test command: pick one line and then some surfaces, and lowestEdge judges that line against
    ''' those surfaces.
    ''' </summary>
    <Teigha.Runtime.CommandMethod("TORTERIO_AcToolsTest", "TORTERIO_rayTest", Teigha.Runtime.CommandFlags.Session)>
    Public Sub rayTest()
        Dim AcadDoc As Document = Bricscad.ApplicationServices.Core.Application.DocumentManager.MdiActiveDocument
        Dim AcadDB As Database = AcadDoc.Database
        Dim AcadEd As Editor = AcadDoc.Editor
        Dim AcadLock As DocumentLock = Nothing
        Dim TrAct As Transaction = Nothing
        Try
            ' The lock is taken before the transaction and both are released in reverse order in
            ' the Finally.
            AcadLock = AcadDoc.LockDocument
            TrAct = AcadDoc.Database.TransactionManager.StartTransaction

            Dim ModelSpace As BlockTableRecord = TORTERIOAcTools.getModelSpace(TrAct, AcadDB, OpenMode.ForWrite)
            Dim tSS As SelectionSet = TORTERIOAcTools.getSelectionSet_byUser(AcadEd, "select line", False, "")
            Dim tSS2 As SelectionSet = TORTERIOAcTools.getSelectionSet_byUser(AcadEd, "select surfaces", False, "")
            If Not tSS Is Nothing AndAlso Not tSS2 Is Nothing Then
                ' Only the first picked object is used; a pick that is not a Line makes the cast
                ' throw, which the Catch reports.
                Dim tLine As Line = TrAct.GetObject(tSS.Item(0).ObjectId, OpenMode.ForRead)
                Dim tSurfaceObjs As DBObjectCollection = TORTERIOAcTools.SelectionSet_to_DBObjectCollection(tSS2, TrAct, OpenMode.ForRead)
                ' The result goes only to the debug output; the transaction is never committed, so
                ' nothing picked or computed is kept in the drawing.
                If lowestEdge(tLine, tSurfaceObjs) Then
                    Debug.Print("")
                Else
                    Debug.Print("")
                End If
            End If

        Catch ex As Exception
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIOMessaging.MessageAdd2("Funktion fehlgeschlagen", ex)
            Else
                TORTERIOMessaging.MessageAdd2("Error running function", ex)
            End If
        Finally
            ' Disposing the uncommitted transaction rolls it back before the lock is released.
            If TrAct IsNot Nothing Then
                TrAct.Dispose()
                TrAct = Nothing
            End If
            If AcadLock IsNot Nothing Then
                AcadLock.Dispose()
                AcadLock = Nothing
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Runs the whole conversion under its own lock and transaction and returns False when no
    ''' solids are found or any step throws. Only a True run commits, so a failed run leaves the
    ''' drawing as it was, including the output that the deletion step had erased.
    ''' </summary>
    Public Function SolidToEdge(ByRef AcadDoc As Document) As Boolean

        Dim AcadDB As Database = AcadDoc.Database
        Dim AcadEd As Editor = AcadDoc.Editor
        Dim AcadLock As DocumentLock = Nothing
        Dim TrAct As Transaction = Nothing
        Dim tRet As Boolean = True
        If tRet Then
            Try
                AcadLock = AcadDoc.LockDocument
                TrAct = AcadDoc.Database.TransactionManager.StartTransaction

                ' Each pattern names this source layer's output layers for one suffix, its
                ' line layer and its surface layer ("_Surfaces_" & suffix), so the output of
                ' other source layers with the same suffixes stays.
                If pDeleteExisting = True Then
                    deleteFromLayer(TrAct, AcadEd, pSourceLayer & "_" & pLowestLayerSuffix & "," & pSourceLayer & "_Surfaces_" & pLowestLayerSuffix)
                    deleteFromLayer(TrAct, AcadEd, pSourceLayer & "_" & pWallLayerSuffix & "," & pSourceLayer & "_Surfaces_" & pWallLayerSuffix)
                    deleteFromLayer(TrAct, AcadEd, pSourceLayer & "_" & pOtherRegionsSuffix & "," & pSourceLayer & "_Surfaces_" & pOtherRegionsSuffix)
                    ' This pattern clears every layer whose name contains Debug, not only the
                    ' debug output of the current source layer.
                    deleteFromLayer(TrAct, AcadEd, "*Debug*")
                End If

                ' Opened for write once and passed to every insertOffset call below.
                Dim ModelSpace As BlockTableRecord = TORTERIOAcTools.getModelSpace(TrAct, AcadDB, OpenMode.ForWrite)


                Dim tSS As SelectionSet = TORTERIOAcTools.getSelectionSet_ByObjectType(AcadEd, "3dSolid", pSourceLayer, True, False, "")
                Dim tObjsTmp1 As DBObjectCollection = TORTERIOAcTools.SelectionSet_to_DBObjectCollection(tSS, TrAct, OpenMode.ForRead)
                Dim tObjs As DBObjectCollection = New DBObjectCollection
                If Not tObjsTmp1 Is Nothing Then
                    ' The solids are cloned, so what gets exploded and disposed below are copies
                    ' outside the drawing and the source solids stay unchanged.
                    For Each Sol As Solid3d In tObjsTmp1
                        tObjs.Add(Sol.Clone)
                    Next
                Else
                    ' A null collection is taken as no solids: a message is added and tRet becomes
                    ' False, so nothing is written and nothing is committed.
                    If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        TORTERIOMessaging.MessageAdd2("Keine Körper auf Layer '" & pSourceLayer & "' gefunden.")
                    Else
                        TORTERIOMessaging.MessageAdd2("Could not find solids on layer '" & pSourceLayer & "'.")
                    End If
                    tRet = False
                End If

                If tRet = True Then
                    ' These three collections outlive the per-solid loop, so an edge shared by two
                    ' solids, with the same ends in either direction, is written only once.
                    Dim tObjsLowestLines As DBObjectCollection = New DBObjectCollection
                    Dim tObjsWallLines As DBObjectCollection = New DBObjectCollection
                    Dim tObjsOtherLines As DBObjectCollection = New DBObjectCollection
                    For Each Solid As Solid3d In tObjs
                        ' Per-solid state: this solid's faces, every distinct vertex of its
                        ' regions, and its exploded parts, which lowestEdge and the face test both
                        ' read.
                        Dim tVolumeFaces As New List(Of volumeFace)
                        Dim tAllPoints As Point3dCollection = New Point3dCollection
                        Dim tSolObjs As DBObjectCollection = New DBObjectCollection
                        ' Only the regions (planar faces) are read below. A curved face is no
                        ' region; its edges come with the planar faces it meets.
                        Solid.Explode(tSolObjs)

                        ' Each region becomes one Brep whose vertices go into tAllPoints and into
                        ' a volumeFace; the face keeps the same Brep for the ray tests further
                        ' down.
                        For Each tReg As Region In tSolObjs.OfType(Of Region)()
                            Dim tBrep As Brep = New Brep(tReg)
                            For Each tEdge As Teigha.BoundaryRepresentation.Edge In tBrep.Edges
                                For Each tLoop As BoundaryLoop In tEdge.Loops
                                    For Each tVertex As Teigha.BoundaryRepresentation.Vertex In tLoop.Vertices
                                        If Not tAllPoints.Contains(tVertex.Point) Then
                                            tAllPoints.Add(tVertex.Point)
                                        End If
                                    Next
                                Next
                            Next
                            tVolumeFaces.Add(New volumeFace(tBrep))

                            Dim tExpObjs As DBObjectCollection = New DBObjectCollection
                            ' Exploding a region yields its boundary curves; each one is tested in
                            ' the order vertical, then lowest, then other, and lands in exactly
                            ' one collection.
                            tReg.Explode(tExpObjs)

                            For Each tObj As Curve In tExpObjs
                                Dim tPlane As Plane = New Plane
                                Dim tVertical As Boolean = False

                                ' New Plane is the WCS XY plane, so Convert2d drops Z. For
                                ' example, (3,4,0)-(3,4,2.5) both map to (3,4), so the line
                                ' counts as vertical. An arc or circle never does.
                                Dim tPoint2d As Point2d = tObj.StartPoint.Convert2d(tPlane)
                                If TypeOf tObj Is Line AndAlso tPoint2d.IsEqualTo(tObj.EndPoint.Convert2d(tPlane)) Then
                                    If Not containsEqualLine(tObj, tObjsWallLines) Then
                                        tObjsWallLines.Add(tObj)
                                    End If
                                ElseIf lowestEdge(tObj, tSolObjs) Then
                                    ' Reached when lowestEdge found no counted hit below at least
                                    ' one probe point; a duplicate already collected from this or
                                    ' an earlier solid is dropped.
                                    If Not containsEqualLine(tObj, tObjsLowestLines) Then
                                        tObjsLowestLines.Add(tObj)
                                    End If
                                Else
                                    ' Everything neither vertical nor lowest, such as top edges,
                                    ' or sloped edges with some of the solid below both probe
                                    ' points.
                                    If Not containsEqualLine(tObj, tObjsOtherLines) Then
                                        tObjsOtherLines.Add(tObj)
                                    End If
                                End If
                            Next

                        Next

                        ' Only the clone is disposed; the regions made by exploding it are
                        ' separate objects and stay usable for the face test below.
                        Solid.Dispose()

                        ' Faces reached by the ray test are gathered here, and only these are
                        ' drawn when ShowSurfaces is on.
                        Dim tVolumeFaces2 As New List(Of volumeFace)
                        For Each tVFace As volumeFace In tVolumeFaces
                            ' Debug output: each face's Brep surface is inserted on
                            ' Debug_Exploded, raised by the Z offset.
                            If pShowExploded = True Then insertOffset(TrAct, ModelSpace, tVFace.Brep.Surf, "Debug_Exploded", pZOffset)

                            ' For each vertex, lowestPnts returns the lowest point of this solid
                            ' lying exactly above or below it in plan, or the vertex itself when
                            ' none does. The face is tested only from vertices where that point
                            ' belongs to the face: vertex (0,0,3) is skipped when (0,0,0) lies on
                            ' another face, while a bottom vertex (0,0,0) is tested.
                            For Each Point As Point3d In tVFace.Points
                                Dim tCounter As Integer = 0
                                Dim tPntColl As Point3dCollection = lowestPnts(Point, tAllPoints, 1)
                                Dim tPLow As Point3d = tPntColl.Item(0)
                                If tVFace.Points.Contains(tPLow) Then
                                    ' The ray starts at the vertex and points down -Z; tCounter
                                    ' adds up the hits on every other face of this solid and
                                    ' starts again at zero for each vertex.
                                    Dim tRay As New Ray3d(Point, -Vector3d.ZAxis)
                                    If pShowRays = True Then
                                        Dim tRayEnt As New Ray
                                        tRayEnt.BasePoint = tRay.StartPoint
                                        tRayEnt.UnitDir = tRay.Direction
                                        insertOffset(TrAct, ModelSpace, tRayEnt, "Debug_Rays")
                                    End If
                                    Dim tCounterCaught As Integer = 0
                                    For Each tVFaceCheck As volumeFace In tVolumeFaces
                                        ' IDs are unique per instance, so this test skips only the
                                        ' face being checked.
                                        If tVFaceCheck.ID <> tVFace.ID Then
                                            Try
                                                Dim tPL2 As Hit() = tVFaceCheck.Brep.GetLineContainment(tRay, 1)
                                                If Not tPL2 Is Nothing Then
                                                    ' A lone hit at the ray's own start point, such as a
                                                    ' face sharing the vertex, is not counted; any other
                                                    ' single hit, or several hits, count.
                                                    If tPL2.Length = 1 Then
                                                        If pointsEqual(Point, tPL2(0).Point) Then
                                                        Else
                                                            tCounter += tPL2.Length
                                                        End If
                                                    Else
                                                        tCounter += tPL2.Length
                                                    End If
                                                    ' Debug output: every hit is drawn as a point on
                                                    ' Debug_RayPoints, including the lone start-point
                                                    ' hit that is not counted.
                                                    If pShowRayPoints = True Then
                                                        For Each tHit As Teigha.BoundaryRepresentation.Hit In tPL2
                                                            Dim tPoint As DBPoint = (New DBPoint(tHit.Point))
                                                            insertOffset(TrAct, ModelSpace, tPoint, "Debug_RayPoints", pZOffset)
                                                        Next
                                                    End If
                                                End If
                                            Catch ex As Exception
                                                ' A failed test counts as a hit, so a face whose
                                                ' test throws is not marked lowest from this vertex;
                                                ' tCounterCaught counts the failures for this vertex
                                                ' only.
                                                tCounter = 1
                                                tCounterCaught += 1
                                            End Try
                                        End If
                                        ' More than 1000 failures for one vertex stop the tests
                                        ' for that vertex, with a message; the count starts again
                                        ' at the next vertex.
                                        If tCounterCaught > 1000 Then
                                            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                                                TORTERIOMessaging.MessageAdd2("Modelling error. Anzahl maximaler Fehler überschritten: " & tCounterCaught.ToString)
                                            Else
                                                TORTERIOMessaging.MessageAdd2("Modelling error. Maximum number of errors exceeded: " & tCounterCaught.ToString)
                                            End If
                                            Exit For
                                        End If
                                    Next

                                    ' Nothing lies below this vertex, so the face is marked lowest
                                    ' and its remaining vertices are skipped; for example a flat
                                    ' bottom face at Z 0 sees nothing beneath its corners.
                                    If tCounter <= 0 Then
                                        If Not tVolumeFaces2.Contains(tVFace) Then tVolumeFaces2.Add(tVFace)
                                        tVFace.isLowest = True
                                        Exit For
                                    End If
                                    ' A face with hits below is still collected, so it is drawn on
                                    ' the Other or Walls surface layer.
                                    If Not tVolumeFaces2.Contains(tVFace) Then tVolumeFaces2.Add(tVFace)
                                    tRay.Dispose()
                                End If

                            Next
                        Next
                        ' Walls are decided first by the face normal, so a vertical face goes to
                        ' the Walls surface layer even when marked lowest; a face whose Region
                        ' conversion fails is skipped.
                        If pShowSurfaces = True Then
                            If Not tVolumeFaces2.Count < 1 Then
                                For nr As Integer = 0 To tVolumeFaces2.Count - 1
                                    Dim tVFace As volumeFace = tVolumeFaces2.Item(nr)
                                    Dim tReg As Region = tVFace.Region
                                    If tReg Is Nothing Then Continue For
                                    If tVFace.isVertical Then
                                        insertOffset(TrAct, ModelSpace, tReg, pSourceLayer & "_Surfaces_" & pWallLayerSuffix, pZOffset)
                                    Else
                                        If tVFace.isLowest = True Then
                                            insertOffset(TrAct, ModelSpace, tReg, pSourceLayer & "_Surfaces_" & pLowestLayerSuffix, pZOffset)
                                        Else
                                            insertOffset(TrAct, ModelSpace, tReg, pSourceLayer & "_Surfaces_" & pOtherRegionsSuffix, pZOffset)
                                        End If
                                    End If
                                Next
                            End If
                        End If
                    Next

                    ' Written only after all solids are done, each on the line layer for its class
                    ' and raised by the Z offset; these are the exploded curves themselves,
                    ' appended without copying.
                    For Each itm As Curve In tObjsLowestLines
                        insertOffset(TrAct, ModelSpace, itm, pSourceLayer & "_" & pLowestLayerSuffix, pZOffset)
                    Next
                    For Each itm As Curve In tObjsWallLines
                        insertOffset(TrAct, ModelSpace, itm, pSourceLayer & "_" & pWallLayerSuffix, pZOffset)
                    Next
                    For Each itm As Curve In tObjsOtherLines
                        insertOffset(TrAct, ModelSpace, itm, pSourceLayer & "_" & pOtherRegionsSuffix, pZOffset)
                    Next
                End If

                ' Commit only on success; otherwise the Finally disposes the uncommitted
                ' transaction, which discards the erasures and insertions together.
                If tRet = True Then
                    TrAct.Commit()
                End If
            Catch ex As Exception
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    TORTERIOMessaging.MessageAdd2("Funktion fehlgeschlagen", ex)
                Else
                    TORTERIOMessaging.MessageAdd2("Error running function", ex)
                End If
                tRet = False
            Finally
                If TrAct IsNot Nothing Then
                    TrAct.Dispose()
                    TrAct = Nothing
                End If
                If AcadLock IsNot Nothing Then
                    AcadLock.Dispose()
                    AcadLock = Nothing
                End If
            End Try
        End If

        Return tRet
    End Function

#End Region '  Public Function

#Region "  Private Functions"
    ''' <summary>
    ''' Decides whether an edge is a bottom edge by dropping vertical rays from two probe points and
    ''' counting hits on the given entities; it returns True when either probe has zero counted
    ''' hits, so one clear end is enough.
    ''' </summary>
    Private Function lowestEdge(Edge As Curve, Regions As DBObjectCollection) As Boolean
        Dim tRet As Boolean = False

        Dim Pnt1 As Point3d
        Dim Pnt2 As Point3d

        ' Edges longer than 0.005 get probes 0.002 in from each end, which keeps them off the end
        ' vertices; length 2.0 gives probes at 0.002 and 1.998. Shorter edges use their end
        ' points.
        If Edge.GetDistanceAtParameter(Edge.EndParam) > 0.005 Then
            Pnt1 = Edge.GetPointAtDist(0.002)
            Pnt2 = Edge.GetPointAtDist(Edge.GetDistanceAtParameter(Edge.EndParam) - 0.002)
        Else
            Pnt1 = Edge.StartPoint
            Pnt2 = Edge.EndPoint
        End If
        Dim tRay1 As New Ray3d(Pnt1, -Vector3d.ZAxis)
        Dim tRay2 As New Ray3d(Pnt2, -Vector3d.ZAxis)
        Dim tCounter1 As Integer = 0
        Dim tCounter2 As Integer = 0

        ' Each entity is wrapped in a Brep and ray-tested; an entity that cannot be is caught and
        ' only printed, adding no hits.
        For Each tReg As Entity In Regions
            Try
                ' Disposed regions are skipped and add no hits.
                If Not tReg Is Nothing AndAlso Not tReg.IsDisposed Then
                    Dim tBrep As Brep = New Brep(tReg)
                    Dim tPL1 As Hit() = tBrep.GetLineContainment(tRay1, 1)
                    Dim tPL2 As Hit() = tBrep.GetLineContainment(tRay2, 1)
                    If Not tPL1 Is Nothing AndAlso tPL1.Length > 0 Then
                        ' A single hit equal to the probe point, to four decimals, is contact at
                        ' the probe itself and is ignored; any other single hit, or several hits,
                        ' count.
                        If tPL1.Length = 1 Then
                            If pointsEqual(tPL1(0).Point, Pnt1) Then
                            Else
                                tCounter1 += tPL1.Length
                            End If
                        Else
                            tCounter1 += tPL1.Length
                        End If
                    End If
                    If Not tPL2 Is Nothing AndAlso tPL2.Length > 0 Then
                        If tPL2.Length = 1 Then
                            If pointsEqual(tPL2(0).Point, Pnt2) Then
                            Else
                                tCounter2 += tPL2.Length
                            End If
                        Else
                            tCounter2 += tPL2.Length
                        End If
                    End If
                End If
            Catch ex As Exception
                Debug.Print(ex.Message)
            End Try
        Next

        ' For example tCounter1 = 2 and tCounter2 = 0 gives True, because the second end has
        ' nothing below it.
        If tCounter1 = 0 OrElse tCounter2 = 0 Then
            tRet = True
        End If
        Return tRet
    End Function

    ''' <summary>
    ''' Looks for a curve whose length and end points match, the ends in either direction and to
    ''' four decimals, and stops at the first match; (0,0,0)-(5,0,0) matches a stored
    ''' (5,0,0)-(0,0,0). An empty collection gives False.
    ''' </summary>
    Private Function containsEqualLine(Line As Curve, LineCollection As DBObjectCollection) As Boolean
        Dim tRet As Boolean = False
        For Each tLine As Curve In LineCollection
            ' Lengths within 0.001 count as equal, so rounding noise does not keep a line twice.
            If Math.Abs(Line.GetDistanceAtParameter(Line.EndParam) - tLine.GetDistanceAtParameter(tLine.EndParam)) < 0.001 Then
                If pointsEqual(Line.StartPoint, tLine.StartPoint) AndAlso pointsEqual(Line.EndPoint, tLine.EndPoint) Then
                    tRet = True
                    Exit For
                ElseIf pointsEqual(Line.StartPoint, tLine.EndPoint) AndAlso pointsEqual(Line.EndPoint, tLine.StartPoint) Then
                    tRet = True
                    Exit For
                End If
            End If
        Next
        Return tRet
    End Function

    ''' <summary>
    ''' Each coordinate is rounded to Accuracy decimals, 4 by default, and then compared exactly, so
    ''' matching follows the rounding grid: 0.99996 and 1.00004 both round to 1.0 and match, while
    ''' 1.00004 and 1.00006 round to 1.0 and 1.0001 and do not, although they are closer.
    ''' </summary>
    Private Function pointsEqual(Point1 As Point3d, Point2 As Point3d, Optional Accuracy As Integer = 4) As Boolean
        Dim tRet As Boolean = False

        If Math.Round(Point1.X, Accuracy) = Math.Round(Point2.X, Accuracy) Then
            If Math.Round(Point1.Y, Accuracy) = Math.Round(Point2.Y, Accuracy) Then
                If Math.Round(Point1.Z, Accuracy) = Math.Round(Point2.Z, Accuracy) Then
                    tRet = True
                End If
            End If
        End If

        Return tRet
    End Function

    ''' <summary>
    ''' Puts StartPnt and every point with exactly the same X and Y but a different Z into a list
    ''' sorted by Z, keeping the first point for each Z, and returns the first RetAmount. Start
    ''' (1,2,5) with (1,2,0), (1,2,3) and (4,2,0) gives keys 0, 3, 5, so RetAmount 1 returns
    ''' (1,2,0); StartPnt is always listed, so RetAmount 1 never returns an empty collection.
    ''' </summary>
    Private Function lowestPnts(StartPnt As Point3d, PntColl As Point3dCollection, RetAmount As Integer) As Point3dCollection
        Dim tRetColl As New Point3dCollection
        Dim tZList As New Generic.SortedList(Of Double, Point3d)
        tZList.Add(StartPnt.Z, StartPnt)
        For Each Point As Point3d In PntColl
            If Not Point = StartPnt Then
                If Point.X = StartPnt.X AndAlso Point.Y = StartPnt.Y AndAlso Not Point.Z = StartPnt.Z Then
                    If Not tZList.ContainsKey(Point.Z) Then
                        tZList.Add(Point.Z, Point)
                    End If
                End If
            End If
        Next
        ' Math.Min caps the count at the list size; a RetAmount of 0 or less makes the range empty
        ' and the result empty.
        For itm As Integer = 0 To Math.Min(RetAmount - 1, tZList.Count - 1)
            Dim tPoint As Point3d = tZList.Values(itm)
            If Not tRetColl.Contains(tPoint) Then
                tRetColl.Add(tPoint)
            End If
        Next
        Return tRetColl
    End Function

    ''' <summary>
    ''' Winding test in plan: the points are projected onto the WCS XY plane, the angle seen from
    ''' Pnt is taken at each vertex, and the getAngleDiff steps are summed around the closed outline
    ''' back to the first vertex and divided by 2π. A result of ±1 within 0.0001 counts as inside;
    ''' AreaPnts needs at least one point, because index 0 is read before the loop.
    ''' </summary>
    Private Function pntInside2DArea(Pnt As Point2d, AreaPnts As Point3dCollection) As Boolean
        Dim tRet As Boolean = False
        Dim tPlane As Plane = New Plane
        Dim tAngSum As Double = 0
        Dim tAngOld As Double = TORTERIOAcTools.getAngle(Pnt, AreaPnts(0).Convert2d(tPlane))
        Dim tAng As Double = 0
        For itm As Integer = 1 To AreaPnts.Count - 1
            tAng = TORTERIOAcTools.getAngle(Pnt, AreaPnts(itm).Convert2d(tPlane))
            tAngSum += TORTERIOAcTools.getAngleDiff(tAng, tAngOld)
            tAngOld = tAng
        Next
        tAng = TORTERIOAcTools.getAngle(Pnt, AreaPnts(0).Convert2d(tPlane))
        tAngSum += TORTERIOAcTools.getAngleDiff(tAng, tAngOld)
        tAngSum /= (2 * Math.PI)
        If Math.Abs(Math.Abs(tAngSum) - 1) < 0.0001 Then
            tRet = True
        Else
            tRet = False
        End If
        Return tRet
    End Function

    ''' <summary>
    ''' Returns the points where the ray meets the region, with both treated as bounded because of
    ''' OnBothOperands; the collection is empty when they do not meet.
    ''' </summary>
    Private Function rayPlaneIntersection(Ray As Ray, Region As Region) As Point3dCollection
        Dim tRet As New Point3dCollection
        Region.IntersectWith(Ray, Intersect.OnBothOperands, tRet, IntPtr.Zero, IntPtr.Zero)
        Return tRet
    End Function

    ''' <summary>
    ''' Moves StartPnt by the UCS matrix and fires Surface.RayTest along the negative Z axis of that
    ''' matrix's coordinate system with ray radius 0.01, returning the ray parameters that RayTest
    ''' reports for its hits.
    ''' </summary>
    Private Function surfaceRay(StartPnt As Point3d, Surface As Teigha.DatabaseServices.Surface, UCS As Matrix3d) As DoubleCollection
        Dim tRet As DoubleCollection = New DoubleCollection
        Dim tPnt1 As Point3d = StartPnt.TransformBy(UCS)
        Dim tSupID As SubentityId() = Nothing
        Surface.RayTest(tPnt1, -UCS.CoordinateSystem3d.Zaxis, 0.01, tSupID, tRet)
        Return tRet
    End Function

    ''' <summary>
    ''' Adds an entity to Space on LayerName, raised by Offset in Z. Without Clone the passed entity
    ''' itself is moved and appended, so it must not already be in a database; every caller here
    ''' passes curves, regions, points or rays made in memory. createLayer is asked for the layer on
    ''' every call.
    ''' </summary>
    Private Function insertOffset(ByRef TrAct As Transaction, ByRef Space As BlockTableRecord, Entity As Entity, LayerName As String, Optional Offset As Double = 0.0, Optional Clone As Boolean = False) As Entity
        Dim tRet As Entity = Entity
        If Clone Then
            tRet = Entity.Clone
        End If
        ' Displacement along Z only: Offset 2.5 moves (3,4,0) to (3,4,2.5), and the default 0
        ' leaves the entity in place.
        tRet.TransformBy(Matrix3d.Displacement(New Vector3d(0, 0, Offset)))
        tRet.LayerId = TORTERIOAcTools.createLayer(TrAct, Space.Database, LayerName, 7, -1, 0.0, "", True, True, 0)
        Space.AppendEntity(tRet)
        ' Registering the entity with the transaction makes it part of that transaction's commit
        ' or rollback.
        TrAct.AddNewlyCreatedDBObject(tRet, True)
        Return tRet
    End Function

    ''' <summary>
    ''' True when any point in PntColl equals Point after rounding each coordinate to four decimals,
    ''' the same grid as the pointsEqual default; it stops at the first match, and an empty
    ''' collection gives False.
    ''' </summary>
    Private Function roundedPntCheck(PntColl As Point3dCollection, Point As Point3d) As Boolean
        Dim tRet As Boolean = False
        For Each tPnt As Point3d In PntColl
            Dim X As Double = Math.Round(tPnt.X, 4)
            Dim Y As Double = Math.Round(tPnt.Y, 4)
            Dim Z As Double = Math.Round(tPnt.Z, 4)
            If Math.Round(Point.X, 4) = X Then
                If Math.Round(Point.Y, 4) = Y Then
                    If Math.Round(Point.Z, 4) = Z Then
                        tRet = True
                        Exit For
                    End If
                End If
            End If
        Next

        Return tRet
    End Function

    ''' <summary>
    ''' Erases everything the layer pattern selects within the caller's transaction, so a rollback
    ''' brings it back; a null collection erases nothing.
    ''' </summary>
    Private Sub deleteFromLayer(ByRef TrAct As Transaction, ByRef Editor As Editor, Layername As String)
        Dim tSS As SelectionSet = TORTERIOAcTools.getSelectionSet(Editor, Layername, True, False, "")
        Dim tObjs As DBObjectCollection = TORTERIOAcTools.SelectionSet_to_DBObjectCollection(tSS, TrAct, OpenMode.ForWrite)
        If Not tObjs Is Nothing Then
            For Each tObj As DBObject In tObjs
                tObj.UpgradeOpen()
                tObj.Erase()
                tObj.Dispose()
            Next
        End If
    End Sub

#End Region  '  Private Functions

#Region "  Public Properties"

    ''' <summary>
    ''' The value is used as a suffix, both in output layer names and in the deletion
    ''' pattern.
    ''' </summary>
    <Browsable(True)>
    <DisplayName("Lowest Regions Layer Suffix")>
    <Description("Target Layer Suffix" & vbCrLf & "Ziellayer Suffix.")>
    <Category("Function-Details")>
    Public Property LowestLayerPrefix As String
        Get
            Return pLowestLayerSuffix
        End Get
        Set(ByVal value As String)
            pLowestLayerSuffix = value
        End Set
    End Property
    ''' <summary>
    ''' Stored in pWallLayerSuffix, and it forms the layer names the same way as the lowest suffix.
    ''' </summary>
    <Browsable(True)>
    <DisplayName("Wall Regions Suffix")>
    <Description("Target Layer Suffix" & vbCrLf & "Ziellayer Suffix.")>
    <Category("Function-Details")>
    Public Property WallLayerPrefix As String
        Get
            Return pWallLayerSuffix
        End Get
        Set(ByVal value As String)
            pWallLayerSuffix = value
        End Set
    End Property
    ''' <summary>
    ''' Stored in pOtherRegionsSuffix; it names the layers for edges that are neither vertical nor
    ''' lowest.
    ''' </summary>
    <Browsable(True)>
    <DisplayName("Other Regions Suffix")>
    <Description("Target Layer Suffix" & vbCrLf & "Ziellayer Suffix.")>
    <Category("Function-Details")>
    Public Property OtherRegionsPrefix As String
        Get
            Return pOtherRegionsSuffix
        End Get
        Set(ByVal value As String)
            pOtherRegionsSuffix = value
        End Set
    End Property
    ''' <summary>
    ''' Read on each run; it raises the output and leaves the source solids where they are.
    ''' </summary>
    <Browsable(True)>
    <DisplayName("Z Offset")>
    <Description("Z Offset" & vbCrLf & "Z Offset.")>
    <Category("Function-Details")>
    Public Property ZOffset As Double
        Get
            Return pZOffset
        End Get
        Set(ByVal value As Double)
            pZOffset = value
        End Set
    End Property
    ''' <summary>
    ''' Also governs the clearing of every *Debug* layer at the start of a run.
    ''' </summary>
    <Browsable(True)>
    <DisplayName("Delete Existing")>
    <Description("Delete Existing Surface" & vbCrLf & "Delete Existing Surface.")>
    <Category("Function-Details")>
    Public Property DeleteExisting As Boolean
        Get
            Return pDeleteExisting
        End Get
        Set(ByVal value As Boolean)
            pDeleteExisting = value
        End Set
    End Property

    ''' <summary>
    ''' Both the input filter and the first part of every output layer name, so after a change the
    ''' deletion step targets the new names and output made under the old name stays.
    ''' </summary>
    <Browsable(True)>
    <DisplayName("Source Layer")>
    <Description("Source Layer" & vbCrLf & "Source Layer")>
    <Category("Function-Details")>
    Public Property SourceLayer As String
        Get
            Return pSourceLayer
        End Get
        Set(ByVal value As String)
            pSourceLayer = value
        End Set
    End Property

    ''' <summary>
    ''' The four debug switches are Browsable(False), so they do not appear in the property grid.
    ''' </summary>
    <Browsable(False)>
    <DisplayName("Show Rays")>
    <Description("Show Rays" & vbCrLf & "Show Rays")>
    <Category("Function-Details")>
    Public Property ShowRays As Boolean
        Get
            Return pShowRays
        End Get
        Set(ByVal value As Boolean)
            pShowRays = value
        End Set
    End Property

    <Browsable(False)>
    <DisplayName("Show Exploded Solids")>
    <Description("Show Solids" & vbCrLf & "Show Solids")>
    <Category("Function-Details")>
    Public Property ShowExploded As Boolean
        Get
            Return pShowExploded
        End Get
        Set(ByVal value As Boolean)
            pShowExploded = value
        End Set
    End Property

    <Browsable(False)>
    <DisplayName("Show Ray Points")>
    <Description("Show Ray Points" & vbCrLf & "Show Ray Points")>
    <Category("Function-Details")>
    Public Property ShowRayPoints As Boolean
        Get
            Return pShowRayPoints
        End Get
        Set(ByVal value As Boolean)
            pShowRayPoints = value
        End Set
    End Property

    <Browsable(False)>
    <DisplayName("Show Surfaces")>
    <Description("Show Surfaces" & vbCrLf & "Show Surfaces")>
    <Category("Function-Details")>
    Public Property ShowSurfaces As Boolean
        Get
            Return pShowSurfaces
        End Get
        Set(ByVal value As Boolean)
            pShowSurfaces = value
        End Set
    End Property

#End Region '  Public Properties

#Region "  Private Objects"
    ''' <summary>
    ''' Wraps one planar region's Brep for the face test: a unique ID, its vertex list and the
    ''' isLowest flag set by SolidToEdge; Region and Plane are derived from the Brep surface on
    ''' every read.
    ''' </summary>
    Private Class volumeFace
        Private pID As Integer
        ''' <summary>
        ''' Shared by all instances and never reset, so IDs keep rising across solids and runs and
        ''' stay unique within the process.
        ''' </summary>
        Private Shared pNextID As Integer = 0
        Private pPoints As Point3dCollection
        Private pBrep As Brep
        Private pRegion As Region
        Private pIsLowest As Boolean = False
        Public Sub New(Brep As Brep)
            pID = pNextID
            pNextID += 1
            pPoints = getBrepVertices(Brep)
            pBrep = Brep
        End Sub
        ''' <summary>
        ''' Same traversal as the vertex collection in SolidToEdge, with repeated vertices dropped
        ''' by Contains.
        ''' </summary>
        Private Function getBrepVertices(Brep As Brep) As Point3dCollection
            Dim tRet As Point3dCollection = New Point3dCollection
            For Each tEdge As Teigha.BoundaryRepresentation.Edge In Brep.Edges
                For Each tLoop As BoundaryLoop In tEdge.Loops
                    For Each tVertex As Teigha.BoundaryRepresentation.Vertex In tLoop.Vertices
                        If Not tRet.Contains(tVertex.Point) Then
                            tRet.Add(tVertex.Point)
                        End If
                    Next
                Next
            Next
            Return tRet
        End Function
        Friend Function isVertical() As Boolean
            Dim tRet As Boolean = False
            ' Exact comparison: a face counts as vertical only when the Z of its plane normal is
            ' exactly 0.
            If Plane.Normal.Z = 0 Then
                tRet = True
            End If
            Return tRet
        End Function
        Friend Property ID As Integer
            Get
                Return pID
            End Get
            Set(ByVal value As Integer)

            End Set
        End Property
        Friend ReadOnly Property Points As Point3dCollection
            Get
                ' The vertex list is rebuilt from the Brep when the cache is null or empty.
                If pPoints Is Nothing OrElse Not pPoints.Count > 0 Then
                    pPoints = getBrepVertices(Brep)
                    Return pPoints
                Else
                    Return pPoints
                End If
            End Get
        End Property
        Friend ReadOnly Property Brep As Brep
            Get
                Return pBrep
            End Get
        End Property
        Friend ReadOnly Property Region As Region
            Get
                Dim tRet As Region = Nothing
                Try
                    ' Takes the first region made from the Brep surface; any failure gives
                    ' Nothing, which the surface output skips.
                    tRet = pBrep.Surf.ConvertToRegion()(0)
                Catch ex As Exception

                End Try
                Return tRet
            End Get
        End Property
        Friend ReadOnly Property Plane As Plane
            Get
                Dim tRet As Plane = Nothing
                ' The loop only checks that the Brep has a face and takes the surface's plane on
                ' the first pass; with no faces the result is Nothing.
                For Each tBFace As Teigha.BoundaryRepresentation.Face In Brep.Faces
                    If tRet Is Nothing Then
                        tRet = pBrep.Surf.GetPlane
                    Else
                        Exit For
                    End If
                Next
                Return tRet
            End Get
        End Property
        ''' <summary>
        ''' Written only by the ray test in SolidToEdge and read only when surfaces are drawn.
        ''' </summary>
        Friend Property isLowest As Boolean
            Get
                Return pIsLowest
            End Get
            Set(ByVal value As Boolean)
                pIsLowest = value
            End Set
        End Property
    End Class
#End Region '  Private Objects

#End Region '  Public Function

End Class
#End Region 'TORTERIOAcScript
