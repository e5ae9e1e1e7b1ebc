' Stand-in for ESRI ArcObjects (ESRI.ArcGIS.Catalog): the types and members the program calls.
' Members not yet given their behaviour throw NotImplementedException (see README).

Imports ESRI.ArcGIS.Carto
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

Namespace ESRI.ArcGIS.Catalog

    Public Interface IGxObject
        ReadOnly Property FullName() As String
    End Interface

    Public Interface IGxDataset
        ReadOnly Property DatasetName() As IDatasetName
        ReadOnly Property Type() As esriDatasetType
    End Interface

    Public Interface IEnumGxObject
        Function [Next]() As IGxObject
    End Interface

    Public Interface IGxObjectFilter
    End Interface

    Public Class GxFilterDatasets
        Implements IGxObjectFilter
    End Class

    Public Class GxFilterDatasetsClass
        Inherits GxFilterDatasets
    End Class

    Public Class GxFilterFeatureClasses
        Implements IGxObjectFilter
    End Class

    Public Class GxFilterFeatureClassesClass
        Inherits GxFilterFeatureClasses
    End Class

    Public Class GxFilterGeoDatasets
        Implements IGxObjectFilter
    End Class

    Public Class GxFilterGeoDatasetsClass
        Inherits GxFilterGeoDatasets
    End Class

    Public Class GxFilterPointFeatureClasses
        Implements IGxObjectFilter
    End Class

    Public Class GxFilterPointFeatureClassesClass
        Inherits GxFilterPointFeatureClasses
    End Class

    Public Class GxFilterPolygonFeatureClasses
        Implements IGxObjectFilter
    End Class

    Public Class GxFilterPolygonFeatureClassesClass
        Inherits GxFilterPolygonFeatureClasses
    End Class

    Public Class GxFilterPolylineFeatureClasses
        Implements IGxObjectFilter
    End Class

    Public Class GxFilterPolylineFeatureClassesClass
        Inherits GxFilterPolylineFeatureClasses
    End Class

    Public Class GxFilterRasterDatasets
        Implements IGxObjectFilter
    End Class

    Public Class GxFilterRasterDatasetsClass
        Inherits GxFilterRasterDatasets
    End Class

    Public Class GxFilterTablesAndFeatureClasses
        Implements IGxObjectFilter
    End Class

    Public Class GxFilterTablesAndFeatureClassesClass
        Inherits GxFilterTablesAndFeatureClasses
    End Class
End Namespace
