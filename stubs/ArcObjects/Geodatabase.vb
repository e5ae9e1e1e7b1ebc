' Stand-in for ESRI ArcObjects (ESRI.ArcGIS.Geodatabase): the types and members the program calls.
' Members not yet given their behaviour throw NotImplementedException (see README).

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

    Public Class Field
        Implements IField, IFieldEdit, IClone
        Public Property Length() As Integer Implements IField.Length, IFieldEdit.Length
            Get
                Throw NotYet()
            End Get
            Set(newValue As Integer)
                Throw NotYet()
            End Set
        End Property
        Public Property Type() As esriFieldType Implements IField.Type, IFieldEdit.Type
            Get
                Throw NotYet()
            End Get
            Set(newValue As esriFieldType)
                Throw NotYet()
            End Set
        End Property
        Public Property Name() As String Implements IField.Name, IFieldEdit.Name
            Get
                Throw NotYet()
            End Get
            Set(newValue As String)
                Throw NotYet()
            End Set
        End Property
        Public Property GeometryDef() As IGeometryDef Implements IField.GeometryDef, IFieldEdit.GeometryDef
            Get
                Throw NotYet()
            End Get
            Set(newValue As IGeometryDef)
                Throw NotYet()
            End Set
        End Property
        Public Property IsNullable() As Boolean Implements IFieldEdit.IsNullable
            Get
                Throw NotYet()
            End Get
            Set(newValue As Boolean)
                Throw NotYet()
            End Set
        End Property
        Public Property AliasName() As String Implements IFieldEdit.AliasName
            Get
                Throw NotYet()
            End Get
            Set(newValue As String)
                Throw NotYet()
            End Set
        End Property
        Public Property Editable() As Boolean Implements IFieldEdit.Editable
            Get
                Throw NotYet()
            End Get
            Set(newValue As Boolean)
                Throw NotYet()
            End Set
        End Property
        Public Property Precision() As Integer Implements IFieldEdit.Precision
            Get
                Throw NotYet()
            End Get
            Set(newValue As Integer)
                Throw NotYet()
            End Set
        End Property
        Public Function Clone() As IClone Implements IClone.Clone
            Throw NotYet()
        End Function
        Public Function IsEqual(other As IClone) As Boolean Implements IClone.IsEqual
            Throw NotYet()
        End Function
    End Class

    Public Class FieldClass
        Inherits Field
    End Class

    Public Class Fields
        Implements IFields, IFieldsEdit, IClone
        Public Property Field(Index As Integer) As IField Implements IFields.Field, IFieldsEdit.Field
            Get
                Throw NotYet()
            End Get
            Set(newValue As IField)
                Throw NotYet()
            End Set
        End Property
        Public Property FieldCount() As Integer Implements IFields.FieldCount, IFieldsEdit.FieldCount
            Get
                Throw NotYet()
            End Get
            Set(newValue As Integer)
                Throw NotYet()
            End Set
        End Property
        Public Function FindField(Name As String) As Integer Implements IFields.FindField
            Throw NotYet()
        End Function
        Public Sub AddField(Field As IField) Implements IFieldsEdit.AddField
            Throw NotYet()
        End Sub
        Public Function Clone() As IClone Implements IClone.Clone
            Throw NotYet()
        End Function
        Public Function IsEqual(other As IClone) As Boolean Implements IClone.IsEqual
            Throw NotYet()
        End Function
    End Class

    Public Class FieldsClass
        Inherits Fields
    End Class

    Public Class GeometryDef
        Implements IGeometryDef, IGeometryDefEdit
        Public Property GeometryType() As esriGeometryType Implements IGeometryDef.GeometryType, IGeometryDefEdit.GeometryType
            Get
                Throw NotYet()
            End Get
            Set(newValue As esriGeometryType)
                Throw NotYet()
            End Set
        End Property
        Public Property SpatialReference() As ISpatialReference Implements IGeometryDefEdit.SpatialReference
            Get
                Throw NotYet()
            End Get
            Set(newValue As ISpatialReference)
                Throw NotYet()
            End Set
        End Property
        Public Property HasM() As Boolean Implements IGeometryDefEdit.HasM
            Get
                Throw NotYet()
            End Get
            Set(newValue As Boolean)
                Throw NotYet()
            End Set
        End Property
        Public Property HasZ() As Boolean Implements IGeometryDefEdit.HasZ
            Get
                Throw NotYet()
            End Get
            Set(newValue As Boolean)
                Throw NotYet()
            End Set
        End Property
        Public Property AvgNumPoints() As Integer Implements IGeometryDefEdit.AvgNumPoints
            Get
                Throw NotYet()
            End Get
            Set(newValue As Integer)
                Throw NotYet()
            End Set
        End Property
        Public Property GridCount() As Integer Implements IGeometryDefEdit.GridCount
            Get
                Throw NotYet()
            End Get
            Set(newValue As Integer)
                Throw NotYet()
            End Set
        End Property
        Public Property GridSize(Index As Integer) As Double Implements IGeometryDefEdit.GridSize
            Get
                Throw NotYet()
            End Get
            Set(newValue As Double)
                Throw NotYet()
            End Set
        End Property
    End Class

    Public Class GeometryDefClass
        Inherits GeometryDef
    End Class

    Public Class QueryFilter
        Implements IQueryFilter2
        Public Property WhereClause() As String Implements IQueryFilter.WhereClause
            Get
                Throw NotYet()
            End Get
            Set(newValue As String)
                Throw NotYet()
            End Set
        End Property
        Public Sub AddField(fieldName As String) Implements IQueryFilter.AddField
            Throw NotYet()
        End Sub
    End Class

    Public Class QueryFilterClass
        Inherits QueryFilter
    End Class

    Public Class SpatialFilter
        Implements ISpatialFilter
        Public Property WhereClause() As String Implements IQueryFilter.WhereClause
            Get
                Throw NotYet()
            End Get
            Set(newValue As String)
                Throw NotYet()
            End Set
        End Property
        Public Sub AddField(fieldName As String) Implements IQueryFilter.AddField
            Throw NotYet()
        End Sub
        Public Property Geometry() As IGeometry Implements ISpatialFilter.Geometry
            Get
                Throw NotYet()
            End Get
            Set(newValue As IGeometry)
                Throw NotYet()
            End Set
        End Property
        Public Property SpatialRel() As esriSpatialRelEnum Implements ISpatialFilter.SpatialRel
            Get
                Throw NotYet()
            End Get
            Set(newValue As esriSpatialRelEnum)
                Throw NotYet()
            End Set
        End Property
        Public Property GeometryField() As String Implements ISpatialFilter.GeometryField
            Get
                Throw NotYet()
            End Get
            Set(newValue As String)
                Throw NotYet()
            End Set
        End Property
    End Class

    Public Class SpatialFilterClass
        Inherits SpatialFilter
    End Class

    Public Class DataStatistics
        Implements IDataStatistics
        Public ReadOnly Property UniqueValueCount() As Integer Implements IDataStatistics.UniqueValueCount
            Get
                Throw NotYet()
            End Get
        End Property
        Public Property Field() As String Implements IDataStatistics.Field
            Get
                Throw NotYet()
            End Get
            Set(newValue As String)
                Throw NotYet()
            End Set
        End Property
        Public Property Cursor() As ICursor Implements IDataStatistics.Cursor
            Get
                Throw NotYet()
            End Get
            Set(newValue As ICursor)
                Throw NotYet()
            End Set
        End Property
        Public ReadOnly Property UniqueValues() As System.Collections.IEnumerator Implements IDataStatistics.UniqueValues
            Get
                Throw NotYet()
            End Get
        End Property
    End Class

    Public Class DataStatisticsClass
        Inherits DataStatistics
    End Class

    Public Class Workspace
        Implements IWorkspace, IFeatureWorkspace, IWorkspaceEdit, IDataset
        Public ReadOnly Property DatasetNames(DatasetType As esriDatasetType) As IEnumDatasetName Implements IWorkspace.DatasetNames
            Get
                Throw NotYet()
            End Get
        End Property
        Public ReadOnly Property PathName() As String Implements IWorkspace.PathName
            Get
                Throw NotYet()
            End Get
        End Property
        Public Function OpenFeatureClass(Name As String) As IFeatureClass Implements IFeatureWorkspace.OpenFeatureClass
            Throw NotYet()
        End Function
        Public Function CreateFeatureClass(Name As String, Fields As IFields, CLSID As UID, EXTCLSID As UID, FeatureType As esriFeatureType, ShapeFieldName As String, ConfigKeyword As String) As IFeatureClass Implements IFeatureWorkspace.CreateFeatureClass
            Throw NotYet()
        End Function
        Public Function CreateFeatureDataset(Name As String, SpatialReference As ISpatialReference) As IFeatureDataset Implements IFeatureWorkspace.CreateFeatureDataset
            Throw NotYet()
        End Function
        Public Function CreateTable(Name As String, Fields As IFields, CLSID As UID, EXTCLSID As UID, ConfigKeyword As String) As ITable Implements IFeatureWorkspace.CreateTable
            Throw NotYet()
        End Function
        Public Function OpenFeatureDataset(Name As String) As IFeatureDataset Implements IFeatureWorkspace.OpenFeatureDataset
            Throw NotYet()
        End Function
        Public Function OpenTable(Name As String) As ITable Implements IFeatureWorkspace.OpenTable
            Throw NotYet()
        End Function
        Public Function IsBeingEdited() As Boolean Implements IWorkspaceEdit.IsBeingEdited
            Throw NotYet()
        End Function
        Public Sub StartEditing(withUndoRedo As Boolean) Implements IWorkspaceEdit.StartEditing
            Throw NotYet()
        End Sub
        Public Sub StartEditOperation() Implements IWorkspaceEdit.StartEditOperation
            Throw NotYet()
        End Sub
        Public Sub StopEditOperation() Implements IWorkspaceEdit.StopEditOperation
            Throw NotYet()
        End Sub
        Public Sub StopEditing(saveEdits As Boolean) Implements IWorkspaceEdit.StopEditing
            Throw NotYet()
        End Sub
        Public ReadOnly Property Name() As String Implements IDataset.Name
            Get
                Throw NotYet()
            End Get
        End Property
        Public ReadOnly Property Workspace() As IWorkspace Implements IDataset.Workspace
            Get
                Throw NotYet()
            End Get
        End Property
        Public Function Copy(copyName As String, copyWorkspace As IWorkspace) As IDataset Implements IDataset.Copy
            Throw NotYet()
        End Function
    End Class

    Public Class Pnt
        Implements IPnt
        Public Sub SetCoords(dX As Double, dY As Double) Implements IPnt.SetCoords
            Throw NotYet()
        End Sub
        Public Property X() As Double Implements IPnt.X
            Get
                Throw NotYet()
            End Get
            Set(newValue As Double)
                Throw NotYet()
            End Set
        End Property
        Public Property Y() As Double Implements IPnt.Y
            Get
                Throw NotYet()
            End Get
            Set(newValue As Double)
                Throw NotYet()
            End Set
        End Property
    End Class

    Public Class PntClass
        Inherits Pnt
    End Class

    Public Class DblPnt
        Implements IPnt
        Public Sub SetCoords(dX As Double, dY As Double) Implements IPnt.SetCoords
            Throw NotYet()
        End Sub
        Public Property X() As Double Implements IPnt.X
            Get
                Throw NotYet()
            End Get
            Set(newValue As Double)
                Throw NotYet()
            End Set
        End Property
        Public Property Y() As Double Implements IPnt.Y
            Get
                Throw NotYet()
            End Get
            Set(newValue As Double)
                Throw NotYet()
            End Set
        End Property
    End Class

    Public Class DblPntClass
        Inherits DblPnt
    End Class

    Public Class UniqueValues
        Implements IUniqueValues
        Public ReadOnly Property Count() As Integer Implements IUniqueValues.Count
            Get
                Throw NotYet()
            End Get
        End Property
        Public ReadOnly Property UniqueValue(Index As Integer) As Object Implements IUniqueValues.UniqueValue
            Get
                Throw NotYet()
            End Get
        End Property
    End Class

    Public Class UniqueValuesClass
        Inherits UniqueValues
    End Class

    Public Class RasterStorageDef
        Implements IRasterStorageDef
        Public Property CellSize() As IPnt Implements IRasterStorageDef.CellSize
            Get
                Throw NotYet()
            End Get
            Set(newValue As IPnt)
                Throw NotYet()
            End Set
        End Property
        Public Property CompressionType() As esriRasterCompressionType Implements IRasterStorageDef.CompressionType
            Get
                Throw NotYet()
            End Get
            Set(newValue As esriRasterCompressionType)
                Throw NotYet()
            End Set
        End Property
        Public Property PyramidLevel() As Integer Implements IRasterStorageDef.PyramidLevel
            Get
                Throw NotYet()
            End Get
            Set(newValue As Integer)
                Throw NotYet()
            End Set
        End Property
        Public Property PyramidResampleType() As rstResamplingTypes Implements IRasterStorageDef.PyramidResampleType
            Get
                Throw NotYet()
            End Get
            Set(newValue As rstResamplingTypes)
                Throw NotYet()
            End Set
        End Property
    End Class

    Public Class RasterStorageDefClass
        Inherits RasterStorageDef
    End Class

    Public Class RasterDef
        Implements IRasterDef
        Public Property Description() As String Implements IRasterDef.Description
            Get
                Throw NotYet()
            End Get
            Set(newValue As String)
                Throw NotYet()
            End Set
        End Property
        Public Property SpatialReference() As ISpatialReference Implements IRasterDef.SpatialReference
            Get
                Throw NotYet()
            End Get
            Set(newValue As ISpatialReference)
                Throw NotYet()
            End Set
        End Property
    End Class

    Public Class RasterDefClass
        Inherits RasterDef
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
