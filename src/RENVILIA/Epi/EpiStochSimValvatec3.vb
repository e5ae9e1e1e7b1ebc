' Runs one stochastic simulation of a susceptible, exposed and infectious population with births,
' deaths, external infection and a carrier class. It moves forward one event at a time: each
' possible event is weighted by its current rate, and the waiting time is drawn from the total
' rate. The constructor fixes the run length and the reporting grid. InitializePopulation and
' InitializeRates, and optionally SetNStages, InitializeAsCarrier, InitializeDebug and
' SetOutputFile, must be called before Calculate2, because it reads all of them. Calculate2
' samples the state onto the fixed grid and records fadeout, extinction, the peak and event
' counts, which the read-only properties then expose.
Option Strict On
Option Explicit On 

Namespace RENVILIA.Epi
Friend Class EpiStochSimValvatec3
    Inherits BTProgressMonitor
    Private SimEndTime As Double
    Private SimStepTime As Double
    Private TimeSeriesSteps As Integer
    ''' <summary>
    ''' CurrentI counts normal infectious animals and carriers together. CurrentN is updated event
    ''' by event, not recomputed from S, E and I.
    ''' </summary>
    Private CurrentS As Integer
    Private CurrentE As Integer
    Private CurrentI As Integer
    Private CurrentN As Integer
    ''' <summary>
    ''' Entry k holds the state sampled for time k times SimStepTime, for k from 0 to
    ''' TimeSeriesSteps.
    ''' </summary>
    Private TimeSeriesS() As Integer
    Private TimeSeriesE() As Integer
    Private TimeSeriesI() As Integer
    Private TimeSeriesN() As Integer
    Private TimeSeriesT() As Double
    ''' <summary>
    ''' An entry is 1 for each grid step in which a recorded state had exposed plus infectious above
    ''' zero, otherwise 0.
    ''' </summary>
    Private TimeSeriesP() As Byte
    ''' <summary>
    ''' These are the numbers of sequential substages in the exposed and infectious periods; 1 gives
    ''' a single exponential period for each class.
    ''' </summary>
    Private EStages As Integer = 1
    Private IStages As Integer = 1
    Private RBirth As Double
    Private RDeath As Double
    ''' <summary>
    ''' RExposure and RInfection are whole-period exit rates, and Calculate2 spreads them across the
    ''' stages.
    ''' </summary>
    Private RExposure As Double
    Private RInfection As Double
    Private RBeta As Double
    ''' <summary>
    ''' PropCarrier is the fraction of animals leaving the last exposed stage that become carriers.
    ''' It is also the chance that each starting infectious animal is a carrier when bInitAsCarrier
    ''' is set.
    ''' </summary>
    Private PropCarrier As Double
    ''' <summary>
    ''' These tally animals that entered normal infection or the carrier state during the run,
    ''' starting ones included. Deaths never decrease them.
    ''' </summary>
    Private CountNormal As Integer
    Private CountCarrier As Integer
    ''' <summary>
    ''' The external infection rate is constant and does not depend on population size.
    ''' </summary>
    Private RExternalInfection As Double
    Private bInitAsCarrier As Boolean = False
    Private ExtInfCnt As Integer
    Private TransCnt As Integer
    Private TimeToMaxI As Double
    Private MaxI As Integer
    Private DebugFS As IO.FileStream
    Private DebugSW As IO.StreamWriter
    Private bWriteDebug As Boolean = False
    ''' <summary>
    ''' -1 means the event has not happened yet; Calculate2 resets both values to -1 at its start.
    ''' </summary>
    Private TimeToFirstFadeout As Double = -1.0#
    Private TimeToExtinction As Double = -1.0#
    ''' <summary>
    ''' When this is empty, Calculate2 writes no results file.
    ''' </summary>
    Private sOutFile As String = ""
    ''' <summary>
    ''' The step count is truncated, so a trailing partial step gets no slot. For example, duration
    ''' 10 with step 3 gives 3 steps, arrays of four entries, and times 0, 3, 6 and 9.
    ''' </summary>
    Friend Sub New(ByVal SimulationDuration As Double, ByVal SimulationStepTime As Double)
        'Store step time
        Me.SimEndTime = SimulationDuration
        Me.SimStepTime = SimulationStepTime
        'Determine number of time series steps needed
        Me.TimeSeriesSteps = CInt(Int(SimulationDuration / SimulationStepTime))

        'Dimension the time series arrays
        ReDim TimeSeriesS(Me.TimeSeriesSteps)
        ReDim TimeSeriesE(Me.TimeSeriesSteps)
        ReDim TimeSeriesI(Me.TimeSeriesSteps)
        ReDim TimeSeriesN(Me.TimeSeriesSteps)
        ReDim TimeSeriesT(Me.TimeSeriesSteps)
        ReDim TimeSeriesP(Me.TimeSeriesSteps)

        'Set up time series time array
        Dim iLoop As Integer
        ' Entry 0 keeps its allocated value of 0, which is the start time.
        For iLoop = 1 To Me.TimeSeriesSteps
            Me.TimeSeriesT(iLoop) = iLoop * SimStepTime
        Next iLoop
    End Sub
    ''' <summary>
    ''' Every starting exposed animal goes into the first exposed stage. Calculate2 splits the
    ''' starting infectious animals into normal and carrier.
    ''' </summary>
    Friend Sub InitializePopulation(ByVal NS As Integer, ByVal NE As Integer, ByVal NI As Integer)
        CurrentS = NS
        CurrentE = NE
        CurrentI = NI
        CurrentN = CurrentS + CurrentE + CurrentI
    End Sub
    ''' <summary>
    ''' Leaving ExternalInfection at its default of 0 makes that event's rate slot zero, so the
    ''' event is never chosen.
    ''' </summary>
    Friend Sub InitializeRates(ByVal Birth As Double, ByVal Death As Double, ByVal Exposure As Double, ByVal Infectious As Double, ByVal Beta As Double, ByVal ProportionCarriers As Double, Optional ByVal ExternalInfection As Double = 0.0#)
        'just set the values; they are checked in the
        'main application
        RBirth = Birth
        RDeath = Death
        RExposure = Exposure
        RInfection = Infectious
        RBeta = Beta
        PropCarrier = ProportionCarriers
        RExternalInfection = ExternalInfection
    End Sub
    ''' <summary>
    ''' These counts size the per-stage arrays and the event table in Calculate2, which indexes the
    ''' last stage as count minus 1. Each count therefore has to be at least 1.
    ''' </summary>
    Friend Sub SetNStages(ByVal StagesE As Integer, ByVal StagesI As Integer)
        EStages = StagesE
        IStages = StagesI
    End Sub
    ''' <summary>
    ''' The file is created or overwritten. Calculate2 writes the parameters, a per-event trace and
    ''' the final table, then closes and releases both streams at the end of the run.
    ''' </summary>
    Friend Sub InitializeDebug(ByVal DebugFile As String)
        'call this always, before calling Calculate2,
        'if debugging is desired
        bWriteDebug = True
        DebugFS = New IO.FileStream(DebugFile, IO.FileMode.Create)
        DebugSW = New IO.StreamWriter(DebugFS)
    End Sub
    ''' <summary>
    ''' Calculate2 writes this file as CSV after the run loop and overwrites any existing file. The
    ''' arrays are still kept for the properties.
    ''' </summary>
    Friend Sub SetOutputFile(ByVal FilePath As String)
        'sets the output file so that results can be saved to
        'memory (for whole model) or output file (for stand-alone
        'ensemble simulations).
        'The results should still be retained on the heap even in the
        'ensemble implementation with File output.
        sOutFile = FilePath
    End Sub
    ''' <summary>
    ''' When True, Calculate2 randomly turns starting infectious animals into carriers; when False,
    ''' all of them start as normal infectious.
    ''' </summary>
    Friend Property InitializeAsCarrier() As Boolean
        Get
            Return bInitAsCarrier
        End Get
        Set(ByVal Value As Boolean)
            bInitAsCarrier = Value
        End Set
    End Property
    ''' <summary>
    ''' These properties return the arrays themselves, so a later Calculate2 overwrites the values a
    ''' caller already holds.
    ''' </summary>
    Friend ReadOnly Property SimulationTimeSeriesS() As Integer()
        Get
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
    Friend ReadOnly Property SimulationTimeToFirstFadeout() As Double
        Get
            Return TimeToFirstFadeout
        End Get
    End Property
    Friend ReadOnly Property SimulationTimeToExtinction() As Double
        Get
            Return TimeToExtinction
        End Get
    End Property
    Friend ReadOnly Property NumberNormalInfectious() As Integer
        Get
            Return CountNormal
        End Get
    End Property
    Friend ReadOnly Property NumberCarrierInfectious() As Integer
        Get
            Return CountCarrier
        End Get
    End Property
    Friend ReadOnly Property SimulationExternalInfectionCount() As Integer
        Get
            Return ExtInfCnt
        End Get
    End Property
    Friend ReadOnly Property SimulationTransmissionCount() As Integer
        Get
            Return TransCnt
        End Get
    End Property
    ''' <summary>
    ''' This is the time of the event that first reached MaxI. It stays 0 if the starting infectious
    ''' count was never exceeded.
    ''' </summary>
    Friend ReadOnly Property SimulationTimeToMaxInfectious() As Double
        Get
            Return TimeToMaxI
        End Get
    End Property
    Friend ReadOnly Property SimulationMaximumInfectious() As Integer
        Get
            Return MaxI
        End Get
    End Property
    ''' <summary>
    ''' Calculate2 runs the event loop from time 0 and fills the time series and summary fields. It
    ''' returns the number of events processed.
    ''' </summary>
    Friend Function Calculate2() As Long

        'using nstage mod

        Dim TimeCurrent As Double
        Dim Probability() As Double
        Dim CumProbability() As Double
        Dim iSlot As Integer
        Dim Interval As Double

        'Normal variable declarations
        Dim uniformValue As Double
        Dim iLoop As Integer
        Dim eventType As String = ""
        Dim simEvent As Long = 0
        Dim expoNumber As New Math.Exponential(1.0)
        ' NC is the current number of carriers. Carriers never change stage; their only event is
        ' death.
        Dim NC As Integer = 0
        Dim NEvents As Integer
        Dim iT As Integer
        Dim v1 As Double
        ' e holds normal infectious animals per infectious stage, and ni holds exposed animals per
        ' exposed stage.
        Dim e() As Integer
        Dim ni() As Integer
        Dim iCurrentStep As Integer = 0
        Dim N As Integer
        Dim fs As IO.FileStream
        Dim sw As IO.StreamWriter

        ReDim ni(EStages - 1)
        ReDim e(IStages - 1)

        'Initialize time series values
        TimeSeriesS(0) = CurrentS
        TimeSeriesE(0) = CurrentE
        TimeSeriesI(0) = CurrentI
        TimeSeriesN(0) = CurrentS + CurrentE + CurrentI

        'split into normal and carrier individuals
        ni(0) = CurrentE
        e(0) = 0
        CountNormal = 0
        CountCarrier = 0
        ' With InitializeAsCarrier, each starting infectious animal becomes a carrier with probability
        ' PropCarrier. PropCarrier 1 makes every one a carrier, since NextDouble is below 1.
        For iLoop = 1 To CurrentI
            If Not bInitAsCarrier OrElse G_MASTER_RANDOM.NextDouble > PropCarrier Then
                e(0) += 1
                CountNormal += 1
            Else
                NC += 1
                CountCarrier += 1
            End If
        Next iLoop

        ' These resets let a repeated call start clean. TimeSeriesP is cleared because the loop
        ' only ever sets entries to 1.
        TimeToFirstFadeout = -1.0#
        TimeToExtinction = -1.0#
        TransCnt = 0
        ExtInfCnt = 0
        System.Array.Clear(TimeSeriesP, 0, TimeSeriesP.Length)

        ' MaxI starts at the initial count, so only a later rise above it moves TimeToMaxI.
        MaxI = CurrentI
        TimeToMaxI = 0.0#

        ' The rate table is filled in this order: birth, S death, transmission, external
        ' infection, EStages-1 exposed progressions, two exits from the last exposed stage,
        ' EStages exposed deaths, IStages infectious progressions, IStages infectious deaths, and
        ' carrier death. That fills 6+2E+2I slots, one fewer than NEvents. The last slot is never
        ' assigned and stays zero.
        NEvents = 5 + Me.EStages * 2 + Me.IStages * 2 + 2

        ReDim Probability(NEvents - 1)

        If Me.bWriteDebug Then
            Me.DebugSW.WriteLine("PARAMETERS AND INITIAL CONDITIONS")
            Me.DebugSW.WriteLine("")
            Me.DebugSW.WriteLine("Birth rate: " & Me.RBirth)
            Me.DebugSW.WriteLine("Death rate: " & Me.RDeath)
            Me.DebugSW.WriteLine("Beta rate: " & Me.RBeta)
            Me.DebugSW.WriteLine("Exp rate: " & Me.RExposure)
            Me.DebugSW.WriteLine("Inf rate: " & Me.RInfection)
            Me.DebugSW.WriteLine("Proportion carrier: " & Me.PropCarrier)
            Me.DebugSW.WriteLine("Start S: " & Me.CurrentS)
            Me.DebugSW.WriteLine("Start E: " & Me.CurrentE)
            Me.DebugSW.WriteLine("Start I: " & Me.CurrentI)
            Me.DebugSW.WriteLine("Sim duration: " & Me.SimEndTime)
            Me.DebugSW.WriteLine("Sim time step duration: " & Me.SimStepTime)
            Me.DebugSW.WriteLine("Sim time steps: " & Me.TimeSeriesSteps)
            Me.DebugSW.WriteLine("E Stages: " & Me.EStages)
            Me.DebugSW.WriteLine("I Stages: " & Me.IStages)
            Me.DebugSW.WriteLine("External infection: " & Me.RExternalInfection)
            Me.DebugSW.WriteLine("")
            Me.DebugSW.Flush()
        End If

        Try

            ' TimeCurrent starts at 0. The fixed first four slots take birth proportional to N, S
            ' death, transmission proportional to S times all infectious including carriers, and
            ' the constant external rate.
            While Not (TimeCurrent > Me.SimEndTime)

                'Calculate rates of all possible events

                'Rate of birth
                Probability(0) = Me.RBirth * CurrentN

                'Rate of death from susceptible
                Probability(1) = CurrentS * Me.RDeath

                'Rate of infection
                Probability(2) = Me.RBeta * CurrentS * CurrentI

                'Probability of external infection
                Probability(3) = RExternalInfection

                'Rate of exposure
                iSlot = 4
                ' Each exposed stage exits at RExposure times EStages, so the total exposed time
                ' averages 1/RExposure. For example, RExposure 0.5 with 2 stages gives each stage
                ' a rate of 1, for a mean total of 2.
                For N = 0 To Me.EStages - 2
                    Probability(iSlot) = Me.RExposure * Me.EStages * ni(N)
                    iSlot += 1
                Next N
                'Last stage, carriers and normal
                Probability(iSlot) = (1 - Me.PropCarrier) * Me.RExposure * Me.EStages * ni(Me.EStages - 1)
                ' The exit rate of the last exposed stage is split between normal infection and
                ' carriers. The two slots together equal the full exit rate.
                iSlot += 1
                Probability(iSlot) = Me.PropCarrier * Me.RExposure * Me.EStages * ni(Me.EStages - 1)
                iSlot += 1

                'Rate of death from exposed
                For N = 0 To Me.EStages - 1
                    Probability(iSlot) = Me.RDeath * ni(N)
                    iSlot += 1
                Next N
                'Rate of onset of infection
                For N = 0 To Me.IStages - 1
                    ' The infectious stage rate is scaled by IStages in the same way. The slot for
                    ' the last stage is exit from infection, which the selection below treats as
                    ' removal.
                    Probability(iSlot) = Me.RInfection * Me.IStages * e(N)
                    iSlot += 1
                Next N
                'Rate of death from infectious
                For N = 0 To Me.IStages - 1
                    Probability(iSlot) = Me.RDeath * e(N)
                    iSlot += 1
                Next N

                'Rate of death from carrier
                Probability(iSlot) = Me.RDeath * NC
                iSlot += 1

                'Sum probabilities
                v1 = 0
                ' A zero total means no event can happen, for example no animals and no external
                ' infection. The run then stops and the later slots take the final state.
                For N = 0 To NEvents - 1
                    ' v1 is the total rate of all events.
                    v1 = v1 + Probability(N)
                Next N
                'Exit if sum = 0.0
                If v1 = 0.0# Then
                    'jumpout
                    Exit While
                End If

                'Normalize probabilities and calculate cumulative sum
                For N = 0 To NEvents - 1
                    Probability(N) = Probability(N) / v1
                Next N
                ' Selection picks the first slot whose cumulative value is at least the uniform
                ' draw. For example, rates of 2, 1 and 1 with all others 0 give 0.5, 0.75 and 1.0,
                ' so a draw of 0.6 picks S death.
                ReDim CumProbability(NEvents - 1)
                'Cumulative sum
                CumProbability(0) = Probability(0)
                For N = 1 To NEvents - 1
                    CumProbability(N) = CumProbability(N - 1) + Probability(N)
                Next N

                ' The argument is 1/v1, the mean waiting time at total rate v1; v1 = 4 gives a
                ' mean of 0.25.
                Interval = expoNumber.NextValue(1.0 / v1)

                TimeCurrent += Interval

                'Exit if past simulation end time
                If Int(TimeCurrent / Me.SimStepTime) > Me.TimeSeriesSteps Then
                    ' The loop stops before writing if the grid index passes the last slot. With
                    ' duration 10 and step 3, time 12.5 gives index 4, which is above 3, so it
                    ' exits; time 10.5 gives index 3 and passes this check.
                    Exit While
                End If

                'Fill in placeholders with constant value since
                '  last event time
                iSlot = CInt(Int(TimeCurrent / Me.SimStepTime))
                ' This is the state held since the previous event, before the new event applies.
                ' If a later event falls in the same step, it overwrites this slot.
                TimeSeriesS(iSlot) = CurrentS
                TimeSeriesE(iSlot) = CurrentE
                TimeSeriesI(iSlot) = CurrentI
                TimeSeriesN(iSlot) = CurrentS + CurrentE + CurrentI

                'this section identifies persistent IE > 0 in timesteps
                If CurrentE + CurrentI > 0 Then
                    TimeSeriesP(iSlot) = 1
                End If

                'Fill in missing timesteps
                If iSlot - iCurrentStep > 1 Then
                    ' This fills skipped steps with the unchanged state. For example, with a step
                    ' of 1, events at 2.3 and 5.7 make slots 3, 4 and 5 hold the state that
                    ' existed between those two events.
                    For iT = iCurrentStep + 1 To iSlot - 1
                        TimeSeriesS(iT) = CurrentS
                        TimeSeriesE(iT) = CurrentE
                        TimeSeriesI(iT) = CurrentI
                        TimeSeriesN(iT) = CurrentS + CurrentE + CurrentI
                        'this section identifies persistent IE > 0 in timesteps
                        If CurrentE + CurrentI > 0 Then
                            TimeSeriesP(iT) = 1
                        End If
                    Next iT
                End If
                ' This remembers the last grid slot written, so the next gap fill and the final
                ' fill start after it.
                iCurrentStep = iSlot

                'Exit if past simulation end time
                If TimeCurrent > Me.SimEndTime Then Exit While

                'Which event happens?
                uniformValue = G_MASTER_RANDOM.NextDouble()

                If Me.bWriteDebug Then
                    Me.DebugSW.WriteLine("Prob, CumProb, SUM=" & v1)
                    For iLoop = 0 To NEvents - 1
                        Me.DebugSW.WriteLine(Probability(iLoop) & ", " & CumProbability(iLoop))
                    Next iLoop
                    Me.DebugSW.WriteLine("")
                    Me.DebugSW.WriteLine("Time: " & TimeCurrent & ", interval: " & Interval & ", current step: " & iCurrentStep)
                    Me.DebugSW.WriteLine("Uniform value: " & uniformValue)
                End If

                eventType = "NO EVENT"


                ' The first four cumulative slots are tested directly; any later slot is found by
                ' walking the staged groups below.
                If uniformValue <= CumProbability(0) Then
                    'Event "Birth"
                    Me.CurrentS += 1
                    CurrentN += 1
                    eventType = "S+1:B"
                ElseIf uniformValue <= CumProbability(1) Then
                    'Event "Death-S"
                    Me.CurrentS -= 1
                    CurrentN -= 1
                    eventType = "S-1:D"
                ElseIf uniformValue <= CumProbability(2) Then
                    'Event "Transmission"
                    Me.CurrentS -= 1

                    ' Transmission moves one S into the first exposed stage and leaves N
                    ' unchanged.
                    Me.CurrentE += 1
                    ni(0) += 1
                    Me.TransCnt += 1
                    eventType = "S-1:T"
                ElseIf uniformValue <= CumProbability(3) Then
                    ' External infection adds a new normal infectious animal to the first
                    ' infectious stage and raises N. It does not add to CountNormal.
                    e(0) += 1
                    Me.CurrentI += 1
                    CurrentN += 1
                    Me.ExtInfCnt += 1
                    If Me.CurrentI > Me.MaxI Then
                        Me.MaxI = Me.CurrentI
                        Me.TimeToMaxI = TimeCurrent
                    End If
                    eventType = "I+1:ExtInf"
                Else

                    ' iLoop follows the slot order used to build the rates, and each GoTo NextStep
                    ' skips the remaining groups.
                    iLoop = 4

                    'E
                    For N = 0 To Me.EStages - 2
                        If uniformValue <= CumProbability(iLoop) Then
                            ni(N) -= 1
                            ni(N + 1) += 1
                            eventType = "E:" & N + 1 & "-" & N + 2
                            GoTo NextStep
                        End If
                        iLoop += 1
                    Next N

                    'E - normal I
                    If uniformValue <= CumProbability(iLoop) Then
                        ' After the For loop ends without a match, N equals EStages-1, the last
                        ' stage. With EStages 1 the loop body never runs and N is 0.
                        ni(N) -= 1
                        e(0) += 1
                        CurrentE -= 1
                        CurrentI += 1
                        If Me.CurrentI > Me.MaxI Then
                            Me.MaxI = Me.CurrentI
                            Me.TimeToMaxI = TimeCurrent
                        End If
                        CountNormal += 1
                        eventType = "E-I"
                        GoTo NextStep
                    End If
                    iLoop += 1

                    'E - carrier I
                    If uniformValue <= CumProbability(iLoop) Then
                        ' A carrier leaves the exposed stages but joins no infectious stage, so
                        ' only NC tracks it.
                        ni(N) -= 1
                        NC += 1
                        CurrentE -= 1
                        CurrentI += 1
                        If Me.CurrentI > Me.MaxI Then
                            Me.MaxI = Me.CurrentI
                            Me.TimeToMaxI = TimeCurrent
                        End If
                        CountCarrier += 1
                        eventType = "E-I"
                        GoTo NextStep
                    End If
                    iLoop += 1

                    'E Death
                    For N = 0 To Me.EStages - 1
                        If uniformValue <= CumProbability(iLoop) Then
                            ni(N) -= 1
                            CurrentE -= 1
                            CurrentN -= 1
                            eventType = "E-1:D"
                            GoTo NextStep
                        End If
                        iLoop += 1
                    Next N

                    'I
                    For N = 0 To Me.IStages - 2
                        If uniformValue <= CumProbability(iLoop) Then
                            e(N) -= 1
                            e(N + 1) += 1
                            eventType = "I:" & N + 1 & "-" & N + 2
                            GoTo NextStep
                        End If
                        iLoop += 1
                    Next N

                    'Death - final stage I
                    If uniformValue <= CumProbability(iLoop) Then
                        e(N) -= 1
                        CurrentI -= 1
                        CurrentN -= 1
                        eventType = "I-1:DD"
                        GoTo NextStep
                    End If
                    iLoop += 1

                    'SS -- I Death
                    For N = 0 To Me.IStages - 1
                        If uniformValue <= CumProbability(iLoop) Then
                            e(N) -= 1
                            CurrentI -= 1
                            CurrentN -= 1
                            eventType = "I-1:D"
                            GoTo NextStep
                        End If
                        iLoop += 1
                    Next N

                    'Carrier death
                    If uniformValue <= CumProbability(iLoop) Then
                        ' The Else branch runs only when the draw lies above every cumulative
                        ' value, and the state is then left unchanged.
                        NC -= 1
                        CurrentI -= 1
                        CurrentN -= 1
                        eventType = "I-1:D"
                    Else
                        iLoop += 1
                    End If

                End If

NextStep:
                ' The count includes a step that changed no state.
                simEvent += 1
                If Me.bWriteDebug Then
                    Me.DebugSW.WriteLine("Event: " & eventType)
                    eventType = CurrentS & ", " & CurrentE & ", " & CurrentI & ", " & CurrentN
                    Me.DebugSW.WriteLine(eventType)
                    Me.DebugSW.Flush()
                End If


                'why are these substituting each other?
                'should they both be checked?
                If Me.TimeToFirstFadeout = -1.0# And CurrentE = 0 And CurrentI = 0 Then
                    Me.TimeToFirstFadeout = TimeCurrent
                End If
                ' Extinction ends the loop; the final fill then writes the empty state into the
                ' remaining slots.
                If Me.TimeToExtinction = -1.0# And CurrentN = 0 Then
                    Me.TimeToExtinction = TimeCurrent
                    Exit While
                End If

                'multiple optional runs could be done from this point by:
                '1) Setting current S, E, I to dimensioned values and reseting other parameters
                '2) Running the calculate subroutine again, ie below inside a loop
                '   Database insert method would have to change to accomodate multiple sims in ensembles
            End While
            ' This carries the final state to the end of the grid, whichever way the loop ended.
            For iT = iCurrentStep + 1 To Me.TimeSeriesSteps
                TimeSeriesS(iT) = CurrentS
                TimeSeriesE(iT) = CurrentE
                TimeSeriesI(iT) = CurrentI
                TimeSeriesN(iT) = CurrentS + CurrentE + CurrentI
                If CurrentE + CurrentI > 0 Then
                    TimeSeriesP(iT) = 1
                End If
            Next iT
            ' These lines write the grid table to the debug file, then close and release both
            ' debug streams.
            If Me.bWriteDebug Then
                Me.DebugSW.WriteLine("")
                Me.DebugSW.WriteLine("Time,S,E,I,N")
                For iLoop = 0 To Me.TimeSeriesSteps
                    Me.DebugSW.WriteLine(Me.SimStepTime * iLoop & "," & TimeSeriesS(iLoop) & ", " & TimeSeriesE(iLoop) & ", " & TimeSeriesI(iLoop) & ", " & TimeSeriesN(iLoop))
                Next iLoop
                Me.DebugSW.Flush()
                Me.DebugSW.Close()
                Me.DebugSW = Nothing
                Me.DebugFS.Close()
                Me.DebugFS = Nothing
            End If
            If Me.sOutFile <> "" Then
                fs = New IO.FileStream(Me.sOutFile, IO.FileMode.Create)
                sw = New IO.StreamWriter(fs)
                sw.WriteLine("Time,S,E,I,N")
                For iLoop = 0 To Me.TimeSeriesSteps
                    sw.WriteLine(Me.SimStepTime * iLoop & "," & TimeSeriesS(iLoop) & ", " & TimeSeriesE(iLoop) & ", " & TimeSeriesI(iLoop) & ", " & TimeSeriesN(iLoop))
                Next iLoop
                sw.Flush()
                sw.Close()
                sw = Nothing
                fs.Close()
                fs = Nothing
            End If
            Return simEvent
        Catch ex As Exception
            ' After the message is shown, the function ends without a Return and so yields 0.
            ShowErrorMessage(ex)
        End Try
    End Function
End Class
End Namespace
