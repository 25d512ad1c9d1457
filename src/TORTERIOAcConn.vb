Imports Bricscad.ApplicationServices

Namespace Global.TORTERIO.TORTERIOAcadConn

    ''' <summary>The connection to the CAD program's command line.</summary>
    Public Module TORTERIOAcConn

        ''' <summary>Writes the message to the command line, with a new line before and/or after it.</summary>
        Public Sub AcSendMessage(ByVal Message As String, ByVal NewLineBefore As Boolean, ByVal NotInHistory As Boolean, ByVal NewLineAfter As Boolean)
            Dim doc As Document = Application.DocumentManager.MdiActiveDocument
            If doc Is Nothing Then Return
            doc.Editor.WriteMessage(If(NewLineBefore, vbLf, "") & Message & If(NewLineAfter, vbLf, ""))
        End Sub

    End Module

End Namespace
