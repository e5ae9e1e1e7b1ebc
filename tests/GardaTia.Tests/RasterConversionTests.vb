''' <summary>
''' Raster commands on rasters the tests make (ASCII grids imported with import.asciigrid, or
''' raster.create), their cells read back through export.asciigrid: import.asciigrid,
''' export.asciigrid, raster.create, list.raster, import.hadisst, r.writedatatoraster, clipraster,
''' reclassify, raster.shift, juliaset, reproject.raster, convert.polygonstoraster,
''' raster.mergepolygons, raster.combinethematic, regiongroup, generalizeregions.
''' </summary>
<Collection("program")>
Public Class RasterConversionTests
    Private ReadOnly program As ProgramFixture
    Private ReadOnly folder As String

    Private Const Utm30N As String = "PROJCS[""WGS_1984_UTM_Zone_30N"",GEOGCS[""GCS_WGS_1984"",DATUM[""D_WGS_1984"",SPHEROID[""WGS_1984"",6378137.0,298.257223563]],PRIMEM[""Greenwich"",0.0],UNIT[""Degree"",0.0174532925199433]],PROJECTION[""Transverse_Mercator""],PARAMETER[""False_Easting"",500000.0],PARAMETER[""False_Northing"",0.0],PARAMETER[""Central_Meridian"",-3.0],PARAMETER[""Scale_Factor"",0.9996],PARAMETER[""Latitude_Of_Origin"",0.0],UNIT[""Meter"",1.0]]"
    Private Const Wgs84 As String = "GEOGCS[""GCS_WGS_1984"",DATUM[""D_WGS_1984"",SPHEROID[""WGS_1984"",6378137.0,298.257223563]],PRIMEM[""Greenwich"",0.0],UNIT[""Degree"",0.0174532925199433]]"

    ''' <summary>Input and output folder are one folder, so a command's output is the next one's input.</summary>
    Public Sub New(fixture As ProgramFixture)
        program = fixture
        folder = Path.Combine(Path.GetTempPath(), "raster-commands-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        File.WriteAllText(Path.Combine(folder, "utm.prj"), Utm30N)
        File.WriteAllText(Path.Combine(folder, "wgs84.prj"), Wgs84)
        program.Submit("setwd(in=""" & folder & """, out=""" & folder & """);")
    End Sub

    ''' <summary>Writes an ASCII grid (header, then the rows) and imports it as the raster given.</summary>
    Private Function Import(raster As String, header As String, rows As String(), Optional pixelType As String = "LONG") As String
        Dim asc = Guid.NewGuid().ToString("N") & ".asc"
        File.WriteAllLines(Path.Combine(folder, asc), header.Split("|"c).Concat(rows))
        Return program.SubmitLicensed("import.asciigrid(in=""" & asc & """, out=""" & raster & """, prj=""utm.prj"", pixeltype=""" & pixelType & """);")
    End Function

    ''' <summary>A raster's cells as export.asciigrid writes them: the six header lines, then a line per row.</summary>
    Private Function Export(raster As String, Optional extra As String = "") As String()
        Dim asc = Guid.NewGuid().ToString("N") & ".asc"
        Dim log = program.SubmitLicensed("export.asciigrid(in=""" & raster & """, out=""" & asc & """" & extra & ");")
        Assert.Contains("ASCII grid written", log)
        Return File.ReadAllLines(Path.Combine(folder, asc))
    End Function

    ''' <summary>The cell of an exported grid under a map location.</summary>
    Private Shared Function CellAt(grid As String(), x As Double, y As Double) As String
        Dim h = grid.Take(6).Select(Function(l) Double.Parse(l.Split(" "c)(1), Globalization.CultureInfo.InvariantCulture)).ToArray()
        Dim col = CInt(Math.Floor((x - h(2)) / h(4))), row = CInt(Math.Floor((h(3) + h(1) * h(4) - y) / h(4)))
        Return grid(6 + row).Split(" "c)(col)
    End Function

    Private Const Header2x3 As String = "ncols 3|nrows 2|xllcorner 100|yllcorner 200|cellsize 10|NODATA_value -9999"

    <Fact>
    Public Sub ImportAsciiGridThenExportGivesTheCellsAndTheirPlaceBack()
        Dim log = Import("a.img", Header2x3, {"1 2 3", "4 -9999 6"})
        Assert.Contains("ASCII grid header data: ncols=3, nrows=2, xll=100, yll=200, cellsize=10, nodata=-9999", log)
        Assert.Equal({"ncols 3", "nrows 2", "xllcorner 100", "yllcorner 200", "cellsize 10", "NODATA_value -9999", "1 2 3", "4 -9999 6"}, Export("a.img"))
    End Sub

    <Theory>
    <InlineData("DOUBLE", "1.5 -2.25 100", "1.5 -2.25 100")>
    <InlineData("FLOAT", "1.5 -2.25 100", "1.5 -2.25 100")>
    <InlineData("LONG", "1.5 -2.25 70000", "2 -2 70000")>
    <InlineData("SHORT", "2.5 -2.25 300", "2 -2 300")>
    <InlineData("CHAR", "1.5 7 100", "2 7 100")>
    Public Sub EachPixelTypeKeepsTheValuesItCanHold(pixelType As String, written As String, readBack As String)
        Dim raster = "t" & pixelType & ".img"
        Import(raster, "ncols 3|nrows 1|xllcorner 0|yllcorner 0|cellsize 1", {written}, pixelType)
        Assert.Equal(readBack, Export(raster)(6))
    End Sub

    <Fact>
    Public Sub NoDataCellsAreExportedAsTheValueAskedFor()
        Import("nd.img", Header2x3, {"-9999 2 3", "4 5 -9999"})
        Dim grid = Export("nd.img", ", nodata=""-1""")
        Assert.Equal({"NODATA_value -1", "-1 2 3", "4 5 -1"}, grid.Skip(5))
    End Sub

    <Theory>
    <InlineData("grid")>
    <InlineData("work!dem")>
    <InlineData("dem.tif")>
    Public Sub GridsGeodatabaseRastersAndTiffsHoldTheirCells(raster As String)
        Import(raster, Header2x3, {"1 2 3", "4 -9999 6"})
        Assert.Equal({"cellsize 10", "NODATA_value -9999", "1 2 3", "4 -9999 6"}, Export(raster).Skip(4))
    End Sub

    <Fact>
    Public Sub ImportOntoAnExistingRasterIsRefused()
        Import("twice.img", Header2x3, {"1 2 3", "4 5 6"})
        Dim log = Import("twice.img", Header2x3, {"7 7 7", "7 7 7"})
        Assert.Contains("The specified output raster dataset already exists", log)
        Assert.Equal("1 2 3", Export("twice.img")(6))
    End Sub

    <Fact>
    Public Sub RasterCreateMakesARasterOfNoDataOverTheExtentInANewFolder()
        Dim log = program.SubmitLicensed("raster.create(extent=c(0, 30, 0, 15), out=""made\new.img"", cellsize=10);")
        Assert.Contains("New raster created", log)
        Assert.Equal({"ncols 3", "nrows 2", "xllcorner 0", "yllcorner 0", "cellsize 10", "NODATA_value -2147483648",
                      "-2147483648 -2147483648 -2147483648", "-2147483648 -2147483648 -2147483648"}, Export("made\new.img"))
        ' A double raster asked for as .tif, even with the pixel type before the name, becomes .img.
        program.SubmitLicensed("raster.create(extent=c(0, 30, 0, 15), pixeltype=""DOUBLE"", out=""dbl.tif"", cellsize=10);")
        Assert.True(File.Exists(Path.Combine(folder, "dbl.img")))
        Assert.Contains("The cell size has not been specified.", program.SubmitLicensed("raster.create(extent=c(0, 30, 0, 15), out=""nocell.img"");"))
    End Sub

    <Fact>
    Public Sub ListRasterListsImageFilesAndGridFolders()
        Directory.CreateDirectory(Path.Combine(folder, "data"))
        Import("data\dem.img", Header2x3, {"1 2 3", "4 5 6"})
        Import("data\slope", Header2x3, {"1 2 3", "4 5 6"})
        File.WriteAllText(Path.Combine(folder, "data", "notes.txt"), "not a raster")
        Dim log = program.SubmitLicensed("list.raster(in=""data"", variable=""found"");")
        Assert.Contains("dem.img", log)
        Assert.Contains("slope", log)
        Assert.DoesNotContain("notes.txt", log)
        Assert.Contains("2 datasets found", log)
        ' print=FALSE lists nothing; by default the list is printed once.
        Assert.DoesNotContain("dem.img", program.SubmitLicensed("list.raster(in=""data"", variable=""found"", print=FALSE);"))
        Assert.Single(Text.RegularExpressions.Regex.Matches(log, "slope"))
    End Sub

    <Fact>
    Public Sub ImportHadisstWritesOneRasterPerMonthWithLandAsNoData()
        Dim source = Path.Combine(folder, "hadisst")
        Directory.CreateDirectory(source)
        Dim lines As New List(Of String) From {"1 1870"}
        For r As Integer = 0 To 179
            lines.Add(String.Concat(Enumerable.Range(0, 360).Select(Function(c) String.Format("{0,6}", If(r = 0 And c = 0, -32768, r * 100 + c Mod 100)))))
        Next
        File.WriteAllLines(Path.Combine(source, "HadISST_sst.txt"), lines)
        Dim log = program.SubmitLicensed("import.hadisst(in=""" & source & """, out=""" & folder & """);")
        Assert.Contains("Number of rasters imported: 1", log)
        Dim grid = Export("SST187001", ", nodata=""NA""")
        Assert.Equal({"ncols 360", "nrows 180", "xllcorner -180", "yllcorner -90", "cellsize 1"}, grid.Take(5))
        Assert.Equal({"NA", "1", "2"}, grid(6).Split(" "c).Take(3))
        Assert.Equal("17905", grid(6 + 179).Split(" "c)(5))
    End Sub

    <Fact>
    Public Sub RWriteDataToRasterWritesTheMatrixRowsAsRasterColumns()
        program.Submit("r(m <- matrix(c(1.5, 2, 3, 4, 5, 6, 7, 8), nrow=2));")
        Dim log = program.SubmitLicensed("r.writedatatoraster(rmatrix=""m"", out=""rm.img"", llx=10, lly=20, cellsize=2, pixeltype=""double"");")
        Assert.Contains("Writing complete", log)
        Assert.Equal({"ncols 2", "nrows 4", "xllcorner 10", "yllcorner 20", "cellsize 2"}, Export("rm.img").Take(5))
        Assert.Equal({"1.5 2", "3 4", "5 6", "7 8"}, Export("rm.img").Skip(6))
    End Sub

    Private Sub Import4x4(raster As String)
        Import(raster, "ncols 4|nrows 4|xllcorner 0|yllcorner 0|cellsize 1|NODATA_value -9999", {"1 2 3 4", "5 6 7 8", "9 10 11 12", "13 14 15 16"})
    End Sub

    <Fact>
    Public Sub ClipRasterToPolygonsKeepsTheCellsWhoseCentresTheyHold()
        Import4x4("c4.img")
        ShapefileData.WriteShapefile(Path.Combine(folder, "tri.shp"), {"POLYGON((0.1 0.1, 0.1 1.8, 1.8 0.1, 0.1 0.1))"})
        Dim log = program.SubmitLicensed("clipraster(in=""c4.img"", out=""ctri.img"", clip=""tri.shp"");")
        Assert.Contains("Raster clipped", log)
        Assert.Equal({"ncols 2", "nrows 2", "xllcorner 0", "yllcorner 0", "cellsize 1", "NODATA_value -9999", "-9999 -9999", "13 -9999"}, Export("ctri.img"))
    End Sub

    <Fact>
    Public Sub ClipRasterToAnExtentKeepsTheCellsItTouches()
        Import4x4("e4.img")
        program.SubmitLicensed("clipraster(in=""e4.img"", out=""ce.img"", extent=c(1.5, 2.5, 1.5, 2.5));")
        Assert.Equal({"ncols 2", "nrows 2", "xllcorner 1", "yllcorner 1", "cellsize 1", "NODATA_value -9999", "6 7", "10 11"}, Export("ce.img"))
    End Sub

    <Fact>
    Public Sub ClipRasterEdgesOnCellBoundariesTakeNoCellBeyond()
        Import("e5.img", "ncols 5|nrows 5|xllcorner 1000|yllcorner 1000|cellsize 10", Enumerable.Range(0, 5).Select(Function(r) String.Join(" ", Enumerable.Range(r * 5 + 1, 5))).ToArray())
        program.SubmitLicensed("clipraster(in=""e5.img"", out=""ce5.img"", extent=c(1010, 1040, 1010, 1040));")
        Assert.Equal({"ncols 3", "nrows 3", "xllcorner 1010", "yllcorner 1010", "cellsize 10", "NODATA_value -2147483648", "7 8 9", "12 13 14", "17 18 19"}, Export("ce5.img"))
        ' A polygon on the raster's own outline clips it to itself.
        ShapefileData.WriteShapefile(Path.Combine(folder, "whole.shp"), {"POLYGON((1000 1000, 1000 1050, 1050 1050, 1050 1000, 1000 1000))"})
        program.SubmitLicensed("clipraster(in=""e5.img"", out=""cw5.img"", clip=""whole.shp"", toextent=TRUE);")
        Assert.Equal({"ncols 5", "nrows 5", "xllcorner 1000", "yllcorner 1000"}, Export("cw5.img").Take(4))
    End Sub

    <Fact>
    Public Sub ReclassifyRecodesRangesAndLeavesTheRestNoData()
        Import("rc.img", "ncols 4|nrows 2|xllcorner 0|yllcorner 0|cellsize 1|NODATA_value -9999", {"1 5 9 3", "10 -9999 15 4"})
        File.WriteAllLines(Path.Combine(folder, "recode.txt"), {"0 4 10", "5, 9, 20", "10 10 NODATA"})
        Dim log = program.SubmitLicensed("reclassify(in=""rc.img"", out=""rc2.img"", file=""recode.txt"");")
        Assert.Contains("(3 ranges)", log)
        Assert.Equal({"NODATA_value -32768", "10 20 20 10", "-32768 -32768 -32768 10"}, Export("rc2.img").Skip(5))
    End Sub

    <Fact>
    Public Sub RasterShiftMovesTheOriginAndKeepsTheCells()
        Import("sh.img", Header2x3, {"1 2 3", "4 -9999 6"})
        program.SubmitLicensed("raster.shift(in=""sh.img"", out=""sh2.img"", x=5, y=-10);")
        Assert.Equal({"ncols 3", "nrows 2", "xllcorner 105", "yllcorner 190", "cellsize 10", "NODATA_value -9999", "1 2 3", "4 -9999 6"}, Export("sh2.img"))
    End Sub

    <Fact>
    Public Sub JuliaSetCountsTheStepsToEscape()
        Dim log = program.SubmitLicensed("juliaset(out=""julia.img"", constant=c(0, 0), extent=c(-1.9, 1.9, -1.9, 1.9), cellsize=0.95);")
        Assert.Contains("Julia set written", log)
        ' z -> z^2: |z| < 1 never escapes (810); elsewhere 10 times the steps until |z|^2 >= 4.
        Assert.Equal({"10 10 10 10", "10 40 40 10", "10 810 810 10", "10 40 40 10"}, Export("julia.img").Skip(6))
    End Sub

    <Fact>
    Public Sub ReprojectRasterCarriesTheCellsIntoTheNewSystem()
        ' Ten columns of 1 km either side of UTM 30N's central meridian (3 degrees west): 1 to the west, 2 to the east.
        Dim row = "1 1 1 1 1 2 2 2 2 2"
        Import("utm.img", "ncols 10|nrows 10|xllcorner 495000|yllcorner 4995000|cellsize 1000", Enumerable.Repeat(row, 10).ToArray())
        Dim log = program.SubmitLicensed("reproject.raster(in=""utm.img"", out=""geo.img"", prj=""wgs84.prj"");")
        Assert.Contains("Reprojected raster written", log)
        Dim grid = Export("geo.img")
        Dim xll = Double.Parse(grid(2).Split(" "c)(1), Globalization.CultureInfo.InvariantCulture)
        Assert.InRange(xll, -3.07, -3.06)
        Assert.Equal("1", CellAt(grid, -3.03, 45.15))
        Assert.Equal("2", CellAt(grid, -2.97, 45.15))
    End Sub

    Private Sub WritePolygons()
        ShapefileData.WriteShapefile(Path.Combine(folder, "polys.shp"), {"POLYGON((0 0, 0 2, 2 2, 2 0, 0 0))", "POLYGON((3 0, 3 1, 4 1, 4 0, 3 0))"},
                                     New Dictionary(Of String, Object()) From {{"CODE", New Object() {7, 9}}})
    End Sub

    <Fact>
    Public Sub ConvertPolygonsToRasterBurnsTheFieldValues()
        WritePolygons()
        Dim log = program.SubmitLicensed("convert.polygonstoraster(in=""polys.shp"", out=""poly.img"", field=""CODE"", cellsize=1);")
        Assert.Contains("Polygons converted", log)
        Dim grid = Export("poly.img")
        Dim nd = grid(5).Split(" "c)(1)
        Assert.Equal({"ncols 5", "nrows 3", "xllcorner 0", "yllcorner 0"}, grid.Take(4))
        Assert.Equal({String.Join(" ", Enumerable.Repeat(nd, 5)), $"7 7 {nd} {nd} {nd}", $"7 7 {nd} 9 {nd}"}, grid.Skip(6))
    End Sub

    <Fact>
    Public Sub RasterMergePolygonsAddsTheFieldValuesToTheCells()
        WritePolygons()
        program.SubmitLicensed("raster.create(extent=c(0, 4, 0, 2), out=""merge.img"", cellsize=1);")
        program.SubmitLicensed("raster.mergepolygons(in=""polys.shp"", raster=""merge.img"", field=""CODE"", operation=""add"");")
        Dim log = program.SubmitLicensed("raster.mergepolygons(in=""polys.shp"", raster=""merge.img"", field=""CODE"", operation=""add"");")
        Assert.Contains("Polygons merged", log)
        Dim nd = "-2147483648"
        Assert.Equal({$"14 14 {nd} {nd}", $"14 14 {nd} 18"}, Export("merge.img").Skip(6))
    End Sub

    <Fact>
    Public Sub RasterCombineThematicCodesEachPairOfClasses()
        Import("ca.img", "ncols 2|nrows 2|xllcorner 0|yllcorner 0|cellsize 1", {"1 1", "2 2"})
        Import("cb.img", "ncols 2|nrows 2|xllcorner 0|yllcorner 0|cellsize 1", {"5 6", "5 6"})
        Dim log = program.SubmitLicensed("raster.combinethematic(in=""ca.img"", in2=""cb.img"", out=""comb.img"");")
        Assert.Contains("Combined raster written", log)
        Assert.Equal({"1 2", "3 4"}, Export("comb.img").Skip(6))
        ' The attribute table beside the raster: each code, its cell count and the class of each input.
        Assert.Equal({"Value=1,Count=1,RASTER1=1,RASTER2=5", "Value=2,Count=1,RASTER1=1,RASTER2=6", "Value=3,Count=1,RASTER1=2,RASTER2=5", "Value=4,Count=1,RASTER1=2,RASTER2=6"}, VatRows("comb.img"))
        ' Overlap 0.4 to 4.8 is 4.4 cells high: the four output rows are taken from their own centres.
        Import("cs.img", "ncols 1|nrows 5|xllcorner 0|yllcorner 0.4|cellsize 1", {"1", "1", "1", "1", "1"})
        Import("co.img", "ncols 1|nrows 3|xllcorner 0|yllcorner 0|cellsize 1.6", {"7", "8", "9"})
        program.SubmitLicensed("raster.combinethematic(in=""cs.img"", in2=""co.img"", out=""csco.img"");")
        Assert.Equal({"yllcorner 0.4", "cellsize 1", "NODATA_value -32768", "1", "2", "2", "3"}, Export("csco.img").Skip(3))
    End Sub

    ''' <summary>The rows of a raster's attribute table (x.img.vat.dbf), each as Field=value pairs.</summary>
    Private Function VatRows(raster As String) As List(Of String)
        Dim rows As New List(Of String)
        Using dbf As New NetTopologySuite.IO.Esri.Dbf.DbfReader(Path.Combine(folder, raster & ".vat.dbf"), Nothing)
            Dim fields = dbf.Fields.ToList()
            Dim deleted As Boolean
            While dbf.Read(deleted)
                rows.Add(String.Join(",", fields.Select(Function(f) f.Name & "=" & Convert.ToString(f.Value, Globalization.CultureInfo.InvariantCulture))))
            End While
        End Using
        Return rows
    End Function

    <Fact>
    Public Sub RasterCombineThematicLeavesNoDataWhereAnInputHasNone()
        Import("na.img", "ncols 2|nrows 2|xllcorner 0|yllcorner 0|cellsize 1|NODATA_value -9999", {"1 -9999", "2 2"})
        Import("nb.img", "ncols 2|nrows 2|xllcorner 0|yllcorner 0|cellsize 1", {"5 6", "5 6"})
        Dim log = program.SubmitLicensed("raster.combinethematic(in=""na.img"", in2=""nb.img"", out=""ncomb.img"");")
        Assert.Contains("Combined raster written", log)
        Assert.Equal({"NODATA_value -32768", "1 -32768", "3 4"}, Export("ncomb.img").Skip(5))
        Assert.Equal({"Value=1,Count=1,RASTER1=1,RASTER2=5", "Value=3,Count=1,RASTER1=2,RASTER2=5", "Value=4,Count=1,RASTER1=2,RASTER2=6"}, VatRows("ncomb.img"))
    End Sub

    <Fact>
    Public Sub RegionGroupWithFourNeighboursJoinsSideNeighboursAndLeavesNoDataOut()
        Import("r4.img", "ncols 4|nrows 3|xllcorner 0|yllcorner 0|cellsize 1|NODATA_value -9999", {"1 2 2 1", "2 2 -9999 1", "-9999 2 1 1"})
        Dim log = program.SubmitLicensed("regiongroup(in=""r4.img"", out=""rg4.img"", eightneighbours=FALSE);")
        Assert.Contains("3 regions found.", log)
        Assert.Equal({"1 2 2 3", "2 2 -32768 3", "-32768 2 3 3"}, Export("rg4.img").Skip(6))
    End Sub

    <Fact>
    Public Sub GeneralizeRegionsMergesRegionsOfTwoCellsBelowTheMinimum()
        Import("ring.img", "ncols 4|nrows 3|xllcorner 0|yllcorner 0|cellsize 1", {"1 1 1 1", "1 2 2 1", "1 1 1 1"})
        program.SubmitLicensed("regiongroup(in=""ring.img"", out=""rgring.img"");")
        Dim log = program.SubmitLicensed("generalizeregions(in=""rgring.img"", table=""rgring.dbf"", out=""genring.img"", mincells=3);")
        Assert.Contains("2 cells merged into larger regions.", log)
        Assert.Equal({"1 1 1 1", "1 1 1 1", "1 1 1 1"}, Export("genring.img").Skip(6))
    End Sub

    <Fact>
    Public Sub GeneralizeRegionsLeavesRegionsOfTheMinimumSizeAlone()
        Import("hook.img", "ncols 5|nrows 3|xllcorner 0|yllcorner 0|cellsize 1", {"1 1 1 1 1", "1 2 1 3 3", "1 1 1 1 3"})
        program.SubmitLicensed("regiongroup(in=""hook.img"", out=""rghook.img"");")
        Dim log = program.SubmitLicensed("generalizeregions(in=""rghook.img"", table=""rghook.dbf"", out=""genhook.img"", mincells=3);")
        Assert.Contains("1 cells merged into larger regions.", log)
        Assert.Equal({"1 1 1 1 1", "1 1 1 3 3", "1 1 1 1 3"}, Export("genhook.img").Skip(6))
    End Sub
End Class
