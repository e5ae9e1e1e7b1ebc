''' <summary>
''' The table and field commands of the "Vector data" category, typed into the interpreter from
''' behind the licence check, on shapefiles each test writes into its own folder.
''' </summary>
<Collection("program")>
Public Class VectorFieldCommandTests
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

    <Fact>
    Public Sub AddAreaWritesTheAreaAndPerimeterOfEachPolygon()
        Dim folder As String = WorkingFolder("addarea")
        WriteShapefile(Path.Combine(folder, "squares.shp"),
                       {"POLYGON((0 0, 0 10, 10 10, 10 0, 0 0))", "POLYGON((20 0, 20 20, 40 20, 40 0, 20 0))"},
                       New Dictionary(Of String, Object()) From {{"ID", Column(1, 2)}})

        Dim log As String = program.SubmitLicensed("addarea(in=""squares.shp"", areafield=""AREA"", perimeterfield=""PERIM"");")

        Assert.Contains("2 features updated.", log)
        Dim rows = ReadAttributes(Path.Combine(folder, "squares.shp"))
        Assert.Equal({100.0, 400.0}, Values(rows, "AREA"))
        Assert.Equal({40.0, 80.0}, Values(rows, "PERIM"))
    End Sub

    <Fact>
    Public Sub AddLengthWritesEachLineLengthInTheUnitsAskedFor()
        Dim folder As String = WorkingFolder("addlength")
        WriteShapefile(Path.Combine(folder, "lines.shp"),
                       {"LINESTRING(0 0, 3 4)", "LINESTRING(0 0, 0 10, 10 10)"},
                       New Dictionary(Of String, Object()) From {{"ID", Column(1, 2)}})

        program.SubmitLicensed("addlength(in=""lines.shp"", lengthfield=""LEN"", lengthunits=c(METERS, KILOMETERS));")

        Dim lengths = Values(ReadAttributes(Path.Combine(folder, "lines.shp")), "LEN")
        Assert.Equal(0.005, lengths(0), 9)
        Assert.Equal(0.02, lengths(1), 9)
    End Sub

    <Fact>
    Public Sub AddXYWritesTheEnvelopeAndCentroidOfEachPolygon()
        Dim folder As String = WorkingFolder("addxy")
        WriteShapefile(Path.Combine(folder, "squares.shp"),
                       {"POLYGON((0 0, 0 10, 10 10, 10 0, 0 0))", "POLYGON((20 0, 20 20, 40 20, 40 0, 20 0))"},
                       New Dictionary(Of String, Object()) From {{"ID", Column(1, 2)}})

        program.SubmitLicensed("addxy(in=""squares.shp"", env=TRUE, centroid=TRUE, label=FALSE);")

        Dim rows = ReadAttributes(Path.Combine(folder, "squares.shp"))
        Assert.Equal({0.0, 20.0}, Values(rows, "MINX"))
        Assert.Equal({10.0, 40.0}, Values(rows, "MAXX"))
        Assert.Equal({5.0, 30.0}, Values(rows, "CENX"))
        Assert.Equal({5.0, 10.0}, Values(rows, "CENY"))
        Assert.False(rows(0).ContainsKey("LABX"))
    End Sub

    <Fact>
    Public Sub AddXYThatFailsInAGeodatabaseLeavesNoEditSessionOpen()
        Dim folder As String = WorkingFolder("addxygdb")
        Dim gdb As String = Path.Combine(folder, "data.gdb")
        Directory.CreateDirectory(gdb)
        WriteShapefile(Path.Combine(folder, "sites.shp"), {"POINT(50000 60000)"}, New Dictionary(Of String, Object()) From {{"ID", Column(1)}})
        program.SubmitLicensed("addcodedfield(in=""sites.shp"", field=""X"", type=""SHORT"", constant=0);")
        For Each f In Directory.GetFiles(folder, "sites.*")
            File.Copy(f, Path.Combine(gdb, Path.GetFileName(f)))
        Next
        WriteShapefile(Path.Combine(gdb, "towns.shp"), {"POINT(3 4)"}, New Dictionary(Of String, Object()) From {{"ID", Column(1)}})
        ' The SHORT field X cannot hold 50000, so the run fails at the first row.
        Assert.ThrowsAny(Of Exception)(Sub() program.SubmitLicensed("addxy(in=""data.gdb!sites"");"))

        ' A later run in the same geodatabase writes its values only if that session was ended.
        Assert.Contains("1 features updated.", program.SubmitLicensed("addxy(in=""data.gdb!towns"");"))
        Dim rows = ReadAttributes(Path.Combine(gdb, "towns.shp"))
        Assert.Equal({3.0}, Values(rows, "X"))
        Assert.Equal({4.0}, Values(rows, "Y"))
    End Sub

    <Fact>
    Public Sub AddCodedFieldFillsANewFieldWithASequence()
        Dim folder As String = WorkingFolder("addcodedfield")
        WriteShapefile(Path.Combine(folder, "pts.shp"), {"POINT(1 1)", "POINT(2 2)", "POINT(3 3)"},
                       New Dictionary(Of String, Object()) From {{"ID", Column(1, 2, 3)}})

        Dim log As String = program.SubmitLicensed("addcodedfield(in=""pts.shp"", field=""SEQ"", type=""DOUBLE"", sequence=c(10, 2.5));")

        Assert.Contains("3 records updated.", log)
        Assert.Equal({10.0, 12.5, 15.0}, Values(ReadAttributes(Path.Combine(folder, "pts.shp")), "SEQ"))
    End Sub

    <Fact>
    Public Sub AnUnknownFieldTypeNameIsRefusedWithTheNamesAllowed()
        Dim log As String = program.SubmitLicensed("addcodedfield(field=""C"", type=""BYTE"", constant=1);")

        Assert.Contains("Field type not recognized: BYTE. Options: SHORT, LONG, FLOAT, DOUBLE, STRING, DATE.", log)
        Assert.DoesNotContain("records updated", log)
    End Sub

    <Fact>
    Public Sub FieldRenameMovesTheValuesToTheNewName()
        Dim folder As String = WorkingFolder("fieldrename")
        WriteShapefile(Path.Combine(folder, "pts.shp"), {"POINT(1 1)", "POINT(2 2)"},
                       New Dictionary(Of String, Object()) From {{"ID", Column(1, 2)}, {"POP", Column(5, 7)}})

        program.SubmitLicensed("field.rename(in=""pts.shp"", field=""POP"", newfield=""PEOPLE"");")

        Dim rows = ReadAttributes(Path.Combine(folder, "pts.shp"))
        Assert.Equal({5.0, 7.0}, Values(rows, "PEOPLE"))
        Assert.False(rows(0).ContainsKey("POP"))
    End Sub

    <Fact>
    Public Sub FieldFindNamesTheFieldsHoldingTheLargestAndSmallestValues()
        Dim folder As String = WorkingFolder("fieldfind")
        WriteShapefile(Path.Combine(folder, "pts.shp"), {"POINT(1 1)", "POINT(2 2)"},
                       New Dictionary(Of String, Object()) From {{"V1", Column(3, 9)}, {"V2", Column(7, 2)}, {"V3", Column(1, 4)}})

        program.SubmitLicensed("field.find(in=""pts.shp"", prefix=""V"", maxfield=""MAXF"", minfield=""MINF"", removeprefix=TRUE);")

        Dim rows = ReadAttributes(Path.Combine(folder, "pts.shp"))
        Assert.Equal({2.0, 1.0}, Values(rows, "MAXF"))
        Assert.Equal({3.0, 2.0}, Values(rows, "MINF"))
    End Sub

    <Fact>
    Public Sub FieldFindWritesTheFieldNamesAsTextWhenNoTypeIsGiven()
        Dim folder As String = WorkingFolder("fieldfindtext")
        WriteShapefile(Path.Combine(folder, "pts.shp"), {"POINT(1 1)", "POINT(2 2)"},
                       New Dictionary(Of String, Object()) From {{"V1", Column(3, 9)}, {"V2", Column(7, 2)}, {"V3", Column(1, 4)}})

        program.SubmitLicensed("field.find(in=""pts.shp"", prefix=""V"", maxfield=""MAXF"", minfield=""MINF"");")

        Dim rows = ReadAttributes(Path.Combine(folder, "pts.shp"))
        Assert.Equal({"V2", "V1"}, rows.Select(Function(r) CStr(r("MAXF"))))
        Assert.Equal({"V3", "V2"}, rows.Select(Function(r) CStr(r("MINF"))))
    End Sub

    <Fact>
    Public Sub ReclassifyRecordsSetsTheFieldFromTheRulesFile()
        Dim folder As String = WorkingFolder("reclassifyrecords")
        WriteShapefile(Path.Combine(folder, "pts.shp"), {"POINT(1 1)", "POINT(2 2)", "POINT(3 3)", "POINT(4 4)"},
                       New Dictionary(Of String, Object()) From {{"VAL", Column(2, 8, 5, 10)}})
        File.WriteAllLines(Path.Combine(folder, "rules.txt"), {"VAL > 5 -> 2", "VAL <= 5 -> 1"})

        Dim log As String = program.SubmitLicensed("reclassifyrecords(in=""pts.shp"", field=""CLS"", type=""LONG"", file=""rules.txt"");")

        Assert.Contains("4 record values set by the rules.", log)
        Assert.Equal({1.0, 2.0, 1.0, 2.0}, Values(ReadAttributes(Path.Combine(folder, "pts.shp")), "CLS"))
    End Sub

    <Fact>
    Public Sub CopyFeatureDatasetCopiesJustTheFeaturesTheWhereClauseSelects()
        Dim folder As String = WorkingFolder("copyfeaturedataset")
        WriteShapefile(Path.Combine(folder, "pts.shp"), {"POINT(1 1)", "POINT(2 2)", "POINT(3 3)"},
                       New Dictionary(Of String, Object()) From {{"ID", Column(1, 2, 3)}, {"CLASS", Column("a", "b", "a")}})

        Dim log As String = program.SubmitLicensed("copyfeaturedataset(in=""pts.shp"", out=""copy.shp"", where=""CLASS = 'a'"");")

        Assert.Contains("2 features copied.", log)
        Dim rows = ReadAttributes(Path.Combine(folder, "copy.shp"))
        ' A copied field named ID is written as RefID.
        Assert.Equal({1.0, 3.0}, Values(rows, "RefID"))
        Assert.Equal({1.0, 3.0}, ReadGeometries(Path.Combine(folder, "copy.shp")).Select(Function(g) g.Coordinate.X).ToArray())
    End Sub

    <Fact>
    Public Sub DeleteFeaturesRemovesTheFeaturesTheWhereClauseSelects()
        Dim folder As String = WorkingFolder("deletefeatures")
        WriteShapefile(Path.Combine(folder, "pts.shp"), {"POINT(1 1)", "POINT(2 2)", "POINT(3 3)"},
                       New Dictionary(Of String, Object()) From {{"ID", Column(1, 2, 3)}})

        Dim log As String = program.SubmitLicensed("deletefeatures(in=""pts.shp"", where=""ID > 1"");")

        Assert.Contains("2 features deleted.", log)
        Assert.Equal({1.0}, Values(ReadAttributes(Path.Combine(folder, "pts.shp")), "ID"))
    End Sub

    <Fact>
    Public Sub SplitDatasetWritesOneShapefilePerUniqueValue()
        Dim folder As String = WorkingFolder("splitdataset")
        WriteShapefile(Path.Combine(folder, "pts.shp"), {"POINT(1 1)", "POINT(2 2)", "POINT(3 3)"},
                       New Dictionary(Of String, Object()) From {{"ID", Column(1, 2, 3)}, {"CLASS", Column("a", "b", "a")}})

        program.SubmitLicensed("splitdataset(in=""pts.shp"", field=""CLASS"", out=""parts"", prefix=""p_"");")

        Dim parts As String = Path.Combine(folder, "parts")
        Assert.Equal({"p_a.shp", "p_b.shp"}, Directory.GetFiles(parts, "*.shp").Select(Function(f) Path.GetFileName(f)).OrderBy(Function(f) f).ToArray())
        Assert.Equal({1.0, 3.0}, Values(ReadAttributes(Path.Combine(parts, "p_a.shp")), "RefID"))
        Assert.Equal({2.0}, Values(ReadAttributes(Path.Combine(parts, "p_b.shp")), "RefID"))
    End Sub
End Class
