' Stand-in for the CAD program's drawing database (namespace Teigha.DatabaseServices): objects with
' ids and hex handles, transactions that roll back unless committed, and the drawing file, which
' the stand-in keeps as plain XML text (see DwgFile.vb).
Imports System.Reflection
Imports Teigha.Geometry
Imports Teigha.Runtime

Namespace Teigha.DatabaseServices

    Public Enum OpenMode
        ForRead = 0
        ForWrite = 1
        ForNotify = 2
    End Enum

    Public Enum DwgVersion
        AC1032 = 33
        Current = 33
        Newest = 33
    End Enum

    ''' <summary>
    ''' These codes match the real enum. The real one also has other units, such as Miles as 3 and
    ''' Kilometers as 7, which this stub lacks.
    ''' </summary>
    Public Enum UnitsValue
        Undefined = 0
        Inches = 1
        Feet = 2
        Millimeters = 4
        Centimeters = 5
        Meters = 6
    End Enum

    Public Enum MeasurementValue
        English = 0
        Metric = 1
    End Enum

    Public Structure Handle
        Public ReadOnly Property Value As Long
        Public Sub New(value As Long)
            Me.Value = value
        End Sub
        ''' <summary>Upper-case hex, as the drawing file writes it.</summary>
        Public Overrides Function ToString() As String
            Return Value.ToString("X")
        End Function
        Public Shared Operator =(a As Handle, b As Handle) As Boolean
            Return a.Value = b.Value
        End Operator
        Public Shared Operator <>(a As Handle, b As Handle) As Boolean
            Return a.Value <> b.Value
        End Operator
    End Structure

    ''' <summary>Names an object of a database by its handle; the default value is the null id.</summary>
    Public Structure ObjectId
        Friend ReadOnly Db As Database
        Friend ReadOnly H As Long

        Friend Sub New(db As Database, h As Long)
            Me.Db = db : Me.H = h
        End Sub

        Public Shared ReadOnly Property Null As ObjectId
            Get
                Return New ObjectId()
            End Get
        End Property

        Public ReadOnly Property IsNull As Boolean
            Get
                Return Db Is Nothing
            End Get
        End Property

        Public ReadOnly Property IsValid As Boolean
            Get
                Return Db IsNot Nothing AndAlso Db.Find(H) IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property IsErased As Boolean
            Get
                Dim o As DBObject = Obj()
                Return o IsNot Nothing AndAlso o.IsErased
            End Get
        End Property

        Public ReadOnly Property Handle As Handle
            Get
                Return New Handle(H)
            End Get
        End Property

        Public ReadOnly Property Database As Database
            Get
                Return Db
            End Get
        End Property

        Public ReadOnly Property ObjectClass As RXClass
            Get
                Dim o As DBObject = Obj()
                Return If(o Is Nothing, Nothing, o.ObjectClass)
            End Get
        End Property

        ''' <summary>The live object, without a transaction.</summary>
        Friend Function Obj() As DBObject
            Return If(Db Is Nothing, Nothing, Db.Find(H))
        End Function

        Public Shared Operator =(a As ObjectId, b As ObjectId) As Boolean
            Return a.Db Is b.Db AndAlso a.H = b.H
        End Operator
        Public Shared Operator <>(a As ObjectId, b As ObjectId) As Boolean
            Return Not a = b
        End Operator
        Public Overrides Function Equals(obj As Object) As Boolean
            Return TypeOf obj Is ObjectId AndAlso CType(obj, ObjectId) = Me
        End Function
        Public Overrides Function GetHashCode() As Integer
            Return H.GetHashCode()
        End Function
        Public Overrides Function ToString() As String
            Return "(" & H.ToString() & ")"
        End Function
    End Structure

    Partial Public Class ObjectIdCollection
        Inherits List(Of ObjectId)
        Implements IDisposable
        Public Sub New()
        End Sub
        Public Sub New(ids As ObjectId())
            MyBase.New(ids)
        End Sub
        Public Shadows Function Add(id As ObjectId) As Integer
            MyBase.Add(id)
            Return Count - 1
        End Function
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    Partial Public Class DBObjectCollection
        Inherits List(Of DBObject)
        Implements IDisposable
        Public Shadows Function Add(o As DBObject) As Integer
            MyBase.Add(o)
            Return Count - 1
        End Function
        ''' <summary>Membership by reference.</summary>
        Public Shadows Function Contains(o As DBObject) As Boolean
            Return Exists(Function(x) x Is o)
        End Function
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

    ''' <summary>
    ''' Base of every database object. The object's state lives in its fields; a transaction keeps
    ''' a copy of them (values, structures, immutable objects and lists of those; lists are copied)
    ''' and writes them back when it is not committed. Owned objects are named by ObjectId.
    ''' </summary>
    Partial Public MustInherit Class DBObject
        Implements IDisposable

        Friend mDb As Database
        Friend mHandle As Long
        Friend mOwner As ObjectId
        Friend mErased As Boolean
        Friend mExtDict As ObjectId
        ' Open state, not part of the object's state that a transaction keeps.
        Friend mWrite As Boolean
        Friend mDisposed As Boolean

        Public ReadOnly Property ObjectId As ObjectId
            Get
                Return If(mDb Is Nothing, ObjectId.Null, New ObjectId(mDb, mHandle))
            End Get
        End Property

        Public ReadOnly Property Id As ObjectId
            Get
                Return ObjectId
            End Get
        End Property

        Public ReadOnly Property Handle As Handle
            Get
                Return New Handle(mHandle)
            End Get
        End Property

        Public ReadOnly Property Database As Database
            Get
                Return mDb
            End Get
        End Property

        Public ReadOnly Property OwnerId As ObjectId
            Get
                Return mOwner
            End Get
        End Property

        Public ReadOnly Property IsErased As Boolean
            Get
                Return mErased
            End Get
        End Property

        Public ReadOnly Property IsWriteEnabled As Boolean
            Get
                Return mWrite OrElse mDb Is Nothing
            End Get
        End Property

        Public ReadOnly Property IsDisposed As Boolean
            Get
                Return mDisposed
            End Get
        End Property

        Public ReadOnly Property ExtensionDictionary As ObjectId
            Get
                Return mExtDict
            End Get
        End Property

        ''' <summary>The class name ("AcDbLine") and entity type ("LINE").</summary>
        Public ReadOnly Property ObjectClass As RXClass
            Get
                Return RXClass.GetClass(Me.GetType())
            End Get
        End Property

        Public Sub [Erase]()
            [Erase](True)
        End Sub

        ''' <summary>
        ''' The real class throws eNotOpenForWrite when the object is not open for write. This stub
        ''' erases it anyway, first letting the open transaction keep its state so an abort can undo
        ''' the change.
        ''' </summary>
        Public Overridable Sub [Erase](erasing As Boolean)
            If mDb IsNot Nothing Then mDb.Touch(Me)
            mErased = erasing
        End Sub

        Public Sub UpgradeOpen()
            If Not IsWriteEnabled Then
                Database.CheckLayerLock(Me)
                mWrite = True
            End If
        End Sub

        ''' <summary>A copy outside the database, of the same class.</summary>
        Public Overridable Function Clone() As Object
            Dim c As DBObject = CopyState()
            c.mDb = Nothing : c.mHandle = 0 : c.mOwner = ObjectId.Null
            c.mErased = False : c.mExtDict = ObjectId.Null : c.mDisposed = False
            Return c
        End Function

        ''' <summary>Releases an object outside the database; a database object stays as it is.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            If mDb Is Nothing Then mDisposed = True
        End Sub

        ''' <summary>Reads or writes the object's own properties in the drawing file.</summary>
        Friend Overridable Sub Persist(io As DwgIO)
            io.Id("ExtensionDictionary", mExtDict)
        End Sub

        ''' <summary>The objects this one owns, nested under it in the drawing file.</summary>
        Friend Overridable Function OwnedIds() As IEnumerable(Of ObjectId)
            Return If(mExtDict.IsNull, New ObjectId() {}, {mExtDict})
        End Function

        ''' <summary>Takes an owned object that the drawing file nests under this one.</summary>
        Friend Overridable Sub AttachChild(child As DBObject, el As Xml.Linq.XElement)
        End Sub

        ''' <summary>Adds to an owned object's element what this owner needs to take it back (a key, say).</summary>
        Friend Overridable Sub DescribeChild(child As DBObject, el As Xml.Linq.XElement)
        End Sub

        Private Shared ReadOnly FieldCache As New Dictionary(Of Type, FieldInfo())

        Friend Shared Function StateFields(t As Type) As FieldInfo()
            SyncLock FieldCache
                Dim f As FieldInfo() = Nothing
                If Not FieldCache.TryGetValue(t, f) Then
                    Dim l As New List(Of FieldInfo)
                    Dim cur As Type = t
                    While cur IsNot Nothing AndAlso cur IsNot GetType(Object)
                        l.AddRange(cur.GetFields(BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic Or BindingFlags.DeclaredOnly).Where(Function(x) x.Name <> "mWrite" AndAlso x.Name <> "mDisposed"))
                        cur = cur.BaseType
                    End While
                    f = l.ToArray()
                    FieldCache(t) = f
                End If
                Return f
            End SyncLock
        End Function

        ''' <summary>A copy of the object with its lists copied too.</summary>
        Friend Function CopyState() As DBObject
            Dim c As DBObject = CType(MemberwiseClone(), DBObject)
            For Each f As FieldInfo In StateFields(Me.GetType())
                Dim v As Object = f.GetValue(c)
                If v Is Nothing Then Continue For
                Dim vt As Type = v.GetType()
                If TypeOf v Is Array Then
                    f.SetValue(c, CType(v, Array).Clone())
                ElseIf vt.IsGenericType AndAlso (vt.GetGenericTypeDefinition() Is GetType(List(Of )) OrElse vt.GetGenericTypeDefinition() Is GetType(Dictionary(Of ,))) Then
                    f.SetValue(c, Activator.CreateInstance(vt, v))
                End If
            Next
            Return c
        End Function

        ''' <summary>Writes a copy's state back into this object.</summary>
        Friend Sub RestoreState(copy As DBObject)
            For Each f As FieldInfo In StateFields(Me.GetType())
                f.SetValue(Me, f.GetValue(copy))
            Next
        End Sub

        Public Overrides Function ToString() As String
            Return Me.GetType().Name & " " & Handle.ToString()
        End Function
    End Class

    Partial Public Class TransactionManager
        Friend ReadOnly Db As Database
        Friend ReadOnly Stack As New List(Of Transaction)

        Friend Sub New(db As Database)
            Me.Db = db
        End Sub

        Public Function StartTransaction() As Transaction
            Dim t As New Transaction(Me, Db.Header.Copy())
            Stack.Add(t)
            Return t
        End Function

        Public ReadOnly Property TopTransaction As Transaction
            Get
                Return If(Stack.Count = 0, Nothing, Stack(Stack.Count - 1))
            End Get
        End Property
    End Class

    ''' <summary>Records the state of every object it opens; disposed without Commit, it puts it back.</summary>
    Partial Public Class Transaction
        Implements IDisposable

        Private ReadOnly mMgr As TransactionManager
        Private ReadOnly mHeader As DbHeader
        Friend ReadOnly Saved As New Dictionary(Of DBObject, DBObject)
        Friend ReadOnly Added As New List(Of DBObject)
        Private mDone As Boolean

        Friend Sub New(mgr As TransactionManager, header As DbHeader)
            mMgr = mgr : mHeader = header
        End Sub

        Public ReadOnly Property IsDisposed As Boolean
            Get
                Return mDone
            End Get
        End Property

        Public ReadOnly Property TransactionManager As TransactionManager
            Get
                Return mMgr
            End Get
        End Property

        Friend Sub Record(o As DBObject)
            If Not Saved.ContainsKey(o) Then Saved(o) = o.CopyState()
        End Sub

        Public Function GetObject(id As ObjectId, mode As OpenMode) As DBObject
            Return GetObject(id, mode, False, False)
        End Function

        Public Function GetObject(id As ObjectId, mode As OpenMode, openErased As Boolean) As DBObject
            Return GetObject(id, mode, openErased, False)
        End Function

        Public Function GetObject(id As ObjectId, mode As OpenMode, openErased As Boolean, forceOpenOnLockedLayer As Boolean) As DBObject
            If mDone Then Throw New InvalidOperationException("eNoActiveTransactions")
            Dim o As DBObject = id.Obj()
            If o Is Nothing Then Throw New InvalidOperationException(If(id.IsNull, "eNullObjectId", "eUnknownHandle"))
            If o.IsErased AndAlso Not openErased Then Throw New InvalidOperationException("eWasErased")
            If mode = OpenMode.ForWrite AndAlso Not o.mWrite Then
                If Not forceOpenOnLockedLayer Then Database.CheckLayerLock(o)
                o.mWrite = True
            End If
            Record(o)
            Return o
        End Function

        Public Sub AddNewlyCreatedDBObject(o As DBObject, add As Boolean)
            If add Then o.mWrite = True
        End Sub

        Public Sub Commit()
            If mDone Then Throw New InvalidOperationException("eNoActiveTransactions")
            Finish()
            Dim outer As Transaction = mMgr.TopTransaction
            If outer IsNot Nothing Then
                For Each kv In Saved
                    If Not outer.Saved.ContainsKey(kv.Key) Then outer.Saved(kv.Key) = kv.Value
                Next
                outer.Added.AddRange(Added)
            Else
                For Each o As DBObject In Saved.Keys.Concat(Added)
                    o.mWrite = False
                Next
            End If
        End Sub

        Public Sub Abort()
            If mDone Then Return
            Finish()
            For Each kv In Saved
                kv.Key.RestoreState(kv.Value)
                kv.Key.mWrite = False
            Next
            For Each o As DBObject In Added
                If o.mDb IsNot Nothing Then o.mDb.Remove(o)
            Next
            mMgr.Db.Header = mHeader
        End Sub

        Private Sub Finish()
            mDone = True
            mMgr.Stack.Remove(Me)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Abort()
        End Sub
    End Class

    ''' <summary>The database's own settings; a transaction keeps a copy.</summary>
    Friend Class DbHeader
        Friend Insunits As UnitsValue = UnitsValue.Millimeters
        Friend Ltscale As Double = 1
        Friend Measurement As MeasurementValue = MeasurementValue.Metric
        Friend Clayer As ObjectId
        Friend Scales As New List(Of AnnotationScale)
        Friend LayerFilters As New LayerManager.LayerFilter With {.Name = "All"}

        Friend Function Copy() As DbHeader
            Dim c As DbHeader = CType(MemberwiseClone(), DbHeader)
            c.Scales = New List(Of AnnotationScale)(Scales)
            Return c
        End Function
    End Class

    Partial Public Class Database
        Implements IDisposable

        Private ReadOnly mObjects As New Dictionary(Of Long, DBObject)
        Private mNextHandle As Long = 1
        Friend Header As New DbHeader
        Friend mBlockTable, mLayerTable, mLinetypeTable, mDimStyleTable, mTextStyleTable As ObjectId
        Public ReadOnly Property TransactionManager As TransactionManager
        Public ReadOnly Property ObjectContextManager As ObjectContextManager
        Public Property Filename As String = ""
        Private mDisposed As Boolean

        ''' <summary>buildDefaultDrawing: a new drawing with its tables; else empty until ReadDwgFile.</summary>
        Public Sub New(buildDefaultDrawing As Boolean, noDocument As Boolean)
            TransactionManager = New TransactionManager(Me)
            ObjectContextManager = New ObjectContextManager(Me)
            If buildDefaultDrawing Then EnsureDefaults()
        End Sub

        Public ReadOnly Property BlockTableId As ObjectId
            Get
                Return mBlockTable
            End Get
        End Property
        Public ReadOnly Property LayerTableId As ObjectId
            Get
                Return mLayerTable
            End Get
        End Property
        Public ReadOnly Property LinetypeTableId As ObjectId
            Get
                Return mLinetypeTable
            End Get
        End Property
        Public ReadOnly Property DimStyleTableId As ObjectId
            Get
                Return mDimStyleTable
            End Get
        End Property
        Public ReadOnly Property TextStyleTableId As ObjectId
            Get
                Return mTextStyleTable
            End Get
        End Property

        ''' <summary>The current space: model space (the stand-in has no layout tabs).</summary>
        Public ReadOnly Property CurrentSpaceId As ObjectId
            Get
                Return CType(mBlockTable.Obj(), BlockTable)(BlockTableRecord.ModelSpace)
            End Get
        End Property

        Public Property Clayer As ObjectId
            Get
                Return Header.Clayer
            End Get
            Set(value As ObjectId)
                Header.Clayer = value
            End Set
        End Property

        Public Property Insunits As UnitsValue
            Get
                Return Header.Insunits
            End Get
            Set(value As UnitsValue)
                Header.Insunits = value
            End Set
        End Property

        Public Property Ltscale As Double
            Get
                Return Header.Ltscale
            End Get
            Set(value As Double)
                Header.Ltscale = value
            End Set
        End Property

        Public Property Measurement As MeasurementValue
            Get
                Return Header.Measurement
            End Get
            Set(value As MeasurementValue)
                Header.Measurement = value
            End Set
        End Property

        ''' <summary>The id of the object with this handle; with createIfNotFound False an unknown handle throws.</summary>
        Public Function GetObjectId(createIfNotFound As Boolean, objHandle As Handle, identifier As Integer) As ObjectId
            If Find(objHandle.Value) Is Nothing AndAlso Not createIfNotFound Then Throw New InvalidOperationException("eUnknownHandle")
            Return New ObjectId(Me, objHandle.Value)
        End Function

        Friend Function Find(h As Long) As DBObject
            Dim o As DBObject = Nothing
            SyncLock mObjects
                mObjects.TryGetValue(h, o)
            End SyncLock
            Return o
        End Function

        ''' <summary>Makes the object resident, owned by owner; handle 0 takes the next free one.</summary>
        Friend Function AddObject(o As DBObject, owner As ObjectId, Optional handle As Long = 0) As ObjectId
            If o.mDb IsNot Nothing Then Throw New InvalidOperationException("eAlreadyInDb")
            SyncLock mObjects
                If handle = 0 Then handle = mNextHandle
                mNextHandle = Math.Max(mNextHandle, handle + 1)
                mObjects(handle) = o
            End SyncLock
            o.mDb = Me : o.mHandle = handle : o.mOwner = owner
            Dim t As Transaction = TransactionManager.TopTransaction
            If t IsNot Nothing Then
                t.Added.Add(o)
                o.mWrite = True
            End If
            Return o.ObjectId
        End Function

        ''' <summary>Handles up to this one are left for objects that bring their own.</summary>
        Friend Sub ReserveHandles(upTo As Long)
            SyncLock mObjects
                mNextHandle = Math.Max(mNextHandle, upTo + 1)
            End SyncLock
        End Sub

        Friend Sub Remove(o As DBObject)
            SyncLock mObjects
                mObjects.Remove(o.mHandle)
            End SyncLock
            o.mDb = Nothing
        End Sub

        ''' <summary>Lets the open transaction keep the object's state before a change that did not open it.</summary>
        Friend Sub Touch(o As DBObject)
            Dim t As Transaction = TransactionManager.TopTransaction
            If t IsNot Nothing Then t.Record(o)
        End Sub

        Friend Function AllObjects() As List(Of DBObject)
            SyncLock mObjects
                Return mObjects.Values.ToList()
            End SyncLock
        End Function

        Friend Shared Sub CheckLayerLock(o As DBObject)
            Dim e As Entity = TryCast(o, Entity)
            If e Is Nothing Then Return
            Dim l As LayerTableRecord = TryCast(e.LayerId.Obj(), LayerTableRecord)
            If l IsNot Nothing AndAlso l.IsLocked Then Throw New InvalidOperationException("eOnLockedLayer")
        End Sub

        ''' <summary>The tables, model and paper space, layer "0", the standard styles and scale 1:1.</summary>
        Friend Sub EnsureDefaults()
            If mBlockTable.IsNull Then mBlockTable = AddObject(New BlockTable(), ObjectId.Null)
            If mLayerTable.IsNull Then mLayerTable = AddObject(New LayerTable(), ObjectId.Null)
            If mLinetypeTable.IsNull Then mLinetypeTable = AddObject(New LinetypeTable(), ObjectId.Null)
            If mDimStyleTable.IsNull Then mDimStyleTable = AddObject(New DimStyleTable(), ObjectId.Null)
            If mTextStyleTable.IsNull Then mTextStyleTable = AddObject(New TextStyleTable(), ObjectId.Null)
            Dim bt As BlockTable = CType(mBlockTable.Obj(), BlockTable)
            For Each n As String In {BlockTableRecord.ModelSpace, BlockTableRecord.PaperSpace}
                If Not bt.Has(n) Then bt.Add(New BlockTableRecord With {.Name = n})
            Next
            Dim lt As LayerTable = CType(mLayerTable.Obj(), LayerTable)
            If Not lt.Has("0") Then lt.Add(New LayerTableRecord With {.Name = "0"})
            Dim ltt As LinetypeTable = CType(mLinetypeTable.Obj(), LinetypeTable)
            For Each n As String In {"ByBlock", "ByLayer", "Continuous"}
                If Not ltt.Has(n) Then ltt.Add(New LinetypeTableRecord With {.Name = n})
            Next
            Dim dst As DimStyleTable = CType(mDimStyleTable.Obj(), DimStyleTable)
            If Not dst.Has("Standard") Then dst.Add(New DimStyleTableRecord With {.Name = "Standard"})
            Dim tst As TextStyleTable = CType(mTextStyleTable.Obj(), TextStyleTable)
            If Not tst.Has("Standard") Then tst.Add(New TextStyleTableRecord With {.Name = "Standard"})
            If Not Clayer.IsValid Then Clayer = lt("0")
            If Header.Scales.Count = 0 Then Header.Scales.Add(New AnnotationScale With {.Name = "1:1", .PaperUnits = 1, .DrawingUnits = 1})
        End Sub

        ''' <summary>Loads a drawing file into this (empty) database.</summary>
        Public Sub ReadDwgFile(fileName As String, share As IO.FileShare, allowCPConversion As Boolean, password As String)
            fileName = DwgFile.LocalPath(fileName)
            DwgFile.Read(Me, fileName)
            Me.Filename = fileName
        End Sub

        ''' <summary>
        ''' This stub ignores the version and always writes the same file format, whereas the real
        ''' SaveAs writes the drawing in the version asked for.
        ''' </summary>
        Public Sub SaveAs(fileName As String, version As DwgVersion)
            fileName = DwgFile.LocalPath(fileName)
            DwgFile.Write(Me, fileName)
            Me.Filename = fileName
        End Sub

        Public ReadOnly Property IsDisposed As Boolean
            Get
                Return mDisposed
            End Get
        End Property

        ''' <summary>
        ''' In this stub, Dispose only sets IsDisposed. The objects stay in the database and can
        ''' still be found and opened, whereas disposing a real database frees it.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            mDisposed = True
        End Sub
    End Class

End Namespace
