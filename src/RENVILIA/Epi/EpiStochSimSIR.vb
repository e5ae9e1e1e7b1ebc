' Runs one continuous-time stochastic SIR simulation by the Gillespie direct method and samples
' its state onto a fixed time grid. The infectious class is split into stages, so infectious
' periods follow an Erlang distribution. The constructor fixes the duration and grid step and
' allocates the grid arrays. InitializePopulation and InitializeRates, and optionally SetNStages,
' InitializeDebug and SetOutputFile, must follow before Calculate. Calculate advances the clock,
' writes the pre-event state into each grid slot the wait reached, then applies one chosen event.
' It repeats until the duration is passed, N reaches zero or no event can occur, and the results
' are read through the properties or written as CSV.
Option Strict Off
Option Explicit On

Imports System.IO

Namespace RENVILIA.Epi
    Friend Class EpiStochSimSIR
        Inherits BTProgressMonitor

        ''' <summary>
        ''' TimeSeriesSteps is Int(duration / step), so grid slots run from 0 to TimeSeriesSteps. A
        ''' duration that is not a multiple of the step has no slot for its partial last interval.
        ''' </summary>
        Private SimEndTime As Double
        Private SimStepTime As Double
        Private TimeSeriesSteps As Integer
        ''' <summary>
        ''' This running state is changed by Calculate and must be reinitialized before each run.
        ''' </summary>
        Private CurrentS As Integer
        Private CurrentI As Integer
        Private CurrentR As Integer
        Private CurrentN As Integer
        ''' <summary>
        ''' These arrays are indexed by grid step, with slot i holding the state at time
        ''' i*SimStepTime.
        ''' </summary>
        Private TimeSeriesS() As Integer
        Private TimeSeriesI() As Integer
        Private TimeSeriesR() As Integer
        Private TimeSeriesN() As Integer
        Private TimeSeriesT() As Double
        Private TimeSeriesP() As Byte
        ''' <summary>
        ''' At least 1 is needed, because Calculate writes stage 0 before its Try block.
        ''' </summary>
        Private IStages As Integer = 1
        Private RBirth As Double
        Private RDeath As Double
        Private RInfection As Double
        Private RBeta As Double
        Private RExternalInfection As Double
        Private ExtInfCnt As Integer
        Private TransCnt As Integer
        Private TimeToMaxI As Double
        Private MaxI As Integer
        ''' <summary>
        ''' The debug writer is opened by InitializeDebug and released at the end of Calculate, so
        ''' it must be reopened before each logged run.
        ''' </summary>
        Private DebugFS As System.IO.FileStream
        Private DebugSW As System.IO.StreamWriter
        Private bWriteDebug As Boolean = False
        ''' <summary>
        ''' A value of -1 marks that the event has not happened yet.
        ''' </summary>
        Private TimeToFirstFadeout As Double = -1.0#
        Private TimeToExtinction As Double = -1.0#
        Private sOutFile As String = ""

        '--------------------------------------------------------------------------------
        'DESCRIPTION: Initialization.
        '--------------------------------------------------------------------------------
        Friend Sub New(ByVal SimulationDuration As Double, ByVal SimulationStepTime As Double)

            'simulation settings
            SimEndTime = SimulationDuration
            SimStepTime = SimulationStepTime

            'initialize time series vectors
            TimeSeriesSteps = Int(SimulationDuration / SimulationStepTime)

            ' For example, a duration of 10 and a step of 0.5 give 20 steps and 21 slots per
            ' array. A zero step makes the conversion of the quotient to Integer throw.
            ReDim TimeSeriesS(0 To TimeSeriesSteps)
            ReDim TimeSeriesI(0 To TimeSeriesSteps)
            ReDim TimeSeriesR(0 To TimeSeriesSteps)
            ReDim TimeSeriesN(0 To TimeSeriesSteps)
            ReDim TimeSeriesT(0 To TimeSeriesSteps)
            ReDim TimeSeriesP(0 To TimeSeriesSteps)

            Dim i As Integer

            ' TimeSeriesT(0) keeps its default of 0, which matches i*SimStepTime.
            For i = 1 To TimeSeriesSteps
                TimeSeriesT(i) = i * SimStepTime
            Next i

        End Sub

        '--------------------------------------------------------------------------------
        'DESCRIPTION: Initialization.
        '--------------------------------------------------------------------------------
        Friend Sub InitializePopulation(ByVal NS As Integer, ByVal NI As Integer, ByVal NR As Integer)

            'set current state
            CurrentS = NS
            CurrentI = NI
            CurrentR = NR
            ' N is summed once here and then adjusted event by event during Calculate.
            CurrentN = CurrentS + CurrentI + CurrentR

        End Sub

        '--------------------------------------------------------------------------------
        'DESCRIPTION: Initialization.
        '--------------------------------------------------------------------------------
        Friend Sub InitializeRates(ByVal Birth As Double, _
                                   ByVal Death As Double, _
                                   ByVal Infectious As Double, _
                                   ByVal Beta As Double, _
                                   Optional ByVal ExternalInfection As Double = 0.0#)


            'set rates
            RBirth = Birth
            RDeath = Death
            RInfection = Infectious
            RBeta = Beta
            ' With the default of 0 the total rate can reach zero, which ends the run early with
            ' the current state filled to the end of the grid.
            RExternalInfection = ExternalInfection

        End Sub

        '--------------------------------------------------------------------------------
        'DESCRIPTION: Initialization.
        '--------------------------------------------------------------------------------
        Friend Sub SetNStages(ByVal StagesE As Integer, ByVal StagesI As Integer)

            'set stages
            IStages = StagesI

        End Sub

        '--------------------------------------------------------------------------------
        'DESCRIPTION: Initialization.
        '--------------------------------------------------------------------------------
        Friend Sub InitializeDebug(ByVal DebugFile As String)

            bWriteDebug = True

            ' FileMode.Create overwrites any existing debug file at this path.
            DebugFS = New System.IO.FileStream(DebugFile, FileMode.Create)
            DebugSW = New System.IO.StreamWriter(DebugFS)

        End Sub

        '--------------------------------------------------------------------------------
        'DESCRIPTION: Initialization.
        '--------------------------------------------------------------------------------
        Friend Sub SetOutputFile(ByVal FilePath As String)

            ' The default empty path disables the CSV output at the end of Calculate.
            sOutFile = FilePath

        End Sub

        '--------------------------------------------------------------------------------
        'DESCRIPTION: Returns time-series' S for last simulation.
        '--------------------------------------------------------------------------------
        Friend ReadOnly Property SimulationTimeSeriesS() As Integer()

            Get

                ' Returns the field's array itself, so a later Calculate overwrites what the
                ' caller holds.
                Return TimeSeriesS

            End Get

        End Property

        '--------------------------------------------------------------------------------
        'DESCRIPTION: Returns time-series' R for last simulation.
        '--------------------------------------------------------------------------------
        Friend ReadOnly Property SimulationTimeSeriesR() As Integer()

            Get

                ' R is kept here but is not included in the CSV output.
                Return TimeSeriesR

            End Get

        End Property

        '--------------------------------------------------------------------------------
        'DESCRIPTION: Returns time-series' I for last simulation.
        '--------------------------------------------------------------------------------
        Friend ReadOnly Property SimulationTimeSeriesI() As Integer()

            Get

                ' Sampled values of total I, summed over all stages.
                Return TimeSeriesI

            End Get

        End Property

        '--------------------------------------------------------------------------------
        'DESCRIPTION: Returns time-series' N for last simulation.
        '--------------------------------------------------------------------------------
        Friend ReadOnly Property SimulationTimeSeriesN() As Integer()

            Get

                ' Sampled N, recomputed as S + I + R at each write.
                Return TimeSeriesN

            End Get

        End Property

        '--------------------------------------------------------------------------------
        'DESCRIPTION: Returns time-series' time range for last simulation.
        '--------------------------------------------------------------------------------
        Friend ReadOnly Property SimulationTimeSeriesT() As Double()

            Get

                ' Grid times i*SimStepTime, filled once by the constructor and not changed by
                ' Calculate.
                Return TimeSeriesT

            End Get

        End Property

        '--------------------------------------------------------------------------------
        'DESCRIPTION: Returns time-series' persistence for last simulation.
        '--------------------------------------------------------------------------------
        Friend ReadOnly Property SimulationTimeSeriesPersistence() As Byte()

            Get

                Return TimeSeriesP

            End Get

        End Property

        '--------------------------------------------------------------------------------
        'DESCRIPTION: Time to first fadeout.
        '--------------------------------------------------------------------------------
        Friend ReadOnly Property SimulationTimeToFirstFadeout() As Double

            Get

                ' A fadeout does not end the run, so the simulation continues past it, for example
                ' into later external infections.
                Return TimeToFirstFadeout

            End Get

        End Property

        '--------------------------------------------------------------------------------
        'DESCRIPTION: Time to Extinciton.
        '--------------------------------------------------------------------------------
        Friend ReadOnly Property SimulationTimeToExtinction() As Double

            Get

                ' Set when N reaches zero, which also ends the run; it stays -1 if the duration is
                ' reached first.
                Return TimeToExtinction

            End Get

        End Property

        '--------------------------------------------------------------------------------
        'DESCRIPTION: Returns successful external infection count.
        '--------------------------------------------------------------------------------
        Friend ReadOnly Property SimulationExternalInfectionCount() As Integer

            Get

                ' External infections enter the first infectious stage and add to N.
                Return ExtInfCnt

            End Get

        End Property

        '--------------------------------------------------------------------------------
        'DESCRIPTION: Returns successful transmission count.
        '--------------------------------------------------------------------------------
        Friend ReadOnly Property SimulationTransmissionCount() As Integer

            Get

                ' Counts S-to-I transmissions only.
                Return TransCnt

            End Get

        End Property

        '--------------------------------------------------------------------------------
        'DESCRIPTION: Returns time to max infectious.
        '--------------------------------------------------------------------------------
        Friend ReadOnly Property SimulationTimeToMaxInfectious() As Double

            Get

                ' Raised only by transmission and external infection.
                Return TimeToMaxI

            End Get

        End Property

        '--------------------------------------------------------------------------------
        'DESCRIPTION: Returns maximum infectious.
        '--------------------------------------------------------------------------------
        Friend ReadOnly Property SimulationMaximumInfectious() As Integer

            Get

                Return MaxI

            End Get

        End Property

        '--------------------------------------------------------------------------------
        'DESCRIPTION: Runs the simulation.
        '--------------------------------------------------------------------------------
        Friend Function Calculate() As Long

            ' Exponential sampler for the waiting time between events. Each step calls it with the
            ' reciprocal of the total rate.
            Dim RandExp As New GardaTia.RENVILIA.Math.Exponential(1.0#)

            'declarations
            Dim Rates() As Double
            Dim ProbRates() As Double
            Dim CurrentIStages() As Integer
            Dim sEvent As String = ""
            Dim lEvents As Long = 0
            Dim dDeltaT As Double

            ' The stage array is rebuilt on each call from the current stage count.
            ReDim CurrentIStages(0 To IStages - 1)

            ' Slot 0 holds the initial state, and later slots are written as the clock crosses
            ' them.
            TimeSeriesS(0) = CurrentS
            TimeSeriesI(0) = CurrentI
            TimeSeriesR(0) = CurrentR
            TimeSeriesN(0) = CurrentS + CurrentI + CurrentR

            ' All initial infectives start in stage 0.
            CurrentIStages(0) = CurrentI

            ' Results are reset per run. TimeSeriesP must be cleared because it is only ever set
            ' to 1, while the other grid arrays are overwritten.
            TimeToFirstFadeout = -1.0#
            TimeToExtinction = -1.0#
            MaxI = CurrentI
            TimeToMaxI = 0.0#
            System.Array.Clear(TimeSeriesP, 0, TimeSeriesP.Length)
            TransCnt = 0
            ExtInfCnt = 0

            'total number of events

            Dim DebugNTimes As Integer
            ' DebugNTimes is the last grid slot already written, starting at 0 to match slot 0
            ' above. DebugStep is the slot holding the new time, and DebugT is the simulated
            ' clock, starting at 0.
            Dim DebugStep As Integer
            Dim DebugT As Double

            ' Event slots are: 0 birth, 1 S death, 2 transmission, 3 external infection, then
            ' IStages progressions, IStages deaths and one R death. IStages = 3 gives 11 slots,
            ' with progressions at 4 to 6, deaths at 7 to 9 and R death at 10.
            Dim TotEvents As Integer = 5 + (2 * IStages)
            ReDim Rates(0 To TotEvents - 1)

            ' The parameter dump is flushed at once, before the run starts.
            If bWriteDebug = True Then

                DebugSW.WriteLine("PARAMETERS AND INITIAL CONDITIONS")
                DebugSW.WriteLine("")
                DebugSW.WriteLine("Birth rate: " & CStr(RBirth))
                DebugSW.WriteLine("Death rate: " & CStr(RDeath))
                DebugSW.WriteLine("Beta rate: " & CStr(RBeta))
                DebugSW.WriteLine("Inf rate: " & CStr(RInfection))
                DebugSW.WriteLine("Start S: " & CStr(CurrentS))
                DebugSW.WriteLine("Start I: " & CStr(CurrentI))
                DebugSW.WriteLine("Start R: " & CStr(CurrentR))
                DebugSW.WriteLine("Sim duration: " & CStr(SimEndTime))
                DebugSW.WriteLine("Sim time step duration: " & CStr(SimStepTime))
                DebugSW.WriteLine("Sim time steps: " & CStr(TimeSeriesSteps))
                DebugSW.WriteLine("I Stages: " & CStr(IStages))
                DebugSW.WriteLine("External infection: " & CStr(RExternalInfection))
                DebugSW.WriteLine("")
                DebugSW.Flush()

            End If

            Try

                ' The loop runs while the clock is within the duration. The exits inside handle
                ' the last grid slots.
                Do While DebugT <= SimEndTime

                    'get event rates
                    Rates(0) = RBirth * CurrentN
                    ' Rates are recomputed each step from the current counts.
                    Rates(1) = CurrentS * RDeath
                    Rates(2) = RBeta * CurrentS * CurrentI
                    Rates(3) = RExternalInfection

                    Dim j As Integer

                    j = 4

                    Dim k As Integer

                    For k = 0 To IStages - 1
                        ' Multiplying by IStages gives each stage a mean of
                        ' 1/(RInfection*IStages), so the whole chain keeps a mean of 1/RInfection.
                        Rates(j) = RInfection * IStages * CurrentIStages(k)
                        j = j + 1
                    Next k

                    For k = 0 To IStages - 1
                        Rates(j) = RDeath * CurrentIStages(k)
                        j = j + 1
                    Next k

                    ' Here j equals 4 + 2*IStages, the R death slot.
                    Rates(j) = CurrentR * RDeath

                    'sum rates
                    Dim dSumRates As Double = 0.0#

                    For j = 0 To TotEvents - 1
                        dSumRates = dSumRates + Rates(j)
                    Next j

                    'if population with birth and death rates as 0s = 0 then no more events and continuum is broken; exit do loop
                    If dSumRates = 0.0# Then
                        ' No event can occur again, so the current state holds for the rest of the
                        ' run and fills every remaining grid slot.
                        For q As Integer = DebugNTimes + 1 To TimeSeriesSteps
                            TimeSeriesS(q) = CurrentS
                            TimeSeriesI(q) = CurrentI
                            TimeSeriesR(q) = CurrentR
                            TimeSeriesN(q) = CurrentS + CurrentI + CurrentR

                            If CurrentI > 0 Then
                                TimeSeriesP(q) = 1
                            End If
                        Next q

                        Exit Do
                    End If

                    'get probability rates
                    For j = 0 To TotEvents - 1
                        ' Normalizing makes the rates sum to 1, so a single uniform draw can
                        ' choose among them.
                        Rates(j) = Rates(j) / dSumRates
                    Next j

                    'get cummulative probability rates
                    ReDim ProbRates(0 To TotEvents - 1)

                    ' For example, normalized rates 0.2, 0.1, 0.5, 0, 0.2 accumulate to 0.2, 0.3,
                    ' 0.8, 0.8, 1.0.
                    ProbRates(0) = Rates(0)

                    For j = 1 To TotEvents - 1
                        ProbRates(j) = ProbRates(j - 1) + Rates(j)
                    Next j

                    'get next event delta t
                    dDeltaT = RandExp.NextValue(1.0# / dSumRates)

                    'increment time
                    DebugT = DebugT + dDeltaT

                    'loop through time and write results
                    Dim u As Integer

                    ' The wait carries the clock beyond the last slot. The pre-event state fills
                    ' the remaining slots and the run ends without applying the event. With step 1
                    ' and 10 steps, a clock moving from 9.2 to 11.4 gives Int 11 > 10, so slot 10
                    ' is filled.
                    If Int(DebugT / SimStepTime) > TimeSeriesSteps Then

                        For u = DebugNTimes + 1 To TimeSeriesSteps
                            TimeSeriesS(u) = CurrentS
                            TimeSeriesI(u) = CurrentI
                            TimeSeriesR(u) = CurrentR
                            TimeSeriesN(u) = CurrentS + CurrentI + CurrentR

                            If CurrentI > 0 Then
                                TimeSeriesP(u) = 1
                            End If
                        Next u

                        Exit Do

                    Else

                        ' The pre-event state is stored at the slot holding the new time because
                        ' the state did not change until this moment. That is why recording comes
                        ' before the event is applied.
                        DebugStep = Int(DebugT / SimStepTime)

                        TimeSeriesS(DebugStep) = CurrentS
                        TimeSeriesI(DebugStep) = CurrentI
                        TimeSeriesR(DebugStep) = CurrentR
                        TimeSeriesN(DebugStep) = CurrentS + CurrentI + CurrentR

                        If CurrentI > 0 Then
                            TimeSeriesP(DebugStep) = 1
                        End If

                        ' Slots skipped by a long wait get the same state. With step 1,
                        ' DebugNTimes 2 and the clock moving from 2.4 to 5.3, slot 5 is written
                        ' first, then slots 3 and 4.
                        If DebugStep - DebugNTimes > 1 Then

                            For u = DebugNTimes + 1 To DebugStep - 1
                                TimeSeriesS(u) = CurrentS
                                TimeSeriesI(u) = CurrentI
                                TimeSeriesR(u) = CurrentR
                                TimeSeriesN(u) = CurrentS + CurrentI + CurrentR

                                If CurrentI > 0 Then
                                    TimeSeriesP(u) = 1
                                End If

                            Next u

                        End If

                        ' If the wait stayed within one slot, DebugStep equals DebugNTimes and
                        ' that slot was simply rewritten.
                        DebugNTimes = DebugStep

                        'if reached or passed simulation time, then end writing in loop
                        If DebugT > SimEndTime Then
                            ' This happens only when DebugStep equals TimeSeriesSteps, so every
                            ' slot is already written and the event is not applied.
                            Exit Do
                        End If

                    End If

                    'get random number to assess event
                    Dim r As Double = Initialization.G_MASTER_RANDOM.NextDouble()

                    'update population according to which event
                    sEvent = "NO EVENT"

                    ' r selects the first slot whose cumulative value reaches it. With the values
                    ' above, r = 0.25 is an S death, and a zero-rate slot is never chosen because
                    ' its predecessor's test wins.
                    If r <= ProbRates(0) Then

                        'birth
                        CurrentS = CurrentS + 1
                        CurrentN = CurrentN + 1

                    ElseIf r <= ProbRates(1) Then

                        'death
                        CurrentS = CurrentS - 1
                        CurrentN = CurrentN - 1

                    ElseIf r <= ProbRates(2) Then

                        'new infectious/transmission
                        CurrentS = CurrentS - 1
                        ' Transmission moves one individual from S into infectious stage 0, so N
                        ' is unchanged.
                        CurrentI = CurrentI + 1
                        CurrentIStages(0) = CurrentIStages(0) + 1
                        TransCnt = TransCnt + 1

                        'max I
                        If CurrentI > MaxI Then
                            MaxI = CurrentI
                            TimeToMaxI = DebugT
                        End If

                    ElseIf r <= ProbRates(3) Then

                        'new infectious from external infection
                        CurrentIStages(0) = CurrentIStages(0) + 1
                        CurrentI = CurrentI + 1
                        CurrentN = CurrentN + 1
                        ExtInfCnt = ExtInfCnt + 1

                        'max I
                        If CurrentI > MaxI Then
                            MaxI = CurrentI
                            TimeToMaxI = DebugT
                        End If

                    Else

                        'infectious states
                        j = 4

                        ' These are stage k to k+1 moves for every stage except the last, with j
                        ' tracking slot 4 + k.
                        For k = 0 To IStages - 2

                            If r <= ProbRates(j) Then

                                CurrentIStages(k) = CurrentIStages(k) - 1
                                CurrentIStages(k + 1) = CurrentIStages(k + 1) + 1

                                GoTo SkipReminder

                            End If

                            j = j + 1

                        Next k

                        'new recovered from infectious
                        If r <= ProbRates(j) Then

                            ' k equals IStages - 1 after the loop, so recovery leaves from the
                            ' last stage. With IStages = 1 the loop is skipped and slot 4 is
                            ' recovery.
                            CurrentIStages(k) = CurrentIStages(k) - 1
                            CurrentI = CurrentI - 1
                            CurrentR = CurrentR + 1

                            GoTo SkipReminder

                        End If

                        'death infectious
                        j = j + 1

                        ' Infectious deaths occupy slots 4 + IStages to 3 + 2*IStages.
                        For k = 0 To IStages - 1

                            If r <= ProbRates(j) Then

                                CurrentIStages(k) = CurrentIStages(k) - 1
                                CurrentI = CurrentI - 1
                                CurrentN = CurrentN - 1

                                GoTo SkipReminder

                            End If

                            j = j + 1

                        Next k

                        'death recovered
                        If r <= ProbRates(j) Then

                            ' This is the last tested slot. If rounding leaves r above every
                            ' cumulative value, nothing changes, but the event is still counted.
                            CurrentR = CurrentR - 1
                            CurrentN = CurrentN - 1

                        End If

                    End If

SkipReminder:       'increment event counter
                    ' Every branch, including an unmatched r, reaches here and counts one event.
                    lEvents = lEvents + 1

                    'check for extinctions

                    'first fadeout
                    If TimeToFirstFadeout = -1.0# Then

                        If CurrentI = 0 Then
                            TimeToFirstFadeout = DebugT
                        End If

                    End If

                    'extinction
                    If TimeToExtinction = -1.0# Then

                        ' An empty population can never change again because births scale with N.
                        ' The run stops here unless external infection is nonzero, and even then
                        ' it stops.
                        If CurrentN = 0 Then
                            TimeToExtinction = DebugT
                            Exit Do
                        End If

                    End If

                Loop

                If bWriteDebug = True Then

                    DebugSW.WriteLine("")
                    DebugSW.WriteLine("Time,S,I,N")

                    Dim f As Integer

                    For f = 0 To TimeSeriesSteps
                        DebugSW.WriteLine(CStr(SimStepTime * f) & "," & CStr(TimeSeriesS(f)) & ", " & CStr(TimeSeriesI(f)) & ", " & CStr(TimeSeriesN(f)))
                    Next f

                    DebugSW.Flush()
                    DebugSW.Close()
                    ' The writer references are released, so logging another run needs
                    ' InitializeDebug again.
                    DebugSW = Nothing
                    DebugFS.Close()
                    DebugFS = Nothing

                End If

                'write output file
                If sOutFile <> "" Then

                    Dim fs As System.IO.FileStream
                    Dim sw As System.IO.StreamWriter

                    ' FileMode.Create overwrites any existing file. The output uses the same four
                    ' columns and rows as the debug dump.
                    fs = New System.IO.FileStream(sOutFile, FileMode.Create)
                    sw = New System.IO.StreamWriter(fs)

                    sw.WriteLine("Time,S,I,N")

                    Dim f As Integer

                    For f = 0 To TimeSeriesSteps
                        sw.WriteLine(CStr(SimStepTime * f) & "," & CStr(TimeSeriesS(f)) & ", " & CStr(TimeSeriesI(f)) & ", " & CStr(TimeSeriesN(f)))
                    Next f

                    sw.Flush()
                    sw.Close()
                    sw = Nothing
                    fs.Close()
                    fs = Nothing

                End If

                ' Returns the number of events applied, not counting an event that fell beyond the
                ' grid.
                Calculate = lEvents

            Catch ex As Exception

                ' On an exception the error is shown, the return value stays 0, and any open file
                ' is left unclosed.
                ShowErrorMessage(ex)

            End Try

        End Function

    End Class
End Namespace
