' Stand-in for the CAD program's editor (namespace Bricscad.EditorInput): every prompt prints its
' message and reads one line from the command line (see host/CadHost.vb for the forms):
' text as typed, points as x,y[,z], selections as handles or ALL, entities as "handle [x,y,z]";
' "*Cancel*" or the end of input cancels.
Imports System.Globalization
Imports Bricscad.ApplicationServices
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports App = Bricscad.ApplicationServices.Core.Application

Namespace Teigha.DatabaseServices

    Public Enum DxfCode
        Invalid = -9999
        [Operator] = -4
        Start = 0
        Text = 1
        BlockName = 2
        Handle = 5
        LayerName = 8
        XCoordinate = 10
        Bool = 290
        ExtendedDataAsciiString = 1000
        ExtendedDataHandle = 1005
    End Enum

    Public Structure TypedValue
        Public ReadOnly Property TypeCode As Short
        Public ReadOnly Property Value As Object
        Public Sub New(typeCode As Integer, value As Object)
            Me.TypeCode = CShort(typeCode) : Me.Value = value
        End Sub
    End Structure

    ''' <summary>Wildcard matching of names: "*", "?", "#" (digit), "@" (letter), "[..]", "~" (not), "," (or); case does not matter.</summary>
    Friend Module WildCard
        Friend Function Matches(value As String, pattern As String) As Boolean
            For Each alt As String In pattern.Split(","c)
                Dim negate As Boolean = alt.StartsWith("~")
                If negate Then alt = alt.Substring(1)
                Dim likePattern As String = alt.ToUpperInvariant().Replace("@", "[A-Z]").Replace("[~", "[!")
                If (value.ToUpperInvariant() Like likePattern) <> negate Then Return True
            Next
            Return False
        End Function
    End Module

End Namespace

Namespace Bricscad.EditorInput

    Public Enum PromptStatus
        None = 5000
        OK = 5100
        [Error] = -5001
        Cancel = -5002
        Keyword = -5005
    End Enum

    Public Class PromptOptions
        Public Property Message As String = ""
        Public Property AllowNone As Boolean
        Public Sub New(message As String)
            Me.Message = message
        End Sub
    End Class

    Public Class PromptStringOptions
        Inherits PromptOptions
        Public Property DefaultValue As String = ""
        Public Property UseDefaultValue As Boolean
        Public Property AllowSpaces As Boolean = True
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class PromptPointOptions
        Inherits PromptOptions
        Public Property BasePoint As Point3d
        Public Property UseBasePoint As Boolean
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class PromptEntityOptions
        Inherits PromptOptions
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class PromptNestedEntityOptions
        Inherits PromptOptions
        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

    Public Class PromptSelectionOptions
        Public Property MessageForAdding As String = "Select objects: "
    End Class

    Public Class PromptResult
        Public Property Status As PromptStatus
        Public Property StringResult As String = ""
    End Class

    Public Class PromptPointResult
        Inherits PromptResult
        Public Property Value As Point3d
    End Class

    Public Class PromptEntityResult
        Inherits PromptResult
        Public Property ObjectId As ObjectId
        Public Property PickedPoint As Point3d
    End Class

    ''' <summary>
    ''' Unlike the real nested result, which also gives the containing block references and the
    ''' transform into world space, this stub class adds nothing to the entity result, so
    ''' GetNestedEntity returns only the entity, the picked point and the status.
    ''' </summary>
    Public Class PromptNestedEntityResult
        Inherits PromptEntityResult
    End Class

    Public Class PromptSelectionResult
        Inherits PromptResult
        Public Property Value As SelectionSet
    End Class

    Public Class SelectedObject
        Public ReadOnly Property ObjectId As ObjectId
        Public Sub New(id As ObjectId)
            ObjectId = id
        End Sub
    End Class

    Public Class SelectionSet
        Implements IEnumerable
        Private ReadOnly mIds As List(Of ObjectId)

        Private Sub New(ids As IEnumerable(Of ObjectId))
            mIds = ids.ToList()
        End Sub

        Public Shared Function FromObjectIds(ids As ObjectId()) As SelectionSet
            Return New SelectionSet(ids)
        End Function

        Public ReadOnly Property Count As Integer
            Get
                Return mIds.Count
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As SelectedObject
            Get
                Return New SelectedObject(mIds(index))
            End Get
        End Property

        Public Function GetObjectIds() As ObjectId()
            Return mIds.ToArray()
        End Function

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return mIds.Select(Function(id) New SelectedObject(id)).ToList().GetEnumerator()
        End Function
    End Class

    ''' <summary>Keeps entities whose type (code 0), layer (8) or block name (2) match the wildcards.</summary>
    Public Class SelectionFilter
        Private ReadOnly mValues As TypedValue()

        Public Sub New(values As TypedValue())
            mValues = values
        End Sub

        ''' <summary>
        ''' Only codes 0, 8 and 2 are tested here, as wildcards on the value's text. Any other code,
        ''' operator groups such as -4 included, is passed over and so keeps every entity, while the
        ''' real filter applies it.
        ''' </summary>
        Friend Function Matches(e As Entity) As Boolean
            For Each tv As TypedValue In mValues
                Dim pattern As String = CStr(tv.Value)
                Select Case CType(tv.TypeCode, DxfCode)
                    Case DxfCode.Start
                        If Not WildCard.Matches(e.ObjectClass.DxfName, pattern) Then Return False
                    Case DxfCode.LayerName
                        If Not WildCard.Matches(e.Layer, pattern) Then Return False
                    Case DxfCode.BlockName
                        Dim br As BlockReference = TryCast(e, BlockReference)
                        If br Is Nothing OrElse Not WildCard.Matches(br.Name, pattern) Then Return False
                End Select
            Next
            Return True
        End Function
    End Class

    Public Class Editor
        Public ReadOnly Property Document As Document

        Friend Sub New(doc As Document)
            Document = doc
        End Sub

        Public Sub WriteMessage(message As String)
            App.CommandOutput.Write(message)
            App.CommandOutput.Flush()
        End Sub

        Public Sub WriteMessage(message As String, ParamArray parameter As Object())
            WriteMessage(String.Format(message, parameter))
        End Sub

        ''' <summary>Prints the prompt and reads the answer; Nothing means cancelled.</summary>
        Private Function Ask(message As String) As String
            WriteMessage(message)
            Dim line As String = App.CommandInput.ReadLine()
            If App.EchoInput Then App.CommandOutput.WriteLine(If(line, ""))
            If line Is Nothing OrElse line.Trim().Equals("*Cancel*", StringComparison.OrdinalIgnoreCase) Then Return Nothing
            Return line.Trim()
        End Function

        Private Shared Function ParsePoint(s As String, ByRef p As Point3d) As Boolean
            Dim n() As String = s.Split(","c)
            Dim v(2) As Double
            If n.Length < 2 OrElse n.Length > 3 Then Return False
            For i As Integer = 0 To n.Length - 1
                If Not Double.TryParse(n(i).Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, v(i)) Then Return False
            Next
            p = New Point3d(v(0), v(1), v(2))
            Return True
        End Function

        Public Function GetString(message As String) As PromptResult
            Return GetString(New PromptStringOptions(message))
        End Function

        ''' <summary>The text typed; an empty line takes the default.</summary>
        Public Function GetString(options As PromptStringOptions) As PromptResult
            ' options.AllowSpaces is not read, so the whole trimmed line is the answer, spaces
            ' included. The real prompt with AllowSpaces False ends the input at the first space.
            Dim s As String = Ask(options.Message)
            If s Is Nothing Then Return New PromptResult With {.Status = PromptStatus.Cancel}
            If s = "" AndAlso options.UseDefaultValue Then s = options.DefaultValue
            Return New PromptResult With {.Status = PromptStatus.OK, .StringResult = s}
        End Function

        Public Function GetPoint(message As String) As PromptPointResult
            Return GetPoint(New PromptPointOptions(message))
        End Function

        ''' <summary>A point typed as x,y or x,y,z; an empty line gives the status None.</summary>
        Public Function GetPoint(options As PromptPointOptions) As PromptPointResult
            Dim s As String = Ask(options.Message)
            If s Is Nothing Then Return New PromptPointResult With {.Status = PromptStatus.Cancel}
            If s = "" Then Return New PromptPointResult With {.Status = PromptStatus.None}
            Dim p As Point3d
            If Not ParsePoint(s, p) Then Return New PromptPointResult With {.Status = PromptStatus.Error, .StringResult = s}
            Return New PromptPointResult With {.Status = PromptStatus.OK, .Value = p}
        End Function

        ''' <summary>"handle" or "handle x,y,z": the entity and the picked point (its position when none is given).</summary>
        Private Function Pick(message As String, result As PromptEntityResult) As PromptEntityResult
            Dim s As String = Ask(message)
            If s Is Nothing Then result.Status = PromptStatus.Cancel : Return result
            If s = "" Then result.Status = PromptStatus.None : Return result
            Dim parts() As String = s.Split(New Char() {" "c}, 2, StringSplitOptions.RemoveEmptyEntries)
            Dim id As ObjectId = FindHandle(parts(0))
            Dim p As Point3d
            If id.IsNull OrElse (parts.Length > 1 AndAlso Not ParsePoint(parts(1), p)) Then result.Status = PromptStatus.Error : Return result
            result.Status = PromptStatus.OK
            result.ObjectId = id
            result.PickedPoint = p
            Return result
        End Function

        Private Function FindHandle(text As String) As ObjectId
            Dim h As Long
            If Not Long.TryParse(text, NumberStyles.HexNumber, CultureInfo.InvariantCulture, h) Then Return ObjectId.Null
            Dim id As ObjectId = Document.Database.GetObjectId(True, New Handle(h), 0)
            Return If(id.IsValid AndAlso Not id.IsErased AndAlso TypeOf id.Obj() Is Entity, id, ObjectId.Null)
        End Function

        Public Function GetEntity(message As String) As PromptEntityResult
            Return GetEntity(New PromptEntityOptions(message))
        End Function

        Public Function GetEntity(options As PromptEntityOptions) As PromptEntityResult
            Return Pick(options.Message, New PromptEntityResult())
        End Function

        ''' <summary>Any entity by handle, also one inside a block definition.</summary>
        Public Function GetNestedEntity(options As PromptNestedEntityOptions) As PromptNestedEntityResult
            Return CType(Pick(options.Message, New PromptNestedEntityResult()), PromptNestedEntityResult)
        End Function

        ''' <summary>The entities in model and paper space.</summary>
        Private Function Selectable() As IEnumerable(Of Entity)
            Return Document.Database.AllObjects().OfType(Of Entity)().Where(
                Function(e) Not e.IsErased AndAlso TypeOf e.OwnerId.Obj() Is BlockTableRecord AndAlso CType(e.OwnerId.Obj(), BlockTableRecord).IsLayout).OrderBy(Function(e) e.mHandle)
        End Function

        Private Shared Function Result(ids As IEnumerable(Of ObjectId)) As PromptSelectionResult
            Dim l As List(Of ObjectId) = ids.Distinct().ToList()
            If l.Count = 0 Then Return New PromptSelectionResult With {.Status = PromptStatus.Error}
            Return New PromptSelectionResult With {.Status = PromptStatus.OK, .Value = SelectionSet.FromObjectIds(l.ToArray())}
        End Function

        Public Function SelectAll() As PromptSelectionResult
            Return SelectAll(Nothing)
        End Function

        Public Function SelectAll(filter As SelectionFilter) As PromptSelectionResult
            Return Result(Selectable().Where(Function(e) filter Is Nothing OrElse filter.Matches(e)).Select(Function(e) e.ObjectId))
        End Function

        Public Function GetSelection() As PromptSelectionResult
            Return GetSelection(New PromptSelectionOptions(), Nothing)
        End Function

        Public Function GetSelection(filter As SelectionFilter) As PromptSelectionResult
            Return GetSelection(New PromptSelectionOptions(), filter)
        End Function

        Public Function GetSelection(options As PromptSelectionOptions) As PromptSelectionResult
            Return GetSelection(options, Nothing)
        End Function

        ''' <summary>Handles separated by commas or spaces, or ALL; the filter keeps what matches.</summary>
        Public Function GetSelection(options As PromptSelectionOptions, filter As SelectionFilter) As PromptSelectionResult
            Dim s As String = Ask(options.MessageForAdding)
            If s Is Nothing Then Return New PromptSelectionResult With {.Status = PromptStatus.Cancel}
            Dim picked As IEnumerable(Of Entity)
            If s.Equals("ALL", StringComparison.OrdinalIgnoreCase) Then
                picked = Selectable()
            Else
                picked = s.Split({","c, " "c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(h) FindHandle(h)).
                    Where(Function(id) Not id.IsNull).Select(Function(id) CType(id.Obj(), Entity))
            End If
            Return Result(picked.Where(Function(e) filter Is Nothing OrElse filter.Matches(e)).Select(Function(e) e.ObjectId))
        End Function
    End Class

End Namespace
