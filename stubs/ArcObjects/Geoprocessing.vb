' Stand-in for ESRI ArcObjects (ESRI.ArcGIS.Geoprocessing): the types and members the program calls.
' The dataset listings read the real contents of the workspace folder.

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

    ''' <summary>
    ''' The geoprocessor's dataset listings, read off the real contents of the "workspace"
    ''' environment's folder: shapefiles ("name.shp") in a folder, feature classes ("name") and
    ''' feature datasets (subfolders) in a ".gdb" folder. Wildcards take * and ?.
    ''' </summary>
    Public Class GeoProcessor
        Private ReadOnly Environment As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)

        Private Function WorkspaceFolder() As String
            Dim ws As Object = Nothing
            If Not Environment.TryGetValue("workspace", ws) OrElse ws Is Nothing Then Throw New InvalidOperationException("The workspace environment has not been set.")
            Return StandInPaths.Normalize(CStr(ws))
        End Function
        Private Shared Function Matches(name As String, wildCard As String) As Boolean
            If String.IsNullOrEmpty(wildCard) OrElse wildCard = "*" Then Return True
            Dim pattern = "^" & Text.RegularExpressions.Regex.Escape(wildCard).Replace("\*", ".*").Replace("\?", ".") & "$"
            Return Text.RegularExpressions.Regex.IsMatch(name, pattern, Text.RegularExpressions.RegexOptions.IgnoreCase)
        End Function
        Private Shared Function OfType(shpPath As String, featureType As String) As Boolean
            Dim t = If(featureType, "").ToUpperInvariant()
            If t = "" OrElse t = "ALL" OrElse t = "*" Then Return True
            Dim kind = NetTopologySuite.IO.Esri.Shapefile.GetShapeType(shpPath)
            Select Case t
                Case "POINT" : Return NetTopologySuite.IO.Esri.ShapeTypeExtensions.IsPoint(kind)
                Case "MULTIPOINT" : Return NetTopologySuite.IO.Esri.ShapeTypeExtensions.IsMultiPoint(kind)
                Case "POLYLINE", "LINE", "ARC" : Return NetTopologySuite.IO.Esri.ShapeTypeExtensions.IsPolyLine(kind)
                Case "POLYGON" : Return NetTopologySuite.IO.Esri.ShapeTypeExtensions.IsPolygon(kind)
                Case Else : Return False
            End Select
        End Function

        ''' <summary>Datasets in the workspace: feature datasets of a ".gdb" folder; .img and .tif rasters of a folder.</summary>
        Public Function ListDatasets(wildCard As String, datasetType As String) As IGpEnumList
            Dim folder = WorkspaceFolder()
            Dim t = If(datasetType, "").ToUpperInvariant()
            Dim names As New List(Of String)
            If folder.EndsWith(".gdb", StringComparison.OrdinalIgnoreCase) Then
                If t = "" OrElse t = "ALL" OrElse t = "FEATURE" Then names.AddRange(IO.Directory.GetDirectories(folder).Select(Function(d) IO.Path.GetFileName(d)))
            ElseIf t = "" OrElse t = "ALL" OrElse t = "RASTER" Then
                names.AddRange(IO.Directory.GetFiles(folder).Select(Function(f) IO.Path.GetFileName(f)).Where(Function(f) f.EndsWith(".img", StringComparison.OrdinalIgnoreCase) OrElse f.EndsWith(".tif", StringComparison.OrdinalIgnoreCase)))
            End If
            Return New GpList(names.Where(Function(n) Matches(n, wildCard)))
        End Function
        ''' <summary>Feature classes of the workspace (or of the feature dataset named) of a shape type: ALL, POINT, MULTIPOINT, POLYLINE, POLYGON.</summary>
        Public Function ListFeatureClasses(wildCard As String, featureType As String, dataset As String) As IGpEnumList
            Dim folder = WorkspaceFolder()
            Dim gdb = folder.EndsWith(".gdb", StringComparison.OrdinalIgnoreCase) OrElse IO.Path.GetDirectoryName(folder).EndsWith(".gdb", StringComparison.OrdinalIgnoreCase)
            If Not String.IsNullOrEmpty(dataset) Then folder = IO.Path.Combine(folder, dataset)
            Dim names As New List(Of String)
            If IO.Directory.Exists(folder) Then
                For Each f In IO.Directory.GetFiles(folder, "*.shp")
                    Dim name = If(gdb, IO.Path.GetFileNameWithoutExtension(f), IO.Path.GetFileName(f))
                    If Matches(name, wildCard) AndAlso OfType(f, featureType) Then names.Add(name)
                Next
            End If
            Return New GpList(names)
        End Function
        Public Sub SetEnvironmentValue(environmentName As String, Value As Object)
            Environment(environmentName) = Value
        End Sub
    End Class

    Friend Class GpList
        Implements IGpEnumList
        Private ReadOnly Items As List(Of String)
        Private Index As Integer
        Friend Sub New(items As IEnumerable(Of String))
            Me.Items = items.OrderBy(Function(n) n, StringComparer.OrdinalIgnoreCase).ToList()
        End Sub
        ''' <summary>The next name; "" after the last.</summary>
        Public Function [Next]() As String Implements IGpEnumList.[Next]
            If Index >= Items.Count Then Return ""
            Index += 1
            Return Items(Index - 1)
        End Function
    End Class
End Namespace
