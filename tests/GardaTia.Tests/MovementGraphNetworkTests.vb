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
        ' A path that doubles back on itself turns by 180 degrees.
        WritePath("back.shp", 0, 0, 0, 5, 0, 0)
        program.SubmitLicensed("movement.pathmetrics(in=""back.shp"", uidfield=""UID"", orderfield=""ORDER"", groupfield=""GRP"", turnanglefield=""TA"");")
        Assert.Equal({-999.0, 180.0, -999.0}, ShapefileData.ReadAttributes(InFile("back.shp")).Select(Function(r) CDbl(r("TA"))))
    End Sub

    <Fact>
    Public Sub SimpleCrwWalksStraightWithoutTurning()
        ShapefileData.WriteShapefile(InFile("starts.shp"), {"POINT(0 0)", "POINT(500 500)"}, New Dictionary(Of String, Object()) From {{"ANIMAL", New Object() {7, 8}}})
        Dim log = program.SubmitLicensed("movement.simplecrw(in=""starts.shp"", uidfield=""ANIMAL"", out=""walk.shp"", outlines=""steps.shp"", steps=3, iters=2, tadistr=c(uniform, 0, 0), sldistr=c(uniform, 10, 10));")
        Assert.Contains("16 path points written.", log)
        Dim rows = ShapefileData.ReadAttributes(OutFile("walk.shp"))
        Dim pts = ShapefileData.ReadGeometries(OutFile("walk.shp"))
        ' Every path runs 3 steps of 10 in a straight line: its last point lies 30 from its start.
        For i As Integer = 0 To 15 Step 4
            Assert.Equal({1, 2, 3, 4}, rows.Skip(i).Take(4).Select(Function(r) CInt(r("STEP"))))
            Assert.Equal(30.0, pts(i).Distance(pts(i + 3)), 6)
        Next
        Assert.Equal({7, 7, 8, 8}, rows.Where(Function(r) CInt(r("STEP")) = 1).Select(Function(r) CInt(r("ANIMAL"))))
        Dim lines = ShapefileData.ReadGeometries(OutFile("steps.shp"))
        Assert.Equal(12, lines.Count)
        Assert.All(lines, Sub(l) Assert.Equal(10.0, l.Length, 6))
    End Sub

    <Fact>
    Public Sub SimpleCrwLinesCarryTheStepTheyDraw()
        ShapefileData.WriteShapefile(InFile("starts.shp"), {"POINT(0 0)"}, New Dictionary(Of String, Object()) From {{"ANIMAL", New Object() {7}}})
        program.SubmitLicensed("movement.simplecrw(in=""starts.shp"", uidfield=""ANIMAL"", out=""walk.shp"", outlines=""steps.shp"", steps=4, iters=2, tadistr=c(uniform, -90, 90), sldistr=c(uniform, 5, 15));")
        Dim lines = ShapefileData.ReadGeometries(OutFile("steps.shp"))
        Dim lengths = ShapefileData.ReadAttributes(OutFile("steps.shp")).Select(Function(r) CDbl(r("STEPLENGTH"))).ToList()
        ' The generator blanks its last row, so the last line of each path carries -999.
        Assert.Equal({4, 8}, Enumerable.Range(0, 8).Where(Function(i) lengths(i) = -999).Select(Function(i) i + 1))
        Assert.All(Enumerable.Range(0, 8).Where(Function(i) lengths(i) <> -999), Sub(i) Assert.Equal(lines(i).Length, lengths(i), 6))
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
    Public Sub GraphFromPointsClosesItsFilesWhenARunFails()
        Dim command = "graph.createfrompoints(in=""tnodes.shp"", uidfield=""NID"", threshold=15, out=""tedges.shp"", nodefile=""tnodes.txt"", edgefile=""tedges.txt"");"
        ' The second UID is not a number, so the run fails after writing the first node.
        ShapefileData.WriteShapefile(InFile("tnodes.shp"), {"POINT(0 0)", "POINT(10 0)"}, New Dictionary(Of String, Object()) From {{"NID", New Object() {"1", "x"}}})
        Assert.ThrowsAny(Of Exception)(Sub() program.SubmitLicensed(command))
        Assert.Equal({"NODEID,NODEX,NODEY", "1,0,0"}, File.ReadAllLines(OutFile("tnodes.txt")))
        ' With the UID mended the same files are written again.
        ShapefileData.WriteShapefile(InFile("tnodes.shp"), {"POINT(0 0)", "POINT(10 0)"}, New Dictionary(Of String, Object()) From {{"NID", New Object() {"1", "2"}}})
        Assert.Contains("1 edges written.", program.SubmitLicensed(command))
        Assert.Equal({"EDGEID,NODEIDFROM,NODEIDTO,EDGELENGTH", "1,1,2,10"}, File.ReadAllLines(OutFile("tedges.txt")))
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

    <Fact>
    Public Sub GraphFromPolygonsMeasuresTheGapFromEveryPartOfAMultipartPatch()
        ShapefileData.WriteShapefile(InFile("patches.shp"), {"MULTIPOLYGON(((0 0, 0 10, 10 10, 10 0, 0 0)), ((100 0, 100 10, 110 10, 110 0, 100 0)))", "POLYGON((115 0, 115 10, 125 10, 125 0, 115 0))"}, New Dictionary(Of String, Object()) From {{"PID", New Object() {1, 2}}})
        Assert.Contains("1 edges written.", program.SubmitLicensed("graph.createfrompolygons(in=""patches.shp"", uidfield=""PID"", threshold=10, out=""pedges.shp"", outlinks=""links.shp"", outnodes=""pnodes.shp"", nodefile=""pnodes.txt"", edgefile=""pedges.txt"");"))
        ' The second part of patch 1 lies 5 from patch 2.
        Assert.Equal(5.0, CDbl(ShapefileData.ReadAttributes(OutFile("pedges.shp")).Single()("LINKLENGTH")), 6)
    End Sub

    <Fact>
    Public Sub GraphFromPolygonsNumbersItsEdgesAndLinks()
        ShapefileData.WriteShapefile(InFile("patches.shp"), {"POLYGON((0 0, 0 10, 10 10, 10 0, 0 0))", "POLYGON((15 0, 15 10, 25 10, 25 0, 15 0))", "POLYGON((30 0, 30 10, 40 10, 40 0, 30 0))"}, New Dictionary(Of String, Object()) From {{"PID", New Object() {1, 2, 3}}})
        Assert.Contains("2 edges written.", program.SubmitLicensed("graph.createfrompolygons(in=""patches.shp"", uidfield=""PID"", threshold=10, out=""pedges.shp"", outlinks=""links.shp"", outnodes=""pnodes.shp"", nodefile=""pnodes.txt"", edgefile=""pedges.txt"");"))
        Assert.Equal({1, 2}, ShapefileData.ReadAttributes(OutFile("pedges.shp")).Select(Function(r) CInt(r("EDGEUID"))))
        Assert.Equal({1, 2}, ShapefileData.ReadAttributes(OutFile("links.shp")).Select(Function(r) CInt(r("EDGEUID"))))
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
        ' The extent is that of the nodes, not widened to the origin.
        File.WriteAllLines(InFile("farnodes.txt"), {"NID,X,Y", "1,100,200", "2,150,260"})
        File.WriteAllLines(InFile("faredges.txt"), {"EID,FROM,TO,W,TWOWAY", "1,1,2,1,T"})
        program.SubmitLicensed("graph.generate(nodefile=""farnodes.txt"", edgefile=""faredges.txt"", distanceweighted=FALSE, out=""far.xml"");")
        xml = XDocument.Load(OutFile("far.xml"))
        Assert.Equal({"100", "150", "200", "260"}, {"ExtentMinX", "ExtentMaxX", "ExtentMinY", "ExtentMaxY"}.Select(Function(n) xml.Root.Element(n).Value))
        ' A graph of one node has no edges to sort and is written.
        File.WriteAllLines(InFile("onenode.txt"), {"NID,X,Y", "7,100,200"})
        Dim run = Threading.Tasks.Task.Run(Function() program.SubmitLicensed("graph.generate(nodefile=""onenode.txt"", edgefile=""faredges.txt"", out=""one.xml"");"))
        Assert.True(run.Wait(TimeSpan.FromMinutes(1)), "graph.generate did not finish")
        Assert.Equal("1", XDocument.Load(OutFile("one.xml")).Root.Element("NodeCnt").Value)
    End Sub

    <Fact>
    Public Sub LeastCostPathFollowsTheCheapestEdges()
        WriteSquareGraph()
        Dim log = program.SubmitLicensed("graph.leastcostpath(in=""../out/square.xml"", source=1, target=3, outlines=""path.shp"");")
        Assert.Contains("Path cost: 10", log)
        Assert.Contains("Path nodes: 1, 2, 3", log)
        Assert.Equal(20.0, ShapefileData.ReadGeometries(OutFile("path.shp")).Sum(Function(g) g.Length), 6)
        ' A path from a node to itself is that node alone, at no cost.
        log = program.SubmitLicensed("graph.leastcostpath(in=""../out/square.xml"", source=1, target=1);")
        Assert.Contains("Path cost: 0", log)
        Assert.Contains("Path nodes: 1<", log)
    End Sub

    <Fact>
    Public Sub LeastCostPathPassesNodesWithoutOutgoingEdges()
        ' One-way edges 1>2 (2), 1>4, 4>3, 3>5 (1 each): nodes 2 and 5 have no outgoing edge, 6 none at all.
        File.WriteAllLines(InFile("onodes.txt"), {"NID,X,Y", "1,0,0", "2,10,0", "3,20,0", "4,10,10", "5,30,0", "6,50,50"})
        File.WriteAllLines(InFile("oedges.txt"), {"EID,FROM,TO,W,TWOWAY", "1,1,2,2,F", "2,1,4,1,F", "3,4,3,1,F", "4,3,5,1,F"})
        Assert.Contains("4 edges added to graph", program.SubmitLicensed("graph.generate(nodefile=""onodes.txt"", edgefile=""oedges.txt"", distanceweighted=FALSE, out=""oneway.xml"");"))
        Dim log = program.SubmitLicensed("graph.leastcostpath(in=""../out/oneway.xml"", source=1, target=5);")
        Assert.Contains("Path cost: 3", log)
        Assert.Contains("Path nodes: 1, 4, 3, 5", log)
        Assert.DoesNotContain("Path cost", program.SubmitLicensed("graph.leastcostpath(in=""../out/oneway.xml"", source=6, target=2);"))
    End Sub

    <Fact>
    Public Sub LeastCostPathLowersTheCostOfTheOnlyNodeQueued()
        ' 8 is queued at 13 from 21; through 3 it costs 11 while it is the only node queued.
        File.WriteAllLines(InFile("lnodes.txt"), {"NID,X,Y", "21,0,0", "3,10,0", "8,20,0", "40,30,0"})
        File.WriteAllLines(InFile("ledges.txt"), {"EID,FROM,TO,W,TWOWAY", "1,21,3,4,F", "2,3,8,7,F", "3,8,40,2,F", "4,21,8,13,F"})
        program.SubmitLicensed("graph.generate(nodefile=""lnodes.txt"", edgefile=""ledges.txt"", distanceweighted=FALSE, out=""lower.xml"");")
        Dim log = program.SubmitLicensed("graph.leastcostpath(in=""../out/lower.xml"", source=21, target=40);")
        Assert.Contains("Path cost: 13", log)
        Assert.Contains("Path nodes: 21, 3, 8, 40", log)
    End Sub

    <Fact>
    Public Sub MinimumSpanningTreeKeepsTheLightestEdges()
        WriteSquareGraph()
        Dim log = program.SubmitLicensed("graph.minimumspanningtree(in=""../out/square.xml"", outpoints=""mstnodes.shp"", outlines=""mst.shp"");")
        Assert.Contains("3 edges in minimum spanning tree", log)
        Dim ids = ShapefileData.ReadAttributes(OutFile("mst.shp")).Select(Function(r) CInt(r("EDGEID"))).OrderBy(Function(i) i).ToList()
        Assert.Equal(3, ids.Count)
        Assert.Equal({1, 2}, ids.Take(2))
        Assert.Contains(ids(2), {3, 4})
        Assert.Equal(4, ShapefileData.ReadGeometries(OutFile("mstnodes.shp")).Count)
    End Sub

    <Fact>
    Public Sub MinimumSpanningTreeOfAVisibilityGraphJoinsEveryNode()
        ShapefileData.WriteShapefile(InFile("blocks.shp"), {"POLYGON((1 1, 2 9, 9 11, 11 2, 1 1))", "POLYGON((21 3, 23 12, 31 9, 28 1, 21 3))"})
        Assert.Contains("8 nodes added to graph", program.SubmitLicensed("graph.generatefdcore(in=""blocks.shp"", out=""vis.xml"");"))
        Assert.Contains("7 edges in minimum spanning tree", program.SubmitLicensed("graph.minimumspanningtree(in=""../out/vis.xml"", outpoints=""mstnodes.shp"", outlines=""mst.shp"");"))
        Assert.Equal(7, ShapefileData.ReadAttributes(OutFile("mst.shp")).Select(Function(r) CInt(r("EDGEID"))).Distinct().Count())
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
        ShapefileData.WriteShapefile(InFile("blocks.shp"), {"POLYGON((1 1, 2 9, 9 11, 11 2, 1 1))", "POLYGON((21 3, 23 12, 31 9, 28 1, 21 3))"})
        Dim log = program.SubmitLicensed("graph.generatefdcore(in=""blocks.shp"", out=""vis.xml"", outnodes=""visnodes.shp"", outedges=""visedges.shp"");")
        Assert.Contains("8 nodes added to graph", log)
        Dim nodes = ShapefileData.ReadGeometries(OutFile("visnodes.shp")).Select(Function(g) g.Coordinate.X & " " & g.Coordinate.Y).ToList()
        Assert.Equal({"1 1", "2 9", "9 11", "11 2", "21 3", "23 12", "28 1", "31 9"}, nodes.OrderBy(Function(n) CDbl(n.Split(" "c)(0))))
        Dim blocks = ShapefileData.ReadGeometries(InFile("blocks.shp"))
        Dim edges = ShapefileData.ReadGeometries(OutFile("visedges.shp"))
        ' Each edge joins two vertices and passes through neither block; the facing vertices see each other.
        Assert.All(edges, Sub(e)
                              Assert.Contains(e.Coordinates.First().X & " " & e.Coordinates.First().Y, nodes)
                              Assert.Contains(e.Coordinates.Last().X & " " & e.Coordinates.Last().Y, nodes)
                              Assert.All(blocks, Sub(b) Assert.True(e.Relate(b, "F********"), e.ToString()))
                          End Sub)
        Assert.Contains(edges, Function(e) e.Coordinates.First().Equals2D(New NetTopologySuite.Geometries.Coordinate(11, 2)) AndAlso e.Coordinates.Last().Equals2D(New NetTopologySuite.Geometries.Coordinate(21, 3)))
    End Sub

    <Fact>
    Public Sub MeshWritesEveryRowOfNodes()
        ShapefileData.WriteShapefile(InFile("strip.shp"), {"POLYGON((0 0, 0 9, 26 9, 26 0, 0 0))"})
        program.SubmitLicensed("graph.genmesh(in=""strip.shp"", edgelength=5, outpoints=""strippts.shp"", outlines=""striplines.shp"");")
        ' Three rows of 6 nodes, 4.33 apart from y = 9 down to y = 0.34.
        Dim pts = ShapefileData.ReadGeometries(OutFile("strippts.shp"))
        Assert.Equal({6, 6, 6}, pts.GroupBy(Function(p) System.Math.Round(p.Coordinate.Y, 6)).OrderByDescending(Function(g) g.Key).Select(Function(g) g.Count()))
        Assert.Equal(9 - 10 * System.Math.Cos(System.Math.PI / 6), pts.Min(Function(p) p.Coordinate.Y), 6)
    End Sub

    <Fact>
    Public Sub MeshOfAnExtentLowerThanOneRowWritesNoEdges()
        ShapefileData.WriteShapefile(InFile("flat.shp"), {"POLYGON((100 100, 100 105, 140 105, 140 100, 100 100))"})
        program.SubmitLicensed("graph.genmesh(in=""flat.shp"", edgelength=10, outpoints=""flatpts.shp"", outlines=""flatlines.shp"");")
        ' A row of triangles is 8.66 high, more than the extent's 5, so there are no nodes to join.
        Assert.Empty(ShapefileData.ReadGeometries(OutFile("flatpts.shp")))
        Assert.Empty(ShapefileData.ReadGeometries(OutFile("flatlines.shp")))
    End Sub

    <Fact>
    Public Sub MeshOfAnExtentNarrowerThanOneEdgeIsAZigzag()
        ShapefileData.WriteShapefile(InFile("narrow.shp"), {"POLYGON((0 0, 0 30, 5 30, 5 0, 0 0))"})
        Dim log = program.SubmitLicensed("graph.genmesh(in=""narrow.shp"", edgelength=10, outpoints=""narrowpts.shp"", outlines=""narrowlines.shp"");")
        ' One node per row, 3 strips: each strip is one diagonal between its two nodes.
        Assert.Contains("7 mesh features written.", log)
        Dim lines = ShapefileData.ReadGeometries(OutFile("narrowlines.shp"))
        Assert.Equal(3, lines.Count)
        Assert.All(lines, Sub(l) Assert.Equal(10.0, l.Length, 6))
    End Sub

    <Fact>
    Public Sub VisibilityGraphFinishesWithBarrierEdgesInARow()
        ShapefileData.WriteShapefile(InFile("row.shp"), {"POLYGON((0 0, 0 10, 10 10, 10 0, 0 0))", "POLYGON((20 0, 20 10, 30 10, 30 0, 20 0))"})
        Dim run = Threading.Tasks.Task.Run(Function() program.SubmitLicensed("graph.generatefdcore(in=""row.shp"", out=""row.xml"", outnodes=""rownodes.shp"", outedges=""rowedges.shp"");"))
        Assert.True(run.Wait(TimeSpan.FromMinutes(1)), "graph.generatefdcore did not finish")
        Dim squares = ShapefileData.ReadGeometries(InFile("row.shp"))
        Dim edges = ShapefileData.ReadGeometries(OutFile("rowedges.shp"))
        Assert.All(edges, Sub(e) Assert.All(squares, Sub(b) Assert.True(e.Relate(b, "F********"), e.ToString())))
        ' The vertices along the squares' bottom and top sides see each other past the gap.
        Dim pairs = edges.Select(Function(e) String.Join("-", e.Coordinates.Select(Function(c) c.X & " " & c.Y).OrderBy(Function(c) c))).ToList()
        Assert.Subset(pairs.ToHashSet(), New HashSet(Of String) From {"0 0-20 0", "0 0-30 0", "10 0-30 0", "0 10-20 10", "0 10-30 10", "10 10-30 10"})
    End Sub

    <Fact>
    Public Sub VisibilityGraphFinishesWithRotatedBarrierEdgesInARow()
        ' The same row turned 30 degrees either way (150 about the origin), corners left unrounded.
        For Each deg In {30.0, 150.0}
            Dim a = deg * System.Math.PI / 180
            Dim r = Function(x As Double, y As Double) New Double() {x * System.Math.Cos(a) - y * System.Math.Sin(a), x * System.Math.Sin(a) + y * System.Math.Cos(a)}
            Dim square = Function(x0 As Double) "POLYGON((" & String.Join(", ", {r(x0, 0), r(x0, 10), r(x0 + 10, 10), r(x0 + 10, 0), r(x0, 0)}.Select(Function(c) c(0).ToString("R", Globalization.CultureInfo.InvariantCulture) & " " & c(1).ToString("R", Globalization.CultureInfo.InvariantCulture))) & "))"
            ShapefileData.WriteShapefile(InFile("rot.shp"), {square(0), square(20)})
            Dim run = Threading.Tasks.Task.Run(Function() program.SubmitLicensed("graph.generatefdcore(in=""rot.shp"", out=""rot.xml"", outnodes=""rotnodes" & deg & ".shp"", outedges=""rotedges" & deg & ".shp"");"))
            Assert.True(run.Wait(TimeSpan.FromMinutes(1)), "graph.generatefdcore did not finish at " & deg)
            Dim squares = ShapefileData.ReadGeometries(InFile("rot.shp"))
            Dim edges = ShapefileData.ReadGeometries(OutFile("rotedges" & deg & ".shp"))
            ' No edge enters a square further than rounding does along its sides.
            Assert.All(edges, Sub(e) Assert.All(squares, Sub(b) Assert.False(e.Intersects(b.Buffer(-0.000001)), e.ToString())))
            ' As unturned, the vertices along the bottom and top sides see each other past the gap.
            Dim pairs = edges.Select(Function(e) String.Join("-", e.Coordinates.Select(Function(c) c.X & " " & c.Y).OrderBy(Function(c) c))).ToHashSet()
            Dim pair = Function(x1 As Double, x2 As Double, y As Double) String.Join("-", {r(x1, y), r(x2, y)}.Select(Function(c) c(0) & " " & c(1)).OrderBy(Function(c) c))
            Assert.Subset(pairs, New HashSet(Of String) From {pair(0, 20, 0), pair(0, 30, 0), pair(10, 30, 0), pair(0, 20, 10), pair(0, 30, 10), pair(10, 30, 10)})
        Next
    End Sub

    Private Const Utm30N As String = "PROJCS[""WGS_1984_UTM_Zone_30N"",GEOGCS[""GCS_WGS_1984"",DATUM[""D_WGS_1984"",SPHEROID[""WGS_1984"",6378137.0,298.257223563]],PRIMEM[""Greenwich"",0.0],UNIT[""Degree"",0.0174532925199433]],PROJECTION[""Transverse_Mercator""],PARAMETER[""False_Easting"",500000.0],PARAMETER[""False_Northing"",0.0],PARAMETER[""Central_Meridian"",-3.0],PARAMETER[""Scale_Factor"",0.9996],PARAMETER[""Latitude_Of_Origin"",0.0],UNIT[""Meter"",1.0]]"

    ''' <summary>
    ''' net.gdb with the feature dataset transport holding the network streets: a square of side 100
    ''' whose bottom (A) and right (B) sides take 1 minute, the top (D) 5 and the left (C) 50, and a
    ''' street apart from it (E).
    ''' </summary>
    Private Sub WriteNetwork()
        Dim fds = Path.Combine(folder, "in", "net.gdb", "transport")
        Directory.CreateDirectory(fds)
        File.WriteAllText(Path.Combine(fds, "transport.prj"), Utm30N)
        ShapefileData.WriteShapefile(Path.Combine(fds, "streets.shp"), {"LINESTRING(0 0, 100 0)", "LINESTRING(100 0, 100 100)", "LINESTRING(0 0, 0 100)", "LINESTRING(0 100, 100 100)", "LINESTRING(500 500, 600 500)"}, New Dictionary(Of String, Object()) From {
            {"MINUTES", New Object() {1.0, 1.0, 50.0, 5.0, 1.0}}})
    End Sub

    <Fact>
    Public Sub NetworkPathAnalysisSolvesTheCheapestRoutes()
        WriteNetwork()
        ShapefileData.WriteShapefile(InFile("pairs.shp"), {"POINT(0 0)", "POINT(0 0)", "POINT(0 0)"}, New Dictionary(Of String, Object()) From {
            {"PID", New Object() {1, 2, 3}}, {"FX", New Object() {10.0, 40.0, 10.0}}, {"FY", New Object() {-2.0, -2.0, -2.0}}, {"TX", New Object() {98.0, 10.0, 550.0}}, {"TY", New Object() {90.0, 102.0, 501.0}}})
        Dim log = program.SubmitLicensed("network.pathanalysis(in=""pairs.dbf"", uidfield=""PID"", fromx=""FX"", fromy=""FY"", tox=""TX"", toy=""TY"", network=""net.gdb!transport!streets"", impedance=""Minutes"", out=""routes.shp"", log=""routes.log"");")
        Assert.Contains("3 coordinate pairs processed.", log)
        Dim rows = ShapefileData.ReadAttributes(OutFile("routes.shp"))
        Assert.Equal({1, 2}, rows.Select(Function(r) CInt(r("REFID"))))
        ' The second route goes round by the right and top sides: 6.1 minutes over 250, where the
        ' shorter way by the left side (150) takes 50.9.
        Assert.Equal({1.8, 6.1}, rows.Select(Function(r) System.Math.Round(CDbl(r("COST")), 6)))
        Assert.Equal({180.0, 250.0}, ShapefileData.ReadGeometries(OutFile("routes.shp")).Select(Function(g) System.Math.Round(g.Length, 6)))
        Assert.All(rows, Sub(r) Assert.Equal(2.0, CDbl(r("DIST1")), 6))
        Assert.Equal(1, CInt(rows(0)("FULLSOLN")))
        ' The third pair ends on the street apart: no route, a line in the log.
        Assert.Equal({"Solver failed, 3, 10, 0, 2, 550, 500, 1"}, File.ReadAllLines(OutFile("routes.log")))
    End Sub

    <Fact>
    Public Sub NetworkGrowWritesTheLinesWithinTheMaximumCost()
        WriteNetwork()
        ShapefileData.WriteShapefile(InFile("sources.shp"), {"POINT(50 -1)"}, New Dictionary(Of String, Object()) From {{"SID", New Object() {1}}})
        Dim log = program.SubmitLicensed("network.grow(in=""sources.shp"", uidfield=""SID"", network=""net.gdb!transport!streets"", impedance=""Minutes"", maxcost=1, out=""grow"");")
        Assert.Contains("1 source points processed.", log)
        Dim shp = Path.Combine(folder, "out", "grow", "NTGROW_1.shp")
        ' Half a minute each way along the bottom, then 50 up the right side and 1 up the left one.
        Assert.Equal({1.0, 50.0, 50.0, 50.0}, ShapefileData.ReadGeometries(shp).Select(Function(g) System.Math.Round(g.Length, 6)).OrderBy(Function(l) l))
        Dim rows = ShapefileData.ReadAttributes(shp)
        Assert.Equal(1.0, rows.Max(Function(r) CDbl(r("CUMTO"))), 6)
        Assert.Equal(0.0, rows.Min(Function(r) CDbl(r("CUMFROM"))), 6)
        Assert.All(rows, Sub(r) Assert.Equal(1.0, CDbl(r("DIST1")), 6))
    End Sub

    <Fact>
    Public Sub NetworkGrowWithAMissingUidFieldAnswersTheToolsMessage()
        WriteNetwork()
        ShapefileData.WriteShapefile(InFile("sources.shp"), {"POINT(50 -1)"}, New Dictionary(Of String, Object()) From {{"SID", New Object() {1}}})
        Dim log = program.SubmitLicensed("network.grow(in=""sources.shp"", uidfield=""NOSUCH"", network=""net.gdb!transport!streets"", impedance=""Minutes"", maxcost=1, out=""grow"");")
        Assert.Contains("Source point UID field not found.", log)
        Assert.False(File.Exists(Path.Combine(folder, "out", "grow", "NTGROW_1.shp")))
    End Sub

    ''' <summary>
    ''' habitat.img: 10 by 10 cells of 10 over 0..100, 0 west of x = 50 and 1 east of it; a
    ''' boundary square over the same extent; a start point at (55, 50).
    ''' </summary>
    Private Sub WriteHabitat()
        File.WriteAllText(InFile("utm.prj"), Utm30N)
        File.WriteAllLines(InFile("habitat.asc"), {"ncols 10", "nrows 10", "xllcorner 0", "yllcorner 0", "cellsize 10", "NODATA_value -9999"}.Concat(Enumerable.Repeat("0 0 0 0 0 1 1 1 1 1", 10)))
        Assert.Contains("ASCII grid header data", program.SubmitLicensed("import.asciigrid(in=""habitat.asc"", out=""../in/habitat.img"", prj=""utm.prj"", pixeltype=""LONG"");"))
        ShapefileData.WriteShapefile(InFile("range.shp"), {"POLYGON((0 0, 0 100, 100 100, 100 0, 0 0))"})
        ShapefileData.WriteShapefile(InFile("start.shp"), {"POINT(55 50)"}, New Dictionary(Of String, Object()) From {{"ANIMAL", New Object() {3}}})
    End Sub

    ''' <summary>Every step of the walk ends in the habitat east of x = 50, one path of 5 steps per iteration.</summary>
    Private Sub AssertWalkStaysEast(log As String)
        Assert.Contains("12 path points written.", log)
        Dim pts = ShapefileData.ReadGeometries(OutFile("ssf.shp"))
        Assert.All(pts, Sub(p) Assert.True(p.Coordinate.X >= 50 AndAlso p.Coordinate.X <= 100, p.ToString()))
        Assert.All(Enumerable.Range(1, 11).Where(Function(i) i <> 6), Sub(i) Assert.Equal(10.0, pts(i).Distance(pts(i - 1)), 6))
    End Sub

    <Fact>
    Public Sub SsfSim1ChoosesStepsByTheModelsRasterTerms()
        WriteHabitat()
        File.WriteAllLines(InFile("model.txt"), {"INTERCEPT,-50", "habitat.img,100,END"})
        Dim log = program.SubmitLicensed("movement.ssfsim1(in=""start.shp"", uidfield=""ANIMAL"", out=""ssf.shp"", steps=5, iters=2, tadistr=c(uniform, -180, 180), sldistr=c(uniform, 10, 10), bnd=""range.shp"", n=20, model=""model.txt"");")
        AssertWalkStaysEast(log)
    End Sub

    <Fact>
    Public Sub SsfSim2WeighsStepsByTheRasterStatistic()
        WriteHabitat()
        Dim log = program.SubmitLicensed("movement.ssfsim2(in=""start.shp"", uidfield=""ANIMAL"", out=""ssf.shp"", steps=5, iters=2, tadistr=c(uniform, -180, 180), sldistr=c(uniform, 10, 10), bnd=""range.shp"", n=20, raster=""habitat.img"", statistic=""END"");")
        AssertWalkStaysEast(log)
    End Sub

    ''' <summary>Runs SQL on a database file through SQLite (the Jet stand-in keeps an .mdb as a SQLite file).</summary>
    Private Shared Function Query(database As String, sql As String) As List(Of Object())
        Dim rows As New List(Of Object())
        Using cn As DbConnection = CType(Activator.CreateInstance(Type.GetType("Mono.Data.Sqlite.SqliteConnection, Mono.Data.Sqlite"), "Data Source=" & database), DbConnection)
            cn.Open()
            Using cmd = cn.CreateCommand()
                cmd.CommandText = sql
                Using rdr = cmd.ExecuteReader()
                    While rdr.Read()
                        Dim v(rdr.FieldCount - 1) As Object
                        rdr.GetValues(v)
                        rows.Add(v)
                    End While
                End Using
            End Using
        End Using
        Return rows
    End Function

    ''' <summary>track.mdb with table fixes: agent 1 at (0,0), (3,4), (3,10) 100 s apart; agent 2 at (100,100), (100,110) 600 s apart.</summary>
    Private Function WriteFixesDatabase() As String
        Dim database = InFile("track.mdb")
        Query(database, "CREATE TABLE fixes (RECID INTEGER PRIMARY KEY AUTOINCREMENT, AGENTID INTEGER, LOCDATE DATETIME, X FLOAT, Y FLOAT)")
        Query(database, "INSERT INTO fixes (AGENTID, LOCDATE, X, Y) VALUES (2, '2020-05-01 10:10:00', 100, 110), (1, '2020-05-01 10:01:40', 3, 4), " &
              "(2, '2020-05-01 10:00:00', 100, 100), (1, '2020-05-01 10:00:00', 0, 0), (1, '2020-05-01 10:03:20', 3, 10)")
        Return database
    End Function

    <Fact>
    Public Sub LtsImportAppendsTheFixesToTheDatabase()
        ShapefileData.WriteShapefile(InFile("gps.shp"), {"POINT(0 0)", "POINT(0 0)", "POINT(0 0)"}, New Dictionary(Of String, Object()) From {
            {"ANIMAL", New Object() {4, 4, 9}}, {"DAY", New Object() {New DateTime(2021, 3, 1), New DateTime(2021, 3, 2), New DateTime(2021, 3, 1)}},
            {"HOUR", New Object() {"06:30:00", "18:00:15", "12:00:00"}}, {"EAST", New Object() {1.5, 2.5, 3.5}}, {"NORTH", New Object() {10.0, 20.0, 30.0}}})
        Dim log = program.SubmitLicensed("lts.import(in=""gps.dbf"", out=""track.mdb"", table=""fixes"", agentfield=""ANIMAL"", datefield=""DAY"", timefield=""HOUR"", xfield=""EAST"", yfield=""NORTH"");")
        Assert.Contains("3 records imported.", log)
        Dim rows = Query(OutFile("track.mdb"), "SELECT AGENTID, LOCDATE, X, Y FROM fixes ORDER BY RECID")
        Assert.Equal({"4|2021-03-01 06:30:00|1.5|10", "4|2021-03-02 18:00:15|2.5|20", "9|2021-03-01 12:00:00|3.5|30"},
                     rows.Select(Function(r) r(0).ToString() & "|" & CDate(r(1)).ToString("yyyy-MM-dd HH:mm:ss") & "|" & r(2).ToString() & "|" & r(3).ToString()))
        Assert.Equal({"integer"}, Query(OutFile("track.mdb"), "SELECT DISTINCT typeof(AGENTID) FROM fixes").Select(Function(r) r(0).ToString()))
        ' Text agent IDs are written as text.
        ShapefileData.WriteShapefile(InFile("tags.shp"), {"POINT(0 0)", "POINT(0 0)"}, New Dictionary(Of String, Object()) From {
            {"ANIMAL", New Object() {"A4", "B9"}}, {"DAY", New Object() {New DateTime(2021, 3, 1), New DateTime(2021, 3, 2)}}, {"EAST", New Object() {1.5, 2.5}}, {"NORTH", New Object() {10.0, 20.0}}})
        Assert.Contains("2 records imported.", program.SubmitLicensed("lts.import(in=""tags.dbf"", out=""tags.mdb"", table=""fixes"", agentfield=""ANIMAL"", datefield=""DAY"", xfield=""EAST"", yfield=""NORTH"");"))
        Assert.Equal({"A4", "B9"}, Query(OutFile("tags.mdb"), "SELECT AGENTID FROM fixes ORDER BY RECID").Select(Function(r) r(0).ToString()))
        ' Under a culture with a decimal comma the coordinates are written as numbers all the same.
        Assert.Contains("3 records imported.", SubmitWithDecimalComma("lts.import(in=""gps.dbf"", out=""comma.mdb"", table=""fixes"", agentfield=""ANIMAL"", datefield=""DAY"", timefield=""HOUR"", xfield=""EAST"", yfield=""NORTH"");"))
        Assert.Equal({1.5, 2.5, 3.5}, Query(OutFile("comma.mdb"), "SELECT X FROM fixes ORDER BY RECID").Select(Function(r) CDbl(r(0))))
    End Sub

    ''' <summary>
    ''' Submits a licence-gated command in German, whose decimal separator is a comma (the culture
    ''' flows from this thread into the program's thread with each call).
    ''' </summary>
    Private Function SubmitWithDecimalComma(commandText As String) As String
        Dim culture = Threading.Thread.CurrentThread.CurrentCulture
        Threading.Thread.CurrentThread.CurrentCulture = New Globalization.CultureInfo("de-DE")
        Try
            Return program.SubmitLicensed(commandText)
        Finally
            Threading.Thread.CurrentThread.CurrentCulture = culture
        End Try
    End Function

    <Fact>
    Public Sub LtsMovementParametersFillsEachFixsStepAndInterval()
        Dim database = WriteFixesDatabase()
        Dim log = program.SubmitLicensed("lts.movementparameters(in=""track.mdb"", table=""fixes"");")
        Assert.Contains("5 records updated.", log)
        Dim rows = Query(database, "SELECT AGENTID, STEPLENGTH, TIMEINTVLF, TIMEINTVLB, MOVERATE, TURNANGLE FROM fixes ORDER BY AGENTID, LOCDATE")
        Assert.Equal({5.0, 6.0, -999, 10.0, -999}, rows.Select(Function(r) CDbl(r(1))))
        Assert.Equal({100, 100, -999, 600, -999}, rows.Select(Function(r) CInt(r(2))))
        Assert.Equal({-999, 100, 100, -999, 600}, rows.Select(Function(r) CInt(r(3))))
        Assert.Equal({0.05, 0.06, -999, System.Math.Round(10 / 600, 6), -999}, rows.Select(Function(r) System.Math.Round(CDbl(r(4)), 6)))
        Assert.Equal({-999.0, -0.6435, -999.0, -999.0, -999.0}, rows.Select(Function(r) System.Math.Round(CDbl(r(5)), 4)))
        ' Under a culture with a decimal comma the rates and angles are written as numbers all the same.
        Query(database, "UPDATE fixes SET MOVERATE = NULL, TURNANGLE = NULL")
        Assert.Contains("5 records updated.", SubmitWithDecimalComma("lts.movementparameters(in=""track.mdb"", table=""fixes"");"))
        Assert.Equal({0.05, 0.06, -999, System.Math.Round(10 / 600, 6), -999}, Query(database, "SELECT MOVERATE FROM fixes ORDER BY AGENTID, LOCDATE").Select(Function(r) System.Math.Round(CDbl(r(0)), 6)))
        Assert.Equal({-0.6435}, Query(database, "SELECT TURNANGLE FROM fixes WHERE TURNANGLE <> -999").Select(Function(r) System.Math.Round(CDbl(r(0)), 4)))
        ' A table of one fix, and an empty table.
        Dim oneFix = InFile("one.mdb")
        Query(oneFix, "CREATE TABLE fixes (RECID INTEGER PRIMARY KEY AUTOINCREMENT, AGENTID INTEGER, LOCDATE DATETIME, X FLOAT, Y FLOAT)")
        Query(oneFix, "INSERT INTO fixes (AGENTID, LOCDATE, X, Y) VALUES (1, '2020-05-01 10:00:00', 0, 0)")
        Assert.Contains("1 records updated.", program.SubmitLicensed("lts.movementparameters(in=""one.mdb"", table=""fixes"");"))
        Assert.Equal({-999.0, -999.0, -999.0, -999.0, -999.0}, Query(oneFix, "SELECT STEPLENGTH, TIMEINTVLF, TIMEINTVLB, MOVERATE, TURNANGLE FROM fixes")(0).Select(Function(v) CDbl(v)))
        Query(oneFix, "DELETE FROM fixes")
        Assert.Contains("0 records updated.", program.SubmitLicensed("lts.movementparameters(in=""one.mdb"", table=""fixes"");"))
    End Sub

    <Fact>
    Public Sub LtsGenPointsWritesEachAgentsFixesInDateOrder()
        WriteFixesDatabase()
        Dim log = program.SubmitLicensed("lts.genpoints(in=""track.mdb"", table=""fixes"", out=""fixes.shp"");")
        Assert.Contains("2 location time series written.", log)
        Dim pts = ShapefileData.ReadGeometries(OutFile("fixes.shp")).Select(Function(g) g.Coordinate.X & " " & g.Coordinate.Y).ToList()
        Dim rows = ShapefileData.ReadAttributes(OutFile("fixes.shp"))
        Dim byAgent = Enumerable.Range(0, pts.Count).GroupBy(Function(i) CInt(rows(i)("AGENTID"))).OrderBy(Function(g) g.Key).ToList()
        Assert.Equal({"0 0", "3 4", "3 10"}, byAgent(0).Select(Function(i) pts(i)))
        Assert.Equal({"100 100", "100 110"}, byAgent(1).Select(Function(i) pts(i)))
    End Sub

    <Fact>
    Public Sub LtsGenPathsWritesOneLinePerAgentOrPerStep()
        WriteFixesDatabase()
        Dim log = program.SubmitLicensed("lts.genpaths(in=""track.mdb"", table=""fixes"", out=""paths.shp"");")
        Assert.Contains("2 location time series written.", log)
        Dim lengths = ShapefileData.ReadGeometries(OutFile("paths.shp")).Select(Function(g) System.Math.Round(g.Length, 6)).OrderBy(Function(l) l)
        Assert.Equal({10.0, 11.0}, lengths)
        program.SubmitLicensed("lts.genpaths(in=""track.mdb"", table=""fixes"", out=""steps.shp"", split=TRUE);")
        Assert.Equal({5.0, 6.0, 10.0}, ShapefileData.ReadGeometries(OutFile("steps.shp")).Select(Function(g) System.Math.Round(g.Length, 6)).OrderBy(Function(l) l))
    End Sub

End Class
