' Stand-in for the CAD program's application and document objects (namespaces
' Bricscad.ApplicationServices and its Core), for the plug-in to run outside the CAD program.
' The command line reads from CommandInput and writes to CommandOutput (see host/CadHost.vb).
Imports Bricscad.EditorInput
Imports Teigha.DatabaseServices

Namespace Bricscad.ApplicationServices.Core

    Public Class Application
        Private Shared ReadOnly mDocuments As New DocumentCollection()

        Public Shared ReadOnly Property DocumentManager As DocumentCollection
            Get
                Return mDocuments
            End Get
        End Property

        ''' <summary>Where the editor's prompts read their answers (the host's standard input).</summary>
        Public Shared Property CommandInput As IO.TextReader = Console.In
        ''' <summary>Where the command line writes (the host's standard output).</summary>
        Public Shared Property CommandOutput As IO.TextWriter = Console.Out
        ''' <summary>Whether each answer read is written back to the command line, as typed.</summary>
        Public Shared Property EchoInput As Boolean
    End Class

End Namespace

Namespace Bricscad.ApplicationServices

    Public NotInheritable Class Application
        Inherits Core.Application
    End Class

    Public Class DocumentCollection
        Public Property MdiActiveDocument As Document

        ''' <summary>Opens the drawing (an empty new one when the file does not exist) and makes it the active document.</summary>
        Public Function Open(fileName As String) As Document
            fileName = DwgFile.LocalPath(fileName)
            Dim db As New Database(False, False)
            If IO.File.Exists(fileName) Then
                db.ReadDwgFile(fileName, IO.FileShare.Read, True, "")
            Else
                db.EnsureDefaults()
            End If
            Dim doc As New Document(db, IO.Path.GetFullPath(fileName))
            MdiActiveDocument = doc
            HostApplicationServices.WorkingDatabase = db
            Return doc
        End Function
    End Class

    Public Class Document
        Public ReadOnly Property Database As Database
        Public ReadOnly Property Editor As Editor
        ''' <summary>The drawing's full path.</summary>
        Public ReadOnly Property Name As String

        Friend Sub New(db As Database, name As String)
            Database = db
            Me.Name = name
            Editor = New Editor(Me)
        End Sub

        Public ReadOnly Property TransactionManager As TransactionManager
            Get
                Return Database.TransactionManager
            End Get
        End Property

        Public Function LockDocument() As DocumentLock
            Return New DocumentLock()
        End Function
    End Class

    Public Class DocumentLock
        Implements IDisposable
        Public Sub Dispose() Implements IDisposable.Dispose
        End Sub
    End Class

End Namespace
