Imports System.IO

Namespace RENVILIA.Epi
''' <summary>
''' A class to provide a core function for stochastic simulation using the Gillespie algorithm
''' </summary>
''' <remarks>A class to provide a core function for stochastic simulation using the Gillespie algorithm.
''' The model assumes a normally-transmitted pathogen (positive-frequency-dependant transmission model)
''' and two classes of hosts, high infectious (HI) and low/normally infectious (NI) that exhibit 
''' different behavior. Infection results in an NI host if and only if a uniform random variable between
''' 0 and 1 is less than that specified as NI (some value less than 1). The default value of phi (proportion
''' HI hosts) is zero (100% normal hosts)</remarks>
Friend Class EpiStochSimSEIIVHI
    Inherits BTProgressMonitor

    ''' <summary>
    ''' CurrentN is kept equal to CurrentS + CurrentE + CurrentI, because every event below changes
    ''' N by the same net amount as the three classes. A run changes these fields in place, so a
    ''' second run without calling InitializePopulation again starts from where the last one
    ''' stopped.
    ''' </summary>
    Private CurrentS As Integer    'Current populations at end of time step
    Private CurrentE As Integer
    Private CurrentI As Integer
    Private CurrentN As Integer
    ''' <summary>
    ''' Both stage counts must be at least 1. The stacks are sized by them, and stage 0 and the last
    ''' stage are always indexed.
    ''' </summary>
    Private EStages As Integer = 1 'Number of E and I stages
    Private IStages As Integer = 1
    Private RBirth As Double 'Rate parameters 
    Private RDeath As Double
    Private RExposure As Double
    Private RInfection As Double
    Private RInfectionHI As Double
    Private RBeta As Double
    Private CountNormal As Integer 'INI Stack size 
    Private CountHI As Integer 'IHI Stack size 
    Private RExternalInfection As Double
    Private RPhi As Double 'HI Fraction 
    Private RRho As Double
    Private eps As Double = 0 'Parameters for target population based birth/death models
    Private Nt As Double = 1  'and models where transmission rate is a function of density
    Private ExtInfCnt As Integer 'Counter for new external infections
    Private TransCnt As Integer 'Counter for new transmissions
    Private TimeToMaxI As Double
    Private MaxI As Integer
    Private DebugFS As System.IO.FileStream
    Private DebugSW As System.IO.StreamWriter
    Private bWriteDebug As Boolean = False
    Private TimeToFirstFadeout As Double = -1.0
    Private TimeToExtinction As Double = -1.0
    Private sOutFile As String = ""

    Friend Sub New()

    End Sub

    ''' <summary>
    ''' Method to initialize the population sizes (classes) for the model
    ''' </summary>
    ''' <param name="NS">Susceptible population at t=0 (number)</param>
    ''' <param name="NE">Exposed population at t=0 (total number - sum of all stages)</param>
    ''' <param name="NI">Infectious population (NI+NHI) at t=0 (total number - sum of all stages)</param>
    ''' <remarks></remarks>
    Friend Sub InitializePopulation(ByVal NS As Integer, ByVal NE As Integer, ByVal NI As Integer)

        CurrentS = NS
        CurrentE = NE
        CurrentI = NI
        CurrentN = CurrentS + CurrentE + CurrentI

    End Sub

    ''' <summary>
    ''' Method to initialize the rates for the Gillespie components of the model
    ''' </summary>
    ''' <param name="Birth">Birth rate (expressed as p*B)</param>
    ''' <param name="Death">Death rate</param>
    ''' <param name="Exposure">Progression rate for movement from Exposed to Infectious</param>
    ''' <param name="Infectious">Morality rate for normal (non-HI) infectious hosts</param>
    ''' <param name="InfectiousHI">Morality rate for HI infectious hosts</param>
    ''' <param name="Beta">Transmission rate</param>
    ''' <param name="Phi">Proportion of hosts designated as HI</param>
    ''' <param name="Rho">Attenuated rate for transmission from an HI host</param>
    ''' <param name="ExternalInfection">Rate of external infection (infections from outside host population)</param>
    ''' <remarks></remarks>
    Friend Sub InitializeRates(ByVal Birth As Double, ByVal Death As Double, ByVal Exposure As Double, ByVal Infectious As Double, ByVal InfectiousHI As Double, _
                                ByVal Beta As Double, ByVal Phi As Double, ByVal Rho As Double, Optional ByVal ExternalInfection As Double = 0.0)

        RBirth = Birth
        RDeath = Death
        RExposure = Exposure
        RInfection = Infectious
        RInfectionHI = InfectiousHI
        RBeta = Beta
        RExternalInfection = ExternalInfection
        ' RPhi has to lie in 0 to 1, or one of the two rates out of the last E stage turns
        ' negative. RRho replaces the transmission Factor of 1 while attenuation is active.
        RPhi = Phi
        RRho = Rho

    End Sub

    ''' <summary>
    ''' Method to set the number of stages for exposed and infected hosts
    ''' </summary>
    ''' <param name="StagesE">Number of exposed stages in gamma distribution</param>
    ''' <param name="StagesI">Number of infectious stages in gamma distribution</param>
    ''' <remarks></remarks>
    Friend Sub SetNStages(ByVal StagesE As Integer, ByVal StagesI As Integer)

        ' Values below 1 make the stack arrays too short for the stage-0 and last-stage indexing
        ' in the runs.
        EStages = StagesE
        IStages = StagesI

    End Sub

    ''' <summary>
    ''' Method to set parameters for the target population and transmission models
    ''' </summary>
    ''' <param name="Epsilon">Strength of density-dependent feedback on per-capita birth/death rates</param>
    ''' <param name="NTarget">Target population size for birth/death terms</param>
    ''' <remarks></remarks>
    Friend Sub SetTransmissionModelParams(ByVal Epsilon As Double, ByVal NTarget As Double)

        Nt = NTarget
        eps = Epsilon

    End Sub

    Friend Sub InitializeDebug(ByVal DebugFile As String)

        bWriteDebug = True
        If DebugSW IsNot Nothing Then DebugSW.Close()
        ' FileMode.Create replaces any existing file at that path.
        DebugFS = New System.IO.FileStream(DebugFile, IO.FileMode.Create)
        DebugSW = New System.IO.StreamWriter(DebugFS)

    End Sub

    Friend Sub SetOutputFile(ByVal FilePath As String)

        sOutFile = FilePath

    End Sub

    ''' <summary>
    ''' Method to get simulation results for time to first fade out (die out of host
    ''' population when simulation results end automatically)
    ''' </summary>
    ''' <value>One simulation time to first fade out (die out of host population</value>
    ''' <remarks></remarks>
    Friend ReadOnly Property SimulationTimeToFirstFadeout() As Double

        Get
            Return TimeToFirstFadeout
        End Get

    End Property

    ''' <summary>
    ''' Method to get simulation results for time to extinction (die out of pathogen when simulation results end automatically)
    ''' </summary>
    ''' <value>One simulation time to extinction</value>
    ''' <remarks></remarks>
    Friend ReadOnly Property SimulationTimeToExtinction() As Double

        Get
            Return TimeToExtinction
        End Get

    End Property

    ''' <summary>
    ''' Method to get the number of normal (non-HI) infectious hosts after the last call to 
    ''' the simulation
    ''' </summary>
    ''' <value>Infectious hosts created this time step</value>
    ''' <remarks></remarks>
    Friend ReadOnly Property NumberNormalInfectious() As Integer

        Get
            Return CountNormal
        End Get

    End Property

    ''' <summary>
    ''' Method to get the number of HI infectious hosts after the last call to the simulation
    ''' </summary>
    ''' <value>The number of infectious HI hosts created on this time step</value>
    ''' <remarks></remarks>
    Friend ReadOnly Property NumberHIInfectious() As Integer

        Get
            Return CountHI
        End Get

    End Property

    ''' <summary>
    ''' Method to get the number of exernal infections from the last call to the simulation
    ''' </summary>
    ''' <value>the number of external infections in the last simulation</value>
    ''' <remarks></remarks>
    Friend ReadOnly Property SimulationExternalInfectionCount() As Integer

        Get
            Return ExtInfCnt
        End Get

    End Property

    ''' <summary>
    ''' Method to get the number of transmissions (conversions of hosts from S to E) in the 
    ''' last call to the simulation
    ''' </summary>
    ''' <value>The number of transmissions in the last simulation</value>
    ''' <remarks></remarks>
    Friend ReadOnly Property SimulationTransmissionCount() As Integer

        Get
            Return TransCnt
        End Get

    End Property

    ''' <summary>
    ''' Method to get the time to a maximum infectious population in the last simulation
    ''' </summary>
    ''' <value>The time to the maximum infectious population</value>
    ''' <remarks></remarks>
    Friend ReadOnly Property SimulationTimeToMaxInfectious() As Double

        Get
            Return TimeToMaxI
        End Get

    End Property

    ''' <summary>
    ''' Method to get the maximum infectious population (all infectious hosts) in the last simulation
    ''' </summary>
    ''' <value>The maximum infectious population</value>
    ''' <remarks></remarks>
    Friend ReadOnly Property SimulationMaximumInfectious() As Integer

        Get
            Return MaxI
        End Get

    End Property

    ''' <summary>
    ''' Method to calculate one realization of the SIR epi model
    ''' </summary>
    ''' <returns>The number of iterations need by this function until fade out</returns>
    ''' <remarks>Method to calculate one realization of the SIR epi model. The function returns the number
    ''' of iterations need by this function until fade out. Adapated from the algorithm 1 in Renshaw (1991)</remarks>
    Friend Function Calculate(Optional ByVal HIModel As Integer = 0, Optional ByVal TransModel As Integer = 1) As Long

        ' Runs one Gillespie realization and returns the number of events processed. CurrentTime
        ' holds the simulated time reached.
        Dim StepProb() As Double
        Dim CondProb() As Double
        Dim StackE() As Integer
        Dim StackINI() As Integer
        Dim StackIHI() As Integer
        Dim CurrentTime As Double
        Dim RandomNumber As Double
        Dim TotalRate As Double
        Dim IQ As Double
        Dim Factor As Double = 1.0 'attenutation factor
        Dim RealizationsR0Test As String = ""
        Dim SimulationTime As Long = 0
        Dim myRandomExp As New GardaTia.RENVILIA.Math.Exponential(1.0)

        'Initialize stacks
        StackE = New Integer(EStages - 1) {}
        StackINI = New Integer(IStages - 1) {}
        StackIHI = New Integer(IStages - 1) {}
        StackE(0) = CurrentE
        StackINI(0) = 0
        StackIHI(0) = 0

        'Count refers to how many new HI or NI were created on the latest
        'time step, so that route can be inferred for modelling the progression
        'from E to I (weighting of stage scheduled)
        CountNormal = 0
        CountHI = 0

        'Set up the number of normal/HI infectious based on proportion HI
        Dim i As Integer
        ' A host goes to the normal stack only when the draw exceeds RPhi, so each is HI with
        ' probability RPhi. With RPhi 0 every starting host is normal.
        For i = 1 To CurrentI
            'Decide who's HI. Yes, this is fast enough
            If G_MASTER_RANDOM.NextDouble() > RPhi Then
                StackINI(0) += 1
                CountNormal += 1
            Else
                StackIHI(0) += 1
                CountHI += 1
                ' Under HIModel 1, attenuation starts as soon as any starting host is HI.
                If HIModel = 1 Then Factor = RRho
            End If
        Next

        'Reset sim results variables
        ExtInfCnt = 0
        TransCnt = 0
        TimeToFirstFadeout = -1.0
        TimeToExtinction = -1.0
        MaxI = CurrentI
        TimeToMaxI = 0.0

        'Initialize the probability stacks
        Dim StackDimension As Integer = 6 + (EStages * 2) + (IStages * 4) + 2
        ' Each step fills 5 + 2*EStages + 4*IStages slots, three fewer than StackDimension. For
        ' example, EStages 3 and IStages 2 give 22 slots, and indices 19 to 21 stay zero. Those
        ' slots add nothing to TotalRate and the dispatch never tests them.
        StepProb = New Double(StackDimension - 1) {}

        ' Written only after InitializeDebug. Flush pushes the header into the file before the run
        ' starts.
        If bWriteDebug Then

            DebugSW.WriteLine("PARAMETERS AND INITIAL CONDITIONS")
            DebugSW.WriteLine("")
            DebugSW.WriteLine("Birth rate: " & RBirth)
            DebugSW.WriteLine("Death rate: " & RDeath)
            DebugSW.WriteLine("Beta rate: " & RBeta)
            DebugSW.WriteLine("Exp rate: " & RExposure)
            DebugSW.WriteLine("Inf rate: " & RInfection)
            DebugSW.WriteLine("Proportion HI: " & RPhi)
            DebugSW.WriteLine("Start S: " & CurrentS)
            DebugSW.WriteLine("Start E: " & CurrentE)
            DebugSW.WriteLine("Start I: " & CurrentI)
            DebugSW.WriteLine("E Stages: " & EStages)
            DebugSW.WriteLine("I Stages: " & IStages)
            DebugSW.WriteLine("External infection: " & RExternalInfection)
            DebugSW.WriteLine("")
            DebugSW.Flush()
            DebugSW.Close() : bWriteDebug = False

        End If

        Try

            ' Each pass is one event. Rebuild every rate from the current counts, draw the waiting
            ' time from their sum, then pick one event with probability proportional to its rate.
            ' Transmission is frequency dependent: with Factor 1, beta 0.3, S 90, I 10 and N 100
            ' its rate is 0.3*90*10/100 = 2.7.
            Do

                'Get the stack of equations
                'This could all be put inside the While...End Loop
                '*** BIRTHS ***
                StepProb(0) = (RBirth * CurrentN)
                '*** DEATHS OF S HOSTS ***
                StepProb(1) = CurrentS * RDeath
                '*** TRANSMISSION (INFECTION) ***
                'a Positive frequency dependent transmission
                StepProb(2) = (Factor * RBeta * CurrentS * CurrentI) / CurrentN
                '*** Entering COVERT INFECTION ***
                StepProb(3) = RExternalInfection
                Dim k, j As Integer
                j = 4
                For k = 0 To (EStages - 2)
                    ' Each stage rate is multiplied by the stage count, so the whole E period
                    ' keeps mean 1/RExposure. With RExposure 0.5 and 4 stages, each stage runs at
                    ' 2 per host, a mean of 0.5 each and 2 in all.
                    StepProb(j) = RExposure * EStages * StackE(k)
                    j += 1
                Next
                ' The exit from the last E stage is split so the normal share gets 1 - RPhi of the
                ' stage rate and the HI share RPhi. Together the two equal the plain stage rate.
                StepProb(j) = (1 - RPhi) * RExposure * EStages * StackE(EStages - 1)
                j += 1
                StepProb(j) = RPhi * RExposure * EStages * StackE(EStages - 1)
                j += 1
                For k = 0 To (EStages - 1)
                    StepProb(j) = RDeath * StackE(k)
                    j += 1
                Next
                For k = 0 To (IStages - 1)
                    StepProb(j) = RInfection * IStages * StackINI(k)
                    j += 1
                Next
                For k = 0 To (IStages - 1)
                    StepProb(j) = RDeath * StackINI(k)
                    j += 1
                Next
                For k = 0 To (IStages - 1)
                    StepProb(j) = RInfectionHI * IStages * StackIHI(k)
                    j += 1
                Next
                For k = 0 To (IStages - 1)
                    StepProb(j) = RDeath * StackIHI(k)
                    j += 1
                Next

                'Calc the sum of reactions
                TotalRate = 0.0
                For j = 0 To StackDimension - 1
                    TotalRate = TotalRate + StepProb(j)
                Next

                ' A zero total means no event can happen. Since RExternalInfection is added every
                ' step, this needs that rate to be zero as well.
                If TotalRate = 0 Then Exit Do

                'Normalize here
                For j = 0 To StackDimension - 1
                    StepProb(j) = StepProb(j) / TotalRate
                Next

                'Set up the conditional stack 
                'Stack probabilities
                ReDim CondProb(StackDimension - 1)
                ' CondProb holds running sums of the normalized rates, so the last used slot is
                ' about 1. A uniform draw then picks slot j with probability StepProb(j). For
                ' example, rates 1, 3 and 4 give 0.125, 0.5 and 1.
                CondProb(0) = StepProb(0)
                For j = 1 To StackDimension - 1
                    CondProb(j) = CondProb(j - 1) + StepProb(j)
                Next

                'Get sim time - negative exp dist sampling
                IQ = myRandomExp.NextValue(1 / TotalRate)
                ' 1/TotalRate is the mean waiting time when events occur at TotalRate in all;
                ' TotalRate 4 gives a mean step of 0.25. CurrentTime is a local, so it starts at 0
                ' each call.
                CurrentTime = CurrentTime + IQ
                'This spits out the i to process (there is only one event in this
                'timestep)

                'Get the random number
                RandomNumber = G_MASTER_RANDOM.NextDouble()

                'Deal with the stuff from the stack.
                '1.	Create a host-->Ns.
                If RandomNumber <= CondProb(0) Then

                    CurrentS += 1
                    CurrentN += 1
                    '2.	Natural/non-disease death of S-->Ns
                ElseIf RandomNumber <= CondProb(1) Then

                    CurrentS -= 1
                    CurrentN -= 1
                    '3.	Normal Transmission Event-->Es()
                ElseIf RandomNumber <= CondProb(2) Then

                    CurrentS -= 1
                    CurrentE += 1
                    StackE(0) += 1
                    TransCnt += 1
                    '4. Periodic or Continuous Input of Covert Infection
                ElseIf RandomNumber <= CondProb(3) Then

                    ' An external infection adds a new normal infectious host from outside instead
                    ' of converting a susceptible, so N grows. It is not counted in CountNormal.
                    StackINI(0) += 1
                    CurrentI += 1
                    CurrentN += 1
                    ExtInfCnt += 1
                    If CurrentI > MaxI Then 'There can be I hosts to start with that population goes up quickly
                        MaxI = CurrentI
                        TimeToMaxI = CurrentTime
                    End If
                    '5.	Transition from E1 to E2, E2 to e3, E3 to E4: Etoe
                    'This one is done with a fixed rate of progression
                    'through stages from each E and I Class
                Else

                    '*** EXPOSED STAGES ***
                    j = 4 'j represents a point in the stack
                    '11.	E Sub-dwelling stage
                    For k = 0 To EStages - 2 'Sub-dwelling stage
                        ' j advances by one slot per test whether or not it matches, so it must
                        ' track the fill order slot for slot. GoTo ExitFor ends the dispatch after
                        ' the single event of this step.
                        If RandomNumber <= CondProb(j) Then

                            StackE(k) -= 1
                            StackE(k + 1) += 1
                            GoTo ExitFor
                        End If
                        j = j + 1
                    Next
                    '12.	Transition from e4 to i1: Ee4toIstage1
                    If RandomNumber <= CondProb(j) Then

                        StackE(EStages - 1) -= 1
                        StackINI(0) += 1
                        CurrentE -= 1
                        CurrentI += 1 'Rpe is part of the probability of a specific strain/stage
                        If CurrentI > MaxI Then 'There can be I hosts to start with that population goes up quickly
                            MaxI = CurrentI
                            TimeToMaxI = CurrentTime
                        End If
                        CountNormal += 1
                    Else
                        j = j + 1
                        'Ee4toHIstage1
                        'Exposed to same stage HI infectious
                        If RandomNumber <= CondProb(j) Then

                            StackE(EStages - 1) -= 1
                            StackIHI(0) += 1
                            CurrentE -= 1
                            CurrentI += 1
                            If CurrentI > MaxI Then
                                MaxI = CurrentI
                                TimeToMaxI = CurrentTime
                            End If
                            CountHI += 1
                            ' Under HIModel 1, attenuation starts when a host enters HI I. The
                            ' Factor = 1.0 test stops it being set again while already active.
                            If HIModel = 1 Then
                                'HI modifier (always resets)
                                If Factor = 1.0 Then Factor = RRho
                            End If
                        Else
                            '14.	Natural/non-disease related deaths of Es
                            j = j + 1
                            For k = 0 To EStages - 1
                                If RandomNumber <= CondProb(j) Then

                                    StackE(k) -= 1
                                    CurrentE -= 1
                                    CurrentN -= 1
                                    GoTo ExitFor
                                End If
                                j = j + 1
                            Next
                            '*** Main Infectious Stage (Subdwelling) ***
                            '15.	Transition from Ii to Ii+1: Ii sub-dwelling stages- only traverse1 stage/gamma stage i
                            '16.	If IHI transform same way
                            For k = 0 To (IStages - 2)
                                If RandomNumber <= CondProb(j) Then

                                    StackINI(k) -= 1
                                    StackINI(k + 1) += 1
                                    GoTo ExitFor
                                End If
                                j = j + 1
                            Next
                            If RandomNumber <= CondProb(j) Then

                                StackINI(IStages - 1) -= 1
                                CurrentI -= 1
                                CurrentN -= 1 'recycling active transmitters

                            Else
                                j = j + 1
                                '18.	Natural/non-disease related deaths of Inormal
                                For k = 0 To (IStages - 1)
                                    If RandomNumber <= CondProb(j) Then

                                        StackINI(k) -= 1
                                        CurrentI -= 1
                                        CurrentN -= 1
                                        GoTo ExitFor
                                    End If
                                    j = j + 1
                                Next
                                '19.	Transition from IHI_i to IHI_i+1: IHI --> IHI
                                '*** Main HI Infectious Stage ***
                                For k = 0 To (IStages - 2)
                                    If RandomNumber <= CondProb(j) Then

                                        StackIHI(k) -= 1
                                        StackIHI(k + 1) += 1
                                        If k = 0 Then
                                            'HI modifier
                                            If HIModel = 2 Then
                                                'HI modifier (always resets)
                                                If Factor = 1.0 Then Factor = RRho
                                            End If
                                        End If
                                        If k = 1 Then
                                            If HIModel = 3 Then
                                                'HI modifier (always resets)
                                                If Factor = 1.0 Then Factor = RRho
                                            End If
                                        End If
                                        GoTo ExitFor
                                    End If
                                    j = j + 1
                                Next
                                '20.	Transition from IHI_last to Recovered (remove from population): IHI --> R
                                If RandomNumber <= CondProb(j) Then

                                    StackIHI(IStages - 1) -= 1
                                    CurrentI -= 1
                                    CurrentN -= 1 'recycling active transmitters
                                    ' HIModel 4 attenuates when an HI host leaves its last stage.
                                    ' HIModel 5 does so only when CountHI is exactly 2 at that
                                    ' moment. Since CountHI never falls, that holds only while
                                    ' exactly two hosts have entered HI in this run.
                                    If HIModel = 4 Then
                                        If Factor = 1.0 Then Factor = RRho
                                    ElseIf HIModel = 5 Then
                                        If Factor = 1.0 Then
                                            If CountHI = 2 Then Factor = RRho
                                        End If
                                    End If
                                Else
                                    '21.	Natural/non-disease related deaths of IHI_i
                                    j = j + 1
                                    For k = 0 To (IStages - 1)
                                        If RandomNumber <= CondProb(j) Then

                                            StackIHI(k) -= 1
                                            CurrentI -= 1
                                            CurrentN -= 1
                                            ' Exit For reaches ExitFor as well, because nothing
                                            ' follows this loop in the dispatch.
                                            Exit For
                                        End If
                                        j = j + 1
                                    Next
                                End If
                            End If
                        End If
                    End If
                End If
ExitFor:

                SimulationTime += 1
                If (Factor = RRho) Then
                    If CurrentI = 0 Then Factor = 1.0
                End If

                If TimeToFirstFadeout = -1.0 Then
                    ' The run stops at the first moment with no exposed or infectious host.
                    ' Reintroduction by external infection after that point is not followed.
                    If CurrentE = 0 And CurrentI = 0 Then
                        TimeToFirstFadeout = CurrentTime
                        If CurrentN = 0 Then TimeToExtinction = CurrentTime
                        Exit Do
                    End If
                End If
                If TimeToExtinction = -1.0 Then
                    If CurrentN = 0 Then
                        TimeToExtinction = CurrentTime
                        Exit Do
                    End If
                End If

            Loop
            Return SimulationTime

        Catch ex As Exception
            ' After an error the function ends without a Return, so the caller gets 0.
            ShowErrorMessage(ex)
        End Try

    End Function

    ''' <summary>
    ''' Method to calculate realizations of the SEIIV model until extinction
    ''' </summary>
    ''' <returns>The number of transmissions (from S to E) in the simulation run</returns>
    ''' <remarks>Method to calculate realizations of the SEIIV model until extinction. The 
    ''' function returns the number of transmissions in the sim until fade out. Adapated from the algorithm 
    ''' 1 in Renshaw (1991)</remarks>
    Friend Function CalculateR0(Optional ByVal HIModel As Integer = 0, Optional ByVal TransModel As Integer = 1) As Integer

        Dim StepProb() As Double
        Dim CondProb() As Double
        Dim StackE() As Integer
        Dim StackINI() As Integer
        Dim StackIHI() As Integer
        Dim CurrentTime As Double
        Dim RandomNumber As Double
        Dim TotalRate As Double
        Dim IQ As Double
        Dim Factor As Double = 1.0 'attenutation factor
        Dim RealizationsR0Test As String = ""
        Dim SimulationTime As Long = 0
        Dim myRandomExp As New GardaTia.RENVILIA.Math.Exponential(1.0)

        'Initialize stacks
        StackE = New Integer(EStages - 1) {}
        StackINI = New Integer(IStages - 1) {}
        StackIHI = New Integer(IStages - 1) {}
        StackE(0) = CurrentE
        StackINI(0) = 0
        StackIHI(0) = 0

        'Count refers to how many new HI or NI were created on the latest
        'time step, so that route can be inferred for modelling the progression
        'from E to I (weighting of stage scheduled)
        CountNormal = 0
        CountHI = 0

        'Set up the number of normal/HI infectious based on proportion HI
        Dim i As Integer
        For i = 1 To CurrentI
            'Decide who's HI. Yes, this is fast enough
            If G_MASTER_RANDOM.NextDouble() > RPhi Then
                StackINI(0) += 1
                CountNormal += 1
            Else
                StackIHI(0) += 1
                CountHI += 1
                If HIModel = 1 Then Factor = RRho
            End If
        Next

        'Reset sim results variables
        TimeToFirstFadeout = -1.0
        TimeToExtinction = -1.0
        MaxI = CurrentI
        TimeToMaxI = 0.0
        ExtInfCnt = 0
        TransCnt = 0

        'Initialize the probability stacks
        Dim StackDimension As Integer = 6 + (EStages * 2) + (IStages * 4) + 2
        StepProb = New Double(StackDimension - 1) {}

        Try

            Do

                'Get the stack of equations
                'This could all be put inside the While...End Loop
                '*** BIRTHS ***
                StepProb(0) = (RBirth * CurrentN)
                '*** DEATHS OF S HOSTS ***
                StepProb(1) = CurrentS * RDeath
                '*** TRANSMISSION (INFECTION) ***
                'a Positive frequency dependent transmission
                StepProb(2) = (Factor * RBeta * CurrentS * CurrentI) / CurrentN
                '*** Entering COVERT INFECTION ***
                StepProb(3) = RExternalInfection
                Dim k, j As Integer
                ' The slot order must match the dispatch below, as in Calculate.
                j = 4
                For k = 0 To (EStages - 2)
                    StepProb(j) = RExposure * EStages * StackE(k)
                    j += 1
                Next
                StepProb(j) = (1 - RPhi) * RExposure * EStages * StackE(EStages - 1)
                j += 1
                StepProb(j) = RPhi * RExposure * EStages * StackE(EStages - 1)
                j += 1
                For k = 0 To (EStages - 1)
                    StepProb(j) = RDeath * StackE(k)
                    j += 1
                Next
                For k = 0 To (IStages - 1)
                    StepProb(j) = RInfection * IStages * StackINI(k)
                    j += 1
                Next
                For k = 0 To (IStages - 1)
                    StepProb(j) = RDeath * StackINI(k)
                    j += 1
                Next
                For k = 0 To (IStages - 1)
                    StepProb(j) = RInfectionHI * IStages * StackIHI(k)
                    j += 1
                Next
                For k = 0 To (IStages - 1)
                    StepProb(j) = RDeath * StackIHI(k)
                    j += 1
                Next

                'Calc the sum of reactions
                TotalRate = 0.0
                For j = 0 To StackDimension - 1
                    TotalRate = TotalRate + StepProb(j)
                Next

                If TotalRate = 0 Then Exit Do

                'Normalize here
                For j = 0 To StackDimension - 1
                    StepProb(j) = StepProb(j) / TotalRate
                Next

                'Set up the conditional stack 
                'Stack probabilities
                ReDim CondProb(StackDimension - 1)
                CondProb(0) = StepProb(0)
                For j = 1 To StackDimension - 1
                    CondProb(j) = CondProb(j - 1) + StepProb(j)
                Next

                'Get sim time - negative exp dist sampling
                IQ = myRandomExp.NextValue(1 / TotalRate)
                CurrentTime = CurrentTime + IQ
                'This spits out the i to process (there is only one event in this
                'timestep)

                'Get the random number
                RandomNumber = G_MASTER_RANDOM.NextDouble()

                'Deal with the stuff from the stack.
                '1.	Create a host-->Ns.
                If RandomNumber <= CondProb(0) Then

                    CurrentS += 1
                    CurrentN += 1
                    '2.	Natural/non-disease death of S-->Ns
                ElseIf RandomNumber <= CondProb(1) Then

                    CurrentS -= 1
                    CurrentN -= 1
                    '3.	Normal Transmission Event-->Es()
                ElseIf RandomNumber <= CondProb(2) Then

                    CurrentS -= 1
                    CurrentE += 1
                    StackE(0) += 1
                    TransCnt += 1
                    '4. Periodic or Continuous Input of Covert Infection
                ElseIf RandomNumber <= CondProb(3) Then

                    StackINI(0) += 1
                    CurrentI += 1
                    CurrentN += 1
                    ExtInfCnt += 1
                    If CurrentI > MaxI Then 'There can be I hosts to start with that population goes up quickly
                        MaxI = CurrentI
                        TimeToMaxI = CurrentTime
                    End If
                    '5.	Transition from E1 to E2, E2 to e3, E3 to E4: Etoe
                    'This one is done with a fixed rate of progression
                    'through stages from each E and I Class
                Else

                    '*** EXPOSED STAGES ***
                    j = 4 'j represents a point in the stack
                    '11.	E Sub-dwelling stage
                    For k = 0 To EStages - 2 'Sub-dwelling stage
                        If RandomNumber <= CondProb(j) Then

                            StackE(k) -= 1
                            StackE(k + 1) += 1
                            GoTo ExitFor
                        End If
                        j = j + 1
                    Next
                    '12.	Transition from e4 to i1: Ee4toIstage1
                    If RandomNumber <= CondProb(j) Then

                        StackE(EStages - 1) -= 1
                        StackINI(0) += 1
                        CurrentE -= 1
                        CurrentI += 1 'Rpe is part of the probability of a specific strain/stage
                        If CurrentI > MaxI Then 'There can be I hosts to start with that population goes up quickly
                            MaxI = CurrentI
                            TimeToMaxI = CurrentTime
                        End If
                        CountNormal += 1
                    Else
                        j = j + 1
                        'Ee4toHIstage1
                        'Exposed to same stage HI infectious
                        If RandomNumber <= CondProb(j) Then

                            StackE(EStages - 1) -= 1
                            StackIHI(0) += 1
                            CurrentE -= 1
                            CurrentI += 1
                            If CurrentI > MaxI Then
                                MaxI = CurrentI
                                TimeToMaxI = CurrentTime
                            End If
                            CountHI += 1
                            If HIModel = 1 Then
                                'HI modifier (always resets)
                                If Factor = 1.0 Then Factor = RRho
                            End If
                        Else
                            '14.	Natural/non-disease related deaths of Es
                            j = j + 1
                            For k = 0 To EStages - 1
                                If RandomNumber <= CondProb(j) Then

                                    StackE(k) -= 1
                                    CurrentE -= 1
                                    CurrentN -= 1
                                    GoTo ExitFor
                                End If
                                j = j + 1
                            Next
                            '*** Main Infectious Stage (Subdwelling) ***
                            '15.	Transition from Ii to Ii+1: Ii sub-dwelling stages- only traverse1 stage/gamma stage i
                            '16.	If IHI transform same way
                            For k = 0 To (IStages - 2)
                                If RandomNumber <= CondProb(j) Then

                                    StackINI(k) -= 1
                                    StackINI(k + 1) += 1
                                    GoTo ExitFor
                                End If
                                j = j + 1
                            Next
                            If RandomNumber <= CondProb(j) Then

                                ' Returning here ends the run on the first removal, so
                                ' TimeToFirstFadeout and TimeToExtinction stay at -1 on this path.
                                StackINI(IStages - 1) -= 1
                                CurrentI -= 1
                                CurrentN -= 1 'recycling active transmitters
                                Return TransCnt

                            Else
                                j = j + 1
                                '18.	Natural/non-disease related deaths of Inormal
                                For k = 0 To (IStages - 1)
                                    If RandomNumber <= CondProb(j) Then

                                        StackINI(k) -= 1
                                        CurrentI -= 1
                                        CurrentN -= 1
                                        Return TransCnt
                                    End If
                                    j = j + 1
                                Next
                                '19.	Transition from IHI_i to IHI_i+1: IHI --> IHI
                                '*** Main HI Infectious Stage ***
                                For k = 0 To (IStages - 2)
                                    If RandomNumber <= CondProb(j) Then

                                        StackIHI(k) -= 1
                                        StackIHI(k + 1) += 1
                                        If k = 0 Then
                                            'HI modifier
                                            If HIModel = 2 Then
                                                'HI modifier (always resets)
                                                If Factor = 1.0 Then Factor = RRho
                                            End If
                                        End If
                                        If k = 1 Then
                                            If HIModel = 3 Then
                                                'HI modifier (always resets)
                                                If Factor = 1.0 Then Factor = RRho
                                            End If
                                        End If
                                        GoTo ExitFor
                                    End If
                                    j = j + 1
                                Next
                                '20.	Transition from IHI_last to Recovered (remove from population): IHI --> R
                                If RandomNumber <= CondProb(j) Then

                                    ' Returning here means HIModel 4 and 5 have no effect in this
                                    ' method, since Factor would change only after an HI host
                                    ' leaves its last stage.
                                    StackIHI(IStages - 1) -= 1
                                    CurrentI -= 1
                                    CurrentN -= 1 'recycling active transmitters
                                    Return TransCnt
                                Else
                                    '21.	Natural/non-disease related deaths of IHI_i
                                    j = j + 1
                                    For k = 0 To (IStages - 1)
                                        If RandomNumber <= CondProb(j) Then

                                            StackIHI(k) -= 1
                                            CurrentI -= 1
                                            CurrentN -= 1
                                            Return TransCnt
                                        End If
                                        j = j + 1
                                    Next
                                End If
                            End If
                        End If
                    End If
                End If
ExitFor:

                SimulationTime += 1
                If (Factor = RRho) Then
                    If CurrentI = 0 Then Factor = 1.0
                End If

                If TimeToFirstFadeout = -1.0 Then
                    If CurrentE = 0 And CurrentI = 0 Then
                        TimeToFirstFadeout = CurrentTime
                        Exit Do
                    End If
                End If
                If TimeToExtinction = -1.0 Then
                    If CurrentN = 0 Then
                        TimeToExtinction = CurrentTime
                        Exit Do
                    End If
                End If

            Loop
            ' Reached only if fade-out or a zero total rate came before any infectious host was
            ' removed.
            Return TransCnt

        Catch ex As Exception
            ' After an error the function ends without a Return, so the caller gets 0.
            ShowErrorMessage(ex)
        End Try

    End Function

End Class
End Namespace
