' Builds 2D cross-section drawings from 3D model DWGs in BricsCAD through the Teigha database API.
' Template blocks in the active drawing carry attributes that name the model files, a view
' direction, a 2D reference drawing and an output file. Crossection3D gathers and checks those
' attributes, then works through one model file at a time: it attaches the file as an xref, binds
' it and explodes it. For every template block that lists the file, it sizes a Section from the
' block's axes and generates the cut geometry into a new block definition. That block is cloned
' into an in-memory copy of the reference drawing, placed by getInsertPoint, rotated by
' getRotation and saved as its own DWG. The bound model, the temporary blocks, matching dimension
' styles and layers missing from the starting snapshot are then erased before the next model file.
Imports TORTERIO.TORTERIOAcadConn

Imports Teigha.Colors
Imports Teigha.DatabaseServices
Imports Teigha.Runtime
Imports Teigha.Geometry

Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput

Imports System.ComponentModel
Imports System.Reflection


''' <summary>
''' Plugin class on the CBoxBase contract. The overridden properties describe the command to the
''' host, executeFunction is its entry point, and the browsable properties near the end are the user
''' settings that Crossection3D reads through the backing fields.
''' </summary>
<Serializable>
Public Class AcScriptObjects_Crossection3D
	Inherits CBoxBase

	Const tDebug As Boolean = False
#Region "ModulSpecific Properties/Variables/SubRoutines/Functions"
	Public Overrides ReadOnly Property AcScriptItemName As String
		Get
			' Both language branches return the same text, so the displayed name does not depend
			' on the language.
			If LanguageCodeShort.ToUpper.StartsWith("DE") Then
				Return "Crosssection 3D"
			Else
				Return "Crosssection 3D"
			End If
		End Get
	End Property
	Public Overrides ReadOnly Property AcScriptItemDescription As String
		Get
			If LanguageCodeShort.ToUpper.StartsWith("DE") Then
				Return AcScriptItemGroupName & ": " & vbNewLine & "Crosssection 3D"
			Else
				Return AcScriptItemGroupName & ": " & vbNewLine & "Crosssection 3D"
			End If
		End Get
	End Property
	Public Overrides ReadOnly Property AcScriptItemGroupName As String
		Get
			' Hier eigenen/n ModulgruppenNamen eintragen
			Return CBoxToolsCAD.CBoxConstants.CBoxGroupName_CADDIV(LanguageCodeAsInt)
		End Get
	End Property
	Public Overrides ReadOnly Property AcScriptItemEnabled As Boolean
		Get
			' kann die Funktion ausgeführt werden
			Return True
		End Get
	End Property
	Public Overrides ReadOnly Property AcScriptItemName_DISPLAY As String
		Get
			If LanguageCodeShort.ToUpper.StartsWith("DE") Then
				Return "Crosssection 3D"
			Else
				Return "Crosssection 3D"
			End If
		End Get
	End Property
	Public Overrides Function AcScriptItemDescriptionsLong() As String
		Dim tmpS As String = ""
		' Only German gets a long description; every other language code gets an empty string.
		If LanguageCodeShort.ToUpper.StartsWith("DE") Then
			tmpS = "Lädt externe DWGs, welche in Referenzblöcken angegeben sind, als XRef und erzeugt daraus Schnitte laut vorgaben aus den Blockattributen. Diese Schnitte werden jeweils in eine eigene DWG exportiert. "
			tmpS = tmpS & ""
		Else
			tmpS = ""
		End If

		Return tmpS
	End Function

	Public Overrides ReadOnly Property ModuleLimitedToCompanies As String
		Get
			Return "TORTERIO_*;EVLEVIO"
		End Get
	End Property
	Public Overrides ReadOnly Property DateFunctionIntroduction As String
		Get
			Return "2022-07-13"
		End Get
	End Property
	Public Overrides ReadOnly Property DateFunctionLastUpdate As String
		Get
			Return "2023-05-08"
		End Get
	End Property

	Public Overrides ReadOnly Property TORTERIORegAppName As String = "CBox_Advanced"

	Public Overrides ReadOnly Property TORTERIORegAppID As String = "5930"

	''' <summary>
	''' Initialize Assembly Actions
	''' </summary>
	''' <returns></returns>
	Public Overrides Function initAssembly(Path As String) As Boolean
		Dim tmpBool As Boolean = False

		' No per-start preparation is done here; the method returns True.
		Try
			' Funktion bei jedem CADStart/-Prozess ausführen. Funktion als Hintergrundfunktion
			tmpBool = True
		Catch ex As Exception

		End Try

		Return tmpBool
	End Function

	''' <summary>
	''' Execute the Function
	''' </summary>
	''' <returns></returns>
	Public Overrides Function executeFunction(AcadDoc As Document) As Boolean
		Dim tmpBool As Boolean = True
		' Modulfreigabe über AppRegEintrag prüfen
		If tmpBool Then
			Dim tr As Transaction = Nothing,
				docLock As DocumentLock = Nothing

			' Crossection3D takes its own document lock and transactions. An exception escaping it
			' is reported through the messaging helper and makes the result False.
			Try
				' in der Try-Klammer auszuführenden Code einfügen
				'******************************************************************
				tmpBool = Crossection3D(AcadDoc)
				'******************************************************************
			Catch ex As Exception
				If LanguageCodeShort.ToUpper.StartsWith("DE") Then
					TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehler", ex)
				Else
					TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error", ex)
				End If
				tmpBool = False
			Finally
				If Not tr Is Nothing Then
					tr.Dispose()
					tr = Nothing
				End If
				If Not docLock Is Nothing Then
					docLock.Dispose()
				End If
			End Try
		Else
			If LanguageCodeShort.ToUpper.StartsWith("DE") Then
				TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Modul nicht aktiviert (" & TORTERIORegAppName & "/" & Assembly.GetExecutingAssembly.GetName.Name & ").")
			Else
				TORTERIO.TORTERIOTools.TORTERIOMessaging.MessageAdd2("Module not activated (" & TORTERIORegAppName & "/" & Assembly.GetExecutingAssembly.GetName.Name & ").")
			End If
			tmpBool = False
		End If
		Return tmpBool
	End Function
#End Region

#Region "Module specific Functions"

	''' <summary>
	''' Test command that cuts every selected 3D solid with a fixed vertical section line. A new
	''' Section entity is created for each solid, and all generated geometry is appended to model
	''' space. Each output array goes to its own layer, named after the array it came from.
	''' </summary>
	<CommandMethod("TORTERIO_AcToolsTest", "BCAD_SectionTest", CommandFlags.Session Or CommandFlags.Modal)>
	Public Sub BCAD_SectionTest()
		Dim AcadDoc As Document = Application.DocumentManager.MdiActiveDocument
		Dim DB As Database = AcadDoc.Database
		Dim EDIT As Editor = AcadDoc.Editor
		Dim docLock As DocumentLock = Nothing
		Dim tr As Transaction = Nothing
		Try
			docLock = AcadDoc.LockDocument
			tr = AcadDoc.Database.TransactionManager.StartTransaction
			Dim ModSpace As BlockTableRecord = TORTERIOAcTools.getModelSpace(tr, DB, OpenMode.ForWrite)
			Dim BlTab As BlockTable = tr.GetObject(DB.BlockTableId, OpenMode.ForWrite)
			Try
				Dim SS As SelectionSet = TORTERIOAcTools.getSelectionSet(EDIT, "*", True, True, "select objects")
				Dim tmpCol As ObjectIdCollection = TORTERIOAcTools.SelectionSet_to_ObjectIDCollection(SS)
				Dim sol As Solid3d
				' Nothing is committed when the selection is empty or absent. The transaction is
				' then disposed uncommitted, so any layers or model space changes made while
				' opening are discarded.
				If Not tmpCol Is Nothing AndAlso tmpCol.Count > 0 Then
					For Each tmpID As ObjectId In tmpCol

						sol = TryCast(tr.GetObject(tmpID, OpenMode.ForRead), Solid3d)
						' Only Solid3d entities are cut; any other selected object is skipped
						' without a message.
						If sol Is Nothing Then Continue For

						Dim pl As New Plane(Point3d.Origin, Vector3d.YAxis)
						Dim tmp_BG As Array = Nothing,
							tmp_FG As Array = Nothing,
							tmp_Fill As Array = Nothing,
							tmp_FCurve As Array = Nothing,
							tmp_Curve As Array = Nothing

						' The cut line runs from the origin to 8.15 units along X, and Z is the
						' vertical direction. Every solid is therefore cut in the XZ plane at Y =
						' 0, whatever its position.
						Dim CornerPoint1 As New Point3d(0, 0, 0),
							CornerPoint2 As New Point3d(8.15, 0, 0)
						' The Section is added to model space and registered before
						' GenerateSectionGeometry is called, so the section object lives in the
						' database when it computes geometry.
						Dim TempPoints As New Point3dCollection({CornerPoint1, CornerPoint2})

						Dim tmpSection As New Section(TempPoints, Vector3d.ZAxis)
						ModSpace.AppendEntity(tmpSection)
						tr.AddNewlyCreatedDBObject(tmpSection, True)

						' The output arrays are positional. In the Section API they come back as
						' intersection boundary, intersection fill, background, foreground and
						' curve tangency, so they land in tmp_Fill, tmp_BG, tmp_FG, tmp_FCurve and
						' tmp_Curve in that order.
						tmpSection.GenerateSectionGeometry(sol,
								 tmp_Fill, tmp_BG, tmp_FG, tmp_FCurve, tmp_Curve)

						' createLayer is called again for each solid. Layer color 7 is requested
						' for all five output layers.
						Dim tmpLayerID As ObjectId = TORTERIOAcTools.createLayer(tr, AcadDoc.Database, "Section_BG", 7, -1, 0.0, "", True, True, 0)
						For Each tmpAcEnt As Entity In tmp_BG
							tmpAcEnt.LayerId = tmpLayerID
							ModSpace.AppendEntity(tmpAcEnt)
							tr.AddNewlyCreatedDBObject(tmpAcEnt, True)
						Next
						tmpLayerID = TORTERIOAcTools.createLayer(tr, AcadDoc.Database, "Section_FG", 7, -1, 0.0, "", True, True, 0)
						For Each tmpAcEnt As Entity In tmp_FG
							tmpAcEnt.LayerId = tmpLayerID
							ModSpace.AppendEntity(tmpAcEnt)
							tr.AddNewlyCreatedDBObject(tmpAcEnt, True)
						Next
						tmpLayerID = TORTERIOAcTools.createLayer(tr, AcadDoc.Database, "Section_FCurve", 7, -1, 0.0, "", True, True, 0)
						For Each tmpAcEnt As Entity In tmp_FCurve
							tmpAcEnt.LayerId = tmpLayerID
							ModSpace.AppendEntity(tmpAcEnt)
							tr.AddNewlyCreatedDBObject(tmpAcEnt, True)
						Next
						tmpLayerID = TORTERIOAcTools.createLayer(tr, AcadDoc.Database, "Section_XCurve", 7, -1, 0.0, "", True, True, 0)
						For Each tmpAcEnt As Entity In tmp_Curve
							tmpAcEnt.LayerId = tmpLayerID
							ModSpace.AppendEntity(tmpAcEnt)
							tr.AddNewlyCreatedDBObject(tmpAcEnt, True)
						Next
						tmpLayerID = TORTERIOAcTools.createLayer(tr, AcadDoc.Database, "Section_Fill", 7, -1, 0.0, "", True, True, 0)
						For Each tmpAcEnt As Entity In tmp_Fill
							tmpAcEnt.LayerId = tmpLayerID
							ModSpace.AppendEntity(tmpAcEnt)
							tr.AddNewlyCreatedDBObject(tmpAcEnt, True)
						Next

					Next
					' A single commit covers all solids. An exception for any one of them reaches
					' the catch, and the finally then disposes the uncommitted transaction,
					' rolling back every section made so far.
					tr.Commit()
				End If
			Catch ex As Exception
				Debug.Print("Error " & ex.Message)
			Finally
				' The inner finally releases the transaction and the lock and sets both to
				' Nothing. That is why the outer finally finds nothing left to dispose.
				If Not tr Is Nothing Then
					tr.Dispose()
					tr = Nothing
				End If
				If Not docLock Is Nothing Then
					docLock.Dispose()
					docLock = Nothing
				End If
			End Try
		Catch ex As Exception

		Finally
			If Not tr Is Nothing Then
				tr.Dispose()
				tr = Nothing
			End If
			If Not docLock Is Nothing Then
				docLock.Dispose()
				docLock = Nothing
			End If
		End Try
	End Sub
	''' <summary>
	''' Prompts for a selection and treats its first object as the Section; the conversion throws if
	''' that object is not a Section. It explodes Entity into ExplCol and adds a new block
	''' definition named tempblock. BlockTable.Add throws when that name already exists. The
	''' returned reference at the origin is not yet owned by any space, so the caller must append it
	''' and register it with the transaction.
	''' </summary>
	Private Function SectionTest(ByRef Editor As Editor, ByRef Entity As Entity,
							 ByRef BlTab As BlockTable, ByRef TrAct As Transaction) As BlockReference
		Dim BlockIDSet As SelectionSet = TORTERIOAcTools.getSelectionSet(Editor, "*", True, True, "select section")
		Dim ObjCol As DBObjectCollection = TORTERIOAcTools.SelectionSet_to_DBObjectCollection(BlockIDSet, TrAct, OpenMode.ForRead)
		Dim tmpSection As Section = ObjCol(0)

		Dim ExplCol As New DBObjectCollection
		Entity.Explode(ExplCol)

		Dim tmpBlock As New BlockTableRecord
		tmpBlock.Name = "tempblock"
		BlTab.Add(tmpBlock)
		TrAct.AddNewlyCreatedDBObject(tmpBlock, True)
		For Each tmpEnt2 As Entity In ExplCol
		Next

		Dim tmpRef As New BlockReference(Point3d.Origin, tmpBlock.ObjectId)
		Return tmpRef
	End Function

	''' <summary>
	''' Test command whose steps are chosen by the Boolean flags below. It attaches a fixed drawing
	''' as an xref and references it at the origin, and can commit and restart. It can also section
	''' an existing tempblock reference through SectionTest. Finally it erases every reference of
	''' the xref and then its definition, and the tempblock ones too when EraseTempBlock is set.
	''' </summary>
	<CommandMethod("TORTERIO_AcToolsTest", "BCAD_LoadUnloadXRefTest", CommandFlags.Session Or CommandFlags.Modal)>
	Public Sub BCAD_addremoveXRef()
		Dim AcadDoc As Document = Application.DocumentManager.MdiActiveDocument
		Dim DB As Database = AcadDoc.Database
		Dim EDIT As Editor = AcadDoc.Editor
		Dim docLock As DocumentLock = Nothing
		Dim tr As Transaction = Nothing
		Try
			docLock = AcadDoc.LockDocument
			tr = AcadDoc.Database.TransactionManager.StartTransaction
			Dim ModSpace As BlockTableRecord = TORTERIOAcTools.getModelSpace(tr, DB, OpenMode.ForWrite)
			Dim BlTab As BlockTable = tr.GetObject(DB.BlockTableId, OpenMode.ForWrite)

			Dim EraseXRef As Boolean = True,
				EraseTempBlock As Boolean = False,
				DoCommit As Boolean = True,
				DoAddSectionBlock As Boolean = True
			Dim XRefBlockName As String = "E4_20220613",
					XRefPath As String = "C:\Work\ixlano\3D_Schnitt\E4_20220613.dwg",
					ImportedXRefID As New ObjectId,
					tmpXRef As BlockReference = Nothing

			' An existing block with the same name is reused instead of attaching again. A second
			' run therefore adds only another reference.
			If Not BlTab.Has(XRefBlockName) Then
				ImportedXRefID = DB.AttachXref(XRefPath, XRefBlockName)
			Else
				ImportedXRefID = BlTab(XRefBlockName)
			End If
			tmpXRef = New BlockReference(Point3d.Origin, ImportedXRefID)
			ModSpace.AppendEntity(tmpXRef)
			tr.AddNewlyCreatedDBObject(tmpXRef, True)

			' After the commit, the objects opened in the old transaction can no longer be
			' written. Model space and the block table are reopened in the new transaction for
			' that reason.
			If DoCommit Then
				tr.Commit()
				tr = AcadDoc.Database.TransactionManager.StartTransaction
				ModSpace = TORTERIOAcTools.getModelSpace(tr, DB, OpenMode.ForWrite)
				BlTab = tr.GetObject(DB.BlockTableId, OpenMode.ForWrite)
			End If

			If DoAddSectionBlock Then
				' If a tempblock reference exists, the first one replaces tmpXRef as the entity to
				' section. Otherwise the xref reference created above is passed to SectionTest.
				Dim BRefIDs As ObjectIdCollection = TORTERIOAcTools.getBlockRefsByName(tr, DB, "tempblock")
				If Not BRefIDs Is Nothing AndAlso BRefIDs.Count > 0 Then
					tmpXRef = tr.GetObject(BRefIDs(0), OpenMode.ForRead)
				End If
				If Not tmpXRef Is Nothing Then
					Dim tmpSectionBlock As BlockReference = SectionTest(EDIT, tmpXRef, BlTab, tr)
					ModSpace.AppendEntity(tmpSectionBlock)
					tr.AddNewlyCreatedDBObject(tmpSectionBlock, True)
				End If
			End If


			' References are erased before their definition, so the definition has no remaining
			' users when it is erased. The same order is used for tempblock.
			If EraseXRef Then
				If BlTab.Has(XRefBlockName) Then
					Dim tmpDBXrefBlockDEF As BlockTableRecord = tr.GetObject(BlTab(XRefBlockName), OpenMode.ForWrite)
					For Each tmpID As ObjectId In TORTERIOAcTools.getBlockRefsByName(tr, DB, XRefBlockName)
						Dim BRef As BlockReference = tr.GetObject(tmpID, OpenMode.ForWrite)
						BRef.Erase()
						BRef.Dispose()
					Next
					tmpDBXrefBlockDEF.Erase()
				End If
				If EraseTempBlock Then
					If BlTab.Has("tempblock") Then
						Dim tmpDBTempBlockDEF As BlockTableRecord = tr.GetObject(BlTab("tempblock"), OpenMode.ForWrite)
						For Each tmpID As ObjectId In TORTERIOAcTools.getBlockRefsByName(tr, DB, "tempblock")
							Dim BRef As BlockReference = tr.GetObject(tmpID, OpenMode.ForWrite)
							BRef.Erase()
							BRef.Dispose()
						Next
						tmpDBTempBlockDEF.Erase()
					End If
				End If
			End If

			tr.Commit()
		Catch ex As Exception
			EDIT.WriteMessage(vbNewLine & "Error " & ex.Message & vbNewLine)
		Finally
			If Not tr Is Nothing Then
				tr.Dispose()
				tr = Nothing
			End If
			If Not docLock Is Nothing Then
				docLock.Dispose()
				docLock = Nothing
			End If
		End Try
	End Sub

	''' <summary>
	''' Routine Crossection3D 
	''' </summary>
	''' <param name="AcadDoc">Active document</param>
	''' <releases>
	''' - 2022-07-12 Function Skeleton created
	''' </releases>
	''' <remarks></remarks>
	''' <returns></returns>
	Public Function Crossection3D(ByRef AcadDoc As Document) As Boolean
		' Entry point of the cross-section run. Each model file is handled in its own set of
		' transactions, and each one ends with a commit. Output already written for earlier files
		' stays when a later file fails, and the outer catch reports only the failure that stopped
		' the run.
		Dim Database As Database = AcadDoc.Database
		Dim EDitor As Editor = AcadDoc.Editor
		Dim DocLock As DocumentLock = Nothing, Transaction As Transaction = Nothing
		Dim tmpSuccess As Boolean = True

		' A blank template block name stops the run before any lock or transaction is taken.
		If String.IsNullOrWhiteSpace(TemplateName) Then
			If LanguageCodeShort.ToUpper.StartsWith("DE") Then
				TORTERIOTools.TORTERIOMessaging.MessageAdd2("Kein Template Block Name angegeben, Funktion abgebrochen")
			Else
				TORTERIOTools.TORTERIOMessaging.MessageAdd2("No Template Block Name, function stopped.")
			End If

			tmpSuccess = False
		End If


		If tmpSuccess Then
			Dim xRefIDs As New ObjectIdCollection
			Dim SourceFileList As New List(Of String)

			Dim BlTab As BlockTable = Nothing

			Try
				DocLock = AcadDoc.LockDocument
				Transaction = AcadDoc.Database.TransactionManager.StartTransaction

				' The hidden-line linetype must already be in the drawing or be loadable by
				' getLinetype. A blank HiddenLinetype, which is the default, therefore stops the
				' run here.
				If getLinetype(Transaction, Database, pHiddenlinetype) Then

				Else
					If LanguageCodeShort.ToUpper.StartsWith("DE") Then
						TORTERIOTools.TORTERIOMessaging.MessageAdd2("Linientyp '" & pHiddenlinetype & "' existiert nicht, Funktion abgebrochen")
					Else
						TORTERIOTools.TORTERIOMessaging.MessageAdd2("Linentyp '" & pHiddenlinetype & "' does not exist, function stopped")
					End If
					tmpSuccess = False
				End If


				If tmpSuccess Then
					Dim ErrorList As New List(Of Handle)
					Dim LayerIDs As New ObjectIdCollection
					' Alle LayerIDs speichern, um neu erzeugte Layer am Ende wieder löschen zu können.
					Dim LayerTable As LayerTable = Transaction.GetObject(Database.LayerTableId, OpenMode.ForWrite)
					For Each lID As ObjectId In LayerTable
						LayerIDs.Add(lID)
					Next

					' Template blocks are selected by block name and layer. The fourth and fifth
					' arguments are passed as True and False and an empty prompt is given.
					Dim SSet As SelectionSet = TORTERIOAcTools.getSelectionSet_ByBlockNames(EDitor, TemplateName, pTemplateLayer, True, False, "")
					If Not SSet Is Nothing Then
						For Each tmpSObj As SelectedObject In SSet
							Dim TBlockRef As BlockReference = Transaction.GetObject(tmpSObj.ObjectId, OpenMode.ForRead)

							Dim AttC As Teigha.DatabaseServices.AttributeCollection = TBlockRef.AttributeCollection
							' The source attribute may list several files separated by commas or
							' semicolons. For example, "a.dwg,b.dwg;c.dwg" yields three entries.
							' Entries are not trimmed, and the same path named by several blocks
							' enters the list once.
							Dim attValue_SourceFiles As String = CType(TORTERIOAcTools.BlockRefGetAttRef(Transaction, AttC, pAttNameSource, OpenMode.ForRead), DBText).TextString
							'' 2.) check if file can be loaded (file exists) 
							Dim tempSourceFileArray As String() = Split(attValue_SourceFiles.Replace(",", ";"), ";")

							For Each S As String In tempSourceFileArray
								If Not SourceFileList.Contains(S) Then
									' Only files that exist on disk join SourceFileList; a missing
									' one is reported and left out. Blocks that name only missing
									' files are then never matched in the per-file loop below.
									If IO.File.Exists(S) Then
										SourceFileList.Add(S)
									Else
										If LanguageCodeShort.ToUpper.StartsWith("DE") Then
											TORTERIOTools.TORTERIOMessaging.MessageAdd2("Modeldatei '" & S & "' nicht gefunden.")
										Else
											TORTERIOTools.TORTERIOMessaging.MessageAdd2("Model file '" & S & "' not found.")
										End If

									End If
								End If
							Next


							'' 3.)
							'      - check if block attributes are valid
							'      - check if reference 2D-file exists
							If Not validBlockData(SourceFileList, Transaction, AttC) Then
								ErrorList.Add(TBlockRef.Handle)
								If LanguageCodeShort.ToUpper.StartsWith("DE") Then
									TORTERIOTools.TORTERIOMessaging.MessageAdd2("Invalide Daten in Block mit Handle '" & TBlockRef.Handle.ToString & "'.")
								Else
									TORTERIOTools.TORTERIOMessaging.MessageAdd2("Invalid data in block with handle '" & TBlockRef.Handle.ToString & "'.")
								End If
							End If
						Next
					End If


					' The outer loop works per model file. Every template block is revisited for
					' each file, and only the blocks whose source attribute lists that exact path
					' are cut.
					If Not SSet Is Nothing Then
						For Each sourceFile As String In SourceFileList
							' neue Transaktion erzeugen, falls die vorherige abgeschlossen wurde
							If Transaction.IsDisposed Then
								Transaction = AcadDoc.Database.TransactionManager.StartTransaction
							End If

							Dim ModSpace As BlockTableRecord = TORTERIOAcTools.getModelSpace(Transaction, Database, OpenMode.ForWrite)
							BlTab = Transaction.GetObject(Database.BlockTableId, OpenMode.ForRead)

							' Xref importieren und merken
							xRefIDs = New ObjectIdCollection
							Dim ModelInsertLayerID As ObjectId = CBoxToolsCAD.createLayer(Transaction, Database, pModelInsertLayer, False)

							Dim NewBlockRefIDs As New ObjectIdCollection

							Dim xRefBlDefID As New ObjectId,
								xRefBlRefID As New ObjectId
							If Not String.IsNullOrWhiteSpace(sourceFile) Then
								' The .DWG test ignores case, so "Model.dwg" and "MODEL.DWG" are
								' both attached. The block name is the file name without
								' extension; "C:\m\Hull.dwg" becomes "Hull".
								If sourceFile.ToUpper.EndsWith(".DWG") Then
									TORTERIOAcConn.AcSendMessage("Lade XRef: " & sourceFile, True, False, True)
									xRefBlRefID = importXRef(Transaction, ModSpace, Database, sourceFile, IO.Path.GetFileNameWithoutExtension(sourceFile), xRefBlDefID)
									TORTERIOAcConn.AcSendMessage("Lade XRef abgeschlossen: " & sourceFile, True, False, True)

									xRefIDs.Add(xRefBlDefID)
									If Not xRefBlRefID.IsNull Then
										NewBlockRefIDs.Add(xRefBlRefID)
									End If
								End If
							End If

							' The attach is committed before binding, and the bind is followed by
							' another commit. BindXrefs therefore runs with the attached xref
							' already in the database and outside any open transaction work.
							Transaction.Commit()
							Transaction.Dispose()
							Transaction = AcadDoc.TransactionManager.StartTransaction


							Dim xRefDef As BlockTableRecord = Transaction.GetObject(xRefBlDefID, OpenMode.ForRead)
							' Only a definition that is still an external reference is bound. A
							' same-named ordinary block, reused by importXRef, is exploded as it
							' stands.
							If xRefDef.IsFromExternalReference Then
								Dim XrefOjbColl As ObjectIdCollection = New ObjectIdCollection({xRefBlDefID})
								TORTERIOAcConn.AcSendMessage("Binde XRef: " & xRefDef.Name, True, False, True)
								AcadDoc.Database.BindXrefs(XrefOjbColl, True)
								TORTERIOAcConn.AcSendMessage("Binde XRef abgeschlossen: " & xRefDef.Name, True, False, True)
							End If

							Transaction.Commit()
							Transaction.Dispose()
							Transaction = AcadDoc.TransactionManager.StartTransaction

							ModSpace = TORTERIOAcTools.getModelSpace(Transaction, Database, OpenMode.ForWrite)
							BlTab = Transaction.GetObject(Database.BlockTableId, OpenMode.ForWrite)

							Dim xRefBlockRef As BlockReference = Nothing
							' The reference id from importXRef stays valid across the commits,
							' because ObjectIds belong to the database and not to a transaction.
							xRefBlockRef = Transaction.GetObject(xRefBlRefID, OpenMode.ForRead)

							' Blockgeometrie exploden
							Dim xRefExplEnts As New DBObjectCollection
							' Explode returns in-memory copies of the block's entities,
							' transformed by the reference. These copies, not database objects,
							' are what each section cuts, and the same collection is reused for
							' every template block of this file.
							xRefBlockRef.Explode(xRefExplEnts)

							Dim tmpCounter As Integer = 0
							For Each xrefEnt As Entity In xRefExplEnts
								If isObjectToSmall(xrefEnt, MinObjectSize) Then
									tmpCounter += 1
								End If
							Next

							' For each template block, the source attribute is split again with
							' the same rule as above. Contains then compares whole entries, so the
							' paths must match character for character.
							For Each tmpSelObj As SelectedObject In SSet
								Dim SectionTemplateBlockRef As BlockReference = Transaction.GetObject(tmpSelObj.ObjectId, OpenMode.ForRead)
								Dim SectionTemplateID As ObjectId = SectionTemplateBlockRef.Id
								Dim AttColl As Teigha.DatabaseServices.AttributeCollection = SectionTemplateBlockRef.AttributeCollection
								Dim attValue_Sources As String = CType(TORTERIOAcTools.BlockRefGetAttRef(Transaction, AttColl, pAttNameSource, OpenMode.ForRead), DBText).TextString
								Dim BlockSourceFiles As New List(Of String)
								BlockSourceFiles.AddRange(Split(attValue_Sources.Replace(",", ";"), ";"))

								If BlockSourceFiles.Contains(sourceFile) Then
									Dim TargetDirectory As String = CType(TORTERIOAcTools.BlockRefGetAttRef(Transaction, AttColl, pAttNameTargetDirectory, OpenMode.ForRead), DBText).TextString
									Dim TargetFileName As String = CType(TORTERIOAcTools.BlockRefGetAttRef(Transaction, AttColl, pAttNameTargetFile, OpenMode.ForRead), DBText).TextString
									Dim SectionBlockName As String = TargetFileName
									Dim ViewDirAttValue As String = CType(TORTERIOAcTools.BlockRefGetAttRef(Transaction, AttColl, pAttNameViewDir, OpenMode.ForRead), DBText).TextString
									Dim ViewDir As String = viewDirFromString(ViewDirAttValue)
									Dim RefDirectory As String = CType(TORTERIOAcTools.BlockRefGetAttRef(Transaction, AttColl, pAttName2DRefDirectory, OpenMode.ForRead), DBText).TextString
									Dim RefFileName As String = CType(TORTERIOAcTools.BlockRefGetAttRef(Transaction, AttColl, pAttName2DRefFile, OpenMode.ForRead), DBText).TextString
									Dim RefFile As String = My.Computer.FileSystem.CombinePath(RefDirectory, RefFileName)

									If Not IO.File.Exists(RefFile) Then
										ErrorList.Add(SectionTemplateBlockRef.Handle)
										If LanguageCodeShort.ToUpper.StartsWith("DE") Then
											TORTERIOTools.TORTERIOMessaging.MessageAdd2("2D Templatedatei '" & RefFile & "' nicht gefunden.")
										Else
											TORTERIOTools.TORTERIOMessaging.MessageAdd2("2D Templatedatei '" & RefFile & "' not found.")
										End If
									Else
										If Not validBlockData(SourceFileList, Transaction, AttColl) Then
											ErrorList.Add(SectionTemplateBlockRef.Handle)
											If LanguageCodeShort.ToUpper.StartsWith("DE") Then
												TORTERIOTools.TORTERIOMessaging.MessageAdd2("Invalide Daten in Block mit Handle '" & SectionTemplateBlockRef.Handle.ToString & "'.")
											Else
												TORTERIOTools.TORTERIOMessaging.MessageAdd2("Invalid data in block with handle '" & SectionTemplateBlockRef.Handle.ToString & "'.")
											End If
										Else
											' The template reference is reopened in the current
											' transaction, because the earlier commits invalidated
											' the objects read before them.
											SectionTemplateBlockRef = Transaction.GetObject(SectionTemplateID, OpenMode.ForRead)
											' Each template block gets a fresh Section. It is
											' erased right after its geometry has been generated
											' into the block definition.
											Dim ActualSection As Section = createBaseSection(Transaction, ModSpace)
											If Not adjustSection(ActualSection, SectionTemplateBlockRef) Then
												eraseObsolete(Transaction, Database, BlTab, New ObjectId, SourceFileList, TargetFileName, xRefIDs)
												ErrorList.Add(SectionTemplateBlockRef.Handle)
											Else
												' A block definition already named after the output
												' file is erased first, so the new definition can
												' take that name.
												If BlTab.Has(SectionBlockName) Then
													Dim OldBlockDef As DBObject = Transaction.GetObject(BlTab(SectionBlockName), OpenMode.ForWrite)
													OldBlockDef.Erase()
												End If
												Dim SectionBlockDef As New BlockTableRecord
												SectionBlockDef.Name = SectionBlockName
												' The block origin is the template position. For a Z
												' view, Z is raised by 0.1, matching the height at
												' which createBaseSection and adjustSection place
												' the cut line.
												SectionBlockDef.Origin = getSectionBlockOrigin(SectionTemplateBlockRef, ViewDir)
												Dim SectionBlockDefID As ObjectId = BlTab.Add(SectionBlockDef)
												Transaction.AddNewlyCreatedDBObject(SectionBlockDef, True)

												Dim TempObjID As ObjectId = ObjectId.Null
												Dim SectionEntities As New DBObjectCollection
												Dim SectionCreated As Boolean = BlockRefsSectionToBlock(Transaction, ModSpace, Database, xRefBlRefID, xRefExplEnts, ActualSection, SectionBlockDef, SectionEntities, SectionTemplateBlockRef)
												ActualSection.Erase()

												If Not SectionCreated Then
													' Only this block's section block goes; the model stays for the
													' other template blocks of this file and is removed after them.
													eraseObsolete(Transaction, Database, BlTab, TempObjID, Nothing, TargetFileName, Nothing)
													ErrorList.Add(SectionTemplateBlockRef.Handle)
												Else
													Dim ExportIDs As New ObjectIdCollection
													ExportIDs.Add(SectionBlockDefID)
													' The 2D reference drawing is read into a separate
													' database with no document. Only the copy saved
													' under the target name receives the section; the
													' reference file on disk is read only.
													Dim TargetDB As New Database(False, True)
													TargetDB.ReadDwgFile(RefFile, IO.FileShare.Read, True, "")
													TargetDB.Ltscale = 1.0
													Dim TargetTr As Transaction = Nothing
													Dim TargetModSpace As BlockTableRecord = Nothing
													Dim TargetBlTab As BlockTable = Nothing
													Try
														TargetTr = TargetDB.TransactionManager.StartTransaction
														TargetModSpace = TORTERIOAcTools.getModelSpace(TargetTr, TargetDB, OpenMode.ForWrite)
														Dim TargetModSpaceID As ObjectId = TargetModSpace.ObjectId
														Dim Mapping As New IdMapping
														' The cloning copies the section definition,
														' together with the layers and linetypes it uses,
														' into the reference drawing. Replace overwrites a
														' definition there of the same name.
														Database.WblockCloneObjects(ExportIDs, TargetDB.BlockTableId, Mapping, DuplicateRecordCloning.Replace, False)
														Dim TargetBlockDef As BlockTableRecord = TORTERIOAcTools.getBlockDef(TargetTr, TargetDB, SectionBlockName, OpenMode.ForRead)

														Dim RefBlocks As New DBObjectCollection
														' Only references on the configured target layer
														' count as anchors. getInsertPoint uses just the
														' first one found, in model space order.
														For Each tmpID As ObjectId In TargetModSpace
															Dim tmpBRef As BlockReference = TryCast(TargetTr.GetObject(tmpID, OpenMode.ForRead), BlockReference)
															If Not tmpBRef Is Nothing Then
																If tmpBRef.Layer = pTargetRefBlockLayer Then
																	RefBlocks.Add(tmpBRef)
																End If
															End If
														Next
														If RefBlocks.Count = 0 Then
															If LanguageCodeShort.ToUpper.StartsWith("DE") Then
																TORTERIOTools.TORTERIOMessaging.MessageAdd2("In der Vorlagenzeichnung '" & RefFile & "' wurde kein Block auf Layer '" & pTargetRefBlockLayer & "' gefudnen. Ergebnis kann Fehlerhaft sein.")
															Else
																TORTERIOTools.TORTERIOMessaging.MessageAdd2("'" & RefFile & "' had no blocks on layer '" & pTargetRefBlockLayer & "'. Result might have errors.")
															End If
														End If

														Dim InsertPoint As Point3d = getInsertPoint(RefBlocks, SectionTemplateBlockRef, ViewDir, RefFile)
														Dim Rotation As Matrix3d = getRotation(ViewDir, InsertPoint)
														Dim SectionBlockRef As BlockReference = Nothing
														' The section is inserted at rotation 0 and scale 1
														' on TargetLayer, which is created in the target
														' drawing when missing. The view-dependent rotation
														' about the insert point follows.
														Dim SectionBlockRefID As ObjectId = CBoxToolsCAD.insertBlockRef(TargetBlockDef.ObjectId, TargetModSpace, InsertPoint, 0.0, New Scale3d(1.0), CBoxToolsCAD.createLayer(TargetTr, TargetDB, TargetLayer, False), TargetModSpace.Database, TargetTr)
														SectionBlockRef = TargetTr.GetObject(SectionBlockRefID, OpenMode.ForWrite)
														SectionBlockRef.TransformBy(Rotation)
														TargetTr.Commit()

														Dim TargetFile As String = IO.Path.Combine(TargetDirectory, TargetFileName & ".dwg")
														' An existing output file is deleted first, so
														' SaveAs writes to a free path. The file is saved in
														' the AC1032 DWG format.
														If IO.File.Exists(TargetFile) Then
															IO.File.Delete(TargetFile)
														End If
														TargetDB.SaveAs(TargetFile, DwgVersion.AC1032)
													Catch ex As Exception
														ErrorList.Add(SectionTemplateBlockRef.Handle)
														If LanguageCodeShort.ToUpper.StartsWith("DE") Then
															TORTERIOTools.TORTERIOMessaging.MessageAdd2("Schnitt konnte nicht exportiert werden." & ex.Message)
														Else
															TORTERIOTools.TORTERIOMessaging.MessageAdd2("Section could not be exported." & ex.Message)
														End If
													Finally
														If Not TargetTr Is Nothing Then
															TargetTr.Dispose()
															TargetTr = Nothing
														End If
														If Not TargetDB Is Nothing Then
															TargetDB.Dispose()
															TargetDB = Nothing
														End If
													End Try

													If Not TempObjID.IsNull Then
														Transaction.GetObject(TempObjID, OpenMode.ForWrite).Erase()
													End If
													' These entities were appended to the section block
													' definition. Only their managed wrappers are
													' disposed here; the definition itself is erased
													' just below.
													For Each SectionEnt As Entity In SectionEntities
														If Not SectionEnt Is Nothing AndAlso Not SectionEnt.IsErased Then
															SectionEnt.Dispose()
															SectionEnt = Nothing
														End If
													Next
													SectionEntities.Dispose()
													SectionEntities = Nothing

													' The section block definition is removed from the
													' active drawing after export. The exported copy
													' exists only in the saved DWG.
													If BlTab.Has(SectionBlockName) Then
														Dim SectionBlockObj As DBObject = Transaction.GetObject(BlTab(SectionBlockName), OpenMode.ForWrite)
														SectionBlockObj.Erase()
														SectionBlockObj = Nothing
													End If
												End If
											End If
										End If
									End If
								End If
							Next

							xRefExplEnts.Dispose()
							xRefExplEnts = Nothing

							' The references and definitions of every listed model, not only the
							' current one, are erased. A model bound in an earlier pass is thus
							' gone before the next one is handled.
							For Each tmpSourceFile As String In SourceFileList
								Dim tmpBlockName As String = IO.Path.GetFileNameWithoutExtension(tmpSourceFile)
								If BlTab.Has(tmpBlockName) Then
									Dim tmpXrefBlockDef As BlockTableRecord = Transaction.GetObject(BlTab(tmpBlockName), OpenMode.ForWrite)
									For Each tmpID As ObjectId In TORTERIOAcTools.getBlockRefsByName(Transaction, Database, tmpBlockName)
										Dim BRef As BlockReference = Transaction.GetObject(tmpID, OpenMode.ForWrite)
										BRef.Erase()
										BRef.Dispose()
									Next
									tmpXrefBlockDef.Erase()
								End If
							Next

							Dim DimStyleTable As SymbolTable = Transaction.GetObject(Database.DimStyleTableId, OpenMode.ForWrite)
							For Each xRefID As ObjectId In xRefIDs
								Try
									For Each tmpSourceFile As String In SourceFileList
										Dim tmpBlockName As String = IO.Path.GetFileNameWithoutExtension(tmpSourceFile)
										If BlTab.Has(tmpBlockName) Then
											Dim tmpBlockObj As DBObject = Transaction.GetObject(BlTab(tmpBlockName), OpenMode.ForWrite)
											tmpBlockObj.Erase()
										End If
										' Dimension styles whose names contain the model's block
										' name are erased. For a model "Hull", a style named
										' "Hull-Std" goes. The Like operator treats "#", "?" and
										' "[" in the block name as pattern characters.
										For Each DimStyleID As ObjectId In DimStyleTable
											Dim DimStyle As SymbolTableRecord = Transaction.GetObject(DimStyleID, OpenMode.ForRead)
											If DimStyle.Name Like "*" & tmpBlockName & "*" Then
												DimStyle.UpgradeOpen()
												DimStyle.Erase()
											End If
										Next
									Next
								Catch ex As Exception
									' Cleanup failures for one xref are only printed to the debug
									' output and do not change the result.
									Debug.Print("DETACH XREF ERROR: " & ex.Message)
								End Try
							Next

							LayerTable = Transaction.GetObject(Database.LayerTableId, OpenMode.ForRead)
							For Each LayerID As ObjectId In LayerTable
								' Any layer absent from the starting snapshot is erased, including
								' section layers holding geometry of the bound model. Layers that
								' existed before the run are left alone.
								If Not LayerIDs.Contains(LayerID) Then
									Dim NewLayer As LayerTableRecord = Transaction.GetObject(LayerID, OpenMode.ForWrite)
									NewLayer.Erase()
									NewLayer.Dispose()
								End If
							Next

							' Each model file's work is committed on its own, so its exported
							' files and cleanup persist even if a later file fails.
							Transaction.Commit()
							Transaction.Dispose()
						Next
					Else
						If LanguageCodeShort.ToUpper.StartsWith("DE") Then
							TORTERIOTools.TORTERIOMessaging.MessageAdd2("Keine Blöcke mit dem Namen '" & TemplateName & "' auf dem Layer '" & pTemplateLayer & "' gefunden.")
						Else
							TORTERIOTools.TORTERIOMessaging.MessageAdd2("No blocks with the name '" & TemplateName & "' on layer '" & pTemplateLayer & "'.")
						End If
						tmpSuccess = False
					End If
				End If


				' After the file loop, the transaction is already disposed, so this commit applies
				' only on paths that left one open.
				If tmpSuccess Then
					If Not Transaction Is Nothing AndAlso Not Transaction.IsDisposed Then
						Transaction.Commit()
					End If
				End If
			Catch ex As Exception
				If LanguageCodeShort.ToUpper.StartsWith("DE") Then
					TORTERIOTools.TORTERIOMessaging.MessageAdd2("Funktion fehlgeschlagen", ex)
				Else
					TORTERIOTools.TORTERIOMessaging.MessageAdd2("Error running function", ex)
				End If

				tmpSuccess = False
			Finally
				If Not Transaction Is Nothing Then
					Transaction.Dispose()
					Transaction = Nothing
				End If
				If Not DocLock Is Nothing Then
					DocLock.Dispose()
					DocLock = Nothing
				End If
			End Try

			' The completion message is written whenever the run got past the template-name check,
			' including runs that failed later.
			If LanguageCodeShort.ToUpper.StartsWith("DE") Then
				EDitor.WriteMessage("Funktion abgeschlossen" & vbNewLine)
			Else
				EDitor.WriteMessage("Function complete" & vbNewLine)
			End If
		End If
		Return tmpSuccess
	End Function

	''' <summary>
	''' Returns True when the linetype is present or loads without an exception. English drawings
	''' load from default.lin and metric ones from iso.lin, chosen by the drawing's measurement
	''' setting. A blank name returns False.
	''' </summary>
	Private Function getLinetype(ByRef TrAct As Transaction, ByRef DB As Database, LinetypeName As String) As Boolean
		Dim tmpSuccess As Boolean = True
		Dim LinetypeTable As LinetypeTable = TrAct.GetObject(DB.LinetypeTableId, OpenMode.ForRead)

		If Not String.IsNullOrWhiteSpace(LinetypeName) Then

			' Load the specified linetype to its default values  
			If Not LinetypeTable.Has(LinetypeName) Then
				Try
					Select Case DB.Measurement
						Case MeasurementValue.English
							DB.LoadLineTypeFile(LinetypeName, "default.lin")
						Case MeasurementValue.Metric
							DB.LoadLineTypeFile(LinetypeName, "iso.lin")
					End Select
				Catch ex As Exception
					Debug.Print("Linetype Loading Error: " & ex.Message)
					tmpSuccess = False
				End Try
			End If
		Else
			tmpSuccess = False
		End If

		Return tmpSuccess
	End Function

	''' <summary>
	''' Erases the object TempObjID points to, if any, and the references and definitions of blocks
	''' named after each source file. It also erases the block named FileName. Each xref id is then
	''' detached, and errors there are only printed to the debug output.
	''' </summary>
	Private Sub eraseObsolete(ByRef TrAct As Transaction, ByRef DB As Database, ByRef BlTab As BlockTable,
							  Optional ByRef TempObjID As ObjectId = Nothing,
							  Optional SourceFileList As List(Of String) = Nothing,
							  Optional FileName As String = "",
							  Optional ByRef XRefIDs As ObjectIdCollection = Nothing)
		' A null id means there is no temporary object to erase.
		If Not TempObjID.IsNull Then
			TrAct.GetObject(TempObjID, OpenMode.ForWrite).Erase()
		End If

		If Not SourceFileList Is Nothing Then
			For Each tmpSourceFile As String In SourceFileList
				Dim tmpBlockName As String = IO.Path.GetFileNameWithoutExtension(tmpSourceFile)
				If BlTab.Has(tmpBlockName) Then
					Dim tmpBlockDef As BlockTableRecord = TrAct.GetObject(BlTab(tmpBlockName), OpenMode.ForWrite)
					For Each tmpID As ObjectId In TORTERIOAcTools.getBlockRefsByName(TrAct, DB, tmpBlockName)
						Dim BRef As BlockReference = TrAct.GetObject(tmpID, OpenMode.ForWrite)
						BRef.Erase()
						BRef.Dispose()
					Next
					tmpBlockDef.Erase()
				End If
			Next
		End If

		If BlTab.Has(FileName) Then
			Dim tmpObj As DBObject = TrAct.GetObject(BlTab(FileName), OpenMode.ForWrite)
			tmpObj.Erase()
		End If

		If Not XRefIDs Is Nothing Then
			For Each tmpXRefID As ObjectId In XRefIDs
				Try
					For Each tmpName As String In SourceFileList
						If BlTab.Has(tmpName) Then
							Dim tmpNameObj As DBObject = TrAct.GetObject(BlTab(tmpName), OpenMode.ForWrite)
							tmpNameObj.Erase()
						End If
					Next
					DB.DetachXref(tmpXRefID)
				Catch ex As Exception
					Debug.Print("ERASE OBJECT ERROR: " & ex.Message)
				End Try
			Next
		End If
	End Sub

	''' <summary>
	''' Maps an attribute text to one of the six direction codes. Matching is a substring test on
	''' the upper-cased text in the order +X, -X, +Y, -Y, +Z, -Z. For example, "view -y" gives "-Y",
	''' and a text containing both "+X" and "-Y" gives "+X". No match returns an empty string, which
	''' validBlockData rejects.
	''' </summary>
	Private Function viewDirFromString(DirString As String) As String
		Dim back As String = ""
		If DirString.ToUpper.Contains(pDirStringXPos) Then
			back = pDirStringXPos
		ElseIf DirString.ToUpper.Contains(pDirStringXNeg) Then
			back = pDirStringXNeg
		ElseIf DirString.ToUpper.Contains(pDirStringYPos) Then
			back = pDirStringYPos
		ElseIf DirString.ToUpper.Contains(pDirStringYNeg) Then
			back = pDirStringYNeg
		ElseIf DirString.ToUpper.Contains(pDirStringZPos) Then
			back = pDirStringZPos
		ElseIf DirString.ToUpper.Contains(pDirStringZNeg) Then
			back = pDirStringZNeg
		End If
		Return back
	End Function

	''' <summary>
	''' The block origin equals the template position. Both Z directions add 0.1 to Z; the X and Y
	''' directions leave the position unchanged.
	''' </summary>
	Private Function getSectionBlockOrigin(TemplateBlock As BlockReference, SectionDir As String) As Point3d
		Dim back As Point3d
		Dim PosX As Double = TemplateBlock.Position.X
		Dim PosY As Double = TemplateBlock.Position.Y
		Dim PosZ As Double = TemplateBlock.Position.Z
		Select Case SectionDir
			Case pDirStringZPos
				PosZ += 0.1
			Case pDirStringZNeg
				PosZ += 0.1
		End Select
		back = New Point3d(PosX, PosY, PosZ)
		Return back
	End Function

	''' <summary>
	''' Places the section in the reference drawing using the first anchor block only. For an X
	''' view, X becomes the anchor's X plus or minus the template's Z; for a Y view, Y does. For
	''' example, with +X, an anchor at X = 100 and a template at (5, 20, 30), the result is (130,
	''' 20, 0). Z is always 0. With no anchor or an empty direction, the template's X and Y are
	''' used.
	''' </summary>
	Private Function getInsertPoint(RefObjects As DBObjectCollection, Section As BlockReference, SectionDir As String, TargetFile As String) As Point3d
		Dim back As Point3d = Point3d.Origin
		Dim PosX As Double = Section.Position.X
		Dim PosY As Double = Section.Position.Y
		Dim PosZ As Double = 0.0
		Dim DirName As String = ""
		If Not String.IsNullOrWhiteSpace(SectionDir) Then
			For Each RefBlock As BlockReference In RefObjects
				Select Case SectionDir
					Case pDirStringXPos
						DirName = pDirNameStringXPos
						PosX = RefBlock.Position.X + Section.Position.Z
					Case pDirStringXNeg
						DirName = pDirNameStringXNeg
						PosX = RefBlock.Position.X - Section.Position.Z
					Case pDirStringYPos
						DirName = pDirNameStringYPos
						PosY = RefBlock.Position.Y + Section.Position.Z
					Case pDirStringYNeg
						DirName = pDirNameStringYNeg
						PosY = RefBlock.Position.Y - Section.Position.Z
					Case pDirStringZPos
						DirName = pDirNameStringZPos
						PosZ -= 0.0
					Case pDirStringZNeg
						DirName = pDirNameStringZNeg
						PosZ -= 0.0
				End Select
				Exit For
			Next
		End If
		back = New Point3d(PosX, PosY, PosZ)
		Return back
	End Function

	''' <summary>
	''' Turns the inserted section into the view plane by rotating a quarter turn about the insert
	''' point. +X turns +90 degrees about Y and -X turns -90 degrees; +Y turns -90 degrees about X
	''' and -Y turns +90 degrees. Both Z directions use a zero angle, which leaves the reference as
	''' inserted.
	''' </summary>
	Private Function getRotation(ViewDir As String, RotCenter As Point3d) As Matrix3d
		Dim back As New Matrix3d
		Select Case ViewDir
			Case pDirStringXPos
				back = Matrix3d.Rotation(Math.PI / 2, Vector3d.YAxis, RotCenter)
			Case pDirStringXNeg
				back = Matrix3d.Rotation(-Math.PI / 2, Vector3d.YAxis, RotCenter)
			Case pDirStringYPos
				back = Matrix3d.Rotation(-Math.PI / 2, Vector3d.XAxis, RotCenter)
			Case pDirStringYNeg
				back = Matrix3d.Rotation(Math.PI / 2, Vector3d.XAxis, RotCenter)
			Case pDirStringZPos
				back = Matrix3d.Rotation(0.0, Vector3d.ZAxis, RotCenter)
			Case pDirStringZNeg
				back = Matrix3d.Rotation(0.0, Vector3d.ZAxis, RotCenter)
		End Select
		Return back
	End Function

	''' <summary>
	''' Reads the template attributes and reports every problem it finds. A missing 2D reference
	''' file is reported here but does not make the result False; Crossection3D checks that file
	''' again itself. A missing target directory, a blank output name, an unknown view direction or
	''' the first missing source file does make it False.
	''' </summary>
	Private Function validBlockData(SourceFiles As List(Of String), ByRef TrAct As Transaction, AttrColl As Teigha.DatabaseServices.AttributeCollection) As Boolean
		Dim tmpSuccess As Boolean = True
		Dim TargetDirectory As String = CType(TORTERIOAcTools.BlockRefGetAttRef(TrAct, AttrColl, pAttNameTargetDirectory, OpenMode.ForRead), DBText).TextString
		Dim TargetFileName As String = CType(TORTERIOAcTools.BlockRefGetAttRef(TrAct, AttrColl, pAttNameTargetFile, OpenMode.ForRead), DBText).TextString
		Dim ViewDirAttValue As String = CType(TORTERIOAcTools.BlockRefGetAttRef(TrAct, AttrColl, pAttNameViewDir, OpenMode.ForRead), DBText).TextString
		Dim ViewDir As String = viewDirFromString(ViewDirAttValue)
		Dim RefDirectory As String = CType(TORTERIOAcTools.BlockRefGetAttRef(TrAct, AttrColl, pAttName2DRefDirectory, OpenMode.ForRead), DBText).TextString
		Dim RefFileName As String = CType(TORTERIOAcTools.BlockRefGetAttRef(TrAct, AttrColl, pAttName2DRefFile, OpenMode.ForRead), DBText).TextString
		Dim RefFile As String = My.Computer.FileSystem.CombinePath(RefDirectory, RefFileName)

		If Not IO.File.Exists(RefFile) Then
			If LanguageCodeShort.ToUpper.StartsWith("DE") Then
				TORTERIOTools.TORTERIOMessaging.MessageAdd2("2D Templatedatei '" & RefFile & "' nicht gefunden.")
			Else
				TORTERIOTools.TORTERIOMessaging.MessageAdd2("2D Templatedatei '" & RefFile & "' not found.")
			End If
		End If

		If Not IO.Directory.Exists(TargetDirectory) Then
			If LanguageCodeShort.ToUpper.StartsWith("DE") Then
				TORTERIOTools.TORTERIOMessaging.MessageAdd2("Zielverzeichnis '" & TargetDirectory & "' nicht gefunden.")
			Else
				TORTERIOTools.TORTERIOMessaging.MessageAdd2("Target directory '" & TargetDirectory & "' not found.")
			End If
			tmpSuccess = False
		End If

		If String.IsNullOrWhiteSpace(TargetFileName) Then
			If LanguageCodeShort.ToUpper.StartsWith("DE") Then
				TORTERIOTools.TORTERIOMessaging.MessageAdd2("Fehlender Export Dateiname.")
			Else
				TORTERIOTools.TORTERIOMessaging.MessageAdd2("Missing export file name.")
			End If
			tmpSuccess = False
		End If

		If String.IsNullOrWhiteSpace(ViewDir) Then
			If LanguageCodeShort.ToUpper.StartsWith("DE") Then
				TORTERIOTools.TORTERIOMessaging.MessageAdd2("Blickrichtungsbezeichnung '" & ViewDirAttValue & "' nicht erkannt.")
			Else
				TORTERIOTools.TORTERIOMessaging.MessageAdd2("Unknown view direction '" & ViewDirAttValue & "'.")
			End If
			tmpSuccess = False
		End If

		' Checking stops at the first missing source file, so at most one such message is written
		' per call.
		For Each tmpSourceFile As String In SourceFiles
			If Not IO.File.Exists(tmpSourceFile) Then
				If LanguageCodeShort.ToUpper.StartsWith("DE") Then
					TORTERIOTools.TORTERIOMessaging.MessageAdd2("Modeldatei '" & tmpSourceFile & "' nicht gefunden.")
				Else
					TORTERIOTools.TORTERIOMessaging.MessageAdd2("Model file'" & tmpSourceFile & "' not found.")
				End If
				tmpSuccess = False
				Exit For
			End If
		Next

		Return tmpSuccess
	End Function

	''' <summary>
	''' Returns True only when the extents are below MinDimensions along all three axes. For
	''' example, with 10, a 5 x 5 x 50 part is kept, while 5 x 5 x 5 is dropped. A minimum of 0 or
	''' less disables the filter, and an exception while reading extents keeps the entity.
	''' </summary>
	Private Function isObjectToSmall(Entity As Entity, MinDimensions As Double) As Boolean
		Dim tmpSuccess As Boolean = False
		Try
			If MinDimensions > 0.0 Then
				Dim EntExts As Extents3d = Entity.GeometricExtents
				Dim SizeX As Double = EntExts.MaxPoint.X - EntExts.MinPoint.X
				Dim SizeY As Double = EntExts.MaxPoint.Y - EntExts.MinPoint.Y
				Dim SizeZ As Double = EntExts.MaxPoint.Z - EntExts.MinPoint.Z
				If Not Entity Is Nothing Then
					If SizeX < MinDimensions AndAlso SizeY < MinDimensions AndAlso SizeZ < MinDimensions Then
						tmpSuccess = True
					End If
				Else
					tmpSuccess = True
				End If
			End If
		Catch ex As Exception
			Debug.Print(ex.Message)
		End Try
		Return tmpSuccess
	End Function

	''' <summary>
	''' Only entities of exactly the type Solid3d are tested. Their volume is rounded to 7 decimals,
	''' and a value of 0 or less counts as massless; any other type passes, and Nothing fails. An
	''' exception while computing mass properties also counts as massless.
	''' </summary>
	Private Function objectHasMass(Entity As Entity) As Boolean
		Dim tmpSuccess As Boolean = True
		Try
			If Not Entity Is Nothing Then
				If Entity.GetType Is GetType(Solid3d) Then
					Dim tmpSolid As Solid3d = TryCast(Entity, Solid3d)
					If Not tmpSolid Is Nothing Then
						Dim tmpVolume As Double = tmpSolid.MassProperties.Volume
						If Math.Round(tmpVolume, 7) <= 0.0 Then
							tmpSuccess = False
						End If
					End If
				End If
			Else
				tmpSuccess = False
			End If
		Catch ex As Exception
			Debug.Print(ex.Message)
			tmpSuccess = False
		End Try
		Return tmpSuccess
	End Function

	''' <summary>
	''' Cuts each exploded model entity with Section and appends the usable pieces to
	''' DestinationBlock. Each piece goes onto a per-source-layer section layer and is also
	''' collected in RetSectionEntCollection. The result turns False when any entity fails inside
	''' the per-entity try, but the remaining entities are still processed.
	''' </summary>
	Private Function BlockRefsSectionToBlock(ByRef TrAct As Transaction,
											 ByRef ModSpace As BlockTableRecord,
											 ByRef DB As Database,
											 ByRef xRefBlRefID As ObjectId,
											 xRefExplEnts As DBObjectCollection,
											 ByRef Section As Section,
											 ByRef DestinationBlock As BlockTableRecord,
											 ByRef RetSectionEntCollection As DBObjectCollection,
											 SectionTemplateBlockRef As BlockReference) As Boolean
		Dim tmpSuccess As Boolean = True
		Dim SecSettings As SectionSettings = TrAct.GetObject(Section.Settings, OpenMode.ForWrite)
		Dim LayerTable As LayerTable = TrAct.GetObject(DB.LayerTableId, OpenMode.ForWrite)
		' The model's xref reference is set as the source object of the 2D section type, while the
		' cuts below are made on the exploded copies.
		SecSettings.SetSourceObjects(SectionType.Section2d, New ObjectIdCollection({xRefBlRefID}))
		Dim ErrorList As New List(Of Handle)
		Dim SectionHiddenColor As Color = Color.FromColorIndex(ColorMethod.ByLayer, 256)
		' Color index 256 stands for ByLayer. The second assignment replaces the first, so hidden,
		' curve, fill and tangency output follows the section layer's color.
		SectionHiddenColor = Color.FromColorIndex(ColorMethod.ByAci, 256)

		Try
			Dim xRefBlockRef As BlockReference = Nothing
			xRefBlockRef = TrAct.GetObject(xRefBlRefID, OpenMode.ForRead)
			If Not xRefBlockRef Is Nothing Then
				' ErrorItems is reset per call, so its counts describe the latest model and
				' template block only.
				ErrorItems = New Dictionary(Of String, Integer)
				Dim tmpInt As Integer = 0
				Dim tmpCount As String = xRefExplEnts.Count.ToString
				Dim TemplateBlockExts As Extents3d = SectionTemplateBlockRef.GeometricExtents
				Dim TargetFileName As String = TORTERIOAcTools.BlockRefGetAttValue(TrAct, SectionTemplateBlockRef.AttributeCollection, pAttNameTargetFile)
				Dim tmpTime As DateTime = Now

				For Each xrefEnt As Entity In xRefExplEnts
					tmpInt += 1
					' Progress is shown every 1000 entities. With 2500 entities, messages appear
					' at 1000 and 2000. The leading spaces and carriage return overwrite the
					' previous progress line.
					If (tmpInt Mod 1000) = 0 Then
						Dim tmpX2 As Double = Math.Round((Now - tmpTime).TotalSeconds, 1)
						TORTERIOAcConn.AcSendMessage(Space(79) & vbCr & "File: " & TargetFileName & ".dwg / " _
												 & "Item: " & tmpInt.ToString & " From " _
												 & tmpCount _
												 & " / Time(s): " & tmpX2.ToString _
												 , False, True, False)
					End If

					' Entities are filtered in this order: those clear of the template block's
					' extents, then massless solids when CheckObjectMass is set, then entities
					' under the size limit. None of these filtered entities are cut.
					If Not isEntityTouchingBaseBlockExtents(xrefEnt, TemplateBlockExts) Then
						Continue For
					End If

					If CheckObjectMass AndAlso Not objectHasMass(xrefEnt) Then
						ErrorList.Add(xrefEnt.Handle)
						Continue For
					End If

					If isObjectToSmall(xrefEnt, MinObjectSize) = True Then
						Continue For
					End If


					Try
						' Alle Schnitte auf einen eigenen Schnittlayer legen (Layername des Objekts + Suffix)
						Dim TempEntLayer As LayerTableRecord = TrAct.GetObject(xrefEnt.LayerId, OpenMode.ForRead)

						Dim BG_CrossecCol As Array = Nothing,
						FG_CrossecCol As Array = Nothing,
						XCurveCol As Array = Nothing,
						FCurveCol As Array = Nothing,
						FillCrossecCol As Array = Nothing

						Dim tmpResult As Boolean = False
						' The Boolean result is not used; each output array is instead checked for
						' Nothing before use.
						tmpResult = getCrossection(TrAct, Section, xrefEnt, BG_CrossecCol, FG_CrossecCol, FCurveCol, XCurveCol, FillCrossecCol, False)

						' The section layer copies the entity's layer settings under the name plus
						' the suffix. For example, "Plates" becomes "Plates_Schnittgeometrie". An
						' existing layer of that name is reused and the unused clone is disposed.
						Dim NodLayer As LayerTableRecord = TempEntLayer.Clone

						NodLayer.Name = String.Concat(TempEntLayer.Name, pSectionLayerSuffix)
						Dim SectionLayerID As ObjectId
						If LayerTable.Has(NodLayer.Name) AndAlso LayerTable(NodLayer.Name).IsValid Then
							SectionLayerID = LayerTable.Item(NodLayer.Name)
							NodLayer.Dispose()
						Else
							SectionLayerID = LayerTable.Add(NodLayer)
							TrAct.AddNewlyCreatedDBObject(NodLayer, True)
						End If


						Dim hatchUsedAsBorder As Boolean = False

						' Hintergrund-Crossection auflisten
						If Not BG_CrossecCol Is Nothing Then
							' In this array the API's intersection fill arrives, which is where
							' hatches appear. Everything kept here gets color 8 and a ByLayer
							' linetype.
							For Each NodObj As Entity In BG_CrossecCol
								If isObjectToSmall(NodObj, MinObjectSize) = True Then
									Continue For
								End If
								NodObj.LayerId = SectionLayerID
								NodObj.ColorIndex = 8
								NodObj.Linetype = "ByLayer"
								If NodObj.GetType Is GetType(Hatch) Then
									Dim tmpHatch As Hatch = CType(NodObj, Hatch)
									Dim tmpHatchArea As Double = 0.0
									Try
										tmpHatchArea = tmpHatch.Area
									Catch ex As Exception
										Continue For
									End Try

									' The template face area is the product of the block's scaled
									' X and Y axis lengths. For X = 2000 and Y = 1500 it is
									' 3,000,000. A hatch above 2,970,000 is taken as covering the
									' whole face and rebuilt by fixInvertedHatch; a Nothing result
									' drops it.
									Dim SecBlockRefArea As Double
									SecBlockRefArea = SectionTemplateBlockRef.BlockTransform.CoordinateSystem3d.Xaxis.Length _
																 * SectionTemplateBlockRef.BlockTransform.CoordinateSystem3d.Yaxis.Length
									If tmpHatchArea > SecBlockRefArea * 0.99 Then
										tmpHatch = fixInvertedHatch(tmpHatch)
										hatchUsedAsBorder = True
									End If
									If tmpHatch Is Nothing Then
										Continue For
									End If

									DestinationBlock.AppendEntity(tmpHatch)
									' The ANSI31 pattern is applied at scale 10 to each kept hatch
									' before it is registered with the transaction.
									tmpHatch.PatternScale = 10
									tmpHatch.SetHatchPattern(HatchPatternType.PreDefined, "ANSI31")
									TrAct.AddNewlyCreatedDBObject(tmpHatch, True)

									RetSectionEntCollection.Add(tmpHatch)

								Else
									DestinationBlock.AppendEntity(NodObj)
									TrAct.AddNewlyCreatedDBObject(NodObj, True)

									RetSectionEntCollection.Add(NodObj)

								End If
							Next
						End If
						If Not FG_CrossecCol Is Nothing Then
							' When a face-covering hatch was seen and this array holds exactly
							' four curves along the template rectangle, Continue For moves on to
							' the next model entity. The remaining arrays of this entity are then
							' skipped, but pieces already appended stay in the block.
							If hatchUsedAsBorder Then
								If FG_CrossecCol.Length = 4 AndAlso
							  checkIfFaultyHatchBoundary(FG_CrossecCol, SectionTemplateBlockRef) Then
									Continue For
								End If
							End If
							' With ignoreHiddenLines set, this array is left out entirely.
							' Otherwise its pieces are drawn with the configured hidden linetype.
							If pIgnoreHiddenLines = False Then
								For Each NxcObj As Entity In FG_CrossecCol
									If isObjectToSmall(NxcObj, MinObjectSize) = True Then
										Continue For
									End If
									NxcObj.LayerId = SectionLayerID
									NxcObj.Color = SectionHiddenColor
									NxcObj.Linetype = pHiddenlinetype
									DestinationBlock.AppendEntity(NxcObj)
									TrAct.AddNewlyCreatedDBObject(NxcObj, True)

									RetSectionEntCollection.Add(NxcObj)
								Next
							End If
						End If
						If Not FCurveCol Is Nothing Then
							For Each NfcObj As Entity In FCurveCol
								If isObjectToSmall(NfcObj, MinObjectSize) = True Then
									Continue For
								End If
								NfcObj.LayerId = SectionLayerID
								NfcObj.Color = SectionHiddenColor
								NfcObj.Linetype = "ByLayer"
								DestinationBlock.AppendEntity(NfcObj)
								TrAct.AddNewlyCreatedDBObject(NfcObj, True)

								RetSectionEntCollection.Add(NfcObj)
							Next
						End If
						If Not FillCrossecCol Is Nothing Then
							' The same four-edge rectangle test is applied to this array and skips
							' only the tangency array that follows.
							If hatchUsedAsBorder Then
								If FillCrossecCol.Length = 4 AndAlso
							  checkIfFaultyHatchBoundary(FillCrossecCol, SectionTemplateBlockRef) Then
									Continue For
								End If
							End If
							For Each NfillObj As Entity In FillCrossecCol
								If isObjectToSmall(NfillObj, MinObjectSize) = True Then
									Continue For
								End If

								NfillObj.LayerId = SectionLayerID
								NfillObj.Color = SectionHiddenColor
								NfillObj.Linetype = "ByLayer"
								DestinationBlock.AppendEntity(NfillObj)
								TrAct.AddNewlyCreatedDBObject(NfillObj, True)

								RetSectionEntCollection.Add(NfillObj)
							Next
						End If
						If Not XCurveCol Is Nothing Then
							For Each NxCurveObj As Entity In XCurveCol
								If isObjectToSmall(NxCurveObj, MinObjectSize) = True Then
									Continue For
								End If

								NxCurveObj.LayerId = SectionLayerID
								NxCurveObj.Color = SectionHiddenColor
								NxCurveObj.Linetype = "ByLayer"
								DestinationBlock.AppendEntity(NxCurveObj)
								TrAct.AddNewlyCreatedDBObject(NxCurveObj, True)

								RetSectionEntCollection.Add(NxCurveObj)
							Next
						End If
					Catch ex As Exception
						tmpSuccess = False
						TORTERIOTools.TORTERIOMessaging.MessageAdd2("Unknown Error: ", ex)
					End Try
				Next
			End If
		Catch ex As Exception
			tmpSuccess = False
		End Try

		Return tmpSuccess
	End Function

	''' <summary>
	''' Returns True when exactly four curves in the array run from one template corner to another.
	''' Crossection3D calls it only for arrays of four, so True means every item is an edge of the
	''' template rectangle. Any exception yields False.
	''' </summary>
	Private Function checkIfFaultyHatchBoundary(ByRef ObjectsToCheck As Array, SectionTemplateBlockRef As BlockReference) As Boolean
		Dim tmpSuccess As Boolean = False
		Try
			Dim Corners As Point3dCollection = getCornersFromSectionBlock(SectionTemplateBlockRef)
			Dim BorderObjects As New DBObjectCollection
			For Each tmpObj As DBObject In ObjectsToCheck
				Dim tmpCurve As Curve = TryCast(tmpObj, Curve)
				If Not tmpCurve Is Nothing Then
					If Corners.Contains(tmpCurve.StartPoint) AndAlso Corners.Contains(tmpCurve.EndPoint) Then
						BorderObjects.Add(tmpObj)
					End If
				End If
			Next
			If BorderObjects.Count = 4 Then
				tmpSuccess = True
			End If
		Catch ex As Exception

		End Try
		Return tmpSuccess
	End Function

	''' <summary>
	''' Corners are the block position and that position moved by the block's scaled X axis, its Y
	''' axis, and both together. For a block at the origin with axes (2,0,0) and (0,3,0), they are
	''' (0,0,0), (2,0,0), (0,3,0) and (2,3,0). On an exception, the corners collected so far are
	''' returned.
	''' </summary>
	Private Function getCornersFromSectionBlock(SectionBlockRef As BlockReference) As Point3dCollection
		Dim Corners As New Point3dCollection
		Try
			Dim BasePoint As Point3d = SectionBlockRef.Position
			Dim XVec As Vector3d = SectionBlockRef.BlockTransform.CoordinateSystem3d.Xaxis
			Dim YVec As Vector3d = SectionBlockRef.BlockTransform.CoordinateSystem3d.Yaxis
			Corners.Add(BasePoint)
			Corners.Add(BasePoint.TransformBy(Matrix3d.Displacement(XVec)))
			Corners.Add(BasePoint.TransformBy(Matrix3d.Displacement(YVec)))
			Corners.Add(BasePoint.TransformBy(Matrix3d.Displacement(XVec + YVec)))
		Catch ex As Exception

		End Try
		Return Corners
	End Function

	''' <summary>
	''' With more than one loop, the first loop whose type is not exactly External becomes the only
	''' loop of a new hatch. When no such loop is found, the original hatch is returned. A hatch
	''' with a single loop yields Nothing, which the caller drops.
	''' </summary>
	Private Function fixInvertedHatch(OldHatch As Hatch) As Hatch
		Dim NewHatch As New Hatch
		Dim LoopFound As Boolean = False
		Dim OuterLoop As HatchLoop = OldHatch.GetLoopAt(0)
		If OldHatch.NumberOfLoops > 1 Then
			For i As Integer = 0 To OldHatch.NumberOfLoops - 1
				Dim tmpLoop As HatchLoop = OldHatch.GetLoopAt(i)
				If tmpLoop.LoopType = HatchLoopTypes.External Then
					Continue For
				End If
				OuterLoop = tmpLoop
				LoopFound = True
				Exit For
			Next
			If LoopFound Then
				NewHatch.AppendLoop(OuterLoop)
				NewHatch.EvaluateHatch(True)
			Else
				NewHatch = OldHatch
			End If
		Else
			NewHatch = Nothing
		End If
		Return NewHatch
	End Function

	''' <summary>
	''' Attaches the file under Name only when no block of that name exists, and places a reference
	''' at the origin in Space. XRefID is set to the new or the existing block. Returns ObjectId.Null when
	''' anything throws, and reports the error.
	''' </summary>
	Private Function importXRef(ByRef TrAct As Transaction, ByRef Space As BlockTableRecord, ByRef DB As Database,
								Path As String, Name As String, ByRef XRefID As ObjectId) As ObjectId
		Dim BlRefID As ObjectId = ObjectId.Null
		Try
			Dim BlTab As BlockTable = TrAct.GetObject(DB.BlockTableId, OpenMode.ForWrite)
			Dim XRefRef As BlockReference = Nothing
			If Not BlTab.Has(Name) Then
				XRefID = DB.AttachXref(Path, Name)
				XRefRef = New BlockReference(Point3d.Origin, XRefID)
			Else
				XRefID = BlTab(Name)
				XRefRef = New BlockReference(Point3d.Origin, XRefID)
			End If
			' AppendEntity returns the new reference's id. The caller reopens the reference
			' through this id after later commits and also uses it to check whether the import
			' worked.
			BlRefID = Space.AppendEntity(XRefRef)
			TrAct.AddNewlyCreatedDBObject(XRefRef, True)
		Catch ex As Exception
			If LanguageCodeShort.ToUpper.StartsWith("DE") Then
				TORTERIOTools.TORTERIOMessaging.MessageAdd2("XRef '" & Path & "' konnte nicht geladen werden.", ex)
			Else
				TORTERIOTools.TORTERIOMessaging.MessageAdd2("XRef '" & Path & "' could not be attached.", ex)
			End If
		End Try
		Return BlRefID
	End Function


	''' <summary>
	''' Function to check every object if it is touching the baseblock extents. An object without
	''' valid extents is kept, as in isObjectToSmall, and left to the cut.
	''' </summary>
	''' <param name="Ent">active testobject</param>
	''' <param name="BlRefExtents">extents of the base block</param>
	''' <returns></returns>
	Private Function isEntityTouchingBaseBlockExtents(ByRef Ent As Entity, ByRef BlRefExtents As Extents3d) As Boolean
		Dim tmpSuccess As Boolean = True

		Try
			Dim tmpEentExt As Extents3d = Ent.GeometricExtents
			' The comparisons are strict, so boxes that only share a face still count as touching.
			' For example, an entity spanning X 10 to 20 next to a block spanning 20 to 30 is
			' kept.
			If tmpEentExt.MinPoint.X > BlRefExtents.MaxPoint.X OrElse
					 tmpEentExt.MaxPoint.X < BlRefExtents.MinPoint.X OrElse
					 tmpEentExt.MinPoint.Y > BlRefExtents.MaxPoint.Y OrElse
					 tmpEentExt.MaxPoint.Y < BlRefExtents.MinPoint.Y OrElse
					 tmpEentExt.MinPoint.Z > BlRefExtents.MaxPoint.Z OrElse
					 tmpEentExt.MaxPoint.Z < BlRefExtents.MinPoint.Z Then
				tmpSuccess = False
			End If
		Catch ex As Exception
			Debug.Print(ex.Message)
		End Try

		Return tmpSuccess
	End Function


	''' <summary>
	''' Fills the five arrays by positional output of GenerateSectionGeometry: intersection boundary
	''' into Fill, intersection fill into BG, background into FG, foreground into XCurve and curve
	''' tangency into Curve. It returns True only when the cut succeeded and produced at least one
	''' entity in total.
	''' </summary>
	Private Function getCrossection(ByRef TrAct As Transaction,
						  ByRef Section As Section,
						  ByRef Entity As Entity,
						  ByRef BG As Array,
						  ByRef FG As Array,
						  ByRef Curve As Array,
						  ByRef XCurve As Array,
						  ByRef Fill As Array,
						  Optional FillArrays As Boolean = True) As Boolean

		Dim Success As Boolean = True

		Try
			If Entity.GetType Is GetType(SubDMesh) Then
				' A SubDMesh is cut through a temporary surface made from it, and that surface is
				' disposed right after the cut. An exception in this branch reaches the outer
				' catch, so it is not counted in ErrorItems.
				Dim aSubD As SubDMesh = Entity
				Dim aSurface As Surface = aSubD.ConvertToSurface(False, False)
				Try
					Section.GenerateSectionGeometry(aSurface, Fill, BG, FG, XCurve, Curve)
				Finally
					aSurface.Dispose()
				End Try
			Else
				Try
					Section.GenerateSectionGeometry(Entity, Fill, BG, FG, XCurve, Curve)
				Catch ex As Exception
					' Failures of other entity types are counted per type name in the shared
					' ErrorItems. For example, three failing Region entities leave the entry
					' Region = 3.
					Success = False
					Dim tmpKey As String = Entity.GetType.Name
					If ErrorItems Is Nothing Then
						ErrorItems = New Dictionary(Of String, Integer)
					End If
					If ErrorItems.ContainsKey(tmpKey) = True Then
						ErrorItems(tmpKey) += 1
					Else
						ErrorItems.Add(tmpKey, 1)
					End If
				End Try
			End If


			If Success Then
				Dim combinedLength As Integer = 0
				combinedLength += Fill.Length
				combinedLength += BG.Length
				combinedLength += FG.Length
				combinedLength += XCurve.Length
				combinedLength += Curve.Length

				If combinedLength > 0 Then
					Success = True
				Else
					Success = False
				End If
			End If
		Catch ex As Exception
			Success = False

		End Try

		Return Success
	End Function
	Private Function combinedExtents(ByRef TrAct As Transaction, ObjIDs() As ObjectId) As Extents3d
		Dim back As New Extents3d
		For Each Id As ObjectId In ObjIDs
			Dim Ent As Entity = TrAct.GetObject(Id, OpenMode.ForRead)
			If Not Ent Is Nothing Then
				back.AddExtents(Ent.GeometricExtents)
			End If
		Next

		Return back
	End Function
	Private Function selectSection(ByRef TrAct As Transaction,
						 ByRef Editor As Editor) As Section
		Dim back As Section = Nothing

		Dim BlockIDSet As SelectionSet = TORTERIOAcTools.getSelectionSet(Editor, "*", True, True, "Schnittobjekt wählen")
		If Not BlockIDSet Is Nothing AndAlso BlockIDSet.Count > 0 Then
			Dim ObjSec As DBObject = TrAct.GetObject(BlockIDSet(0).ObjectId, OpenMode.ForRead)
			If ObjSec.GetType Is GetType(Section) Then
				back = ObjSec
			End If
		End If

		Return back
	End Function
	''' <summary>
	''' Creates a placeholder volume section on the section layer and appends it to Space.
	''' adjustSection later moves its four vertices and heights onto a template block. The 2D
	''' section type shows intersection fill, background and tangency lines but hides foreground
	''' geometry.
	''' </summary>
	Private Function createBaseSection(ByRef TrAct As Transaction,
							 ByRef Space As BlockTableRecord) As Section
		Dim minHeight As Double = 0.1
		Dim AuxSectionLimitPoints As New Point3dCollection
		AuxSectionLimitPoints.Add(New Point3d(0.0, 0.0, minHeight))
		AuxSectionLimitPoints.Add(New Point3d(1.0, 0.0, minHeight))

		Dim BaseSection As New Section(AuxSectionLimitPoints, Vector3d.ZAxis)


		' The section must be in Volume state before four vertices can describe its boundary box;
		' the heights and vertices are set after it is registered.
		BaseSection.State = SectionState.Volume
		BaseSection.LayerId = CBoxToolsCAD.createLayer(TrAct, Space.Database, pSectionLayer, False)
		Space.AppendEntity(BaseSection)
		TrAct.AddNewlyCreatedDBObject(BaseSection, True)

		' Then Set the heights of the section...              
		BaseSection.SetHeight(SectionHeight.HeightAboveSectionLine, 1.0 - minHeight)
		BaseSection.SetHeight(SectionHeight.HeightBelowSectionLine, minHeight)

		' Now use settings to set the visibility of the section geometry
		Dim BaseSettings As SectionSettings = TrAct.GetObject(BaseSection.Settings, OpenMode.ForWrite)

		BaseSettings.SetVisibility(SectionType.Section3d, SectionGeometry.IntersectionBoundary, True)

		BaseSettings.SetVisibility(SectionType.Section2d, SectionGeometry.IntersectionFill, True)
		BaseSettings.SetVisibility(SectionType.Section2d, SectionGeometry.BackgroundGeometry, True)
		BaseSettings.SetVisibility(SectionType.Section2d, SectionGeometry.ForegroundGeometry, False)
		BaseSettings.SetVisibility(SectionType.Section2d, SectionGeometry.CurveTangencyLines, True)

		' Then set the type of section              
		BaseSettings.CurrentSectionType = SectionType.Section2d


		Dim point1 As New Point3d(0.0, 0.0, minHeight),
			point2 As New Point3d(1.0, 0.0, minHeight),
			point3 As New Point3d(1.0, 1.0, minHeight),
			point4 As New Point3d(0.0, 1.0, minHeight)

		' The placeholder boundary is the unit square at Z = 0.1. adjustSection overwrites all
		' four vertices.
		BaseSection.SetVertex(0, point1)
		BaseSection.SetVertex(1, point2)
		BaseSection.SetVertex(2, point3)
		BaseSection.SetVertex(3, point4)

		Return BaseSection
	End Function
	''' <summary>
	''' Aligns the section with the template block. The vertices start at the block position raised
	''' by 0.1 and step along the block's scaled Y axis, then Y plus Z, then Z; the block's X axis
	''' is the vertical direction. For an unrotated block scaled 5, 3 and 2, the corners span 3 by
	''' 2, the height above is 4.9 and the height below is 0.1. An erased or invalid block returns
	''' False.
	''' </summary>
	Private Function adjustSection(ByRef Section As Section,
						 BlockRef As BlockReference) As Boolean
		Dim tmpSuccess As Boolean = True
		If Not BlockRef Is Nothing AndAlso
			Not BlockRef.IsErased AndAlso
			BlockRef.Id.IsValid Then

			Dim BlTarget As Vector3d = BlockRef.BlockTransform.CoordinateSystem3d.Yaxis,
			  NTrg As Vector3d = BlockRef.BlockTransform.CoordinateSystem3d.Zaxis,
			  tmpPlaneX As Vector3d = BlockRef.BlockTransform.CoordinateSystem3d.Xaxis

			Dim SectionHight As Double = 0.1, aPt As Point3d,
			tmpPt2 As Point3d, tmpPt3 As Point3d, tmpPt4 As Point3d, tmpPt5 As Point3d

			aPt = New Point3d(BlockRef.Position.X, BlockRef.Position.Y, BlockRef.Position.Z + SectionHight)

			tmpPt2 = aPt : tmpPt3 = aPt.TransformBy(Matrix3d.Displacement(BlTarget))
			tmpPt4 = aPt.TransformBy(Matrix3d.Displacement(BlTarget + NTrg))
			tmpPt5 = aPt.TransformBy(Matrix3d.Displacement(NTrg))
			Try
				Section.SetVertex(0, tmpPt2)
				Section.SetVertex(1, tmpPt3)
				Section.SetVertex(2, tmpPt4)
				Section.SetVertex(3, tmpPt5)
			Catch ex As Exception
				' If setting the vertices in one order throws, the same four points are set in
				' reverse order.
				Section.SetVertex(0, tmpPt5)
				Section.SetVertex(1, tmpPt4)
				Section.SetVertex(2, tmpPt3)
				Section.SetVertex(3, tmpPt2)
			End Try


			Section.VerticalDirection = tmpPlaneX

			Section.SetHeight(SectionHeight.HeightAboveSectionLine, tmpPlaneX.Length - SectionHight)
			Section.SetHeight(SectionHeight.HeightBelowSectionLine, SectionHight)
			' The block's Z axis becomes the viewing direction, so the block's orientation decides
			' which side of the cut is seen.
			Section.ViewingDirection = NTrg
		Else
			Debug.Print("invalid blockref")
			tmpSuccess = False
		End If

		Return tmpSuccess
	End Function

	Private Function correctSectionPointOrder(Pnt1 As Point3d, Pnt2 As Point3d, Pnt3 As Point3d) As Boolean
		Dim tmpSucess As Boolean = True
		Return tmpSucess
	End Function

	Private Function boxFromExtents(Extents As Extents3d) As Solid3d
		Dim sol As New Solid3d
		Dim MinPoint As Point3d = Extents.MinPoint,
			MaxPoint As Point3d = Extents.MaxPoint
		Dim center As Point3d = MinPoint + (MaxPoint - MinPoint) / 2

		sol.CreateBox(MaxPoint.X - MinPoint.X, MaxPoint.Y - MinPoint.Y, MaxPoint.Z - MinPoint.Z)
		sol.TransformBy(Matrix3d.Displacement(center - Point3d.Origin))
		Return sol
	End Function
#End Region

#Region "ModulSpecific Module Properties"
	''' <summary>
	''' Layer for the section reference inserted into the output drawing. A blank value resets it to
	''' SectionInsert.
	''' </summary>
	<Browsable(True),
	DisplayName("Insert Layer"),
	Description("Insert Layer" & vbNewLine & "Ziellayer."),
	Category("Function-Details")>
	Public Property TargetLayer As String
		Get
			Return pTargetInsertLayer
		End Get
		Set(value As String)
			If String.IsNullOrWhiteSpace(value) Then
				pTargetInsertLayer = "SectionInsert"
			Else
				pTargetInsertLayer = value
			End If
		End Set
	End Property

	'Handle is always variable
	<Browsable(True),
	DisplayName("Template Block Name"),
	Description("Template Block Name" & vbNewLine & "Template Block Name"),
	Category("Function-Details")>
	Public Property TemplateName As String
		Get
			Return pTemplateName
		End Get
		Set(value As String)
			pTemplateName = value
		End Set
	End Property
	<Browsable(True),
	DisplayName("Hidden Linetypename"),
	Description("Hidden line linetypename" & vbNewLine & "Strichlierter Linientypname"),
	Category("Function-Details")>
	Public Property HiddenLinetype As String
		Get
			Return pHiddenlinetype
		End Get
		Set(value As String)
			pHiddenlinetype = value
		End Set
	End Property

	<Browsable(True),
	DisplayName("Target Block Layer"),
	Description("Layername for target block" & vbNewLine & "Layername für Zielblock"),
	Category("Function-Details")>
	Public Property TargetRefBlockLayer As String
		Get
			Return pTargetRefBlockLayer
		End Get
		Set(value As String)
			If String.IsNullOrWhiteSpace(value) Then
				If LanguageCodeShort.ToUpper.StartsWith("DE") Then
					MsgBox("Target Block Layer darf nicht leer bleiben", MsgBoxStyle.OkOnly)
				Else
					MsgBox("Target Block Layer has to be defined, currently empty/not allowed", MsgBoxStyle.OkOnly)
				End If
			ElseIf Not value.Trim.IndexOfAny(CType(CBoxToolsCAD.CBoxConstants.DisallowedCharForNAMES, Char())) < 0 Then
				If LanguageCodeShort.ToUpper.StartsWith("DE") Then
					MsgBox("Target Block Layer enthält ungültige Zeichen (unzulässig: '" & CBoxToolsCAD.CBoxConstants.DisallowedCharForNAMES & "').", MsgBoxStyle.OkOnly)
				Else
					MsgBox("Target Block Layer contains invalid characters (not allowed: '" & CBoxToolsCAD.CBoxConstants.DisallowedCharForNAMES & "').", MsgBoxStyle.OkOnly)
				End If
			Else
				pTargetRefBlockLayer = value
			End If
		End Set
	End Property

	<Browsable(True),
	DisplayName("Minimal Object Size"),
	Description("Minimale Größe eines Objekts in jede Richtung, damit es in den Schnitt einberechnet und dargestellt wird." & vbNewLine &
				"Minimal size for objects in each direction to be used and displayed in the section."),
	Category("Function-Details")>
	Public Property MinObjectSize As Double
		Get
			Return pMinObjectSize
		End Get
		Set(value As Double)
			pMinObjectSize = value
		End Set
	End Property

	<Browsable(True),
	DisplayName("Check Object Mass"),
	Description("Kontrolliert ob 3D Objekte eine Masse haben. Wenn nicht werden diese nicht geschnitten und als Liste ausgegeben." & vbNewLine &
				"Checks if 3D objects have a mass. If not they will not be used in the section and returned in as a list."),
	Category("Function-Details")>
	Public Property CheckObjectMass As Boolean
		Get
			Return pCheckObjectMass
		End Get
		Set(value As Boolean)
			pCheckObjectMass = value
		End Set
	End Property

	<Browsable(True),
  DisplayName("ignore Hidden Lines"),
  Description("Verdeckte Linien nicht übernehmen." & vbNewLine &
				"Don't use hidden lines in output"),
  Category("Function-Details")>
	Public Property ignoreHiddenLines As Boolean
		Get
			Return pIgnoreHiddenLines
		End Get
		Set(value As Boolean)
			pIgnoreHiddenLines = value
		End Set
	End Property

#Region "Attribut-Namen"

	''' <summary>
	''' Attribute tags read from each template block, and the six direction codes. viewDirFromString
	''' matches the codes as substrings of the upper-cased direction attribute. Each code has a
	''' label in the pDirNameString fields, and both Z codes share the same label.
	''' </summary>
	Dim pTemplateName As String = "Schnittblock",
	  pTemplateLayer As String = "*",
	  pAttNameSource As String = "QUELLE_DATEINAMEN",
	  pAttNameTargetDirectory As String = "ZIEL_DATEIPFAD",
	  pAttNameTargetFile As String = "ZIEL_DATEINAME",
	  pAttNameTemplateHandle As String = "_EntHandle",
	  pAttNameViewDir As String = "RICHTUNG",
	  pAttName2DRefDirectory As String = "REF_PFAD",
	  pAttName2DRefFile As String = "REF_NAME",
	  pDirStringXPos As String = "+X",
	  pDirStringXNeg As String = "-X",
	  pDirStringYPos As String = "+Y",
	  pDirStringYNeg As String = "-Y",
	  pDirStringZNeg As String = "-Z",
	  pDirStringZPos As String = "+Z",
	  pDirNameStringXPos As String = "FWD",
	  pDirNameStringXNeg As String = "AFT",
	  pDirNameStringYPos As String = "PS",
	  pDirNameStringYNeg As String = "STB",
	  pDirNameStringZNeg As String = "HS",
	  pDirNameStringZPos As String = "HS"


	''' <summary>
	''' Layer names used by the run. Sections holds the temporary Section entities. The suffix is
	''' appended to each model layer name to form its section layer.
	''' </summary>
	Dim pSectionLayer As String = "Sections",
	  pModelInsertLayer As String = "ModelInsert",
	  pTargetInsertLayer As String = "SectionInsert",
	  pTargetRefBlockLayer As String = "LGC_102_Stahlplan_00-insert",
	  pSectionLayerSuffix As String = "_Schnittgeometrie"
	''' <summary>
	''' Defaults of the settings: an empty hidden linetype, a 10-unit size limit, the mass check on,
	''' and hidden lines kept.
	''' </summary>
	Dim pHiddenlinetype As String = "",
	  pMinObjectSize As Double = 10.0,
	  pCheckObjectMass As Boolean = True,
	  pIgnoreHiddenLines As Boolean = False

#End Region
#End Region

	''' <summary>
	''' Shared across all instances. It maps an entity type name to the number of failed cuts, and
	''' is reset at the start of each section-to-block pass.
	''' </summary>
	Public Shared ErrorItems As Dictionary(Of String, Integer) = Nothing

End Class
