' Stand-in for the CAD program's external references (namespace Teigha.DatabaseServices): a block
' that names another drawing file (its path kept in the drawing file), attaching, loading, binding
' and detaching those drawings, and the graph of a drawing's xrefs, for the plug-in to run outside
' the CAD program.
Namespace Teigha.DatabaseServices

    Public Enum XrefStatus
        NotAnXref = 0
        Resolved = 1
        Unresolved = 5
    End Enum

    Partial Public Class BlockTableRecord
        ''' <summary>An xref's drawing file, as written in the drawing (a relative path counts from the drawing's folder).</summary>
        Friend mPathName As String = ""
        ''' <summary>The xref's drawing once loaded by ResolveXrefs.</summary>
        Friend mXrefDb As Database

        ''' <summary>The block that holds what a reference shows: for a loaded xref, its drawing's model space.</summary>
        Friend Function Content() As BlockTableRecord
            If mXrefDb Is Nothing Then Return Me
            Return CType(CType(mXrefDb.BlockTableId.Obj(), BlockTable)(ModelSpace).Obj(), BlockTableRecord)
        End Function
    End Class

    Public Class GraphNode
        Friend ReadOnly Children As New List(Of GraphNode)

        Public ReadOnly Property NumOut As Integer
            Get
                Return Children.Count
            End Get
        End Property

        Public Function Out(index As Integer) As GraphNode
            Return Children(index)
        End Function
    End Class

    Public Class XrefGraphNode
        Inherits GraphNode
        Public ReadOnly Property Name As String
        ''' <summary>The drawing, Nothing for an xref that is not loaded.</summary>
        Public ReadOnly Property Database As Database
        Public ReadOnly Property XrefStatus As XrefStatus

        Friend Sub New(name As String, db As Database, status As XrefStatus)
            Me.Name = name : Database = db : XrefStatus = status
        End Sub
    End Class

    ''' <summary>The host drawing (root) and its xrefs (the root's children).</summary>
    Public Class XrefGraph
        Public ReadOnly Property RootNode As GraphNode

        Friend Sub New(root As GraphNode)
            RootNode = root
        End Sub
    End Class

    Partial Public Class Database

        Private Function XrefRecords() As IEnumerable(Of BlockTableRecord)
            Return CType(mBlockTable.Obj(), BlockTable).Select(Function(id) CType(id.Obj(), BlockTableRecord)).Where(Function(b) b.IsFromExternalReference).ToList()
        End Function

        ''' <summary>Loads each xref's drawing (a relative path counts from this drawing's folder); one that cannot be read stays unloaded.</summary>
        Public Sub ResolveXrefs(useThreadEngine As Boolean, doNewOnly As Boolean)
            For Each b As BlockTableRecord In XrefRecords()
                If b.mXrefDb IsNot Nothing Then Continue For
                Dim xdb As New Database(False, True)
                Try
                    xdb.ReadDwgFile(IO.Path.Combine(IO.Path.GetDirectoryName(IO.Path.GetFullPath(Filename)), b.mPathName), IO.FileShare.Read, True, "")
                Catch ex As System.Exception
                    Continue For
                End Try
                Touch(b)
                b.mXrefDb = xdb
            Next
        End Sub

        ''' <summary>A new xref block of that name for the drawing file, with its drawing loaded; a file that cannot be read throws.</summary>
        Public Function AttachXref(fileName As String, blockName As String) As ObjectId
            Dim xdb As New Database(False, True)
            xdb.ReadDwgFile(fileName, IO.FileShare.Read, True, "")
            Return CType(mBlockTable.Obj(), BlockTable).Add(New BlockTableRecord With {.Name = blockName, .mIsXref = True, .mPathName = fileName, .mXrefDb = xdb})
        End Function

        ''' <summary>
        ''' Binds the loaded xrefs (insertBind: as if inserted): each becomes an ordinary block with
        ''' copies of its drawing's model space, and that drawing's layers, linetypes and styles join
        ''' this one under their own names (a name this drawing has keeps its record). References
        ''' keep their ids. An xref that is not loaded throws.
        ''' </summary>
        Public Sub BindXrefs(xrefIds As ObjectIdCollection, insertBind As Boolean)
            For Each id As ObjectId In xrefIds
                Dim b As BlockTableRecord = CType(id.Obj(), BlockTableRecord)
                Dim xdb As Database = b.mXrefDb
                If xdb Is Nothing Then Throw New InvalidOperationException("eXRefNotLoaded: " & b.Name)
                Dim c As New Cloner With {.Src = xdb, .Dst = Me, .Mapping = New IdMapping}
                For Each table As ObjectId In {xdb.mLayerTable, xdb.mLinetypeTable, xdb.mDimStyleTable, xdb.mTextStyleTable}
                    For Each r As ObjectId In CType(table.Obj(), SymbolTable)
                        c.CloneRecord(CType(r.Obj(), SymbolTableRecord))
                    Next
                Next
                Touch(b)
                For Each e As ObjectId In b.Content()
                    b.mEntities.Add(c.Copy(e.Obj(), id))
                Next
                b.mIsXref = False : b.mPathName = "" : b.mXrefDb = Nothing
            Next
        End Sub

        ''' <summary>Erases the xref block and its references; a block that is not an xref throws.</summary>
        Public Sub DetachXref(xrefId As ObjectId)
            Dim b As BlockTableRecord = TryCast(xrefId.Obj(), BlockTableRecord)
            If b Is Nothing OrElse b.IsErased OrElse Not b.IsFromExternalReference Then Throw New ArgumentException("eInvalidInput")
            For Each r As ObjectId In b.GetBlockReferenceIds(True, False)
                r.Obj().Erase()
            Next
            b.Erase()
        End Sub

        Public Function GetHostDwgXrefGraph(includeGhosts As Boolean) As XrefGraph
            Dim root As New XrefGraphNode(IO.Path.GetFileNameWithoutExtension(Filename), Me, XrefStatus.NotAnXref)
            For Each b As BlockTableRecord In XrefRecords()
                root.Children.Add(New XrefGraphNode(b.Name, b.mXrefDb, If(b.mXrefDb Is Nothing, XrefStatus.Unresolved, XrefStatus.Resolved)))
            Next
            Return New XrefGraph(root)
        End Function

    End Class

End Namespace
