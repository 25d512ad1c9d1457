' Stand-in for the CAD program's hatches (namespace Teigha.DatabaseServices): a planar hatch kept
' as closed loops of points in world coordinates, with its pattern's name and scale; the pattern
' lines themselves are not made.
Imports Teigha.Geometry

Namespace Teigha.DatabaseServices

    Public Enum HatchPatternType
        UserDefined = 0
        PreDefined = 1
        CustomDefined = 2
    End Enum

    <Flags>
    Public Enum HatchLoopTypes
        [Default] = 0
        External = 1
    End Enum

    ''' <summary>One boundary of a hatch: a closed loop of points in world coordinates.</summary>
    Public Class HatchLoop
        Friend ReadOnly Points As Point3d()
        Public ReadOnly Property LoopType As HatchLoopTypes

        Friend Sub New(points As Point3d(), loopType As HatchLoopTypes)
            Me.Points = points : Me.LoopType = loopType
        End Sub
    End Class

    Partial Public Class Hatch
        Inherits Entity
        Friend mLoops As New List(Of Point3d())
        Friend mLoopTypes As New List(Of HatchLoopTypes)
        Friend mPatternType As HatchPatternType = HatchPatternType.PreDefined
        Friend mPatternName As String = "SOLID"
        Friend mPatternScale As Double = 1

        Public Sub New()
        End Sub

        Public ReadOnly Property NumberOfLoops As Integer
            Get
                Return mLoops.Count
            End Get
        End Property

        Public Function GetLoopAt(loopIndex As Integer) As HatchLoop
            Return New HatchLoop(mLoops(loopIndex), mLoopTypes(loopIndex))
        End Function

        Public Sub AppendLoop(hatchLoop As HatchLoop)
            mLoops.Add(hatchLoop.Points) : mLoopTypes.Add(hatchLoop.LoopType)
        End Sub

        ''' <summary>Would make the pattern lines; the stand-in keeps only the loops.</summary>
        Public Sub EvaluateHatch(underEstimateNumLines As Boolean)
        End Sub

        Public Property PatternScale As Double
            Get
                Return mPatternScale
            End Get
            Set(value As Double)
                mPatternScale = value
            End Set
        End Property

        Public Sub SetHatchPattern(patType As HatchPatternType, patName As String)
            mPatternType = patType : mPatternName = patName
        End Sub

        ''' <summary>The hatched area: a loop inside an odd number of others is an island and counts against it.</summary>
        Public ReadOnly Property Area As Double
            Get
                Dim a As Double = 0
                For i As Integer = 0 To mLoops.Count - 1
                    a += If(Facets.Depth(mLoops, i) Mod 2 = 0, 1, -1) * Facets.Area(mLoops(i))
                Next
                Return a
            End Get
        End Property

        Public Overrides ReadOnly Property GeometricExtents As Extents3d
            Get
                Return Extents3d.Of3d(mLoops.SelectMany(Function(l) l))
            End Get
        End Property

        Friend Overrides Sub Persist(io As DwgIO)
            MyBase.Persist(io)
            io.EnumValue("PatternType", mPatternType, HatchPatternType.PreDefined)
            io.Value("PatternName", mPatternName, "SOLID")
            io.Value("PatternScale", mPatternScale, 1)
            io.Value("Loops", mLoops)
            Dim t As String = String.Join(",", mLoopTypes.Select(Function(x) CInt(x)))
            io.Value("LoopTypes", t)
            If io.Reading Then mLoopTypes = t.Split({","c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(x) CType(CInt(x), HatchLoopTypes)).ToList()
        End Sub
    End Class

End Namespace
