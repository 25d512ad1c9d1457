' Stand-in for the CAD program's drawing files: the stand-in keeps a drawing as plain XML text in
' place of DWG. One element per object, named by its class, its properties as attributes, the
' objects it owns nested inside it, handles kept. Hand-written files may leave out handles and
' tables; entities written directly under <Drawing> go to model space, unknown layers are made.
Imports System.Globalization
Imports System.Xml.Linq
Imports Teigha.Colors
Imports Teigha.Geometry
Imports Teigha.LayerManager

Namespace Teigha.DatabaseServices

    ''' <summary>Reads or writes one object's properties: each call names an attribute and the field it fills or comes from.</summary>
    Friend Class DwgIO
        Friend ReadOnly Reading As Boolean
        Friend ReadOnly El As XElement
        Friend ReadOnly Db As Database

        Friend Sub New(reading As Boolean, el As XElement, db As Database)
            Me.Reading = reading : Me.El = el : Me.Db = db
        End Sub

        Friend Shared Function Num(d As Double) As String
            Return d.ToString("R", CultureInfo.InvariantCulture)
        End Function

        Friend Shared Function Nums(s As String) As Double()
            Return s.Split(","c).Select(Function(x) Double.Parse(x.Trim(), CultureInfo.InvariantCulture)).ToArray()
        End Function

        Friend Shared Function Pt(s As String) As Point3d
            Dim n() As Double = Nums(s)
            Return New Point3d(n(0), n(1), If(n.Length > 2, n(2), 0))
        End Function

        Friend Shared Function PtText(p As Point3d) As String
            Return Num(p.X) & "," & Num(p.Y) & "," & Num(p.Z)
        End Function

        ''' <summary>The attribute's text when reading, Nothing when it is absent.</summary>
        Friend Function Text(name As String, written As String, isDefault As Boolean) As String
            If Reading Then
                Dim a As XAttribute = El.Attribute(name)
                Return If(a Is Nothing, Nothing, a.Value)
            End If
            If Not isDefault Then El.SetAttributeValue(name, written)
            Return Nothing
        End Function

        Friend Sub Value(name As String, ByRef v As String, Optional def As String = "")
            Dim s As String = Text(name, v, v = def)
            If s IsNot Nothing Then v = s
        End Sub

        Friend Sub Value(name As String, ByRef v As Double, Optional def As Double = 0)
            Dim s As String = Text(name, Num(v), v = def)
            If s IsNot Nothing Then v = Double.Parse(s, CultureInfo.InvariantCulture)
        End Sub

        Friend Sub Value(name As String, ByRef v As Integer, Optional def As Integer = 0)
            Dim s As String = Text(name, v.ToString(CultureInfo.InvariantCulture), v = def)
            If s IsNot Nothing Then v = Integer.Parse(s, CultureInfo.InvariantCulture)
        End Sub

        Friend Sub Value(name As String, ByRef v As Byte, Optional def As Byte = 0)
            Dim i As Integer = v
            Value(name, i, def)
            v = CByte(i)
        End Sub

        Friend Sub Value(name As String, ByRef v As Boolean, Optional def As Boolean = False)
            Dim s As String = Text(name, If(v, "true", "false"), v = def)
            If s IsNot Nothing Then v = (s = "1" OrElse s.Equals("true", StringComparison.OrdinalIgnoreCase))
        End Sub

        Friend Sub Value(name As String, ByRef v As Point3d)
            Dim s As String = Text(name, PtText(v), v.X = 0 AndAlso v.Y = 0 AndAlso v.Z = 0)
            If s IsNot Nothing Then v = Pt(s)
        End Sub

        Friend Sub Value(name As String, ByRef v As Vector3d, def As Vector3d)
            Dim s As String = Text(name, PtText(New Point3d(v.X, v.Y, v.Z)), v.X = def.X AndAlso v.Y = def.Y AndAlso v.Z = def.Z)
            If s IsNot Nothing Then v = Pt(s).GetAsVector()
        End Sub

        ''' <summary>A colour as "index" or "r,g,b"; ByLayer (256) is left out.</summary>
        Friend Sub Value(name As String, ByRef v As Color, Optional def As String = "256")
            Dim s As String = Text(name, v.ToString(), v.ToString() = def)
            If s IsNot Nothing Then v = Color.Parse(s)
        End Sub

        ''' <summary>Point loops as "x,y,z;x,y,z|x,y,z;..."; an empty list is left out, and a missing attribute reads as one.</summary>
        Friend Sub Value(name As String, ByRef v As List(Of Point3d()))
            Dim s As String = String.Join("|", v.Select(Function(l) String.Join(";", l.Select(Function(p) PtText(p)))))
            Value(name, s)
            If Reading Then v = s.Split({"|"c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(l) l.Split(";"c).Select(Function(p) Pt(p)).ToArray()).ToList()
        End Sub

        Friend Sub EnumValue(Of T As Structure)(name As String, ByRef v As T, def As T)
            Dim s As String = Text(name, v.ToString(), v.Equals(def))
            If s IsNot Nothing Then v = CType([Enum].Parse(GetType(T), s, True), T)
        End Sub

        ''' <summary>An id as the hex handle of its object.</summary>
        Friend Sub Id(name As String, ByRef v As ObjectId)
            Dim s As String = Text(name, v.Handle.ToString(), v.IsNull)
            If s IsNot Nothing Then v = New ObjectId(Db, Convert.ToInt64(s, 16))
        End Sub

        ''' <summary>The entity's layer, by name ("0" when none is written); a layer that the drawing lacks is made.</summary>
        Friend Sub Layer(ByRef v As ObjectId)
            Dim rec As SymbolTableRecord = TryCast(v.Obj(), SymbolTableRecord)
            Dim s As String = Text("Layer", If(rec Is Nothing, "", rec.Name), rec Is Nothing)
            If Not Reading Then Return
            If s Is Nothing Then s = "0"
            Dim lt As LayerTable = CType(Db.LayerTableId.Obj(), LayerTable)
            v = lt.Lookup(s)
            If v.IsNull Then v = lt.Add(New LayerTableRecord With {.Name = s})
        End Sub

        ''' <summary>A block, by name.</summary>
        Friend Sub Block(name As String, ByRef v As ObjectId)
            Dim rec As SymbolTableRecord = TryCast(v.Obj(), SymbolTableRecord)
            Dim s As String = Text(name, If(rec Is Nothing, "", rec.Name), rec Is Nothing)
            If s IsNot Nothing Then v = CType(Db.BlockTableId.Obj(), BlockTable)(s)
        End Sub
    End Class

    Friend Module DwgFile

        Private ReadOnly Types As Dictionary(Of String, Type) = GetType(DBObject).Assembly.GetTypes().
            Where(Function(t) t.IsSubclassOf(GetType(DBObject)) AndAlso Not t.IsAbstract).ToDictionary(Function(t) t.Name)

        ''' <summary>A drawing path as the stand-in opens it (reading, attaching, writing): backslashes are folder separators.</summary>
        Friend Function LocalPath(path As String) As String
            Return path.Replace("\"c, System.IO.Path.DirectorySeparatorChar)
        End Function

        ''' <summary>Reads the file at the path (see LocalPath) itself: the XML reader would take the path as a URI.</summary>
        Friend Sub Read(db As Database, path As String)
            If Not System.IO.File.Exists(path) Then Throw New System.IO.FileNotFoundException("eFileNotFound: " & path, path)
            Dim root As XElement
            Using s As System.IO.Stream = System.IO.File.OpenRead(path)
                root = XDocument.Load(s).Root
            End Using
            Dim withHandle = root.Descendants().Select(Function(e) e.Attribute("Handle")).Where(Function(a) a IsNot Nothing)
            If withHandle.Any() Then db.ReserveHandles(withHandle.Max(Function(a) Convert.ToInt64(a.Value, 16)))
            Dim io As New DwgIO(True, root, db)
            Dim units As UnitsValue = db.Insunits, meas As MeasurementValue = db.Measurement, lts As Double = db.Ltscale
            io.EnumValue("Insunits", units, units) : io.EnumValue("Measurement", meas, meas) : io.Value("Ltscale", lts, lts)
            db.Insunits = units : db.Measurement = meas : db.Ltscale = lts
            Dim pending As New List(Of KeyValuePair(Of DBObject, XElement))
            Dim loose As New List(Of DBObject)
            For Each el As XElement In root.Elements()
                If el.Name.LocalName = "AnnotationScale" Then
                    Dim sc As New AnnotationScale()
                    Dim sio As New DwgIO(True, el, db)
                    sio.Value("Name", sc.mName) : sio.Value("PaperUnits", sc.mPaperUnits, 1) : sio.Value("DrawingUnits", sc.mDrawingUnits, 1)
                    db.Header.Scales.Add(sc)
                    Continue For
                End If
                If el.Name.LocalName = "LayerGroup" Then Continue For
                Dim o As DBObject = Load(db, el, ObjectId.Null, pending)
                If TypeOf o Is BlockTable Then db.mBlockTable = o.ObjectId
                If TypeOf o Is LayerTable Then db.mLayerTable = o.ObjectId
                If TypeOf o Is LinetypeTable Then db.mLinetypeTable = o.ObjectId
                If TypeOf o Is DimStyleTable Then db.mDimStyleTable = o.ObjectId
                If TypeOf o Is TextStyleTable Then db.mTextStyleTable = o.ObjectId
                If TypeOf o Is Entity Then loose.Add(o)
            Next
            For Each kv In pending.Where(Function(p) TypeOf p.Key Is SymbolTableRecord)
                kv.Key.Persist(New DwgIO(True, kv.Value, db))
            Next
            db.EnsureDefaults()
            ReadGroups(db, root, db.Header.LayerFilters.NestedFilters)
            Dim ms As BlockTableRecord = CType(CType(db.BlockTableId.Obj(), BlockTable)(BlockTableRecord.ModelSpace).Obj(), BlockTableRecord)
            For Each e As DBObject In loose
                e.mOwner = ms.ObjectId
                ms.mEntities.Add(e.ObjectId)
            Next
            For Each kv In pending.Where(Function(p) Not TypeOf p.Key Is SymbolTableRecord)
                kv.Key.Persist(New DwgIO(True, kv.Value, db))
            Next
            Dim cl As XAttribute = root.Attribute("Clayer")
            If cl IsNot Nothing Then db.Clayer = CType(db.LayerTableId.Obj(), LayerTable)(cl.Value)
        End Sub

        ''' <summary>The layer groups nested in the element: Name and Layers (names separated by ";").</summary>
        Private Sub ReadGroups(db As Database, el As XElement, into As LayerFilterCollection)
            Dim lt As LayerTable = CType(db.LayerTableId.Obj(), LayerTable)
            For Each g As XElement In el.Elements("LayerGroup")
                Dim grp As New LayerGroup With {.Name = CStr(g.Attribute("Name"))}
                For Each id As ObjectId In If(CStr(g.Attribute("Layers")), "").Split(";"c).Select(Function(x) lt.Lookup(x)).Where(Function(x) Not x.IsNull)
                    grp.LayerIds.Add(id)
                Next
                ReadGroups(db, g, grp.NestedFilters)
                into.Add(grp)
            Next
        End Sub

        Private Sub WriteGroups(el As XElement, filters As LayerFilterCollection)
            ' Only group filters are written here, and ReadGroups reads only group filters back,
            ' so any other kind of filter in the collection is lost on saving, whereas a real
            ' drawing file keeps property filters as well as group filters.
            For Each grp As LayerGroup In filters.OfType(Of LayerGroup)()
                ' Erased layers and ids that are not layers are left out of the group's list as
                ' written, so a group whose layers were all erased is saved with an empty Layers
                ' attribute.
                Dim layers = grp.LayerIds.Select(Function(i) TryCast(i.Obj(), LayerTableRecord)).Where(Function(l) l IsNot Nothing AndAlso Not l.IsErased)
                Dim g As New XElement("LayerGroup", New XAttribute("Name", grp.Name), New XAttribute("Layers", String.Join(";", layers.Select(Function(l) l.Name))))
                WriteGroups(g, grp.NestedFilters)
                el.Add(g)
            Next
        End Sub

        Private Function Load(db As Database, el As XElement, owner As ObjectId, pending As List(Of KeyValuePair(Of DBObject, XElement))) As DBObject
            Dim t As Type = Nothing
            If Not Types.TryGetValue(el.Name.LocalName, t) Then Throw New System.IO.InvalidDataException("Unknown drawing element <" & el.Name.LocalName & ">")
            Dim o As DBObject = CType(Activator.CreateInstance(t, True), DBObject)
            Dim h As XAttribute = el.Attribute("Handle")
            db.AddObject(o, owner, If(h Is Nothing, 0, Convert.ToInt64(h.Value, 16)))
            pending.Add(New KeyValuePair(Of DBObject, XElement)(o, el))
            For Each c As XElement In el.Elements()
                o.AttachChild(Load(db, c, o.ObjectId, pending), c)
            Next
            Return o
        End Function

        Friend Sub Write(db As Database, path As String)
            Dim root As New XElement("Drawing")
            ' Only Insunits, Measurement, Ltscale and Clayer are saved from the header, plus the
            ' annotation scales and layer groups below, while a real drawing file keeps every
            ' header variable.
            root.SetAttributeValue("Insunits", db.Insunits)
            root.SetAttributeValue("Measurement", db.Measurement)
            root.SetAttributeValue("Ltscale", DwgIO.Num(db.Ltscale))
            Dim clayer As ObjectId = db.Clayer
            Dim rec As LayerTableRecord = TryCast(clayer.Obj(), LayerTableRecord)
            If rec IsNot Nothing Then root.SetAttributeValue("Clayer", rec.Name)
            For Each sc As AnnotationScale In db.Header.Scales
                root.Add(New XElement("AnnotationScale", New XAttribute("Name", sc.Name),
                                      New XAttribute("PaperUnits", DwgIO.Num(sc.PaperUnits)), New XAttribute("DrawingUnits", DwgIO.Num(sc.DrawingUnits))))
            Next
            For Each id As ObjectId In {db.LayerTableId, db.LinetypeTableId, db.TextStyleTableId, db.DimStyleTableId, db.BlockTableId}
                If id.IsValid Then root.Add(WriteObject(id.Obj()))
            Next
            WriteGroups(root, db.Header.LayerFilters.NestedFilters)
            Dim dir As String = System.IO.Path.GetDirectoryName(System.IO.Path.GetFullPath(path))
            System.IO.Directory.CreateDirectory(dir)
            root.Save(path)
        End Sub

        Private Function WriteObject(o As DBObject) As XElement
            Dim el As New XElement(o.GetType().Name, New XAttribute("Handle", o.Handle.ToString()))
            o.Persist(New DwgIO(False, el, o.Database))
            For Each id As ObjectId In o.OwnedIds()
                Dim c As DBObject = id.Obj()
                If c Is Nothing OrElse c.IsErased Then Continue For
                Dim cel As XElement = WriteObject(c)
                o.DescribeChild(c, cel)
                el.Add(cel)
            Next
            Return el
        End Function

    End Module

End Namespace
