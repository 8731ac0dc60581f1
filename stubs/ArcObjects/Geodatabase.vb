' Stand-in for ArcObjects' ESRI.ArcGIS.Geodatabase, DataSourcesGDB and esriSystem, not the real
' library. A file geodatabase is a folder ending in .gdb that holds one plain text file per
' feature class, <name>.fc, in the format the README gives; Store writes the file back.
Imports ESRI.ArcGIS.Geometry

Namespace ESRI.ArcGIS.esriSystem
    Public Interface IAoInitialize
        Sub Shutdown()
    End Interface

    ''' <summary>There is no ArcObjects product to start or shut down here.</summary>
    Public Class AoInitialize
        Implements IAoInitialize

        Public Sub Shutdown() Implements IAoInitialize.Shutdown : End Sub
    End Class
End Namespace

Namespace ESRI.ArcGIS.Geodatabase
    ''' <summary>
    ''' Only these five field types exist in this stub; ArcObjects also has others, such as small
    ''' integer, single, date and blob.
    ''' </summary>
    Public Enum esriFieldType
        esriFieldTypeOID
        esriFieldTypeGeometry
        esriFieldTypeString
        esriFieldTypeInteger
        esriFieldTypeDouble
    End Enum

    Public Enum esriDatasetType
        esriDTFeatureClass
    End Enum

    Public Enum esriSpatialRelEnum
        esriSpatialRelIntersects = 1
    End Enum

    Public Interface IField
        ReadOnly Property Name As String
        ReadOnly Property Editable As Boolean
    End Interface

    Public Interface IFieldEdit
        WriteOnly Property Name As String
        WriteOnly Property Type As esriFieldType
    End Interface

    Public Interface Field
        Inherits IField
    End Interface

    Public Class FieldClass
        Implements Field, IFieldEdit
        Public Property Name As String Implements IField.Name, IFieldEdit.Name
        Public Property Type As esriFieldType Implements IFieldEdit.Type

        ''' <summary>The object ID and the shape are kept by the geodatabase itself.</summary>
        Public ReadOnly Property Editable As Boolean Implements IField.Editable
            Get
                Return Type <> esriFieldType.esriFieldTypeOID AndAlso Type <> esriFieldType.esriFieldTypeGeometry
            End Get
        End Property
    End Class

    Public Interface IFields
        ReadOnly Property FieldCount As Integer
        ReadOnly Property Field(ByVal Index As Integer) As IField
    End Interface

    Public Interface IRow
        ReadOnly Property HasOID As Boolean
        ReadOnly Property OID As Integer
        ReadOnly Property Fields As IFields
        Property Value(ByVal Index As Integer) As Object
        Sub Store()
    End Interface

    Public Interface IFeature
        Inherits IRow
        Property Shape As IGeometry
    End Interface

    Public Interface ICursor
        Function NextRow() As IRow
    End Interface

    Public Interface IFeatureCursor
        Function NextFeature() As IFeature
    End Interface

    Public Class QueryFilter
        Public Property WhereClause As String
    End Class

    Public Class SpatialFilter
        Inherits QueryFilter
        Public Property Geometry As IGeometry
        Public Property SpatialRel As esriSpatialRelEnum
    End Class

    Public Interface ITable
        ReadOnly Property Fields As IFields
        Function Search(ByVal QueryFilter As QueryFilter, ByVal Recycling As Boolean) As ICursor
    End Interface

    Public Interface Table
        Inherits ITable
    End Interface

    Public Interface IFeatureClass
        ReadOnly Property ShapeType As esriGeometryType
        Function FindField(ByVal Name As String) As Integer
        Function GetFeature(ByVal ID As Integer) As IFeature
        Function CreateFeature() As IFeature
        Function Search(ByVal QueryFilter As QueryFilter, ByVal Recycling As Boolean) As IFeatureCursor
        Sub AddField(ByVal Field As IField)
    End Interface

    Public Interface IDataset
        ReadOnly Property Name As String
    End Interface

    Public Interface IDatasetName
        ReadOnly Property Name As String
    End Interface

    Public Interface IEnumDataset
        Function [Next]() As IDataset
    End Interface

    Public Interface IEnumDatasetName
        Function [Next]() As IDatasetName
    End Interface

    Public Interface IWorkspace
        ReadOnly Property Datasets(ByVal DatasetType As esriDatasetType) As IEnumDataset
        ReadOnly Property DatasetNames(ByVal DatasetType As esriDatasetType) As IEnumDatasetName
    End Interface

    Public Interface IFeatureWorkspace
        Function OpenFeatureClass(ByVal Name As String) As IFeatureClass
    End Interface

    Public Interface IWorkspaceFactory
        Function IsWorkspace(ByVal FileName As String) As Boolean
        Function OpenFromFile(ByVal FileName As String, ByVal hWnd As Integer) As IWorkspace
    End Interface

    Public Class Feature
        Implements IFeature
        Private ReadOnly Owner As FeatureClass
        ''' <summary>One value a field: the object ID first, then the shape, then the other fields.</summary>
        Friend Values() As Object

        Friend Sub New(ByVal owner As FeatureClass, ByVal oid As Integer)
            Me.Owner = owner
            Values = Enumerable.Repeat(Of Object)(DBNull.Value, owner.FieldList.Count).ToArray()
            Values(0) = oid
        End Sub

        Public ReadOnly Property HasOID As Boolean = True Implements IRow.HasOID

        Public ReadOnly Property OID As Integer Implements IRow.OID
            Get
                Return Values(0)
            End Get
        End Property

        Public ReadOnly Property Fields As IFields Implements IRow.Fields
            Get
                Return Owner
            End Get
        End Property

        Public Property Shape As IGeometry Implements IFeature.Shape
            Get
                Return TryCast(Values(1), IGeometry)
            End Get
            Set(ByVal value As IGeometry)
                Values(1) = value
            End Set
        End Property

        ''' <summary>Setting a value that the field's type cannot take throws.</summary>
        Public Property Value(ByVal Index As Integer) As Object Implements IRow.Value
            Get
                Return Values(Index)
            End Get
            Set(ByVal value As Object)
                Values(Index) = FeatureClass.Coerce(value, Owner.FieldList(Index).Type)
            End Set
        End Property

        ''' <summary>
        ''' Store rewrites the whole feature class file from memory. This also writes features made
        ''' by CreateFeature that were never stored, and changes made to other features. In
        ''' ArcObjects, Store writes only this one row.
        ''' </summary>
        Public Sub Store() Implements IRow.Store
            Owner.Save()
        End Sub
    End Class

    Friend Class Cursor
        Implements ICursor, IFeatureCursor
        Private ReadOnly Rows As IEnumerator(Of Feature)

        Friend Sub New(ByVal rows As IEnumerable(Of Feature))
            Me.Rows = rows.ToList().GetEnumerator()
        End Sub

        Public Function NextRow() As IRow Implements ICursor.NextRow
            Return NextFeature()
        End Function

        Public Function NextFeature() As IFeature Implements IFeatureCursor.NextFeature
            Return If(Rows.MoveNext(), Rows.Current, Nothing)
        End Function
    End Class

    ''' <summary>A feature class, read from its file when opened and written back by Store.</summary>
    Public Class FeatureClass
        Implements IFeatureClass, ITable, IDataset, IDatasetName, IFields
        Private Shared ReadOnly Inv As Globalization.CultureInfo = Globalization.CultureInfo.InvariantCulture
        Private ReadOnly FilePath As String
        Private ReadOnly Kind As esriGeometryType
        Friend ReadOnly FieldList As New List(Of FieldClass) From {
            New FieldClass With {.Name = "OBJECTID", .Type = esriFieldType.esriFieldTypeOID},
            New FieldClass With {.Name = "SHAPE", .Type = esriFieldType.esriFieldTypeGeometry}}
        Private ReadOnly Rows As New List(Of Feature)

        Friend Sub New(ByVal path As String)
            FilePath = path
            Dim feat As Feature = Nothing
            For Each line As String In IO.File.ReadAllLines(path)
                Dim cell() As String = line.Split(ControlChars.Tab)
                Select Case cell(0)
                    Case "TYPE"
                        Kind = [Enum].Parse(GetType(esriGeometryType), "esriGeometry" & cell(1))
                    Case "FIELD"
                        FieldList.Add(New FieldClass With {.Name = cell(1), .Type = [Enum].Parse(GetType(esriFieldType), "esriFieldType" & cell(2))})
                    Case "FEATURE"
                        feat = New Feature(Me, Integer.Parse(cell(1), Inv))
                        For i As Integer = 2 To cell.Length - 1
                            feat.Values(i) = If(cell(i) = "", DBNull.Value, Coerce(cell(i), FieldList(i).Type))
                        Next
                        Rows.Add(feat)
                    Case "PART"
                        Dim pts = cell.Skip(1).Select(Function(c) ReadPoint(c))
                        If Kind = esriGeometryType.esriGeometryPoint Then
                            feat.Shape = pts.First()
                        Else
                            If feat.Shape Is Nothing Then feat.Shape = If(Kind = esriGeometryType.esriGeometryPolygon, New Polygon, CType(New Polyline, IGeometry))
                            If TypeOf feat.Shape Is Polygon Then CType(feat.Shape, Polygon).Rings.Add(New Ring)
                            For Each pt As IPoint In pts
                                CType(feat.Shape, IPointCollection).AddPoint(pt)
                            Next
                        End If
                End Select
            Next
        End Sub

        Private Shared Function ReadPoint(ByVal text As String) As IPoint
            Dim xyz() As Double = text.Split(","c).Select(Function(s) Double.Parse(s, Inv)).ToArray()
            Return New Point With {.X = xyz(0), .Y = xyz(1), .Z = If(xyz.Length > 2, xyz(2), 0)}
        End Function

        Private Shared Function ToText(ByVal value As Object) As String
            Return If(TypeOf value Is Double, CDbl(value).ToString("R", Inv), Convert.ToString(value, Inv))
        End Function

        ''' <summary>The value as the field's type holds it; throws when it cannot be.</summary>
        Friend Shared Function Coerce(ByVal value As Object, ByVal type As esriFieldType) As Object
            If TypeOf value Is DBNull Then Return value
            Select Case type
                Case esriFieldType.esriFieldTypeString
                    Return Convert.ToString(value, Inv)
                Case esriFieldType.esriFieldTypeInteger, esriFieldType.esriFieldTypeOID
                    Return Convert.ToInt32(value, Inv)
                Case esriFieldType.esriFieldTypeDouble
                    Return Convert.ToDouble(value, Inv)
            End Select
            Return value
        End Function

        ''' <summary>Writes the feature class back to its file.</summary>
        Friend Sub Save()
            Dim tab As String = ControlChars.Tab
            Dim lines As New List(Of String) From {"TYPE" & tab & Kind.ToString().Substring("esriGeometry".Length)}
            For Each fld As FieldClass In FieldList.Skip(2)
                lines.Add("FIELD" & tab & fld.Name & tab & fld.Type.ToString().Substring("esriFieldType".Length))
            Next
            For Each feat As Feature In Rows
                lines.Add("FEATURE" & tab & String.Join(tab, feat.Values.Where(Function(v, i) i <> 1).Select(AddressOf ToText)))
                Dim parts As IEnumerable(Of List(Of IPoint)) = {}
                If TypeOf feat.Shape Is Polygon Then
                    parts = CType(feat.Shape, Polygon).Rings.Select(Function(r) r.Points)
                ElseIf TypeOf feat.Shape Is Polyline Then
                    parts = {CType(feat.Shape, Polyline).Points}
                ElseIf TypeOf feat.Shape Is IPoint Then
                    parts = {New List(Of IPoint) From {feat.Shape}}
                End If
                For Each part As List(Of IPoint) In parts
                    lines.Add("PART" & tab & String.Join(tab, part.Select(Function(p) ToText(p.X) & "," & ToText(p.Y) & "," & ToText(p.Z))))
                Next
            Next
            IO.File.WriteAllLines(FilePath, lines)
        End Sub

        ''' <summary>Grows the envelope to cover every feature's shape.</summary>
        Friend Sub AddExtentTo(ByVal box As Envelope)
            For Each feat As Feature In Rows.Where(Function(f) f.Shape IsNot Nothing)
                box.Include(Envelope.Around(feat.Shape))
            Next
        End Sub

        Public ReadOnly Property Name As String Implements IDataset.Name, IDatasetName.Name
            Get
                Return IO.Path.GetFileNameWithoutExtension(FilePath)
            End Get
        End Property

        Public ReadOnly Property ShapeType As esriGeometryType Implements IFeatureClass.ShapeType
            Get
                Return Kind
            End Get
        End Property

        Public ReadOnly Property Fields As IFields Implements ITable.Fields
            Get
                Return Me
            End Get
        End Property

        Public ReadOnly Property FieldCount As Integer Implements IFields.FieldCount
            Get
                Return FieldList.Count
            End Get
        End Property

        Public ReadOnly Property Field(ByVal Index As Integer) As IField Implements IFields.Field
            Get
                Return FieldList(Index)
            End Get
        End Property

        ''' <summary>The index of the field, the name's case ignored, or -1.</summary>
        Public Function FindField(ByVal Name As String) As Integer Implements IFeatureClass.FindField
            Return FieldList.FindIndex(Function(f) String.Equals(f.Name, Name, StringComparison.OrdinalIgnoreCase))
        End Function

        ''' <summary>Throws when no feature has the ID.</summary>
        Public Function GetFeature(ByVal ID As Integer) As IFeature Implements IFeatureClass.GetFeature
            Return Rows.First(Function(f) f.OID = ID)
        End Function

        ''' <summary>A new feature with the next object ID, kept in the file once stored.</summary>
        Public Function CreateFeature() As IFeature Implements IFeatureClass.CreateFeature
            Dim feat As New Feature(Me, If(Rows.Count = 0, 1, Rows.Max(Function(f) f.OID) + 1))
            Rows.Add(feat)
            Return feat
        End Function

        ''' <summary>Adds the field to every feature and to the file.</summary>
        Public Sub AddField(ByVal Field As IField) Implements IFeatureClass.AddField
            FieldList.Add(Field)
            For Each feat As Feature In Rows
                feat.Values = feat.Values.Concat({DBNull.Value}).ToArray()
            Next
            Save()
        End Sub

        Private Function Search(ByVal QueryFilter As QueryFilter) As Cursor
            Return New Cursor(Rows.Where(Function(f) Meets(f, QueryFilter)))
        End Function

        ''' <summary>
        ''' Recycling is ignored. Each row the cursor returns is the feature class's own Feature
        ''' object, so a change made through it is already in the class before Store. In ArcObjects,
        ''' a recycling cursor reuses one row object for every call.
        ''' </summary>
        Public Function SearchFeatures(ByVal QueryFilter As QueryFilter, ByVal Recycling As Boolean) As IFeatureCursor Implements IFeatureClass.Search
            Return Search(QueryFilter)
        End Function

        ''' <summary>
        ''' Recycling is ignored here too, as in SearchFeatures.
        ''' </summary>
        Public Function SearchRows(ByVal QueryFilter As QueryFilter, ByVal Recycling As Boolean) As ICursor Implements ITable.Search
            Return Search(QueryFilter)
        End Function

        ''' <summary>
        ''' A spatial filter keeps the features whose envelope meets its geometry's envelope; a where
        ''' clause has the one form "FIELD" = 'value', with '' standing for a quote.
        ''' </summary>
        Private Function Meets(ByVal feat As Feature, ByVal filter As QueryFilter) As Boolean
            Dim spatial As SpatialFilter = TryCast(filter, SpatialFilter)
            If spatial IsNot Nothing AndAlso spatial.Geometry IsNot Nothing Then
                ' The test compares only envelopes and ignores SpatialRel. A feature whose box
                ' overlaps the query's box passes even when the shapes themselves do not touch.
                ' ArcObjects tests the geometries under the given relation.
                If feat.Shape Is Nothing OrElse Not Envelope.Around(feat.Shape).Intersects(Envelope.Around(spatial.Geometry)) Then Return False
            End If
            If filter Is Nothing OrElse String.IsNullOrEmpty(filter.WhereClause) Then Return True
            Dim m As Text.RegularExpressions.Match = Text.RegularExpressions.Regex.Match(filter.WhereClause, "^\s*""(\w+)""\s*=\s*'(.*)'\s*$")
            ' Any where clause other than the one quoted-field equality form throws here.
            ' ArcObjects accepts general SQL where clauses.
            If Not m.Success Then Throw New ArgumentException("Unsupported where clause: " & filter.WhereClause)
            Dim i As Integer = FindField(m.Groups(1).Value)
            Return i >= 0 AndAlso ToText(feat.Values(i)) = m.Groups(2).Value.Replace("''", "'")
        End Function
    End Class
End Namespace

Namespace ESRI.ArcGIS.DataSourcesGDB
    Public Class FileGDBWorkspaceFactoryClass
        Implements ESRI.ArcGIS.Geodatabase.IWorkspaceFactory

        ''' <summary>True for an existing folder whose name ends in .gdb.</summary>
        Public Function IsWorkspace(ByVal FileName As String) As Boolean Implements Geodatabase.IWorkspaceFactory.IsWorkspace
            Return IO.Directory.Exists(FileName) AndAlso FileName.TrimEnd("/"c, "\"c).EndsWith(".gdb", StringComparison.OrdinalIgnoreCase)
        End Function

        Public Function OpenFromFile(ByVal FileName As String, ByVal hWnd As Integer) As Geodatabase.IWorkspace Implements Geodatabase.IWorkspaceFactory.OpenFromFile
            If Not IsWorkspace(FileName) Then Throw New IO.DirectoryNotFoundException("Not a file geodatabase: " & FileName)
            Return New FileGDBWorkspace(FileName)
        End Function
    End Class

    ''' <summary>The feature classes of a .gdb folder, in the order of their names.</summary>
    Friend Class FileGDBWorkspace
        Implements Geodatabase.IWorkspace, Geodatabase.IFeatureWorkspace, Geodatabase.IEnumDataset, Geodatabase.IEnumDatasetName
        Private ReadOnly Folder As String
        Private ReadOnly Pending As New Queue(Of Geodatabase.FeatureClass)

        Friend Sub New(ByVal folder As String)
            Me.Folder = folder
        End Sub

        Public Function OpenFeatureClass(ByVal Name As String) As Geodatabase.IFeatureClass Implements Geodatabase.IFeatureWorkspace.OpenFeatureClass
            Return New Geodatabase.FeatureClass(IO.Path.Combine(Folder, Name & ".fc"))
        End Function

        ''' <summary>Starts a new listing of the feature classes, which Next then gives one by one.</summary>
        Private Function List() As FileGDBWorkspace
            Dim listing As New FileGDBWorkspace(Folder)
            For Each file As String In IO.Directory.GetFiles(Folder, "*.fc").OrderBy(Function(f) f, StringComparer.Ordinal)
                listing.Pending.Enqueue(New Geodatabase.FeatureClass(file))
            Next
            Return listing
        End Function

        ''' <summary>
        ''' DatasetType is ignored, and every .fc file in the folder is listed. ArcObjects lists
        ''' only datasets of the asked type.
        ''' </summary>
        Public ReadOnly Property Datasets(ByVal DatasetType As Geodatabase.esriDatasetType) As Geodatabase.IEnumDataset Implements Geodatabase.IWorkspace.Datasets
            Get
                Return List()
            End Get
        End Property

        Public ReadOnly Property DatasetNames(ByVal DatasetType As Geodatabase.esriDatasetType) As Geodatabase.IEnumDatasetName Implements Geodatabase.IWorkspace.DatasetNames
            Get
                Return List()
            End Get
        End Property

        Public Function NextDataset() As Geodatabase.IDataset Implements Geodatabase.IEnumDataset.Next
            Return If(Pending.Count > 0, Pending.Dequeue(), Nothing)
        End Function

        Public Function NextName() As Geodatabase.IDatasetName Implements Geodatabase.IEnumDatasetName.Next
            Return NextDataset()
        End Function
    End Class
End Namespace
