' Smooths the heights of a point grid built by an earlier grid-creation step. Each inside grid
' point gets a new Z that is the weighted mean of the Z values in a 7×7 neighbourhood around it.
' executeFunction calls enhancedGridHeightAdjustment, which takes the grid from cSharedData and
' copies it so every average reads pre-run heights. It then builds the weight matrix from the six
' WeightMult properties, and for each point getPntMatrix gathers the neighbour heights and getNewZ
' forms the mean. The pass runs either sequentially or as parallel column loops per row, and it
' colours the points against the lowest and highest new Z only after all heights are set. Weights,
' colours and threading are browsable properties, and a nested myGridObject class pairs a drawing
' object with its bounding-box centre.
Imports System.ComponentModel
Imports System.Reflection
Imports System.Xml.Serialization
Imports Teigha.BoundaryRepresentation
Imports Teigha.Colors
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports _CAD = Bricscad.ApplicationServices.Core
Imports _cTte = TORTERIO.CBox.CBoxToolsGeneral
Imports _CADDB = Teigha.DatabaseServices
Imports _CADEd = Bricscad.EditorInput
Imports Bricscad.EditorInput
Imports _cADU = TORTERIO.CBox.CreateEntityFromZDrive

''' <summary>
''' Script item that runs the height smoothing; its settings are the browsable properties further
''' down and are serialised with the object.
''' </summary>
<Serializable()> Public Class AcScriptObjects_PrireTia_EnhancedGridHeightAdjustment
    Inherits CBoxBase

#Region "shared data"
    ''' <summary>
    ''' Grid of points from the grid-creation step, indexed by ArrayX and ArrayY, with Nothing cells
    ''' as gaps. Points in it receive their new heights in place during a run.
    ''' </summary>
    Private pSharedPntArray(,) As AcScriptObjects_PrireTia_CreateGrid.myArrayPnt
    ''' <summary>
    ''' When True, a debug layer is created in the transaction and adjusted points may be drawn on
    ''' it.
    ''' </summary>
    Private pDebug As Boolean = False
    Private pGridLayerName As String = "CBoxRasterBlock"
    Private pCircleCount As Integer = 5
    Private pMinColor As System.Drawing.Color
    Private pMaxColor As System.Drawing.Color
    ''' <summary>
    ''' Default weights by ring: 16 for the centre, 8 for the direct neighbours, 6 for the
    ''' diagonals, 4 for cells two steps away on an axis, 2 for the rest of ring two and 0 for the
    ''' outer ring. By default, the outermost ring of the 7×7 matrix therefore adds nothing.
    ''' </summary>
    Private pWeightMult0 As Double = 16.0
    Private pWeightMult1 As Double = 8.0
    Private pWeightMult2 As Double = 6.0
    Private pWeightMult3 As Double = 4.0
    Private pWeightMult4 As Double = 2.0
    Private pWeightMult5 As Double = 0.0
    Private pCopyResult As Boolean = False
    Private pCopyToLayer As String = ""

#End Region

#Region "base"

#Region "metadata"

    ''' <summary>
    ''' Names and texts are chosen by whether the language code starts with DE, ignoring case; every
    ''' other language gets the English text.
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemName As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Erweiterte Raster Anpassung"
            Else
                Return "Enhanced Grid Adjustment"
            End If
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemDescription As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                ' The group name comes first, followed by the item name on its own line.
                Return String.Concat(AcScriptItemGroupName, ": " & vbCrLf & "Erweiterte Raster Anpassung")
            Else
                Return String.Concat(AcScriptItemGroupName, ": " & vbCrLf & "Enhanced Grid Adjustment")
            End If
        End Get
    End Property

    ''' <summary>
    ''' The group name is looked up in a shared constants table by the numeric language code.
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemGroupName As String
        Get
            Return CBoxToolsCAD.CBoxConstants.CBoxGroupName_CADDIV(CBoxBase.LanguageCodeAsInt)
        End Get
    End Property

    ''' <summary>
    ''' The item is always enabled.
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemEnabled As Boolean
        Get
            Return True
        End Get
    End Property


    ''' <summary> Bezeichnung im Menu </summary>
    Public Overrides ReadOnly Property AcScriptItemName_DISPLAY() As String
        Get
            ' Menu label; it gives the same text as AcScriptItemName.
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Return "Erweiterte Raster Anpassung"
            Else
                Return "Enhanced Grid Adjustment"
            End If
        End Get
    End Property
    ''' <summary>
    ''' Long description for the user. The stated precondition matches the message that
    ''' enhancedGridHeightAdjustment gives when cSharedData.isValid fails.
    ''' </summary>
    Public Overrides Function AcScriptItemDescriptionsLong() As String
        Dim Description As String = ""
        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
            Description = "Passt die Z-Koordinate von Rasterelementen laut Z-Koordinaten von umliegenden Rasterelementen an."
            Description &= vbCrLf & "Funktion 'Raster Erstellung' muss zuerst ausgeführt worden sein"
        Else
            Description = "Adjusts the Z-coordinate of grid elements according to surrounding grid elements."
            Description &= vbCrLf & "Function 'Create Grid' must be executed first"
        End If
        Return Description
    End Function

    ''' <summary>
    ''' empty =  ALL
    ''' pipe separated for more than one company
    ''' compare with cCADx_adv.CBoxToolsCAD.xTORTERIOMgtSys.getModCompanyName(edvRevision) AND edvModification, e.g.  "TORTERIO_OLD|TORTERIO_DUMMY"
    ''' </summary>
    Public Overrides ReadOnly Property ModuleLimitedToCompanies() As String
        Get
            Return "TORTERIO_*"
        End Get
    End Property

    Public Overrides ReadOnly Property DateFunctionIntroduction As String
        Get
            Return "2022-01-11"
        End Get
    End Property

    Public Overrides ReadOnly Property DateFunctionLastUpdate As String
        Get
            Return "2022-01-11"
        End Get
    End Property

