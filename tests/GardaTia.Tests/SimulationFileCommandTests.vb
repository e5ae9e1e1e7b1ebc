Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading.Tasks

''' <summary>
''' The population and patch simulations, the file tools and download, typed as a user types them
''' into working folders the test makes (setwd in = out = the test's folder).
''' </summary>
<Collection("program")>
Public Class SimulationFileCommandTests
    Private ReadOnly program As ProgramFixture

    Public Sub New(fixture As ProgramFixture)
        program = fixture
    End Sub

    ''' <summary>A new folder, set as the input and output working folder.</summary>
    Private Function WorkIn(name As String) As String
        Dim folder As String = Path.Combine(program.WorkFolder, name)
        Directory.CreateDirectory(folder)
        program.Submit("setwd(in=""" & folder & """, out=""" & folder & """);")
        Return folder
    End Function

    ''' <summary>The lines of a CSV output after its header, split into values.</summary>
    Private Shared Function Rows(file As String) As String()()
        Return IO.File.ReadAllLines(file).Skip(1).Select(Function(l) l.Split(","c)).ToArray()
    End Function

    ''' <summary>Four patch points 10 apart, with ID, SIZE and OCC (first two occupied).</summary>
    Private Shared Sub WritePatches(shp As String)
        ShapefileData.WriteShapefile(shp, {"POINT (0 0)", "POINT (10 0)", "POINT (0 10)", "POINT (10 10)"},
            New Dictionary(Of String, Object()) From {
                {"ID", New Object() {1, 2, 3, 4}},
                {"SIZE", New Object() {1, 2, 1, 2}},
                {"N0", New Object() {20, 10, 15, 5}},
                {"OCC", New Object() {1, 1, 0, 0}}})
    End Sub

    <Fact>
    Public Sub PopDyWritesEveryIterationsSizesAndExtinctionTimes()
        Dim folder As String = WorkIn("popdy")
        Dim log As String = program.Submit("simulation.popdy(out=""pd"", birth=0.5, death=0.4, k=30, n0=20, duration=5, interval=1, iterations=3);")
        Assert.Contains("Logistic growth model. Parameters: b=0.5, d=0.4, K=30", log)
        Dim lines As String() = File.ReadAllLines(Path.Combine(folder, "pd", "popdata.csv"))
        Assert.Equal("TIMESTEP,ITER1,ITER2,ITER3", lines(0))
        Assert.Equal("0,20,20,20", lines(1))
        Dim data = Rows(Path.Combine(folder, "pd", "popdata.csv"))
        Assert.Equal({"0", "1", "2", "3", "4", "5"}, data.Select(Function(r) r(0)).ToArray())
        Assert.All(data, Sub(r) Assert.All(r.Skip(1), Sub(v) Assert.InRange(CInt(v), 0, 200)))
        Assert.Equal(3, Rows(Path.Combine(folder, "pd", "extinctiontimes.csv")).Length)
        ' One individual that can only die: each iteration reads 1 until its extinction time, 0 after.
        program.Submit("simulation.popdy(out=""pd1"", birth=0, death=0.1, n0=1, duration=20, interval=1, iterations=20);")
        Dim ends As Double() = Rows(Path.Combine(folder, "pd1", "extinctiontimes.csv")).Select(Function(r) CDbl(r(1))).ToArray()
        Assert.All(Rows(Path.Combine(folder, "pd1", "popdata.csv")), Sub(r) Assert.Equal(ends.Select(Function(e) If(e = 0 OrElse CDbl(r(0)) < e, "1", "0")).ToArray(), r.Skip(1).ToArray()))
    End Sub

    <Fact>
    Public Sub SimulationWithoutAnOutputFolderIsRefused()
        Dim folder As String = WorkIn("noout")
        Dim log As String = program.Submit("simulate.popdy(birth=0.5, death=0.4, n0=20, duration=5, interval=1);")
        Assert.Contains("The output folder has not been specified.", log)
        Assert.Empty(Directory.GetFileSystemEntries(folder))
    End Sub

    <Fact>
    Public Sub MetaPopDyWritesEachPopulationsSizesOverTime()
        Dim folder As String = WorkIn("metapopdy")
        WritePatches(Path.Combine(folder, "pops.shp"))
        program.SubmitLicensed("simulation.metapopdy(in=""pops.shp"", uidfield=""ID"", n0field=""N0"", birth=0.5, death=0.4, emigration=0.1, alpha=0.01, k=30, duration=4, interval=1, iterations=2, out=""mp"");")
        Dim lines As String() = File.ReadAllLines(Path.Combine(folder, "mp", "popdata.csv"))
        Assert.Equal("TIMESTEP,POPUID,ITER1,ITER2", lines(0))
        Dim data = Rows(Path.Combine(folder, "mp", "popdata.csv"))
        Assert.Equal(4 * 5, data.Length)
        Assert.Equal({"0,1,20,20", "0,2,10,10", "0,3,15,15", "0,4,5,5"}, data.Where(Function(r) r(0) = "0").Select(Function(r) String.Join(",", r)).ToArray())
        Assert.Equal(3, File.ReadAllLines(Path.Combine(folder, "mp", "extinctiontimes.csv")).Length)
    End Sub

    <Fact>
    Public Sub LevinsSpatialWritesTheOccupancyOfEveryPatch()
        Dim folder As String = WorkIn("levins")
        WritePatches(Path.Combine(folder, "patches.shp"))
        program.SubmitLicensed("simulation.levinsspatial(in=""patches.shp"", uidfield=""ID"", size=10, zetaem=1, zetaim=1, zetaex=1, kappa=0.1, erate=0.5, crate=0.1, initocc=2, duration=4, interval=1, iterations=2, out=""lv"");")
        Dim lines As String() = File.ReadAllLines(Path.Combine(folder, "lv", "popdata.csv"))
        Assert.Equal("ITER,TIMESTEP,P1,P2,P3,P4", lines(0))
        Dim data = Rows(Path.Combine(folder, "lv", "popdata.csv"))
        Assert.Equal(2 * 5, data.Length)
        Assert.All(data, Sub(r) Assert.All(r.Skip(2), Sub(v) Assert.Contains(v, {"0", "1"})))
        ' Each iteration starts with initocc patches occupied.
        Assert.All(data.Where(Function(r) r(1) = "0"), Sub(r) Assert.Equal(2, r.Skip(2).Count(Function(v) v = "1")))
        Assert.Equal(3, File.ReadAllLines(Path.Combine(folder, "lv", "meanoccupancy.csv")).Length)
        ' Without extinction the burn-in fills every patch, and with no event left every row keeps them.
        program.SubmitLicensed("simulation.levinsspatial(in=""patches.shp"", uidfield=""ID"", size=10, zetaem=1, zetaim=1, zetaex=1, kappa=0.1, erate=0, crate=1, initocc=2, burnin=50, duration=4, interval=1, iterations=2, out=""full"");")
        Assert.All(Rows(Path.Combine(folder, "full", "popdata.csv")), Sub(r) Assert.Equal({"1", "1", "1", "1"}, r.Skip(2).ToArray()))
        ' TIMESTEP is the time of each row, also for an interval below 1.
        program.SubmitLicensed("simulation.levinsspatial(in=""patches.shp"", uidfield=""ID"", size=10, zetaem=1, zetaim=1, zetaex=1, kappa=0.1, erate=0.5, crate=0.1, initocc=2, duration=2, interval=0.5, iterations=2, out=""half"");")
        Assert.Equal({"0", "0.5", "1", "1.5", "2"}, Rows(Path.Combine(folder, "half", "popdata.csv")).Take(5).Select(Function(r) r(1)).ToArray())
    End Sub

    <Fact>
    Public Sub SpomLogsTheOccupancyAfterEveryEvent()
        Dim folder As String = WorkIn("spom")
        WritePatches(Path.Combine(folder, "patches.shp"))
        Dim log As String = program.Submit("spom(in=""patches.shp"", uidfield=""ID"", sizefield=""SIZE"", occfield=""OCC"", out=""sp"", duration=3, alpha=20);")
        Assert.Contains("events simulated", log)
        Dim lines As String() = File.ReadAllLines(Path.Combine(folder, "sp", "occupancy.csv"))
        Assert.Equal("TIME,P1,P2,P3,P4,GLOBAL", lines(0))
        Dim data = Rows(Path.Combine(folder, "sp", "occupancy.csv"))
        Dim times As Double() = data.Select(Function(r) CDbl(r(0))).ToArray()
        Assert.Equal(times.OrderBy(Function(t) t).ToArray(), times)
        Assert.True(times.Last() > 3)
        Assert.All(data, Sub(r) Assert.Equal(If(r.Skip(1).Take(4).Contains("1"), "1", "0"), r(5)))
        ' Events pick patches at random: more than one patch changes state over the run.
        Assert.True(Enumerable.Range(1, 4).Count(Function(c) data.Select(Function(r) r(c)).Distinct().Count() > 1) > 1)
        Assert.Equal(data.Length, File.ReadAllLines(Path.Combine(folder, "sp", "debug.csv")).Length)
    End Sub

    <Fact>
    Public Sub SpomRunsEachIterationFromTimeZeroWithTheSourcePatchSizes()
        Dim folder As String = WorkIn("spom3")
        WritePatches(Path.Combine(folder, "patches.shp"))
        program.Submit("spom(in=""patches.shp"", uidfield=""ID"", sizefield=""SIZE"", occfield=""OCC"", out=""sp"", duration=3, alpha=20, iterations=3);")
        ' Each run starts again at time 0, so the event times fall back twice.
        Dim times As Double() = Rows(Path.Combine(folder, "sp", "occupancy.csv")).Select(Function(r) CDbl(r(0))).ToArray()
        Assert.Equal(2, Enumerable.Range(1, times.Length - 1).Count(Function(k) times(k) < times(k - 1)))
        ' At time 0 patches 1 and 2 (sizes 1 and 2) are occupied: an empty patch of size s at
        ' distances d1, d2 from them is colonised at s * (1 exp(-d1 / 20) + 2 exp(-d2 / 20)).
        Dim first As String() = File.ReadAllLines(Path.Combine(folder, "sp", "debug.csv"))(0).Split(","c)
        Dim diagonal As Double = System.Math.Exp(-System.Math.Sqrt(200) / 20)
        Assert.Equal(System.Math.Exp(-0.5) + 2 * diagonal, CDbl(first(7)), 9)
        Assert.Equal(2 * (diagonal + 2 * System.Math.Exp(-0.5)), CDbl(first(9)), 9)
        ' Every run starts from the OCC occupancy, so its first rates are those of the first run.
        Dim starts = File.ReadAllLines(Path.Combine(folder, "sp", "debug.csv")).Select(Function(l) l.Split(","c)).Where(Function(r) r(0) = "0").ToArray()
        Assert.Equal(3, starts.Length)
        Assert.All(starts, Sub(r) Assert.Equal(first, r))
    End Sub

    ''' <summary>A header line and ten data lines "i,vi".</summary>
    Private Function WriteLines(folder As String) As String()
        Dim lines As String() = {"id,value"}.Concat(Enumerable.Range(1, 10).Select(Function(i) i & ",v" & i)).ToArray()
        File.WriteAllLines(Path.Combine(folder, "lines.txt"), lines)
        Return lines
    End Function

    <Fact>
    Public Sub CountLinesCountsAllLinesOrThoseMatching()
        WriteLines(WorkIn("countlines"))
        Assert.Contains("Number of lines: 11", program.Submit("file.countlines(in=""lines.txt"");"))
        Assert.Contains("Number of lines: 2", program.Submit("file.countlines(in=""lines.txt"", match=""v1"");"))
    End Sub

    <Fact>
    Public Sub ReadLinesWritesTheRangeToTheLog()
        WriteLines(WorkIn("readlines"))
        Dim log As String = program.Submit("file.readlines(in=""lines.txt"", startline=3, endline=5);")
        Assert.Contains("2,v2<br>3,v3<br>4,v4<br>", log)
        Assert.DoesNotContain("5,v5", log)
        ' A file that another program holds open for reading is read as well.
        Using reader As New FileStream(Path.Combine(program.WorkFolder, "readlines", "lines.txt"), FileMode.Open, FileAccess.Read, FileShare.Read)
            Assert.Contains("2,v2<br>3,v3<br>4,v4<br>", program.Submit("file.readlines(in=""lines.txt"", startline=3, endline=5);"))
        End Using
    End Sub

    <Fact>
    Public Sub ReadLinesReadsTheLastLineAsTheStartLine()
        WriteLines(WorkIn("readlast"))
        Dim log As String = program.Submit("file.readlines(in=""lines.txt"", startline=11);")
        Assert.Contains("10,v10<br>", log)
        Assert.DoesNotContain("10,v10<br><br>", log)
        Assert.DoesNotContain("End of file", log)
    End Sub

    <Fact>
    Public Sub ExtractLinesCopiesTheRangeToANewFile()
        Dim folder As String = WorkIn("extractlines")
        Dim lines As String() = WriteLines(folder)
        program.Submit("file.extractlines(in=""lines.txt"", out=""ex.txt"", startline=2, endline=4);")
        Assert.Equal(lines.Skip(1).Take(3).ToArray(), File.ReadAllLines(Path.Combine(folder, "ex.txt")))
    End Sub

    <Fact>
    Public Sub SplitWritesEqualPartsEachWithTheHeader()
        Dim folder As String = WorkIn("split")
        Dim lines As String() = WriteLines(folder)
        program.Submit("file.split(in=""lines.txt"", out=""parts"", n=2, header=1, prefix=""p"");")
        Dim p1 As String() = File.ReadAllLines(Path.Combine(folder, "parts", "p1.txt"))
        Dim p2 As String() = File.ReadAllLines(Path.Combine(folder, "parts", "p2.txt"))
        Assert.Equal(lines.Take(1).Concat(lines.Skip(1).Take(5)).ToArray(), p1)
        Assert.Equal(lines.Take(1).Concat(lines.Skip(6)).ToArray(), p2)
    End Sub

    <Fact>
    Public Sub SplitWithMatchStartsEachPartAtItsMatchingLine()
        Dim folder As String = WorkIn("splitmatch")
        File.WriteAllLines(Path.Combine(folder, "recs.txt"), {"head", "# a", "a1", "a2", "a3", "# b", "b1", "b2", "b3", "b4", "b5"})
        Assert.Contains("2 files written", program.Submit("file.split(in=""recs.txt"", out=""parts"", n=3, header=1, prefix=""p"", match=""#"");"))
        ' Part 1 runs past its 3 lines up to "# b"; part 2 then reaches the end of the file.
        Assert.Equal({"head", "# a", "a1", "a2", "a3"}, File.ReadAllLines(Path.Combine(folder, "parts", "p1.txt")))
        Assert.Equal({"head", "# b", "b1", "b2", "b3", "b4", "b5"}, File.ReadAllLines(Path.Combine(folder, "parts", "p2.txt")))
        Assert.False(File.Exists(Path.Combine(folder, "parts", "p3.txt")))
    End Sub

    <Fact>
    Public Sub SplitWritesOnlyThePartsTheLinesFill()
        Dim folder As String = WorkIn("splitround")
        Dim lines As String() = Enumerable.Range(1, 9).Select(Function(i) "l" & i).ToArray()
        File.WriteAllLines(Path.Combine(folder, "nine.txt"), lines)
        ' Parts of 9 / 6 lines, rounded to 2: five parts hold the nine lines and nothing more.
        Assert.Contains("5 files written", program.Submit("file.split(in=""nine.txt"", out=""parts"", n=6, prefix=""p"");"))
        Dim parts As String() = Directory.GetFiles(Path.Combine(folder, "parts")).OrderBy(Function(f) f).ToArray()
        Assert.Equal(5, parts.Length)
        Assert.Equal(lines, parts.SelectMany(Function(f) File.ReadAllLines(f)))
    End Sub

    <Fact>
    Public Sub AppendKeepsOnlyTheFirstHeader()
        Dim folder As String = WorkIn("append")
        Dim lines As String() = WriteLines(folder)
        File.WriteAllLines(Path.Combine(folder, "more.txt"), {"id,value", "11,v11"})
        Assert.Contains("2 files written", program.Submit("file.append(in=c(""lines.txt"", ""more.txt""), out=""all.txt"", header=TRUE);"))
        Dim all As String() = File.ReadAllLines(Path.Combine(folder, "all.txt")).Where(Function(l) l.Trim() <> "").ToArray()
        Assert.Equal(lines.Concat({"11,v11"}).ToArray(), all)
    End Sub

    <Fact>
    Public Sub DownloadFetchesTheFileIntoTheOutputFolder()
        Dim folder As String = WorkIn("download")
        Dim body As Byte() = Encoding.ASCII.GetBytes("a,b" & vbLf & "1,2" & vbLf)
        ' A one-request HTTP server on a free loopback port; it stops after 30 s if nobody calls.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, IPEndPoint).Port
        Dim server As Task = Task.Run(Sub()
                                          Dim accept = listener.AcceptTcpClientAsync()
                                          If Not accept.Wait(TimeSpan.FromSeconds(30)) Then listener.Stop() : Return
                                          Using client As TcpClient = accept.Result, stream As NetworkStream = client.GetStream()
                                              Dim reader As New StreamReader(stream, Encoding.ASCII)
                                              Do While reader.ReadLine() <> ""
                                              Loop
                                              Dim head As Byte() = Encoding.ASCII.GetBytes("HTTP/1.1 200 OK" & vbCrLf & "Content-Type: text/plain" & vbCrLf & "Content-Length: " & body.Length & vbCrLf & "Connection: close" & vbCrLf & vbCrLf)
                                              stream.Write(head, 0, head.Length)
                                              stream.Write(body, 0, body.Length)
                                          End Using
                                          listener.Stop()
                                      End Sub)
        Dim log As String = program.Submit("download(url=""http://127.0.0.1:" & port & "/data.csv"", out=""dl"");")
        server.Wait(TimeSpan.FromSeconds(35))
        Assert.Contains("File downloaded", log)
        Assert.Equal(body, File.ReadAllBytes(Path.Combine(folder, "dl", "data.csv")))
    End Sub
End Class
