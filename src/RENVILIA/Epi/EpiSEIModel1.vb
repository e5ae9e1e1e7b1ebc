Option Strict On
Option Explicit On 

Namespace RENVILIA.Epi
#Region "EpiSEIModel1"
    ''' <summary>
    ''' Runs repeated stochastic susceptible-exposed-infectious simulations. The constructor turns
    ''' the raw rates into fractions of their sum. Calc then replays Iters independent runs from the
    ''' same starting counts. It logs every event into one EventLogSimpleSEIRV per run, then
    ''' summarises all runs in StatsPLog.
    ''' </summary>
    Friend Class EpiSEIModel1
        ''' <summary>
        ''' Progress value returned by PercentDone. Calc sets it at the start of each run by scaling
        ''' the run index to 0..100; the divisor is at least 1, so a single run does not divide by
        ''' zero.
        ''' </summary>
        Dim PctDone As Integer
        ''' <summary>
        ''' Working counts for the run in progress. nS, nE and nI are reset from the init values at
        ''' every run, and each event that adds or removes an individual also adjusts N so it stays
        ''' equal to their sum.
        ''' </summary>
        Dim nS, _
            nI, _
            nE, _
            initnS, _
            initnI, _
            initnE, _
            N As Integer
        ''' <summary>
        ''' rK, rD, rDD and rI each hold one input rate divided by the sum of the four, so together
        ''' they add to one. b is the reciprocal of that sum and feeds the waiting-time generator.
        ''' </summary>
        Dim rK, rD, rDD, rI, _
            kBeta, _
            currTime, _
            t, _
            TT, _
            b As Double
        Dim Iters As Integer
        ''' <summary>
        ''' One log per run, indexed by run number and sized to Iters by the parameterised
        ''' constructor.
        ''' </summary>
        Dim aPLog() As EventLogSimpleSEIRV
        Dim StatsPLog As StatsEventLogSimpleSEIRV
        Dim MsgLog As New UTMessageLog

        Friend Sub New()
            'null constructor
        End Sub

        ''' <summary>
        ''' Normalises the four event rates. For example Death 0.1, DiseaseDeath 0.2, Incubation 0.3
        ''' and External 0.4 sum to 1.0, giving rD 0.1, rDD 0.2, rI 0.3, rK 0.4 and b 1.0. The sum
        ''' is used as a divisor, so at least one rate must be positive.
        ''' </summary>
        Friend Sub New(ByVal nSusceptible As Integer, ByVal nInfected As Integer, ByVal nExposed As Integer, ByVal DeathRate As Double, ByVal DiseaseDeathRate As Double, ByVal ExternalInfectionRateK As Double, ByVal IncubationRate As Double, ByVal BetaMatrixConstantk As Double, ByVal SimulationDuration As Double, ByVal Iterations As Integer)
            Dim tempTotalRates As Double
            tempTotalRates = DeathRate + DiseaseDeathRate + IncubationRate + ExternalInfectionRateK
            initnS = nSusceptible
            initnI = nInfected
            initnE = nExposed
            rK = ExternalInfectionRateK / tempTotalRates
            rD = DeathRate / tempTotalRates
            rI = IncubationRate / tempTotalRates
            rDD = DiseaseDeathRate / tempTotalRates
            kBeta = BetaMatrixConstantk
            TT = SimulationDuration
            Iters = Iterations
            b = 1 / tempTotalRates
            ReDim aPLog(Iters - 1)
        End Sub

        Friend Function PercentDone() As Integer
            'Return percent done value
            Return PctDone
        End Function


        ''' <summary>
        ''' Each run draws a waiting time, advances the clock and picks an event by comparing a draw
        ''' against cumulative fractions. It applies that event and logs the new counts until the
        ''' clock passes TT. An exception is shown in a message box and skips the statistics step.
        ''' </summary>
        Friend Sub Calc()
            'This subroutine generates the SEIR model
            Dim Exit_Flag As Boolean
            Dim cRates() As Double
            Dim i As Integer
            Dim randnum As GardaTia.RENVILIA.Math.RandomNumberGenerator
            Dim rand_01 As GardaTia.RENVILIA.Math.RandomNumberGenerator
            Dim rand_timestep As GardaTia.RENVILIA.Math.Exponential
            Dim runningtotalR As Double
            Dim selecSCR As Double
            Try
                ' All runs share one waiting-time distribution built from b, independent of the
                ' current counts.
                rand_timestep = New GardaTia.RENVILIA.Math.Exponential(b)
                'Initialize random number generator variables
                randnum = New GardaTia.RENVILIA.Math.RandomNumberGenerator(0, 1)
                ' Second generator, re-bounded to 0..2N at each death-branch event to choose which
                ' class the birth or death applies to.
                rand_01 = New GardaTia.RENVILIA.Math.RandomNumberGenerator()
                ' Cumulative thresholds. With the example fractions 0.1/0.2/0.3/0.4 they become
                ' 0.1, 0.3, 0.6 and 1.0, so a draw of 0.45 lands in the third band and moves one
                ' exposed individual to infected.
                ReDim cRates(3)
                cRates(0) = rD
                cRates(1) = rD + rDD
                cRates(2) = rD + rDD + rI
                cRates(3) = rD + rDD + rI + rK
                'Perform the calculation for each iteration
                For i = 0 To Iters - 1
                    'update percentages
                    PctDone = CInt(Int(i * 100 / System.Math.Max(Iters - 1, 1)))
                    'initialize variables for new simulation
                    nS = initnS
                    nI = initnI
                    nE = initnE
                    ' N is rebuilt from the initial counts because the previous run changed it.
                    N = initnS + initnI + initnE
                    aPLog(i) = New EventLogSimpleSEIRV
                    ' Time-zero entry, so every log starts from the initial state; both calls in
                    ' this model pass zero for the last two values.
                    aPLog(i).AddValues(0, nS, nE, nI, 0, 0)
                    currTime = 0
                    'S(t) + I(t) is an SI process with recovery, this portion simulates the time that it will take
                    'until the next event.
                    Do While Not currTime > TT
                        ' The clock is tested only before drawing, so the final logged event can
                        ' lie past TT.
                        t = rand_timestep.NextValue
                        'move counter to the nex event
                        currTime = currTime + t
                        'Find out which event will happen
                        Exit_Flag = False
                        ' An event that cannot apply, such as removing an infected when nI is
                        ' zero, leaves Exit_Flag false and a fresh draw is taken. The loop ends
                        ' only once one change has been applied.
                        Do While Not Exit_Flag
                            runningtotalR = randnum.NextValue
                            '1. Death
                            If runningtotalR < cRates(0) Then
                                ' Splits 0..2N into a birth half and three death bands. With nS 5,
                                ' nE 2 and nI 3 (N 10), draws under 10 add a susceptible, 10–15
                                ' remove one, 15–17 remove an exposed and 17–20 remove an
                                ' infected. Because N equals nS+nE+nI, the bands exactly fill
                                ' 0..2N, and an empty class has a zero-width band.
                                rand_01.SetMinMax(0, 2 * N)
                                selecSCR = rand_01.NextValue
                                If selecSCR < N Then
                                    'birth event in S
                                    nS = nS + 1
                                    N = N + 1
                                    Exit_Flag = True
                                ElseIf selecSCR < N + nS Then
                                    'death event in susceptibles
                                    nS = nS - 1
                                    N = N - 1
                                    Exit_Flag = True
                                ElseIf selecSCR < N + nS + nE Then
                                    'death event in Exposed
                                    nE = nE - 1
                                    N = N - 1
                                    Exit_Flag = True
                                Else
                                    'Death event in infected
                                    If nI > 0 Then
                                        nI = nI - 1
                                        N = N - 1
                                        Exit_Flag = True
                                    End If
                                End If
                                '2. disease death
                            ElseIf runningtotalR < cRates(1) Then
                                ' Disease death removes one infected and needs at least one
                                ' present.
                                If nI > 0 Then
                                    nI = nI - 1
                                    N = N - 1
                                    Exit_Flag = True
                                End If
                                '3. Exposed to infected
                            ElseIf runningtotalR < cRates(2) Then
                                ' Incubation moves one exposed to infected; N is unchanged.
                                If nE > 0 Then
                                    nE = nE - 1
                                    nI = nI + 1
                                    Exit_Flag = True
                                End If
                                '4. External Infection
                            ElseIf runningtotalR < cRates(3) Then
                                ' External infection moves one susceptible to infected; N is
                                ' unchanged.
                                If nS > 0 Then
                                    nS = nS - 1
                                    nI = nI + 1
                                    Exit_Flag = True
                                End If
                            Else
                                'select element
                                If nS > 0 Then
                                    ' Draws at or above the last threshold are handled the same
                                    ' way as external infection.
                                    nS = nS - 1
                                    nI = nI + 1
                                    Exit_Flag = True
                                End If
                            End If
                        Loop
                        'add values to log
                        aPLog(i).AddValues(currTime, nS, nE, nI, 0, 0)
                    Loop
                Next
                For i = 0 To Iters - 1
                Next
                ' Summarises all runs, passing a hundredth of the duration together with the
                ' duration itself.
                StatsPLog = New StatsEventLogSimpleSEIRV(aPLog, TT / 100, TT)
            Catch ex As Exception
                MsgBox("Error: " & ex.Message, MsgBoxStyle.OkOnly Or MsgBoxStyle.Critical, "Error")
            End Try
        End Sub


        Friend ReadOnly Property SIRNTArray() As System.Array
            Get
                ' Returns the per-run logs as an untyped array; it is Nothing unless the
                ' parameterised constructor ran.
                Return aPLog
            End Get
        End Property

        'Statistics
        Friend ReadOnly Property StatsPopLog() As StatsEventLogSimpleSEIRV
            Get
                Return StatsPLog
            End Get
        End Property
    End Class
