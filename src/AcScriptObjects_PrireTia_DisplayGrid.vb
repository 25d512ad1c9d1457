' Places a square marker block at every grid point computed earlier by the grid-creation function,
' in the active drawing. executeFunction hands over to displayGrid and reports any exception that
' escapes. displayGrid accepts the point array held by cSharedData only when it belongs to the
' current document, then locks the document, opens a transaction and makes sure the grid layer
' exists. getGridObject supplies a temporary reference of the marker block, creating the block
' definition if needed. Each inside point gets its own reference with an ID, a reference-point
' list and a color, after which the temporary reference is erased and the work is committed only
' on success.
Imports System
Imports System.Reflection
Imports System.Collections.Generic

Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput

Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports Teigha.Runtime
Imports Teigha.Colors

Imports TORTERIO.TORTERIOAcadConn
Imports TORTERIO.TORTERIOTools

Imports TORTERIO.CBox.CBoxToolsCAD

''' <summary>
''' Script item that draws the grid markers; its settings live in the private fields below, and two
''' of them are exposed as browsable properties.
''' </summary>
<System.Serializable()> _
Public Class AcScriptObjects_PrireTia_DisplayGrid
    Inherits CBoxBase

''' <summary>
''' Two-dimensional point array taken from cSharedData at the start of displayGrid; For Each walks
''' it in row-major order and skips Nothing entries.
''' </summary>
Private pSharedPntArray As AcScriptObjects_PrireTia_CreateGrid.myArrayPnt(,)

''' <summary>
''' Layer for every marker reference and for the temporary reference; createLayer is called with
''' this name in both displayGrid and getGridObject.
''' </summary>
Private pGridLayer As String = "CBoxRasterBlock"
    ''' <summary>
    ''' getGridObject looks this name up and builds a definition only when none exists, so an
    ''' existing block of this name is reused unchanged.
    ''' </summary>
    Private pGridBlockName As String = "CBoxBlock_QUAD_ID_REF_Pnts"
''' <summary>
''' Tag given to the ID attribute definition when the block is built, and the tag displayGrid fills
''' with the running counter.
''' </summary>
Private pGridBlockIDAttrName As String = "ID"
''' <summary>
''' Tag of the hidden attribute that receives each point's RefPntList; an already existing block
''' definition keeps whatever tags it was created with.
''' </summary>
Private pGridRefPntListAttrName As String = "REF_PNTS"

''' <summary>
''' Uniform insertion scale; the block geometry is drawn at pGridSize / pBlockScale so that a scaled
''' reference matches the grid size, e.g. 1.0 / 0.1 = 10 block units, which becomes 1 drawing unit.
''' </summary>
Private pBlockScale As Double = 0.1

''' <summary>
''' Edge length of one grid square in drawing units; it also sets the attribute text height of
''' pGridSize / 10 block units.
''' </summary>
Private pGridSize As Double = 1.0

Public Overrides ReadOnly Property AcScriptItemName() As String
        Get
            ' A language code starting with DE selects German text; any other code falls back to
            ' English, the same pattern used for every message in this class.
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Raster Darstellung"
            Else
                Return "Display Grid"
            End If
End Get
End Property

Public Overrides ReadOnly Property AcScriptItemDescription() As String
        Get
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return Me.AcScriptItemGroupName & ": " & vbCrLf & "Raster Darstellung"
            Else
                Return Me.AcScriptItemGroupName & ": " & vbCrLf & "Display Grid"
End If
End Get
End Property

Public Overrides ReadOnly Property AcScriptItemGroupName() As String
        Get
            ' Group name comes from a constants table indexed by the numeric language code.
            Return CBoxToolsCAD.CBoxConstants.CBoxGroupName_CADDIV(CBoxBase.LanguageCodeAsInt)
End Get
End Property