#End Region

    ''' <summary>
    ''' The app name appears in the module-not-activated message of executeFunction.
    ''' </summary>
    Public Overrides ReadOnly Property TORTERIORegAppName As String = "CBox_Advanced"
    Public Overrides ReadOnly Property TORTERIORegAppID As String = "5930"

    ''' <summary>
    ''' Returns True and does not read Path.
    ''' </summary>
    Public Overrides Function initAssembly(ByVal Path As String) As Boolean
        Dim bOKTemp As Boolean = False
        Try
            bOKTemp = True
        Catch ex As Exception

        End Try
        Return bOKTemp
    End Function

    ''' <summary> Main function to be executed in respective class </summary>
    Public Overrides Function executeFunction(ByVal AcadDoc As Bricscad.ApplicationServices.Document) As Boolean
        ' Entry point. It runs enhancedGridHeightAdjustment, which takes its own document lock and
        ' transaction, and turns any exception escaping it into a localised message and a False
        ' result.
        Dim bOKTemp As Boolean = True
        If bOKTemp Then

            Using Tr As Transaction = Nothing : Using docLock As Bricscad.ApplicationServices.DocumentLock = Nothing
                    Try
                        ' main processing 
                        bOKTemp = enhancedGridHeightAdjustment(AcadDoc)
                    Catch ex As Exception
                        ' Catching here means the caller gets False rather than an exception.
                        If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                            Call TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler bei Rasteranpassung.", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Standard, False, Nothing)
                        Else
                            Call TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error during grid adjustment.", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Standard, False, Nothing)
                        End If

                        bOKTemp = False
                    End Try

                End Using
            End Using


        Else
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Call TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Modul nicht aktiviert (" & Me.TORTERIORegAppName & "/" & System.Reflection.Assembly.GetExecutingAssembly.GetName.Name & ").", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Standard, False, Nothing)
            Else
                Call TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Module not activated (" & Me.TORTERIORegAppName & "/" & System.Reflection.Assembly.GetExecutingAssembly.GetName.Name & ").", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Standard, False, Nothing)
            End If
            bOKTemp = False
        End If

        Return bOKTemp
    End Function


#End Region

#Region "main function"
    ''' <summary>
    ''' Returns True only when the grid was valid and the transaction was committed. Any exception
    ''' inside the main block is reported and gives False.
    ''' </summary>
    Public Function enhancedGridHeightAdjustment(ByRef AcadDoc As Bricscad.ApplicationServices.Document
                               ) As Boolean
        Dim bOKTemp As Boolean = True
        ' The grid must already have been built for this document. Otherwise nothing is changed
        ' and the Else branch reports it.
        If cSharedData.isValid(AcadDoc) Then

            ' Points are changed in place through this array, while the copy made below keeps the
            ' heights as they were.
            Me.pSharedPntArray = cSharedData.Arr

            'Get DataBase and Editor
            Dim db As Teigha.DatabaseServices.Database = AcadDoc.Database
            Dim ed As Bricscad.EditorInput.Editor = AcadDoc.Editor


            ' Declared outside Try so Finally can release both whatever happens.
            Dim docLock As Bricscad.ApplicationServices.DocumentLock = Nothing
            Dim tr As Transaction = Nothing
            If bOKTemp Then
                Try
                    'lock the document
                    docLock = AcadDoc.LockDocument()

                    ' Start a transaction
                    tr = AcadDoc.Database.TransactionManager.StartTransaction()
                    ' Open the MODEL space for write
                    Dim modelSp As BlockTableRecord = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(tr, db, OpenMode.ForWrite)

                    ' Stays Nothing unless pDebug is set.
                    Dim cLayerGridAdjustDebug As ObjectId = Nothing

                    If pDebug Then
                        ' The debug layer is only created when pDebug is set, inside the same
                        ' transaction as everything else.
                        cLayerGridAdjustDebug = CBoxToolsCAD.createLayer(tr, db, "CBoxGridAdjustDebug", False)
                    End If


                    ' Starting at the opposite extremes makes the first new Z both the minimum and
                    ' the maximum. If no point is inside, both keep these values, but the colour
                    ' loop then makes no calls.
                    Dim minZ As Double = Double.MaxValue
                    Dim maxZ As Double = Double.MinValue
                    ' The parallel tasks below share the range, so they update it one at a time.
                    Dim minMaxLock As New Object

                    ' A copy of the points as they were before the run, so every average reads
                    ' the old heights of its neighbours, not ones already smoothed.
                    Dim PntArrayCopy(,) As AcScriptObjects_PrireTia_CreateGrid.myArrayPnt = Me.pSharedPntArray.Clone()
                    ' Clone copies only the references, so each point is rebuilt as a new object;
                    ' otherwise the smoothing would change the very objects the averages read.
                    ' Each copy goes to the cell named by its own ArrayX and ArrayY, and
                    ' getPntMatrix relies on this when it looks neighbours up by index offset.
                    ' Nothing cells stay Nothing.
                    For Each p0 As AcScriptObjects_PrireTia_CreateGrid.myArrayPnt In Me.pSharedPntArray
                        If p0 IsNot Nothing Then PntArrayCopy(p0.ArrayX, p0.ArrayY) = New AcScriptObjects_PrireTia_CreateGrid.myArrayPnt(p0.Pnt, p0.Pnt00, p0.Angle, p0.IsInside, p0.ArrayX, p0.ArrayY)
                    Next
                    'main processing

                    Dim WeightMatrix(,) As Double = getWeightMatrix()


                    ' Both branches give the same heights. Every average reads PntArrayCopy, and
                    ' each cell of pSharedPntArray is written by a single iteration, so processing
                    ' order does not affect the result.
                    If pMultithread Then
                        Dim po As New ParallelOptions()
                        ' Leaves ExcludedCores processors free but never goes below one. For
                        ' example, 8 processors with 2 excluded allow 6 tasks, and 2 processors
                        ' with 2 excluded allow 1.
                        po.MaxDegreeOfParallelism = Math.Max(1, System.Environment.ProcessorCount - pExcludedCores)

                        ' Rows run one after another and only the columns within a row run in
                        ' parallel. Parallel.For returns once the whole row is done, before the
                        ' next row starts.
                        For i As Integer = 0 To pSharedPntArray.GetLength(0) - 1
                            Parallel.For(0, pSharedPntArray.GetLength(1), po, Sub(tIndex)
                                                                                  ' Row i and column tIndex address one cell; this
                                                                                  ' iteration reads and writes only that cell of
                                                                                  ' pSharedPntArray.
                                                                                  Dim p1 As AcScriptObjects_PrireTia_CreateGrid.myArrayPnt = pSharedPntArray(i, tIndex)
                                                                                  If p1 IsNot Nothing Then
                                                                                      ' Gaps and points outside the area keep their
                                                                                      ' heights and are not coloured.
                                                                                      If p1.IsInside Then

                                                                                          Dim newZ As Double = getNewZ(PntArrayCopy, p1, WeightMatrix)

                                                                                          SyncLock minMaxLock
                                                                                              If newZ < minZ Then
                                                                                                  minZ = newZ
                                                                                              End If

                                                                                              If newZ > maxZ Then
                                                                                                  maxZ = newZ
                                                                                              End If
                                                                                          End SyncLock

                                                                                          ' Only Z changes, so X and Y stay on the grid
                                                                                          ' position.
                                                                                          Dim p2 As New Teigha.Geometry.Point3d(p1.Pnt.X, p1.Pnt.Y, newZ)
                                                                                          Dim v1 = p1.Pnt.GetVectorTo(p2)
                                                                                          ' Point3d is a value type, so the new point has to
                                                                                          ' be assigned back to p1.Pnt for the change to take
                                                                                          ' effect.
                                                                                          p1.Pnt = p2



                                                                                          If pDebug Then
                                                                                              Dim dPnt As New DBPoint(p1.Pnt)
                                                                                              dPnt.Color = Teigha.Colors.Color.FromColor(p1.Color)
                                                                                              dPnt.LayerId = cLayerGridAdjustDebug

                                                                                              If dPnt.ObjectId.IsValid Then
                                                                                                  modelSp.AppendEntity(dPnt)
                                                                                                  tr.AddNewlyCreatedDBObject(dPnt, True)
                                                                                              End If
                                                                                          End If


                                                                                      End If
                                                                                  End If
                                                                              End Sub)
                        Next
                    Else
                        ' Sequential branch: the same computation as above, with no lock needed
                        ' for the range.
                        For Each p1 As AcScriptObjects_PrireTia_CreateGrid.myArrayPnt In pSharedPntArray
                            If p1 IsNot Nothing Then
                                If p1.IsInside Then

                                    Dim newZ As Double = getNewZ(PntArrayCopy, p1, WeightMatrix)

                                    If newZ < minZ Then
                                        minZ = newZ
                                    End If

                                    If newZ > maxZ Then
                                        maxZ = newZ
                                    End If

                                    Dim p2 As New Teigha.Geometry.Point3d(p1.Pnt.X, p1.Pnt.Y, newZ)
                                    Dim v1 = p1.Pnt.GetVectorTo(p2)
                                    p1.Pnt = p2

                                End If
                            End If
                        Next
                    End If
                    ' Colours are given once all heights are known, against the final range.
                    For Each p1 As AcScriptObjects_PrireTia_CreateGrid.myArrayPnt In pSharedPntArray
                        ' getColor receives the final range and both colours, with MinColorRGB
                        ' given next to minZ and MaxColorRGB next to maxZ.
                        If p1 IsNot Nothing AndAlso p1.IsInside Then p1.getColor(minZ, maxZ, MinColorRGB, MaxColorRGB)
                    Next


                    ' Save the new object to the database
                    If bOKTemp Then
                        ' Commits only while bOKTemp is True. An exception jumps past this to
                        ' Catch, and Finally then disposes the uncommitted transaction, which
                        ' aborts it.
                        tr.Commit()
                    End If


                Catch ex As Exception
                    If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                        Call TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Funktion fehlgeschlagen", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Standard, False, Nothing)
                    Else
                        Call TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("function error", ex, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Standard, False, Nothing)
                    End If

                    ' Errors inside the locked block are reported here, and Finally still releases
                    ' the transaction and the lock.
                    bOKTemp = False
                Finally
                    ' Runs on success and on failure alike. The transaction is disposed before the
                    ' lock, so no open transaction outlives the lock.
                    If tr IsNot Nothing Then
                        tr.Dispose()
                        tr = Nothing
                    End If
                    If docLock IsNot Nothing Then
                        docLock.Dispose()
                        docLock = Nothing
                    End If
                End Try
            End If
        Else
            ' Reached when cSharedData.isValid fails; no lock or transaction has been taken at
            ' this point.
            If LanguageCodeShort.ToUpper.StartsWith("DE") Then
                Call TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Funktion für Raster ermitteln wurde für diese DWG noch nicht (erfolgreich) ausgeführt.", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Standard, False, Nothing)
            Else
                Call TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Function to evaluate raster points was not started for this dwg-file (or failed).", Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Standard, False, Nothing)
            End If
            bOKTemp = False
        End If



        Return bOKTemp
    End Function

#End Region

#Region "support functions"
    ''' <summary>
    ''' Returns the weighted mean of the pre-run heights around ArrayPnt. Cells marked
    ''' Double.MinValue (off the grid, gaps or outside points) are left out of both the weighted sum
    ''' and the weight total, so near edges the mean is taken over fewer cells. For a point at grid
    ''' cell (0,0) whose available cells are all inside, only the 4×4 quarter of the window counts
    ''' and the default weights total 52. Returns 0.0 if ArrayPnt is Nothing.
    ''' </summary>
    Private Function getNewZ(ByRef PntArrayCopy(,) As AcScriptObjects_PrireTia_CreateGrid.myArrayPnt, ByVal ArrayPnt As AcScriptObjects_PrireTia_CreateGrid.myArrayPnt,
                             ByVal WeightMatrix(,) As Double) As Double
        Dim newZ As Double = 0.0
        Try
            If ArrayPnt IsNot Nothing Then
                Dim ix As Integer = ArrayPnt.ArrayX
                Dim iy As Integer = ArrayPnt.ArrayY

                Dim sumZ As Double = 0.0
                Dim sumWeights As Double = 0.0

                ' Passing the weight matrix dimensions keeps the height window and the weights the
                ' same size, so both are indexed by the same iMat and iMat2.
                Dim PntMatrix(,) As Double = getPntMatrix(PntArrayCopy, ix, iy, WeightMatrix.GetLength(0), WeightMatrix.GetLength(1))

                'einzel Werte mit Gewichts-Matrix multiplizieren
                For iMat As Integer = 0 To WeightMatrix.GetLength(0) - 1
                    For iMat2 As Integer = 0 To WeightMatrix.GetLength(1) - 1
                        ' Double.MinValue marks a missing cell. A cell with weight 0, as in the
                        ' default outer ring, is still summed but adds nothing to either total.
                        If PntMatrix(iMat, iMat2) <> Double.MinValue Then
                            Dim tZ As Double = PntMatrix(iMat, iMat2) * WeightMatrix(iMat, iMat2)

                            sumZ = sumZ + tZ
                            sumWeights = sumWeights + WeightMatrix(iMat, iMat2)
                        End If
                    Next
                Next

                ' The result is the weighted mean of the available heights. With the default
                ' weights and every cell present the weights add up to 16 + 4×8 + 4×6 + 4×4 +
                ' 12×2 = 112. On a flat surface at Z 10 with the centre at Z 17, that gives
                ' (16×17 + 96×10) / 112 = 1232 / 112 = 11. If every weight that gets summed is
                ' zero, the point keeps its height.
                newZ = If(sumWeights > 0, sumZ / sumWeights, ArrayPnt.Pnt.Z)


            End If
        Catch ex As Exception
            ' On any error, the point keeps its height.
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("getNewZ Error: " & ex.Message, Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Standard, False, Nothing)
            Return ArrayPnt.Pnt.Z
        End Try

        Return newZ
    End Function

