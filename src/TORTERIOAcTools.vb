Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

Namespace Global.TORTERIO.TORTERIOAcadConn

    ''' <summary>
    ''' Drawing helpers: spaces, selections, attributes and angles. They work on the database and
    ''' transaction handed in, so side databases without a document work too.
    ''' </summary>
    Public Module TORTERIOAcTools

        '--------------------------------------------------------------- spaces and tables

        Public Function getModelSpace(ByVal tr As Transaction, ByVal db As Database, ByVal mode As OpenMode) As BlockTableRecord
            Dim bt As BlockTable = tr.GetObject(db.BlockTableId, OpenMode.ForRead)
            Return tr.GetObject(bt(BlockTableRecord.ModelSpace), mode)
        End Function

        ''' <summary>The id of the database's model space, read in a transaction of its own (side databases too).</summary>
        Public Function getModelSpaceID(ByVal db As Database) As ObjectId
            Using tr As Transaction = db.TransactionManager.StartTransaction()
                Return getModelSpace(tr, db, OpenMode.ForRead).ObjectId
            End Using
        End Function

        ''' <summary>The space that is current in the database (model space or the current layout).</summary>
        Public Function getActiveSpace(ByVal tr As Transaction, ByVal db As Database, ByVal mode As OpenMode) As BlockTableRecord
            Return tr.GetObject(db.CurrentSpaceId, mode)
        End Function

        ''' <summary>The block definition with the name, opened in the mode; Nothing when the drawing has none.</summary>
        Public Function getBlockDef(ByVal tr As Transaction, ByVal db As Database, ByVal blockName As String, ByVal mode As OpenMode) As BlockTableRecord
            Dim id As ObjectId = TORTERIO.CBox.CBoxToolsCAD.getBlockDefByBlockName(blockName, False, False, db, tr)
            Return If(id.IsNull, Nothing, tr.GetObject(id, mode))
        End Function

        ''' <summary>The ids of all references of the named block, nested ones too; empty when there are none.</summary>
        Public Function getBlockRefsByName(ByVal tr As Transaction, ByVal db As Database, ByVal blockName As String) As ObjectIdCollection
            Dim ids As New ObjectIdCollection
            Dim bt As BlockTable = tr.GetObject(db.BlockTableId, OpenMode.ForRead)
            If Not bt.Has(blockName) Then Return ids
            Dim defId As ObjectId = bt(blockName)
            For Each btrId As ObjectId In bt
                Dim btr As BlockTableRecord = tr.GetObject(btrId, OpenMode.ForRead)
                For Each id As ObjectId In btr
                    Dim br As BlockReference = TryCast(tr.GetObject(id, OpenMode.ForRead), BlockReference)
                    If br IsNot Nothing AndAlso br.BlockTableRecord = defId Then ids.Add(id)
                Next
            Next
            Return ids
        End Function

        ''' <summary>The layer record of that name, opened in the mode; Nothing when the drawing lacks it.</summary>
        Public Function getLayerDef(ByVal tr As Transaction, ByVal db As Database, ByVal layerName As String, ByVal mode As OpenMode) As LayerTableRecord
            Dim lt As LayerTable = tr.GetObject(db.LayerTableId, OpenMode.ForRead)
            If Not lt.Has(layerName) Then Return Nothing
            Return tr.GetObject(lt(layerName), mode)
        End Function

        ''' <summary>The name of the entity's layer.</summary>
        Public Function getLayerNameFromObject(ByVal tr As Transaction, ByVal id As ObjectId) As String
            Dim ent As Entity = tr.GetObject(id, OpenMode.ForRead)
            Return ent.Layer
        End Function

        ''' <summary>The object with the handle (hex text), opened in the mode, erased ones too; Nothing for an unknown handle.</summary>
        Public Function getObjectByHandle(ByVal tr As Transaction, ByVal db As Database, ByVal handleHex As String, ByVal mode As OpenMode) As DBObject
            Dim value As Long
            If Not Long.TryParse(handleHex, Globalization.NumberStyles.HexNumber, Globalization.CultureInfo.InvariantCulture, value) Then Return Nothing
            Dim id As ObjectId
            Try
                id = db.GetObjectId(False, New Handle(value), 0)
            Catch ex As System.Exception
                Return Nothing
            End Try
            Return tr.GetObject(id, mode, True)
        End Function

        ''' <summary>
        ''' The id of the layer, made with the colour index when the drawing lacks it (through
        ''' CBoxToolsCAD.createLayer); a null id when it cannot be made.
        ''' </summary>
        Public Function createLayer(ByVal tr As Transaction, ByVal db As Database, ByVal name As String, ByVal colorIndex As Short, ByVal reserved5 As Integer,
                                    ByVal reserved6 As Double, ByVal reserved7 As String, ByVal reserved8 As Boolean, ByVal reserved9 As Boolean, ByVal reserved10 As Integer) As ObjectId
            Dim lt As LayerTable = tr.GetObject(db.LayerTableId, OpenMode.ForRead)
            If lt.Has(name) Then Return lt(name)
            Dim id As ObjectId = TORTERIO.CBox.CBoxToolsCAD.createLayer(tr, db, name, False)
            If id.IsValid Then CType(tr.GetObject(id, OpenMode.ForWrite), LayerTableRecord).Color = Teigha.Colors.Color.FromColorIndex(Teigha.Colors.ColorMethod.ByAci, colorIndex)
            Return id
        End Function

        '--------------------------------------------------------------- selections

        ''' <summary>The user's selection (askUser, with the prompt) or all entities that pass the filter; Nothing when none.</summary>
        Private Function SelectEntities(ByVal ed As Editor, ByVal filter As SelectionFilter, ByVal askUser As Boolean, ByVal prompt As String) As SelectionSet
            Dim res As PromptSelectionResult
            If askUser Then
                Dim opts As New PromptSelectionOptions
                If prompt <> "" Then opts.MessageForAdding = prompt
                res = ed.GetSelection(opts, filter)
            Else
                res = ed.SelectAll(filter)
            End If
            Return If(res.Status = PromptStatus.OK, res.Value, Nothing)
        End Function

        ''' <summary>Entities on layers matching the pattern, picked by the user or all of them; Nothing when none.</summary>
        Public Function getSelectionSet(ByVal ed As Editor, ByVal layerPattern As String, ByVal reserved As Boolean, ByVal askUser As Boolean, Optional ByVal prompt As String = "") As SelectionSet
            Return SelectEntities(ed, New SelectionFilter({New TypedValue(DxfCode.LayerName, layerPattern)}), askUser, prompt)
        End Function

        ''' <summary>What the user picks, on layers matching the filter ("" for any layer); Nothing when none.</summary>
        Public Function getSelectionSet_byUser(ByVal ed As Editor, ByVal prompt As String, ByVal reserved As Boolean, ByVal layerFilter As String) As SelectionSet
            Return SelectEntities(ed, If(layerFilter = "", Nothing, New SelectionFilter({New TypedValue(DxfCode.LayerName, layerFilter)})), True, prompt)
        End Function

        ''' <summary>The ids of what the user picks, on layers matching the filter ("" for any layer); Nothing when none.</summary>
        Public Function getSelectionSet_byUser_asIDs(ByVal ed As Editor, ByVal prompt As String, ByVal reserved As Boolean, ByVal layerFilter As String) As ObjectIdCollection
            Return SelectionSet_to_ObjectIDCollection(getSelectionSet_byUser(ed, prompt, reserved, layerFilter))
        End Function

        ''' <summary>Entities whose type matches ("Text,MText", "*TEXT") on layers matching the pattern; Nothing when none.</summary>
        Public Function getSelectionSet_ByObjectType(ByVal ed As Editor, ByVal typeFilter As String, ByVal layerPattern As String, ByVal reserved As Boolean, ByVal askUser As Boolean, ByVal prompt As String) As SelectionSet
            Return SelectEntities(ed, New SelectionFilter({New TypedValue(DxfCode.Start, typeFilter), New TypedValue(DxfCode.LayerName, layerPattern)}), askUser, prompt)
        End Function

        ''' <summary>References of blocks whose name matches, on layers matching the pattern; Nothing when none.</summary>
        Public Function getSelectionSet_ByBlockNames(ByVal ed As Editor, ByVal blockPattern As String, ByVal layerPattern As String, ByVal reserved As Boolean, ByVal askUser As Boolean, ByVal prompt As String) As SelectionSet
            Return SelectEntities(ed, New SelectionFilter({New TypedValue(DxfCode.Start, "INSERT"), New TypedValue(DxfCode.BlockName, blockPattern),
                                                          New TypedValue(DxfCode.LayerName, layerPattern)}), askUser, prompt)
        End Function

        ''' <summary>The ids of references of blocks whose name matches, on layers matching the pattern, placed directly in model or paper space; never Nothing.</summary>
        Public Function getDBObjIDCol_ByBlockNamesLayoutsOnly(ByVal doc As Document, ByVal blockPattern As String, ByVal layerPattern As String) As ObjectIdCollection
            Return If(SelectionSet_to_ObjectIDCollection(getSelectionSet_ByBlockNames(doc.Editor, blockPattern, layerPattern, True, False, "")), New ObjectIdCollection)
        End Function

        ''' <summary>The selected objects, opened in the mode; Nothing for no selection.</summary>
        Public Function SelectionSet_to_DBObjectCollection(ByVal ss As SelectionSet, ByVal tr As Transaction, ByVal mode As OpenMode) As DBObjectCollection
            If ss Is Nothing Then Return Nothing
            Dim objs As New DBObjectCollection
            For Each id As ObjectId In ss.GetObjectIds()
                objs.Add(tr.GetObject(id, mode))
            Next
            Return objs
        End Function

        ''' <summary>The ids of the selected objects; Nothing for no selection.</summary>
        Public Function SelectionSet_to_ObjectIDCollection(ByVal ss As SelectionSet) As ObjectIdCollection
            Return If(ss Is Nothing, Nothing, New ObjectIdCollection(ss.GetObjectIds()))
        End Function

        ''' <summary>The ids of the curves on the layer: all of them (allOnLayer) or those the user picks; never Nothing.</summary>
        Public Function selectMultipleCurves(ByVal doc As Document, ByVal prompt As String, ByVal layer As String, ByVal allOnLayer As Boolean,
                                             ByVal reserved5 As Boolean, ByVal reserved6 As Boolean, ByVal reserved7 As Boolean, ByVal reserved8 As Boolean, ByVal reserved9 As Boolean) As ObjectIdCollection
            Dim filter As New SelectionFilter({New TypedValue(DxfCode.Start, "LINE,LWPOLYLINE,POLYLINE,CIRCLE,ARC,ELLIPSE,SPLINE"), New TypedValue(DxfCode.LayerName, layer)})
            Return If(SelectionSet_to_ObjectIDCollection(SelectEntities(doc.Editor, filter, Not allOnLayer, prompt)), New ObjectIdCollection)
        End Function

        Public Function selectMultipleCurves(ByVal tr As Transaction, ByVal doc As Document, ByVal prompt As String, ByVal layer As String, ByVal allOnLayer As Boolean, ByVal mode As OpenMode,
                                             ByVal reserved7 As Boolean, ByVal reserved8 As Boolean, ByVal reserved9 As Boolean, ByVal reserved10 As Boolean) As ObjectIdCollection
            Return selectMultipleCurves(doc, prompt, layer, allOnLayer, reserved7, reserved8, reserved9, reserved10, False)
        End Function

        ''' <summary>The entity the user picks (nested: also one inside a block) that passes the test, opened in the mode; a pick that fails it asks again. Nothing on cancel or an empty answer.</summary>
        Private Function PickEntity(ByVal tr As Transaction, ByVal ed As Editor, ByVal prompt As String, ByVal nested As Boolean, ByVal accept As Func(Of DBObject, Boolean), ByVal mode As OpenMode) As DBObject
            Do
                Dim res As PromptEntityResult = If(nested, ed.GetNestedEntity(New PromptNestedEntityOptions(prompt)), ed.GetEntity(prompt))
                If res.Status = PromptStatus.Cancel OrElse res.Status = PromptStatus.None Then Return Nothing
                If res.Status = PromptStatus.OK AndAlso accept(tr.GetObject(res.ObjectId, OpenMode.ForRead)) Then Return tr.GetObject(res.ObjectId, mode)
            Loop
        End Function

        ''' <summary>One entity the user picks whose class name ("AcDbText") is one of the names; Nothing on cancel.</summary>
        Public Function selectSingle_byGeomName(ByVal tr As Transaction, ByVal doc As Document, ByVal prompt As String, ByVal classNames As String(), ByVal mode As OpenMode, ByVal reserved As Boolean) As DBObject
            Return PickEntity(tr, doc.Editor, prompt, False, Function(o) classNames.Contains(o.ObjectClass.Name, StringComparer.OrdinalIgnoreCase), mode)
        End Function

        ''' <summary>One curve the user picks; Nothing on cancel.</summary>
        Public Function selectSingleCurve(ByVal tr As Transaction, ByVal doc As Document, ByVal prompt As String, ByVal mode As OpenMode, ByVal reserved As Boolean) As Curve
            Return PickEntity(tr, doc.Editor, prompt, False, Function(o) TypeOf o Is Curve, mode)
        End Function

        ''' <summary>One entity, also inside a block, whose class name matches the wildcard ("*LINE*"); Nothing on cancel.</summary>
        Public Function selectSingleNested_byGeomName(ByVal tr As Transaction, ByVal doc As Document, ByVal prompt As String, ByVal classPattern As String, ByVal mode As OpenMode,
                                                      ByVal reserved6 As String, ByVal reserved7 As Double()) As DBObject
            Return PickEntity(tr, doc.Editor, prompt, True, Function(o) o.ObjectClass.Name.ToUpper Like classPattern.ToUpper, mode)
        End Function

        ''' <summary>The point the user gives; True when one was given.</summary>
        Public Function getPoint(ByVal ed As Editor, ByVal prompt As String, ByRef pnt As Point3d) As Boolean
            Dim res As PromptPointResult = ed.GetPoint(prompt)
            If res.Status = PromptStatus.OK Then pnt = res.Value
            Return res.Status = PromptStatus.OK
        End Function

        '--------------------------------------------------------------- attributes

        ''' <summary>The attribute reference with the tag (any case), opened in the mode, also on a locked layer; Nothing when there is none.</summary>
        Public Function BlockRefGetAttRef(ByVal tr As Transaction, ByVal attCol As AttributeCollection, ByVal tag As String, ByVal mode As OpenMode) As AttributeReference
            For Each id As ObjectId In attCol
                Dim att As AttributeReference = tr.GetObject(id, OpenMode.ForRead)
                If String.Equals(att.Tag, tag, StringComparison.OrdinalIgnoreCase) Then Return tr.GetObject(id, mode, False, True)
            Next
            Return Nothing
        End Function

        ''' <summary>The tag's text; "" when the tag is missing.</summary>
        Public Function BlockRefGetAttValue(ByVal tr As Transaction, ByVal attCol As AttributeCollection, ByVal tag As String) As String
            Dim att As AttributeReference = BlockRefGetAttRef(tr, attCol, tag, OpenMode.ForRead)
            Return If(att Is Nothing, "", att.TextString)
        End Function

        ''' <summary>Sets the tag's text; a missing tag is left alone.</summary>
        Public Sub BlockRefSetAttValue(ByVal tr As Transaction, ByVal attCol As AttributeCollection, ByVal tag As String, ByVal value As String, ByVal reserved5 As Boolean, ByVal reserved6 As Boolean)
            Dim att As AttributeReference = BlockRefGetAttRef(tr, attCol, tag, OpenMode.ForWrite)
            If att IsNot Nothing Then att.TextString = value
        End Sub

        '--------------------------------------------------------------- extents

        ''' <summary>The world box of the block's geometry without the attributes; False when it has none.</summary>
        Public Function getBlockRefExtentsWithoutAttReferences(ByVal blockRef As BlockReference, ByRef minPt As Point3d, ByRef maxPt As Point3d) As Boolean
            Dim found As Boolean = False
            Dim box As Extents3d
            Using parts As New DBObjectCollection
                blockRef.Explode(parts)
                For Each part As DBObject In parts
                    Dim ent As Entity = TryCast(part, Entity)
                    If ent IsNot Nothing AndAlso Not TypeOf ent Is AttributeDefinition Then
                        Try
                            If found Then box.AddExtents(ent.GeometricExtents) Else box = ent.GeometricExtents
                            found = True
                        Catch ex As System.Exception
                        End Try
                    End If
                    part.Dispose()
                Next
            End Using
            If found Then
                minPt = box.MinPoint
                maxPt = box.MaxPoint
            End If
            Return found
        End Function

        ''' <summary>The world box of the reference, with its attributes (withAttributes) or without; False when it has none.</summary>
        Public Function getBlockRefExtents(ByVal tr As Transaction, ByVal blockRef As BlockReference, ByVal withAttributes As Boolean,
                                           ByRef minPt As Point3d, ByRef maxPt As Point3d, ByVal reserved As Boolean) As Boolean
            If Not withAttributes Then Return getBlockRefExtentsWithoutAttReferences(blockRef, minPt, maxPt)
            Try
                Dim box As Extents3d = blockRef.GeometricExtents
                minPt = box.MinPoint
                maxPt = box.MaxPoint
                Return True
            Catch ex As System.Exception
                Return False
            End Try
        End Function

        '--------------------------------------------------------------- angles

        ''' <summary>The angle of p1 to p2 in plan, in radians (-pi to pi).</summary>
        Public Function getAngle(ByVal p1 As Point3d, ByVal p2 As Point3d) As Double
            Return Math.Atan2(p2.Y - p1.Y, p2.X - p1.X)
        End Function

        Public Function getAngle(ByVal p1 As Point2d, ByVal p2 As Point2d) As Double
            Return Math.Atan2(p2.Y - p1.Y, p2.X - p1.X)
        End Function

        ''' <summary>The point at the distance from the base point in the direction of the angle (radians) in plan.</summary>
        Public Function getPolarPoint(ByVal basePnt As Point3d, ByVal dist As Double, ByVal angle As Double) As Point3d
            Return New Point3d(basePnt.X + dist * Math.Cos(angle), basePnt.Y + dist * Math.Sin(angle), basePnt.Z)
        End Function

        ''' <summary>newAngle - oldAngle, brought into (-pi, pi].</summary>
        Public Function getAngleDiff(ByVal newAngle As Double, ByVal oldAngle As Double) As Double
            Dim d As Double = newAngle - oldAngle
            While d > Math.PI
                d -= 2 * Math.PI
            End While
            While d <= -Math.PI
                d += 2 * Math.PI
            End While
            Return d
        End Function

    End Module

End Namespace
