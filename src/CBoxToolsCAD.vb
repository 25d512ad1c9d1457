Imports System.Drawing.Design
Imports System.Windows.Forms
Imports Teigha.DatabaseServices
Imports Teigha.Geometry

''' <summary>The palette's CAD helpers, constants and property editors.</summary>
Public Module CBoxToolsCAD

    ''' <summary>The id of the layer, made when the drawing lacks it; a null id when it cannot be made.</summary>
    Public Function createLayer(ByVal tr As Transaction, ByVal db As Database, ByVal name As String, ByVal reserved As Boolean) As ObjectId
        Try
            Dim lt As LayerTable = tr.GetObject(db.LayerTableId, OpenMode.ForRead)
            If lt.Has(name) Then Return lt(name)
            lt.UpgradeOpen()
            Dim layer As New LayerTableRecord With {.Name = name}
            Dim id As ObjectId = lt.Add(layer)
            tr.AddNewlyCreatedDBObject(layer, True)
            Return id
        Catch ex As System.Exception
            Return ObjectId.Null
        End Try
    End Function

    ''' <summary>
    ''' Inserts a reference of the block into the space (rotation in radians) on the layer, with
    ''' attribute references made from the block's attribute definitions; returns its id.
    ''' </summary>
    Public Function insertBlockRef(ByVal blockDefId As ObjectId, ByVal space As BlockTableRecord, ByVal position As Point3d, ByVal rotation As Double,
                                   ByVal scale As Scale3d, ByVal layerId As ObjectId, ByVal db As Database, ByVal tr As Transaction) As ObjectId
        Dim blockRef As New BlockReference(position, blockDefId) With {.Rotation = rotation, .ScaleFactors = scale}
        If layerId.IsValid Then blockRef.LayerId = layerId
        Dim id As ObjectId = space.AppendEntity(blockRef)
        tr.AddNewlyCreatedDBObject(blockRef, True)
        Dim blockDef As BlockTableRecord = tr.GetObject(blockDefId, OpenMode.ForRead)
        For Each entId As ObjectId In blockDef
            Dim attDef As AttributeDefinition = TryCast(tr.GetObject(entId, OpenMode.ForRead), AttributeDefinition)
            If attDef Is Nothing OrElse attDef.Constant Then Continue For
            Dim attRef As New AttributeReference
            attRef.SetAttributeFromBlock(attDef, blockRef.BlockTransform)
            blockRef.AttributeCollection.AppendAttribute(attRef)
            tr.AddNewlyCreatedDBObject(attRef, True)
        Next
        Return id
    End Function

    ''' <summary>The same, with the block named.</summary>
    Public Function insertBlockRef(ByVal blockName As String, ByVal space As BlockTableRecord, ByVal position As Point3d, ByVal rotation As Double,
                                   ByVal scale As Scale3d, ByVal layerId As ObjectId, ByVal reserved7 As Boolean, ByVal reserved8 As Boolean,
                                   ByVal db As Database, ByVal tr As Transaction) As ObjectId
        Dim bt As BlockTable = tr.GetObject(db.BlockTableId, OpenMode.ForRead)
        Return insertBlockRef(bt(blockName), space, position, rotation, scale, layerId, db, tr)
    End Function

    ''' <summary>The id of the block definition with the name; a null id when the drawing has none.</summary>
    Public Function getBlockDefByBlockName(ByVal blockName As String, ByVal reserved2 As Boolean, ByVal reserved3 As Boolean, ByVal db As Database, ByVal tr As Transaction) As ObjectId
        Dim bt As BlockTable = tr.GetObject(db.BlockTableId, OpenMode.ForRead)
        Return If(bt.Has(blockName), bt(blockName), ObjectId.Null)
    End Function

    ''' <summary>
    ''' Whether the value matches one of the patterns (wildcards * ? #, "*" matches everything); the
    ''' patterns are trimmed, and the comparison is as the caller's case leaves it.
    ''' </summary>
    Public Function isStringPartOfList(ByVal value As String, ByVal patterns As String(), ByVal reserved As Boolean) As Boolean
        For Each pattern As String In patterns
            If value Like pattern.Trim() Then Return True
        Next
        Return False
    End Function

    Public Class CBoxConstants
        ''' <summary>Group "CAD, various" by LanguageCodeAsInt (0 German, 1 English).</summary>
        Public Shared ReadOnly CBoxGroupName_CADDIV As New List(Of String) From {"CAD, Diverses", "CAD, various"}
        ''' <summary>Group of the functions driven by user-specific lists, by LanguageCodeAsInt.</summary>
        Public Shared ReadOnly CBoxGroupName_USERSPECLISTGC As New List(Of String) From {"Benutzerspezifische Listen", "User-specific lists"}
        ''' <summary>Characters not allowed in layer and block names.</summary>
        Public Shared ReadOnly DisallowedCharForNAMES As String = "<>/\"":;?*|,=`"
    End Class

    Public Class CBoxTypeConverters

        ''' <summary>Edits a file path in the property grid with a file dialog for Excel workbooks.</summary>
        Public MustInherit Class FileSelectTypeEditor
            Inherits UITypeEditor

            Protected MustOverride Function CreateDialog() As FileDialog

            Public Overrides Function GetEditStyle(ByVal context As System.ComponentModel.ITypeDescriptorContext) As UITypeEditorEditStyle
                Return UITypeEditorEditStyle.Modal
            End Function

            Public Overrides Function EditValue(ByVal context As System.ComponentModel.ITypeDescriptorContext, ByVal provider As IServiceProvider, ByVal value As Object) As Object
                Using dlg As FileDialog = CreateDialog()
                    dlg.Filter = "Excel workbook (*.xlsx)|*.xlsx"
                    dlg.FileName = CStr(value)
                    Return If(dlg.ShowDialog() = DialogResult.OK, dlg.FileName, value)
                End Using
            End Function
        End Class

        ''' <summary>Picks an existing workbook with the open-file dialog.</summary>
        Public Class FileSelectTypeEditor_XLSX_OPEN
            Inherits FileSelectTypeEditor
            Protected Overrides Function CreateDialog() As FileDialog
                Return New OpenFileDialog
            End Function
        End Class

        ''' <summary>Picks a workbook with the save-file dialog; an existing one may be chosen.</summary>
        Public Class FileSelectTypeEditor_XLSX_CREATE
            Inherits FileSelectTypeEditor
            Protected Overrides Function CreateDialog() As FileDialog
                Return New SaveFileDialog With {.OverwritePrompt = False}
            End Function
        End Class

    End Class

End Module
