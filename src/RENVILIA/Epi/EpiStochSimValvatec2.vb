' Runs one stochastic realisation of a birth–death epidemic with susceptible, exposed and
' infectious classes using the Gillespie direct method. Exposed individuals fall into a normal and
' a slow incubating group, and the exposed and infectious periods are each split into equal-rate
' stages. Callers set up an instance through the constructor, InitializePopulation,
' InitializeRates and optionally SetNStages, InitializeDebug and SetOutputFile, then call
' Calculate2 and read the results through the read-only properties. Calculate2 turns the current
' state into a table of event rates, draws a waiting time and an event, and samples the state onto
' the fixed time grid the constructor allocates. It also tracks transmission and
' external-infection counts, the infectious peak, and when infection first fades out and when the
' population dies out.
Option Strict On
Imports GardaTia.RENVILIA.Math

Namespace RENVILIA.Epi
Friend Class EpiStochSimValvatec2
    Inherits BTProgressMonitor

    ''' <summary>
    ''' Simulated time at which the run stops; it need not be a whole multiple of SimStepTime.
    ''' </summary>
    Private SimEndTime As Double
    Private SimStepTime As Double
    ''' <summary>
    ''' Index of the last grid point; the series arrays hold TimeSeriesSteps + 1 entries, and index
    ''' k stands for time k * SimStepTime.
    ''' </summary>
    Private TimeSeriesSteps As Integer
    'current condition
    Private CurrentS As Integer
    Private CurrentE As Integer
    Private CurrentI As Integer
    Private CurrentN As Integer
    'time series
    Private TimeSeriesS() As Integer
    Private TimeSeriesE() As Integer
    Private TimeSeriesI() As Integer
    Private TimeSeriesN() As Integer
    Private TimeSeriesT() As Double
    'persistence
    Private TimeSeriesP() As Byte
    'rates
    Private EStages As Integer = 1
    ''' <summary>
    ''' Number of infectious stages; together with EStages it fixes the size of the stage arrays and
    ''' of the rate table in Calculate2, so both must be set before that call.
    ''' </summary>
    Private IStages As Integer = 1
    Private RBirth As Double
    Private RDeath As Double
    Private RExposure As Double
    Private RInfection As Double
    Private RBeta As Double
    ''' <summary>
    ''' Fraction of new exposures that enter the slow group; 0 sends all of them to the normal group
    ''' and 1 sends all of them to the slow group.
    ''' </summary>
    Private PropSlow As Double
    Private RExposureSlow As Double
    ''' <summary>
    ''' Counts of exposures entering the normal group (here) and the slow group (below); Calculate2
    ''' only increments them.
    ''' </summary>
    Private CountNormal As Integer
    Private CountSlow As Integer

    'Environment-based infection rate parameters (September 21, 2011)
    Private RExternalInfection As Double
    ''' <summary>
    ''' Counts of external-infection events and of S-to-E transmissions, with normal and slow
    ''' transmissions counted together.
    ''' </summary>
    Private ExtInfCnt As Integer
    Private TransCnt As Integer
    ''' <summary>
    ''' Simulated time at which CurrentI first reached MaxI, the largest infectious count seen,
    ''' which includes the starting value at time 0.
    ''' </summary>
    Private TimeToMaxI As Double
    Private MaxI As Integer
    'end of addition

    Private DebugFS As IO.FileStream
    ''' <summary>
    ''' Debug output is written only after InitializeDebug has set bWriteDebug; Calculate2 closes
    ''' and clears both streams at the end of a run.
    ''' </summary>
    Private DebugSW As IO.StreamWriter
    Private bWriteDebug As Boolean = False
    'added for persistence (11/04/2016)
    Private TimeToFirstFadeout As Double = -1
    ''' <summary>
    ''' A value of -1 means the event has not happened; Calculate2 resets both times to -1 at the
    ''' start of a run.
    ''' </summary>
    Private TimeToExtinction As Double = -1
    ''' <summary>
    ''' An empty string means no CSV copy of the time series is written.
    ''' </summary>
    Private sOutFile As String = ""
    'ending
    Friend Sub New(ByVal SimulationDuration As Double, ByVal SimulationStepTime As Double)
        ' Sizes all series for grid points 0 to Int(duration / step) and fills the time column.
        ' For example, duration 10.3 and step 0.5 give 20 steps, 21 entries and times 0, 0.5 ...
        ' 10, while the run itself goes on until 10.3. TimeSeriesT(0) keeps its default of 0.
        SimEndTime = SimulationDuration
        SimStepTime = SimulationStepTime
        TimeSeriesSteps = CInt(Int(SimulationDuration / SimulationStepTime))
        ReDim TimeSeriesS(TimeSeriesSteps)
        ReDim TimeSeriesE(TimeSeriesSteps)
        ReDim TimeSeriesI(TimeSeriesSteps)
        ReDim TimeSeriesN(TimeSeriesSteps)
        ReDim TimeSeriesT(TimeSeriesSteps)
        ReDim TimeSeriesP(TimeSeriesSteps)
        'build times
        For i As Integer = 1 To TimeSeriesSteps
            TimeSeriesT(i) = i * SimStepTime
        Next i
    End Sub

    ''' <summary>
    ''' Sets the starting class sizes, and N is derived from them. Calculate2 places all starting
    ''' exposed in the first normal stage and all starting infectious in the first infectious stage.
    ''' </summary>
    Friend Sub InitializePopulation(ByVal NS As Integer, ByVal NE As Integer, ByVal NI As Integer)
        CurrentS = NS
        CurrentE = NE
        CurrentI = NI
        CurrentN = CurrentS + CurrentE + CurrentI
    End Sub

    ''' <summary>
    ''' Exposure, ExposureSlow and Infectious are rates of leaving the whole period, and Calculate2
    ''' multiplies each by the stage count for every stage. ExternalInfection is a constant total
    ''' rate that does not depend on population size; its default of 0 switches that event off.
    ''' </summary>
    Friend Sub InitializeRates(ByVal Birth As Double, ByVal Death As Double, ByVal Exposure As Double, ByVal Infectious As Double, ByVal Beta As Double, ByVal ProportionSlowIncubators As Double, ByVal ExposureSlow As Double, Optional ByVal ExternalInfection As Double = 0)
        RBirth = Birth
        RDeath = Death
        RExposure = Exposure
        PropSlow = ProportionSlowIncubators
        RExposureSlow = ExposureSlow
        RInfection = Infectious
        RBeta = Beta
        RExternalInfection = ExternalInfection
    End Sub

    ''' <summary>
    ''' With k stages, each left at k times the period rate, the time through all stages (ignoring
    ''' death) keeps a mean of 1/rate but has a smaller spread than a single stage. For example, 3
    ''' stages with Exposure 0.2 give each stage a rate of 0.6.
    ''' </summary>
    Friend Sub SetNStages(ByVal StagesE As Integer, ByVal StagesI As Integer)
        EStages = StagesE
        IStages = StagesI
    End Sub

    ''' <summary>
    ''' Creates or overwrites the debug file; Calculate2 writes the parameters, each event's rate
    ''' table and resulting state, and the final series to it.
    ''' </summary>
    Friend Sub InitializeDebug(ByVal DebugFile As String)
        bWriteDebug = True
        DebugFS = New IO.FileStream(DebugFile, IO.FileMode.Create)
        DebugSW = New IO.StreamWriter(DebugFS)
    End Sub

    'added for persistence (12/04/2016)
    Friend Sub SetOutputFile(ByVal FilePath As String)
        ' Path of a CSV file that Calculate2 creates or overwrites with the sampled series after
        ' the run.
        sOutFile = FilePath
    End Sub
    'ending

    Friend ReadOnly Property SimulationTimeSeriesS() As Integer()
        Get
            ' Returns the field array itself, not a copy, so any change a caller makes to it shows
            ' in the instance.
            Return TimeSeriesS
        End Get
    End Property

    Friend ReadOnly Property SimulationTimeSeriesE() As Integer()
        Get
            Return TimeSeriesE
        End Get
    End Property

    Friend ReadOnly Property SimulationTimeSeriesI() As Integer()
        Get
            Return TimeSeriesI
        End Get
    End Property

    Friend ReadOnly Property SimulationTimeSeriesN() As Integer()
        Get
            Return TimeSeriesN
        End Get
    End Property

    Friend ReadOnly Property SimulationTimeSeriesT() As Double()
        Get
            Return TimeSeriesT
        End Get
    End Property

    Friend ReadOnly Property SimulationTimeSeriesPersistence() As Byte()
        Get
            Return TimeSeriesP
        End Get
    End Property

    'added for persistence (11/04/2016)
    Friend ReadOnly Property SimulationTimeToFirstFadeout() As Double
        Get
            Return TimeToFirstFadeout
        End Get
    End Property

    Friend ReadOnly Property SimulationTimeToExtinction() As Double
        Get
            ' Stays -1 unless the population reached zero, which also ends the run early.
            Return TimeToExtinction
        End Get
    End Property
    'ending

    'Incubator, transmission and peak properties (Sep 21, 2011)

    Friend ReadOnly Property NumberNormalIncubators As Integer
        Get
            Return CountNormal
        End Get
    End Property

    Friend ReadOnly Property NumberSlowIncubators As Integer
        Get
            Return CountSlow
        End Get
    End Property

    Friend ReadOnly Property SimulationExternalInfectionCount As Integer
        Get
            Return ExtInfCnt
        End Get
    End Property

    Friend ReadOnly Property SimulationTransmissionCount As Integer
        Get
            ' Counts normal and slow exposures together; external infections are not included.
            Return TransCnt
        End Get
    End Property

    Friend ReadOnly Property SimulationTimeToMaxInfectious As Double
        Get
            Return TimeToMaxI
        End Get
    End Property

    Friend ReadOnly Property SimulationMaximumInfectious As Integer
        Get
            Return MaxI
        End Get
    End Property

    'Added on Jan 19, 2014 to include events
    Friend Function Calculate2() As Long
        ' Source of the waiting times between events; each draw below receives 1/SumProb as its
        ' argument.
        Dim RExp As New GardaTia.RENVILIA.Math.Exponential(1)
        Dim SimElapsedTime As Double
        Dim SumProb, Prob(), CumProb() As Double
        Dim SimStepIndex As Integer = 0
        Dim CurrentStep, CumStages As Integer
        Dim CurrentEventName As String = ""
        Dim EventCount As Long = 0
        Dim interval As Double
        ' Per-stage counts of the normal (EI) and slow (EIS) exposed groups and of the infectious
        ' (II); their sums always equal CurrentE and CurrentI.
        Dim EI(EStages - 1), EIS(EStages - 1) As Integer
        Dim II(IStages - 1) As Integer
        Dim e, i, ProbIndex, z, p As Integer
        Dim ev As Integer
        Dim U As Double

        'added for persistence (11/04/2016)
        Dim fs As System.IO.FileStream
        Dim sw As System.IO.StreamWriter
        'ending

        'set initial values
        TimeSeriesS(0) = CurrentS
        TimeSeriesE(0) = CurrentE
        TimeSeriesI(0) = CurrentI
        TimeSeriesN(0) = CurrentS + CurrentE + CurrentI
        If CurrentE + CurrentI > 0 Then TimeSeriesP(0) = 1
        EI(0) = CurrentE
        II(0) = CurrentI
        'variables to track occurence of different event (09/27/2016)
        TimeToFirstFadeout = -1
        TimeToExtinction = -1
        'ending
        'tracking the epidemic peak (09/20/2011)
        MaxI = CurrentI
        TimeToMaxI = 0
        '------------- DEBUG
        'write out header info
        CumStages = 5 + (EStages * 2 * 2) + (IStages * 2)
        ReDim Prob(CumStages - 1)
        If bWriteDebug Then
            DebugSW.WriteLine("PARAMETERS AND INITIAL CONDITIONS")
            DebugSW.WriteLine("")
            DebugSW.WriteLine("Birth rate: " & RBirth)
            DebugSW.WriteLine("Death rate: " & RDeath)
            DebugSW.WriteLine("Beta rate: " & RBeta)
            DebugSW.WriteLine("Exp rate: " & RExposure)
            DebugSW.WriteLine("Inf rate: " & RInfection)
            DebugSW.WriteLine("Proportion slow: " & PropSlow)
            DebugSW.WriteLine("Slow Exp rate: " & RExposureSlow)
            DebugSW.WriteLine("Start S: " & CurrentS)
            DebugSW.WriteLine("Start E: " & CurrentE)
            DebugSW.WriteLine("Start I: " & CurrentI)
            DebugSW.WriteLine("Sim duration: " & SimEndTime)
            DebugSW.WriteLine("Sim time step duration: " & SimStepTime)
            DebugSW.WriteLine("Sim time steps: " & TimeSeriesSteps)
            DebugSW.WriteLine("E Stages: " & EStages)
            DebugSW.WriteLine("I Stages: " & IStages)
            DebugSW.WriteLine("External infection: " & RExternalInfection)
            DebugSW.WriteLine("")
            DebugSW.Flush()
        End If
        '------------- END-DEBUG

        Try
            ' SimElapsedTime starts at 0, and the loop actually ends through one of the Exit Do
            ' statements below: zero total rate, passing the grid end, passing SimEndTime, or
            ' extinction.
            Do While SimElapsedTime <= SimEndTime
                'calculate event probabilities
                'birth
                Prob(0) = RBirth * CurrentN
                'death
                Prob(1) = CurrentS * RDeath

                'slow and fast incubators
                'normal exposure
                Prob(2) = (1 - PropSlow) * RBeta * CurrentS * CurrentI
                'slow exposure
                Prob(3) = (PropSlow) * RBeta * CurrentS * CurrentI

                'exernal infection
                Prob(4) = RExternalInfection

                ' The stage blocks must stay in the same order as the matching branches of the
                ' event selection below, which walk the cumulative table with their own index.
                ProbIndex = 5
                'exposure
                For e = 0 To EStages - 1
                    ' Progression out of normal stage e; for the last stage this entry is the move
                    ' from E to I.
                    Prob(ProbIndex) = RExposure * EStages * EI(e)
                    ProbIndex += 1
                Next e
                'death
                For e = 0 To EStages - 1
                    Prob(ProbIndex) = RDeath * EI(e)
                    ProbIndex += 1
                Next e


                'slow incubators
                'exposure
                For e = 0 To EStages - 1
                    Prob(ProbIndex) = RExposureSlow * EStages * EIS(e)
                    ProbIndex += 1
                Next e
                'death
                For e = 0 To EStages - 1
                    Prob(ProbIndex) = RDeath * EIS(e)
                    ProbIndex += 1
                Next e


                'infectious
                For i = 0 To IStages - 1
                    ' Progression out of infectious stage i; for the last stage this is removal
                    ' from the population, not a move.
                    Prob(ProbIndex) = RInfection * IStages * II(i)
                    ProbIndex += 1
                Next i

                'death
                For i = 0 To IStages - 1
                    Prob(ProbIndex) = RDeath * II(i)
                    ProbIndex += 1
                Next i

                SumProb = 0
                For ev = 0 To CumStages - 1
                    SumProb += Prob(ev)
                Next ev
                ' With a total rate of zero no event can happen, so the run stops. Steps after the
                ' last recorded one keep the final state.
                If SumProb = 0 Then
                    For step1 As Integer = SimStepIndex + 1 To TimeSeriesSteps
                        TimeSeriesS(step1) = CurrentS
                        TimeSeriesE(step1) = CurrentE
                        TimeSeriesI(step1) = CurrentI
                        TimeSeriesN(step1) = CurrentS + CurrentE + CurrentI
                        If CurrentE + CurrentI > 0 Then
                            TimeSeriesP(step1) = 1
                        End If
                    Next step1
                    Exit Do
                End If
                ' Normalising makes the cumulative values rise from Prob(0) to about 1, so a
                ' single uniform draw picks each event with a chance proportional to its rate.
                For ev = 0 To CumStages - 1
                    Prob(ev) /= SumProb
                Next ev
                ReDim CumProb(CumStages - 1)
                CumProb(0) = Prob(0)
                For ev = 1 To CumStages - 1
                    CumProb(ev) = CumProb(ev - 1) + Prob(ev)
                Next ev

                'get interval
                interval = RExp.NextValue(1 / SumProb)
                SimElapsedTime += interval
                'check
                If Int(SimElapsedTime / SimStepTime) > TimeSeriesSteps Then
                    ' The next event falls past the last grid point, so the current state is held
                    ' for all remaining points and the run ends without applying that event.
                    For step1 As Integer = SimStepIndex + 1 To TimeSeriesSteps
                        TimeSeriesS(step1) = CurrentS
                        TimeSeriesE(step1) = CurrentE
                        TimeSeriesI(step1) = CurrentI
                        TimeSeriesN(step1) = CurrentS + CurrentE + CurrentI
                        If CurrentE + CurrentI > 0 Then
                            TimeSeriesP(step1) = 1
                        End If
                    Next step1
                    Exit Do
                End If

                ' The state before this event is written to the grid point holding the event time
                ' and to any points skipped since the last event, because it held over that whole
                ' span. Events in the same interval overwrite the same point, so point k ends with
                ' the state just before the last event in its interval. For example, with step 1
                ' and events at 0.4 and 2.7, the second event writes the post-0.4 state to points
                ' 1 and 2.
                CurrentStep = CInt(Int(SimElapsedTime / SimStepTime))
                TimeSeriesS(CurrentStep) = CurrentS
                TimeSeriesE(CurrentStep) = CurrentE
                TimeSeriesI(CurrentStep) = CurrentI
                TimeSeriesN(CurrentStep) = CurrentS + CurrentE + CurrentI
                If CurrentE + CurrentI > 0 Then
                    TimeSeriesP(CurrentStep) = 1
                End If
                'fill skipped steps
                If CurrentStep - SimStepIndex > 1 Then
                    For step1 As Integer = SimStepIndex + 1 To CurrentStep - 1
                        TimeSeriesS(step1) = CurrentS
                        TimeSeriesE(step1) = CurrentE
                        TimeSeriesI(step1) = CurrentI
                        TimeSeriesN(step1) = CurrentS + CurrentE + CurrentI
                        If CurrentE + CurrentI > 0 Then
                            TimeSeriesP(step1) = 1
                        End If
                    Next step1
                End If
                SimStepIndex = CurrentStep
                'exit?
                If SimElapsedTime > SimEndTime Then
                    ' Reached when the event time is past SimEndTime but still inside the last
                    ' grid interval, for example end 10.3, step 0.5 and an event at 10.4; that
                    ' event is not applied.
                    Exit Do
                End If
                'get event
                U = G_MASTER_RANDOM.NextDouble
                '------------- DEBUG
                If bWriteDebug Then
                    DebugSW.WriteLine("Prob, CumProb, SUM=" & SumProb)
                    For p = 0 To CumStages - 1
                        DebugSW.WriteLine(Prob(p) & ", " & CumProb(p))
                    Next p
                    DebugSW.WriteLine("")
                    DebugSW.WriteLine("Time: " & SimElapsedTime & ", interval: " & interval & ", current step: " & SimStepIndex)
                    DebugSW.WriteLine("Uniform value: " & U)
                End If
                '------------- END-DEBUG
                CurrentEventName = "NO EVENT"
                'process event
                Select Case True
                    'birth
                    Case U <= CumProb(0)
                        ' Births enter S only.
                        CurrentS += 1
                        CurrentN += 1
                        CurrentEventName = "S+1:B"
                    'death S
                    Case U <= CumProb(1)
                        CurrentS -= 1
                        CurrentN -= 1
                        CurrentEventName = "S-1:D"
                    'transition S>Incubating
                    Case U <= CumProb(2)
                        ' The newly exposed individual enters normal stage 0 and counts as a
                        ' transmission.
                        CurrentS -= 1
                        CurrentE += 1
                        EI(0) += 1
                        'count for normal incubators (09/20/2011)
                        CountNormal += 1
                        'ending
                        'count for transmission (09/20/2011)
                        TransCnt += 1
                        'ending
                        CurrentEventName = "S-1:T"
                    'transition S > slow incubating
                    Case U <= CumProb(3)
                        CurrentS -= 1
                        CurrentE += 1
                        EIS(0) += 1
                        CurrentEventName = "S-1:T"
                        'count for slow incubators (09/20/2011)
                        CountSlow += 1
                        'ending
                        'count for transmission (09/20/2011)
                        TransCnt += 1
                        'ending
                    'external infection
                    Case U <= CumProb(4)
                        II(0) += 1
                        CurrentI += 1
                        CurrentN += 1
                        'count for each external infection event (09/20/2011)
                        ExtInfCnt += 1
                        If CurrentI > MaxI Then
                            MaxI = CurrentI
                            TimeToMaxI = SimElapsedTime
                        End If
                        'ending
                        CurrentEventName = "I+1:ExtInf"
                    Case Else
                        ' Walks the stage blocks in table order. After a For loop runs to its end,
                        ' its counter holds the last stage index, e.g. e = EStages - 1, or 0 when
                        ' there is one stage and the body never runs. So each check after a loop
                        ' addresses the last stage, and ProbIndex points at that stage's entry.
                        ProbIndex = 5
                        For e = 0 To EStages - 2
                            If U <= CumProb(ProbIndex) Then
                                EI(e) -= 1
                                EI(e + 1) += 1
                                CurrentEventName = "E:" & e + 1 & "-" & e + 2
                                Exit Select
                            End If
                            ProbIndex += 1
                        Next e
                        ' Leaving the last normal stage moves the individual to the first
                        ' infectious stage.
                        If U <= CumProb(ProbIndex) Then
                            EI(e) -= 1
                            II(0) += 1
                            CurrentE -= 1
                            CurrentI += 1
                            If CurrentI > MaxI Then
                                MaxI = CurrentI
                                TimeToMaxI = SimElapsedTime
                            End If
                            CurrentEventName = "E-I"
                        Else
                            ' Steps past the E-to-I entry to the normal-group death block.
                            ProbIndex += 1
                            For e = 0 To EStages - 1
                                If U <= CumProb(ProbIndex) Then
                                    EI(e) -= 1
                                    CurrentE -= 1
                                    CurrentN -= 1
                                    CurrentEventName = "E-1:D"
                                    Exit Select
                                End If
                                ProbIndex += 1
                            Next e

                            'slow incubators
                            'exposure
                            For e = 0 To EStages - 2
                                If U <= CumProb(ProbIndex) Then
                                    EIS(e) -= 1
                                    EIS(e + 1) += 1
                                    CurrentEventName = "E2:" & e + 1 & "-" & e + 2
                                    Exit Select
                                End If
                                ProbIndex += 1
                            Next e
                            'infectious
                            If U <= CumProb(ProbIndex) Then
                                ' Slow exposed individuals leave their last stage into the same
                                ' first infectious stage as the normal group.
                                EIS(e) -= 1
                                II(0) += 1
                                CurrentE -= 1
                                CurrentI += 1
                                If CurrentI > MaxI Then
                                    MaxI = CurrentI
                                    TimeToMaxI = SimElapsedTime
                                End If
                                CurrentEventName = "E2-I"
                            Else
                                ProbIndex += 1
                                For e = 0 To EStages - 1
                                    'death exposed
                                    If U <= CumProb(ProbIndex) Then
                                        EIS(e) -= 1
                                        CurrentE -= 1
                                        CurrentN -= 1
                                        CurrentEventName = "E2-1:D"
                                        Exit Select
                                    End If
                                    ProbIndex += 1
                                Next e

                                'infectious
                                'transition infectious
                                For i = 0 To IStages - 2
                                    If U <= CumProb(ProbIndex) Then
                                        II(i) -= 1
                                        II(i + 1) += 1
                                        CurrentEventName = "I:" & i + 1 & "-" & i + 2
                                        Exit Select
                                    End If
                                    ProbIndex += 1
                                Next i
                                'death switch
                                If U <= CumProb(ProbIndex) Then
                                    II(i) -= 1
                                    CurrentI -= 1
                                    CurrentN -= 1
                                    CurrentEventName = "I-1:DD"
                                Else
                                    ProbIndex += 1
                                    'death infectious
                                    For i = 0 To IStages - 1
                                        ' If U lies above every cumulative value, for example
                                        ' because rounding leaves the final one just below 1, no
                                        ' branch matches. Nothing changes, and the event is still
                                        ' counted under the name NO EVENT.
                                        If U <= CumProb(ProbIndex) Then
                                            II(i) -= 1
                                            CurrentI -= 1
                                            CurrentN -= 1
                                            CurrentEventName = "I-1:D"
                                            Exit For
                                        End If
                                        ProbIndex += 1
                                    Next i
                                End If
                            End If
                        End If
                End Select
                ' Counted once per drawn event; this count is the value the function returns.
                EventCount += 1
                '------------- DEBUG
                If bWriteDebug Then
                    DebugSW.WriteLine("Event: " & CurrentEventName)
                    ' CurrentEventName is reused here to hold the state line; it is reset at the
                    ' next event.
                    CurrentEventName = CurrentS & ", " & CurrentE & ", " & CurrentI & ", " & CurrentN
                    DebugSW.WriteLine(CurrentEventName)
                    DebugSW.Flush()
                End If
                '------------- END-DEBUG

                'added for persistence (11/04/2016)
                If TimeToFirstFadeout = -1 AndAlso CurrentE = 0 And CurrentI = 0 Then
                    TimeToFirstFadeout = SimElapsedTime
                End If

                If TimeToExtinction = -1 AndAlso CurrentN = 0 Then
                    ' With N at zero, the birth rate and all per-capita rates are zero, so the run
                    ' stops. Later grid points are not written and keep their array values, which
                    ' on a new instance are zeros that match this state.
                    TimeToExtinction = SimElapsedTime
                    Exit Do
                End If
                'ending
            Loop
            '------------- DEBUG
            If bWriteDebug Then
                DebugSW.WriteLine("")
                DebugSW.WriteLine("Time,S,E,I,N")
                ' The time column is rebuilt as SimStepTime * z, which matches TimeSeriesT.
                For z = 0 To TimeSeriesSteps
                    DebugSW.WriteLine((SimStepTime * z) & "," & TimeSeriesS(z) & ", " & TimeSeriesE(z) & ", " & TimeSeriesI(z) & ", " & TimeSeriesN(z))
                Next z
                DebugSW.Flush()
                DebugSW.Close()
                DebugSW = Nothing
                DebugFS.Close()
                DebugFS = Nothing
            End If
            '------------- END-DEBUG

            'store output in csv versiom
            'added for persistence (11/04/2016)
            If sOutFile <> "" Then
                fs = New IO.FileStream(sOutFile, IO.FileMode.Create)
                sw = New IO.StreamWriter(fs)
                ' The header uses bare commas, while each row puts a space after every comma
                ' except the first.
                sw.WriteLine("Time,S,E,I,N")
                For z = 0 To TimeSeriesSteps
                    sw.WriteLine((SimStepTime * z) & "," & TimeSeriesS(z) & ", " & TimeSeriesE(z) & ", " & TimeSeriesI(z) & ", " & TimeSeriesN(z))
                Next z
                sw.Flush()
                sw.Close()
                sw = Nothing
                fs.Close()
                fs = Nothing
            End If
            'ending
            Calculate2 = EventCount
        Catch Ex As System.Exception
            ' On an exception the function result is never assigned, so Calculate2 returns 0.
            ShowErrorMessage(Ex)
        End Try
    End Function
End Class
End Namespace
