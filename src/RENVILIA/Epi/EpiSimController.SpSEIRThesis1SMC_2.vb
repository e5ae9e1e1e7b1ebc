' Fits the transmission parameter mu, and optionally the spatial model, to an observed
' outbreak-size distribution by approximate Bayesian computation with sequential Monte Carlo. Each
' candidate mu gives beta through a per-model polynomial, drives repeated stochastic SEIR
' simulations, and their transmission counts are thinned by detection and turned into a 100-bin
' density in R. A candidate is kept when its squared distance to the observed density is within
' the current stage's epsilon. Stage 0 draws from the uniform prior; later stages resample
' weighted particles from the previous stage, perturb mu with a normal kernel and reweight. Each
' stage's particles are written to a CSV file.
Imports System.IO

Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.NetworkAnalyst
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.SpatialAnalyst


Imports GardaTia.RENVILIA.Math

Namespace RENVILIA.Epi

	Partial Friend Class EpiSimController
        Inherits BTProgressMonitor

#Region "Class Level Variables"


#End Region

#Region "Simulation Methods"

        ''' <summary>
        ''' Returns the number of particles accepted in the last stage processed, which is
        ''' NParticles after a full run. It returns 0 on cancellation or after an exception, since
        ''' an exiting Function yields Integer's default. Coeff must hold at least 21 entries (index
        ''' 0 to 20), because model 4 reads up to Coeff(20).
        ''' </summary>
        Friend Function RunSpSEIRThesis1SMC_2(ByVal NParticles As Integer, ByVal Epsilon() As Double, ByVal ObsOutbreaks() As Double, ByVal Birth As Double, ByVal Death As Double, _
                ByVal Expos As Double, ByVal Infec As Double, ByVal MinMu As Double, ByVal MaxMu As Double, ByVal KMu As Double, ByVal Model As Integer, _
                ByVal ExternalInfection As Double, ByVal EStages As Integer, ByVal IStages As Integer, ByVal VStages As Integer, _
                ByVal sOutPrefix As String, ByVal StepIntvl As Double, ByVal Detection As Double, ByVal Coeff() As Double) As Integer
            ' Replaced on every simulation run; after the loops it holds only the last instance,
            ' whose messages are forwarded at the end.
            Dim TheSim As EpiStochSimSpSEIRThesis1 = Nothing

            Dim fsOutFile As FileStream = Nothing
            Dim swOutFile As StreamWriter = Nothing
            Dim PopData() As Integer
            Dim PartCnt As Integer
            Dim Iter As Integer
            Dim Dim3 As Integer
            Dim StageCntr As Integer
            Dim Totstages As Integer
            Dim PartAttmpts As Integer
            Dim sdNormKMu As Double
            Dim BetaNow8 As Double
            Dim Total2 As Double
            Dim SimTotTransCnt As Long
            Dim MuNow8 As Double
            ' Standard normal draws, scaled by KMu when perturbing mu in later stages.
            Dim RRand As New RandomNumberGenerator
            Dim Ord As Integer
            Dim PrevOrd As Integer
            Dim robj As Object
            Dim bModelMu As Boolean = False
            Dim fit As Double
            Dim spredictor() As Double
            Dim StageMatrix(,,) As Double
            ' Particle weights by particle and stage. Stage 0 weights are uniform, and each later
            ' stage's column is normalised to sum to 1 before the next stage samples from it.
            Dim WtMatrix(,) As Double
            Dim TotalOutbreaks As Integer
            Dim totd As Double
            Dim tempd As Double


            RRand.SetDistributionNormal(0, 1)
            Dim smc As String = ""

            Dim NewWt As Double
            ' Density of the uniform prior on mu, used as the numerator of later-stage weights,
            ' e.g. MinMu 0.1 and MaxMu 0.6 give 2.0.
            Dim maxmumin As Double = 1.0 / (MaxMu - MinMu)
            ' Every model below holds 288 individuals (6×48, 12×24, 24×12, 48×6), so R's n becomes
            ' 289.
            TotalOutbreaks = 288

            ReDim PopData(1)
            ' Saved as a flag because Model is overwritten by the first draw; without it only the
            ' first particle would get a random model.
            If Model = 0 Then bModelMu = True

            ReDim spredictor(TotalOutbreaks + 1)
            robj = Nothing

            Try
                StatusMessage = "Simulating..."


                ' Upper bound, not count: three epsilon thresholds give stages 0 to 2 and files
                ' stage1 to stage3.
                Totstages = Epsilon.GetUpperBound(0)
                ' Rows of the first dimension written here: 0 model, 1 mu, 2 fit, 4 beta, and 6 to 10
                ' the densities of later stages. The third index is the stage.
                ReDim StageMatrix(10, NParticles - 1, Totstages)
                ReDim WtMatrix(NParticles - 1, Totstages)

                ' resamp draws how many of `size` transmissions are detected, one binomial draw
                ' with the detection probability.
                G_RI.EvaluateNoReturn("resamp <- function(size, prob){ return(rbinom(n=1, size=size, prob=prob)) }")
                G_RI.SetSymbol("prob", Detection, "")
                G_RI.SetSymbol("n", TotalOutbreaks + 1, "")


                ' Padding with zeros to indices 0 to 99 matches the 100 histogram bins the fit is
                ' compared against.
                If ObsOutbreaks.GetUpperBound(0) < 100 Then
                    ReDim Preserve ObsOutbreaks(99)
                End If


                For StageCntr = 0 To Totstages
                    StatusMessage = "SMC stage " & StageCntr + 1 & " of " & Totstages + 1 & "..."

                    ' One particle file per stage, numbered from 1.
                    smc = sOutFolder & "\" & sOutPrefix & "_stage" & StageCntr + 1 & "_particles.csv"


                    fsOutFile = New FileStream(smc, FileMode.Create)
                    swOutFile = New StreamWriter(fsOutFile)

                    swOutFile.WriteLine("PARTICLEID,MODEL,MU,BETA,WEIGHT,FIT,DENS1,DENS2,DENS3,DENS4,DENS5")

                    PartCnt = 0 'number of particles accepted so far. Reset counter.
                    PartAttmpts = 0 'number of particles generation attempts. Reset counter.

                    ' Stage 0 samples the prior and also logs every attempt, accepted or not, to
                    ' the initial-sample file.
                    If StageCntr = 0 Then
                        Ord = 1
                        Dim fsInitialSamp As FileStream = Nothing
                        Dim swInitialSamp As StreamWriter = Nothing

                        fsInitialSamp = New FileStream(sOutFolder & "\" & sOutPrefix & "_initialsample.csv", FileMode.Create)
                        swInitialSamp = New StreamWriter(fsInitialSamp)
                        Try
                        swInitialSamp.WriteLine("SAMPLEID,MODEL,MU,BETA,WEIGHT,FIT")

                        For a As Integer = 0 To NParticles - 1

                            ' Uniform starting weights, e.g. 4 particles each get 0.25.
                            WtMatrix(a, 0) = (1 / NParticles)
                        Next

                        'generate points from prior #1
                        Do While PartCnt <> NParticles

                            ' Percent of particles accepted so far, e.g. 49 accepted of 200 shows
                            ' 25.
                            InformProgress(CInt(((PartCnt + 1) * 100) / NParticles))

                            'generate mu
                            MuNow8 = G_MASTER_RANDOM.NextDouble * (MaxMu - MinMu) + MinMu

                            If bModelMu Then
                                ' NextDouble lies in [0,1), so this gives 1 to 4; the next line
                                ' keeps the result at 4 if the product reaches 4.
                                Model = Int(G_MASTER_RANDOM.NextDouble * 4) + 1
                                If Model = 5 Then Model = 4
                            End If

                            ' Each model uses its own coefficient block: a quartic for models 1 to
                            ' 3 (Coeff 0-4, 5-9, 10-14) and a quintic for model 4 (Coeff 15-20).
                            Select Case Model
                                Case 1
                                    BetaNow8 = Coeff(0) + (MuNow8 * Coeff(1)) + (MuNow8 ^ 2 * Coeff(2)) + MuNow8 ^ 3 * Coeff(3) + (MuNow8 ^ 4 * Coeff(4))
                                Case 2
                                    BetaNow8 = Coeff(5) + (MuNow8 * Coeff(6)) + (MuNow8 ^ 2 * Coeff(7)) + MuNow8 ^ 3 * Coeff(8) + (MuNow8 ^ 4 * Coeff(9))
                                Case 3
                                    BetaNow8 = Coeff(10) + (MuNow8 * Coeff(11)) + (MuNow8 ^ 2 * Coeff(12)) + MuNow8 ^ 3 * Coeff(13) + (MuNow8 ^ 4 * Coeff(14))
                                Case 4
                                    BetaNow8 = Coeff(15) + (MuNow8 * Coeff(16)) + (MuNow8 ^ 2 * Coeff(17)) + MuNow8 ^ 3 * Coeff(18) + (MuNow8 ^ 4 * Coeff(19)) + (MuNow8 ^ 5 * Coeff(20))

                            End Select

                            ' Splits the same 288 individuals into 6, 12, 24 or 48 equal
                            ' subregions, according to the model.
                            If Model = 1 Then 'Loudoun "CTY"   'all 6 subregions with pop =48,407 'm2 = 6 m3 = 1
                                Dim3 = 6
                                ReDim PopData(Dim3 - 1)
                                For a As Integer = 0 To Dim3 - 1
                                    PopData(a) = 48
                                Next
                            ElseIf Model = 2 Then 'theater x4  'quadrant (12 quadrants pop = 24,202) 'm2 = 6 m3 = 2
                                Dim3 = 12
                                ReDim PopData(Dim3 - 1)
                                For a As Integer = 0 To Dim3 - 1
                                    PopData(a) = 24
                                Next
                            ElseIf Model = 3 Then 'theater x8  'octant (24 quadrants pop = 12.1) 'm2 = 6 m3 = 4
                                Dim3 = 24
                                ReDim PopData(Dim3 - 1)
                                For a As Integer = 0 To Dim3 - 1

                                    PopData(a) = 12
                                Next
                            ElseIf Model = 4 Then ' theater x16 'hexadectant (48 hexadectants pop = 6.05) 'm2 = 6 m3 = 8
                                Dim3 = 48
                                ReDim PopData(Dim3 - 1)
                                For a As Integer = 0 To Dim3 - 1

                                    PopData(a) = 6
                                Next
                            End If

                            ReDim TransCnt(Iters - 1)

                            For Iter = 0 To Iters - 1
                                ' A new simulator per run, so runs for one candidate share nothing
                                ' but their inputs.
                                TheSim = New EpiStochSimSpSEIRThesis1(Dim3, EStages, IStages, VStages, StepIntvl)
                                TheSim.SetOutputFolder(sOutFolder)
                                TheSim.SetPopulationData(PopData)
                                TheSim.InitializeRates(Birth, Death, Expos, Infec, BetaNow8, 0, 0, 0, 0, MuNow8, ExternalInfection)
                                SimTotTransCnt += TheSim.Calculate()
                                ' One entry per run: within- plus between-population
                                ' transmissions, plus one.
                                TransCnt(Iter) = TheSim.SimulationTransmissionCountWithinPop + TheSim.SimulationTransmissionCountBetween + 1
                                Application.DoEvents()
                            Next


                            ' R pipeline: thin each run's count by detection, drop runs with
                            ' nothing detected, scale by n, and bin into 100 bins of width 0.01
                            ' over [0,1].
                            G_RI.SetSymbol("ssz", TransCnt, "")
                            G_RI.EvaluateNoReturn("tmp1 <- sapply(ssz, resamp, prob=prob)")
                            G_RI.EvaluateNoReturn("tmp2 <- tmp1[tmp1>0]/n")
                            G_RI.EvaluateNoReturn("tmp3 <- hist(tmp2, breaks=seq(0,1,0.01), plot=F)")

                            ' hist density is bin count divided by total count times 0.01, so the
                            ' 100 values integrate to 1.
                            G_RI.EvaluateNoReturn("spr <- tmp3$density")
                            G_RI.GetSymbol("spr", robj, True)
                            If Not robj Is Nothing Then
                                ' spredictor is replaced by R's density vector, one entry per bin.
                                spredictor = robj
                            Else
                                MsgBox("robj is nothing")
                            End If

                            fit = 0
                            ' Sum of squared bin differences, e.g. observed (0.5, 0.3) against
                            ' predicted (0.4, 0.5) gives 0.01 + 0.04 = 0.05.
                            For j As Integer = 0 To ObsOutbreaks.GetUpperBound(0)
                                fit = fit + (ObsOutbreaks(j) - spredictor(j)) ^ 2
                            Next

                            swInitialSamp.WriteLine(Ord & "," & Model & "," & MuNow8 & "," & BetaNow8 & "," & WtMatrix(PartCnt, StageCntr) & "," & fit)
                            Ord = Ord + 1

                            ' Accepted candidates fill the next particle slot; rejected ones only
                            ' count as a further attempt.
                            If fit <= Epsilon(StageCntr) Then

                                StageMatrix(0, PartCnt, StageCntr) = Model
                                StageMatrix(1, PartCnt, StageCntr) = MuNow8
                                StageMatrix(2, PartCnt, StageCntr) = fit
                                StageMatrix(4, PartCnt, StageCntr) = BetaNow8
                                ' Stage 0 rows are written at acceptance with the uniform weight,
                                ' since stage 0 weights never change.
                                swOutFile.WriteLine(PartCnt & "," & Model & "," & MuNow8 & "," & BetaNow8 & "," & WtMatrix(PartCnt, StageCntr) & "," & fit & "," & spredictor(0) & "," & spredictor(1) & "," & spredictor(2) & "," & spredictor(3) & "," & spredictor(4))
                                PartAttmpts = 0
                                PartCnt += 1
                            End If

                            ' PartAttmpts counts consecutive rejections, because acceptance resets
                            ' it. Exit For leaves the whole stage loop; the Finally blocks then
                            ' close the open files.
                            If PartAttmpts = G_MAX_ATTEMPTS Then
                                MsgLog.AddMessage("The maximum allowable number of attempts (" & G_MAX_ATTEMPTS & ") to generate a sample has been reached without a sample being generated. Quiting program. Try using larger values of epsilon.", SEMessageType.mtError)
                                Exit For
                            End If

                            Application.DoEvents()
                            ' Cancelling returns 0 at once; the Finally blocks still close the
                            ' files.
                            If G_CANCEL_ALL_PROCESSING Then
                                Return 0
                            End If

                            PartAttmpts = PartAttmpts + 1

                        Loop

                        Finally
                        swInitialSamp.Close()
                        swInitialSamp = Nothing
                        fsInitialSamp.Close()
                        fsInitialSamp = Nothing
                        End Try

                    Else
                        ' Later stages importance-sample from the previous stage's weighted
                        ' particles.
                        Do While PartCnt <> NParticles

                            InformProgress(CInt(((PartCnt + 1) * 100) / NParticles))

                            'pick prev mu by weight method - mu from previous stage
                            tempd = G_MASTER_RANDOM.NextDouble
                            totd = 0
                            ' Inverse-CDF pick on the cumulative weights, e.g. weights 0.2, 0.5,
                            ' 0.3 and a draw of 0.65 reach 0.7 at index 1.
                            For a As Integer = 0 To NParticles - 1
                                totd = totd + WtMatrix(a, StageCntr - 1)
                                If totd >= tempd Then
                                    PrevOrd = a
                                    Exit For
                                End If

                            Next

                            ' Mu is redrawn around the chosen particle's mu until it lies in
                            ' [MinMu, MaxMu]; the -1 start enters the loop whenever -1 is outside
                            ' that range.
                            MuNow8 = -1

                            BetaNow8 = -1
                            'check that this value of mu is within bounds of mu
                            Do While MuNow8 < MinMu OrElse MuNow8 > MaxMu

                                MuNow8 = StageMatrix(1, PrevOrd, StageCntr - 1) + (RRand.NextValue * KMu)

                            Loop

                            ' The model is inherited from the chosen particle, so later stages
                            ' never switch models.
                            Model = Int(StageMatrix(0, PrevOrd, StageCntr - 1))

                            Select Case Model
                                Case 1
                                    BetaNow8 = Coeff(0) + (MuNow8 * Coeff(1)) + (MuNow8 ^ 2 * Coeff(2)) + MuNow8 ^ 3 * Coeff(3) + (MuNow8 ^ 4 * Coeff(4))
                                Case 2
                                    BetaNow8 = Coeff(5) + (MuNow8 * Coeff(6)) + (MuNow8 ^ 2 * Coeff(7)) + MuNow8 ^ 3 * Coeff(8) + (MuNow8 ^ 4 * Coeff(9))
                                Case 3
                                    BetaNow8 = Coeff(10) + (MuNow8 * Coeff(11)) + (MuNow8 ^ 2 * Coeff(12)) + MuNow8 ^ 3 * Coeff(13) + (MuNow8 ^ 4 * Coeff(14))
                                Case 4
                                    BetaNow8 = Coeff(15) + (MuNow8 * Coeff(16)) + (MuNow8 ^ 2 * Coeff(17)) + MuNow8 ^ 3 * Coeff(18) + (MuNow8 ^ 4 * Coeff(19)) + (MuNow8 ^ 5 * Coeff(20))

                            End Select

                            ' Same model-to-subregion layout as in stage 0.
                            If Model = 1 Then 'Loudoun "CTY"   'all 6 subregions with pop =48,407 'm2 = 6 m3 = 1
                                Dim3 = 6
                                ReDim PopData(Dim3 - 1)
                                For a As Integer = 0 To Dim3 - 1
                                    PopData(a) = 48
                                Next
                            ElseIf Model = 2 Then 'theater x4  'quadrant (12 quadrants pop = 24,202) 'm2 = 6 m3 = 2
                                Dim3 = 12
                                ReDim PopData(Dim3 - 1)
                                For a As Integer = 0 To Dim3 - 1
                                    PopData(a) = 24
                                Next
                            ElseIf Model = 3 Then 'theater x8  'octant (24 quadrants pop = 12.1) 'm2 = 6 m3 = 4
                                Dim3 = 24
                                ReDim PopData(Dim3 - 1)
                                For a As Integer = 0 To Dim3 - 1

                                    PopData(a) = 12
                                Next
                            ElseIf Model = 4 Then ' theater x16 'hexadectant (48 hexadectants pop = 6.05) 'm2 = 6 m3 = 8
                                Dim3 = 48
                                ReDim PopData(Dim3 - 1)
                                For a As Integer = 0 To Dim3 - 1

                                    PopData(a) = 6
                                Next
                            End If

                            ReDim TransCnt(Iters - 1)
                            ' Reset before the R result replaces it.
                            ReDim spredictor(TotalOutbreaks + 1)
                            ' Same simulation and R density pipeline as stage 0, for the perturbed
                            ' candidate.
                            For Iter = 0 To Iters - 1
                                TheSim = New EpiStochSimSpSEIRThesis1(Dim3, EStages, IStages, VStages, StepIntvl)
                                TheSim.SetOutputFolder(sOutFolder)
                                TheSim.SetPopulationData(PopData)
                                TheSim.InitializeRates(Birth, Death, Expos, Infec, BetaNow8, 0, 0, 0, 0, MuNow8, ExternalInfection)
                                SimTotTransCnt += TheSim.Calculate()
                                TransCnt(Iter) = TheSim.SimulationTransmissionCountWithinPop + TheSim.SimulationTransmissionCountBetween + 1
                                Application.DoEvents()
                            Next


                            G_RI.SetSymbol("ssz", TransCnt, "")
                            G_RI.EvaluateNoReturn("tmp1 <- sapply(ssz, resamp, prob=prob)")
                            G_RI.EvaluateNoReturn("tmp2 <- tmp1[tmp1>0]/n")
                            G_RI.EvaluateNoReturn("tmp3 <- hist(tmp2, breaks=seq(0,1,0.01), plot=F)")
                            G_RI.EvaluateNoReturn("spr <- tmp3$density")
                            G_RI.GetSymbol("spr", robj, True)
                            If Not robj Is Nothing Then
                                spredictor = robj
                            Else
                                MsgBox("robj is nothing")
                            End If

                            fit = 0
                            For j As Integer = 0 To ObsOutbreaks.GetUpperBound(0)
                                fit = fit + (ObsOutbreaks(j) - spredictor(j)) ^ 2
                            Next

                            ' Accepted particles also keep their first five bin densities in rows
                            ' 6 to 10 for the file.
                            If fit <= Epsilon(StageCntr) Then
                                StageMatrix(0, PartCnt, StageCntr) = Model
                                StageMatrix(1, PartCnt, StageCntr) = MuNow8
                                StageMatrix(2, PartCnt, StageCntr) = fit
                                StageMatrix(4, PartCnt, StageCntr) = BetaNow8
                                For j As Integer = 0 To 4
                                    StageMatrix(6 + j, PartCnt, StageCntr) = spredictor(j)
                                Next

                                'Step - 3
                                Total2 = 0.0
                                ' Denominator: the previous stage's weights times the kernel
                                ' density between each previous mu and the new mu, with scale KMu.
                                For i As Integer = 0 To NParticles - 1
                                    sdNormKMu = WtMatrix(i, StageCntr - 1) * MathFunctions.DensityNormalDistribution(StageMatrix(1, i, StageCntr - 1), StageMatrix(1, PartCnt, StageCntr), KMu)
                                    Total2 = Total2 + sdNormKMu

                                Next

                                ' Prior density over kernel mixture, e.g. prior 0.5, two previous
                                ' particles of weight 0.5 with densities 0.4 and 0.2 give 0.5 /
                                ' 0.3 ≈ 1.667.
                                NewWt = maxmumin / Total2
                                WtMatrix(PartCnt, StageCntr) = NewWt

                                PartAttmpts = 0
                                PartCnt += 1
                            End If

                            If PartAttmpts = G_MAX_ATTEMPTS Then
                                MsgLog.AddMessage("The maximum allowable number of attempts (" & G_MAX_ATTEMPTS & ") to generate a sample has been reached without a sample being generated. Quiting program. Try using larger values of epsilon.", SEMessageType.mtError)
                                Exit For
                            End If

                            Application.DoEvents()
                            If G_CANCEL_ALL_PROCESSING Then
                                Return 0
                            End If

                            PartAttmpts = PartAttmpts + 1

                        Loop

                        'normalize wts
                        Total2 = 0
                        ' Rescales to sum 1, e.g. raw weights 1, 3 become 0.25, 0.75, so the next
                        ' stage's cumulative pick reaches 1.
                        For i As Integer = 0 To NParticles - 1
                            Total2 = Total2 + WtMatrix(i, StageCntr)
                        Next
                        For i As Integer = 0 To NParticles - 1
                            WtMatrix(i, StageCntr) = WtMatrix(i, StageCntr) / Total2
                        Next


                        ' Rows for later stages are written only after normalisation, so the file
                        ' holds final weights. The DENS columns hold each particle's own densities.
                        For i As Integer = 0 To NParticles - 1

                            Dim sRISTAT As String = ""
                            ' Rows 6 to 10 give the five DENS columns of the header.
                            For d3 As Integer = 6 To StageMatrix.GetUpperBound(0)
                                sRISTAT = sRISTAT & "," & StageMatrix(d3, i, StageCntr)
                            Next
                            swOutFile.WriteLine(i & "," & StageMatrix(0, i, StageCntr) & "," & StageMatrix(1, i, StageCntr) & "," & StageMatrix(4, i, StageCntr) & "," & WtMatrix(i, StageCntr) & "," & StageMatrix(2, i, StageCntr) & sRISTAT)

                        Next

                    End If

                    ' Each stage file is closed before the next stage creates its own.
                    swOutFile.Close()
                    swOutFile = Nothing

                    fsOutFile.Close()
                    fsOutFile = Nothing
                Next

                ' StageCntr is reused as a message index. Only the last simulator's messages are
                ' copied, and any error among them sets bErrorCondition.
                For StageCntr = 0 To TheSim.MsgLog.MessageCount - 1
                    MsgLog.AddMessage(TheSim.MsgLog.MessageText(StageCntr), TheSim.MsgLog.MessageType(StageCntr))
                    If TheSim.MsgLog.MessageType(StageCntr) = SEMessageType.mtError Then bErrorCondition = True
                Next

                MsgLog.AddMessage("Simulations complete", SEMessageType.mtMessage)
                TheSim = Nothing
                Return PartCnt

            Catch ex As Exception
                ShowErrorMessage(ex)

            Finally
                ' Resets the progress display on every exit path.
                InformProgress(0)

                ' Closes a stage file left open by an exception or an early return.
                If Not swOutFile Is Nothing Then
                    Try
                        swOutFile.Close()
                        swOutFile = Nothing

                        fsOutFile.Close()
                        fsOutFile = Nothing
                    Catch etcx As Exception
                    End Try
                End If

            End Try

        End Function

#End Region


	End Class
End Namespace
