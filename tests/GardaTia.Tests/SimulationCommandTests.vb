<Collection("program")>
Public Class SimulationCommandTests
    Private ReadOnly program As ProgramFixture

    Public Sub New(fixture As ProgramFixture)
        program = fixture
    End Sub

    ''' <summary>The data rows of a CSV file, split into fields.</summary>
    Private Shared Function Rows(csvPath As String) As String()()
        Return File.ReadAllLines(csvPath).Skip(1).Select(Function(line) line.Split(","c)).ToArray()
    End Function

    <Fact>
    Public Sub StochSimSEI1KeepsAClosedPopulationWholeAtEveryTimeStep()
        Dim folder As String = Directory.CreateDirectory(Path.Combine(program.WorkFolder, "sei1")).FullName
        ' No births, deaths or recoveries: 40 susceptibles and 2 infectious stay 42 animals.
        Dim log As String = program.Submit("epi.stochsimsei1(out=""" & folder & """, duration=10, timestep=1, ns=40, ni=2, birth=0, death=0, beta=1, exposure=0.5, infectious=0, iterations=3);")
        Assert.Contains("3 simulations completed", log)
        Dim s, e, i, n As String()()
        s = Rows(Path.Combine(folder, "susc.csv"))
        e = Rows(Path.Combine(folder, "exp.csv"))
        i = Rows(Path.Combine(folder, "inf.csv"))
        n = Rows(Path.Combine(folder, "totaln.csv"))
        Assert.Equal(11, n.Length)
        For t As Integer = 0 To 10
            Assert.Equal(CStr(t), n(t)(0))
            Assert.Equal({"42", "42"}, {n(t)(3), n(t)(4)})
            Assert.Equal(42.0, CDbl(s(t)(1)) + CDbl(e(t)(1)) + CDbl(i(t)(1)), 6)
            Assert.InRange(CDbl(s(t)(4)), 0.0, 40.0)
        Next
        Assert.Equal("3", Rows(Path.Combine(folder, "fadeout.csv"))(0)(0))
    End Sub

    <Fact>
    Public Sub SimRabies1WritesARunPerParameterSettingWithVillageSizesKept()
        Dim folder As String = Directory.CreateDirectory(Path.Combine(program.WorkFolder, "rabies1")).FullName
        ' Three villages of 20, 30 and 25 susceptibles; the model seeds two exposed and two infectious.
        File.WriteAllLines(Path.Combine(folder, "villages.csv"), {"VID,X,Y,S,E,I,V,K,INC", "1,0,0,20,0,0,0,0.001,0", "2,1000,0,30,0,0,0,0.001,0", "3,0,1000,25,0,0,0,0.001,0"})
        File.WriteAllLines(Path.Combine(folder, "occupancy.csv"), {"T1,T2,T3,T4", "1,1,0,0", "0,1,1,0", "0,0,1,1"})
        Dim log As String = program.Submit("simrabies1(infile=""" & Path.Combine(folder, "villages.csv") & """, occfile=""" & Path.Combine(folder, "occupancy.csv") & """, iters=2, dur=20, interval=5, divisions=1, rdd=0.2, rei=0.5, rd=0.01, kmin=0, kmax=0.01, rtc1min=0.1, rtc1max=0.2, tcprop=0.5, tctime=5, outfolder=""" & folder & """, outprefix=""rab"");")
        Assert.Contains("Simulations complete.", log)
        ' Two values each of K and RTC1: four parameter settings of two runs.
        Dim summary As String()() = Rows(Path.Combine(folder, "rab_summary.csv"))
        Assert.Equal(8, summary.Length)
        Assert.Equal({"0", "0.01"}, summary.Select(Function(r) r(5)).Distinct().OrderBy(Function(k) k).ToArray())
        Dim sizes As Integer() = {20, 30, 25}
        For Each series In Directory.GetFiles(folder, "Sim*_iter*_timeseries.csv")
            Dim steps As String()() = Rows(series)
            Assert.Equal(12, steps.Length)
            For Each r In steps
                ' A site's row is its village size plus its seeds, carried through the intervals
                ' without an event; NTOTAL is then the 75 + 4 animals of all villages (the village's
                ' own size until its first event).
                Dim total As Integer = CInt(r(2)) + CInt(r(3)) + CInt(r(4))
                Dim size As Integer = sizes(CInt(r(0)) - 1)
                Assert.True(total >= size AndAlso total <= size + 2, series & ": " & String.Join(",", r))
                Assert.Contains(r(5), {CStr(size), "79"})
            Next
        Next
        Assert.Equal(8, Directory.GetFiles(folder, "Sim*_iter*_timeseries.csv").Length)

        ' Only villages 2 and 3 have no infectious animal, so they get the seeded ones; with no
        ' susceptibles, deaths or onset they have no event, and their seeds show in every step.
        Dim seeded As String = Directory.CreateDirectory(Path.Combine(program.WorkFolder, "rabies1seeded")).FullName
        File.WriteAllLines(Path.Combine(seeded, "villages.csv"), {"VID,X,Y,S,E,I,V,K,INC", "1,0,0,20,1,1,0,0,0", "2,0,0,0,1,0,0,0,0", "3,0,0,0,1,0,0,0,0", "4,0,0,0,0,1,0,0,0", "5,0,0,0,0,1,0,0,0"})
        File.WriteAllLines(Path.Combine(seeded, "occupancy.csv"), {"T1,T2,T3,T4", "1,1,1,1", "1,1,1,1", "1,1,1,1", "1,1,1,1", "1,1,1,1"})
        Assert.Contains("Simulations complete.", program.Submit("simrabies1(infile=""" & Path.Combine(seeded, "villages.csv") & """, occfile=""" & Path.Combine(seeded, "occupancy.csv") & """, iters=1, dur=20, interval=5, divisions=1, rdd=0, rei=0, rd=0.01, kmin=0, kmax=0, rtc1min=0.05, rtc1max=0.05, tcprop=1, tctime=5, outfolder=""" & seeded & """, outprefix=""rab"");"))
        For Each series In Directory.GetFiles(seeded, "Sim*_iter*_timeseries.csv")
            Dim seededRows As String()() = Rows(series).Where(Function(r) r(0) = "2" OrElse r(0) = "3").ToArray()
            Assert.Equal(8, seededRows.Length)
            Assert.All(seededRows, Sub(r) Assert.Equal("1", r(4)))
        Next
    End Sub

    <Fact>
    Public Sub SimRabies1InfectiousVillagesInfectTheOthersFromTheStart()
        Dim folder As String = Directory.CreateDirectory(Path.Combine(program.WorkFolder, "rabies1inf")).FullName
        ' Village 1 starts with 2 infectious and the model seeds one in each other village. With no
        ' external infection and no onset of infectiousness, only these can expose susceptibles.
        File.WriteAllLines(Path.Combine(folder, "villages.csv"), {"VID,X,Y,S,E,I,V,K,INC", "1,0,0,20,0,2,0,0,0", "2,1000,0,20,0,0,0,0,0", "3,0,1000,20,0,0,0,0,0"})
        File.WriteAllLines(Path.Combine(folder, "occupancy.csv"), {"T1,T2,T3,T4", "1,1,1,1", "1,1,1,1", "1,1,1,1"})
        Dim log As String = program.Submit("simrabies1(infile=""" & Path.Combine(folder, "villages.csv") & """, occfile=""" & Path.Combine(folder, "occupancy.csv") & """, iters=2, dur=20, interval=5, divisions=1, rdd=0.1, rei=0, rd=0.01, kmin=0, kmax=0, rtc1min=0.5, rtc1max=1, tcprop=0.5, tctime=5, outfolder=""" & folder & """, outprefix=""rab"");")
        Assert.Contains("Simulations complete.", log)
        ' A village holds at most its one seeded exposed animal unless it is infected.
        For Each series In Directory.GetFiles(folder, "Sim*_iter*_timeseries.csv")
            Assert.Contains(Rows(series), Function(r) CInt(r(3)) > 1)
        Next

        ' Every village starts infectious, and with tcprop=0 each transmits only for tctime=5 from
        ' its own onset: past time 5 only a village that became infectious again infects, and it also
        ' infects villages with no infectious animal.
        Dim late As String = Directory.CreateDirectory(Path.Combine(program.WorkFolder, "rabies1late")).FullName
        File.WriteAllLines(Path.Combine(late, "villages.csv"), {"VID,X,Y,S,E,I,V,K,INC", "1,0,0,20,1,1,0,0,0", "2,0,0,20,0,0,0,0,0", "3,0,0,20,0,0,0,0,0"})
        File.WriteAllLines(Path.Combine(late, "occupancy.csv"), {"T1,T2,T3,T4", "1,1,1,1", "1,1,1,1", "1,1,1,1"})
        program.Submit("simrabies1(infile=""" & Path.Combine(late, "villages.csv") & """, occfile=""" & Path.Combine(late, "occupancy.csv") & """, iters=2, dur=20, interval=5, divisions=1, rdd=1, rei=0.2, rd=0.01, kmin=0, kmax=0, rtc1min=0.05, rtc1max=0.05, tcprop=0, tctime=5, outfolder=""" & late & """, outprefix=""rab"", debug=TRUE);")
        ' Debug rows are ITER,VILLAGEINDEX,TIME,S,E,I,NTotal,Event; an event's rates are those at the previous row's time.
        Dim events As String()() = Directory.GetFiles(late, "rab_SimCnt*_debug.csv").SelectMany(Function(f) Rows(f)).ToArray()
        Assert.Contains(Enumerable.Range(1, events.Length - 1), Function(k) events(k)(7) = "1" AndAlso events(k)(5) = "0" AndAlso events(k)(0) = events(k - 1)(0) AndAlso CDbl(events(k - 1)(2)) >= 5)
    End Sub

    <Fact>
    Public Sub SimRabies2WritesARowPerIterationWithinThePopulation()
        Dim folder As String = Directory.CreateDirectory(Path.Combine(program.WorkFolder, "rabies2")).FullName
        Dim outFile As String = Path.Combine(folder, "seirv.csv")
        Dim log As String = program.Submit("simrabies2(outfile=""" & outFile & """, iters=4, nS=30, nE=1, nI=1, rse=0.02, rei=0.5, rdd=0.3);")
        Assert.Contains("Simulations complete.", log)
        Dim iterations As String()() = Rows(outFile)
        Assert.Equal({"0", "1", "2", "3"}, iterations.Select(Function(r) r(0)).ToArray())
        For Each r In iterations
            Assert.True(CDbl(r(1)) > 0)
            Assert.InRange(CInt(r(2)), 1, 32)
            ' The proportion infected is a whole number of the 30 susceptibles.
            Dim infected As Double = CDbl(r(3)) * 30
            Assert.InRange(infected, 0.0, 30.0)
            Assert.Equal(System.Math.Round(infected), infected, 6)
        Next
        Assert.True(File.Exists(Path.Combine(folder, "debug.csv")))
    End Sub

    <Fact>
    Public Sub SimRabies2WithoutRemovalEndsWhenAllAreInfectious()
        Dim folder As String = Directory.CreateDirectory(Path.Combine(program.WorkFolder, "rabies2rdd0")).FullName
        Dim outFile As String = Path.Combine(folder, "seirv.csv")
        ' With rdd=0 no animal leaves I, so every run ends with all 32 infectious and no event left.
        Dim run = Threading.Tasks.Task.Run(Function() program.Submit("simrabies2(outfile=""" & outFile & """, iters=2, nS=30, nE=1, nI=1, rse=0.02, rei=0.5, rdd=0);"))
        Assert.True(run.Wait(TimeSpan.FromMinutes(1)), "simrabies2 did not finish")
        Assert.All(Rows(outFile), Sub(r) Assert.Equal({"32", "1"}, {r(2), r(3)}))
        Assert.Equal(2, Rows(outFile).Length)
    End Sub

    <Fact>
    Public Sub SimRabies3CarriesTheStateThroughIntervalsWithoutEvents()
        Dim folder As String = Path.Combine(program.WorkFolder, "rabies3")
        ' No infection, births or natural deaths: the 30 susceptibles stay after the 2 infectious die.
        Dim log As String = program.Submit("simrabies3(outfolder=""" & folder & """, outprefix=""rb"", iters=3, dur=20, rb=0, rd=0, rdd=1, rei=0.5, rse=0, nS=30, nE=0, nI=2, interval=1);")
        Assert.Contains("Simulations complete.", log)
        Dim steps As String()() = Rows(Path.Combine(folder, "rb_iter1_timeseries.csv"))
        Assert.Equal(20, steps.Length)
        Assert.All(steps, Sub(r) Assert.Equal("30", r(1)))
        Assert.All(steps, Sub(r) Assert.InRange(CInt(r(4)), 30, 32))
        ' MINS and MINN over the three runs.
        Assert.All(Rows(Path.Combine(folder, "rb_summary.csv")), Sub(r) Assert.Equal("30", r(4)))
        Assert.All(Rows(Path.Combine(folder, "rb_summary.csv")), Sub(r) Assert.InRange(CDbl(r(16)), 30.0, 32.0))
    End Sub

    ''' <summary>
    ''' A folder with three patches, a size column for each of 6 time steps, and the infection seen
    ''' at p1 in steps 1 and 2 and at p2 in step 3.
    ''' </summary>
    Private Function PatchOccFolder(name As String) As String
        Dim folder As String = Directory.CreateDirectory(Path.Combine(program.WorkFolder, name)).FullName
        File.WriteAllLines(Path.Combine(folder, "patches.csv"), {"PID,NAME,X,Y,A,B,DISTE,S1,S2,S3,S4,S5,S6", "1,p1,0,0,0,0,1.5,5,5,5,5,5,5", "2,p2,1,0,0,0,2.5,5,5,5,5,5,5", "3,p3,0,1,0,0,3.5,5,5,5,5,5,5"})
        File.WriteAllLines(Path.Combine(folder, "occ.csv"), {"TIME,NAME", "1,p1", "2,p1", "3,p2"})
        Return folder
    End Function

    ''' <summary>Types a patch-occupancy command on that folder's files: 6 time steps, every infection seen.</summary>
    Private Function PatchOcc(command As String, folder As String, args As String) As String
        Return program.Submit(command & "(out=""" & folder & """, prefix=""po"", inpop=""" & Path.Combine(folder, "patches.csv") & """, inocc=""" & Path.Combine(folder, "occ.csv") & """, timesteps=6, rho=1, " & args & ");")
    End Function

    <Fact>
    Public Sub PatchOcc1ReadsASizeColumnForEveryTimeStep()
        Dim folder As String = PatchOccFolder("patchocc-sizes")
        ' A trickle rate tau of 100 infects every patch at every step: SIMPREV is 3 x 6.
        PatchOcc("epi.stochsimpatchocc1", folder, "iterations=2, coeff=c(100)")
        Dim runs As String()() = Rows(Path.Combine(folder, "po_ABC.csv"))
        Assert.Equal(2, runs.Length)
        Assert.All(runs, Sub(r) Assert.Equal("18", r(19).Trim()))
    End Sub

    <Theory>
    <InlineData("epi.stochsimpatchocc1smc4")>
    <InlineData("epi.stochsimpatchocc1smc5")>
    Public Sub PatchOccSmc4And5WriteTheWeightAndTauInTheirColumns(command As String)
        Dim folder As String = PatchOccFolder("patchocc-" & command)
        ' Tau is the constant 0.7, and each of the two first-stage particles weighs 1/2.
        PatchOcc(command, folder, "particles=2, epsilon=c(100), coeff=c(0.7), minbeta=0.1, maxbeta=0.5")
        For Each name In {"po_initialsample.csv", "po_stage1_particles.csv"}
            Dim lines As String() = File.ReadAllLines(Path.Combine(folder, name))
            Assert.Equal({"WEIGHT", "TAU"}, lines(0).Split(","c).Skip(11).Take(2).ToArray())
            Assert.All(lines.Skip(1), Sub(l) Assert.Equal({"0.5", "0.7"}, l.Split(","c).Skip(11).Take(2).ToArray()))
        Next
    End Sub

    <Fact>
    Public Sub PatchOccFitsCompareObservedAndSimulatedOccupancyPerPatchAndPerStep()
        Dim folder As String = PatchOccFolder("patchocc-fit")
        Const PRIORS As String = "minbeta=0.1, maxbeta=0.5, mindelta=0, maxdelta=1, minkappa=0, maxkappa=1, minpsi=0, maxpsi=1, minmu=0, maxmu=1, coeff=c(0.1, 0.2)"
        PatchOcc("epi.stochsimpatchocc1", folder, "iterations=4, writedata=TRUE, " & PRIORS)
        ' FIT1 and FIT2 by hand from each run's simocc file: observed 2, 1, 0 per patch and 1, 1, 1,
        ' 0, 0, 0 per step.
        Dim perPatch As Integer() = {2, 1, 0}
        Dim perStep As Integer() = {1, 1, 1, 0, 0, 0}
        For Each r In Rows(Path.Combine(folder, "po_ABC.csv"))
            Dim sim As Integer()() = File.ReadAllLines(Path.Combine(folder, "po_iter" & r(0) & "_simocc.csv")).Select(Function(l) l.Split(","c).Select(Function(v) CInt(v)).ToArray()).ToArray()
            Dim fit1 As Integer = Enumerable.Range(0, 3).Sum(Function(p) (perPatch(p) - sim(p).Sum()) ^ 2)
            Dim fit2 As Integer = Enumerable.Range(0, 6).Sum(Function(t) (perStep(t) - sim.Sum(Function(p) p(t))) ^ 2)
            Assert.Equal({CStr(fit1), CStr(fit2)}, {r(12), r(13)})
        Next
        ' Epsilon 0 keeps only the runs that match the observed occupancy of every patch.
        PatchOcc("epi.stochsimpatchocc1smc", folder, "particles=2, epsilon=c(0), " & PRIORS)
        Assert.All(Rows(Path.Combine(folder, "po_stage1_particles.csv")), Sub(r) Assert.Equal("0", r(12)))
        Assert.Contains(Rows(Path.Combine(folder, "po_initialsample.csv")), Function(r) r(12) <> "0")
    End Sub
End Class