#End Region

#Region "EpiStartofOutbreakSEIModel"
    ''' <summary>
    ''' Runs one stochastic SEIR simulation with EStages exposed and IStages infectious sub-stages.
    ''' It records death times until a target count is met and tracks an outbreak-probability
    ''' series, the peak infectious count and event counters. Setup calls (InitializePopulation,
    ''' InitializeRates, optionally SetNStages, SetBailoutTime and InitializeDebug) come before
    ''' Calculate, whose results are read back through the Simulation properties.
    ''' </summary>
    Friend Class EpiSEIRStartOfOutbreak
        Inherits BTProgressMonitor

        ''' <summary>
        ''' CurrentE and CurrentI are totals across all sub-stages, and Calculate keeps the
        ''' per-stage split in ExpArr and InfArr. Stage counts default to 1, which gives a plain
        ''' SEIR chain.
        ''' </summary>
        Dim CurrentS As Integer, CurrentE As Integer, CurrentI As Integer, CurrentN As Integer, _
            EStages As Integer = 1, IStages As Integer = 1
        Dim RBirth As Double, RDeath As Double, RExposure As Double, RInfection As Double, _
            RBeta As Double, RExternalInfection As Double
        ''' <summary>
        ''' Calculate reallocates DeathTimes to the target count. BailoutTime caps simulated time
        ''' and defaults to one million.
        ''' </summary>
        Dim DeathTimes() As Double, BailoutTime As Double = 1000000
        ''' <summary>
        ''' Outbreak-probability series, grown in blocks of 100. AWPMOCnt is the number of filled
        ''' entries and starts at 1 for the initial value.
        ''' </summary>
        Dim AWPMO() As Double, AWPMOCnt As Integer
        ''' <summary>
        ''' InitN is the population set by InitializePopulation and scales Beta in every
        ''' outbreak-probability call. ExtInfCnt and TransCnt are not reset by Calculate, so they
        ''' accumulate across calls on one instance.
        ''' </summary>
        Dim InitN As Integer, ExtInfCnt As Integer, TransCnt As Integer
        Dim TimeToMaxI As Double, MaxI As Integer
        Dim DebugFS As IO.FileStream, _
            DebugSW As IO.StreamWriter, _
            bWriteDebug As Boolean = False
        Dim TimeToFirstFadeout As Double = -1
        Dim TimeToExtinction As Double = -1
        Dim sOutFile As String = ""

        Friend Sub InitializePopulation(ByVal NS As Integer, ByVal NE As Integer, ByVal NI As Integer)
            CurrentS = NS
            CurrentE = NE
            CurrentI = NI
            CurrentN = CurrentS + CurrentE + CurrentI
            InitN = CurrentN
        End Sub

        ''' <summary>
        ''' All rates scale with current counts except ExternalInfection, which Calculate uses
        ''' directly as one population-wide rate and which defaults to zero.
        ''' </summary>
        Friend Sub InitializeRates(ByVal Birth As Double, ByVal Death As Double, ByVal Exposure As Double, _
                                   ByVal Infectious As Double, ByVal Beta As Double, Optional ByVal ExternalInfection As Double = 0)
            RBirth = Birth
            RDeath = Death
            RExposure = Exposure
            RInfection = Infectious
            RBeta = Beta
            RExternalInfection = ExternalInfection
        End Sub

        ''' <summary>
        ''' Both values must be at least 1, because Calculate sizes stage arrays as count minus one
        ''' and writes index 0.
        ''' </summary>
        Friend Sub SetNStages(ByVal StagesE As Integer, ByVal StagesI As Integer)
            EStages = StagesE
            IStages = StagesI
        End Sub

        ''' <summary>
        ''' Reads and writes the bailout time despite its name.
        ''' </summary>
        Friend Property SetBailoutTime() As Double
            Get
                SetBailoutTime = BailoutTime
            End Get
            Set(ByVal value As Double)
                BailoutTime = value
            End Set
        End Property

        Friend Sub InitializeDebug(ByVal DebugFile As String)

            ' Once set, Calculate writes a parameter block to this writer and flushes it;
            ' FileMode.Create replaces any existing file.
            bWriteDebug = True
            DebugFS = New IO.FileStream(DebugFile, IO.FileMode.Create)
            DebugSW = New IO.StreamWriter(DebugFS)

        End Sub

        Friend Sub SetOutputFile(ByVal FilePath As String)

            sOutFile = FilePath

        End Sub

        Friend ReadOnly Property SimulationDeathTimes() As Double()
            Get
                ' Returns the live array; when the run stopped early, slots past the returned
                ' count keep zero.
                SimulationDeathTimes = DeathTimes
            End Get
        End Property

        Friend ReadOnly Property SimulationAWPMO() As Double()
            Get
                ' Trims the stored buffer itself to the filled entries before returning it; the
                ' next Calculate reallocates it.
                ReDim Preserve AWPMO(AWPMOCnt - 1)
                SimulationAWPMO = AWPMO
            End Get
        End Property

        Friend ReadOnly Property SimulationTimeToFirstFadeout() As Double
            Get
                SimulationTimeToFirstFadeout = TimeToFirstFadeout
            End Get
        End Property

        Friend ReadOnly Property SimulationTimeToExtinction() As Double
            Get
                SimulationTimeToExtinction = TimeToExtinction
            End Get
        End Property

        Friend ReadOnly Property SimulationExternalInfectionCount() As Integer
            Get
                SimulationExternalInfectionCount = ExtInfCnt
            End Get
        End Property

        Friend ReadOnly Property SimulationTransmissionCount() As Integer
            Get
                SimulationTransmissionCount = TransCnt
            End Get
        End Property

        Friend ReadOnly Property SimulationTimeToMaxInfectious() As Double
            Get
                SimulationTimeToMaxInfectious = TimeToMaxI
            End Get
        End Property

        Friend ReadOnly Property SimulationMaximumInfectious() As Integer
            Get
                SimulationMaximumInfectious = MaxI
            End Get
        End Property

        Friend Function Calculate(ByVal TargetDeathCnt As Integer, Optional ByVal bDiseaseDeathOnly As Boolean = True) As Long


            'This is a one-dimensional model (i.e., no sub-domains).  It will run until the target
            'death count is met, then output the death time of each individual and the probability
            'of a major outbreak taking place.
            Dim ThisTime As Double
            If TargetDeathCnt <= 0 Then
                Return 0
            End If
            ' One slot per wanted death. Each event records at most one death and the loop stops
            ' once DeathIndex reaches the target, so the index never runs past the array.
            ReDim DeathTimes(TargetDeathCnt - 1)
            Dim Rates As Double()
            Dim DeathIndex As Integer = 0
            ReDim AWPMO(100)
            AWPMOCnt = 1
            Dim EventCount As Long, totalRate As Double, nTraces As Integer, _
                Traces As Double(), ThisEvent As Double
            Dim idx As Integer, j As Integer, k As Integer
            Dim ExpArr() As Integer, InfArr() As Integer
            Dim ParStr As String
            Dim bEventDone As Boolean
            Dim tExp As New GardaTia.RENVILIA.Math.Exponential(1), R1 As Double
            ParStr = ""
            EventCount = 0
            ReDim ExpArr(EStages - 1)
            ReDim InfArr(IStages - 1)
            ExpArr(0) = CurrentE
            InfArr(0) = CurrentI
            ' Entry 0 is the outbreak probability before any event, from the starting stage
            ' arrays.
            AWPMO(0) = EpiFunctions.AWProbabilityMajorOutbreak(RBeta * InitN, RInfection, IStages, ExpArr, InfArr)
            TimeToFirstFadeout = -1
            TimeToExtinction = -1
            MaxI = CurrentI
            TimeToMaxI = 0

            ' Slot layout is 0 birth, 1 S death, 2 exposure and 3 external infection. Next come
            ' EStages progression slots, EStages E-death slots, IStages progression slots and
            ' IStages I-death slots. With EStages 2 and IStages 1 that makes 11 slots, of which
            ' indices 0–9 are written. The last slot keeps the zero from ReDim and adds nothing to
            ' the total.
            nTraces = 5 + (EStages * 2) + (IStages * 2)
            ReDim Traces(nTraces - 1)
            ' BirthINFO, DeathS, BetaSI, ExternalInfection, Exposure(x EStages) + DeathE(x EStages), Infectious(x IStages) + DeathI(xIStages)

            'Write parameters to the debug file
            If bWriteDebug = True Then
                DebugSW.WriteLine("PARAMETERS AND INITIAL CONDITIONS")
                DebugSW.WriteLine("")
                DebugSW.WriteLine("Birth rate: " & CStr(RBirth))
                DebugSW.WriteLine("Death rate: " & CStr(RDeath))
                DebugSW.WriteLine("Beta rate: " & CStr(RBeta))
                DebugSW.WriteLine("Exp rate: " & CStr(RExposure))
                DebugSW.WriteLine("Inf rate: " & CStr(RInfection))
                DebugSW.WriteLine("Start S: " & CStr(CurrentS))
                DebugSW.WriteLine("Start E: " & CStr(CurrentE))
                DebugSW.WriteLine("Start I: " & CStr(CurrentI))
                DebugSW.WriteLine("E Stages: " & CStr(EStages))
                DebugSW.WriteLine("I Stages: " & CStr(IStages))
                DebugSW.WriteLine("External infection: " & CStr(RExternalInfection))
                DebugSW.WriteLine("")
                DebugSW.Flush()
            End If

            Try
                ' Gillespie-style loop. It rebuilds every event rate from the current counts,
                ' normalises, draws a waiting time and an event, applies it, then tests the stop
                ' conditions.
                Do While True

                    'BIRTH
                    Traces(0) = RBirth * CurrentN
                    'DEATH OF S
                    Traces(1) = CurrentS * RDeath
                    'BETA (Exposure)
                    Traces(2) = RBeta * CurrentS * CurrentI
                    'External infection
                    Traces(3) = RExternalInfection

                    idx = 4

                    'Exp
                    For j = 0 To EStages - 1
                        ' Each of the EStages sub-stages is left at EStages times RExposure, so
                        ' passing through all of them still averages 1/RExposure. The infectious
                        ' stages below do the same with RInfection.
                        Traces(idx) = RExposure * EStages * ExpArr(j)
                        idx += 1
                    Next
                    'Exp deaths
                    For j = 0 To EStages - 1
                        Traces(idx) = RDeath * ExpArr(j)
                        idx += 1
                    Next

                    'Infectious
                    For j = 0 To IStages - 1
                        Traces(idx) = RInfection * IStages * InfArr(j)
                        idx += 1
                    Next
                    'Infectious deaths
                    For j = 0 To IStages - 1
                        Traces(idx) = RDeath * InfArr(j)
                        idx += 1
                    Next

                    ' now, get total of everything
                    totalRate = 0 ' START AT ZERO
                    For k = 0 To nTraces - 1
                        totalRate = totalRate + Traces(k)
                    Next

                    ' A zero total means no event can occur, for example no individuals and no
                    ' external infection, so the run stops without advancing time.
                    If totalRate = 0 Then
                        ' Uh-oh!  Problem!
                        Exit Do
                    Else
                        ' everything is okay here; continue
                    End If

                    ' After normalising, Rates holds cumulative fractions ending at 1. Raw rates
                    ' 2, 1, 1 with the rest zero give totalRate 4 and thresholds 0.5, 0.75, 1.0,
                    ' so a draw of 0.6 picks S death.
                    For k = 0 To nTraces - 1
                        Traces(k) = Traces(k) / totalRate
                    Next

                    ReDim Rates(nTraces - 1)

                    Rates(0) = Traces(0)

                    For k = 1 To nTraces - 1
                        Rates(k) = Rates(k - 1) + Traces(k)
                    Next

                    ' ThisTime is a local that starts at zero on every call. The waiting time is
                    ' drawn with the reciprocal of the total rate as its parameter.
                    ThisEvent = tExp.NextValue(1 / totalRate)

                    ' now, calculate the time to the next occurence!

                    ThisTime = ThisTime + ThisEvent

                    'Generate the next event
                    R1 = Initialization.G_MASTER_RANDOM.NextDouble

                    ' Now check how to apply this information!
                    'update number of suceptible and infected population
                    'BIRTH
                    If R1 <= Rates(0) Then
                        ' The comparisons use <=, so a draw exactly on a threshold belongs to the
                        ' lower event.
                        CurrentS = CurrentS + 1
                        CurrentN = CurrentN + 1
                        'S DEATH
                    ElseIf R1 <= Rates(1) Then
                        CurrentS = CurrentS - 1
                        CurrentN = CurrentN - 1
                        If bDiseaseDeathOnly = False Then

                            DeathTimes(DeathIndex) = ThisTime
                            DeathIndex += 1

                        End If
                        'BETA (Exposure)
                    ElseIf R1 <= Rates(2) Then
                        ' Exposure moves one S into the first exposed stage and counts a
                        ' transmission; CurrentN is unchanged.
                        CurrentS = CurrentS - 1
                        CurrentE = CurrentE + 1
                        ExpArr(0) += 1
                        TransCnt += 1
                        'EXTERNAL INFECTION
                    ElseIf R1 <= Rates(3) Then

                        ' External infection adds a new individual straight into the first
                        ' infectious stage without taking one from S, so CurrentN grows. The peak
                        ' infectious count is updated here and on E-to-I progression only.
                        InfArr(0) += 1
                        CurrentI = CurrentI + 1
                        CurrentN = CurrentN + 1

                        ExtInfCnt += 1

                        If CurrentI > MaxI Then
                            MaxI = CurrentI
                            TimeToMaxI = ThisTime
                        End If

                    Else

                        ' Walks the remaining thresholds in slot-layout order, moving idx one slot
                        ' per test; bEventDone stops the later groups once one has matched.
                        idx = 4
                        bEventDone = False

                        ' Exposure
                        For j = 0 To EStages - 2
                            ' Progression between exposed sub-stages; this loop is empty when
                            ' EStages is 1.
                            If R1 <= Rates(idx) Then
                                'move to next exposure state
                                ExpArr(j) -= 1
                                ExpArr(j + 1) += 1
                                bEventDone = True
                                Exit For
                            End If
                            idx += 1
                        Next j

                        If Not bEventDone Then
                            ' Leaving the last exposed stage makes the individual infectious.
                            If R1 <= Rates(idx) Then
                                ' go to infected state
                                ExpArr(EStages - 1) -= 1
                                InfArr(0) += 1
                                CurrentE = CurrentE - 1
                                CurrentI = CurrentI + 1
                                If CurrentI > MaxI Then
                                    MaxI = CurrentI
                                    TimeToMaxI = ThisTime
                                End If
                            Else
                                ' idx now points at the first E-death slot.
                                idx += 1

                                ' E Deaths
                                For j = 0 To EStages - 1
                                    ' Natural death in exposed stage j, recorded only when
                                    ' bDiseaseDeathOnly is false.
                                    If R1 <= Rates(idx) Then
                                        'E01 death....
                                        ExpArr(j) -= 1
                                        CurrentE = CurrentE - 1
                                        CurrentN = CurrentN - 1
                                        If bDiseaseDeathOnly = False Then

                                            DeathTimes(DeathIndex) = ThisTime
                                            DeathIndex += 1

                                        End If
                                        bEventDone = True
                                        Exit For
                                    End If
                                    idx += 1
                                Next

                                ' Infection
                                If Not bEventDone Then
                                    ' Progression between infectious sub-stages; empty when
                                    ' IStages is 1.
                                    For j = 0 To IStages - 2
                                        If R1 <= Rates(idx) Then
                                            'move to next state
                                            InfArr(j) -= 1
                                            InfArr(j + 1) += 1
                                            bEventDone = True
                                            Exit For
                                        End If
                                        idx += 1
                                    Next
                                End If

                                If Not bEventDone Then
                                    ' Leaving the last infectious stage counts as a disease death.
                                    ' It is always recorded and appends a fresh
                                    ' outbreak-probability value computed from the updated stage
                                    ' arrays.
                                    If R1 <= Rates(idx) Then
                                        'remove to death state
                                        InfArr(IStages - 1) -= 1
                                        CurrentI = CurrentI - 1
                                        CurrentN = CurrentN - 1
                                        DeathTimes(DeathIndex) = ThisTime
                                        DeathIndex += 1

                                        ' update probability of major outbreak!
                                        If AWPMOCnt > AWPMO.GetUpperBound(0) Then
                                            ' Grows the buffer by 100 slots so the write below
                                            ' stays in range.
                                            ReDim Preserve AWPMO(AWPMO.GetUpperBound(0) + 100)
                                        End If
                                        AWPMO(AWPMOCnt) = EpiFunctions.AWProbabilityMajorOutbreak(RBeta * InitN, RInfection, IStages, ExpArr, InfArr)
                                        AWPMOCnt += 1
                                    Else
                                        idx += 1

                                        ' I Deaths
                                        For j = 0 To IStages - 1
                                            ' Natural death in infectious stage j, recorded only
                                            ' when bDiseaseDeathOnly is false. MaxI is never
                                            ' lowered.
                                            If R1 <= Rates(idx) Then
                                                'I01 death....
                                                InfArr(j) -= 1
                                                CurrentI = CurrentI - 1
                                                CurrentN = CurrentN - 1
                                                If bDiseaseDeathOnly = False Then
                                                    DeathTimes(DeathIndex) = ThisTime
                                                    DeathIndex += 1
                                                End If
                                                Exit For
                                            End If
                                            idx += 1
                                        Next
                                    End If
                                End If
                            End If
                        End If

                    End If

                    EventCount += 1

                    If DeathIndex = TargetDeathCnt Then
                        Exit Do
                    End If

                    If ThisTime > BailoutTime Then
                        Exit Do
                    End If

                    If (CurrentE + CurrentI) = 0 Then
                        Exit Do
                    End If


                Loop

                ' Can be below the target when another stop condition ended the run.
                Calculate = DeathIndex
            Catch ex As Exception
                Initialization.ShowErrorMessage(ex)
            End Try

        End Function
    End Class
#End Region
End Namespace
