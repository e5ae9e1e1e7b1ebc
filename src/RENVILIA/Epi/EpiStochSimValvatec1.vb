' Runs one stochastic realisation of an epidemic with susceptible, exposed and infectious classes.
' Each next event and its waiting time are drawn from the current event rates, and the state is
' sampled onto a fixed time grid. The exposed and infectious periods are each split into a set
' number of sub-stages, and each sub-stage is passed at the class rate times the stage count, so
' the whole period keeps the same mean. Callers construct it with a duration and grid step, then
' set population, rates and optionally stages, a debug log and an output file. They then call
' Calculate2 and read the results through the read-only properties, all of which share the class
' fields.
Option Strict Off
Option Explicit On

Imports GardaTia.RENVILIA.Math

Namespace RENVILIA.Epi
Friend Class EpiStochSimValvatec1
    Inherits BTProgressMonitor

    ' Class vars
    Private SimEndTime, SimStepTime As Double
    ''' <summary>
    ''' Index of the last grid bin; each series array has TimeSeriesSteps + 1 entries, and bin k
    ''' covers the times from k to k + 1 grid steps.
    ''' </summary>
    Private TimeSeriesSteps As Integer
    ''' <summary>
    ''' Live class totals changed by each event in Calculate2; every event branch there keeps
    ''' CurrentN equal to S + E + I.
    ''' </summary>
    Private CurrentS, CurrentE, CurrentI, CurrentN As Integer
    Private TimeSeriesS(), TimeSeriesE(), TimeSeriesI(), TimeSeriesN() As Integer
    Private TimeSeriesT() As Double
    ''' <summary>
    ''' Per grid bin, set to 1 when any state recorded in that bin had exposed or infectious
    ''' individuals; the code never sets it back to 0.
    ''' </summary>
    Private TimeSeriesP() As Byte
    ''' <summary>
    ''' Number of sub-stages for the exposed and infectious periods; both must be at least 1 for
    ''' Calculate2 to fill its stage arrays.
    ''' </summary>
    Private EStages As Integer = 1
    Private IStages As Integer = 1
    ''' <summary>
    ''' RBirth, RDeath, RExposure and RInfection are per-capita rates, RBeta multiplies S times I,
    ''' and RExternalInfection is a flat rate that does not depend on the population, all in the
    ''' time unit of SimEndTime.
    ''' </summary>
    Private RBirth, RDeath, RExposure, RInfection, RBeta, RExternalInfection As Double
    Private ExtInfCnt As Integer
    Private TransCnt As Integer
    Private TimeToMaxI As Double
    Private MaxI As Integer

    Private DebugFS As IO.FileStream
    Private DebugSW As IO.StreamWriter
    Private bWriteDebug As Boolean = False
    ''' <summary>
    ''' -1 means the event was not seen; otherwise this is the simulated time of the event after
    ''' which it was first seen.
    ''' </summary>
    Private TimeToFirstFadeout As Double = -1
    Private TimeToExtinction As Double = -1
    Private sOutFile As String = ""

    ' Constructor
    Friend Sub New(ByVal SimulationDuration As Double, ByVal SimulationStepTime As Double)
        ' Set parameter values
        SimEndTime = SimulationDuration
        SimStepTime = SimulationStepTime

        ' Setup array for time series
        TimeSeriesSteps = CInt(Int(SimulationDuration / SimulationStepTime))
        ' The step count is truncated: a duration of 10 with step 0.3 gives Int(33.3) = 33, so the
        ' arrays run from 0 to 33 and the last grid time is 9.9, not 10.
        ReDim TimeSeriesS(TimeSeriesSteps)
        ReDim TimeSeriesE(TimeSeriesSteps)
        ReDim TimeSeriesI(TimeSeriesSteps)
        ReDim TimeSeriesN(TimeSeriesSteps)
        ReDim TimeSeriesT(TimeSeriesSteps)
        ReDim TimeSeriesP(TimeSeriesSteps)

        Dim i As Integer
        ' Bin 0 keeps the default time 0, and each later bin holds its start time, i times the
        ' step.
        For i = 1 To TimeSeriesSteps
            TimeSeriesT(i) = i * SimStepTime
        Next i
    End Sub

    Friend Sub InitializePopulation(ByVal NS As Integer, ByVal NE As Integer, ByVal NI As Integer)
        CurrentS = NS
        CurrentE = NE
        CurrentI = NI
        ' Calculate2 places all of CurrentE in the first exposed sub-stage and all of CurrentI in
        ' the first infectious sub-stage.
        CurrentN = CurrentS + CurrentE + CurrentI
    End Sub

    ''' <summary>
    ''' Exposure and Infectious are the exit rates of the whole exposed and infectious periods;
    ''' Calculate2 multiplies them by the stage count so that each sub-stage is passed faster.
    ''' </summary>
    Friend Sub InitializeRates(ByVal Birth As Double, ByVal Death As Double, ByVal Exposure As Double, ByVal Infectious As Double, ByVal Beta As Double, Optional ByVal ExternalInfection As Double = 0)
        RBirth = Birth
        RDeath = Death
        RExposure = Exposure
        RInfection = Infectious
        RBeta = Beta
        RExternalInfection = ExternalInfection
    End Sub

    ''' <summary>
    ''' Takes effect only if called before Calculate2, which sizes its stage arrays and event slots
    ''' from these values when it starts.
    ''' </summary>
    Friend Sub SetNStages(ByVal StagesE As Integer, ByVal StagesI As Integer)
        EStages = StagesE
        IStages = StagesI
    End Sub

    Friend Sub InitializeDebug(ByVal DebugFile As String)
        bWriteDebug = True
        ' FileMode.Create replaces any existing file; Calculate2 closes both objects after a run
        ' that completes.
        DebugFS = New IO.FileStream(DebugFile, IO.FileMode.Create)
        DebugSW = New IO.StreamWriter(DebugFS)
    End Sub

    Friend Sub SetOutputFile(ByVal FilePath As String)
        sOutFile = FilePath
    End Sub

    ''' <summary>
    ''' Returns the internal array itself, so changes made by the caller alter the stored series.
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

    ' Main class method computes the simulation and returns the number of iterations
    Friend Function Calculate2() As Long
        Dim dblTime As Double
        Dim EventProb(), EventCDF(), CumulativeProb, dblRnd As Double
        Dim Ix, Iy, It, EventIndex As Integer
        Dim describeEvent As String
        Dim lngIterations As Long

        ' Exponential distribution provides values to progress into the next ln
        Dim ExpDist As New Exponential(1)
        Dim dblDelta As Double

        ' These variables let you check the number of stages for each E and I class
        ' This is needed because there is no rate S-E1 (exposure)
        ' and this screws up the calculations of prob for each event
        ' Example, EStages is 2, so you need to operate over E1 and E2
        ' even though you have only one rate of exposure
        Dim TimeLastPeriod As Integer
        ' Per-stage head counts; only these arrays track where each individual is in its
        ' progression, while CurrentE and CurrentI hold the totals.
        Dim Event_E(EStages - 1), Event_I(IStages - 1) As Integer

        ' Initialize return value
        describeEvent = ""
        lngIterations = 0

        ' Initialize Time Series
        TimeSeriesS(0) = CurrentS
        TimeSeriesE(0) = CurrentE
        TimeSeriesI(0) = CurrentI
        TimeSeriesN(0) = CurrentS + CurrentE + CurrentI

        ' Initialize Init Events
        Event_E(0) = CurrentE
        ' Each call restarts with everyone exposed or infectious in the first sub-stage, whatever
        ' state a previous call ended in.
        Event_I(0) = CurrentI

        ' Initialize First Fadeout
        TimeToFirstFadeout = -1

        ' Initialize Time To Extinction
        TimeToExtinction = -1

        ' Initialize Max I
        MaxI = CurrentI
        TimeToMaxI = 0

        ' Define working event array
        Dim TotalEvents As Integer = 5 + EStages * 2 + IStages * 2
        ReDim EventProb(TotalEvents - 1)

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
            ' dblTime starts at 0; each pass computes all rates from the current state, draws a
            ' waiting time, records the pre-event state on the grid, then applies one event.
            While dblTime <= SimEndTime
                ' Event probabilities
                ' Birth
                EventProb(0) = RBirth * CurrentN
                ' SDeath
                EventProb(1) = CurrentS * RDeath
                ' Exposure
                EventProb(2) = RBeta * CurrentS * CurrentI
                ' External Infection
                EventProb(3) = RExternalInfection
                ' Outgoing exposure
                EventIndex = 4
                For Ix = 0 To EStages - 1
                    ' Each sub-stage exits at RExposure * EStages per individual, so the exposed
                    ' period is a sum of EStages exponential steps with mean 1 / RExposure; for
                    ' example RExposure 0.5 with 2 stages gives rate 1 per stage and a mean of 1 +
                    ' 1 = 2.
                    EventProb(EventIndex) = RExposure * EStages * Event_E(Ix)
                    EventIndex += 1
                Next Ix
                ' Exit from queue E, Death
                For Ix = 0 To EStages - 1
                    EventProb(EventIndex) = RDeath * Event_E(Ix)
                    EventIndex += 1
                Next Ix
                For Iy = 0 To IStages - 1
                    ' Outgoing infection
                    EventProb(EventIndex) = RInfection * IStages * Event_I(Iy)
                    EventIndex += 1
                Next Iy
                ' Death
                For Iy = 0 To IStages - 1
                    EventProb(EventIndex) = RDeath * Event_I(Iy)
                    EventIndex += 1
                Next Iy

                ' Compute PDF
                CumulativeProb = 0
                For Ix = 0 To TotalEvents - 1
                    CumulativeProb += EventProb(Ix)
                Next Ix
                ' A total rate of zero means no event can ever happen, so the run stops here and
                ' the later steps keep the final state.
                If CumulativeProb = 0 Then
                    ' Fills from the bin after the last one written up to the end; TimeSeriesP is
                    ' set only where infection is still present.
                    For Ix = TimeLastPeriod + 1 To TimeSeriesSteps
                        TimeSeriesS(Ix) = CurrentS
                        TimeSeriesE(Ix) = CurrentE
                        TimeSeriesI(Ix) = CurrentI
                        TimeSeriesN(Ix) = CurrentS + CurrentE + CurrentI
                        If CurrentE + CurrentI > 0 Then TimeSeriesP(Ix) = 1
                    Next Ix
                    Exit While
                End If
                For Ix = 0 To TotalEvents - 1
                    ' Dividing by the total turns rates into event probabilities, while
                    ' CumulativeProb keeps the total rate for the waiting-time draw below.
                    EventProb(Ix) /= CumulativeProb
                Next Ix

                ' Compute CDF
                ReDim EventCDF(TotalEvents - 1)
                EventCDF(0) = EventProb(0)
                ' The last entry sums to 1 up to rounding, and the uniform draw is compared
                ' against these cut points in slot order.
                For Ix = 1 To TotalEvents - 1
                    EventCDF(Ix) = EventCDF(Ix - 1) + EventProb(Ix)
                Next Ix

                ' Assign exponential component to next period
                ' Mean of an exponential is inverse of prob
                dblDelta = ExpDist.NextValue(1 / CumulativeProb)
                ' Time advances before the event is applied, so the event takes place at the new
                ' dblTime; a total rate of 4 gives waits that average 0.25.
                dblTime += dblDelta

                ' Obtain Time step
                Dim TimeStep As Integer = TimeSeriesSteps
                ' The bin is the floor of time over step, capped at the last bin so that a jump
                ' past SimEndTime still writes the final bin; for example step 0.5 and time 2.7
                ' give bin 5.
                If Int(dblTime / SimStepTime) <= TimeSeriesSteps Then TimeStep = CInt(Int(dblTime / SimStepTime))

                ' Update Time Series
                TimeSeriesS(TimeStep) = CurrentS
                ' The state written is the one that held up to dblTime, before this event; several
                ' events in one bin overwrite each other, so the bin keeps the state from just
                ' before the last of them.
                TimeSeriesE(TimeStep) = CurrentE
                TimeSeriesI(TimeStep) = CurrentI
                TimeSeriesN(TimeStep) = CurrentS + CurrentE + CurrentI
                If CurrentE + CurrentI > 0 Then TimeSeriesP(TimeStep) = 1

                ' Update Time Series for mechanistically constant periods
                If TimeStep - TimeLastPeriod > 1 Then
                    ' Bins skipped by a long wait get the unchanged state; for example last bin 2
                    ' and new bin 5 fill bins 3 and 4, while bin 5 was written above.
                    For Ix = TimeLastPeriod + 1 To TimeStep - 1
                        TimeSeriesS(Ix) = CurrentS
                        TimeSeriesE(Ix) = CurrentE
                        TimeSeriesI(Ix) = CurrentI
                        TimeSeriesN(Ix) = CurrentS + CurrentE + CurrentI
                        If CurrentE + CurrentI > 0 Then TimeSeriesP(Ix) = 1
                    Next Ix
                End If
                ' Remembered so that the next pass and the zero-rate exit know which bins are
                ' already filled; an event timed beyond SimEndTime is recorded only as the
                ' pre-event state and is not applied.
                TimeLastPeriod = TimeStep

                ' Exit loop if done
                If dblTime > SimEndTime Then Exit While

                ' Pick and event type and do something
                dblRnd = Initialization.G_MASTER_RANDOM.NextDouble

                If bWriteDebug Then
                    DebugSW.WriteLine("Prob, CumProb, SUM=" & CumulativeProb)
                    For Ix = 0 To TotalEvents - 1
                        DebugSW.WriteLine(EventProb(Ix) & ", " & EventCDF(Ix))
                    Next Ix
                    DebugSW.WriteLine("")
                    DebugSW.WriteLine("Time: " & dblTime & ", interval: " & dblDelta & ", current step: " & TimeLastPeriod)
                    DebugSW.WriteLine("Uniform value: " & dblRnd)
                End If

                ' If rounding leaves the draw above every cut point, no branch changes the state,
                ' but the pass still counts as an iteration.
                describeEvent = "NO EVENT"
                ' The first cut point at or above the draw picks the event; a draw of 0.3 with cut
                ' points 0.1, 0.25 and 0.6 selects exposure, slot 2.
                If dblRnd <= EventCDF(0) Then
                    ' Births!
                    CurrentS += 1
                    CurrentN += 1
                    describeEvent = "S+1:B"
                ElseIf dblRnd <= EventCDF(1) Then
                    ' Susceptible death
                    CurrentS -= 1
                    CurrentN -= 1
                    describeEvent = "S-1:D"
                ElseIf dblRnd <= EventCDF(2) Then
                    ' New infection triggering the E queue
                    CurrentS -= 1
                    ' Exposure leaves N unchanged: one individual moves from S to the first E
                    ' sub-stage.
                    CurrentE += 1

                    ' Register at the first exposed class
                    Event_E(0) += 1
                    TransCnt += 1
                    describeEvent = "S-1:T"
                ElseIf dblRnd <= EventCDF(3) Then
                    ' New external infection
                    Event_I(0) += 1
                    CurrentI += 1
                    CurrentN += 1

                    ' Update ExtInf count
                    ExtInfCnt += 1

                    ' Update max I
                    If CurrentI > MaxI Then
                        MaxI = CurrentI
                        TimeToMaxI = dblTime
                    End If

                    describeEvent = "I+1:ExtInf"
                Else
                    ' We still have to advance one position in the E or I progression

                    ' Now, are we exiting some substage articifial class of E?
                    It = 4

                    ' Scan and register transitions in E
                    For Ix = 0 To EStages - 2
                        ' Slot It = 4 + Ix moves one individual from stage Ix to stage Ix + 1; the
                        ' totals stay the same because the move is internal to E.
                        If dblRnd <= EventCDF(It) Then
                            Event_E(Ix) -= 1
                            ' New status for E1
                            Event_E(Ix + 1) += 1
                            describeEvent = "E:" & Ix + 1 & "-" & Ix + 2
                            GoTo skip
                        End If
                        It += 1
                    Next Ix
                    ' Now, what about the jump to the first substage I?
                    If dblRnd <= EventCDF(It) Then
                        Event_E(Ix) -= 1
                        ' New status for E1
                        Event_I(0) += 1
                        CurrentE -= 1
                        CurrentI += 1

                        ' Update max I
                        If CurrentI > MaxI Then
                            MaxI = CurrentI
                            TimeToMaxI = dblTime
                        End If

                        describeEvent = "E-I"
                        GoTo skip
                    Else
                        ' It now points past all E progression slots, at the first E death slot, 4
                        ' + EStages.
                        It += 1
                    End If


                    ' Other death in the pre-infectious process
                    For Ix = 0 To EStages - 1
                        ' E death slots follow in stage order, and a death removes the individual
                        ' from its stage, from E and from N.
                        If dblRnd <= EventCDF(It) Then
                            Event_E(Ix) -= 1
                            CurrentE -= 1
                            CurrentN -= 1
                            describeEvent = "E-1:D"
                            GoTo skip
                        End If
                        It += 1
                    Next Ix

                    ' Scan and register transitions in I (except last class
                    For Ix = 0 To IStages - 2
                        If dblRnd <= EventCDF(It) Then
                            Event_I(Ix) -= 1
                            ' New status for E1
                            Event_I(Ix + 1) += 1
                            describeEvent = "I:" & Ix + 1 & "-" & Ix + 2
                            GoTo skip
                        End If
                        It += 1

                    Next Ix
                    ' Now, what about the jump from post-infectious artificial classes to recovery?
                    If dblRnd <= EventCDF(It) Then
                        Event_I(Ix) -= 1
                        CurrentI -= 1
                        CurrentN -= 1
                        describeEvent = "I-1:DD"
                    Else
                        It += 1

                        ' Other death
                        For Ix = 0 To IStages - 1
                            If dblRnd <= EventCDF(It) Then
                                Event_I(Ix) -= 1
                                CurrentI -= 1
                                CurrentN -= 1
                                describeEvent = "I-1:D"
                                Exit For
                            End If
                            It += 1
                        Next Ix
                    End If
                End If
skip:
                ' Increment iterator after event
                lngIterations += 1
                If bWriteDebug Then
                    DebugSW.WriteLine("Event: " & describeEvent)
                    ' describeEvent is reused here for the state totals, only for logging; it is
                    ' reset to NO EVENT at the next event.
                    describeEvent = CurrentS & ", " & CurrentE & ", " & CurrentI & ", " & CurrentN
                    DebugSW.WriteLine(describeEvent)
                    DebugSW.Flush()
                End If

                ' Find fadeout
                If TimeToFirstFadeout = -1 Then
                    If CurrentE = 0 And CurrentI = 0 Then
                        TimeToFirstFadeout = dblTime
                    End If
                End If

                ' Find extinction
                If TimeToExtinction = -1 Then
                    ' With N at 0, every rate except external infection is 0; the loop stops, and
                    ' the bins after TimeLastPeriod keep what they already held, which for a new
                    ' object is zeros from ReDim.
                    If CurrentN = 0 Then
                        TimeToExtinction = dblTime
                        Exit While
                    End If
                End If
            End While

            ' The debug writer and stream are closed and cleared only when the run reaches this
            ' point.
            If bWriteDebug Then
                DebugSW.WriteLine("")
                DebugSW.WriteLine("Time,S,E,I,N")
                For Ix = 0 To TimeSeriesSteps
                    DebugSW.WriteLine((SimStepTime * Ix) & "," & TimeSeriesS(Ix) & ", " & TimeSeriesE(Ix) & ", " & TimeSeriesI(Ix) & ", " & TimeSeriesN(Ix))
                Next Ix
                DebugSW.Flush()
                DebugSW.Close()
                DebugSW = Nothing
                DebugFS.Close()
                DebugFS = Nothing
            End If

            ' The CSV has a header and then one row per bin, with time rebuilt as step times
            ' index; after the time field, values are separated by a comma and a space.
            If sOutFile <> "" Then
                ' Write results
                Dim fs As New IO.FileStream(sOutFile, IO.FileMode.Create)
                Dim sw As New System.IO.StreamWriter(fs)
                sw.WriteLine("Time,S,E,I,N")
                For Ix = 0 To TimeSeriesSteps
                    sw.WriteLine((SimStepTime * Ix) & "," & TimeSeriesS(Ix) & ", " & TimeSeriesE(Ix) & ", " & TimeSeriesI(Ix) & ", " & TimeSeriesN(Ix))
                Next Ix
                sw.Flush()
                sw.Close()
                sw = Nothing
                fs.Close()
                fs = Nothing
            End If

            ' The count includes every pass that applied or tried an event, but not a final pass
            ' whose time stepped beyond SimEndTime.
            Return lngIterations

        Catch e As Exception

            ' After an error the function ends without a Return, so it yields the Long default of
            ' 0.
            Initialization.ShowErrorMessage(e)

        End Try
    End Function
    
End Class
End Namespace
