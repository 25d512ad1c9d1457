' Stand-in for the CAD program's dynamic blocks (namespace Teigha.DatabaseServices), for the plug-in
' to run outside the CAD program. A dynamic block definition lists its properties in the drawing
' file as DynamicProperties="NAME=default;NAME=value1,value2,..." (several values: the allowed
' ones, the first is the default); its anonymous variants (*U...) name it in DynamicBlock="NAME".
' A reference keeps the values set on it as DynamicValues="NAME=value;...". Values that read as
' numbers are Doubles. Changing a value makes no new variant: the reference keeps its block.
Imports System.Globalization

Namespace Teigha.DatabaseServices

    Partial Public Class BlockTableRecord
        Friend mDynamicProperties As String = ""
        Friend mDynamicBlock As String = ""

        Public ReadOnly Property IsDynamicBlock As Boolean
            Get
                Return mDynamicProperties <> ""
            End Get
        End Property

        ''' <summary>The dynamic block's properties: name and the values it lists.</summary>
        Friend Function DynamicDefinitions() As List(Of KeyValuePair(Of String, String()))
            Return BlockReference.ParsePairs(mDynamicProperties).Select(Function(p) New KeyValuePair(Of String, String())(p.Key, p.Value.Split(","c).Select(Function(v) v.Trim()).ToArray())).ToList()
        End Function

        ''' <summary>The dynamic block whose variant this anonymous record is; Nothing for none.</summary>
        Friend Function DynamicParent() As BlockTableRecord
            If mDynamicBlock = "" OrElse Database Is Nothing Then Return Nothing
            Dim bt As BlockTable = CType(Database.BlockTableId.Obj(), BlockTable)
            Return CType(bt.Lookup(mDynamicBlock).Obj(), BlockTableRecord)
        End Function

        ''' <summary>The anonymous variants of this dynamic block.</summary>
        Public Function GetAnonymousBlockIds() As ObjectIdCollection
            Dim ids As New ObjectIdCollection
            For Each id As ObjectId In CType(Database.BlockTableId.Obj(), BlockTable)
                If CType(id.Obj(), BlockTableRecord).DynamicParent() Is Me Then ids.Add(id)
            Next
            Return ids
        End Function

        ''' <summary>
        ''' The references of this block, wherever they lie; unless directOnly, also the references of
        ''' the blocks that hold one of them, at any depth.
        ''' </summary>
        Public Function GetBlockReferenceIds(directOnly As Boolean, forceValidity As Boolean) As ObjectIdCollection
            Dim ids As New ObjectIdCollection
            Dim blocks As New List(Of ObjectId) From {ObjectId}
            Dim refs As List(Of BlockReference) = Database.AllObjects().OfType(Of BlockReference)().Where(Function(r) Not r.IsErased).ToList()
            Dim i As Integer = 0
            While i < blocks.Count AndAlso (i = 0 OrElse Not directOnly)
                For Each br As BlockReference In refs
                    If br.mBlock <> blocks(i) Then Continue For
                    ids.Add(br.ObjectId)
                    If Not blocks.Contains(br.OwnerId) Then blocks.Add(br.OwnerId)
                Next
                i += 1
            End While
            Return ids
        End Function

        Friend Sub PersistDynamic(io As DwgIO)
            io.Value("DynamicProperties", mDynamicProperties)
            io.Value("DynamicBlock", mDynamicBlock)
        End Sub
    End Class

    Partial Public Class BlockReference
        Friend mDynamicValues As New Dictionary(Of String, Object)

        ''' <summary>The definition that lists the properties: the block, or the dynamic block of its variant.</summary>
        Private Function DynamicDefinition() As BlockTableRecord
            Dim b As BlockTableRecord = TryCast(mBlock.Obj(), BlockTableRecord)
            If b IsNot Nothing AndAlso Not b.IsDynamicBlock Then b = b.DynamicParent()
            Return If(b IsNot Nothing AndAlso b.IsDynamicBlock, b, Nothing)
        End Function

        Public ReadOnly Property IsDynamicBlock As Boolean
            Get
                Return DynamicDefinition() IsNot Nothing
            End Get
        End Property

        Public ReadOnly Property DynamicBlockReferencePropertyCollection As DynamicBlockReferencePropertyCollection
            Get
                Dim c As New DynamicBlockReferencePropertyCollection
                Dim def As BlockTableRecord = DynamicDefinition()
                If def IsNot Nothing Then
                    For Each p In def.DynamicDefinitions()
                        c.Add(New DynamicBlockReferenceProperty(Me, p.Key, p.Value))
                    Next
                End If
                Return c
            End Get
        End Property

        ''' <summary>The parts of "NAME=value;...": names trimmed, values as written ("" for a part without "=").</summary>
        Friend Shared Function ParsePairs(s As String) As List(Of KeyValuePair(Of String, String))
            Return s.Split({";"c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(p) p.Split({"="c}, 2)).
                Select(Function(p) New KeyValuePair(Of String, String)(p(0).Trim(), If(p.Length > 1, p(1), ""))).ToList()
        End Function

        Friend Shared Function FromText(s As String) As Object
            Dim d As Double
            If Double.TryParse(s, NumberStyles.Float, CultureInfo.InvariantCulture, d) Then Return d
            Return s
        End Function

        Friend Sub PersistDynamic(io As DwgIO)
            Dim s As String = String.Join(";", mDynamicValues.Select(Function(kv) kv.Key & "=" & Convert.ToString(kv.Value, CultureInfo.InvariantCulture)))
            io.Value("DynamicValues", s)
            If io.Reading Then
                mDynamicValues.Clear()
                For Each kv In ParsePairs(s)
                    mDynamicValues(kv.Key) = FromText(kv.Value.Trim())
                Next
            End If
        End Sub
    End Class

    Public Class DynamicBlockReferencePropertyCollection
        Inherits List(Of DynamicBlockReferenceProperty)
    End Class

    ''' <summary>One property of a dynamic block reference; its value is kept on the reference.</summary>
    Public Class DynamicBlockReferenceProperty
        Private ReadOnly mRef As BlockReference
        Private ReadOnly mListed As String()
        Public ReadOnly Property PropertyName As String

        Friend Sub New(ref As BlockReference, name As String, listed As String())
            mRef = ref : PropertyName = name : mListed = listed
        End Sub

        ''' <summary>The values the property takes; empty when any value goes.</summary>
        Public Function GetAllowedValues() As Object()
            If mListed.Length < 2 Then Return New Object() {}
            Return mListed.Select(Function(v) BlockReference.FromText(v)).ToArray()
        End Function

        ''' <summary>The value set on the reference, else the definition's default; a value not allowed throws.</summary>
        Public Property Value As Object
            Get
                Dim v As Object = Nothing
                If mRef.mDynamicValues.TryGetValue(PropertyName, v) Then Return v
                Return BlockReference.FromText(mListed(0))
            End Get
            Set(value As Object)
                Dim allowed As Object() = GetAllowedValues()
                If allowed.Length > 0 AndAlso Not allowed.Any(Function(a) a.Equals(value)) Then Throw New ArgumentException("eInvalidInput: " & Convert.ToString(value))
                If mRef.Database IsNot Nothing Then mRef.Database.Touch(mRef)
                mRef.mDynamicValues(PropertyName) = value
            End Set
        End Property
    End Class

End Namespace
