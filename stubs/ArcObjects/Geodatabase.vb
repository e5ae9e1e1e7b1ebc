' Stand-in for ESRI ArcObjects (ESRI.ArcGIS.Geodatabase): the types and members the program calls.
' Vector data are real shapefiles and dBASE tables (NetTopologySuite.IO.Esri), held in memory while
' open. Members not yet given their behaviour throw NotImplementedException (see README).

Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesOleDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.NetworkAnalyst
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.esriSystem

Namespace ESRI.ArcGIS.Geodatabase

    Public Enum esriFieldType
        esriFieldTypeSmallInteger = 0
        esriFieldTypeInteger = 1
        esriFieldTypeSingle = 2
        esriFieldTypeDouble = 3
        esriFieldTypeString = 4
        esriFieldTypeDate = 5
        esriFieldTypeOID = 6
        esriFieldTypeGeometry = 7
        esriFieldTypeBlob = 8
        esriFieldTypeRaster = 9
        esriFieldTypeGUID = 10
        esriFieldTypeGlobalID = 11
        esriFieldTypeXML = 12
    End Enum

    Public Enum esriSpatialRelEnum
        esriSpatialRelUndefined = 0
        esriSpatialRelIntersects = 1
        esriSpatialRelEnvelopeIntersects = 2
        esriSpatialRelIndexIntersects = 3
        esriSpatialRelTouches = 4
        esriSpatialRelOverlaps = 5
        esriSpatialRelCrosses = 6
        esriSpatialRelWithin = 7
        esriSpatialRelContains = 8
        esriSpatialRelRelation = 9
    End Enum

    Public Enum esriDatasetType
        esriDTAny = 1
        esriDTContainer = 2
        esriDTGeo = 3
        esriDTFeatureDataset = 4
        esriDTFeatureClass = 5
        esriDTTable = 10
        esriDTRasterDataset = 12
        esriDTRasterBand = 13
        esriDTNetworkDataset = 19
    End Enum

    Public Enum esriFeatureType
        esriFTSimple = 1
    End Enum

    Public Enum esriSchemaLock
        esriSharedSchemaLock = 1
        esriExclusiveSchemaLock = 2
    End Enum

    Public Enum esriNetworkForwardStarBacktrack
        esriNFSBAllowBacktrack = 0
        esriNFSBNoBacktrack = 1
        esriNFSBAtDeadEndsOnly = 2
    End Enum

    Public Enum rstPixelType
        PT_UNKNOWN = -1
        PT_U1 = 0
        PT_U2 = 1
        PT_U4 = 2
        PT_UCHAR = 3
        PT_CHAR = 4
        PT_USHORT = 5
        PT_SHORT = 6
        PT_ULONG = 7
        PT_LONG = 8
        PT_FLOAT = 9
        PT_DOUBLE = 10
        PT_COMPLEX = 11
        PT_DCOMPLEX = 12
    End Enum

    Public Enum rstResamplingTypes
        RSP_NearestNeighbor = 0
        RSP_BilinearInterpolation = 1
        RSP_CubicConvolution = 2
        RSP_Majority = 3
    End Enum

    Public Enum esriRasterCompressionType
        esriRasterCompressionUnknown = 0
        esriRasterCompressionLZ77 = 1
    End Enum

    Public Interface IWorkspaceFactory
        Function OpenFromFile(fileName As String, hWnd As Integer) As IWorkspace
        Function Open(ConnectionProperties As IPropertySet, hWnd As Integer) As IWorkspace
        Function Create(parentDirectory As String, Name As String, ConnectionProperties As IPropertySet, hWnd As Integer) As IWorkspaceName
        Function IsWorkspace(fileName As String) As Boolean
    End Interface

    Public Interface IWorkspace
        ReadOnly Property DatasetNames(DatasetType As esriDatasetType) As IEnumDatasetName
        ReadOnly Property PathName() As String
    End Interface

    Public Interface IFeatureWorkspace
        Function OpenFeatureClass(Name As String) As IFeatureClass
        Function CreateFeatureClass(Name As String, Fields As IFields, CLSID As UID, EXTCLSID As UID, FeatureType As esriFeatureType, ShapeFieldName As String, ConfigKeyword As String) As IFeatureClass
        Function CreateFeatureDataset(Name As String, SpatialReference As ISpatialReference) As IFeatureDataset
        Function CreateTable(Name As String, Fields As IFields, CLSID As UID, EXTCLSID As UID, ConfigKeyword As String) As ITable
        Function OpenFeatureDataset(Name As String) As IFeatureDataset
        Function OpenTable(Name As String) As ITable
    End Interface

    Public Interface IWorkspaceEdit
        Function IsBeingEdited() As Boolean
        Sub StartEditing(withUndoRedo As Boolean)
        Sub StartEditOperation()
        Sub StopEditOperation()
        Sub StopEditing(saveEdits As Boolean)
    End Interface

    Public Interface IWorkspaceName
        Property PathName() As String
    End Interface

    Public Interface IDatasetName
        Property WorkspaceName() As IWorkspaceName
        ReadOnly Property Category() As String
        Property Name() As String
    End Interface

    Public Interface IFeatureDatasetName2
        Inherits IDatasetName
    End Interface

    Public Interface IEnumDatasetName
        Function [Next]() As IDatasetName
    End Interface

    Public Interface IDataset
        ReadOnly Property Name() As String
        ReadOnly Property Workspace() As IWorkspace
        Function Copy(copyName As String, copyWorkspace As IWorkspace) As IDataset
    End Interface

    Public Interface IGeoDataset
        ReadOnly Property Extent() As IEnvelope
        ReadOnly Property SpatialReference() As ISpatialReference
    End Interface

    Public Interface ISchemaLock
        Sub ChangeSchemaLock(schemaLock As esriSchemaLock)
    End Interface

    Public Interface IFeatureClassLoad
        Property LoadOnlyMode() As Boolean
    End Interface

    Public Interface IField
        ReadOnly Property Length() As Integer
        ReadOnly Property Type() As esriFieldType
        ReadOnly Property Name() As String
        ReadOnly Property GeometryDef() As IGeometryDef
    End Interface

    Public Interface IFieldEdit
        Property Name() As String
        Property Type() As esriFieldType
        Property IsNullable() As Boolean
        Property AliasName() As String
        Property GeometryDef() As IGeometryDef
        Property Length() As Integer
        Property Editable() As Boolean
        Property Precision() As Integer
    End Interface

    Public Interface IFields
        ReadOnly Property Field(Index As Integer) As IField
        ReadOnly Property FieldCount() As Integer
        Function FindField(Name As String) As Integer
    End Interface

    Public Interface IFieldsEdit
        Property Field(Index As Integer) As IField
        Property FieldCount() As Integer
        Sub AddField(Field As IField)
    End Interface

    Public Interface IGeometryDef
        ReadOnly Property GeometryType() As esriGeometryType
    End Interface

    Public Interface IGeometryDefEdit
        Property GeometryType() As esriGeometryType
        Property SpatialReference() As ISpatialReference
        Property HasM() As Boolean
        Property HasZ() As Boolean
        Property AvgNumPoints() As Integer
        Property GridCount() As Integer
        Property GridSize(Index As Integer) As Double
    End Interface

    Public Interface IClass
        Function FindField(Name As String) As Integer
        ReadOnly Property Fields() As IFields
        Sub DeleteField(Field As IField)
        ReadOnly Property OIDFieldName() As String
        Sub AddField(Field As IField)
        ReadOnly Property HasOID() As Boolean
    End Interface

    Public Interface IObjectClass
        Inherits IClass
    End Interface

    Public Interface ITable
        Inherits IClass
        Function RowCount(QueryFilter As IQueryFilter) As Integer
        Function Search(QueryFilter As IQueryFilter, Recycling As Boolean) As ICursor
        Sub DeleteSearchedRows(QueryFilter As IQueryFilter)
        Function Update(QueryFilter As IQueryFilter, Recycling As Boolean) As ICursor
        Function Insert(useBuffering As Boolean) As ICursor
        Function CreateRowBuffer() As IRowBuffer
    End Interface

    Public Interface IFeatureClass
        Inherits IObjectClass
        Function Insert(useBuffering As Boolean) As IFeatureCursor
        Function CreateFeatureBuffer() As IFeatureBuffer
        ReadOnly Property ShapeType() As esriGeometryType
        Function FeatureCount(QueryFilter As IQueryFilter) As Integer
        Function Update(filter As IQueryFilter, Recycling As Boolean) As IFeatureCursor
        Function Search(filter As IQueryFilter, Recycling As Boolean) As IFeatureCursor
        ReadOnly Property ShapeFieldName() As String
        Function CreateFeature() As IFeature
    End Interface

    Public Interface IRowBuffer
        Property Value(Index As Integer) As Object
        ReadOnly Property Fields() As IFields
    End Interface

    Public Interface IRow
        Inherits IRowBuffer
        Sub Store()
        Sub Delete()
        ReadOnly Property Table() As ITable
    End Interface

    Public Interface IObject
        Inherits IRow
    End Interface

    Public Interface IFeature
        Inherits IObject
        Property Shape() As IGeometry
        ReadOnly Property ShapeCopy() As IGeometry
        ReadOnly Property Extent() As IEnvelope
    End Interface

    Public Interface IFeatureBuffer
        Inherits IRowBuffer
        Property Shape() As IGeometry
    End Interface

    Public Interface IRowSubtypes
        Sub InitDefaultValues()
    End Interface

    Public Interface ICursor
        Function NextRow() As IRow
        Sub UpdateRow(Row As IRow)
        Sub Flush()
        Function InsertRow(buffer As IRowBuffer) As Object
    End Interface

    Public Interface IFeatureCursor
        Function NextFeature() As IFeature
        Sub Flush()
        Function InsertFeature(buffer As IFeatureBuffer) As Object
        Sub UpdateFeature(feature As IFeature)
    End Interface

    Public Interface IQueryFilter
        Property WhereClause() As String
        Sub AddField(fieldName As String)
    End Interface

    Public Interface IQueryFilter2
        Inherits IQueryFilter
    End Interface

    Public Interface ISpatialFilter
        Inherits IQueryFilter
        Property Geometry() As IGeometry
        Property SpatialRel() As esriSpatialRelEnum
        Property GeometryField() As String
    End Interface

    Public Interface ISelectionSet
        Sub Search(QueryFilter As IQueryFilter, Recycling As Boolean, ByRef Cursor As ICursor)
        ReadOnly Property Count() As Integer
    End Interface

    Public Interface ISelectionSet2
        Inherits ISelectionSet
        Sub Update(QueryFilter As IQueryFilter, Recycling As Boolean, ByRef Cursor As ICursor)
    End Interface

    Public Interface IDataStatistics
        ReadOnly Property UniqueValueCount() As Integer
        Property Field() As String
        Property Cursor() As ICursor
        ReadOnly Property UniqueValues() As System.Collections.IEnumerator
    End Interface

    Public Interface IFeatureDataset
        Function CreateFeatureClass(Name As String, Fields As IFields, CLSID As UID, EXTCLSID As UID, FeatureType As esriFeatureType, ShapeFieldName As String, ConfigKeyword As String) As IFeatureClass
    End Interface

    Public Interface IFeatureClassContainer
        ReadOnly Property Classes() As IEnumFeatureClass
    End Interface

    Public Interface IEnumFeatureClass
        Function [Next]() As IFeatureClass
    End Interface

    Public Interface IFeatureDatasetExtension
    End Interface

    Public Interface IFeatureDatasetExtensionContainer
        Function FindExtension(datasetType As esriDatasetType) As IFeatureDatasetExtension
    End Interface

    Public Interface IDatasetContainer2
        ReadOnly Property DatasetByName(datasetType As esriDatasetType, Name As String) As IDataset
    End Interface

    Public Interface IDatasetComponent
        ReadOnly Property DataElement() As Object
    End Interface

    Public Interface INetworkDataset
    End Interface

    Public Interface IDENetworkDataset
    End Interface

    Public Interface IPnt
        Sub SetCoords(dX As Double, dY As Double)
        Property X() As Double
        Property Y() As Double
    End Interface

    Public Interface IPixelBlock
        Function GetVal(plane As Integer, X As Integer, Y As Integer) As Object
        Property SafeArray(plane As Integer) As Object
    End Interface

    Public Interface IRaster
    End Interface

    Public Interface IRasterDataset
        ReadOnly Property CompleteName() As String
        Function CreateDefaultRaster() As IRaster
    End Interface

    Public Interface IRasterDataset2
        Inherits IRasterDataset
        Function CreateFullRaster() As IRaster
    End Interface

    Public Interface IRasterDatasetEdit2
        Sub BuildAttributeTable()
    End Interface

    Public Interface IRasterStorageDef
        Property CellSize() As IPnt
        Property CompressionType() As esriRasterCompressionType
        Property PyramidLevel() As Integer
        Property PyramidResampleType() As rstResamplingTypes
    End Interface

    Public Interface IRasterDef
        Property Description() As String
        Property SpatialReference() As ISpatialReference
    End Interface

    Public Interface IUniqueValues
        ReadOnly Property Count() As Integer
        ReadOnly Property UniqueValue(Index As Integer) As Object
    End Interface

    Public Interface ISaveAs
        Function SaveAs(Name As String, Workspace As IWorkspace, Format As String) As IDataset
    End Interface

    ' ------------------------------------------------------------------------------------------
    ' Vector data. A feature class is a shapefile (.shp/.shx/.dbf, .prj beside it) and a table a
    ' dBASE file, read and written with NetTopologySuite.IO.Esri. A shapefile folder is a
    ' workspace; a ".gdb" folder is the stand-in's own geodatabase layout: a shapefile per feature
    ' class, a dBASE file per table and a subfolder per feature dataset. A class is held in
    ' memory while open, shared by every handle on it (HeldTable.Open caches it by its full
    ' path), and written back on Flush, at the end of an update cursor, on Store and Delete, at
    ' the end of an edit session and on a schema change (inside an edit session, only at its
    ' end). The object ID field comes first (FID from 0 for shapefiles, OID for dBASE tables,
    ' OBJECTID from 1 in a geodatabase), the shape field second.
    ' ------------------------------------------------------------------------------------------

    Public Class Field
        Implements IField, IFieldEdit, IClone
        Friend FName As String = ""
        Friend FAlias As String = ""
        Friend FType As esriFieldType = esriFieldType.esriFieldTypeSmallInteger
        Friend FLength As Integer
        Friend FPrecision As Integer
        Friend FScale As Integer
        Friend FNullable As Boolean = True
        Friend FEditable As Boolean = True
        Friend FGeometryDef As IGeometryDef

        Public Property Length() As Integer Implements IField.Length, IFieldEdit.Length
            Get
                Return FLength
            End Get
            Set(newValue As Integer)
                FLength = newValue
            End Set
        End Property
        Public Property Type() As esriFieldType Implements IField.Type, IFieldEdit.Type
            Get
                Return FType
            End Get
            Set(newValue As esriFieldType)
                FType = newValue
            End Set
        End Property
        Public Property Name() As String Implements IField.Name, IFieldEdit.Name
            Get
                Return FName
            End Get
            Set(newValue As String)
                FName = newValue
            End Set
        End Property
        Public Property GeometryDef() As IGeometryDef Implements IField.GeometryDef, IFieldEdit.GeometryDef
            Get
                Return FGeometryDef
            End Get
            Set(newValue As IGeometryDef)
                FGeometryDef = newValue
            End Set
        End Property
        Public Property IsNullable() As Boolean Implements IFieldEdit.IsNullable
            Get
                Return FNullable
            End Get
            Set(newValue As Boolean)
                FNullable = newValue
            End Set
        End Property
        Public Property AliasName() As String Implements IFieldEdit.AliasName
            Get
                Return If(FAlias = "", FName, FAlias)
            End Get
            Set(newValue As String)
                FAlias = newValue
            End Set
        End Property
        Public Property Editable() As Boolean Implements IFieldEdit.Editable
            Get
                Return FEditable
            End Get
            Set(newValue As Boolean)
                FEditable = newValue
            End Set
        End Property
        Public Property Precision() As Integer Implements IFieldEdit.Precision
            Get
                Return FPrecision
            End Get
            Set(newValue As Integer)
                FPrecision = newValue
            End Set
        End Property
        Public Function Clone() As IClone Implements IClone.Clone
            Return DirectCast(MemberwiseClone(), IClone)
        End Function
        Public Function IsEqual(other As IClone) As Boolean Implements IClone.IsEqual
            Dim f = TryCast(other, Field)
            Return f IsNot Nothing AndAlso f.FName = FName AndAlso f.FType = FType AndAlso f.FLength = FLength
        End Function
    End Class

    Public Class FieldClass
        Inherits Field
    End Class

    Public Class Fields
        Implements IFields, IFieldsEdit, IClone
        Friend Items As New List(Of IField)

        Public Property Field(Index As Integer) As IField Implements IFields.Field, IFieldsEdit.Field
            Get
                Return Items(Index)
            End Get
            Set(newValue As IField)
                Items(Index) = newValue
            End Set
        End Property
        Public Property FieldCount() As Integer Implements IFields.FieldCount, IFieldsEdit.FieldCount
            Get
                Return Items.Count
            End Get
            Set(newValue As Integer)
                While Items.Count < newValue
                    Items.Add(Nothing)
                End While
                If Items.Count > newValue Then Items.RemoveRange(newValue, Items.Count - newValue)
            End Set
        End Property
        ''' <summary>The index of the field of that name, in any case; -1 when there is none.</summary>
        Public Function FindField(Name As String) As Integer Implements IFields.FindField
            If Name Is Nothing Then Return -1
            For i As Integer = 0 To Items.Count - 1
                If Items(i) IsNot Nothing AndAlso String.Equals(Items(i).Name, Name.Trim(), StringComparison.OrdinalIgnoreCase) Then Return i
            Next
            Return -1
        End Function
        Public Sub AddField(Field As IField) Implements IFieldsEdit.AddField
            Items.Add(Field)
        End Sub
        Public Function Clone() As IClone Implements IClone.Clone
            Dim c As New FieldsClass
            c.Items = Items.Select(Function(f) If(f Is Nothing, Nothing, DirectCast(DirectCast(f, IClone).Clone(), IField))).ToList()
            Return c
        End Function
        Public Function IsEqual(other As IClone) As Boolean Implements IClone.IsEqual
            Dim o = TryCast(other, Fields)
            Return o IsNot Nothing AndAlso o.Items.Count = Items.Count AndAlso Enumerable.Range(0, Items.Count).All(Function(i) DirectCast(Items(i), IClone).IsEqual(DirectCast(o.Items(i), IClone)))
        End Function
    End Class

    Public Class FieldsClass
        Inherits Fields
    End Class

    Public Class GeometryDef
        Implements IGeometryDef, IGeometryDefEdit
        Friend GType As esriGeometryType = esriGeometryType.esriGeometryPolygon
        Friend SR As ISpatialReference
        Friend M, Z As Boolean
        Friend AvgPoints As Integer
        Friend Grids As New List(Of Double)

        Public Property GeometryType() As esriGeometryType Implements IGeometryDef.GeometryType, IGeometryDefEdit.GeometryType
            Get
                Return GType
            End Get
            Set(newValue As esriGeometryType)
                GType = newValue
            End Set
        End Property
        Public Property SpatialReference() As ISpatialReference Implements IGeometryDefEdit.SpatialReference
            Get
                Return SR
            End Get
            Set(newValue As ISpatialReference)
                SR = newValue
            End Set
        End Property
        Public Property HasM() As Boolean Implements IGeometryDefEdit.HasM
            Get
                Return M
            End Get
            Set(newValue As Boolean)
                M = newValue
            End Set
        End Property
        Public Property HasZ() As Boolean Implements IGeometryDefEdit.HasZ
            Get
                Return Z
            End Get
            Set(newValue As Boolean)
                Z = newValue
            End Set
        End Property
        Public Property AvgNumPoints() As Integer Implements IGeometryDefEdit.AvgNumPoints
            Get
                Return AvgPoints
            End Get
            Set(newValue As Integer)
                AvgPoints = newValue
            End Set
        End Property
        Public Property GridCount() As Integer Implements IGeometryDefEdit.GridCount
            Get
                Return Grids.Count
            End Get
            Set(newValue As Integer)
                While Grids.Count < newValue
                    Grids.Add(0)
                End While
                If Grids.Count > newValue Then Grids.RemoveRange(newValue, Grids.Count - newValue)
            End Set
        End Property
        Public Property GridSize(Index As Integer) As Double Implements IGeometryDefEdit.GridSize
            Get
                Return Grids(Index)
            End Get
            Set(newValue As Double)
                If Index >= Grids.Count Then GridCount = Index + 1
                Grids(Index) = newValue
            End Set
        End Property
    End Class

    Public Class GeometryDefClass
        Inherits GeometryDef
    End Class

    Public Class QueryFilter
        Implements IQueryFilter2
        Friend Where As String = ""
        Friend SubFields As New List(Of String)

        Public Property WhereClause() As String Implements IQueryFilter.WhereClause
            Get
                Return Where
            End Get
            Set(newValue As String)
                Where = If(newValue, "")
            End Set
        End Property
        Public Sub AddField(fieldName As String) Implements IQueryFilter.AddField
            SubFields.Add(fieldName)
        End Sub
    End Class

    Public Class QueryFilterClass
        Inherits QueryFilter
    End Class

    Public Class SpatialFilter
        Implements ISpatialFilter
        Friend Where As String = ""
        Friend Shape As IGeometry
        Friend Relation As esriSpatialRelEnum = esriSpatialRelEnum.esriSpatialRelUndefined
        Friend ShapeField As String = ""

        Public Property WhereClause() As String Implements IQueryFilter.WhereClause
            Get
                Return Where
            End Get
            Set(newValue As String)
                Where = If(newValue, "")
            End Set
        End Property
        Public Sub AddField(fieldName As String) Implements IQueryFilter.AddField
        End Sub
        Public Property Geometry() As IGeometry Implements ISpatialFilter.Geometry
            Get
                Return Shape
            End Get
            Set(newValue As IGeometry)
                Shape = newValue
            End Set
        End Property
        Public Property SpatialRel() As esriSpatialRelEnum Implements ISpatialFilter.SpatialRel
            Get
                Return Relation
            End Get
            Set(newValue As esriSpatialRelEnum)
                Relation = newValue
            End Set
        End Property
        Public Property GeometryField() As String Implements ISpatialFilter.GeometryField
            Get
                Return ShapeField
            End Get
            Set(newValue As String)
                ShapeField = newValue
            End Set
        End Property
    End Class

    Public Class SpatialFilterClass
        Inherits SpatialFilter
    End Class

    ''' <summary>The unique values of one field over the rows a cursor returns (nulls left out).</summary>
    Public Class DataStatistics
        Implements IDataStatistics
        Private FieldName As String = ""
        Private Source As ICursor
        Private Values As List(Of Object)

        Private Function Collect() As List(Of Object)
            If Values Is Nothing Then
                Values = New List(Of Object)
                Dim seen As New HashSet(Of Object)
                Dim r = Source.NextRow()
                Dim i As Integer = -1
                While r IsNot Nothing
                    If i < 0 Then i = r.Fields.FindField(FieldName)
                    If i < 0 Then Throw New ArgumentException("The field was not found: " & FieldName)
                    Dim v = r.Value(i)
                    If v IsNot Nothing AndAlso Not IsDBNull(v) AndAlso seen.Add(v) Then Values.Add(v)
                    r = Source.NextRow()
                End While
            End If
            Return Values
        End Function
        Public ReadOnly Property UniqueValueCount() As Integer Implements IDataStatistics.UniqueValueCount
            Get
                Return Collect().Count
            End Get
        End Property
        Public Property Field() As String Implements IDataStatistics.Field
            Get
                Return FieldName
            End Get
            Set(newValue As String)
                FieldName = newValue
                Values = Nothing
            End Set
        End Property
        Public Property Cursor() As ICursor Implements IDataStatistics.Cursor
            Get
                Return Source
            End Get
            Set(newValue As ICursor)
                Source = newValue
                Values = Nothing
            End Set
        End Property
        Public ReadOnly Property UniqueValues() As System.Collections.IEnumerator Implements IDataStatistics.UniqueValues
            Get
                Return Collect().GetEnumerator()
            End Get
        End Property
    End Class

    Public Class DataStatisticsClass
        Inherits DataStatistics
    End Class

    ''' <summary>A folder of shapefiles and dBASE tables, or a ".gdb" folder in the stand-in's layout.</summary>
    Public Class Workspace
        Implements IWorkspace, IFeatureWorkspace, IWorkspaceEdit, IDataset
        Friend Folder As String
        Friend IsGdb As Boolean
        Friend Editing As Boolean
        Private Shared ReadOnly Opened As New Dictionary(Of String, Workspace)

        ''' <summary>The one workspace object for a folder (as ArcObjects hands out one per path).</summary>
        Friend Shared Function Open(path As String, gdb As Boolean) As Workspace
            Dim p = StandInPaths.Normalize(path)
            If Not System.IO.Directory.Exists(p) Then Throw New System.IO.DirectoryNotFoundException("The workspace does not exist: " & path)
            SyncLock Opened
                Dim ws As Workspace = Nothing
                If Not Opened.TryGetValue(p, ws) Then
                    ws = New Workspace With {.Folder = p, .IsGdb = gdb}
                    Opened(p) = ws
                End If
                Return ws
            End SyncLock
        End Function

        Private Function BaseName(name As String) As String
            Dim n = name.Trim()
            For Each ext In {".shp", ".dbf"}
                If n.EndsWith(ext, StringComparison.OrdinalIgnoreCase) Then n = n.Substring(0, n.Length - 4)
            Next
            Return n
        End Function
        ''' <summary>Where a class of that name lies: this folder, or (in a geodatabase) a feature dataset's.</summary>
        Friend Function FindClassFile(name As String, ext As String) As String
            Dim here = System.IO.Path.Combine(Folder, BaseName(name) & ext)
            If System.IO.File.Exists(here) OrElse Not IsGdb Then Return here
            For Each d In System.IO.Directory.GetDirectories(Folder).OrderBy(Function(x) x)
                Dim there = System.IO.Path.Combine(d, BaseName(name) & ext)
                If System.IO.File.Exists(there) Then Return there
            Next
            Return here
        End Function
        Friend Function FullName() As IWorkspaceName
            Return New WorkspaceName With {.Path = Folder, .Gdb = IsGdb}
        End Function

        Public ReadOnly Property DatasetNames(DatasetType As esriDatasetType) As IEnumDatasetName Implements IWorkspace.DatasetNames
            Get
                Dim names As New List(Of IDatasetName)
                Dim wsName As New WorkspaceName With {.Path = Folder, .Gdb = IsGdb}
                Dim anyType = DatasetType = esriDatasetType.esriDTAny
                If anyType OrElse DatasetType = esriDatasetType.esriDTFeatureClass Then
                    For Each f In System.IO.Directory.GetFiles(Folder, "*.shp").OrderBy(Function(x) x)
                        names.Add(New DatasetName With {.DSName = System.IO.Path.GetFileNameWithoutExtension(f), .DSCategory = If(IsGdb, "File Geodatabase Feature Class", "Shapefile Feature Class"), .WSName = wsName, .DSType = esriDatasetType.esriDTFeatureClass})
                    Next
                End If
                If anyType OrElse DatasetType = esriDatasetType.esriDTTable Then
                    For Each f In System.IO.Directory.GetFiles(Folder, "*.dbf").OrderBy(Function(x) x)
                        If System.IO.File.Exists(System.IO.Path.ChangeExtension(f, ".shp")) Then Continue For
                        names.Add(New DatasetName With {.DSName = System.IO.Path.GetFileNameWithoutExtension(f), .DSCategory = If(IsGdb, "File Geodatabase Table", "dBASE Table"), .WSName = wsName, .DSType = esriDatasetType.esriDTTable})
                    Next
                End If
                If IsGdb AndAlso (anyType OrElse DatasetType = esriDatasetType.esriDTFeatureDataset) Then
                    For Each d In System.IO.Directory.GetDirectories(Folder).OrderBy(Function(x) x)
                        names.Add(New DatasetName With {.DSName = System.IO.Path.GetFileName(d), .DSCategory = "File Geodatabase Feature Dataset", .WSName = wsName, .DSType = esriDatasetType.esriDTFeatureDataset})
                    Next
                End If
                Return New EnumDatasetName(names)
            End Get
        End Property
        Public ReadOnly Property PathName() As String Implements IWorkspace.PathName
            Get
                Return Folder
            End Get
        End Property
        Public Function OpenFeatureClass(Name As String) As IFeatureClass Implements IFeatureWorkspace.OpenFeatureClass
            Dim path = FindClassFile(Name, ".shp")
            If Not System.IO.File.Exists(path) Then Throw New System.IO.FileNotFoundException("The feature class does not exist: " & Name, path)
            Return DirectCast(HeldTable.Open(path, Me), IFeatureClass)
        End Function
        Public Function CreateFeatureClass(Name As String, Fields As IFields, CLSID As UID, EXTCLSID As UID, FeatureType As esriFeatureType, ShapeFieldName As String, ConfigKeyword As String) As IFeatureClass Implements IFeatureWorkspace.CreateFeatureClass
            Return DirectCast(HeldTable.Create(System.IO.Path.Combine(Folder, BaseName(Name) & ".shp"), Me, Fields, ShapeFieldName), IFeatureClass)
        End Function
        Public Function CreateFeatureDataset(Name As String, SpatialReference As ISpatialReference) As IFeatureDataset Implements IFeatureWorkspace.CreateFeatureDataset
            If Not IsGdb Then Throw New NotSupportedException("Feature datasets live in geodatabases, not in a folder of shapefiles.")
            Dim d = System.IO.Path.Combine(Folder, Name)
            If System.IO.Directory.Exists(d) Then Throw New InvalidOperationException("The feature dataset already exists: " & Name)
            System.IO.Directory.CreateDirectory(d)
            Dim wkt = SpatialReferences.WktOf(SpatialReference)
            If wkt IsNot Nothing Then System.IO.File.WriteAllText(System.IO.Path.Combine(d, Name & ".prj"), wkt)
            Return New FeatureDataset(Me, d)
        End Function
        Public Function CreateTable(Name As String, Fields As IFields, CLSID As UID, EXTCLSID As UID, ConfigKeyword As String) As ITable Implements IFeatureWorkspace.CreateTable
            Return HeldTable.Create(System.IO.Path.Combine(Folder, BaseName(Name) & ".dbf"), Me, Fields, Nothing)
        End Function
        Public Function OpenFeatureDataset(Name As String) As IFeatureDataset Implements IFeatureWorkspace.OpenFeatureDataset
            Dim d = System.IO.Path.Combine(Folder, Name)
            If Not IsGdb OrElse Not System.IO.Directory.Exists(d) Then Throw New System.IO.DirectoryNotFoundException("The feature dataset does not exist: " & Name)
            Return New FeatureDataset(Me, d)
        End Function
        ''' <summary>A table by name: the shapefile of that name where there is one, else its dBASE file.</summary>
        Public Function OpenTable(Name As String) As ITable Implements IFeatureWorkspace.OpenTable
            Dim shp = FindClassFile(Name, ".shp")
            If System.IO.File.Exists(shp) Then Return HeldTable.Open(shp, Me)
            Dim dbf = FindClassFile(Name, ".dbf")
            If System.IO.File.Exists(dbf) Then Return HeldTable.Open(dbf, Me)
            Throw New System.IO.FileNotFoundException("The table does not exist: " & Name, dbf)
        End Function
        Public Function IsBeingEdited() As Boolean Implements IWorkspaceEdit.IsBeingEdited
            Return Editing
        End Function
        Public Sub StartEditing(withUndoRedo As Boolean) Implements IWorkspaceEdit.StartEditing
            Editing = True
        End Sub
        Public Sub StartEditOperation() Implements IWorkspaceEdit.StartEditOperation
        End Sub
        Public Sub StopEditOperation() Implements IWorkspaceEdit.StopEditOperation
        End Sub
        ''' <summary>Ends the session: its edits are written (saveEdits) or read back from the files.</summary>
        Public Sub StopEditing(saveEdits As Boolean) Implements IWorkspaceEdit.StopEditing
            Editing = False
            For Each t In HeldTable.HeldIn(Me)
                If Not t.Dirty Then Continue For
                If saveEdits Then t.Save() Else t.Load()
            Next
        End Sub
        Public ReadOnly Property Name() As String Implements IDataset.Name
            Get
                Return System.IO.Path.GetFileName(Folder)
            End Get
        End Property
        Public ReadOnly Property Workspace() As IWorkspace Implements IDataset.Workspace
            Get
                Return Me
            End Get
        End Property
        Public Function Copy(copyName As String, copyWorkspace As IWorkspace) As IDataset Implements IDataset.Copy
            Throw NotYet()
        End Function
    End Class

    Friend Class WorkspaceName
        Implements IWorkspaceName, IName
        Friend Path As String
        Friend Gdb As Boolean
        Public Property PathName() As String Implements IWorkspaceName.PathName
            Get
                Return Path
            End Get
            Set(newValue As String)
                Path = newValue
            End Set
        End Property
        Public Function Open() As Object Implements IName.Open
            Return Workspace.Open(Path, Gdb)
        End Function
    End Class

    Friend Class DatasetName
        Implements IFeatureDatasetName2, IName
        Friend DSName As String
        Friend DSCategory As String
        Friend DSType As esriDatasetType
        Friend WSName As IWorkspaceName
        Public Property WorkspaceName() As IWorkspaceName Implements IDatasetName.WorkspaceName
            Get
                Return WSName
            End Get
            Set(newValue As IWorkspaceName)
                WSName = newValue
            End Set
        End Property
        Public ReadOnly Property Category() As String Implements IDatasetName.Category
            Get
                Return DSCategory
            End Get
        End Property
        Public Property Name() As String Implements IDatasetName.Name
            Get
                Return DSName
            End Get
            Set(newValue As String)
                DSName = newValue
            End Set
        End Property
        Public Function Open() As Object Implements IName.Open
            Dim ws = DirectCast(DirectCast(WSName, IName).Open(), Workspace)
            Select Case DSType
                Case esriDatasetType.esriDTFeatureClass : Return ws.OpenFeatureClass(DSName)
                Case esriDatasetType.esriDTFeatureDataset : Return ws.OpenFeatureDataset(DSName)
                Case Else : Return ws.OpenTable(DSName)
            End Select
        End Function
    End Class

    Friend Class EnumDatasetName
        Implements IEnumDatasetName
        Private ReadOnly Items As List(Of IDatasetName)
        Private Index As Integer
        Friend Sub New(items As List(Of IDatasetName))
            Me.Items = items
        End Sub
        Public Function [Next]() As IDatasetName Implements IEnumDatasetName.[Next]
            If Index >= Items.Count Then Return Nothing
            Index += 1
            Return Items(Index - 1)
        End Function
    End Class

    ''' <summary>A feature dataset: a subfolder of a ".gdb" folder, its spatial reference in a .prj of its name.</summary>
    Friend Class FeatureDataset
        Implements IFeatureDataset, IFeatureClassContainer, IDataset, IGeoDataset, IFeatureDatasetExtensionContainer
        Private ReadOnly WS As Workspace
        Private ReadOnly Folder As String
        Friend Sub New(ws As Workspace, folder As String)
            Me.WS = ws
            Me.Folder = folder
        End Sub
        Private Function Classes() As List(Of IFeatureClass)
            Return System.IO.Directory.GetFiles(Folder, "*.shp").OrderBy(Function(x) x).Select(Function(f) DirectCast(HeldTable.Open(f, WS), IFeatureClass)).ToList()
        End Function
        Public Function CreateFeatureClass(Name As String, Fields As IFields, CLSID As UID, EXTCLSID As UID, FeatureType As esriFeatureType, ShapeFieldName As String, ConfigKeyword As String) As IFeatureClass Implements IFeatureDataset.CreateFeatureClass
            Return DirectCast(HeldTable.Create(System.IO.Path.Combine(Folder, Name & ".shp"), WS, Fields, ShapeFieldName), IFeatureClass)
        End Function
        Public ReadOnly Property ClassEnumeration() As IEnumFeatureClass Implements IFeatureClassContainer.Classes
            Get
                Return New EnumFeatureClass(Classes())
            End Get
        End Property
        Public ReadOnly Property Name() As String Implements IDataset.Name
            Get
                Return System.IO.Path.GetFileName(Folder)
            End Get
        End Property
        Public ReadOnly Property Workspace() As IWorkspace Implements IDataset.Workspace
            Get
                Return WS
            End Get
        End Property
        Public Function Copy(copyName As String, copyWorkspace As IWorkspace) As IDataset Implements IDataset.Copy
            Throw NotYet()
        End Function
        Public ReadOnly Property Extent() As IEnvelope Implements IGeoDataset.Extent
            Get
                Dim e As New EnvelopeClass
                For Each fc In Classes()
                    Dim x = DirectCast(fc, IGeoDataset).Extent
                    If Not x.IsEmpty Then e.Include(x.XMin, x.YMin) : e.Include(x.XMax, x.YMax)
                Next
                e.SpatialReference = SpatialReference
                Return e
            End Get
        End Property
        Public ReadOnly Property SpatialReference() As ISpatialReference Implements IGeoDataset.SpatialReference
            Get
                Return SpatialReferences.FromPrjFile(System.IO.Path.Combine(Folder, Name & ".prj"))
            End Get
        End Property
        ''' <summary>Its network datasets (NetworkAnalyst.vb).</summary>
        Public Function FindExtension(datasetType As esriDatasetType) As IFeatureDatasetExtension Implements IFeatureDatasetExtensionContainer.FindExtension
            Return If(datasetType = esriDatasetType.esriDTNetworkDataset, New NetworkDatasetContainer(WS, Folder), Nothing)
        End Function
    End Class

    Friend Class EnumFeatureClass
        Implements IEnumFeatureClass
        Private ReadOnly Items As List(Of IFeatureClass)
        Private Index As Integer
        Friend Sub New(items As List(Of IFeatureClass))
            Me.Items = items
        End Sub
        Public Function [Next]() As IFeatureClass Implements IEnumFeatureClass.[Next]
            If Index >= Items.Count Then Return Nothing
            Index += 1
            Return Items(Index - 1)
        End Function
    End Class

    ''' <summary>One row held in memory: object ID, values in field order, shape.</summary>
    Friend Class HeldRow
        Friend OID As Integer
        Friend Values As Object()
        Friend Shape As IGeometry
        Friend Deleted As Boolean
        Private NtsShape As NetTopologySuite.Geometries.Geometry
        ''' <summary>The shape as NetTopologySuite's (made valid), kept until the shape changes.</summary>
        Friend Function Nts() As NetTopologySuite.Geometries.Geometry
            If NtsShape Is Nothing Then NtsShape = If(Shape Is Nothing, NetTopologySuite.Geometries.GeometryCollection.Empty, NtsBridge.ToNtsValid(Shape))
            Return NtsShape
        End Function
        Friend Sub ShapeChanged()
            NtsShape = Nothing
        End Sub
    End Class

    ''' <summary>A dBASE table (or a shapefile opened as a table) held in memory while open.</summary>
    Friend Class HeldTable
        Implements ITable, IObjectClass, IDataset, ISchemaLock

        Friend FilePath As String
        Friend WS As Workspace
        Friend TableFields As New FieldsClass
        Friend Rows As New List(Of HeldRow)
        Friend NextOID As Integer
        Friend OIDBase As Integer
        Friend Dirty As Boolean
        Private Stamp As String

        Private Shared ReadOnly Held As New Dictionary(Of String, HeldTable)

        Shared Sub New()
            AddHandler AppDomain.CurrentDomain.ProcessExit, Sub(s, e) SaveAllDirty()
        End Sub

        Friend Shared Sub SaveAllDirty()
            For Each t In Held.Values.ToList()
                If t.Dirty AndAlso Not t.WS.Editing Then
                    Try
                        t.Save()
                    Catch ex As Exception
                    End Try
                End If
            Next
        End Sub

        Friend Shared Function HeldIn(ws As Workspace) As List(Of HeldTable)
            SyncLock Held
                Return Held.Values.Where(Function(t) t.WS Is ws).ToList()
            End SyncLock
        End Function

        Friend ReadOnly Property IsShapefile As Boolean
            Get
                Return FilePath.EndsWith(".shp", StringComparison.OrdinalIgnoreCase)
            End Get
        End Property
        Friend ReadOnly Property BasePath As String
            Get
                Return FilePath.Substring(0, FilePath.Length - 4)
            End Get
        End Property
        Private Function CurrentStamp() As String
            Dim s As String = ""
            For Each ext In {".shp", ".dbf"}
                Dim f As New System.IO.FileInfo(BasePath & ext)
                If f.Exists Then s &= f.LastWriteTimeUtc.Ticks & ":" & f.Length & ";"
            Next
            Return s
        End Function

        ''' <summary>The held class for a file, read from disk when first opened or changed on disk since.</summary>
        Friend Shared Function Open(path As String, ws As Workspace) As HeldTable
            Dim p = StandInPaths.Normalize(path)
            SyncLock Held
                Dim t As HeldTable = Nothing
                If Held.TryGetValue(p, t) AndAlso (t.Dirty OrElse t.Stamp = t.CurrentStamp()) Then Return t
                t = If(p.EndsWith(".shp", StringComparison.OrdinalIgnoreCase), New HeldFeatureClass, New HeldTable)
                t.FilePath = p
                t.WS = ws
                t.Load()
                Held(p) = t
                Return t
            End SyncLock
        End Function

        ''' <summary>A new, empty class with the fields given, written to disk at once.</summary>
        Friend Shared Function Create(path As String, ws As Workspace, fields As IFields, shapeFieldName As String) As HeldTable
            Dim p = StandInPaths.Normalize(path)
            If System.IO.File.Exists(p) Then Throw New InvalidOperationException("The dataset already exists: " & path)
            Dim t = If(p.EndsWith(".shp", StringComparison.OrdinalIgnoreCase), New HeldFeatureClass, New HeldTable)
            t.FilePath = p
            t.WS = ws
            t.OIDBase = If(ws.IsGdb, 1, 0)
            t.NextOID = t.OIDBase
            t.TableFields.Items.Add(t.NewOIDField())
            For i As Integer = 0 To fields.FieldCount - 1
                Dim f = fields.Field(i)
                If f Is Nothing Then Continue For
                Select Case f.Type
                    Case esriFieldType.esriFieldTypeOID
                    Case esriFieldType.esriFieldTypeGeometry
                        If TypeOf t Is HeldFeatureClass Then
                            Dim fc = DirectCast(t, HeldFeatureClass)
                            Dim gd = f.GeometryDef
                            fc.ShapeKind = If(gd Is Nothing, esriGeometryType.esriGeometryPolygon, gd.GeometryType)
                            fc.SR = If(gd Is Nothing OrElse DirectCast(gd, GeometryDef).SR Is Nothing, SpatialReferences.Unknown(), DirectCast(gd, GeometryDef).SR)
                            t.TableFields.Items.Add(fc.NewShapeField(If(String.IsNullOrEmpty(shapeFieldName), f.Name, shapeFieldName)))
                        End If
                    Case Else
                        t.TableFields.Items.Add(DbfFields.Normalize(f, t.TableFields))
                End Select
            Next
            If TypeOf t Is HeldFeatureClass AndAlso t.ShapeIndex() < 0 Then Throw New ArgumentException("A feature class needs a geometry field.")
            t.Save()
            SyncLock Held
                Held(p) = t
            End SyncLock
            Return t
        End Function

        Friend Function NewOIDField() As IField
            Dim name = If(WS IsNot Nothing AndAlso WS.IsGdb, "OBJECTID", If(IsShapefile, "FID", "OID"))
            Return New FieldClass With {.FName = name, .FAlias = name, .FType = esriFieldType.esriFieldTypeOID, .FLength = 4, .FNullable = False, .FEditable = False}
        End Function

        Friend Overridable Sub ReadFile()
            Using reader As New NetTopologySuite.IO.Esri.Dbf.DbfReader(FilePath, Nothing)
                Dim dbf = reader.Fields.ToList()
                Dim first = TableFields.FieldCount
                For Each f In dbf
                    TableFields.Items.Add(DbfFields.FromDbf(f))
                Next
                Dim deleted As Boolean
                While reader.Read(deleted)
                    If Not deleted Then AddLoadedRow(dbf, first, Nothing)
                End While
            End Using
        End Sub

        ''' <summary>A row read from the file: dBASE field j is the class's field first + j.</summary>
        Friend Sub AddLoadedRow(dbf As List(Of NetTopologySuite.IO.Esri.Dbf.Fields.DbfField), first As Integer, shape As IGeometry)
            Dim r As New HeldRow With {.OID = NextOID, .Shape = shape}
            NextOID += 1
            r.Values = New Object(TableFields.FieldCount - 1) {}
            For j As Integer = 0 To dbf.Count - 1
                r.Values(first + j) = DbfFields.FromDbfValue(dbf(j).Value, TableFields.Items(first + j))
            Next
            Rows.Add(r)
        End Sub

        ''' <summary>Reads the file afresh, dropping what was held.</summary>
        Friend Sub Load()
            TableFields = New FieldsClass
            Rows = New List(Of HeldRow)
            OIDBase = If(WS.IsGdb, 1, 0)
            NextOID = OIDBase
            TableFields.Items.Add(NewOIDField())
            ReadFile()
            Dirty = False
            Stamp = CurrentStamp()
        End Sub

        Friend Overridable Sub WriteFile(targetBase As String)
            Dim attributes = DbfFields.ForWriting(TableFields)
            Using w As New NetTopologySuite.IO.Esri.Dbf.DbfWriter(targetBase & ".dbf", attributes, Text.Encoding.UTF8)
                For Each r In Rows
                    DbfFields.SetValues(w.Fields, TableFields, r)
                    w.Write()
                Next
            End Using
        End Sub

        ''' <summary>Writes what is held to the files (through a scratch folder, then moved into place).</summary>
        Friend Sub Save()
            Dim scratch = System.IO.Path.Combine(System.IO.Path.GetTempPath(), "arcobjects-standin-" & Guid.NewGuid().ToString("N"))
            System.IO.Directory.CreateDirectory(scratch)
            Try
                Dim name = System.IO.Path.GetFileName(BasePath)
                WriteFile(System.IO.Path.Combine(scratch, name))
                For Each ext In {".shp", ".shx", ".dbf", ".prj", ".cpg", ".sbn", ".sbx", ".qix"}
                    If System.IO.File.Exists(BasePath & ext) Then System.IO.File.Delete(BasePath & ext)
                Next
                For Each f In System.IO.Directory.GetFiles(scratch)
                    System.IO.File.Copy(f, System.IO.Path.Combine(System.IO.Path.GetDirectoryName(BasePath), System.IO.Path.GetFileName(f)), True)
                Next
            Finally
                System.IO.Directory.Delete(scratch, True)
            End Try
            Dirty = False
            Stamp = CurrentStamp()
        End Sub

        ''' <summary>After a change: written at once, or at the end of the workspace's edit session.</summary>
        Friend Sub Persist()
            Dirty = True
            If Not WS.Editing Then Save()
        End Sub

        ' ---- rows ----

        Friend Function ShapeIndex() As Integer
            For i As Integer = 0 To TableFields.FieldCount - 1
                If TableFields.Items(i).Type = esriFieldType.esriFieldTypeGeometry Then Return i
            Next
            Return -1
        End Function

        Friend Function ValueOf(r As HeldRow, i As Integer) As Object
            Select Case TableFields.Items(i).Type
                Case esriFieldType.esriFieldTypeOID : Return r.OID
                Case esriFieldType.esriFieldTypeGeometry : Return r.Shape
                Case Else : Return If(r.Values(i), DBNull.Value)
            End Select
        End Function

        ''' <summary>The rows a filter selects (all rows for Nothing), in file order.</summary>
        Friend Function SelectRows(filter As IQueryFilter) As List(Of HeldRow)
            Dim result = Rows.Where(Function(r) Not r.Deleted).ToList()
            If filter Is Nothing Then Return result
            If Not String.IsNullOrWhiteSpace(filter.WhereClause) Then
                Dim w = WhereClause.Compile(filter.WhereClause, TableFields)
                result = result.Where(Function(r) w.Matches(Function(i) ValueOf(r, i))).ToList()
            End If
            Dim sf = TryCast(filter, SpatialFilter)
            If sf IsNot Nothing AndAlso sf.Shape IsNot Nothing Then
                Dim q = NtsBridge.ToNtsValid(sf.Shape)
                Dim pq = NetTopologySuite.Geometries.Prepared.PreparedGeometryFactory.Prepare(q)
                result = result.Where(Function(r) Relates(pq, sf.Relation, r.Nts())).ToList()
            End If
            Return result
        End Function

        ''' <summary>The relation read from the query geometry's side: Contains = the query geometry contains the row's shape.</summary>
        Private Shared Function Relates(q As NetTopologySuite.Geometries.Prepared.IPreparedGeometry, rel As esriSpatialRelEnum, s As NetTopologySuite.Geometries.Geometry) As Boolean
            If s.IsEmpty OrElse q.Geometry.IsEmpty Then Return False
            Select Case rel
                Case esriSpatialRelEnum.esriSpatialRelEnvelopeIntersects : Return q.Geometry.EnvelopeInternal.Intersects(s.EnvelopeInternal)
                Case esriSpatialRelEnum.esriSpatialRelTouches : Return q.Touches(s)
                Case esriSpatialRelEnum.esriSpatialRelOverlaps : Return q.Overlaps(s)
                Case esriSpatialRelEnum.esriSpatialRelCrosses : Return q.Crosses(s)
                Case esriSpatialRelEnum.esriSpatialRelWithin : Return q.Within(s)
                Case esriSpatialRelEnum.esriSpatialRelContains : Return q.Contains(s)
                Case Else : Return q.Intersects(s)
            End Select
        End Function

        Friend Overridable Function NewRowObject(backing As HeldRow) As TableRow
            Return New TableRow(Me, backing)
        End Function

        ''' <summary>Copies a row object's values (and shape) into the held row, as Store does.</summary>
        Friend Sub WriteRow(row As TableRow, target As HeldRow)
            For i As Integer = 0 To TableFields.FieldCount - 1
                Select Case TableFields.Items(i).Type
                    Case esriFieldType.esriFieldTypeOID
                    Case esriFieldType.esriFieldTypeGeometry
                        target.Shape = DirectCast(Me, HeldFeatureClass).StoredShape(row.Geom)
                        target.ShapeChanged()
                    Case Else
                        If i < row.Vals.Length Then target.Values(i) = row.Vals(i)
                End Select
            Next
            Dirty = True
        End Sub

        Friend Function AddRow(row As TableRow) As HeldRow
            Dim r As New HeldRow With {.OID = NextOID, .Values = New Object(TableFields.FieldCount - 1) {}}
            NextOID += 1
            For i As Integer = 0 To TableFields.FieldCount - 1
                r.Values(i) = DbfFields.DefaultValue(TableFields.Items(i))
            Next
            If row IsNot Nothing Then WriteRow(row, r)
            Rows.Add(r)
            Dirty = True
            Return r
        End Function

        Friend Sub RemoveRow(r As HeldRow)
            If r Is Nothing OrElse r.Deleted Then Return
            r.Deleted = True
            Rows.Remove(r)
            Dirty = True
        End Sub

        ' ---- IClass ----
        Public Function FindField(Name As String) As Integer Implements IClass.FindField
            Return TableFields.FindField(Name)
        End Function
        Public ReadOnly Property Fields() As IFields Implements IClass.Fields
            Get
                Return TableFields
            End Get
        End Property
        ''' <summary>Removes a field from every row and from the file (schema change: written at once).</summary>
        Public Sub DeleteField(Field As IField) Implements IClass.DeleteField
            Dim i = TableFields.FindField(Field.Name)
            If i < 0 Then Throw New ArgumentException("The field does not exist: " & Field.Name)
            Dim t = TableFields.Items(i).Type
            If t = esriFieldType.esriFieldTypeOID OrElse t = esriFieldType.esriFieldTypeGeometry Then Throw New InvalidOperationException("The required field " & Field.Name & " cannot be deleted.")
            TableFields.Items.RemoveAt(i)
            For Each r In Rows
                Dim v = r.Values.ToList()
                v.RemoveAt(i)
                r.Values = v.ToArray()
            Next
            Save()
        End Sub
        Public ReadOnly Property OIDFieldName() As String Implements IClass.OIDFieldName
            Get
                Return TableFields.Items(0).Name
            End Get
        End Property
        ''' <summary>Adds a field as dBASE holds it (name of at most 10 characters) to every row and to the file.</summary>
        Public Sub AddField(Field As IField) Implements IClass.AddField
            Dim f = DbfFields.Normalize(Field, TableFields)
            TableFields.Items.Add(f)
            For Each r In Rows
                Dim v = r.Values.ToList()
                v.Add(DbfFields.DefaultValue(f))
                r.Values = v.ToArray()
            Next
            Save()
        End Sub
        Public ReadOnly Property HasOID() As Boolean Implements IClass.HasOID
            Get
                Return True
            End Get
        End Property

        ' ---- ITable ----
        Public Function RowCount(QueryFilter As IQueryFilter) As Integer Implements ITable.RowCount
            Return SelectRows(QueryFilter).Count
        End Function
        Public Function SearchRows(QueryFilter As IQueryFilter, Recycling As Boolean) As ICursor Implements ITable.Search
            Return New RowCursor(Me, SelectRows(QueryFilter), False)
        End Function
        Public Sub DeleteSearchedRows(QueryFilter As IQueryFilter) Implements ITable.DeleteSearchedRows
            For Each r In SelectRows(QueryFilter)
                RemoveRow(r)
            Next
            Persist()
        End Sub
        Public Function UpdateRows(QueryFilter As IQueryFilter, Recycling As Boolean) As ICursor Implements ITable.Update
            Return New RowCursor(Me, SelectRows(QueryFilter), True)
        End Function
        Public Function InsertRows(useBuffering As Boolean) As ICursor Implements ITable.Insert
            Return New RowCursor(Me, Nothing, False)
        End Function
        Public Function CreateRowBuffer() As IRowBuffer Implements ITable.CreateRowBuffer
            Return NewRowObject(Nothing)
        End Function

        ' ---- IDataset, ISchemaLock ----
        Public ReadOnly Property Name() As String Implements IDataset.Name
            Get
                Return System.IO.Path.GetFileName(BasePath)
            End Get
        End Property
        Public ReadOnly Property Workspace() As IWorkspace Implements IDataset.Workspace
            Get
                Return WS
            End Get
        End Property
        ''' <summary>Writes a copy of this class under another name into a workspace, and opens it.</summary>
        Public Function Copy(copyName As String, copyWorkspace As IWorkspace) As IDataset Implements IDataset.Copy
            Dim target = DirectCast(copyWorkspace, Workspace)
            Dim targetBase = System.IO.Path.Combine(target.Folder, copyName)
            If System.IO.File.Exists(targetBase & FilePath.Substring(FilePath.Length - 4)) Then Throw New InvalidOperationException("The dataset already exists: " & copyName)
            WriteFile(targetBase)
            Return HeldTable.Open(targetBase & FilePath.Substring(FilePath.Length - 4), target)
        End Function
        Public Sub ChangeSchemaLock(schemaLock As esriSchemaLock) Implements ISchemaLock.ChangeSchemaLock
        End Sub
    End Class

    ''' <summary>A shapefile held in memory while open: its rows with their shapes.</summary>
    Friend Class HeldFeatureClass
        Inherits HeldTable
        Implements IFeatureClass, IGeoDataset, IFeatureClassLoad
        Friend ShapeKind As esriGeometryType = esriGeometryType.esriGeometryPolygon
        Friend SR As ISpatialReference
        Private LoadOnly As Boolean

        Friend Function NewShapeField(name As String) As IField
            Dim gd As New GeometryDefClass With {.GType = ShapeKind, .SR = SR}
            Return New FieldClass With {.FName = name, .FAlias = name, .FType = esriFieldType.esriFieldTypeGeometry, .FGeometryDef = gd, .FLength = 0}
        End Function

        Friend Overrides Sub ReadFile()
            Using reader = NetTopologySuite.IO.Esri.Shapefile.OpenRead(FilePath)
                ShapeKind = ShapeKindOf(reader.ShapeType)
                SR = SpatialReferences.FromWkt(reader.Projection)
                TableFields.Items.Add(NewShapeField("Shape"))
                Dim dbf = reader.Fields.ToList()
                Dim first = TableFields.FieldCount
                For Each f In dbf
                    TableFields.Items.Add(DbfFields.FromDbf(f))
                Next
                Dim deleted As Boolean
                While reader.Read(deleted)
                    If deleted Then Continue While
                    AddLoadedRow(dbf, first, ShapeFromFile(reader.Geometry))
                End While
            End Using
        End Sub

        ''' <summary>A shape read from the file, as a geometry of the class's type.</summary>
        Private Function ShapeFromFile(g As NetTopologySuite.Geometries.Geometry) As IGeometry
            If ShapeKind = esriGeometryType.esriGeometryPoint Then Return NtsBridge.PointOf(g, SR)
            Return NtsBridge.FromNts(g, NtsBridge.DimensionOfKind(ShapeKind), SR)
        End Function

        Friend Shared Function ShapeKindOf(t As NetTopologySuite.IO.Esri.ShapeType) As esriGeometryType
            Select Case t
                Case NetTopologySuite.IO.Esri.ShapeType.Point, NetTopologySuite.IO.Esri.ShapeType.PointM, NetTopologySuite.IO.Esri.ShapeType.PointZM
                    Return esriGeometryType.esriGeometryPoint
                Case NetTopologySuite.IO.Esri.ShapeType.MultiPoint, NetTopologySuite.IO.Esri.ShapeType.MultiPointM, NetTopologySuite.IO.Esri.ShapeType.MultiPointZM
                    Return esriGeometryType.esriGeometryMultipoint
                Case NetTopologySuite.IO.Esri.ShapeType.PolyLine, NetTopologySuite.IO.Esri.ShapeType.PolyLineM, NetTopologySuite.IO.Esri.ShapeType.PolyLineZM
                    Return esriGeometryType.esriGeometryPolyline
                Case NetTopologySuite.IO.Esri.ShapeType.Polygon, NetTopologySuite.IO.Esri.ShapeType.PolygonM, NetTopologySuite.IO.Esri.ShapeType.PolygonZM
                    Return esriGeometryType.esriGeometryPolygon
                Case Else
                    Throw New NotSupportedException("The stand-in does not read shapes of type " & t.ToString())
            End Select
        End Function

        Friend Overrides Sub WriteFile(targetBase As String)
            Dim shpType As NetTopologySuite.IO.Esri.ShapeType
            Select Case ShapeKind
                Case esriGeometryType.esriGeometryPoint : shpType = NetTopologySuite.IO.Esri.ShapeType.Point
                Case esriGeometryType.esriGeometryMultipoint : shpType = NetTopologySuite.IO.Esri.ShapeType.MultiPoint
                Case esriGeometryType.esriGeometryPolyline : shpType = NetTopologySuite.IO.Esri.ShapeType.PolyLine
                Case Else : shpType = NetTopologySuite.IO.Esri.ShapeType.Polygon
            End Select
            Dim options As New NetTopologySuite.IO.Esri.Shapefiles.Writers.ShapefileWriterOptions(shpType, DbfFields.ForWriting(TableFields).ToArray())
            options.Encoding = Text.Encoding.UTF8
            options.Projection = SpatialReferences.WktOf(SR)
            Using w = NetTopologySuite.IO.Esri.Shapefile.OpenWrite(targetBase & ".shp", options)
                For Each r In Rows
                    w.Geometry = ShapefileShape(r.Shape)
                    DbfFields.SetValues(w.Fields, TableFields, r)
                    w.Write()
                Next
            End Using
            ' With no records the writer leaves the headers' file length at 0: an empty file is its
            ' header, 50 16-bit words.
            If Rows.Count = 0 Then
                For Each ext In {".shp", ".shx"}
                    Using f As New System.IO.FileStream(targetBase & ext, System.IO.FileMode.Open)
                        f.Position = 24
                        f.Write(New Byte() {0, 0, 0, 50}, 0, 4)
                    End Using
                Next
            End If
        End Sub

        ''' <summary>A shape as the shapefile's writer takes it; a missing or empty shape as a null shape.</summary>
        Private Function ShapefileShape(s As IGeometry) As NetTopologySuite.Geometries.Geometry
            Dim f = NtsBridge.Factory
            Dim n = If(s Is Nothing OrElse s.IsEmpty OrElse NtsBridge.DimensionOf(s) <> NtsBridge.DimensionOfKind(ShapeKind), Nothing, NtsBridge.ToNts(s))
            Select Case ShapeKind
                Case esriGeometryType.esriGeometryPoint
                    If n Is Nothing OrElse n.IsEmpty Then Return f.CreatePoint()
                    Return f.CreatePoint(n.Coordinate.Copy())
                Case esriGeometryType.esriGeometryMultipoint
                    If n Is Nothing Then Return f.CreateMultiPoint()
                    Return f.CreateMultiPointFromCoords(n.Coordinates)
                Case esriGeometryType.esriGeometryPolyline
                    If n Is Nothing Then Return f.CreateMultiLineString()
                    Return n
                Case Else
                    If n Is Nothing Then Return f.CreateMultiPolygon()
                    Return n
            End Select
        End Function

        ''' <summary>An empty shape of the class's type (a new feature's).</summary>
        Friend Function EmptyShape() As IGeometry
            Dim g As GeometryBase
            Select Case ShapeKind
                Case esriGeometryType.esriGeometryPoint : g = New PointClass
                Case esriGeometryType.esriGeometryMultipoint : g = New MultipointClass
                Case esriGeometryType.esriGeometryPolyline : g = New PolylineClass
                Case Else : g = New PolygonClass
            End Select
            g.SR = SR
            Return DirectCast(g, IGeometry)
        End Function

        ''' <summary>A shape as stored: a copy, in the class's spatial reference.</summary>
        Friend Function StoredShape(g As IGeometry) As IGeometry
            If g Is Nothing Then Return Nothing
            Dim c = DirectCast(g, GeometryBase).Copy()
            If c.SR Is Nothing Then
                c.SR = SR
            ElseIf Not SpatialReferences.SameSystem(c.SR, SR) Then
                c.Project(SR)
            End If
            Return DirectCast(c, IGeometry)
        End Function

        Friend Overrides Function NewRowObject(backing As HeldRow) As TableRow
            Return New FeatureRow(Me, backing)
        End Function

        ' ---- IFeatureClass ----
        Public Function Insert(useBuffering As Boolean) As IFeatureCursor Implements IFeatureClass.Insert
            Return New RowCursor(Me, Nothing, False)
        End Function
        Public Function CreateFeatureBuffer() As IFeatureBuffer Implements IFeatureClass.CreateFeatureBuffer
            Return New FeatureRow(Me, Nothing)
        End Function
        Public ReadOnly Property ShapeType() As esriGeometryType Implements IFeatureClass.ShapeType
            Get
                Return ShapeKind
            End Get
        End Property
        Public Function FeatureCount(QueryFilter As IQueryFilter) As Integer Implements IFeatureClass.FeatureCount
            Return SelectRows(QueryFilter).Count
        End Function
        Public Function Update(filter As IQueryFilter, Recycling As Boolean) As IFeatureCursor Implements IFeatureClass.Update
            Return New RowCursor(Me, SelectRows(filter), True)
        End Function
        Public Function Search(filter As IQueryFilter, Recycling As Boolean) As IFeatureCursor Implements IFeatureClass.Search
            Return New RowCursor(Me, SelectRows(filter), False)
        End Function
        Public ReadOnly Property ShapeFieldName() As String Implements IFeatureClass.ShapeFieldName
            Get
                Return TableFields.Items(ShapeIndex()).Name
            End Get
        End Property
        ''' <summary>A new feature with its object ID, held at once; Store writes its values.</summary>
        Public Function CreateFeature() As IFeature Implements IFeatureClass.CreateFeature
            Return New FeatureRow(Me, AddRow(Nothing))
        End Function

        ' ---- IGeoDataset, IFeatureClassLoad ----
        Public ReadOnly Property Extent() As IEnvelope Implements IGeoDataset.Extent
            Get
                Dim e As New EnvelopeClass
                For Each r In Rows
                    If r.Shape Is Nothing Then Continue For
                    For Each c In DirectCast(r.Shape, GeometryBase).Vertices()
                        e.Include(c.X, c.Y)
                    Next
                Next
                e.SR = SR
                Return e
            End Get
        End Property
        Public ReadOnly Property SpatialReference() As ISpatialReference Implements IGeoDataset.SpatialReference
            Get
                Return SR
            End Get
        End Property
        Public Property LoadOnlyMode() As Boolean Implements IFeatureClassLoad.LoadOnlyMode
            Get
                Return LoadOnly
            End Get
            Set(newValue As Boolean)
                LoadOnly = newValue
            End Set
        End Property
    End Class

    ''' <summary>
    ''' A row or feature as the program holds it: its own copy of the values and shape, written
    ''' into the held row by Store or a cursor's UpdateRow/UpdateFeature. Without a held row it
    ''' is a row buffer (CreateRowBuffer, CreateFeatureBuffer).
    ''' </summary>
    Friend Class TableRow
        Implements IRow, IObject, IRowSubtypes
        Friend ReadOnly Owner As HeldTable
        Friend Backing As HeldRow
        Friend Vals As Object()
        Friend Geom As IGeometry

        Friend Sub New(owner As HeldTable, backing As HeldRow)
            Me.Owner = owner
            Me.Backing = backing
            Vals = New Object(owner.TableFields.FieldCount - 1) {}
            For i As Integer = 0 To Vals.Length - 1
                Vals(i) = If(backing Is Nothing, DbfFields.DefaultValue(owner.TableFields.Items(i)), backing.Values(i))
            Next
            If backing IsNot Nothing AndAlso backing.Shape IsNot Nothing Then
                Geom = DirectCast(DirectCast(backing.Shape, GeometryBase).Copy(), IGeometry)
            ElseIf TypeOf owner Is HeldFeatureClass Then
                Geom = DirectCast(owner, HeldFeatureClass).EmptyShape()
            End If
        End Sub

        Public Property Value(Index As Integer) As Object Implements IRowBuffer.Value
            Get
                Select Case Owner.TableFields.Items(Index).Type
                    Case esriFieldType.esriFieldTypeOID : Return If(Backing Is Nothing, DBNull.Value, CObj(Backing.OID))
                    Case esriFieldType.esriFieldTypeGeometry : Return Geom
                    Case Else : Return If(Vals(Index), DBNull.Value)
                End Select
            End Get
            Set(newValue As Object)
                Dim f = Owner.TableFields.Items(Index)
                Select Case f.Type
                    Case esriFieldType.esriFieldTypeOID
                    Case esriFieldType.esriFieldTypeGeometry : Geom = DirectCast(newValue, IGeometry)
                    Case Else : Vals(Index) = DbfFields.Coerce(newValue, f)
                End Select
            End Set
        End Property
        Public ReadOnly Property Fields() As IFields Implements IRowBuffer.Fields
            Get
                Return Owner.TableFields
            End Get
        End Property
        Public Sub Store() Implements IRow.Store
            If Backing Is Nothing OrElse Backing.Deleted Then Backing = Owner.AddRow(Me) Else Owner.WriteRow(Me, Backing)
            Owner.Persist()
        End Sub
        Public Sub Delete() Implements IRow.Delete
            Owner.RemoveRow(Backing)
            Owner.Persist()
        End Sub
        Public ReadOnly Property Table() As ITable Implements IRow.Table
            Get
                Return Owner
            End Get
        End Property
        Public Sub InitDefaultValues() Implements IRowSubtypes.InitDefaultValues
            For i As Integer = 0 To Vals.Length - 1
                Vals(i) = DbfFields.DefaultValue(Owner.TableFields.Items(i))
            Next
        End Sub
    End Class

    Friend Class FeatureRow
        Inherits TableRow
        Implements IFeature, IFeatureBuffer
        Friend Sub New(owner As HeldTable, backing As HeldRow)
            MyBase.New(owner, backing)
        End Sub
        ''' <summary>The feature's own shape: changes to it are kept by Store.</summary>
        Public Property Shape() As IGeometry Implements IFeature.Shape, IFeatureBuffer.Shape
            Get
                Return Geom
            End Get
            Set(newValue As IGeometry)
                Geom = newValue
            End Set
        End Property
        Public ReadOnly Property ShapeCopy() As IGeometry Implements IFeature.ShapeCopy
            Get
                If Geom Is Nothing Then Return Nothing
                Return DirectCast(DirectCast(Geom, GeometryBase).Copy(), IGeometry)
            End Get
        End Property
        Public ReadOnly Property Extent() As IEnvelope Implements IFeature.Extent
            Get
                If Geom Is Nothing Then Return New EnvelopeClass
                Return Geom.Envelope
            End Get
        End Property
    End Class

    ''' <summary>Search, update and insert cursors over the rows chosen when the cursor was made.</summary>
    Friend Class RowCursor
        Implements ICursor, IFeatureCursor
        Private ReadOnly Owner As HeldTable
        Private ReadOnly Chosen As List(Of HeldRow)
        Private ReadOnly Updating As Boolean
        Private Position As Integer
        Private Changed As Boolean

        Friend Sub New(owner As HeldTable, chosen As List(Of HeldRow), updating As Boolean)
            Me.Owner = owner
            Me.Chosen = chosen
            Me.Updating = updating
        End Sub

        Private Function NextOne() As TableRow
            If Chosen IsNot Nothing Then
                While Position < Chosen.Count
                    Position += 1
                    If Not Chosen(Position - 1).Deleted Then Return Owner.NewRowObject(Chosen(Position - 1))
                End While
            End If
            ' The end of an update cursor writes its changes back.
            If Changed Then
                Changed = False
                Owner.Persist()
            End If
            Return Nothing
        End Function
        Private Sub UpdateOne(row As TableRow)
            If row.Backing Is Nothing OrElse row.Backing.Deleted Then Return
            Owner.WriteRow(row, row.Backing)
            Changed = True
        End Sub
        Private Function InsertOne(buffer As TableRow) As Object
            Changed = True
            Return Owner.AddRow(buffer).OID
        End Function
        Private Sub FlushOut()
            If Changed Then
                Changed = False
                Owner.Persist()
            End If
        End Sub

        Public Function NextRow() As IRow Implements ICursor.NextRow
            Return NextOne()
        End Function
        Public Sub UpdateRow(Row As IRow) Implements ICursor.UpdateRow
            UpdateOne(DirectCast(Row, TableRow))
        End Sub
        Public Sub Flush() Implements ICursor.Flush, IFeatureCursor.Flush
            FlushOut()
        End Sub
        Public Function InsertRow(buffer As IRowBuffer) As Object Implements ICursor.InsertRow
            Return InsertOne(DirectCast(buffer, TableRow))
        End Function
        Public Function NextFeature() As IFeature Implements IFeatureCursor.NextFeature
            Return DirectCast(NextOne(), IFeature)
        End Function
        Public Function InsertFeature(buffer As IFeatureBuffer) As Object Implements IFeatureCursor.InsertFeature
            Return InsertOne(DirectCast(buffer, TableRow))
        End Function
        Public Sub UpdateFeature(feature As IFeature) Implements IFeatureCursor.UpdateFeature
            UpdateOne(DirectCast(feature, TableRow))
        End Sub
    End Class

    ''' <summary>A set of selected rows of a table (by object ID).</summary>
    Friend Class RowSelection
        Implements ISelectionSet2
        Private ReadOnly Owner As HeldTable
        Private ReadOnly OIDs As HashSet(Of Integer)
        Friend Sub New(owner As HeldTable, oids As IEnumerable(Of Integer))
            Me.Owner = owner
            Me.OIDs = New HashSet(Of Integer)(oids)
        End Sub
        Private Function Chosen(filter As IQueryFilter) As List(Of HeldRow)
            If Owner Is Nothing Then Return New List(Of HeldRow)
            Return Owner.SelectRows(filter).Where(Function(r) OIDs.Contains(r.OID)).ToList()
        End Function
        Public Sub Search(QueryFilter As IQueryFilter, Recycling As Boolean, ByRef Cursor As ICursor) Implements ISelectionSet.Search
            Cursor = New RowCursor(Owner, Chosen(QueryFilter), False)
        End Sub
        Public ReadOnly Property Count() As Integer Implements ISelectionSet.Count
            Get
                Return Chosen(Nothing).Count
            End Get
        End Property
        Public Sub Update(QueryFilter As IQueryFilter, Recycling As Boolean, ByRef Cursor As ICursor) Implements ISelectionSet2.Update
            Cursor = New RowCursor(Owner, Chosen(QueryFilter), True)
        End Sub
    End Class

    ''' <summary>
    ''' How fields are held in a dBASE file: text (C, its length), short integer (N 4), long
    ''' integer (N 11, wide enough for any 32-bit integer), float (F 13.11), double (N 19.11), date
    ''' (D); read back, N/F without decimals are short up to 4 digits, long up to 11 and double
    ''' beyond. Names are cut to 10 characters.
    ''' </summary>
    Friend Module DbfFields

        Friend Function FromDbf(f As NetTopologySuite.IO.Esri.Dbf.Fields.DbfField) As IField
            Dim r As New FieldClass With {.FName = f.Name, .FAlias = f.Name, .FLength = f.Length, .FPrecision = 0, .FScale = f.NumericScale}
            Select Case f.FieldType
                Case NetTopologySuite.IO.Esri.Dbf.DbfType.Character, NetTopologySuite.IO.Esri.Dbf.DbfType.Logical
                    r.FType = esriFieldType.esriFieldTypeString
                Case NetTopologySuite.IO.Esri.Dbf.DbfType.Date
                    r.FType = esriFieldType.esriFieldTypeDate
                Case Else
                    r.FPrecision = f.Length
                    If f.NumericScale = 0 Then
                        r.FType = If(f.Length <= 4, esriFieldType.esriFieldTypeSmallInteger, If(f.Length <= 11, esriFieldType.esriFieldTypeInteger, esriFieldType.esriFieldTypeDouble))
                    Else
                        r.FType = If(f.FieldType = NetTopologySuite.IO.Esri.Dbf.DbfType.Float AndAlso f.Length <= 13, esriFieldType.esriFieldTypeSingle, esriFieldType.esriFieldTypeDouble)
                    End If
            End Select
            Return r
        End Function

        ''' <summary>A field to add, as the dBASE file will hold it.</summary>
        Friend Function Normalize(f As IField, existing As Fields) As IField
            Dim name = f.Name.Trim()
            If name.Length > 10 Then name = name.Substring(0, 10)
            If existing.FindField(name) >= 0 Then Throw New ArgumentException("A field of that name already exists: " & name)
            Dim fe = TryCast(f, Field)
            Dim precision = If(fe Is Nothing, 0, fe.FPrecision)
            Dim r As New FieldClass With {.FName = name, .FAlias = name, .FType = f.Type}
            Select Case f.Type
                Case esriFieldType.esriFieldTypeSmallInteger
                    r.FLength = If(precision > 0 AndAlso precision <= 4, precision, 4)
                Case esriFieldType.esriFieldTypeInteger
                    r.FLength = If(precision > 0 AndAlso precision <= 11, precision, 11)
                    If r.FLength <= 4 Then r.FType = esriFieldType.esriFieldTypeSmallInteger
                Case esriFieldType.esriFieldTypeSingle
                    r.FLength = 13 : r.FScale = 11
                Case esriFieldType.esriFieldTypeDouble
                    r.FLength = 19 : r.FScale = 11
                Case esriFieldType.esriFieldTypeString
                    r.FLength = If(f.Length > 0, Math.Min(f.Length, 254), 50)
                Case esriFieldType.esriFieldTypeDate
                    r.FLength = 8
                Case esriFieldType.esriFieldTypeGUID, esriFieldType.esriFieldTypeGlobalID
                    r.FType = esriFieldType.esriFieldTypeString : r.FLength = 38
                Case Else
                    Throw New NotSupportedException("A dBASE file cannot hold a field of type " & f.Type.ToString() & ".")
            End Select
            If r.FType <> esriFieldType.esriFieldTypeString AndAlso r.FType <> esriFieldType.esriFieldTypeDate Then r.FPrecision = r.FLength
            Return r
        End Function

        ''' <summary>The fields the dBASE file holds (all but the object ID and the shape), in order.</summary>
        Friend Function AttributeIndexes(fields As Fields) As List(Of Integer)
            Return Enumerable.Range(0, fields.FieldCount).Where(Function(i) fields.Items(i).Type <> esriFieldType.esriFieldTypeOID AndAlso fields.Items(i).Type <> esriFieldType.esriFieldTypeGeometry).ToList()
        End Function

        Friend Function ForWriting(fields As Fields) As List(Of NetTopologySuite.IO.Esri.Dbf.Fields.DbfField)
            Dim result As New List(Of NetTopologySuite.IO.Esri.Dbf.Fields.DbfField)
            For Each f In AttributeIndexes(fields).Select(Function(i) DirectCast(fields.Items(i), Field))
                Select Case f.FType
                    Case esriFieldType.esriFieldTypeSmallInteger, esriFieldType.esriFieldTypeInteger
                        result.Add(New NetTopologySuite.IO.Esri.Dbf.Fields.DbfNumericInt32Field(f.FName, f.FLength))
                    Case esriFieldType.esriFieldTypeSingle
                        result.Add(New NetTopologySuite.IO.Esri.Dbf.Fields.DbfFloatField(f.FName, f.FLength, f.FScale))
                    Case esriFieldType.esriFieldTypeDouble
                        result.Add(New DbfDoubleField(f.FName, f.FLength, f.FScale))
                    Case esriFieldType.esriFieldTypeString
                        result.Add(New NetTopologySuite.IO.Esri.Dbf.Fields.DbfCharacterField(f.FName, Math.Max(1, f.FLength)))
                    Case esriFieldType.esriFieldTypeDate
                        result.Add(New NetTopologySuite.IO.Esri.Dbf.Fields.DbfDateField(f.FName, 8))
                End Select
            Next
            Return result
        End Function

        ''' <summary>A double field (N): a number too wide for the field is written in E-notation within its width.</summary>
        Friend Class DbfDoubleField
            Inherits NetTopologySuite.IO.Esri.Dbf.Fields.DbfNumericDoubleField
            Friend Sub New(name As String, length As Integer, scale As Integer)
                MyBase.New(name, length, scale)
            End Sub
            Protected Overrides Function NumberToString(number As Double) As String
                Dim s = number.ToString("0." & New String("#"c, NumericScale), Globalization.CultureInfo.InvariantCulture)
                If If(s.Contains("."), s.IndexOf("."c) + 1, s.Length) <= Length Then Return MyBase.NumberToString(number)
                Return number.ToString("e" & (Length - 8), Globalization.CultureInfo.InvariantCulture)
            End Function
        End Class

        Friend Sub SetValues(target As NetTopologySuite.IO.Esri.Dbf.Fields.DbfFieldCollection, fields As Fields, r As HeldRow)
            ' With no field of its own, the shapefile writer adds a placeholder (Id), left empty.
            Dim indexes = AttributeIndexes(fields)
            For j As Integer = 0 To Math.Min(target.Count, indexes.Count) - 1
                Dim i = indexes(j)
                Dim v = r.Values(i)
                If v Is Nothing OrElse IsDBNull(v) Then
                    target(j).Value = Nothing
                Else
                    Select Case fields.Items(i).Type
                        Case esriFieldType.esriFieldTypeSmallInteger, esriFieldType.esriFieldTypeInteger : target(j).Value = CInt(v)
                        Case esriFieldType.esriFieldTypeSingle, esriFieldType.esriFieldTypeDouble : target(j).Value = CDbl(v)
                        Case esriFieldType.esriFieldTypeDate : target(j).Value = CDate(v)
                        Case Else : target(j).Value = CStr(v)
                    End Select
                End If
            Next
        End Sub

        ''' <summary>A value read from the file; dBASE holds no nulls for numbers and text (0 and "").</summary>
        Friend Function FromDbfValue(v As Object, f As IField) As Object
            If TypeOf v Is Boolean Then v = If(CBool(v), "T", "F")
            If v Is Nothing OrElse IsDBNull(v) Then Return DefaultValue(f)
            Return Coerce(v, f)
        End Function

        Friend Function DefaultValue(f As IField) As Object
            Select Case f.Type
                Case esriFieldType.esriFieldTypeSmallInteger : Return CShort(0)
                Case esriFieldType.esriFieldTypeInteger : Return 0
                Case esriFieldType.esriFieldTypeSingle : Return CSng(0)
                Case esriFieldType.esriFieldTypeDouble : Return 0.0
                Case esriFieldType.esriFieldTypeString : Return ""
                Case Else : Return DBNull.Value
            End Select
        End Function

        ''' <summary>A value set on a row, converted to its field's type (text cut to the field's length).</summary>
        Friend Function Coerce(v As Object, f As IField) As Object
            If v Is Nothing OrElse IsDBNull(v) Then Return DefaultValue(f)
            Select Case f.Type
                Case esriFieldType.esriFieldTypeSmallInteger : Return CShort(v)
                Case esriFieldType.esriFieldTypeInteger : Return CInt(v)
                Case esriFieldType.esriFieldTypeSingle : Return CSng(v)
                Case esriFieldType.esriFieldTypeDouble : Return CDbl(v)
                Case esriFieldType.esriFieldTypeDate : Return CDate(v)
                Case esriFieldType.esriFieldTypeString
                    Dim s = If(TypeOf v Is Double OrElse TypeOf v Is Single, Convert.ToString(v, Globalization.CultureInfo.InvariantCulture), CStr(v))
                    If f.Length > 0 AndAlso s.Length > f.Length Then s = s.Substring(0, f.Length)
                    Return s
                Case Else : Return v
            End Select
        End Function
    End Module

    ''' <summary>
    ''' Where clauses as the program writes them and users type them: comparisons (=, &lt;&gt;, !=, &lt;,
    ''' &gt;, &lt;=, &gt;=), AND, OR, NOT, parentheses, LIKE (% and _), IN (...), IS [NOT] NULL, BETWEEN,
    ''' + - * /, UPPER/LOWER; field names bare, in "quotes" or [brackets] (in any case); text in
    ''' 'single quotes', numbers, dates as #...# or date '...'. A comparison with a null is unknown.
    ''' </summary>
    Friend NotInheritable Class WhereClause
        Private Delegate Function Ev(row As Func(Of Integer, Object)) As Object

        Private ReadOnly Sql As String
        Private ReadOnly Fields As Fields
        Private ReadOnly Tokens As New List(Of String)
        Private ReadOnly Kinds As New List(Of Char)
        Private Pos As Integer
        Private Root As Ev

        Private Sub New(sql As String, fields As Fields)
            Me.Sql = sql
            Me.Fields = fields
        End Sub

        Friend Shared Function Compile(sql As String, fields As Fields) As WhereClause
            Dim w As New WhereClause(sql, fields)
            w.Tokenize()
            w.Root = w.ParseOr()
            If w.Pos < w.Tokens.Count Then w.Fail("unexpected " & w.Tokens(w.Pos))
            Return w
        End Function

        Friend Function Matches(row As Func(Of Integer, Object)) As Boolean
            Dim r = Root(row)
            Return TypeOf r Is Boolean AndAlso CBool(r)
        End Function

        Private Sub Fail(detail As String)
            Throw New ArgumentException("An invalid SQL statement was used: " & Sql & " (" & detail & ")")
        End Sub

        ' ---- tokens: kinds n (number), s (text), d (date), f (field), k (keyword), o (operator) ----
        Private Sub Add(kind As Char, text As String)
            Kinds.Add(kind)
            Tokens.Add(text)
        End Sub
        Private Sub Tokenize()
            Dim i As Integer = 0
            Dim s = Sql
            While i < s.Length
                Dim c = s(i)
                If Char.IsWhiteSpace(c) Then
                    i += 1
                ElseIf c = "'"c Then
                    Dim sb As New Text.StringBuilder
                    i += 1
                    While True
                        If i >= s.Length Then Fail("unclosed text")
                        If s(i) = "'"c Then
                            If i + 1 < s.Length AndAlso s(i + 1) = "'"c Then
                                sb.Append("'"c) : i += 2
                            Else
                                i += 1 : Exit While
                            End If
                        Else
                            sb.Append(s(i)) : i += 1
                        End If
                    End While
                    Add("s"c, sb.ToString())
                ElseIf c = """"c OrElse c = "["c Then
                    Dim close = If(c = "["c, "]"c, """"c)
                    Dim j = s.IndexOf(close, i + 1)
                    If j < 0 Then Fail("unclosed field name")
                    Add("f"c, s.Substring(i + 1, j - i - 1))
                    i = j + 1
                ElseIf c = "#"c Then
                    Dim j = s.IndexOf("#"c, i + 1)
                    If j < 0 Then Fail("unclosed date")
                    Add("d"c, s.Substring(i + 1, j - i - 1))
                    i = j + 1
                ElseIf Char.IsDigit(c) OrElse (c = "."c AndAlso i + 1 < s.Length AndAlso Char.IsDigit(s(i + 1))) Then
                    Dim m = Text.RegularExpressions.Regex.Match(s.Substring(i), "^[0-9]*\.?[0-9]*([eE][+-]?[0-9]+)?")
                    Add("n"c, m.Value)
                    i += m.Length
                ElseIf Char.IsLetter(c) OrElse c = "_"c Then
                    Dim m = Text.RegularExpressions.Regex.Match(s.Substring(i), "^[\p{L}_][\p{L}\p{Nd}_.]*")
                    Dim word = m.Value
                    i += m.Length
                    Select Case word.ToUpperInvariant()
                        Case "AND", "OR", "NOT", "LIKE", "IN", "IS", "NULL", "BETWEEN", "ESCAPE", "DATE", "TIMESTAMP", "TRUE", "FALSE"
                            Add("k"c, word.ToUpperInvariant())
                        Case Else
                            If word.Contains(".") Then word = word.Substring(word.LastIndexOf("."c) + 1)
                            Add("f"c, word)
                    End Select
                Else
                    Dim two = If(i + 1 < s.Length, s.Substring(i, 2), "")
                    If two = "<>" OrElse two = "<=" OrElse two = ">=" OrElse two = "!=" OrElse two = "||" Then
                        Add("o"c, two) : i += 2
                    ElseIf "=<>()+-*/,".IndexOf(c) >= 0 Then
                        Add("o"c, c.ToString()) : i += 1
                    Else
                        Fail("unexpected character " & c)
                    End If
                End If
            End While
        End Sub

        Private Function Peek(kind As Char, Optional text As String = Nothing) As Boolean
            Return Pos < Tokens.Count AndAlso Kinds(Pos) = kind AndAlso (text Is Nothing OrElse Tokens(Pos) = text)
        End Function
        Private Function Accept(kind As Char, text As String) As Boolean
            If Peek(kind, text) Then Pos += 1 : Return True
            Return False
        End Function
        Private Sub Expect(kind As Char, text As String)
            If Not Accept(kind, text) Then Fail("expected " & text)
        End Sub

        ' ---- grammar ----
        Private Function ParseOr() As Ev
            Dim left = ParseAnd()
            While Accept("k"c, "OR")
                Dim a = left, b = ParseAnd()
                left = Function(r) Logic(a(r), b(r), False)
            End While
            Return left
        End Function
        Private Function ParseAnd() As Ev
            Dim left = ParseNot()
            While Accept("k"c, "AND")
                Dim a = left, b = ParseNot()
                left = Function(r) Logic(a(r), b(r), True)
            End While
            Return left
        End Function
        Private Function ParseNot() As Ev
            If Accept("k"c, "NOT") Then
                Dim a = ParseNot()
                Return Function(r) Negate(a(r))
            End If
            Return ParsePredicate()
        End Function
        Private Function ParsePredicate() As Ev
            Dim left = ParseSum()
            Dim negated = Accept("k"c, "NOT")
            Dim result As Ev = Nothing
            If Peek("o"c) AndAlso {"=", "<>", "!=", "<", ">", "<=", ">="}.Contains(Tokens(Pos)) AndAlso Not negated Then
                Dim op = Tokens(Pos) : Pos += 1
                Dim right = ParseSum()
                Return Function(r) CompareWith(op, left(r), right(r))
            ElseIf Accept("k"c, "LIKE") Then
                Dim pattern = ParseSum()
                Dim escapeChar As Ev = Nothing
                If Accept("k"c, "ESCAPE") Then escapeChar = ParseFactor()
                result = Function(r) LikeMatch(left(r), pattern(r), If(escapeChar Is Nothing, Nothing, escapeChar(r)))
            ElseIf Accept("k"c, "IN") Then
                Expect("o"c, "(")
                Dim items As New List(Of Ev) From {ParseSum()}
                While Accept("o"c, ",")
                    items.Add(ParseSum())
                End While
                Expect("o"c, ")")
                result = Function(r)
                             Dim v = left(r)
                             Dim unknown As Boolean = False
                             For Each it In items
                                 Dim c = CompareWith("=", v, it(r))
                                 If c Is Nothing Then unknown = True Else If CBool(c) Then Return True
                             Next
                             Return If(unknown, Nothing, CObj(False))
                         End Function
            ElseIf Accept("k"c, "BETWEEN") Then
                Dim low = ParseSum()
                Expect("k"c, "AND")
                Dim high = ParseSum()
                result = Function(r) Logic(CompareWith(">=", left(r), low(r)), CompareWith("<=", left(r), high(r)), True)
            ElseIf Not negated AndAlso Accept("k"c, "IS") Then
                Dim notNull = Accept("k"c, "NOT")
                Expect("k"c, "NULL")
                Return Function(r) IsNull(left(r)) <> notNull
            ElseIf negated Then
                Fail("NOT out of place")
            Else
                Return left
            End If
            If negated Then
                Dim inner = result
                Return Function(r) Negate(inner(r))
            End If
            Return result
        End Function
        Private Function ParseSum() As Ev
            Dim left = ParseTerm()
            While Peek("o"c) AndAlso (Tokens(Pos) = "+" OrElse Tokens(Pos) = "-" OrElse Tokens(Pos) = "||")
                Dim op = Tokens(Pos) : Pos += 1
                Dim a = left, b = ParseTerm()
                left = Function(r) Arithmetic(op, a(r), b(r))
            End While
            Return left
        End Function
        Private Function ParseTerm() As Ev
            Dim left = ParseFactor()
            While Peek("o"c) AndAlso (Tokens(Pos) = "*" OrElse Tokens(Pos) = "/")
                Dim op = Tokens(Pos) : Pos += 1
                Dim a = left, b = ParseFactor()
                left = Function(r) Arithmetic(op, a(r), b(r))
            End While
            Return left
        End Function
        Private Function ParseFactor() As Ev
            If Pos >= Tokens.Count Then Fail("unexpected end")
            Dim kind = Kinds(Pos), text = Tokens(Pos)
            Pos += 1
            Select Case kind
                Case "n"c
                    Dim d = Double.Parse(text, Globalization.CultureInfo.InvariantCulture)
                    Return Function(r) d
                Case "s"c
                    Return Function(r) text
                Case "d"c
                    Dim d = ParseDate(text)
                    Return Function(r) d
                Case "f"c
                    If Peek("o"c, "(") Then Return ParseFunction(text)
                    Dim i = Fields.FindField(text)
                    If i < 0 Then Throw New ArgumentException("An expected field was not found or could not be retrieved properly: " & text & " (in " & Sql & ")")
                    Return Function(r) r(i)
                Case "k"c
                    Select Case text
                        Case "NULL" : Return Function(r) Nothing
                        Case "TRUE" : Return Function(r) 1.0
                        Case "FALSE" : Return Function(r) 0.0
                        Case "DATE", "TIMESTAMP"
                            If Not Peek("s"c) Then Fail("expected a date")
                            Dim d = ParseDate(Tokens(Pos))
                            Pos += 1
                            Return Function(r) d
                    End Select
                Case "o"c
                    If text = "(" Then
                        Dim inner = ParseOr()
                        Expect("o"c, ")")
                        Return inner
                    ElseIf text = "-" Then
                        Dim a = ParseFactor()
                        Return Function(r) Arithmetic("-", 0.0, a(r))
                    ElseIf text = "+" Then
                        Return ParseFactor()
                    End If
            End Select
            Fail("unexpected " & text)
            Return Nothing
        End Function
        Private Function ParseFunction(name As String) As Ev
            Expect("o"c, "(")
            Dim arg = ParseSum()
            Expect("o"c, ")")
            Select Case name.ToUpperInvariant()
                Case "UPPER", "UCASE" : Return Function(r) If(IsNull(arg(r)), Nothing, CObj(CStr(arg(r)).ToUpperInvariant()))
                Case "LOWER", "LCASE" : Return Function(r) If(IsNull(arg(r)), Nothing, CObj(CStr(arg(r)).ToLowerInvariant()))
                Case "ABS" : Return Function(r) If(IsNull(arg(r)), Nothing, CObj(Math.Abs(CDbl(arg(r)))))
            End Select
            Fail("unknown function " & name)
            Return Nothing
        End Function

        ' ---- values ----
        Private Function ParseDate(text As String) As Date
            Dim d As Date
            If Date.TryParse(text, Globalization.CultureInfo.CurrentCulture, Globalization.DateTimeStyles.None, d) Then Return d
            If Date.TryParse(text, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, d) Then Return d
            Fail("not a date: " & text)
            Return d
        End Function
        Private Shared Function IsNull(v As Object) As Boolean
            Return v Is Nothing OrElse IsDBNull(v)
        End Function
        Private Shared Function IsNumber(v As Object) As Boolean
            Return TypeOf v Is Double OrElse TypeOf v Is Single OrElse TypeOf v Is Integer OrElse TypeOf v Is Short OrElse TypeOf v Is Long OrElse TypeOf v Is Decimal OrElse TypeOf v Is Byte
        End Function
        Private Shared Function Logic(a As Object, b As Object, isAnd As Boolean) As Object
            Dim x = If(IsNull(a), CType(Nothing, Boolean?), CBool(a)), y = If(IsNull(b), CType(Nothing, Boolean?), CBool(b))
            If isAnd Then
                If x.HasValue AndAlso Not x.Value OrElse y.HasValue AndAlso Not y.Value Then Return False
                If x.HasValue AndAlso y.HasValue Then Return True
            Else
                If x.HasValue AndAlso x.Value OrElse y.HasValue AndAlso y.Value Then Return True
                If x.HasValue AndAlso y.HasValue Then Return False
            End If
            Return Nothing
        End Function
        Private Shared Function Negate(a As Object) As Object
            If IsNull(a) Then Return Nothing
            Return Not CBool(a)
        End Function
        ''' <summary>-1, 0, 1; Nothing when either side is null.</summary>
        Private Shared Function Order(a As Object, b As Object) As Integer?
            If IsNull(a) OrElse IsNull(b) Then Return Nothing
            Dim inv = Globalization.CultureInfo.InvariantCulture
            If IsNumber(a) AndAlso IsNumber(b) Then Return CDbl(a).CompareTo(CDbl(b))
            If TypeOf a Is Date OrElse TypeOf b Is Date Then
                Dim da, db As Date
                If (TypeOf a Is Date OrElse Date.TryParse(CStr(a), da)) AndAlso (TypeOf b Is Date OrElse Date.TryParse(CStr(b), db)) Then
                    Return If(TypeOf a Is Date, CDate(a), da).CompareTo(If(TypeOf b Is Date, CDate(b), db))
                End If
            End If
            If IsNumber(a) OrElse IsNumber(b) Then
                Dim da, db As Double
                If Double.TryParse(Convert.ToString(a, inv), Globalization.NumberStyles.Float, inv, da) AndAlso Double.TryParse(Convert.ToString(b, inv), Globalization.NumberStyles.Float, inv, db) Then Return da.CompareTo(db)
            End If
            Return Math.Sign(String.CompareOrdinal(Convert.ToString(a, inv).TrimEnd(), Convert.ToString(b, inv).TrimEnd()))
        End Function
        Private Shared Function CompareWith(op As String, a As Object, b As Object) As Object
            Dim o = Order(a, b)
            If Not o.HasValue Then Return Nothing
            Select Case op
                Case "=" : Return o.Value = 0
                Case "<>", "!=" : Return o.Value <> 0
                Case "<" : Return o.Value < 0
                Case ">" : Return o.Value > 0
                Case "<=" : Return o.Value <= 0
                Case Else : Return o.Value >= 0
            End Select
        End Function
        Private Shared Function LikeMatch(v As Object, pattern As Object, escapeChar As Object) As Object
            If IsNull(v) OrElse IsNull(pattern) Then Return Nothing
            Dim p = CStr(pattern), esc = If(IsNull(escapeChar), "", CStr(escapeChar))
            Dim sb As New Text.StringBuilder("^")
            Dim i As Integer = 0
            While i < p.Length
                Dim c = p(i)
                If esc <> "" AndAlso c = esc(0) AndAlso i + 1 < p.Length Then
                    sb.Append(Text.RegularExpressions.Regex.Escape(p(i + 1).ToString())) : i += 2 : Continue While
                End If
                If c = "%"c Then
                    sb.Append(".*")
                ElseIf c = "_"c Then
                    sb.Append(".")
                Else
                    sb.Append(Text.RegularExpressions.Regex.Escape(c.ToString()))
                End If
                i += 1
            End While
            sb.Append("$")
            Return Text.RegularExpressions.Regex.IsMatch(Convert.ToString(v, Globalization.CultureInfo.InvariantCulture).TrimEnd(), sb.ToString(), Text.RegularExpressions.RegexOptions.Singleline)
        End Function
        Private Shared Function Arithmetic(op As String, a As Object, b As Object) As Object
            If IsNull(a) OrElse IsNull(b) Then Return Nothing
            If op = "||" OrElse (op = "+" AndAlso (TypeOf a Is String OrElse TypeOf b Is String) AndAlso Not (IsNumber(a) OrElse IsNumber(b))) Then Return CStr(a) & CStr(b)
            Dim x = CDbl(a), y = CDbl(b)
            Select Case op
                Case "+" : Return x + y
                Case "-" : Return x - y
                Case "*" : Return x * y
                Case Else : Return x / y
            End Select
        End Function
    End Class

    Public Interface IGPMessages
    End Interface

    Public Class GPMessages
        Implements IGPMessages
    End Class

    Public Class GPMessagesClass
        Inherits GPMessages
    End Class
End Namespace
