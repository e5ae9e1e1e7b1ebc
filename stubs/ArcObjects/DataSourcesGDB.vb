' Stand-in for ESRI ArcObjects (ESRI.ArcGIS.DataSourcesGDB): the types and members the program calls.
' File geodatabases are ".gdb" folders in the stand-in's own layout (see Geodatabase.vb); the
' stand-in holds no personal geodatabase.

Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.DataSourcesFile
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

Namespace ESRI.ArcGIS.DataSourcesGDB

    ''' <summary>File geodatabases in the stand-in's own layout: a ".gdb" folder (see Geodatabase.vb).</summary>
    Public Class FileGDBWorkspaceFactory
        Implements IWorkspaceFactory
        Public Function OpenFromFile(fileName As String, hWnd As Integer) As IWorkspace Implements IWorkspaceFactory.OpenFromFile
            If Not IsWorkspace(fileName) Then Throw New IO.DirectoryNotFoundException("The file geodatabase does not exist: " & fileName)
            Return Workspace.Open(fileName, True)
        End Function
        Public Function Open(ConnectionProperties As IPropertySet, hWnd As Integer) As IWorkspace Implements IWorkspaceFactory.Open
            Return OpenFromFile(CStr(DirectCast(ConnectionProperties, PropertySet).GetProperty("DATABASE")), hWnd)
        End Function
        ''' <summary>Makes parentDirectory\Name.gdb (".gdb" added where the name lacks it).</summary>
        Public Function Create(parentDirectory As String, Name As String, ConnectionProperties As IPropertySet, hWnd As Integer) As IWorkspaceName Implements IWorkspaceFactory.Create
            If Not Name.EndsWith(".gdb", StringComparison.OrdinalIgnoreCase) Then Name &= ".gdb"
            Dim path = IO.Path.Combine(StandInPaths.Normalize(parentDirectory), Name)
            If IO.Directory.Exists(path) Then Throw New InvalidOperationException("The file geodatabase already exists: " & path)
            IO.Directory.CreateDirectory(path)
            Return Workspace.Open(path, True).FullName()
        End Function
        Public Function IsWorkspace(fileName As String) As Boolean Implements IWorkspaceFactory.IsWorkspace
            Dim path = StandInPaths.Normalize(fileName)
            Return path.EndsWith(".gdb", StringComparison.OrdinalIgnoreCase) AndAlso IO.Directory.Exists(path)
        End Function
    End Class

    Public Class FileGDBWorkspaceFactoryClass
        Inherits FileGDBWorkspaceFactory
    End Class

    ''' <summary>Personal geodatabases (.mdb): the stand-in holds none, and says so.</summary>
    Public Class AccessWorkspaceFactory
        Implements IWorkspaceFactory
        Private Shared Function NoPersonalGeodatabase(name As String) As Exception
            Return New NotSupportedException("The ArcObjects stand-in holds no personal geodatabase (.mdb): " & name & ". Use a shapefile folder or a file geodatabase (.gdb) instead.")
        End Function
        Public Function OpenFromFile(fileName As String, hWnd As Integer) As IWorkspace Implements IWorkspaceFactory.OpenFromFile
            Throw NoPersonalGeodatabase(fileName)
        End Function
        Public Function Open(ConnectionProperties As IPropertySet, hWnd As Integer) As IWorkspace Implements IWorkspaceFactory.Open
            Throw NoPersonalGeodatabase(CStr(DirectCast(ConnectionProperties, PropertySet).GetProperty("DATABASE")))
        End Function
        Public Function Create(parentDirectory As String, Name As String, ConnectionProperties As IPropertySet, hWnd As Integer) As IWorkspaceName Implements IWorkspaceFactory.Create
            Throw NoPersonalGeodatabase(Name)
        End Function
        Public Function IsWorkspace(fileName As String) As Boolean Implements IWorkspaceFactory.IsWorkspace
            Throw NoPersonalGeodatabase(fileName)
        End Function
    End Class

    Public Class AccessWorkspaceFactoryClass
        Inherits AccessWorkspaceFactory
    End Class
End Namespace
