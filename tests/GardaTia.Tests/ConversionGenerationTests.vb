Imports NetTopologySuite.Geometries

''' <summary>
''' The conversion and generation commands (convert.*, gen*, sample plots, zonal plots) and the R
''' ones that work on features (kmeans, r.deldir, r.sample), typed into the interpreter from
''' behind the licence check, on shapefiles each test writes into its own folder.
''' </summary>
<Collection("program")>
Public Class ConversionGenerationTests
    Private ReadOnly program As ProgramFixture

    Public Sub New(fixture As ProgramFixture)
        program = fixture
    End Sub

    ''' <summary>A new folder that is both working folders of the interpreter.</summary>
    Private Function WorkingFolder(name As String) As String
        Dim folder As String = Path.Combine(program.WorkFolder, name & "-" & Guid.NewGuid().ToString("N").Substring(0, 8))
        Directory.CreateDirectory(folder)
        program.Submit("setwd(all=""" & folder & """);")
        Return folder
    End Function

    Private Shared Function Column(ParamArray values As Object()) As Object()
        Return values
    End Function

    Private Shared Function Values(rows As List(Of Dictionary(Of String, Object)), field As String) As Double()
        Return rows.Select(Function(r) Convert.ToDouble(r(field))).ToArray()
    End Function

    Private Shared Function XY(g As Geometry) As String
        Return String.Join(" ", g.Coordinates.Select(Function(c) c.X & "," & c.Y))
    End Function

    Private Shared Function MinimumDistance(points As List(Of Geometry)) As Double
        Dim d As Double = Double.MaxValue
        For i As Integer = 0 To points.Count - 1
            For j As Integer = i + 1 To points.Count - 1
                d = Math.Min(d, points(i).Distance(points(j)))
            Next
        Next
        Return d
    End Function

#Region "Conversion"

    <Fact>
    Public Sub ConvertLinesToPointsWritesEachVertexWithItsLinesID()
        Dim folder As String = WorkingFolder("linestopoints")
        WriteShapefile(Path.Combine(folder, "lines.shp"), {"LINESTRING(0 0, 10 0, 10 10)", "LINESTRING(20 0, 30 0)"},
                       New Dictionary(Of String, Object()) From {{"LINEID", Column(7, 8)}})

        Dim log As String = program.SubmitLicensed("convert.linestopoints(in=""lines.shp"", out=""verts.shp"", uidfield=""LINEID"");")

        Assert.Contains("2 lines converted to points.", log)
        Assert.Equal({"0,0", "10,0", "10,10", "20,0", "30,0"}, ReadGeometries(Path.Combine(folder, "verts.shp")).Select(AddressOf XY))
        Assert.Equal({7.0, 7.0, 7.0, 8.0, 8.0}, Values(ReadAttributes(Path.Combine(folder, "verts.shp")), "LINEID"))
    End Sub

    <Fact>
    Public Sub ConvertPointsToLinesJoinsEachGroupInOrderOrIntoSegments()
        Dim folder As String = WorkingFolder("pointstolines")
        WriteShapefile(Path.Combine(folder, "pts.shp"), {"POINT(0 0)", "POINT(5 5)", "POINT(10 0)", "POINT(20 10)", "POINT(20 0)"},
                       New Dictionary(Of String, Object()) From {{"TRACK", Column(1, 1, 1, 2, 2)}, {"SEQ", Column(2, 1, 3, 2, 1)}})

        Dim log As String = program.SubmitLicensed("convert.pointstolines(in=""pts.shp"", out=""tracks.shp"", uidfield=""TRACK"", orderfield=""SEQ"");")
        program.SubmitLicensed("convert.pointstolines(in=""pts.shp"", out=""steps.shp"", uidfield=""TRACK"", orderfield=""SEQ"", split=TRUE);")

        Assert.Contains("2 lines created.", log)
        Assert.Equal({"5,5 0,0 10,0", "20,0 20,10"}, ReadGeometries(Path.Combine(folder, "tracks.shp")).Select(AddressOf XY))
        Assert.Equal({1.0, 2.0}, Values(ReadAttributes(Path.Combine(folder, "tracks.shp")), "TRACK"))
        Assert.Equal({"5,5 0,0", "0,0 10,0", "20,0 20,10"}, ReadGeometries(Path.Combine(folder, "steps.shp")).Select(AddressOf XY))
    End Sub

    <Fact>
    Public Sub ConvertPointsToPolygonsBuildsOnePolygonPerIDFromTheOrderedVertices()
        Dim folder As String = WorkingFolder("pointstopolygons")
        WriteShapefile(Path.Combine(folder, "pts.shp"), {"POINT(0 0)", "POINT(10 10)", "POINT(0 10)", "POINT(10 0)", "POINT(20 0)", "POINT(30 0)", "POINT(20 10)"},
                       New Dictionary(Of String, Object()) From {{"PLOT", Column(1, 1, 1, 1, 2, 2, 2)}, {"SEQ", Column(1, 3, 2, 4, 1, 2, 3)}})

        Dim log As String = program.SubmitLicensed("convert.pointstopolygons(in=""pts.shp"", out=""plots.shp"", uidfield=""PLOT"", orderfield=""SEQ"");")

        Assert.Contains("2 polygons created.", log)
        Assert.Equal({100.0, 50.0}, ReadGeometries(Path.Combine(folder, "plots.shp")).Select(Function(g) g.Area))
        Assert.Equal({1.0, 2.0}, Values(ReadAttributes(Path.Combine(folder, "plots.shp")), "PLOT"))
    End Sub

    <Fact>
    Public Sub ConvertPolygonsToLinesAndPointsWriteTheBoundariesAndVertices()
        Dim folder As String = WorkingFolder("polygonsto")
        WriteShapefile(Path.Combine(folder, "polys.shp"), {"POLYGON((0 0, 0 10, 10 10, 10 0, 0 0))", "POLYGON((20 0, 20 5, 25 5, 25 0, 20 0))"},
                       New Dictionary(Of String, Object()) From {{"PID", Column(3, 4)}})

        Dim log As String = program.SubmitLicensed("convert.polygonstolines(in=""polys.shp"", out=""rims.shp"", uidfield=""PID"");")
        Dim log2 As String = program.SubmitLicensed("convert.polygonstopoints(in=""polys.shp"", out=""corners.shp"", uidfield=""PID"");")

        Assert.Contains("2 polygons converted to lines.", log)
        Assert.Equal({40.0, 20.0}, ReadGeometries(Path.Combine(folder, "rims.shp")).Select(Function(g) g.Length))
        Assert.Equal({3.0, 4.0}, Values(ReadAttributes(Path.Combine(folder, "rims.shp")), "PID"))
        Assert.Contains("2 polygons converted to points.", log2)
        Dim corners = ReadGeometries(Path.Combine(folder, "corners.shp"))
        Assert.Equal("0,0 0,10 10,10 10,0 0,0", String.Join(" ", corners.Take(5).Select(AddressOf XY)))
        Assert.Equal({3.0, 3.0, 3.0, 3.0, 3.0, 4.0, 4.0, 4.0, 4.0, 4.0}, Values(ReadAttributes(Path.Combine(folder, "corners.shp")), "PID"))
    End Sub

    <Fact>
    Public Sub ConvertTableToLinesMakesOneLinePerRow()
        Dim folder As String = WorkingFolder("tabletolines")
        WriteShapefile(Path.Combine(folder, "moves.shp"), {"POINT(0 0)", "POINT(0 0)"},
                       New Dictionary(Of String, Object()) From {{"MOVE", Column(1, 2)}, {"FX", Column(0.0, 5.0)}, {"FY", Column(0.0, 5.0)}, {"TX", Column(3.0, 5.0)}, {"TY", Column(4.0, 9.0)}})

        Dim log As String = program.SubmitLicensed("convert.tabletolines(in=""moves.dbf"", out=""moves_l.shp"", uidfield=""MOVE"", fromxfield=""FX"", fromyfield=""FY"", toxfield=""TX"", toyfield=""TY"");")

        Assert.Contains("2 lines created.", log)
        Assert.Equal({"0,0 3,4", "5,5 5,9"}, ReadGeometries(Path.Combine(folder, "moves_l.shp")).Select(AddressOf XY))
        Assert.Equal({1.0, 2.0}, Values(ReadAttributes(Path.Combine(folder, "moves_l.shp")), "MOVE"))
    End Sub

#End Region

End Class
