' Stand-in for the CAD program's command line:  mono CadHost.exe <drawing.dwg> <plug-in.dll>
' Opens the drawing (an empty one when the file does not exist), loads the plug-in and registers
' its <CommandMethod> commands, then reads one command name per line (case does not matter).
' QSAVE writes the drawing back to its file; QUIT or the end of input ends the program.
Imports System.Reflection
Imports Bricscad.ApplicationServices
Imports Teigha.DatabaseServices
Imports Teigha.Runtime
Imports App = Bricscad.ApplicationServices.Core.Application

Public Module CadHost

    Public Function Main(args As String()) As Integer
        If args.Length < 2 Then
            Console.Error.WriteLine("usage: mono CadHost.exe <drawing.dwg> <plug-in.dll>")
            Return 2
        End If
        App.EchoInput = Console.IsInputRedirected
        Return Run(args(0), args(1))
    End Function

    ''' <summary>The command line on the drawing, with the plug-in's commands; reads App.CommandInput.</summary>
    Public Function Run(drawing As String, plugin As String) As Integer
        Dim doc As Document = Application.DocumentManager.Open(drawing)
        Dim commands As Dictionary(Of String, Action) = Register(Assembly.LoadFrom(plugin))
        Dim out As IO.TextWriter = App.CommandOutput
        Do
            out.Write("Command: ")
            out.Flush()
            Dim line As String = App.CommandInput.ReadLine()
            If line Is Nothing Then out.WriteLine() : Exit Do
            If App.EchoInput Then out.WriteLine(line)
            Dim name As String = line.Trim().ToUpperInvariant()
            If name = "" Then Continue Do
            If name = "QUIT" Then Exit Do
            If name = "QSAVE" Then
                doc.Database.SaveAs(doc.Name, DwgVersion.Current)
                out.WriteLine("Saved " & doc.Name)
            ElseIf commands.ContainsKey(name) Then
                Try
                    commands(name)()
                Catch ex As TargetInvocationException
                    out.WriteLine("Error: " & ex.InnerException.Message)
                End Try
            Else
                out.WriteLine("Unknown command """ & line.Trim() & """.")
            End If
        Loop
        out.Flush()
        Return 0
    End Function

    ''' <summary>Each command method by its global name; an instance method runs on one instance of its class.</summary>
    Private Function Register(plugin As Assembly) As Dictionary(Of String, Action)
        Dim commands As New Dictionary(Of String, Action)
        Dim types As Type()
        Try
            types = plugin.GetTypes()
        Catch ex As ReflectionTypeLoadException
            types = ex.Types.Where(Function(t) t IsNot Nothing).ToArray()
        End Try
        For Each t As Type In types
            Dim instance As Object = Nothing
            For Each m As MethodInfo In t.GetMethods(BindingFlags.Public Or BindingFlags.Instance Or BindingFlags.Static)
                For Each cmd As CommandMethodAttribute In m.GetCustomAttributes(GetType(CommandMethodAttribute), False)
                    Dim method As MethodInfo = m, owner As Type = t
                    commands(cmd.GlobalName.ToUpperInvariant()) =
                        Sub()
                            If Not method.IsStatic AndAlso instance Is Nothing Then instance = Activator.CreateInstance(owner)
                            method.Invoke(If(method.IsStatic, Nothing, instance), Nothing)
                        End Sub
                Next
            Next
        Next
        Return commands
    End Function

End Module
