Imports NetTopologySuite.Geometries

''' <summary>
''' The "Vector analysis" commands (geometry operators), typed into the interpreter from behind the
''' licence check, on shapefiles each test writes into its own folder.
''' </summary>
<Collection("program")>
Public Class VectorAnalysisTests
    Private ReadOnly program As ProgramFixture
    Private ReadOnly folder As String

    Private Const Utm30N As String = "PROJCS[""WGS_1984_UTM_Zone_30N"",GEOGCS[""GCS_WGS_1984"",DATUM[""D_WGS_1984"",SPHEROID[""WGS_1984"",6378137.0,298.257223563]],PRIMEM[""Greenwich"",0.0],UNIT[""Degree"",0.0174532925199433]],PROJECTION[""Transverse_Mercator""],PARAMETER[""False_Easting"",500000.0],PARAMETER[""False_Northing"",0.0],PARAMETER[""Central_Meridian"",-3.0],PARAMETER[""Scale_Factor"",0.9996],PARAMETER[""Latitude_Of_Origin"",0.0],UNIT[""Meter"",1.0]]"
    ''' <summary>A (0-10) and B (10-20) share the edge x = 10; C overlaps A; D lies apart.</summary>
    Private Const SquareA As String = "POLYGON((0 0, 0 10, 10 10, 10 0, 0 0))"
    Private Const SquareB As String = "POLYGON((10 0, 10 10, 20 10, 20 0, 10 0))"
    Private Const SquareC As String = "POLYGON((5 5, 5 15, 15 15, 15 5, 5 5))"
    Private Const SquareD As String = "POLYGON((50 50, 50 60, 60 60, 60 50, 50 50))"

    Public Sub New(fixture As ProgramFixture)
        program = fixture
        folder = Path.Combine(program.WorkFolder, "vector-analysis-" & Guid.NewGuid().ToString("N").Substring(0, 8))
        Directory.CreateDirectory(folder)
        program.Submit("setwd(all=""" & folder & """);")
    End Sub

    ''' <summary>
    ''' Writes name.shp in the working folder, with a UTM 30N .prj: outputs take the inputs'
    ''' system, whatever default spatial reference an earlier test left.
    ''' </summary>
    Private Sub Shapes(name As String, wkts As String(), Optional columns As Dictionary(Of String, Object()) = Nothing)
        ShapefileData.WriteShapefile(Path.Combine(folder, name & ".shp"), wkts, columns)
        File.WriteAllText(Path.Combine(folder, name & ".prj"), Utm30N)
    End Sub

    Private Shared Function Col(name As String, ParamArray values As Object()) As Dictionary(Of String, Object())
        Return New Dictionary(Of String, Object()) From {{name, values}}
    End Function

    Private Function Geometries(name As String) As List(Of Geometry)
        Return ShapefileData.ReadGeometries(Path.Combine(folder, name & ".shp"))
    End Function

    Private Function Field(name As String, fieldName As String) As Double()
        Return ShapefileData.ReadAttributes(Path.Combine(folder, name & ".shp")).Select(Function(r) Convert.ToDouble(r(fieldName))).ToArray()
    End Function

    <Fact>
    Public Sub BufferTakesEachFeaturesDistanceFromTheFieldNamed()
        Shapes("pts", {"POINT(0 0)", "POINT(100 100)"}, Col("D", 1.0, 2.0))

        Dim log = program.SubmitLicensed("buffer(in=""pts.shp"", out=""buf.shp"", dist=""D"", copyfields=TRUE);")

        Assert.Contains("2 buffer polygons written.", log)
        Dim g = Geometries("buf")
        ' Circles of radius 1 and 2, to within the 1% their straight-edged outlines lose.
        Assert.InRange(g(0).Area, 0.99 * Math.PI, Math.PI)
        Assert.InRange(g(1).Area, 0.99 * 4 * Math.PI, 4 * Math.PI)
        Assert.Equal(0.0, g(1).Centroid.Coordinate.Distance(New Coordinate(100, 100)), 9)
        Assert.Equal({1.0, 2.0}, Field("buf", "D"))
    End Sub

    <Fact>
    Public Sub SharedBordersTraceTheEdgeBetweenNeighboursOnce()
        Shapes("sq", {SquareA, SquareB, SquareD}, Col("PID", 1, 2, 3))

        Dim log = program.SubmitLicensed("calc.sharedborders(in=""sq.shp"", out=""borders.shp"", uidfield=""PID"");")

        Assert.Contains("1 shared border lines written.", log)
        Assert.Equal({10.0}, Field("borders", "LENGTH"))
        Assert.Equal({1.0}, Field("borders", "SRCUID"))
        Assert.Equal({2.0}, Field("borders", "NEIGHUID"))
        Assert.Equal(New Envelope(10, 10, 0, 10), Geometries("borders")(0).EnvelopeInternal)
        ' Polygons that touch only at a corner share no border.
        Shapes("corner", {SquareA, "POLYGON((-10 -10, -10 0, 0 0, 0 -10, -10 -10))"}, Col("PID", 1, 2))
        Assert.Contains("0 shared border lines written.", program.SubmitLicensed("calc.sharedborders(in=""corner.shp"", out=""cborders.shp"", uidfield=""PID"");"))
        Assert.Empty(Geometries("cborders"))
    End Sub

    <Fact>
    Public Sub CountPointsInPolygonsCountsThePointsInsideEach()
        Shapes("sq", {SquareA, SquareB, SquareD})
        Shapes("pts", {"POINT(2 2)", "POINT(3 3)", "POINT(15 5)", "POINT(90 90)"})

        Dim log = program.SubmitLicensed("countpntsinpolys(in=""sq.shp"", pnt=""pts.shp"", field=""NPTS"");")

        Assert.Contains("3 polygons updated.", log)
        Assert.Equal({2.0, 1.0, 0.0}, Field("sq", "NPTS"))
    End Sub

    <Fact>
    Public Sub ClipKeepsThePartsInsideTheUnionOfTheClipPolygons()
        Shapes("lines", {"LINESTRING(-5 5, 25 5)", "LINESTRING(-5 50, 25 50)"}, Col("LID", 7, 8))
        Shapes("sq", {SquareA, SquareB})

        Dim log = program.SubmitLicensed("geom.clip(in=""lines.shp"", clip=""sq.shp"", out=""clipped.shp"");")

        Assert.Contains("2 clip polygons processed.", log)
        Dim g = Geometries("clipped")
        Assert.Single(g)
        Assert.Equal(20.0, g(0).Length, 6)
        Assert.Equal({7.0}, Field("clipped", "LID"))
    End Sub

    <Fact>
    Public Sub DifferenceErasesTheClipAreaAndDeletesCoveredFeatures()
        Shapes("land", {"POLYGON((0 0, 0 10, 20 10, 20 0, 0 0))", "POLYGON((6 6, 6 8, 8 8, 8 6, 6 6))"}, Col("PID", 1, 2))
        Shapes("lake", {"POLYGON((5 -5, 5 15, 15 15, 15 -5, 5 -5))"})

        program.SubmitLicensed("geom.difference(in=""land.shp"", clip=""lake.shp"", singlepart=TRUE);")

        Dim g = Geometries("land")
        Assert.Equal({50.0, 50.0}, g.Select(Function(x) x.Area))
        Assert.Equal({1.0, 1.0}, Field("land", "PID"))
        Assert.Equal({0.0, 15.0}, g.Select(Function(x) x.EnvelopeInternal.MinX).OrderBy(Function(x) x))
        ' A feature that two neighbouring clip polygons cover only together is deleted as well.
        Shapes("strip", {"POLYGON((2 2, 2 8, 18 8, 18 2, 2 2))", SquareD}, Col("PID", 1, 2))
        Shapes("pair", {SquareA, SquareB})
        program.SubmitLicensed("geom.difference(in=""strip.shp"", clip=""pair.shp"");")
        Assert.Equal({2.0}, Field("strip", "PID"))
    End Sub

    <Fact>
    Public Sub ExtractInteriorComponentsWritesTheHolesAsPolygons()
        Shapes("holed", {"POLYGON((0 0, 0 10, 10 10, 10 0, 0 0), (2 2, 4 2, 4 4, 2 4, 2 2))"}, Col("PID", 5))

        Dim log = program.SubmitLicensed("geom.extractpolygoncomponents(in=""holed.shp"", out=""holes.shp"", type=""INTERIOR"", copyfields=TRUE);")

        Assert.Contains("1 features processed.", log)
        Dim g = Geometries("holes")
        Assert.Single(g)
        Assert.Equal(4.0, g(0).Area, 9)
        Assert.Equal(New Envelope(2, 4, 2, 4), g(0).EnvelopeInternal)
        Assert.Equal({5.0}, Field("holes", "PID"))
    End Sub

    <Fact>
    Public Sub PolygonIntersectionsWriteTheOverlapOfEachPair()
        Shapes("sq", {SquareA, SquareD, SquareC}, Col("PID", 1, 2, 3))

        program.SubmitLicensed("geom.polygonintersections(in=""sq.shp"", out=""overlaps.shp"", uidfield=""PID"");")

        Dim g = Geometries("overlaps")
        Assert.Single(g)
        Assert.Equal(New Envelope(5, 10, 5, 10), g(0).EnvelopeInternal)
        Assert.Equal(25.0, g(0).Area, 9)
        Assert.Equal({1.0}, Field("overlaps", "REFUID"))
        Assert.Equal({3.0}, Field("overlaps", "CLIPUID"))
    End Sub

    <Fact>
    Public Sub PolygonFetchIsTheLongestChordThatStaysInside()
        ' The L's longest vertex chords cross the notch; the longest one inside is sqrt(104).
        Shapes("ell", {"POLYGON((0 0, 0 10, 2 10, 2 2, 10 2, 10 0, 0 0))"}, Col("PID", 4))

        program.SubmitLicensed("geom.polygonfetch(in=""ell.shp"", out=""fetch.shp"", uidfield=""PID"");")

        Dim g = Geometries("fetch")
        Assert.Single(g)
        Assert.Equal(Math.Sqrt(104), g(0).Length, 6)
        Assert.Equal({4.0}, Field("fetch", "PID"))
    End Sub

    <Fact>
    Public Sub FrontBackSplitsTheOutlineAtTheSilhouetteFromTheSource()
        Shapes("sq", {SquareB})

        Dim log = program.SubmitLicensed("geom.polygonfrontback(in=""sq.shp"", out=""sides.shp"", source=c(0, 5));")

        Assert.Contains("2 lines written.", log)
        Dim g = Geometries("sides")
        Dim front = Field("sides", "Front")
        Assert.Equal({0.0, 1.0}, front)
        Assert.Equal(30.0, g(0).Length, 9)
        Assert.Equal(10.0, g(1).Length, 9)
        Assert.Equal(New Envelope(10, 10, 0, 10), g(1).EnvelopeInternal)
        ' From the east the polygon lies across the bearing's wrap at +-pi; the front is x = 20.
        program.SubmitLicensed("geom.polygonfrontback(in=""sq.shp"", out=""east.shp"", source=c(30, 5));")
        Assert.Equal({0.0, 1.0}, Field("east", "Front"))
        Assert.Equal(New Envelope(20, 20, 0, 10), Geometries("east")(1).EnvelopeInternal)
    End Sub

    <Fact>
    Public Sub SplitPolygonsByLinesCutsCrossedPolygonsAndCopiesTheRest()
        Shapes("sq", {SquareA, SquareD}, Col("PID", 1, 2))
        Shapes("cut", {"LINESTRING(5 -5, 5 15)"})

        Dim log = program.SubmitLicensed("geom.splitpolysbylines(in=""sq.shp"", line=""cut.shp"", out=""pieces.shp"");")

        Assert.Contains("2 polygons processed.", log)
        Assert.Equal({50.0, 50.0, 100.0}, Geometries("pieces").Select(Function(x) x.Area))
        Assert.Equal({1.0, 1.0, 2.0}, Field("pieces", "PID"))
    End Sub

    <Fact>
    Public Sub IntersectFeaturesWritesEachCrossingOncePerPair()
        Shapes("roads", {"LINESTRING(0 0, 10 10)", "LINESTRING(0 10, 10 0)", "LINESTRING(20 0, 20 10)"}, Col("PID", 1, 2, 3))

        Dim log = program.SubmitLicensed("isectfeatures(in=""roads.shp"", uidfield=""PID"", out=""xings.shp"", dim=0);")

        Assert.Contains("1 intersection features written.", log)
        Assert.Equal(New Coordinate(5, 5), Geometries("xings")(0).Coordinate)
        Assert.Equal({1.0}, Field("xings", "R1PID"))
        Assert.Equal({2.0}, Field("xings", "R2PID"))
    End Sub

    <Fact>
    Public Sub IsectPntPolyCopiesThePolygonValuesOntoThePoints()
        Shapes("sq", {SquareA, SquareB}, Col("ZONE", 11, 22))
        Shapes("pts", {"POINT(15 5)", "POINT(2 2)", "POINT(90 90)"}, Col("ZONE2", 0, 0, 0))

        Dim log = program.SubmitLicensed("isectpntpoly(in=""pts.shp"", poly=""sq.shp"", field=""ZONE"");")

        Assert.Contains("3 points processed.", log)
        Dim rows = ShapefileData.ReadAttributes(Path.Combine(folder, "pts.shp"))
        Assert.Equal(22.0, Convert.ToDouble(rows(0)("ZONE")))
        Assert.Equal(11.0, Convert.ToDouble(rows(1)("ZONE")))
        Assert.True(rows(2)("ZONE") Is Nothing OrElse Convert.ToDouble(rows(2)("ZONE")) = 0)
    End Sub

    <Fact>
    Public Sub IsectPolyPolyWritesAreaWeightedStatisticsOfTheOverlaps()
        Shapes("zone", {SquareA})
        Shapes("soil", {"POLYGON((0 0, 0 10, 5 10, 5 0, 0 0))", "POLYGON((5 0, 5 10, 20 10, 20 0, 5 0))"}, Col("VAL", 10.0, 20.0))

        program.SubmitLicensed("isectpolypoly(in=""zone.shp"", poly=""soil.shp"", field=""VAL"", prefix=""S"");")

        Assert.Equal(15.0, Field("zone", "SAWM")(0), 9)
        Assert.Equal(10.0, Field("zone", "SMIN")(0), 9)
        Assert.Equal(20.0, Field("zone", "SMAX")(0), 9)
        Assert.Equal(10 + 20.0 * 50 / 150, Field("zone", "SAWS")(0), 9)
    End Sub

    <Fact>
    Public Sub IsectPolyPolyThematicWritesTheShareOfEachClass()
        Shapes("zone", {SquareA})
        Shapes("soil", {"POLYGON((0 0, 0 10, 3 10, 3 0, 0 0))", "POLYGON((3 0, 3 10, 20 10, 20 0, 3 0))"})
        program.SubmitLicensed("addcodedfield(in=""soil.shp"", field=""CLS"", type=""LONG"", repeat=c(1, 2));")

        program.SubmitLicensed("isectpolypoly(in=""zone.shp"", poly=""soil.shp"", field=""CLS"", thematic=TRUE, proportion=TRUE);")

        Assert.Equal(0.3, Field("zone", "V1")(0), 9)
        Assert.Equal(0.7, Field("zone", "V2")(0), 9)
    End Sub

    <Fact>
    Public Sub LineOfSightLeavesTheShadowBehindABarrier()
        Shapes("wall", {"POLYGON((400 -100, 400 100, 600 100, 600 -100, 400 -100))"})

        Dim log = program.SubmitLicensed("lineofsight2d(in=""wall.shp"", source=c(0, 0), out=""vis.shp"", radius=1000);")

        Assert.Contains("Visibility polygons written.", log)
        Dim g = Geometries("vis")
        Assert.Single(g)
        Assert.True(g(0).Contains(New Point(-800, 0)))
        Assert.True(g(0).Contains(New Point(0, 800)))
        Assert.True(g(0).Contains(New Point(300, 0)))
        Assert.False(g(0).Contains(New Point(800, 0)))
        ' The circle less the wall and the shadow behind it (about 0.25 million).
        Assert.InRange(g(0).Area, 2800000.0, 3000000.0)
    End Sub

    <Fact>
    Public Sub ListIntersectingFeaturesWritesTheCountAndIDsOfEach()
        Shapes("sq", {SquareA, SquareB, SquareD}, Col("PID", 1, 2, 3))

        Dim log = program.SubmitLicensed("listintersectingfeatures(in=""sq.shp"", uidfield=""PID"", out=""touching.csv"");")

        Assert.Contains("3 features listed.", log)
        Assert.Equal({"PID,COUNT,", "1,2,1,2", "2,2,1,2", "3,1,3"}, File.ReadAllLines(Path.Combine(folder, "touching.csv")))
    End Sub

    <Fact>
    Public Sub PointDistancesWritesThePairsAndTheNearestNeighbours()
        Shapes("pts", {"POINT(0 0)", "POINT(3 4)", "POINT(9 12)"}, Col("PID", 1, 2, 3))

        Dim log = program.SubmitLicensed("pointdistances(in=""pts.shp"", uidfield=""PID"", out=""dist.csv"", nn=1, nnout=""nn.csv"");")

        Assert.Contains("3 points read.", log)
        Assert.Equal({"UID1,UID2,DISTANCE", "1,2,5", "1,3,15", "2,3,10"}, File.ReadAllLines(Path.Combine(folder, "dist.csv")))
        Assert.Equal({"UID,UIDNN1,DISTNN1", "1,2,5", "2,1,5", "3,2,10"}, File.ReadAllLines(Path.Combine(folder, "nn.csv")))
        ' Asked for more neighbours than there are, each row lists the two there are.
        program.SubmitLicensed("pointdistances(in=""pts.shp"", uidfield=""PID"", out=""dist3.csv"", nn=3, nnout=""nn3.csv"");")
        Assert.Equal({"1,2,5,3,15", "2,1,5,3,10", "3,2,10,1,15"}, File.ReadAllLines(Path.Combine(folder, "nn3.csv")).Skip(1))
    End Sub

    <Fact>
    Public Sub RipleysKCountsThePairsWithinEachDistance()
        ' Four points 2 apart on a square, at least 2 from the boundary: each has 2 neighbours
        ' within 2, so K = 8 * area / 16 = 0 and 40 at distances 1 and 2.
        Shapes("plot", {"POLYGON((0 0, 0 10, 8 10, 8 0, 0 0))"}, Col("PID", 1))
        Shapes("trees", {"POINT(4 4)", "POINT(4 6)", "POINT(6 4)", "POINT(6 6)"})
        Directory.CreateDirectory(Path.Combine(folder, "rk"))

        Dim log = program.SubmitLicensed("ripleysk(in=""trees.shp"", poly=""plot.shp"", uidfield=""PID"", scale=c(1, 2, 1), iters=1, out=""rk"");")

        Assert.Contains("1 polygons analysed.", log)
        Dim lines = File.ReadAllLines(Path.Combine(folder, "rk", "RipleysK.csv"))
        Assert.Equal(5, lines.Length)
        Assert.Equal("DISTANCE,1,2", lines(0))
        Assert.Equal("POLYGON_1_K,0,40", lines(1))
        Assert.Equal("POLYGON_1_L,1," & (2 - Math.Sqrt(40 / Math.PI)), lines(2))
        ' With fewer than 40 random patterns the envelope is their minimum and maximum: one
        ' pattern gives the same bounds.
        Assert.Equal(lines(3).Replace("POLYGON_1_CIL,", ""), lines(4).Replace("POLYGON_1_CIU,", ""))
        ' The distance to the boundary takes every edge: (6, 4) is 2 from the right-hand one.
        Assert.Equal("6,4,2", File.ReadAllLines(Path.Combine(folder, "rk", "debug.csv"))(3))
    End Sub

    <Fact>
    Public Sub RipleysKWeightsAPointNearTheBoundaryByTheShareOfItsCircleInside()
        ' Three points 1 from two edges of a 10 x 10 square. At distance t each pair counts with
        ' the weight pi t^2 over the part of the circle inside: by hand K = 44.44, 90.29, 116.70.
        Shapes("plot", {"POLYGON((0 0, 0 10, 10 10, 10 0, 0 0))"}, Col("PID", 1))
        Shapes("trees", {"POINT(1 1)", "POINT(2 1)", "POINT(1 2)"})
        Directory.CreateDirectory(Path.Combine(folder, "rk"))

        program.SubmitLicensed("ripleysk(in=""trees.shp"", poly=""plot.shp"", uidfield=""PID"", scale=c(1, 3, 1), iters=1, out=""rk"");")

        Dim k = File.ReadAllLines(Path.Combine(folder, "rk", "RipleysK.csv"))(1).Split(","c).Skip(1).Select(Function(v) CDbl(v)).ToArray()
        Assert.Equal(44.444, k(0), 2)
        Assert.InRange(k(1), 90.29 - 0.3, 90.29 + 0.3)
        Assert.InRange(k(2), 116.7 - 0.3, 116.7 + 0.3)
    End Sub

    <Fact>
    Public Sub RipleysKMeasuresTheBoundaryDistanceToEveryHole()
        Shapes("plot", {"POLYGON((0 0, 0 30, 30 30, 30 0, 0 0), (2 2, 4 2, 4 4, 2 4, 2 2), (20 10, 26 10, 26 26, 20 26, 20 10))"}, Col("PID", 1))
        Shapes("trees", {"POINT(18 18)", "POINT(17 18)"})
        Directory.CreateDirectory(Path.Combine(folder, "rk"))

        Assert.Contains("1 polygons analysed.", program.SubmitLicensed("ripleysk(in=""trees.shp"", poly=""plot.shp"", uidfield=""PID"", scale=c(1, 2, 1), iters=1, out=""rk"");"))

        ' The second hole's left-hand edge (x = 20) is the nearest boundary of both trees.
        Assert.Equal({"18,18,2", "17,18,3"}, File.ReadAllLines(Path.Combine(folder, "rk", "debug.csv")).Skip(1).Take(2))

        ' In an L-shaped plot the inner edge y = 10 runs from x = 10 to 20, so the trees are 5 and 4
        ' from the edge x = 10, not 2 from the line of the edge y = 10.
        Shapes("lplot", {"POLYGON((0 0, 0 20, 10 20, 10 10, 20 10, 20 0, 0 0))"}, Col("PID", 1))
        Shapes("ltrees", {"POINT(5 12)", "POINT(6 12)"})
        Directory.CreateDirectory(Path.Combine(folder, "rkl"))
        program.SubmitLicensed("ripleysk(in=""ltrees.shp"", poly=""lplot.shp"", uidfield=""PID"", scale=c(1, 2, 1), iters=1, out=""rkl"");")
        Assert.Equal({"5,12,5", "6,12,4"}, File.ReadAllLines(Path.Combine(folder, "rkl", "debug.csv")).Skip(1).Take(2))
    End Sub

    <Fact>
    Public Sub DifferenceRefusesLinesBeforeEditingThem()
        Shapes("roads", {"LINESTRING(6 1, 8 1)", "LINESTRING(0 5, 20 5)"})
        Shapes("lake", {"POLYGON((5 -5, 5 15, 15 15, 15 -5, 5 -5))"})

        Dim log = program.SubmitLicensed("geom.difference(in=""roads.shp"", clip=""lake.shp"");")

        Assert.Contains("The specified feature data source could not be found.", log)
        Assert.Equal({2.0, 20.0}, Geometries("roads").Select(Function(x) x.Length))
    End Sub

    <Fact>
    Public Sub ShiftRotateTurnsClockwiseAboutThePivotThenShifts()
        Shapes("sq", {SquareA})

        Dim log = program.SubmitLicensed("shiftrotate(in=""sq.shp"", out=""moved.shp"", rotation=90, pivot=""LL"", shift=c(100, 0));")

        Assert.Contains("1 features written.", log)
        Dim e = Geometries("moved")(0).EnvelopeInternal
        Assert.Equal(100.0, e.MinX, 9)
        Assert.Equal(110.0, e.MaxX, 9)
        Assert.Equal(-10.0, e.MinY, 9)
        Assert.Equal(0.0, e.MaxY, 9)
    End Sub

    <Fact>
    Public Sub SimplifyDropsTheVerticesWithinTheTolerance()
        Shapes("river", {"LINESTRING(0 0, 5 0.1, 10 0, 15 5)"})

        Dim log = program.SubmitLicensed("simplify(in=""river.shp"", out=""thin.shp"", tolerance=1);")

        Assert.Contains("1 features simplified: 4 vertices reduced to 3.", log)
        Assert.Equal({New Coordinate(0, 0), New Coordinate(10, 0), New Coordinate(15, 5)}, Geometries("thin")(0).Coordinates)
    End Sub

    <Fact>
    Public Sub SnapPointsMovesPointsWithinTheToleranceOntoTheLine()
        Shapes("road", {"LINESTRING(0 0, 10 0)"})
        Shapes("pts", {"POINT(5 2)", "POINT(5 20)"}, Col("PID", 1, 2))

        Dim log = program.SubmitLicensed("snappoints(in=""pts.shp"", snap=""road.shp"", out=""snapped.shp"", tolerance=3);")

        Assert.Contains("1 points exceeded the snap tolerance", log)
        Assert.Equal({New Coordinate(5, 0), New Coordinate(5, 20)}, Geometries("snapped").Select(Function(x) x.Coordinate))
        Assert.Equal({2.0, -999.0}, Field("snapped", "SNAPDST"))
        Assert.Equal({1.0, 2.0}, Field("snapped", "PID"))
    End Sub

    <Fact>
    Public Sub SumLineLengthsAddsTheLengthInsideEachPolygon()
        Shapes("sq", {SquareA, SquareB})
        Shapes("roads", {"LINESTRING(-5 5, 25 5)", "LINESTRING(5 -5, 5 15)"})

        Dim log = program.SubmitLicensed("sumlinelengthsinpolys(in=""sq.shp"", line=""roads.shp"", field=""ROADLEN"");")

        Assert.Contains("2 polygons updated.", log)
        Assert.Equal({20.0, 10.0}, Field("sq", "ROADLEN"))
    End Sub
    <Fact>
    Public Sub MissingOrUnknownArgumentsStopTheCommandBeforeAnythingIsWritten()
        Shapes("sq", {SquareA, SquareB}, Col("PID", 1, 2))
        Shapes("cut", {"LINESTRING(5 -5, 5 15)"})
        Shapes("pts", {"POINT(1 1)"})

        Assert.Contains("The buffer distance has not been specified.", program.SubmitLicensed("buffer(in=""sq.shp"", out=""b.shp"");"))
        Assert.Contains("The output feature source has not been specified.", program.SubmitLicensed("geom.clip(in=""cut.shp"", clip=""sq.shp"");"))
        Assert.Contains("or use update=TRUE", program.SubmitLicensed("geom.splitpolysbylines(in=""sq.shp"", line=""cut.shp"");"))
        Assert.Contains("The supported output dimension values are 0, 1 and 2", program.SubmitLicensed("isectfeatures(in=""sq.shp"", uidfield=""PID"", out=""x.shp"", dim=3);"))
        Assert.Contains("The spatial relationship was not recognised", program.SubmitLicensed("listintersectingfeatures(in=""sq.shp"", uidfield=""PID"", out=""l.csv"", relationship=""NEAR"");"))
        Assert.Contains("The output folder has not been specified or does not exist.", program.SubmitLicensed("ripleysk(in=""pts.shp"", poly=""sq.shp"", uidfield=""PID"", out=""nowhere"");"))
        Assert.Contains("Insufficient information", program.SubmitLicensed("pointdistances(in=""cut.shp"");"))
        Assert.Empty(Directory.GetFiles(folder, "*.*").Where(Function(f) Not {"sq", "cut", "pts"}.Contains(Path.GetFileNameWithoutExtension(f))))
        ' An argument the command does not know is reported, and the command still runs.
        Dim log = program.SubmitLicensed("simplify(in=""cut.shp"", out=""s.shp"", tolerance=1, tol=2);")
        Assert.Contains("An unexpected command argument was encountered: tol.", log)
        Assert.Single(Geometries("s"))
    End Sub

    <Fact>
    Public Sub SplitPolygonsInPlaceReplacesEachCutPolygonByItsPieces()
        Shapes("sq", {SquareA, SquareD}, Col("PID", 1, 2))
        Shapes("cut", {"LINESTRING(5 -5, 5 15)", "LINESTRING(-5 5, 15 5)"})

        program.SubmitLicensed("geom.splitpolysbylines(in=""sq.shp"", line=""cut.shp"", update=TRUE);")

        Dim g = Geometries("sq")
        Assert.Equal({100.0, 25.0, 25.0, 25.0, 25.0}, g.Select(Function(x) x.Area))
        Assert.Equal({2.0, 1.0, 1.0, 1.0, 1.0}, Field("sq", "PID"))
    End Sub

    <Fact>
    Public Sub IntersectFeaturesOfTwoSourcesAsLines()
        Shapes("roads", {"LINESTRING(-5 5, 25 5)"}, Col("RID", 7))
        Shapes("sq", {SquareA, SquareB, SquareD}, Col("PID", 1, 2, 3))

        Dim log = program.SubmitLicensed("isectfeatures(in=""roads.shp"", uidfield=""RID"", in2=""sq.shp"", uidfield2=""PID"", out=""parts.shp"", dim=1);")

        Assert.Contains("2 intersection features written.", log)
        Assert.Equal({10.0, 10.0}, Geometries("parts").Select(Function(x) x.Length))
        Assert.Equal({7.0, 7.0}, Field("parts", "R1RID"))
        Assert.Equal({1.0, 2.0}, Field("parts", "R2PID"))
    End Sub

    <Fact>
    Public Sub IntersectFeaturesKeepsTheHoleOfAPolygonResult()
        Const Ring As String = "POLYGON((0 0, 0 30, 30 30, 30 0, 0 0), (10 10, 20 10, 20 20, 10 20, 10 10))"
        Const Wide As String = "POLYGON((0 0, 0 30, 40 30, 40 0, 0 0))"
        Shapes("both", {Ring, Wide}, Col("PID", 1, 2))
        Shapes("ring", {Ring}, Col("PID", 1))
        Shapes("wide", {Wide}, Col("PID", 2))

        ' One source and two sources: the overlap is the ring, 900 less its hole of 100.
        Assert.Contains("1 intersection features written.", program.SubmitLicensed("isectfeatures(in=""both.shp"", uidfield=""PID"", out=""one.shp"", dim=2);"))
        Assert.Contains("1 intersection features written.", program.SubmitLicensed("isectfeatures(in=""ring.shp"", uidfield=""PID"", in2=""wide.shp"", uidfield2=""PID"", out=""two.shp"", dim=2);"))
        Assert.Equal({800.0}, Geometries("one").Select(Function(x) x.Area))
        Assert.Equal({800.0}, Geometries("two").Select(Function(x) x.Area))
    End Sub

    <Fact>
    Public Sub CountPointsSumsTheWeightsAndRefusesAnExistingField()
        Shapes("sq", {SquareA, SquareB})
        Shapes("pts", {"POINT(2 2)", "POINT(3 3)", "POINT(15 5)"}, Col("W", 0.5, 2.0, 4.0))

        program.SubmitLicensed("countpntsinpolys(in=""sq.shp"", pnt=""pts.shp"", field=""WSUM"", weightfield=""W"");")
        Assert.Equal({2.5, 4.0}, Field("sq", "WSUM"))

        Dim log = program.SubmitLicensed("countpntsinpolys(in=""sq.shp"", pnt=""pts.shp"", field=""WSUM"");")
        Assert.Contains("The specified output field already exists.", log)
        Assert.Equal({2.5, 4.0}, Field("sq", "WSUM"))
    End Sub

    <Fact>
    Public Sub LineOfSightFromAPointSourceIsOnePolygonPerPointOrTheirUnion()
        Shapes("wall", {"POLYGON((400 -100, 400 100, 600 100, 600 -100, 400 -100))"})
        Shapes("obs", {"POINT(0 0)", "POINT(5000 0)"})

        program.SubmitLicensed("lineofsight2d(in=""wall.shp"", source=""obs.shp"", out=""each.shp"", radius=1000, uidfield=""OBS"");")
        program.SubmitLicensed("lineofsight2d(in=""wall.shp"", source=""obs.shp"", out=""all.shp"", radius=1000, mode=""UNION"");")

        Dim perPoint = Geometries("each")
        Assert.Equal({0.0, 1.0}, Field("each", "OBS"))
        Assert.False(perPoint(0).Contains(New Point(800, 0)))
        Assert.True(perPoint(1).Contains(New Point(5000, 500)))
        Dim all = Geometries("all")
        Assert.Single(all)
        Assert.Equal(perPoint(0).Area + perPoint(1).Area, all(0).Area, 3)
    End Sub

    <Fact>
    Public Sub PointDistancesBetweenTwoSourcesAsAMatrixAndASummary()
        Shapes("a", {"POINT(0 0)", "POINT(0 10)"}, Col("PID", 1, 2))
        Shapes("b", {"POINT(3 4)", "POINT(6 8)"}, Col("QID", 5, 6))

        program.SubmitLicensed("pointdistances(in=""a.shp"", uidfield=""PID"", in2=""b.shp"", uidfield2=""QID"", out=""m.csv"", format=""MATRIX"");")
        program.SubmitLicensed("pointdistances(in=""a.shp"", uidfield=""PID"", in2=""b.shp"", uidfield2=""QID"", out=""s.csv"", format=""SUMMARY"", multiplier=2);")

        Dim matrix = File.ReadAllLines(Path.Combine(folder, "m.csv"))
        Assert.Equal({"UID,5,6", "1,5,10"}, matrix.Take(2))
        Dim row = matrix(2).Split(","c)
        Assert.Equal("2", row(0))
        Assert.Equal(Math.Sqrt(45), CDbl(row(1)), 9)
        Assert.Equal(Math.Sqrt(40), CDbl(row(2)), 9)
        Dim summary = File.ReadAllLines(Path.Combine(folder, "s.csv"))
        Assert.Equal("UID1,MEAN,MINIMUM,MAXIMUM,VARIANCE,STANDARDDEV,COUNT", summary(0))
        Assert.StartsWith("1,15,10,20,", summary(1))
        Assert.EndsWith(",2", summary(1))
    End Sub

    <Fact>
    Public Sub SnapPointsSearchesAmongSeveralSnapFeatures()
        Shapes("roads", {"LINESTRING(0 0, 10 0)", "LINESTRING(0 5, 10 5)"})
        Shapes("pts", {"POINT(2 4)", "POINT(3 0)", "POINT(20 20)"})

        Dim log = program.SubmitLicensed("snappoints(in=""pts.shp"", snap=""roads.shp"", out=""snapped.shp"", tolerance=2);")

        Assert.Contains("3 points written.", log)
        Assert.Equal({New Coordinate(2, 5), New Coordinate(3, 0), New Coordinate(20, 20)}, Geometries("snapped").Select(Function(x) x.Coordinate))
        Assert.Equal({1.0, 0.0, -999.0}, Field("snapped", "SNAPDST"))
    End Sub

    <Fact>
    Public Sub BufferOfAPolygonAsADonutKeepsOnlyTheRingOutside()
        Shapes("sq", {SquareA})

        program.SubmitLicensed("buffer(in=""sq.shp"", out=""ring.shp"", dist=1, donut=TRUE);")

        Dim ring = Geometries("ring")(0)
        ' 100 + 4 sides of 10 + four quarter circles, less the square itself.
        Assert.InRange(ring.Area, 40 + 0.99 * Math.PI, 40 + Math.PI)
        Assert.False(ring.Contains(New Point(5, 5)))
        Assert.True(ring.Contains(New Point(5, 10.5)))
    End Sub

    <Fact>
    Public Sub ShiftRotateTakesTheShiftFromFieldsAndTurnsAboutAGlobalPivot()
        Shapes("pts", {"POINT(1 0)", "POINT(0 2)"}, New Dictionary(Of String, Object()) From {{"DX", {10.0, 20.0}}, {"DY", {0.0, 5.0}}})

        program.SubmitLicensed("shiftrotate(in=""pts.shp"", out=""moved.shp"", rotation=180, globalpivot=c(0, 0), shift=c(""DX"", ""DY""), copyfields=TRUE);")

        Dim g = Geometries("moved")
        Assert.Equal(9.0, g(0).Coordinate.X, 9)
        Assert.Equal(0.0, g(0).Coordinate.Y, 9)
        Assert.Equal(20.0, g(1).Coordinate.X, 9)
        Assert.Equal(3.0, g(1).Coordinate.Y, 9)
        Assert.Equal({10.0, 20.0}, Field("moved", "DX"))
    End Sub

    <Fact>
    Public Sub SumLineLengthsWeightsEachLineAndOverwritesOnlyWithUpdate()
        Shapes("sq", {SquareA, SquareB})
        Shapes("roads", {"LINESTRING(-5 5, 25 5)", "LINESTRING(5 -5, 5 15)"}, Col("W", 2.0, 0.5))

        program.SubmitLicensed("sumlinelengthsinpolys(in=""sq.shp"", line=""roads.shp"", field=""ROADLEN"");")
        Assert.Contains("already exists", program.SubmitLicensed("sumlinelengthsinpolys(in=""sq.shp"", line=""roads.shp"", field=""ROADLEN"", weightfield=""W"");"))
        Assert.Equal({20.0, 10.0}, Field("sq", "ROADLEN"))
        program.SubmitLicensed("sumlinelengthsinpolys(in=""sq.shp"", line=""roads.shp"", field=""ROADLEN"", weightfield=""W"", update=TRUE);")

        Assert.Equal({25.0, 20.0}, Field("sq", "ROADLEN"))
    End Sub
End Class