Public Overrides ReadOnly Property AcScriptItemEnabled() As Boolean
Get
Return True
End Get
End Property

    Public Overrides ReadOnly Property AcScriptItemName_DISPLAY() As String
        Get
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Raster Darstellung"
            Else
                Return "Display Grid"
            End If
        End Get
    End Property

    ''' <summary>
    ''' Long description that also states the precondition: the grid must have been created in this
    ''' drawing first.
    ''' </summary>
    Public Overrides Function AcScriptItemDescriptionsLong() As String
        Dim RetStr As String = ""

        If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
            RetStr = "Fügt an den Rasterpunkten den gewählten Block ein"
            RetStr &= vbCrLf & "Funktion 'Raster Erstellung' muss zuerst ausgeführt worden sein"
        Else
            RetStr = "Inserts the selected block at each grid point"
            RetStr &= vbCrLf & "Function 'Create Grid' must be executed first"
        End If

        Return RetStr
    End Function

    Public Overrides ReadOnly Property ModuleLimitedToCompanies As String
        Get
            Return "TORTERIO_*"
        End Get
    End Property

    Public Overrides ReadOnly Property DateFunctionIntroduction As String
        Get
            Return "2021-12-07"
        End Get
    End Property

    Public Overrides ReadOnly Property DateFunctionLastUpdate As String
        Get
            Return "2021-12-07"
        End Get
    End Property

    Public Overrides ReadOnly Property TORTERIORegAppName As String = "CBox_Advanced"
    Public Overrides ReadOnly Property TORTERIORegAppID As String = "5930"

    ''' <summary>
    ''' No setup is performed; the function reports success.
    ''' </summary>
    Public Overrides Function initAssembly(Path As String) As Boolean
        Dim RetVal As Boolean = False
        Try

            RetVal = True
        Catch ex As Exception

        End Try

        Return RetVal
    End Function

    ''' <summary>
    ''' The actual work and its own lock and transaction are in displayGrid; any exception that
    ''' still escapes is reported with a localized message and makes the result False.
    ''' </summary>
    Public Overrides Function executeFunction(ByVal AcadDoc As Bricscad.ApplicationServices.Document) As Boolean
        Dim RetVal As Boolean = True

        If RetVal Then

            'Use AutoCAD Transaction Manager
            Using TrAct As Teigha.DatabaseServices.Transaction = Nothing
                Using docLock As DocumentLock = Nothing

                    Try

                        'Do Work here
                        RetVal = displayGrid(AcadDoc)

                    Catch ex As Exception
                        If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Rasterdarstellung.", ex)
                        Else
                            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error displaying grid.", ex)
                        End If
                        RetVal = False
                    End Try

                End Using
            End Using
        Else
            ' Reports the module as not activated, naming the registration name and the executing
            ' assembly's name.
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Modul nicht aktiviert (" & TORTERIORegAppName & "/" & Assembly.GetExecutingAssembly().GetName().Name & ").")
            Else
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Module not activated (" & TORTERIORegAppName & "/" & Assembly.GetExecutingAssembly().GetName().Name & ").")
            End If

            RetVal = False
        End If

        Return RetVal
    End Function

    ''' <summary>
    ''' Returns True only when every point was inserted and the transaction committed; on any
    ''' failure nothing is written to the drawing.
    ''' </summary>
    Public Function displayGrid(ByRef AcadDoc As Bricscad.ApplicationServices.Document) As Boolean
        Dim RetVal As Boolean = True

        ' isValid ties the shared array to the document it was built for; if the drawing has
        ' changed, the function warns and returns before any lock or transaction is taken.
        If cSharedData.isValid(AcadDoc) Then
            pSharedPntArray = cSharedData.Arr
        Else
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("DWG wurde seit erstellen des Rasters gewechselt, Funktion abgebrochen", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
            Else
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("DWG was changed since creating the grid, function canceled", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
            End If
            Return False
        End If

        Dim DWG As Teigha.DatabaseServices.Database = AcadDoc.Database
        Dim DED As Bricscad.EditorInput.Editor = AcadDoc.Editor

        Dim docLock As DocumentLock = Nothing
        Dim TrAct As Teigha.DatabaseServices.Transaction = Nothing

        If RetVal Then
            Try
                ' The document is locked before the transaction starts; Finally disposes them in
                ' the reverse order, and disposing an uncommitted transaction discards every
                ' change made in it.
                docLock = AcadDoc.LockDocument()
                TrAct = AcadDoc.Database.TransactionManager.StartTransaction()

                ' Model space is opened for write because all references, including the temporary
                ' one, are appended to it.
                Dim Space As Teigha.DatabaseServices.BlockTableRecord = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(TrAct, DWG, OpenMode.ForWrite)

                Dim BRefAngleDeg As Double = 0.0
                Dim Elevation As Double = 6.0
                ' If the layer cannot be created, the user is warned and the current layer is used
                ' instead, so insertion can still proceed.
                Dim GridLayerID As ObjectId = CBoxToolsCAD.createLayer(TrAct, DWG, pGridLayer, False)

                If Not GridLayerID.IsValid Then
                    If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Rasterlayer konnte nicht erstellt werden (Name: " & pGridLayer & "), aktueller Layer wird verwendet.", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                    Else
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Rasterlayer could not be created (Name: " & pGridLayer & "), used current layer instead.", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                    End If
                    GridLayerID = DWG.Clayer
                End If

                'Get the grid object and insert it to all point
                Dim GridBlRef As Teigha.DatabaseServices.ObjectId = getGridObject(TrAct, Space)
                ' Without a valid temporary reference the result becomes False, so the transaction
                ' is not committed and a block definition created by getGridObject is discarded as
                ' well.
                If GridBlRef.IsValid AndAlso Not GridBlRef.IsErased Then
                    Dim GridBlRefObj As Teigha.DatabaseServices.BlockReference = TrAct.GetObject(GridBlRef, OpenMode.ForRead)

                    ' The counter advances only for inserted points, so IDs are consecutive; e.g.
                    ' if the first point is outside and the second inside, the second receives ID
                    ' 0.
                    Dim loopCount As Integer = 0
                    For Each GridPoint As AcScriptObjects_PrireTia_CreateGrid.myArrayPnt In pSharedPntArray
                        ' Points that are Nothing or whose IsInside flag is False receive no
                        ' marker.
                        If Not GridPoint Is Nothing AndAlso GridPoint.IsInside Then
                            ' Each marker is inserted by block name at the point's position and
                            ' angle, with the same uniform scale as the temporary reference, on
                            ' the grid layer.
                            Dim BlRefID As ObjectId = CBoxToolsCAD.insertBlockRef(pGridBlockName, Space, GridPoint.Pnt, GridPoint.Angle, New Teigha.Geometry.Scale3d(pBlockScale), GridLayerID, True, True, DWG, TrAct)
                            Dim BlRef As Teigha.DatabaseServices.BlockReference = TrAct.GetObject(BlRefID, OpenMode.ForWrite)
                            TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefSetAttValue(TrAct, BlRef.AttributeCollection, pGridBlockIDAttrName, loopCount.ToString, False, False)
                            TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.BlockRefSetAttValue(TrAct, BlRef.AttributeCollection, pGridRefPntListAttrName, GridPoint.RefPntList, False, False)
                            ' The point's color is converted to an entity color and set directly
                            ' on the reference.
                            BlRef.Color = Teigha.Colors.Color.FromColor(GridPoint.Color)
                            loopCount += 1
                        End If
                    Next

                    ' Removes the reference getGridObject placed at the origin, so that only the
                    ' per-point markers remain.
                    If Not GridBlRefObj Is Nothing AndAlso Not GridBlRefObj.IsErased Then
                        GridBlRefObj.Erase()
                        GridBlRefObj = Nothing
                    End If
                Else
                    RetVal = False
                    If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Rasterblockreferenz nicht gefunden", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                    Else
                        TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Could not find grid block reference", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                    End If
                End If

                ' Commit happens only on success; otherwise Finally disposes the open transaction
                ' and its changes are dropped.
                If RetVal Then TrAct.Commit()

            Catch ex As Exception
                If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Funktion fehlgeschlagen", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                Else
                    TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Function error", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
                End If
                RetVal = False
            Finally
                If TrAct IsNot Nothing Then
                    TrAct.Dispose()
                    TrAct = Nothing
                End If
                If docLock IsNot Nothing Then
                    docLock.Dispose()
                    docLock = Nothing
                End If
            End Try
        End If

        Return RetVal
    End Function

    ''' <summary>
    ''' Ensures the grid layer, finds or builds the marker block definition, and inserts one
    ''' reference of it at the origin on that layer. If the layer cannot be created it only reports
    ''' this and returns the default ObjectId, which fails the IsValid check in displayGrid.
    ''' </summary>
    Private Function getGridObject(ByRef TrAct As Teigha.DatabaseServices.Transaction, ByRef Space As Teigha.DatabaseServices.BlockTableRecord) As Teigha.DatabaseServices.ObjectId
        Dim RetObjID As Teigha.DatabaseServices.ObjectId

        Dim DWG As Teigha.DatabaseServices.Database = Space.Database

        Dim GridLayerID As ObjectId = CBoxToolsCAD.createLayer(TrAct, DWG, pGridLayer, False)

        If GridLayerID.IsValid AndAlso Not GridLayerID.IsErased Then

            ' A missing or erased definition leads to a new one being built in the same
            ' transaction.
            Dim BlockID As Teigha.DatabaseServices.ObjectId = CBoxToolsCAD.getBlockDefByBlockName(pGridBlockName, True, True, DWG, TrAct)
            If Not BlockID.IsValid OrElse BlockID.IsErased Then
                Dim TBL As Teigha.DatabaseServices.BlockTable = TrAct.GetObject(DWG.BlockTableId, OpenMode.ForWrite)

                'Create block if not already existing
                Dim Pline As New Teigha.DatabaseServices.Polyline
                ' Example: 1.0 / 0.1 = 10, giving a square from -5 to 5 around the block origin;
                ' at scale 0.1 it covers one grid cell centered on the insertion point.
                Dim CandSize As Double = pGridSize / pBlockScale
                Pline.AddVertexAt(0, New Point2d(-CandSize / 2, -CandSize / 2), 0.0, 0.0, 0.0)
                Pline.AddVertexAt(1, New Point2d(CandSize / 2, -CandSize / 2), 0.0, 0.0, 0.0)
                Pline.AddVertexAt(2, New Point2d(CandSize / 2, CandSize / 2), 0.0, 0.0, 0.0)
                Pline.AddVertexAt(3, New Point2d(-CandSize / 2, CandSize / 2), 0.0, 0.0, 0.0)
                ' Closing the polyline draws the fourth edge back to the first vertex.
                Pline.Closed = True


                'Create a symbol table record
                Dim BTR As New Teigha.DatabaseServices.BlockTableRecord

                ' The ID attribute starts at -1 at the block origin; its height of pGridSize / 10
                ' = 0.1 block units appears as 0.01 drawing units at scale 0.1.
                Dim AD_ID As New Teigha.DatabaseServices.AttributeDefinition
                AD_ID.Position = New Teigha.Geometry.Point3d(0, 0, 0)
                AD_ID.Prompt = "Grid square ID "
                AD_ID.Tag = pGridBlockIDAttrName
                AD_ID.TextString = "-1"
                AD_ID.Height = (pGridSize / 10.0)

                Dim AD_REF_PNTS As New Teigha.DatabaseServices.AttributeDefinition
                AD_REF_PNTS.Position = New Teigha.Geometry.Point3d(0, 0, 0)
                AD_REF_PNTS.Prompt = "Ref Pnts IDs "
                AD_REF_PNTS.Tag = pGridRefPntListAttrName
                AD_REF_PNTS.TextString = ""
                AD_REF_PNTS.Height = (pGridSize / 10.0)

                ' Only the reference-point list is hidden; the ID stays visible on each marker.
                AD_REF_PNTS.Invisible = True

                BTR.Name = pGridBlockName

                'Add the new block to the block table
                TBL.Add(BTR)
                TrAct.AddNewlyCreatedDBObject(BTR, True)
                BTR.AppendEntity(Pline)
                BTR.AppendEntity(AD_ID)
                BTR.AppendEntity(AD_REF_PNTS)
                'add the new objects to the transaction
                TrAct.AddNewlyCreatedDBObject(Pline, True)
                TrAct.AddNewlyCreatedDBObject(AD_ID, True)
                TrAct.AddNewlyCreatedDBObject(AD_REF_PNTS, True)
                BlockID = BTR.Id
            End If

            'Insert the block. We get a blockreference ID
            RetObjID = CBoxToolsCAD.insertBlockRef(BlockID, Space, Teigha.Geometry.Point3d.Origin, 0.0, New Teigha.Geometry.Scale3d(pBlockScale, pBlockScale, pBlockScale), GridLayerID, DWG, TrAct)


        Else
            If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Layer für Raster-Block nicht erstellbar (Name: " & pGridLayer & ".", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
            Else
                TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Layer for Raster-Block could not be created (Name: " & pGridLayer & ".", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.All, False, Nothing)
            End If
        End If

        Return RetObjID
    End Function

    ''' <summary>
    ''' Changing this name redirects both the markers and the temporary reference to another layer,
    ''' which is created if it does not exist.
    ''' </summary>
    <System.ComponentModel.Browsable(True)> _
    <System.ComponentModel.DisplayName("Grid Layer Name")> _
    <System.ComponentModel.Description("Layer containing the grid" & vbCrLf & _
                                   "Layer auf dem der Raster liegt.")> _
    <System.ComponentModel.Category("Function-Details")>
    Public Property GridLayerName() As String
        Get
            Return pGridLayer
        End Get
        Set(ByVal value As String)
            pGridLayer = value
        End Set
    End Property

    ''' <summary>
    ''' A new name changes the attribute tag that displayGrid writes; it only takes effect in a
    ''' block definition built after the change.
    ''' </summary>
    <System.ComponentModel.Browsable(True)> _
    <System.ComponentModel.DisplayName("Reference Point List Attribute")> _
    <System.ComponentModel.Description("Attribute to contain the list of circles used to calculate a grid section's Z-coordinate" & vbCrLf & _
                                   "Attribut welches die Liste der Kreise enthalten soll, welche auf einen Rasterpunkt einfluss hatten.")> _
    <System.ComponentModel.Category("Function-Details")>
    Public Property GridRefPntListAttrName() As String
        Get
            Return pGridRefPntListAttrName
        End Get
        Set(ByVal value As String)
            pGridRefPntListAttrName = value
        End Set
    End Property

    ''' <summary>
    ''' Holds a database object together with the center of its extents, a copy of that center at Z
    ''' 0, a string ID, two angle bounds and an evaluation flag that callers set.
    ''' </summary>
    Friend Class myGridObject
        Sub New(ByVal DBObj As DBObject, ID As String)
            pDBObj = DBObj
            pObjID = DBObj.Id
            ' DBObj is converted to Entity for getCenter, so it must be an entity whose geometric
            ' extents can be computed.
            pCenterPnt3D = getCenter(DBObj)
            ' The Z 0 copy is fixed at construction; setting Pnt3D later does not update Pnt2D.
            pCenterPnt2D = New Point3d(pCenterPnt3D.X, pCenterPnt3D.Y, 0.0)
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

        Friend ReadOnly Property ID() As String
            Get
                Return pID
            End Get
        End Property

        Friend Property NextMinAng() As Integer
            Get
                Return pNextMinAng
            End Get
            Set(value As Integer)
                pNextMinAng = value
            End Set
        End Property

        Friend Property NextMaxAng() As Integer
            Get
                Return pNextMaxAng
            End Get
            Set(value As Integer)
                pNextMaxAng = value
            End Set
        End Property

        Friend Property isEvaluated() As Boolean
            Get
                Return pIsEvaluated
            End Get
            Set(value As Boolean)
                pIsEvaluated = value
            End Set
        End Property

        Private pDBObj As DBObject
        Private pObjID As ObjectId
        Private pCenterPnt3D As Point3d
        Private pCenterPnt2D As Point3d
        Private pID As String
        Private pNextMinAng As Integer
        Private pNextMaxAng As Integer
        Private pIsEvaluated As Boolean

        ''' <summary>
        ''' Returns the midpoint of the geometric extents, e.g. min (0,0,0) and max (4,2,6) give
        ''' (2,1,3); a polyline is measured again the same way, with the same result.
        ''' </summary>
        Private Function getCenter(ByVal Entity As Teigha.DatabaseServices.Entity) As Teigha.Geometry.Point3d
            Dim RetPnt As Teigha.Geometry.Point3d = Teigha.Geometry.Point3d.Origin
            Dim EntExt As Teigha.DatabaseServices.Extents3d = Entity.GeometricExtents()
            RetPnt = EntExt.MinPoint + (EntExt.MaxPoint - EntExt.MinPoint) / 2.0

            Dim Pline As Teigha.DatabaseServices.Polyline = TryCast(Entity, Teigha.DatabaseServices.Polyline)

            If Pline Is Nothing Then

                Dim DBObjColl As New Teigha.DatabaseServices.DBObjectCollection

                Dim BlkRef As Teigha.DatabaseServices.BlockReference = TryCast(Entity, Teigha.DatabaseServices.BlockReference)

                If Not BlkRef Is Nothing Then

                End If

            End If
            If Not Pline Is Nothing Then

                EntExt = Pline.GeometricExtents()
                RetPnt = EntExt.MinPoint + (EntExt.MaxPoint - EntExt.MinPoint) / 2.0

            End If

            Return RetPnt
        End Function
    End Class

End Class
