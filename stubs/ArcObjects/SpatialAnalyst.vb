' Stand-in for ESRI ArcObjects (ESRI.ArcGIS.SpatialAnalyst): the types and members the program calls.
' Its classes are in Rasters.vb.

Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesOleDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.NetworkAnalyst
Imports ESRI.ArcGIS.esriSystem

Namespace ESRI.ArcGIS.SpatialAnalyst

    Public Interface IExtractionOp
        Function Rectangle(inRaster As IGeoDataset, inRectangle As IEnvelope, selectInside As Boolean) As IGeoDataset
        Function Polygon(inRaster As IGeoDataset, inPolygon As IPolygon, selectInside As Boolean) As IGeoDataset
    End Interface
End Namespace
