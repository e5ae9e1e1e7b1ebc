' Runs one stochastic realisation of a susceptible, exposed, infectious population, with the
' exposed and infectious classes each split into a chain of stages, using an event-by-event
' Gillespie-type scheme. Callers build the object with the run length and reporting step, then
' call InitializePopulation and InitializeRates, and optionally InitializeDebug and SetOutputFile,
' before Calculate. Calculate reads and changes the shared population fields. On each pass it
' weighs every possible event by its rate, draws a waiting time and one event, and updates the
' counts. It copies the state into fixed-step time series that the read-only properties hand back,
' and it records when infection first fades out and when the population dies out, with -1 if
' either is not reached.
Imports GardaTia.RENVILIA.Math
Imports GardaTia.RENVILIA.Initialization

Namespace RENVILIA.Epi
    Friend Class EpiStochSim1
        Inherits BTProgressMonitor

#Region "LOCAL VARIABLES"
        Private SimEndTime As Double
        Private SimStepTime As Double
        Private TimeSeriesSteps As Integer

        Private CurrentS As Integer
        Private CurrentE() As Integer 'First cohort is total in E
        Private CurrentI() As Integer 'First cohort is total in I
        ''' <summary>
        ''' Every event branch in Calculate keeps CurrentN equal to CurrentS + CurrentE(0) +
        ''' CurrentI(0).
        ''' </summary>
        Private CurrentN As Integer
        ''' <summary>
        ''' Index k of each series holds the state at time k * SimStepTime, and each series has
        ''' TimeSeriesSteps + 1 entries.
        ''' </summary>
        Private TimeSeriesS() As Integer
        Private TimeSeriesE() As Integer
        Private TimeSeriesI() As Integer
        Private TimeSeriesN() As Integer
        Private TimeSeriesT() As Double

        Private NStagesE As Integer
        Private NStagesI As Integer
        Private RBirth As Double
        Private RDeath As Double
        Private RExposure() As Double
        Private RInfection() As Double
        Private RBeta As Double

        Private DebugFS As System.IO.FileStream
        Private DebugSW As System.IO.StreamWriter
        Private bWriteDebug As Boolean = False

        ''' <summary>
        ''' -1 means the event did not happen in the run, and Calculate resets both at its start.
        ''' </summary>
        Private TimeToFirstFadeout As Double = -1
        Private TimeToExtinction As Double = -1

        Private sOutFile As String = ""
#End Region

        Friend Sub New(ByVal SimulationDuration As Double, _
            ByVal SimulationStepTime As Double)

            SimEndTime = SimulationDuration
            SimStepTime = SimulationStepTime
            ' Int floors the ratio, so a duration of 10 with step 3 gives 3 steps, and the series
            ' end at time 9.
            TimeSeriesSteps = Int(SimulationDuration / SimulationStepTime)

            ReDim TimeSeriesS(TimeSeriesSteps)
            ReDim TimeSeriesE(TimeSeriesSteps)
            ReDim TimeSeriesI(TimeSeriesSteps)
            ReDim TimeSeriesN(TimeSeriesSteps)
            ReDim TimeSeriesT(TimeSeriesSteps)

            ' TimeSeriesT(0) keeps its default 0.
            For i As Integer = 1 To TimeSeriesSteps
                TimeSeriesT(i) = i * SimStepTime
            Next

        End Sub

        ''' <summary>
        ''' Stage counts are shifted up one index so slot 0 can hold the total, e.g. NE = {3, 2}
        ''' gives NStagesE = 2 and CurrentE = {5, 3, 2}.
        ''' </summary>
        Friend Sub InitializePopulation(ByVal NS As Integer, ByVal NE() As Integer, _
            ByVal NI() As Integer)

            Dim i, Cnt As Integer

            CurrentS = NS

            NStagesE = NE.GetUpperBound(0) + 1
            NStagesI = NI.GetUpperBound(0) + 1

            ReDim CurrentE(NStagesE)
            ReDim CurrentI(NStagesI)

            Cnt = 0
            For i = 0 To NStagesE - 1
                CurrentE(i + 1) = NE(i)
                Cnt += NE(i)
            Next
            CurrentE(0) = Cnt

            Cnt = 0
            For i = 0 To NStagesI - 1
                CurrentI(i + 1) = NI(i)
                Cnt += NI(i)
            Next
            CurrentI(0) = Cnt

            CurrentN = CurrentS + CurrentE(0) + CurrentI(0)

        End Sub

        ''' <summary>
        ''' Arrays are reference types, so the caller's arrays are kept rather than copied, and
        ''' later changes to them affect the run.
        ''' </summary>
        Friend Sub InitializeRates(ByVal Birth As Double, ByVal Death As Double, _
            ByVal Exposure() As Double, ByVal Infectious() As Double, _
            ByVal Beta As Double)

            RBirth = Birth
            RDeath = Death
            RExposure = Exposure
            RInfection = Infectious
            RBeta = Beta

        End Sub

        ''' <summary>
        ''' FileMode.Create replaces any existing file, and the writer is closed only at the end of
        ''' a successful Calculate.
        ''' </summary>
        Friend Sub InitializeDebug(ByVal DebugFile As String)

            bWriteDebug = True

            DebugFS = New System.IO.FileStream(DebugFile, System.IO.FileMode.Create)
            DebugSW = New System.IO.StreamWriter(DebugFS)

        End Sub

        Friend Sub SetOutputFile(ByVal FilePath As String)

            sOutFile = FilePath

        End Sub

        ''' <summary>
        ''' Each property returns the field array itself, so callers can see and change the stored
        ''' series.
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

        ''' <summary>
        ''' Returns the number of events applied. Population fields are not reset, so a second call
        ''' starts from the state the first one left, while the clock restarts at 0. On an exception
        ''' it shows the error and returns 0.
        ''' </summary>
        Friend Function Calculate() As Long

            ' Duration is the simulated clock, and as a local Double it starts at 0.
            Dim SumProb, Duration, CumProb() As Double
            Dim LastTimeStep, CurrentTimeStep, i, j As Integer
            Dim nEvents As Integer
            Dim Classification As String = ""
            Dim CurrentEvent As Long = 0

            TimeSeriesS(0) = CurrentS
            TimeSeriesE(0) = CurrentE(0)
            TimeSeriesI(0) = CurrentI(0)
            TimeSeriesN(0) = CurrentS + CurrentE(0) + CurrentI(0)
            TimeToFirstFadeout = -1
            TimeToExtinction = -1

            'Classification: S+, S-, E+, E-, I+
            nEvents = 4 + NStagesE * 2 + NStagesI * 2
            Dim Prob(0 To nEvents - 1) As Double

            If bWriteDebug Then
                DebugSW.WriteLine("PARAMETERS AND INITIAL CONDITIONS")
                DebugSW.WriteLine("")
                DebugSW.WriteLine("Birth rate: " & RBirth)
                DebugSW.WriteLine("Death rate: " & RDeath)
                DebugSW.WriteLine("Beta rate: " & RBeta)
                For i = 0 To NStagesE - 1
                    DebugSW.WriteLine("E stage " & i + 1 & " rate: " & RExposure(i))
                Next
                For i = 0 To NStagesI - 1
                    DebugSW.WriteLine("I stage " & i + 1 & " rate: " & RInfection(i))
                Next
                DebugSW.WriteLine("Start S: " & CurrentS)
                For i = 0 To NStagesE - 1
                    DebugSW.WriteLine("Start E stage " & i + 1 & ": " & CurrentE(i + 1))
                Next
                DebugSW.WriteLine("Total E: " & CurrentE(0))
                For i = 0 To NStagesI - 1
                    DebugSW.WriteLine("Start I stage " & i + 1 & ": " & CurrentI(i + 1))
                Next
                DebugSW.WriteLine("Total I: " & CurrentI(0))
                DebugSW.WriteLine("Sim duration: " & SimEndTime)
                DebugSW.WriteLine("Sim time step duration: " & SimStepTime)
                DebugSW.WriteLine("Sim time steps: " & TimeSeriesSteps)
                DebugSW.WriteLine("")
                DebugSW.Flush()
            End If

            Try

                Do While Duration <= SimEndTime

                    ' Births scale with the whole population, and every animal in every class dies
                    ' at RDeath. Transmission uses the infectious fraction CurrentI(0) / CurrentN,
                    ' not the infectious count.
                    Prob(0) = RBirth * CurrentN
                    Prob(1) = CurrentS * RDeath
                    Prob(2) = RBeta * CurrentS * CurrentI(0) / CurrentN
                    i = 3
                    For j = 0 To NStagesE - 1
                        Prob(i) = RExposure(j) * CurrentE(j + 1)
                        i += 1
                    Next
                    For j = 0 To NStagesE - 1
                        Prob(i) = RDeath * CurrentE(j + 1)
                        i += 1
                    Next
                    For j = 0 To NStagesI - 1
                        Prob(i) = RInfection(j) * CurrentI(j + 1)
                        i += 1
                    Next
                    For j = 0 To NStagesI - 1
                        Prob(i) = RDeath * CurrentI(j + 1)
                        i += 1
                    Next

                    ' SumProb is the total event rate, and it drives both the waiting time and the
                    ' normalisation.
                    SumProb = 0
                    For i = 0 To nEvents - 1
                        SumProb += Prob(i)
                    Next i

                    ' No event can occur, so the loop stops. Steps after the last one recorded
                    ' are given the final state below.
                    If SumProb = 0 Then
                        Exit Do
                    End If

                    ' With rates 2, 1 and 1 and all others 0, SumProb is 4, and CumProb begins
                    ' 0.5, 0.75, 1.0.
                    For i = 0 To nEvents - 1
                        Prob(i) = Prob(i) / SumProb
                    Next i

                    ReDim CumProb(0 To nEvents - 1)
                    CumProb(0) = Prob(0)
                    For i = 1 To nEvents - 1
                        CumProb(i) = CumProb(i - 1) + Prob(i)
                    Next

                    ' The waiting time to the next event is drawn from an Exponential built with
                    ' 1/SumProb, the reciprocal of the total rate.
                    Dim ExpRV As New Exponential(1 / SumProb)
                    Dim Interval As Double = ExpRV.NextValue()
                    Duration += Interval

                    ' An event falling past the end time is discarded, so no state change happens
                    ' after SimEndTime.
                    If Duration > SimEndTime Then
                        Exit Do
                    End If

                    ' Int floors the ratio, e.g. Duration 5.7 with step 1 gives step 5.
                    CurrentTimeStep = Int(Duration / SimStepTime)

                    ' The counts are written before the event is applied, so they are the state
                    ' that held over the waiting interval. When several events share a step, the
                    ' last write wins.
                    TimeSeriesS(CurrentTimeStep) = CurrentS
                    TimeSeriesE(CurrentTimeStep) = CurrentE(0)
                    TimeSeriesI(CurrentTimeStep) = CurrentI(0)
                    TimeSeriesN(CurrentTimeStep) = CurrentS + CurrentE(0) + CurrentI(0)
                    ' If the previous event fell in step 2 and this one in step 5, steps 3 and 4
                    ' get the same state, which held from the previous event until now.
                    If CurrentTimeStep - LastTimeStep > 1 Then
                        For j = LastTimeStep + 1 To CurrentTimeStep - 1
                            TimeSeriesS(j) = CurrentS
                            TimeSeriesE(j) = CurrentE(0)
                            TimeSeriesI(j) = CurrentI(0)
                            TimeSeriesN(j) = CurrentS + CurrentE(0) + CurrentI(0)
                        Next
                    End If
                    LastTimeStep = CurrentTimeStep

                    ' A uniform draw picks the event by comparison with the cumulative
                    ' probabilities.
                    Dim MasterProb As Double = G_MASTER_RANDOM.NextDouble

                    If bWriteDebug Then
                        DebugSW.WriteLine("Prob, CumProb, SUM=" & SumProb)
                        For i = 0 To nEvents - 1
                            DebugSW.WriteLine(Prob(i) & ", " & CumProb(i))
                        Next i
                        DebugSW.WriteLine("")
                        DebugSW.WriteLine("Time: " & Duration & ", interval: " & _
                            Interval & ", current step: " & LastTimeStep)
                        DebugSW.WriteLine("Uniform value: " & MasterProb)
                    End If

                    Classification = "NO EVENT"

                    ' The first index whose cumulative probability reaches the draw is taken. With
                    ' cumulative 0.5, 0.75, 1.0, a draw of 0.6 selects death of a susceptible.
                    If MasterProb <= CumProb(0) Then
                        CurrentS += 1
                        CurrentN += 1
                        Classification = "S+1:B"
                    ElseIf MasterProb <= CumProb(1) Then
                        CurrentS -= 1
                        CurrentN -= 1
                        Classification = "S-1:D"
                    ElseIf MasterProb <= CumProb(2) Then
                        CurrentS -= 1
                        ' Infection moves an animal into E stage 1 and leaves N unchanged.
                        CurrentE(1) += 1
                        CurrentE(0) += 1
                        Classification = "S-1:T"
                    Else
                        i = 3
                        ' Moving between E stages changes no totals, and GoTo LoopExit skips the
                        ' rest of the chain once an event is applied.
                        For j = 0 To NStagesE - 2
                            If MasterProb <= CumProb(i) Then
                                CurrentE(j + 1) -= 1
                                CurrentE(j + 2) += 1
                                Classification = "E:" & j + 1 & "-" & j + 2
                                GoTo LoopExit
                            End If
                            i += 1
                        Next
                        If MasterProb <= CumProb(i) Then
                            CurrentE(j + 1) -= 1
                            CurrentI(1) += 1
                            CurrentE(0) -= 1
                            CurrentI(0) += 1
                            Classification = "E-I"
                        Else
                            ' i moves to the first E death slot, index 3 + NStagesE.
                            i += 1
                            For j = 0 To NStagesE - 1
                                If MasterProb <= CumProb(i) Then
                                    CurrentE(j + 1) -= 1
                                    CurrentE(0) -= 1
                                    CurrentN -= 1
                                    Classification = "E-1:D"
                                    GoTo LoopExit
                                End If
                                i += 1
                            Next
                            For j = 0 To NStagesI - 2
                                If MasterProb <= CumProb(i) Then
                                    CurrentI(j + 1) -= 1
                                    CurrentI(j + 2) += 1
                                    Classification = "I:" & j + 1 & "-" & j + 2
                                    GoTo LoopExit
                                End If
                                i += 1
                            Next
                            If MasterProb <= CumProb(i) Then
                                CurrentI(j + 1) -= 1
                                CurrentI(0) -= 1
                                CurrentN -= 1
                                Classification = "I-1:DD"
                            Else
                                i += 1
                                For j = 0 To NStagesI - 1
                                    If MasterProb <= CumProb(i) Then
                                        CurrentI(j + 1) -= 1
                                        CurrentI(0) -= 1
                                        CurrentN -= 1
                                        Classification = "I-1:D"
                                        Exit For
                                    End If
                                    i += 1
                                Next
                            End If
                        End If
                    End If
LoopExit:
                    ' The count rises even if no branch matched the draw.
                    CurrentEvent += 1

                    If bWriteDebug Then
                        DebugSW.WriteLine("Event: " & Classification)
                        Classification = CurrentS
                        For j = 0 To NStagesE - 1
                            Classification &= ", " & CurrentE(j + 1)
                        Next
                        For j = 0 To NStagesI - 1
                            Classification &= ", " & CurrentI(j + 1)
                        Next
                        Classification &= ", " & CurrentN
                        DebugSW.WriteLine(Classification)
                        DebugSW.Flush()
                    End If

                    If TimeToFirstFadeout = -1 Then
                        If CurrentE(0) = 0 And CurrentI(0) = 0 Then
                            TimeToFirstFadeout = Duration
                        End If
                    End If

                    If TimeToExtinction = -1 Then
                        ' The run stops at once, since with N = 0 the transmission term would
                        ' divide by zero.
                        If CurrentN = 0 Then
                            TimeToExtinction = Duration
                            Exit Do
                        End If
                    End If

                Loop
                ' The state the run ended in holds until the end time.
                For j = CurrentTimeStep + 1 To TimeSeriesSteps
                    ' CurrentTimeStep is the step of the last recorded event, or 0 if none was
                    ' recorded, in which case every step gets the starting state.
                    TimeSeriesS(j) = CurrentS : TimeSeriesE(j) = CurrentE(0) : TimeSeriesI(j) = CurrentI(0) : TimeSeriesN(j) = CurrentS + CurrentE(0) + CurrentI(0)
                Next

                If bWriteDebug Then
                    DebugSW.WriteLine("")
                    DebugSW.WriteLine("Time,S,E,I,N")
                    For j = 0 To TimeSeriesSteps
                        ' Time is rebuilt as SimStepTime * j, matching TimeSeriesT.
                        DebugSW.WriteLine(SimStepTime * j & "," & TimeSeriesS(j) & _
                            ", " & TimeSeriesE(j) & ", " & TimeSeriesI(j) & _
                            ", " & TimeSeriesN(j))
                    Next
                    DebugSW.Flush()
                    DebugSW.Close()
                    DebugSW = Nothing
                    DebugFS.Close()
                    DebugFS = Nothing
                End If

                ' An empty path means no file is written. The CSV replaces any existing file and
                ' has one row per step with the same columns as the debug dump.
                If sOutFile <> "" Then
                    Dim FS As New System.IO.FileStream(sOutFile, System.IO.FileMode.Create)
                    Dim SW As New System.IO.StreamWriter(FS)
                    SW.WriteLine("Time,S,E,I,N")
                    For j = 0 To TimeSeriesSteps
                        SW.WriteLine(SimStepTime * j & "," & TimeSeriesS(j) & _
                            ", " & TimeSeriesE(j) & ", " & TimeSeriesI(j) & _
                            ", " & TimeSeriesN(j))
                    Next
                    SW.Flush()
                    SW.Close()
                    SW = Nothing
                    FS.Close()
                    FS = Nothing

                End If

                Return CurrentEvent

            Catch ex As Exception
                ' The function ends here without a Return, so it yields the default Long value 0.
                ShowErrorMessage(ex)
            End Try
        End Function

    End Class

End Namespace
