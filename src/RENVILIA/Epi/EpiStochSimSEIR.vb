Imports System.IO

Namespace RENVILIA.Epi
    ''' <summary>
    ''' Implementation of Solow (1993) embedded stochastic simulation with alterations for the SEIR 
    ''' structure. 
    ''' </summary>
    ''' <remarks>
    ''' <para>
    ''' Solow, A.R. 1993. A simple model of staged extinction for conservation risk assessment. 
    ''' In Population and Community Biology Series Vol. 11, Species Diversity In Ecological Communitie
    ''' Risk Assessment. Kareiva (Eds.). Chapman and Hall, New York, New York, pp 1-4.
    ''' </para>
    ''' <para>
    ''' TIME TO EXTINCTION AND TIME SERIES CALCULATIONS<br/>
    ''' To put random variation into the model, we choose a time at random from the exponential
    ''' distribution of expected waiting times between events as defined by Von Bertalanffy (1972).  
    ''' The process is cast in terms of the time to the next occurrence.  Time steps to extinction 
    ''' or the time series steps are not "fixed", but are based on the probability of the next 
    ''' occurrence.  This is an improvement over the original model and does not assume fixed time 
    ''' steps inbetween stochastic events.
    ''' </para>
    ''' <para>
    ''' In the figure below the sum of all events E = (l + eN + bNo2 + ever) where the parameters 
    ''' and conditions are defined as:
    ''' </para>
    ''' <list type="bullet">
    ''' <item>l = migrations, immigrations +/- imports and exports,</item>
    ''' <item>e = endemic infections from individuals that acquired the infection from others of
    ''' the same species outside of the population,</item>
    ''' <item>N = population size at any time t,</item>
    ''' <item>b = transmission rate per contact between two individuals (which gives bNo2 = 
    ''' infectious contacts, where No = population size at the start of simulation), and</item>
    ''' <item><p>VER = inherent ecological costs (emigration, mortality, failure of individuals 
    ''' to disperse, low birth rate, low survivorship).</p></item></list>
    ''' <para>
    ''' the dL value is a random number between 0 and 1 from a uniform probability distribution. 
    ''' This bL value is then solved for the waiting time (dt) between events from the exponential 
    ''' distribution of waiting times (Fig. 2 of Solow, 1993).  To solve for dt define:
    ''' </para>
    ''' <list type="bullet">
    ''' <item><p>ü = proportional rate of occurrence of next event</p></item>
    ''' <item><p>b = 1/ü</p></item>
    ''' <item><p>dt = log (1 – dL)/( -1/b) or the more general dt = c * log( 1 – dL)</p></item></list>
    ''' <para>
    ''' Note:  Solow (1993) uses the original parameterization of von Bertalanffy (1972) where dt = 
    ''' log (1 – bL)/( -1/b) as he uses the proportional rate.  Here, the logic is reversed and the 
    ''' algorithm follows Diggle (1983).  Thus:
    ''' </para>
    ''' <list type="bullet">
    ''' <item><p>b = 1/c or the inverese of the sum of all events that can change the state/size 
    ''' of the population, and</p></item>
    ''' <item><p>c = the sum of each cell of Fig. 1 of Solow (1993) or in our case the array of 
    ''' Rates()</p></item></list>
    ''' <para>
    ''' In the SEIR model with transition states the lower triangle of events represents the state 
    ''' changes to the E and I classes.  That is the transition from E to I.  Depending on the 
    ''' number of stages in the E and I classes the lower triangular describes those events.
    ''' </para>
    ''' <para>
    ''' Once c is know the dt can be calculated from an exponential probability distribution of 
    ''' waiting times if Fig. 2 
    ''' of Von Bertalanffy (1972).  The stochastic process in terms of time to extinction or time 
    ''' series steps is taken from Cox and Miller (1965).<br/></para>
    ''' <para>
    ''' CHOICE OF EVENTS<br/>
    ''' Once the time (dt) to the next stochastic event is defined by the dL (0,1) value drawn from
    ''' the uniform probability distribution, the actual stochastic event is chosen using a second 
    ''' uniform probability distribution P(0,1), that acts as the axis of the exponential curve, and
    ''' a value drawn for each event of an  event will occur on the axis of the exponential curve.  
    ''' All events that occur within Rate events are possible events during the time dt.
    ''' In the original model N individuals were initialized in colonization or there was a time 
    ''' series, new individuals could be added to colonies.  In the current form of the model 
    ''' reintroductions of new individuals to previously extirpated populations is a manual process
    ''' via the ColonizationRate (probability).<br/></para>
    ''' <para>
    ''' ADDING NEW INDIVIDUALS<br/>
    ''' Solow (1993) model used initial conditions to start the process.  Subsequent population growth
    ''' was caused by exoduses from source populations via the number of infections per time step or
    ''' time (t).  <i>Infections replace the population if infections are sucessful.</i>  In this
    ''' method of implementing the stochastic extinction/colonization model, the number of individuals
    ''' in all seeding populations is typically initialized to a large number to ensure a close to 
    ''' zero probability of source population fadeout.  During each time step, if the source population 
    ''' is greater than zero, then the number of new infections in the metapopulation is only the
    ''' number of new seeds that arrive at the colonizing population.  If the source population 
    ''' goes locally extinct then significant lags may occur between the time that the source 
    ''' population goes extinct and the moment colonization occurs.  This is an artifact of the 
    ''' current formulation of the model.  Consequently, the model has been reimplemented so that
    ''' populations re-colonize empty patches at each time step.  The re-colonization or seeding
    ''' process is handled manually as a function of the ColonizationRate based on the mechanism
    ''' of colonization (i.e., contagion is handled as a special case of Solow's (1993) model).<br/></para>
    ''' <para>
    ''' TWO SPECIES EXTINCTION/COLONIZATION MODELS<br/>
    ''' Tuljapurkar and Orzack's (1980) model is an extension of Solow's model.  It includes 
    ''' ecological interactions between two species including parameters for carrying capacity (K)
    ''' predator-prey or other kinds of trophic interactions.  These interactions require that there
    ''' are more complex extinction/colonization dynamics.  The single species model does not account
    ''' for the extinction of prey species that follows as a result of the extinction of the predators
    ''' that depend on that resource.  The implementation of these competing species models 
    ''' (Tuljapurkar and Orzack, 1980) is handled manually and is a function of the initialization of
    ''' a second population and continued monitoring of outcomes in the RecordLocalExtinction() 
    ''' procedure.  Since these interactions would likely be spatially or temporally correlated, they 
    ''' are treated as an exception to the Solow (1993) model. </para>
    ''' </remarks>
    Friend Class EpiStochSimSEIR
        Inherits BTProgressMonitor
#Region "   Local Variables"
        Private SimEndTime As Double            ' Contains the duration of the simulation to run
        Private SimStepTime As Double           ' Contains the time step
        Private TimeSeriesSteps As Integer      ' The number of time steps (duration / step time)
        Private CurrentS As Integer             ' Holds the current population of susceptibles
        Private CurrentE As Integer
        Private CurrentI As Integer             ' Hold the current population of infectious
        Private CurrentR As Integer
        Private CurrentN As Integer
        Private TimeSeriesS() As Integer        ' Collection of susceptibles over simulation
        Private TimeSeriesE() As Integer        ' Collection of exposed over simulation
        Private TimeSeriesI() As Integer        ' Collection of infectious over simulation
        Private TimeSeriesR() As Integer
        Private TimeSeriesN() As Integer        ' Collection of populations during simulation
        Private TimeSeriesT() As Double         ' Collection of times where changes occur
        Private TimeSeriesP() As Byte           ' Collections of 0/1 that denotes persistence (if N > 0 = 1)
        Private DeathTimes() As Double
        Private bDeathsTimes As Boolean
        Private DeathTimeCnt As Integer
        Private DeathCntCurrent As Integer
        Private EStages As Integer = 1
        Private IStages As Integer = 1
        Private RBirth As Double                ' Rate of birth
        Private RDeath As Double                ' Rate of death
        Private RExposure As Double             ' Rate of exposure
        Private RInfection As Double            ' Rate of infection
        Private RBeta As Double                 ' Rate of basic reproductive ratio
        Private RExternalInfection As Double    ' Rate of inf. from outside env.
        Private ExtInfCnt As Integer            ' Cnt of external infections in a run
        Private TransCnt As Integer             ' Cnt of state changes in a run
        Private TimeToMaxI As Double            ' Keep track of max infected
        Private MaxI As Integer
        Private DebugFS As FileStream
        Private DebugSW As StreamWriter
        Private bWriteDebug As Boolean = False
        Private TimeToFirstFadeout As Double = -1
        Private TimeToExtinction As Double = -1
        Private sOutFile As String = ""
#End Region
#Region "   Constructors"
        Friend Sub New(ByVal SimulationDuration As Double, ByVal SimulationStepTime As Double)
            SimEndTime = SimulationDuration
            SimStepTime = SimulationStepTime
            ' Int truncates, so a duration of 10 with a step of 0.5 gives 20 steps. ReDim uses an
            ' upper bound, so each array then has 21 entries covering steps 0 to 20.
            TimeSeriesSteps = Int(SimulationDuration / SimulationStepTime)

            ReDim TimeSeriesS(TimeSeriesSteps)
            ReDim TimeSeriesE(TimeSeriesSteps)
            ReDim TimeSeriesI(TimeSeriesSteps)
            ReDim TimeSeriesR(TimeSeriesSteps)
            ReDim TimeSeriesN(TimeSeriesSteps)
            ReDim TimeSeriesT(TimeSeriesSteps)
            ReDim TimeSeriesP(TimeSeriesSteps)

            Dim a As Integer
            ' Entry 0 keeps its default time of 0, so entry a corresponds to time a * SimStepTime.
            For a = 1 To TimeSeriesSteps
                TimeSeriesT(a) = a * SimStepTime
            Next
        End Sub
#End Region
#Region "   Methods"
        ''' <summary>
        ''' Assigns the N values to the appropriate local variables 
        ''' </summary>
        Friend Sub InitializePopulation(ByVal NS As Integer, ByVal NE As Integer, ByVal NI As Integer, ByVal NR As Integer)
            ' No event in Calculate changes CurrentR, so it keeps this starting value for the
            ' whole run.
            CurrentS = NS : CurrentE = NE : CurrentI = NI : CurrentR = NR
            ' N counts only S, E and I. R is stored but does not feed the birth rate or the
            ' extinction test.
            CurrentN = CurrentS + CurrentE + CurrentI
        End Sub
        ''' <summary>
        ''' Stores the rate values of all possible events.  Infectious and Exposure rates are
        ''' scaled by the number of stages for the given state when the events are calculated.
        ''' This adjustment was described by Wearing (2005).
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
        Friend Sub SetNStages(ByVal StagesE As Integer, ByVal StagesI As Integer)
            EStages = StagesE
            IStages = StagesI
        End Sub

        Friend Sub InitializeDebug(ByVal DebugFile As String)
            bWriteDebug = True
            DebugFS = New FileStream(DebugFile, FileMode.Create)
            DebugSW = New StreamWriter(DebugFS)
        End Sub
        Friend Sub SetOutputFile(ByVal FilePath As String)
            sOutFile = FilePath
        End Sub

        ''' <summary>
        ''' A count of zero or less leaves recording off, and the array holds at most cnt times.
        ''' </summary>
        Friend Sub RecordDeathTimes(ByVal cnt As Integer)
            If cnt > 0 Then
                DeathTimeCnt = cnt
                bDeathsTimes = True
                ReDim DeathTimes(cnt - 1)
            End If
        End Sub
#End Region
#Region "   Properties"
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
        Friend ReadOnly Property SimulationDeathTimes() As Double()
            Get
                ' Returns Nothing unless RecordDeathTimes was called with a positive count.
                If bDeathsTimes Then
                    Return DeathTimes
                End If
                Return Nothing
            End Get
        End Property
#End Region
#Region "   Functions"

        Friend Function Calculate() As Long

            Dim e As New GardaTia.RENVILIA.Math.Exponential(1)
            Dim LastSimTimeUpdate As Integer = 0
            Dim SimTime As Double
            Dim Events() As Double              ' The rate values times the number of transitions
            Dim SumRateValues As Double         ' The sum of all rate value times the number of transitions
            Dim CumSumRates() As Double         ' The cumulative sum of the Rate() * Transition() 
            Dim LastSimStepUpdate As Integer
            Dim EventName As String = ""
            Dim dt As Double
            Dim EventCounter As Long = 0
            Dim a, b As Integer
            Dim ReturnEventCnt As Long
            ' The stage arrays are sized from EStages and IStages at call time, so SetNStages must
            ' come before Calculate. Both values must be at least 1 because stage 0 is always
            ' indexed.
            Dim ENodeState() As Integer = New Integer(EStages - 1) {}
            Dim INodeState() As Integer = New Integer(IStages - 1) {}

            TimeSeriesS(0) = CurrentS
            TimeSeriesE(0) = CurrentE
            TimeSeriesI(0) = CurrentI
            TimeSeriesR(0) = CurrentR
            TimeSeriesN(0) = CurrentS + CurrentE + CurrentI
            ' All starting exposed and infectious individuals are placed in the first stage of
            ' their class.
            ENodeState(0) = CurrentE
            INodeState(0) = CurrentI
            ' Only fadeout, extinction and peak values are reset per run. TransCnt, ExtInfCnt and
            ' DeathCntCurrent carry over between calls on the same instance.
            TimeToFirstFadeout = -1
            TimeToExtinction = -1
            MaxI = CurrentI
            TimeToMaxI = 0

            Dim EventCnt As Integer = 5 + (EStages * 2) + (IStages * 2)
            ReDim Events(EventCnt - 1)

            If bWriteDebug Then
                DebugSW.WriteLine("PARAMETERS AND INITIAL CONDITIONS")
                DebugSW.WriteLine("")
                DebugSW.WriteLine("Birth rate: " & RBirth)
                DebugSW.WriteLine("Death rate: " & RDeath)
                DebugSW.WriteLine("Beta rate: " & RBeta)
                DebugSW.WriteLine("Exp rate: " & RExposure)
                DebugSW.WriteLine("Inf rate: " & RInfection)
                DebugSW.WriteLine("Start S: " & CurrentS)
                DebugSW.WriteLine("Start E: " & CurrentE)
                DebugSW.WriteLine("Start I: " & CurrentI)
                DebugSW.WriteLine("Start R: " & CurrentR)
                DebugSW.WriteLine("Sim duration: " & SimEndTime)
                DebugSW.WriteLine("Sim time step duration: " & SimStepTime)
                DebugSW.WriteLine("Sim time steps: " & TimeSeriesSteps)
                DebugSW.WriteLine("E Stages: " & EStages)
                DebugSW.WriteLine("I Stages: " & IStages)
                DebugSW.WriteLine("External infection: " & RExternalInfection)
                DebugSW.WriteLine("")
                DebugSW.Flush()
            End If

            Try
                While SimTime <= SimEndTime
                    Events(0) = RBirth * CurrentN
                    Events(1) = (CurrentS * RDeath)
                    Events(2) = (RBeta * CurrentS * CurrentI)
                    Events(3) = RExternalInfection
                    b = 4
                    For a = 0 To EStages - 1
                        ' Scaling the per-stage exit rate by the stage count keeps the mean total
                        ' time in E fixed. For example, rate 0.3 with 3 stages gives 0.9 per
                        ' stage, and 3 / 0.9 = 1 / 0.3.
                        Events(b) = RExposure * EStages * ENodeState(a) : b += 1
                    Next
                    For a = 0 To EStages - 1
                        Events(b) = RDeath * ENodeState(a) : b += 1
                    Next
                    For a = 0 To IStages - 1
                        Events(b) = RInfection * IStages * INodeState(a) : b += 1
                    Next
                    For a = 0 To IStages - 1
                        Events(b) = RDeath * INodeState(a) : b += 1
                    Next

                    SumRateValues = 0
                    For a = 0 To EventCnt - 1
                        SumRateValues += Events(a)
                    Next

                    ' A zero total means no event can occur, for example when N is zero and there
                    ' is no external infection. The run then stops because no waiting time can be
                    ' drawn, and the later steps keep the final state.
                    If SumRateValues = 0 Then
                        For a = LastSimTimeUpdate + 1 To TimeSeriesSteps
                            TimeSeriesS(a) = CurrentS
                            TimeSeriesE(a) = CurrentE
                            TimeSeriesI(a) = CurrentI
                            TimeSeriesR(a) = CurrentR
                            TimeSeriesN(a) = CurrentS + CurrentE + CurrentI
                            If (CurrentE + CurrentI) > 0 Then
                                TimeSeriesP(a) = 1
                            End If
                        Next
                        Exit While
                    End If

                    ' After normalising, the cumulative sums run up to 1, so a uniform draw in [0,
                    ' 1) selects one event.
                    For a = 0 To EventCnt - 1
                        Events(a) = Events(a) / SumRateValues
                    Next

                    ReDim CumSumRates(EventCnt - 1)

                    ' Calculate the cumulative sum of the probabilities of each event.  These
                    '   values will be used with a randomly selected probability to select
                    '   an event.
                    CumSumRates(0) = Events(0)
                    For a = 1 To EventCnt - 1
                        CumSumRates(a) = CumSumRates(a - 1) + Events(a)
                    Next

                    ' dt is randomly selected from an exponential distribution of all possible times
                    '   for the next event
                    dt = e.NextValue(1 / SumRateValues)
                    SimTime += dt            ' Update the simulation clock

                    ' If the simulation time has exceeded the last time in the time series then
                    '   copy the last state to the remainder of the file
                    If Int(SimTime / SimStepTime) > TimeSeriesSteps Then
                        For a = LastSimTimeUpdate + 1 To TimeSeriesSteps
                            TimeSeriesS(a) = CurrentS
                            TimeSeriesE(a) = CurrentE
                            TimeSeriesI(a) = CurrentI
                            TimeSeriesR(a) = CurrentR
                            TimeSeriesN(a) = CurrentS + CurrentE + CurrentI
                            If (CurrentE + CurrentI) > 0 Then
                                TimeSeriesP(a) = 1
                            End If
                        Next
                        Exit While
                    End If

                    ' Calculate the current last time step reached
                    LastSimStepUpdate = Int(SimTime / SimStepTime)

                    ' The state is written before the event is applied, so each step holds the
                    ' state that was in force while waiting for the event.
                    TimeSeriesS(LastSimStepUpdate) = CurrentS
                    TimeSeriesE(LastSimStepUpdate) = CurrentE
                    TimeSeriesI(LastSimStepUpdate) = CurrentI
                    TimeSeriesR(LastSimStepUpdate) = CurrentR
                    TimeSeriesN(LastSimStepUpdate) = CurrentS + CurrentE + CurrentI
                    If (CurrentE + CurrentI) > 0 Then
                        TimeSeriesP(LastSimStepUpdate) = 1
                    End If

                    ' A single dt can span several steps. Those skipped steps get the current
                    ' state because no event happened inside them.
                    If LastSimStepUpdate - LastSimTimeUpdate > 1 Then
                        For a = LastSimTimeUpdate + 1 To LastSimStepUpdate - 1
                            TimeSeriesS(a) = CurrentS
                            TimeSeriesE(a) = CurrentE
                            TimeSeriesI(a) = CurrentI
                            TimeSeriesR(a) = CurrentR
                            TimeSeriesN(a) = CurrentS + CurrentE + CurrentI
                            If (CurrentE + CurrentI) > 0 Then
                                TimeSeriesP(a) = 1
                            End If
                        Next
                    End If
                    LastSimTimeUpdate = LastSimStepUpdate

                    ' An event whose time falls past the end of the simulation is recorded in the
                    ' series but not carried out.
                    If SimTime > SimEndTime Then Exit While

                    ' Select the type of event that will occur based on a probability 
                    ' The cumulative sum of all rates is a probability from 0 to 1.
                    ' Taking a random number between 0 and 1 and assigning it to
                    '   one of the regions gives the probability that that event will occur.
                    ' Example:
                    '   - births / deaths both = 0.2
                    '   - infection = 0.5
                    '   - births, deaths and infection = 0.9
                    '   - if a number between 0 and 0.2 is rolled then a birth/death occurs
                    '     if a number between 0.2 and 0.7 then an infection occurs, etc.
                    Dim EventPercent As Double = G_MASTER_RANDOM.NextDouble
                    EventName = "NO EVENT"

                    ' Each event's weight is proportional to the count it draws from, so an empty
                    ' class gets a zero-width slot. Because the tests use strict "<" on equal
                    ' cumulative bounds, a zero-width slot can never be chosen, and no decrement
                    ' can take a count below zero.
                    If EventPercent < CumSumRates(0) Then       ' Birth
                        CurrentS += 1
                        CurrentN += 1
                    ElseIf EventPercent < CumSumRates(1) Then   ' Death of a susceptible
                        CurrentS -= 1
                        CurrentN -= 1
                    ElseIf EventPercent < CumSumRates(2) Then   ' Infections
                        CurrentS -= 1
                        CurrentE += 1
                        ENodeState(0) += 1
                        ' TransCnt counts only within-population infections. External ones go to
                        ' ExtInfCnt.
                        TransCnt += 1
                    ElseIf EventPercent < CumSumRates(3) Then   ' External infections
                        INodeState(0) += 1
                        CurrentI += 1
                        CurrentN += 1
                        ExtInfCnt += 1
                        If CurrentI > MaxI Then
                            MaxI = CurrentI
                            TimeToMaxI = SimTime
                        End If
                    Else
                        b = 4
                        For a = 0 To EStages - 2
                            If EventPercent < CumSumRates(b) Then       ' Transistion in E
                                ENodeState(a) -= 1
                                ENodeState(a + 1) += 1
                                GoTo NextEvent
                            End If
                            b += 1
                        Next
                        If EventPercent < CumSumRates(b) Then
                            ENodeState(a) -= 1
                            INodeState(0) += 1
                            CurrentE -= 1
                            CurrentI += 1
                            If CurrentI > MaxI Then
                                MaxI = CurrentI
                                TimeToMaxI = SimTime
                            End If
                        Else
                            ' b still points at the last E progression slot here, so this step
                            ' moves it to the first E death slot.
                            b += 1
                            For a = 0 To EStages - 1
                                If EventPercent < CumSumRates(b) Then       ' Death from E
                                    ENodeState(a) -= 1
                                    CurrentE -= 1
                                    CurrentN -= 1
                                    GoTo NextEvent
                                End If
                                b += 1
                            Next
                            For a = 0 To IStages - 2
                                If EventPercent < CumSumRates(b) Then       ' Transistion in I
                                    INodeState(a) -= 1
                                    INodeState(a + 1) += 1
                                    GoTo NextEvent
                                End If
                                b += 1
                            Next
                            If EventPercent < CumSumRates(b) Then
                                INodeState(a) -= 1
                                CurrentI -= 1
                                CurrentN -= 1
                                ' Once DeathTimeCnt times have been stored, later exits are not
                                ' recorded.
                                If bDeathsTimes AndAlso DeathCntCurrent < DeathTimeCnt Then
                                    DeathTimes(DeathCntCurrent) = SimTime
                                    DeathCntCurrent += 1
                                End If
                            Else
                                b += 1
                                For a = 0 To IStages - 1
                                    If EventPercent < CumSumRates(b) Then   ' Death from I
                                        INodeState(a) -= 1
                                        CurrentI -= 1
                                        CurrentN -= 1
                                        Exit For
                                    End If
                                    b += 1
                                Next
                            End If
                        End If
                    End If

NextEvent:
                    EventCounter += 1

                    ' Deal with the fadeouts, record the first fadeout time
                    '   record the times when it goes extinct and then exit the function
                    If TimeToFirstFadeout = -1 AndAlso CurrentE = 0 And CurrentI = 0 Then
                        TimeToFirstFadeout = SimTime
                    End If
                    ' When N reaches zero the loop ends at once, and TimeToExtinction keeps the
                    ' first such time.
                    If TimeToExtinction = -1 AndAlso CurrentN = 0 Then
                        TimeToExtinction = SimTime
                        Exit While
                    End If

                End While

                If bWriteDebug Then
                    DebugSW.WriteLine("")
                    DebugSW.WriteLine("Time,S,E,I,N")
                    For a = 0 To TimeSeriesSteps
                        DebugSW.WriteLine(SimStepTime * a & "," & TimeSeriesS(a) & ", " & TimeSeriesE(a) & ", " & TimeSeriesI(a) & ", " & TimeSeriesN(a))
                    Next
                    DebugSW.Flush()
                    ' The debug stream is closed after one run, so each InitializeDebug call
                    ' covers a single Calculate.
                    DebugSW.Close() : DebugSW = Nothing
                    DebugFS.Close() : DebugFS = Nothing
                    bWriteDebug = False
                End If

                If sOutFile <> "" Then
                    ' FileMode.Create overwrites any existing file at this path on every run.
                    Dim outFS As IO.FileStream = New IO.FileStream(sOutFile, FileMode.Create)
                    Dim outSW As IO.StreamWriter = New IO.StreamWriter(outFS)
                    outSW.WriteLine("Time,S,E,I,N")
                    For a = 0 To TimeSeriesSteps
                        outSW.WriteLine(SimStepTime * a & "," & TimeSeriesS(a) & ", " & TimeSeriesE(a) & ", " & TimeSeriesI(a) & ", " & TimeSeriesN(a))
                    Next
                    outSW.Flush()
                    outSW.Close() : outSW = Nothing
                    outFS.Close() : outFS = Nothing
                End If

                ReturnEventCnt = EventCounter
            Catch ex As Exception
                ShowErrorMessage(ex)
            End Try

            Return ReturnEventCnt
        End Function

#End Region

    End Class
End Namespace
