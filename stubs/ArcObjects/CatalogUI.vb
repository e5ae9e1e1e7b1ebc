' Stand-in for ESRI ArcObjects (ESRI.ArcGIS.CatalogUI): the types and members the program calls.
' Members not yet given their behaviour throw NotImplementedException (see README).

Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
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

Namespace ESRI.ArcGIS.CatalogUI

    Public Interface IGxDialog
        Property AllowMultiSelect() As Boolean
        Property ButtonCaption() As String
        Property Title() As String
        Property ObjectFilter() As IGxObjectFilter
        Function DoModalOpen(parentWindow As Integer, ByRef Selection As IEnumGxObject) As Boolean
        Function DoModalSave(parentWindow As Integer) As Boolean
        ReadOnly Property FinalLocation() As IGxObject
        Property Name() As String
    End Interface

    Public Class GxDialog
        Implements IGxDialog
        Public Property AllowMultiSelect() As Boolean Implements IGxDialog.AllowMultiSelect
            Get
                Throw NotYet()
            End Get
            Set(newValue As Boolean)
                Throw NotYet()
            End Set
        End Property
        Public Property ButtonCaption() As String Implements IGxDialog.ButtonCaption
            Get
                Throw NotYet()
            End Get
            Set(newValue As String)
                Throw NotYet()
            End Set
        End Property
        Public Property Title() As String Implements IGxDialog.Title
            Get
                Throw NotYet()
            End Get
            Set(newValue As String)
                Throw NotYet()
            End Set
        End Property
        Public Property ObjectFilter() As IGxObjectFilter Implements IGxDialog.ObjectFilter
            Get
                Throw NotYet()
            End Get
            Set(newValue As IGxObjectFilter)
                Throw NotYet()
            End Set
        End Property
        Public Function DoModalOpen(parentWindow As Integer, ByRef Selection As IEnumGxObject) As Boolean Implements IGxDialog.DoModalOpen
            Throw NotYet()
        End Function
        Public Function DoModalSave(parentWindow As Integer) As Boolean Implements IGxDialog.DoModalSave
            Throw NotYet()
        End Function
        Public ReadOnly Property FinalLocation() As IGxObject Implements IGxDialog.FinalLocation
            Get
                Throw NotYet()
            End Get
        End Property
        Public Property Name() As String Implements IGxDialog.Name
            Get
                Throw NotYet()
            End Get
            Set(newValue As String)
                Throw NotYet()
            End Set
        End Property
    End Class

    Public Class GxDialogClass
        Inherits GxDialog
    End Class
End Namespace
