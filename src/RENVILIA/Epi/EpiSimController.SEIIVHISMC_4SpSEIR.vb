' Runs stochastic epidemic simulations for the controller in three ways. One is a staged particle
' fit, run over one stage per tolerance. Each candidate draws a rate parameter rho and a model
' number, and gets beta from a cubic in rho. Many outbreaks are simulated, their transmission
' counts become a detection-thinned size histogram through the R engine held in
' Initialization.G_RI, and the candidate is kept if its squared distance to the observed histogram
' is within the stage's tolerance. Stage 0 samples from the prior, while later stages resample,
' perturb and reweight the previous stage's particles; every stage is written to CSV. The other
' two functions run a fixed number of spatial or grouped simulations, fill the controller's shared
' per-iteration arrays (TransCnt, MaxI and others) and write a summary CSV.
Imports System.IO

Namespace RENVILIA.Epi
    Partial Friend Class EpiSimController
        Inherits BTProgressMonitor


#Region " Private class members "

#End Region

#Region "Model"

        '***********************************************************************
        'SEIIV

        Friend Function RunSEIIVHISMC_4(ByVal NParticles As Integer, ByVal Epsilon() As Double, ByVal ObsOutbreaks() As Double, ByVal Birth As Double, ByVal Death As Double, ByVal Expos As Double, ByVal Infec As Double, ByVal InfecHI As Double, ByVal MinRho As Double, ByVal MaxRho As Double, ByVal KRho As Double, ByVal HIModel As Integer, ByVal nS As Integer, ByVal nE As Integer, ByVal nI As Integer, ByVal ExternalInfection As Double, ByVal RPhi As Double, ByVal sOutPrefix As String, ByVal Detection As Double, ByVal Coeff() As Double) As Integer
            ' Returns the number of particles accepted in the last stage reached, or 0 when
            ' cancelled or after a caught exception. Epsilon holds one tolerance per stage. Coeff
            ' must hold at least 20 values, four cubic coefficients for each model number 1 to 5.
            ' The class fields Iters, EStages, IStages and sOutFolder are read here, and TransCnt
            ' is overwritten for each candidate.
            Dim dBeta As Double
            Dim iPart, iSel As Integer
            Dim nEvents As Long
            Dim bRandomModel As Boolean
            Dim dFit, dRho As Double
            Dim dDens() As Double
            Dim fs As FileStream = Nothing
            Dim iIdx, iIter, iAttempts As Integer
            Dim iStage As Integer
            Dim dParticles(,,) As Double
            Dim dWeights(,) As Double
            Dim dSum, dTerm As Double
            Dim rng As GardaTia.RENVILIA.Math.RandomNumberGenerator
            Dim robj As Object
            Dim sExtra As String
            Dim dRand As Double
            Dim nStages As Integer
            Dim sim As EpiStochSimSEIIVHI
            Dim dCum As Double
            Dim sw As StreamWriter = Nothing
            Dim fsInit As FileStream = Nothing
            Dim swInit As StreamWriter = Nothing
            Dim dPartDens(,) As Double

            rng = New GardaTia.RENVILIA.Math.RandomNumberGenerator
            bRandomModel = False
            ' A positive HIModel fixes the model for every draw. Zero or negative makes stage 0
            ' draw a model number from 1 to 5 for each candidate, and later stages inherit the
            ' parent's model.
            If HIModel > 0 Then
                bRandomModel = False
            Else
                bRandomModel = True
            End If
            ' Standard normal generator; later stages scale its values by KRho to perturb rho.
            rng.SetDistributionNormal(0, 1)
            sExtra = ""
            Dim iTransModel, iP As Integer
            ' Uniform prior density of rho on [MinRho, MaxRho], used as the numerator of
            ' later-stage weights; e.g., MinRho 0 and MaxRho 2 give 0.5.
            Dim dPrior As Double = 1 / (MaxRho - MinRho)
            ReDim dDens(nS + 1)
            ' The transmission model stays 1 throughout and is only recorded in the particle store
            ' and CSV.
            iTransModel = 1
            robj = Nothing
            Try
                StatusMessage = "Simulating..."
                sim = New EpiStochSimSEIIVHI
                ' The stage count is one more than Epsilon's upper bound: three tolerances give
                ' stages 0, 1 and 2.
                nStages = Epsilon.GetUpperBound(0)
                ' dParticles is (field, particle, stage) with fields 0 model, 1 rho, 2 fit, 3
                ' transmission model, 4 beta. dWeights is (particle, stage). dPartDens keeps only
                ' the current stage's first five bin densities per particle.
                ReDim dParticles(5, NParticles - 1, nStages)
                ReDim dWeights(NParticles - 1, nStages)
                ReDim dPartDens(4, NParticles - 1)
                ' Defines an R helper that thins a transmission count with one binomial draw at
                ' the detection probability. prob and n stay in the R session for every candidate,
                ' and n is nS + 1, the divisor that turns detected counts into fractions.
                Initialization.G_RI.EvaluateNoReturn("resamp <- function(size, prob){ return(rbinom(n=1, size=size, prob=prob)) }")
                Initialization.G_RI.SetSymbol("prob", Detection, "")
                Initialization.G_RI.SetSymbol("n", nS + 1, "")
                ' The R histogram below has 100 bins of width 0.01 on [0,1]. Padding the observed
                ' profile with zeros to 100 entries makes the fit loop cover every bin.
                If ObsOutbreaks.GetUpperBound(0) < 100 Then
                    ReDim Preserve ObsOutbreaks(99)
                End If
                For iStage = 0 To nStages
                    Me.StatusMessage = "SMC stage " & (iStage + 1) & " of " & (nStages + 1) & "..."
                    ' Each stage gets its own CSV, numbered from 1; FileMode.Create overwrites an
                    ' existing file.
                    fs = New FileStream(sOutFolder & "\" & sOutPrefix & "_stage" & (iStage + 1) & "_particles.csv", FileMode.Create)
                    sw = New StreamWriter(fs)
                    sw.WriteLine("PARTICLEID,HIMODEL,RHO,TRANSMODEL,BETA,WEIGHT,FIT,DENS1,DENS2,DENS3,DENS4,DENS5")
                    iPart = 0
                    iAttempts = 0
                    ' Stage 0 samples from the prior. Every attempt is logged to the
                    ' initial-sample CSV, and accepted particles all share weight 1/NParticles.
                    If iStage = 0 Then
                        iIdx = 1
                        fsInit = Nothing
                        swInit = Nothing
                        fsInit = New FileStream(sOutFolder & "\" & sOutPrefix & "_initialsample.csv", FileMode.Create)
                        swInit = New StreamWriter(fsInit)
                        swInit.WriteLine("SAMPLEID,HIMODEL,KAPPA,TRANSMODEL,BETA,WEIGHT,FIT")
                        For iP = 0 To NParticles - 1
                            dWeights(iP, 0) = 1 / NParticles
                        Next
                        ' Draws repeat until NParticles are accepted. iAttempts counts draws since
                        ' the last acceptance, and reaching G_MAX_ATTEMPTS ends the stage loop.
                        Do While iPart <> NParticles
                            InformProgress(CInt((iPart + 1) * 100 / NParticles))
                            ' Rho is uniform on [MinRho, MaxRho); e.g., MinRho 0.1, MaxRho 0.5 and
                            ' a draw of 0.25 give 0.2.
                            dRho = Initialization.G_MASTER_RANDOM.NextDouble() * (MaxRho - MinRho) + MinRho
                            If bRandomModel Then
                                ' NextDouble is below 1, so Int(x*5)+1 lies in 1..5; the check
                                ' below also holds the value at 5.
                                HIModel = CInt(Int(Initialization.G_MASTER_RANDOM.NextDouble() * 5) + 1)
                                If HIModel = 6 Then
                                    HIModel = 5
                                End If
                            End If
                            ' Beta is a cubic in rho using model m's block Coeff(4(m-1)) to
                            ' Coeff(4(m-1)+3). E.g., model 2 with Coeff(4..7) = 1, 2, 0, 0 and rho
                            ' 0.2 gives 1 + 0.4 = 1.4. Any other model number leaves beta
                            ' unchanged from before.
                            Select Case HIModel
                                Case 1
                                    dBeta = Coeff(0) + dRho * Coeff(1) + dRho ^ 2 * Coeff(2) + dRho ^ 3 * Coeff(3)
                                Case 2
                                    dBeta = Coeff(4) + dRho * Coeff(5) + dRho ^ 2 * Coeff(6) + dRho ^ 3 * Coeff(7)
                                Case 3
                                    dBeta = Coeff(8) + dRho * Coeff(9) + dRho ^ 2 * Coeff(10) + dRho ^ 3 * Coeff(11)
                                Case 4
                                    dBeta = Coeff(12) + dRho * Coeff(13) + dRho ^ 2 * Coeff(14) + dRho ^ 3 * Coeff(15)
                                Case 5
                                    dBeta = Coeff(16) + dRho * Coeff(17) + dRho ^ 2 * Coeff(18) + dRho ^ 3 * Coeff(19)
                            End Select
                            ' Runs Iters independent simulations with identical parameters, a
                            ' fresh object each time; each stored count is the simulated
                            ' transmission count plus one.
                            ReDim TransCnt(Iters - 1)
                            For iIter = 0 To Iters - 1
                                sim = New EpiStochSimSEIIVHI
                                sim.InitializePopulation(nS, nE, nI)
                                sim.InitializeRates(Birth, Death, Expos, Infec, InfecHI, dBeta, RPhi, dRho, ExternalInfection)
                                sim.SetNStages(EStages, IStages)
                                nEvents += sim.Calculate(HIModel, 1)
                                TransCnt(iIter) = sim.SimulationTransmissionCount + 1
                                Application.DoEvents()
                            Next
                            ' In R, each count is binomially thinned, zeros are dropped, the rest
                            ' are divided by n, and hist returns per-bin densities that sum to 100
                            ' (count over total times width 0.01). E.g., with nS 99, a thinned
                            ' count of 5 becomes 0.05 and lands in the fifth bin.
                            Initialization.G_RI.SetSymbol("ssz", TransCnt, "")
                            Initialization.G_RI.EvaluateNoReturn("tmp1 <- sapply(ssz, resamp, prob=prob)")
                            Initialization.G_RI.EvaluateNoReturn("tmp2 <- tmp1[tmp1>0]/n")
                            Initialization.G_RI.EvaluateNoReturn("tmp3 <- hist(tmp2, breaks=seq(0,1,0.01), plot=F)")
                            Initialization.G_RI.EvaluateNoReturn("spr <- tmp3$density")
                            Initialization.G_RI.GetSymbol("spr", robj, True)
                            ' If R returns nothing, a message box is shown and the previous dDens
                            ' is used for the fit.
                            If robj IsNot Nothing Then
                                dDens = CType(robj, Double())
                            Else
                                MsgBox("robj is nothing", MsgBoxStyle.OkOnly)
                            End If
                            ' The fit is the sum of squared differences between observed and
                            ' simulated bin densities over all 100 entries; smaller is closer.
                            dFit = 0
                            For iIter = 0 To ObsOutbreaks.GetUpperBound(0)
                                dFit += (ObsOutbreaks(iIter) - dDens(iIter)) ^ 2
                            Next
                            ' Every attempt is logged, accepted or not; the weight column reads
                            ' the slot of the next particle to be accepted, which is 1/NParticles
                            ' in stage 0.
                            swInit.WriteLine(iIdx & "," & HIModel & "," & dRho & "," & iTransModel & "," & dBeta & "," & dWeights(iPart, iStage) & "," & dFit)
                            iIdx = iIdx + 1
                            ' Accepted only within this stage's tolerance; the stage CSV row also
                            ' carries the first five bin densities.
                            If dFit <= Epsilon(iStage) Then
                                dParticles(0, iPart, iStage) = HIModel
                                dParticles(1, iPart, iStage) = dRho
                                dParticles(2, iPart, iStage) = dFit
                                dParticles(3, iPart, iStage) = iTransModel
                                dParticles(4, iPart, iStage) = dBeta
                                sw.WriteLine(iPart & "," & HIModel & "," & dRho & "," & iTransModel & "," & dBeta & "," & dWeights(iPart, iStage) & "," & dFit & "," & dDens(0) & "," & dDens(1) & "," & dDens(2) & "," & dDens(3) & "," & dDens(4))
                                iAttempts = 0
                                iPart += 1
                            End If
                            ' Exit For leaves the whole stage loop, so later stages are skipped
                            ' and the function returns the count accepted so far. The Finally
                            ' block closes the files still open.
                            If iAttempts = Initialization.G_MAX_ATTEMPTS Then
                                MsgLog.AddMessage("The maximum allowable number of attempts (" & Initialization.G_MAX_ATTEMPTS & ") to generate a sample has been reached without a sample being generated. Quiting program. Try using larger values of epsilon.", SEMessageType.mtError)
                                Exit For
                            End If
                            Application.DoEvents()
                            ' Checked once per attempt; cancelling returns 0, and Finally closes
                            ' any open writers.
                            If Initialization.G_CANCEL_ALL_PROCESSING Then
                                Return 0
                            End If
                            iAttempts += 1
                        Loop
                        swInit.Close()
                        swInit = Nothing
                        fsInit.Close()
                        fsInit = Nothing
                    Else
                        ' Later stages pick a parent from the previous stage's normalized weights,
                        ' perturb its rho and keep its model number.
                        Do While iPart <> NParticles
                            InformProgress(CInt((iPart + 1) * 100 / NParticles))
                            ' Inverse-cumulative selection: with weights 0.2, 0.5, 0.3 and a draw
                            ' of 0.6, the running sum first reaches 0.6 at 0.7, so index 1 is
                            ' chosen. If rounding keeps the sum below the draw, iSel keeps its
                            ' earlier value.
                            dRand = Initialization.G_MASTER_RANDOM.NextDouble()
                            dCum = 0
                            For iP = 0 To NParticles - 1
                                dCum += dWeights(iP, iStage - 1)
                                If dCum >= dRand Then
                                    iSel = iP
                                    Exit For
                                End If
                            Next
                            ' The sentinel -1 enters the loop. The parent's rho plus KRho times a
                            ' standard normal is redrawn until it lies within [MinRho, MaxRho].
                            dRho = -1
                            dBeta = -1
                            Do Until dRho >= MinRho AndAlso dRho <= MaxRho
                                dRho = dParticles(1, iSel, iStage - 1) + rng.NextValue() * KRho
                            Loop
                            ' The model number, stored as a Double, is truncated back to an
                            ' integer. Since it comes from the parent, a model absent from the
                            ' previous stage cannot appear in this one.
                            HIModel = CInt(Int(dParticles(0, iSel, iStage - 1)))
                            Select Case HIModel
                                Case 1
                                    dBeta = Coeff(0) + dRho * Coeff(1) + dRho ^ 2 * Coeff(2) + dRho ^ 3 * Coeff(3)
                                Case 2
                                    dBeta = Coeff(4) + dRho * Coeff(5) + dRho ^ 2 * Coeff(6) + dRho ^ 3 * Coeff(7)
                                Case 3
                                    dBeta = Coeff(8) + dRho * Coeff(9) + dRho ^ 2 * Coeff(10) + dRho ^ 3 * Coeff(11)
                                Case 4
                                    dBeta = Coeff(12) + dRho * Coeff(13) + dRho ^ 2 * Coeff(14) + dRho ^ 3 * Coeff(15)
                                Case 5
                                    dBeta = Coeff(16) + dRho * Coeff(17) + dRho ^ 2 * Coeff(18) + dRho ^ 3 * Coeff(19)
                            End Select
                            ReDim TransCnt(Iters - 1)
                            ' dDens is reset for each candidate, so a missing R result leaves
                            ' zeros.
                            ReDim dDens(nS + 1)
                            For iIter = 0 To Iters - 1
                                sim = New EpiStochSimSEIIVHI
                                sim.InitializePopulation(nS, nE, nI)
                                sim.InitializeRates(Birth, Death, Expos, Infec, InfecHI, dBeta, RPhi, dRho, ExternalInfection)
                                sim.SetNStages(EStages, IStages)
                                nEvents += sim.Calculate(HIModel, 1)
                                TransCnt(iIter) = sim.SimulationTransmissionCount + 1
                            Next
                            Initialization.G_RI.SetSymbol("ssz", TransCnt, "")
                            Initialization.G_RI.EvaluateNoReturn("tmp1 <- sapply(ssz, resamp, prob=prob)")
                            Initialization.G_RI.EvaluateNoReturn("tmp2 <- tmp1[tmp1>0]/n")
                            Initialization.G_RI.EvaluateNoReturn("tmp3 <- hist(tmp2, breaks=seq(0,1,0.01), plot=F)")
                            Initialization.G_RI.EvaluateNoReturn("spr <- tmp3$density")
                            Initialization.G_RI.GetSymbol("spr", robj, True)
                            If robj IsNot Nothing Then
                                dDens = CType(robj, Double())
                            Else
                                MsgBox("robj is nothing", MsgBoxStyle.OkOnly)
                            End If
                            dFit = 0
                            For iIter = 0 To ObsOutbreaks.GetUpperBound(0)
                                dFit += (ObsOutbreaks(iIter) - dDens(iIter)) ^ 2
                            Next
                            ' Same acceptance test as stage 0, against this stage's tolerance.
                            If dFit <= Epsilon(iStage) Then
                                dParticles(0, iPart, iStage) = HIModel
                                dParticles(1, iPart, iStage) = dRho
                                dParticles(2, iPart, iStage) = dFit
                                dParticles(3, iPart, iStage) = iTransModel
                                dParticles(4, iPart, iStage) = dBeta
                                ' Only the first five bin densities are kept, for the stage CSV.
                                For iIter = 0 To 4
                                    dPartDens(iIter, iPart) = dDens(iIter)
                                Next
                                ' The weight is the prior density over the previous stage's
                                ' weighted normal kernel density at the new rho, with sd KRho.
                                ' E.g., two parents of weight 0.5, both at the new rho, with KRho
                                ' 1 give a sum of about 0.399, so with prior 0.5 the weight is
                                ' about 1.25.
                                dSum = 0
                                For iP = 0 To NParticles - 1
                                    dTerm = dWeights(iP, iStage - 1) * GardaTia.RENVILIA.Math.MathFunctions.DensityNormalDistribution(dParticles(1, iP, iStage - 1), dParticles(1, iPart, iStage), KRho)
                                    dSum += dTerm
                                Next
                                dWeights(iPart, iStage) = dPrior / dSum
                                iAttempts = 0
                                iPart += 1
                            End If
                            If iAttempts = Initialization.G_MAX_ATTEMPTS Then
                                MsgLog.AddMessage("The maximum allowable number of attempts (" & Initialization.G_MAX_ATTEMPTS & ") to generate a sample has been reached without a sample being generated. Quiting program. Try using larger values of epsilon.", SEMessageType.mtError)
                                Exit For
                            End If
                            Application.DoEvents()
                            If Initialization.G_CANCEL_ALL_PROCESSING Then
                                Return 0
                            End If
                            iAttempts += 1
                        Loop
                        ' Normalizing to a total of 1 lets the next stage pick parents with one
                        ' uniform draw; raw weights 1.0 and 3.0 become 0.25 and 0.75.
                        dSum = 0
                        For iP = 0 To NParticles - 1
                            dSum += dWeights(iP, iStage)
                        Next
                        For iP = 0 To NParticles - 1
                            dWeights(iP, iStage) = dWeights(iP, iStage) / dSum
                        Next
                        ' Later-stage rows are written only after normalization, so the weights in
                        ' that CSV sum to 1.
                        For iPart = 0 To NParticles - 1
                            sExtra = ""
                            For iP = 6 To dParticles.GetUpperBound(0)
                                sExtra = sExtra & "," & dParticles(iP, iPart, iStage)
                            Next
                            sw.WriteLine(iPart & "," & dParticles(0, iPart, iStage) & "," & dParticles(1, iPart, iStage) & "," & dParticles(3, iPart, iStage) & "," & dParticles(4, iPart, iStage) & "," & dWeights(iPart, iStage) & "," & dParticles(2, iPart, iStage) & "," & dPartDens(0, iPart) & "," & dPartDens(1, iPart) & "," & dPartDens(2, iPart) & "," & dPartDens(3, iPart) & "," & dPartDens(4, iPart))
                        Next
                    End If
                    ' Closing each stage's writer flushes its CSV before the next stage opens a
                    ' new file.
                    sw.Close()
                    sw = Nothing
                    fs.Close()
                    fs = Nothing
                Next
                ' Messages from sim, the last simulation object created, are copied to the
                ' controller's log, and an error sets bErrorCondition.
                For iIdx = 0 To sim.MsgLog.MessageCount - 1
                    MsgLog.AddMessage(sim.MsgLog.MessageText(iIdx), sim.MsgLog.MessageType(iIdx))
                    If sim.MsgLog.MessageType(iIdx) = SEMessageType.mtError Then
                        bErrorCondition = True
                    End If
                Next
                MsgLog.AddMessage("Simulations complete", SEMessageType.mtMessage)
                sim = Nothing
                Return iPart
            Catch ex As Exception
                ' The exception is reported to the user, then Finally closes the writers and the
                ' function returns 0.
                Initialization.ShowErrorMessage(ex)
            Finally
                InformProgress(0)
                ' Closes writers left open by an early exit, cancellation or exception; errors
                ' while closing are ignored.
                If sw IsNot Nothing Then
                    Try
                        sw.Close()
                        sw = Nothing
                        fs.Close()
                        fs = Nothing
                    Catch ex As Exception
                    End Try
                End If
                If swInit IsNot Nothing Then
                    Try
                        swInit.Close()
                        swInit = Nothing
                        fsInit.Close()
                        fsInit = Nothing
                    Catch ex As Exception
                    End Try
                End If
            End Try
            ' Reached only after a caught exception.
            Return 0
        End Function

        ''' <summary>
        ''' Runs Iters spatial simulations with identical rates on a population read from PopFile
        ''' within the given bounds. It returns Iters on a full run, the stopping index if an error
        ''' ends the loop, or 0 if cancelled. Results go to the shared per-iteration arrays and a
        ''' summary CSV.
        ''' </summary>
        Friend Function RunSpSEIRV(ByVal Birth As Double, ByVal Death As Double, ByVal Expos As Double, ByVal Infec As Double, ByVal Beta As Double, ByVal Eps As Double, ByVal Nt As Double, ByVal Kappa As Double, ByVal XMin As Double, ByVal XMax As Double, ByVal YMin As Double, ByVal YMax As Double, ByVal ExternalInfection As Double, ByVal Rho As Double, ByVal PopFile As String, ByVal PopCnt As Integer, ByVal VStages As Integer, ByVal StepIntvl As Double) As Integer
            Dim nEvents As Long
            ' ReDim without Preserve resizes and zeroes each result array to one slot per
            ' iteration.
            ReDim FadeOutTime(Iters - 1)
            ReDim ExtinctionTime(Iters - 1)
            ReDim TransCnt(Iters - 1)
            Dim iIter, iMsg As Integer
            Dim ObCnt() As Integer
            Dim ObDur() As Double
            Dim ObPopCnt() As Integer
            Dim sim As EpiStochSimSpSEIRV
            Dim TransBetween(Iters - 1) As Integer
            ReDim MaxI(Iters - 1)
            ReDim TimeToMaxI(Iters - 1)
            ReDim ObCnt(Iters - 1)
            ReDim ObPopCnt(Iters - 1)
            ReDim ObDur(Iters - 1)
            ' These class flags are cleared before the run starts.
            bS = False
            bE = False
            bI = False
            bN = False
            Try
                StatusMessage = "Simulating..."
                For iIter = 0 To Iters - 1
                    InformProgress(CInt((iIter + 1) * 100 / Iters))
                    ' A fresh object per iteration keeps runs independent. Only the first
                    ' iteration writes full output, while WriteData runs for every iteration with
                    ' a 1-based number.
                    sim = New EpiStochSimSpSEIRV(PopCnt, EStages, IStages, VStages, StepIntvl)
                    sim.SetOutputFolder(sOutFolder)
                    sim.SetPopulationData(PopFile, XMin, XMax, YMin, YMax)
                    sim.InitializeRates(Birth, Death, Expos, Infec, Beta, Eps, Nt, Rho, Kappa, ExternalInfection)
                    nEvents += sim.Calculate()
                    If iIter = 0 Then
                        sim.WriteOutput()
                    End If
                    FadeOutTime(iIter) = sim.SimulationTimeToFirstFadeout
                    ExtinctionTime(iIter) = sim.SimulationTimeToExtinction
                    TransCnt(iIter) = sim.SimulationTransmissionCountWithinPop
                    TransBetween(iIter) = sim.SimulationTransmissionCountBetween
                    MaxI(iIter) = sim.SimulationMaximumInfectious
                    TimeToMaxI(iIter) = sim.SimulationTimeToMaxInfectious
                    ObCnt(iIter) = sim.SimulationOutbreakCount
                    ObPopCnt(iIter) = sim.SimulationOutbreakPopulationCount
                    ObDur(iIter) = CDbl(sim.SimulationOutbreakMeanDuration)
                    sim.WriteData(iIter + 1)
                    ' An error in this run's log stops further iterations, but only after its
                    ' results are stored.
                    For iMsg = 0 To sim.MsgLog.MessageCount - 1
                        MsgLog.AddMessage(sim.MsgLog.MessageText(iMsg), sim.MsgLog.MessageType(iMsg))
                        If sim.MsgLog.MessageType(iMsg) = SEMessageType.mtError Then
                            bErrorCondition = True
                        End If
                    Next
                    If bErrorCondition Then
                        Exit For
                    End If
                    Application.DoEvents()
                    If Initialization.G_CANCEL_ALL_PROCESSING Then
                        Return 0
                    End If
                    sim = Nothing
                Next
                Dim fs As FileStream
                Dim sw As StreamWriter
                ' The summary has one row per planned iteration, so after an early stop the later
                ' rows hold the zeros left by ReDim. Columns after the first two are joined with a
                ' comma and a space.
                fs = New FileStream(sOutFolder & "\mpsummary" & sSuffix & ".csv", FileMode.Create)
                sw = New StreamWriter(fs)
                sw.WriteLine("ITER,MPTRANSW,MPTRANSB,MPFADEOUT,MPMAXI,MPMAXITIME,OBCNT,OBPOPCNT,OBDUR")
                For iIter = 0 To Iters - 1
                    sw.WriteLine((iIter + 1) & "," & TransCnt(iIter) & ", " & TransBetween(iIter) & ", " & FadeOutTime(iIter) & ", " & MaxI(iIter) & ", " & TimeToMaxI(iIter) & ", " & ObCnt(iIter) & ", " & ObPopCnt(iIter) & ", " & ObDur(iIter))
                Next
                sw.Close()
                sw = Nothing
                fs.Close()
                fs = Nothing
                MsgLog.AddMessage(nEvents & " events simulated", SEMessageType.mtMessage)
                sim = Nothing
                ' After a full loop, iIter is Iters, because a For variable ends one step past its
                ' limit.
                Return iIter
            Catch ex As Exception
                ' Rethrown for the caller; Finally still resets the progress display.
                Throw
            Finally
                InformProgress(0)
            End Try
        End Function

        ''' <summary>
        ''' Same loop as RunSpSEIRV, but the population comes from GroupSizes and the rates include
        ''' Mu. bR0 switches every iteration to CalculateR0. It returns Iters, the stopping index or
        ''' 0 in the same cases.
        ''' </summary>
        Friend Function RunSpSEIRThesis1(ByVal Birth As Double, ByVal Death As Double, ByVal Expos As Double, ByVal Infec As Double, ByVal Beta As Double, ByVal Eps As Double, ByVal Nt As Double, ByVal Kappa As Double, ByVal ExternalInfection As Double, ByVal GroupSizes() As Integer, ByVal Mu As Double, ByVal Rho As Double, ByVal PopCnt As Integer, ByVal VStages As Integer, ByVal StepIntvl As Double, Optional ByVal bR0 As Boolean = False) As Integer
            Dim nEvents As Long
            ReDim FadeOutTime(Iters - 1)
            ReDim ExtinctionTime(Iters - 1)
            ReDim TransCnt(Iters - 1)
            Dim iIter, iMsg As Integer
            Dim ObCnt() As Integer
            Dim ObDur() As Double
            Dim ObPopCnt() As Integer
            Dim sim As EpiStochSimSpSEIRThesis1
            Dim TransBetween(Iters - 1) As Integer
            ReDim MaxI(Iters - 1)
            ReDim TimeToMaxI(Iters - 1)
            ReDim ObCnt(Iters - 1)
            ReDim ObPopCnt(Iters - 1)
            ReDim ObDur(Iters - 1)
            bS = False
            bE = False
            bI = False
            bN = False
            Try
                StatusMessage = "Simulating..."
                For iIter = 0 To Iters - 1
                    InformProgress(CInt((iIter + 1) * 100 / Iters))
                    sim = New EpiStochSimSpSEIRThesis1(PopCnt, EStages, IStages, VStages, StepIntvl)
                    sim.SetOutputFolder(sOutFolder)
                    sim.SetPopulationData(GroupSizes)
                    sim.InitializeRates(Birth, Death, Expos, Infec, Beta, Eps, Nt, Rho, Kappa, Mu, ExternalInfection)
                    If bR0 Then
                        nEvents += sim.CalculateR0()
                    Else
                        nEvents += sim.Calculate()
                    End If
                    If iIter = 0 Then
                        sim.WriteOutput()
                    End If
                    FadeOutTime(iIter) = sim.SimulationTimeToFirstFadeout
                    ExtinctionTime(iIter) = sim.SimulationTimeToExtinction
                    TransCnt(iIter) = sim.SimulationTransmissionCountWithinPop
                    TransBetween(iIter) = sim.SimulationTransmissionCountBetween
                    MaxI(iIter) = sim.SimulationMaximumInfectious
                    TimeToMaxI(iIter) = sim.SimulationTimeToMaxInfectious
                    ObCnt(iIter) = sim.SimulationOutbreakCount
                    ObPopCnt(iIter) = sim.SimulationOutbreakPopulationCount
                    ObDur(iIter) = CDbl(sim.SimulationOutbreakMeanDuration)
                    sim.WriteData(iIter + 1)
                    For iMsg = 0 To sim.MsgLog.MessageCount - 1
                        MsgLog.AddMessage(sim.MsgLog.MessageText(iMsg), sim.MsgLog.MessageType(iMsg))
                        If sim.MsgLog.MessageType(iMsg) = SEMessageType.mtError Then
                            bErrorCondition = True
                        End If
                    Next
                    If bErrorCondition Then
                        Exit For
                    End If
                    Application.DoEvents()
                    If Initialization.G_CANCEL_ALL_PROCESSING Then
                        Return 0
                    End If
                    sim = Nothing
                Next
                Dim fs As FileStream
                Dim sw As StreamWriter
                fs = New FileStream(sOutFolder & "\gssummary" & sSuffix & ".csv", FileMode.Create)
                sw = New StreamWriter(fs)
                ' Adds a total column, the sum of within and between counts; 12 within and 3
                ' between give 15.
                sw.WriteLine("ITER,GSTRANSW,GSTRANSB,GSTRANS,GSFADEOUT,GSMAXI,GSMAXITIME,OBCNT,OBPOPCNT,OBDUR")
                For iIter = 0 To Iters - 1
                    sw.WriteLine((iIter + 1) & "," & TransCnt(iIter) & ", " & TransBetween(iIter) & "," & (TransCnt(iIter) + TransBetween(iIter)) & ", " & FadeOutTime(iIter) & ", " & MaxI(iIter) & ", " & TimeToMaxI(iIter) & ", " & ObCnt(iIter) & ", " & ObPopCnt(iIter) & ", " & ObDur(iIter))
                Next
                sw.Close()
                sw = Nothing
                fs.Close()
                fs = Nothing
                MsgLog.AddMessage(nEvents & " events simulated", SEMessageType.mtMessage)
                sim = Nothing
                Return iIter
            Catch ex As Exception
                ' Rethrown for the caller; Finally resets the progress display.
                Throw
            Finally
                InformProgress(0)
            End Try
        End Function

#End Region


    End Class
End Namespace
