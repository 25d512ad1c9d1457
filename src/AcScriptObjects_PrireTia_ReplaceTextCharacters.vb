' Replaces characters or substrings in single-line text, multiline text and block attribute
' values, using a pair list the user enters in a property grid. The host calls executeFunction,
' which hands off to replaceTextChar. That method locks the document, opens one transaction and
' parses CharacterList through getReplaceList into a dictionary. It then edits each selected text,
' MText and attribute reference and commits once at the end. All edits share that transaction, so
' an exception before the commit discards every change made so far; messages go out in German or
' English depending on LanguageCodeShort.
Imports Teigha.Runtime
Imports Bricscad.ApplicationServices
Imports Bricscad.PlottingServices
Imports Bricscad.GraphicsInterface
Imports Bricscad.EditorInput
Imports Bricscad.Windows

Imports Teigha.Geometry
Imports Teigha.DatabaseServices
Imports Teigha.GraLib
Imports Teigha.Colors
Imports Teigha.Interop

Imports BricsCAD_ = Bricscad.ApplicationServices.Core.Application
Imports System.ComponentModel
Imports System.Drawing.Design
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcTools
Imports TORTERIO.TORTERIOTools
Imports CBox_BASE

''' <summary>
''' The Overrides members below fill in the metadata and entry points that CBoxBase declares for a
''' script item.
''' </summary>
<Serializable()> Public Class AcScriptObjects_PrireTia_ReplaceTextCharacters
    Inherits CBox_BASE.CBoxBase

    Const tDebug As Boolean = False

