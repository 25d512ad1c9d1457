Imports Bricscad.ApplicationServices

''' <summary>
''' The grid that Grid creation made, kept in memory for the other grid tools of the session
''' together with the document it belongs to. Nothing is saved with the drawing.
''' </summary>
Public Class cSharedData

    Private Shared pDoc As Document
    Private Shared pArr As AcScriptObjects_PrireTia_CreateGrid.myArrayPnt(,)

    ''' <summary>Keeps the grid (the array itself, not a copy) for the document.</summary>
    Public Shared Sub setArr(ByVal AcadDoc As Document, ByVal Arr As AcScriptObjects_PrireTia_CreateGrid.myArrayPnt(,))
        pDoc = AcadDoc
        pArr = Arr
    End Sub

    ''' <summary>The stored grid; its nodes are changed in place by the grid tools.</summary>
    Public Shared ReadOnly Property Arr As AcScriptObjects_PrireTia_CreateGrid.myArrayPnt(,)
        Get
            Return pArr
        End Get
    End Property

    ''' <summary>True when a grid is stored and belongs to the document.</summary>
    Public Shared Function isValid(ByVal AcadDoc As Document) As Boolean
        Return pArr IsNot Nothing AndAlso pDoc Is AcadDoc
    End Function

End Class
