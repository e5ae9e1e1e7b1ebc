' Stand-in for ESRI ArcObjects (ESRI.ArcGIS.Geoprocessing): the types and members the program calls.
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
Imports ESRI.ArcGIS.NetworkAnalyst
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.esriSystem

Namespace ESRI.ArcGIS.Geoprocessing

    Public Interface IGpEnumList
        Function [Next]() As String
    End Interface

    Public Class GeoProcessor
        Public Function ListDatasets(wildCard As String, datasetType As String) As IGpEnumList
            Throw NotYet()
        End Function
        Public Function ListFeatureClasses(wildCard As String, featureType As String, dataset As String) As IGpEnumList
            Throw NotYet()
        End Function
        Public Sub SetEnvironmentValue(environmentName As String, Value As Object)
            Throw NotYet()
        End Sub
    End Class
End Namespace
