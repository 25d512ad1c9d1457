Imports System.ComponentModel
Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput
Imports Teigha.Runtime
Imports TORTERIO.TORTERIOTools

''' <summary>
''' The start of the script items in place of the palette: the CBOX command lists them, lets the
''' user pick one and set its properties, and runs it on the active drawing.
''' </summary>
Public Class CBoxStart

    <CommandMethod("CBOX")>
    Public Shared Sub CBox()
        Dim doc As Document = Application.DocumentManager.MdiActiveDocument
        Dim ed As Editor = doc.Editor
        ' Collects one instance of each concrete subclass of CBoxBase in its own assembly, which
        ' needs a parameterless constructor; that same instance receives the settings and later
        ' runs, and the list is sorted by group and then display name.
        Dim items As List(Of CBoxBase) = GetType(CBoxBase).Assembly.GetTypes().
            Where(Function(t) t.IsSubclassOf(GetType(CBoxBase)) AndAlso Not t.IsAbstract).
            Select(Function(t) CType(Activator.CreateInstance(t), CBoxBase)).Where(Function(i) i.AcScriptItemEnabled).
            OrderBy(Function(i) i.AcScriptItemGroupName).ThenBy(Function(i) i.AcScriptItemName_DISPLAY).ToList()
        ' The list is numbered from 1, so entry n is items(n - 1); {0,3} right-aligns the number,
        ' for example 7 as "  7".
        For n As Integer = 1 To items.Count
            ed.WriteMessage(String.Format("{0,3}  {1}: {2}", n, items(n - 1).AcScriptItemGroupName, items(n - 1).AcScriptItemName_DISPLAY) & vbLf)
        Next
        Dim answer As PromptResult = ed.GetString(New PromptStringOptions("Script item (number or name): ") With {.AllowSpaces = True})
        If answer.Status <> PromptStatus.OK Then Return
        Dim pick As String = answer.StringResult, number As Integer
        ' An in-range number wins; anything else, for example "0" or "9" with five items, is
        ' looked up by display or internal name ignoring case, and the first match is taken.
        Dim item As CBoxBase = If(Integer.TryParse(pick, number) AndAlso number >= 1 AndAlso number <= items.Count, items(number - 1),
            items.FirstOrDefault(Function(i) String.Equals(i.AcScriptItemName_DISPLAY, pick, StringComparison.OrdinalIgnoreCase) OrElse
                                             String.Equals(i.AcScriptItemName, pick, StringComparison.OrdinalIgnoreCase)))
        If item Is Nothing Then
            ed.WriteMessage("No script item """ & pick & """." & vbLf)
            Return
        End If

        ' The listing shows only browsable, writable properties, but the lookup below only needs
        ' them writable.
        Dim props As PropertyDescriptorCollection = TypeDescriptor.GetProperties(item)
        For Each p As PropertyDescriptor In props
            If p.IsBrowsable AndAlso Not p.IsReadOnly Then
                ed.WriteMessage("  " & p.DisplayName & " (" & p.Name & ") = " & p.Converter.ConvertToInvariantString(p.GetValue(item)) & vbLf)
            End If
        Next
        ' The message id is taken before any setting is applied and is passed to MessagesShow
        ' after the run.
        Dim lastId As Long = TORTERIOMessaging.MessagesLastID(TORTERIOMessaging.MsgTypes.All)
        Do
            Dim setting As PromptResult = ed.GetString(New PromptStringOptions("Setting (name=value, empty line runs): ") With {.AllowSpaces = True})
            ' Cancelling here leaves without running the item.
            If setting.Status <> PromptStatus.OK Then Return
            If setting.StringResult = "" Then Exit Do
            ' A limit of two parts keeps any later "=" in the value: "Filter=a=b" gives name
            ' "Filter" and value "a=b"; a line without "=" is reported as an unknown setting.
            Dim parts() As String = setting.StringResult.Split(New Char() {"="c}, 2)
            Dim name As String = parts(0).Trim()
            Dim prop As PropertyDescriptor = props.Cast(Of PropertyDescriptor)().FirstOrDefault(
                Function(p) Not p.IsReadOnly AndAlso (String.Equals(p.DisplayName, name, StringComparison.OrdinalIgnoreCase) OrElse
                                                      String.Equals(p.Name, name, StringComparison.OrdinalIgnoreCase)))
            If prop Is Nothing OrElse parts.Length < 2 Then
                ed.WriteMessage("No setting """ & name & """." & vbLf)
                Continue Do
            End If
            Try
                ' Invariant conversion means decimals are written with a point, as in "Scale=1.5".
                prop.SetValue(item, prop.Converter.ConvertFromInvariantString(parts(1).Trim()))
            Catch ex As System.Exception
                ' Setters called through a descriptor may raise a wrapping exception, so the inner
                ' message is shown when there is one.
                ed.WriteMessage("Cannot set " & prop.Name & ": " & If(ex.InnerException, ex).Message & vbLf)
            End Try
        Loop

        ' The item gets the assembly's path before executeFunction, as its base class requires.
        item.initAssembly(GetType(CBoxBase).Assembly.Location)
        Dim result As Boolean = item.executeFunction(doc)
        TORTERIOMessaging.MessagesShow(lastId, TORTERIOMessaging.MsgTypes.All, Nothing, False, False, False)
        ed.WriteMessage(item.AcScriptItemName_DISPLAY & ": " & If(result, "done", "failed") & "." & vbLf)
    End Sub

End Class
