' Stand-in for ESRI ArcObjects (ESRI.ArcGIS): the types and members the program calls.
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
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.esriSystem

Namespace ESRI.ArcGIS

    Public Enum ProductCode
        Engine = 0
        Desktop = 1
        Server = 2
    End Enum

    Public NotInheritable Class RuntimeManager
        Public Shared Function Bind(product As ProductCode) As Boolean
            Return True
        End Function
    End Class
End Namespace
