' Stand-in for ESRI ArcObjects (ESRI.ArcGIS.SpatialAnalyst): the types and members the program calls.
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

    Public Class RasterExtractionOp
        Implements IExtractionOp, IRasterAnalysisEnvironment
        Public Function Rectangle(inRaster As IGeoDataset, inRectangle As IEnvelope, selectInside As Boolean) As IGeoDataset Implements IExtractionOp.Rectangle
            Throw NotYet()
        End Function
        Public Function Polygon(inRaster As IGeoDataset, inPolygon As IPolygon, selectInside As Boolean) As IGeoDataset Implements IExtractionOp.Polygon
            Throw NotYet()
        End Function
        Public Sub SetCellSize(envType As esriRasterEnvSettingEnum, Optional cellSizeProvider As Object = Nothing) Implements IRasterAnalysisEnvironment.SetCellSize
            Throw NotYet()
        End Sub
        Public Property OutSpatialReference() As ISpatialReference Implements IRasterAnalysisEnvironment.OutSpatialReference
            Get
                Throw NotYet()
            End Get
            Set(newValue As ISpatialReference)
                Throw NotYet()
            End Set
        End Property
        Public Sub SetExtent(envType As esriRasterEnvSettingEnum, Optional extentProvider As Object = Nothing, Optional snapRasterData As Object = Nothing) Implements IRasterAnalysisEnvironment.SetExtent
            Throw NotYet()
        End Sub
    End Class

    Public Class RasterExtractionOpClass
        Inherits RasterExtractionOp
    End Class
End Namespace
