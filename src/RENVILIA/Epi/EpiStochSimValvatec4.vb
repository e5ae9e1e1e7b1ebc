Namespace RENVILIA.Epi
Friend Class EpiStochSimValvatec4
    Inherits BTProgressMonitor

    Private SimEndTime As Double            'Duration of simulation in units of time
    Private SimStepTime As Double           'Duration of simulation time step in units of time
    Private TimeSeriesSteps As Integer      'Integer number of time steps in the simulation

    Private CurrentS, CurrentE, CurrentI, CurrentN As Integer 'Variables to hold the current population values

    Private TimeSeriesS() As Integer        'Time series of S population
    Private TimeSeriesE() As Integer        'Time series of E population
    Private TimeSeriesI() As Integer        'Time series of I population
    Private TimeSeriesN() As Integer        'Time series of N population
    Private TimeSeriesT() As Double         'Time series of times
    Private TimeSeriesP() As Byte           'Time series of ((Pe or PI') > 0)

    Private EStages As Integer = 1          'Number of exposed stages
    Private IStages As Integer = 1          'Number of infectious stages
    Private RBirth As Double                'Birth rate
    Private RDeath As Double                'Death rate
    Private RExposure As Double             'Exposure rate
    Private RInfection As Double            'Infection rate
    Private RBeta As Double                 'Transmissibility rate
    Private PropImmune As Double            'Proportion immune
    Private CountNormal As Integer          'Running average count of E->I/I+1
    Private CountImmune As Integer          'Running average count of E->R/I-1
    Private RExternalInfection As Double    'Rate of external infection, if non-0

    Private ExtInfCnt As Integer            'Count of external infection events
    Private TransCnt As Integer             'Count of transmission events (S->E)
    Private TimeToMaxI As Double            'Time to maximum I
    Private MaxI As Integer                 'Maximum value of I
    Private DebugFS As System.IO.FileStream 'Debug file object
    Private DebugSW As System.IO.StreamWriter   'debug file object
    Private bWriteDebug As Boolean = False
    Private TimeToFirstFadeout As Double = -1   'First time the system reaches a state in which there are no E or I individuals 
    Private TimeToExtinction As Double = -1     'First time the population reaches its disease-free equilibrium (N=0)

    Private sOutFile As String = ""

    'The constructor 
    Friend Sub New(ByVal SimulationDuration As Double, ByVal SimulationStepTime As Double)
        'Set the simulation time parameters
        SimEndTime = SimulationDuration
        SimStepTime = SimulationStepTime
        'Set the number of abundance time series
        TimeSeriesSteps = Int(SimulationDuration / SimulationStepTime)
        'Size the time series and set the time series values
        ReDim TimeSeriesS(TimeSeriesSteps), TimeSeriesE(TimeSeriesSteps), TimeSeriesI(TimeSeriesSteps)
        ReDim TimeSeriesN(TimeSeriesSteps), TimeSeriesT(TimeSeriesSteps), TimeSeriesP(TimeSeriesSteps)
        ' Index 0 keeps its default time of 0.
        For Ts As Integer = 1 To TimeSeriesSteps
            TimeSeriesT(Ts) = Ts * SimStepTime
        Next
    End Sub

    Friend Sub InitializePopulation(ByVal NS As Integer, ByVal NE As Integer, ByVal NI As Integer)
        'Set the current population values for S, E and I
        CurrentS = NS
        CurrentE = NE
        CurrentI = NI
        CurrentN = CurrentS + CurrentE + CurrentI

    End Sub
    Friend Sub InitializeRates(ByVal Birth As Double, ByVal Death As Double, ByVal Exposure As Double, _
            ByVal Infectious As Double, ByVal Beta As Double, ByVal ProportionImmune As Double, _
            Optional ByVal ExternalInfection As Double = 0.0)
        'Set the initial rate values
        RBirth = Birth
        RDeath = Death
        RExposure = Exposure
        RInfection = Infectious
        RBeta = Beta
        PropImmune = ProportionImmune
        RExternalInfection = ExternalInfection
    End Sub
    Friend Sub SetNStages(ByVal StagesE As Integer, ByVal StagesI As Integer)
        'Set the number of stages for E and I
        EStages = StagesE
        IStages = StagesI
    End Sub
    Friend Sub InitializeDebug(ByVal DebugFile As String)
        'Set the flag to initialize and write debug information, and set the name of the debug file
        bWriteDebug = True
        ' FileMode.Create overwrites any existing file of the same name.
        DebugFS = New System.IO.FileStream(DebugFile, IO.FileMode.Create)
        DebugSW = New IO.StreamWriter(DebugFS)
    End Sub
    Friend Sub SetOutputFile(ByVal FilePath As String)
        'Set the output file name
        sOutFile = FilePath
    End Sub
    Friend ReadOnly Property SimulationTimeSeriesS() As Integer()
        'Return the S time series
        Get
            Return TimeSeriesS
        End Get
    End Property
    Friend ReadOnly Property SimulationTimeSeriesE() As Integer()
        'Return the E time series
        Get
            Return TimeSeriesE
        End Get
    End Property
    Friend ReadOnly Property SimulationTimeSeriesI() As Integer()
        'Return the I time series
        Get
            Return TimeSeriesI
        End Get
    End Property
    Friend ReadOnly Property SimulationTimeSeriesN() As Integer()
        'Return the N time series
        Get
            Return TimeSeriesN
        End Get
    End Property
    Friend ReadOnly Property SimulationTimeSeriesT() As Double()
        'Return the T time series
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
        'Return the time when the population first reaches an integration-free state in which
        'there are no individuals in the E or I classes
        Get
            Return TimeToFirstFadeout
        End Get
    End Property
    Friend ReadOnly Property SimulationTimeToExtinction() As Double
        'Return the time when the population first reaches an equilibrium of N=0
        Get
            Return TimeToExtinction
        End Get
    End Property
    Friend ReadOnly Property NumberNormalInfectious() As Integer
        'Return the number of exposed that go normal infectious
        Get
            Return CountNormal
        End Get
    End Property
    Friend ReadOnly Property NumberImmune() As Integer
        'Return the number of exposed that go immune
        Get
            Return CountImmune
        End Get
    End Property
    Friend ReadOnly Property SimulationExternalInfectionCount() As Integer
        'Return the count of external infection events
        Get
            Return ExtInfCnt
        End Get
    End Property
    Friend ReadOnly Property SimulationTransmissionCount() As Integer
        'Return the count of transmission events (S->E events)
        Get
            Return TransCnt
        End Get
    End Property
    Friend ReadOnly Property SimulationTimeToMaxInfectious() As Double
        'Return the time to the maximum number of I individuals
        Get
            Return TimeToMaxI
        End Get
    End Property
    Friend ReadOnly Property SimulationMaximumInfectious() As Integer
        Get
            Return MaxI
        End Get
    End Property
    Friend Function Calculate2() As Long
        'Perform the Gillespie algorithm with stage classes
        Dim Events, t, tot, u As Double, i, j As Integer, LastWriteTS As Integer = 0, J0 As Integer
        ' Immune individuals are counted only inside this run. They add to the immune death rate
        ' but are not part of CurrentN from the start.
        Dim CurrentR As Integer     'Number of immune individuals

        Dim x As New Math.Exponential(1)
        Dim [Event] As String = "", EventCount As Long = 0     'String variable to hold event info
        ' These arrays are sized from the stage counts when the run starts, so SetNStages must be
        ' called before Calculate2. Both counts must be at least 1, because the last stage is
        ' indexed as Stages - 1.
        Dim ECIC(EStages - 1), ECII(IStages - 1) As Integer


        'Set the initial values of the time series to the initial values of the populations
        TimeSeriesS(0) = CurrentS
        TimeSeriesE(0) = CurrentE
        TimeSeriesI(0) = CurrentI
        TimeSeriesN(0) = CurrentS + CurrentE + CurrentI
        'Set the initial values of the exposed and infectious classes
        ECIC(0) = CurrentE
        ECII(0) = CurrentI
        'Set the initial values of the states of interest (if not in default states)
        TimeToFirstFadeout = -1
        TimeToExtinction = -1
        MaxI = CurrentI
        TimeToMaxI = 0
        'Cycle through the stages until I is 0 and the simulation ends.
        Dim N As Integer = 5 + (EStages * 2) + (IStages * 2) + 2
        Dim Probs(N - 1) As Double

        'Initialize the debug file with the initial parameters and conditions
        If bWriteDebug Then
            DebugSW.WriteLine("PARAMETERS AND INITIAL CONDITIONS")
            DebugSW.WriteLine("")
            DebugSW.WriteLine("Birth rate: " & RBirth)
            DebugSW.WriteLine("Death rate: " & RDeath)
            DebugSW.WriteLine("Beta rate: " & RBeta)
            DebugSW.WriteLine("Exp rate: " & RExposure)
            DebugSW.WriteLine("Inf rate: " & RInfection)
            DebugSW.WriteLine("Proportion immune: " & PropImmune)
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
        Try
            Do While t <= SimEndTime
                Probs(0) = RBirth * CurrentN                    'Birth rate * total population
                Probs(1) = CurrentS * RDeath                    'Human death rate * uninfected humans
                Probs(2) = RBeta * CurrentS * CurrentI
                Probs(3) = RExternalInfection
                'Account for exposed stages
                J = 4
                For i = 0 To EStages - 2
                    ' Each stage runs at EStages times the exposure rate, so the total time spent
                    ' in E keeps mean 1 / RExposure however many stages there are. Example:
                    ' RExposure 0.5 and 4 stages gives each stage rate 2 and mean 0.5, so the
                    ' total mean is 2.
                    Probs(J) = RExposure * EStages * ECIC(i)
                    J = J + 1
                Next
                ' Only the last exposed stage leaves E. PropImmune splits its outflow between
                ' infection and immunity, so it should lie in 0 to 1 to keep both rates
                ' non-negative.
                Probs(J) = (1 - PropImmune) * RExposure * EStages * ECIC(EStages - 1)
                J = J + 1
                Probs(J) = PropImmune * RExposure * EStages * ECIC(EStages - 1)
                J = J + 1
                For i = 0 To EStages - 1
                    Probs(J) = RDeath * ECIC(i)
                    J = J + 1
                Next
                'Account for infectious stages
                For i = 0 To IStages - 1
                    ' Scaling by IStages keeps the mean total infectious period at 1 / RInfection
                    ' for any number of stages.
                    Probs(J) = RInfection * IStages * ECII(i)
                    J = J + 1
                Next
                For i = 0 To IStages - 1
                    Probs(J) = RDeath * ECII(i)
                    J = J + 1
                Next
                Probs(J) = RDeath * CurrentR
                J = J + 1
                'Now calculate the sum of the probabilities
                tot = 0.0
                For j = 0 To N - 1
                    tot += Probs(j)
                Next
                'Now calculate the cumulative sums
                If tot = 0 Then 'Everybody's dead, Dave
                    For i = LastWriteTS + 1 To TimeSeriesSteps
                        TimeSeriesS(i) = CurrentS
                        TimeSeriesE(i) = CurrentE
                        TimeSeriesI(i) = CurrentI
                        TimeSeriesN(i) = CurrentS + CurrentE + CurrentI
                        If CurrentE + CurrentI > 0 Then TimeSeriesP(i) = 1
                    Next
                    Exit Do
                End If
                'Normalize the probabilities
                For j = 0 To N - 1
                    Probs(j) /= tot
                Next
                Dim CumProbs(N - 1) As Double
                CumProbs(0) = Probs(0)
                For j = 1 To N - 1
                    CumProbs(j) = CumProbs(j - 1) + Probs(j)
                Next
                'Draw the interval from an exponential distribution
                Events = x.NextValue(1.0 / tot)
                t += Events
                ' Exiting here keeps the index inside the arrays, which only go up to
                ' TimeSeriesSteps.
                If Int(t / SimStepTime) > TimeSeriesSteps Then
                    For i = LastWriteTS + 1 To TimeSeriesSteps
                        TimeSeriesS(i) = CurrentS
                        TimeSeriesE(i) = CurrentE
                        TimeSeriesI(i) = CurrentI
                        TimeSeriesN(i) = CurrentS + CurrentE + CurrentI
                        If CurrentE + CurrentI > 0 Then TimeSeriesP(i) = 1
                    Next
                    Exit Do
                Else
                    ' J, the index used to build Probs, and j, the summing index, are one variable
                    ' because Visual Basic ignores case. Here it is reused as the time-series
                    ' step, so it must not be relied on to still hold the Probs count.
                    J = Int(t / SimStepTime)
                    TimeSeriesS(J) = CurrentS
                    TimeSeriesE(J) = CurrentE
                    TimeSeriesI(J) = CurrentI
                    TimeSeriesN(J) = CurrentS + CurrentE + CurrentI
                    ' The flag is only ever set to 1 and never cleared, so a step marked
                    ' persistent stays marked.
                    If CurrentE + CurrentI > 0 Then TimeSeriesP(J) = 1
                    ' When one interval jumps over several steps, the skipped steps take the same
                    ' state, because nothing changed between events.
                    If J - LastWriteTS > 1 Then
                        For i = LastWriteTS + 1 To J - 1
                            TimeSeriesS(i) = CurrentS
                            TimeSeriesE(i) = CurrentE
                            TimeSeriesI(i) = CurrentI
                            TimeSeriesN(i) = CurrentS + CurrentE + CurrentI
                            If CurrentE + CurrentI > 0 Then TimeSeriesP(i) = 1
                        Next
                    End If
                    LastWriteTS = J
                    If t > SimEndTime Then Exit Do
                End If
                'Determine the event
                u = Initialization.G_MASTER_RANDOM.NextDouble
                'If writing debug information, do so here
                If bWriteDebug Then
                    DebugSW.WriteLine("Prob, CumProb, SUM=" & tot)
                    For j = 0 To N - 1
                        DebugSW.WriteLine(Probs(j) & ", " & CumProbs(j))
                    Next
                    DebugSW.WriteLine("")
                    DebugSW.WriteLine("Time: " & t & ", interval: " & Events & ", current step: " & LastWriteTS)
                    DebugSW.WriteLine("Uniform value: " & u)
                End If
                [Event] = "NO EVENT"
                Select Case True
                    Case u <= CumProbs(0)
                        'Birth
                        CurrentS += 1
                        CurrentN += 1
                        [Event] = "S+1:B"
                    Case u <= CumProbs(1)
                        'Death
                        CurrentS -= 1
                        CurrentN -= 1
                        [Event] = "S-1:D"
                    Case u <= CumProbs(2)
                        'Transmission
                        CurrentS -= 1
                        CurrentE += 1
                        ECIC(0) += 1
                        TransCnt += 1
                        [Event] = "S-1:T"
                    Case u <= CumProbs(3)
                        'External Infection
                        ECII(0) += 1
                        CurrentI += 1
                        CurrentN += 1
                        ExtInfCnt += 1
                        'Check for max I and time to max I
                        If CurrentI > MaxI Then
                            MaxI = CurrentI
                            TimeToMaxI = t
                        End If
                        [Event] = "I+1:ExtInf"
                    Case Else
                        'Now go through the stages
                        J0 = 4
                        For i = 0 To EStages - 2
                            If u <= CumProbs(J0) Then
                                ECIC(i) -= 1
                                ECIC(i + 1) += 1
                                [Event] = "E:" & i + 1 & "-" & i + 2
                                Exit Select
                            End If
                            J0 += 1
                        Next
                        ' The loop above ran to completion without Exit Select, so i now equals
                        ' EStages - 1. ECIC(i) is the last exposed stage, which is the only stage
                        ' that leaves E.
                        If u <= CumProbs(J0) Then
                            'This is an E->I event
                            ECIC(i) -= 1
                            ECII(0) += 1
                            CurrentE -= 1
                            CurrentI += 1
                            'Check for max I and time to max I
                            If CurrentI > MaxI Then
                                MaxI = CurrentI
                                TimeToMaxI = t
                            End If
                            CountNormal += 1
                            [Event] = "E-I"
                        Else

                            'Here is an E->R event
                            J0 += 1
                            If u <= CumProbs(J0) Then
                                ECIC(i) -= 1
                                CurrentR += 1
                                CurrentE -= 1
                                CountImmune += 1
                                [Event] = "E-I"
                            Else
                                J0 += 1
                                For i = 0 To EStages - 1
                                    If u <= CumProbs(J0) Then
                                        'This is an E->D event
                                        ECIC(i) -= 1
                                        CurrentE -= 1
                                        CurrentN -= 1
                                        [Event] = "E-1:D"
                                        Exit Select
                                    End If
                                    J0 += 1
                                Next
                                'Now check the I events
                                For i = 0 To IStages - 2
                                    If u <= CumProbs(J0) Then
                                        ECII(i) -= 1
                                        ECII(i + 1) += 1
                                        [Event] = "I:" & i + 1 & "-" & i + 2
                                        Exit Select
                                    End If
                                    J0 += 1
                                Next
                                ' i equals IStages - 1 after the loop above, so this branch
                                ' removes an individual from the last infectious stage. With
                                ' IStages = 1 the loop is skipped and i is 0.
                                If u <= CumProbs(J0) Then
                                    'This is an I_k->D event
                                    ECII(i) -= 1
                                    CurrentI -= 1
                                    CurrentN -= 1
                                    [Event] = "I-1:DD"
                                Else
                                    'Here is an I->D event
                                    J0 += 1
                                    For i = 0 To IStages - 1
                                        If u <= CumProbs(J0) Then
                                            ECII(i) -= 1
                                            CurrentI -= 1
                                            CurrentN -= 1
                                            [Event] = "I-1:D"
                                            Exit Select
                                        End If
                                        J0 += 1
                                    Next
                                    'Finally, the E immune death event
                                    If u <= CumProbs(J0) Then
                                        CurrentR -= 1
                                        CurrentN -= 1
                                        [Event] = "I-1:D"
                                    Else
                                        J0 += 1
                                    End If
                                End If
                            End If
                        End If
                End Select
                EventCount += 1
                If bWriteDebug Then
                    DebugSW.WriteLine("Event: " & [Event])
                    [Event] = CurrentS & ", " & CurrentE & ", " & CurrentI & ", " & CurrentN
                    DebugSW.WriteLine([Event])
                    DebugSW.Flush()
                End If
                If TimeToFirstFadeout = -1 Then
                    If CurrentE = 0 And CurrentI = 0 Then
                        TimeToFirstFadeout = t
                    End If
                End If
                ' N = 0 ends the run at once, because every rate is then zero except external
                ' infection.
                If TimeToExtinction = -1 Then
                    If CurrentN = 0 Then
                        TimeToExtinction = t
                        Exit Do
                    End If
                End If
            Loop
            ' The debug writer and stream are closed and released here, after the run.
            If bWriteDebug Then
                DebugSW.WriteLine("")
                DebugSW.WriteLine("Time,S,E,I,N")
                For i = 0 To TimeSeriesSteps
                    DebugSW.WriteLine(SimStepTime * i & "," &
                                      TimeSeriesS(i) & ", " &
                                      TimeSeriesE(i) & ", " &
                                      TimeSeriesI(i) & ", " &
                                      TimeSeriesN(i))
                Next
                DebugSW.Flush()
                DebugSW.Close()
                DebugSW = Nothing
                DebugFS.Close()
                DebugFS = Nothing
            End If
            If sOutFile <> "" Then
                ' The output file is written only when a path was set, and FileMode.Create
                ' overwrites any existing file.
                Dim osfs As New System.IO.FileStream(sOutFile, IO.FileMode.Create)
                Dim osw As New System.IO.StreamWriter(osfs)
                osw.WriteLine("Time,S,E,I,N")
                For i = 0 To TimeSeriesSteps
                    osw.WriteLine(SimStepTime * i & "," &
                                      TimeSeriesS(i) & ", " &
                                      TimeSeriesE(i) & ", " &
                                      TimeSeriesI(i) & ", " &
                                      TimeSeriesN(i))
                Next
                osw.Flush()
                osw.Close()
                osw = Nothing
                osfs.Close()
                osfs = Nothing
            End If
            Return EventCount
        Catch ex As Exception
            Initialization.ShowErrorMessage(ex)
        End Try
    End Function
End Class
End Namespace
