Imports Bricscad.ApplicationServices

Namespace Global.TORTERIO.TORTERIOTools

    ''' <summary>The messages shown to the user, each with a rising id; safe on worker threads.</summary>
    Public Module TORTERIOMessaging

        ''' <summary>
        ''' All is passed as a filter to MessagesLastID and MessagesShow, where it matches messages
        ''' of every type.
        ''' </summary>
        Public Enum MsgTypes
            Undefined = 0
            Debug = 1
            Standard = 2
            Warnung = 3
            Kritisch = 4
            All = 255
        End Enum

        ''' <summary>
        ''' ID comes from the list's count when the message is added. Nothing in this module removes
        ''' entries, so ids start at 1 and go up by one.
        ''' </summary>
        Private Class Message
            Friend ID As Long
            Friend Type As MsgTypes
            Friend Text As String
        End Class

        Private ReadOnly Messages As New List(Of Message)

        ''' <summary>
        ''' When an exception is given, its type name and message go on a new line after the text.
        ''' For example, "Save failed" with an IOException is stored as "Save failed", a line break,
        ''' then "IOException: " and the exception's message.
        ''' </summary>
        Public Sub MessageAdd2(ByVal Message As String, Optional ByVal Error2 As System.Exception = Nothing,
                               Optional ByVal MsgType As MsgTypes = MsgTypes.Standard, Optional ByVal ShowNow As Boolean = False,
                               Optional ByVal Sender As Object = Nothing)
            Dim text As String = Message
            If Error2 IsNot Nothing Then text &= vbNewLine & Error2.GetType().Name & ": " & Error2.Message
            ' The count is read and the entry added under one lock. Without it, two threads could
            ' both read the same count and store duplicate ids.
            SyncLock Messages
                Messages.Add(New Message With {.ID = Messages.Count + 1, .Type = MsgType, .Text = text})
            End SyncLock
        End Sub

        ''' <summary>The highest id stored so far for the type (All: any type); 0 when none.</summary>
        Public Function MessagesLastID(ByVal MsgType As MsgTypes) As Long
            SyncLock Messages
                ' DefaultIfEmpty(0) makes Max return 0 instead of throwing when nothing matches.
                ' For example, with ids 1 Standard, 2 Warnung and 3 Standard, asking for Standard
                ' gives 3 and asking for Kritisch gives 0.
                Return Messages.Where(Function(m) MsgType = MsgTypes.All OrElse m.Type = MsgType).Select(Function(m) m.ID).DefaultIfEmpty(0).Max()
            End SyncLock
        End Function

        ''' <summary>Writes the messages of the type (All: every type) added after lastID to the command line.</summary>
        Public Sub MessagesShow(ByVal lastID As Long, ByVal MsgType As MsgTypes, ByVal Owner As Object,
                                ByVal Modal As Boolean, ByVal ClearAfter As Boolean, ByVal OnlyNew As Boolean)
            Dim shown As List(Of Message)
            ' The matching entries are copied to a list inside the lock. The slow writing happens
            ' outside it, so threads adding messages meanwhile are not held up.
            SyncLock Messages
                shown = Messages.Where(Function(m) m.ID > lastID AndAlso (MsgType = MsgTypes.All OrElse m.Type = MsgType)).ToList()
            End SyncLock
            ' With no active document, each line goes to the console instead of the command line.
            Dim doc As Document = Application.DocumentManager.MdiActiveDocument
            For Each m As Message In shown
                Dim line As String = "[" & m.Type.ToString() & "] " & m.Text & vbLf
                If doc IsNot Nothing Then doc.Editor.WriteMessage(line) Else Console.Write(line)
            Next
        End Sub

    End Module

End Namespace
