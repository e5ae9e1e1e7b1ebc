' Stand-in for ESRI ArcObjects (ESRI.ArcGIS.Catalog): the catalog objects the dialogs answer with
' (a file or folder chosen, as a dataset of a workspace) and the filters that say what a dialog offers.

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

    ''' <summary>
    ''' A dataset chosen in a dialog, named as ArcCatalog names it: a shapefile or dBASE table by its
    ''' folder and name, a class in a ".gdb" folder (or a feature dataset in it) by the geodatabase
    ''' and its name, any other file as a raster by its folder (with a closing separator) and file name.
    ''' </summary>
    Friend Class GxDataset
        Implements IGxObject, IGxDataset
        Private ReadOnly File As String
        Private ReadOnly DSName As DatasetName

        Friend Sub New(file As String)
            Me.File = file
            Dim folder = System.IO.Path.GetDirectoryName(file)
            Dim ext = System.IO.Path.GetExtension(file).ToLowerInvariant()
            Dim gdb = If(folder.EndsWith(".gdb", StringComparison.OrdinalIgnoreCase), folder, System.IO.Path.GetDirectoryName(folder))
            If gdb IsNot Nothing AndAlso gdb.EndsWith(".gdb", StringComparison.OrdinalIgnoreCase) AndAlso (ext = ".shp" OrElse ext = ".dbf") Then
                DSName = NamedAs(gdb, System.IO.Path.GetFileNameWithoutExtension(file), If(ext = ".shp", "File Geodatabase Feature Class", "File Geodatabase Table"), If(ext = ".shp", esriDatasetType.esriDTFeatureClass, esriDatasetType.esriDTTable), True)
            ElseIf ext = ".shp" Then
                DSName = NamedAs(folder, System.IO.Path.GetFileNameWithoutExtension(file), "Shapefile Feature Class", esriDatasetType.esriDTFeatureClass, False)
            ElseIf ext = ".dbf" Then
                DSName = NamedAs(folder, System.IO.Path.GetFileNameWithoutExtension(file), "dBASE Table", esriDatasetType.esriDTTable, False)
            Else
                DSName = NamedAs(folder & System.IO.Path.DirectorySeparatorChar, System.IO.Path.GetFileName(file), "Raster Dataset", esriDatasetType.esriDTRasterDataset, False)
            End If
        End Sub
        Private Shared Function NamedAs(ws As String, name As String, category As String, type As esriDatasetType, gdb As Boolean) As DatasetName
            Return New DatasetName With {.DSName = name, .DSCategory = category, .DSType = type, .WSName = New WorkspaceName With {.Path = ws, .Gdb = gdb}}
        End Function
        Public ReadOnly Property FullName() As String Implements IGxObject.FullName
            Get
                Return File
            End Get
        End Property
        Public ReadOnly Property DatasetName() As IDatasetName Implements IGxDataset.DatasetName
            Get
                Return DSName
            End Get
        End Property
        Public ReadOnly Property Type() As esriDatasetType Implements IGxDataset.Type
            Get
                Return DSName.DSType
            End Get
        End Property
    End Class

    ''' <summary>A folder chosen in a dialog.</summary>
    Friend Class GxFolder
        Implements IGxObject
        Friend Folder As String
        Public ReadOnly Property FullName() As String Implements IGxObject.FullName
            Get
                Return Folder
            End Get
        End Property
    End Class

    ''' <summary>The objects chosen in a dialog, in turn.</summary>
    Friend Class EnumGxObject
        Implements IEnumGxObject
        Private ReadOnly Items As List(Of IGxObject)
        Private Index As Integer
        Friend Sub New(items As IEnumerable(Of IGxObject))
            Me.Items = items.ToList()
        End Sub
        Public Function [Next]() As IGxObject Implements IEnumGxObject.[Next]
            If Index >= Items.Count Then Return Nothing
            Index += 1
            Return Items(Index - 1)
        End Function
    End Class

    ''' <summary>What a filter offers, as a file dialog filter (description|patterns).</summary>
    Friend Module GxFilters
        Friend Function FileFilter(f As IGxObjectFilter) As String
            Const Rasters As String = "*.img;*.tif;*.tiff;*.asc;*.bil;*.jpg;*.png;*.bmp"
            If TypeOf f Is GxFilterPointFeatureClasses Then Return "Point feature classes (*.shp)|*.shp"
            If TypeOf f Is GxFilterPolylineFeatureClasses Then Return "Polyline feature classes (*.shp)|*.shp"
            If TypeOf f Is GxFilterPolygonFeatureClasses Then Return "Polygon feature classes (*.shp)|*.shp"
            If TypeOf f Is GxFilterFeatureClasses Then Return "Feature classes (*.shp)|*.shp"
            If TypeOf f Is GxFilterRasterDatasets Then Return "Raster datasets|" & Rasters
            If TypeOf f Is GxFilterTablesAndFeatureClasses Then Return "Tables and feature classes (*.shp, *.dbf)|*.shp;*.dbf"
            If TypeOf f Is GxFilterGeoDatasets Then Return "Geographic datasets|*.shp;" & Rasters
            Return "Datasets|*.shp;*.dbf;" & Rasters & "|All files|*.*"
        End Function
    End Module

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
