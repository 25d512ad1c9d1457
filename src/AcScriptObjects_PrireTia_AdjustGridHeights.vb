' Sets the Z of every inside cell of a grid, which an earlier grid-building step stored in
' cSharedData, from the heights of depth markers the user selects on the circle layer. Only
' markers whose centre lies inside the border outline found on the border layer take part. Each
' selected entity is wrapped in myBlowCurve, which reduces a block, circle, point or curve to an
' outline, a lazily computed centre and 2D distance helpers. For each cell, getClosestCurves picks
' up to CircleCount nearest markers within InfluenceRadius, getNewZ turns them into a height by
' formula 1 or 2, and the cell's Pnt and RefPntList are overwritten in place. Cells are handled
' row by row, in parallel within a row when Multithread is set. Only once all heights are known is
' the overall Z range passed to each cell's getColor; in debug mode a point per cell is then added
' and the transaction is committed.
Imports System.IO.Path
Imports System.Tuple
Imports System.Drawing

Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput
Imports Bricscad.Runtime
Imports Bricscad.Colors
Imports Bricscad.BoundaryRepresentation
Imports Bricscad.Windows


Imports Teigha.Colors
Imports Teigha.Runtime
Imports Teigha.DatabaseServices
Imports Teigha.ApplicationServices
Imports Teigha.Geometry
Imports Teigha.EditorInput

Imports BricscadDb = Teigha.DatabaseServices
Imports BricscadApp = Bricscad.ApplicationServices.Application
Imports TeighaDb = Teigha.DatabaseServices

Imports TORTERIO.TORTERIOAcadConn
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcTools

Imports TORTERIO.TORTERIOTools
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging

''' <summary>
''' Overrides the base class members for names, descriptions and group, exposes the Function-Details
''' properties that feed adjustGridHeights, and enters through executeFunction.
''' </summary>
<Serializable()> Public Class AcScriptObjects_PrireTia_AdjustGridHeights : Inherits CBoxBase
    ''' <summary>
    ''' Set from cSharedData.Arr at the start of adjustGridHeights. Its elements are changed in
    ''' place, so the new heights and reference lists end up in the same objects that the shared
    ''' data holds.
    ''' </summary>
    Private pSharedPntArray As AcScriptObjects_PrireTia_CreateGrid.myArrayPnt(,)
    ''' <summary>
    ''' When true, adjustGridHeights creates the layer CBoxGridAdjustDebug and adds one DBPoint per
    ''' inside cell at its adjusted position, coloured with the cell's Color.
    ''' </summary>
    Private pDebug As Boolean = False
    ''' <summary>
    ''' In getNewZ, 1 selects inverse-distance weighting by marker centre; any other value,
    ''' including the default 2, selects the containment-based rule with weighting by outline
    ''' distance.
    ''' </summary>
    Private pFormulaSwitch As Integer = 2

    ''' <summary>
    ''' 0 switches the radius filter in getClosestCurves off; a positive value keeps only markers
    ''' whose 2D outline distance from the cell is at most this value.
    ''' </summary>
    Private pInfluenceRadius As Double = 0
    ''' <summary>
    ''' Layer filter for the user selection of depth markers in adjustGridHeights; objects on other
    ''' layers are never considered.
    ''' </summary>
    Private pCircleLayerName As String = "CBoxExcelPnt"
    Private pGridLayerName As String = "CBoxRasterBlock"
    Private pGridBorderLayerName As String = "CBoxRasterBorder"
    ''' <summary>
    ''' Attribute tag whose value becomes a marker's ID, read only for block references; when empty,
    ''' every ID stays empty.
    ''' </summary>
    Private pDepthPointIDAttrName As String = ""
    Private pGridRefPntListAttrName As String = ""
    ''' <summary>
    ''' Upper limit on the number of markers used per cell, passed to getClosestCurves; the
    ''' CircleCount setter keeps it above 0.
    ''' </summary>
    Private pCircleCount As Integer = 5
    Private pMinColor As System.Drawing.Color
    Private pMaxColor As System.Drawing.Color

    Private pCopyResult As Boolean = False
    Private pCopyToLayer As String = ""
    ''' <summary>
    ''' The min and max colours are held as separate byte channels, with defaults 255,255,0 for the
    ''' minimum and 255,0,0 for the maximum; the Color properties below are built from them on every
    ''' read.
    ''' </summary>
    Private pMinColorRGB_R As Byte = 255
    Private pMinColorRGB_G As Byte = 255
    Private pMinColorRGB_B As Byte = 0
    Private pMaxColorRGB_R As Byte = 255
    Private pMaxColorRGB_G As Byte = 0
    Private pMaxColorRGB_B As Byte = 0

    ''' <summary>
    ''' Chooses the row-by-row Parallel.For path in adjustGridHeights over the plain For Each path;
    ''' both apply the same per-cell logic to the same cells.
    ''' </summary>
    Private pMultithread As Boolean = True
    ''' <summary>
    ''' Subtracted from Environment.ProcessorCount to cap parallelism, with a floor of 1: 8
    ''' processors and 2 excluded give 6 concurrent cells, and 2 processors and 4 excluded still
    ''' give 1.
    ''' </summary>
    Private pExcludedCores As Integer = 2

    Private pSectionHeight As Double = 0.5

    ''' <summary>
    ''' Wraps a drawing entity with its id and the centre of its geometric extents, kept once as
    ''' read and once with Z set to 0. The angle and evaluation members only store what callers set.
    ''' </summary>
    Friend Class myGridObject
        Private pDBObj As DBObject
        Private pObjID As ObjectId
        Private pCenterPnt3D As Point3d
        Private pCenterPnt2D As Point3d
        Private pID As String
        Private pNextMinAng As Integer
        Private pNextMaxAng As Integer
        Private pIsEvaluated As Boolean

        ''' <summary>
        ''' getCenter reads GeometricExtents, so DBObj must be an Entity with valid extents. The
        ''' flattened centre is fixed here, while Pnt3D can be reassigned later without changing
        ''' Pnt2D.
        ''' </summary>
        Sub New(DBObj As DBObject, ID As String)
            pDBObj = DBObj
            pObjID = DBObj.Id
            pCenterPnt3D = getCenter(DBObj)
            pCenterPnt2D = New Point3d(pCenterPnt3D.X, pCenterPnt3D.Y, 0)
            pID = ID
            pIsEvaluated = False
        End Sub

        Friend ReadOnly Property DBObj As DBObject
            Get
                Return pDBObj
            End Get
        End Property

        Friend ReadOnly Property ObjID As ObjectId
            Get
                Return pObjID
            End Get
        End Property

        Friend Property Pnt3D As Point3d
            Get
                Return pCenterPnt3D
            End Get
            Set(value As Point3d)
                pCenterPnt3D = value
            End Set
        End Property

        Friend ReadOnly Property Pnt2D As Point3d
            Get
                Return pCenterPnt2D
            End Get
        End Property

        Friend ReadOnly Property ID As String
            Get
                Return pID
            End Get
        End Property

        Friend Property NextMinAng As Integer
            Get
                Return pNextMinAng
            End Get
            Set(value As Integer)
                pNextMinAng = value
            End Set
        End Property

        Friend Property NextMaxAng As Integer
            Get
                Return pNextMaxAng
            End Get
            Set(value As Integer)
                pNextMaxAng = value
            End Set
        End Property

        Friend Property isEvaluated As Boolean
            Get
                Return pIsEvaluated
            End Get
            Set(value As Boolean)
                pIsEvaluated = value
            End Set
        End Property

        ''' <summary>
        ''' Returns the midpoint of the extents box, MinPoint plus half the diagonal. For example,
        ''' extents (0,0,0) to (4,2,6) give (2,1,3). A polyline gets the same box midpoint again, so
        ''' every entity type ends with the centre of its extents.
        ''' </summary>
        Private Function getCenter(Entity As Entity) As Point3d
            Dim myCenter As Point3d = Point3d.Origin
            Dim ext As Extents3d = Entity.GeometricExtents
            myCenter = ext.MinPoint + ((ext.MaxPoint - ext.MinPoint) / 2)

            Dim myPolyline As Polyline = TryCast(Entity, Polyline)
            If myPolyline Is Nothing Then
                Dim myDBObjCol As New DBObjectCollection
                Dim myBlk As BlockReference = TryCast(Entity, BlockReference)
                If Not myBlk Is Nothing Then
                End If
            End If
            If Not myPolyline Is Nothing Then
                ext = myPolyline.GeometricExtents
                myCenter = ext.MinPoint + ((ext.MaxPoint - ext.MinPoint) / 2)
            End If

            Return myCenter
        End Function
    End Class
    ''' <summary>
    ''' One depth marker: an outline curve (for a block, the largest closed curve inside it), an
    ''' optional DBPoint, an ID from an attribute, and a centre whose Z is the height the marker
    ''' contributes. The centre, projected curve and extents are computed on first use and then
    ''' cached.
    ''' </summary>
    Friend Class myBlowCurve
        Private pBaseItem As DBObject = Nothing
        Private pCurve As Curve = Nothing
        Private pCurve2D As Curve = Nothing
        Private pRegion As TeighaDb.Region = Nothing
        Private pRegionCenter As Point3d
        ''' <summary>
        ''' Once true, Center returns pRegionCenter without further work, even when evaluation
        ''' failed and that field still holds its default.
        ''' </summary>
        Private pRegionEvaluated As Boolean = False
        Private pIsCircle As Boolean = False
        Private pCircleRadius As Double
        Private pCircleCenter2D As Point3d
        Private pCircleCenter3D As Point3d
        Private pCenterPoint As DBPoint = Nothing
        ''' <summary>
        ''' Set only by the fallback in Center. When true, getDist2D and getDist2DEXT measure to the
        ''' centre instead of to the outline.
        ''' </summary>
        Private pIsPoint As Boolean
        Private pExtents As TeighaDb.Extents3d = New TeighaDb.Extents3d
        Private pExtentsEvaluated As Boolean = False
        Private pExtentsSize As Double = 0
        ''' <summary>
        ''' Starts true and is cleared only when Center finds neither a centroid nor a point.
        ''' getNewZ skips invalid markers in its weighted sums and counts an invalid contained
        ''' marker's Z as 0.
        ''' </summary>
        Private pIsValid As Boolean = True
        Private pHandle As BricscadDb.Handle
        Private pID As String = ""

        ''' <summary>
        ''' The exact runtime type decides what is kept: an exact BlockReference is exploded, an
        ''' exact Circle fills the circle fields, a DBPoint supplies only the point, any other Curve
        ''' becomes the outline, and anything else is reported and leaves the marker with neither
        ''' outline nor point.
        ''' </summary>
        Sub New(ByRef TrAct As TeighaDb.Transaction, ByRef BlowItem As BricscadDb.DBObject, ID_AttributeTag As String)

            pBaseItem = BlowItem

            If BlowItem.GetType.Equals(GetType(BricscadDb.BlockReference)) Then
                'ID evaluieren
                Dim myBlowObjs As New DBObjectCollection
                Dim myBlowBlock As BlockReference = BlowItem
                ' With an empty tag the ID stays empty, which later produces empty entries that
                ' the reference-list cleanup in adjustGridHeights collapses.
                If Not String.IsNullOrEmpty(ID_AttributeTag) Then
                    pID = BlockRefGetAttValue(TrAct, myBlowBlock.AttributeCollection, ID_AttributeTag)
                End If

                ' The loop keeps the closed curve with the largest Area among the block's exploded
                ' entities. Starting from Double.MinValue lets even a zero-area closed curve
                ' qualify. Every DBPoint met becomes the centre point, with a later one replacing
                ' an earlier one.
                myBlowBlock.Explode(myBlowObjs)
                Dim myActCrc As BricscadDb.Curve = Nothing
                Dim myLargestArea As Double = Double.MinValue
                For Each entObj As BricscadDb.DBObject In myBlowObjs
                    ' An entity whose type test or Area throws is skipped, so one unreadable piece
                    ' does not discard the rest of the block.
                    Try
                        Dim iCrc As BricscadDb.Curve = TryCast(entObj, BricscadDb.Curve)
                        If Not iCrc Is Nothing AndAlso iCrc.Closed Then
                            If iCrc.Area > myLargestArea Then
                                myLargestArea = iCrc.Area
                                myActCrc = iCrc
                            End If
                        Else
                            Dim iPnt As BricscadDb.DBPoint = TryCast(entObj, BricscadDb.DBPoint)
                            If Not iPnt Is Nothing Then
                                pCenterPoint = iPnt
                            End If
                        End If
                    Catch ex As System.Exception

                    End Try
                Next

                ' Without a closed curve, pCurve stays Nothing and only the DBPoint, if any, can
                ' give this marker a centre.
                If Not myActCrc Is Nothing Then
                    pCurve = myActCrc
                    ' A circle outline also records its radius and centres, so Center can return
                    ' the circle centre directly without building a region.
                    If TypeOf pCurve Is Circle Then
                        Dim myCircle As Circle = pCurve
                        pCircleRadius = myCircle.Radius
                        pCircleCenter2D = New Point3d(myCircle.Center.X, myCircle.Center.Y, 0)
                        pCircleCenter3D = New Point3d(myCircle.Center.X, myCircle.Center.Y, myCircle.Center.Z)
                        pIsCircle = True
                    End If
                End If

            ElseIf BlowItem.GetType.Equals(GetType(BricscadDb.Circle)) Then
                Dim myCircle As BricscadDb.Circle = BlowItem
                pCircleRadius = myCircle.Radius
                pCircleCenter2D = New Point3d(myCircle.Center.X, myCircle.Center.Y, 0)
                pCircleCenter3D = New Point3d(myCircle.Center.X, myCircle.Center.Y, myCircle.Center.Z)
                pIsCircle = True
                pCurve = BlowItem

            ElseIf TypeOf BlowItem Is BricscadDb.DBPoint Then
                pCenterPoint = BlowItem

            ElseIf TypeOf BlowItem Is BricscadDb.Curve Then
                pCurve = BlowItem
            Else
                ' The message language follows whether LanguageCodeShort starts with DE; the same
                ' test picks the language of every text in this class.
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    TORTERIOMessaging.MessageAdd2("Kurve konnte nicht evaluiert werden, unbekannter Objekttyp.")
                Else
                    TORTERIOMessaging.MessageAdd2("Curve could not be evaluated, unknown object type.")
                End If
            End If
        End Sub

        Friend ReadOnly Property ID As String
            Get
                Return pID
            End Get
        End Property

        Friend ReadOnly Property isValid As Boolean
            Get
                Return pIsValid
            End Get
        End Property

        ''' <summary>
        ''' Circles return their stored centre. Any other outline is turned into a Region once, and
        ''' its Centroid is read through the COM object by reflection. After the first call the
        ''' result, or the failure, is cached through pRegionEvaluated.
        ''' </summary>
        Friend ReadOnly Property Center As Point3d
            Get
                If pIsCircle Then
                    Return pCircleCenter3D
                Else
                    If pRegionEvaluated Then
                        Return pRegionCenter
                    Else
                        Try
                            If pRegion Is Nothing Then
                                Dim CrcCollection As New BricscadDb.DBObjectCollection
                                CrcCollection.Add(pCurve)
                                ' CreateFromCurves can return one region per closed loop; only the
                                ' first one is used for the centroid.
                                Dim RegionColl As BricscadDb.DBObjectCollection = TeighaDb.Region.CreateFromCurves(CrcCollection)
                                If Not RegionColl Is Nothing Then
                                    pRegion = RegionColl(0)
                                End If

                                ' The flag is set before the centroid is read, so later calls
                                ' return pRegionCenter even if the read below fails.
                                pRegionEvaluated = True
                            End If


                            If Not pRegion Is Nothing Then
                                Dim RegionAcadObj = pRegion.AcadObject
                                ' Centroid is read by late binding on AcadObject as a Double
                                ' array, whose first three entries become X, Y and Z of the cached
                                ' centre.
                                Dim mtrVals As Double() = RegionAcadObj.GetType.InvokeMember("Centroid", Reflection.BindingFlags.GetProperty, Nothing, RegionAcadObj, Nothing)
                                pRegionCenter = New Point3d(mtrVals(0), mtrVals(1), mtrVals(2))
                                Return pRegionCenter
                            End If

                        Catch ex As System.Exception
                            ' When building the region or reading the centroid throws, the
                            ' marker's DBPoint gives the centre, and pIsPoint switches the
                            ' distance helpers to centre distance. Assigning to Center inside its
                            ' own getter sets the value this call returns.
                            If Not pCenterPoint Is Nothing Then
                                pRegionCenter = pCenterPoint.Position
                                pIsPoint = True
                                Center = pCenterPoint.Position
                            Else
                                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                                    TORTERIOMessaging.MessageAdd2("Kurven Mittelpunkt konnte nicht evaluiert werden.")
                                Else
                                    TORTERIOMessaging.MessageAdd2("Curve center could not be evaluated.")
                                End If

                                ' With no point either, the marker is marked invalid. This call
                                ' then returns the default Point3d, and every later call returns
                                ' it through the cache.
                                pIsValid = False

                            End If
                        End Try
                        pRegionEvaluated = True

                    End If
                End If

            End Get
        End Property

        ''' <summary>
        ''' Needs a non-Nothing pCurve. The projection along the Z axis onto a default Plane is
        ''' built once, and every later read returns the same object.
        ''' </summary>
        Friend ReadOnly Property Curve2D As Curve
            Get
                ' Parallel tasks share the marker, so it is projected once, under a lock.
                SyncLock Me
                    If pCurve2D Is Nothing Then
                        pCurve2D = pCurve.GetProjectedCurve(New Plane, Vector3d.ZAxis)
                    End If
                End SyncLock

                Return pCurve2D
            End Get
        End Property

        ''' <summary>
        ''' The extents of the projected curve are cached under the same lock as Curve2D. SyncLock
        ''' is re-entrant for the thread that already holds it, so reading Curve2D inside the lock
        ''' does not deadlock.
        ''' </summary>
        Friend ReadOnly Property Ext2D As Extents3d
            Get
                SyncLock Me
                    If Not pExtentsEvaluated Then
                        pExtents = Curve2D.GeometricExtents
                        pExtentsEvaluated = True
                    End If
                End SyncLock

                Return pExtents
            End Get
        End Property

        ''' <summary>
        ''' The diagonal length of the 2D extents: for example, (0,0) to (3,4) gives 5. It is cached
        ''' only when nonzero, so a degenerate outline recomputes it on every call.
        ''' </summary>
        Friend ReadOnly Property ExtSize2D As Double
            Get
                If pExtentsSize = 0 Then
                    pExtentsSize = Ext2D.MinPoint.DistanceTo(Ext2D.MaxPoint)
                End If
                Return pExtentsSize
            End Get
        End Property

        ''' <summary>
        ''' In point mode, this is the distance to the centre with Z dropped. Otherwise it is the
        ''' distance to the closest point of the projected outline, not extended past its ends. A
        ''' cell inside a closed outline therefore gets its distance to the boundary, not 0.
        ''' </summary>
        Friend Function getDist2D(Pnt2D As Point3d) As Double
            getDist2D = 0

            If pIsPoint Then
                getDist2D = Pnt2D.DistanceTo(New Point3d(Me.Center.X, Me.Center.Y, 0))
            Else
                getDist2D = Curve2D.GetClosestPointTo(Pnt2D, False).DistanceTo(Pnt2D)
            End If


        End Function

        ''' <summary>
        ''' A cheap estimate used before getDist2D: the distance to the centre minus the extents
        ''' diagonal, floored at 0. For example, a centre 10 away with a diagonal of 4 gives 6. When
        ''' the centre lies within the extents, the estimate cannot exceed the real outline
        ''' distance.
        ''' </summary>
        Friend Function getDist2DEXT(Pnt2D As Point3d) As Double
            getDist2DEXT = 0

            If pIsPoint Then
                getDist2DEXT = Pnt2D.DistanceTo(New Point3d(Me.Center.X, Me.Center.Y, 0))
            Else
                getDist2DEXT = Pnt2D.DistanceTo(New Point3d(Me.Center.X, Me.Center.Y, 0)) - Me.ExtSize2D
            End If

            If getDist2DEXT < 0 Then getDist2DEXT = 0
        End Function
        ''' <summary>
        ''' Builds a new polygon wrapper from the outline on every call and asks isInside2D. A
        ''' marker without an outline never contains any point.
        ''' </summary>
        Friend Function containsPnt(Pnt As Point3d) As Boolean
            containsPnt = False
            If Not pCurve Is Nothing Then
                Dim myPoly As New MPolygon_TORTERIO(pCurve)
                If myPoly.isInside2D(Pnt) Then
                    containsPnt = True
                End If
            End If
        End Function
    End Class

