Imports GardaTia.RENVILIA

''' <summary>
''' The epidemic simulation commands, typed as a user types them, with few runs and small
''' populations. Runs are random, so the tests check what must hold for any run: the files the
''' controllers name, one row per run or time step, and counts within the population.
''' </summary>
<Collection("program")>
Public Class EpiCommandTests
    Private ReadOnly program As ProgramFixture
    Private ReadOnly work As String

    ' No births, 30 susceptibles and 2 infectious: no class can ever hold more than 32 hosts.
    Private Const SEI As String = "ns=30, ni=2, birth=0, death=0.01, exposure=0.5, infectious=0.3, beta=0.02"

    Public Sub New(fixture As ProgramFixture)
        program = fixture
        work = Path.Combine(fixture.WorkFolder, "epi-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(work)
    End Sub

    ''' <summary>Types the command and checks that it reported no error.</summary>
    Private Function Run(command As String) As String
        Dim log As String = program.Submit(command)
        Assert.DoesNotContain("Error", log)
        Return log
    End Function

    Private Function Out(name As String) As String
        Return Path.Combine(work, name)
    End Function

    ''' <summary>The data rows of a CSV file (header left out), as fields.</summary>
    Private Shared Function Rows(file As String) As String()()
        Return IO.File.ReadAllLines(file).Skip(1).Select(Function(l) l.Split(","c).Select(Function(f) f.Trim()).ToArray()).ToArray()
    End Function

    Private Shared Function Header(file As String) As String
        Return IO.File.ReadAllLines(file)(0)
    End Function

    Private Shared Function Num(field As String) As Double
        Return Double.Parse(field, Globalization.CultureInfo.InvariantCulture)
    End Function

    ''' <summary>
    ''' The SMC commands draw their perturbations from R (a failure shows in the log), and some fit
    ''' the outbreak sizes in R, where an unread result ends on a message box: those fail at once
    ''' when R does not answer.
    ''' </summary>
    Private Sub AssertRAnswers()
        Assert.DoesNotContain("Error", program.Submit("r(rtest <- c(0.5, 0.25));"))
        Dim answer As Object = Nothing
        program.OnUi(Sub() Initialization.G_RI.GetSymbol("rtest", answer, False))
        Assert.Equal(New Double() {0.5, 0.25}, TryCast(answer, Double()))
    End Sub

    <Fact>
    Public Sub Valvatec1StreamsEachRunToTheRawFolderAndSummarisesTheRuns()
        Run("epi.stochsimvalvatec1(out=""" & Out("v1") & """, iterations=4, duration=10, timestep=1, " & SEI & ");")
        Dim raw = Rows(Out("v1_raw") & "/rawsuscb.csv")
        Assert.Equal(4, raw.Length)
        Assert.All(raw, Sub(r) Assert.Equal(11, r.Length))
        Assert.All(raw.SelectMany(Function(r) r), Sub(s) Assert.InRange(CInt(s), 0, 30))
        Dim susc = Rows(Out("v1") & "/susc.csv")
        Assert.Equal(11, susc.Length)
        Assert.All(susc, Sub(r) Assert.InRange(Num(r(1)), 0, 30))
        Assert.Equal(4, Rows(Out("v1") & "/iterstats.csv").Length)
        ' No infection and rare deaths: the steps after the last event still hold the hosts.
        Run("epi.stochsimvalvatec1(out=""" & Out("v1d") & """, iterations=4, duration=10, timestep=1, ns=30, ni=0, birth=0, death=0.001, exposure=0.5, infectious=0.3, beta=0.02);")
        Assert.All(Rows(Out("v1d_raw") & "/rawsuscb.csv").SelectMany(Function(r) r), Sub(s) Assert.InRange(CInt(s), 1, 30))
    End Sub

    <Fact>
    Public Sub Valvatec3InMemoryWritesTheRawTablesInTheOutputFolder()
        Run("epi.stochsimvalvatec3(out=""" & Out("v3") & """, iterations=3, duration=10, timestep=1, propcarrier=0.2, inmemory=TRUE, " & SEI & ");")
        Assert.Equal("TIME,S1,S2,S3", Header(Out("v3") & "/rawsusc.csv"))
        Assert.Equal(11, Rows(Out("v3") & "/rawsusc.csv").Length)
        Assert.False(Directory.Exists(Out("v3_raw")))
        Assert.Equal(3, Rows(Out("v3") & "/ninfectious.csv").Length)
        ' Without initcarrier the 2 starting infectious hosts are normal; propcarrier 1 makes only
        ' the later ones carriers.
        Run("epi.stochsimvalvatec3(out=""" & Out("v3c") & """, iterations=3, duration=10, timestep=1, propcarrier=1, inmemory=TRUE, " & SEI & ");")
        Assert.All(Rows(Out("v3c") & "/ninfectious.csv"), Sub(r) Assert.Equal("2", r(1)))
        ' A duration shorter than one step keeps only time point 0.
        Run("epi.stochsimvalvatec3(out=""" & Out("v3s") & """, iterations=3, duration=0.5, timestep=1, propcarrier=0.2, inmemory=TRUE, " & SEI & ");")
        Assert.Equal("0", Rows(Out("v3s") & "/susc.csv").Single()(0))
    End Sub

    <Theory>
    <InlineData("epi.stochsimvalvatec2", "exposslow=0.1, propslow=0.3", "nincubators.csv")>
    <InlineData("epi.stochsimvalvatec4", "propimmune=0.2", "ninfectious.csv")>
    Public Sub StreamedValvatecModelsWriteTheirCountsPerRun(command As String, args As String, countsFile As String)
        Run(command & "(out=""" & Out("v") & """, iterations=3, duration=10, timestep=1, " & args & ", " & SEI & ");")
        Assert.Equal(3, Rows(Out("v_raw") & "/rawsuscb.csv").Length)
        Assert.Equal(11, Rows(Out("v") & "/susc.csv").Length)
        Dim counts = Rows(Out("v") & "/" & countsFile)
        Assert.Equal(3, counts.Length)
        Assert.All(counts, Sub(r) Assert.InRange(CInt(r(1)) + CInt(r(2)), 0, 32))
    End Sub

    <Theory>
    <InlineData("epi.stochsimvalvatec1", "ne=0")>
    <InlineData("epi.stochsimvalvatec2", "exposslow=0.1, propslow=0.3")>
    <InlineData("epi.stochsimvalvatec4", "propimmune=0.2")>
    <InlineData("epi.stochsimseir", "nr=0")>
    Public Sub StreamedModelsCloseTheirRawFilesWhenARunFailsOrIsCancelled(model As String, args As String)
        Dim command = model & "(out=""" & Out("v4") & """, iterations=3, duration=10, timestep=1, " & args & ", " & SEI & ");"
        ' The debug file's folder does not exist, so the first run fails with the raw files open.
        Assert.ThrowsAny(Of Exception)(Sub() program.Submit(command.Replace("timestep=1,", "timestep=1, debug=""" & Out("none") & "/debug.txt"",")))
        ' Stop (the cancel flag) ends the run after the first simulation: its rows are kept.
        program.OnUi(Sub() Initialization.G_CANCEL_ALL_PROCESSING = True)
        Try
            Run(command)
        Finally
            program.OnUi(Sub() Initialization.G_CANCEL_ALL_PROCESSING = False)
        End Try
        Assert.Equal(1, Rows(Out("v4_raw") & "/rawsuscb.csv").Length)
        Run(command)
        Assert.Equal(3, Rows(Out("v4_raw") & "/rawpersb.csv").Length)
    End Sub

    <Theory>
    <InlineData("epi.stochsimvalvatec1_2", "nv=0")>
    <InlineData("epi.stochsimvalvatec2_2", "exposslow=0.1, propslow=0.3")>
    <InlineData("epi.stochsimvalvatec3_2", "propcarrier=0.2, rq=0.5")>
    <InlineData("epi.stochsimvalvatec3_2", "propcarrier=1, initcarrier=TRUE, rq=0")>
    <InlineData("epi.stochsimvalvatec4_2", "propimmune=0.2")>
    <InlineData("epi.stochsimseir2", "nr=0")>
    <InlineData("epi.stochsimseiivhi", "infectioushi=0.2, phi=0.1, rho=0.5, himodel=1")>
    Public Sub RunsUntilFadeOutWriteOneRowPerRun(command As String, args As String)
        Run(command & "(out=""" & Out("f") & """, iterations=5, " & args & ", " & SEI & ");")
        Dim runs = Rows(Out("f") & "/iterstats.csv")
        Assert.Equal(5, runs.Length)
        ' ITER, FADEOUT, EXTINCT, TRANSMISSIONS: at most every susceptible is infected.
        Assert.All(runs, Sub(r) Assert.InRange(CInt(r(3)), 0, 30))
        ' BIRTHCNT and DEATHCNT: seir2 counts them (no births here, at most every host dies).
        If command = "epi.stochsimseir2" Then Assert.All(runs, Sub(r) Assert.Equal("0", r(7)))
        If command = "epi.stochsimseir2" Then Assert.All(runs, Sub(r) Assert.InRange(CInt(r(8)), 0, 32))
        Assert.Equal(1, Rows(Out("f") & "/fadeout.csv").Length)
        ' Every starting infectious host is a carrier, and with rq 0 carriers do not transmit.
        If args.Contains("initcarrier") Then Assert.All(runs, Sub(r) Assert.Equal("0", r(3)))
        If Not args.Contains("initcarrier") Then
            ' No susceptibles: the 2 infectious are the peak, and their fade-out is the extinction
            ' unless they recover.
            Run(command & "(out=""" & Out("x") & """, iterations=3, " & args & ", " & SEI & ", ns=0);")
            Assert.All(Rows(Out("x") & "/iterstats.csv"), Sub(r) Assert.Equal({If(command = "epi.stochsimseir2", "-1", r(1)), "2"}, {r(2), r(5)}))
        End If
    End Sub

    <Fact>
    Public Sub Seir2ClosesItsDebugFileAfterEachRun()
        Run("epi.stochsimseir2(out=""" & Out("d") & """, iterations=2, debug=""" & Out("debug.txt") & """, nr=0, " & SEI & ");")
        Dim debug = IO.File.ReadAllLines(Out("debug.txt"))
        Assert.Equal("PARAMETERS AND INITIAL CONDITIONS", debug(0))
        Assert.Contains("Start S: 30", debug)
    End Sub

    <Fact>
    Public Sub SeirWritesNumberedRunRowsToTheRawFolder()
        Run("epi.stochsimseir(out=""" & Out("seir") & """, iterations=3, duration=10, timestep=1, nr=0, " & SEI & ");")
        Dim raw = Rows(Out("seir_raw") & "/rawsuscb.csv")
        Assert.Equal(New String() {"1", "2", "3"}, raw.Select(Function(r) r(0)).ToArray())
        Assert.All(raw.SelectMany(Function(r) r.Skip(1)), Sub(s) Assert.InRange(CInt(s), 0, 30))
        Assert.Equal(3, Rows(Out("seir_raw") & "/rawnb.csv").Length)
        ' N counts S, E and I: 5 recovered at the start do not add to the 32 others.
        Run("epi.stochsimseir(out=""" & Out("seirr") & """, iterations=3, duration=10, timestep=1, nr=5, " & SEI & ");")
        Assert.All(Rows(Out("seirr_raw") & "/rawnb.csv").SelectMany(Function(r) r.Skip(1)), Sub(n) Assert.InRange(CInt(n), 0, 32))
        ' With nothing left to happen, every step keeps the starting 30 susceptibles.
        Run("epi.stochsimseir(out=""" & Out("seirz") & """, iterations=2, duration=10, timestep=1, nr=0, " & SEI & ", ni=0, death=0);")
        Assert.All(Rows(Out("seirz_raw") & "/rawsuscb.csv").SelectMany(Function(r) r.Skip(1)), Sub(s) Assert.Equal("30", s))
    End Sub

    <Fact>
    Public Sub SirWritesRecoveredRowsAndSummarisesSusceptibles()
        Run("epi.stochsimsir(out=""" & Out("sir") & """, iterations=3, duration=10, timestep=1, ns=30, ni=2, birth=0, death=0.01, infectious=0.3, beta=0.02);")
        Assert.Equal(3, Rows(Out("sir_raw") & "/rawrecb.csv").Length)
        Dim susc = Rows(Out("sir") & "/susc.csv")
        Assert.Equal(11, susc.Length)
        Assert.All(susc, Sub(r) Assert.InRange(Num(r(4)), 0, 30))
        ' No births or deaths: N counts the 5 recovered too, from the start and after the fade-out.
        Run("epi.stochsimsir(out=""" & Out("sirr") & """, iterations=10, duration=10, timestep=1, ns=30, ni=2, nr=5, birth=0, death=0, infectious=0.3, beta=0.001);")
        Assert.All(Rows(Out("sirr_raw") & "/rawnb.csv").SelectMany(Function(r) r), Sub(n) Assert.Equal("37", n))
    End Sub

    <Theory>
    <InlineData("epi.stochsimvalvatec1", "")>
    <InlineData("epi.stochsimvalvatec2", "exposslow=0.1, propslow=0.3, ")>
    <InlineData("epi.stochsimvalvatec3", "propcarrier=0.2, ")>
    <InlineData("epi.stochsimvalvatec4", "propimmune=0.2, ")>
    <InlineData("epi.stochsimsir", "")>
    Public Sub StreamedRawFilesHaveOneHeaderNamePerValue(command As String, args As String)
        Run(command & "(out=""" & Out("w") & """, iterations=2, duration=10, timestep=1, " & args & SEI & ");")
        Assert.Equal("T0,T1,T2,T3,T4,T5,T6,T7,T8,T9,T10", Header(Out("w_raw") & "/rawsuscb.csv"))
        Assert.All(Rows(Out("w_raw") & "/rawsuscb.csv"), Sub(r) Assert.Equal(11, r.Length))
        ' With nothing left to happen, every step keeps the starting 30 susceptibles.
        Run(command & "(out=""" & Out("z") & """, iterations=2, duration=10, timestep=1, " & args & SEI & ", ni=0, death=0);")
        Assert.All(Rows(Out("z_raw") & "/rawsuscb.csv").SelectMany(Function(r) r), Sub(s) Assert.Equal("30", s))
    End Sub

    <Fact>
    Public Sub SeiivhiR0GridWritesTheGridAsAnRScript()
        Run("epi.stochsimseiivhi_r0grid(out=""" & Out("g") & """, iterations=2, infectioushi=0.2, phi=0.1, himodel=1, minbeta=0.5, maxbeta=1.5, betainterval=0.5, minkappa=0.25, maxkappa=0.75, kappainterval=0.25, r0limit=100, ns=30, ni=1, birth=0, death=0.01, exposure=0.5, infectious=0.3);")
        Dim script = IO.File.ReadAllLines(Out("g") & "/r0matrix.r")
        Assert.Equal("kappa <- c(0.25, 0.5, 0.75)", script(0))
        Assert.Equal("beta <- c(0.5, 1, 1.5)", script(1))
        Assert.Equal("r0 <- matrix(r0v, nrow = 3, ncol = 3, byrow = F)", script(3))
    End Sub

    <Fact>
    Public Sub SpSeirvLinksThePopulationsOfTheFileOnATorus()
        Dim pop As String = Out("pop.csv")
        IO.File.WriteAllLines(pop, {"ID,X,Y,S,E,I,R,V", "1,10,10,30,0,2,0,0", "2,60,20,30,0,0,0,0", "3,30,90,30,0,0,0,0"})
        Run("epi.stochsimspseirv(out=""" & Out("sp") & """, iterations=3, inpop=""" & pop & """, npop=3, xmin=0, xmax=100, ymin=0, ymax=100, birth=0.005, death=0.02, exposure=0.5, infectious=0.3, beta=0.5, eps=1, nt=30, kappa=0.01, rho=0.5, interval=1);")
        ' (10,10) to (60,20) is 50 by 10; (10,10) to (30,90) wraps round to 20 by 20. The model
        ' keeps distances in thousands of map units.
        Dim dist = IO.File.ReadAllLines(Out("sp") & "/torrdistmat.csv")(0).Split(","c)
        Assert.Equal(System.Math.Sqrt(2600) / 1000, Num(dist(1).Trim()), 9)
        Assert.Equal(System.Math.Sqrt(800) / 1000, Num(dist(2).Trim()), 9)
        Dim summary = Rows(Out("sp") & "/mpsummary.csv")
        Assert.Equal(3, summary.Length)
        ' OBPOPCNT: the seeded population and at most the two others have an outbreak.
        Assert.All(summary, Sub(r) Assert.InRange(CInt(r(7)), 1, 3))
    End Sub

    <Fact>
    Public Sub SpSeirvRecordsWhenThePopulationDiesOut()
        Dim pop As String = Out("pop0.csv")
        ' Only 3 infectious hosts and no births: the run ends when the last of them dies.
        IO.File.WriteAllLines(pop, {"ID,X,Y,S,E,I,R,V", "1,10,10,0,0,2,0,0", "2,60,20,0,0,1,0,0"})
        Run("epi.stochsimspseirv(out=""" & Out("sp0") & """, iterations=1, inpop=""" & pop & """, npop=2, xmin=0, xmax=100, ymin=0, ymax=100, birth=0, death=0.02, exposure=0.5, infectious=0.3, beta=0.5, eps=1, nt=30, kappa=0.01, rho=0.5, interval=1);")
        Dim times = Rows(Out("sp0") & "/summary.csv").ToDictionary(Function(r) r(0), Function(r) Num(r(1)))
        Assert.True(times("TimeToFirstFadeout") > 0)
        Assert.Equal(times("TimeToFirstFadeout"), times("TimeToExtinction"))
    End Sub

    <Fact>
    Public Sub SpSeirThesis1RunsTheGroupsOfTheGivenSizes()
        Run("epi.stochsimspseirthesis1(out=""" & Out("th") & """, iterations=3, groupsizes=c(10,10,10,10,10,10), birth=0, death=0.01, exposure=0.5, infectious=0.3, beta=0.5, eps=1, nt=10, kappa=0.01, mu=0.5, rho=0.5, interval=1);")
        Dim summary = Rows(Out("th") & "/gssummary.csv")
        Assert.Equal(3, summary.Length)
        ' GSTRANS: one host starts infectious, so at most 59 are infected.
        Assert.All(summary, Sub(r) Assert.InRange(CInt(r(3)), 0, 59))
        Assert.Equal(6, IO.File.ReadAllLines(Out("th") & "/Smatrix.csv").Length)
    End Sub

    <Fact>
    Public Sub SpSeirThesis1RecordsWhenThePopulationDiesOut()
        ' The seeded infectious host is the only one: the run ends when it dies.
        Run("epi.stochsimspseirthesis1(out=""" & Out("th0") & """, iterations=1, groupsizes=c(0,0,0,1,0,0), birth=0, death=0.5, exposure=0.5, infectious=0.3, beta=0.5, eps=1, nt=10, kappa=0, mu=0.5, rho=0.5, interval=1);")
        Dim times = Rows(Out("th0") & "/summary.csv").ToDictionary(Function(r) r(0), Function(r) Num(r(1)))
        Assert.True(times("TimeToFirstFadeout") > 0)
        Assert.Equal(times("TimeToFirstFadeout"), times("TimeToExtinction"))
    End Sub

    <Fact>
    Public Sub SpSeirThesis1R0GridWritesTheGridAsAnRScript()
        Run("epi.stochsimspseirthesis1_r0grid(out=""" & Out("tg") & """, iterations=2, groupsizes=c(10,10,10,10,10,10), minbeta=0.1, maxbeta=0.2, betainterval=0.1, minkappa=0.1, maxkappa=0.2, kappainterval=0.1, r0limit=100, birth=0, death=0.01, exposure=0.5, infectious=0.3);")
        Dim script = IO.File.ReadAllLines(Out("tg") & "/r0matrix.r")
        Assert.Equal("kappa <- c(0.1, 0.2)", script(0))
        Assert.Equal("beta <- c(0.1, 0.2)", script(1))
        Assert.Equal(4, script(2).Split(","c).Length)
    End Sub

    <Theory>
    <InlineData("epi.stochsimseiivhi_r0grid", "infectioushi=0.2, phi=0.1, himodel=1, ns=30, ni=1")>
    <InlineData("epi.stochsimspseirthesis1_r0grid", "groupsizes=c(10,10,10,10,10,10)")>
    Public Sub R0GridsRunEveryBetaUpToTheMaximumForOneKappa(command As String, args As String)
        ' (0.6 - 0.2) / 0.2 is 1.9999... in floating point.
        Run(command & "(out=""" & Out("r0") & """, iterations=2, " & args & ", minbeta=0.2, maxbeta=0.6, betainterval=0.2, minkappa=0.5, maxkappa=0.5, kappainterval=0.25, r0limit=100, birth=0, death=0.01, exposure=0.5, infectious=0.3);")
        Dim script = IO.File.ReadAllLines(Out("r0") & "/r0matrix.r")
        Assert.Equal("kappa <- c(0.5)", script(0))
        Assert.Equal("beta <- c(0.2, 0.4, 0.6)", script(1))
        Assert.Equal(3, script(2).Split(","c).Length)
    End Sub

    <Fact>
    Public Sub StartOfOutbreakWritesTheDeathTimesOfEachRun()
        Run("epi.simstartofoutbreak(out=""" & Out("soo") & """, iterations=4, deaths=3, " & SEI & ");")
        Assert.Equal("ITER,TIME1,TIME2,TIME3,INTVL1_2,INTVL2_3", Header(Out("soo") & "/deathtimes.csv"))
        Dim times = Rows(Out("soo") & "/deathtimes.csv")
        Assert.Equal(4, times.Length)
        ' A recorded interval is never negative; a run that ended early writes NA.
        Assert.All(times.SelectMany(Function(r) r.Skip(4)).Where(Function(s) s <> "NA"), Sub(s) Assert.True(Num(s) >= 0))
        Dim awpmo = Rows(Out("soo") & "/awpmo.csv")
        Assert.All(awpmo.SelectMany(Function(r) r.Skip(2)).Where(Function(s) s <> "NA"), Sub(s) Assert.InRange(Num(s), 0, 1))
    End Sub

    <Fact>
    Public Sub StartOfOutbreakProbabilityIsOneLessInverseROfTheHostsStillInfected()
        ' No susceptibles and no other deaths: each event is the death of one of the 4 infectious
        ' hosts, leaving 3, 2 and 1. R = beta N / gamma = 0.3 x 4 / 1 = 1.2.
        Run("epi.simstartofoutbreak(out=""" & Out("pmo") & """, iterations=1, deaths=3, ns=0, ni=4, birth=0, death=0, exposure=0.5, infectious=1, beta=0.3);")
        Dim prd = Rows(Out("pmo") & "/awpmo.csv")(0)
        For k As Integer = 1 To 3
            Assert.InRange(Num(prd(1 + k)), 1 - (1 / 1.2) ^ (4 - k) - 0.002, 1 - (1 / 1.2) ^ (4 - k) + 0.002)
        Next
    End Sub

    <Fact>
    Public Sub SimRabies3WritesPersistenceSummaryAndTimeSeries()
        Run("simrabies3(outfolder=""" & Out("rab") & """, outprefix=""rb"", iters=3, dur=20, rb=0, rd=0.01, rdd=0.3, rei=0.5, rse=0.02, nS=30, nE=0, nI=2, interval=1);")
        Assert.Equal(3, Rows(Out("rab") & "/rb_persistence.csv").Length)
        Assert.StartsWith("TIMESTEP,ITERS,MEANS", Header(Out("rab") & "/rb_summary.csv"))
        Assert.All(Rows(Out("rab") & "/rb_summary.csv"), Sub(r) Assert.InRange(Num(r(5)), 0, 30))
        Assert.Equal("TIMESTEP,S,E,I,N", Header(Out("rab") & "/rb_iter3_timeseries.csv"))
    End Sub

    ''' <summary>Three patches over 5 time steps, and where the infection was seen.</summary>
    Private Sub WritePatches(pop As String, occ As String)
        IO.File.WriteAllLines(pop, {"PID,NAME,X,Y,A,B,DISTE,S1,S2,S3,S4,S5", "1,p1,0,0,0,0,1.5,5,5,5,5,5", "2,p2,1,0,0,0,2.5,5,5,5,5,5", "3,p3,0,1,0,0,3.5,5,5,5,5,5"})
        IO.File.WriteAllLines(occ, {"TIME,NAME", "1,p1", "2,p1", "3,p2"})
    End Sub

    Private Const PRIORS As String = "minbeta=0.1, maxbeta=0.5, mindelta=0, maxdelta=1, minkappa=0, maxkappa=1, minpsi=0, maxpsi=1, minmu=0, maxmu=1, rho=1, coeff=c(0.1, 0.2)"

    <Fact>
    Public Sub PatchOcc1DrawsTheParametersFromTheirPriors()
        WritePatches(Out("patches.csv"), Out("occ.csv"))
        Run("epi.stochsimpatchocc1(out=""" & Out("po") & """, prefix=""po"", inpop=""" & Out("patches.csv") & """, inocc=""" & Out("occ.csv") & """, timesteps=6, iterations=4, " & PRIORS & ");")
        Dim runs = Rows(Out("po") & "/po_ABC.csv")
        Assert.Equal(4, runs.Length)
        ' BETA within its prior; TAU = 0.1 + 0.2 MU; OBSPREV counts the three sightings.
        Assert.All(runs, Sub(r) Assert.InRange(Num(r(1)), 0.1, 0.5))
        Assert.All(runs, Sub(r) Assert.Equal(0.1 + 0.2 * Num(r(5)), Num(r(11)), 9))
        Assert.All(runs, Sub(r) Assert.Equal("3", r(18)))
    End Sub

    <Fact>
    Public Sub PatchOcc1SimulatesTheOccupancyOfEachRun()
        WritePatches(Out("patches.csv"), Out("occ.csv"))
        ' No spread (beta 0), mu 0 and a trickle rate tau of 100 infect every patch at every one
        ' of the 6 steps, and rho 1 sees each: SIMPREV is 3 x 6.
        Run("epi.stochsimpatchocc1(out=""" & Out("po") & """, prefix=""po"", inpop=""" & Out("patches.csv") & """, inocc=""" & Out("occ.csv") & """, timesteps=6, iterations=2, rho=1, coeff=c(100));")
        Assert.All(Rows(Out("po") & "/po_ABC.csv"), Sub(r) Assert.Equal("18", r(19)))
    End Sub

    <Theory>
    <InlineData("epi.stochsimpatchocc1smc")>
    <InlineData("epi.stochsimpatchocc1smc2")>
    <InlineData("epi.stochsimpatchocc1smc3")>
    <InlineData("epi.stochsimpatchocc1smc4")>
    <InlineData("epi.stochsimpatchocc1smc5")>
    Public Sub PatchOccSmcWritesTheParticlesOfEachStage(command As String)
        WritePatches(Out("patches.csv"), Out("occ.csv"))
        Dim kernels As String = If(command.EndsWith("smc3"), "", "kbeta=0.05, kdelta=0.1, kkappa=0.1, kpsi=0.1, kmu=0.1, kphi=0.1, ")
        Dim typed = command & "(out=""" & Out("ps") & """, prefix=""ps"", inpop=""" & Out("patches.csv") & """, inocc=""" & Out("occ.csv") & """, timesteps=6, particles=3, epsilon=c(1, 1), " & kernels & PRIORS & ", minphi=0, maxphi=1);"
        program.Submit("setparameter(maxattempts=5);")
        Try
            ' Epsilon -1 accepts none, so the run stops after 6 attempts, all kept in the initial sample.
            Assert.Contains("maximum allowable number of attempts", program.Submit(typed.Replace("epsilon=c(1, 1)", "epsilon=c(-1, 1)")))
            Assert.Equal(6, Rows(Out("ps") & "/ps_initialsample.csv").Length)
        Finally
            program.Submit("setparameter(maxattempts=1000000);")
        End Try
        Run(typed)
        Assert.True(Rows(Out("ps") & "/ps_initialsample.csv").Length >= 3)
        For Each stage In {"1", "2"}
            Dim particles = Rows(Out("ps") & "/ps_stage" & stage & "_particles.csv")
            Assert.Equal(3, particles.Length)
            Assert.All(particles, Sub(r) Assert.InRange(Num(r(1)), 0.1, 0.5))
        Next
    End Sub

    ' 10 susceptibles and 1 infectious; observed holds the density of each outbreak size 0 to 11.
    ' The fits made in R take a few R runs per candidate, so they run one particle.
    Private Const SMC As String = "prefix=""s"", iterations=10, epsilon=c(1000000, 1000000), observed=c(0, 0.5, 0.2, 0.1, 0.1, 0.05, 0.05, 0, 0, 0, 0, 0), ns=10, ni=1, birth=0, death=0.01, exposure=0.5, infectious=0.3, infectioushi=0.2, phi=0.1, minrho=0.2, maxrho=0.8, krho=0.1"

    <Theory>
    <InlineData("epi.stochsimseiivhismc", "beta=0.05, mineps=0, maxeps=1, keps=0.1, minnt=1, maxnt=20, knt=1", 2)>
    <InlineData("epi.stochsimseiivhismc_2", "transmodel=1, minbeta=0.01, maxbeta=0.1, kbeta=0.01", 2)>
    <InlineData("epi.stochsimseiivhismc_3", "himodel=1, minbeta=0.01, maxbeta=0.1, kbeta=0.01, detection=1", 1)>
    <InlineData("epi.stochsimseiivhismc_4", "himodel=1, detection=1, coeff=c(0.01, 0.05, 0, 0)", 1)>
    Public Sub SeiivhiSmcWritesTheParticlesOfEachStage(command As String, args As String, particleCount As Integer)
        If args.Contains("detection") Then AssertRAnswers()
        Run(command & "(out=""" & Out("smc") & """, particles=" & particleCount & ", " & SMC & ", " & args & ");")
        Assert.True(Rows(Out("smc") & "/s_initialsample.csv").Length >= particleCount)
        For Each stage In {"1", "2"}
            Dim particles = Rows(Out("smc") & "/s_stage" & stage & "_particles.csv")
            Assert.Equal(particleCount, particles.Length)
            ' RHO, the third column, stays within its prior.
            Assert.All(particles, Sub(r) Assert.InRange(Num(r(2)), 0.2, 0.8))
        Next
    End Sub

    <Theory>
    <InlineData("epi.stochsimseiivhismc", "beta=0.05, mineps=0, maxeps=1, keps=0.1, minnt=1, maxnt=20, knt=1")>
    <InlineData("epi.stochsimseiivhismc_2", "transmodel=1, minbeta=0.01, maxbeta=0.1, kbeta=0.05")>
    Public Sub SeiivhiSmcWeighsAParticleByThePreviousParticlesOfItsModels(command As String, args As String)
        Run(command & "(out=""" & Out("w") & """, particles=8, " & SMC & ", " & args & ");")
        Dim first = Rows(Out("w") & "/s_stage1_particles.csv")
        Dim second = Rows(Out("w") & "/s_stage2_particles.csv")
        ' HIMODEL, RHO, TRANSMODEL, then EPS, NT, WEIGHT (seiivhismc) or BETA, WEIGHT (_2).
        Dim smc2 = command.EndsWith("_2")
        Dim w = If(smc2, 5, 6)
        Dim density = Function(x As String, mu As String, k As Double) System.Math.Exp(-(Num(x) - Num(mu)) ^ 2 / (2 * k ^ 2)) / (k * System.Math.Sqrt(2 * System.Math.PI))
        Dim kernel = Function(p As String(), q As String()) Num(q(w)) * density(q(2), p(2), 0.1) * If(smc2, density(q(4), p(4), 0.05), If(p(3) = "3", density(q(4), p(4), 0.1) * density(q(5), p(5), 1), 1))
        ' The prior density (over eps and nt as well for transmission model 3) over the kernel sum
        ' of the first stage's particles of the same HI and transmission models.
        Dim weights = second.Select(Function(p) If(Not smc2 AndAlso p(3) = "3", 1 / 19, 1) / first.Where(Function(q) q(1) = p(1) AndAlso q(3) = p(3)).Sum(Function(q) kernel(p, q))).ToArray()
        For i = 0 To second.Length - 1
            Assert.Equal(weights(i) / weights.Sum(), Num(second(i)(w)), 6)
        Next
    End Sub

    <Theory>
    <InlineData("epi.stochsimseiivhismc", "beta=0, mineps=0, maxeps=1, keps=0.1, minnt=1, maxnt=20, knt=1")>
    <InlineData("epi.stochsimseiivhismc_2", "transmodel=1, minbeta=0, maxbeta=0, kbeta=0.01")>
    Public Sub SeiivhiSmcFirstStageFitsTheOutbreakSizesAsTheLaterStages(command As String, args As String)
        ' Beta 0: no run transmits, so size 0 (slot 1) has density 1 and the fit is
        ' 0.5^2 + 0.2^2 + 0.1^2 + 0.1^2 + 0.05^2 + 0.05^2 = 0.315.
        program.Submit("setparameter(maxattempts=20);")
        Dim typed = command & "(out=""" & Out("z") & """, particles=2, " & SMC.Replace("epsilon=c(1000000, 1000000)", "epsilon=1") & ", " & args & ");"
        Try
            ' Epsilon 0.1 accepts none, so the run stops after 21 attempts. All are kept in the
            ' initial sample, and the run with a larger epsilon writes it again.
            Assert.Contains("maximum allowable number of attempts", program.Submit(typed.Replace("epsilon=1,", "epsilon=0.1,")))
            Assert.Equal(21, Rows(Out("z") & "/s_initialsample.csv").Length)
            Run(typed)
        Finally
            program.Submit("setparameter(maxattempts=1000000);")
        End Try
        Dim fits = Rows(Out("z") & "/s_initialsample.csv").Select(Function(r) Num(r.Last())).ToArray()
        Assert.Equal(2, fits.Length)
        Assert.All(fits, Sub(f) Assert.Equal(0.315, f, 9))
    End Sub

    ' One group structure (6 groups of 48 hosts), every case detected; one particle (the fit is made in R).
    Private Const THESIS As String = "prefix=""t"", iterations=2, particles=1, observed=c(0, 0.5, 0.2, 0.1), birth=0, death=0.01, exposure=0.5, infectious=0.3, model=1, detection=1, interval=1, minmu=0.1, maxmu=0.9"

    <Theory>
    <InlineData("epi.stochsimspseirthesis1_smc1", "epsilon=c(1000000, 1000000), kmu=0.1, minbeta=0.01, maxbeta=0.05, kbeta=0.01", 2)>
    <InlineData("epi.stochsimspseirthesis1_smc2", "epsilon=c(1000000, 1000000), kmu=0.1, coeff=c(0.02, 0.01, 0, 0, 0)", 2)>
    <InlineData("epi.stochsimspseirthesis1_init1", "epsilon=1000000, minbeta=0.01, maxbeta=0.05", 1)>
    Public Sub SpSeirThesis1SmcWritesTheParticlesOfEachStage(command As String, args As String, stages As Integer)
        AssertRAnswers()
        Run(command & "(out=""" & Out("tsmc") & """, " & THESIS & ", " & args & ");")
        For stage As Integer = 1 To stages
            Dim particles = Rows(Out("tsmc") & "/t_stage" & stage & "_particles.csv")
            Assert.Equal(1, particles.Length)
            ' MU, the third column, stays within its prior.
            Assert.All(particles, Sub(r) Assert.InRange(Num(r(2)), 0.1, 0.9))
        Next
        ' Two particles log two candidates or more in the initial sample, numbered from 1.
        Run(command & "(out=""" & Out("ids") & """, " & THESIS.Replace("particles=1", "particles=2") & ", " & args & ");")
        Dim ids = Rows(Out("ids") & "/t_initialsample.csv").Select(Function(r) CInt(r(0))).ToArray()
        Assert.Equal(Enumerable.Range(1, ids.Length), ids)
    End Sub

    <Fact>
    Public Sub SpomSeedsTheInitialInfectionsAndWritesTheDataOfTheFirstRuns()
        IO.File.WriteAllLines(Out("spom.csv"), {"PID,NAME,X,Y,A,B,DISTE,S1,S2,S3,S4,S5", "1,p1,0,0,0,0,1,5,5,5,5,5", "2,p2,1,0,0,0,1,5,5,5,5,5", "3,p3,0,1,0,0,1,5,5,5,5,5"})
        ' Every patch infected at the start and a force of infection that keeps it so: every patch
        ' is seen at each of the 5 steps, and each step sees the 3 patches.
        Run("epi.stochsimspom(inpop=""" & Out("spom.csv") & """, out=""" & Out("spom.r") & """, model=""R2"", iterations=2, initinf=3, nv=3, nt=5, beta=100, delta=10, kappa=0, psi=0, mu=0, phi=0, rho=1, tau=0, writedata=TRUE, writelimit=1);")
        Dim script = IO.File.ReadAllLines(Out("spom.r"))
        Assert.Contains("sumt[1,] <- c(3,3)", script)
        Assert.Contains("sumv[3,] <- c(5,5)", script)
        Assert.True(IO.File.Exists(Out("spom_run1_iter1_infm.csv")))
        Assert.False(IO.File.Exists(Out("spom_run2_iter1_infm.csv")))
    End Sub

    <Fact>
    Public Sub MissingOutputFolderIsReportedAndNothingRuns()
        Dim log As String = program.Submit("epi.stochsimvalvatec1_2(iterations=2, " & SEI & ");")
        Assert.Contains("The output folder has not been specified.", log)
        Assert.DoesNotContain("events simulated", log)
    End Sub
End Class
