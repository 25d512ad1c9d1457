' Reads a spreadsheet of find-and-replace rules and writes new attribute values into matching
' block references of the open drawing. executeFunction checks activation and then calls
' FindReplaceAttributes, which opens the workbook with EPPlus. readSheet turns each data row into
' a SearchCriteria of search pairs and target pairs. Each block found by name and layer is then
' tested against the criteria with matchAttributes, and the first matching row's targets are
' written. The sheet is read before the document is locked, and every block change happens inside
' one transaction that is committed only after the last block.
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Drawing.Design
Imports System.Reflection
Imports Bricscad.ApplicationServices
Imports CBoxToolsCAD
Imports CBoxToolsCAD.CBoxTypeConverters
Imports System.IO
Imports OfficeOpenXml
Imports Teigha.Runtime
Imports Teigha.DatabaseServices
Imports Teigha.Geometry
Imports TORTERIO.TORTERIOTools
Imports TORTERIO.TORTERIOTools.TORTERIOGeneral
Imports TORTERIO.TORTERIOTools.TORTERIOMessaging
Imports TORTERIO.TORTERIOAcadConn.TORTERIOAcTools

''' <summary>
''' Serializable lets an instance and its private setting fields, such as the data sheet path and
''' column header prefixes, be stored by the .NET formatters.
''' </summary>
<Serializable()>
Public Class AcScriptObjects_PrireTia_FindReplaceAttr
    Inherits CBoxBase

    ''' <summary>
    ''' Holds only the nested SearchCriteria type, which keeps rule rows apart from the script
    ''' item's own members.
    ''' </summary>
    Friend Class FilterClass
        ''' <summary>
        ''' One spreadsheet row turned into a rule: the block must carry every search pair, and then
        ''' every target pair is written to it.
        ''' </summary>
        Public Class SearchCriteria
            Private pRow As Integer
            Private pSearchAttrList As List(Of KeyValuePair(Of String, String))
            Private pTargetAttrList As List(Of KeyValuePair(Of String, String))
            ''' <summary>
            ''' The lists are stored as given, so the caller's list instances and these properties
            ''' are the same objects.
            ''' </summary>
            Public Sub New(Row As Integer, SearchAttrList As List(Of KeyValuePair(Of String, String)), TargetAttrList As List(Of KeyValuePair(Of String, String)))
                pRow = Row
                pSearchAttrList = SearchAttrList
                pTargetAttrList = TargetAttrList
            End Sub

            ''' <summary>
            ''' Sheet row number the rule was read from. readSheet sets it from its row counter, so
            ''' the first data row is 2.
            ''' </summary>
            Property Row As Integer
                Get
                    Return pRow
                End Get
                Set
                    pRow = Value
                End Set
            End Property

            ''' <summary>
            ''' Attribute name and expected value pairs. All of them must equal the block's values,
            ''' and an empty list matches any block.
            ''' </summary>
            Property SearchAttrList As List(Of KeyValuePair(Of String, String))
                Get
                    Return pSearchAttrList
                End Get
                Set
                    pSearchAttrList = Value
                End Set
            End Property

            ''' <summary>
            ''' Attribute name and new value pairs that are written, in list order, to a block whose
            ''' search pairs all matched.
            ''' </summary>
            Property TargetAttrList As List(Of KeyValuePair(Of String, String))
                Get
                    Return pTargetAttrList
                End Get
                Set
                    pTargetAttrList = Value
                End Set
            End Property

        End Class

    End Class

    Public Overrides ReadOnly Property AcScriptItemName As String
      Get
        Dim NAME As String = ""
        ' Any language code starting with DE, in any case, gives German text. Every other code
        ' gives English.
        If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
          NAME = "Block Attribut-Werte finden und ersetzen"
        Else
          NAME = "Find and replace block attribute values"
        End If

        Return NAME
      End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemDescription As String
      Get
        Dim DESC As String = ""
        If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
          ' The group name is put in front of the description with a line break, so both texts
          ' follow the same language choice.
          DESC = Me.AcScriptItemGroupName & ": " & ControlChars.NewLine & "Block Attribute finden und ersetzen"
        Else
          DESC = Me.AcScriptItemGroupName & ": " & ControlChars.NewLine & "Find and replace block attribute values"
        End If

        Return DESC
      End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemGroupName As String
      Get
        Return CBoxConstants.CBoxGroupName_CADDIV(CBoxBase.LanguageCodeAsInt)
      End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemEnabled As Boolean
      Get
        Return True
      End Get
    End Property

    Public Overrides ReadOnly Property AcScriptItemName_DISPLAY As String
      Get
        Dim NAME As String = ""
        If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
          NAME = "Block Attribute finden und ersetzen"
        Else
          NAME = "Find and replace block attribute values"
        End If

        Return NAME
      End Get
    End Property

    Public Overrides Function AcScriptItemDescriptionsLong() As String
      Dim DESCRIPTION As String = ""

      If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
        DESCRIPTION = "Fügt Blöcke laut Koordinaten- und Skalierungswerten der Tabelle in die Zeichnung ein "
        DESCRIPTION &= vbNewLine
      Else
        DESCRIPTION = "Inserts blocks according to coordinates and scale factors listed in a data sheet"
        DESCRIPTION &= vbNewLine
      End If

      Return DESCRIPTION
    End Function

    Public Overrides ReadOnly Property ModuleLimitedToCompanies As String
      Get
        Return "TORTERIO_*"
      End Get
    End Property

    Public Overrides ReadOnly Property DateFunctionIntroduction As String
      Get
        Return "2021-11-04"
      End Get
    End Property

    Public Overrides ReadOnly Property DateFunctionLastUpdate As String
      Get
        Return "2021-11-04"
      End Get
    End Property
    Public Overrides ReadOnly Property TORTERIORegAppName As String = "CBox_Advanced"
    Public Overrides ReadOnly Property TORTERIORegAppID As String = "5930"

    ''' <summary>
    ''' Always returns True, because nothing inside the Try can throw.
    ''' </summary>
    Public Overrides Function initAssembly(ByVal Path As String) As Boolean
      Dim MyRetValue As Boolean = False
      Try

        MyRetValue = True

      Catch ex As Exception

      End Try
      Return MyRetValue
    End Function

    ''' <summary>
    ''' Returns True only when the module is activated and FindReplaceAttributes succeeds. An
    ''' exception escaping that call is reported here and gives False.
    ''' </summary>
    Public Overrides Function executeFunction(ByVal AcadDoc As Bricscad.ApplicationServices.Document) As Boolean

      Dim myretvalue As Boolean = True
      ' Without activation, no file is read and the drawing is not touched.
      If Me.IsActivated(System.Reflection.Assembly.GetExecutingAssembly()) Then
        Try
          myretvalue = FindReplaceAttributes(AcadDoc)

        Catch ex As System.Exception
          If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
            TORTERIOMessaging.MessageAdd2("Unbekannter Fehler während XRefBind aufgetreten.")
          Else
            TORTERIOMessaging.MessageAdd2("Unknown exception while XRefBind.")
          End If
          myretvalue = False
        End Try
      Else
        If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
          TORTERIOMessaging.MessageAdd2("Modul nicht aktiviert (" & Me.TORTERIORegAppName & "/" & System.Reflection.Assembly.GetExecutingAssembly.GetName.Name & ").")
        Else
          TORTERIOMessaging.MessageAdd2("Module not activated (" & Me.TORTERIORegAppName & "/" & System.Reflection.Assembly.GetExecutingAssembly.GetName.Name & ").")
        End If
        myretvalue = False
      End If
      Return myretvalue
    End Function

    ''' <summary>
    ''' Each stage runs only while myRetValue is still True. A missing path, an unreadable workbook
    ''' or a failure while updating blocks ends the run with False after a message.
    ''' </summary>
    Public Function FindReplaceAttributes(ByRef AcadDoc As Bricscad.ApplicationServices.Document) As Boolean

      Dim db As Database = AcadDoc.Database
      Dim baseDocumentLock As DocumentLock = Nothing
      Dim baseTransaction As Teigha.DatabaseServices.Transaction = Nothing

      Dim myRetValue As Boolean = True

      Dim myPath As String = ""
      ' A blank path or a path to no existing file stops the run before any workbook is opened.
      If Not String.IsNullOrWhiteSpace(Me.pSourceFilePath) AndAlso File.Exists(Me.pSourceFilePath) Then
        myPath = Me.pSourceFilePath
      Else
        If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
          TORTERIOMessaging.MessageAdd2("Data Sheet nicht gefunden")
        Else
          TORTERIOMessaging.MessageAdd2("Data Sheet not found")
        End If
        myRetValue = False
      End If

      Dim myExcelFile As ExcelPackage = Nothing
      If myRetValue Then
        Try
          ' Opening the package can throw, for example on a file that is not a valid xlsx
          ' workbook, and that failure is turned into a message.
          myExcelFile = New ExcelPackage(New FileInfo(myPath))
        Catch ex As Exception
          If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
            TORTERIOMessaging.MessageAdd2("Data Sheet konnte nicht geöffnet werden")
          Else
            TORTERIOMessaging.MessageAdd2("Data Sheet could not be opened")
          End If
          myRetValue = False
        End Try
      End If

      ' Starts empty, so if the sheet has no data rows the block loop below still runs but changes
      ' nothing.
      Dim myFilterList As New List(Of FilterClass.SearchCriteria)
      If myRetValue Then
        If Not (myExcelFile Is Nothing) Then
          ' Only the first worksheet of the workbook is read; the workbook is released once read.
          Try
            Dim mySheet As ExcelWorksheet = myExcelFile.Workbook.Worksheets.Item(1)
            myFilterList = readSheet(mySheet)
          Finally
            myExcelFile.Dispose()
          End Try
        Else
          If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
            TORTERIOMessaging.MessageAdd2("Quelldaten Datei nicht gefunden")
          Else
            TORTERIOMessaging.MessageAdd2("Source data not found")
          End If
          myRetValue = False
        End If
      End If


      If myRetValue Then
        Try
          ' The lock is taken before the transaction starts and released after it is disposed, so
          ' the drawing stays locked for the whole update.
          baseDocumentLock = AcadDoc.LockDocument()
          baseTransaction = AcadDoc.Database.TransactionManager.StartTransaction()

          ' The block name and layer settings are passed as they stand. Only the references
          ' returned here are examined.
          Dim myBlocks As ObjectIdCollection = getDBObjIDCol_ByBlockNamesLayoutsOnly(AcadDoc, Me.pBlockName, Me.pBlockLayerName)

          For Each myID As ObjectId In myBlocks
            ' Opened for reading first. UpgradeOpen below switches to write mode only for a block
            ' that matches a rule.
            Dim myBlockRef As BlockReference = baseTransaction.GetObject(myID, OpenMode.ForRead)
            Dim myAttrColl As Teigha.DatabaseServices.AttributeCollection = myBlockRef.AttributeCollection
            Dim myRoom As String = BlockRefGetAttValue(baseTransaction, myAttrColl, "RAUM_BEZEICHNUNG")

            ' Rules are tried in sheet order. If rows 2 and 5 both match a block, only row 2's
            ' targets are written to it.
            For Each myFilter As FilterClass.SearchCriteria In myFilterList
              If matchAttributes(baseTransaction, myAttrColl, myFilter) Then
                ' Update block
                myBlockRef.UpgradeOpen()
                For Each myTargetAttrValPair As KeyValuePair(Of String, String) In myFilter.TargetAttrList
                  BlockRefSetAttValue(baseTransaction, myAttrColl, myTargetAttrValPair.Key, myTargetAttrValPair.Value, False, False)
                Next
                ' Leaving after the first match keeps later rows from overwriting values, and it
                ' makes UpgradeOpen run at most once per block.
                Exit For

              End If
            Next
          Next

          ' Commit is reached only if every block was processed. If an exception skips it, the
          ' transaction is disposed uncommitted and the changes are discarded.
          baseTransaction.Commit()
        Catch ex As Exception
          If CBoxBase.LanguageCodeShort.ToUpper.StartsWith("DE") Then
            TORTERIOMessaging.MessageAdd2("")
          Else
            TORTERIOMessaging.MessageAdd2("")
          End If
          myRetValue = False
        Finally
          ' The transaction is disposed before the lock, the reverse of the order they were opened
          ' in.
          If baseTransaction IsNot Nothing Then
            baseTransaction.Dispose()
            baseTransaction = Nothing
          End If
          If baseDocumentLock IsNot Nothing Then
            baseDocumentLock.Dispose()
            baseDocumentLock = Nothing
          End If
        End Try
      End If

      Return myRetValue
    End Function

    ''' <summary>
    ''' Returns True unless a search pair's expected value differs from the block's value for that
    ''' attribute name. For example, with RAUM=101 and TYP=A, a block with RAUM=101 and TYP=B fails
    ''' on the second pair.
    ''' </summary>
    Private Function matchAttributes(ByRef TrAct As Transaction, ByRef AttrColl As Teigha.DatabaseServices.AttributeCollection, Filter As FilterClass.SearchCriteria) As Boolean
      Dim myRetVal As Boolean = True
      For Each myAttrValuePair As KeyValuePair(Of String, String) In Filter.SearchAttrList
        Dim myVal As String = BlockRefGetAttValue(TrAct, AttrColl, myAttrValuePair.Key)
        ' The value is compared exactly as stored, with no trimming, so an expected value of "101
        ' " does not equal "101".
        If myVal <> myAttrValuePair.Value Then
          myRetVal = False
          Exit For
        End If
      Next
      Return myRetVal
    End Function

    ''' <summary>
    ''' Row 1 holds the headers, which tell where the four kinds of columns are. Every later row up
    ''' to the sheet's last used row can become one rule.
    ''' </summary>
    Private Function readSheet(ByRef Sheet As ExcelWorksheet) As List(Of FilterClass.SearchCriteria)
      Dim myRetVal As New List(Of FilterClass.SearchCriteria)
      Dim myXCols As New List(Of Integer)
      ' EPPlus reports an empty sheet's Dimension as Nothing. The exception this raises is not
      ' caught here, so it reaches executeFunction's handler.
      Dim myXRows As Integer = Sheet.Dimension.End.Row
      Dim mySearchAttrColIndexList As New List(Of Integer)
      Dim mySearchValColIndexList As New List(Of Integer)
      Dim myTargetAttrColIndexList As New List(Of Integer)
      Dim myTargetValColIndexList As New List(Of Integer)
      Dim myXLimit As Integer = Sheet.Dimension.End.Column
      ' Headers are matched by prefix, ignoring case. With the default setting, "Such_Attribut2"
      ' is recognised as a search attribute column.
      For myX As Integer = 1 To myXLimit
        ' An empty header cell gives an empty string, and no prefix pattern matches it.
        Dim myStr As String = Convert.ToString(Sheet.Cells(1, myX).Value).ToUpper

        ' The checks run in this order, so a header matching two configured prefixes counts only
        ' as the first kind. Because Like is used, the characters ?, # and [ in a setting act as
        ' patterns.
        If myStr Like Me.pSearchAttrColName.ToUpper & "*" Then
          mySearchAttrColIndexList.Add(myX)
        ElseIf myStr Like Me.pSearchValColName.ToUpper & "*" Then
          mySearchValColIndexList.Add(myX)
        ElseIf myStr Like Me.pTargetAttrColName.ToUpper & "*" Then
          myTargetAttrColIndexList.Add(myX)
        ElseIf myStr Like Me.pTargetValColName.ToUpper & "*" Then
          myTargetValColIndexList.Add(myX)
        End If
      Next

      ' Loop all rows and set
      For myY As Integer = 2 To myXRows
        Dim mySearchAttrList As New List(Of KeyValuePair(Of String, String))
        Dim myTargetAttrList As New List(Of KeyValuePair(Of String, String))

        Try
          ' Name and value columns are paired by position. With headers Such_Attribut1,
          ' Such_Wert1, Such_Attribut2, Such_Wert2 in columns 1 to 4, pairs are (1,2) and (3,4).
          ' If the counts differ, a name or value column without a partner is left out, as a
          ' pair with a blank cell is.
          For myCur As Integer = 0 To Math.Min(mySearchAttrColIndexList.Count, mySearchValColIndexList.Count) - 1
            ' Cells are read as objects and turned into text with ToString, so a numeric cell 12
            ' becomes "12".
            Dim myAttrName As Object = Sheet.GetValue(myY, mySearchAttrColIndexList.Item(myCur))
            Dim myAttrVal As Object = Sheet.GetValue(myY, mySearchValColIndexList.Item(myCur))
            If myAttrName IsNot Nothing AndAlso myAttrVal IsNot Nothing Then
              ' A pair is kept only when both cells have non-blank text. The text itself is kept
              ' without trimming.
              If Not String.IsNullOrWhiteSpace(myAttrName.ToString) AndAlso Not String.IsNullOrWhiteSpace(myAttrVal.ToString) Then
                mySearchAttrList.Add(New KeyValuePair(Of String, String)(myAttrName.ToString, myAttrVal.ToString))
              End If
            End If
          Next

          For myCur As Integer = 0 To Math.Min(myTargetAttrColIndexList.Count, myTargetValColIndexList.Count) - 1
            Dim myTargetAttrName As Object = Sheet.GetValue(myY, myTargetAttrColIndexList.Item(myCur))
            Dim myTargetAttrVal As Object = Sheet.GetValue(myY, myTargetValColIndexList.Item(myCur))
            If myTargetAttrName IsNot Nothing AndAlso myTargetAttrVal IsNot Nothing Then
              If Not String.IsNullOrWhiteSpace(myTargetAttrName.ToString) AndAlso Not String.IsNullOrWhiteSpace(myTargetAttrVal.ToString) Then
                myTargetAttrList.Add(New KeyValuePair(Of String, String)(myTargetAttrName.ToString, myTargetAttrVal.ToString))
              End If
            End If
          Next

          ' A row with no search pairs matches every block in matchAttributes; a blank row, with
          ' no pairs at all, is left out so that it does not stop the rows after it.
          If mySearchAttrList.Count > 0 OrElse myTargetAttrList.Count > 0 Then myRetVal.Add(New FilterClass.SearchCriteria(myY, mySearchAttrList, myTargetAttrList))

        Catch ex As Exception
          ' A failing row is reported with the exception text and left out, and the rows after it
          ' are still read.
          TORTERIOMessaging.MessageAdd2(ex.Message)
        End Try
      Next
      Return myRetVal
    End Function

    ''' <summary>
    ''' The file editor opens xlsx files. FindReplaceAttributes checks that the file exists before
    ''' it opens it.
    ''' </summary>
    <Browsable(True)>
    <DisplayName("Data Sheet Path")>
    <Description("Path to source data" & ControlChars.NewLine & "Pfad zu Quelldaten.")>
    <Category("Function-Details")>
    <Editor(GetType(FileSelectTypeEditor_XLSX_OPEN), GetType(UITypeEditor))>
    Public Property SourceFilePath() As String
      Get
        Return Me.pSourceFilePath
      End Get
      Set(ByVal value As String)
        Me.pSourceFilePath = value
      End Set
    End Property
    Private pSourceFilePath As String = ""

    <Browsable(True)>
    <DisplayName("Blockname")>
    <Description("Name of blocks to be evaluated" & ControlChars.NewLine & "Blockname des einzufügenden Blocks.")>
    <Category("Function-Details")>
    Public Property BlockName() As String
      Get
        Return Me.pBlockName
      End Get
      Set(ByVal value As String)
        Me.pBlockName = value
      End Set
    End Property
    ''' <summary>
    ''' The block lookup receives this value unchanged, with "*" as the default.
    ''' </summary>
    Private pBlockName As String = "*"

    <Browsable(True)>
    <DisplayName("Block Layername")>
    <Description("Layer the blocks are on" & ControlChars.NewLine & "Layer in welchen die Blöcke eingefügt werden sollen.")>
    <Category("Function-Details")>
    Public Property BlockLayerName() As String
      Get
        Return Me.pBlockLayerName
      End Get
      Set(ByVal value As String)
        Me.pBlockLayerName = value
      End Set
    End Property
    ''' <summary>
    ''' Passed to the block lookup together with the block name, with "*" as the default.
    ''' </summary>
    Private pBlockLayerName As String = "*"


    <Browsable(True)>
    <DisplayName("Search Attribute Column Name")>
    <Description("Column numbers for attribute names to search for" & ControlChars.NewLine & "Spaltennummer für Skalierfaktor für Blockeinfügung. (wenn -1 dann wird Block Scale Factor verwendet)")>
    <Category("Function-Details")>
    Public Property SearchAttrColName() As String
      Get
        Return Me.pSearchAttrColName
      End Get
      Set(ByVal value As String)
        Me.pSearchAttrColName = value
      End Set
    End Property
    ''' <summary>
    ''' Header prefix for search attribute name columns. These are paired by position with the
    ''' search value columns.
    ''' </summary>
    Private pSearchAttrColName As String = "Such_Attribut"


    <Browsable(True)>
    <DisplayName("Search Value Column Name")>
    <Description("Column numbers for attribute values to search for" & ControlChars.NewLine & "Spaltennummer mit IDs.")>
    <Category("Function-Details")>
    Public Property SearchValColName() As String
      Get
        Return Me.pSearchValColName
      End Get
      Set(ByVal value As String)
        Me.pSearchValColName = value
      End Set
    End Property
    ''' <summary>
    ''' Header prefix for search value columns. The nth such column belongs to the nth search
    ''' attribute column.
    ''' </summary>
    Private pSearchValColName As String = "Such_Wert"


    <Browsable(True)>
    <DisplayName("Target Attribute Column Name")>
    <Description("Column numbers for attribute names to update values in" & ControlChars.NewLine & "Spaltennummer mit X-Koordinaten.")>
    <Category("Function-Details")>
    Public Property TargetAttrColName() As String
      Get
        Return Me.pTargetAttrColName
      End Get
      Set(ByVal value As String)
        Me.pTargetAttrColName = value
      End Set
    End Property
    ''' <summary>
    ''' Header prefix for the columns naming the attributes to overwrite on a matching block.
    ''' </summary>
    Private pTargetAttrColName As String = "Ziel_Attribut"


    <Browsable(True)>
    <DisplayName("Target Values Column Name")>
    <Description("Column numbers for new values to insert" & ControlChars.NewLine & "Spaltennummer mit Y-Koordinaten.")>
    <Category("Function-Details")>
    Public Property TargetValColName() As String
      Get
        Return Me.pTargetValColName
      End Get
      Set(ByVal value As String)
        Me.pTargetValColName = value
      End Set
    End Property
    ''' <summary>
    ''' Header prefix for the new value columns. Each is paired by position with a target attribute
    ''' column.
    ''' </summary>
    Private pTargetValColName As String = "Ziel_Wert"

  End Class