#Region "Local Properties"
    <System.ComponentModel.Browsable(True), System.ComponentModel.DisplayName("Formula"), System.ComponentModel.Description("1 Old Formula, 2 New Formula" & vbNewLine & "1 für alte Formel, 2 für neue Formel"), System.ComponentModel.Category("Function-Details")>
    Property FormulaSwitch() As Integer
        Get
            Return pFormulaSwitch
        End Get
        Set(ByVal value As Integer)
            pFormulaSwitch = value
        End Set
    End Property

    <System.ComponentModel.Browsable(True), System.ComponentModel.DisplayName("Grid Border Layer Name"), System.ComponentModel.Description("Layer containing the grids border" & vbNewLine & "Layer auf dem die Grenze des Rasters liegt."), System.ComponentModel.Category("Function-Details")>
    Property GridBorderLayerName() As String
        Get
            Return pGridBorderLayerName
        End Get
        Set(ByVal value As String)
            pGridBorderLayerName = value
        End Set
    End Property

    <System.ComponentModel.Browsable(True), System.ComponentModel.DisplayName("Circle Layer Name"), System.ComponentModel.Description("Layername of circle points" & vbNewLine & "Layer auf dem die Kreispunkte liegen."), System.ComponentModel.Category("Function-Details")>
    Property CircleLayerName() As String
        Get
            Return pCircleLayerName
        End Get
        Set(ByVal value As String)
            pCircleLayerName = value
        End Set
    End Property

    <System.ComponentModel.Browsable(True), System.ComponentModel.DisplayName("Depth Point ID Attribute"), System.ComponentModel.Description("ID attribute name of circle points" & vbNewLine & "ID Attributname der Kreispunkte."), System.ComponentModel.Category("Function-Details")>
    Property DepthPointIDAttrName() As String
        Get
            Return pDepthPointIDAttrName
        End Get
        Set(ByVal value As String)
            pDepthPointIDAttrName = value
        End Set
    End Property

    <System.ComponentModel.Browsable(True), System.ComponentModel.DisplayName("Reference Point List Attribute"), System.ComponentModel.Description("Attribute to contain the list of circles used to calculate a grid section's Z-coordinate" & vbNewLine & "Attribut welches die Liste der Kreise enthalten soll, welche auf einen Rasterpunkt einfluss hatten."), System.ComponentModel.Category("Function-Details")>
    Property GridRefPntListAttrName() As String
        Get
            Return pGridRefPntListAttrName
        End Get
        Set(ByVal value As String)
            pGridRefPntListAttrName = value
        End Set
    End Property

    ''' <summary>
    ''' A value of 0 or below is refused with a message box, and the previous count stays.
    ''' </summary>
    <System.ComponentModel.Browsable(True), System.ComponentModel.DisplayName("Circle Count to Eval"), System.ComponentModel.Description("Amount of circle points to use per grid section in Z-coordinate calculation" & vbNewLine & "Anzahl an Kreisen welche für die Berechnung der Z-Koordinate pro Rasterelement verwendet werden soll."), System.ComponentModel.Category("Function-Details")>
    Property CircleCount() As Integer
        Get
            Return pCircleCount
        End Get
        Set(ByVal value As Integer)
            If value > 0 Then
                pCircleCount = value
            Else
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    MsgBox("Anzahl muss > 0 sein")
                Else
                    MsgBox("")
                End If
            End If
        End Set
    End Property

    ''' <summary>
    ''' Built with FromArgb from the three stored bytes, so alpha is always 255, and the setter
    ''' keeps only R, G and B. XmlIgnore leaves XML serialization of the colour to the byte
    ''' properties below.
    ''' </summary>
    <System.ComponentModel.Browsable(True), System.Xml.Serialization.XmlIgnore(), System.ComponentModel.DisplayName("Min Depth Color"), System.ComponentModel.Description("color for highest point" & vbNewLine & "Farbe für höchten Punkt."), System.ComponentModel.Category("Function-Details")>
    Property MinColorRGB() As System.Drawing.Color
        Get
            Return System.Drawing.Color.FromArgb(pMinColorRGB_R, pMinColorRGB_G, pMinColorRGB_B)
        End Get
        Set(ByVal value As System.Drawing.Color)
            pMinColorRGB_R = value.R
            pMinColorRGB_G = value.G
            pMinColorRGB_B = value.B
        End Set
    End Property

    ''' <summary>
    ''' Hidden from the property grid but public, these byte properties carry each channel of both
    ''' colours through serialization.
    ''' </summary>
    <System.ComponentModel.Browsable(False)>
    Property MinColorRGB_R() As Byte
        Get
            Return pMinColorRGB_R
        End Get
        Set(ByVal value As Byte)
            pMinColorRGB_R = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Property MinColorRGB_G() As Byte
        Get
            Return pMinColorRGB_G
        End Get
        Set(ByVal value As Byte)
            pMinColorRGB_G = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Property MinColorRGB_B() As Byte
        Get
            Return pMinColorRGB_B
        End Get
        Set(ByVal value As Byte)
            pMinColorRGB_B = value
        End Set
    End Property

    ''' <summary>
    ''' Uses the same byte-backed scheme as MinColorRGB. It is the colour handed to each cell's
    ''' getColor as the upper end of the range.
    ''' </summary>
    <System.ComponentModel.Browsable(True), System.Xml.Serialization.XmlIgnore(), System.ComponentModel.DisplayName("Max Depth Color"), System.ComponentModel.Description("Color for deepest point" & vbNewLine & "Farbe für tiefsten Punkt."), System.ComponentModel.Category("Function-Details")>
    Property MaxColorRGB() As System.Drawing.Color
        Get
            Return System.Drawing.Color.FromArgb(pMaxColorRGB_R, pMaxColorRGB_G, pMaxColorRGB_B)
        End Get
        Set(ByVal value As System.Drawing.Color)
            pMaxColorRGB_R = value.R
            pMaxColorRGB_G = value.G
            pMaxColorRGB_B = value.B
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Property MaxColorRGB_R() As Byte
        Get
            Return pMaxColorRGB_R
        End Get
        Set(ByVal value As Byte)
            pMaxColorRGB_R = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Property MaxColorRGB_G() As Byte
        Get
            Return pMaxColorRGB_G
        End Get
        Set(ByVal value As Byte)
            pMaxColorRGB_G = value
        End Set
    End Property

    <System.ComponentModel.Browsable(False)>
    Property MaxColorRGB_B() As Byte
        Get
            Return pMaxColorRGB_B
        End Get
        Set(ByVal value As Byte)
            pMaxColorRGB_B = value
        End Set
    End Property

    ''' <summary>
    ''' Negative values are refused with a message and the old radius stays. 0 is accepted and means
    ''' no limit in getClosestCurves.
    ''' </summary>
    <System.ComponentModel.Browsable(True), System.ComponentModel.DisplayName("Influence Radius"), System.ComponentModel.Description("Radius in which a data point affects the grid (0 = no limit)" & vbNewLine & "Radius in dem ein Datenpunkt Einfluss auf den Raster hat (0 = kein Limit)."), System.ComponentModel.Category("Function-Details")>
    Property InfluenceRadius() As Double
        Get
            Return pInfluenceRadius
        End Get
        Set(ByVal value As Double)
            If value >= 0 Then
                pInfluenceRadius = value
            Else
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    MsgBox("Radius muss > 0 sein.")
                Else
                    MsgBox("Radius must be > 0.")
                End If

            End If
        End Set
    End Property

    <System.ComponentModel.Browsable(True), System.ComponentModel.DisplayName("Use Multithreading"), System.ComponentModel.Description("Uses multithreading to calculate the Z-coordinate for each position on the grid if set to true" & vbNewLine & "Verwendet Multithreading um die Z-Koordinate für jede Position am Raster zu berechnen."), System.ComponentModel.Category("Function-Details")>
    Property Multithread() As Boolean
        Get
            Return pMultithread
        End Get
        Set(ByVal value As Boolean)
            pMultithread = value
        End Set
    End Property

    ''' <summary>
    ''' Negative values are refused. A value at or above the processor count still leaves one
    ''' worker, because of the floor applied in adjustGridHeights.
    ''' </summary>
    <System.ComponentModel.Browsable(True), System.ComponentModel.DisplayName("Excluded Cores"), System.ComponentModel.Description("Number of cores to not use" & vbNewLine & "Anzahl an Kerne die nicht verwendet werden sollen"), System.ComponentModel.Category("Function-Details")>
    Property ExcludedCores() As Integer
        Get
            Return pExcludedCores
        End Get
        Set(ByVal value As Integer)
            If value >= 0 Then
                pExcludedCores = value
            Else
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    MsgBox("Wert muss >=0 sein")
                Else
                    MsgBox("Value must be >=0")
                End If

            End If
        End Set
    End Property

