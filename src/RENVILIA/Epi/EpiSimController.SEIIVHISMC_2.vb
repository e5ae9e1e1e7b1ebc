Imports ESRI.ArcGIS.Geodatabase
Imports GardaTia.RENVILIA.Math
Imports GardaTia.RENVILIA.Epi.Init

Namespace RENVILIA.Epi
    Partial Friend Class EpiSimController
        Inherits BTProgressMonitor

#Region "Module Variables"
#End Region

#Region "Modeling"
        Friend Function RunSEIIVHISMC_2(ByVal NParticles As Integer, _
                                        ByVal Epsilon() As Double, _
                                        ByVal ObsOutbreaks() As Double, _
                                        ByVal Birth As Double, _
                                        ByVal Death As Double, _
                                        ByVal Expos As Double, _
                                        ByVal Infec As Double, _
                                        ByVal InfecHI As Double, _
                                        ByVal MinRho As Double, _
                                        ByVal MaxRho As Double, _
                                        ByVal KRho As Double, _
                                        ByVal TransModel As Integer, _
                                        ByVal nS As Integer, _
                                        ByVal nE As Integer, _
                                        ByVal nI As Integer, _
                                        ByVal ExternalInfection As Double, _
                                        ByVal RPhi As Double, _
                                        ByVal MinBeta As Double, _
                                        ByVal MaxBeta As Double, _
                                        ByVal KBeta As Double, _
                                        ByVal sOutPrefix As String) As Integer

            '---local variables---
            Dim pFS As System.IO.FileStream = Nothing
            Dim swWriter As System.IO.StreamWriter = Nothing
            Dim SampleFsTest As System.IO.FileStream = Nothing
            Dim SampleWriterTest As System.IO.StreamWriter = Nothing

            Dim ParamP As Integer ' HI model

            Dim a As Double

            Dim HITrips() As Double

            Dim lRet As Int64

            Dim i, j, k, s As Integer
            Dim iSampleNo As Integer        'sample number written to the initial sample file.
            Dim iSelectedPart As Integer    'particle selected from the previous stage.
            Dim nSMCStages As Integer       'upper bound of the SMC stages.

            Dim Particles(,,) As Double     '3D array. First layer is ParamP (the He's intervention model)
            '                               '          second is the ParamR parameter (rho)
            '                               '          third is the ParamF parameter (fitness measure)
            '                               '          fourth is the ParamT parameter (transmission model)
            '                               '          fifth is the ParamB parameter (transmission parameter)
            '                               'second dimension is for each particle
            '                               'third dimension is the number of stages (zero is the initial sample.).
            Dim Weights(,) As Double        'First layer is the particle
            '                               'Second layer is the number of stages (zero is the initial sample.).
            '---variables used in the SMC steps
            Dim Numerator As Double
            Dim Kernel As Double
            Dim a1 As Double, B1 As Double, c1 As Double, r As Double
            Dim RVG As Math.RandomNumberGenerator
            '---variables used in normalization
            Dim Norm_WgtSum As Double
            '---debug
            Dim ErrPrint As String
            Dim RanCumWgt As Double
            Dim iSampledPartIdx As Integer

            RVG = New Math.RandomNumberGenerator
            RVG.SetDistributionNormal(0, 1)

            ErrPrint = ""

            ' This is the product of the two uniform prior densities. For example, rho in [0,2]
            ' and beta in [0,0.5] give 1/2 * 1/0.5 = 1. It is constant for every particle, so it
            ' cancels when the weights are normalized.
            a1 = 1 / (MaxRho - MinRho) * (1 / (MaxBeta - MinBeta))

            Try

                StatusMessage = "Simulating..."

                Dim cEpiStochSimSEIIVHI As New EpiStochSimSEIIVHI

                ' The number of stages is fixed by the size of Epsilon, and stage s keeps only
                ' particles whose distance is at most Epsilon(s).
                nSMCStages = Epsilon.GetUpperBound(0)
                ' Parameters are stored as Particles(slot, particle, stage), and weights as
                ' Weights(particle, stage).
                ReDim Particles(5, NParticles - 1, nSMCStages)
                ReDim Weights(NParticles - 1, nSMCStages)

                For s = 0 To nSMCStages
                    '---re-initialize variables
                    StatusMessage = "SMC stage " & (s + 1) & " of " & (nSMCStages + 1) & "..."

                    ' One CSV file is written per stage, using 1-based stage numbers.
                    ' FileMode.Create overwrites any existing file.
                    pFS = New System.IO.FileStream(sOutFolder & "\" & sOutPrefix & "_stage" & s + 1 & "_particles.csv", System.IO.FileMode.Create)
                    swWriter = New System.IO.StreamWriter(pFS)
                    swWriter.WriteLine("PARTICLEID,HIMODEL,RHO,TRANSMODEL,BETA,WEIGHT,FIT,DENS1,DENS2,DENS3,DENS4,DENS5")

                    k = 0
                    j = 0
                    If s = 0 Then
                        '---Take initial sample from prior distribution---

                        '---this is the sample number we are looking for
                        iSampleNo = 1

                        '---file to write the initial sample to.
                        SampleFsTest = New System.IO.FileStream(sOutFolder & "\" & sOutPrefix & "_initialsample.csv", System.IO.FileMode.Create)
                        SampleWriterTest = New System.IO.StreamWriter(SampleFsTest)
                        SampleWriterTest.WriteLine("SAMPLEID,HIMODEL,RHO,TRANSMODEL,BETA,WEIGHT,FIT")

                        '---initial sample weights are all the same.
                        For iSampledPartIdx = 0 To NParticles - 1
                            ' Stage 0 draws straight from the prior, so all its weights are equal.
                            ' For example, 100 particles get 0.01 each.
                            Weights(iSampledPartIdx, 0) = 1 / NParticles
                        Next iSampledPartIdx

                        Do Until k = NParticles
                            ' Progress is the share of particles accepted so far. For example, k =
                            ' 49 of 100 reports 50.
                            Me.InformProgress(CInt(((k + 1) * 100) / NParticles))

                            '---Draw sample from the prior distribution---

                            '---draw rho parameter: uniform(min,max)
                            c1 = (G_MASTER_RANDOM.NextDouble * (MaxRho - MinRho)) + MinRho

                            '---draw beta parameter: uniform(min,max)
                            B1 = (G_MASTER_RANDOM.NextDouble * (MaxBeta - MinBeta)) + MinBeta

                            '---draw HI model: random integer between 1 and 4
                            ParamP = Int(G_MASTER_RANDOM.NextDouble * 4) + 1
                            ' NextDouble is below 1, so the draw gives 1 to 4. This cap keeps the
                            ' model in 1..4 in any case.
                            If ParamP = 5 Then ParamP = 4

                            ' Both arrays are cleared for each candidate. HITrips has slots 0 to
                            ' nS+1; slot 0 stays empty.
                            ReDim TransCnt(Iters - 1)
                            ReDim HITrips(nS + 1)

                            '---draw simulated sample---.
                            For i = 0 To Iters - 1
                                ' A new simulator is created for every run, so no population state
                                ' carries over between runs.
                                cEpiStochSimSEIIVHI = New EpiStochSimSEIIVHI
                                cEpiStochSimSEIIVHI.InitializePopulation(nS, nE, nI)
                                cEpiStochSimSEIIVHI.InitializeRates(Birth, Death, Expos, Infec, _
                                                   InfecHI, B1, RPhi, c1, ExternalInfection)
                                cEpiStochSimSEIIVHI.SetNStages(EStages, IStages)
                                lRet = lRet + cEpiStochSimSEIIVHI.Calculate(ParamP, 1)

                                '---get total transmissions
                                TransCnt(i) = cEpiStochSimSEIIVHI.SimulationTransmissionCount
                                ' Slot 1 + n holds outbreak size n, as in the later stages, so
                                ' the count must lie in 0..nS.
                                HITrips(TransCnt(i) + 1) = HITrips(TransCnt(i) + 1) + 1
                            Next i

                            '---calculate percentage
                            For i = 0 To nS + 1
                                ' Converts counts to fractions of Iters. For example, 250 of 1000
                                ' runs gives 0.25.
                                HITrips(i) = HITrips(i) / Iters
                            Next

                            '---sum of squared distances between the observed and simulated outbreak distributions.
                            a = 0
                            ' Index 0 is left out of the distance. ObsOutbreaks needs at least
                            ' nS+2 entries.
                            For i = 1 To nS + 1
                                a = a + (ObsOutbreaks(i) - HITrips(i)) ^ 2
                            Next

                            ' Every candidate is written to the initial sample file, accepted or
                            ' not. Its weight column is always 1/NParticles.
                            SampleWriterTest.WriteLine(iSampleNo & "," & ParamP & "," & c1 & "," & TransModel & "," & B1 & "," & Weights(k, s) & "," & a)

                            If a <= Epsilon(s) Then
                                '---if the sample is within the epsilon distance then store it---
                                Particles(0, k, s) = ParamP
                                Particles(1, k, s) = c1
                                Particles(2, k, s) = a
                                Particles(3, k, s) = TransModel
                                Particles(4, k, s) = B1

                                ' HITrips(1) to HITrips(5) are written, so nS must be at least 4
                                ' or this line throws.
                                swWriter.WriteLine(k & "," & ParamP & "," & c1 & "," & TransModel & "," & B1 & "," & Weights(k, s) & "," & a & "," & HITrips(1) & "," & HITrips(2) & "," & HITrips(3) & "," & HITrips(4) & "," & HITrips(5))

                                ' Resetting j on acceptance makes G_MAX_ATTEMPTS a limit on
                                ' consecutive rejections, not on total draws.
                                j = 0
                                k = k + 1
                            End If

                            ' The check runs before j is incremented, so the run stops after
                            ' G_MAX_ATTEMPTS+1 rejections in a row. The GoTo skips all remaining
                            ' stages, and the function then returns the number of particles
                            ' accepted in the current stage.
                            If j = G_MAX_ATTEMPTS Then
                                MsgLog.AddMessage("The maximum allowable number of attempts (" & G_MAX_ATTEMPTS & ") to generate a sample has been reached without a sample being generated. Quiting program. Try using larger values of epsilon.", SEMessageType.mtError)
                                GoTo exitfunction
                            End If

                            ' DoEvents lets the UI update and the cancel flag be set. Cancelling
                            ' returns 0, and the Finally block still closes the open stage file.
                            System.Windows.Forms.Application.DoEvents()
                            If G_CANCEL_ALL_PROCESSING Then
                                RunSEIIVHISMC_2 = 0
                                Exit Function
                            End If

                            j = j + 1
                        Loop

                        SampleWriterTest.Close()
                        SampleWriterTest = Nothing
                        SampleFsTest.Close()
                        SampleFsTest = Nothing

                    Else
                        Do Until k = NParticles
                            Me.InformProgress(CInt(((k + 1) * 100) / NParticles))

                            '----   Step 2(b)  -------------------
                            '   Randomly sample a particle ⍬i
                            '   from the previous iteration
                            '   according to the particle
                            '   weights.

                            r = G_MASTER_RANDOM.NextDouble()

                            '---get the particle by cumulative weight
                            RanCumWgt = 0
                            ' Roulette selection over the previous stage's weights, which sum to
                            ' 1. For example, weights 0.2, 0.5, 0.3 with r = 0.6 pick index 1. If
                            ' rounding leaves the running total below r, iSelectedPart keeps its
                            ' earlier value.
                            For iSampledPartIdx = 0 To NParticles - 1
                                RanCumWgt = RanCumWgt + Weights(iSampledPartIdx, s - 1)
                                If RanCumWgt >= r Then
                                    '---if the current cumulative weight is greather than or equal to the random draw
                                    '   then we have selected this particle.
                                    iSelectedPart = iSampledPartIdx
                                    Exit For
                                End If
                            Next iSampledPartIdx

                            '----   Step 2(c)  -------------------
                            '   Perturb the particles ⍬*i to
                            '   obtain ⍬*
                            '   Here, use a truncated normal kernel

                            c1 = -1
                            B1 = -1
                            ' The -1 starting values force at least one draw only when -1 lies
                            ' below MinRho and MinBeta. Each loop then redraws until the value
                            ' falls inside the prior range, so proposals never leave the prior's
                            ' support.
                            Do Until ((c1 >= MinRho) AndAlso (c1 <= MaxRho))
                                c1 = Particles(1, iSelectedPart, s - 1) + (RVG.NextValue * KRho)
                            Loop

                            Do Until ((B1 >= MinBeta) AndAlso (B1 <= MaxBeta))
                                B1 = Particles(4, iSelectedPart, s - 1) + (RVG.NextValue * KBeta)
                            Loop

                            ' The HI model and the transmission model are carried over unchanged
                            ' from the selected particle; only rho and beta are perturbed. The
                            ' TransModel argument is overwritten here.
                            ParamP = Int(Particles(0, iSelectedPart, s - 1))
                            TransModel = Int(Particles(3, iSelectedPart, s - 1))

                            '---draw simulated sample---.
                            ReDim TransCnt(Iters - 1)
                            ReDim HITrips(nS + 1)
                            For i = 0 To Iters - 1
                                cEpiStochSimSEIIVHI = New EpiStochSimSEIIVHI
                                cEpiStochSimSEIIVHI.InitializePopulation(nS, nE, nI)
                                cEpiStochSimSEIIVHI.InitializeRates(Birth, Death, Expos, Infec, InfecHI, B1, RPhi, c1, ExternalInfection)
                                cEpiStochSimSEIIVHI.SetNStages(EStages, IStages)
                                lRet = lRet + cEpiStochSimSEIIVHI.Calculate(ParamP, 1)

                                '---get total transmissions
                                TransCnt(i) = cEpiStochSimSEIIVHI.SimulationTransmissionCount
                                ' Here a transmission count c is tallied at index c+1, so c may be
                                ' at most nS. A larger count throws IndexOutOfRange, which the
                                ' Catch block reports.
                                HITrips(TransCnt(i) + 1) = HITrips(TransCnt(i) + 1) + 1
                            Next i

                            '---calculate percentage
                            For i = 0 To nS + 1
                                HITrips(i) = HITrips(i) / Iters
                            Next i

                            '---sum of squared distances between the observed and simulated outbreak distributions.
                            a = 0
                            For i = 1 To nS + 1
                                a = a + (ObsOutbreaks(i) - HITrips(i)) ^ 2
                            Next i

                            If a <= Epsilon(s) Then
                                '---if the sample is within the epsilon distance then store it---
                                Particles(0, k, s) = ParamP
                                Particles(1, k, s) = c1
                                Particles(2, k, s) = a
                                Particles(3, k, s) = TransModel
                                Particles(4, k, s) = B1

                                '----   Step 2(d)  -------------------
                                '   Calculate the weight ωs*
                                '   Here, use a truncated normal kernel

                                Numerator = 0

                                For i = 0 To NParticles - 1
                                    ' Each previous particle adds its weight times the normal
                                    ' densities of moving from it to the new rho and beta, using
                                    ' the same KRho and KBeta as the perturbation. Dividing the
                                    ' constant prior a1 by this sum gives the new weight. Only
                                    ' previous particles of the same HI model count, as the model is
                                    ' copied unchanged and no other particle can propose it.
                                    Kernel = Weights(i, s - 1) * MathFunctions.DensityNormalDistribution(Particles(1, i, s - 1), Particles(1, k, s), KRho) * MathFunctions.DensityNormalDistribution(Particles(4, i, s - 1), Particles(4, k, s), KBeta)
                                    If Particles(0, i, s - 1) = ParamP Then Numerator = Numerator + Kernel
                                Next

                                '---the denominator is based on the uniform prior distributions of rho and beta,
                                '   which is a constant ( u(rho)*u(beta) ) per iteration.
                                Weights(k, s) = a1 / Numerator

                                j = 0
                                k = k + 1
                            End If

                            If j = G_MAX_ATTEMPTS Then
                                MsgLog.AddMessage("The maximum allowable number of attempts (" & G_MAX_ATTEMPTS & ") to generate a sample has been reached without a sample being generated. Quiting program. Try using larger values of epsilon.", SEMessageType.mtError)
                                GoTo exitfunction
                            End If

                            System.Windows.Forms.Application.DoEvents()
                            If G_CANCEL_ALL_PROCESSING Then
                                RunSEIIVHISMC_2 = 0
                                Exit Function
                            End If

                            j = j + 1
                        Loop

                        '---normalize weights---
                        Norm_WgtSum = 0

                        ' Weights are normalized to sum to 1 because the next stage's cumulative
                        ' selection compares against a draw in [0,1). For example, raw weights 2,
                        ' 6, 2 become 0.2, 0.6, 0.2.
                        For i = 0 To NParticles - 1
                            Norm_WgtSum = Norm_WgtSum + Weights(i, s)
                        Next

                        For i = 0 To NParticles - 1
                            Weights(i, s) = Weights(i, s) / Norm_WgtSum
                        Next

                        '---write out sample and weights to a file---
                        For i = 0 To NParticles - 1
                            ErrPrint = ""
                            For j = 6 To Particles.GetUpperBound(0)
                                ErrPrint = ErrPrint & "," & Particles(j, i, s)
                            Next

                            ' In later stages, rows are written only after all particles are
                            ' accepted and their weights normalized. The DENS columns are left
                            ' empty.
                            swWriter.WriteLine(i & "," & Particles(0, i, s) & "," & Particles(1, i, s) & "," & Particles(3, i, s) & "," & Particles(4, i, s) & "," & Weights(i, s) & "," & Particles(2, i, s))

                        Next i
                    End If

                    swWriter.Close()
                    swWriter = Nothing
                    pFS.Close()
                    pFS = Nothing

                Next s

exitfunction:

                ' Only the last simulator instance's messages are copied. Any error among them
                ' sets bErrorCondition.
                For i = 0 To cEpiStochSimSEIIVHI.MsgLog.MessageCount - 1
                    MsgLog.AddMessage(cEpiStochSimSEIIVHI.MsgLog.MessageText(i), cEpiStochSimSEIIVHI.MsgLog.MessageType(i))
                    If cEpiStochSimSEIIVHI.MsgLog.MessageType(i) = SEMessageType.mtError Then
                        bErrorCondition = True
                    End If
                Next

                Call MsgLog.AddMessage("Simulations complete", SEMessageType.mtMessage)

                cEpiStochSimSEIIVHI = Nothing

                ' Returns the number of particles accepted in the last stage reached. This is
                ' NParticles when every stage completes.
                RunSEIIVHISMC_2 = k

            Catch ex As Exception
                ShowErrorMessage(ex)
            Finally
                Me.InformProgress(0)
                ' swWriter is Nothing after a normal stage close, so this only closes a stage file
                ' left open by an exception. Errors raised while closing are ignored.
                If swWriter IsNot Nothing Then
                    Try
                        swWriter.Close()
                        swWriter = Nothing
                        pFS.Close()
                        pFS = Nothing
                    Catch ex1 As Exception
                    End Try
                End If
                ' The attempt limit and a cancel leave the initial sample file open as well.
                If SampleWriterTest IsNot Nothing Then SampleWriterTest.Close()
            End Try
        End Function
#End Region
    End Class
End Namespace
