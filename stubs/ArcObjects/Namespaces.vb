' Stand-in for ESRI ArcObjects: namespaces the program imports that hold none of the types it calls,
' the helper the members not yet given their behaviour throw with, and the stand-in's path helper.
Namespace ESRI.ArcGIS
    Friend Module StandInSupport
        Friend Function NotYet() As Exception
            Return New NotImplementedException("stand-in: not yet implemented")
        End Function
    End Module

    Friend Module StandInPaths
        ''' <summary>A path as the program writes it ("\" separators, "." parts) as this machine's full path.</summary>
        Friend Function Normalize(path As String) As String
            If IO.Path.DirectorySeparatorChar = "/"c Then path = path.Replace("\"c, "/"c)
            Dim full = IO.Path.GetFullPath(path)
            If full.Length > 1 Then full = full.TrimEnd(IO.Path.DirectorySeparatorChar)
            Return full
        End Function
    End Module
End Namespace
Namespace ESRI.ArcGIS.ADF.BaseClasses
    Friend Module NamespaceMarker
    End Module
End Namespace
Namespace ESRI.ArcGIS.ADF.CATIDs
    Friend Module NamespaceMarker
    End Module
End Namespace
Namespace ESRI.ArcGIS.ArcCatalog
    Friend Module NamespaceMarker
    End Module
End Namespace
Namespace ESRI.ArcGIS.ArcCatalogUI
    Friend Module NamespaceMarker
    End Module
End Namespace
Namespace ESRI.ArcGIS.ArcMapUI
    Friend Module NamespaceMarker
    End Module
End Namespace
Namespace ESRI.ArcGIS.Catalog.DatabaseUtil
    Friend Module NamespaceMarker
    End Module
End Namespace
Namespace ESRI.ArcGIS.Display
    Friend Module NamespaceMarker
    End Module
End Namespace
Namespace ESRI.ArcGIS.Geoprocessor
    Friend Module NamespaceMarker
    End Module
End Namespace
Namespace ESRI.ArcGIS.Version
    Friend Module NamespaceMarker
    End Module
End Namespace
Namespace ESRI.ArcGIS.esriSpatialAnalystUI
    Friend Module NamespaceMarker
    End Module
End Namespace
