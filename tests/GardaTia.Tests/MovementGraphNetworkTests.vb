Imports System.Data.Common
Imports GardaTia.RENVILIA

''' <summary>
''' Movement, graph, network and location time series commands on data the tests write: path
''' metrics, random walks, step selection samples, graphs from patches, graph files and their least
''' cost paths and spanning trees, meshes, visibility graphs, network routes and service areas over a
''' .gdb feature dataset, and location time series in an Access (SQLite) database.
''' </summary>
<Collection("program")>
Public Class MovementGraphNetworkTests
    Private ReadOnly program As ProgramFixture
    Private ReadOnly folder As String

    Public Sub New(fixture As ProgramFixture)
        program = fixture
        folder = Path.Combine(Path.GetTempPath(), "movement-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(folder, "in"))
        Directory.CreateDirectory(Path.Combine(folder, "out"))
        program.Submit("setwd(in=""" & Path.Combine(folder, "in") & """, out=""" & Path.Combine(folder, "out") & """);")
    End Sub

    Private Function InFile(name As String) As String
        Return Path.Combine(folder, "in", name)
    End Function

    Private Function OutFile(name As String) As String
        Return Path.Combine(folder, "out", name)
    End Function

    ''' <summary>Points with a UID and an ORDER field (1, 2, ...) and a GRP of 1.</summary>
    Private Sub WritePath(name As String, ParamArray xy As Double())
        Dim n = xy.Length \ 2
        ShapefileData.WriteShapefile(InFile(name), Enumerable.Range(0, n).Select(Function(i) "POINT(" & xy(2 * i) & " " & xy(2 * i + 1) & ")").ToArray(), New Dictionary(Of String, Object()) From {
            {"UID", Enumerable.Range(1, n).Select(Function(i) CObj(i)).ToArray()},
            {"ORDER", Enumerable.Range(1, n).Select(Function(i) CObj(i)).ToArray()},
            {"GRP", Enumerable.Range(1, n).Select(Function(i) CObj(1)).ToArray()}})
    End Sub

    <Fact>
    Public Sub PathMetricsWritesStepLengthsBearingsAndTurnAngles()
        WritePath("track.shp", 0, 0, 3, 4, 3, 10, 9, 10)
        Dim log = program.SubmitLicensed("movement.pathmetrics(in=""track.shp"", uidfield=""UID"", orderfield=""ORDER"", groupfield=""GRP"", steplengthfield=""SL"", bearingfield=""BR"", turnanglefield=""TA"");")
        Assert.Contains("4 features updated.", log)
        Dim rows = ShapefileData.ReadAttributes(InFile("track.shp"))
        Assert.Equal({5.0, 6.0, 6.0, -999.0}, rows.Select(Function(r) CDbl(r("SL"))))
        Assert.Equal({36.87, 0.0, 90.0, -999.0}, rows.Select(Function(r) System.Math.Round(CDbl(r("BR")), 2)))
        Assert.Equal({-999.0, -36.87, 90.0, -999.0}, rows.Select(Function(r) System.Math.Round(CDbl(r("TA")), 2)))
    End Sub

    <Fact>
    Public Sub SimpleCrwWalksStraightWithoutTurning()
        ShapefileData.WriteShapefile(InFile("starts.shp"), {"POINT(0 0)", "POINT(500 500)"}, New Dictionary(Of String, Object()) From {{"ID", New Object() {7, 8}}})
        Dim log = program.SubmitLicensed("movement.simplecrw(in=""starts.shp"", uidfield=""ID"", out=""walk.shp"", outlines=""steps.shp"", steps=3, iters=2, tadistr=c(uniform, 0, 0), sldistr=c(uniform, 10, 10));")
        Assert.Contains("16 path points written.", log)
        Dim rows = ShapefileData.ReadAttributes(OutFile("walk.shp"))
        Dim pts = ShapefileData.ReadGeometries(OutFile("walk.shp"))
        ' Every path runs 3 steps of 10 in a straight line: its last point lies 30 from its start.
        For i As Integer = 0 To 15 Step 4
            Assert.Equal({1, 2, 3, 4}, rows.Skip(i).Take(4).Select(Function(r) CInt(r("STEP"))))
            Assert.Equal(30.0, pts(i).Distance(pts(i + 3)), 6)
        Next
        Assert.Equal({7, 7, 8, 8}, rows.Where(Function(r) CInt(r("STEP")) = 1).Select(Function(r) CInt(r("ID"))))
        Dim lines = ShapefileData.ReadGeometries(OutFile("steps.shp"))
        Assert.Equal(12, lines.Count)
        Assert.All(lines, Sub(l) Assert.Equal(10.0, l.Length, 6))
    End Sub

    <Fact>
    Public Sub SsfSamplesDrawStepsFromEachObservedLocation()
        WritePath("obs.shp", 0, 0, 0, 10, 0, 20, 10, 20)
        Dim log = program.SubmitLicensed("movement.ssfsamples(in=""obs.shp"", uidfield=""UID"", orderfield=""ORDER"", out=""samples.shp"", n=3, tadistr=c(uniform, 90, 90), sldistr=c(uniform, 5, 5), includeobserved=TRUE);")
        Assert.Contains("8 steps written.", log)
        Dim rows = ShapefileData.ReadAttributes(OutFile("samples.shp"))
        Dim ends = ShapefileData.ReadGeometries(OutFile("samples.shp")).Select(Function(g) g.Coordinates.Last()).ToList()
        ' Both locations are reached heading north, so a turn of 90 points east.
        Assert.Equal({1, 0, 0, 0, 1, 0, 0, 0}, rows.Select(Function(r) CInt(r("OBSERVED"))))
        Assert.Equal({10.0, 5, 5, 5, 10, 5, 5, 5}, rows.Select(Function(r) System.Math.Round(CDbl(r("STEPLENGTH")), 6)))
        Assert.Equal({0.0, 5, 5, 5, 10, 5, 5, 5}, ends.Select(Function(c) System.Math.Round(c.X, 6)))
        Assert.Equal({20.0, 10, 10, 10, 20, 20, 20, 20}, ends.Select(Function(c) System.Math.Round(c.Y, 6)))
    End Sub

    <Fact>
    Public Sub GraphFromPointsJoinsPointsWithinTheThreshold()
        ShapefileData.WriteShapefile(InFile("nodes.shp"), {"POINT(0 0)", "POINT(10 0)", "POINT(20 0)", "POINT(100 100)"}, New Dictionary(Of String, Object()) From {{"NID", New Object() {1, 2, 3, 4}}})
        Dim log = program.SubmitLicensed("graph.createfrompoints(in=""nodes.shp"", uidfield=""NID"", threshold=15, out=""edges.shp"", nodefile=""nodes.txt"", edgefile=""edges.txt"");")
        Assert.Contains("2 edges written.", log)
        Dim rows = ShapefileData.ReadAttributes(OutFile("edges.shp"))
        Assert.Equal({"1-2", "2-3"}, rows.Select(Function(r) r("FROMNODE").ToString() & "-" & r("TONODE").ToString()))
        Assert.Equal({10.0, 10.0}, rows.Select(Function(r) CDbl(r("LENGTH"))))
        Assert.Equal(5, File.ReadAllLines(OutFile("nodes.txt")).Length)
        Assert.Equal({"EDGEID,NODEIDFROM,NODEIDTO,EDGELENGTH", "1,1,2,10", "2,2,3,10"}, File.ReadAllLines(OutFile("edges.txt")))
    End Sub

    <Fact>
    Public Sub GraphFromPolygonsJoinsPolygonsByTheirBoundaryGap()
        ShapefileData.WriteShapefile(InFile("patches.shp"), {"POLYGON((0 0, 0 10, 10 10, 10 0, 0 0))", "POLYGON((15 0, 15 10, 25 10, 25 0, 15 0))", "POLYGON((100 0, 100 10, 110 10, 110 0, 100 0))"}, New Dictionary(Of String, Object()) From {{"PID", New Object() {1, 2, 3}}})
        Dim log = program.SubmitLicensed("graph.createfrompolygons(in=""patches.shp"", uidfield=""PID"", threshold=10, out=""pedges.shp"", outlinks=""links.shp"", outnodes=""pnodes.shp"", nodefile=""pnodes.txt"", edgefile=""pedges.txt"");")
        Assert.Contains("1 edges written.", log)
        Dim edge = ShapefileData.ReadAttributes(OutFile("pedges.shp")).Single()
        Assert.Equal(15.0, CDbl(edge("LENGTH")), 6)
        Assert.Equal(5.0, CDbl(edge("LINKLENGTH")), 6)
        Assert.Equal(5.0, ShapefileData.ReadGeometries(OutFile("links.shp")).Single().Length, 6)
        Assert.Equal({"5 5", "20 5", "105 5"}, ShapefileData.ReadGeometries(OutFile("pnodes.shp")).Select(Function(g) g.Coordinate.X & " " & g.Coordinate.Y))
    End Sub

    ''' <summary>A square 1-2-3-4 of side 10 with the diagonal 1-3, edge weights in W, written as square.xml.</summary>
    Private Sub WriteSquareGraph()
        ShapefileData.WriteShapefile(InFile("gnodes.shp"), {"POINT(0 0)", "POINT(10 0)", "POINT(10 10)", "POINT(0 10)"}, New Dictionary(Of String, Object()) From {{"NID", New Object() {1, 2, 3, 4}}})
        ShapefileData.WriteShapefile(InFile("gedges.shp"), {"LINESTRING(0 0, 10 0)", "LINESTRING(10 0, 10 10)", "LINESTRING(10 10, 0 10)", "LINESTRING(0 10, 0 0)", "LINESTRING(0 0, 10 10)"}, New Dictionary(Of String, Object()) From {
            {"EID", New Object() {1, 2, 3, 4, 5}}, {"W", New Object() {5.0, 5.0, 10.0, 10.0, 30.0}}})
        Dim log = program.SubmitLicensed("graph.generate(nodes=""gnodes.shp"", nodeuidfield=""NID"", edges=""gedges.shp"", edgeuidfield=""EID"", weightfield=""W"", tolerance=0.5, out=""square.xml"");")
        Assert.Contains("4 nodes added to graph", log)
        Assert.Contains("10 edges added to graph", log)
    End Sub

    <Fact>
    Public Sub GraphGenerateWritesTheGraphAsXml()
        WriteSquareGraph()
        Dim xml = XDocument.Load(OutFile("square.xml"))
        Assert.Equal("10", xml.Root.Element("EdgeCnt").Value)
        Assert.Equal({"1", "2", "3", "4"}, xml.Root.Element("NodeEID").Elements().Select(Function(e) e.Value))
    End Sub

    <Fact>
    Public Sub LeastCostPathFollowsTheCheapestEdges()
        WriteSquareGraph()
        Dim log = program.SubmitLicensed("graph.leastcostpath(in=""" & OutFile("square.xml") & """, source=1, target=3, outlines=""path.shp"");")
        Assert.Contains("Path cost: 10", log)
        Assert.Contains("Path nodes: 1, 2, 3", log)
        Assert.Equal(20.0, ShapefileData.ReadGeometries(OutFile("path.shp")).Sum(Function(g) g.Length), 6)
    End Sub

    <Fact>
    Public Sub MinimumSpanningTreeKeepsTheLightestEdges()
        WriteSquareGraph()
        Dim log = program.SubmitLicensed("graph.minimumspanningtree(in=""" & OutFile("square.xml") & """, outpoints=""mstnodes.shp"", outlines=""mst.shp"");")
        Assert.Contains("3 edges in minimum spanning tree", log)
        Dim ids = ShapefileData.ReadAttributes(OutFile("mst.shp")).Select(Function(r) CInt(r("EDGEID"))).OrderBy(Function(i) i).ToList()
        Assert.Equal(3, ids.Count)
        Assert.Equal({1, 2}, ids.Take(2))
        Assert.Contains(ids(2), {3, 4})
        Assert.Equal(4, ShapefileData.ReadGeometries(OutFile("mstnodes.shp")).Count)
    End Sub

    <Fact>
    Public Sub MeshCoversTheExtentWithEquilateralTriangles()
        ShapefileData.WriteShapefile(InFile("area.shp"), {"POLYGON((0 0, 0 30, 20 30, 20 0, 0 0))"})
        Dim log = program.SubmitLicensed("graph.genmesh(in=""area.shp"", edgelength=10, outpoints=""meshpts.shp"", outlines=""mesh.shp"");")
        Dim lines = ShapefileData.ReadGeometries(OutFile("mesh.shp"))
        Dim pts = ShapefileData.ReadGeometries(OutFile("meshpts.shp"))
        Assert.Contains((lines.Count + pts.Count) & " mesh features written.", log)
        Assert.True(lines.Count > 10)
        Assert.All(lines, Sub(l) Assert.Equal(10.0, l.Length, 6))
        Assert.Equal(lines.Count, ShapefileData.ReadAttributes(OutFile("mesh.shp")).Select(Function(r) CInt(r("EDGEID"))).Distinct().Count())
    End Sub

    <Fact>
    Public Sub VisibilityGraphJoinsTheVerticesThatSeeEachOther()
        ShapefileData.WriteShapefile(InFile("blocks.shp"), {"POLYGON((0 0, 0 10, 10 10, 10 0, 0 0))", "POLYGON((20 0, 20 10, 30 10, 30 0, 20 0))"})
        Dim log = program.SubmitLicensed("graph.generatefdcore(in=""blocks.shp"", out=""vis.xml"", outnodes=""visnodes.shp"", outedges=""visedges.shp"");")
        Assert.Contains("8 nodes added to graph", log)
        Assert.Equal(8, ShapefileData.ReadGeometries(OutFile("visnodes.shp")).Count)
        Assert.Equal("", log)
    End Sub

End Class
