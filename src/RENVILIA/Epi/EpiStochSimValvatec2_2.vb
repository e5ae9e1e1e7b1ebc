' Runs one stochastic, event-by-event realisation of an epidemic model with susceptible, exposed
' and infectious classes. The exposed class is split into a normal and a slow incubation chain,
' and both exposed and infectious periods can be divided into several stages. Callers set the
' population, rates, optional stage counts, debug file and output file, then call Calculate2 and
' read the results through the read-only properties. Calculate2 changes the Current counts in
' place. A second call without InitializePopulation therefore starts from the counts the previous
' run ended with.
Namespace RENVILIA.Epi
    Friend Class EpiStochSimValvatec2_2
        Inherits BTProgressMonitor
        '***************************************************
        'Purpose: Calculates (nearly) exact stochastic solution to the epidemiology model described in Keeling and Rohani Fall 2000
        '
        'Inputs: 
        '   CurrentS (CurrentE, CurrentI) - Initial number susceptible (exposed, infected)
        '   EStages, IStages - number of stages to exposed and infected category
        '   RBirth - Combined birth and immigration rate, N = E + I + S
        '   RDeath - Per capita death rate
        '   R(E,I)xposure/Infection - rate of exposure, infection
        '
        'Assuming:
        '   No race conditions of events exactly
        '**************************************************
        Dim CurrentS, CurrentE, CurrentI As Integer
        ''' <summary>
        ''' Every event branch in Calculate2 keeps CurrentN equal to S+E+I. Births and external
        ''' infections add one, deaths and removals from the last infectious stage subtract one, and
        ''' moves between classes leave it unchanged.
        ''' </summary>
        Dim CurrentN As Integer
        ''' <summary>
        ''' Both stage counts default to one, which makes each period a single exponential wait.
        ''' Each must be at least one, because Calculate2 sizes its stage arrays 0 To count minus 1
        ''' and writes index 0.
        ''' </summary>
        Dim EStages As Integer = 1, IStages As Integer = 1
        ''' <summary>
        ''' PropSlow splits each new exposure between the normal and slow incubation chains.
        ''' RExposureSlow is the progression rate along the slow chain, as RExposure is for the
        ''' normal one.
        ''' </summary>
        Dim RBirth, RDeath, RExposure, RInfection, RBeta, PropSlow, RExposureSlow As Double
        ''' <summary>
        ''' These tallies, together with ExtInfCnt and TransCnt, are only incremented in Calculate2
        ''' and never reset there, so they add up over repeated calls on the same instance.
        ''' </summary>
        Dim CountNormal, CountSlow As Integer
        Dim RExternalInfection As Double
        Dim ExtInfCnt As Integer
        Dim TransCnt As Integer
        ''' <summary>
        ''' Set to the simulation time of the first event that lifts CurrentI above every earlier
        ''' count in the run. It stays 0 if the starting infectious count is never exceeded.
        ''' </summary>
        Dim TimeToMaxI As Double
        Dim MaxI As Integer
        Dim DebugFS As System.IO.FileStream
        Dim DebugSW As System.IO.StreamWriter
        'Stuff for debug output
        Dim bWriteDebug As Boolean = False
        ''' <summary>
        ''' -1 means "not reached". Calculate2 resets both to -1 at the start and sets each at most
        ''' once per run.
        ''' </summary>
        Private TimeToFirstFadeout As Double = -1
        Private TimeToExtinction As Double = -1
        Private sOutFile As String = ""

        Friend Sub New()
        End Sub

        ''' <summary>
        ''' When Calculate2 builds its stage arrays, all initial exposed go into the first normal
        ''' incubation stage and all initial infectious into the first infectious stage. No slow
        ''' incubators exist at the start.
        ''' </summary>
        Friend Sub InitializePopulation(ByVal NS As Integer, ByVal NE As Integer, ByVal NI As Integer)
            CurrentS = NS
            CurrentE = NE
            CurrentI = NI
            CurrentN = CurrentS + CurrentE + CurrentI
        End Sub
        ''' <summary>
        ''' Rates are stored as given. Birth is multiplied by the whole population, Death is per
        ''' capita in every class, Beta multiplies S times I, and ExternalInfection is a constant
        ''' rate that does not depend on any count.
        ''' </summary>
        Friend Sub InitializeRates(ByVal Birth As Double, ByVal Death As Double, ByVal Exposure As Double, ByVal Infectious As Double, ByVal Beta As Double, ByVal ProportionSlowIncubators As Double, ByVal ExposureSlow As Double, Optional ByVal ExternalInfection As Double = 0)
            RBirth = Birth
            RDeath = Death
            RExposure = Exposure
            RInfection = Infectious
            RBeta = Beta
            PropSlow = ProportionSlowIncubators
            RExposureSlow = ExposureSlow
            RExternalInfection = ExternalInfection
        End Sub
        ''' <summary>
        ''' Takes effect on the next Calculate2, which rebuilds its arrays and event count from
        ''' these values at the start of each run.
        ''' </summary>
        Friend Sub SetNStages(ByVal StagesE As Integer, ByVal StagesI As Integer)
            EStages = StagesE
            IStages = StagesI
        End Sub
        ''' <summary>
        ''' FileMode.Create overwrites any existing file. Once this is set, every later Calculate2
        ''' writes its parameter block to this writer.
        ''' </summary>
        Friend Sub InitializeDebug(ByVal DebugFile As String)
            bWriteDebug = True
            DebugFS = New System.IO.FileStream(DebugFile, IO.FileMode.Create)
            DebugSW = New IO.StreamWriter(DebugFS)
        End Sub
        ''' <summary>
        ''' Used only to name the file written when an event cannot be resolved. The extension is
        ''' dropped and "eventfail.csv" is appended, so "run.txt" becomes "runeventfail.csv".
        ''' </summary>
        Friend Sub SetOutputFile(ByVal FilePath As String)
            sOutFile = FilePath
        End Sub
        ''' <summary>
        ''' Stays -1 when the run ends for another reason, such as all rates being zero or an
        ''' unresolved event.
        ''' </summary>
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
        Friend ReadOnly Property NumberNormalIncubators() As Integer
            Get
                Return CountNormal
            End Get
        End Property
        Friend ReadOnly Property NumberSlowIncubators() As Integer
            Get
                Return CountSlow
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
        Friend Function Calculate2() As Long
            '***************************************************
            'Purpose: Calculates (nearly) exact stochastic solution to the epidemiology model described in Keeling and Rohani Fall 2000
            '
            'Inputs: 
            '   CurrentS (CurrentE, CurrentI) - Initial number susceptible (exposed, infected)
            '   EStages, IStages - number of stages to exposed and infected category
            '   RBirth - Combined birth and immigration rate, N = E + I + S
            '   RDeath - Per capita death rate
            '   R(E,I)xposure/Infection - rate of exposure, infection
            '
            'Assuming:
            '   No race conditions of events exactly
            '**************************************************
            Dim SimTime As Double

            Dim TempStages() As Integer
            Dim IncubatorsSlow() As Integer
            Dim InfectiousArray() As Integer
            Dim EventTotal As Double
            Dim EventCnt As Integer
            Dim AutoCorr() As Double
            Dim I, sub_i, event_ind, k As Integer

            Dim UniformValue As Double
            Dim DebugString As String = ""
            Dim ExpRnd As New GardaTia.RENVILIA.Math.Exponential(1.0)

            Dim ExpectedTime As Double

            Calculate2 = 0
            TimeToFirstFadeout = -1
            TimeToExtinction = -1
            ' MaxI starts at the initial infectious count and changes only when CurrentI rises.
            MaxI = CurrentI
            TimeToMaxI = 0
            Dim Steps As Long = 0 'track the number of simulation iterations

            ' Local variable initialization
            ReDim TempStages(0 To EStages - 1)
            ' The arrays are recreated on every run, so all stage counts start at zero apart from
            ' index 0. IncubatorsSlow stays all zero until a slow exposure occurs.
            ReDim IncubatorsSlow(0 To EStages - 1)
            ReDim InfectiousArray(0 To IStages - 1)
            TempStages(0) = CurrentE
            InfectiousArray(0) = CurrentI
            ' There are five fixed events: birth, susceptible death, normal exposure, slow
            ' exposure and external infection. Then come progression and death per stage for each
            ' incubation chain, and progression and death per infectious stage. With EStages 2 and
            ' IStages 3: 5 + 8 + 6 = 19, with indices 5-6 normal progression, 7-8 normal deaths,
            ' 9-10 slow progression, 11-12 slow deaths, 13-15 infectious progression and 16-18
            ' infectious deaths.
            EventCnt = (5 + (EStages * 2 * 2) + (IStages * 2))

            ' AutoCorr holds every event's rate in that order and, after normalising, its
            ' probability.
            ReDim AutoCorr(0 To EventCnt - 1)

            'Write debugging info
            If bWriteDebug Then
                DebugSW.WriteLine("PARAMETERS AND INITIAL CONDITIONS")
                DebugSW.WriteLine("")
                DebugSW.WriteLine("Birth rate: " & CStr(RBirth))
                DebugSW.WriteLine("Death rate: " & CStr(RDeath))
                DebugSW.WriteLine("Beta rate: " & CStr(RBeta))
                DebugSW.WriteLine("Exp rate: " & CStr(RExposure))
                DebugSW.WriteLine("Inf rate: " & CStr(RInfection))
                DebugSW.WriteLine("Proportion slow: " & CStr(PropSlow))
                DebugSW.WriteLine("Slow Exp rate: " & CStr(RExposureSlow))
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

                Do
                    ' All rates are recomputed from the current counts before every event, because
                    ' each event changes the counts they depend on.
                    AutoCorr(0) = RBirth * CurrentN
                    AutoCorr(1) = CurrentS * RDeath    'Change, death rate is per capita (see KeelingRohani(2000))
                    ' Transmission is S times I, not divided by N. It is shared between the normal
                    ' and slow chains in the ratio 1 - PropSlow to PropSlow.
                    AutoCorr(2) = (1 - PropSlow) * RBeta * CurrentS * CurrentI
                    AutoCorr(3) = PropSlow * RBeta * CurrentS * CurrentI
                    AutoCorr(4) = RExternalInfection
                    sub_i = 5
                    For k = 0 To EStages - 1
                        ' Each stage's exit rate is scaled by EStages so the mean time through all
                        ' stages stays 1/RExposure. With RExposure 0.5 and EStages 2, each stage
                        ' exits at rate 1 per person (mean 1 each), giving a total mean of 2.
                        AutoCorr(sub_i) = RExposure * EStages * TempStages(k)
                        sub_i += 1
                    Next k
                    For k = 0 To EStages - 1
                        AutoCorr(sub_i) = RDeath * TempStages(k)
                        sub_i += 1
                    Next k
                    For k = 0 To EStages - 1
                        AutoCorr(sub_i) = RExposureSlow * EStages * IncubatorsSlow(k)
                        sub_i += 1
                    Next k
                    For k = 0 To EStages - 1
                        AutoCorr(sub_i) = RDeath * IncubatorsSlow(k)
                        sub_i += 1
                    Next k
                    For k = 0 To IStages - 1
                        ' Infectious stages use the same scaling, so the mean time through all
                        ' IStages is 1/RInfection.
                        AutoCorr(sub_i) = RInfection * IStages * InfectiousArray(k)
                        sub_i += 1
                    Next k
                    For k = 0 To IStages - 1
                        AutoCorr(sub_i) = RDeath * InfectiousArray(k)
                        sub_i += 1
                    Next k

                    EventTotal = 0
                    For k = 0 To EventCnt - 1
                        EventTotal += AutoCorr(k)
                    Next k
                    'Just in case nothing can happen, all rates are zero since there are no uninfected to infect and no infectious
                    If EventTotal = 0 Then
                        Exit Do
                    End If

                    'Normalize the autocorrelation matrix
                    For k = 0 To EventCnt - 1
                        AutoCorr(k) /= EventTotal
                    Next k

                    ' The cumulative sums split 0 to 1 into one interval per event, each as wide
                    ' as its probability. Rates of 2 (birth), 1 (susceptible death) and 1 (normal
                    ' exposure), with the rest zero, give 0.5, 0.75, 1, 1 and so on, so a draw of
                    ' 0.6 selects a susceptible death.
                    Dim CumSumArray(0 To EventCnt - 1) As Double
                    CumSumArray(0) = AutoCorr(0)
                    For k = 1 To EventCnt - 1
                        CumSumArray(k) = CumSumArray(k - 1) + AutoCorr(k)
                    Next k

                    'Determine time for next event of any kind
                    ExpectedTime = ExpRnd.NextValue(1.0 / EventTotal)
                    SimTime += ExpectedTime
                    ' Compute next event
                    UniformValue = G_MASTER_RANDOM.NextDouble

                    ' Which of discrete random variables was chosen
                    If UniformValue <= CumSumArray(0) AndAlso AutoCorr(0) <> 0 Then
                        CurrentS += 1
                        CurrentN += 1
                    ElseIf UniformValue <= CumSumArray(1) AndAlso AutoCorr(1) <> 0 Then
                        CurrentS -= 1
                        CurrentN -= 1
                    ElseIf UniformValue <= CumSumArray(2) AndAlso AutoCorr(2) <> 0 Then
                        CurrentS -= 1
                        CurrentE += 1
                        TempStages(0) += 1
                        CountNormal += 1    'Keep a tally of the number of normal incubators
                        TransCnt += 1 'Just increment to track the number of new disease introductions attributed to local S->E transmission
                    ElseIf UniformValue <= CumSumArray(3) AndAlso AutoCorr(3) <> 0 Then
                        CurrentS -= 1
                        CurrentE += 1
                        IncubatorsSlow(0) += 1
                        CountSlow += 1  'Tally the number transitioning to the slow incubation class
                        TransCnt += 1 'Just increment to track the number of new disease introductions attributed to local S->E transmission
                    ElseIf UniformValue <= CumSumArray(4) AndAlso AutoCorr(4) <> 0 Then
                        ' External infections go straight into the first infectious stage and add
                        ' to N without taking a susceptible. They count in ExtInfCnt but not in
                        ' TransCnt.
                        InfectiousArray(0) += 1
                        CurrentI += 1
                        CurrentN += 1
                        ExtInfCnt += 1
                        If CurrentI > MaxI Then
                            MaxI = CurrentI
                            TimeToMaxI = SimTime
                        End If
                    Else
                        ' The per-stage events are walked with event_ind starting at 5 and moving
                        ' up by one per rejected event, so it follows the index layout built
                        ' above. With EStages 1 the loop is empty and index 5 is the move from
                        ' exposed to infectious.
                        event_ind = 5
                        For I = 0 To EStages - 2
                            If UniformValue <= CumSumArray(event_ind) AndAlso AutoCorr(event_ind) <> 0 Then
                                TempStages(I) -= 1
                                TempStages(I + 1) += 1
                                GoTo Found_Event
                            End If
                            event_ind += 1
                        Next I

                        'Exposed to Infectious transition 
                        If UniformValue <= CumSumArray(event_ind) AndAlso AutoCorr(event_ind) <> 0 Then
                            TempStages(EStages - 1) -= 1
                            InfectiousArray(0) += 1
                            CurrentE -= 1
                            CurrentI += 1
                            If CurrentI > MaxI Then
                                MaxI = CurrentI
                                TimeToMaxI = SimTime
                            End If
                        Else
                            ' Once a per-stage event is applied, the GoTo skips the remaining
                            ' nested checks. The branches without a GoTo reach Found_Event by
                            ' falling out of the If chain.
                            event_ind += 1
                            For I = 0 To EStages - 1
                                If UniformValue <= CumSumArray(event_ind) AndAlso AutoCorr(event_ind) <> 0 Then
                                    TempStages(I) -= 1
                                    CurrentE -= 1
                                    CurrentN -= 1
                                    GoTo Found_Event
                                End If
                                event_ind += 1
                            Next I

                            For I = 0 To EStages - 2
                                If UniformValue <= CumSumArray(event_ind) AndAlso AutoCorr(event_ind) <> 0 Then
                                    IncubatorsSlow(I) -= 1
                                    IncubatorsSlow(I + 1) += 1
                                    GoTo Found_Event
                                End If
                                event_ind += 1
                            Next I

                            'SlowIncubate -> Exposed to infectious
                            If UniformValue <= CumSumArray(event_ind) AndAlso AutoCorr(event_ind) <> 0 Then
                                ' A slow incubator leaving its last stage joins infectious stage 0
                                ' in the same way as a normal incubator.
                                IncubatorsSlow(EStages - 1) -= 1
                                InfectiousArray(0) += 1
                                CurrentE -= 1
                                CurrentI += 1
                                If CurrentI > MaxI Then
                                    MaxI = CurrentI
                                    TimeToMaxI = SimTime
                                End If
                            Else
                                event_ind += 1
                                For I = 0 To EStages - 1
                                    If UniformValue <= CumSumArray(event_ind) AndAlso AutoCorr(event_ind) <> 0 Then
                                        IncubatorsSlow(I) -= 1
                                        CurrentE -= 1
                                        CurrentN -= 1
                                        GoTo Found_Event
                                    End If
                                    event_ind += 1
                                Next I

                                For I = 0 To IStages - 2
                                    If UniformValue <= CumSumArray(event_ind) AndAlso AutoCorr(event_ind) <> 0 Then
                                        InfectiousArray(I) -= 1
                                        InfectiousArray(I + 1) += 1
                                        GoTo Found_Event
                                    End If
                                    event_ind += 1
                                Next I

                                'Last infectious, infectious removed
                                If UniformValue <= CumSumArray(event_ind) AndAlso AutoCorr(event_ind) <> 0 Then
                                    ' Leaving the last infectious stage removes the person from
                                    ' the population, so N falls together with I. No recovered
                                    ' class is kept.
                                    InfectiousArray(IStages - 1) -= 1
                                    CurrentI -= 1
                                    CurrentN -= 1
                                Else
                                    event_ind += 1
                                    For I = 0 To IStages - 1
                                        If UniformValue <= CumSumArray(event_ind) AndAlso AutoCorr(event_ind) <> 0 Then
                                            InfectiousArray(I) -= 1
                                            CurrentI -= 1
                                            CurrentN -= 1
                                            GoTo Found_Event
                                        End If
                                        event_ind += 1
                                    Next I
                                    ' Reached only when the draw lies above every cumulative sum,
                                    ' for example when rounding leaves the final sum just below
                                    ' the drawn value. The run stops and the sums are saved to a
                                    ' file.
                                    MsgLog.AddMessage("Unable to resolve Event (P=" & UniformValue & ")", SEMessageType.mtError)

                                    'Write the final list of probabilities to debug
                                    Dim FailFS As New IO.FileStream(System.IO.Path.ChangeExtension(sOutFile, Nothing) & "eventfail.csv", IO.FileMode.Create)
                                    Dim FailSW As New System.IO.StreamWriter(FailFS)
                                    DebugString = ""
                                    DebugString = CStr(CumSumArray(0))
                                    For sub_i = 1 To CumSumArray.GetUpperBound(0)
                                        DebugString = DebugString & "," & CStr(CumSumArray(sub_i))
                                    Next sub_i
                                    FailSW.WriteLine(DebugString)
                                    FailSW.WriteLine("")
                                    FailSW.WriteLine("UniformValue: " & CStr(UniformValue))
                                    FailSW.WriteLine("EventCount: " & CStr(EventCnt))
                                    FailSW.WriteLine("UBound: " & CStr(CumSumArray.GetUpperBound(0)))
                                    FailSW.Close()
                                    FailSW = Nothing
                                    FailFS.Close()
                                    FailFS = Nothing
                                    ' G_ERROR is set and the result becomes -1. Exit Try leaves
                                    ' the loop, so Steps is not returned.
                                    G_ERROR = True
                                    Calculate2 = -1
                                    Exit Try
                                End If
                            End If
                        End If
                    End If
Found_Event:
                    'HOUSEKEEPING
                    Steps += 1
                    ' Checked only after an event, so a run that starts with no exposed or
                    ' infectious stops after its first event unless that event is an external
                    ' infection. The run ends at the first fade-out even when external infection
                    ' could bring the disease back.
                    If TimeToFirstFadeout = -1 AndAlso (CurrentE = 0 And CurrentI = 0) Then
                        'Time to fade-out is the first time at which we have no more exposed or infectious 
                        TimeToFirstFadeout = SimTime
                        ' Since N equals S+E+I, an empty population at fade-out also means
                        ' extinction at that same time.
                        If CurrentN = 0 Then
                            TimeToExtinction = SimTime
                        End If
                        Exit Do
                    End If

                    If TimeToExtinction = -1 AndAlso CurrentN = 0 Then
                        'Time to extinction is the first time at which all stochastic terms become zero.
                        TimeToExtinction = SimTime
                        Exit Do
                    End If
                    ' This method never clears G_ERROR. If it is already set when Calculate2
                    ' starts, the run ends after one event.
                    If G_ERROR Then
                        Exit Do
                    End If
                Loop
                Calculate2 = Steps

            Catch ex As Exception
                ' Any exception ends the run with the result still 0, because Steps is assigned
                ' only after the loop. The counts and tallies keep whatever values they had
                ' reached.
                ShowErrorMessage(ex)
            End Try

        End Function

    End Class
End Namespace
