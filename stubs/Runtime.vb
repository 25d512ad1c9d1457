' Stand-in for the CAD program's runtime namespace (Teigha.Runtime): command registration and
' class descriptions, for the plug-in to run outside the CAD program.
Namespace Teigha.Runtime

    <Flags>
    Public Enum CommandFlags
        Modal = 0
        Transparent = 1
        UsePickSet = 2
        Redraw = 4
        NoPaperSpace = 64
        Session = 2097152
    End Enum

    <AttributeUsage(AttributeTargets.Method, AllowMultiple:=True)>
    Public NotInheritable Class CommandMethodAttribute
        Inherits Attribute
        Public ReadOnly Property GroupName As String
        Public ReadOnly Property GlobalName As String
        Public ReadOnly Property Flags As CommandFlags
        Public Sub New(globalName As String)
            Me.New("", globalName, CommandFlags.Modal)
        End Sub
        Public Sub New(globalName As String, flags As CommandFlags)
            Me.New("", globalName, flags)
        End Sub
        Public Sub New(groupName As String, globalName As String, flags As CommandFlags)
            Me.GroupName = groupName
            Me.GlobalName = globalName
            Me.Flags = flags
        End Sub
    End Class

    ''' <summary>Describes a database class: Name is the class name ("AcDbLine"), DxfName the entity type ("LINE").</summary>
    Public Class RXClass
        Public ReadOnly Property Name As String
        Public ReadOnly Property DxfName As String
        Private Sub New(name As String, dxfName As String)
            Me.Name = name
            Me.DxfName = dxfName
        End Sub

        ' Class and DXF names that do not follow "AcDb" & type name and the upper-case type name.
        Private Shared ReadOnly Names As New Dictionary(Of String, String()) From {
            {"DBText", {"AcDbText", "TEXT"}}, {"DBPoint", {"AcDbPoint", "POINT"}},
            {"Polyline", {"AcDbPolyline", "LWPOLYLINE"}}, {"Polyline3d", {"AcDb3dPolyline", "POLYLINE"}}, {"PolylineVertex3d", {"AcDb3dPolylineVertex", "VERTEX"}},
            {"PolyFaceMesh", {"AcDbPolyFaceMesh", "POLYLINE"}}, {"Solid3d", {"AcDb3dSolid", "3DSOLID"}},
            {"Face", {"AcDbFace", "3DFACE"}}, {"BlockReference", {"AcDbBlockReference", "INSERT"}},
            {"AttributeReference", {"AcDbAttribute", "ATTRIB"}}, {"AttributeDefinition", {"AcDbAttributeDefinition", "ATTDEF"}},
            {"SubDMesh", {"AcDbSubDMesh", "MESH"}}, {"Section", {"AcDbSection", "SECTIONOBJECT"}},
            {"DBDictionary", {"AcDbDictionary", "DICTIONARY"}}}

        Public Shared Function GetClass(t As Type) As RXClass
            Dim n As String() = Nothing
            If Names.TryGetValue(t.Name, n) Then Return New RXClass(n(0), n(1))
            Return New RXClass("AcDb" & t.Name, t.Name.ToUpperInvariant())
        End Function
    End Class

End Namespace
