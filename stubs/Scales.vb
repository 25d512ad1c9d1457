' Stand-in for the CAD program's annotation scales (namespace Teigha.DatabaseServices): the
' drawing's scale list, kept in the drawing file, for the plug-in to run outside the CAD program.
Namespace Teigha.DatabaseServices

    Public Class ObjectContextManager
        Private ReadOnly mDb As Database

        Friend Sub New(db As Database)
            mDb = db
        End Sub

        ''' <summary>"ACDB_ANNOTATIONSCALES" gives the drawing's scales; other names give Nothing.</summary>
        Public Function GetContextCollection(collectionName As String) As ObjectContextCollection
            If collectionName <> "ACDB_ANNOTATIONSCALES" Then Return Nothing
            Return New ObjectContextCollection(mDb)
        End Function
    End Class

    ''' <summary>The drawing's annotation scales; For Each runs over the live list, so removing while enumerating throws.</summary>
    Public Class ObjectContextCollection
        Implements IEnumerable(Of ObjectContext)
        Private ReadOnly mDb As Database

        Friend Sub New(db As Database)
            mDb = db
        End Sub

        Public Function HasContext(name As String) As Boolean
            Return mDb.Header.Scales.Any(Function(s) s.Name = name)
        End Function

        Public Sub AddContext(context As ObjectContext)
            If HasContext(context.Name) Then Throw New ArgumentException("eDuplicateKey: " & context.Name)
            mDb.Header.Scales.Add(CType(context, AnnotationScale))
        End Sub

        Public Sub RemoveContext(name As String)
            mDb.Header.Scales.RemoveAll(Function(s) s.Name = name)
        End Sub

        Public Function GetEnumerator() As IEnumerator(Of ObjectContext) Implements IEnumerable(Of ObjectContext).GetEnumerator
            Return mDb.Header.Scales.Cast(Of ObjectContext).GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public MustInherit Class ObjectContext
        Friend mName As String = ""

        Public ReadOnly Property Name As String
            Get
                Return mName
            End Get
        End Property
    End Class

    Public Class AnnotationScale
        Inherits ObjectContext
        Friend mPaperUnits As Double = 1
        Friend mDrawingUnits As Double = 1

        Public Shadows Property Name As String
            Get
                Return mName
            End Get
            Set(value As String)
                mName = value
            End Set
        End Property

        Public Property PaperUnits As Double
            Get
                Return mPaperUnits
            End Get
            Set(value As Double)
                mPaperUnits = value
            End Set
        End Property

        Public Property DrawingUnits As Double
            Get
                Return mDrawingUnits
            End Get
            Set(value As Double)
                mDrawingUnits = value
            End Set
        End Property
    End Class

End Namespace
