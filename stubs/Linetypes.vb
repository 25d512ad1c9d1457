' Stand-in for the CAD program's linetype files (namespace Teigha.DatabaseServices): LoadLineTypeFile
' reads a linetype from a .lin file in the stand-in's support folder (Support/ in the program's folder)
' into the drawing's linetype table.
Namespace Teigha.DatabaseServices

    Partial Public Class Database

        ''' <summary>Adds the linetype that the file defines (a line "*NAME,description"); a missing file or name, or a name the drawing has, throws.</summary>
        Public Sub LoadLineTypeFile(ltName As String, filename As String)
            Dim path As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Support", filename)
            If Not IO.File.Exists(path) Then Throw New IO.FileNotFoundException("eFileNotFound: " & filename, path)
            Dim name As String = IO.File.ReadLines(path).Where(Function(l) l.StartsWith("*")).Select(Function(l) l.Substring(1).Split(","c)(0).Trim()).
                FirstOrDefault(Function(n) String.Equals(n, ltName, StringComparison.OrdinalIgnoreCase))
            If name Is Nothing Then Throw New ArgumentException("eUndefinedLineType: " & ltName)
            CType(mLinetypeTable.Obj(), LinetypeTable).Add(New LinetypeTableRecord With {.Name = name})
        End Sub

    End Class

End Namespace
