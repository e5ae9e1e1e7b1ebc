' Runs stochastic spatial SEIR simulations in two ways. The first is a grid sweep that averages
' simulated R0 over every kappa and beta pair and writes the matrix out as an R script. The second
' is a staged particle sampler that fits mu, beta and an equal-group population model to an
' observed histogram of outbreak sizes. Both methods build each EpiStochSimSpSEIRThesis1 in the
' same order (construct, set output folder, set group sizes, initialize rates, run), and both copy
' simulation log messages into the controller's MsgLog. The sampler depends on the shared R
' session Initialization.G_RI: it defines resamp, prob and n once, then for each candidate sends
' in transmission counts and reads back a 100-bin density. Both methods check
' G_CANCEL_ALL_PROCESSING after DoEvents and reset progress to 0 in Finally.
Imports GardaTia.RENVILIA.io
Imports GardaTia.RENVILIA.Math

Namespace RENVILIA.Epi
    Partial Friend Class EpiSimController
        Inherits GardaTia.RENVILIA.BTProgressMonitor

        ''' <summary>
        ''' Returns the number of beta values, because the last For r loop leaves r at
        ''' Beta.GetUpperBound(0) + 1. Returns 0 on cancel, and rethrows any exception once progress
        ''' is reset. Kappa(i) is passed in the InitializeRates slot that the sampler below fills
        ''' with Mu.
        ''' </summary>
        Friend Function RunSpSEIRThesis1_R0Grid(ByVal Birth As Double, ByVal Death As Double, ByVal Expos As Double, ByVal Infec As Double, ByVal ExternalInfection As Double, ByVal GroupSizes() As Integer, ByVal PopCnt As Integer, ByVal VStages As Integer, ByVal KappaIntvl As Double, ByVal BetaIntvl As Double, ByVal MinBeta As Double, ByVal MaxBeta As Double, ByVal MinKappa As Double, ByVal MaxKappa As Double, ByVal r0limit As Double) As Integer
            'Loop through various values of beta and kappa
            Dim Beta(Int(System.Math.Round((MaxBeta - MinBeta) / BetaIntvl, 9))) As Double
            For iBeta = 0 To Beta.GetUpperBound(0)
                Beta(iBeta) = MinBeta + (iBeta * BetaIntvl)
            Next
            Dim r As Integer
            ' Kappa follows the same inclusive rule and indexes the rows of mR0Matrix.
            Dim Kappa(Int(System.Math.Round((MaxKappa - MinKappa) / KappaIntvl, 9))) As Double
            For iKappa = 0 To Kappa.GetUpperBound(0)
                Kappa(iKappa) = MinKappa + (iKappa * KappaIntvl)
            Next
            ' Indexed (kappa, beta). Any cell skipped by the r0limit cut-off keeps its default of
            ' 0 and is written out that way.
            Dim mR0Matrix(Kappa.GetUpperBound(0), Beta.GetUpperBound(0)) As Double
            Dim sim As EpiStochSimSpSEIRThesis1
            Dim R0Tmp As Long
            Dim RunCnt As Integer
            bS = False
            bE = False
            bI = False
            bN = False
            Try
                StatusMessage = "Simulating grid..."
                For i = 0 To Kappa.GetUpperBound(0)
                    ' Progress advances once per kappa row, so four kappa values report 25, 50, 75
                    ' and 100.
                    InformProgress(((i + 1) * 100) / (Kappa.GetUpperBound(0) + 1))
                    For j = 0 To Beta.GetUpperBound(0)
                        ' The totals are reset for each cell, so each cell averages only its own
                        ' repeats.
                        R0Tmp = 0
                        RunCnt = 0
                        ReDim TransCnt(Iters - 1)
                        For k = 0 To Iters - 1
                            ' Each repeat gets a fresh simulation with a fixed step of 30. EStages
                            ' and IStages come from the class here, not from parameters.
                            sim = New EpiStochSimSpSEIRThesis1(PopCnt, EStages, IStages, VStages, 30)
                            sim.SetOutputFolder(sOutFolder)
                            sim.SetPopulationData(GroupSizes)
                            sim.InitializeRates(Birth, Death, Expos, Infec, Beta(j), 0, 0, 0, 0, Kappa(i), ExternalInfection)
                            R0Tmp = R0Tmp + sim.CalculateR0()
                            RunCnt = RunCnt + 1
                            'Extract the messages
                            For jLog = 0 To sim.MsgLog.MessageCount - 1
                                MsgLog.AddMessage(sim.MsgLog.MessageText(jLog), sim.MsgLog.MessageType(jLog))
                                ' An error message only raises bErrorCondition; the sweep carries
                                ' on.
                                If sim.MsgLog.MessageType(jLog) = SEMessageType.mtError Then
                                    bErrorCondition = True
                                End If
                            Next
                            ' G_ERROR ends this cell's repeats early. The mean below divides by
                            ' RunCnt, so only the runs that finished are counted.
                            If G_ERROR Then Exit For
                            System.Windows.Forms.Application.DoEvents()
                            If G_CANCEL_ALL_PROCESSING Then
                                Return 0
                            End If
                            sim = Nothing
                        Next
                        ' Mean R0 for the cell; for example, three runs totalling 7 give 2.333.
                        mR0Matrix(i, j) = CDbl(R0Tmp) / CDbl(RunCnt)
                        ' Once a cell's mean exceeds r0limit, the remaining beta values for this
                        ' kappa are skipped and the sweep moves on to the next kappa.
                        If mR0Matrix(i, j) > r0limit Then
                            Exit For
                        End If
                    Next
                Next
                'Write results
                Dim fs As New System.IO.FileStream(sOutFolder & "\r0matrix.r", System.IO.FileMode.Create)
                Dim sw As New System.IO.StreamWriter(fs)
                Dim sLine As String = ""
                ' The output is R source: kappa and beta vectors in grid order, then the flattened
                ' results and a matrix call.
                sLine = "kappa <- c(" & Kappa(0)
                For r = 1 To Kappa.GetUpperBound(0)
                    sLine = sLine & ", " & Kappa(r)
                Next
                sw.WriteLine(sLine & ")")
                sLine = "beta <- c(" & Beta(0)
                For r = 1 To Beta.GetUpperBound(0)
                    sLine = sLine & ", " & Beta(r)
                Next
                sw.WriteLine(sLine & ")")
                sLine = "r0v <- c("
                ' Flattened with kappa outer and beta inner, which matches the column-wise fill
                ' below.
                For i = 0 To Kappa.GetUpperBound(0)
                    For j = 0 To Beta.GetUpperBound(0)
                        sLine = sLine & mR0Matrix(i, j) & ", "
                    Next
                Next
                ' The Substring drops the trailing ", " left by the last value.
                sw.WriteLine(sLine.Substring(0, sLine.Length - 2) & ")")
                ' The matrix has one row per beta and one column per kappa, filled by column, so
                ' r0[j+1, i+1] equals mR0Matrix(i, j). With 2 kappas and 3 betas, r0v = m00, m01,
                ' m02, m10, m11, m12, and column 1 holds m00 to m02.
                sw.WriteLine("r0 <- matrix(r0v, nrow = " & (Beta.GetUpperBound(0) + 1) & ", ncol = " & (Kappa.GetUpperBound(0) + 1) & ", byrow = F)")
                sw.Close()
                sw = Nothing
                fs.Close()
                fs = Nothing
                MsgLog.AddMessage("R0 grid calculated", SEMessageType.mtMessage)
                sim = Nothing
                Return r
            Catch ex As Exception
                ' Rethrows with the original stack; Finally still clears progress.
                Throw
            Finally
                InformProgress(0)
            End Try
        End Function


        ''' <summary>
        ''' Returns the number of particles accepted in the last stage reached. That is NParticles
        ''' when every stage completes, fewer when the attempt limit stops a stage, or the row count
        ''' when only stage 0 runs from a file. Returns 0 on cancel, and also 0 after an exception,
        ''' because the Catch block shows the error and falls through to the Integer default.
        ''' </summary>
        Friend Function RunSpSEIRThesis1SMC_1(ByVal NParticles As Integer, ByVal Epsilon() As Double, ByVal ObsOutbreaks() As Double, ByVal Birth As Double, ByVal Death As Double, ByVal Expos As Double, ByVal Infec As Double, ByVal MinMu As Double, ByVal MaxMu As Double, ByVal KMu As Double, ByVal Model As Integer, ByVal ExternalInfection As Double, ByVal EStages As Integer, ByVal IStages As Integer, ByVal VStages As Integer, ByVal MinBeta As Double, ByVal MaxBeta As Double, ByVal KBeta As Double, ByVal sOutPrefix As String, ByVal StepIntvl As Double, ByVal Detection As Double, Optional ByVal sInitialSampleFile As String = "") As Integer
            '-----------------------------------------------------------------------------------------------------------------------
            'Variable declaration
            '-----------------------------------------------------------------------------------------------------------------------
            Dim PFit As Double
            Dim WeightSum As Double
            Dim ParticleContribution As Double
            Dim SelectedParticle As Integer
            Dim FS As System.IO.FileStream = Nothing
            Dim NPopStages As Integer
            Dim i As Integer, k As Integer, l As Integer, n As Integer
            Dim sim As EpiStochSimSpSEIRThesis1 = Nothing
            Dim GroupSizes() As Integer
            Dim Particles(,,) As Double
            Dim Weights(,) As Double
            Dim Mu As Double, CumulativeWeight As Double, SelectedValue As Double, BetaVal As Double, IParticle As Integer
            Dim sOut As String = ""
            Dim sw As System.IO.StreamWriter = Nothing
            Dim R0Tmp As Long
            Dim RNG As New RandomNumberGenerator()
            Dim bOneBeta As Boolean = False
            Dim bFixedBeta As Boolean = False
            ' Equal bounds fix beta: every beta takes MinBeta, and the beta kernel is dropped from
            ' the weights.
            If MinBeta = MaxBeta Then bFixedBeta = True
            ' RNG yields standard normal values, which the kernels scale by KMu or KBeta.
            RNG.SetDistributionNormal(0, 1)
            Dim sd As Double
            ' sd is the uniform prior density over the mu range, or over the mu by beta box, and
            ' is the numerator of every later weight. A mu range of 2 and a beta range of 0.5 give
            ' 0.5 * 2 = 1. The fixed-beta branch avoids dividing by a zero beta range.
            If bFixedBeta Then
                sd = 1 / (MaxMu - MinMu)
            Else
                sd = 1 / (MaxMu - MinMu) * (1 / (MaxBeta - MinBeta))
            End If
            ' Each model splits 288 into equal groups (6x48, 12x24, 24x12, 48x6). R's n is 289,
            ' which divides the detected counts.
            Dim Months As Integer = 288
            ReDim GroupSizes(1)
            ' Model 0 asks for a random model for each stage-0 candidate. The flag keeps that
            ' request, because Model itself is overwritten by each draw.
            If Model = 0 Then bOneBeta = True
            Dim SsSizes(Months + 1) As Double
            Dim obj As Object = Nothing
            Try
                StatusMessage = "Simulating..."
                ' NSteps is an upper bound, so three tolerances give stages 0, 1 and 2.
                Dim NSteps As Integer = Epsilon.GetUpperBound(0)
                ' Slot 0 holds the model, 1 mu, 2 fit, 4 beta, and 6 to 10 the first five density
                ' bins; slots 3 and 5 are never written.
                ReDim Particles(10, NParticles - 1, NSteps)
                ReDim Weights(NParticles - 1, NSteps)
                ' The R helper and the symbols prob and n must exist before any candidate's R
                ' calls, so they are set once here.
                Initialization.G_RI.EvaluateNoReturn("resamp <- function(size, prob){ return(rbinom(n=1, size=size, prob=prob)) }")
                Initialization.G_RI.SetSymbol("prob", Detection, "")
                Initialization.G_RI.SetSymbol("n", Months + 1, "")
                ' Short observation vectors are zero-padded to 100 entries, one per histogram bin.
                ' Because the array is passed ByVal, the caller's array is not resized.
                If ObsOutbreaks.GetUpperBound(0) < 100 Then
                    ReDim Preserve ObsOutbreaks(99)
                End If
                For ISMCStage = 0 To NSteps
                    StatusMessage = "SMC stage " & ISMCStage + 1 & " of " & NSteps + 1 & "..."
                    ' One CSV per stage, numbered from 1, so stage 0 with prefix "run" writes
                    ' run_stage1_particles.csv.
                    FS = New System.IO.FileStream(sOutFolder & "\" & sOutPrefix & "_stage" & ISMCStage + 1 & "_particles.csv", System.IO.FileMode.Create)

                    sw = New System.IO.StreamWriter(FS)
                    sw.WriteLine("PARTICLEID,MODEL,MU,BETA,WEIGHT,FIT,DENS1,DENS2,DENS3,DENS4,DENS5")
                    IParticle = 0
                    ' l counts attempts since the last acceptance and drives the attempt limit.
                    l = 0
                    If ISMCStage = 0 Then
                        If sInitialSampleFile = "" Then
                            ' i numbers every attempt, accepted or not, in the initial-sample log,
                            ' starting at 1.
                            i = 1
                            Dim fs2 As System.IO.FileStream = Nothing
                            Dim sw2 As System.IO.StreamWriter = Nothing
                            Try
                            fs2 = New System.IO.FileStream(sOutFolder & "\" & sOutPrefix & "_initialsample.csv", System.IO.FileMode.Create)
                            sw2 = New System.IO.StreamWriter(fs2)
                            sw2.WriteLine("SAMPLEID,MODEL,MU,BETA,WEIGHT,FIT")
                            'Set the initial weights
                            For iPart = 0 To NParticles - 1
                                ' Stage 0 weights are uniform, e.g. 0.25 each for 4 particles.
                                Weights(iPart, 0) = 1 / NParticles
                            Next
                            Do While IParticle <> NParticles
                                ' Progress follows accepted particles, so it stalls while
                                ' candidates are being rejected.
                                InformProgress(((IParticle + 1) * 100) / NParticles)
                                'Randomly select Mu and Beta values
                                Mu = (Initialization.G_MASTER_RANDOM.NextDouble * (MaxMu - MinMu)) + MinMu
                                If bFixedBeta Then
                                    BetaVal = MinBeta
                                Else
                                    BetaVal = (Initialization.G_MASTER_RANDOM.NextDouble * (MaxBeta - MinBeta)) + MinBeta
                                End If
                                'Randomly select the age structure model
                                If bOneBeta Then
                                    ' Int(u * 4) + 1 gives 1 to 4; the guard maps a draw of
                                    ' exactly 1.0 to 4.
                                    Model = Int(Initialization.G_MASTER_RANDOM.NextDouble * 4) + 1
                                    If Model = 5 Then Model = 4
                                End If
                                ' Any Model outside 1 to 4 leaves NPopStages and GroupSizes as
                                ' they were.
                                If Model = 1 Then
                                    NPopStages = 6
                                    ReDim GroupSizes(NPopStages - 1)
                                    For n = 0 To NPopStages - 1
                                        GroupSizes(n) = 48
                                    Next n
                                ElseIf Model = 2 Then
                                    NPopStages = 12
                                    ReDim GroupSizes(NPopStages - 1)
                                    For n = 0 To NPopStages - 1
                                        GroupSizes(n) = 24
                                    Next n
                                ElseIf Model = 3 Then
                                    NPopStages = 24
                                    ReDim GroupSizes(NPopStages - 1)
                                    For n = 0 To NPopStages - 1
                                        GroupSizes(n) = 12
                                    Next n
                                ElseIf Model = 4 Then
                                    NPopStages = 48
                                    ReDim GroupSizes(NPopStages - 1)
                                    For n = 0 To NPopStages - 1
                                        GroupSizes(n) = 6
                                    Next n
                                End If
                                'Set up the transmission count array
                                ReDim TransCnt(Iters - 1)
                                'Run the simulations
                                For k = 0 To Iters - 1
                                    ' Iters fresh simulations per candidate, each stepping by
                                    ' StepIntvl.
                                    sim = New EpiStochSimSpSEIRThesis1(NPopStages, EStages, IStages, VStages, StepIntvl)
                                    sim.SetOutputFolder(sOutFolder)
                                    sim.SetPopulationData(GroupSizes)
                                    sim.InitializeRates(Birth, Death, Expos, Infec, BetaVal, 0, 0, 0, 0, Mu, ExternalInfection)
                                    R0Tmp = R0Tmp + sim.Calculate()
                                    ' Within-population plus between-population transmissions,
                                    ' plus 1, for each run.
                                    TransCnt(k) = sim.SimulationTransmissionCountWithinPop + sim.SimulationTransmissionCountBetween + 1
                                    System.Windows.Forms.Application.DoEvents()
                                Next
                                'Compute density of outbreaks
                                Initialization.G_RI.SetSymbol("ssz", TransCnt, "")
                                ' Each count is thinned by a binomial draw with probability
                                ' Detection, zero results are dropped, and the rest are divided by
                                ' 289. The results are binned into 100 bins of width 0.01, and
                                ' their density values sum to 100. A detected count of 29 gives
                                ' 0.1003, which falls into bin (0.10, 0.11] at index 10.
                                Initialization.G_RI.EvaluateNoReturn("tmp1 <- sapply(ssz, resamp, prob=prob)")
                                Initialization.G_RI.EvaluateNoReturn("tmp2 <- tmp1[tmp1>0]/n")
                                Initialization.G_RI.EvaluateNoReturn("tmp3 <- hist(tmp2, breaks=seq(0,1,0.01), plot=F)")
                                Initialization.G_RI.EvaluateNoReturn("spr <- tmp3$density")
                                Initialization.G_RI.GetSymbol("spr", obj, True)
                                If Not obj Is Nothing Then
                                    ' SsSizes is replaced by the returned density vector, which
                                    ' the fit indexes from 0 to 99.
                                    SsSizes = obj
                                Else
                                    ' If R returns nothing, SsSizes keeps its earlier contents and
                                    ' the fit is computed against them.
                                    MsgBox("robj is nothing")
                                End If
                                'Determines the fit of the model
                                PFit = 0
                                ' Sum of squared bin differences. Observed densities of 50 and 50
                                ' in bins 0 and 1, against a simulated 100 in bin 0, give 2500 +
                                ' 2500 = 5000.
                                For k = 0 To ObsOutbreaks.GetUpperBound(0)
                                    PFit = PFit + (ObsOutbreaks(k) - SsSizes(k)) ^ 2
                                Next
                                ' Every attempt is logged with its fit, whether or not it is
                                ' accepted.
                                sw2.WriteLine(i & "," & Model & "," & Mu & "," & BetaVal & "," & Weights(IParticle, ISMCStage) & "," & PFit)
                                i = i + 1
                                ' A candidate is accepted only when its fit is within this stage's
                                ' tolerance.
                                If PFit <= Epsilon(ISMCStage) Then
                                    Particles(0, IParticle, ISMCStage) = Model
                                    Particles(1, IParticle, ISMCStage) = Mu
                                    Particles(2, IParticle, ISMCStage) = PFit
                                    Particles(4, IParticle, ISMCStage) = BetaVal
                                    ' Stage 0 rows are written as they are accepted, since their
                                    ' weights are already final.
                                    sw.WriteLine(IParticle & "," & Model & "," & Mu & "," & BetaVal & "," & Weights(IParticle, ISMCStage) & "," & PFit & "," & SsSizes(0) & "," & SsSizes(1) & "," & SsSizes(2) & "," & SsSizes(3) & "," & SsSizes(4))
                                    l = 0
                                    IParticle = IParticle + 1
                                End If
                                ' This is reached when l, which is reset on acceptance and raised
                                ' after every attempt, hits Initialization.G_MAX_ATTEMPTS. Exit
                                ' For leaves the ISMCStage loop from inside the Do, so all later
                                ' stages are skipped, and the outer Finally closes this stage's
                                ' writer.
                                If l = Initialization.G_MAX_ATTEMPTS Then
                                    MsgLog.AddMessage("The maximum allowable number of attempts (" & Initialization.G_MAX_ATTEMPTS & ") to generate a sample has been reached without a sample being generated. Quiting program. Try using larger values of epsilon.", SEMessageType.mtError)
                                    Exit For
                                End If
                                System.Windows.Forms.Application.DoEvents()
                                If G_CANCEL_ALL_PROCESSING Then
                                    ' Both Finally blocks still run, closing the open files.
                                    Return 0
                                End If
                                l = l + 1
                            Loop
                            Finally
                            If Not sw2 Is Nothing Then sw2.Close()
                            sw2 = Nothing
                            If Not fs2 Is Nothing Then fs2.Close()
                            fs2 = Nothing
                            End Try
                        Else
                            'Check to see if the file exists
                            If Not System.IO.File.Exists(sInitialSampleFile) Then
                                MsgLog.AddMessage("Could not find initial sample file", SEMessageType.mtError)
                                Return 0
                            End If
                            Dim fs2 As System.IO.FileStream = Nothing
                            Dim sr As System.IO.StreamReader = Nothing
                            Try
                            fs2 = New System.IO.FileStream(sInitialSampleFile, System.IO.FileMode.Open)
                            sr = New System.IO.StreamReader(fs2)
                            Dim sData As String
                            Dim sParts() As String
                            ' The header line is skipped. The column order matches both the
                            ' initial-sample log and the first six columns of a stage particle
                            ' file, so either can seed stage 0.
                            sData = sr.ReadLine()
                            sData = sr.ReadLine()
                            IParticle = 0
                            ' Reading stops at end of file or at the first empty line.
                            While Not String.IsNullOrEmpty(sData)
                                sParts = Split(sData, ",")
                                Particles(0, IParticle, 0) = CInt(sParts(1))
                                Particles(1, IParticle, 0) = CDbl(sParts(2))
                                Particles(2, IParticle, 0) = CDbl(sParts(5))
                                Particles(4, IParticle, 0) = CDbl(sParts(3))
                                ' Weights are used as written and are not renormalized, although
                                ' the next stage's selection assumes they sum to about 1.
                                Weights(IParticle, 0) = CDbl(sParts(4))
                                IParticle = IParticle + 1
                                sData = sr.ReadLine()
                            End While
                            Finally
                            If Not sr Is Nothing Then sr.Close()
                            sr = Nothing
                            If Not fs2 Is Nothing Then fs2.Close()
                            fs2 = Nothing
                            End Try
                            ' A count mismatch is only logged. More rows than NParticles overrun
                            ' Particles and raise an exception, which the outer Catch reports. In
                            ' this branch the stage-1 file gets only its header.
                            If IParticle <> NParticles Then
                                MsgLog.AddMessage("Number of particles in initial sample does not match model specification (" & IParticle & " <> " & NParticles & ")", SEMessageType.mtError)
                            End If
                        End If
                    Else
                        'Now loop through the number of particles
                        Do While IParticle <> NParticles
                            InformProgress(((IParticle + 1) * 100) / NParticles)
                            'PARSE 5: Select particle value from previous distribution with probability proportional to its weight.
                            'Calculate the c'th quantile of the weights for the cth particle
                            SelectedValue = Initialization.G_MASTER_RANDOM.NextDouble()
                            CumulativeWeight = 0
                            For IParticle2 = 0 To NParticles - 1
                                CumulativeWeight = CumulativeWeight + Weights(IParticle2, ISMCStage - 1)
                                ' If the weights total less than the draw, no particle matches and
                                ' SelectedParticle keeps its previous value.
                                If CumulativeWeight >= SelectedValue Then
                                    SelectedParticle = IParticle2
                                    Exit For
                                End If
                            Next
                            'PARSE 6 and 7: Mutate particles with kernel densities
                            'Mutate Mu
                            Mu = -1
                            BetaVal = -1
                            ' Redrawing until mu falls inside the prior range gives a normal
                            ' kernel truncated to that range; beta follows the same rule with
                            ' KBeta.
                            Do Until Mu >= MinMu AndAlso Mu <= MaxMu
                                Mu = Particles(1, SelectedParticle, ISMCStage - 1) + (RNG.NextValue() * KMu)
                            Loop
                            'Mutate Beta
                            If bFixedBeta Then
                                BetaVal = MinBeta
                            Else
                                Do Until BetaVal >= MinBeta AndAlso BetaVal <= MaxBeta
                                    BetaVal = Particles(4, SelectedParticle, ISMCStage - 1) + (RNG.NextValue * KBeta)
                                Loop
                            End If
                            'Mutate Model
                            Model = Int(Particles(0, SelectedParticle, ISMCStage - 1))
                            If Model = 1 Then
                                NPopStages = 6
                                ReDim GroupSizes(NPopStages - 1)
                                For n = 0 To NPopStages - 1
                                    GroupSizes(n) = 48
                                Next n
                            ElseIf Model = 2 Then
                                NPopStages = 12
                                ReDim GroupSizes(NPopStages - 1)
                                For n = 0 To NPopStages - 1
                                    GroupSizes(n) = 24
                                Next n
                            ElseIf Model = 3 Then
                                NPopStages = 24
                                ReDim GroupSizes(NPopStages - 1)
                                For n = 0 To NPopStages - 1
                                    GroupSizes(n) = 12
                                Next n
                            ElseIf Model = 4 Then
                                NPopStages = 48
                                ReDim GroupSizes(NPopStages - 1)
                                For n = 0 To NPopStages - 1
                                    GroupSizes(n) = 6
                                Next n
                            End If
                            'Set up the transmission count array
                            ReDim TransCnt(Iters - 1)
                            ' SsSizes is cleared before the R call, so an empty R result leaves
                            ' zeros instead of the previous candidate's density.
                            ReDim SsSizes(Months + 1)
                            'Run the simulations
                            For k = 0 To Iters - 1
                                sim = New EpiStochSimSpSEIRThesis1(NPopStages, EStages, IStages, VStages, StepIntvl)
                                sim.SetOutputFolder(sOutFolder)
                                sim.SetPopulationData(GroupSizes)
                                sim.InitializeRates(Birth, Death, Expos, Infec, BetaVal, 0, 0, 0, 0, Mu, ExternalInfection)
                                R0Tmp = R0Tmp + sim.Calculate()
                                TransCnt(k) = sim.SimulationTransmissionCountWithinPop + sim.SimulationTransmissionCountBetween + 1
                                System.Windows.Forms.Application.DoEvents()
                            Next
                            'Compute density of outbreaks
                            Initialization.G_RI.SetSymbol("ssz", TransCnt, "")
                            Initialization.G_RI.EvaluateNoReturn("tmp1 <- sapply(ssz, resamp, prob=prob)")
                            Initialization.G_RI.EvaluateNoReturn("tmp2 <- tmp1[tmp1>0]/n")
                            Initialization.G_RI.EvaluateNoReturn("tmp3 <- hist(tmp2, breaks=seq(0,1,0.01), plot=F)")
                            Initialization.G_RI.EvaluateNoReturn("spr <- tmp3$density")
                            Initialization.G_RI.GetSymbol("spr", obj, True)
                            If Not obj Is Nothing Then
                                SsSizes = obj
                            Else
                                MsgBox("robj is nothing")
                            End If
                            'Determines the fit of the model
                            PFit = 0
                            For k = 0 To ObsOutbreaks.GetUpperBound(0)
                                PFit = PFit + (ObsOutbreaks(k) - SsSizes(k)) ^ 2
                            Next
                            If PFit <= Epsilon(ISMCStage) Then
                                Particles(0, IParticle, ISMCStage) = Model
                                Particles(1, IParticle, ISMCStage) = Mu
                                Particles(2, IParticle, ISMCStage) = PFit
                                Particles(4, IParticle, ISMCStage) = BetaVal
                                ' The first five bins go into slots 6 to 10 for the DENS1 to DENS5
                                ' columns.
                                For n = 0 To 4
                                    Particles(6 + n, IParticle, ISMCStage) = SsSizes(n)
                                Next n
                                ' The denominator is the sum, over all previous particles, of
                                ' weight times the mu kernel density, and times the beta kernel
                                ' density when beta varies.
                                WeightSum = 0
                                'Sum the weights from the previous stage
                                For IParticle2 = 0 To NParticles - 1
                                    If bFixedBeta Then
                                        ParticleContribution = Weights(IParticle2, ISMCStage - 1) * MathFunctions.DensityNormalDistribution(Particles(1, IParticle2, ISMCStage - 1), Particles(1, IParticle, ISMCStage), KMu)
                                    Else
                                        ParticleContribution = Weights(IParticle2, ISMCStage - 1) * MathFunctions.DensityNormalDistribution(Particles(1, IParticle2, ISMCStage - 1), Particles(1, IParticle, ISMCStage), KMu) * MathFunctions.DensityNormalDistribution(Particles(4, IParticle2, ISMCStage - 1), Particles(4, IParticle, ISMCStage), KBeta)
                                    End If
                                    WeightSum = WeightSum + ParticleContribution
                                Next
                                'Set the weights for the current stage
                                Weights(IParticle, ISMCStage) = sd / WeightSum

                                l = 0
                                IParticle = IParticle + 1
                            End If
                            'Check to see if the maximum number of attempts has been reached
                            If l = Initialization.G_MAX_ATTEMPTS Then
                                MsgLog.AddMessage("The maximum allowable number of attempts (" & Initialization.G_MAX_ATTEMPTS & ") to generate a sample has been reached without a sample being generated. Quiting program. Try using larger values of epsilon.", SEMessageType.mtError)
                                ' As in stage 0, this leaves the whole stage loop; the outer
                                ' Finally closes the open stage writer.
                                Exit For
                            End If
                            System.Windows.Forms.Application.DoEvents()
                            If G_CANCEL_ALL_PROCESSING Then
                                Return 0
                            End If
                            l = l + 1
                        Loop
                        'Normalize the weights
                        CumulativeWeight = 0
                        ' Normalizing makes the weights sum to 1, which the next stage's selection
                        ' needs: raw weights of 2 and 6 become 0.25 and 0.75.
                        For IParticle2 = 0 To NParticles - 1
                            CumulativeWeight = CumulativeWeight + Weights(IParticle2, ISMCStage)
                        Next
                        For IParticle2 = 0 To NParticles - 1
                            Weights(IParticle2, ISMCStage) = Weights(IParticle2, ISMCStage) / CumulativeWeight
                        Next
                        ' Rows are written only after normalization. This loop leaves IParticle at
                        ' NParticles, which is the value returned.
                        For IParticle = 0 To NParticles - 1
                            sOut = ""
                            For k = 6 To Particles.GetUpperBound(0)
                                sOut = sOut & "," & Particles(k, IParticle, ISMCStage)
                            Next
                            sw.WriteLine(IParticle & "," & Particles(0, IParticle, ISMCStage) & "," & Particles(1, IParticle, ISMCStage) & "," & Particles(4, IParticle, ISMCStage) & "," & Weights(IParticle, ISMCStage) & "," & Particles(2, IParticle, ISMCStage) & sOut)
                        Next
                    End If
                    ' Each stage's file is closed here before the next stage opens its own.
                    sw.Close()
                    sw = Nothing
                    FS.Close()
                    FS = Nothing
                Next ISMCStage
                ' Only the most recently created simulation's log is copied.
                For i = 0 To sim.MsgLog.MessageCount - 1
                    MsgLog.AddMessage(sim.MsgLog.MessageText(i), sim.MsgLog.MessageType(i))
                    If sim.MsgLog.MessageType(i) = SEMessageType.mtError Then
                        bErrorCondition = True
                    End If
                Next
                MsgLog.AddMessage("Simulations complete", SEMessageType.mtMessage)
                sim = Nothing
                Return IParticle
            Catch ex As Exception
                Initialization.ShowErrorMessage(ex)
            Finally
                InformProgress(0)
                ' Closes a stage writer left open by an exception or an early exit; any errors
                ' while closing are ignored.
                If Not sw Is Nothing Then
                    Try
                        sw.Close()
                        sw = Nothing
                        FS.Close()
                        FS = Nothing
                    Catch ex As Exception

                    End Try
                End If
            End Try
        End Function


    End Class
End Namespace
