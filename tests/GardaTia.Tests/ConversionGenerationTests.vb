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
        ' A point without a shape is left out of its line.
        WriteShapefile(Path.Combine(folder, "gaps.shp"), {"POINT(0 0)", "POINT EMPTY", "POINT(10 0)"},
                       New Dictionary(Of String, Object()) From {{"TRACK", Column(1, 1, 1)}, {"SEQ", Column(1, 2, 3)}})
        program.SubmitLicensed("convert.pointstolines(in=""gaps.shp"", out=""gapped.shp"", uidfield=""TRACK"", orderfield=""SEQ"");")
        Assert.Equal({"0,0 10,0"}, ReadGeometries(Path.Combine(folder, "gapped.shp")).Select(AddressOf XY))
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

#Region "Generation"

    <Fact>
    Public Sub GenCirclesInPolysWritesLatticeCirclesWhollyInsideEachPolygon()
        Dim folder As String = WorkingFolder("circles")
        WriteShapefile(Path.Combine(folder, "area.shp"), {"POLYGON((0 0, 0 100, 100 100, 100 0, 0 0))"},
                       New Dictionary(Of String, Object()) From {{"AREAID", Column(5)}})

        Dim log As String = program.SubmitLicensed("gencirclesinpolys(in=""area.shp"", out=""circles.shp"", uidfield=""AREAID"", radius=10);")

        Dim area = ReadGeometries(Path.Combine(folder, "area.shp"))(0)
        Dim circles = ReadGeometries(Path.Combine(folder, "circles.shp"))
        Assert.Contains(circles.Count & " circles generated.", log)
        Assert.True(circles.Count >= 9, circles.Count & " circles")
        Assert.All(circles, Sub(c) Assert.True(area.Contains(c)))
        Assert.All(circles, Sub(c) Assert.InRange(c.Area, 0.99 * Math.PI * 100, Math.PI * 100))
        ' Centres are radius x sqrt(3) apart, so the circles overlap and none coincide.
        Assert.Equal(10 * Math.Sqrt(3), MinimumDistance(circles.Select(Function(c) CType(c.Centroid, Geometry)).ToList()), 3)
        Dim rows = ReadAttributes(Path.Combine(folder, "circles.shp"))
        Assert.Equal(Enumerable.Range(1, circles.Count).Select(Function(i) CDbl(i)), Values(rows, "CIRCLEID"))
        Assert.All(Values(rows, "AREAID"), Sub(v) Assert.Equal(5.0, v))
    End Sub

    <Fact>
    Public Sub GenHexagonsInPolysWritesHexagonsWhollyInsideEachPolygon()
        Dim folder As String = WorkingFolder("hexagons")
        WriteShapefile(Path.Combine(folder, "area.shp"), {"POLYGON((0 0, 0 100, 100 100, 100 0, 0 0))"},
                       New Dictionary(Of String, Object()) From {{"AREAID", Column(5)}})

        Dim log As String = program.SubmitLicensed("genhexagonsinpolys(in=""area.shp"", out=""hexes.shp"", uidfield=""AREAID"", dimension=5, spacing=2);")

        Dim area = ReadGeometries(Path.Combine(folder, "area.shp"))(0)
        Dim hexes = ReadGeometries(Path.Combine(folder, "hexes.shp"))
        Assert.Contains(hexes.Count & " hexagons generated.", log)
        Assert.True(hexes.Count >= 10, hexes.Count & " hexagons")
        Assert.All(hexes, Sub(h) Assert.True(area.Contains(h)))
        ' A hexagon 5 from its centre to each flat side has an area of 2 x sqrt(3) x 5².
        Assert.All(hexes, Sub(h) Assert.Equal(2 * Math.Sqrt(3) * 25, h.Area, 6))
        Assert.All(hexes, Sub(h) Assert.Equal(7, h.NumPoints))
        Assert.Equal(Enumerable.Range(1, hexes.Count).Select(Function(i) CDbl(i)), Values(ReadAttributes(Path.Combine(folder, "hexes.shp")), "HEXID"))
    End Sub

    <Fact>
    Public Sub GenRandomPntsFillsTheExtentKeepingTheMinimumDistance()
        Dim folder As String = WorkingFolder("randomextent")

        Dim log As String = program.SubmitLicensed("genrandompnts(out=""rnd.shp"", extent=c(0, 100, 0, 50), n=30, mindist=6);")

        Assert.Contains("30 random points generated.", log)
        Dim pts = ReadGeometries(Path.Combine(folder, "rnd.shp"))
        Assert.Equal(30, pts.Count)
        Assert.All(pts, Sub(p) Assert.True(p.Coordinate.X >= 0 And p.Coordinate.X <= 100 And p.Coordinate.Y >= 0 And p.Coordinate.Y <= 50))
        Assert.True(MinimumDistance(pts) >= 6)
        Assert.Equal(Enumerable.Range(1, 30).Select(Function(i) CDbl(i)), Values(ReadAttributes(Path.Combine(folder, "rnd.shp")), "PNTID"))
    End Sub

    <Fact>
    Public Sub GenRandomPntsPlacesPointsInTheSelectedPolygonsOutsideTheExclusions()
        Dim folder As String = WorkingFolder("randompolys")
        WriteShapefile(Path.Combine(folder, "fields.shp"), {"POLYGON((0 0, 0 10, 10 10, 10 0, 0 0))", "POLYGON((20 0, 20 10, 30 10, 30 0, 20 0))"},
                       New Dictionary(Of String, Object()) From {{"NAME", Column("a", "b")}})
        WriteShapefile(Path.Combine(folder, "ponds.shp"), {"POLYGON((0 0, 0 10, 5 10, 5 0, 0 0))"})

        Dim log As String = program.SubmitLicensed("genrandompnts(in=""fields.shp"", where=""NAME = 'a'"", exclude=""ponds.shp"", out=""rnd.shp"", n=25);")

        Assert.Contains("25 random points generated.", log)
        Dim pts = ReadGeometries(Path.Combine(folder, "rnd.shp"))
        Assert.Equal(25, pts.Count)
        Assert.All(pts, Sub(p) Assert.True(p.Coordinate.X > 5 And p.Coordinate.X < 10 And p.Coordinate.Y > 0 And p.Coordinate.Y < 10, XY(p)))
        ' Points in a polygon that cannot keep their distance stop after the allowed attempts.
        program.Submit("setparameter(maxattempts=50);")
        Try
            log = program.SubmitLicensed("genrandompnts(in=""ponds.shp"", out=""crowd.shp"", n=5, mindist=100);")
        Finally
            program.Submit("setparameter(maxattempts=1000000);")
        End Try
        Assert.Contains("Unable to generate a valid random point within an acceptable number of attempts (50)", log)
        Assert.Single(ReadGeometries(Path.Combine(folder, "crowd.shp")))
    End Sub

    <Fact>
    Public Sub GenCondRandomPntsScattersPointsWithinTheRadiusOfEachCentre()
        Dim folder As String = WorkingFolder("condrandom")
        WriteShapefile(Path.Combine(folder, "dens.shp"), {"POINT(0 0)", "POINT(100 100)"},
                       New Dictionary(Of String, Object()) From {{"DEN", Column(11, 12)}})

        Dim log As String = program.SubmitLicensed("gencondrandompnts(in=""dens.shp"", out=""visits.shp"", uidfield=""DEN"", n=10, distribution=c(BVUNIFORM, 5));")

        Assert.Contains("20 random points generated.", log)
        Dim pts = ReadGeometries(Path.Combine(folder, "visits.shp"))
        Dim rows = ReadAttributes(Path.Combine(folder, "visits.shp"))
        Assert.Equal(20, pts.Count)
        For i As Integer = 0 To 19
            Dim centre As New Coordinate(If(i < 10, 0, 100), If(i < 10, 0, 100))
            Assert.True(pts(i).Coordinate.Distance(centre) < 5, XY(pts(i)))
            Assert.Equal(If(i < 10, 11.0, 12.0), Values(rows, "DEN")(i))
            Assert.Equal(CDbl(i Mod 10 + 1), Values(rows, "PNTID")(i))
        Next
    End Sub

    <Fact>
    Public Sub GenStratRandomPntsWritesTheNumberEachPolygonAsksFor()
        Dim folder As String = WorkingFolder("stratrandom")
        WriteShapefile(Path.Combine(folder, "strata.shp"), {"POLYGON((0 0, 0 10, 10 10, 10 0, 0 0))", "POLYGON((20 0, 20 10, 30 10, 30 0, 20 0))"},
                       New Dictionary(Of String, Object()) From {{"STRATUM", Column(1, 2)}, {"NPTS", Column(3, 5)}})

        Dim log As String = program.SubmitLicensed("genstratrandompnts(in=""strata.shp"", out=""rnd.shp"", uidfield=""STRATUM"", nfield=""NPTS"", mindist=1);")

        Assert.Contains("8 random points generated.", log)
        Dim polys = ReadGeometries(Path.Combine(folder, "strata.shp"))
        Dim pts = ReadGeometries(Path.Combine(folder, "rnd.shp"))
        Dim strata = Values(ReadAttributes(Path.Combine(folder, "rnd.shp")), "STRATUM")
        Assert.Equal({1.0, 1.0, 1.0, 2.0, 2.0, 2.0, 2.0, 2.0}, strata)
        For i As Integer = 0 To 7
            Assert.True(polys(CInt(strata(i)) - 1).Contains(pts(i)), XY(pts(i)))
        Next
        Assert.True(MinimumDistance(pts.Take(3).ToList()) >= 1 And MinimumDistance(pts.Skip(3).ToList()) >= 1)
    End Sub

    <Fact>
    Public Sub GenRegularPntsInPolysWritesTheGridPointsInsideEachPolygon()
        Dim folder As String = WorkingFolder("regular")
        WriteShapefile(Path.Combine(folder, "plots.shp"), {"POLYGON((0 0, 0 10, 10 10, 10 0, 0 0))"},
                       New Dictionary(Of String, Object()) From {{"PLOT", Column(9)}})

        Dim log As String = program.SubmitLicensed("genregularpntsinpolys(in=""plots.shp"", out=""grid.shp"", uidfield=""PLOT"", xdist=2, ydist=5, randomize=FALSE);")

        ' The grid starts at the top-left corner; points on the boundary are not inside.
        Assert.Contains("4 points generated.", log)
        Assert.Equal({"2,5", "4,5", "6,5", "8,5"}, ReadGeometries(Path.Combine(folder, "grid.shp")).Select(AddressOf XY))
        Dim rows = ReadAttributes(Path.Combine(folder, "grid.shp"))
        Assert.Equal({1.0, 2.0, 3.0, 4.0}, Values(rows, "PNTID"))
        Assert.Equal({9.0, 9.0, 9.0, 9.0}, Values(rows, "PLOT"))
    End Sub

    <Fact>
    Public Sub GenShapesDrawsTheNamedShapeAroundEachPoint()
        Dim folder As String = WorkingFolder("shapes")
        WriteShapefile(Path.Combine(folder, "pts.shp"), {"POINT(0 0)", "POINT(100 50)"})

        Dim log As String = program.SubmitLicensed("genshapes(in=""pts.shp"", out=""plots.shp"", shape=""rectangle"", dim1=5, dim2=2);")

        Assert.Contains("2 shapes generated.", log)
        Dim plots = ReadGeometries(Path.Combine(folder, "plots.shp"))
        Assert.Equal({40.0, 40.0}, plots.Select(Function(g) g.Area))
        Assert.Equal(New Envelope(-5, 5, -2, 2), plots(0).EnvelopeInternal)
        Assert.Equal({0.0, 1.0}, Values(ReadAttributes(Path.Combine(folder, "plots.shp")), "Ref_FID"))
        ' A negative (clockwise) rotation turns the shape as well.
        program.SubmitLicensed("genshapes(in=""pts.shp"", out=""turned.shp"", shape=""rectangle"", dim1=5, dim2=2, rotation=-90);")
        Dim turned = ReadGeometries(Path.Combine(folder, "turned.shp"))(0).EnvelopeInternal
        Assert.Equal({-2.0, 2.0, -5.0, 5.0}, {turned.MinX, turned.MaxX, turned.MinY, turned.MaxY}.Select(Function(v) Math.Round(v, 6)))
    End Sub

    <Fact>
    Public Sub GenVecGridCoversTheExtentWithNumberedCells()
        Dim folder As String = WorkingFolder("vecgrid")

        Dim log As String = program.SubmitLicensed("genvecgrid(out=""cells.shp"", extent=c(0, 30, 0, 20), cellsize=10);")

        Assert.Contains("6 grid features generated.", log)
        Dim cells = ReadGeometries(Path.Combine(folder, "cells.shp"))
        Assert.All(cells, Sub(c) Assert.Equal(100.0, c.Area))
        Dim rows = ReadAttributes(Path.Combine(folder, "cells.shp"))
        Assert.Equal({1.0, 2.0, 3.0, 4.0, 5.0, 6.0}, Values(rows, "CELLID"))
        ' Rows run from the top down, cells from left to right.
        Assert.Equal({0.0, 10.0, 20.0, 0.0, 10.0, 20.0}, Values(rows, "MinX"))
        Assert.Equal({20.0, 20.0, 20.0, 10.0, 10.0, 10.0}, Values(rows, "MaxY"))
    End Sub

    <Fact>
    Public Sub GenVecGridWithOverlapKeepsOnlyThePointsOnTheExtentsFeatures()
        Dim folder As String = WorkingFolder("vecgridoverlap")
        WriteShapefile(Path.Combine(folder, "tri.shp"), {"POLYGON((0 0, 0 20, 20 0, 0 0))"})

        Dim log As String = program.SubmitLicensed("genvecgrid(out=""nodes.shp"", extent=""tri.shp"", cellsize=10, type=""POINT"", overlap=TRUE);")

        ' Of the 3 x 3 nodes, those with x + y <= 20 lie on the triangle.
        Assert.Contains("6 grid features generated.", log)
        Assert.Equal({"0,20", "0,10", "10,10", "0,0", "10,0", "20,0"}, ReadGeometries(Path.Combine(folder, "nodes.shp")).Select(AddressOf XY))
    End Sub

    <Fact>
    Public Sub GenPointInPolyWritesTheCentroidWithTheCopiedAttributes()
        Dim folder As String = WorkingFolder("pointinpoly")
        WriteShapefile(Path.Combine(folder, "polys.shp"), {"POLYGON((0 0, 0 10, 10 10, 10 0, 0 0))", "POLYGON((20 0, 20 4, 30 4, 30 0, 20 0))"},
                       New Dictionary(Of String, Object()) From {{"NAME", Column("a", "b")}})

        Dim log As String = program.SubmitLicensed("genpointinpoly(in=""polys.shp"", out=""cents.shp"", centroid=TRUE, copyfields=TRUE);")

        Assert.Contains("2 points generated.", log)
        Assert.Equal({"5,5", "25,2"}, ReadGeometries(Path.Combine(folder, "cents.shp")).Select(AddressOf XY))
        Assert.Equal({"a", "b"}, ReadAttributes(Path.Combine(folder, "cents.shp")).Select(Function(r) CStr(r("NAME"))))
    End Sub

    <Fact>
    Public Sub GenMCPWritesTheConvexHullOfEachGroupOfThreeOrMorePoints()
        Dim folder As String = WorkingFolder("mcp")
        WriteShapefile(Path.Combine(folder, "fixes.shp"), {"POINT(0 0)", "POINT(10 0)", "POINT(0 10)", "POINT(2 2)", "POINT(50 50)", "POINT(60 50)", "POINT(60 60)", "POINT(70 70)", "POINT(80 80)"},
                       New Dictionary(Of String, Object()) From {{"ANIMAL", Column(1, 1, 1, 1, 2, 2, 2, 3, 3)}})

        Dim log As String = program.SubmitLicensed("genmcp(in=""fixes.shp"", out=""ranges.shp"", uidfield=""ANIMAL"");")

        ' Animal 3 has only two fixes, so it gets no polygon.
        Assert.Contains("2 minimum convex polygons generated.", log)
        Assert.Equal({50.0, 50.0}, ReadGeometries(Path.Combine(folder, "ranges.shp")).Select(Function(g) g.Area))
        Assert.Equal({1.0, 2.0}, Values(ReadAttributes(Path.Combine(folder, "ranges.shp")), "ANIMAL"))
    End Sub

