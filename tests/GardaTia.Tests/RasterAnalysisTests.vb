Imports System.Diagnostics
Imports NetTopologySuite.IO.Esri.Dbf

''' <summary>
''' The raster analysis commands of the "Rasters" category, typed into the interpreter from behind
''' the licence check, on rasters each test imports from an ASCII grid it writes and shapefiles it
''' writes into its own folder; raster results are read back through export.asciigrid.
''' </summary>
<Collection("program")>
Public Class RasterAnalysisTests
    Private ReadOnly program As ProgramFixture

    Private Const Prj As String = "PROJCS[""WGS_1984_UTM_Zone_33N"",GEOGCS[""GCS_WGS_1984"",DATUM[""D_WGS_1984"",SPHEROID[""WGS_1984"",6378137.0,298.257223563]],PRIMEM[""Greenwich"",0.0],UNIT[""Degree"",0.0174532925199433]],PROJECTION[""Transverse_Mercator""],PARAMETER[""False_Easting"",500000.0],PARAMETER[""False_Northing"",0.0],PARAMETER[""Central_Meridian"",15.0],PARAMETER[""Scale_Factor"",0.9996],PARAMETER[""Latitude_Of_Origin"",0.0],UNIT[""Meter"",1.0]]"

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

    ''' <summary>
    ''' Imports name.img from an ASCII grid of the rows given, top row first: cells of 10 from the
    ''' origin (0, 0), -9999 for NoData.
    ''' </summary>
    Private Sub WriteRaster(folder As String, name As String, ParamArray rows As String())
        File.WriteAllLines(Path.Combine(folder, name & ".asc"),
                           {"ncols " & rows(0).Split(" "c).Length, "nrows " & rows.Length, "xllcorner 0", "yllcorner 0", "cellsize 10", "NODATA_value -9999"}.Concat(rows))
        File.WriteAllText(Path.Combine(folder, name & ".prj"), Prj)
        program.SubmitLicensed("import.asciigrid(in=""" & name & ".asc"", out=""" & name & ".img"", prj=""" & name & ".prj"", pixeltype=""LONG"");")
        Assert.True(File.Exists(Path.Combine(folder, name & ".img")), "import.asciigrid wrote no " & name & ".img")
    End Sub

    ''' <summary>The cells of a raster's band (0 the first), by row from the top, as export.asciigrid writes them.</summary>
    Private Function ReadRaster(folder As String, raster As String, Optional band As Integer = 0) As Double()()
        Dim asc As String = Path.GetFileNameWithoutExtension(raster) & "-" & Guid.NewGuid().ToString("N").Substring(0, 6) & ".asc"
        program.SubmitLicensed("export.asciigrid(in=""" & raster & """, out=""" & asc & """, band=" & band & ");")
        Return File.ReadAllLines(Path.Combine(folder, asc)).Skip(6).
            Select(Function(l) l.Split({" "c}, StringSplitOptions.RemoveEmptyEntries).Select(Function(v) Double.Parse(v, Globalization.CultureInfo.InvariantCulture)).ToArray()).ToArray()
    End Function

    Private Shared Function Values(rows As List(Of Dictionary(Of String, Object)), field As String) As Double()
        Return rows.Select(Function(r) Convert.ToDouble(r(field))).ToArray()
    End Function

    <Fact>
    Public Sub RegionGroupNumbersTouchingCellsOfOneValueAsOneRegion()
        Dim folder As String = WorkingFolder("regiongroup")
        WriteRaster(folder, "g", "1 2 2", "2 1 2", "2 2 1")

        Dim log As String = program.SubmitLicensed("regiongroup(in=""g.img"", out=""rg.img"");")

        Assert.Contains("2 regions found.", log)
        ' Diagonal neighbours join: the 1s make one region, the 2s another.
        Dim ids = ReadRaster(folder, "rg.img")
        Assert.Equal({ids(0)(0), ids(0)(0)}, {ids(1)(1), ids(2)(2)})
        Assert.True(ids.SelectMany(Function(r) r).Where(Function(v) v <> ids(0)(0)).All(Function(v) v = ids(0)(1)))
        Assert.NotEqual(ids(0)(0), ids(0)(1))
        Dim table As New List(Of String)
        Using dbf As New DbfReader(Path.Combine(folder, "rg.dbf"))
            For Each record In dbf
                table.Add(Convert.ToInt32(record("REGIONID")) & ":" & Convert.ToInt32(record("CELLVAL")) & ":" & Convert.ToInt32(record("CELLCNT")))
            Next
        End Using
        Assert.Equal({ids(0)(0) & ":1:3", ids(0)(1) & ":2:6"}.OrderBy(Function(s) s), table.OrderBy(Function(s) s))
    End Sub

    <Fact>
    Public Sub RegionGroupRefusesAnOutputRasterThatExists()
        Dim folder As String = WorkingFolder("regiongroup-exists")
        WriteRaster(folder, "g", "1 2", "2 1")

        Dim log As String = program.SubmitLicensed("regiongroup(in=""g.img"", out=""g.img"");")

        Assert.Contains("The specified output raster dataset already exists", log)
        Assert.DoesNotContain("regions found", log)
        Assert.False(File.Exists(Path.Combine(folder, "g.dbf")))
    End Sub

    <Fact>
    Public Sub GeneralizeRegionsMergesASmallRegionIntoItsLargestNeighbour()
        Dim folder As String = WorkingFolder("generalizeregions")
        WriteRaster(folder, "g", "1 1 5 5", "1 2 5 5", "1 1 5 5")
        program.SubmitLicensed("regiongroup(in=""g.img"", out=""rg.img"");")

        Dim log As String = program.SubmitLicensed("generalizeregions(in=""rg.img"", table=""rg.dbf"", out=""gen.img"", mincells=2);")

        Assert.Contains("1 cells merged into larger regions.", log)
        ' The lone 2 touches five 1s and six 5s: it joins the larger region.
        Assert.Equal({New Double() {1, 1, 5, 5}, New Double() {1, 5, 5, 5}, New Double() {1, 1, 5, 5}}, ReadRaster(folder, "gen.img"))
    End Sub

    <Fact>
    Public Sub ExtractEdgeWritesEachCellSideBetweenDifferentValues()
        Dim folder As String = WorkingFolder("extractedge")
        WriteRaster(folder, "g", "1 2", "3 2")

        Dim log As String = program.SubmitLicensed("extractedge(in=""g.img"", out=""edges.shp"");")

        Assert.Contains("3 edge segments written.", log)
        Dim rows = ReadAttributes(Path.Combine(folder, "edges.shp"))
        Dim lines = ReadGeometries(Path.Combine(folder, "edges.shp"))
        Assert.Equal({"1_2", "1_3", "2_3"}, rows.Select(Function(r) CStr(r("EDGE"))).OrderBy(Function(s) s))
        Dim i13 As Integer = rows.FindIndex(Function(r) CStr(r("EDGE")) = "1_3")
        Dim env = lines(i13).EnvelopeInternal
        Assert.Equal({0.0, 10.0, 10.0, 10.0}, {env.MinX, env.MaxX, env.MinY, env.MaxY})
        Assert.Equal({1.0, 3.0}, {Convert.ToDouble(rows(i13)("EDGE1")), Convert.ToDouble(rows(i13)("EDGE2"))})
    End Sub

    <Fact>
    Public Sub NeighbourhoodStatisticsWritesTheMeanAndMaximumOfEachCellsCircle()
        Dim folder As String = WorkingFolder("neighbourhood")
        WriteRaster(folder, "g", "1 2 3", "4 5 6", "7 8 9")

        Dim log As String = program.SubmitLicensed("neighbourhoodstatistics(in=""g.img"", radius=10, mean=""mean.img"", max=""max.img"");")

        Assert.Contains("Neighbourhood statistics calculated.", log)
        ' A radius of one cell takes the cell and its four side neighbours within the raster.
        Dim mean = ReadRaster(folder, "mean.img")
        Dim expected = {New Double() {7 / 3, 11 / 4, 11 / 3}, New Double() {17 / 4, 5, 23 / 4}, New Double() {19 / 3, 29 / 4, 23 / 3}}
        For r As Integer = 0 To 2
            For c As Integer = 0 To 2
                Assert.Equal(expected(r)(c), mean(r)(c), 4)
            Next
        Next
        Assert.Equal({New Double() {4, 5, 6}, New Double() {7, 8, 9}, New Double() {8, 9, 9}}, ReadRaster(folder, "max.img"))
    End Sub

    <Fact>
    Public Sub KdeWithAnEstimatedBandwidthWritesADensityThatIntegratesToOne()
        Dim folder As String = WorkingFolder("kde")
        WriteShapefile(Path.Combine(folder, "pts.shp"),
                       {"POINT(10 10)", "POINT(20 15)", "POINT(35 20)", "POINT(40 45)", "POINT(55 30)", "POINT(60 70)",
                        "POINT(70 55)", "POINT(80 80)", "POINT(85 60)", "POINT(90 95)", "POINT(30 65)", "POINT(65 20)"})
        File.WriteAllText(Path.Combine(folder, "pts.prj"), Prj)

        Dim log As String = program.SubmitLicensed("kde(in=""pts.shp"", out=""kde.img"", cellsize=2, bandwidth=""PLUGIN"");")

        Assert.Contains("Bandwidth (variance x, variance y, xy covariance):", log)
        Assert.Contains("(Plug-in; N=12)", log)
        Assert.Contains("Kernel density raster written.", log)
        ' Densities are per 1000 x 1000 map units: the cells of 2 x 2 sum to the whole.
        Dim volume As Double = ReadRaster(folder, "kde.img").SelectMany(Function(r) r).Where(Function(v) v > 0).Sum() * 4 / 1000000.0
        Assert.InRange(volume, 0.98, 1.01)
        ' Weighted points (Gaussian kernel, normalized) integrate to one as well.
        WriteShapefile(Path.Combine(folder, "wpts.shp"), {"POINT(10 10)", "POINT(60 70)", "POINT(90 95)"}, New Dictionary(Of String, Object()) From {{"W", {1.0, 2.0, 5.0}}})
        program.SubmitLicensed("kde(in=""wpts.shp"", out=""kdew.img"", cellsize=2, bandwidth=c(100, 100, 0), weightfield=""W"");")
        Assert.InRange(ReadRaster(folder, "kdew.img").SelectMany(Function(r) r).Where(Function(v) v > 0).Sum() * 4 / 1000000.0, 0.98, 1.01)
    End Sub

    <Fact>
    Public Sub KdeWithAUniformKernelWritesADensityThatIntegratesToOne()
        Dim folder As String = WorkingFolder("kde-uniform")
        WriteShapefile(Path.Combine(folder, "pts.shp"), {"POINT(10 10)", "POINT(30 15)", "POINT(60 40)"})
        File.WriteAllText(Path.Combine(folder, "pts.prj"), Prj)

        program.SubmitLicensed("kde(in=""pts.shp"", out=""kde.img"", cellsize=1, bandwidth=c(20, 20, 0), kernel=""UNIFORM"");")

        ' Each point spreads over the disc of radius 20; the cells of 1 x 1 sum to the whole.
        Dim volume As Double = ReadRaster(folder, "kde.img").SelectMany(Function(r) r).Where(Function(v) v > 0).Sum() / 1000000.0
        Assert.InRange(volume, 0.98, 1.02)
    End Sub

    <Fact>
    Public Sub IsectPntRstWritesTheCellValueUnderEachPoint()
        Dim folder As String = WorkingFolder("isectpntrst")
        WriteRaster(folder, "g", "1 2 3", "4 5 6", "7 8 9")
        WriteShapefile(Path.Combine(folder, "pts.shp"), {"POINT(5 25)", "POINT(15 15)", "POINT(25 5)"},
                       New Dictionary(Of String, Object()) From {{"ID", {1, 2, 3}}})

        Dim log As String = program.SubmitLicensed("isectpntrst(in=""pts.shp"", raster=""g.img"", field=""VAL"");")

        Assert.Contains("3 point values written.", log)
        Assert.Equal({1.0, 5.0, 9.0}, Values(ReadAttributes(Path.Combine(folder, "pts.shp")), "VAL"))
    End Sub

    <Fact>
    Public Sub IsectLineRstWritesTheLengthWeightedStatisticsOfTheCellsCrossed()
        Dim folder As String = WorkingFolder("isectlinerst")
        WriteRaster(folder, "g", "10 20 30")
        WriteShapefile(Path.Combine(folder, "lines.shp"), {"LINESTRING(1 5, 29 5)"},
                       New Dictionary(Of String, Object()) From {{"ID", {1}}})

        Dim log As String = program.SubmitLicensed("isectlinerst(in=""lines.shp"", raster=""g.img"");")

        Assert.Contains("1 features processed.", log)
        ' 9 units in 10, 10 in 20 and 9 in 30.
        Dim row = ReadAttributes(Path.Combine(folder, "lines.shp"))(0)
        Assert.Equal(20.0, Convert.ToDouble(row("LWM")), 6)
        Assert.Equal({10.0, 30.0, 10.0}, {"MIN", "MAX", "BEG"}.Select(Function(f) Convert.ToDouble(row(f))))
    End Sub

    <Fact>
    Public Sub IsectLineRstTakesAVerticalLineToTheBottomEdgeCellByCellInOrder()
        Dim folder As String = WorkingFolder("isectlinerst-vertical")
        WriteRaster(folder, "g", "10", "20", "30")
        WriteShapefile(Path.Combine(folder, "lines.shp"), {"LINESTRING(5 30, 5 0)"},
                       New Dictionary(Of String, Object()) From {{"ID", {1}}})

        program.SubmitLicensed("isectlinerst(in=""lines.shp"", raster=""g.img"");")

        ' Down the column: 10 units in each of 10, 20 and 30.
        Dim row = ReadAttributes(Path.Combine(folder, "lines.shp"))(0)
        Assert.Equal({20.0, 10.0, 30.0, 10.0, 30.0}, {"LWM", "MIN", "MAX", "BEG", "END"}.Select(Function(f) Convert.ToDouble(row(f))))
    End Sub

    <Fact>
    Public Sub IsectLineRstKeepsTheOrderOfAVerticalLineDrawnUpward()
        Dim folder As String = WorkingFolder("isectlinerst-upward")
        WriteRaster(folder, "g", "10", "20", "30")
        WriteShapefile(Path.Combine(folder, "lines.shp"), {"LINESTRING(5 0, 5 30)"},
                       New Dictionary(Of String, Object()) From {{"ID", {1}}})

        program.SubmitLicensed("isectlinerst(in=""lines.shp"", raster=""g.img"");")

        ' Up the column: it begins in the bottom cell.
        Dim row = ReadAttributes(Path.Combine(folder, "lines.shp"))(0)
        Assert.Equal({30.0, 10.0}, {"BEG", "END"}.Select(Function(f) Convert.ToDouble(row(f))))
    End Sub

    <Fact>
    Public Sub IsectPolyRstWritesTheStatisticsOfTheCellsInEachPolygon()
        Dim folder As String = WorkingFolder("isectpolyrst")
        WriteRaster(folder, "g", "1 2 3", "4 5 6", "7 8 9")
        WriteShapefile(Path.Combine(folder, "polys.shp"), {"POLYGON((0 0, 0 30, 20 30, 20 0, 0 0))"},
                       New Dictionary(Of String, Object()) From {{"ID", {1}}})

        Dim log As String = program.SubmitLicensed("isectpolyrst(in=""polys.shp"", raster=""g.img"");")

        Assert.Contains("1 features processed.", log)
        ' The two left columns: 1, 2, 4, 5, 7, 8.
        Dim row = ReadAttributes(Path.Combine(folder, "polys.shp"))(0)
        Assert.Equal({4.5, 1.0, 8.0, 6.0, 27.0}, {"MN", "MIN", "MAX", "CNT", "SUM"}.Select(Function(f) Convert.ToDouble(row(f))))
        ' The median alone, with quantiles off.
        program.SubmitLicensed("isectpolyrst(in=""polys.shp"", raster=""g.img"", metrics=""MED"", quantiles=FALSE, prefix=""Q"");")
        Assert.Equal(4.5, Convert.ToDouble(ReadAttributes(Path.Combine(folder, "polys.shp"))(0)("QMED")))
    End Sub

    <Fact>
    Public Sub IsectPolyRstWritesEveryRowWhenAPolygonCoversNoCell()
        Dim folder As String = WorkingFolder("isectpolyrst-off")
        WriteRaster(folder, "g", "1 2 3", "4 5 6", "7 8 9")
        WriteShapefile(Path.Combine(folder, "polys.shp"), {"POLYGON((100 100, 100 110, 110 110, 110 100, 100 100))", "POLYGON((0 0, 0 30, 20 30, 20 0, 0 0))"},
                       New Dictionary(Of String, Object()) From {{"ID", {1, 2}}})

        program.SubmitLicensed("isectpolyrst(in=""polys.shp"", raster=""g.img"");")

        ' The polygon off the raster keeps the "no cells" mark; the other has its six cells.
        Assert.Equal({CDbl(Integer.MinValue), 6.0}, Values(ReadAttributes(Path.Combine(folder, "polys.shp")), "CNT"))
        Assert.Equal(27.0, Values(ReadAttributes(Path.Combine(folder, "polys.shp")), "SUM")(1))
    End Sub

    <Fact>
    Public Sub ClipRasterByPolysWritesOneRasterPerPolygon()
        Dim folder As String = WorkingFolder("cliprasterbypolys")
        WriteRaster(folder, "g", "1 2 3 4", "5 6 7 8")
        WriteShapefile(Path.Combine(folder, "polys.shp"),
                       {"POLYGON((1 1, 1 19, 18 19, 18 1, 1 1))", "POLYGON((21 1, 21 19, 50 19, 50 1, 21 1))"},
                       New Dictionary(Of String, Object()) From {{"ID", {1, 2}}})

        Directory.CreateDirectory(Path.Combine(folder, "clips"))

        Dim log As String = program.SubmitLicensed("cliprasterbypolys(in=""g.img"", clip=""polys.shp"", uidfield=""ID"", outfolder=""clips"", prefix=""clip"");")

        Assert.Contains("Raster clipped by each polygon.", log)
        ' The second polygon reaches past the raster's right edge: its raster ends there.
        Assert.Equal({New Double() {1, 2}, New Double() {5, 6}}, ReadRaster(folder, "clips\clip1.img"))
        Assert.Equal({New Double() {3, 4}, New Double() {7, 8}}, ReadRaster(folder, "clips\clip2.img"))
    End Sub

    <Fact>
    Public Sub ImportHdfAsterWritesTheNineBandsAndTheRectifiedScene()
        Dim folder As String = WorkingFolder("hdfaster")
        ' A 2 x 2 scene as the text dump of its two HDF files: the header, the scene corners
        ' (latitude, longitude) and UTM zone from the metadata, then the bands.
        File.WriteAllLines(Path.Combine(folder, "vnir.txt"),
            {"netcdf vnir {", "dimensions:", vbTab & "ImageLine:VNIR_Swath = 2 ;", vbTab & "ImagePixel:VNIR_Swath = 2 ;",
             "    ""OBJECT = SCENEFOURCORNERS\n"",",
             "    ""VALUE = (45.0003, 14.9998)\n"",", "    ""VALUE = (45.0003, 15.0002)\n"",",
             "    ""VALUE = (44.9997, 14.9998)\n"",", "    ""VALUE = (44.9997, 15.0002)\n"",",
             "    ""OBJECT = UTMZONECODE1\n"",", "    ""VALUE = 33\n"",",
             "data:", " Band1 =", "  10, 20,", "  30, 40 ;", " Band2 =", "  11, 21,", "  31, 41 ;", " Band3N =", "  12, 22,", "  32, 42 ;"})
        File.WriteAllLines(Path.Combine(folder, "swir.txt"),
            {"data:", " Band4 =", "  4 ;", " Band5 =", "  5 ;", " Band6 =", "  6 ;", " Band7 =", "  7 ;", " Band8 =", "  8 ;", " Band9 =", "  9 ;"})

        Dim log As String = program.SubmitLicensed("import.hdfaster(in=c(""vnir.txt"", ""swir.txt""), out=""aster.img"");")

        Assert.Contains("ASTER scene imported.", log)
        Assert.Equal({New Double() {10, 20}, New Double() {30, 40}}, ReadRaster(folder, "aster.img"))
        ' Bands 4 to 9 come at half the resolution: each value fills a 2 x 2 block.
        Assert.Equal({New Double() {9, 9}, New Double() {9, 9}}, ReadRaster(folder, "aster.img", 8))
        Assert.True(File.Exists(Path.Combine(folder, "asterr.img")))
    End Sub

    <Fact>
    Public Sub ImportHdfAsterRectifiesEachCellOntoItsPlaceOnTheGround()
        Dim folder As String = WorkingFolder("hdfaster-rectified")
        ' A 6 x 8 scene of 15 m cells at 45° N on the zone's central meridian, band 1 numbering
        ' the cells 1 to 48. The corners (upper left, upper right, lower left, lower right) are
        ' the places of the corner cells, those to the right and below one cell beyond.
        Dim lat = {45.0005, 45.0005, 45.0005 - 90 / 111132.0, 45.0005 - 90 / 111132.0}, lon = {14.9992, 14.9992 + 120 / 78847.0, 14.9992, 14.9992 + 120 / 78847.0}
        Dim inv = Globalization.CultureInfo.InvariantCulture
        File.WriteAllLines(Path.Combine(folder, "vnir.txt"),
            {"netcdf vnir {", "dimensions:", vbTab & "ImageLine:VNIR_Swath = 6 ;", vbTab & "ImagePixel:VNIR_Swath = 8 ;", "    ""OBJECT = SCENEFOURCORNERS\n"","}.
            Concat(Enumerable.Range(0, 4).Select(Function(k) "    ""VALUE = (" & lat(k).ToString("R", inv) & ", " & lon(k).ToString("R", inv) & ")\n"",")).
            Concat({"    ""OBJECT = UTMZONECODE1\n"",", "    ""VALUE = 33\n"",", "data:"}).
            Concat({"Band1", "Band2", "Band3N"}.SelectMany(Function(b) {" " & b & " =", "  " & String.Join(", ", Enumerable.Range(1, 48)) & " ;"})))
        File.WriteAllLines(Path.Combine(folder, "swir.txt"),
            {"data:"}.Concat(Enumerable.Range(4, 6).SelectMany(Function(b) {" Band" & b & " =", "  " & String.Join(", ", Enumerable.Repeat(b, 12)) & " ;"})))

        program.SubmitLicensed("import.hdfaster(in=c(""vnir.txt"", ""swir.txt""), out=""aster.img"");")
        program.SubmitLicensed("export.asciigrid(in=""asterr.img"", out=""asterr.asc"");")

        ' Each cell's place: its share of the way across and down between the corners, in UTM 33N.
        Dim utm = New ProjNet.CoordinateSystems.Transformations.CoordinateTransformationFactory().CreateFromCoordinateSystems(
            ProjNet.CoordinateSystems.GeographicCoordinateSystem.WGS84, ProjNet.CoordinateSystems.ProjectedCoordinateSystem.WGS84_UTM(33, True)).MathTransform
        Dim corners = Enumerable.Range(0, 4).Select(Function(k) utm.Transform({lon(k), lat(k)})).ToArray()
        Dim grid = File.ReadAllLines(Path.Combine(folder, "asterr.asc"))
        Dim h = grid.Take(5).Select(Function(l) Double.Parse(l.Split(" "c)(1), inv)).ToArray()
        Dim cells As New List(Of String)
        For r As Integer = 0 To 5
            For c As Integer = 0 To 7
                Dim w = {(1 - c / 8) * (1 - r / 6), c / 8 * (1 - r / 6), (1 - c / 8) * r / 6, c / 8 * r / 6}
                Dim x = Enumerable.Range(0, 4).Sum(Function(k) w(k) * corners(k)(0)), y = Enumerable.Range(0, 4).Sum(Function(k) w(k) * corners(k)(1))
                cells.Add(grid(6 + CInt(Math.Floor((h(3) + h(1) * h(4) - y) / h(4)))).Split(" "c)(CInt(Math.Floor((x - h(2)) / h(4)))))
            Next
        Next
        Assert.Equal(Enumerable.Range(1, 48).Select(Function(v) v.ToString()), cells)
    End Sub

    <Fact>
    Public Sub ImportHdfAsterReportsAMissingInputFileAsAnError()
        Dim folder As String = WorkingFolder("hdfaster")
        File.WriteAllText(Path.Combine(folder, "b4to9.txt"), "")

        Dim log As String = program.SubmitLicensed("import.hdfaster(in=c(""b1to3.txt"", ""b4to9.txt""), out=""aster.img"");")

        Assert.Contains("Input file 1 does not exist.", log)
        Assert.DoesNotContain("ASTER scene imported.", log)
        Assert.False(File.Exists(Path.Combine(folder, "aster.img")))
    End Sub

    <Fact>
    Public Sub RasterProfilePlotsARowAndSavesItsValuesForR()
        Dim folder As String = WorkingFolder("rasterprofile")
        WriteRaster(folder, "g", "1 2 3", "4 5 6", "7 8 9")

        Dim log As String = program.SubmitLicensed("raster.profile(in=""g.img"", row=2, out=""profile.RData"");")

        Assert.Contains("Profile of raster values (row: 2)", log)
        ' Columns: x, y, then the band's values.
        Dim psi As New ProcessStartInfo("Rscript", "-e ""load('" & Path.Combine(folder, "profile.RData") & "'); cat(rasterprofile[,1], rasterprofile[,2], rasterprofile[,3])""") With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Using r As Process = Process.Start(psi)
            Assert.Equal("5 15 25 15 15 15 4 5 6", r.StandardOutput.ReadToEnd().Trim())
        End Using
    End Sub

    <Fact>
    Public Sub RasterProfileOfAColumnPairsEachValueWithItsCellsY()
        Dim folder As String = WorkingFolder("rasterprofile-column")
        WriteRaster(folder, "g", "1 2 3", "4 5 6", "7 8 9")

        program.SubmitLicensed("raster.profile(in=""g.img"", column=1, out=""profile.RData"");")

        ' Down the first column: 1 at y 25, 4 at y 15, 7 at y 5.
        Dim psi As New ProcessStartInfo("Rscript", "-e ""load('" & Path.Combine(folder, "profile.RData") & "'); cat(rasterprofile[,1], rasterprofile[,2], rasterprofile[,3])""") With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Using r As Process = Process.Start(psi)
            Assert.Equal("5 5 5 25 15 5 1 4 7", r.StandardOutput.ReadToEnd().Trim())
        End Using
    End Sub

    <Fact>
    Public Sub GridSpreadWithCertainSpreadActivatesTheWholeGrid()
        Dim folder As String = WorkingFolder("gridspread")
        WriteRaster(folder, "p", "1 1 1", "1 1 1", "1 1 1")
        WriteRaster(folder, "s", "1 1 1", "1 1 1", "1 1 1")
        Directory.CreateDirectory(Path.Combine(folder, "runs"))

        Dim log As String = program.SubmitLicensed("simulation.gridspread(spread=""p.img"", susceptibility=""s.img"", duration=4, erate=1, eventduration=10, force=TRUE, binary=TRUE, spreadconstant=1, outfolder=""runs"", prefix=""run"");")

        Assert.Contains("Simulation complete.", log)
        ' Every cell lies within two cells of the first events, so by step 4 all are active (2).
        Assert.Equal({New Double() {2, 2, 2}, New Double() {2, 2, 2}, New Double() {2, 2, 2}}, ReadRaster(folder, "runs\runi1t4.img"))
        Assert.Equal(5, File.ReadAllLines(Path.Combine(folder, "runs", "run_rawdata.csv")).Length)
    End Sub

    <Fact>
    Public Sub GridSpreadLetsAnActiveCellSpreadAtEveryStep()
        Dim folder As String = WorkingFolder("gridspread-everystep")
        ' The one event lands on the bottom right cell; the spread runs left along the bottom row.
        WriteRaster(folder, "p", String.Join(" ", Enumerable.Repeat("0", 41)), String.Join(" ", Enumerable.Repeat("1", 41)))
        WriteRaster(folder, "s", String.Join(" ", Enumerable.Repeat("-9999", 41)), String.Join(" ", Enumerable.Repeat("-9999", 40)) & " 1")
        Directory.CreateDirectory(Path.Combine(folder, "runs"))

        ' binary=FALSE draws 1/erate events a step, binary=TRUE erate: one in 10000 either way.
        For Each run In {"binary=FALSE, erate=10000", "binary=TRUE, erate=0.0001"}
            Dim prefix As String = If(run.Contains("TRUE"), "bin", "run")
            Dim log As String = program.SubmitLicensed("simulation.gridspread(spread=""p.img"", susceptibility=""s.img"", duration=50, " & run & ", eventduration=100, force=TRUE, spreadconstant=0.5, outfolder=""runs"", prefix=""" & prefix & """);")

            Assert.Contains("Simulation complete.", log)
            ' Each cell catches from the last one at any later step, so some waits are even (a
            ' third of them); a cell spreading every other step gives odd waits only.
            Dim steps = {0}.Concat(File.ReadAllLines(Path.Combine(folder, "runs", prefix & "_rawdata.csv")).Skip(1).
                Select(Function(l) l.Split(","c)).Where(Function(r) r(6) = "1").Select(Function(r) CInt(r(1)))).ToArray()
            Assert.Contains(Enumerable.Range(1, steps.Length - 1), Function(k) (steps(k) - steps(k - 1)) Mod 2 = 0)
        Next
    End Sub

    <Fact>
    Public Sub GridSpreadKeepsTheRandomEventsOfEveryStep()
        Dim folder As String = WorkingFolder("gridspread-events")
        Dim ones As String = String.Join(" ", Enumerable.Repeat("1", 10))
        WriteRaster(folder, "p", Enumerable.Repeat(String.Join(" ", Enumerable.Repeat("0", 10)), 10).ToArray())
        WriteRaster(folder, "s", Enumerable.Repeat(ones, 10).ToArray())
        Directory.CreateDirectory(Path.Combine(folder, "runs"))

        ' No spread: about ten events a step land on the grid and stay active (2).
        For Each run In {"binary=FALSE, erate=0.1", "binary=TRUE, erate=10"}
            Dim prefix As String = If(run.Contains("TRUE"), "bin", "run")
            Assert.Contains("Simulation complete.", program.SubmitLicensed("simulation.gridspread(spread=""p.img"", susceptibility=""s.img"", duration=3, " & run & ", eventduration=100, force=TRUE, spreadconstant=0, writefrequency=1, outfolder=""runs"", prefix=""" & prefix & """);"))

            Dim active = Function(t As Integer) ReadRaster(folder, "runs\" & prefix & "i1t" & t & ".img").Sum(Function(r) r.Count(Function(v) v = 2))
            Assert.True(active(3) > active(1), run & ": the events after step 1 were lost")
        Next
    End Sub

    <Fact>
    Public Sub GridSpreadKeepsExpiredCellsExpiredOnceNoneIsActive()
        Dim folder As String = WorkingFolder("gridspread-expired")
        WriteRaster(folder, "p", Enumerable.Repeat("0 0 0 0 0", 5).ToArray())
        WriteRaster(folder, "s", Enumerable.Repeat("1 1 1 1 1", 5).ToArray())
        Directory.CreateDirectory(Path.Combine(folder, "runs"))

        ' One forced event at step 1, active for one step: from step 2 on it is expired (3).
        For Each run In {"binary=FALSE, erate=10000", "binary=TRUE, erate=0.0001"}
            Dim prefix As String = If(run.Contains("TRUE"), "bin", "run")
            Assert.Contains("Simulation complete.", program.SubmitLicensed("simulation.gridspread(spread=""p.img"", susceptibility=""s.img"", duration=3, " & run & ", eventduration=1, force=TRUE, spreadconstant=0, outfolder=""runs"", prefix=""" & prefix & """);"))

            Dim cells = ReadRaster(folder, "runs\" & prefix & "i1t3.img").SelectMany(Function(r) r).ToArray()
            Assert.Equal({1.0, 3.0}, cells.Distinct().OrderBy(Function(v) v))
        Next
    End Sub

    <Fact>
    Public Sub GridSpreadStartsEachIterationFromAnEmptyGrid()
        Dim folder As String = WorkingFolder("gridspread-iterations")
        WriteRaster(folder, "p", Enumerable.Repeat(String.Join(" ", Enumerable.Repeat("0", 10)), 10).ToArray())
        WriteRaster(folder, "s", Enumerable.Repeat(String.Join(" ", Enumerable.Repeat("1", 10)), 10).ToArray())
        Directory.CreateDirectory(Path.Combine(folder, "runs"))

        Assert.Contains("Simulation complete.", program.SubmitLicensed("simulation.gridspread(spread=""p.img"", susceptibility=""s.img"", duration=2, iterations=2, binary=TRUE, erate=0.0001, eventduration=1, force=TRUE, spreadconstant=0, outfolder=""runs"", prefix=""run"");"))

        ' Each run has one forced event at step 1, expired (3) by step 2; the first run's is gone.
        Assert.Equal(1, ReadRaster(folder, "runs\runi2t2.img").Sum(Function(r) r.Count(Function(v) v = 3)))
    End Sub

    <Fact>
    Public Sub Hbrsf1WritesTheSamplesIntoTheOutputFolderAndNeedsAnInputThatExists()
        Dim folder As String = WorkingFolder("hbrsf1")
        Directory.CreateDirectory(Path.Combine(folder, "out"))
        program.Submit("setwd(in=""" & folder & """, out=""" & Path.Combine(folder, "out") & """);")
        WriteShapefile(Path.Combine(folder, "pts.shp"), {"POINT(100 100)", "POINT(200 100)"})

        Dim log As String = program.SubmitLicensed("hbrsf1(in=""pts.shp"", out=""samples.shp"", buffers=c(10), n=3);")

        Assert.Contains("Processing complete.", log)
        Assert.False(File.Exists(Path.Combine(folder, "samples.shp")))
        ' The two points as used (1), then three samples within 10 of them.
        Assert.Equal({1.0, 1.0, 0.0, 0.0, 0.0}, Values(ReadAttributes(Path.Combine(folder, "out", "samples.shp")), "USED"))
        Dim points = ReadGeometries(Path.Combine(folder, "pts.shp"))
        Assert.All(ReadGeometries(Path.Combine(folder, "out", "samples.shp")).Skip(2), Sub(p) Assert.True(points.Min(Function(q) q.Distance(p)) <= 10))

        log = program.SubmitLicensed("hbrsf1(in=""missing.shp"", out=""samples2.shp"");")

        Assert.Contains("Could not open input polygon data source.", log)
        Assert.False(File.Exists(Path.Combine(folder, "missing.shp")))
    End Sub

    <Fact>
    Public Sub ContourWritesAClosedLineAroundAPeakAtEachLevel()
        Dim folder As String = WorkingFolder("contour")
        WriteRaster(folder, "g", "1 1 1", "1 9 1", "1 1 1")

        Dim log As String = program.SubmitLicensed("contour(in=""g.img"", out=""contours.shp"", interval=4);")

        Assert.Contains("2 contour lines written at 2 levels.", log)
        ' Level 4 crosses each side between the peak's centre and a neighbour's 6.25 from the
        ' peak, level 8 1.25 from it: two closed diamonds.
        Dim levels = Values(ReadAttributes(Path.Combine(folder, "contours.shp")), "CONTOUR")
        Dim lines = ReadGeometries(Path.Combine(folder, "contours.shp"))
        Assert.Equal({4.0, 8.0}, levels)
        Assert.Equal(4 * System.Math.Sqrt(2) * 6.25, lines(0).Length, 6)
        Assert.Equal(4 * System.Math.Sqrt(2) * 1.25, lines(1).Length, 6)
        Assert.All(lines, Sub(l) Assert.True(l.Coordinates.First().Equals2D(l.Coordinates.Last())))
    End Sub

    <Fact>
    Public Sub IsoplethEnclosesTheCellsHoldingTheProportionOfTheVolume()
        Dim folder As String = WorkingFolder("isopleth")
        WriteRaster(folder, "d", "0 0 0 0 0", "0 2 2 2 0", "0 2 4 2 0", "0 2 2 2 0", "0 0 0 0 0")

        Dim log As String = program.SubmitLicensed("isopleth(in=""d.img"", out=""iso.shp"", quantiles=0.9);")

        Assert.Contains("1 isopleth lines written.", log)
        ' 90 % of the total of 20 needs the peak and seven of the eight 2s: the line at 2 runs
        ' through the centres of the ring of 2s.
        Dim line = ReadGeometries(Path.Combine(folder, "iso.shp"))(0)
        Assert.Equal({0.9}, Values(ReadAttributes(Path.Combine(folder, "iso.shp")), "ISOPLETH"))
        Assert.Equal(80.0, line.Length, 6)
        Assert.True(line.Coordinates.First().Equals2D(line.Coordinates.Last()))
        Assert.Equal({15.0, 35.0, 15.0, 35.0}, {line.EnvelopeInternal.MinX, line.EnvelopeInternal.MaxX, line.EnvelopeInternal.MinY, line.EnvelopeInternal.MaxY})
    End Sub
End Class
