' Stand-in for the CAD program's dictionaries (namespace Teigha.DatabaseServices): extension
' dictionaries of objects, Xrecords holding typed values, and result buffers. In the drawing file a
' dictionary nests its entries, each with its Key; an Xrecord keeps its values as Data0, Data1, ...
' in the form "code:text" (a point as x,y,z, a handle in hex).
Imports System.Globalization
Imports Teigha.Geometry

Namespace Teigha.DatabaseServices

    Partial Public MustInherit Class DBObject
        ''' <summary>Makes the object's extension dictionary; one that exists is kept.</summary>
        Public Sub CreateExtensionDictionary()
            If mDb Is Nothing Then Throw New InvalidOperationException("eNoDatabase")
            If mExtDict.IsValid Then Return
            mDb.Touch(Me)
            mExtDict = mDb.AddObject(New DBDictionary(), ObjectId)
        End Sub
    End Class

    ''' <summary>Named entries, each an owned object; names ignore case.</summary>
    Partial Public Class DBDictionary
        Inherits DBObject
        Friend mEntries As New Dictionary(Of String, ObjectId)

        ''' <summary>The key as stored for the name, Nothing when no live entry has it.</summary>
        Private Function Key(name As String) As String
            Return mEntries.Keys.FirstOrDefault(Function(k) String.Equals(k, name, StringComparison.OrdinalIgnoreCase) AndAlso Not mEntries(k).IsErased)
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return mEntries.Values.Where(Function(id) Not id.IsErased).Count()
            End Get
        End Property

        Public Function Contains(name As String) As Boolean
            Return Key(name) IsNot Nothing
        End Function

        Public Function GetAt(name As String) As ObjectId
            Dim k As String = Key(name)
            If k Is Nothing Then Throw New ArgumentException("eKeyNotFound: " & name)
            Return mEntries(k)
        End Function

        ''' <summary>Adds the object under the name; an entry of that name is erased and replaced.</summary>
        Public Function SetAt(name As String, newValue As DBObject) As ObjectId
            Database.Touch(Me)
            Dim k As String = Key(name)
            If k IsNot Nothing Then
                mEntries(k).Obj().Erase()
                mEntries.Remove(k)
            End If
            Dim id As ObjectId = If(newValue.ObjectId.IsNull, Database.AddObject(newValue, ObjectId), newValue.ObjectId)
            mEntries(name) = id
            Return id
        End Function

        Friend Overrides Function OwnedIds() As IEnumerable(Of ObjectId)
            Return mEntries.Values.Concat(MyBase.OwnedIds())
        End Function

        Friend Overrides Sub AttachChild(child As DBObject, el As Xml.Linq.XElement)
            Dim k As Xml.Linq.XAttribute = el.Attribute("Key")
            If k IsNot Nothing Then mEntries(k.Value) = child.ObjectId
        End Sub

        Friend Overrides Sub DescribeChild(child As DBObject, el As Xml.Linq.XElement)
            For Each kv In mEntries
                If kv.Value = child.ObjectId Then el.SetAttributeValue("Key", kv.Key)
            Next
        End Sub
    End Class

    ''' <summary>A list of typed values.</summary>
    Public Class ResultBuffer
        Implements IEnumerable(Of TypedValue)
        Private ReadOnly mValues As List(Of TypedValue)

        Public Sub New(ParamArray values As TypedValue())
            mValues = values.ToList()
        End Sub

        Public Function AsArray() As TypedValue()
            Return mValues.ToArray()
        End Function

        Public Function GetEnumerator() As IEnumerator(Of TypedValue) Implements IEnumerable(Of TypedValue).GetEnumerator
            Return mValues.GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    ''' <summary>Data kept in a dictionary: the typed values as written.</summary>
    Partial Public Class Xrecord
        Inherits DBObject
        Friend mData As TypedValue()

        Public Property Data As ResultBuffer
            Get
                Return If(mData Is Nothing, Nothing, New ResultBuffer(mData))
            End Get
            Set(value As ResultBuffer)
                mData = If(value Is Nothing, Nothing, value.AsArray())
            End Set
        End Property

        ''' <summary>The value as text, and back by its code: 5 and 1005 handles, 10-18 points, 290-299 Booleans, else text.</summary>
        Private Shared Function ToText(v As TypedValue) As String
            If v.Value Is Nothing Then Return v.TypeCode.ToString()
            Dim s As String = If(TypeOf v.Value Is Point3d, DwgIO.PtText(CType(v.Value, Point3d)), Convert.ToString(v.Value, CultureInfo.InvariantCulture))
            Return v.TypeCode & ":" & s
        End Function

        Private Shared Function FromText(s As String) As TypedValue
            Dim i As Integer = s.IndexOf(":"c)
            If i < 0 Then Return New TypedValue(CInt(s), Nothing)
            Dim code As Integer = CInt(s.Substring(0, i)), t As String = s.Substring(i + 1)
            If code = 5 OrElse code = 1005 Then Return New TypedValue(code, New Handle(Convert.ToInt64(t, 16)))
            If code >= 10 AndAlso code <= 18 Then Return New TypedValue(code, DwgIO.Pt(t))
            If code >= 290 AndAlso code <= 299 Then Return New TypedValue(code, Boolean.Parse(t))
            Return New TypedValue(code, t)
        End Function

        Friend Overrides Sub Persist(io As DwgIO)
            MyBase.Persist(io)
            If io.Reading Then
                Dim l As New List(Of TypedValue)
                While io.El.Attribute("Data" & l.Count) IsNot Nothing
                    l.Add(FromText(io.El.Attribute("Data" & l.Count).Value))
                End While
                mData = l.ToArray()
            ElseIf mData IsNot Nothing Then
                For i As Integer = 0 To mData.Length - 1
                    io.Value("Data" & i, ToText(mData(i)), Nothing)
                Next
            End If
        End Sub
    End Class

End Namespace
