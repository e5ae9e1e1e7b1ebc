Imports NetTopologySuite.Features
Imports NetTopologySuite.IO
Imports NetTopologySuite.IO.Esri

''' <summary>
''' Shapefiles for the tests: written from well-known text and attribute columns, read back as
''' attribute rows and geometries (NetTopologySuite's shapefile reader and writer).
''' </summary>
Friend Module ShapefileData

    ''' <summary>Writes shpPath (.shp, .shx, .dbf): one feature per WKT, attributes by column.</summary>
    Friend Sub WriteShapefile(shpPath As String, wkts As String(), Optional columns As Dictionary(Of String, Object()) = Nothing)
        Dim reader As New WKTReader()
        Dim features As New List(Of IFeature)
        For i As Integer = 0 To wkts.Length - 1
            Dim attributes As New AttributesTable()
            If columns IsNot Nothing Then
                For Each column In columns
                    attributes.Add(column.Key, column.Value(i))
                Next
            End If
            features.Add(New Feature(reader.Read(wkts(i)), attributes))
        Next
        Shapefile.WriteAllFeatures(features, shpPath)
    End Sub

    ''' <summary>The attribute rows of a shapefile, field name to value.</summary>
    Friend Function ReadAttributes(shpPath As String) As List(Of Dictionary(Of String, Object))
        Dim rows As New List(Of Dictionary(Of String, Object))
        For Each feature In Shapefile.ReadAllFeatures(shpPath)
            Dim row As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase)
            For Each name In feature.Attributes.GetNames()
                row(name) = feature.Attributes(name)
            Next
            rows.Add(row)
        Next
        Return rows
    End Function

    ''' <summary>The geometries of a shapefile, in record order.</summary>
    Friend Function ReadGeometries(shpPath As String) As List(Of NetTopologySuite.Geometries.Geometry)
        Return Shapefile.ReadAllGeometries(shpPath).ToList()
    End Function
End Module