#End Region


#Region "functions u"
    ''' <summary> Stellt eine Matrix der Z-Werte der umliegenden Rasterpunkte zur Verfügung</summary>
    ''' <returns>die Matrix der Z-Werte</returns>
    Private Function getPntMatrix(ByVal PntArr(,) As AcScriptObjects_PrireTia_CreateGrid.myArrayPnt, ByVal StartPntX As Integer, ByVal StartPntY As Integer,
                                   ByVal ArrLenX As Integer, ByVal ArrLenY As Integer) As Double(,)
        ' Window cell (ix, iy) maps to grid cell (StartPntX + ix − ArrLenX\2, StartPntY + iy −
        ' ArrLenY\2), so in a 7×7 window the centre (3,3) is the point itself. For StartPnt (1,2),
        ' window cell (0,0) maps to (−2,−1), which is off the grid, and window cell (6,6) maps to
        ' (4,5).
        Dim result(ArrLenX - 1, ArrLenY - 1) As Double
        Try
            Dim startPnt(1) As Integer
            startPnt(0) = ArrLenX \ 2
            startPnt(1) = ArrLenY \ 2

            For ix As Integer = 0 To ArrLenX - 1
                For iy As Integer = 0 To ArrLenY - 1

                    ' Double.MinValue is the marker getNewZ skips. It stays for cells off the
                    ' grid, gaps and points that are not inside.
                    Dim zTemp As Double = Double.MinValue
                    Dim i0(1) As Integer

                    i0(0) = ix - startPnt(0)
                    i0(1) = iy - startPnt(1)


                    Dim iTemp(1) As Integer
                    iTemp(0) = StartPntX + i0(0)
                    iTemp(1) = StartPntY + i0(1)

                    ' Bounds are checked before indexing, so windows that hang over the grid edge
                    ' do not throw.
                    If iTemp(0) >= 0 AndAlso
                        iTemp(0) <= PntArr.GetLength(0) - 1 AndAlso
                        iTemp(1) >= 0 AndAlso
                        iTemp(1) <= PntArr.GetLength(1) - 1 Then

                        Dim p1 As AcScriptObjects_PrireTia_CreateGrid.myArrayPnt = PntArr(iTemp(0), iTemp(1))

                        ' Neighbours outside the area are excluded, so their heights never pull on
                        ' inside points.
                        If p1 IsNot Nothing AndAlso p1.IsInside Then
                            zTemp = PntArr(iTemp(0), iTemp(1)).Pnt.Z
                        Else
                            zTemp = Double.MinValue
                        End If

                    Else
                        zTemp = Double.MinValue
                    End If

                    result.SetValue(zTemp, ix, iy)

                Next
            Next

        Catch ex As Exception
            ' An error is reported by message and the matrix is returned as filled so far.
            TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("PntMatrix Error: " & ex.Message, Nothing, TORTERIO.TORTERIOTools.TORTERIOMessaging.MsgTypes.Standard, False, Nothing)
        End Try

        Return result
    End Function

    ''' <summary>
    ''' Builds a symmetric 7×7 matrix in rings around the centre cell (3,3). WeightMult0 sits at the
    ''' centre, WeightMult1 on the four direct neighbours, WeightMult2 on the four diagonals,
    ''' WeightMult3 on the four cells two steps away on an axis, WeightMult4 on the other twelve
    ''' cells of ring two and WeightMult5 on all twenty-four outer cells. The matrix is rebuilt from
    ''' the properties on each run, so edited weights apply to the next run.
    ''' </summary>
    Private Function getWeightMatrix() As Double(,)
        Dim WeightMatrix(,) As Double =
            {{WeightMult5, WeightMult5, WeightMult5, WeightMult5, WeightMult5, WeightMult5, WeightMult5},
             {WeightMult5, WeightMult4, WeightMult4, WeightMult3, WeightMult4, WeightMult4, WeightMult5},
             {WeightMult5, WeightMult4, WeightMult2, WeightMult1, WeightMult2, WeightMult4, WeightMult5},
             {WeightMult5, WeightMult3, WeightMult1, WeightMult0, WeightMult1, WeightMult3, WeightMult5},
             {WeightMult5, WeightMult4, WeightMult2, WeightMult1, WeightMult2, WeightMult4, WeightMult5},
             {WeightMult5, WeightMult4, WeightMult4, WeightMult3, WeightMult4, WeightMult4, WeightMult5},
             {WeightMult5, WeightMult5, WeightMult5, WeightMult5, WeightMult5, WeightMult5, WeightMult5}}


        Return WeightMatrix
    End Function

    ''' <summary>
    ''' These properties appear in the property grid under Function-Details. A negative value is
    ''' refused with a message box and the old value stays, which keeps every weight non-negative,
    ''' so the weight total in getNewZ is zero only when all summed weights are zero. Setting
    ''' WeightMult0 to 0 makes the new height ignore the point's own old height.
    ''' </summary>
    <Description("Weight Multiplier for the main point" & vbCrLf & vbCrLf & ".")>
    <Category("Function-Details")>
    <DisplayName("WeightValue 0")>
    <Browsable(True)>
    Public Property WeightMult0 As Double
        Get
            Return Me.pWeightMult0
        End Get
        Set(ByVal value As Double)
            If value >= 0 Then
                Me.pWeightMult0 = value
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
    ''' Weight of the four direct neighbours. With the defaults, raising it from 8 to 16 gives each
    ''' of them as much pull as the centre.
    ''' </summary>
    <Description("Weight Multiplier 1" & vbCrLf & vbCrLf & ".")>
    <Category("Function-Details")>
    <DisplayName("WeightValue 1")>
    <Browsable(True)>
    Public Property WeightMult1 As Double
        Get
            Return Me.pWeightMult1
        End Get
        Set(ByVal value As Double)
            If value >= 0 Then
                Me.pWeightMult1 = value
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
    ''' Weight of the four diagonal neighbours.
    ''' </summary>
    <Description("Weight Multiplier 2" & vbCrLf & vbCrLf & ".")>
    <Category("Function-Details")>
    <DisplayName("WeightValue 2")>
    <Browsable(True)>
    Public Property WeightMult2 As Double
        Get
            Return Me.pWeightMult2
        End Get
        Set(ByVal value As Double)
            If value >= 0 Then
                Me.pWeightMult2 = value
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
    ''' Weight of the four cells two steps away along a row or a column.
    ''' </summary>
    <Description("Weight Multiplier 3" & vbCrLf & vbCrLf & ".")>
    <Category("Function-Details")>
    <DisplayName("WeightValue 3")>
    <Browsable(True)>
    Public Property WeightMult3 As Double
        Get
            Return Me.pWeightMult3
        End Get
        Set(ByVal value As Double)
            If value >= 0 Then
                Me.pWeightMult3 = value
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
    ''' Weight of the remaining twelve cells of the second ring.
    ''' </summary>
    <Description("Weight Multiplier 4" & vbCrLf & vbCrLf & ".")>
    <Category("Function-Details")>
    <DisplayName("WeightValue 4")>
    <Browsable(True)>
    Public Property WeightMult4 As Double
        Get
            Return Me.pWeightMult4
        End Get
        Set(ByVal value As Double)
            If value >= 0 Then
                Me.pWeightMult4 = value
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
    ''' Weight of the twenty-four cells of the outer ring. The default 0 leaves them out of the mean
    ''' even when those cells hold heights.
    ''' </summary>
    <Description("Weight Multiplier 5" & vbCrLf & vbCrLf & ".")>
    <Category("Function-Details")>
    <DisplayName("WeightValue 5")>
    <Browsable(True)>
    Public Property WeightMult5 As Double
        Get
            Return Me.pWeightMult5
        End Get
        Set(ByVal value As Double)
            If value >= 0 Then
                Me.pWeightMult5 = value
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
    ''' The colour is kept as three bytes that the Color property below builds and splits, so alpha
    ''' is not stored and reads back as opaque.
    ''' </summary>
    Private pMinColorRGB_R As Byte = 255
    Private pMinColorRGB_G As Byte = 255
    Private pMinColorRGB_B As Byte = 0


    ''' <summary>
    ''' Excluded from XML serialisation; the three byte properties below, hidden from the property
    ''' grid, are the public members that carry this colour. It is passed to getColor together with
    ''' minZ.
    ''' </summary>
    <Description("color for highest point" & vbCrLf & "Farbe für höchten Punkt" & ".")>
    <Category("Function-Details")>
    <DisplayName("Min Depth Color")>
    <Browsable(True)>
    <XmlIgnore()>
    Public Property MinColorRGB As System.Drawing.Color
        Get
            Return Drawing.Color.FromArgb(pMinColorRGB_R, pMinColorRGB_G, pMinColorRGB_B)
        End Get
        Set(value As System.Drawing.Color)
            pMinColorRGB_R = value.R
            pMinColorRGB_G = value.G
            pMinColorRGB_B = value.B
        End Set
    End Property

    ''' <summary>
    ''' Stored red part of MinColorRGB; setting it changes that colour directly.
    ''' </summary>
    <Browsable(False)>
    Public Property MinColorRGB_R As Byte
        Get
            Return pMinColorRGB_R
        End Get
        Set(value As Byte)
            pMinColorRGB_R = value
        End Set
    End Property

    <Browsable(False)>
    Public Property MinColorRGB_G As Byte
        Get
            Return pMinColorRGB_G
        End Get
        Set(value As Byte)
            pMinColorRGB_G = value
        End Set
    End Property

    <Browsable(False)>
    Public Property MinColorRGB_B As Byte
        Get
            Return pMinColorRGB_B
        End Get
        Set(value As Byte)
            pMinColorRGB_B = value
        End Set
    End Property


    Private pMaxColorRGB_R As Byte = 255
    Private pMaxColorRGB_G As Byte = 0
    Private pMaxColorRGB_B As Byte = 0


    ''' <summary>
    ''' Uses the same split storage as MinColorRGB and is passed to getColor together with maxZ.
    ''' </summary>
    <Description("Color for deepest point" & vbCrLf & "Farbe für tiefsten Punkt" & ".")>
    <Category("Function-Details")>
    <DisplayName("Max Depth Color")>
    <Browsable(True)>
    <XmlIgnore()>
    Public Property MaxColorRGB As System.Drawing.Color
        Get
            Return Drawing.Color.FromArgb(pMaxColorRGB_R, pMaxColorRGB_G, pMaxColorRGB_B)
        End Get
        Set(value As System.Drawing.Color)
            pMaxColorRGB_R = value.R
            pMaxColorRGB_G = value.G
            pMaxColorRGB_B = value.B
        End Set
    End Property

    <Browsable(False)>
    Public Property MaxColorRGB_R As Byte
        Get
            Return pMaxColorRGB_R
        End Get
        Set(value As Byte)
            pMaxColorRGB_R = value
        End Set
    End Property

    <Browsable(False)>
    Public Property MaxColorRGB_G As Byte
        Get
            Return pMaxColorRGB_G
        End Get
        Set(value As Byte)
            pMaxColorRGB_G = value
        End Set
    End Property

    <Browsable(False)>
    Public Property MaxColorRGB_B As Byte
        Get
            Return pMaxColorRGB_B
        End Get
        Set(value As Byte)
            pMaxColorRGB_B = value
        End Set
    End Property


    ''' <summary>
    ''' Chooses between the parallel and the sequential branch of enhancedGridHeightAdjustment.
    ''' </summary>
    Private pMultithread As Boolean = True

    <Description("Uses multithreading to calculate the Z-coordinate for each position on the grid if set to true" & vbCrLf & "Verwendet Multithreading um die Z-Koordinate für jede Position am Raster zu berechnen" & ".")>
    <Category("Function-Details")>
    <DisplayName("Use Multithreading")>
    <Browsable(True)>
    Public Property Multithread As Boolean
        Get
            Return pMultithread
        End Get
        Set(value As Boolean)
            pMultithread = value
        End Set
    End Property

    ''' <summary>
    ''' Processors to leave free. A value that would leave fewer than one processor still gives one
    ''' task.
    ''' </summary>
    Private pExcludedCores As Integer = 2

    <Description("Number of cores to not use" & vbCrLf & "Anzahl an Kerne die nicht verwendet werden sollen")>
    <Category("Function-Details")>
    <DisplayName("Excluded Cores")>
    <Browsable(True)>
    Public Property ExcludedCores As Integer
        Get
            Return pExcludedCores
        End Get
        Set(value As Integer)
            ' A negative value is refused with a message. Large values are allowed because the
            ' task count is clamped to at least 1.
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
#End Region


    ''' <summary>
    ''' Pairs a drawing object with its ObjectId, an ID string from the caller and its bounding-box
    ''' centre, stored both in 3D and flattened to Z 0. NextMinAng, NextMaxAng and isEvaluated are
    ''' plain values for callers to set.
    ''' </summary>
    Friend Class myGridObject

        ''' <summary>
        ''' The centre is computed once here. DBObj must be an Entity with extents, since getCenter
        ''' takes an Entity.
        ''' </summary>
        Sub New(ByVal DBObj As DBObject, ByVal ID As String)
            Me.pDBObj = DBObj
            Me.pObjID = DBObj.Id
            Me.pCenterPnt3D = Me.getCenter(DBObj)
            ' Pnt2D is fixed here and does not follow later changes made through Pnt3D.
            Me.pCenterPnt2D = New Point3d(Me.pCenterPnt3D.X, Me.pCenterPnt3D.Y, 0.0)
            Me.pID = ID
            Me.pIsEvaluated = False
        End Sub

        Private pDBObj As DBObject
        Private pObjID As ObjectId
        Private pCenterPnt3D As Point3d
        Private pCenterPnt2D As Point3d
        Private pID As String
        Private pNextMinAng, pNextMaxAng As Integer
        Private pIsEvaluated As Boolean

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
        ''' Returns the midpoint of the geometric extents; for example, extents from (0,0,0) to
        ''' (4,2,6) give (2,1,3). The Polyline branch computes it the same way, so every entity type
        ''' gets the bounding-box centre.
        ''' </summary>
        Private Function getCenter(ByVal Entity As Entity) As Point3d
            Dim pntResult As Point3d = Point3d.Origin

            Dim ext As Extents3d = Entity.GeometricExtents
            pntResult = ext.MinPoint + ((ext.MaxPoint - ext.MinPoint) / 2.0)

            Dim poly As Polyline = TryCast(Entity, Polyline)
            If poly Is Nothing Then
                Dim objColl1 As New DBObjectCollection
                Dim blk As BlockReference = TryCast(Entity, BlockReference)
                If blk IsNot Nothing Then

                End If
            End If


            If poly IsNot Nothing Then
                ext = poly.GeometricExtents
                pntResult = ext.MinPoint + ((ext.MaxPoint - ext.MinPoint) / 2.0)
            End If

            Return pntResult
        End Function

    End Class

End Class
