Imports System.Windows.Forms

''' <summary>The dialog of "Rotate symbols": a grid of the source blocks and the state of their copies.</summary>
Public Class F_SymbRotToLayout
    Inherits Form

    Friend WithEvents DataGridView1 As New DataGridView With {.Dock = DockStyle.Fill}

    Public Sub New()
        Controls.Add(DataGridView1)
    End Sub

End Class
