' Builds 3D solids from the flat faces on one layer. It gathers surfaces, regions and polyface
' meshes, extrudes each one upward to a common height, unites the results where the modeler
' allows, and places them on a derived result layer. executeFunction is the entry point and hands
' the document to SurfaceToSolid, which holds the document lock and a single transaction for the
' whole run. extrudeSurface, insertOffset and deleteFromLayer are helpers that work inside that
' transaction. The four browsable properties at the end supply the source layer, result suffix, Z
' offset and clearing flag, and are read only when SurfaceToSolid runs.
Imports CBox_BASE.CBoxBase
Imports Bricscad.ApplicationServices
Imports Teigha.Runtime
Imports Bricscad.EditorInput
Imports Teigha.DatabaseServices
Imports System.ComponentModel
Imports Teigha.Geometry
Imports hb = Teigha.BoundaryRepresentation

<Serializable()> Public Class AcScriptObjects_PrireTia_SurfaceToSolid
    Inherits CBoxBase

    Const tDebug As Boolean = False

    ''' <summary>
    ''' Joined to the source layer with an underscore to name the result layer; with this default
    ''' and a source layer named Terrain, results go to Terrain_Solids.
    ''' </summary>
    Dim pTargetLayerSuffix As String = "Solids"

    ''' <summary>
    ''' Used as the exact layer name in the selection filter; empty until set through SourceLayer.
    ''' </summary>
    Dim pSourceLayer As String = ""
    ''' <summary>
    ''' Added to the Z of every finished solid by insertOffset, after all unions are done.
    ''' </summary>
    Dim pZOffset As Double = 0
    ''' <summary>
    ''' When True, objects on the result layer are erased inside the same transaction that creates
    ''' the new solids, so a run that is not committed keeps the old results.
    ''' </summary>
    Dim pDeleteExisting As Boolean = True
    ''' <summary>
    ''' Each text member picks German when the short language code starts with DE, in any letter
    ''' case, and English otherwise.
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemName() As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then Return "Flächen zu Körper"
            Return "Surfaces to solid"
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemDescription() As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then Return AcScriptItemGroupName & ": " & vbNewLine &
                "Flächen zu Körper"
            Return AcScriptItemGroupName & ": " & vbNewLine &
                "Surfaces to solid"
        End Get
    End Property
    ''' <summary>
    ''' The group name comes from a shared constant table indexed by the numeric language code.
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemGroupName() As String
        Get
            Return CBoxToolsCAD.CBoxConstants.CBoxGroupName_CADDIV(LanguageCodeAsInt)
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemEnabled() As Boolean
        Get
            Return True
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemName_DISPLAY() As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then Return "Flächen zu Körper"
            Return "Surfaces to solid"
        End Get
    End Property
    Public Overrides Function AcScriptItemDescriptionsLong() As String
        Dim tmp As String = ""
        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
            tmp = "Erstellt aus Flächen auf einem gegebenen Layer Körper und vereinigt diese so weit wie möglich"
        Else
            tmp = "Generates solids from surfaces on a given layer and unites them as much as possible"
        End If
        Return tmp
    End Function
    Public Overrides ReadOnly Property ModuleLimitedToCompanies() As String
        Get
            Return "TORTERIO_*,TELDARIA"
        End Get
    End Property
    Public Overrides ReadOnly Property DateFunctionIntroduction As String
        Get
            Return "2022-07-25"
        End Get
    End Property
    Public Overrides ReadOnly Property DateFunctionLastUpdate As String
        Get
            Return "2022-07-25"
        End Get
    End Property
    Public Overrides ReadOnly Property TORTERIORegAppName As String = "CBox_Advanced"
    Public Overrides ReadOnly Property TORTERIORegAppID() As String = "5930"
    ''' <summary>
    ''' Nothing inside the Try can throw, so the method reports success on every call.
    ''' </summary>
    Public Overrides Function initAssembly(Path As String) As Boolean
        Dim tmp As Boolean = False
        Try
            tmp = True
        Catch ex As System.Exception

        End Try
        Return tmp
    End Function
    ''' <summary>
    ''' Runs SurfaceToSolid and turns any exception that escapes it into a logged message and a
    ''' False result.
    ''' </summary>
    Public Overrides Function executeFunction(AcadDoc As Document) As Boolean
        Dim b As Boolean = True
        If b Then
            Dim TrAct As Transaction = Nothing
            Dim AcadLock As DocumentLock = Nothing

            Try

                b = SurfaceToSolid(AcadDoc)

            Catch ex As System.Exception
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                Else
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                End If
                b = False
            Finally
                If Not TrAct Is Nothing Then TrAct.Dispose() : TrAct = Nothing
                If Not AcadLock Is Nothing Then AcadLock.Dispose()
            End Try
        Else
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Modul nicht aktiviert (" & TORTERIORegAppName & "/" & System.Reflection.Assembly.GetExecutingAssembly.GetName.Name & ").", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
            Else
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Module not activated (" & TORTERIORegAppName & "/" & System.Reflection.Assembly.GetExecutingAssembly.GetName.Name & ").", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
            End If
            b = False
        End If

        Return b
    End Function
    Private Class volumeFace
        Private pID As Integer
        Dim pPoints As Point3dCollection
        Dim pBrep As hb.Brep
        Dim pElevTop As Boolean = False
        Shared pNextID As Integer = 0
        Public Sub New(Brep As hb.Brep, Optional ByVal ElevTop As Boolean = False)
            pID = pNextID
            pNextID += 1
            pBrep = Brep
            pPoints = getBrepVertices(Brep)
            pElevTop = ElevTop
        End Sub
        Private Function getBrepVertices(Brep As hb.Brep) As Point3dCollection
            Dim tmp As New Point3dCollection
            For Each edge As hb.Edge In Brep.Edges
                For Each lup As hb.BoundaryLoop In edge.Loops
                    For Each vex As hb.Vertex In lup.Vertices
                        If Not tmp.Contains(vex.Point) Then tmp.Add(vex.Point)
                    Next
                Next
            Next
            Return tmp
        End Function
        Friend Function isVertical() As Boolean
            Dim tmp As Boolean = False
            If Plane.Normal.Z = 0 Then tmp = True
            Return tmp
        End Function
        Friend Property ID As Integer
            Get
                Return pID
            End Get
            Set
                'do nothing
            End Set
        End Property
        Friend ReadOnly Property Points As Point3dCollection
            Get
                Return pPoints
            End Get
        End Property
        Friend ReadOnly Property Brep As hb.Brep
            Get
                Return pBrep
            End Get
        End Property
        Friend ReadOnly Property Region As Region
            Get
                Dim tmp As Region = Nothing
                Try
                    tmp = pBrep.Surf.ConvertToRegion()(0)
                Catch ex As System.Exception

                End Try
                Return tmp
            End Get
        End Property
        Friend ReadOnly Property Plane As Plane
            Get
                Dim tmp As Plane = Nothing


                For Each tmpFace As hb.Face In Brep.Faces
                    If tmp Is Nothing Then
                        tmp = pBrep.Surf.GetPlane
                    Else
                        Exit For
                    End If
                Next

                Return tmp
            End Get
        End Property
        Friend ReadOnly Property ElevTop As Boolean
            Get
                Return pElevTop
            End Get
        End Property
    End Class
    ''' <summary>
    ''' Does the whole conversion under one document lock and one transaction: it clears old results
    ''' if asked, collects source faces, extrudes them, unites them and inserts them. tmpB is the
    ''' success flag; clearing it skips the later steps and prevents the commit, and disposing the
    ''' uncommitted transaction in Finally discards every change, including the deletions.
    ''' </summary>
    Public Function SurfaceToSolid(ByRef AcadDoc As Document) As Boolean
        Dim AcadDB As Database = AcadDoc.Database

        Dim AcadEd As Editor = AcadDoc.Editor

        Dim tmpAcDocLock As DocumentLock = Nothing
        Dim tmpTrAct As Transaction = Nothing

        Dim tmpB As Boolean = True
        Dim tmpErr As System.Exception = Nothing

        If tmpB Then
            Try
                tmpAcDocLock = AcadDoc.LockDocument
                tmpTrAct = AcadDoc.Database.TransactionManager.StartTransaction

                ' The suffix is split at semicolons only for clearing; each part names a layer
                ' source_part whose objects are erased.
                Dim tmpLayers As String() = pTargetLayerSuffix.Split(";")
                If pDeleteExisting Then
                    For Each Layer As String In tmpLayers
                        deleteFromLayer(tmpTrAct, AcadEd, pSourceLayer & "_" & Layer)
                    Next
                End If


                ' Opened for write because insertOffset appends the finished solids to it.
                Dim tmpModelSpace As BlockTableRecord = TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(tmpTrAct, AcadDB, OpenMode.ForWrite)

                Dim tmpDBO_s As New DBObjectCollection
                Dim tmpPoints As New Point3dCollection
                ' The filter checks only the layer; the object types are sorted in the loop below.
                Dim tmpFilter As TypedValue() = {
                    New TypedValue(DxfCode.LayerName, pSourceLayer)
                }
                Dim tmpSSPR As PromptSelectionResult = AcadEd.SelectAll(New SelectionFilter(tmpFilter))
                ' Starts at 0, so the common top used later is never below 0.1, even when all
                ' faces lie under Z = 0.
                Dim highestPoint As Double = 0
                ' Holds Surface objects of every origin: selected surfaces as they are, and
                ' regions and mesh faces as the Surf of a Brep built from them.
                Dim tmpsurfaces As New DBObjectCollection
                Dim tmpBadObjects As New List(Of String)
                If tmpSSPR.Status = PromptStatus.OK AndAlso tmpSSPR.Value.Count > 0 Then

                    For Each Selection As SelectedObject In tmpSSPR.Value

                        'Get objectId
                        Dim tmpOID As ObjectId = Selection.ObjectId

                        'Get entity from ObjectId
                        Dim dbObj As DBObject = tmpTrAct.GetObject(tmpOID, OpenMode.ForWrite)

                        ' Exact runtime type comparison: only objects whose type is Surface itself
                        ' match, and derived types fall to the last branch, where they are
                        ' reported by handle.
                        If dbObj.GetType Is GetType(Teigha.DatabaseServices.Surface) Then
                            Dim tmpSurface As Teigha.DatabaseServices.Surface = DirectCast(dbObj, Teigha.DatabaseServices.Surface)

                            tmpsurfaces.Add(tmpSurface)

                            If tmpSurface.GeometricExtents.MaxPoint.Z > highestPoint Then highestPoint = tmpSurface.GeometricExtents.MaxPoint.Z
                        ElseIf dbObj.GetType Is GetType(PolyFaceMesh) Then
                            ' Mesh branch: the mesh is exploded into faces, each face becomes a
                            ' region, and the regions are united into one running region, so a
                            ' mesh yields as few surfaces as the unions allow.
                            Try

                                Dim tmpPFM As PolyFaceMesh = DirectCast(dbObj, PolyFaceMesh)
                                Dim tmpExplosion As New DBObjectCollection
                                tmpPFM.Explode(tmpExplosion)

                                Dim tmpRegionRunning As Region = Nothing
                                Dim tmpRegionRunningTemp As Region = Nothing
                                Dim tmpRegionRunningLast As Region = Nothing

                                ' Example: for faces F1, F2 and F3, where F3 will not unite, the
                                ' catch keeps F3 on its own and the loop ends with F1∪F2 as the
                                ' running region, giving two surfaces.
                                For Each tmpFace As Teigha.DatabaseServices.Face In tmpExplosion
                                    Dim tmpFaceRegion As Region = Nothing
                                    ' Reset on each pass so the catch can tell a failed union
                                    ' (snapshot set) from a failed region creation (still
                                    ' Nothing).
                                    tmpRegionRunningTemp = Nothing

                                    Try
                                        Dim planeSurface As New DBObjectCollection
                                        planeSurface.Add(tmpFace)

                                        Dim tmpRegionRunningLocal As New DBObjectCollection
                                        tmpRegionRunningLocal = Region.CreateFromCurves(planeSurface)

                                        ' Only the first region that the face produces is used.
                                        tmpRegionRunningLast = tmpRegionRunningLocal(0)
                                        ' A copy is kept before the union, because the union
                                        ' consumes tmpRegionRunningLast and the catch needs this
                                        ' face on its own.
                                        tmpFaceRegion = tmpRegionRunningLast.Clone
                                        If tmpRegionRunning Is Nothing Then
                                            tmpRegionRunning = tmpRegionRunningLast
                                        Else
                                            ' Snapshot taken before the union, so a failed union
                                            ' can fall back to the running region as it was.
                                            tmpRegionRunningTemp = tmpRegionRunning.Clone
                                            tmpRegionRunning.BooleanOperation(BooleanOperationType.BoolUnite, tmpRegionRunningLast)
                                            tmpRegionRunningLast.Dispose()
                                        End If

                                    Catch ex As System.Exception
                                        ' Set only when the face's region was created; if region
                                        ' creation itself failed, the face is dropped.
                                        If Not tmpFaceRegion Is Nothing Then
                                            Dim tmpBrep As hb.Brep = New hb.Brep(tmpFaceRegion)
                                            tmpsurfaces.Add(tmpBrep.Surf)

                                            If tmpBrep.Surf.GeometricExtents.MaxPoint.Z > highestPoint Then highestPoint = tmpBrep.Surf.GeometricExtents.MaxPoint.Z
                                        End If

                                        ' Only a failed union restores its snapshot; a face whose
                                        ' region could not be made leaves the running region as it is.
                                        If Not tmpRegionRunningTemp Is Nothing Then tmpRegionRunning = tmpRegionRunningTemp

                                    End Try

                                Next

                                ' By now the running region holds the union of every face that
                                ' joined it, and it becomes one more surface.
                                Dim tmpBrep2 As hb.Brep = New hb.Brep(tmpRegionRunning)
                                tmpsurfaces.Add(tmpBrep2.Surf)

                                If tmpBrep2.Surf.GeometricExtents.MaxPoint.Z > highestPoint Then highestPoint = tmpBrep2.Surf.GeometricExtents.MaxPoint.Z


                            Catch ex As System.Exception
                                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler beim Auslesen des Objekts mit dem Handle '" & tmpOID.Handle.ToString & "'.", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                                Else
                                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error reading the object with handle '" & tmpOID.Handle.ToString & "'.", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                                End If
                                ' A failing mesh clears tmpB, so nothing is committed, but the
                                ' remaining selected objects are still read.
                                tmpB = False
                            End Try

                        ElseIf dbObj.GetType Is GetType(Region) Then
                            ' Regions are used directly, as the surface of a Brep built from them,
                            ' with no union step.
                            Dim tmpRegion As Region = DirectCast(dbObj, Region)

                            Dim tmpBrep As hb.Brep = New hb.Brep(tmpRegion)
                            tmpsurfaces.Add(tmpBrep.Surf)
                            If tmpBrep.Surf.GeometricExtents.MaxPoint.Z > highestPoint Then highestPoint = tmpBrep.Surf.GeometricExtents.MaxPoint.Z

                        Else
                            ' Other types are only recorded for the report after the commit and do
                            ' not clear tmpB.
                            tmpBadObjects.Add(dbObj.Handle.ToString)
                        End If
                    Next

                Else
                    If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        TORTERIOTools.TORTERIOMessaging.MessageAdd2("Es konnten keine Flächen auf dem Layer '" & pSourceLayer & "' gefunden werden.", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                    Else
                        TORTERIOTools.TORTERIOMessaging.MessageAdd2("Could not find surfaces on layer '" & pSourceLayer & "'.", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                    End If
                    ' A failed or empty selection counts as a failure, so the transaction,
                    ' including any clearing, is discarded.
                    tmpB = False
                End If

                If tmpB Then

                    ' Sets the common top 0.1 above the highest Z. Example: a highest max Z of
                    ' 12.4 gives a top of 12.5, so a surface topping out at 10.0 is extruded by
                    ' 2.5 and the one at 12.4 by 0.1, and every solid ends at the same height.
                    highestPoint += 0.1


                    Dim tmpVolumeFaces As New List(Of volumeFace)

                    ' The For Each casts each item to Surface, which every item added above is.
                    For Each tmpsurface As Teigha.DatabaseServices.Surface In tmpsurfaces
                        ' extrudeSurface returns Nothing on failure, and such surfaces are skipped
                        ' without a message.
                        Dim tmpSolid As Solid3d = extrudeSurface(tmpsurface, highestPoint - tmpsurface.GeometricExtents.MaxPoint.Z)

                        If Not tmpSolid Is Nothing Then
                            Dim tmpVolume As Double = tmpSolid.MassProperties.Volume

                            ' Solids with a volume under 0.001 cubic drawing units are left out of
                            ' the union.
                            If tmpVolume < 0.001 Then

                            Else
                                tmpDBO_s.Add(tmpSolid)
                            End If

                        End If

                    Next

                    Dim tmpCollectionCombined As New DBObjectCollection

                    ' Greedy union in selection order. tmpSolid accumulates, and before each union
                    ' both the accumulator and the next solid are cloned. On success both clones
                    ' are disposed. On failure the pre-attempt clone is kept as a finished result,
                    ' and the clone of the failing solid starts a new accumulator. Example: for A,
                    ' B and C, where A∪B works but adding C fails, the results are A∪B and C.
                    If tmpDBO_s.Count > 0 Then
                        Dim tmpSolid As Solid3d = tmpDBO_s(0)
                        Dim tmpLastSolid As Solid3d = Nothing
                        Dim tmpToSolid As Solid3d = Nothing
                        For i As Integer = 1 To tmpDBO_s.Count - 1
                            tmpLastSolid = tmpSolid.Clone
                            tmpToSolid = tmpDBO_s(i).Clone

                            Try
                                ' The operand tmpDBO_s(i) is consumed by the union, which is why
                                ' its clone, not the original, starts a new accumulator after a
                                ' failure.
                                tmpSolid.BooleanOperation(BooleanOperationType.BoolUnite, tmpDBO_s(i))
                                tmpLastSolid.Dispose()
                                tmpToSolid.Dispose()
                            Catch ex As System.Exception
                                tmpCollectionCombined.Add(tmpLastSolid)
                                tmpSolid = tmpToSolid
                            End Try
                        Next
                        ' The last accumulator is always added, so there is at least one result
                        ' whenever any solid passed the volume check.
                        tmpCollectionCombined.Add(tmpSolid)
                    End If


                    ' Every result is moved by pZOffset and placed on source_suffix, using the
                    ' whole suffix string without splitting it.
                    For Each tmpSolid As Solid3d In tmpCollectionCombined
                        insertOffset(tmpTrAct, tmpModelSpace, tmpSolid, pSourceLayer & "_" & pTargetLayerSuffix, pZOffset)
                    Next

                End If


                ' Handles of skipped objects are reported only after a successful commit.
                If tmpB Then
                    tmpTrAct.Commit()
                    If tmpBadObjects.Count > 0 Then
                        Dim tmpHandles As String = String.Join(";", tmpBadObjects)
                        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Objekte mit den foldenden Handles konnten nicht erfasst werden: " & tmpHandles, Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                        Else
                            TORTERIOTools.TORTERIOMessaging.MessageAdd2("Could not evaluate objects with the following handles: " & tmpHandles, Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                        End If
                    End If
                End If

            Catch ex As System.Exception
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Funktion fehlgeschlagen", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                Else
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error running function", ex, TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                End If
                tmpB = False
            Finally
                ' Disposing a transaction that was not committed discards its changes, which is
                ' how every failure path rolls back.
                If Not tmpTrAct Is Nothing Then tmpTrAct.Dispose() : tmpTrAct = Nothing
                If Not tmpAcDocLock Is Nothing Then tmpAcDocLock.Dispose() : tmpAcDocLock = Nothing
            End Try

        End If

        Return tmpB

    End Function
    ''' <summary>
    ''' Extrudes along +Z by Length with default sweep options, and returns Nothing instead of
    ''' throwing when the modeler rejects the input.
    ''' </summary>
    Private Function extrudeSurface(Surface As Teigha.DatabaseServices.Surface, Optional Length As Double = 1.0) As Solid3d
        Dim tmpSolid As New Solid3d()
        Try
            Dim options As New SweepOptions

            tmpSolid.CreateExtrudedSolid(Surface, New Vector3d(0.0, 0.0, Length), options)
        Catch ex As System.Exception
            tmpSolid = Nothing
        End Try
        Return tmpSolid
    End Function
    ''' <summary>
    ''' Moves the entity by Offset along Z, gives it the layer id returned by the shared createLayer
    ''' helper, and appends it to Space inside TrAct. With Clone False, as called here, the passed
    ''' solid itself is moved and added.
    ''' </summary>
    Private Function insertOffset(ByRef TrAct As Transaction, ByRef Space As BlockTableRecord, ByVal Entity As Entity, ByVal LayerName As String, Optional ByVal Offset As Double = 0.0, Optional ByVal Clone As Boolean = False) As Entity
        Dim tmpEntity As Entity = Entity
        If Clone Then tmpEntity = DirectCast(Entity.Clone, Entity)

        tmpEntity.TransformBy(Matrix3d.Displacement(New Vector3d(0, 0, Offset)))

        Dim tmpLayerID As ObjectId = TORTERIOAcadConn.TORTERIOAcTools.createLayer(TrAct, Space.Database, LayerName, 7, -1, 0.0, "", True, True, 0)


        tmpEntity.LayerId = tmpLayerID

        Space.AppendEntity(tmpEntity)
        ' Registering the new entity with the transaction is what makes the commit write it to the
        ' database.
        TrAct.AddNewlyCreatedDBObject(tmpEntity, True)
        Return tmpEntity
    End Function
    ''' <summary>
    ''' Erases what the shared helper selects for Layername; because the erasure runs in TrAct, it
    ''' is undone if that transaction is not committed. A Nothing collection means there is nothing
    ''' to erase.
    ''' </summary>
    Private Sub deleteFromLayer(ByRef TrAct As Transaction, ByRef Editor As Editor, ByVal Layername As String)


        Dim tmpSelectionSet As SelectionSet = TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet(Editor, Layername, True, False, "")


        Dim dbObjs As DBObjectCollection = TORTERIOAcadConn.TORTERIOAcTools.SelectionSet_to_DBObjectCollection(tmpSelectionSet, TrAct, OpenMode.ForWrite)
        If Not dbObjs Is Nothing Then
            For Each obj As DBObject In dbObjs
                ' Ensures write access before Erase.
                obj.UpgradeOpen()
                obj.Erase()
                obj.Dispose()
            Next

        End If

    End Sub

    ''' <summary>
    ''' Shown in the property grid; any string is accepted, and semicolons in it affect only which
    ''' layers are cleared.
    ''' </summary>
    <Browsable(True)>
    <DisplayName("Result Layer Suffix")>
    <Description("Suffix for the result layer that will be appended to the source layer name" & vbNewLine &
                 "Suffix für den Layer der für das Endergebnis generiert wird.")>
    <Category("Function-Details")>
    Property TargetLayer As String
        Get
            Return pTargetLayerSuffix
        End Get
        Set(value As String)
            pTargetLayerSuffix = value
        End Set
    End Property

    ''' <summary>
    ''' A negative value moves the results down; the offset is applied after the extrusion height is
    ''' fixed, so it does not change the thickness.
    ''' </summary>
    <Browsable(True)>
    <DisplayName("Z Offset")>
    <Description("Distance the result will be offset by on the Z-axis" & vbNewLine &
                 "Distanz, um welche das Endergebnis auf der Z-Achse verschoben wird.")>
    <Category("Function-Details")>
    Property ZOffset As Double
        Get
            Return pZOffset
        End Get
        Set(value As Double)
            pZOffset = value
        End Set
    End Property

    ''' <summary>
    ''' Read only at the start of SurfaceToSolid, before any source object is selected.
    ''' </summary>
    <Browsable(True)>
    <DisplayName("Delete Existing")>
    <Description("Solids that already exist on the result layer will be deleted" & vbNewLine &
                 "Körper welche bereits auf dem Endergebnis-Layer liegen werden gelöscht.")>
    <Category("Function-Details")>
    Property DeleteExisting As Boolean
        Get
            Return pDeleteExisting
        End Get
        Set(value As Boolean)
            pDeleteExisting = value
        End Set
    End Property


    ''' <summary>
    ''' Compared as the exact layer name in the selection filter and used as the prefix of the
    ''' result layer name.
    ''' </summary>
    <Browsable(True)>
    <DisplayName("Source Layer")>
    <Description("Surfaces from this layer will used for this function" & vbNewLine &
                 "Flächen von diesem Layer werden für diese Funktion verwendet.")>
    <Category("Function-Details")>
    Public Property SourceLayer As String
        Get
            Return pSourceLayer
        End Get
        Set(value As String)
            pSourceLayer = value
        End Set
    End Property

End Class
