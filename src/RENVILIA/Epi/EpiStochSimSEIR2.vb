Option Strict Off
Option Explicit On

Imports System.IO

Namespace RENVILIA.Epi
    Friend Class EpiStochSimSEIR2
        Inherits BTProgressMonitor

        ''' <summary>
        ''' These are the running compartment sizes, and Calculate changes them in place. After
        ''' every event it keeps CurrentN equal to S + E + I + R, and keeps CurrentE and CurrentI
        ''' equal to the sums of their stage arrays.
        ''' </summary>
        Private CurrentS As Integer
        Private CurrentE As Integer
        Private CurrentI As Integer
        Private CurrentR As Integer
        Private CurrentN As Integer
        ''' <summary>
        ''' These are the stage counts of the exposed and infectious chains. Calculate sizes its
        ''' stage arrays from them and writes stage 0 before its Try block, so a value below 1 makes
        ''' Calculate fail outside the error handler.
        ''' </summary>
        Private EStages As Integer = 1
        Private IStages As Integer = 1
        ''' <summary>
        ''' RBirth is scaled by total N, RDeath applies per head to every compartment, RBeta
        ''' multiplies S times I, and RExternalInfection is an absolute rate that does not depend on
        ''' population size.
        ''' </summary>
        Private RBirth As Double
        Private RDeath As Double
        ''' <summary>
        ''' Ignoring deaths, RExposure and RInfection set a mean total time of 1/RExposure in E and
        ''' 1/RInfection in I. Each stage runs at the rate multiplied by its stage count.
        ''' </summary>
        Private RExposure As Double
        Private RInfection As Double
        Private RBeta As Double
        Private RExternalInfection As Double
        ''' <summary>
        ''' These event counters and the peak tracking below are reset at the start of every
        ''' Calculate call.
        ''' </summary>
        Private ExtInfCnt As Integer
        Private TransCnt As Integer
        Private TimeToMaxI As Double
        Private MaxI As Integer
        Private BirthCnt As Integer
        Private DeathCnt As Integer
        ''' <summary>
        ''' The debug writer is opened by InitializeDebug and closed at the end of Calculate, so
        ''' InitializeDebug must be called again before each run that should log.
        ''' </summary>
        Private DebugFS As System.IO.FileStream
        Private DebugSW As System.IO.StreamWriter
        Private bWriteDebug As Boolean = False
        ''' <summary>
        ''' A value of -1 marks that the event has not happened yet. Calculate resets both fields to
        ''' -1 before each run.
        ''' </summary>
        Private TimeToFirstFadeout As Double = -1.0#
        Private TimeToExtinction As Double = -1.0#
        Private sOutFile As String = ""

        '--------------------------------------------------------------------------------
        'DESCRIPTION: Initialization.
        '--------------------------------------------------------------------------------
        Friend Sub New()

        End Sub

        '--------------------------------------------------------------------------------
        'DESCRIPTION: Initialization.
        '--------------------------------------------------------------------------------
        Friend Sub InitializePopulation(ByVal NS As Integer, ByVal NE As Integer, ByVal NI As Integer, ByVal NR As Integer)

            'set current state
            CurrentS = NS
            CurrentE = NE
            CurrentI = NI
            CurrentR = NR
            ' N is summed once here. Calculate then adjusts it event by event instead of summing
            ' again.
            CurrentN = CurrentS + CurrentE + CurrentI + CurrentR

        End Sub

        '--------------------------------------------------------------------------------
        'DESCRIPTION: Initialization.
        '--------------------------------------------------------------------------------
        Friend Sub InitializeRates(ByVal Birth As Double, _
                                   ByVal Death As Double, _
                                   ByVal Exposure As Double, _
                                   ByVal Infectious As Double, _
                                   ByVal Beta As Double, _
                                   Optional ByVal ExternalInfection As Double = 0.0#)


            'set rates
            RBirth = Birth
            RDeath = Death
            RExposure = Exposure
            RInfection = Infectious
            RBeta = Beta
            ' With the default of 0 the external-infection slot has zero weight. The total rate
            ' can then fall to zero, which ends Calculate.
            RExternalInfection = ExternalInfection

        End Sub

        '--------------------------------------------------------------------------------
        'DESCRIPTION: Initialization.
        '--------------------------------------------------------------------------------
        Friend Sub SetNStages(ByVal StagesE As Integer, ByVal StagesI As Integer)

            'set stages
            EStages = StagesE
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

            sOutFile = FilePath

        End Sub

        '--------------------------------------------------------------------------------
        'DESCRIPTION: Time to first fadeout.
        '--------------------------------------------------------------------------------
        Friend ReadOnly Property SimulationTimeToFirstFadeout() As Double

            Get

                Return TimeToFirstFadeout

            End Get

        End Property

        '--------------------------------------------------------------------------------
        'DESCRIPTION: Time to Extinciton.
        '--------------------------------------------------------------------------------
        Friend ReadOnly Property SimulationTimeToExtinction() As Double

            Get

                ' Set only when the population is already empty at the first fadeout, because the
                ' fadeout check ends the run; otherwise it stays -1.
                Return TimeToExtinction

            End Get

        End Property

        '--------------------------------------------------------------------------------
        'DESCRIPTION: Returns successful external infection count.
        '--------------------------------------------------------------------------------
        Friend ReadOnly Property SimulationExternalInfectionCount() As Integer

            Get

                ' External infections go straight into the first infectious stage and also add to
                ' N.
                Return ExtInfCnt

            End Get

        End Property

        '--------------------------------------------------------------------------------
        'DESCRIPTION: Returns successful transmission count.
        '--------------------------------------------------------------------------------
        Friend ReadOnly Property SimulationTransmissionCount() As Integer

            Get

                ' Counts only S-to-E transmissions, not external infections.
                Return TransCnt

            End Get

        End Property

        '--------------------------------------------------------------------------------
        'DESCRIPTION: Returns end of simulation birth count.
        '--------------------------------------------------------------------------------
        Friend ReadOnly Property SimulationBirthCount() As Integer

            Get

                ' Births always enter S.
                Return BirthCnt

            End Get

        End Property

        '--------------------------------------------------------------------------------
        'DESCRIPTION: Returns end of simulation death count.
        '--------------------------------------------------------------------------------
        Friend ReadOnly Property SimulationDeathCount() As Integer

            Get

                Return DeathCnt

            End Get

        End Property

        '--------------------------------------------------------------------------------
        'DESCRIPTION: Returns time to max infectious.
        '--------------------------------------------------------------------------------
        Friend ReadOnly Property SimulationTimeToMaxInfectious() As Double

            Get

                ' Time stamp of the event that set the current MaxI.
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
            ' reciprocal of the current total rate.
            Dim RandExp As New GardaTia.RENVILIA.Math.Exponential(1.0#)

            'declarations
            Dim Rates() As Double
            Dim ProbRates() As Double
            Dim CurrentEStages() As Integer
            Dim CurrentIStages() As Integer
            Dim sEvent As String = ""
            Dim lEvents As Long = 0
            Dim dDeltaT As Double

            ' The stage arrays are rebuilt on each call from the current stage counts.
            ReDim CurrentEStages(0 To EStages - 1)
            ReDim CurrentIStages(0 To IStages - 1)

            ' All initially exposed and infectious individuals start in stage 0 of their chains.
            CurrentEStages(0) = CurrentE
            CurrentIStages(0) = CurrentI

            ' Results are reset so runs do not mix. The populations are not reset and continue
            ' from where the previous run left them.
            TimeToFirstFadeout = -1.0#
            TimeToExtinction = -1.0#
            MaxI = CurrentI
            TimeToMaxI = 0.0#
            ExtInfCnt = 0
            TransCnt = 0
            BirthCnt = 0
            DeathCnt = 0

            'total number of events

            Dim DebugNTimes As Integer
            ' DebugT is the simulated clock, starting at 0 on each call, and every recorded time
            ' comes from it.
            Dim DebugT As Double

            ' Event slots are: 0 birth, 1 S death, 2 transmission, 3 external infection, then
            ' exposed progressions, exposed deaths, infectious progressions, infectious deaths and
            ' R death. With EStages = 2 and IStages = 3, TotEvents is 16, and these groups start
            ' at slots 4, 6, 8, 11 and 14.
            Dim TotEvents As Integer = 6 + (2 * EStages) + (2 * IStages)
            ReDim Rates(0 To TotEvents - 1)

            ' The parameter dump is flushed at once, so it is on disk even if the run fails later.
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
                DebugSW.WriteLine("Start R: " & CStr(CurrentR))
                DebugSW.WriteLine("E Stages: " & CStr(EStages))
                DebugSW.WriteLine("I Stages: " & CStr(IStages))
                DebugSW.WriteLine("External infection: " & CStr(RExternalInfection))
                DebugSW.WriteLine("")
                DebugSW.Flush()

            End If

            Try

                Do

                    'get event rates
                    Rates(0) = RBirth * CurrentN
                    ' Rates are recomputed each step because every event changes the counts they
                    ' depend on.
                    Rates(1) = CurrentS * RDeath
                    Rates(2) = RBeta * CurrentS * CurrentI
                    Rates(3) = RExternalInfection

                    Dim j As Integer

                    j = 4

                    Dim k As Integer

                    For k = 0 To EStages - 1
                        ' Multiplying by EStages gives each of the EStages exponential stages a
                        ' mean of 1/(RExposure*EStages), so the chain keeps a mean of 1/RExposure.
                        Rates(j) = RExposure * EStages * CurrentEStages(k)
                        j = j + 1
                    Next k

                    For k = 0 To EStages - 1
                        Rates(j) = RDeath * CurrentEStages(k)
                        j = j + 1
                    Next k

                    For k = 0 To IStages - 1
                        ' Same staging rule for the infectious chain, using IStages.
                        Rates(j) = RInfection * IStages * CurrentIStages(k)
                        j = j + 1
                    Next k

                    For k = 0 To IStages - 1
                        Rates(j) = RDeath * CurrentIStages(k)
                        j = j + 1
                    Next k

                    ' Here j equals 4 + 2*EStages + 2*IStages, the R death slot.
                    Rates(j) = CurrentR * RDeath

                    'sum rates
                    Dim dSumRates As Double = 0.0#

                    For j = 0 To TotEvents - 1
                        dSumRates = dSumRates + Rates(j)
                    Next j

                    'if population with birth and death rates as 0s = 0 then no more events and continuum is broken; exit do loop
                    If dSumRates = 0.0# Then
                        Exit Do
                    End If

                    'get probability rates
                    For j = 0 To TotEvents - 1
                        Rates(j) = Rates(j) / dSumRates
                    Next j

                    'get cummulative probability rates
                    ReDim ProbRates(0 To TotEvents - 1)

                    ' Slot j accumulates the probability that the event lies in slots 0 to j. For
                    ' example, normalized rates 0.2, 0.1, 0.5, 0, 0.2 give 0.2, 0.3, 0.8, 0.8,
                    ' 1.0.
                    ProbRates(0) = Rates(0)

                    For j = 1 To TotEvents - 1
                        ProbRates(j) = ProbRates(j - 1) + Rates(j)
                    Next j

                    'get next event delta t
                    dDeltaT = RandExp.NextValue(1.0# / dSumRates)

                    'increment time
                    DebugT = DebugT + dDeltaT

                    'get random number to assess event
                    Dim r As Double = Initialization.G_MASTER_RANDOM.NextDouble()

                    'update population according to which event
                    sEvent = "NO EVENT"

                    ' r, taken from [0, 1), selects the first slot whose cumulative value reaches
                    ' it. With the values above, r = 0.25 selects slot 1, an S death, and r = 0.8
                    ' selects slot 2, because a zero-rate slot shares its predecessor's value and
                    ' the earlier test wins.
                    If r <= ProbRates(0) Then

                        'birth
                        CurrentS = CurrentS + 1
                        CurrentN = CurrentN + 1
                        BirthCnt = BirthCnt + 1

                    ElseIf r <= ProbRates(1) Then

                        'death
                        CurrentS = CurrentS - 1
                        CurrentN = CurrentN - 1
                        DeathCnt = DeathCnt + 1

                    ElseIf r <= ProbRates(2) Then

                        'new exposed/transmission
                        CurrentS = CurrentS - 1
                        ' Transmission moves one individual from S into the first exposed stage,
                        ' so N is unchanged.
                        CurrentE = CurrentE + 1
                        CurrentEStages(0) = CurrentEStages(0) + 1
                        TransCnt = TransCnt + 1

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

                        'exposed states
                        j = 4

                        ' These are stage k to k+1 moves for every exposed stage except the last.
                        ' j advances with k, so slot 4 + k is tested.
                        For k = 0 To EStages - 2

                            If r <= ProbRates(j) Then

                                CurrentEStages(k) = CurrentEStages(k) - 1
                                CurrentEStages(k + 1) = CurrentEStages(k + 1) + 1
                                GoTo SkipReminder

                            End If

                            j = j + 1

                        Next k

                        'new infectious from latent
                        If r <= ProbRates(j) Then

                            ' After the loop, k equals EStages - 1 and j equals 3 + EStages, so
                            ' this is the last exposed stage moving into infectious stage 0. With
                            ' EStages = 1 the loop is skipped, and k = 0, j = 4.
                            CurrentEStages(k) = CurrentEStages(k) - 1
                            CurrentIStages(0) = CurrentIStages(0) + 1
                            CurrentE = CurrentE - 1
                            CurrentI = CurrentI + 1

                            'max I
                            If CurrentI > MaxI Then
                                MaxI = CurrentI
                                TimeToMaxI = DebugT
                            End If

                            GoTo SkipReminder

                        End If

                        'exposed deaths
                        j = j + 1

                        ' j now points at the first exposed-death slot, 4 + EStages.
                        For k = 0 To EStages - 1

                            If r <= ProbRates(j) Then

                                CurrentEStages(k) = CurrentEStages(k) - 1
                                CurrentE = CurrentE - 1
                                CurrentN = CurrentN - 1
                                DeathCnt = DeathCnt + 1
                                GoTo SkipReminder

                            End If

                            j = j + 1

                        Next k

                        'infectious states
                        For k = 0 To IStages - 2

                            ' Infectious progressions start at slot 4 + 2*EStages, continuing from
                            ' where the exposed deaths left j.
                            If r <= ProbRates(j) Then

                                CurrentIStages(k) = CurrentIStages(k) - 1
                                CurrentIStages(k + 1) = CurrentIStages(k + 1) + 1

                                GoTo SkipReminder

                            End If

                            j = j + 1

                        Next k

                        'new recovered from infectious
                        If r <= ProbRates(j) Then

                            ' k is IStages - 1 here, so recovery only leaves from the last
                            ' infectious stage.
                            CurrentIStages(k) = CurrentIStages(k) - 1
                            CurrentI = CurrentI - 1
                            CurrentR = CurrentR + 1

                            GoTo SkipReminder

                        End If

                        'death infectious
                        j = j + 1

                        ' Infectious deaths start one slot after recovery.
                        For k = 0 To IStages - 1

                            If r <= ProbRates(j) Then

                                CurrentIStages(k) = CurrentIStages(k) - 1
                                CurrentI = CurrentI - 1
                                CurrentN = CurrentN - 1
                                DeathCnt = DeathCnt + 1

                                GoTo SkipReminder

                            End If

                            j = j + 1

                        Next k

                        'death recovered
                        If r <= ProbRates(j) Then

                            ' This is the last tested slot. If rounding leaves r above every
                            ' cumulative value, no compartment changes, but the event is still
                            ' counted.
                            CurrentR = CurrentR - 1
                            CurrentN = CurrentN - 1
                            DeathCnt = DeathCnt + 1

                        End If

                    End If

' Every branch, including an unmatched r, reaches here and counts one event.
SkipReminder:       'increment event counter
                    lEvents = lEvents + 1

                    'check for extinctions

                    'first fadeout
                    If TimeToFirstFadeout = -1.0# Then

                        If CurrentE = 0 And CurrentI = 0 Then
                            TimeToFirstFadeout = DebugT
                            If CurrentN = 0 Then TimeToExtinction = DebugT
                            Exit Do
                        End If

                    End If

                    'extinction
                    If TimeToExtinction = -1.0# Then

                        If CurrentN = 0 Then
                            TimeToExtinction = DebugT
                            Exit Do
                        End If

                    End If

                Loop

                ' The debug file is closed only on normal loop exit, while bWriteDebug stays True.
                If bWriteDebug = True Then
                    DebugSW.Close()
                    DebugFS.Close()
                End If

                ' Returns the number of events processed.
                Calculate = lEvents

            Catch ex As Exception

                ' On an exception the error is shown, the return value is never assigned and stays
                ' 0, and the debug file is left open.
                ShowErrorMessage(ex)

            End Try

        End Function

    End Class
End Namespace
