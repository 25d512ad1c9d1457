' Keeps a drawing's annotation scale list to a configured set: every annotation scale whose name
' is not in the list is removed, and every listed scale that is missing is added. executeFunction
' first checks that the module is activated, then calls ReplaceScaleFactors. That method locks the
' document, opens a transaction, edits the "ACDB_ANNOTATIONSCALES" context collection, and commits
' only if no exception occurs. The list comes from the ScalesToKeep property, a
' semicolon-separated string editable in a property grid that starts with the pScalesToKeep
' default. The other properties supply German or English names depending on the language code.
Imports System
Imports System.IO
Imports System.ComponentModel
Imports System.Windows.Forms
Imports Teigha.Runtime
Imports Teigha.DatabaseServices
Imports Bricscad.ApplicationServices
Imports Bricscad.EditorInput
Imports TORTERIOTools = TORTERIO.TORTERIOTools

<Serializable()> _
Public Class AcScriptObjects_PrireTia_ReplaceScaleFactors
    Inherits CBoxBase
    Public Overrides ReadOnly Property AcScriptItemName() As String
        Get
            ' The German text is used when the short language code starts with "DE" in any letter
            ' case; every other code falls back to English.
            If LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
                Return "Skalierfaktoren ersetzen"
            Else
                Return "Replace scale factors"
            End If
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemDescription() As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
                ' The description is the group name from AcScriptItemGroupName, then a line break,
                ' then the function title.
                Return AcScriptItemGroupName & ": " & vbCrLf & "Skalierfaktoren Ersetzen"
            Else
                Return AcScriptItemGroupName & ": " & vbCrLf & "Replace scale factors"
            End If
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemGroupName() As String
        Get
            ' The group name is looked up by the integer form of the language code.
            Return CBoxToolsCAD.CBoxConstants.CBoxGroupName_CADDIV(LanguageCodeAsInt)
        End Get
    End Property
    Public Overrides ReadOnly Property AcScriptItemEnabled() As Boolean
        Get
            Return True
        End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemName_DISPLAY() As String
        Get
            If LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
                Return "Skalierfaktoren Ersetzen"
            Else
                Return "Replace scale factors"
            End If
        End Get
    End Property
    Public Overrides Function AcScriptItemDescriptionsLong() As String
        Dim sLongDesc As String = ""
        If LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
            sLongDesc = ""
            sLongDesc += vbCrLf & "Skalierfaktoren Ersetzen"
        Else
            sLongDesc = ""
            sLongDesc += vbCrLf & "Replace scale factors"
        End If
        Return sLongDesc
    End Function
    Public Overrides ReadOnly Property ModuleLimitedToCompanies() As String
        Get
            ' A wildcard pattern handed to the base class to limit which companies this module is
            ' offered to.
            Return "TORTERIO_*"
        End Get
    End Property
    'Feld kann leer bleiben => oder bekommt ein LastChangeDate z.B. „2014-04-10“
    Public Overrides ReadOnly Property DateFunctionIntroduction() As String
        Get
            Return "2023-08-16"
        End Get
    End Property
    Public Overrides ReadOnly Property DateFunctionLastUpdate() As String
        Get
            Return "2023-08-16"
        End Get
    End Property
    ''' <summary>
    ''' This name appears in the "not activated" message together with the assembly name.
    ''' </summary>
    Public Overrides ReadOnly Property TORTERIORegAppName() As String = "CBox_Advanced"
    Public Overrides ReadOnly Property TORTERIORegAppID() As String = "5930"
    Public Overrides Function initAssembly(ByVal Path As String) As Boolean
        Dim RV As Boolean = False
        Try
            ' No setup is needed, so the result is True.
            RV = True
        Catch ex As System.Exception
        End Try
        Return RV
    End Function
    Public Overrides Function executeFunction(ByVal AcadDoc As [Bricscad].ApplicationServices.Document) As Boolean  'BricsCAD V15
        Dim RVBool As Boolean = True

        ' When activation fails, the drawing is left untouched, a message naming the registered
        ' app and the assembly is queued, and False is returned.
        If Me.IsActivated(System.Reflection.Assembly.GetExecutingAssembly()) Then
            Try
                'Vergleich Massstaebe replaceScaleFactors
                RVBool = ReplaceScaleFactors(AcadDoc)
            Catch ex As System.Exception
                If LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Unbekannter Fehler während XRefBind aufgetreten.", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Undefined, False, Nothing)
                Else
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Unknown exception while XRefBind.", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Undefined, False, Nothing)
                End If
            End Try
        Else
            If LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Modul nicht aktiviert (" & TORTERIORegAppName & "/" & System.Reflection.Assembly.GetExecutingAssembly().GetName().Name & ").", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Undefined, False, Nothing)
            Else
                TORTERIOTools.TORTERIOMessaging.MessageAdd2("Module not activated (" & TORTERIORegAppName & "/" & System.Reflection.Assembly.GetExecutingAssembly().GetName().Name & ").", Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Undefined, False, Nothing)
            End If
            RVBool = False
        End If
        Return RVBool
    End Function
    ''' <summary>
    ''' The default list has entries separated by ';', each written as "paper:drawing" with '.' as
    ''' the decimal mark.
    ''' </summary>
    Dim pScalesToKeep As String = "1:1; 1:2; 1:2.5; 1:5; 1:10; 1:20; 1:25; 1:50; 1:100; 2:1; 5:1"
    ''' <summary>
    ''' Returns False if any exception occurs. In that case the transaction is never committed, so
    ''' every removal and addition made so far is discarded when it is disposed.
    ''' </summary>
    Public Function ReplaceScaleFactors(ByRef AcadDoc As Document) As Boolean
        Dim db As Database = AcadDoc.Database
        Dim acLckDoc As DocumentLock = Nothing
        Dim AcadEd As Editor = AcadDoc.Editor
        Dim trans As Transaction = Nothing
        Dim RVBool As Boolean = True

        If RVBool = True Then
            Try
                ' The document is locked before its database is edited, and the lock is released
                ' in Finally.
                acLckDoc = AcadDoc.LockDocument
                '--------------Starte die Transaktion--------------
                trans = AcadDoc.Database.TransactionManager.StartTransaction()
                '--------------Starte die Transaktion--------------


                '-----------Verschiedene Massstäbe entfernen-------------
                Dim oContextMgr As ObjectContextManager = db.ObjectContextManager
                Dim oContexts As ObjectContextCollection = oContextMgr.GetContextCollection("ACDB_ANNOTATIONSCALES")
                ' Commas become periods so that "1:2,5; 1:5" yields "1:2.5" and " 1:5", which
                ' matches the stored names and the invariant-culture parsing below.
                Dim aToKeep As String() = ScalesToKeep.Replace(",", ".").Split(";"c)
                Dim sToKeep As New List(Of String)
                For Each sKeep As String In aToKeep
                    Dim sTrimmed As String = sKeep.Trim
                    ' Blank entries, such as one left by a trailing ';', are skipped, and
                    ' duplicates are kept once. Comparison is exact text, so "1:10" and "1 :10"
                    ' count as different.
                    If sTrimmed <> "" AndAlso sToKeep.Contains(sTrimmed) = False Then
                        sToKeep.Add(sTrimmed)
                    End If
                Next
                ' An empty or all-blank list falls back to "1:1", so the collection is never
                ' stripped of every scale.
                If sToKeep.Count = 0 Then
                    sToKeep.Add("1:1")
                End If

                ' If the collection is missing, nothing is changed, but the transaction is still
                ' committed.
                If oContexts Is Nothing = False Then
                    ' remove all not wanted, walking a copy because the collection shrinks
                    For Each oCurrObj As ObjectContext In oContexts.Cast(Of ObjectContext)().ToList()
                        Dim sScale As String = oCurrObj.Name
                        ' Matching is by name only, so a drawing scale with a kept ratio but a
                        ' different name, for example "1:100 XREF", is removed.
                        If sToKeep.Contains(sScale) = False Then
                            oContexts.RemoveContext(sScale)
                        End If

                    Next

                    ' make sure all wanted exist
                    For Each sKeep As String In sToKeep
                        ' Additions happen after removals. For example, "1:2.5" becomes PaperUnits
                        ' 1 and DrawingUnits 2.5.
                        If oContexts.HasContext(sKeep) = False Then
                            Dim oScale As New AnnotationScale
                            oScale.Name = sKeep
                            ' An entry without ':' causes an index error, and a non-numeric part
                            ' causes a parse error. Either one lands in the Catch below and
                            ' discards the whole edit.
                            oScale.PaperUnits = Double.Parse(sKeep.Split(":"c)(0), System.Globalization.CultureInfo.InvariantCulture)
                            oScale.DrawingUnits = Double.Parse(sKeep.Split(":"c)(1), System.Globalization.CultureInfo.InvariantCulture)
                            oContexts.AddContext(oScale)
                        End If
                    Next
                End If
                '-----------Verschiedene Massstäbe entfernen-------------


                '--------Beende die Transaktion--------
                If RVBool = True Then trans.Commit()
                '--------Beende die Transaktion--------
            Catch ex As System.Exception
                If LanguageCodeShort.ToUpper.StartsWith("DE") = True Then
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Unbekannter Fehler aufgetreten: " & ex.Message, Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Undefined, False, Nothing)
                Else
                    TORTERIOTools.TORTERIOMessaging.MessageAdd2("Unknown error: " & ex.Message, Nothing, TORTERIOTools.TORTERIOMessaging.MsgTypes.Undefined, False, Nothing)
                End If
                RVBool = False
            Finally
                ' The transaction is disposed before the lock is released. Disposing a transaction
                ' that was not committed aborts its changes.
                If Not (trans Is Nothing) Then
                    trans.Dispose() : trans = Nothing
                End If
                If Not (acLckDoc Is Nothing) Then
                    acLckDoc.Dispose() : acLckDoc = Nothing
                End If
            End Try
        End If

        Return RVBool
    End Function

    ''' <summary>
    ''' These attributes show the list in a property grid under "Function-Details", with a bilingual
    ''' description.
    ''' </summary>
    <Browsable(True),
    DisplayName("Scale List"),
    Description("List of scale factors to keep or add if they don't exist yet, separate by ';'." & vbCrLf &
                "Maßstäbe die zu behalten sind bzw. hinzugefügt werden sollen, durch ';' getrennt."),
    Category("Function-Details")>
    Public Property ScalesToKeep As String
        Get
            Return pScalesToKeep
        End Get
        Set(ByVal value As String)
            ' The value is not validated here; malformed entries only show up as errors when
            ' ReplaceScaleFactors runs.
            pScalesToKeep = value
        End Set
    End Property

End Class
