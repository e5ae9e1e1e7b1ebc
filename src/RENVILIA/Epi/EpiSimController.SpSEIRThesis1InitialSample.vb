' Runs the initial rejection-sampling round that seeds a particle set of SEIR parameters Mu and
' Beta, and writes simulation results to CSV files in sOutFolder. InitialSampleSpSEIRThesis1SMC_1
' draws a candidate pair and simulates Iters outbreaks with EpiStochSimSpSEIRThesis1. It turns
' their transmission counts into a detected-outbreak-size density through the shared R session
' G_RI, and accepts the pair when its squared distance to the observed densities is within
' Epsilon. Both methods rely on class state such as Iters, TransCnt, sOutFolder and MsgLog. The
' sampler refills TransCnt for each candidate, while WriteOutput only reads arrays and summary
' tables that are filled elsewhere in the class.
Option Explicit On

Imports System.Windows.Forms
Imports System.data
Imports System.collections.Generic
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.geometry
Imports GardaTia.RENVILIA.Math
Imports System.IO
Imports GardaTia.RENVILIA.Structures
Imports System.Runtime.InteropServices

Namespace RENVILIA.Epi
Partial Friend Class EpiSimController
    Inherits BTProgressMonitor

    'stores for susceptible, exposed and infected individuals, fadeout time, fadeout prop, extinct prop, extinct time, transmission counts, and extinct by external infections

    Friend Function InitialSampleSpSEIRThesis1SMC_1(ByVal NParticles As Integer, _
                                            ByVal Epsilon As Double, _
                                            ByVal ObsOutbreaks() As Double, _
                                            ByVal Birth As Double, _
                                            ByVal Death As Double, _
                                            ByVal Expos As Double, _
                                            ByVal Infec As Double, _
                                            ByVal MinMu As Double, _
                                            ByVal MaxMu As Double, _
                                            ByVal Model As Integer, _
                                            ByVal ExternalInfection As Double, _
                                            ByVal EStages As Integer, _
                                            ByVal IStages As Integer, _
                                            ByVal VStages As Integer, _
                                            ByVal MinBeta As Double, _
                                            ByVal MaxBeta As Double, _
                                            ByVal sOutPrefix As String, _
                                            ByVal StepIntvl As Double, _
                                            ByVal Detection As Double) As Integer

        Dim ParticleCount As Integer, PopCnt As Integer
        Dim MyStream As FileStream
        Dim SumSq As Double, Mu As Double, Beta As Double, MyStreamWriter As StreamWriter
        Dim i As Integer, AttemptCount As Integer, SumRowIdx As Integer
        Dim Particles(,) As Double, Weights() As Double, Rand As GardaTia.RENVILIA.Math.RandomNumberGenerator
        Dim bSameBeta As Boolean, myVal As Object, EpiSim As EpiStochSimSpSEIRThesis1
        Dim sPopFile As String
        Dim SampleOutbreaks() As Double
        Dim NumBins As Integer
        Dim PopData() As Integer
        Dim TransFader As Long
        Dim SampleRowIdx As Integer
        Dim idx As Integer
        Dim SampleOutputStream As FileStream
        Dim SampleOutputWriter As StreamWriter

        EpiSim = Nothing
        MyStream = Nothing
        MyStreamWriter = Nothing
        SampleOutputStream = Nothing
        SampleOutputWriter = Nothing

        Rand = New GardaTia.RENVILIA.Math.RandomNumberGenerator
        bSameBeta = False

        If MinBeta = MaxBeta Then               'if they are equal, then set flag
            bSameBeta = True                        'and only vary Mu
        End If

        Rand.SetDistributionNormal(0, 1)
        sPopFile = ""                           'initialize

        NumBins = 288                            'the number of non-NA (negative values) bins for the simulations (to be specified in input file later)  '288 = number of 5min bins for 24hrs

        ReDim PopData(1)
        ' Placeholder size only; for each candidate it is replaced by the 100-element density
        ' vector read back from R.
        ReDim SampleOutbreaks(NumBins + 1)

        myVal = Nothing
        Try

            StatusMessage = "Generating particles..."

            ' Rows hold, per accepted particle: 0 the model number, 1 Mu, 2 the distance SumSq and
            ' 4 Beta.
            ReDim Particles(5, NParticles - 1)       'Particles is the array to store accepted particles
            ReDim Weights(NParticles - 1)            'stores the intitial weights
            ' Defines an R helper that draws one binomial count from a run's transmission total,
            ' thinning it by the detection probability.
            G_RI.EvaluateNoReturn("resamp <- function(size, prob){ return(rbinom(n=1, size=size, prob=prob)) }")
            G_RI.SetSymbol("prob", Detection, "")
            ' n is 289 (NumBins + 1), the divisor that turns detected counts into proportions in
            ' the R pipeline below.
            G_RI.SetSymbol("n", NumBins + 1, "")

            ' Pads the observed densities with zeros so indices 0 to 99 exist, matching the 100
            ' histogram bins produced in R.
            If ObsOutbreaks.GetUpperBound(0) < 100 Then ReDim Preserve ObsOutbreaks(99)

            ' i still holds its default of 0 here, so the file always ends in
            ' "_stage1_particles.csv"; it gets one row per accepted particle.
            MyStream = New FileStream(sOutFolder & "\" & sOutPrefix & "_stage" & i + 1 & "_particles.csv", FileMode.Create)
            MyStreamWriter = New StreamWriter(MyStream)
            MyStreamWriter.WriteLine("PARTICLEID,MODEL,MU,BETA,WEIGHT,FIT,DENS1,DENS2,DENS3,DENS4,DENS5")

            ParticleCount = 0
            AttemptCount = 0

            ' Each model splits the same 288 animals into equal groups: 6x48, 12x24, 24x12 or
            ' 48x6. Any other Model value leaves PopCnt at 0 and PopData as two zero entries.
            If Model = 1 Then
                PopCnt = 6
                ReDim PopData(PopCnt - 1)
                For SampleRowIdx = 0 To PopCnt - 1
                    PopData(SampleRowIdx) = 48
                Next SampleRowIdx
            ElseIf Model = 2 Then
                PopCnt = 12
                ReDim PopData(PopCnt - 1)
                For SampleRowIdx = 0 To PopCnt - 1
                    PopData(SampleRowIdx) = 24
                Next SampleRowIdx
            ElseIf Model = 3 Then
                PopCnt = 24
                ReDim PopData(PopCnt - 1)
                For SampleRowIdx = 0 To PopCnt - 1
                    PopData(SampleRowIdx) = 12
                Next SampleRowIdx
            ElseIf Model = 4 Then
                PopCnt = 48
                ReDim PopData(PopCnt - 1)
                For SampleRowIdx = 0 To PopCnt - 1
                    PopData(SampleRowIdx) = 6
                Next SampleRowIdx
            End If

            ' One-based row id given to every candidate written to the initial sample file,
            ' whether it is accepted or not.
            SumRowIdx = 1

            SampleOutputStream = Nothing
            SampleOutputWriter = Nothing

            SampleOutputStream = New FileStream(sOutFolder & "\" & sOutPrefix & "_initialsample.csv", FileMode.Create)
            SampleOutputWriter = New StreamWriter(SampleOutputStream)
            SampleOutputWriter.WriteLine("SAMPLEID,MODEL,MU,BETA,WEIGHT,FIT")

            ' All initial weights are equal, e.g. NParticles = 200 gives 0.005 each.
            For SampleRowIdx = 0 To NParticles - 1
                Weights(SampleRowIdx) = 1 / NParticles
            Next SampleRowIdx

            ' Ends when NParticles pairs are accepted, when the attempt limit is hit, or on
            ' cancellation.
            While ParticleCount <> NParticles
                ' Shows the progress of the particle being sought, e.g. ParticleCount 49 of 200
                ' gives CInt(5000 / 200) = 25 percent.
                InformProgress(CInt(((ParticleCount + 1) * 100) / NParticles))   'updates the progress bar

                ' Uniform draw in [MinMu, MaxMu): with MinMu 0.1, MaxMu 0.5 and NextDouble 0.25,
                ' Mu = 0.25 * 0.4 + 0.1 = 0.2.
                Mu = G_MASTER_RANDOM.NextDouble() * (MaxMu - MinMu) + MinMu        'generates random mu and beta values within specificed bounds
                If bSameBeta Then
                    Beta = MinBeta
                Else
                    Beta = G_MASTER_RANDOM.NextDouble() * (MaxBeta - MinBeta) + MinBeta
                End If

                ' Resizing discards the previous candidate's counts; TransCnt is class state that
                ' WriteOutput also reads.
                ReDim TransCnt(Iters - 1)

                'Simulate "Iters" outbreaks to generate the power distribution of the sample (using 'Mu', 'Beta' values, and external force of infection)
                For idx = 0 To Iters - 1
                    ' A new simulator for every run keeps state from leaking between runs; only
                    ' the last instance survives the loop, so its log is the one copied later.
                    EpiSim = New EpiStochSimSpSEIRThesis1(PopCnt, EStages, IStages, VStages, StepIntvl)
                    EpiSim.SetOutputFolder(sOutFolder)
                    EpiSim.SetPopulationData(PopData)  'total population
                    EpiSim.InitializeRates(Birth, Death, Expos, Infec, Beta, 0, 0, 0, 0, Mu, ExternalInfection)
                    TransFader = TransFader + EpiSim.Calculate
                    ' Transmissions within and between groups plus one, so a run with no
                    ' transmission still gives the detection draw a size of 1.
                    TransCnt(idx) = EpiSim.SimulationTransmissionCountWithinPop + EpiSim.SimulationTransmissionCountBetween + 1
                    ' Keeps the form responsive during long batches so a cancel request can be
                    ' registered.
                    Windows.Forms.Application.DoEvents()
                Next idx

                'continuous sampling procedure -- determine success and re-sample as needed

                G_RI.SetSymbol("ssz", TransCnt, "")
                ' Draws the detected count for each of the Iters runs, using the detection
                ' probability set earlier as prob.
                G_RI.EvaluateNoReturn("tmp1 <- sapply(ssz, resamp, prob=prob)")
                ' Drops runs with nothing detected and scales the rest by 289, e.g. 40 detected
                ' gives 40 / 289 ≈ 0.138, which lands in the 14th bin (index 13).
                G_RI.EvaluateNoReturn("tmp2 <- tmp1[tmp1>0]/n")
                ' The breaks 0, 0.01, ..., 1 give 100 bins of width 0.01; density is bin count /
                ' (kept runs × 0.01), so 25 of 500 kept runs in one bin gives 5.
                G_RI.EvaluateNoReturn("tmp3 <- hist(tmp2, breaks=seq(0,1,0.01), plot=F)")
                G_RI.EvaluateNoReturn("spr <- tmp3$density")

                ' If R returns nothing, a message box is shown and SampleOutbreaks keeps the
                ' previous candidate's densities.
                G_RI.GetSymbol("spr", myVal, True)
                If Not myVal Is Nothing Then
                    SampleOutbreaks = CType(myVal, Double())
                Else
                    MsgBox("robj is nothing")
                End If

                'determine sum of squared differences between observed and sampled densities
                SumSq = 0
                ' Compares observed and simulated densities bin by bin over the observed vector's
                ' length.
                For idx = 0 To ObsOutbreaks.GetUpperBound(0)
                    SumSq = SumSq + (ObsOutbreaks(idx) - SampleOutbreaks(idx)) ^ 2
                Next idx

                ' Every candidate is logged with its distance, so the acceptance rate for a given
                ' Epsilon can be read from this file.
                SampleOutputWriter.WriteLine(SumRowIdx & "," & Model & "," & Mu & "," & Beta & "," & Weights(ParticleCount) & "," & SumSq)
                SumRowIdx = SumRowIdx + 1

                ' Acceptance test: with Epsilon 2, a candidate at SumSq 1.7 is kept and one at 2.3
                ' is rejected.
                If SumSq <= Epsilon Then        'candidate sample occurs
                    Particles(0, ParticleCount) = Model
                    Particles(1, ParticleCount) = Mu
                    Particles(2, ParticleCount) = SumSq
                    Particles(4, ParticleCount) = Beta
                    ' Only the first five bin densities are recorded, as DENS1 to DENS5.
                    MyStreamWriter.WriteLine(ParticleCount & "," & Model & "," & Mu & "," & Beta & "," & Weights(ParticleCount) & "," & SumSq & "," & SampleOutbreaks(0) & "," & SampleOutbreaks(1) & "," & SampleOutbreaks(2) & "," & SampleOutbreaks(3) & "," & SampleOutbreaks(4))
                    ' Restarting the counter makes the limit apply to candidates drawn since the
                    ' last acceptance rather than to the whole run.
                    AttemptCount = 0
                    ParticleCount = ParticleCount + 1
                End If

                If AttemptCount = G_MAX_ATTEMPTS Then

                    MsgLog.AddMessage("The maximum allowable number of attempts (" & G_MAX_ATTEMPTS & ") to generate a sample has been reached without a sample being generated. Quiting program. Try using larger values of epsilon.", SEMessageType.mtError)
                    ' Leaves the loop normally, so the files are closed and the partial
                    ' ParticleCount is returned.
                    Exit While

                End If

                Windows.Forms.Application.DoEvents()

                ' Cancellation returns 0 at once; the Finally block still closes both open files.
                If G_CANCEL_ALL_PROCESSING Then Return 0

                AttemptCount = AttemptCount + 1
            End While

            ' Closing and clearing the writers here means the Finally block finds them Nothing and
            ' does not close them twice.
            SampleOutputWriter.Close()
            SampleOutputWriter = Nothing
            SampleOutputStream.Close()
            SampleOutputStream = Nothing

            MyStreamWriter.Close() : MyStreamWriter = Nothing
            MyStream.Close() : MyStream = Nothing

            ' Forwards the last simulator's messages to this controller's log and raises
            ' bErrorCondition if any of them is an error.
            For SumRowIdx = 0 To EpiSim.MsgLog.MessageCount - 1
                MsgLog.AddMessage(EpiSim.MsgLog.MessageText(SumRowIdx), EpiSim.MsgLog.MessageType(SumRowIdx))
                If EpiSim.MsgLog.MessageType(SumRowIdx) = SEMessageType.mtError Then
                    bErrorCondition = True
                End If
            Next SumRowIdx

            MsgLog.AddMessage("Simulations complete", SEMessageType.mtMessage)

            EpiSim = Nothing
            ' The count can be below NParticles when the attempt limit stopped sampling.
            Return ParticleCount

        Catch ex As Exception
            ' After the error is shown, control falls through Finally to the final Return 0.
            ShowErrorMessage(ex)
        Finally
            ' Resets the progress bar on every exit path.
            InformProgress(0)
            ' Close failures are swallowed so that cleanup of the second file still runs.
            If (Not MyStreamWriter Is Nothing) Then
                Try
                    MyStreamWriter.Close()
                    MyStreamWriter = Nothing
                    MyStream.Close() 'clean up 
                    MyStream = Nothing
                Catch ex As Exception
                End Try
            End If
            If (Not SampleOutputWriter Is Nothing) Then
                Try
                    SampleOutputWriter.Close()
                    SampleOutputWriter = Nothing
                    SampleOutputStream.Close()
                    SampleOutputStream = Nothing
                Catch ex As Exception
                End Try
            End If
        End Try

        ' Reached only after an exception has been caught.
        Return 0

    End Function

    Private Sub WriteOutput()

        Dim msg As MAStatistics, stream As FileStream, streamwriter As StreamWriter
        Dim i As Integer, j As Integer, sRow As String
        ' One statistics object is reused for the fade-out and extinction files, with InputData
        ' loading each array in turn.
        msg = New MAStatistics
        sRow = ""
        stream = New FileStream(sOutFolder & "\rawsusc" & sSuffix & ".csv", FileMode.Create)
        streamwriter = New StreamWriter(stream)
        ' Header row is TIME followed by one column per iteration, e.g. Iters = 3 gives
        ' "TIME,S1,S2,S3".
        sRow = "TIME"

        'Write column headers
        For i = 0 To Iters - 1
            sRow = sRow & ",S" & i + 1
        Next i
        streamwriter.WriteLine(sRow)

        'write one output file for each
        For j = 0 To SimTime.GetUpperBound(0)
            ' SimsS is indexed by iteration then time step, so each row is one time step read
            ' across all iterations.
            sRow = SimTime(j)
            For i = 0 To Iters - 1
                sRow = sRow & "," & SimsS(i)(j)
            Next i
            streamwriter.WriteLine(sRow)
        Next j

        streamwriter.Close()
        streamwriter = Nothing
        stream.Close()
        stream = Nothing


        stream = New FileStream(sOutFolder & "\rawexp" & sSuffix & ".csv", FileMode.Create)
        streamwriter = New StreamWriter(stream)
        sRow = "TIME"

        'Write column headers
        For i = 0 To Iters - 1
            sRow = sRow & ",S" & i + 1
        Next i
        streamwriter.WriteLine(sRow)

        'write one output file for each
        For j = 0 To SimTime.GetUpperBound(0)
            ' Same layout as the susceptible file, read from the exposed trajectories.
            sRow = SimTime(j)
            For i = 0 To Iters - 1
                sRow = sRow & "," & SimsE(i)(j)
            Next i
            streamwriter.WriteLine(sRow)
        Next j

        streamwriter.Close()
        streamwriter = Nothing
        stream.Close()
        stream = Nothing


        stream = New FileStream(sOutFolder & "\rawinf" & sSuffix & ".csv", FileMode.Create)
        streamwriter = New StreamWriter(stream)
        sRow = "TIME"

        'Write column headers
        For i = 0 To Iters - 1
            sRow = sRow & ",S" & i + 1
        Next i
        streamwriter.WriteLine(sRow)

        'write one output file for each
        For j = 0 To SimTime.GetUpperBound(0)
            ' Same layout again, read from the infected trajectories.
            sRow = SimTime(j)
            For i = 0 To Iters - 1
                sRow = sRow & "," & SimsI(i)(j)
            Next i
            streamwriter.WriteLine(sRow)
        Next j

        streamwriter.Close()
        streamwriter = Nothing
        stream.Close()
        stream = Nothing

        ' Summary files are written only when their flag is set; StatsS columns 0 to 7 follow the
        ' header order MEAN through STDERR.
        If bS Then

            stream = New FileStream(sOutFolder & "\susc" & sSuffix & ".csv", FileMode.Create)
            streamwriter = New StreamWriter(stream)
            streamwriter.WriteLine("TIME,MEAN,STDDEV,MIN,MAX,CILOWER,CIUPPER,MEDIAN,STDERR")

            'write one output file for each time step
            For j = 0 To SimTime.GetUpperBound(0)
                streamwriter.WriteLine(SimTime(j) & "," & StatsS(j, 0) & "," & StatsS(j, 1) & "," & StatsS(j, 2) & "," & StatsS(j, 3) & "," & StatsS(j, 4) & "," & StatsS(j, 5) & "," & StatsS(j, 6) & "," & StatsS(j, 7))
            Next j

            streamwriter.Close()
            streamwriter = Nothing
            stream.Close()
            stream = Nothing

        End If

        ' StatsE follows the same column order as StatsS.
        If bE Then

            stream = New FileStream(sOutFolder & "\exp" & sSuffix & ".csv", FileMode.Create)
            streamwriter = New StreamWriter(stream)
            streamwriter.WriteLine("TIME,MEAN,STDDEV,MIN,MAX,CILOWER,CIUPPER,MEDIAN,STDERR")

            'write one output file for each time step
            For j = 0 To SimTime.GetUpperBound(0)
                streamwriter.WriteLine(SimTime(j) & "," & StatsE(j, 0) & "," & StatsE(j, 1) & "," & StatsE(j, 2) & "," & StatsE(j, 3) & "," & StatsE(j, 4) & "," & StatsE(j, 5) & "," & StatsE(j, 6) & "," & StatsE(j, 7))
            Next j

            streamwriter.Close()
            streamwriter = Nothing
            stream.Close()
            stream = Nothing

        End If

        ' StatsI follows the same column order as StatsS.
        If bI Then

            stream = New FileStream(sOutFolder & "\inf" & sSuffix & ".csv", FileMode.Create)
            streamwriter = New StreamWriter(stream)
            streamwriter.WriteLine("TIME,MEAN,STDDEV,MIN,MAX,CILOWER,CIUPPER,MEDIAN,STDERR")

            'write one output file for each time step
            For j = 0 To SimTime.GetUpperBound(0)
                streamwriter.WriteLine(SimTime(j) & "," & StatsI(j, 0) & "," & StatsI(j, 1) & "," & StatsI(j, 2) & "," & StatsI(j, 3) & "," & StatsI(j, 4) & "," & StatsI(j, 5) & "," & StatsI(j, 6) & "," & StatsI(j, 7))
            Next j

            streamwriter.Close()
            streamwriter = Nothing
            stream.Close()
            stream = Nothing

        End If

        ' StatsN follows the same column order as StatsS.
        If bN Then

            stream = New FileStream(sOutFolder & "\totaln" & sSuffix & ".csv", FileMode.Create)
            streamwriter = New StreamWriter(stream)
            streamwriter.WriteLine("TIME,MEAN,STDDEV,MIN,MAX,CILOWER,CIUPPER,MEDIAN,STDERR")

            'write one output file for each time step
            For j = 0 To SimTime.GetUpperBound(0)
                streamwriter.WriteLine(SimTime(j) & "," & StatsN(j, 0) & "," & StatsN(j, 1) & "," & StatsN(j, 2) & "," & StatsN(j, 3) & "," & StatsN(j, 4) & "," & StatsN(j, 5) & "," & StatsN(j, 6) & "," & StatsN(j, 7))
            Next j

            streamwriter.Close()
            streamwriter = Nothing
            stream.Close()
            stream = Nothing

        End If

        stream = New FileStream(sOutFolder & "\fadeout" & sSuffix & ".csv", FileMode.Create)
        streamwriter = New StreamWriter(stream)
        streamwriter.WriteLine("ITERS,NFADEOUT,MEAN,STDDEV,MIN,MAX,CILOWER,CIUPPER,MEDIAN,STDERR")
        ' The quantile outputs of this call fill the CILOWER and CIUPPER columns, and msg.Count
        ' fills NFADEOUT.
        msg.InputData(FadeOutTime, True, 0.025)
        ' The no-data marker is assigned after InputData has already run on this array.
        msg.NoDataValue = -1
        streamwriter.WriteLine(Iters & "," & msg.Count & "," & msg.Mean & "," & msg.StdDev & "," & msg.Minimum & "," & msg.Maximum & "," & msg.QuantileLower & "," & msg.QuantileUpper & "," & msg.Median & "," & msg.StdErr)
        streamwriter.Close()
        streamwriter = Nothing
        stream.Close()
        stream = Nothing


        stream = New FileStream(sOutFolder & "\extinction" & sSuffix & ".csv", FileMode.Create)
        streamwriter = New StreamWriter(stream)
        streamwriter.WriteLine("ITERS,NEXTINCT,MEAN,STDDEV,MIN,MAX,CILOWER,CIUPPER,MEDIAN,STDERR")
        ' Same statistics as the fade-out row, computed over ExtinctionTime; msg.Count fills
        ' NEXTINCT.
        msg.InputData(ExtinctionTime, True, 0.025)
        msg.NoDataValue = -1
        streamwriter.WriteLine(Iters & "," & msg.Count & "," & msg.Mean & "," & msg.StdDev & "," & msg.Minimum & "," & msg.Maximum & "," & msg.QuantileLower & "," & msg.QuantileUpper & "," & msg.Median & "," & msg.StdErr)
        streamwriter.Close()
        streamwriter = Nothing
        stream.Close()
        stream = Nothing


        'write adjusted fade-out and extinction proportion
        stream = New FileStream(sOutFolder & "\fadeextprop" & sSuffix & ".csv", FileMode.Create)
        streamwriter = New StreamWriter(stream)
        streamwriter.WriteLine("TIME,FADEOUT,EXTINCT")

        'write one output file for each time step
        For j = 0 To SimTime.GetUpperBound(0)
            ' One row per time step, pairing FadeOutProp(j) and ExtinctionProp(j) with SimTime(j).
            streamwriter.WriteLine(SimTime(j) & "," & FadeOutProp(j) & "," & ExtinctionProp(j))
        Next j
        streamwriter.Close()
        streamwriter = Nothing
        stream.Close()
        stream = Nothing

        stream = New FileStream(sOutFolder & "\iterstats" & sSuffix & ".csv", FileMode.Create)
        streamwriter = New StreamWriter(stream)
        streamwriter.WriteLine("ITER,FADEOUT,EXTINCT,TRANSMISSIONS,EXTERNALINFCNT,MAXI,TIMETOMAXI")

        'write one output file for each iteration
        For i = 0 To Iters - 1
            ' ITER is one-based, so array index i appears as i + 1; all seven columns come from
            ' arrays indexed by iteration.
            streamwriter.WriteLine((i + 1) & "," & FadeOutTime(i) & "," & ExtinctionTime(i) & "," & TransCnt(i) & "," & ExtInf(i) & "," & MaxI(i) & "," & TimeToMaxI(i))
        Next i
        streamwriter.Close()
        streamwriter = Nothing
        stream.Close()
        stream = Nothing

    End Sub


End Class
End Namespace
