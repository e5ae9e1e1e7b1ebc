Imports GardaTia.RENVILIA
Imports RNG = GardaTia.RENVILIA.Math.RandomNumberGenerator

''' <summary>
''' The R commands and the R-drawn random numbers, run through Debian's R by the stand-in
''' stubs/R/bin/Rscript.exe that the program finds through the registry at start.
''' </summary>
<Collection("program")>
Public Class RCommandTests
    Private ReadOnly program As ProgramFixture

    Public Sub New(fixture As ProgramFixture)
        program = fixture
    End Sub

    <Fact>
    Public Sub RStatementsKeepTheirObjectsBetweenCalls()
        program.Submit("r(x <- c(1,2,3));")
        Dim log As String = program.Submit("r(mean(x * 10));")
        Assert.Contains("[1] 20", log)
    End Sub

    <Fact>
    Public Sub FailingRStatementIsReportedAsAnError()
        Dim log As String = program.Submit("r(log(""ten""));")
        Assert.Contains("An error occurred when running a command in R", log)
        Assert.Contains("non-numeric argument to mathematical function", log)
    End Sub

    <Fact>
    Public Sub RLsListsTheSessionObjects()
        program.Submit("r(listed.one <- 1:4);")
        Dim log As String = program.Submit("r.ls();")
        Assert.Contains("ls: [1] ", log)
        Assert.Contains("""listed.one""", log)
    End Sub

    <Fact>
    Public Sub RSetPathTakesAnRBinFolderAndRefusesOneWithoutRscript()
        Dim empty As String = Path.Combine(program.WorkFolder, "no-r")
        Directory.CreateDirectory(empty)
        Assert.Contains("The specified path exists but does not contain an Rscript.exe file.", program.Submit("r.setpath(path=""" & empty & """);"))
        Dim rBin As String = Nothing
        program.OnUi(Sub() rBin = Initialization.G_RI.RExecutableDirectory.Replace("\", "/"))
        Assert.Matches("Changed to: R version \d+\.\d+\.\d+", program.Submit("r.setpath(path=""" & rBin & """);"))
    End Sub

    <Fact>
    Public Sub RGraphSettingsAreKeptForTheNextGraph()
        Try
            program.Submit("r.graphsettings(width=640, height=480, filetype=""jpg"", main=""Counts"");")
            program.OnUi(Sub()
                             Assert.Equal(640, Initialization.G_R_GRAPHICPIXELSX)
                             Assert.Equal(480, Initialization.G_R_GRAPHICPIXELSY)
                             Assert.Equal("jpg", Initialization.G_R_FILETYPE)
                             Assert.Equal("Counts", Initialization.G_R_NEXTMAIN)
                         End Sub)
        Finally
            program.OnUi(Sub()
                             Initialization.G_R_GRAPHICPIXELSX = 500 : Initialization.G_R_GRAPHICPIXELSY = 500
                             Initialization.G_R_FILETYPE = "png" : Initialization.G_R_NEXTMAIN = ""
                         End Sub)
        End Try
    End Sub

    <Fact>
    Public Sub CitationGivesRsOwnCitation()
        Dim log As String = program.Submit("citation();")
        Assert.Contains("R Core Team", log)
        Assert.Contains("R Foundation for Statistical Computing", log)
    End Sub

    <Fact>
    Public Sub RMatrixIsReadBackFromRsDump()
        program.Submit("r(m <- matrix(c(1.5, 2, 3, 4), nrow=2));")
        Dim result As Object = Nothing
        program.OnUi(Sub() Initialization.G_RI.GetSymbol("m", result))
        Dim m As Double(,) = DirectCast(result, Double(,))
        Assert.Equal({1.5, 2.0, 3.0, 4.0}, {m(0, 0), m(1, 0), m(0, 1), m(1, 1)})
    End Sub

    <Fact>
    Public Sub SampleEmpiricalDrawsFromTheFilesBins()
        Dim folder As String = Path.Combine(program.WorkFolder, "empirical")
        Directory.CreateDirectory(folder)
        File.WriteAllLines(Path.Combine(folder, "bins.csv"), {"min,max,prob", "0,10,3", "20,30,1"})
        program.Submit("setwd(in=""" & folder & """, out=""" & folder & """);")
        Dim log As String = program.Submit("sample.empirical(in=""bins.csv"", out=""s.csv"", sample=2000);")
        Assert.Contains("2000 samples generated", log)
        Dim values As Double() = File.ReadAllLines(Path.Combine(folder, "s.csv")).Skip(1).Select(Function(s) CDbl(s)).ToArray()
        Assert.Equal(2000, values.Length)
        Assert.All(values, Sub(v) Assert.True((v >= 0 AndAlso v < 10) OrElse (v >= 20 AndAlso v < 30)))
        Assert.InRange(values.Count(Function(v) v < 10) / 2000.0, 0.7, 0.8)
    End Sub

    <Fact>
    Public Sub NormalAndUniformDrawsComeFromR()
        Dim normal As Double() = Nothing, uniform As Double() = Nothing
        program.OnUi(Sub()
                         Initialization.G_ERROR = False
                         Dim g As New RNG()
                         g.SetDistributionNormal(10, 2)
                         normal = g.GetDblArray(20000)
                         g.SetDistributionUniform(5, 7)
                         uniform = g.GetDblArray(20000)
                     End Sub)
        Assert.InRange(normal.Average(), 9.93, 10.07)
        Assert.InRange(System.Math.Sqrt(normal.Select(Function(v) (v - 10) ^ 2).Average()), 1.95, 2.05)
        Assert.All(uniform, Sub(v) Assert.InRange(v, 5.0, 7.0))
        Assert.InRange(uniform.Average(), 5.98, 6.02)
    End Sub

    <Fact>
    Public Sub WrappedCauchyDrawsComeFromCircStats()
        Dim angles As Double() = Nothing
        program.OnUi(Sub()
                         Initialization.G_ERROR = False
                         Dim g As New RNG()
                         g.SetDistributionWrappedCauchy(1, 0.6)
                         angles = g.GetDblArray(20000)
                     End Sub)
        Assert.All(angles, Sub(a) Assert.InRange(a, 0.0, 2 * System.Math.PI))
        Dim c As Double = angles.Select(Function(a) System.Math.Cos(a)).Average()
        Dim s As Double = angles.Select(Function(a) System.Math.Sin(a)).Average()
        ' Mean direction = location, mean resultant length = rho.
        Assert.InRange(System.Math.Atan2(s, c), 0.97, 1.03)
        Assert.InRange(System.Math.Sqrt(c * c + s * s), 0.58, 0.62)
    End Sub

    <Fact>
    Public Sub BivariateNormalDrawsComeFromMass()
        Dim points As New List(Of Double())
        program.OnUi(Sub()
                         Initialization.G_ERROR = False
                         Dim g As New RNG()
                         g.Set2DDistributionNormal(0, 3)
                         For i As Integer = 1 To 20000
                             points.Add(g.GetNextBivariateValues())
                         Next
                     End Sub)
        Assert.InRange(points.Average(Function(p) p(0)), -0.1, 0.1)
        Assert.InRange(points.Average(Function(p) p(1)), -0.1, 0.1)
        Assert.InRange(System.Math.Sqrt(points.Average(Function(p) p(0) ^ 2)), 2.9, 3.1)
        Assert.InRange(System.Math.Sqrt(points.Average(Function(p) p(1) ^ 2)), 2.9, 3.1)
        Assert.InRange(points.Average(Function(p) p(0) * p(1)) / 9, -0.05, 0.05)
    End Sub

    ''' <summary>A new folder that is both working folders of the interpreter.</summary>
    Private Function WorkingFolder(name As String) As String
        Dim folder As String = Path.Combine(program.WorkFolder, name & "-" & Guid.NewGuid().ToString("N").Substring(0, 8))
        Directory.CreateDirectory(folder)
        program.Submit("setwd(all=""" & folder & """);")
        Return folder
    End Function

    <Fact>
    Public Sub IntegerRunsFromRsDumpAreReadInBothDirections()
        Dim folder As String = WorkingFolder("runs")
        program.Submit("r(m <- matrix(12:1, nrow=3));")
        Assert.Contains("Writing complete", program.SubmitLicensed("r.writedatatoraster(rmatrix=""m"", out=""m.img"", llx=0, lly=0, cellsize=1, pixeltype=""double"");"))
        program.SubmitLicensed("export.asciigrid(in=""m.img"", out=""m.asc"");")
        Assert.Equal({"12 11 10", "9 8 7", "6 5 4", "3 2 1"}, File.ReadAllLines(Path.Combine(folder, "m.asc")).Skip(6))
        program.Submit("down <- r.eval(6:1);")
        Assert.Contains("<td width=30%>down</td><td>c(6, 5, 4, 3, 2, 1)</td>", program.Submit("ls();"))
    End Sub

    <Fact>
    Public Sub AFailedReadLeavesNothingForTheNextRCommandToRun()
        Assert.ThrowsAny(Of Exception)(Sub() program.Submit("julian(date=r.eval(c(1.5, NA)));"))
        Dim log As String = program.Submit("r(2 + 3);")
        Assert.Contains("[1] 5", log)
        Assert.DoesNotContain("c(1.5, NA)", log)
    End Sub

    <Fact>
    Public Sub RTextValuesComeBackWithoutRsQuotes()
        program.Submit("r(d <- ""2010-03-02"");")
        Assert.Contains("is Julian day 61<", program.Submit("julian(date=r.eval(d));"))
        program.Submit("v <- r.eval(c(""one"", ""two""));")
        Assert.Contains("<td width=30%>v</td><td>c(""one"", ""two"")</td>", program.Submit("ls();"))
        ' A text holding a colon is text, not a run of integers.
        program.Submit("r(tm <- ""12:30"");")
        program.Submit("v <- r.eval(tm);")
        Assert.Contains("<td width=30%>v</td><td>""12:30""</td>", program.Submit("ls();"))
    End Sub

    <Fact>
    Public Sub RSampleDrawsAfreshAfterAnRStatementThatDrew()
        Dim folder As String = WorkingFolder("resample")
        WriteShapefile(Path.Combine(folder, "units.shp"), Enumerable.Range(0, 40).Select(Function(i) "POINT(" & i & " 0)").ToArray())
        program.Submit("r(u <- runif(1));")
        program.SubmitLicensed("r.sample(in=""units.shp"", n=10, field=""S1"");")
        program.SubmitLicensed("r.sample(in=""units.shp"", n=10, field=""S2"");")
        Dim rows = ReadAttributes(Path.Combine(folder, "units.shp"))
        Assert.NotEqual(rows.Select(Function(r) Convert.ToDouble(r("S1"))), rows.Select(Function(r) Convert.ToDouble(r("S2"))))
    End Sub

    <Fact>
    Public Sub RSampleKeepsTheOldFlagsOnABadWeightFieldAndWeightsByTheNamedField()
        Dim folder As String = WorkingFolder("weighted")
        WriteShapefile(Path.Combine(folder, "units.shp"), {"POINT(0 0)", "POINT(1 0)", "POINT(2 0)", "POINT(3 0)"}, New Dictionary(Of String, Object()) From {{"PICK", {1, 1, 0, 0}}, {"W", {0.0, 0.0, 1.0, 1.0}}})
        Assert.Contains("The specified weight field could not be found.", program.SubmitLicensed("r.sample(in=""units.shp"", n=2, field=""PICK"", weightfield=""NONE"", overwrite=TRUE);"))
        Assert.Equal({1.0, 1.0, 0.0, 0.0}, ReadAttributes(Path.Combine(folder, "units.shp")).Select(Function(r) Convert.ToDouble(r("PICK"))))
        ' PICK comes before W, so replacing it moves W: only the two features weighted 1 can be drawn.
        Assert.Contains("2 features sampled.", program.SubmitLicensed("r.sample(in=""units.shp"", n=2, field=""PICK"", weightfield=""W"", overwrite=TRUE);"))
        Assert.Equal({0.0, 0.0, 1.0, 1.0}, ReadAttributes(Path.Combine(folder, "units.shp")).Select(Function(r) Convert.ToDouble(r("PICK"))))
    End Sub

    <Fact>
    Public Sub RWriteDataToFieldMatchesTextIDs()
        Dim folder As String = WorkingFolder("textuid")
        WriteShapefile(Path.Combine(folder, "pts.shp"), {"POINT(0 0)", "POINT(1 1)"}, New Dictionary(Of String, Object()) From {{"CODE", {"b", "a"}}})
        program.Submit("r(ids <- c(""a"", ""b""));")
        program.Submit("r(vals <- c(1.5, 2.5));")
        Assert.Contains("Writing complete", program.SubmitLicensed("r.writedatatofield(out=""pts.shp"", uidfield=""CODE"", datafield=""VAL"", fieldtype=""DOUBLE"", ruid=""ids"", rvector=""vals"");"))
        Assert.Equal({2.5, 1.5}, ReadAttributes(Path.Combine(folder, "pts.shp")).Select(Function(r) Convert.ToDouble(r("VAL"))))
    End Sub

    <Fact>
    Public Sub GraphLineColourIsTheOneSet()
        WriteShapefile(Path.Combine(WorkingFolder("linecol"), "pts.shp"), {"POINT(0 0)", "POINT(1 1)", "POINT(2 4)"}, New Dictionary(Of String, Object()) From {{"X", {0.0, 1.0, 2.0}}, {"Y", {0.0, 1.0, 4.0}}})
        program.Submit("r.graphsettings(linecol=""red"");")
        Dim log As String
        Try
            log = program.SubmitLicensed("r.plotxy(in=""pts.shp"", xfield=""X"", yfield=""Y"");")
        Finally
            program.OnUi(Sub() Initialization.G_R_DEFAULTLINECOLOUR = "green4")
        End Try
        Dim folder As String = Nothing
        program.OnUi(Sub() folder = program.Form.OutputWriter.OutputFolder.Replace("\", "/"))
        Using image As New System.Drawing.Bitmap(Path.Combine(folder, Text.RegularExpressions.Regex.Match(log, "src=""([^""]+)""").Groups(1).Value))
            ' The points are drawn in the line colour (antialiased): some pixels are red, none would be with green4.
            Assert.Contains(Enumerable.Range(0, image.Width * image.Height).Select(Function(k) image.GetPixel(k Mod image.Width, k \ image.Width)), Function(c) c.R > 200 AndAlso c.G < 80 AndAlso c.B < 80)
        End Using
    End Sub
End Class
