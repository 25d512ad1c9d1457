' Stand-in for the CAD program's layer manager (namespace Teigha.LayerManager): the drawing's tree
' of layer filters and its layer groups, kept in the drawing file (see DwgFile.vb).
Imports Teigha.DatabaseServices

Namespace Teigha.LayerManager

    ''' <summary>The drawing's layer filters under one root.</summary>
    Public Class LayerFilterTree
        Public ReadOnly Property Root As LayerFilter

        Friend Sub New(root As LayerFilter)
            Me.Root = root
        End Sub
    End Class

    Public Class LayerFilterCollection
        Inherits List(Of LayerFilter)
    End Class

    ''' <summary>A named filter and the filters nested in it.</summary>
    Public Class LayerFilter
        Public Property Name As String = ""
        Public ReadOnly Property NestedFilters As New LayerFilterCollection

        ''' <summary>A copy with its nested filters copied too.</summary>
        Friend Overridable Function Copy() As LayerFilter
            Dim c As LayerFilter = CType(MemberwiseClone(), LayerFilter)
            c._NestedFilters = New LayerFilterCollection
            c._NestedFilters.AddRange(NestedFilters.Select(Function(f) f.Copy()))
            Return c
        End Function
    End Class

    ''' <summary>A filter that holds the layers listed in it.</summary>
    Public Class LayerGroup
        Inherits LayerFilter
        Public ReadOnly Property LayerIds As New ObjectIdCollection

        Friend Overrides Function Copy() As LayerFilter
            Dim c As LayerGroup = CType(MyBase.Copy(), LayerGroup)
            c._LayerIds = New ObjectIdCollection(LayerIds.ToArray())
            Return c
        End Function
    End Class

End Namespace

Namespace Teigha.DatabaseServices

    Partial Public Class Database
        ''' <summary>A copy of the drawing's tree; changes count once the tree is set back.</summary>
        Public Property LayerFilters As LayerManager.LayerFilterTree
            Get
                Return New LayerManager.LayerFilterTree(Header.LayerFilters.Copy())
            End Get
            Set(value As LayerManager.LayerFilterTree)
                Header.LayerFilters = value.Root.Copy()
            End Set
        End Property
    End Class

End Namespace
