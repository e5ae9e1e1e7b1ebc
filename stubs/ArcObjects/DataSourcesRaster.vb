' Stand-in for ESRI ArcObjects (ESRI.ArcGIS.DataSourcesRaster): the types and members the program calls.
' Its classes are in Rasters.vb.

Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesOleDB
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.NetworkAnalyst
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.esriSystem

Namespace ESRI.ArcGIS.DataSourcesRaster

    Public Enum esriGeoTransTypeEnum
        esriGeoTransPolyOrder0 = 0
        esriGeoTransPolyOrder1 = 1
    End Enum

    Public Interface IPixelBlock3
        Inherits IPixelBlock
        Property PixelData(plane As Integer) As Object
        Function GetNoDataMaskVal(plane As Integer, X As Integer, Y As Integer) As Object
        ReadOnly Property HasNoData(plane As Integer) As Boolean
        Property PixelType(plane As Integer) As rstPixelType
    End Interface

    Public Interface IRasterProps
        Function MeanCellSize() As IPnt
        Property Extent() As IEnvelope
        Property Width() As Integer
        Property Height() As Integer
        Property NoDataValue() As Object
        Property PixelType() As rstPixelType
        Property SpatialReference() As ISpatialReference
    End Interface

    Public Interface IRawPixels
        Function CreatePixelBlock(size As IPnt) As IPixelBlock
        Sub Read(pTL As IPnt, pixelblock As IPixelBlock)
        Sub Write(pTL As IPnt, pixelblock As IPixelBlock)
    End Interface

    Public Interface IRasterBand
        Sub ComputeStatsAndHist()
        Sub HasTable(ByRef HasTable As Boolean)
        ReadOnly Property Statistics() As IRasterStatistics
        ReadOnly Property AttributeTable() As ITable
    End Interface

    Public Interface IRasterBandCollection
        ReadOnly Property Item(Index As Integer) As IRasterBand
        ReadOnly Property Count() As Integer
        Function SaveAs(Name As String, Workspace As IWorkspace, Format As String) As IDataset
    End Interface

    Public Interface IRasterStatistics
        Property SkipFactorX() As Integer
        Property SkipFactorY() As Integer
        Sub Recalculate()
        ReadOnly Property Maximum() As Double
    End Interface

    Public Interface IRasterWorkspace
        Function OpenRasterDataset(Name As String) As IRasterDataset
    End Interface

    Public Interface IRasterWorkspaceEx
        Function OpenRasterDataset(Name As String) As IRasterDataset
        Function CreateRasterDataset(Name As String, numBands As Integer, PixelType As rstPixelType, storageDef As IRasterStorageDef, keywords As String, rasterDef As IRasterDef, geometryDef As IGeometryDef) As IRasterDataset
    End Interface

    Public Interface IRasterWorkspace2
        Inherits IRasterWorkspace
        Function CreateRasterDataset(Name As String, Format As String, Origin As IPoint, ColumnCount As Integer, RowCount As Integer, cellSizeX As Double, cellSizeY As Double, numBands As Integer, PixelType As rstPixelType, SpatialReference As ISpatialReference, permanent As Boolean) As IRasterDataset
    End Interface

    Public Interface IRasterGeometryProc
        Sub Warp(sourceControlPoints As IPointCollection, targetControlPoints As IPointCollection, transformType As esriGeoTransTypeEnum, ipRaster As IRaster)
        Sub Rectify(saveas_name As String, Format As String, ipRaster As IRaster)
    End Interface

    Public Interface IRasterCalcUniqueValues
        Sub AddFromRaster(raster As IRaster, iBand As Integer, UniqueValues As IUniqueValues)
    End Interface
End Namespace
