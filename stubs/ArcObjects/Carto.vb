' Stand-in for ESRI ArcObjects (ESRI.ArcGIS.Carto): the types and members the program calls.
' Members not yet given their behaviour throw NotImplementedException (see README).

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

Namespace ESRI.ArcGIS.Carto

    Public Interface IFeatureSelection
        ReadOnly Property SelectionSet() As ISelectionSet
    End Interface

    Public Interface ITableSelection
        ReadOnly Property SelectionSet() As ISelectionSet
    End Interface

    Public Interface IRasterLayer
        ReadOnly Property FilePath() As String
    End Interface

    Public Interface IFeatureLayer
        Property FeatureClass() As IFeatureClass
    End Interface

    Public Interface IStandaloneTable
        ReadOnly Property Table() As ITable
    End Interface

    ''' <summary>A layer on a feature class; a new layer has nothing selected.</summary>
    Public Class FeatureLayer
        Implements IFeatureLayer, IFeatureSelection
        Private FC As IFeatureClass
        Private Selected As ISelectionSet
        Public Property FeatureClass() As IFeatureClass Implements IFeatureLayer.FeatureClass
            Get
                Return FC
            End Get
            Set(newValue As IFeatureClass)
                FC = newValue
                Selected = New RowSelection(TryCast(newValue, HeldTable), New Integer() {})
            End Set
        End Property
        Public ReadOnly Property SelectionSet() As ISelectionSet Implements IFeatureSelection.SelectionSet
            Get
                Return Selected
            End Get
        End Property
    End Class

    Public Class FeatureLayerClass
        Inherits FeatureLayer
    End Class
End Namespace