#Region "Public Overrides Fields, die allgemein verwendung finden"
    ''' <summary>
    ''' Each text member picks German when LanguageCodeShort starts with "DE" in any letter case, so
    ''' "de-CH" and "De" both give German; any other code, including an empty one, gives English.
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemName As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
                Return "Text Zeichen Ersetzen"
            Else
                Return "Replace Text Characters"
            End If
        End Get
    End Property

    ''' <summary>
    ''' Puts the group name and a line break in front of the same short title that AcScriptItemName
    ''' returns.
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemDescription As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
                Return AcScriptItemGroupName & ": " & vbCrLf _
                        & "Text Zeichen Ersetzen"
            Else
                Return AcScriptItemGroupName & ": " & vbCrLf _
                        & "Replace Text Characters"
            End If
        End Get
    End Property
    ''' <summary>
    ''' The group name comes from a table indexed by the integer language code, not by the short
    ''' code string the other members test.
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemGroupName As String
        Get
            Return CBoxToolsCAD.CBoxConstants.CBoxGroupName_CADDIV(CBoxBase.LanguageCodeAsInt)
        End Get
    End Property

    ''' <summary>
    ''' The item is always offered; no condition can disable it.
    ''' </summary>
    Public Overrides ReadOnly Property AcScriptItemEnabled As Boolean
        Get
            Return True 'Enabled
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemName_DISPLAY As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
                Return "Text Zeichen Ersetzen"
            Else
                Return "Replace Text Characters"
            End If
        End Get
    End Property


    ''' <summary>
    ''' The long description is the one place that says which object kinds are affected: texts,
    ''' MTexts and attributes.
    ''' </summary>
    Public Overrides Function AcScriptItemDescriptionsLong() As String
        Dim retValue As String = ""
        If LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
            retValue = "Ersetzt Zeichen in Texten, MTexten und Attributen"
        Else
            retValue = "Replaces characters in texts, mtexts and attributes"
        End If

        Return retValue
    End Function
    Public Overrides ReadOnly Property ModuleLimitedToCompanies As String
        Get
            Return "TORTERIO_*"
        End Get
    End Property
    Public Overrides ReadOnly Property DateFunctionIntroduction As String
        Get
            Return "2022-03-08"
        End Get
    End Property
    Public Overrides ReadOnly Property DateFunctionLastUpdate As String
        Get
            Return "2022-03-08"
        End Get
    End Property

    ''' <summary>
    ''' The registration name also appears in the "module not activated" message built in
    ''' executeFunction.
    ''' </summary>
    Public Overrides ReadOnly Property TORTERIORegAppName As String = "CBox_Advanced"
    Public Overrides ReadOnly Property TORTERIORegAppID As String = "5930"

    ''' <summary>
    ''' Diese Function wird beim StartUp aufgerufen. Bitte NICHT oeffentlich machen.
    ''' </summary>
    ''' <param name="Path">Laufzeitumgebung, wird von der Box uebergeben</param>
    ''' <returns>True wenn erfolgreich</returns>
    ''' <remarks></remarks>
    Overrides Function initAssembly(ByVal Path As String) As Boolean
        ' No setup is needed for this item, so initialisation always reports success.
        Dim retValue As Boolean = False
        Try
            retValue = True
        Catch ex As Exception

        End Try
        Return retValue
    End Function

    ''' <summary>
    ''' Entry point the host calls; the result is whatever replaceTextChar reports, or False if an
    ''' exception escapes it.
    ''' </summary>
    Public Overrides Function executeFunction(AcadDoc As Document) As Boolean
        Dim retValue As Boolean = True

        If retValue = True Then
            '** ausloesen der Aktion
            Dim Trans As Transaction = Nothing
            Dim DocumentLock As Bricscad.ApplicationServices.DocumentLock = Nothing
            Try

                ' replaceTextChar handles its own locking, transaction and errors. Only exceptions
                ' raised before its Try block reaches them, such as a Nothing document when it
                ' reads doc.Database, arrive at the Catch below.
                retValue = replaceTextChar(AcadDoc)

            Catch ex As Exception
                If LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
                    TORTERIOMessaging.MessageAdd2("Fehler bei Rastererstellung.", ex, TORTERIOMessaging.MsgTypes.Kritisch, False, Nothing)
                Else
                    TORTERIOMessaging.MessageAdd2("Error during grid creation.", ex, TORTERIOMessaging.MsgTypes.Kritisch, False, Nothing)
                End If
                retValue = False
            Finally
                If Not Trans Is Nothing Then
                    Trans.Dispose()
                    Trans = Nothing
                End If
                If Not DocumentLock Is Nothing Then DocumentLock.Dispose()
            End Try
        Else
            '** nix machen
            If LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
                TORTERIOMessaging.MessageAdd2("Modul nicht aktiviert (" & TORTERIORegAppName & "/" & System.Reflection.Assembly.GetExecutingAssembly().GetName().Name & ").", Nothing, TORTERIOMessaging.MsgTypes.Kritisch, False, Nothing)
            Else
                TORTERIOMessaging.MessageAdd2("Module not activated (" & TORTERIORegAppName & "/" & System.Reflection.Assembly.GetExecutingAssembly().GetName().Name & ").", Nothing, TORTERIOMessaging.MsgTypes.Kritisch, False, Nothing)
            End If
            retValue = False
        End If

        Return retValue
    End Function

    ''' <summary>
    ''' Returns False only when an exception was caught inside its Try block. An empty character
    ''' list, or one with no valid pairs, still returns True but changes nothing.
    ''' </summary>
    Public Function replaceTextChar(ByRef AcadDoc As Bricscad.ApplicationServices.Document) As Boolean
        Dim doc As Document = AcadDoc
        Dim db As Database = doc.Database
        Dim ed As Editor = doc.Editor
        Dim docLock As DocumentLock = Nothing
        Dim transMain As Transaction = Nothing
        Dim AllOK As Boolean = True

        If AllOK = True Then
            '** ausloesen der Aktion
            Try
                ' The lock is taken before the transaction starts. The Finally block releases them
                ' in reverse order, transaction first and then lock.
                docLock = AcadDoc.LockDocument
                transMain = AcadDoc.Database.TransactionManager.StartTransaction


                Dim oBlockTableRecord As BlockTableRecord

                ' *** Open model space
                oBlockTableRecord = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getModelSpace(transMain, db, OpenMode.ForWrite)

                ' With a blank list the transaction is never committed, so disposing it in Finally
                ' leaves the drawing untouched.
                If String.IsNullOrWhiteSpace(pCharacterList) = False Then

                    Dim replaceList As Dictionary(Of String, String) = getReplaceList(pCharacterList)

                    ' The commit sits inside this check, so if every item was rejected as invalid
                    ' or duplicate, nothing is written even though the objects were opened for
                    ' write.
                    If replaceList.Count > 0 Then

                        ' ******************************************** START Text & Mtext

                        Dim ss As SelectionSet = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet_ByObjectType(ed, "*TEXT", "*", False, False, "")
                        ' The conversion opens each selected object for write in transMain. The
                        ' If(...) below turns a Nothing collection into an empty one, so an empty
                        ' selection simply skips the loop.
                        Dim objectSet As DBObjectCollection = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.SelectionSet_to_DBObjectCollection(ss, transMain, OpenMode.ForWrite)

                        Dim old As New List(Of String)
                        For Each normalDBObject As DBObject In If(objectSet, New DBObjectCollection)
                            Dim tStr As String = ""
                            ' This is an exact type comparison, so a type derived from DBText or
                            ' MText does not match either branch and ends in the unknown-object
                            ' message instead.
                            If normalDBObject.GetType Is GetType(Teigha.DatabaseServices.DBText) Then
                                Dim tObject As DBText = CType(normalDBObject, DBText)
                                tStr = tObject.TextString
                                old.Add(tStr)
                                tObject.TextString = replaceCharacters(tStr, replaceList)
                            ElseIf normalDBObject.GetType Is GetType(Teigha.DatabaseServices.MText) Then
                                Dim tObject As MText = CType(normalDBObject, MText)
                                ' MText.Contents is the raw string, including any inline
                                ' formatting codes, so a key can also match inside those codes. If
                                ' one pair fails, only that pair is skipped and the others are
                                ' still applied, unlike replaceCharacters, which returns the whole
                                ' string unchanged.
                                old.Add(tObject.Contents)
                                For Each repl As KeyValuePair(Of String, String) In replaceList

                                    Try
                                        tObject.Contents = tObject.Contents.Replace(repl.Key, repl.Value)
                                    Catch ex2 As Exception
                                        If LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
                                            TORTERIOMessaging.MessageAdd2("Fehler beim ersetzen von '" & repl.Key & "' in '" & tObject.Text & "'", Nothing, TORTERIOMessaging.MsgTypes.Warnung, False, Nothing)
                                        Else
                                            TORTERIOMessaging.MessageAdd2("Could not replace '" & repl.Key & "' in '" & tObject.Text & "'", Nothing, TORTERIOMessaging.MsgTypes.Warnung, False, Nothing)
                                        End If
                                    End Try


                                Next
                            Else
                                ' Objects of other types are reported as critical but left
                                ' unchanged, and the loop moves on to the next object.
                                If LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
                                    TORTERIOMessaging.MessageAdd2("Unbekanntes Text Objekt '" & normalDBObject.GetType.ToString & "'", Nothing, TORTERIOMessaging.MsgTypes.Kritisch, False, Nothing)
                                Else
                                    TORTERIOMessaging.MessageAdd2("Unknown text object '" & normalDBObject.GetType.ToString & "'", Nothing, TORTERIOMessaging.MsgTypes.Kritisch, False, Nothing)
                                End If

                            End If

                        Next


                        ' *******************************************  END Text & MTExt
                        ' *******************************************  START Block Attribute

                        Dim ss_BL As SelectionSet = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.getSelectionSet_ByObjectType(ed, "INSERT", "*", False, False, "")
                        Dim objectSet_BL As DBObjectCollection = TORTERIO.TORTERIOAcadConn.TORTERIOAcTools.SelectionSet_to_DBObjectCollection(ss_BL, transMain, OpenMode.ForWrite)

                        For Each normalDBObject_BL As BlockReference In If(objectSet_BL, New DBObjectCollection)
                            ' Erased or invalid references are skipped, so no attribute is opened
                            ' through them.
                            If normalDBObject_BL.ObjectId.IsValid = True AndAlso normalDBObject_BL.ObjectId.IsErased = False Then

                                Dim tColl As Teigha.DatabaseServices.AttributeCollection = normalDBObject_BL.AttributeCollection
                                For Each blcAttribId_Org As ObjectId In tColl
                                    ' Attribute values are separate objects that the reference
                                    ' lists by id. Each one is opened for write in the same
                                    ' transaction, so its edit is committed or discarded together
                                    ' with the text edits.
                                    Dim tBlcAttr As AttributeReference = CType(transMain.GetObject(blcAttribId_Org, OpenMode.ForWrite), AttributeReference)
                                    old.Add(tBlcAttr.TextString)
                                    tBlcAttr.TextString = replaceCharacters(tBlcAttr.TextString, replaceList)
                                Next
                            End If


                        Next

                        ' *******************************************  END Block Attribute

                        transMain.Commit()
                    End If


                Else


                End If


            Catch ex As Exception
                If LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
                    TORTERIOMessaging.MessageAdd2("Funktion fehlgeschlagen", ex, TORTERIOMessaging.MsgTypes.Kritisch, False, Nothing)
                Else
                    TORTERIOMessaging.MessageAdd2("Error running function", ex, TORTERIOMessaging.MsgTypes.Kritisch, False, Nothing)
                End If
                AllOK = False
            Finally
                ' Disposing a transaction that was never committed aborts it; this is what rolls
                ' back all edits after an exception or when no valid pairs were found.
                If Not transMain Is Nothing Then
                    transMain.Dispose()
                    transMain = Nothing
                End If
                If Not docLock Is Nothing Then
                    docLock.Dispose()
                    docLock = Nothing
                End If
            End Try

        End If


        ' AllOK turns False only in the Catch above; skipped items and rejected pairs only produce
        ' warnings.
        Return AllOK

    End Function

    ''' <summary>
    ''' Turns "old|new; old|new" into a dictionary keyed by the old text. Bad or duplicate items are
    ''' reported as warnings and skipped, so the result may hold fewer pairs than the input has
    ''' items, or none.
    ''' </summary>
    Private Function getReplaceList(List As String) As Dictionary(Of String, String)
        Dim retValue As New Dictionary(Of String, String)

        ' Each item's leading spaces are dropped, so in "a|b; c|d" the second key is "c". A
        ' trailing ";" yields an empty item, which is reported as invalid syntax.
        Dim currList As String() = Split(List, ";")
        For Each tItem As String In currList
            ' An item without "|" is rejected here, for example "ab" or the empty item left after
            ' a trailing ";".
            If tItem.Length > 0 AndAlso tItem.Contains("|") = True Then
                ' Only the first two pieces are used, so "a|b|c" maps "a" to "b". Trailing spaces
                ' are kept on both sides: "a |b " maps "a " to "b ".
                Dim currPair As String() = Split(tItem.TrimStart, "|")

                ' An old or new part that is empty or only whitespace is rejected. This means a
                ' pair can never delete characters or turn them into spaces.
                If String.IsNullOrWhiteSpace(currPair(0)) = False AndAlso String.IsNullOrWhiteSpace(currPair(1)) = False Then
                    ' The first pair for a key wins; for "x|1; x|2" the key "x" maps to "1" and
                    ' the second item only raises a warning.
                    If retValue.ContainsKey(currPair(0)) = False Then
                        retValue.Add(currPair(0), currPair(1))
                    Else
                        If LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
                            TORTERIOMessaging.MessageAdd2("Doppelter Eintrag für '" & currPair(0) & "'", Nothing, TORTERIOMessaging.MsgTypes.Warnung, False, Nothing)
                        Else
                            TORTERIOMessaging.MessageAdd2("Duplicate entry for '" & currPair(0) & "'", Nothing, TORTERIOMessaging.MsgTypes.Warnung, False, Nothing)
                        End If
                    End If
                Else
                    If LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
                        TORTERIOMessaging.MessageAdd2("Falsche Syntax: '" & tItem & "'. Muss dem Format <old char>|<new char> folgen.", Nothing, TORTERIOMessaging.MsgTypes.Warnung, False, Nothing)
                    Else
                        TORTERIOMessaging.MessageAdd2("Invalid syntax: '" & tItem & "'. Has to follow format <old char>|<new char>", Nothing, TORTERIOMessaging.MsgTypes.Warnung, False, Nothing)
                    End If
                End If
            Else
                If LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
                    TORTERIOMessaging.MessageAdd2("Falsche Syntax: '" & tItem & "'. Muss dem Format <old char>|<new char> folgen.", Nothing, TORTERIOMessaging.MsgTypes.Warnung, False, Nothing)
                Else
                    TORTERIOMessaging.MessageAdd2("Invalid syntax: '" & tItem & "'. Has to follow format <old char>|<new char>", Nothing, TORTERIOMessaging.MsgTypes.Warnung, False, Nothing)
                End If
            End If
        Next
        Return retValue
    End Function
    ''' <summary>
    ''' Applies the pairs one after another to the running result, so pairs can chain: if "a|b" is
    ''' applied before "b|c", then "ab" becomes "cc". Matching is ordinal and case-sensitive, as the
    ''' property description states.
    ''' </summary>
    Private Function replaceCharacters(TextString As String, ReplaceDict As Dictionary(Of String, String)) As String
        Dim retValue As String = TextString
        For Each repl As KeyValuePair(Of String, String) In ReplaceDict

            Try
                retValue = retValue.Replace(repl.Key, repl.Value)
            Catch ex2 As Exception
                ' On any failure the whole string goes back to its original value and the
                ' remaining pairs are skipped, so a text is either fully processed or left as it
                ' was.
                retValue = TextString
                If LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
                    TORTERIOMessaging.MessageAdd2("Fehler beim ersetzen von '" & repl.Key & "' in '" & TextString & "'", Nothing, TORTERIOMessaging.MsgTypes.Kritisch, False, Nothing)
                Else
                    TORTERIOMessaging.MessageAdd2("Could not replace '" & repl.Key & "' in '" & TextString & "'", Nothing, TORTERIOMessaging.MsgTypes.Kritisch, False, Nothing)
                End If
                Exit For
            End Try

        Next
        Return retValue
    End Function

#End Region

#Region "spezielle Variablen fuer diese Funktion"

    ''' <summary>
    ''' Backing field for CharacterList. Because the class is marked Serializable, this value is
    ''' part of the object's serialized state.
    ''' </summary>
    Private pCharacterList As String = ""

    ''' <summary>
    ''' These attributes expose the property in a property grid under "Function-Details", with a
    ''' bilingual help text showing the expected "&lt;Old&gt;|&lt;New&gt;; ..." format.
    ''' </summary>
    <Description("List of characters and their replacement '<Old>|<New>; ...'. Case sensitive." & vbCrLf _
                 & "Liste von Zeichen und deren Ersatz '<alt>|<neu>; ...'. Schreibungsabhängig.")>
    <Browsable(True)>
    <DisplayName("Character List")>
    <CategoryAttribute("Function-Details")>
    Public Property CharacterList As String
        Set(value As String)
            pCharacterList = value
        End Set
        Get
            Return pCharacterList
        End Get
    End Property



#End Region

End Class
