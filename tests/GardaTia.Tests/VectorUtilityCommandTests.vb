Imports GardaTia.RENVILIA

''' <summary>
''' Table and field commands on shapefiles the tests write: deletefield,
''' uniquevalues, export.csv, list.vector, setspatialreference (and the interpreter's setsr); buffer on rooted paths.
''' </summary>
<Collection("program")>
Public Class VectorUtilityCommandTests
    Private ReadOnly program As ProgramFixture
    Private ReadOnly folder As String

    Private Shared ReadOnly Squares As String() = {"POLYGON((0 0, 0 10, 10 10, 10 0, 0 0))", "POLYGON((20 0, 20 5, 25 5, 25 0, 20 0))", "POLYGON((0 20, 5 30, 10 20, 0 20))"}
    Private Const Utm30N As String = "PROJCS[""WGS_1984_UTM_Zone_30N"",GEOGCS[""GCS_WGS_1984"",DATUM[""D_WGS_1984"",SPHEROID[""WGS_1984"",6378137.0,298.257223563]],PRIMEM[""Greenwich"",0.0],UNIT[""Degree"",0.0174532925199433]],PROJECTION[""Transverse_Mercator""],PARAMETER[""False_Easting"",500000.0],PARAMETER[""False_Northing"",0.0],PARAMETER[""Central_Meridian"",-3.0],PARAMETER[""Scale_Factor"",0.9996],PARAMETER[""Latitude_Of_Origin"",0.0],UNIT[""Meter"",1.0]]"

    Public Sub New(fixture As ProgramFixture)
        program = fixture
        folder = Path.Combine(Path.GetTempPath(), "vector-commands-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(Path.Combine(folder, "in"))
        Directory.CreateDirectory(Path.Combine(folder, "out"))
        program.Submit("setwd(in=""" & Path.Combine(folder, "in") & """, out=""" & Path.Combine(folder, "out") & """);")
    End Sub

    ''' <summary>polys.shp in the input folder: three polygons with NAME, CODE and VAL.</summary>
    Private Function WritePolygons() As String
        Dim shp = Path.Combine(folder, "in", "polys.shp")
        ShapefileData.WriteShapefile(shp, Squares, New Dictionary(Of String, Object()) From {
            {"NAME", New Object() {"alpha", "beta", "gamma"}},
            {"CODE", New Object() {1, 2, 1}},
            {"VAL", New Object() {1.5, 2.25, -3.0}}})
        Return shp
    End Function

    <Fact>
    Public Sub DeleteFieldRemovesTheFieldFromTheShapefile()
        Dim shp = WritePolygons()
        program.SubmitLicensed("deletefield(in=""polys.shp"", field=""CODE"");")
        Dim rows = ShapefileData.ReadAttributes(shp)
        Assert.Equal(3, rows.Count)
        Assert.False(rows(0).ContainsKey("CODE"))
        Assert.Equal({"alpha", "beta", "gamma"}, rows.Select(Function(r) CStr(r("NAME"))))
        Assert.Equal({1.5, 2.25, -3.0}, rows.Select(Function(r) CDbl(r("VAL"))))
    End Sub

    <Fact>
    Public Sub UniqueValuesListsEachValueOfTheFieldOnce()
        WritePolygons()
        Dim log = program.SubmitLicensed("uniquevalues(in=""polys.shp"", field=""CODE"");")
        Assert.Contains("1<br>2<br>(2 unique values)", log)
        ' Integer values are listed in numeric order: 2 before 10.
        ShapefileData.WriteShapefile(Path.Combine(folder, "in", "codes.shp"), Squares, New Dictionary(Of String, Object()) From {{"CODE", New Object() {10, 2, 10}}})
        Assert.Contains("2<br>10<br>(2 unique values)", program.SubmitLicensed("uniquevalues(in=""codes.shp"", field=""CODE"");"))
    End Sub

    <Fact>
    Public Sub ExportCsvWritesTheAttributeRows()
        WritePolygons()
        Dim log = program.SubmitLicensed("export.csv(in=""polys.shp"", out=""polys.csv"");")
        Assert.Contains("3 records exported.", log)
        Dim lines = File.ReadAllLines(Path.Combine(folder, "out", "polys.csv"))
        Assert.Equal({"FID,NAME,CODE,VAL", "0,alpha,1,1.5", "1,beta,2,2.25", "2,gamma,1,-3"}, lines)
    End Sub

    <Fact>
    Public Sub ListVectorListsTheShapefilesOfTheTypeAsked()
        Dim listed = Path.Combine(folder, "out", "data")
        Directory.CreateDirectory(listed)
        ShapefileData.WriteShapefile(Path.Combine(listed, "zones.shp"), Squares)
        ShapefileData.WriteShapefile(Path.Combine(listed, "sites.shp"), {"POINT(1 2)"})
        Dim log = program.SubmitLicensed("list.vector(in=""data"", type=""polygon"");")
        Assert.Contains("zones.shp", log)
        Assert.DoesNotContain("sites.shp", log)
        Assert.Contains("1 datasets found", log)
    End Sub

    <Fact>
    Public Sub SetSpatialReferenceTakesTheShapefilesProjection()
        ShapefileData.WriteShapefile(Path.Combine(folder, "in", "utm.shp"), Squares)
        File.WriteAllText(Path.Combine(folder, "in", "utm.prj"), Utm30N)
        Dim log = program.SubmitLicensed("setspatialreference(vector=""utm.shp"");")
        Assert.Contains("Set default spatial reference to WGS_1984_UTM_Zone_30N", log)
        Dim code As Integer = 0
        program.OnUi(Sub() code = Utilities.G_SR.FactoryCode)
        Assert.Equal(32630, code)
    End Sub

    <Fact>
    Public Sub BufferReadsAndWritesRootedPathsAsTheyAre()
        ShapefileData.WriteShapefile(Path.Combine(folder, "pts.shp"), {"POINT(1 2)", "POINT(40 2)"})
        Dim log = program.SubmitLicensed("buffer(in=""" & folder & "/pts.shp"", out=""" & folder & "/b.shp"", dist=5);")
        Assert.Contains("2 buffer polygons written.", log)
        Dim areas = ShapefileData.ReadGeometries(Path.Combine(folder, "b.shp")).Select(Function(g) g.Area).ToList()
        Assert.Equal(2, areas.Count)
        Assert.All(areas, Sub(a) Assert.InRange(a, 75.0, 78.6))
    End Sub

    <Fact>
    Public Sub SetSrLoadsUtmZone30NFromArcGISCoordinateSystems()
        Dim code As Integer = 0, name As String = ""
        program.OnUi(Sub()
                         program.Form.CommandInterpreter.Cmd_setsr()
                         code = Utilities.G_SR.FactoryCode
                         name = Utilities.G_SR.Name
                     End Sub)
        Assert.Equal(32630, code)
        Assert.Equal("WGS_1984_UTM_Zone_30N", name)
    End Sub
End Class
