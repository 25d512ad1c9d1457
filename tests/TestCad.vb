Imports Bricscad.ApplicationServices
Imports Teigha.DatabaseServices
Imports TORTERIO.TORTERIOTools
Imports App = Bricscad.ApplicationServices.Core.Application

' The stand-in's application state is shared: tests run one after the other.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>Drawings, the command line and the message list, for the tests.</summary>
Public Module TestCad

    Public Function NewPath(extension As String) As String
        Return IO.Path.Combine(IO.Path.GetTempPath(), "cbox-" & Guid.NewGuid().ToString("N") & extension)
    End Function

    ''' <summary>Writes the drawing text to a new file and opens it as the active document.</summary>
    Public Function OpenDrawing(xml As String) As Document
        Dim path As String = NewPath(".dwg")
        IO.File.WriteAllText(path, xml)
        Return Application.DocumentManager.Open(path)
    End Function

    ''' <summary>Runs the command line on the drawing file with the typed lines; returns what it printed.</summary>
    Public Function RunCommandLine(drawing As String, ParamArray lines As String()) As String
        Dim out As New IO.StringWriter()
        App.CommandInput = New IO.StringReader(String.Join(vbLf, lines) & vbLf)
        App.CommandOutput = out
        App.EchoInput = True
        Try
            CadHost.Run(drawing, GetType(TORTERIO.CBox.CBox_BASE.CBoxBase).Assembly.Location)
        Finally
            App.CommandInput = Console.In : App.CommandOutput = Console.Out : App.EchoInput = False
        End Try
        Return out.ToString()
    End Function

    ''' <summary>Runs the action with the lines as the answers to its prompts.</summary>
    Public Sub Answering(action As Action, ParamArray lines As String())
        App.CommandInput = New IO.StringReader(String.Join(vbLf, lines) & vbLf)
        Try
            action()
        Finally
            App.CommandInput = Console.In
        End Try
    End Sub

    ''' <summary>Runs the action and returns the messages it added, as the command line shows them.</summary>
    Public Function MessagesOf(action As Action) As String
        Dim lastId As Long = TORTERIOMessaging.MessagesLastID(TORTERIOMessaging.MsgTypes.All)
        action()
        Dim out As New IO.StringWriter()
        App.CommandOutput = out
        Try
            TORTERIOMessaging.MessagesShow(lastId, TORTERIOMessaging.MsgTypes.All, Nothing, False, False, False)
        Finally
            App.CommandOutput = Console.Out
        End Try
        Return out.ToString()
    End Function

    ''' <summary>Reads the drawing file into a side database, as the command line saved it.</summary>
    Public Function ReadDrawing(path As String) As Database
        Dim db As New Database(False, True)
        db.ReadDwgFile(path, IO.FileShare.Read, True, "")
        Return db
    End Function

    ''' <summary>Opens the object for reading in a transaction of its own, for a look at it.</summary>
    Public Function Look(Of T As DBObject)(id As ObjectId) As T
        Using tr As Transaction = id.Database.TransactionManager.StartTransaction()
            Return CType(tr.GetObject(id, OpenMode.ForRead), T)
        End Using
    End Function

    ''' <summary>The entities of model space.</summary>
    Public Function ModelSpace(db As Database) As List(Of Entity)
        Using tr As Transaction = db.TransactionManager.StartTransaction()
            Dim bt As BlockTable = CType(tr.GetObject(db.BlockTableId, OpenMode.ForRead), BlockTable)
            Dim ms As BlockTableRecord = CType(tr.GetObject(bt(BlockTableRecord.ModelSpace), OpenMode.ForRead), BlockTableRecord)
            Return ms.Cast(Of ObjectId)().Select(Function(id) CType(tr.GetObject(id, OpenMode.ForRead), Entity)).ToList()
        End Using
    End Function

End Module
