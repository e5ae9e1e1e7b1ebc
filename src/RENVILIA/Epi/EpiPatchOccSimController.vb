Imports GardaTia.RENVILIA.Math

Namespace RENVILIA.Epi

    ''' <summary>
    ''' Holds one configuration shared by all the run methods. The dSim fields double as the working
    ''' draw, so a run leaves its last sampled values in them, and the next call's initial
    ''' SetParameters sees those values.
    ''' </summary>
    Friend Class EpiPatchOccSimController
        Inherits BTProgressMonitor

        ''' <summary>
        ''' Lower bounds of the ranges for beta, delta, kappa, psi, mu and phi. Uniform draws
        ''' compute NextDouble * (max - min) + min, and the perturbation loops of the staged runs
        ''' redraw until a value lies between min and max inclusive.
        ''' </summary>
        Private dMinBeta As Double
        Private dMinDelta As Double
        Private dMinKappa As Double
        Private dMinPsi As Double
        Private dMinMu As Double
        Private dMinPhi As Double
        ''' <summary>
        ''' Upper bounds matching the minimums above. A bound equal to its minimum fixes that
        ''' parameter: the uniform draw then always returns the minimum, and RunPatchOccSim1SMC3
        ''' leaves that parameter out of its prior and kernel products.
        ''' </summary>
        Private dMaxBeta As Double
        Private dMaxDelta As Double
        Private dMaxKappa As Double
        Private dMaxPsi As Double
        Private dMaxMu As Double
        Private dMaxPhi As Double
        ''' <summary>
        ''' Current draw, overwritten by every sampling step and passed to SetParameters. The values
        ''' persist between calls, so the setup call at the start of each run uses the previous
        ''' run's last draw, or zeros on a fresh object.
        ''' </summary>
        Private dSimBeta As Double
        Private dSimDelta As Double
        Private dSimKappa As Double
        Private dSimPsi As Double
        Private dSimMu As Double
        Private dSimPhi As Double

        ''' <summary>
        ''' Fixed model values, forwarded unchanged to every SetParameters call and copied into each
        ''' output row of the staged runs.
        ''' </summary>
        Private dGamma1 As Double
        Private dGamma2 As Double
        Private dGamma3 As Double
        Private dRho As Double
        ''' <summary>
        ''' Never set from outside. Each draw recomputes it as TrickleParam1 + TrickleParam2*mu +
        ''' TrickleParam3*mu^2 + TrickleParam4*mu^3. Example: coefficients 0.1, 0.2, 0.3 and 0.4
        ''' with mu = 2 give 0.1 + 0.4 + 1.2 + 3.2 = 4.9.
        ''' </summary>
        Private dTau As Double
        ''' <summary>
        ''' Coefficients of the cubic in mu that yields tau, constant term first.
        ''' </summary>
        Private dTrickleParam1 As Double
        Private dTrickleParam2 As Double
        Private dTrickleParam3 As Double
        Private dTrickleParam4 As Double

        ''' <summary>
        ''' Passed to SetPopulationData as the number of time steps when a run loads its data.
        ''' </summary>
        Private TimeSteps As Integer
        ''' <summary>
        ''' Number of simulations in the plain sweep of RunPatchOccSim1. Every staged run overwrites
        ''' it with the upper bound of its Epsilon array, so after such a run the Iterations
        ''' property reads back the last stage index.
        ''' </summary>
        Private Iters As Integer
        ''' <summary>
        ''' Forwarded as the final argument of every SetParameters call.
        ''' </summary>
        Private Burnin As Integer

        ''' <summary>
        ''' Index handed to Epi.DistanceMetric to select the metric compared with Epsilon in the
        ''' staged runs. The extra metric columns of RunPatchOccSim1, SMC4 and SMC5 read metrics 1
        ''' to 6 whatever this holds.
        ''' </summary>
        Private DMID As Integer

        ''' <summary>
        ''' Paths stored by SetInputFiles and read only when a run calls SetPopulationData.
        ''' </summary>
        Private sFileOccupancy As String = ""
        Private sFilePopulation As String = ""
        ''' <summary>
        ''' Output files are built as folder &amp; "\" &amp; prefix &amp; suffix, so a folder that
        ''' already ends in a separator produces a doubled backslash in the path.
        ''' </summary>
        Private sOutFolder As String = ""
        Private sOutPrefix As String = ""

        ''' <summary>
        ''' Set whenever a copied simulator message has type mtError. Nothing in this class resets
        ''' it, so it persists across runs on the same object. RunPatchOccSim1 tests it alongside
        ''' Epi.ErrorCondition to stop its loops.
        ''' </summary>
        Private bErrorCondition As Boolean = False
        ''' <summary>
        ''' Read only by the plain sweep of RunPatchOccSim1, which then calls WriteSimulatedData
        ''' after each simulation.
        ''' </summary>
        Private bWriteData As Boolean = False
        ''' <summary>
        ''' Copied to each new simulator's WriteDebugFile before any other call on it.
        ''' </summary>
        Private bWriteDebug As Boolean = False

        Friend Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Stored as given, with no range check. It reaches Epi.DistanceMetric unchanged, which the
        ''' other columns here index from 1 to 6.
        ''' </summary>
        Friend Property DistanceMeasureID() As Integer
            Get
                Return DMID
            End Get
            Set(ByVal Value As Integer)
                DMID = Value
            End Set
        End Property

        ''' <summary>
        ''' Sweep length for RunPatchOccSim1. Running any staged method replaces the stored value
        ''' with that method's stage count minus one.
        ''' </summary>
        Friend Property Iterations() As Integer
            Get
                Return Iters
            End Get
            Set(ByVal Value As Integer)
                Iters = Value
            End Set
        End Property

        Friend Property WriteData() As Boolean
            Get
                Return bWriteData
            End Get
            Set(ByVal Value As Boolean)
                bWriteData = Value
            End Set
        End Property

        Friend Property WriteDebug() As Boolean
            Get
                Return bWriteDebug
            End Get
            Set(ByVal Value As Boolean)
                bWriteDebug = Value
            End Set
        End Property

        ''' <summary>
        ''' Stored only. Every run passes both values to Epi.SetOutput and also joins them itself to
        ''' build its own CSV paths.
        ''' </summary>
        Friend Sub SetOutput(ByVal OutFolder As String, ByVal OutPrefix As String)
            sOutFolder = OutFolder
            sOutPrefix = OutPrefix
        End Sub

        ''' <summary>
        ''' Arguments arrive as min/max pairs per parameter and are stored as given. The phi bounds
        ''' are read only by the plain sweep of RunPatchOccSim1, because the staged runs never
        ''' sample phi.
        ''' </summary>
        Friend Sub SetParametersSampled(ByVal MinBeta As Double, ByVal MaxBeta As Double, _
                                        ByVal MinDelta As Double, ByVal MaxDelta As Double, _
                                        ByVal MinKappa As Double, ByVal MaxKappa As Double, _
                                        ByVal MinPsi As Double, ByVal MaxPsi As Double, _
                                        ByVal MinMu As Double, ByVal MaxMu As Double, _
                                        ByVal MinPhi As Double, ByVal MaxPhi As Double)
            dMinBeta = MinBeta
            dMinDelta = MinDelta
            dMinKappa = MinKappa
            dMinPsi = MinPsi
            dMinMu = MinMu
            dMinPhi = MinPhi
            dMaxBeta = MaxBeta
            dMaxDelta = MaxDelta
            dMaxKappa = MaxKappa
            dMaxPsi = MaxPsi
            dMaxMu = MaxMu
            dMaxPhi = MaxPhi
        End Sub

        ''' <summary>
        ''' Tau is not an argument here; each draw derives it from mu with the four coefficients.
        ''' The time step count goes to data loading and the burn-in count to every SetParameters
        ''' call.
        ''' </summary>
        Friend Sub SetParametersFixed(ByVal Gamma1 As Double, ByVal Gamma2 As Double, ByVal Gamma3 As Double, ByVal Rho As Double, ByVal TrickleParam1 As Double, ByVal TrickleParam2 As Double, ByVal TrickleParam3 As Double, ByVal TrickleParam4 As Double, ByVal TimeStepCnt As Integer, ByVal BurninIterations As Integer)
            dGamma1 = Gamma1
            dGamma2 = Gamma2
            dGamma3 = Gamma3
            dRho = Rho
            dTrickleParam1 = TrickleParam1
            dTrickleParam2 = TrickleParam2
            dTrickleParam3 = TrickleParam3
            dTrickleParam4 = TrickleParam4
            TimeSteps = TimeStepCnt
            Burnin = BurninIterations
        End Sub

        ''' <summary>
        ''' The second argument becomes the occupancy path. Both paths are read only when a run
        ''' calls Epi.SetPopulationData.
        ''' </summary>
        Friend Sub SetInputFiles(ByVal Population As String, ByVal Bites As String)
            sFilePopulation = Population
            sFileOccupancy = Bites
        End Sub

        ''' <summary>
        ''' Chooses between two modes from the optional arguments. With all three positive, it
        ''' repeats simulations until FitTargetCount rows for the _fitsims file and WriteLimit rows
        ''' for the _rawsims file are filled, then writes both CSVs. Otherwise it runs Iters
        ''' independent simulations and lets the simulator write its own output. It returns 0 on
        ''' cancel, and it also returns 0, the Integer default, after an exception is shown.
        ''' </summary>
        Friend Function RunPatchOccSim1(Optional ByVal FitThreshold As Double = -1, Optional ByVal FitTargetCount As Integer = -1, Optional ByVal WriteLimit As Integer = -1) As Integer
            Dim dStartDate As DateTime = System.DateTime.Now
            Dim Epi As EpiPatchOcc1
            Dim HabitatDistances As Double()
            ' Number of distance metrics recorded per simulation, read as DistanceMetric(1) to
            ' DistanceMetric(6). With eight leading columns, each stored row holds 14 values.
            Dim FitMetricCount As Integer = 6
            Dim i As Integer
            Dim j As Integer

            Try

                Me.StatusMessage = "Simulating..."
                Epi = New EpiPatchOcc1()
                Epi.WriteDebugFile = bWriteDebug
                ' Configures the simulator with the current field values before output and data
                ' are set up. Each draw below calls SetParameters again with fresh values.
                Epi.SetParameters(dSimBeta, dSimDelta, dSimKappa, dSimPsi, dSimMu, dSimPhi, dGamma1, dGamma2, dGamma3, dRho, dTau, Burnin)
                Epi.SetOutput(sOutFolder, sOutPrefix)
                Epi.SetPopulationData(sFilePopulation, sFileOccupancy, TimeSteps)
                HabitatDistances = Epi.TrickleDistanceVector
                Dim HabitatCount As Integer = HabitatDistances.GetUpperBound(0) + 1
                ' The fitting mode needs all three values positive. The default -1 or a zero in
                ' any one of them selects the plain sweep in the Else branch.
                If FitThreshold > 0 AndAlso FitTargetCount > 0 AndAlso WriteLimit > 0 Then
                    Dim FitFound As Boolean = False
                    Dim FitCount As Integer = 0
                    Dim WriteCount As Integer = 0
                    Dim k As Integer = 0
                    ' Upper bound 7 + FitMetricCount gives 14 columns: beta, delta, kappa, psi,
                    ' mu, tau, the observed and simulated occupancy sums, then metrics 1 to 6.
                    ' WritePars uses the same layout.
                    Dim FitPars As Double(,) = New Double(FitTargetCount - 1, 7 + FitMetricCount) {}
                    Dim WritePars As Double(,) = New Double(WriteLimit - 1, 7 + FitMetricCount) {}
                    ' Each pass adds at most one row to each table. Both counters rise together,
                    ' so the loop runs max(FitTargetCount, WriteLimit) simulations. Example:
                    ' FitTargetCount 10 and WriteLimit 25 give 25 runs, and the first 10 of them
                    ' are also in FitPars.
                    Do Until FitFound
                        ' Progress follows FitPars only and is computed before k increments. It
                        ' shows 0% on the first pass and stays at 100 once k reaches
                        ' FitTargetCount while WritePars keeps filling. Example: k = 3 of 12 gives
                        ' 25.
                        Me.InformProgress(CInt((CDbl(k * 100) / CDbl(FitTargetCount))))
                        ' Maps a unit-interval draw linearly onto the bounds. Example: min 0.2,
                        ' max 0.6 and a draw of 0.25 give 0.2 + 0.25 * 0.4 = 0.3.
                        dSimBeta = G_MASTER_RANDOM.NextDouble * (dMaxBeta - dMinBeta) + dMinBeta
                        dSimDelta = G_MASTER_RANDOM.NextDouble * (dMaxDelta - dMinDelta) + dMinDelta
                        dSimKappa = G_MASTER_RANDOM.NextDouble * (dMaxKappa - dMinKappa) + dMinKappa
                        dSimPsi = G_MASTER_RANDOM.NextDouble * (dMaxPsi - dMinPsi) + dMinPsi
                        dSimMu = G_MASTER_RANDOM.NextDouble * (dMaxMu - dMinMu) + dMinMu
                        ' Recomputed for every draw so the tau passed to the simulator matches the
                        ' mu passed with it.
                        dTau = dTrickleParam1 + dTrickleParam2 * dSimMu + dTrickleParam3 * dSimMu ^ 2 + dTrickleParam4 * dSimMu ^ 3
                        ' Phi is passed as 0 in this mode and is never drawn.
                        Epi.SetParameters(dSimBeta, dSimDelta, dSimKappa, dSimPsi, dSimMu, 0, dGamma1, dGamma2, dGamma3, dRho, dTau, Burnin)
                        Epi.DoSimulation()
                        ' Once FitPars is full it takes no more rows, and later simulations only
                        ' feed WritePars.
                        If k < FitTargetCount Then
                            FitPars(k, 0) = dSimBeta
                            FitPars(k, 1) = dSimDelta
                            FitPars(k, 2) = dSimKappa
                            FitPars(k, 3) = dSimPsi
                            FitPars(k, 4) = dSimMu
                            FitPars(k, 5) = dTau
                            ' Read after DoSimulation, so the sums and metrics belong to this
                            ' draw.
                            FitPars(k, 6) = Epi.SumOccupancyObserved
                            FitPars(k, 7) = Epi.SumOccupancySimulated
                            For i = 0 To FitMetricCount - 1
                                FitPars(k, 8 + i) = Epi.DistanceMetric(i + 1)
                            Next
                            k += 1
                        End If
                        ' WritePars fills from its first row up to WriteLimit rows, independently
                        ' of the FitPars counter.
                        If WriteCount < WriteLimit Then
                            WritePars(WriteCount, 0) = dSimBeta
                            WritePars(WriteCount, 1) = dSimDelta
                            WritePars(WriteCount, 2) = dSimKappa
                            WritePars(WriteCount, 3) = dSimPsi
                            WritePars(WriteCount, 4) = dSimMu
                            WritePars(WriteCount, 5) = dTau
                            WritePars(WriteCount, 6) = Epi.SumOccupancyObserved
                            WritePars(WriteCount, 7) = Epi.SumOccupancySimulated
                            For i = 0 To FitMetricCount - 1
                                WritePars(WriteCount, 8 + i) = Epi.DistanceMetric(i + 1)
                            Next
                            WriteCount += 1
                        End If
                        ' Ends the loop only when both tables are full.
                        If k = FitTargetCount AndAlso WriteCount = WriteLimit Then
                            FitFound = True
                        End If
                        ' Tested after the rows are stored, so the simulation that raised the
                        ' error still appears in the tables. Rows never reached keep their default
                        ' zeros and are written as zeros below. bErrorCondition is not reset in
                        ' this method, so a True left by an earlier call ends the loop after its
                        ' first pass.
                        If bErrorCondition Or Epi.ErrorCondition Then
                            Exit Do
                        End If
                        ' Pumps pending window messages so the interface stays responsive during
                        ' the long loop. The cancel flag is read right after.
                        System.Windows.Forms.Application.DoEvents()
                        ' Cancel returns immediately, so no CSV is written, and Finally still
                        ' resets the progress bar.
                        If G_CANCEL_ALL_PROCESSING = True Then
                            Return 0
                        End If
                    Loop


                    Dim OutputData As String = ""
                    ' FileMode.Create replaces any existing file of the same name. All WriteLimit
                    ' rows of WritePars are written.
                    Dim OutputStream As New System.IO.FileStream(sOutFolder & "\" & sOutPrefix & "_rawsims.csv", IO.FileMode.Create)
                    Dim OutputWriter As New System.IO.StreamWriter(OutputStream)
                    OutputData = ""
                    ' Header: eight fixed names, then FIT1 to FIT6, matching the 14 array columns.
                    For i = 1 To FitMetricCount
                        OutputData &= ",FIT" & CStr(i)
                    Next
                    OutputWriter.WriteLine("BETA,DELTA,KAPPA,PSI,MU,TAU,OBSPREV,SIMPREV" & OutputData)
                    For j = 0 To WriteLimit - 1
                        ' Column 0 starts the line and the inner loop appends columns 1 to 13 with
                        ' leading commas, so each line has 14 values and no trailing comma.
                        OutputData = CStr(WritePars(j, 0))
                        For i = 1 To WritePars.GetUpperBound(1)
                            OutputData &= "," & CStr(WritePars(j, i))
                        Next
                        OutputWriter.WriteLine(OutputData)
                    Next
                    ' The writer is closed before its stream so buffered text reaches the file.
                    OutputWriter.Close()
                    OutputWriter = Nothing
                    OutputStream.Close()
                    OutputStream = Nothing

                    ' Same layout for FitPars, limited to FitTargetCount rows.
                    OutputStream = New System.IO.FileStream(sOutFolder & "\" & sOutPrefix & "_fitsims.csv", IO.FileMode.Create)
                    OutputWriter = New System.IO.StreamWriter(OutputStream)
                    OutputData = ""
                    For i = 1 To FitMetricCount
                        OutputData &= ",FIT" & CStr(i)
                    Next
                    OutputWriter.WriteLine("BETA,DELTA,KAPPA,PSI,MU,TAU,OBSPREV,SIMPREV" & OutputData)
                    For j = 0 To FitTargetCount - 1
                        OutputData = CStr(FitPars(j, 0))
                        For i = 1 To FitPars.GetUpperBound(1)
                            OutputData &= "," & CStr(FitPars(j, i))
                        Next
                        OutputWriter.WriteLine(OutputData)
                    Next
                    OutputWriter.Close()
                    OutputWriter = Nothing
                    OutputStream.Close()
                    OutputStream = Nothing

                    ' In this mode the simulator's log is copied only once, after all simulations
                    ' and both files. An mtError entry raises bErrorCondition, which stays set for
                    ' later calls.
                    For j = 0 To Epi.MsgLog.MessageCount - 1
                        MsgLog.AddMessage(Epi.MsgLog.MessageText(j), Epi.MsgLog.MessageType(j))
                        If Epi.MsgLog.MessageType(j) = SEMessageType.mtError Then
                            bErrorCondition = True
                        End If
                    Next

                Else
                    ' Plain sweep: Iters independent draws. Output comes from the simulator's own
                    ' writers rather than being collected here.
                    For i = 0 To Iters - 1
                        ' Counts the current iteration as done before it runs. Example: the first
                        ' of 4 iterations shows 25%.
                        Me.InformProgress(CInt(CDbl((i + 1) * 100) / CDbl(Iters)))

                        dSimBeta = G_MASTER_RANDOM.NextDouble * (dMaxBeta - dMinBeta) + dMinBeta
                        dSimDelta = G_MASTER_RANDOM.NextDouble * (dMaxDelta - dMinDelta) + dMinDelta
                        dSimKappa = G_MASTER_RANDOM.NextDouble * (dMaxKappa - dMinKappa) + dMinKappa
                        dSimPsi = G_MASTER_RANDOM.NextDouble * (dMaxPsi - dMinPsi) + dMinPsi
                        dSimMu = G_MASTER_RANDOM.NextDouble * (dMaxMu - dMinMu) + dMinMu
                        ' Phi is sampled in this mode, unlike the fitting mode, which passes 0.
                        dSimPhi = G_MASTER_RANDOM.NextDouble * (dMaxPhi - dMinPhi) + dMinPhi

                        dTau = dTrickleParam1 + dTrickleParam2 * dSimMu + dTrickleParam3 * dSimMu ^ 2 + dTrickleParam4 * dSimMu ^ 3
                        Epi.SetParameters(dSimBeta, dSimDelta, dSimKappa, dSimPsi, dSimMu, dSimPhi, dGamma1, dGamma2, dGamma3, dRho, dTau, Burnin)
                        Epi.DoSimulation()
                        ' Summary statistics are written by the simulator after every run.
                        ' WriteSimulatedData adds the per-run data only when WriteData is True.
                        Epi.WriteSummaryStats()
                        If bWriteData = True Then
                            Epi.WriteSimulatedData()
                        End If
                        ' The log is copied after every iteration, so an error message from this
                        ' simulation ends the sweep right away.
                        For j = 0 To Epi.MsgLog.MessageCount - 1
                            MsgLog.AddMessage(Epi.MsgLog.MessageText(j), Epi.MsgLog.MessageType(j))
                            If Epi.MsgLog.MessageType(j) = SEMessageType.mtError Then
                                bErrorCondition = True
                            End If
                        Next
                        ' Exit For leaves i at the index of the stopping iteration, and that index
                        ' becomes the return value.
                        If bErrorCondition Or Epi.ErrorCondition Then
                            Exit For
                        End If
                        System.Windows.Forms.Application.DoEvents()
                        If G_CANCEL_ALL_PROCESSING = True Then
                            Return 0
                        End If
                    Next
                End If

                MsgLog.AddMessage("Simulations complete", SEMessageType.mtMessage)
                Epi = Nothing
                ' After a full sweep, i equals Iters. After an error exit, it is the stopping
                ' index. In the fitting branch, i holds the end value of the last column loop,
                ' which is 14 with six metrics.
                Return i

            Catch ex As Exception
                ' The exception is shown and execution falls through to the end of the function,
                ' which returns the Integer default of 0.
                ShowErrorMessage(ex)

            Finally
                ' Runs on every exit path, including cancel and exceptions, so the progress bar is
                ' always reset.
                InformProgress(0)
            End Try
        End Function

        ''' <summary>
        ''' Staged rejection fitting without weights. Stage 0 accepts uniform prior draws whose
        ''' metric DMID is at most Epsilon(0). Each later stage picks a random particle from the
        ''' previous stage, adds normal noise of fixed width per parameter, and accepts on
        ''' Epsilon(i). It returns NParticles after all stages, the accepted count of a stage
        ''' stopped by the attempt limit or a simulator error, and 0 on cancel or exception.
        ''' </summary>
        Friend Function RunPatchOccSim1SMC(ByVal NParticles As Integer, ByVal Epsilon As Double(), _
                                           ByVal KBeta As Double, ByVal KDelta As Double, _
                                           ByVal KKappa As Double, ByVal KPsi As Double, _
                                           ByVal KMu As Double, ByVal KPhi As Double) As Integer
            Dim fs As System.IO.FileStream = Nothing
            Dim HabitatDistances As Double()
            Dim HabitatCount As Integer
            ' Indexed as parameter, particle, stage. The five parameter rows are beta, delta,
            ' kappa, psi and mu, and stage i reads only stage i - 1.
            Dim ParticleMatrix As Double(,,)
            ' A local standard normal source for the perturbation noise, kept apart from
            ' G_MASTER_RANDOM, which supplies the uniform draws and parent choices.
            Dim nRandomSampling As New GardaTia.RENVILIA.Math.RandomNumberGenerator()
            nRandomSampling.SetDistributionNormal(0, 1)
            Dim particleIndex1 As Integer
            Dim particleIndex2 As Integer
            Dim ParticleIndex_Prev As Integer
            Dim Epi As EpiPatchOcc1
            Dim sw As System.IO.StreamWriter = Nothing
            Dim fs3 As System.IO.FileStream = Nothing
            Dim sw3 As System.IO.StreamWriter = Nothing

            Try

                Me.StatusMessage = "Simulating..."
                Epi = New EpiPatchOcc1()
                Epi.WriteDebugFile = bWriteDebug
                ' One stage per Epsilon element. Example: Epsilon {5, 3, 1} gives Iters 2, three
                ' stages and files _stage1 to _stage3. Assigning the field also changes what
                ' Iterations reports.
                Iters = Epsilon.GetUpperBound(0)
                ParticleMatrix = New Double(4, NParticles - 1, Iters) {}
                ' Seeds the simulator with the leftover field values before the data are loaded.
                ' Every draw below replaces these parameters.
                Epi.SetParameters(dSimBeta, dSimDelta, dSimKappa, dSimPsi, dSimMu, dSimPhi, dGamma1, dGamma2, dGamma3, dRho, dTau, Burnin)
                ' The data are loaded once here and reused by every DoSimulation call in all
                ' stages.
                Epi.SetPopulationData(sFilePopulation, sFileOccupancy, TimeSteps)
                Epi.SetOutput(sOutFolder, sOutPrefix)
                HabitatDistances = Epi.TrickleDistanceVector
                HabitatCount = HabitatDistances.GetUpperBound(0) + 1
                For i As Integer = 0 To Iters
                    Me.StatusMessage = "SMC stage " & CStr(i + 1) & " of " & CStr(Iters + 1) & "..."
                    ' One CSV per stage listing the accepted particles. The stage number in the
                    ' name is one-based.
                    fs = New System.IO.FileStream(sOutFolder & "\" & sOutPrefix & "_stage" & CStr(i + 1) & "_particles.csv", IO.FileMode.Create)
                    sw = New System.IO.StreamWriter(fs)
                    sw.WriteLine("PARTICLEID,BETA,DELTA,KAPPA,PSI,MU,PHI,GAMMA1,GAMMA2,GAMMA3,RHO,TAU,FIT,OBSPREV,SIMPREV")
                    particleIndex1 = 0 'Keeps track of the # of parameter values that fit a specified threshold, epsilon
                    ' Counts simulations since the last acceptance, for comparison with
                    ' G_MAX_ATTEMPTS.
                    particleIndex2 = 0
                    If i = 0 Then
                        'Generate an initial sample directly from the prior
                        Dim particleIndex3 As Integer = 1
                        ' Every stage-0 draw is logged here with its metric, whether accepted or
                        ' not, which gives the unfiltered prior sample.
                        fs3 = New System.IO.FileStream(sOutFolder & "\" & sOutPrefix & "_initialsample.csv", IO.FileMode.Create)
                        sw3 = New System.IO.StreamWriter(fs3)
                        sw3.WriteLine("SAMPLEID,BETA,DELTA,KAPPA,PSI,MU,PHI,GAMMA1,GAMMA2,GAMMA3,RHO,TAU,FIT,OBSPREV,SIMPREV")
                        ' Each rejected draw costs one simulation. The loop stops only when
                        ' NParticles draws have passed Epsilon(0), or through one of the exits
                        ' below.
                        Do Until particleIndex1 = NParticles
                            ' Example: with 200 particles and 49 already accepted, this shows 50 *
                            ' 100 / 200 = 25%.
                            Me.InformProgress(CInt(CDbl((particleIndex1 + 1) * 100) / CDbl(NParticles)))
                            dSimBeta = G_MASTER_RANDOM.NextDouble * (dMaxBeta - dMinBeta) + dMinBeta
                            dSimDelta = G_MASTER_RANDOM.NextDouble * (dMaxDelta - dMinDelta) + dMinDelta
                            dSimKappa = G_MASTER_RANDOM.NextDouble * (dMaxKappa - dMinKappa) + dMinKappa
                            dSimPsi = G_MASTER_RANDOM.NextDouble * (dMaxPsi - dMinPsi) + dMinPsi
                            dSimMu = G_MASTER_RANDOM.NextDouble * (dMaxMu - dMinMu) + dMinMu
                            ' Phi is not drawn in this run; dSimPhi keeps whatever value the field
                            ' holds and is passed and written as such.
                            dTau = dTrickleParam1 + dTrickleParam2 * dSimMu + dTrickleParam3 * dSimMu ^ 2 + dTrickleParam4 * dSimMu ^ 3
                            Epi.SetParameters(dSimBeta, dSimDelta, dSimKappa, dSimPsi, dSimMu, dSimPhi, dGamma1, dGamma2, dGamma3, dRho, dTau, Burnin)
                            Epi.DoSimulation()
                            sw3.WriteLine(CStr(particleIndex3) & "," & CStr(dSimBeta) & "," & CStr(dSimDelta) & "," & CStr(dSimKappa) & "," & CStr(dSimPsi) & "," & CStr(dSimMu) & "," & CStr(dSimPhi) & "," & CStr(dGamma1) & "," & CStr(dGamma2) & "," & CStr(dGamma3) & "," & CStr(dRho) & "," & CStr(dTau) & "," & CStr(Epi.DistanceMetric(DMID)) & "," & CStr(Epi.SumOccupancyObserved) & "," & CStr(Epi.SumOccupancySimulated))
                            ' Accepted draws fill slot particleIndex1, so stage 0's slots hold the
                            ' accepted particles in acceptance order.
                            If Epi.DistanceMetric(DMID) <= Epsilon(i) Then
                                ParticleMatrix(0, particleIndex1, i) = dSimBeta
                                ParticleMatrix(1, particleIndex1, i) = dSimDelta
                                ParticleMatrix(2, particleIndex1, i) = dSimKappa
                                ParticleMatrix(3, particleIndex1, i) = dSimPsi
                                ParticleMatrix(4, particleIndex1, i) = dSimMu
                                sw.WriteLine(CStr(particleIndex1) & "," & CStr(dSimBeta) & "," & CStr(dSimDelta) & "," & CStr(dSimKappa) & "," & CStr(dSimPsi) & "," & CStr(dSimMu) & "," & CStr(dSimPhi) & "," & CStr(dGamma1) & "," & CStr(dGamma2) & "," & CStr(dGamma3) & "," & CStr(dRho) & "," & CStr(dTau) & "," & CStr(Epi.DistanceMetric(DMID)) & "," & CStr(Epi.SumOccupancyObserved) & "," & CStr(Epi.SumOccupancySimulated))
                                particleIndex2 = 0
                                particleIndex1 += 1
                            End If
                            ' A run of consecutive rejections aborts the whole fit. The check runs
                            ' before the counter is incremented, so with G_MAX_ATTEMPTS = 3 the
                            ' first particle stops on the fourth straight rejection and later
                            ' particles on the third after an acceptance. Exit For leaves the
                            ' stage loop, not only this Do loop. The Finally block then closes the
                            ' stage writer and the initial sample writer still open at that point.
                            If particleIndex2 = G_MAX_ATTEMPTS Then
                                MsgLog.AddMessage("The maximum allowable number of attempts (" & CStr(G_MAX_ATTEMPTS) & ") to generate a sample has been reached without a sample being generated. Quiting program. Try using larger values of epsilon.", SEMessageType.mtError)
                                Exit For
                            End If
                            ' A simulator error also leaves the stage loop. It shows up only
                            ' through the messages copied after the loop.
                            If Epi.ErrorCondition Then
                                Exit For
                            End If
                            System.Windows.Forms.Application.DoEvents()
                            If G_CANCEL_ALL_PROCESSING = True Then
                                Return 0
                            End If
                            particleIndex2 += 1
                        Loop
                        ' Reached only when stage 0 fills normally. The early-exit paths leave the
                        ' initial sample writer to Finally.
                        sw3.Close()
                        sw3 = Nothing
                        fs3.Close()
                        fs3 = Nothing
                    Else
                        ' Later stages build each candidate from a particle of the previous stage
                        ' instead of the prior.
                        Do Until particleIndex1 = NParticles
                            Me.InformProgress(CInt(CDbl((particleIndex1 + 1) * 100) / CDbl(NParticles)))

                            'Initialize a particle
                            ParticleIndex_Prev = CInt(Fix(G_MASTER_RANDOM.NextDouble * NParticles))
                            ' The -1 seeds make each bound loop below draw at least once, which
                            ' holds only while -1 is outside that parameter's bounds.
                            dSimBeta = -1
                            dSimDelta = -1
                            dSimKappa = -1
                            dSimPsi = -1
                            dSimMu = -1
                            ' Phi is reset to -1 here, so later-stage calls and rows in this run
                            ' carry -1 for phi.
                            dSimPhi = -1
                            ' Adds N(0,1) * KBeta to the parent value and redraws until the result
                            ' lies within the bounds, which cuts the noise off at the prior box.
                            ' With KBeta = 0 the parent value is used unchanged; it already lies
                            ' within the bounds, so one pass suffices.
                            Do Until dSimBeta >= dMinBeta AndAlso dSimBeta <= dMaxBeta
                                dSimBeta = ParticleMatrix(0, ParticleIndex_Prev, i - 1) + nRandomSampling.NextValue() * KBeta
                            Loop
                            Do Until dSimDelta >= dMinDelta AndAlso dSimDelta <= dMaxDelta
                                dSimDelta = ParticleMatrix(1, ParticleIndex_Prev, i - 1) + nRandomSampling.NextValue() * KDelta
                            Loop
                            Do Until dSimKappa >= dMinKappa AndAlso dSimKappa <= dMaxKappa
                                dSimKappa = ParticleMatrix(2, ParticleIndex_Prev, i - 1) + nRandomSampling.NextValue() * KKappa
                            Loop
                            Do Until dSimPsi >= dMinPsi AndAlso dSimPsi <= dMaxPsi
                                dSimPsi = ParticleMatrix(3, ParticleIndex_Prev, i - 1) + nRandomSampling.NextValue() * KPsi
                            Loop
                            ' Tau is recomputed inside the loop, so after the last pass it matches
                            ' the mu that was kept.
                            Do Until dSimMu >= dMinMu AndAlso dSimMu <= dMaxMu
                                dSimMu = ParticleMatrix(4, ParticleIndex_Prev, i - 1) + nRandomSampling.NextValue() * KMu
                                dTau = dTrickleParam1 + dTrickleParam2 * dSimMu + dTrickleParam3 * dSimMu ^ 2 + dTrickleParam4 * dSimMu ^ 3
                            Loop

                            Epi.SetParameters(dSimBeta, dSimDelta, dSimKappa, dSimPsi, dSimMu, dSimPhi, dGamma1, dGamma2, dGamma3, dRho, dTau, Burnin)
                            Epi.DoSimulation()
                            ' Uses the same threshold test as stage 0. Stage i's slots fill in
                            ' acceptance order, regardless of which parent produced each particle.
                            If Epi.DistanceMetric(DMID) <= Epsilon(i) Then
                                ParticleMatrix(0, particleIndex1, i) = dSimBeta
                                ParticleMatrix(1, particleIndex1, i) = dSimDelta
                                ParticleMatrix(2, particleIndex1, i) = dSimKappa
                                ParticleMatrix(3, particleIndex1, i) = dSimPsi
                                ParticleMatrix(4, particleIndex1, i) = dSimMu
                                sw.WriteLine(CStr(particleIndex1) & "," & CStr(dSimBeta) & "," & CStr(dSimDelta) & "," & CStr(dSimKappa) & "," & CStr(dSimPsi) & "," & CStr(dSimMu) & "," & CStr(dSimPhi) & "," & CStr(dGamma1) & "," & CStr(dGamma2) & "," & CStr(dGamma3) & "," & CStr(dRho) & "," & CStr(dTau) & "," & CStr(Epi.DistanceMetric(DMID)) & "," & CStr(Epi.SumOccupancyObserved) & "," & CStr(Epi.SumOccupancySimulated))
                                particleIndex2 = 0
                                particleIndex1 += 1
                            End If
                            ' The count here covers simulations only. Redraws inside the bound
                            ' loops above do not count toward the limit.
                            If particleIndex2 = G_MAX_ATTEMPTS Then
                                MsgLog.AddMessage("The maximum allowable number of attempts (" & CStr(G_MAX_ATTEMPTS) & ") to generate a sample has been reached without a sample being generated. Quiting program. Try using larger values of epsilon.", SEMessageType.mtError)
                                Exit For
                            End If
                            If Epi.ErrorCondition Then
                                Exit For
                            End If
                            System.Windows.Forms.Application.DoEvents()
                            If G_CANCEL_ALL_PROCESSING = True Then
                                Return 0
                            End If
                            particleIndex2 += 1
                        Loop
                    End If
                    ' The stage writer is closed and cleared before the next stage reopens the
                    ' same variables, so Finally finds them Nothing after a normal finish.
                    sw.Close()
                    sw = Nothing
                    fs.Close()
                    fs = Nothing
                Next
                ' Simulator messages are copied once, after all stages or an early exit. Any
                ' mtError entry sets the shared error flag.
                For i As Integer = 0 To Epi.MsgLog.MessageCount - 1
                    MsgLog.AddMessage(Epi.MsgLog.MessageText(i), Epi.MsgLog.MessageType(i))
                    If Epi.MsgLog.MessageType(i) = SEMessageType.mtError Then
                        bErrorCondition = True
                    End If
                Next
                MsgLog.AddMessage("Simulations complete", SEMessageType.mtMessage)
                Epi = Nothing
                ' Equals NParticles after a complete run; after an attempt-limit or simulator
                ' exit, it is the count accepted in the stopping stage.
                Return particleIndex1

            Catch ex As Exception
                ShowErrorMessage(ex)

            Finally
                InformProgress(0)
                ' sw is cleared after every normal stage close, so this block acts only when a
                ' stage ended early through an exit, cancel or exception. Close errors are
                ' swallowed so the remaining cleanup still runs.
                If sw IsNot Nothing Then
                    Try
                        sw.Close()
                        sw = Nothing
                        fs.Close()
                        fs = Nothing
                    Catch exc As Exception

                    End Try
                End If
                ' The attempt limit, a simulator error and a cancel leave the initial sample file open as well.
                If sw3 IsNot Nothing Then sw3.Close()
            End Try
        End Function

        ''' <summary>
        ''' Adds importance weights to the staged fit. Stage 0 particles get weight 1/N each. Each
        ''' later stage picks parents by cumulative weight, perturbs them with fixed widths, weights
        ''' each accepted particle by KPrior over the weighted kernel density of the previous
        ''' population, and then normalizes the stage's weights to sum to 1. Rows of later stages
        ''' are written only after that normalization, so the files carry final weights.
        ''' </summary>
        Friend Function RunPatchOccSim1SMC2(ByVal NParticles As Integer, ByVal Epsilon As Double(), _
                                           ByVal KBeta As Double, ByVal KDelta As Double, _
                                           ByVal KKappa As Double, ByVal KPsi As Double, _
                                           ByVal KMu As Double, ByVal KPhi As Double) As Integer
            Dim fs As System.IO.FileStream = Nothing
            Dim HabitatDistances As Double()
            Dim HabitatCount As Integer
            Dim sw As System.IO.StreamWriter = Nothing
            Dim fs3 As System.IO.FileStream = Nothing
            Dim sw3 As System.IO.StreamWriter = Nothing
            Dim ParticleMatrix As Double(,,)
            Dim ParticleWeights As Double(,)
            Dim nRandomSampling As New GardaTia.RENVILIA.Math.RandomNumberGenerator()
            nRandomSampling.SetDistributionNormal(0, 1)
            Dim particleIndex1 As Integer
            Dim particleIndex2 As Integer
            Dim ParticleIndex_Prev As Integer
            Dim Epi As EpiPatchOcc1
            Dim DenominatorSum As Double
            Dim DenominatorTerm As Double
            Dim rand As Double
            Dim sumWts As Double
            Dim KPrior As Double

            Try

                ' KPrior is the product of 1/(max - min) over the perturbed parameters, with KBeta
                ' = 0 giving 1 outright and the others included only for positive widths. Example:
                ' beta in [0, 2] and delta in [0, 0.5] give 0.5 * 2 = 1. The value is one constant
                ' for the whole call, so each stage's normalization divides it back out.
                If KBeta = 0 Then
                    KPrior = 1
                Else
                    KPrior = 1 / (dMaxBeta - dMinBeta)
                End If
                If KDelta > 0 Then
                    KPrior *= 1 / (dMaxDelta - dMinDelta)
                End If
                If KKappa > 0 Then
                    KPrior *= 1 / (dMaxKappa - dMinKappa)
                End If
                If KPsi > 0 Then
                    KPrior *= 1 / (dMaxPsi - dMinPsi)
                End If
                If KMu > 0 Then
                    KPrior *= 1 / (dMaxMu - dMinMu)
                End If
                Me.StatusMessage = "Simulating..."
                Epi = New EpiPatchOcc1()
                Epi.WriteDebugFile = bWriteDebug
                Iters = Epsilon.GetUpperBound(0)
                ' Ten rows: 0 to 4 hold the parameters, 5 holds phi as -1, 6 tau, 7 the selected
                ' metric, 8 the observed and 9 the simulated occupancy. Stage 0 fills only rows 0
                ' to 4, which are the only rows later stages read back.
                ParticleMatrix = New Double(9, NParticles - 1, Iters) {}
                ' One weight per particle and stage. Column i - 1 drives both parent choice and
                ' the weight denominator at stage i.
                ParticleWeights = New Double(NParticles - 1, Iters) {}
                Epi.SetParameters(dSimBeta, dSimDelta, dSimKappa, dSimPsi, dSimMu, dSimPhi, dGamma1, dGamma2, dGamma3, dRho, dTau, Burnin)
                Epi.SetPopulationData(sFilePopulation, sFileOccupancy, TimeSteps)
                Epi.SetOutput(sOutFolder, sOutPrefix)
                HabitatDistances = Epi.TrickleDistanceVector
                HabitatCount = HabitatDistances.GetUpperBound(0) + 1
                For i As Integer = 0 To Iters
                    Me.StatusMessage = "SMC stage " & CStr(i + 1) & " of " & CStr(Iters + 1) & "..."
                    fs = New System.IO.FileStream(sOutFolder & "\" & sOutPrefix & "_stage" & CStr(i + 1) & "_particles.csv", IO.FileMode.Create)
                    sw = New System.IO.StreamWriter(fs)
                    sw.WriteLine("PARTICLEID,BETA,DELTA,KAPPA,PSI,MU,PHI,GAMMA1,GAMMA2,GAMMA3,RHO,TAU,WEIGHT,FIT,OBSPREV,SIMPREV")
                    particleIndex1 = 0 'Keeps track of the # of parameter values that fit a specified threshold, epsilon
                    particleIndex2 = 0
                    If i = 0 Then
                        'Generate an initial sample directly from the prior
                        Dim particleIndex3 As Integer = 1
                        fs3 = New System.IO.FileStream(sOutFolder & "\" & sOutPrefix & "_initialsample.csv", IO.FileMode.Create)
                        sw3 = New System.IO.StreamWriter(fs3)
                        sw3.WriteLine("SAMPLEID,BETA,DELTA,KAPPA,PSI,MU,PHI,GAMMA1,GAMMA2,GAMMA3,RHO,TAU,WEIGHT,FIT,OBSPREV,SIMPREV")
                        ' Uniform stage-0 weights are set before sampling so the CSV rows can show
                        ' them. Example: 100 particles give 0.01 each.
                        For k As Integer = 0 To NParticles - 1
                            ParticleWeights(k, 0) = 1.0 / NParticles
                        Next
                        Do Until particleIndex1 = NParticles
                            Me.InformProgress(CInt(CDbl((particleIndex1 + 1) * 100) / CDbl(NParticles)))
                            dSimBeta = G_MASTER_RANDOM.NextDouble * (dMaxBeta - dMinBeta) + dMinBeta
                            dSimDelta = G_MASTER_RANDOM.NextDouble * (dMaxDelta - dMinDelta) + dMinDelta
                            dSimKappa = G_MASTER_RANDOM.NextDouble * (dMaxKappa - dMinKappa) + dMinKappa
                            dSimPsi = G_MASTER_RANDOM.NextDouble * (dMaxPsi - dMinPsi) + dMinPsi
                            dSimMu = G_MASTER_RANDOM.NextDouble * (dMaxMu - dMinMu) + dMinMu
                            dTau = dTrickleParam1 + dTrickleParam2 * dSimMu + dTrickleParam3 * dSimMu ^ 2 + dTrickleParam4 * dSimMu ^ 3
                            Epi.SetParameters(dSimBeta, dSimDelta, dSimKappa, dSimPsi, dSimMu, dSimPhi, dGamma1, dGamma2, dGamma3, dRho, dTau, Burnin)
                            Epi.DoSimulation()
                            ' The weight column shows the value of the slot the next acceptance
                            ' would fill, which is 1/N for every stage-0 row.
                            sw3.WriteLine(CStr(particleIndex3) & "," & CStr(dSimBeta) & "," & CStr(dSimDelta) & "," & CStr(dSimKappa) & "," & CStr(dSimPsi) & "," & CStr(dSimMu) & "," & CStr(dSimPhi) & "," & CStr(dGamma1) & "," & CStr(dGamma2) & "," & CStr(dGamma3) & "," & CStr(dRho) & "," & CStr(dTau) & "," & CStr(ParticleWeights(particleIndex1, i)) & "," & CStr(Epi.DistanceMetric(DMID)) & "," & CStr(Epi.SumOccupancyObserved) & "," & CStr(Epi.SumOccupancySimulated))

                            If Epi.DistanceMetric(DMID) <= Epsilon(i) Then
                                ParticleMatrix(0, particleIndex1, i) = dSimBeta
                                ParticleMatrix(1, particleIndex1, i) = dSimDelta
                                ParticleMatrix(2, particleIndex1, i) = dSimKappa
                                ParticleMatrix(3, particleIndex1, i) = dSimPsi
                                ParticleMatrix(4, particleIndex1, i) = dSimMu
                                sw.WriteLine(CStr(particleIndex1) & "," & CStr(dSimBeta) & "," & CStr(dSimDelta) & "," & CStr(dSimKappa) & "," & CStr(dSimPsi) & "," & CStr(dSimMu) & "," & CStr(dSimPhi) & "," & CStr(dGamma1) & "," & CStr(dGamma2) & "," & CStr(dGamma3) & "," & CStr(dRho) & "," & CStr(dTau) & "," & CStr(ParticleWeights(particleIndex1, i)) & "," & CStr(Epi.DistanceMetric(DMID)) & "," & CStr(Epi.SumOccupancyObserved) & "," & CStr(Epi.SumOccupancySimulated))
                                particleIndex2 = 0
                                particleIndex1 += 1
                            End If
                            If particleIndex2 = G_MAX_ATTEMPTS Then
                                MsgLog.AddMessage("The maximum allowable number of attempts (" & CStr(G_MAX_ATTEMPTS) & ") to generate a sample has been reached without a sample being generated. Quiting program. Try using larger values of epsilon.", SEMessageType.mtError)
                                Exit For
                            End If
                            If Epi.ErrorCondition Then
                                Exit For
                            End If
                            System.Windows.Forms.Application.DoEvents()
                            If G_CANCEL_ALL_PROCESSING = True Then
                                Return 0
                            End If
                            particleIndex2 += 1
                        Loop
                        sw3.Close()
                        sw3 = Nothing
                        fs3.Close()
                        fs3 = Nothing
                    Else
                        Do Until particleIndex1 = NParticles
                            Me.InformProgress(CInt(CDbl((particleIndex1 + 1) * 100) / CDbl(NParticles)))

                            'Initialize a particle
                            rand = G_MASTER_RANDOM.NextDouble()
                            sumWts = 0
                            For k As Integer = 0 To NParticles - 1
                                sumWts = sumWts + ParticleWeights(k, i - 1)
                                If sumWts >= rand Then
                                    ParticleIndex_Prev = k
                                    Exit For
                                End If
                            Next
                            ' Phi is not reset in this run, so dSimPhi passes through unchanged,
                            ' while row 5 records -1.
                            dSimBeta = -1
                            dSimDelta = -1
                            dSimKappa = -1
                            dSimPsi = -1
                            dSimMu = -1
                            ' Same truncated perturbation as the unweighted run, applied to the
                            ' parent chosen by weight.
                            Do Until dSimBeta >= dMinBeta AndAlso dSimBeta <= dMaxBeta
                                dSimBeta = ParticleMatrix(0, ParticleIndex_Prev, i - 1) + nRandomSampling.NextValue() * KBeta
                            Loop
                            Do Until dSimDelta >= dMinDelta AndAlso dSimDelta <= dMaxDelta
                                dSimDelta = ParticleMatrix(1, ParticleIndex_Prev, i - 1) + nRandomSampling.NextValue() * KDelta
                            Loop
                            Do Until dSimKappa >= dMinKappa AndAlso dSimKappa <= dMaxKappa
                                dSimKappa = ParticleMatrix(2, ParticleIndex_Prev, i - 1) + nRandomSampling.NextValue() * KKappa
                            Loop
                            Do Until dSimPsi >= dMinPsi AndAlso dSimPsi <= dMaxPsi
                                dSimPsi = ParticleMatrix(3, ParticleIndex_Prev, i - 1) + nRandomSampling.NextValue() * KPsi
                            Loop
                            Do Until dSimMu >= dMinMu AndAlso dSimMu <= dMaxMu
                                dSimMu = ParticleMatrix(4, ParticleIndex_Prev, i - 1) + nRandomSampling.NextValue() * KMu
                                dTau = dTrickleParam1 + dTrickleParam2 * dSimMu + dTrickleParam3 * dSimMu ^ 2 + dTrickleParam4 * dSimMu ^ 3
                            Loop
                            Epi.SetParameters(dSimBeta, dSimDelta, dSimKappa, dSimPsi, dSimMu, dSimPhi, dGamma1, dGamma2, dGamma3, dRho, dTau, Burnin)
                            Epi.DoSimulation()
                            If Epi.DistanceMetric(DMID) <= Epsilon(i) Then
                                ParticleMatrix(0, particleIndex1, i) = dSimBeta
                                ParticleMatrix(1, particleIndex1, i) = dSimDelta
                                ParticleMatrix(2, particleIndex1, i) = dSimKappa
                                ParticleMatrix(3, particleIndex1, i) = dSimPsi
                                ParticleMatrix(4, particleIndex1, i) = dSimMu
                                ' Rows 5 to 9 are stored for later stages because their CSV rows
                                ' are produced from this array after the weights are normalized.
                                ParticleMatrix(5, particleIndex1, i) = -1
                                ParticleMatrix(6, particleIndex1, i) = dTau
                                ParticleMatrix(7, particleIndex1, i) = Epi.DistanceMetric(DMID)
                                ParticleMatrix(8, particleIndex1, i) = Epi.SumOccupancyObserved
                                ParticleMatrix(9, particleIndex1, i) = Epi.SumOccupancySimulated

                                ' Denominator: the sum over previous particles k of w_k times, for
                                ' each parameter with a positive width, a normal density with that
                                ' width linking particle k's value and the new value. Parameters
                                ' with width 0 were not perturbed and contribute no factor.
                                DenominatorSum = 0
                                For k As Integer = 0 To NParticles - 1
                                    'Perturbation Function PDFs (proposal distribution)
                                    'fSim beta
                                    DenominatorTerm = ParticleWeights(k, i - 1)
                                    If KBeta > 0 Then
                                        DenominatorTerm *= MathFunctions.DensityNormalDistribution(ParticleMatrix(0, k, i - 1), ParticleMatrix(0, particleIndex1, i), KBeta)
                                    End If
                                    'fSim delta
                                    If KDelta > 0 Then
                                        DenominatorTerm *= MathFunctions.DensityNormalDistribution(ParticleMatrix(1, k, i - 1), ParticleMatrix(1, particleIndex1, i), KDelta)
                                    End If
                                    'fSim kappa
                                    If KKappa > 0 Then
                                        DenominatorTerm *= MathFunctions.DensityNormalDistribution(ParticleMatrix(2, k, i - 1), ParticleMatrix(2, particleIndex1, i), KKappa)
                                    End If
                                    'fSim psi
                                    If KPsi > 0 Then
                                        DenominatorTerm *= MathFunctions.DensityNormalDistribution(ParticleMatrix(3, k, i - 1), ParticleMatrix(3, particleIndex1, i), KPsi)
                                    End If
                                    'fSim mu
                                    If KMu > 0 Then
                                        DenominatorTerm *= MathFunctions.DensityNormalDistribution(ParticleMatrix(4, k, i - 1), ParticleMatrix(4, particleIndex1, i), KMu)
                                    End If
                                    DenominatorSum += DenominatorTerm
                                Next
                                ' Unnormalized weight. Example: KPrior 1 over a denominator of
                                ' 0.25 gives 4 before scaling.
                                ParticleWeights(particleIndex1, i) = KPrior / DenominatorSum
                                particleIndex2 = 0
                                particleIndex1 += 1
                            End If
                            If particleIndex2 = G_MAX_ATTEMPTS Then
                                MsgLog.AddMessage("The maximum allowable number of attempts (" & CStr(G_MAX_ATTEMPTS) & ") to generate a sample has been reached without a sample being generated. Quiting program. Try using larger values of epsilon.", SEMessageType.mtError)
                                Exit For
                            End If
                            If Epi.ErrorCondition Then
                                Exit For
                            End If
                            System.Windows.Forms.Application.DoEvents()
                            If G_CANCEL_ALL_PROCESSING = True Then
                                Return 0
                            End If
                            particleIndex2 += 1
                        Loop
                        ' Divides each weight by the stage total so the weights sum to 1, which
                        ' the cumulative choice in the next stage relies on. Example: raw weights
                        ' 4, 4 and 2 become 0.4, 0.4 and 0.2.
                        DenominatorSum = 0
                        For k As Integer = 0 To NParticles - 1
                            DenominatorSum += ParticleWeights(k, i)
                        Next
                        For k As Integer = 0 To NParticles - 1
                            ParticleWeights(k, i) = ParticleWeights(k, i) / DenominatorSum
                        Next
                        ' Reuses particleIndex1 as the loop variable. It ends at NParticles, which
                        ' becomes the return value after the last stage.
                        For particleIndex1 = 0 To NParticles - 1
                            sw.WriteLine(CStr(particleIndex1) & "," & CStr(ParticleMatrix(0, particleIndex1, i)) & "," & CStr(ParticleMatrix(1, particleIndex1, i)) & "," & CStr(ParticleMatrix(2, particleIndex1, i)) & "," & CStr(ParticleMatrix(3, particleIndex1, i)) & "," & CStr(ParticleMatrix(4, particleIndex1, i)) & "," & CStr(ParticleMatrix(5, particleIndex1, i)) & "," & CStr(dGamma1) & "," & CStr(dGamma2) & "," & CStr(dGamma3) & "," & CStr(dRho) & "," & CStr(ParticleMatrix(6, particleIndex1, i)) & "," & CStr(ParticleWeights(particleIndex1, i)) & "," & CStr(ParticleMatrix(7, particleIndex1, i)) & "," & CStr(ParticleMatrix(8, particleIndex1, i)) & "," & CStr(ParticleMatrix(9, particleIndex1, i)))
                        Next
                    End If
                    sw.Close()
                    sw = Nothing
                    fs.Close()
                    fs = Nothing
                Next
                ' Simulator messages are merged once at the end. Errors found here set
                ' bErrorCondition but do not change the return value.
                For i As Integer = 0 To Epi.MsgLog.MessageCount - 1
                    MsgLog.AddMessage(Epi.MsgLog.MessageText(i), Epi.MsgLog.MessageType(i))
                    If Epi.MsgLog.MessageType(i) = SEMessageType.mtError Then
                        bErrorCondition = True
                    End If
                Next
                MsgLog.AddMessage("Simulations complete", SEMessageType.mtMessage)
                Epi = Nothing
                Return particleIndex1

            Catch ex As Exception
                ShowErrorMessage(ex)

            Finally
                InformProgress(0)
                ' Only a stage interrupted before its normal close leaves sw set. Close failures
                ' are swallowed so the initial sample writer below still gets closed.
                If sw IsNot Nothing Then
                    Try
                        sw.Close()
                        sw = Nothing
                        fs.Close()
                        fs = Nothing
                    Catch exc As Exception

                    End Try
                End If
                ' The attempt limit, a simulator error and a cancel leave the initial sample file open as well.
                If sw3 IsNot Nothing Then sw3.Close()
            End Try
        End Function

        ''' <summary>
        ''' Weighted staged fit whose perturbation widths come from the particles themselves. After
        ''' each stage, each parameter's width is sqrt(2 * variance): the sample variance for stage
        ''' 0 and a weighted variance scaled by 1/(1 - sum of squared weights) later. The widths
        ''' from stage i perturb and weight stage i + 1. Parameters with equal bounds are left out
        ''' of the prior and kernel products.
        ''' </summary>
        Friend Function RunPatchOccSim1SMC3(ByVal NParticles As Integer, ByVal Epsilon As Double()) As Integer
            Dim fs As System.IO.FileStream = Nothing
            Dim HabitatDistances As Double()
            Dim HabitatCount As Integer
            Dim sw As System.IO.StreamWriter = Nothing
            Dim fs3 As System.IO.FileStream = Nothing
            Dim sw3 As System.IO.StreamWriter = Nothing
            Dim ParticleMatrix As Double(,,)
            Dim ParticleWeights As Double(,)
            Dim KMatrix As Double()
            Dim Kern_Current As Double
            Dim nRandomSampling As New GardaTia.RENVILIA.Math.RandomNumberGenerator()
            nRandomSampling.SetDistributionNormal(0, 1)
            Dim particleIdx As Integer
            Dim particleIdx2 As Integer
            Dim particleIdxPrev As Integer
            Dim Epi As EpiPatchOcc1
            Dim rand As Double
            Dim sumWts As Double
            Dim stageIdx As Integer
            Dim epsilonIdx As Integer
            Dim covParam() As Double
            Dim sumParam() As Double
            Dim sumWtSq As Double
            Dim KPrior As Double

            Try
                ' One-element placeholders. Stage 0 replaces them with five-element arrays before
                ' any stage reads KMatrix.
                ReDim KMatrix(0)
                ReDim sumParam(0)
                ReDim covParam(0)
                ' Prior density as a product of 1/(max - min). Beta's factor is taken without the
                ' equal-bounds check applied to the others. The value is constant for the call, so
                ' normalization removes it.
                KPrior = 1 / (dMaxBeta - dMinBeta)
                If dMaxDelta <> dMinDelta Then
                    KPrior *= 1 / (dMaxDelta - dMinDelta)
                End If
                If dMaxKappa <> dMinKappa Then
                    KPrior *= 1 / (dMaxKappa - dMinKappa)
                End If
                If dMaxPsi <> dMinPsi Then
                    KPrior *= 1 / (dMaxPsi - dMinPsi)
                End If
                If dMaxMu <> dMinMu Then
                    KPrior *= 1 / (dMaxMu - dMinMu)
                End If

                Me.StatusMessage = "Simulating..."
                Epi = New EpiPatchOcc1()
                Epi.WriteDebugFile = bWriteDebug
                Iters = Epsilon.GetUpperBound(0)
                ParticleMatrix = New Double(9, NParticles - 1, Iters) {}
                ParticleWeights = New Double(NParticles - 1, Iters) {}
                Epi.SetParameters(dSimBeta, dSimDelta, dSimKappa, dSimPsi, dSimMu, dSimPhi, dGamma1, dGamma2, dGamma3, dRho, dTau, Burnin)
                Epi.SetPopulationData(sFilePopulation, sFileOccupancy, TimeSteps)
                Epi.SetOutput(sOutFolder, sOutPrefix)
                HabitatDistances = Epi.TrickleDistanceVector
                HabitatCount = HabitatDistances.GetUpperBound(0) + 1
                For stageIdx = 0 To Iters
                    Me.StatusMessage = "SMC stage " & CStr(stageIdx + 1) & " of " & CStr(Iters + 1) & "..."
                    fs = New System.IO.FileStream(sOutFolder & "\" & sOutPrefix & "_stage" & CStr(stageIdx + 1) & "_particles.csv", IO.FileMode.Create)
                    sw = New System.IO.StreamWriter(fs)
                    sw.WriteLine("PARTICLEID,BETA,DELTA,KAPPA,PSI,MU,PHI,GAMMA1,GAMMA2,GAMMA3,RHO,TAU,WEIGHT,FIT,OBSPREV,SIMPREV")
                    particleIdx = 0 'Keeps track of the # of parameter values that fit a specified threshold, epsilon
                    particleIdx2 = 0
                    ' Fresh totals each stage. They collect the accepted values and become means
                    ' once the stage is complete.
                    sumParam = New Double(4) {}
                    If stageIdx = 0 Then
                        'Generate an initial sample directly from the prior
                        Dim particleIdx3 As Integer = 1
                        fs3 = New System.IO.FileStream(sOutFolder & "\" & sOutPrefix & "_initialsample.csv", IO.FileMode.Create)
                        sw3 = New System.IO.StreamWriter(fs3)
                        sw3.WriteLine("SAMPLEID,BETA,DELTA,KAPPA,PSI,MU,PHI,GAMMA1,GAMMA2,GAMMA3,RHO,TAU,WEIGHT,FIT,OBSPREV,SIMPREV")
                        ' epsilonIdx serves only as a particle counter here and in every later
                        ' loop of this method.
                        For epsilonIdx = 0 To NParticles - 1
                            ParticleWeights(epsilonIdx, 0) = 1.0 / NParticles
                        Next
                        Do Until particleIdx = NParticles
                            Me.InformProgress(CInt(CDbl((particleIdx + 1) * 100) / CDbl(NParticles)))
                            dSimBeta = G_MASTER_RANDOM.NextDouble * (dMaxBeta - dMinBeta) + dMinBeta
                            dSimDelta = G_MASTER_RANDOM.NextDouble * (dMaxDelta - dMinDelta) + dMinDelta
                            dSimKappa = G_MASTER_RANDOM.NextDouble * (dMaxKappa - dMinKappa) + dMinKappa
                            dSimPsi = G_MASTER_RANDOM.NextDouble * (dMaxPsi - dMinPsi) + dMinPsi
                            dSimMu = G_MASTER_RANDOM.NextDouble * (dMaxMu - dMinMu) + dMinMu
                            dTau = dTrickleParam1 + dTrickleParam2 * dSimMu + dTrickleParam3 * dSimMu ^ 2 + dTrickleParam4 * dSimMu ^ 3
                            Epi.SetParameters(dSimBeta, dSimDelta, dSimKappa, dSimPsi, dSimMu, dSimPhi, dGamma1, dGamma2, dGamma3, dRho, dTau, Burnin)
                            Epi.DoSimulation()
                            sw3.WriteLine(CStr(particleIdx3) & "," & CStr(dSimBeta) & "," & CStr(dSimDelta) & "," & CStr(dSimKappa) & "," & CStr(dSimPsi) & "," & CStr(dSimMu) & "," & CStr(dSimPhi) & "," & CStr(dGamma1) & "," & CStr(dGamma2) & "," & CStr(dGamma3) & "," & CStr(dRho) & "," & CStr(dTau) & "," & CStr(ParticleWeights(particleIdx, stageIdx)) & "," & CStr(Epi.DistanceMetric(DMID)) & "," & CStr(Epi.SumOccupancyObserved) & "," & CStr(Epi.SumOccupancySimulated))
                            If Epi.DistanceMetric(DMID) <= Epsilon(stageIdx) Then
                                ParticleMatrix(0, particleIdx, stageIdx) = dSimBeta
                                ParticleMatrix(1, particleIdx, stageIdx) = dSimDelta
                                ParticleMatrix(2, particleIdx, stageIdx) = dSimKappa
                                ParticleMatrix(3, particleIdx, stageIdx) = dSimPsi
                                ParticleMatrix(4, particleIdx, stageIdx) = dSimMu
                                sw.WriteLine(CStr(particleIdx) & "," & CStr(dSimBeta) & "," & CStr(dSimDelta) & "," & CStr(dSimKappa) & "," & CStr(dSimPsi) & "," & CStr(dSimMu) & "," & CStr(dSimPhi) & "," & CStr(dGamma1) & "," & CStr(dGamma2) & "," & CStr(dGamma3) & "," & CStr(dRho) & "," & CStr(dTau) & "," & CStr(ParticleWeights(particleIdx, stageIdx)) & "," & CStr(Epi.DistanceMetric(DMID)) & "," & CStr(Epi.SumOccupancyObserved) & "," & CStr(Epi.SumOccupancySimulated))
                                ' Running totals for the per-parameter mean used in the width
                                ' computation.
                                sumParam(0) = sumParam(0) + dSimBeta
                                sumParam(1) = sumParam(1) + dSimDelta
                                sumParam(2) = sumParam(2) + dSimKappa
                                sumParam(3) = sumParam(3) + dSimPsi
                                sumParam(4) = sumParam(4) + dSimMu
                                particleIdx2 = 0
                                particleIdx += 1
                            End If
                            If particleIdx2 = G_MAX_ATTEMPTS Then
                                MsgLog.AddMessage("The maximum allowable number of attempts (" & CStr(G_MAX_ATTEMPTS) & ") to generate a sample has been reached without a sample being generated. Quiting program. Try using larger values of epsilon.", SEMessageType.mtError)
                                Exit For
                            End If
                            If Epi.ErrorCondition Then
                                Exit For
                            End If
                            System.Windows.Forms.Application.DoEvents()
                            If G_CANCEL_ALL_PROCESSING = True Then
                                Return 0
                            End If
                            particleIdx2 += 1
                        Loop
                        ' Means over the NParticles accepted stage-0 particles.
                        sumParam(0) = sumParam(0) / NParticles
                        sumParam(1) = sumParam(1) / NParticles
                        sumParam(2) = sumParam(2) / NParticles
                        sumParam(3) = sumParam(3) / NParticles
                        sumParam(4) = sumParam(4) / NParticles
                        covParam = New Double(4) {}
                        KMatrix = New Double(4) {}
                        ' Sums of squared deviations from those means, per parameter.
                        For epsilonIdx = 0 To NParticles - 1
                            covParam(0) += (ParticleMatrix(0, epsilonIdx, stageIdx) - sumParam(0)) ^ 2
                            covParam(1) += (ParticleMatrix(1, epsilonIdx, stageIdx) - sumParam(1)) ^ 2
                            covParam(2) += (ParticleMatrix(2, epsilonIdx, stageIdx) - sumParam(2)) ^ 2
                            covParam(3) += (ParticleMatrix(3, epsilonIdx, stageIdx) - sumParam(3)) ^ 2
                            covParam(4) += (ParticleMatrix(4, epsilonIdx, stageIdx) - sumParam(4)) ^ 2
                        Next
                        ' Width = sqrt(2 * sample variance with an N - 1 divisor). Example: beta
                        ' values 1, 2, 3, 4 and 5 give mean 3, a squares sum of 10, variance 2.5
                        ' and width sqrt(5) ≈ 2.236. A parameter fixed by equal bounds gets width
                        ' 0, so its perturbation returns the parent value.
                        KMatrix(0) = (2 * (covParam(0) / (NParticles - 1))) ^ 0.5
                        KMatrix(1) = (2 * (covParam(1) / (NParticles - 1))) ^ 0.5
                        KMatrix(2) = (2 * (covParam(2) / (NParticles - 1))) ^ 0.5
                        KMatrix(3) = (2 * (covParam(3) / (NParticles - 1))) ^ 0.5
                        KMatrix(4) = (2 * (covParam(4) / (NParticles - 1))) ^ 0.5
                        sw3.Close()
                        sw3 = Nothing
                        fs3.Close()
                        fs3 = Nothing
                    Else
                        Do Until particleIdx = NParticles
                            Me.InformProgress(CInt(CDbl((particleIdx + 1) * 100) / CDbl(NParticles)))
                            ' Parent chosen by the cumulative weights of the previous stage, as in
                            ' the other weighted runs.
                            rand = G_MASTER_RANDOM.NextDouble()
                            sumWts = 0
                            For epsilonIdx = 0 To NParticles - 1
                                sumWts = sumWts + ParticleWeights(epsilonIdx, stageIdx - 1)
                                If sumWts >= rand Then
                                    particleIdxPrev = epsilonIdx
                                    Exit For
                                End If
                            Next
                            dSimBeta = -1
                            dSimDelta = -1
                            dSimKappa = -1
                            dSimPsi = -1
                            dSimMu = -1
                            ' Perturbs with the width computed at the end of the previous stage
                            ' instead of a caller-supplied constant.
                            Do Until dSimBeta >= dMinBeta AndAlso dSimBeta <= dMaxBeta
                                dSimBeta = ParticleMatrix(0, particleIdxPrev, stageIdx - 1) + nRandomSampling.NextValue() * KMatrix(0)
                            Loop
                            Do Until dSimDelta >= dMinDelta AndAlso dSimDelta <= dMaxDelta
                                dSimDelta = ParticleMatrix(1, particleIdxPrev, stageIdx - 1) + nRandomSampling.NextValue() * KMatrix(1)
                            Loop
                            Do Until dSimKappa >= dMinKappa AndAlso dSimKappa <= dMaxKappa
                                dSimKappa = ParticleMatrix(2, particleIdxPrev, stageIdx - 1) + nRandomSampling.NextValue() * KMatrix(2)
                            Loop
                            Do Until dSimPsi >= dMinPsi AndAlso dSimPsi <= dMaxPsi
                                dSimPsi = ParticleMatrix(3, particleIdxPrev, stageIdx - 1) + nRandomSampling.NextValue() * KMatrix(3)
                            Loop
                            Do Until dSimMu >= dMinMu AndAlso dSimMu <= dMaxMu
                                dSimMu = ParticleMatrix(4, particleIdxPrev, stageIdx - 1) + nRandomSampling.NextValue() * KMatrix(4)
                            Loop
                            ' Computed once, after mu has settled inside its bounds.
                            dTau = dTrickleParam1 + dTrickleParam2 * dSimMu + dTrickleParam3 * dSimMu ^ 2 + dTrickleParam4 * dSimMu ^ 3
                            Epi.SetParameters(dSimBeta, dSimDelta, dSimKappa, dSimPsi, dSimMu, dSimPhi, dGamma1, dGamma2, dGamma3, dRho, dTau, Burnin)
                            Epi.DoSimulation()
                            If Epi.DistanceMetric(DMID) <= Epsilon(stageIdx) Then
                                ParticleMatrix(0, particleIdx, stageIdx) = dSimBeta
                                ParticleMatrix(1, particleIdx, stageIdx) = dSimDelta
                                ParticleMatrix(2, particleIdx, stageIdx) = dSimKappa
                                ParticleMatrix(3, particleIdx, stageIdx) = dSimPsi
                                ParticleMatrix(4, particleIdx, stageIdx) = dSimMu
                                ParticleMatrix(5, particleIdx, stageIdx) = -1
                                ParticleMatrix(6, particleIdx, stageIdx) = dTau
                                ParticleMatrix(7, particleIdx, stageIdx) = Epi.DistanceMetric(DMID)
                                ParticleMatrix(8, particleIdx, stageIdx) = Epi.SumOccupancyObserved
                                ParticleMatrix(9, particleIdx, stageIdx) = Epi.SumOccupancySimulated
                                sumParam(0) = sumParam(0) + dSimBeta
                                sumParam(1) = sumParam(1) + dSimDelta
                                sumParam(2) = sumParam(2) + dSimKappa
                                sumParam(3) = sumParam(3) + dSimPsi
                                sumParam(4) = sumParam(4) + dSimMu
                                ' Kernel sum over previous particles of weight times the standard
                                ' normal density of (previous - new) / width for each parameter.
                                ' The missing 1/width factor of a scaled density is the same for
                                ' every particle in the stage, so normalization removes it.
                                Kern_Current = 0
                                For epsilonIdx = 0 To NParticles - 1
                                    Dim tmpVal As Double = ParticleWeights(epsilonIdx, stageIdx - 1) * MathFunctions.DensityNormalStandardizedDistribution((ParticleMatrix(0, epsilonIdx, stageIdx - 1) - ParticleMatrix(0, particleIdx, stageIdx)) / KMatrix(0))
                                    ' Skipping fixed parameters avoids dividing by their zero
                                    ' width here.
                                    If dMaxDelta <> dMinDelta Then
                                        tmpVal *= MathFunctions.DensityNormalStandardizedDistribution((ParticleMatrix(1, epsilonIdx, stageIdx - 1) - ParticleMatrix(1, particleIdx, stageIdx)) / KMatrix(1))
                                    End If
                                    If dMaxKappa <> dMinKappa Then
                                        tmpVal *= MathFunctions.DensityNormalStandardizedDistribution((ParticleMatrix(2, epsilonIdx, stageIdx - 1) - ParticleMatrix(2, particleIdx, stageIdx)) / KMatrix(2))
                                    End If
                                    If dMaxPsi <> dMinPsi Then
                                        tmpVal *= MathFunctions.DensityNormalStandardizedDistribution((ParticleMatrix(3, epsilonIdx, stageIdx - 1) - ParticleMatrix(3, particleIdx, stageIdx)) / KMatrix(3))
                                    End If
                                    If dMaxMu <> dMinMu Then
                                        tmpVal *= MathFunctions.DensityNormalStandardizedDistribution((ParticleMatrix(4, epsilonIdx, stageIdx - 1) - ParticleMatrix(4, particleIdx, stageIdx)) / KMatrix(4))
                                    End If
                                    Kern_Current += tmpVal
                                Next
                                ' Weights are computed while KMatrix still holds the widths that
                                ' produced this stage's perturbations. The widths are replaced
                                ' only after the loop.
                                ParticleWeights(particleIdx, stageIdx) = KPrior / Kern_Current
                                particleIdx2 = 0
                                particleIdx += 1
                            End If
                            If particleIdx2 = G_MAX_ATTEMPTS Then
                                MsgLog.AddMessage("The maximum allowable number of attempts (" & CStr(G_MAX_ATTEMPTS) & ") to generate a sample has been reached without a sample being generated. Quiting program. Try using larger values of epsilon.", SEMessageType.mtError)
                                Exit For
                            End If
                            If Epi.ErrorCondition Then
                                Exit For
                            End If
                            System.Windows.Forms.Application.DoEvents()
                            If G_CANCEL_ALL_PROCESSING = True Then
                                Return 0
                            End If
                            particleIdx2 += 1
                        Loop
                        ' Plain, unweighted means of the particles accepted in this stage.
                        sumParam(0) = sumParam(0) / NParticles
                        sumParam(1) = sumParam(1) / NParticles
                        sumParam(2) = sumParam(2) / NParticles
                        sumParam(3) = sumParam(3) / NParticles
                        sumParam(4) = sumParam(4) / NParticles
                        covParam = New Double(4) {}
                        KMatrix = New Double(4) {}
                        ' The weighted spread uses the previous stage's weight column slot by slot
                        ' with this stage's particles. sumWtSq collects the sum of squares of
                        ' those weights.
                        sumWtSq = 0
                        For epsilonIdx = 0 To NParticles - 1
                            covParam(0) += ParticleWeights(epsilonIdx, stageIdx - 1) * (ParticleMatrix(0, epsilonIdx, stageIdx) - sumParam(0)) ^ 2
                            covParam(1) += ParticleWeights(epsilonIdx, stageIdx - 1) * (ParticleMatrix(1, epsilonIdx, stageIdx) - sumParam(1)) ^ 2
                            covParam(2) += ParticleWeights(epsilonIdx, stageIdx - 1) * (ParticleMatrix(2, epsilonIdx, stageIdx) - sumParam(2)) ^ 2
                            covParam(3) += ParticleWeights(epsilonIdx, stageIdx - 1) * (ParticleMatrix(3, epsilonIdx, stageIdx) - sumParam(3)) ^ 2
                            covParam(4) += ParticleWeights(epsilonIdx, stageIdx - 1) * (ParticleMatrix(4, epsilonIdx, stageIdx) - sumParam(4)) ^ 2
                            sumWtSq += ParticleWeights(epsilonIdx, stageIdx - 1) ^ 2
                        Next
                        ' Width = sqrt(covParam * 2 / (1 - sumWtSq)). Example: four equal weights
                        ' of 0.25 give sumWtSq 0.25 and a factor of 2 / 0.75 ≈ 2.667, and covParam
                        ' 0.3 then yields sqrt(0.8) ≈ 0.894.
                        KMatrix(0) = (covParam(0) * (2 / (1 - sumWtSq))) ^ 0.5
                        KMatrix(1) = (covParam(1) * (2 / (1 - sumWtSq))) ^ 0.5
                        KMatrix(2) = (covParam(2) * (2 / (1 - sumWtSq))) ^ 0.5
                        KMatrix(3) = (covParam(3) * (2 / (1 - sumWtSq))) ^ 0.5
                        KMatrix(4) = (covParam(4) * (2 / (1 - sumWtSq))) ^ 0.5
                        ' Kern_Current is reused to hold the weight total for normalization.
                        Kern_Current = 0
                        For epsilonIdx = 0 To NParticles - 1
                            Kern_Current += ParticleWeights(epsilonIdx, stageIdx)
                        Next
                        For epsilonIdx = 0 To NParticles - 1
                            ParticleWeights(epsilonIdx, stageIdx) = ParticleWeights(epsilonIdx, stageIdx) / Kern_Current
                        Next
                        ' Written only after normalization. particleIdx ends at NParticles and is
                        ' returned after the last stage.
                        For particleIdx = 0 To NParticles - 1
                            sw.WriteLine(CStr(particleIdx) & "," & CStr(ParticleMatrix(0, particleIdx, stageIdx)) & "," & CStr(ParticleMatrix(1, particleIdx, stageIdx)) & "," & CStr(ParticleMatrix(2, particleIdx, stageIdx)) & "," & CStr(ParticleMatrix(3, particleIdx, stageIdx)) & "," & CStr(ParticleMatrix(4, particleIdx, stageIdx)) & "," & CStr(ParticleMatrix(5, particleIdx, stageIdx)) & "," & CStr(dGamma1) & "," & CStr(dGamma2) & "," & CStr(dGamma3) & "," & CStr(dRho) & "," & CStr(ParticleMatrix(6, particleIdx, stageIdx)) & "," & CStr(ParticleWeights(particleIdx, stageIdx)) & "," & CStr(ParticleMatrix(7, particleIdx, stageIdx)) & "," & CStr(ParticleMatrix(8, particleIdx, stageIdx)) & "," & CStr(ParticleMatrix(9, particleIdx, stageIdx)))
                        Next
                    End If
                    sw.Close()
                    sw = Nothing
                    fs.Close()
                    fs = Nothing
                Next
                For i As Integer = 0 To Epi.MsgLog.MessageCount - 1
                    MsgLog.AddMessage(Epi.MsgLog.MessageText(i), Epi.MsgLog.MessageType(i))
                    If Epi.MsgLog.MessageType(i) = SEMessageType.mtError Then
                        bErrorCondition = True
                    End If
                Next
                MsgLog.AddMessage("Simulations complete", SEMessageType.mtMessage)
                Epi = Nothing
                Return particleIdx

            Catch ex As Exception
                ShowErrorMessage(ex)

            Finally
                InformProgress(0)
                ' Acts only when a stage stopped before its own close, since a normal close clears
                ' sw. Close errors are ignored.
                If sw IsNot Nothing Then
                    Try
                        sw.Close()
                        sw = Nothing
                        fs.Close()
                        fs = Nothing
                    Catch exc As Exception

                    End Try
                End If
                ' The attempt limit, a simulator error and a cancel leave the initial sample file open as well.
                If sw3 IsNot Nothing Then sw3.Close()
            End Try
        End Function

        ''' <summary>
        ''' Same weighted scheme as RunPatchOccSim1SMC2, but it stores all six distance metrics per
        ''' particle and writes them as FIT1 to FIT6 columns. Acceptance still compares metric DMID
        ''' with Epsilon. In these files the WEIGHT column comes before TAU, and there is no
        ''' separate column for the selected metric.
        ''' </summary>
        Friend Function RunPatchOccSim1SMC4(ByVal NParticles As Integer, ByVal Epsilon As Double(), _
                                          ByVal KBeta As Double, ByVal KDelta As Double, _
                                          ByVal KKappa As Double, ByVal KPsi As Double, _
                                          ByVal KMu As Double, ByVal KPhi As Double) As Integer
            Dim OutputData As String = ""
            Dim fs As System.IO.FileStream = Nothing
            Dim HabitatDistances As Double()
            Dim HabitatCount As Integer
            Dim sw As System.IO.StreamWriter = Nothing
            Dim fs3 As System.IO.FileStream = Nothing
            Dim sw3 As System.IO.StreamWriter = Nothing
            Dim ParticleMatrix As Double(,,)
            Dim ParticleWeights As Double(,)
            Dim nRandomSampling As New GardaTia.RENVILIA.Math.RandomNumberGenerator()
            nRandomSampling.SetDistributionNormal(0, 1)
            Dim particleIndex1 As Integer
            Dim particleIndex2 As Integer
            Dim ParticleIndex_Prev As Integer
            Dim FitMetricCount As Integer = 6
            Dim Epi As EpiPatchOcc1
            Dim DenominatorSum As Double
            Dim DenominatorTerm As Double
            Dim rand As Double
            Dim sumWts As Double
            Dim KPrior As Double

            Try

                ' Same prior-density rules as the second staged run: KBeta = 0 gives 1, and the
                ' other ranges count only for positive widths. The constant cancels when each
                ' stage is normalized.
                If KBeta = 0 Then
                    KPrior = 1
                Else
                    KPrior = 1 / (dMaxBeta - dMinBeta)
                End If
                If KDelta > 0 Then
                    KPrior *= 1 / (dMaxDelta - dMinDelta)
                End If
                If KKappa > 0 Then
                    KPrior *= 1 / (dMaxKappa - dMinKappa)
                End If
                If KPsi > 0 Then
                    KPrior *= 1 / (dMaxPsi - dMinPsi)
                End If
                If KMu > 0 Then
                    KPrior *= 1 / (dMaxMu - dMinMu)
                End If

                Me.StatusMessage = "Simulating..."
                Epi = New EpiPatchOcc1()
                Epi.WriteDebugFile = bWriteDebug
                Iters = Epsilon.GetUpperBound(0)
                ' Fifteen rows: 0 to 4 hold the parameters, 5 phi as -1, 6 tau, 7 the observed and
                ' 8 the simulated occupancy, then 9 to 14 metrics 1 to 6.
                ParticleMatrix = New Double(8 + FitMetricCount, NParticles - 1, Iters) {}
                ParticleWeights = New Double(NParticles - 1, Iters) {}
                Epi.SetParameters(dSimBeta, dSimDelta, dSimKappa, dSimPsi, dSimMu, dSimPhi, dGamma1, dGamma2, dGamma3, dRho, dTau, Burnin)
                Epi.SetPopulationData(sFilePopulation, sFileOccupancy, TimeSteps)
                Epi.SetOutput(sOutFolder, sOutPrefix)
                HabitatDistances = Epi.TrickleDistanceVector
                HabitatCount = HabitatDistances.GetUpperBound(0) + 1
                For i As Integer = 0 To Iters
                    Me.StatusMessage = "SMC stage " & CStr(i + 1) & " of " & CStr(Iters + 1) & "..."
                    ' The FIT header fragment is built before the files open, and at stage 0 it
                    ' serves both headers before the draw loop overwrites OutputData.
                    OutputData = ""
                    For fitIdx As Integer = 0 To FitMetricCount - 1
                        OutputData &= ",FIT" & CStr(fitIdx + 1)
                    Next
                    fs = New System.IO.FileStream(sOutFolder & "\" & sOutPrefix & "_stage" & CStr(i + 1) & "_particles.csv", IO.FileMode.Create)
                    sw = New System.IO.StreamWriter(fs)
                    sw.WriteLine("PARTICLEID,BETA,DELTA,KAPPA,PSI,MU,PHI,GAMMA1,GAMMA2,GAMMA3,RHO,WEIGHT,TAU,OBSPREV,SIMPREV" & OutputData)
                    particleIndex1 = 0 'Keeps track of the # of parameter values that fit a specified threshold, epsilon
                    particleIndex2 = 0
                    If i = 0 Then
                        'Generate an initial sample directly from the prior
                        Dim particleIndex3 As Integer = 1
                        fs3 = New System.IO.FileStream(sOutFolder & "\" & sOutPrefix & "_initialsample.csv", IO.FileMode.Create)
                        sw3 = New System.IO.StreamWriter(fs3)
                        sw3.WriteLine("SAMPLEID,BETA,DELTA,KAPPA,PSI,MU,PHI,GAMMA1,GAMMA2,GAMMA3,RHO,WEIGHT,TAU,OBSPREV,SIMPREV" & OutputData)
                        For k As Integer = 0 To NParticles - 1
                            ParticleWeights(k, 0) = 1.0 / NParticles
                        Next
                        Do Until particleIndex1 = NParticles
                            Me.InformProgress(CInt(CDbl((particleIndex1 + 1) * 100) / CDbl(NParticles)))
                            dSimBeta = G_MASTER_RANDOM.NextDouble * (dMaxBeta - dMinBeta) + dMinBeta
                            dSimDelta = G_MASTER_RANDOM.NextDouble * (dMaxDelta - dMinDelta) + dMinDelta
                            dSimKappa = G_MASTER_RANDOM.NextDouble * (dMaxKappa - dMinKappa) + dMinKappa
                            dSimPsi = G_MASTER_RANDOM.NextDouble * (dMaxPsi - dMinPsi) + dMinPsi
                            dSimMu = G_MASTER_RANDOM.NextDouble * (dMaxMu - dMinMu) + dMinMu
                            dTau = dTrickleParam1 + dTrickleParam2 * dSimMu + dTrickleParam3 * dSimMu ^ 2 + dTrickleParam4 * dSimMu ^ 3
                            Epi.SetParameters(dSimBeta, dSimDelta, dSimKappa, dSimPsi, dSimMu, dSimPhi, dGamma1, dGamma2, dGamma3, dRho, dTau, Burnin)
                            Epi.DoSimulation()
                            ' Per-draw metric list, appended to the initial sample row and, when
                            ' the draw is accepted, to the stage row.
                            OutputData = ""
                            For fitIdx As Integer = 0 To FitMetricCount - 1
                                OutputData &= "," & CStr(Epi.DistanceMetric(fitIdx + 1))
                            Next
                            sw3.WriteLine(CStr(particleIndex3) & "," & CStr(dSimBeta) & "," & CStr(dSimDelta) & "," & CStr(dSimKappa) & "," & CStr(dSimPsi) & "," & CStr(dSimMu) & "," & CStr(dSimPhi) & "," & CStr(dGamma1) & "," & CStr(dGamma2) & "," & CStr(dGamma3) & "," & CStr(dRho) & "," & CStr(ParticleWeights(particleIndex1, i)) & "," & CStr(dTau) & "," & CStr(Epi.SumOccupancyObserved) & "," & CStr(Epi.SumOccupancySimulated) & OutputData)
                            ' Only metric DMID decides acceptance, although six metrics are
                            ' recorded.
                            If Epi.DistanceMetric(DMID) <= Epsilon(i) Then
                                ParticleMatrix(0, particleIndex1, i) = dSimBeta
                                ParticleMatrix(1, particleIndex1, i) = dSimDelta
                                ParticleMatrix(2, particleIndex1, i) = dSimKappa
                                ParticleMatrix(3, particleIndex1, i) = dSimPsi
                                ParticleMatrix(4, particleIndex1, i) = dSimMu
                                sw.WriteLine(CStr(particleIndex1) & "," & CStr(dSimBeta) & "," & CStr(dSimDelta) & "," & CStr(dSimKappa) & "," & CStr(dSimPsi) & "," & CStr(dSimMu) & "," & CStr(dSimPhi) & "," & CStr(dGamma1) & "," & CStr(dGamma2) & "," & CStr(dGamma3) & "," & CStr(dRho) & "," & CStr(ParticleWeights(particleIndex1, i)) & "," & CStr(dTau) & "," & CStr(Epi.SumOccupancyObserved) & "," & CStr(Epi.SumOccupancySimulated) & OutputData)
                                particleIndex2 = 0
                                particleIndex1 += 1
                            End If
                            If particleIndex2 = G_MAX_ATTEMPTS Then
                                MsgLog.AddMessage("The maximum allowable number of attempts (" & CStr(G_MAX_ATTEMPTS) & ") to generate a sample has been reached without a sample being generated. Quiting program. Try using larger values of epsilon.", SEMessageType.mtError)
                                Exit For
                            End If
                            If Epi.ErrorCondition Then
                                Exit For
                            End If
                            System.Windows.Forms.Application.DoEvents()
                            If G_CANCEL_ALL_PROCESSING = True Then
                                Return 0
                            End If
                            particleIndex2 += 1
                        Loop
                        sw3.Close()
                        sw3 = Nothing
                        fs3.Close()
                        fs3 = Nothing
                    Else
                        Do Until particleIndex1 = NParticles
                            Me.InformProgress(CInt(CDbl((particleIndex1 + 1) * 100) / CDbl(NParticles)))

                            'Initialize a particle
                            rand = G_MASTER_RANDOM.NextDouble()
                            sumWts = 0
                            For k As Integer = 0 To NParticles - 1
                                sumWts = sumWts + ParticleWeights(k, i - 1)
                                If sumWts >= rand Then
                                    ParticleIndex_Prev = k
                                    Exit For
                                End If
                            Next
                            ' Phi is not reset here, while row 5 below stores -1 for every
                            ' later-stage particle.
                            dSimBeta = -1
                            dSimDelta = -1
                            dSimKappa = -1
                            dSimPsi = -1
                            dSimMu = -1
                            Do Until dSimBeta >= dMinBeta AndAlso dSimBeta <= dMaxBeta
                                dSimBeta = ParticleMatrix(0, ParticleIndex_Prev, i - 1) + nRandomSampling.NextValue() * KBeta
                            Loop
                            Do Until dSimDelta >= dMinDelta AndAlso dSimDelta <= dMaxDelta
                                dSimDelta = ParticleMatrix(1, ParticleIndex_Prev, i - 1) + nRandomSampling.NextValue() * KDelta
                            Loop
                            Do Until dSimKappa >= dMinKappa AndAlso dSimKappa <= dMaxKappa
                                dSimKappa = ParticleMatrix(2, ParticleIndex_Prev, i - 1) + nRandomSampling.NextValue() * KKappa
                            Loop
                            Do Until dSimPsi >= dMinPsi AndAlso dSimPsi <= dMaxPsi
                                dSimPsi = ParticleMatrix(3, ParticleIndex_Prev, i - 1) + nRandomSampling.NextValue() * KPsi
                            Loop
                            Do Until dSimMu >= dMinMu AndAlso dSimMu <= dMaxMu
                                dSimMu = ParticleMatrix(4, ParticleIndex_Prev, i - 1) + nRandomSampling.NextValue() * KMu
                            Loop
                            dTau = dTrickleParam1 + dTrickleParam2 * dSimMu + dTrickleParam3 * dSimMu ^ 2 + dTrickleParam4 * dSimMu ^ 3
                            Epi.SetParameters(dSimBeta, dSimDelta, dSimKappa, dSimPsi, dSimMu, dSimPhi, dGamma1, dGamma2, dGamma3, dRho, dTau, Burnin)
                            Epi.DoSimulation()
                            If Epi.DistanceMetric(DMID) <= Epsilon(i) Then
                                ParticleMatrix(0, particleIndex1, i) = dSimBeta
                                ParticleMatrix(1, particleIndex1, i) = dSimDelta
                                ParticleMatrix(2, particleIndex1, i) = dSimKappa
                                ParticleMatrix(3, particleIndex1, i) = dSimPsi
                                ParticleMatrix(4, particleIndex1, i) = dSimMu
                                ParticleMatrix(5, particleIndex1, i) = -1
                                ParticleMatrix(6, particleIndex1, i) = dTau
                                ParticleMatrix(7, particleIndex1, i) = Epi.SumOccupancyObserved
                                ParticleMatrix(8, particleIndex1, i) = Epi.SumOccupancySimulated
                                ' Metric n goes to row 8 + n, keeping the file's FIT columns in
                                ' metric order.
                                For fitIdx As Integer = 0 To FitMetricCount - 1
                                    ParticleMatrix(9 + fitIdx, particleIndex1, i) = Epi.DistanceMetric(fitIdx + 1)
                                Next
                                ' Same denominator as the second staged run: previous weights
                                ' times normal densities for each parameter with a positive width.
                                DenominatorSum = 0
                                For k As Integer = 0 To NParticles - 1
                                    'Perturbation Function PDFs (proposal distribution)
                                    'fSim beta
                                    DenominatorTerm = ParticleWeights(k, i - 1)
                                    If KBeta > 0 Then
                                        DenominatorTerm *= MathFunctions.DensityNormalDistribution(ParticleMatrix(0, k, i - 1), ParticleMatrix(0, particleIndex1, i), KBeta)
                                    End If
                                    'fSim delta
                                    If KDelta > 0 Then
                                        DenominatorTerm *= MathFunctions.DensityNormalDistribution(ParticleMatrix(1, k, i - 1), ParticleMatrix(1, particleIndex1, i), KDelta)
                                    End If
                                    'fSim kappa
                                    If KKappa > 0 Then
                                        DenominatorTerm *= MathFunctions.DensityNormalDistribution(ParticleMatrix(2, k, i - 1), ParticleMatrix(2, particleIndex1, i), KKappa)
                                    End If
                                    'fSim psi
                                    If KPsi > 0 Then
                                        DenominatorTerm *= MathFunctions.DensityNormalDistribution(ParticleMatrix(3, k, i - 1), ParticleMatrix(3, particleIndex1, i), KPsi)
                                    End If
                                    'fSim mu
                                    If KMu > 0 Then
                                        DenominatorTerm *= MathFunctions.DensityNormalDistribution(ParticleMatrix(4, k, i - 1), ParticleMatrix(4, particleIndex1, i), KMu)
                                    End If
                                    DenominatorSum += DenominatorTerm
                                Next
                                ParticleWeights(particleIndex1, i) = KPrior / DenominatorSum
                                particleIndex2 = 0
                                particleIndex1 += 1
                            End If
                            If particleIndex2 = G_MAX_ATTEMPTS Then
                                MsgLog.AddMessage("The maximum allowable number of attempts (" & CStr(G_MAX_ATTEMPTS) & ") to generate a sample has been reached without a sample being generated. Quiting program. Try using larger values of epsilon.", SEMessageType.mtError)
                                Exit For
                            End If
                            If Epi.ErrorCondition Then
                                Exit For
                            End If
                            System.Windows.Forms.Application.DoEvents()
                            If G_CANCEL_ALL_PROCESSING = True Then
                                Return 0
                            End If
                            particleIndex2 += 1
                        Loop
                        ' Normalization makes the weights sum to 1 for the next stage's cumulative
                        ' choice. Example: raw weights 3 and 1 become 0.75 and 0.25.
                        DenominatorSum = 0
                        For k As Integer = 0 To NParticles - 1
                            DenominatorSum += ParticleWeights(k, i)
                        Next
                        For k As Integer = 0 To NParticles - 1
                            ParticleWeights(k, i) = ParticleWeights(k, i) / DenominatorSum
                        Next
                        For particleIndex1 = 0 To NParticles - 1
                            OutputData = ""
                            ' Rows 6 to 14 follow the weight column in header order: TAU, OBSPREV,
                            ' SIMPREV, then FIT1 to FIT6.
                            For fitIdx As Integer = 6 To ParticleMatrix.GetUpperBound(0)
                                OutputData &= "," & CStr(ParticleMatrix(fitIdx, particleIndex1, i))
                            Next
                            sw.WriteLine(CStr(particleIndex1) & "," & CStr(ParticleMatrix(0, particleIndex1, i)) & "," & CStr(ParticleMatrix(1, particleIndex1, i)) & "," & CStr(ParticleMatrix(2, particleIndex1, i)) & "," & CStr(ParticleMatrix(3, particleIndex1, i)) & "," & CStr(ParticleMatrix(4, particleIndex1, i)) & "," & CStr(ParticleMatrix(5, particleIndex1, i)) & "," & CStr(dGamma1) & "," & CStr(dGamma2) & "," & CStr(dGamma3) & "," & CStr(dRho) & "," & CStr(ParticleWeights(particleIndex1, i)) & OutputData)
                        Next
                    End If
                    sw.Close()
                    sw = Nothing
                    fs.Close()
                    fs = Nothing
                Next
                For i As Integer = 0 To Epi.MsgLog.MessageCount - 1
                    MsgLog.AddMessage(Epi.MsgLog.MessageText(i), Epi.MsgLog.MessageType(i))
                    If Epi.MsgLog.MessageType(i) = SEMessageType.mtError Then
                        bErrorCondition = True
                    End If
                Next
                MsgLog.AddMessage("Simulations complete", SEMessageType.mtMessage)
                Epi = Nothing
                Return particleIndex1

            Catch ex As Exception
                ShowErrorMessage(ex)

            Finally
                InformProgress(0)
                ' Closes a stage file left open by an early exit, cancel or exception. After a
                ' normal finish sw is already Nothing.
                If sw IsNot Nothing Then
                    Try
                        sw.Close()
                        sw = Nothing
                        fs.Close()
                        fs = Nothing
                    Catch exc As Exception

                    End Try
                End If
                ' The attempt limit, a simulator error and a cancel leave the initial sample file open as well.
                If sw3 IsNot Nothing Then sw3.Close()
            End Try
        End Function

        ''' <summary>
        ''' Variant of the six-metric weighted run in which kappa is never perturbed. Every draw, at
        ''' every stage, takes a fresh kappa from a gamma generator, kappa's range is left out of
        ''' KPrior, and each later-stage weight also multiplies in the gamma density at the drawn
        ''' kappa. That density differs from particle to particle, so unlike KPrior it survives
        ''' normalization.
        ''' </summary>
        Friend Function RunPatchOccSim1SMC5(ByVal NParticles As Integer, ByVal Epsilon As Double(), _
                                           ByVal KBeta As Double, ByVal KDelta As Double, _
                                           ByVal KKappa As Double, ByVal KPsi As Double, _
                                           ByVal KMu As Double, ByVal KPhi As Double) As Integer
            Dim OutputData As String = ""
            Dim fs As System.IO.FileStream = Nothing
            Dim HabitatDistances As Double()
            Dim HabitatCount As Integer
            Dim sw As System.IO.StreamWriter = Nothing
            Dim fs3 As System.IO.FileStream = Nothing
            Dim sw3 As System.IO.StreamWriter = Nothing
            Dim ParticleMatrix As Double(,,)
            Dim ParticleWeights As Double(,)
            Dim nRandomSampling As New GardaTia.RENVILIA.Math.RandomNumberGenerator()
            nRandomSampling.SetDistributionNormal(0, 1)
            ' A gamma generator configured with 8 and 100. Its draws replace the uniform kappa,
            ' and its GetDensity supplies the kappa factor of each weight.
            Dim gammaKappa As New GardaTia.RENVILIA.Math.RandomNumberGenerator()
            gammaKappa.SetDistributionGamma(8, 100)
            Dim particleIndex1 As Integer
            Dim particleIndex2 As Integer
            Dim ParticleIndex_Prev As Integer
            Dim FitMetricCount As Integer = 6
            Dim Epi As EpiPatchOcc1
            Dim DenominatorSum As Double
            Dim DenominatorTerm As Double
            Dim rand As Double
            Dim sumWts As Double
            Dim KPrior As Double

            Try

                ' Built like the other weighted runs but without a kappa factor; kappa's prior
                ' enters per particle through the gamma density instead.
                If KBeta = 0 Then
                    KPrior = 1
                Else
                    KPrior = 1 / (dMaxBeta - dMinBeta)
                End If
                If KDelta > 0 Then
                    KPrior *= 1 / (dMaxDelta - dMinDelta)
                End If
                If KPsi > 0 Then
                    KPrior *= 1 / (dMaxPsi - dMinPsi)
                End If
                If KMu > 0 Then
                    KPrior *= 1 / (dMaxMu - dMinMu)
                End If

                Me.StatusMessage = "Simulating..."
                Epi = New EpiPatchOcc1()
                Epi.WriteDebugFile = bWriteDebug
                Iters = Epsilon.GetUpperBound(0)
                ParticleMatrix = New Double(8 + FitMetricCount, NParticles - 1, Iters) {}
                ParticleWeights = New Double(NParticles - 1, Iters) {}
                Epi.SetParameters(dSimBeta, dSimDelta, dSimKappa, dSimPsi, dSimMu, dSimPhi, dGamma1, dGamma2, dGamma3, dRho, dTau, Burnin)
                Epi.SetPopulationData(sFilePopulation, sFileOccupancy, TimeSteps)
                Epi.SetOutput(sOutFolder, sOutPrefix)
                HabitatDistances = Epi.TrickleDistanceVector
                HabitatCount = HabitatDistances.GetUpperBound(0) + 1
                For i As Integer = 0 To Iters
                    Me.StatusMessage = "SMC stage " & CStr(i + 1) & " of " & CStr(Iters + 1) & "..."
                    OutputData = ""
                    For fitIdx As Integer = 0 To FitMetricCount - 1
                        OutputData &= ",FIT" & CStr(fitIdx + 1)
                    Next
                    fs = New System.IO.FileStream(sOutFolder & "\" & sOutPrefix & "_stage" & CStr(i + 1) & "_particles.csv", IO.FileMode.Create)
                    sw = New System.IO.StreamWriter(fs)
                    sw.WriteLine("PARTICLEID,BETA,DELTA,KAPPA,PSI,MU,PHI,GAMMA1,GAMMA2,GAMMA3,RHO,WEIGHT,TAU,OBSPREV,SIMPREV" & OutputData)
                    particleIndex1 = 0 'Keeps track of the # of parameter values that fit a specified threshold, epsilon
                    particleIndex2 = 0
                    If i = 0 Then
                        'Generate an initial sample directly from the prior
                        Dim particleIndex3 As Integer = 1
                        fs3 = New System.IO.FileStream(sOutFolder & "\" & sOutPrefix & "_initialsample.csv", IO.FileMode.Create)
                        sw3 = New System.IO.StreamWriter(fs3)
                        sw3.WriteLine("SAMPLEID,BETA,DELTA,KAPPA,PSI,MU,PHI,GAMMA1,GAMMA2,GAMMA3,RHO,WEIGHT,TAU,OBSPREV,SIMPREV" & OutputData)
                        For k As Integer = 0 To NParticles - 1
                            ParticleWeights(k, 0) = 1.0 / NParticles
                        Next
                        Do Until particleIndex1 = NParticles
                            Me.InformProgress(CInt(CDbl((particleIndex1 + 1) * 100) / CDbl(NParticles)))
                            dSimBeta = G_MASTER_RANDOM.NextDouble * (dMaxBeta - dMinBeta) + dMinBeta
                            dSimDelta = G_MASTER_RANDOM.NextDouble * (dMaxDelta - dMinDelta) + dMinDelta
                            ' Kappa comes from the gamma generator, and the kappa bounds are not
                            ' applied to it.
                            dSimKappa = gammaKappa.NextValue()
                            dSimPsi = G_MASTER_RANDOM.NextDouble * (dMaxPsi - dMinPsi) + dMinPsi
                            dSimMu = G_MASTER_RANDOM.NextDouble * (dMaxMu - dMinMu) + dMinMu
                            dTau = dTrickleParam1 + dTrickleParam2 * dSimMu + dTrickleParam3 * dSimMu ^ 2 + dTrickleParam4 * dSimMu ^ 3
                            Epi.SetParameters(dSimBeta, dSimDelta, dSimKappa, dSimPsi, dSimMu, dSimPhi, dGamma1, dGamma2, dGamma3, dRho, dTau, Burnin)
                            Epi.DoSimulation()
                            OutputData = ""
                            For fitIdx As Integer = 0 To FitMetricCount - 1
                                OutputData &= "," & CStr(Epi.DistanceMetric(fitIdx + 1))
                            Next
                            sw3.WriteLine(CStr(particleIndex3) & "," & CStr(dSimBeta) & "," & CStr(dSimDelta) & "," & CStr(dSimKappa) & "," & CStr(dSimPsi) & "," & CStr(dSimMu) & "," & CStr(dSimPhi) & "," & CStr(dGamma1) & "," & CStr(dGamma2) & "," & CStr(dGamma3) & "," & CStr(dRho) & "," & CStr(ParticleWeights(particleIndex1, i)) & "," & CStr(dTau) & "," & CStr(Epi.SumOccupancyObserved) & "," & CStr(Epi.SumOccupancySimulated) & OutputData)
                            If Epi.DistanceMetric(DMID) <= Epsilon(i) Then
                                ParticleMatrix(0, particleIndex1, i) = dSimBeta
                                ParticleMatrix(1, particleIndex1, i) = dSimDelta
                                ParticleMatrix(2, particleIndex1, i) = dSimKappa
                                ParticleMatrix(3, particleIndex1, i) = dSimPsi
                                ParticleMatrix(4, particleIndex1, i) = dSimMu
                                sw.WriteLine(CStr(particleIndex1) & "," & CStr(dSimBeta) & "," & CStr(dSimDelta) & "," & CStr(dSimKappa) & "," & CStr(dSimPsi) & "," & CStr(dSimMu) & "," & CStr(dSimPhi) & "," & CStr(dGamma1) & "," & CStr(dGamma2) & "," & CStr(dGamma3) & "," & CStr(dRho) & "," & CStr(ParticleWeights(particleIndex1, i)) & "," & CStr(dTau) & "," & CStr(Epi.SumOccupancyObserved) & "," & CStr(Epi.SumOccupancySimulated) & OutputData)
                                particleIndex2 = 0
                                particleIndex1 += 1
                            End If
                            If particleIndex2 = G_MAX_ATTEMPTS Then
                                MsgLog.AddMessage("The maximum allowable number of attempts (" & CStr(G_MAX_ATTEMPTS) & ") to generate a sample has been reached without a sample being generated. Quiting program. Try using larger values of epsilon.", SEMessageType.mtError)
                                Exit For
                            End If
                            If Epi.ErrorCondition Then
                                Exit For
                            End If
                            System.Windows.Forms.Application.DoEvents()
                            If G_CANCEL_ALL_PROCESSING = True Then
                                Return 0
                            End If
                            particleIndex2 += 1
                        Loop
                        sw3.Close()
                        sw3 = Nothing
                        fs3.Close()
                        fs3 = Nothing
                    Else
                        Do Until particleIndex1 = NParticles
                            Me.InformProgress(CInt(CDbl((particleIndex1 + 1) * 100) / CDbl(NParticles)))

                            'Initialize a particle
                            rand = G_MASTER_RANDOM.NextDouble()
                            sumWts = 0
                            For k As Integer = 0 To NParticles - 1
                                sumWts = sumWts + ParticleWeights(k, i - 1)
                                If sumWts >= rand Then
                                    ParticleIndex_Prev = k
                                    Exit For
                                End If
                            Next
                            dSimBeta = -1
                            dSimDelta = -1
                            dSimKappa = -1
                            dSimPsi = -1
                            dSimMu = -1
                            Do Until dSimBeta >= dMinBeta AndAlso dSimBeta <= dMaxBeta
                                dSimBeta = ParticleMatrix(0, ParticleIndex_Prev, i - 1) + nRandomSampling.NextValue() * KBeta
                            Loop
                            Do Until dSimDelta >= dMinDelta AndAlso dSimDelta <= dMaxDelta
                                dSimDelta = ParticleMatrix(1, ParticleIndex_Prev, i - 1) + nRandomSampling.NextValue() * KDelta
                            Loop
                            ' Drawn independently of the parent, so neither the kappa bounds nor
                            ' KKappa affect the value.
                            dSimKappa = gammaKappa.NextValue()
                            Do Until dSimPsi >= dMinPsi AndAlso dSimPsi <= dMaxPsi
                                dSimPsi = ParticleMatrix(3, ParticleIndex_Prev, i - 1) + nRandomSampling.NextValue() * KPsi
                            Loop
                            Do Until dSimMu >= dMinMu AndAlso dSimMu <= dMaxMu
                                dSimMu = ParticleMatrix(4, ParticleIndex_Prev, i - 1) + nRandomSampling.NextValue() * KMu
                            Loop
                            dTau = dTrickleParam1 + dTrickleParam2 * dSimMu + dTrickleParam3 * dSimMu ^ 2 + dTrickleParam4 * dSimMu ^ 3
                            Epi.SetParameters(dSimBeta, dSimDelta, dSimKappa, dSimPsi, dSimMu, dSimPhi, dGamma1, dGamma2, dGamma3, dRho, dTau, Burnin)
                            Epi.DoSimulation()
                            If Epi.DistanceMetric(DMID) <= Epsilon(i) Then
                                ParticleMatrix(0, particleIndex1, i) = dSimBeta
                                ParticleMatrix(1, particleIndex1, i) = dSimDelta
                                ParticleMatrix(2, particleIndex1, i) = dSimKappa
                                ParticleMatrix(3, particleIndex1, i) = dSimPsi
                                ParticleMatrix(4, particleIndex1, i) = dSimMu
                                ParticleMatrix(5, particleIndex1, i) = -1
                                ParticleMatrix(6, particleIndex1, i) = dTau
                                ParticleMatrix(7, particleIndex1, i) = Epi.SumOccupancyObserved
                                ParticleMatrix(8, particleIndex1, i) = Epi.SumOccupancySimulated
                                For fitIdx As Integer = 0 To FitMetricCount - 1
                                    ParticleMatrix(9 + fitIdx, particleIndex1, i) = Epi.DistanceMetric(fitIdx + 1)
                                Next
                                'Parameter weights
                                DenominatorSum = 0
                                For k As Integer = 0 To NParticles - 1
                                    'Perturbation Function PDFs (proposal distribution)
                                    'fSim beta
                                    DenominatorTerm = ParticleWeights(k, i - 1)
                                    If KBeta > 0 Then
                                        DenominatorTerm *= MathFunctions.DensityNormalDistribution(ParticleMatrix(0, k, i - 1), ParticleMatrix(0, particleIndex1, i), KBeta)
                                    End If
                                    'fSim delta
                                    If KDelta > 0 Then
                                        DenominatorTerm *= MathFunctions.DensityNormalDistribution(ParticleMatrix(1, k, i - 1), ParticleMatrix(1, particleIndex1, i), KDelta)
                                    End If
                                    'fSim kappa
                                    If KKappa > 0 Then
                                        ' When KKappa is positive, this factor still compares the
                                        ' previous population's kappa values with the new,
                                        ' independently drawn one.
                                        DenominatorTerm *= MathFunctions.DensityNormalDistribution(ParticleMatrix(2, k, i - 1), ParticleMatrix(2, particleIndex1, i), KKappa)
                                    End If
                                    'fSim psi
                                    If KPsi > 0 Then
                                        DenominatorTerm *= MathFunctions.DensityNormalDistribution(ParticleMatrix(3, k, i - 1), ParticleMatrix(3, particleIndex1, i), KPsi)
                                    End If
                                    'fSim mu
                                    If KMu > 0 Then
                                        DenominatorTerm *= MathFunctions.DensityNormalDistribution(ParticleMatrix(4, k, i - 1), ParticleMatrix(4, particleIndex1, i), KMu)
                                    End If
                                    DenominatorSum += DenominatorTerm
                                Next
                                ' Example: KPrior 2, a gamma density of 0.5 and a denominator of
                                ' 0.25 give 2 * 0.5 / 0.25 = 4 before normalization.
                                ParticleWeights(particleIndex1, i) = KPrior * gammaKappa.GetDensity(dSimKappa) / DenominatorSum
                                particleIndex2 = 0
                                particleIndex1 += 1
                            End If
                            If particleIndex2 = G_MAX_ATTEMPTS Then
                                MsgLog.AddMessage("The maximum allowable number of attempts (" & CStr(G_MAX_ATTEMPTS) & ") to generate a sample has been reached without a sample being generated. Quiting program. Try using larger values of epsilon.", SEMessageType.mtError)
                                Exit For
                            End If
                            If Epi.ErrorCondition Then
                                Exit For
                            End If
                            System.Windows.Forms.Application.DoEvents()
                            If G_CANCEL_ALL_PROCESSING = True Then
                                Return 0
                            End If
                            particleIndex2 += 1
                        Loop
                        ' Normalizes the stage's weights to sum to 1 before they are written and
                        ' used for parent choice.
                        DenominatorSum = 0
                        For k As Integer = 0 To NParticles - 1
                            DenominatorSum += ParticleWeights(k, i)
                        Next
                        For k As Integer = 0 To NParticles - 1
                            ParticleWeights(k, i) = ParticleWeights(k, i) / DenominatorSum
                        Next
                        ' Writes the normalized rows. particleIndex1 ends at NParticles, which is
                        ' the return value after the last stage.
                        For particleIndex1 = 0 To NParticles - 1
                            OutputData = ""
                            For fitIdx As Integer = 6 To ParticleMatrix.GetUpperBound(0)
                                OutputData &= "," & CStr(ParticleMatrix(fitIdx, particleIndex1, i))
                            Next
                            sw.WriteLine(CStr(particleIndex1) & "," & CStr(ParticleMatrix(0, particleIndex1, i)) & "," & CStr(ParticleMatrix(1, particleIndex1, i)) & "," & CStr(ParticleMatrix(2, particleIndex1, i)) & "," & CStr(ParticleMatrix(3, particleIndex1, i)) & "," & CStr(ParticleMatrix(4, particleIndex1, i)) & "," & CStr(ParticleMatrix(5, particleIndex1, i)) & "," & CStr(dGamma1) & "," & CStr(dGamma2) & "," & CStr(dGamma3) & "," & CStr(dRho) & "," & CStr(ParticleWeights(particleIndex1, i)) & OutputData)
                        Next
                    End If
                    sw.Close()
                    sw = Nothing
                    fs.Close()
                    fs = Nothing
                Next
                For i As Integer = 0 To Epi.MsgLog.MessageCount - 1
                    MsgLog.AddMessage(Epi.MsgLog.MessageText(i), Epi.MsgLog.MessageType(i))
                    If Epi.MsgLog.MessageType(i) = SEMessageType.mtError Then
                        bErrorCondition = True
                    End If
                Next
                MsgLog.AddMessage("Simulations complete", SEMessageType.mtMessage)
                Epi = Nothing
                Return particleIndex1

            Catch ex As Exception
                ShowErrorMessage(ex)

            Finally
                InformProgress(0)
                ' Only a stage cut short leaves sw set. Failures while closing are swallowed so
                ' the initial sample writer is still closed.
                If sw IsNot Nothing Then
                    Try
                        sw.Close()
                        sw = Nothing
                        fs.Close()
                        fs = Nothing
                    Catch exc As Exception

                    End Try
                End If
                ' The attempt limit, a simulator error and a cancel leave the initial sample file open as well.
                If sw3 IsNot Nothing Then sw3.Close()
            End Try
        End Function

    End Class

End Namespace
