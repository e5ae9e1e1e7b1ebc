' Estimates the parameters of a stochastic SEIIVHI outbreak model by approximate Bayesian
' computation with sequential Monte Carlo, against an observed distribution of outbreak sizes.
' Each stage fills a population of NParticles by proposing parameter sets, simulating Iters
' outbreaks per proposal and keeping the proposal when the squared distance between simulated and
' observed size fractions is within that stage's Epsilon. Stage 0 draws from uniform priors. Later
' stages resample from the previous stage's weights and perturb with normal kernels. Accepted
' particles and their weights pass from stage to stage through shared arrays, and each stage
' writes a CSV file.
Option Strict Off
Option Explicit On

Imports GardaTia.RENVILIA.Math
Imports System.IO

Namespace RENVILIA.Epi
Partial Friend Class EpiSimController
    Inherits BTProgressMonitor

    'Working Variables


    Friend Function RunSEIIVHISMC(ByVal NParticles As Integer, ByVal Epsilon As Double(), ByVal ObsOutbreaks As Double(), _
                                  ByVal Birth As Double, ByVal Death As Double, _
                                  ByVal Expos As Double, ByVal Infec As Double, ByVal InfecHI As Double, _
                                  ByVal MinRho As Double, ByVal MaxRho As Double, ByVal KRho As Double, ByVal nS As Integer, ByVal nE As Integer, ByVal nI As Integer, _
                                  ByVal ExternalInfection As Double, ByVal RPhi As Double, ByVal Beta As Double, _
                                  ByVal sOutPrefix As String, ByVal MinEps As Double, ByVal MaxEps As Double, ByVal KEps As Double, ByVal MinNt As Double, ByVal MaxNt As Double, ByVal KNt As Double) As Integer
        'This implementation is modeled closely after the algorithms published in Toni et al.

        Dim i, j, k, Particle As Integer
        ' TransCntOutStages is indexed (field, particle, stage). Field 0 is the HI model, 1 is
        ' rho, 2 is the fit, 3 is the transmission model, 4 is eps and 5 is Nt. TempW is indexed
        ' (particle, stage) and holds each accepted particle's weight.
        Dim TransCntOutStages(,,), TempW(,) As Double
        ' Fraction of simulated runs per outbreak size, rebuilt for every proposal.
        Dim TotalCntBySize() As Double
        ' Standard normal source (set on the next lines) for the perturbation kernels. A draw
        ' times KRho, KEps or KNt gives a normal step with that standard deviation.
        Dim Rnd As RandomNumberGenerator

        Dim StageSumW, tmpW, sumW, tmpFit, CurRho, CurEps, CurNt As Double

        Dim Prop As Integer
        Dim dTime As Long

        Dim FSOut As FileStream = Nothing
        Dim SWOut As StreamWriter = Nothing
        Dim FSOutSampl As FileStream = Nothing
        Dim SWOutSampl As StreamWriter = Nothing

        Rnd = New RandomNumberGenerator
        Rnd.SetDistributionNormal(0, 1)

        Dim ParamStr As String = ""
        Dim CurHIModel As Integer
        Dim CurTransModel As Integer

        'Setting the ranges to 1 over the range value
        Dim TotalWAll As Double = 1 / (MaxRho - MinRho) * (1 / (MaxEps - MinEps)) * (1 / (MaxNt - MinNt))

        Dim TempSEIIVHI As EpiStochSimSEIIVHI

        Try
            StatusMessage = "Simulating..."

            TempSEIIVHI = New EpiStochSimSEIIVHI

            ' One SMC stage runs per Epsilon element, and Epsilon(i) is the acceptance tolerance
            ' of stage i.
            Dim MaxStage As Integer = Epsilon.GetUpperBound(0)
            ReDim TransCntOutStages(5, NParticles - 1, MaxStage)
            ReDim TempW(NParticles - 1, MaxStage)

            For i = 0 To MaxStage
                StatusMessage = "SMC stage " & (i + 1) & " of " & (MaxStage + 1) & "..."

                ' Each stage overwrites its own particles file, because FileMode.Create truncates
                ' an existing file.
                FSOut = New FileStream(sOutFolder & "\" & sOutPrefix & "_stage" & i + 1 & "_particles.csv", FileMode.Create)
                SWOut = New StreamWriter(FSOut)
                SWOut.WriteLine("PARTICLEID,HIMODEL,RHO,TRANSMODEL,EPS,NT,WEIGHT,FIT,DENS1,DENS2,DENS3,DENS4,DENS5")


                Particle = 0
                k = 0

                If i = 0 Then
                    Dim SampleID As Integer
                    SampleID = 1

                    ' Records every stage 0 proposal, accepted or rejected. SampleID counts all
                    ' proposals, while Particle counts only acceptances.
                    FSOutSampl = New FileStream(sOutFolder & "\" & sOutPrefix & "_initialsample.csv", FileMode.Create)
                    SWOutSampl = New StreamWriter(FSOutSampl)
                    SWOutSampl.WriteLine("SAMPLEID,HIMODEL,RHO,TRANSMODEL,EPS,NT,WEIGHT,FIT")

                    'Initial weights
                    For j = 0 To NParticles - 1
                        ' Uniform weights sum to 1, which the cumulative search in stage 1 relies
                        ' on.
                        TempW(j, 0) = 1 / NParticles
                    Next

                    ' Proposals repeat until NParticles have been accepted, or until the attempt
                    ' limit or a cancel ends the run.
                    Do While Particle <> NParticles
                        ' Reports progress as the share of particles accepted so far. For example,
                        ' 49 accepted out of 100 reports 50.
                        InformProgress(CInt(((Particle + 1) * 100) / NParticles))

                        'Rho
                        CurRho = G_MASTER_RANDOM.NextDouble * (MaxRho - MinRho) + MinRho

                        ' NextDouble is below 1, so this gives a transmission model of 1, 2 or 3
                        ' with equal chance.
                        CurTransModel = Int(G_MASTER_RANDOM.NextDouble * 3) + 1

                        CurHIModel = Int(G_MASTER_RANDOM.NextDouble * 4) + 1
                        ' Clamps any 5 to 4, so the HI model stays in the range 1 to 4.
                        If CurHIModel = 5 Then CurHIModel = 4

                        ' Only model 3 uses eps and Nt. Other models store 0 for both, so the file
                        ' columns stay filled.
                        If CurTransModel = 3 Then
                            CurEps = G_MASTER_RANDOM.NextDouble * (MaxEps - MinEps) + MinEps
                            CurNt = G_MASTER_RANDOM.NextDouble * (MaxNt - MinNt) + MinNt
                        Else
                            CurEps = 0.0#
                            CurNt = 0.0#
                        End If

                        ReDim TransCnt(Iters - 1)
                        ' Slot 1 + n holds outbreak size n, as in the later stages, so every
                        ' transmission count returned must fall in 0..nS.
                        ReDim TotalCntBySize(nS + 1)
                        For j = 0 To Iters - 1
                            ' A new simulator is built for each run, so no population state
                            ' carries over from one run to the next.
                            TempSEIIVHI = New EpiStochSimSEIIVHI

                            TempSEIIVHI.InitializePopulation(nS, nE, nI)
                            TempSEIIVHI.InitializeRates(Birth, Death, Expos, Infec, InfecHI, Beta, RPhi, CurRho, ExternalInfection)
                            TempSEIIVHI.SetNStages(EStages, IStages)
                            If CurTransModel = 3 Then
                                TempSEIIVHI.SetTransmissionModelParams(CurEps, CurNt)
                            End If

                            ' Runs one stochastic outbreak under the chosen HI and transmission
                            ' models. The returned value is added to dTime.
                            dTime = dTime + TempSEIIVHI.Calculate(CurHIModel, CurTransModel)

                            TransCnt(j) = TempSEIIVHI.SimulationTransmissionCount
                            TotalCntBySize(TransCnt(j) + 1) = TotalCntBySize(TransCnt(j) + 1) + 1

                        Next
                        'End of attempts

                        For j = 0 To nS + 1
                            ' Turns counts into fractions of Iters. For example, if 30 of 100 runs
                            ' had no transmission, slot 1 becomes 0.3.
                            TotalCntBySize(j) = TotalCntBySize(j) / Iters
                        Next


                        tmpFit = 0#
                        For j = 1 To nS + 1
                            ' ObsOutbreaks needs at least nS+2 elements, in the same slot layout,
                            ' to match. For example, an observed 0.5 against a simulated 0.3 adds
                            ' 0.04 to the fit.
                            tmpFit = tmpFit + (ObsOutbreaks(j) - TotalCntBySize(j)) ^ 2
                        Next

                        SWOutSampl.WriteLine(SampleID & "," & CurHIModel & "," & CurRho & "," & CurTransModel & "," & CurEps & "," & CurNt & "," & TempW(Particle, i) & "," & tmpFit)

                        ' Accepts the proposal only if its distance is within this stage's
                        ' tolerance. Otherwise the next proposal is drawn.
                        If tmpFit <= Epsilon(i) Then
                            'YES, stay in the population
                            TransCntOutStages(0, Particle, i) = CurHIModel
                            TransCntOutStages(1, Particle, i) = CurRho
                            TransCntOutStages(2, Particle, i) = tmpFit
                            TransCntOutStages(3, Particle, i) = CurTransModel
                            TransCntOutStages(4, Particle, i) = CurEps
                            TransCntOutStages(5, Particle, i) = CurNt
                            ' DENS1 to DENS5 are the fractions for 0 to 4 transmissions, so this
                            ' line needs nS to be at least 4. The weight written is the uniform
                            ' 1/NParticles.
                            SWOut.WriteLine(Particle & "," & CurHIModel & "," & CurRho & "," & CurTransModel & "," & CurEps & "," & CurNt & "," & TempW(Particle, i) & "," & tmpFit & "," & TotalCntBySize(1) & "," & TotalCntBySize(2) & "," & TotalCntBySize(3) & "," & TotalCntBySize(4) & "," & TotalCntBySize(5))
                            ' k counts rejections since the last acceptance, so an acceptance
                            ' resets the limit.
                            k = 0
                            Particle = Particle + 1
                        End If

                        SampleID = SampleID + 1

                        ' Exit For leaves the stage loop, not just this Do loop. Later stages are
                        ' skipped, and the function returns the number accepted in this stage.
                        If k = G_MAX_ATTEMPTS Then
                            MsgLog.AddMessage("The maximum allowable number of attempts (" & G_MAX_ATTEMPTS & ") to generate a sample has been reached without a sample being generated. Quiting program. Try using larger values of epsilon.", SEMessageType.mtError)
                            Exit For
                        End If
                        ' Keeps the UI responsive and lets a cancel request set
                        ' G_CANCEL_ALL_PROCESSING while the loop runs.
                        System.Windows.Forms.Application.DoEvents()
                        If G_CANCEL_ALL_PROCESSING = True Then
                            Return 0
                        End If
                        k = k + 1
                    Loop  'of epsilon

                    ' The initial sample file is used only in stage 0, so it is closed once that
                    ' stage is full.
                    SWOutSampl.Close : SWOutSampl = Nothing
                    FSOutSampl.Close : FSOutSampl = Nothing

                Else
                    Do While Particle <> NParticles
                        InformProgress(CInt(((Particle + 1) * 100) / NParticles))

                        'Resample
                        tmpW = G_MASTER_RANDOM.NextDouble()
                        ' Picks a previous particle with probability equal to its normalized
                        ' weight by walking the cumulative sum. For example, with weights 0.2, 0.5
                        ' and 0.3 and a draw of 0.6, the sums are 0.2 and then 0.7, so Prop is 1.
                        sumW = 0.0#
                        For j = 0 To NParticles - 1
                            sumW = sumW + TempW(j, i - 1)
                            If sumW >= tmpW Then
                                Prop = j
                                Exit For
                            End If
                        Next

                        ' Sentinels outside the usual ranges force at least one draw in each
                        ' truncation loop below, provided the lower bounds lie above -1.
                        CurRho = -1.0#
                        CurEps = -1.0#
                        CurNt = -1.0#
                        ' Redraws until the value lies in [MinRho, MaxRho]. The result is a normal
                        ' step truncated to the prior range.
                        Do While CurRho < MinRho OrElse CurRho > MaxRho
                            CurRho = TransCntOutStages(1, Prop, i - 1) + Rnd.NextValue() * KRho
                        Loop
                        ' Model choices are inherited unchanged. Only the continuous parameters
                        ' are perturbed.
                        CurHIModel = Int(TransCntOutStages(0, Prop, i - 1))
                        CurTransModel = Int(TransCntOutStages(3, Prop, i - 1))
                        If CurTransModel = 3 Then
                            Do While CurEps < MinEps OrElse CurEps > MaxEps
                                CurEps = TransCntOutStages(4, Prop, i - 1) + Rnd.NextValue() * KEps
                            Loop
                            Do While CurNt < MinNt OrElse CurNt > MaxNt
                                CurNt = TransCntOutStages(5, Prop, i - 1) + Rnd.NextValue() * KNt
                            Loop
                        Else
                            CurEps = 0.0#
                            CurNt = 0.0#
                        End If

                        ' The simulation and scoring below repeat stage 0 exactly, so both stages
                        ' measure fit in the same way.
                        ReDim TransCnt(Iters - 1)


                        ReDim TotalCntBySize(nS + 1)

                        For j = 0 To Iters - 1
                            TempSEIIVHI = New EpiStochSimSEIIVHI
                            TempSEIIVHI.InitializePopulation(nS, nE, nI)
                            TempSEIIVHI.InitializeRates(Birth, Death, Expos, Infec, InfecHI, Beta, RPhi, CurRho, ExternalInfection)
                            TempSEIIVHI.SetNStages(EStages, IStages)
                            If CurTransModel = 3 Then
                                TempSEIIVHI.SetTransmissionModelParams(CurEps, CurNt)
                            End If

                            dTime = dTime + TempSEIIVHI.Calculate(CurHIModel, CurTransModel)

                            TransCnt(j) = TempSEIIVHI.SimulationTransmissionCount
                            TotalCntBySize(TransCnt(j) + 1) = TotalCntBySize(TransCnt(j) + 1) + 1
                        Next

                        For j = 0 To nS + 1
                            TotalCntBySize(j) = TotalCntBySize(j) / Iters
                        Next

                        tmpFit = 0.0#
                        For j = 1 To nS + 1
                            tmpFit = tmpFit + (ObsOutbreaks(j) - TotalCntBySize(j)) ^ 2
                        Next

                        If tmpFit <= Epsilon(i) Then
                            'YES, stay in the population
                            TransCntOutStages(0, Particle, i) = CurHIModel
                            TransCntOutStages(1, Particle, i) = CurRho
                            TransCntOutStages(2, Particle, i) = tmpFit
                            TransCntOutStages(3, Particle, i) = CurTransModel
                            TransCntOutStages(4, Particle, i) = CurEps
                            TransCntOutStages(5, Particle, i) = CurNt


                            StageSumW = 0#
                            ' The weight is the prior density divided by the previous weights
                            ' summed against the normal kernel density. The kernel covers eps and
                            ' Nt only for model 3, to match which parameters were perturbed. Only
                            ' previous particles of the same HI and transmission models count, as
                            ' the models are copied unchanged and no other particle can propose it.
                            For j = 0 To NParticles - 1
                                tmpW = TempW(j, i - 1)
                                If CurTransModel = 3 Then
                                    tmpW = tmpW * MathFunctions.DensityNormalDistribution(TransCntOutStages(1, j, i - 1), TransCntOutStages(1, Particle, i), KRho) * MathFunctions.DensityNormalDistribution(TransCntOutStages(4, j, i - 1), TransCntOutStages(4, Particle, i), KEps) * MathFunctions.DensityNormalDistribution(TransCntOutStages(5, j, i - 1), TransCntOutStages(5, Particle, i), KNt)
                                Else
                                    tmpW = tmpW * MathFunctions.DensityNormalDistribution(TransCntOutStages(1, j, i - 1), TransCntOutStages(1, Particle, i), KRho)
                                End If
                                If TransCntOutStages(0, j, i - 1) = CurHIModel AndAlso TransCntOutStages(3, j, i - 1) = CurTransModel Then StageSumW = StageSumW + tmpW
                            Next

                            ' Uniform prior density over the parameters the model uses. For
                            ' example, rho in 0 to 2, eps in 0 to 1 and Nt in 0 to 10 give 0.5 × 1
                            ' × 0.1 = 0.05 for model 3, and 0.5 for the other models.
                            If CurTransModel = 3 Then
                                TotalWAll = 1 / (MaxRho - MinRho) * (1 / (MaxEps - MinEps)) * (1 / (MaxNt - MinNt))
                            Else
                                TotalWAll = 1 / (MaxRho - MinRho)
                            End If
                            ' Unnormalized importance weight. For example, a prior density of 0.5
                            ' and a StageSumW of 0.25 give 2 before normalization.
                            TempW(Particle, i) = TotalWAll / StageSumW
                            k = 0
                            Particle = Particle + 1
                        End If
                        If k = G_MAX_ATTEMPTS Then
                            MsgLog.AddMessage("The maximum allowable number of attempts (" & G_MAX_ATTEMPTS & ") to generate a sample has been reached without a sample being generated. Quiting program. Try using larger values of epsilon.", SEMessageType.mtError)
                            Exit For
                        End If
                        System.Windows.Forms.Application.DoEvents()
                        If G_CANCEL_ALL_PROCESSING = True Then
                            Return 0
                        End If
                        k = k + 1
                    Loop 'End of perturbation

                    '###############################################################################
                    'Getting the information out
                    Dim TotalW As Double = 0.0#
                    ' Normalizes the stage weights to sum to 1, so the next stage's cumulative
                    ' search over them ends within the loop.
                    For j = 0 To NParticles - 1
                        TotalW = TotalW + TempW(j, i)
                    Next

                    For j = 0 To NParticles - 1
                        TempW(j, i) = TempW(j, i) / TotalW
                    Next

                    For j = 0 To NParticles - 1
                        ParamStr = ""
                        For k = 6 To TransCntOutStages.GetUpperBound(0)
                            ParamStr = ParamStr & "," & TransCntOutStages(k, j, i)
                        Next
                        ' Rows are written after normalization, so WEIGHT holds the normalized
                        ' weight. These rows carry no density columns.
                        SWOut.WriteLine(j & "," & TransCntOutStages(0, j, i) & "," & TransCntOutStages(1, j, i) & "," & TransCntOutStages(3, j, i) & "," & TransCntOutStages(4, j, i) & "," & TransCntOutStages(5, j, i) & "," & TempW(j, i) & "," & TransCntOutStages(2, j, i))
                    Next
                End If

                ' Closing here flushes each stage's file before the next stage opens a new one.
                SWOut.Close() : SWOut = Nothing
                FSOut.Close() : FSOut = Nothing
            Next

            ' Only the last simulator instance created is read here, so only its messages are
            ' copied. Any error among them sets bErrorCondition.
            For i = 0 To TempSEIIVHI.MsgLog.MessageCount - 1
                MsgLog.AddMessage(TempSEIIVHI.MsgLog.MessageText(i), TempSEIIVHI.MsgLog.MessageType(i))
                If TempSEIIVHI.MsgLog.MessageType(i) = SEMessageType.mtError Then bErrorCondition = True
            Next

            MsgLog.AddMessage("Simulations complete", SEMessageType.mtMessage)
            TempSEIIVHI = Nothing

            ' Returns the number of particles accepted in the last stage that ran. This is
            ' NParticles unless the attempt limit ended the run.
            Return Particle
        Catch ex As Exception
            ' Errors are shown to the user, and execution falls through to the final return of 0.
            Call ShowErrorMessage(ex)
        Finally
            ' Runs on every exit, including a cancel's Return 0, so progress is reset and open
            ' writers are closed.
            InformProgress(0)
            If Not SWOut Is Nothing Then
                Try
                    SWOut.Close() : SWOut = Nothing
                    FSOut.Close() : FSOut = Nothing
                Catch ex As Exception

                End Try
            End If
            ' The attempt limit and a cancel leave the initial sample file open as well.
            If Not SWOutSampl Is Nothing Then SWOutSampl.Close()
        End Try
        ' Reached only after an exception, so 0 signals that no result was produced.
        Return 0
    End Function


End Class
End Namespace
