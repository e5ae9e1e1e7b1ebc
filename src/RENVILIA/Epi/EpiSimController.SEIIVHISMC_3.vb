' Runs approximate Bayesian computation by sequential Monte Carlo for a stochastic SEIIVHI
' outbreak model, estimating rho, beta and the HI model index against an observed 100-bin density
' vector. Each stage draws candidate parameters: in stage 0 from uniform priors, in later stages
' by resampling the previous stage's weighted particles and perturbing them with a truncated
' Gaussian kernel. For each candidate it runs Me.Iters simulations and turns their transmission
' counts into a detected-fraction histogram through the R session in G_RI. A candidate is kept
' when its summed squared distance to ObsOutbreaks is at most that stage's Epsilon, and this
' repeats until NParticles are kept. Particles are stored in M and weights in W, both indexed by
' stage, so a stage reads only the previous stage's slice; each stage writes a particle CSV, and
' stage 0 also logs every candidate.
Imports GardaTia.Core.Classes
Imports GardaTia.Core.Delegates
Imports GardaTia.Core.DataStructures

Imports GardaTia.RENVILIA.Math
Imports System.IO
Namespace RENVILIA.Epi
Partial Class EpiSimController
    Inherits BTProgressMonitor


    Friend Function RunSEIIVHISMC_3(ByVal NParticles As Integer, ByVal Epsilon() As Double, _
                        ByVal ObsOutbreaks() As Double, ByVal Birth As Double, ByVal Death As Double, _
                        ByVal Expos As Double, ByVal Infec As Double, ByVal InfecHI As Double, _
                        ByVal MinRho As Double, ByVal MaxRho As Double, ByVal KRho As Double, _
                        ByVal HIModel As Integer, ByVal nS As Integer, _
                        ByVal nE As Integer, ByVal nI As Integer, _
                        ByVal ExternalInfection As Double, ByVal RPhi As Double, _
                        ByVal MinBeta As Double, ByVal MaxBeta As Double, _
                        ByVal KBeta As Double, ByVal sOutPrefix As String, ByVal Detection As Double) As Integer

        ' Standard normal source for the kernel perturbations in later stages; the uniform prior
        ' draws use G_MASTER_RANDOM instead.
        Dim g_PS As New RandomNumberGenerator()
        Dim bStochasticHIModel As Boolean

        bStochasticHIModel = False
        Dim low_transmission_model As Boolean = False
        ' Equal beta bounds mean beta is fixed at MinBeta, so only rho is sampled, perturbed and
        ' weighted.
        If MinBeta <> MaxBeta Then
        Else
            low_transmission_model = True
        End If
        ' A positive HIModel is used as given; zero or below makes each stage-0 candidate draw its
        ' own model from 1 to 5, which later stages inherit unchanged.
        If HIModel > 0 Then
            bStochasticHIModel = False
        Else
            bStochasticHIModel = True
        End If

        g_PS.SetDistributionNormal(0, 1)

        Dim sParams As String = ""

        Dim k As Integer
        Dim n As Integer
        Dim nIter As Integer
        Dim SimulatedTraj As Double()
        Dim M(,,) As Double
        Dim W(,) As Double

        Dim ParticlesAccepted As Integer
        Dim InitialTransModel As Integer
        Dim dBestFit As Double
        Dim dIProb As Double
        Dim dRho As Double
        Dim dBeta As Double

        Dim E As EpiStochSimSEIIVHI

        Dim dTemp As Double
        Dim nResampledParticle As Integer
        Dim normalization_factor As Double
        ' Density of the uniform prior, used as the numerator of each importance weight. For
        ' example, rho in [0, 2] with fixed beta gives 0.5; adding beta in [0, 4] gives 0.5 * 0.25
        ' = 0.125.
        If low_transmission_model Then
            normalization_factor = 1.0# / (MaxRho - MinRho)
        Else
            normalization_factor = 1.0# / (MaxRho - MinRho) * (1 / (MaxBeta - MinBeta))
        End If

        ' Holds nS + 2 entries until the first R result replaces the array with the 100 histogram
        ' densities.
        ReDim SimulatedTraj(nS + 1)

        InitialTransModel = 1

        Dim NSMCStages As Integer

        Dim LastTransmissionCount As Long

        Dim qValue As Object = Nothing

        Dim ParticleFile As FileStream = Nothing
        Dim ParticleStream As StreamWriter = Nothing
        Dim initialsampleStream As FileStream = Nothing
        Dim initialsampleWriter As StreamWriter = Nothing


        Try
            StatusMessage = "Simulating..."

            Dim ssmp$

            E = New EpiStochSimSEIIVHI

            ' Epsilon holds one tolerance per stage, so an array with bounds 0 to 3 runs four
            ' stages.
            NSMCStages = Epsilon.GetUpperBound(0)

            ' M layout per particle and stage: 0 is HIModel, 1 is rho, 2 is fit, 3 is trans model,
            ' 4 is beta, and 6 to 10 are the densities of later stages.
            ReDim M(10, NParticles - 1, NSMCStages)
            ' W(p, s) is the weight of particle p in stage s; each stage's weights sum to 1 before
            ' the next stage resamples from them.
            ReDim W(NParticles - 1, NSMCStages)

            '1. resample from the model space. We just need to do it once.
            G_RI.EvaluateNoReturn("resamp <- function(size, prob){ return(rbinom(n=1, size=size, prob=prob)) }")
            ' prob (the detection probability) and n (nS + 1, the divisor that turns detected
            ' counts into fractions) are set once and read by every later R evaluation.
            G_RI.SetSymbol("prob", Detection, "")
            G_RI.SetSymbol("n", nS + 1, "")

            ' ReDim Preserve pads the observed vector with zeros up to 100 entries, matching the
            ' 100 histogram bins compared against it.
            If ObsOutbreaks.GetUpperBound(0) < 100 Then
                ReDim Preserve ObsOutbreaks(99)
            End If

            ' Each stage creates its own particle file, numbered from 1, and overwrites any
            ' earlier file with the same name.
            For nStage = 0 To NSMCStages
                'inform the user that we are in stage X
                StatusMessage = "SMC stage " & (nStage + 1) & " of " & (NSMCStages + 1) & "..."

                ParticleFile = New FileStream(sOutFolder & "\" & sOutPrefix & "_stage" & (nStage + 1) & "_particles.csv", FileMode.Create)
                ParticleStream = New StreamWriter(ParticleFile)


                ParticleStream.WriteLine("PARTICLEID,HIMODEL,RHO,TRANSMODEL,BETA,WEIGHT,FIT,DENS1,DENS2,DENS3,DENS4,DENS5")

                ParticlesAccepted = 0
                k = 0

                ' Stage 0 samples from the priors, so every accepted particle keeps the uniform
                ' weight 1/NParticles.
                If nStage = 0 Then

                    '2. generate prior distribution (stage 0) 
                    n = 1

                    initialsampleStream = New FileStream(sOutFolder & "\" & sOutPrefix & "_initialsample.csv", FileMode.Create)
                    initialsampleWriter = New StreamWriter(initialsampleStream)

                    initialsampleWriter.WriteLine("SAMPLEID,HIMODEL,RHO,TRANSMODEL,BETA,WEIGHT,FIT")

                    For nInitialParticles = 0 To NParticles - 1
                        W(nInitialParticles, 0) = 1.0# / CDbl(NParticles)
                    Next

                    ' Loops until NParticles candidates pass Epsilon; k counts the failed tries
                    ' since the last acceptance.
                    While ParticlesAccepted <> NParticles

                        ' Progress percentage: with 3 of 10 accepted this reports (3 + 1) * 100 /
                        ' 10 = 40.
                        Me.InformProgress(CInt(((ParticlesAccepted + 1) * 100) / CDbl(NParticles)))
                        'sample a rho from a uniform prior (should we use the kernel?? We should, around the osbervations!?)
                        dRho = (G_MASTER_RANDOM.NextDouble() * (MaxRho - MinRho)) + MinRho

                        ' In stage 0 rho and beta are uniform draws between their bounds.
                        If low_transmission_model Then
                            dBeta = MinBeta
                        Else
                            dBeta = (G_MASTER_RANDOM.NextDouble() * (MaxBeta - MinBeta)) + MinBeta
                        End If

                        ' Int(u * 5) + 1 maps a uniform draw to 1..5; the next line keeps the
                        ' result at 5 or below.
                        If bStochasticHIModel Then
                            HIModel = Int(G_MASTER_RANDOM.NextDouble() * 5.0#) + 1
                            If HIModel = 6 Then HIModel = 5
                        End If

                        'we need to come up with a simulation here
                        'For each uncertain parameter we'll need to perform a number of monte carlos of some kind
                        ReDim TransCnt(Me.Iters - 1)
                        ' Each of the Me.Iters runs uses a fresh simulator with the same
                        ' parameters, so TransCnt holds independent outcomes for one candidate.
                        For nIter = 0 To Me.Iters - 1

                            E = New EpiStochSimSEIIVHI()
                            'initialize the population
                            E.InitializePopulation(nS, nE, nI)
                            'set the parameters for the system
                            E.InitializeRates(Birth, Death, Expos, Infec, InfecHI, dBeta, RPhi, dRho, ExternalInfection)
                            E.SetNStages(Me.EStages, Me.IStages)

                            LastTransmissionCount = LastTransmissionCount + E.Calculate(HIModel, 1)
                            ' One is added to each run's transmission count before it is used as
                            ' the binomial size in R.
                            TransCnt(nIter) = E.SimulationTransmissionCount + 1

                            Application.DoEvents()
                        Next

                        '3. calculate likelihood

                        'get a histogram sampled for the R vector (random sample). 
                        G_RI.SetSymbol("ssz", TransCnt, "")
                        ' Binomial thinning: each run's count becomes the number detected with
                        ' probability Detection.
                        G_RI.EvaluateNoReturn("tmp1 <- sapply(ssz, resamp, prob=prob)")
                        ' Runs with no detections are dropped, and the rest become fractions of nS
                        ' + 1; for example, 30 detected with nS = 99 gives 0.30.
                        G_RI.EvaluateNoReturn("tmp2 <- tmp1[tmp1>0]/n")
                        ' Breaks from 0 to 1 in steps of 0.01 give 100 bins, and density is count
                        ' / (runs * 0.01), so the densities sum to 100; if every run lands in one
                        ' bin, that bin reads 100.
                        G_RI.EvaluateNoReturn("tmp3 <- hist(tmp2, breaks=seq(0,1,0.01), plot=F)")
                        G_RI.EvaluateNoReturn("spr <- tmp3$density")
                        ' When R returns nothing, SimulatedTraj keeps the previous candidate's
                        ' densities and is scored again.
                        G_RI.GetSymbol("spr", qValue, True)
                        If Not (qValue Is Nothing) Then
                            SimulatedTraj = qValue
                        Else
                            MsgBox("robj is nothing")
                        End If


                        dBestFit = 0.0#
                        ' The distance is the sum of squared differences over all 100 bins,
                        ' compared against this stage's Epsilon.
                        For nIter = 0 To ObsOutbreaks.GetUpperBound(0)
                            dBestFit = dBestFit + ((ObsOutbreaks(nIter) - SimulatedTraj(nIter)) ^ 2)
                        Next
                        'Calculate whether the particle get registered or not

                        initialsampleWriter.WriteLine(CStr(n) & "," & HIModel & "," & _
                                                      dRho & "," & InitialTransModel & "," & _
                                                      dBeta & "," & W(ParticlesAccepted, nStage) & "," & _
                                                      dBestFit)

                        ' Only accepted candidates are stored; rejected ones appear only in the
                        ' initial sample file written above.
                        If dBestFit <= Epsilon(nStage) Then
                            'register the parameters
                            M(0, ParticlesAccepted, nStage) = HIModel
                            M(1, ParticlesAccepted, nStage) = dRho
                            M(2, ParticlesAccepted, nStage) = dBestFit
                            M(3, ParticlesAccepted, nStage) = InitialTransModel
                            M(4, ParticlesAccepted, nStage) = dBeta

                            ParticleStream.WriteLine(ParticlesAccepted & "," & HIModel & "," & _
                                                          dRho & "," & InitialTransModel & "," & _
                                                          dBeta & "," & W(ParticlesAccepted, nStage) & "," & _
                                                          dBestFit & "," & SimulatedTraj(0) & "," & _
                                                          SimulatedTraj(1) & "," & SimulatedTraj(2) & "," & _
                                                          SimulatedTraj(3) & "," & SimulatedTraj(4))

                            k = 0 'reset the magic number
                            ParticlesAccepted = ParticlesAccepted + 1
                        End If
                        ' Too many failed tries in a row logs an error; Exit For leaves the stage
                        ' loop, so the remaining stages are skipped and the method goes on to
                        ' return the count accepted so far.
                        If k = Initialization.G_MAX_ATTEMPTS Then
                            MsgLog.AddMessage("The maximum allowable number of attempts (" & G_MAX_ATTEMPTS & ") to generate a sample has been reached without a sample being generated. Quiting program. Try using larger values of epsilon.", SEMessageType.mtError)
                            'OK, quit
                            Exit For
                        End If
                        Application.DoEvents()
                        ' DoEvents lets pending UI work run between candidates before the cancel
                        ' flag is checked; returning here still runs the Finally block, which
                        ' closes any open files.
                        If (G_CANCEL_ALL_PROCESSING) Then
                            Return 0
                        End If
                        k = k + 1
                    End While
                    ' The initial sample file is closed at the end of stage 0 and is not reopened
                    ' in later stages.
                    initialsampleWriter.Close()
                    initialsampleWriter = Nothing
                    initialsampleStream.Close()
                    initialsampleStream = Nothing

                Else
                    While ParticlesAccepted <> NParticles
                        Me.InformProgress(CInt(((ParticlesAccepted + 1) * 100) / CDbl(NParticles)))

                        'PICK UP RHO FROM the previous distribution
                        'Sample particle p from the set I_p
                        'need to generate a uniform number [0,1]
                        dIProb = G_MASTER_RANDOM.NextDouble()
                        ' Resamples a parent by walking the cumulative previous weights until they
                        ' reach the uniform draw; weights 0.2, 0.5, 0.3 with a draw of 0.6 give
                        ' sums 0.2 and then 0.7, so particle 1 is picked.
                        dTemp = 0.0#
                        For nParticle = 0 To NParticles - 1
                            dTemp = dTemp + W(nParticle, nStage - 1)
                            If (dTemp >= dIProb) Then
                                'pick this particle
                                nResampledParticle = nParticle
                                Exit For
                            End If
                        Next
                        'take rho from thet selected particle and generate a kernel from it.
                        dRho = -1.0#
                        dBeta = -1.0#
                        ' Redraws parent rho plus N(0, KRho) noise until the value lies within
                        ' [MinRho, MaxRho], which gives a Gaussian kernel truncated to the prior
                        ' bounds.
                        While (dRho < MinRho OrElse dRho > MaxRho)
                            dRho = M(1, nResampledParticle, nStage - 1) + (g_PS.NextValue() * KRho)
                        End While
                        If (low_transmission_model) Then
                            dBeta = MinBeta
                        Else
                            ' Beta is perturbed the same way with spread KBeta and kept inside
                            ' [MinBeta, MaxBeta].
                            While (dBeta < MinBeta OrElse dBeta > MaxBeta)
                                dBeta = (M(4, nResampledParticle, nStage - 1) + (g_PS.NextValue() * KBeta))
                            End While
                        End If

                        'pick a HI model (we'll decide not to fiddle with it)
                        HIModel = CInt(Int(M(0, nResampledParticle, nStage - 1)))
                        ' The HI model and transmission model are copied from the parent without
                        ' perturbation, so they take no part in the kernel weights below.
                        InitialTransModel = Int(M(3, nResampledParticle, nStage - 1))

                        'calculate likelihood

                        'acquire the data for a certain parameter values
                        ReDim TransCnt(Me.Iters - 1)
                        ReDim SimulatedTraj(nS + 1)

                        For nIter = 0 To Me.Iters - 1

                            E = New EpiStochSimSEIIVHI

                            'initialize the population
                            E.InitializePopulation(nS, nE, nI)
                            'set the parameters for the system
                            E.InitializeRates(Birth, Death, Expos, Infec, InfecHI, dBeta, RPhi, dRho, ExternalInfection)
                            E.SetNStages(Me.EStages, Me.IStages)

                            LastTransmissionCount = LastTransmissionCount + E.Calculate(HIModel, 1)
                            TransCnt(nIter) = E.SimulationTransmissionCount + 1
                        Next

                        '3. calculate likelihood

                        'get a histogram sampled for the R vector (random sample). 
                        G_RI.SetSymbol("ssz", TransCnt, "")
                        G_RI.EvaluateNoReturn("tmp1 <- sapply(ssz, resamp, prob=prob)")
                        G_RI.EvaluateNoReturn("tmp2 <- tmp1[tmp1>0]/n")
                        G_RI.EvaluateNoReturn("tmp3 <- hist(tmp2, breaks=seq(0,1,0.01), plot=F)")
                        G_RI.EvaluateNoReturn("spr <- tmp3$density")
                        G_RI.GetSymbol("spr", qValue, True)
                        If Not (qValue Is Nothing) Then
                            SimulatedTraj = qValue
                        Else
                            MsgBox("robj is nothing")
                        End If

                        dBestFit = 0.0#
                        ' Same scoring as stage 0: the squared distance between the padded
                        ' observations and the 100 densities.
                        For nIter = 0 To ObsOutbreaks.GetUpperBound(0)
                            dBestFit = dBestFit + ((ObsOutbreaks(nIter) - SimulatedTraj(nIter)) ^ 2)
                        Next

                        If dBestFit <= Epsilon(nStage) Then

                            'save all parameters having passed all checks
                            'register the weights
                            'register the parameters
                            M(0, ParticlesAccepted, nStage) = HIModel
                            M(1, ParticlesAccepted, nStage) = dRho
                            M(2, ParticlesAccepted, nStage) = dBestFit
                            M(3, ParticlesAccepted, nStage) = InitialTransModel
                            M(4, ParticlesAccepted, nStage) = dBeta
                            ' The first five histogram densities go to M fields 6 to 10 and are
                            ' written later as the DENS columns.
                            For nIter = 0 To 4
                                M(6 + nIter, ParticlesAccepted, nStage) = SimulatedTraj(nIter)
                            Next

                            'first, calculate the sum( W_i^p *  K_rho(r_n, r^(i_p)_(t-1))

                            'calculate the sum
                            dTemp = 0
                            ' The denominator is the mixture density of the new particle under the
                            ' previous stage: each old particle's weight times the normal kernel
                            ' density between its rho (and beta) and the new values.
                            For i = 0 To NParticles - 1
                                If (low_transmission_model) Then
                                    dTemp = dTemp + (W(i, nStage - 1) * _
                                                            MathFunctions.DensityNormalDistribution(M(1, i, nStage - 1), _
                                                            M(1, ParticlesAccepted, nStage), _
                                                            KRho))
                                Else
                                    dTemp = dTemp + (W(i, nStage - 1) * _
                                    MathFunctions.DensityNormalDistribution(M(1, i, nStage - 1), _
                                    M(1, ParticlesAccepted, nStage), _
                                    KRho) * _
                                    MathFunctions.DensityNormalDistribution(M(4, i, nStage - 1), _
                                    M(4, ParticlesAccepted, nStage), _
                                    KBeta))
                                End If

                            Next

                            ' Importance weight = prior density / kernel mixture; a particle far
                            ' from the previous stage's mass gets a small denominator and so a
                            ' large weight before normalization.
                            W(ParticlesAccepted, nStage) = normalization_factor / dTemp

                            k = 0 'reset the magic number
                            ParticlesAccepted = ParticlesAccepted + 1
                        End If
                        If k = Initialization.G_MAX_ATTEMPTS Then
                            MsgLog.AddMessage("The maximum allowable number of attempts (" & G_MAX_ATTEMPTS & ") to generate a sample has been reached without a sample being generated. Quiting program. Try using larger values of epsilon.", SEMessageType.mtError)
                            'OK, quit
                            Exit For
                        End If
                        Application.DoEvents()
                        If (G_CANCEL_ALL_PROCESSING) Then
                            Return 0
                        End If
                        k = k + 1
                    End While

                    'normalize the weights
                    dTemp = 0
                    ' Scales this stage's weights to sum to 1; for example, raw weights 2, 3 and 5
                    ' become 0.2, 0.3 and 0.5, which the next stage's cumulative resampling
                    ' requires.
                    For i = 0 To NParticles - 1
                        dTemp = dTemp + W(i, nStage)
                    Next
                    For i = 0 To NParticles - 1
                        W(i, nStage) = W(i, nStage) / dTemp
                    Next

                    ' Later stages write every particle only after all are accepted, so the WEIGHT
                    ' column holds the normalized weights.
                    For nParticle = 0 To NParticles - 1

                        ssmp = ""
                        For fld = 6 To M.GetUpperBound(0)
                            ssmp = ssmp & "," & CStr(M(fld, nParticle, nStage))
                        Next
                        ' Rows are written after normalization. The DENS columns hold each
                        ' particle's own histogram.
                        ParticleStream.WriteLine(nParticle & "," & M(0, nParticle, nStage) & "," & _
                                                       M(1, nParticle, nStage) & "," & M(3, nParticle, nStage) & "," & _
                                                       M(4, nParticle, nStage) & "," & W(nParticle, nStage) & "," & _
                                                       M(2, nParticle, nStage) & ssmp)
                    Next
                End If

                ' Closing the writer before its FileStream flushes buffered rows before the file
                ' handle is released.
                ParticleStream.Close()
                ParticleStream = Nothing
                ParticleFile.Close()
                ParticleFile = Nothing
            Next nStage
            'log the pompp messages up
            For n = 0 To E.MsgLog.MessageCount - 1
                ' E refers only to the last simulator created, so only its messages are copied,
                ' and any error among them sets bErrorCondition.
                MsgLog.AddMessage(E.MsgLog.MessageText(n), E.MsgLog.MessageType(n))
                If E.MsgLog.MessageType(n) = SEMessageType.mtError Then
                   Me.bErrorCondition = True
                End If
            Next

            MsgLog.AddMessage("Simulations complete", SEMessageType.mtMessage)
            E = Nothing
            ' Returns the number accepted in the last stage that ran: NParticles when every stage
            ' completes, or fewer after the attempts limit.
            Return ParticlesAccepted
        Catch ex As Exception
            ' After an exception the function ends without a Return, so the Integer result is 0.
            Call ShowErrorMessage(ex)
        Finally
            ' Resets progress and closes any file left open by an exception, a cancel, or an early
            ' exit from the stage loop; close failures here are ignored.
            Me.InformProgress(0)
            Try
                If Not (initialsampleWriter Is Nothing) Then
                    initialsampleWriter.Close()
                    initialsampleWriter = Nothing
                End If
                If Not (initialsampleStream Is Nothing) Then
                    initialsampleStream.Close()
                    initialsampleStream = Nothing
                End If
            Catch ex As Exception
            End Try
            If Not (ParticleStream Is Nothing) Then
                Try
                    ParticleStream.Close()
                    ParticleStream = Nothing
                    ParticleFile.Close()
                    ParticleFile = Nothing
                Catch ex As Exception
                End Try
            End If
        End Try
    End Function
End Class
End Namespace
