' Stand-in for the CAD program's colour types (namespace Teigha.Colors), for the plug-in to run
' outside the CAD program.
Namespace Teigha.Colors

    ''' <summary>
    ''' The values match the real ColorMethod, but this stub lacks ByPen, Foreground, LayerOff and
    ''' LayerFrozen (196 to 199).
    ''' </summary>
    Public Enum ColorMethod
        ByLayer = 192
        ByBlock = 193
        ByColor = 194
        ByAci = 195
        None = 200
    End Enum

    ''' <summary>An index colour (1-255, 0 ByBlock, 256 ByLayer) or a true colour.</summary>
    Public Class Color
        Public ReadOnly Property ColorMethod As ColorMethod = ColorMethod.ByLayer
        Public ReadOnly Property ColorIndex As Short = 256
        Public ReadOnly Property Red As Byte
        Public ReadOnly Property Green As Byte
        Public ReadOnly Property Blue As Byte

        Public Sub New()
        End Sub

        Private Sub New(method As ColorMethod, index As Short, r As Byte, g As Byte, b As Byte)
            ColorMethod = method : ColorIndex = index : Red = r : Green = g : Blue = b
        End Sub

        Public Shared Function FromRgb(r As Byte, g As Byte, b As Byte) As Color
            Return New Color(ColorMethod.ByColor, -1, r, g, b)
        End Function

        Public Shared Function FromColor(c As System.Drawing.Color) As Color
            Return FromRgb(c.R, c.G, c.B)
        End Function

        Public Shared Function FromColorIndex(method As ColorMethod, index As Short) As Color
            If index = 256 Then method = ColorMethod.ByLayer
            If index = 0 Then method = ColorMethod.ByBlock
            Return New Color(method, index, 0, 0, 0)
        End Function

        ''' <summary>"7", "256" or "r,g,b": the form kept in the drawing file.</summary>
        Public Overrides Function ToString() As String
            If ColorMethod = ColorMethod.ByColor Then Return Red & "," & Green & "," & Blue
            Return ColorIndex.ToString()
        End Function

        Friend Shared Function Parse(s As String) As Color
            Dim p() As String = s.Split(","c)
            If p.Length = 3 Then Return FromRgb(CByte(p(0)), CByte(p(1)), CByte(p(2)))
            Return FromColorIndex(ColorMethod.ByAci, CShort(s))
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            Dim c As Color = TryCast(obj, Color)
            Return c IsNot Nothing AndAlso c.ToString() = ToString()
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return ToString().GetHashCode()
        End Function

        Public Shared Operator =(a As Color, b As Color) As Boolean
            Return If(a Is Nothing, b Is Nothing, a.Equals(b))
        End Operator

        Public Shared Operator <>(a As Color, b As Color) As Boolean
            Return Not a = b
        End Operator
    End Class

    Public Structure Transparency
        Public ReadOnly Property Alpha As Byte
        Public Sub New(alpha As Byte)
            Me.Alpha = alpha
        End Sub
    End Structure

End Namespace
