' Stand-in for the CAD program's deep cloning between drawings (namespace Teigha.DatabaseServices):
' WblockCloneObjects copies objects into another database together with what they own and the
' records they use (layers, linetypes, blocks), for the plug-in to run outside the CAD program.
Namespace Teigha.DatabaseServices

    Public Enum DuplicateRecordCloning
        Ignore = 1
        Replace = 2
    End Enum

    ''' <summary>Which clone each source object got, filled by WblockCloneObjects.</summary>
    Public Class IdMapping
        Friend ReadOnly Map As New Dictionary(Of ObjectId, ObjectId)
    End Class

    Partial Public Class Database

        ''' <summary>
        ''' Copies the objects into the database of ownerId, under that owner (entities into a block,
        ''' records into their table), with the objects they own and, nested too, the layers,
        ''' linetypes and blocks they use. A used record whose name the target has already is taken
        ''' as it is, or with Replace overwritten by the source's.
        ''' </summary>
        Public Sub WblockCloneObjects(ids As ObjectIdCollection, ownerId As ObjectId, mapping As IdMapping, cloning As DuplicateRecordCloning, deferTranslation As Boolean)
            Dim c As New Cloner With {.Src = Me, .Dst = ownerId.Database, .Mapping = mapping, .Replace = cloning = DuplicateRecordCloning.Replace}
            Dim owner As DBObject = ownerId.Obj()
            For Each id As ObjectId In ids
                Dim o As DBObject = id.Obj()
                If c.Mapping.Map.ContainsKey(id) Then Continue For
                If TypeOf o Is SymbolTableRecord Then
                    c.CloneRecord(CType(o, SymbolTableRecord))
                    Continue For
                End If
                Dim newId As ObjectId = c.Copy(o, ownerId)
                c.Dst.Touch(owner)
                CType(owner, BlockTableRecord).mEntities.Add(newId)
            Next
        End Sub

        Private Class Cloner
            Friend Src, Dst As Database
            Friend Mapping As IdMapping
            Friend Replace As Boolean

            ''' <summary>The record's clone in the target's table of the same kind, by name.</summary>
            Friend Function CloneRecord(r As SymbolTableRecord) As ObjectId
                Dim srcTable As DBObject = r.OwnerId.Obj()
                Dim table As SymbolTable = {Dst.mBlockTable, Dst.mLayerTable, Dst.mLinetypeTable, Dst.mDimStyleTable, Dst.mTextStyleTable}.
                    Select(Function(t) t.Obj()).First(Function(t) t.GetType() Is srcTable.GetType())
                Dim existing As ObjectId = table.Lookup(r.Name)
                If Not existing.IsNull AndAlso Not Replace Then
                    Mapping.Map(r.ObjectId) = existing
                    Return existing
                End If
                Dim id As ObjectId = Copy(r, table.ObjectId, existing)
                If existing.IsNull Then
                    Dst.Touch(table)
                    table.mRecords.Add(id)
                End If
                Return id
            End Function

            ''' <summary>A copy of o under owner (or written over the object into), its ids turned into the target's.</summary>
            Friend Function Copy(o As DBObject, owner As ObjectId, Optional into As ObjectId = Nothing) As ObjectId
                Dim c As DBObject = o.CopyState()
                c.mDb = Nothing
                Dim id As ObjectId = If(into.IsNull, Dst.AddObject(c, owner), into)
                Mapping.Map(o.ObjectId) = id
                For Each f As Reflection.FieldInfo In DBObject.StateFields(c.GetType())
                    If f.Name = "mOwner" Then Continue For
                    Dim v As Object = f.GetValue(c)
                    If TypeOf v Is ObjectId Then
                        f.SetValue(c, Translate(CType(v, ObjectId), o.ObjectId, id))
                    ElseIf TypeOf v Is List(Of ObjectId) Then
                        Dim l As List(Of ObjectId) = CType(v, List(Of ObjectId))
                        For i As Integer = 0 To l.Count - 1
                            l(i) = Translate(l(i), o.ObjectId, id)
                        Next
                    ElseIf TypeOf v Is Dictionary(Of String, ObjectId) Then
                        Dim d As Dictionary(Of String, ObjectId) = CType(v, Dictionary(Of String, ObjectId))
                        For Each k As String In d.Keys.ToList()
                            d(k) = Translate(d(k), o.ObjectId, id)
                        Next
                    End If
                Next
                If TypeOf c Is Entity Then CloneLinetype(CType(c, Entity).mLinetype)
                If TypeOf c Is LayerTableRecord Then CloneLinetype(CType(c, LayerTableRecord).mLinetype)
                If Not into.IsNull Then
                    Dim target As DBObject = into.Obj()
                    Dst.Touch(target)
                    c.mDb = Dst : c.mHandle = target.mHandle : c.mOwner = target.mOwner
                    target.RestoreState(c)
                End If
                Return id
            End Function

            ''' <summary>The target's id for a source id: owned objects are copied, used records cloned by name.</summary>
            Private Function Translate(v As ObjectId, srcOwner As ObjectId, newOwner As ObjectId) As ObjectId
                If v.IsNull OrElse v.Db IsNot Src Then Return v
                If Mapping.Map.ContainsKey(v) Then Return Mapping.Map(v)
                Dim r As DBObject = v.Obj()
                If r Is Nothing Then Return v
                If r.OwnerId = srcOwner Then Return Copy(r, newOwner)
                If TypeOf r Is SymbolTableRecord Then Return CloneRecord(CType(r, SymbolTableRecord))
                Return v
            End Function

            ''' <summary>Linetypes are used by name: the source's record of that name goes along.</summary>
            Private Sub CloneLinetype(name As String)
                Dim lid As ObjectId = CType(Src.mLinetypeTable.Obj(), SymbolTable).Lookup(name)
                If Not lid.IsNull AndAlso Not Mapping.Map.ContainsKey(lid) Then CloneRecord(CType(lid.Obj(), SymbolTableRecord))
            End Sub
        End Class

    End Class

End Namespace
