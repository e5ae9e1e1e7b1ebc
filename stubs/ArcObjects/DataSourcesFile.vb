' Stand-in for ESRI ArcObjects (ESRI.ArcGIS.DataSourcesFile): the types and members the program calls.
' Shapefile workspaces are folders on this machine (see Geodatabase.vb).

Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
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

Namespace ESRI.ArcGIS.DataSourcesFile

    ''' <summary>Shapefile workspaces: folders of shapefiles and dBASE tables.</summary>
    Public Class ShapefileWorkspaceFactory
        Implements IWorkspaceFactory
        Public Function OpenFromFile(fileName As String, hWnd As Integer) As IWorkspace Implements IWorkspaceFactory.OpenFromFile
            Return Workspace.Open(fileName, False)
        End Function
        ''' <summary>Opens the folder named by the DATABASE property.</summary>
        Public Function Open(ConnectionProperties As IPropertySet, hWnd As Integer) As IWorkspace Implements IWorkspaceFactory.Open
            Return Workspace.Open(CStr(DirectCast(ConnectionProperties, PropertySet).GetProperty("DATABASE")), False)
        End Function
        ''' <summary>Makes the folder parentDirectory\Name.</summary>
        Public Function Create(parentDirectory As String, Name As String, ConnectionProperties As IPropertySet, hWnd As Integer) As IWorkspaceName Implements IWorkspaceFactory.Create
            Dim path = IO.Path.Combine(StandInPaths.Normalize(parentDirectory), Name)
            IO.Directory.CreateDirectory(path)
            Return Workspace.Open(path, False).FullName()
        End Function
        Public Function IsWorkspace(fileName As String) As Boolean Implements IWorkspaceFactory.IsWorkspace
            Return IO.Directory.Exists(StandInPaths.Normalize(fileName))
        End Function
    End Class

    Public Class ShapefileWorkspaceFactoryClass
        Inherits ShapefileWorkspaceFactory
    End Class
End Namespace