#End Region

#Region "Sample plots"

    <Fact>
    Public Sub GenRegionSamplePlotsWritesPlotsAndZonesOverTheReference()
        Dim folder As String = WorkingFolder("regionplots")
        WriteShapefile(Path.Combine(folder, "region.shp"), {"POLYGON((0 0, 0 20, 40 20, 40 0, 0 0))"})

        Dim log As String = program.SubmitLicensed("genregionsampleplots(in=""region.shp"", out=""plots.shp"", plotsize=10, outzones=""zones.shp"", zonesize=20);")

        Assert.Contains("2 zones created", log)
        Assert.Contains("8 sample plots written.", log)
        Dim plots = ReadAttributes(Path.Combine(folder, "plots.shp"))
        Assert.Equal({1.0, 2.0, 3.0, 4.0, 5.0, 6.0, 7.0, 8.0}, Values(plots, "PlotID"))
        Assert.Equal({1.0, 1.0, 2.0, 2.0, 1.0, 1.0, 2.0, 2.0}, Values(plots, "ZoneID"))
        Assert.All(Values(plots, "PLOTAREA"), Sub(a) Assert.Equal(100.0, a))
        Assert.False(plots(0).ContainsKey("MinX"))
        Assert.Equal({400.0, 400.0}, Values(ReadAttributes(Path.Combine(folder, "zones.shp")), "ZONEAREA"))
    End Sub

    <Fact>
    Public Sub GenRegionSamplePlotsCutsPlotsByBarriersAndMergesTheSmallPieces()
        Dim folder As String = WorkingFolder("regionbarrier")
        WriteShapefile(Path.Combine(folder, "region.shp"), {"POLYGON((0 0, 0 10, 30 10, 30 0, 0 0))"})
        WriteShapefile(Path.Combine(folder, "lake.shp"), {"POLYGON((8 -1, 8 11, 9 11, 9 -1, 8 -1))"})

        Dim log As String = program.SubmitLicensed("genregionsampleplots(in=""region.shp"", out=""plots.shp"", plotsize=10, barrierpolygons=""lake.shp"");")

        ' The lake leaves 8 of plot 1 (kept: at least 0.8 of a plot) and a piece of 1, which
        ' joins plot 2, the neighbour it shares a border with.
        Assert.Contains("1 fragments identified for merging", log)
        Assert.Contains("3 sample plots written.", log)
        Dim rows = ReadAttributes(Path.Combine(folder, "plots.shp"))
        Assert.Equal({2.0, 3.0, 1.0}, Values(rows, "PlotID"))
        Assert.Equal({110.0, 100.0, 80.0}, Values(rows, "PLOTAREA"))
        Assert.Equal(New Envelope(9, 20, 0, 10), ReadGeometries(Path.Combine(folder, "plots.shp"))(0).EnvelopeInternal)
    End Sub

    <Fact>
    Public Sub GenRegionSamplePlotsKeepsOnlyPlotsOverTheSelectedPolygons()
        Dim folder As String = WorkingFolder("regionwhere")
        WriteShapefile(Path.Combine(folder, "region.shp"), {"POLYGON((1 1, 1 19, 19 19, 19 1, 1 1))", "POLYGON((31 1, 31 9, 39 9, 39 1, 31 1))"},
                       New Dictionary(Of String, Object()) From {{"CODE", Column(1, 2)}})

        Dim log As String = program.SubmitLicensed("genregionsampleplots(in=""region.shp"", out=""plots.shp"", plotsize=10, snap=10, where=""CODE = 1"");")

        Assert.Contains("4 sample plots written.", log)
        Assert.Equal(New Envelope(0, 20, 0, 20), New GeometryCollection(ReadGeometries(Path.Combine(folder, "plots.shp")).ToArray()).EnvelopeInternal)
    End Sub

    <Fact>
    Public Sub MergeSamplePlotsMergesAPoorPlotIntoItsNeighbourInTheZone()
        Dim folder As String = WorkingFolder("mergeplots")
        WriteShapefile(Path.Combine(folder, "plots.shp"),
                       {"POLYGON((0 0, 0 10, 10 10, 10 0, 0 0))", "POLYGON((10 0, 10 10, 20 10, 20 0, 10 0))", "POLYGON((20 0, 20 10, 30 10, 30 0, 20 0))"},
                       New Dictionary(Of String, Object()) From {{"PlotID", Column(1, 2, 3)}, {"ZoneID", Column(1, 1, 2)}, {"PlotArea", Column(100.0, 100.0, 100.0)},
                                                                 {"PrSuitHab", Column(0.1, 0.5, 0.9)}, {"ArSuitHab", Column(10.0, 50.0, 90.0)}})

        Dim log As String = program.SubmitLicensed("mergesampleplots(in=""plots.shp"", out=""merged.shp"", plotrule=1, minplotarea=20);")

        ' Plot 1 is below 20; its only neighbour in zone 1 is plot 2.
        Assert.Contains("1 plots identified for merging", log)
        Assert.Contains("2 plots after merging.", log)
        Assert.Equal({200.0, 100.0}, ReadGeometries(Path.Combine(folder, "merged.shp")).Select(Function(g) g.Area))
        Dim rows = ReadAttributes(Path.Combine(folder, "merged.shp"))
        Assert.Equal({200.0, 100.0}, Values(rows, "PlotArea"))
        Assert.Equal(0.3, Values(rows, "PrSuitHab")(0), 9)
        Assert.Equal({60.0, 90.0}, Values(rows, "ArSuitHab"))
        Assert.Equal({1.0, 0.0}, Values(rows, "MergeStat"))
        Assert.False(rows(0).ContainsKey("TmpDelRec"))
    End Sub

    <Fact>
    Public Sub MergeSamplePlotsByEdgeSuitabilityCountsEverySegmentOfTheSharedEdge()
        Dim folder As String = WorkingFolder("mergeplotsedge")
        ' Plot 2 shares a straight edge with plot 1 and plot 3 an L-shaped one; cells of 1 everywhere
        ' but one along the edge with plot 1.
        WriteShapefile(Path.Combine(folder, "plots.shp"),
                       {"POLYGON((0 0, 0 3, 3 3, 3 0, 0 0))", "POLYGON((3 0, 3 3, 6 3, 6 0, 3 0))", "POLYGON((6 0, 6 3, 3 3, 3 6, 9 6, 9 0, 6 0))"},
                       New Dictionary(Of String, Object()) From {{"PlotArea", Column(9.0, 9.0, 27.0)}, {"PrSuitHab", Column(0.5, 0.1, 0.5)}, {"ArSuitHab", Column(4.5, 0.9, 13.5)}})
        File.WriteAllLines(Path.Combine(folder, "suit.asc"), {"ncols 9", "nrows 6", "xllcorner 0", "yllcorner 0", "cellsize 1", "NODATA_value -9999"}.Concat(
                           Enumerable.Range(0, 6).Select(Function(r) If(r = 4, "1 1 1 0 1 1 1 1 1", "1 1 1 1 1 1 1 1 1"))))
        File.WriteAllText(Path.Combine(folder, "suit.prj"), "GEOGCS[""GCS_WGS_1984"",DATUM[""D_WGS_1984"",SPHEROID[""WGS_1984"",6378137.0,298.257223563]],PRIMEM[""Greenwich"",0.0],UNIT[""Degree"",0.0174532925199433]]")
        program.SubmitLicensed("import.asciigrid(in=""suit.asc"", out=""suit.img"", prj=""suit.prj"", pixeltype=""LONG"");")

        Dim log As String = program.SubmitLicensed("mergesampleplots(in=""plots.shp"", out=""merged.shp"", plotrule=2, minplotarea=2, suitability=""suit.img"");")

        ' Plot 3 scores 6 cells on its 6 units of edge, plot 1 only 2 on 3: plot 2 joins plot 3.
        Assert.Contains("2 plots after merging.", log)
        Assert.Equal({9.0, 36.0}, ReadGeometries(Path.Combine(folder, "merged.shp")).Select(Function(g) g.Area))
    End Sub

    <Fact>
    Public Sub PLSSDivideSectionsCutsEachSectionIntoSixteenQuarterQuarters()
        Dim folder As String = WorkingFolder("plss")
        WriteShapefile(Path.Combine(folder, "sections.shp"), {"POLYGON((1000 1000, 1000 2600, 2600 2600, 2600 1000, 1000 1000))"},
                       New Dictionary(Of String, Object()) From {{"SEC", Column(14)}})

        Dim log As String = program.SubmitLicensed("plss.dividesections(in=""sections.shp"", out=""qqs.shp"", copyfields=TRUE);")

        Assert.Contains("1 sections divided.", log)
        Dim pieces = ReadGeometries(Path.Combine(folder, "qqs.shp"))
        Assert.Equal(16, pieces.Count)
        Assert.All(pieces, Sub(g) Assert.Equal(160000.0, g.Area, 3))
        Dim rows = ReadAttributes(Path.Combine(folder, "qqs.shp"))
        Assert.Equal(16, rows.Select(Function(r) CStr(r("QQSID"))).Distinct().Count())
        Dim swsw As Integer = rows.FindIndex(Function(r) CStr(r("QQSID")) = "SWSW")
        Assert.Equal(New Envelope(1000, 1400, 1000, 1400), pieces(swsw).EnvelopeInternal)
        Assert.All(Values(rows, "SEC"), Sub(v) Assert.Equal(14.0, v))
    End Sub

    <Fact>
    Public Sub SamplePerpPointsAlongLinesPlacesPointsOnBothSidesAtEachStation()
        Dim folder As String = WorkingFolder("perppoints")
        WriteShapefile(Path.Combine(folder, "transect.shp"), {"LINESTRING(0 0, 100 0)"},
                       New Dictionary(Of String, Object()) From {{"LINE", Column(4)}})

        Dim log As String = program.SubmitLicensed("sampleperppointsalonglines(in=""transect.shp"", out=""pts.shp"", uidfield=""LINE"", interval=25, start=10, distances=c(5, 8));")

        ' Stations at 10, 35, 60 and 85; at each, points 5 and 8 away on either side.
        Assert.Contains("16 sample points generated.", log)
        Dim pts = ReadGeometries(Path.Combine(folder, "pts.shp"))
        Assert.Equal({10.0, 10.0, 10.0, 10.0, 35.0, 35.0, 35.0, 35.0}, pts.Take(8).Select(Function(p) Math.Round(p.Coordinate.X, 9)))
        Assert.Equal({5.0, 5.0, 8.0, 8.0}, pts.Take(4).Select(Function(p) Math.Round(Math.Abs(p.Coordinate.Y), 9)))
        Assert.Equal(0.0, pts(0).Coordinate.Y + pts(1).Coordinate.Y, 9)
        Dim rows = ReadAttributes(Path.Combine(folder, "pts.shp"))
        Assert.Equal({1.0, 1.0, 1.0, 1.0, 2.0}, Values(rows, "SETID").Take(5))
        Assert.Equal({1.0, 1.0, 2.0, 2.0}, Values(rows, "STRATUM").Take(4))
        Assert.All(Values(rows, "LINE"), Sub(v) Assert.Equal(4.0, v))
    End Sub

    ''' <summary>Four 10 x 10 plots: zone 1 holds three of type 1, zone 2 one of type 1 and none else.</summary>
    Private Shared Sub WriteZonedPlots(folder As String)
        WriteShapefile(Path.Combine(folder, "plots.shp"),
                       {"POLYGON((0 0, 0 10, 10 10, 10 0, 0 0))", "POLYGON((10 0, 10 10, 20 10, 20 0, 10 0))", "POLYGON((0 10, 0 20, 10 20, 10 10, 0 10))", "POLYGON((30 0, 30 10, 40 10, 40 0, 30 0))"},
                       New Dictionary(Of String, Object()) From {{"PlotID", Column(1, 2, 3, 4)}, {"ZoneID", Column(1, 1, 1, 2)}, {"PTYPE", Column(1, 1, 2, 1)}})
        WriteShapefile(Path.Combine(folder, "zones.shp"), {"POLYGON((0 0, 0 20, 20 20, 20 0, 0 0))", "POLYGON((20 0, 20 20, 40 20, 40 0, 20 0))"},
                       New Dictionary(Of String, Object()) From {{"ZoneID", Column(1, 2)}})
    End Sub

    <Fact>
    Public Sub ZonalPlotSummaryWritesTheAreaAndCountOfEachZoneAndPlotType()
        Dim folder As String = WorkingFolder("plotsummary")
        WriteZonedPlots(folder)

        Dim log As String = program.SubmitLicensed("zonalplotsummary(in=""plots.shp"", inzones=""zones.shp"", field=""PTYPE"", out=""summary.csv"", areaunits=""KM2"");")

        Assert.Contains("Plot summary written to", log)
        Assert.Equal({"ZONE,PLOTTYPE,AREA,PLOTCNT", "1,1,0.0002,2", "1,2,0.0001,1", "2,1,0.0001,1"}, File.ReadAllLines(Path.Combine(folder, "summary.csv")))
    End Sub

    <Fact>
    Public Sub ZonalPlotSelectionFlagsPlotsOnlyInZonesWithEnoughOfTheType()
        Dim folder As String = WorkingFolder("plotselection")
        WriteZonedPlots(folder)

        Dim log As String = program.SubmitLicensed("zonalplotselection(in=""plots.shp"", field=""PTYPE"", outfield=""PICKED"", nzones=1, nplots=2);")

        ' Type 1: only zone 1 holds two plots of it, and it holds exactly two. Type 2: no zone holds two.
        Assert.Contains("Plot type: 1<br>Number of eligable zones: 1", log)
        Assert.Contains("Plot type: 2<br>Number of eligable zones: 0", log)
        Assert.Equal({1.0, 1.0, 0.0, 0.0}, Values(ReadAttributes(Path.Combine(folder, "plots.shp")), "PICKED"))
    End Sub

    <Fact>
    Public Sub ZonalPlotSelectionWithoutReplacementUsesAZoneForOnePlotTypeOnly()
        Dim folder As String = WorkingFolder("plotnoreplace")
        WriteShapefile(Path.Combine(folder, "plots.shp"),
                       {"POLYGON((0 0, 0 10, 10 10, 10 0, 0 0))", "POLYGON((10 0, 10 10, 20 10, 20 0, 10 0))", "POLYGON((0 10, 0 20, 10 20, 10 10, 0 10))", "POLYGON((10 10, 10 20, 20 20, 20 10, 10 10))"},
                       New Dictionary(Of String, Object()) From {{"PlotID", Column(1, 2, 3, 4)}, {"ZoneID", Column(1, 1, 1, 1)}, {"PTYPE", Column(1, 1, 2, 2)}})

        Dim log As String = program.SubmitLicensed("zonalplotselection(in=""plots.shp"", field=""PTYPE"", outfield=""PICKED"", nzones=1, nplots=2, replacement=FALSE);")

        ' The one zone holds two plots of each type: the type drawn first takes it, the other finds none left.
        Assert.Contains("Number of eligable zones: 0", log)
        Assert.Equal(2.0, Values(ReadAttributes(Path.Combine(folder, "plots.shp")), "PICKED").Sum())
    End Sub

#End Region

#Region "R statistics"

    <Fact>
    Public Sub KMeansPutsTheTwoGroupsOfValuesInTwoClusters()
        Dim folder As String = WorkingFolder("kmeans")
        WriteShapefile(Path.Combine(folder, "sites.shp"), {"POINT(0 0)", "POINT(1 0)", "POINT(2 0)", "POINT(3 0)", "POINT(4 0)", "POINT(5 0)"},
                       New Dictionary(Of String, Object()) From {{"ALT", Column(1.0, 2.0, 3.0, 101.0, 102.0, 103.0)}, {"TEMP", Column(10.0, 11.0, 10.0, 3.0, 4.0, 3.0)}})

        Dim log As String = program.SubmitLicensed("kmeans(in=""sites.shp"", fields=c(ALT, TEMP), clusters=2, out=""clusters.csv"");")

        Assert.Contains("2 clusters written to field CLUSTER.", log)
        Dim c = Values(ReadAttributes(Path.Combine(folder, "sites.shp")), "CLUSTER")
        Assert.Equal({c(0), c(0), c(0)}, c.Take(3))
        Assert.Equal({c(3), c(3), c(3)}, c.Skip(3))
        Assert.NotEqual(c(0), c(3))
        Dim lines = File.ReadAllLines(Path.Combine(folder, "clusters.csv"))
        Assert.Equal("CLUSTER,SIZE,WITHINSS,CENTER1,CENTER2", lines(0))
        Assert.Equal(CInt(c(0)) & ",3,", lines(CInt(c(0))).Substring(0, 4))
        Assert.EndsWith(",2,10.3333333333333", lines(CInt(c(0))))
    End Sub

    <Fact>
    Public Sub KMeansOnOneFieldWritesTheClusterCentres()
        Dim folder As String = WorkingFolder("kmeans1")
        WriteShapefile(Path.Combine(folder, "sites.shp"), {"POINT(0 0)", "POINT(1 0)", "POINT(2 0)", "POINT(3 0)", "POINT(4 0)", "POINT(5 0)"},
                       New Dictionary(Of String, Object()) From {{"ALT", Column(1.0, 2.0, 3.0, 101.0, 102.0, 103.0)}})

        Dim log As String = program.SubmitLicensed("kmeans(in=""sites.shp"", fields=""ALT"", clusters=2, field=""GROUP"", out=""centres.csv"");")

        Assert.Contains("2 clusters written to field GROUP.", log)
        Dim c = Values(ReadAttributes(Path.Combine(folder, "sites.shp")), "GROUP")
        Dim lines = File.ReadAllLines(Path.Combine(folder, "centres.csv"))
        Assert.Equal(c(0) & ",3,2,2", lines(CInt(c(0))))
        Assert.Equal(c(3) & ",3,2,102", lines(CInt(c(3))))
    End Sub

    <Fact>
    Public Sub RDeldirWritesTheDelaunayEdgesOfThePoints()
        Dim folder As String = WorkingFolder("deldir")
        WriteShapefile(Path.Combine(folder, "pts.shp"), {"POINT(0 0)", "POINT(10 0)", "POINT(5 10)", "POINT(5 3)", "POINT(5 3)"})

        Dim log As String = program.SubmitLicensed("r.deldir(in=""pts.shp"", delaunay=""tri.shp"");")

        ' A triangle with one point inside (given twice): three sides and three spokes.
        Assert.Contains("6 line segments written.", log)
        Dim edges = ReadGeometries(Path.Combine(folder, "tri.shp")).Select(Function(g) g.Length).OrderBy(Function(l) l).ToArray()
        Assert.Equal({Math.Sqrt(34), Math.Sqrt(34), 7.0, 10.0, Math.Sqrt(125), Math.Sqrt(125)}.Select(Function(l) Math.Round(l, 9)), edges.Select(Function(l) Math.Round(l, 9)))
    End Sub

    <Fact>
    Public Sub RSampleFlagsTheNumberAskedForInEachStratum()
        Dim folder As String = WorkingFolder("rsample")
        WriteShapefile(Path.Combine(folder, "units.shp"), Enumerable.Range(0, 10).Select(Function(i) "POINT(" & i & " 0)").ToArray(),
                       New Dictionary(Of String, Object()) From {{"ZONE", Column("a", "a", "a", "a", "a", "b", "b", "b", "b", "b")}})

        Dim log As String = program.SubmitLicensed("r.sample(in=""units.shp"", n=2, stratafield=""ZONE"");")

        Assert.Contains("4 features sampled.", log)
        Dim picked = Values(ReadAttributes(Path.Combine(folder, "units.shp")), "RNDSAMP")
        Assert.Equal(2.0, picked.Take(5).Sum())
        Assert.Equal(2.0, picked.Skip(5).Sum())
    End Sub

#End Region

#Region "Rules and errors"

    <Fact>
    Public Sub MissingOrInvalidValuesStopTheCommandBeforeAnythingIsWritten()
        Dim folder As String = WorkingFolder("missing")
        WriteShapefile(Path.Combine(folder, "lines.shp"), {"LINESTRING(0 0, 10 0)"}, New Dictionary(Of String, Object()) From {{"LINEID", Column(1)}})
        WriteShapefile(Path.Combine(folder, "pts.shp"), {"POINT(0 0)"})

        Assert.Contains("The unique ID field (uidfield) has not been specified.", program.SubmitLicensed("convert.linestopoints(in=""lines.shp"", out=""verts.shp"");"))
        Assert.Contains("The sample size (n) must be greater than 0.", program.SubmitLicensed("genrandompnts(out=""rnd.shp"", extent=c(0, 10, 0, 10));"))
        Assert.Contains("The cell size has not been specified.", program.SubmitLicensed("genvecgrid(out=""grid.shp"", extent=c(0, 10, 0, 10));"))
        Assert.Contains("The grid type must be POINT, LINE or POLYGON.", program.SubmitLicensed("genvecgrid(out=""grid.shp"", extent=c(0, 10, 0, 10), cellsize=1, type=""HEX"");"))
        Assert.Contains("The shape is not recognized: star. Options: CIRCLE, DIAMOND, HEXAGON, SQUARE, TRIANGLE, RECTANGLE, ELLIPSE.", program.SubmitLicensed("genshapes(in=""pts.shp"", out=""shapes.shp"", shape=""star"", dim1=1);"))
        ' Offsets are drawn as x, y pairs, so a one-dimensional distribution is refused.
        Assert.Contains("The distribution must be given as c(BVNORMAL, sd) or c(BVUNIFORM, [minimum,] maximum).", program.SubmitLicensed("gencondrandompnts(in=""pts.shp"", out=""rnd.shp"", n=5, distribution=c(NORMAL, 0, 1));"))
        Assert.Empty(Directory.GetFiles(folder, "*.shp").Select(Function(f) Path.GetFileName(f)).Except({"lines.shp", "pts.shp"}))
    End Sub

    <Fact>
    Public Sub AnInputOfTheWrongGeometryTypeIsRefused()
        Dim folder As String = WorkingFolder("wrongtype")
        WriteShapefile(Path.Combine(folder, "polys.shp"), {"POLYGON((0 0, 0 10, 10 10, 10 0, 0 0))"}, New Dictionary(Of String, Object()) From {{"PID", Column(1)}})

        Dim log As String = program.SubmitLicensed("convert.linestopoints(in=""polys.shp"", out=""verts.shp"", uidfield=""PID"");")

        Assert.Contains("Specified feature dataset is of the wrong type", log)
        Assert.Contains("The specified feature data source could not be found.", log)
        Assert.False(File.Exists(Path.Combine(folder, "verts.shp")))
    End Sub

    <Fact>
    Public Sub TheToolsOwnRulesAreReported()
        Dim folder As String = WorkingFolder("toolrules")
        WriteShapefile(Path.Combine(folder, "pts.shp"), {"POINT(0 0)", "POINT(5 5)", "POINT(9 9)"},
                       New Dictionary(Of String, Object()) From {{"TRACK", Column(1, 1, 2)}, {"SEQ", Column(1, 2, 1)}, {"PICK", Column(1, 0, 1)}})

        ' A group of one point makes no line.
        Dim log As String = program.SubmitLicensed("convert.pointstolines(in=""pts.shp"", out=""tracks.shp"", uidfield=""TRACK"", orderfield=""SEQ"");")
        Assert.Contains("a unique ID corresponded to only one record", log)
        Assert.Contains("1 lines created.", log)
        ' An existing sample field is kept unless overwrite is asked for.
        log = program.SubmitLicensed("r.sample(in=""pts.shp"", n=1, field=""PICK"");")
        Assert.Contains("set overwrite=TRUE", log)
        Assert.Equal({1.0, 0.0, 1.0}, Values(ReadAttributes(Path.Combine(folder, "pts.shp")), "PICK"))
        log = program.SubmitLicensed("kmeans(in=""pts.shp"", fields=""SEQ"", clusters=4);")
        Assert.Contains("The number of clusters is greater than the number of records.", log)
        ' Random points that cannot keep their distance stop after the allowed attempts.
        program.Submit("setparameter(maxattempts=50);")
        Try
            log = program.SubmitLicensed("genrandompnts(out=""crowd.shp"", extent=c(0, 1, 0, 1), n=10, mindist=5);")
        Finally
            program.Submit("setparameter(maxattempts=1000000);")
        End Try
        Assert.Contains("Unable to generate a valid random point within an acceptable number of attempts (50)", log)
        Assert.Single(ReadGeometries(Path.Combine(folder, "crowd.shp")))
    End Sub

#End Region

End Class
