' Stand-in for ESRI ArcObjects (ESRI.ArcGIS.GeoAnalyst): the types and members the program calls.
' Members not yet given their behaviour throw NotImplementedException (see README).

Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesOleDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.NetworkAnalyst
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.esriSystem

Namespace ESRI.ArcGIS.GeoAnalyst

    Public Enum esriRasterEnvSettingEnum
        esriRasterEnvMinOf = 1
        esriRasterEnvMaxOf = 2
        esriRasterEnvValue = 3
    End Enum

    Public Interface IRasterAnalysisEnvironment
        Sub SetCellSize(envType As esriRasterEnvSettingEnum, Optional cellSizeProvider As Object = Nothing)
        Property OutSpatialReference() As ISpatialReference
        Sub SetExtent(envType As esriRasterEnvSettingEnum, Optional extentProvider As Object = Nothing, Optional snapRasterData As Object = Nothing)
    End Interface
End Namespace
