' Stand-in for ESRI ArcObjects (ESRI.ArcGIS.Framework): the types and members the program calls.
' Members not yet given their behaviour throw NotImplementedException (see README).

Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesOleDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.GeoAnalyst
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.NetworkAnalyst
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.esriSystem

Namespace ESRI.ArcGIS.Framework

    Public Interface IMouseCursor
        Sub SetCursor(cursor As Object)
    End Interface

    Public Class MouseCursor
        Implements IMouseCursor
        Public Sub SetCursor(cursor As Object) Implements IMouseCursor.SetCursor
            Throw NotYet()
        End Sub
    End Class

    Public Class MouseCursorClass
        Inherits MouseCursor
    End Class
End Namespace