#End Region  'Local Properties
    ''' <summary>
    ''' Each display text is chosen by a case-insensitive test on whether LanguageCodeShort starts
    ''' with DE; every other language gets the English text.
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemName() As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Raster Anpassung"
            Else
                Return "Grid Adjustment"
            End If
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemDescription() As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return Me.AcScriptItemGroupName & ": " & vbNewLine & "Raster" & " Anpassung"
            Else
                Return AcScriptItemGroupName & ": " & vbNewLine & "Grid" & " Adjustment"
            End If
        End Get
    End Property
    ''' <summary>
    ''' The group name is taken from the shared constants, indexed by the numeric language code
    ''' rather than by the DE prefix test.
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
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Raster Anpassung"
            Else
                Return "Grid Adjustment"
            End If

        End Get
    End Property
    ''' <summary>
    ''' The long description states the precondition that adjustGridHeights checks through
    ''' cSharedData before doing anything.
    ''' </summary>
    Public Overrides Function AcScriptItemDescriptionsLong() As String
        Dim myRet As String = ""
        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
            myRet = "Passt die Z-Koordinate von Rasterelementen laut Z-Koordinaten von vordefinierten umliegenden Blöcken an."
            myRet = myRet & vbNewLine & "Funktion 'Raster Erstellung' muss zuerst ausgeführt worden sein"
        Else
            myRet = "Adjusts the Z-coordinate of grid elements according to predefined, surrounding blocks."
            myRet = myRet & vbNewLine & "Function 'Create Grid' must be executed first"
        End If
        Return myRet
    End Function
    Public Overrides ReadOnly Property ModuleLimitedToCompanies() As String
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
            Return "2021-12-03"
        End Get
    End Property

    Public Overrides ReadOnly Property TORTERIORegAppName As String = "CBox_Advanced"

    Public Overrides ReadOnly Property TORTERIORegAppID As String = "5930"

    Public Sub New()
        MyBase.New()
    End Sub
    ''' <summary>
    ''' Reports success without doing any setup; Path is not read.
    ''' </summary>
    Public Overrides Function initAssembly(Path As String) As Boolean
        initAssembly = False
        Try

            initAssembly = True
        Catch ex As System.Exception

        End Try
    End Function
    ''' <summary>
    ''' Delegates the work to adjustGridHeights, and turns any exception that escapes it into a
    ''' reported error and a False result.
    ''' </summary>
    Public Overrides Function executeFunction(AcadDoc As Bricscad.ApplicationServices.Document) As Boolean
        executeFunction = True

        If executeFunction Then
            Dim myActTr As TeighaDb.Transaction = Nothing
            Dim myLock As Bricscad.ApplicationServices.DocumentLock = Nothing
            Try
                executeFunction = adjustGridHeights(AcadDoc)
            Catch ex As System.Exception
                If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    TORTERIOMessaging.MessageAdd2("Fehler bei Rasteranpassung.", ex)
                Else
                    TORTERIOMessaging.MessageAdd2("Error during grid adjustment.", ex)
                End If

                executeFunction = False
            Finally
                If myActTr IsNot Nothing Then
                    myActTr.Dispose()
                    myActTr = Nothing
                End If
                If myLock IsNot Nothing Then myLock.Dispose()
            End Try
        Else
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIOMessaging.MessageAdd2("Modul nicht aktiviert (" & TORTERIORegAppName & "/" & System.Reflection.Assembly.GetExecutingAssembly().GetName().Name & ").")
            Else
                TORTERIOMessaging.MessageAdd2("Module not activated (" & TORTERIORegAppName & "/" & System.Reflection.Assembly.GetExecutingAssembly().GetName().Name & ").")
            End If

            executeFunction = False
        End If

    End Function
    ''' <summary>
    ''' Order matters: markers are gathered and filtered by the section first, every cell's Z is
    ''' settled next, and colours come last because getColor needs the final Z range. Returns False
    ''' when the shared grid is missing, no usable border is found, or an exception escapes; only a
    ''' True result commits.
    ''' </summary>
    Public Function adjustGridHeights(ByRef AcadDoc As Bricscad.ApplicationServices.Document) As Boolean
        adjustGridHeights = True

        ' cSharedData holds the grid produced for this document by the grid creation function.
        ' Without it, nothing is selected or changed.
        If cSharedData.isValid(AcadDoc) Then
            pSharedPntArray = cSharedData.Arr

            Dim myDB As Database = AcadDoc.Database
            Dim ed As Bricscad.EditorInput.Editor = AcadDoc.Editor
            Dim myLock As Bricscad.ApplicationServices.DocumentLock = Nothing
            Dim myActTr As TeighaDb.Transaction = Nothing

            If adjustGridHeights Then
                Try

                    ' The lock and the transaction are both released in Finally. A transaction
                    ' disposed without Commit is rolled back, so a failed run leaves no debug
                    ' points in the drawing.
                    myLock = AcadDoc.LockDocument()
                    ' Start the transaction
                    myActTr = AcadDoc.Database.TransactionManager.StartTransaction()

                    ' Model space is opened for write so that debug points can be appended to it.
                    Dim BTrMS As BlockTableRecord = TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(myActTr, myDB, OpenMode.ForWrite)
                    'Get all circle points within user selection
                    Dim selCircleIDs As ObjectIdCollection = TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet_byUser_asIDs(ed, "", True, pCircleLayerName)
                    Dim SelKonturCrv As Curve = Nothing
                    Dim myDebugLayerID As ObjectId = Nothing
                    ' The debug layer is created only in debug mode; otherwise myDebugLayerID
                    ' stays empty and is never used.
                    If pDebug Then
                        myDebugLayerID = createLayer(myActTr, myDB, "CBoxGridAdjustDebug", False)
                    End If

                    'Get Section
                    Dim SelRasterBorder As Bricscad.EditorInput.SelectionSet = TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet(ed, pGridBorderLayerName, True, False)
                    ' The first valid, non-erased border entry becomes the section and ends the
                    ' loop. An invalid or erased entry sets the result to False, but a later
                    ' usable entry sets it back to True.
                    For Each elementID As ObjectId In SelRasterBorder.GetObjectIds
                        If elementID.IsValid AndAlso Not elementID.IsErased Then
                            SelKonturCrv = myActTr.GetObject(elementID, OpenMode.ForRead)
                            If Not SelKonturCrv Is Nothing Then
                                adjustGridHeights = True
                                Exit For
                            Else
                                adjustGridHeights = False
                            End If
                        Else
                            adjustGridHeights = False
                        End If
                    Next
                    Dim mySection As TORTERIOAcadConn.MPolygon_TORTERIO
                    If adjustGridHeights Then

                        Dim myMinZ As Double, myMaxZ As Double

                        ' The border curve becomes the section polygon. Its isInside2D test,
                        ' applied to each marker's centre, decides which markers take part.
                        mySection = New MPolygon_TORTERIO(SelKonturCrv)
                        Dim blowCrvList As New List(Of myBlowCurve)

                        'Loop trough blow objects to see if they are within section
                        If Not selCircleIDs Is Nothing Then
                            For Each myBOID As ObjectId In selCircleIDs
                                Dim myBlowObj As DBObject = myActTr.GetObject(myBOID, OpenMode.ForRead)
                                ' Every selected object is wrapped, including ones outside the
                                ' section, but only those that pass the centre test are kept.
                                Dim myBlowCrv As New myBlowCurve(myActTr, myBlowObj, pDepthPointIDAttrName)
                                ' Reading Center here also fills each kept marker's centre cache
                                ' before the cell loops, so the parallel tasks later only read
                                ' cached centres.
                                If mySection.isInside2D(myBlowCrv.Center) Then
                                    blowCrvList.Add(myBlowCrv)
                                End If
                            Next
                        End If
                        ' These start values let the first height seen set both ends. If no cell
                        ' is inside, the range stays inverted, but the colour loop then has no
                        ' cell to colour.
                        myMinZ = Double.MaxValue
                        myMaxZ = Double.MinValue
                        ' The parallel tasks below share the range, so they update it one at a time.
                        Dim myMinMaxLock As New Object

                        'loop trough grid points
                        If pMultithread Then 'Multithreading
                            Dim myPo As New System.Threading.Tasks.ParallelOptions
                            ' For example, ExcludedCores 2 on 12 processors allows 10 cells of a
                            ' row at once.
                            myPo.MaxDegreeOfParallelism = Math.Max(1, System.Environment.ProcessorCount - pExcludedCores)
                            ' Rows along the first array dimension are handled one after
                            ' another. Only the cells within a row run in parallel, and each
                            ' task writes only to its own array element and, under a lock, to
                            ' the shared range.
                            For addX = 0 To pSharedPntArray.GetLength(0) - 1 'loop trough width
                                ' Parallel.For returns only after every cell of the row is done,
                                ' so the addX captured by the lambda keeps its value for all tasks
                                ' of that row.
                                System.Threading.Tasks.Parallel.For(0, pSharedPntArray.GetLength(1), myPo,
                                    Sub(tIndex As Integer)

                                        Dim myArrPnt As AcScriptObjects_PrireTia_CreateGrid.myArrayPnt = pSharedPntArray(addX, tIndex)

                                        Try
                                            If Not myArrPnt Is Nothing AndAlso myArrPnt.IsInside Then
                                                ' All tasks read the same blowCrvList;
                                                ' getClosestCurves builds a new result list on each
                                                ' call, so tasks share no result state.
                                                Dim myClosestCrvs As List(Of myBlowCurve) = getClosestCurves(myActTr, myArrPnt.Pnt, blowCrvList, pCircleCount)

                                                ' A cell with no marker in range keeps its Z and its
                                                ' reference list, but its current Z still widens the
                                                ' colour range.
                                                If myClosestCrvs Is Nothing OrElse myClosestCrvs.Count = 0 Then 'no values
                                                    SyncLock myMinMaxLock
                                                        If myArrPnt.Pnt.Z < myMinZ Then myMinZ = myArrPnt.Pnt.Z
                                                        If myArrPnt.Pnt.Z > myMaxZ Then myMaxZ = myArrPnt.Pnt.Z
                                                    End SyncLock
                                                Else
                                                    ' IDs are joined with a leading separator. For
                                                    ' example, A, an empty ID and B give ";A;;B", which
                                                    ' the loop turns into ";A;B" and the trim into
                                                    ' "A;B".
                                                    Dim myRefPntList As String = ""
                                                    For Each myPnt As myBlowCurve In myClosestCrvs
                                                        myRefPntList = myRefPntList & ";" & myPnt.ID
                                                    Next

                                                    'removing double ;; from myRefPntList
                                                    Do While myRefPntList.Contains(";;")
                                                        myRefPntList = myRefPntList.Replace(";;", ";")
                                                    Loop
                                                    'removing leading ; From Ref PNT List
                                                    If myRefPntList.StartsWith(";") Then myRefPntList = Mid(myRefPntList, 2)
                                                    ' An empty last ID leaves a trailing separator: A
                                                    ' and an empty ID end as "A;".
                                                    myArrPnt.RefPntList = myRefPntList

                                                    ' getNewZ receives only the selected nearest
                                                    ' markers, so both containment and weighting
                                                    ' consider these and no others.
                                                    Dim myNewZ As Double = getNewZ(myActTr, myArrPnt.Pnt, myClosestCrvs)

                                                    SyncLock myMinMaxLock
                                                        If myNewZ < myMinZ Then myMinZ = myNewZ
                                                        If myNewZ > myMaxZ Then myMaxZ = myNewZ
                                                    End SyncLock
                                                    ' Point3d is a value type, so a new point with the
                                                    ' old X and Y is built and assigned back to the
                                                    ' cell.
                                                    myArrPnt.Pnt = New Point3d(myArrPnt.Pnt.X, myArrPnt.Pnt.Y, myNewZ)
                                                End If
                                            End If

                                        Catch ex As System.Exception
                                            ' An exception in one cell is reported and leaves that
                                            ' cell unchanged, while the other cells of the row
                                            ' continue.
                                            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                                                TORTERIOMessaging.MessageAdd2("Funktion fehlgeschlagen", ex)
                                            Else
                                                TORTERIOMessaging.MessageAdd2("function error", ex)
                                            End If

                                        End Try
                                    End Sub)
                            Next
                        Else 'Singlethreading
                            ' For Each over a two-dimensional array visits every element, with the
                            ' last index changing fastest. The per-cell logic matches the parallel
                            ' path, without locks.
                            For Each iArrPnt As AcScriptObjects_PrireTia_CreateGrid.myArrayPnt In pSharedPntArray
                                If Not iArrPnt Is Nothing AndAlso iArrPnt.IsInside Then
                                    Dim myClosestCrvs As List(Of myBlowCurve) = getClosestCurves(myActTr, iArrPnt.Pnt, blowCrvList, pCircleCount)

                                    If myClosestCrvs Is Nothing OrElse myClosestCrvs.Count = 0 Then 'no values
                                        If iArrPnt.Pnt.Z < myMinZ Then myMinZ = iArrPnt.Pnt.Z
                                        If iArrPnt.Pnt.Z > myMaxZ Then myMaxZ = iArrPnt.Pnt.Z
                                    Else
                                        Dim myRefPntList As String = ""
                                        For Each myPnt As myBlowCurve In myClosestCrvs
                                            myRefPntList = myRefPntList & ";" & myPnt.ID
                                        Next

                                        'removing double ;; from myRefPntList
                                        Do While myRefPntList.Contains(";;")
                                            myRefPntList = myRefPntList.Replace(";;", ";")
                                        Loop
                                        'removing leading ; From Ref PNT List
                                        If myRefPntList.StartsWith(";") Then myRefPntList = Mid(myRefPntList, 2)
                                        iArrPnt.RefPntList = myRefPntList

                                        Dim myNewZ As Double = getNewZ(myActTr, iArrPnt.Pnt, myClosestCrvs)

                                        If myNewZ < myMinZ Then myMinZ = myNewZ
                                        If myNewZ > myMaxZ Then myMaxZ = myNewZ
                                        iArrPnt.Pnt = New Point3d(iArrPnt.Pnt.X, iArrPnt.Pnt.Y, myNewZ)
                                    End If
                                End If
                            Next
                        End If

                        'foreach grid element 
                        For Each iArrPnt As AcScriptObjects_PrireTia_CreateGrid.myArrayPnt In pSharedPntArray
                            If Not iArrPnt Is Nothing AndAlso iArrPnt.IsInside Then
                                ' The colouring pass runs only after every height is final, so all
                                ' cells are coloured against the same MinZ to MaxZ range and the
                                ' configured end colours.
                                Dim myNewColor As Teigha.Colors.Color = iArrPnt.getColor(myMinZ, myMaxZ, Me.MinColorRGB, Me.MaxColorRGB)
                                'Create and Add Block to Dwg
                                If pDebug Then
                                    ' In debug mode the point is placed at the adjusted position
                                    ' and takes the cell's Color, read after getColor has run for
                                    ' that cell.
                                    Dim NewDBPnt As New BricscadDb.DBPoint(iArrPnt.Pnt)
                                    NewDBPnt.Color = Teigha.Colors.Color.FromColor(iArrPnt.Color)
                                    NewDBPnt.LayerId = myDebugLayerID
                                    BTrMS.AppendEntity(NewDBPnt)
                                    myActTr.AddNewlyCreatedDBObject(NewDBPnt, True)
                                End If
                            End If
                        Next

                    End If


                    ' Only a run that found a border commits; otherwise disposal in Finally rolls
                    ' the transaction back.
                    If adjustGridHeights Then myActTr.Commit()
                Catch ex As System.Exception
                    If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        TORTERIOMessaging.MessageAdd2("Funktion fehlgeschlagen", ex)
                    Else
                        TORTERIOMessaging.MessageAdd2("function error", ex)
                    End If
                    adjustGridHeights = False
                Finally
                    If myActTr IsNot Nothing Then
                        myActTr.Dispose()
                        myActTr = Nothing
                    End If
                    If (myLock IsNot Nothing) Then
                        myLock.Dispose()
                        myLock = Nothing
                    End If
                End Try
            End If

        Else
            ' Reached when cSharedData has no valid grid for this document; the function returns
            ' False without locking or selecting.
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIOMessaging.MessageAdd2("Funktion für Raster ermitteln wurde für diese DWG noch nicht (erfolgreich) ausgeführt.")
            Else
                TORTERIOMessaging.MessageAdd2("Function to evaluate raster points was not started for this dwg-file (or failed).")
            End If

            Return False
        End If
    End Function
    ''' <summary>
    ''' Blends linearly from minCol to maxCol by the ratio |Value| / |MaxZ|, channel by channel,
    ''' using the absolute values of Value and MaxZ.
    ''' </summary>
    Private Function assignColor(minCol As System.Drawing.Color, maxCol As System.Drawing.Color, Value As Double,
                                 MinZ As Double, MaxZ As Double) As Teigha.Colors.Color

        assignColor = New Teigha.Colors.Color
        Try

            Dim myRetColor As System.Drawing.Color = System.Drawing.Color.Yellow

            Dim nullLine As Double = Math.Abs(MinZ)
            Dim zMax As Double = Math.Abs(MaxZ)
            ' A zero MaxZ would divide by zero, so it is treated as 1.
            If zMax = 0 Then zMax = 1

            Dim myAbsVal As Double = Math.Abs(Value)

            Dim myRLngth As Double = Convert.ToDouble(maxCol.R) - Convert.ToDouble(minCol.R)
            Dim myGLngth As Double = Convert.ToDouble(maxCol.G) - Convert.ToDouble(minCol.G)
            Dim myBLngth As Double = Convert.ToDouble(maxCol.B) - Convert.ToDouble(minCol.B)
            Dim myCLngth As Double = zMax - nullLine

            ' Example: G from 255 to 0, with Value -2 and MaxZ -4, gives a ratio of 0.5 and 255 -
            ' 127.5 = 127.5, which Math.Round takes to the even 128. A ratio above 1 can push a
            ' channel outside 0..255, and Convert.ToByte then throws.
            Dim myR As Byte = Convert.ToByte(Math.Round(minCol.R + myRLngth / 255 * (myAbsVal / zMax) * 255, 0))
            Dim myG As Byte = Convert.ToByte(Math.Round(minCol.G + myGLngth / 255 * (myAbsVal / zMax) * 255, 0))
            Dim myB As Byte = Convert.ToByte(Math.Round(minCol.B + myBLngth / 255 * (myAbsVal / zMax) * 255, 0))

            assignColor = Teigha.Colors.Color.FromRgb(myR, myG, myB)

        Catch ex As System.Exception
            ' Any failure, including a channel out of byte range, yields black and a message that
            ' names the value.
            assignColor = Teigha.Colors.Color.FromRgb(0, 0, 0)
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIOMessaging.MessageAdd2("Farbe konnte nicht zugewiesen werden, Wert: " & Value.ToString)
            Else
                TORTERIOMessaging.MessageAdd2("Color could not be assigned, value: " & Value.ToString)
            End If

        End Try
    End Function
    ''' <summary>
    ''' Returns the markers whose outline contains the point according to containsPnt, in the order
    ''' of the input list; markers without an outline never match.
    ''' </summary>
    Private Function containingCurves(ByRef PolyCenter As Point3d, ByRef BlowCurves As List(Of myBlowCurve)) As List(Of myBlowCurve)
        containingCurves = New List(Of myBlowCurve)
        For Each myCrc As myBlowCurve In BlowCurves
            If myCrc.containsPnt(PolyCenter) Then
                containingCurves.Add(myCrc)
            End If
        Next
    End Function
    ''' <summary>
    ''' Combines the markers chosen for one cell into a height. Formula 1 weights centre heights by
    ''' inverse centre distance. Formula 2 uses the single containing marker, the lowest of several
    ''' containing markers, or, with none, inverse outline distance.
    ''' </summary>
    Private Function getNewZ(ByRef TrAct As TeighaDb.Transaction,
                            Pnt As Point3d, BlowCurves As List(Of myBlowCurve)) As Double
        ' When an exception occurs, the error is reported and the cell keeps its Z.
        getNewZ = 0
        Try
            Dim myPlane = New Plane
            Dim myPnt2d As Point2d = Pnt.Convert2d(myPlane)
            If pFormulaSwitch = 1 Then
                Dim myZTimesStrength As Double = 0
                Dim myDist As Double = 0
                Dim myStrength As Double = 0
                For Each myCrc As myBlowCurve In BlowCurves
                    ' Formula 1 example: centre distances 1 and 3 with Z 10 and 2 give weights 1
                    ' and 1/3, so the height is (10 + 2/3) / (4/3) = 8.
                    myDist = myCrc.Center.Convert2d(myPlane).GetDistanceTo(Pnt.Convert2d(myPlane))

                    ' The clamp avoids a division by zero. A cell exactly on a centre gets a
                    ' weight of 10,000,000, which in practice takes that marker's Z.
                    If myDist < 0.0000001 Then myDist = 0.0000001
                    myStrength = myStrength + 1 / myDist
                    myZTimesStrength = myZTimesStrength + myCrc.Center.Z / myDist
                Next
                ' The caller skips cells without markers, so BlowCurves has at least one entry
                ' here and myStrength is positive.
                getNewZ = myZTimesStrength / myStrength
            Else
                ' Containment is tested only against the markers passed in, which are the nearest
                ' ones getClosestCurves kept for this cell.
                Dim CurveList = containingCurves(Pnt, BlowCurves)


                ' With one containing marker, its centre Z is taken as is. If that marker is
                ' invalid, the result stays 0.
                If CurveList.Count = 1 Then
                    Dim myFirstCurve = CurveList.Item(0)
                    If myFirstCurve.isValid Then
                        getNewZ = myFirstCurve.Center.Z
                    End If
                ElseIf CurveList.Count > 1 Then
                    ' The lowest Z among containing markers is taken, starting from 0, so the
                    ' result is never above 0. For example, Z -3 and -5 give -5, while Z 2 and 4
                    ' give 0; an invalid marker counts as 0.
                    getNewZ = 0
                    Dim currentZvalue As Double = 0
                    For Each itm In CurveList
                        currentZvalue = 0
                        If itm.isValid Then
                            currentZvalue = itm.Center.Z
                        End If
                        If currentZvalue < getNewZ Then
                            getNewZ = currentZvalue
                        End If
                    Next
                Else


                    ' Outside every outline, weighting uses the 2D distance to each marker's
                    ' outline (getDist2D), not to its centre as in formula 1. Invalid markers
                    ' are left out of both sums; with no valid marker the cell keeps its Z.
                    Dim sum As Double = 0
                    Dim sumInv As Double = 0
                    ' Example: outline distances 2 and 4 with Z -6 and -3 give weights 0.5 and
                    ' 0.25, so the height is (-3 - 0.75) / 0.75 = -5.
                    For Each myCrc As myBlowCurve In BlowCurves
                        If myCrc.isValid Then
                            Dim myDistByMySelf = myCrc.getDist2D(New Point3d(Pnt.X, Pnt.Y, 0))
                            If myDistByMySelf < 0.0000001 Then myDistByMySelf = 0.0000001
                            Dim actZValue = myCrc.Center.Z
                            Dim distInv As Double = (1 / myDistByMySelf)
                            sum = sum + (distInv * actZValue)
                            sumInv = sumInv + distInv

                        Else
                        End If
                    Next
                    ' A positive sumInv means at least one valid marker contributed a weight.
                    getNewZ = If(sumInv > 0, sum / sumInv, Pnt.Z)
                End If


            End If


        Catch ex As System.Exception
            getNewZ = Pnt.Z
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIOMessaging.MessageAdd2("Funktion fehlgeschlagen", ex)
            Else
                TORTERIOMessaging.MessageAdd2("function error", ex)
            End If
        End Try
    End Function
    ''' <summary>
    ''' Measures each marker's 2D distance from the cell, filters by InfluenceRadius, and returns up
    ''' to Count markers, nearest first. Only X and Y of the cell centre are used.
    ''' </summary>
    Private Function getClosestCurves(ByRef TrAct As TeighaDb.Transaction,
                                     ByRef GridElementCenter As Point3d, ByRef BlowCurves As List(Of myBlowCurve), Count As Integer) As List(Of myBlowCurve)
        getClosestCurves = New List(Of myBlowCurve)
        ' A marker that cannot be measured (its centre was reported as not evaluable) is left
        ' out; the others still count.
        Try

            Dim myPlane As New Plane
            Dim GridElementCenter2D As New Point3d(GridElementCenter.X, GridElementCenter.Y, 0)
            Dim myInRange As New List(Of KeyValuePair(Of Double, myBlowCurve))

            For Each myCrc As myBlowCurve In BlowCurves
                Try
                    'faster check out for points being in effective range (Speed!)
                    If pInfluenceRadius > 0 Then
                        ' The estimate from getDist2DEXT decides whether the more costly
                        ' closest-point distance is needed at all. Markers whose estimate is not
                        ' below the radius are dropped without exact measurement.
                        Dim myFirstCheckDist As Double = myCrc.getDist2DEXT(GridElementCenter2D)
                        If myFirstCheckDist < pInfluenceRadius Then
                            Dim myRealDist As Double = myCrc.getDist2D(GridElementCenter2D)
                            If myRealDist <= pInfluenceRadius Then
                                ' Markers at exactly the same distance are all kept, in the
                                ' order met.
                                myInRange.Add(New KeyValuePair(Of Double, myBlowCurve)(myRealDist, myCrc))
                            End If
                        End If
                    Else
                        ' With no radius set, every marker is measured exactly and kept, so
                        ' sorting alone decides which ones are used.
                        Dim myDist As Double = myCrc.getDist2D(GridElementCenter2D)
                        If pInfluenceRadius <= 0 OrElse myDist <= pInfluenceRadius Then
                            myInRange.Add(New KeyValuePair(Of Double, myBlowCurve)(myDist, myCrc))
                        End If
                    End If
                Catch ex As System.Exception
                End Try
            Next

            ' Sorted by ascending distance (a stable sort, so ties keep their order), this
            ' takes the Count nearest markers. Fewer are returned when fewer qualify. An empty
            ' list means no marker is in range.
            Dim myByDist = myInRange.OrderBy(Function(kv) kv.Key).ToList()
            For i = 0 To myByDist.Count - 1
                getClosestCurves.Add(myByDist(i).Value)
                ' A Count of 0 or less would never meet this exit and would return every
                ' qualifying marker; the CircleCount setter keeps the count positive.
                If i = Count - 1 Then Exit For
            Next

        Catch ex As System.Exception
        End Try
    End Function

End Class
