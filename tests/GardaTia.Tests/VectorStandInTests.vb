Imports ESRI.ArcGIS.Geodatabase
Imports GardaTia.RENVILIA
Imports GardaTia.RENVILIA.AOAnalysis
Imports GardaTia.RENVILIA.AOExt

''' <summary>
''' The rules the vector commands rest on, through the program's own code: where clauses, field
''' types through the .dbf, the 10-character field names of shapefiles, a missing input.
''' </summary>
<Collection("program")>
Public Class VectorStandInTests
    Private ReadOnly program As ProgramFixture
    Private ReadOnly folder As String

    Public Sub New(fixture As ProgramFixture)
        program = fixture
        folder = Path.Combine(Path.GetTempPath(), "vector-rules-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(folder)
        program.Submit("setwd(in=""" & folder & """, out=""" & folder & """);")
    End Sub

    ''' <summary>sites.shp: four points with NAME, CODE and VAL.</summary>
    Private Function WriteSites() As String
        Dim shp = Path.Combine(folder, "sites.shp")
        ShapefileData.WriteShapefile(shp, {"POINT(0 0)", "POINT(1 0)", "POINT(2 0)", "POINT(3 0)"}, New Dictionary(Of String, Object()) From {
            {"NAME", New Object() {"alpha", "beta", "alpha", "o'neil"}},
            {"CODE", New Object() {1, 2, 1, 3}},
            {"VAL", New Object() {1.5, 2.25, -3.0, 0.0}}})
        Return shp
    End Function

    Private Function Open(name As String, log As UTMessageLog) As UTFeatureClassInterface
        Return UICommandUtilities.GetFeatureClassInterface(log, name, ESRI.ArcGIS.Geometry.esriGeometryType.esriGeometryAny, True, True)
    End Function

    <Fact>
    Public Sub WhereClausesSelectTheRowsTheyName()
        WriteSites()
        Dim expected As New Dictionary(Of String, Integer) From {
            {"CODE = 1", 2},
            {"""NAME"" = 'beta'", 1},
            {"[name] <> 'beta' AND VAL > 0", 1},
            {"NAME LIKE '%a' OR VAL < -1", 3},
            {"code IN (2, 3)", 2},
            {"NOT (CODE = 1) AND VAL >= 0", 2},
            {"NAME = 'o''neil'", 1},
            {"VAL BETWEEN -3 AND 1.5", 3},
            {"NAME IS NULL", 0},
            {"CODE * 2 <= 2", 2}}
        Dim counts As New Dictionary(Of String, Integer)
        program.OnUi(Sub()
                         Dim fci = Open("sites.shp", New UTMessageLog)
                         For Each clause In expected.Keys
                             fci.WhereClause = clause
                             counts(clause) = fci.FeatureCount
                         Next
                     End Sub)
        Assert.Equal(expected, counts)
    End Sub

    <Fact>
    Public Sub MinimumRecordsCountsEachValueThroughAWhereClause()
        WriteSites()
        Dim log = program.SubmitLicensed("uniquevalues(in=""sites.shp"", field=""NAME"", minimumrecords=2);")
        Assert.Contains("alpha<br>(1 unique values)", log)
    End Sub

    <Fact>
    Public Sub FieldTypesRoundTripThroughTheDbf()
        Dim shp = WriteSites()
        Dim types As New Dictionary(Of String, esriFieldType) From {
            {"S", esriFieldType.esriFieldTypeSmallInteger}, {"L", esriFieldType.esriFieldTypeInteger},
            {"F", esriFieldType.esriFieldTypeSingle}, {"D", esriFieldType.esriFieldTypeDouble},
            {"T", esriFieldType.esriFieldTypeString}, {"DT", esriFieldType.esriFieldTypeDate}}
        Dim values As New Dictionary(Of String, Object) From {
            {"S", 7}, {"L", 123456}, {"F", 1.25}, {"D", 1234567.891}, {"T", "hello"}, {"DT", New Date(2010, 3, 1)}}
        program.OnUi(Sub()
                         Dim fci = Open("sites.shp", New UTMessageLog)
                         Dim fm As New UTFieldManager(New UTMessageLog)
                         fm.FeatureClassInterface = fci
                         For Each t In types
                             fm.GetFieldIndex(t.Key, t.Value, "", 12)
                         Next
                         Dim cursor = fci.GetUpdateCursor()
                         Dim feature = cursor.NextFeature()
                         While feature IsNot Nothing
                             For Each v In values
                                 feature.Value(fci.FeatureClass.FindField(v.Key)) = v.Value
                             Next
                             cursor.UpdateFeature(feature)
                             feature = cursor.NextFeature()
                         End While
                     End Sub)

        Dim row = ShapefileData.ReadAttributes(shp)(3)
        Assert.Equal(7, row("S"))
        Assert.Equal(123456, row("L"))
        Assert.Equal(1.25, CDbl(row("F")), 6)
        Assert.Equal(1234567.891, CDbl(row("D")), 6)
        Assert.Equal("hello", row("T"))
        Assert.Equal(New Date(2010, 3, 1), row("DT"))

        ' Read back from the files alone: a copy under another name.
        For Each ext In {".shp", ".shx", ".dbf"}
            File.Copy(Path.ChangeExtension(shp, ext), Path.Combine(folder, "copy" & ext))
        Next
        Dim reread As New Dictionary(Of String, esriFieldType)
        program.OnUi(Sub()
                         Dim fields = Open("copy.shp", New UTMessageLog).FeatureClass.Fields
                         For Each t In types
                             reread(t.Key) = fields.Field(fields.FindField(t.Key)).Type
                         Next
                     End Sub)
        Assert.Equal(types, reread)
    End Sub

    <Fact>
    Public Sub ShapefileFieldNamesOfMoreThanTenCharactersAreRefused()
        Dim shp = WriteSites()
        Dim log As New UTMessageLog
        Dim index As Integer = 0
        program.OnUi(Sub()
                         Dim fm As New UTFieldManager(log)
                         fm.FeatureClassInterface = Open("sites.shp", New UTMessageLog)
                         index = fm.GetFieldIndex("POPULATION", esriFieldType.esriFieldTypeDouble, "AVG_")
                         Initialization.G_ERROR = False
                     End Sub)
        Assert.Equal(-1, index)
        Assert.Contains("The field name is too long for this data source format", log.MessageText(0))
        Assert.Equal({"NAME", "CODE", "VAL"}, ShapefileData.ReadAttributes(shp)(0).Keys)
    End Sub

    <Fact>
    Public Sub FeatureIDsStayWhileTheProgramEditsSoEverySquareTheLineCrossesIsCut()
        Dim shp = Path.Combine(folder, "sq.shp")
        ShapefileData.WriteShapefile(shp, {"POLYGON((0 0, 0 10, 10 10, 10 0, 0 0))", "POLYGON((10 0, 10 10, 20 10, 20 0, 10 0))", "POLYGON((20 0, 20 10, 30 10, 30 0, 20 0))"},
                                     New Dictionary(Of String, Object()) From {{"PID", New Object() {1, 2, 3}}})
        ShapefileData.WriteShapefile(Path.Combine(folder, "cut.shp"), {"LINESTRING(-5 5, 35 5)"})

        program.SubmitLicensed("geom.splitpolysbylines(in=""sq.shp"", line=""cut.shp"", update=TRUE);")

        Assert.Equal({50.0, 50.0, 50.0, 50.0, 50.0, 50.0}, ShapefileData.ReadGeometries(shp).Select(Function(g) Math.Round(g.Area, 9)))
        Assert.Equal({1.0, 1.0, 2.0, 2.0, 3.0, 3.0}, ShapefileData.ReadAttributes(shp).Select(Function(r) Convert.ToDouble(r("PID"))).OrderBy(Function(v) v))
    End Sub

    <Fact>
    Public Sub ANumberTooWideForItsDbfFieldIsWrittenInENotation()
        Dim shp = WriteSites()

        program.SubmitLicensed("addcodedfield(in=""sites.shp"", field=""BIG"", type=""DOUBLE"", repeat=c(1.5, -1e300));")

        Assert.Equal({1.5, -1.0E+300, 1.5, -1.0E+300}, ShapefileData.ReadAttributes(shp).Select(Function(r) CDbl(r("BIG"))))
    End Sub

    <Fact>
    Public Sub AnEmptyShapefileHeaderGivesTheLengthOfItsHeader()
        WriteSites()

        program.SubmitLicensed("copyfeaturedataset(in=""sites.shp"", out=""none.shp"", where=""CODE = 9"");")

        ' The file length field (bytes 24-27, big-endian, in 16-bit words) of the 100-byte files.
        For Each ext In {".shp", ".shx"}
            Dim bytes = File.ReadAllBytes(Path.Combine(folder, "none" & ext))
            Assert.Equal(100, bytes.Length)
            Assert.Equal(New Byte() {0, 0, 0, 50}, bytes.Skip(24).Take(4))
        Next
        Assert.Empty(ShapefileData.ReadGeometries(Path.Combine(folder, "none.shp")))
    End Sub

    <Fact>
    Public Sub AMissingInputDatasetIsReported()
        Dim log = program.SubmitLicensed("uniquevalues(in=""nothere.shp"", field=""CODE"");")
        Assert.Contains("The specified data source does not exist. Cannot open: " & folder & "\nothere.shp", log)
        Assert.Contains("Could not open input feature data source", log)
    End Sub
End Class
