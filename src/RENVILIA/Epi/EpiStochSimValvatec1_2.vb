' Runs one stochastic, continuous-time simulation of an epidemic using the Gillespie direct
' method. Susceptible, exposed and infectious counts change one event at a time, and the latent
' and infectious periods are each split into sequential stages. Callers set the population and
' rates, and optionally the stage counts, a debug file and an output path, on the instance, then
' call Calculate. Calculate reads those shared fields and advances simulated time until the
' infection fades out, the population dies out, no event can occur or a global error flag is set.
' It stores summary results in fields read back through the read-only properties.
Imports GardaTia.RENVILIA.Math
Imports System.IO

Namespace RENVILIA.Epi
Class EpiStochSimValvatec1_2
    Inherits BTProgressMonitor

    ''' <summary>
    ''' Compartment totals. CurrentN starts as S+E+I+V, and every event that adds or removes a
    ''' person updates it together with the compartment it touches.
    ''' </summary>
    Private CurrentS As Int32
    Private CurrentE As Int32
    Private CurrentI As Int32
    Private CurrentN As Int32
    ''' <summary>
    ''' CurrentV only contributes to the initial total; no event changes it.
    ''' </summary>
    Private CurrentV As Int32
    ''' <summary>
    ''' Number of sequential latent and infectious stages. The default of 1 gives a single
    ''' exponential period.
    ''' </summary>
    Private EStages As Int32 = 1
    Private IStages As Int32 = 1
    Private RBirth As Double
    Private RDeath As Double
    Private RExposure As Double
    Private RInfection As Double
    Private RBeta As Double
    ''' <summary>
    ''' Absolute rate of infectious arrivals from outside, not scaled by population size.
    ''' </summary>
    Private RExternalInfection As Double
    ''' <summary>
    ''' Calculate increments these tallies but never resets them, so they accumulate over repeated
    ''' runs on one instance.
    ''' </summary>
    Private ExtInfCnt As Int32
    Private TransCnt As Int32
    ''' <summary>
    ''' Largest infectious count seen in a run, and the simulated time at which it was first
    ''' reached.
    ''' </summary>
    Private TimeToMaxI As Double
    Private MaxI As Int32
    Private DebugFS As FileStream
    Private DebugSW As StreamWriter
    Private bWriteDebug As Boolean = False
    ''' <summary>
    ''' A value of -1 means the event did not happen; Calculate resets both to -1 at the start of
    ''' each run.
    ''' </summary>
    Private TimeToFirstFadeout As Double = -1
    Private TimeToExtinction As Double = -1
    Private sOutFile As String = ""

    Friend Sub New()

    End Sub

    ''' <summary>
    ''' Must be called before Calculate, since transmission divides by CurrentN.
    ''' </summary>
    Friend Sub InitializePopulation(ByVal NS As Int32, ByVal NE As Int32, ByVal NI As Int32, Optional ByVal NV As Int32 = 0)
        CurrentS = NS
        CurrentE = NE
        CurrentI = NI
        CurrentV = NV
        CurrentN = CurrentS + CurrentE + CurrentI + CurrentV
    End Sub

    ''' <summary>
    ''' Beta is scaled by I/N in Calculate, while the other rates are per person.
    ''' </summary>
    Friend Sub InitializeRates(ByVal Birth As Double, ByVal Death As Double, ByVal Exposure As Double, ByVal Infectious As Double, _
        ByVal Beta As Double, Optional ByVal ExternalInfection As Double = 0)
        RBirth = Birth
        RDeath = Death
        RExposure = Exposure
        RInfection = Infectious
        RBeta = Beta
        RExternalInfection = ExternalInfection
    End Sub

    ''' <summary>
    ''' Each count must be at least 1, because Calculate writes to index 0 of arrays sized by these
    ''' values.
    ''' </summary>
    Friend Sub SetNStages(ByVal StagesE As Int32, ByVal StagesI As Int32)
        EStages = StagesE
        IStages = StagesI
    End Sub

    ''' <summary>
    ''' Overwrites the file. Calculate writes its parameter header only if this was called
    ''' beforehand, and closes the file when a run ends normally.
    ''' </summary>
    Friend Sub InitializeDebug(ByVal DebugFile As String)
        bWriteDebug = True
        DebugFS = New FileStream(DebugFile, FileMode.Create)
        DebugSW = New StreamWriter(DebugFS)
    End Sub

    ''' <summary>
    ''' Closes the writer before the stream so its buffered text is flushed into the stream, then
    ''' clears the flag so nothing more is written.
    ''' </summary>
    Private Sub CloseDebug()
        If DebugSW IsNot Nothing Then DebugSW.Close()
        DebugSW = Nothing
        If DebugFS IsNot Nothing Then DebugFS.Close()
        DebugFS = Nothing
        bWriteDebug = False
    End Sub

    ''' <summary>
    ''' Only the base name of this path is used, to name the event-failure dump.
    ''' </summary>
    Friend Sub SetOutputFile(ByVal FilePath As String)
        sOutFile = FilePath
    End Sub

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

    Friend ReadOnly Property SimulationExternalInfectionCount() As Int32
        Get
            Return ExtInfCnt
        End Get
    End Property

    Friend ReadOnly Property SimulationTransmissionCount() As Int32
        Get
            Return TransCnt
        End Get
    End Property

    Friend ReadOnly Property SimulationTimeToMaxInfectious() As Double
        Get
            Return TimeToMaxI
        End Get
    End Property

    Friend ReadOnly Property SimulationMaximumInfectious() As Int32
        Get
            Return MaxI
        End Get
    End Property


    ''' <summary>
    ''' Simulates events until a stop condition and returns the number processed. It returns -1 when
    ''' a random draw matches no event, and 0 after an exception has been reported.
    ''' </summary>
    Friend Function Calculate() As Int64
        Dim TotalRate As Double
        Dim CumulativeEventRates() As Double
        Dim ECurrent() As Int32
        Dim ICurrent() As Int32
        Dim ETemp As Double
        Dim iCalc As Int32
        Dim EventList() As Double
        Dim EventCount As Int32
        Dim jCalc As Int32
        Dim kCalc As Int32
        Dim lCalc As Int32
        Dim sTemp As String = ""
        Dim iSteps As Int64 = 0
        Dim RandomDeviate As Double
        Dim Exp1 As Exponential = New Exponential(1)

        ReDim ECurrent(EStages - 1)
        ReDim ICurrent(IStages - 1)
        ' All initially exposed and infectious people start in the first stage.
        ECurrent(0) = CurrentE
        ICurrent(0) = CurrentI
        TimeToFirstFadeout = -1
        TimeToExtinction = -1
        MaxI = CurrentI
        TimeToMaxI = 0

        ' Slots are filled in this order: 0 birth, 1 susceptible death, 2 transmission, 3 external
        ' infection, then EStages progressions, EStages latent deaths, IStages progressions and
        ' IStages infectious deaths. That fills 4+2E+2I slots, and the last slot stays zero from
        ' ReDim. Example with E=2, I=1: there are 11 slots, with 4-5 progress, 6-7 latent deaths,
        ' 8 leaves I, 9 infectious deaths and 10 zero.
        EventCount = 5 + EStages * 2 + IStages * 2
        ReDim EventList(EventCount - 1)

        If bWriteDebug = True Then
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
            DebugSW.WriteLine("Start V: " & CurrentV)
            DebugSW.WriteLine("E Stages: " & EStages)
            DebugSW.WriteLine("I Stages: " & IStages)
            DebugSW.WriteLine("External infection: " & RExternalInfection)
            DebugSW.WriteLine("")
            DebugSW.Flush()
        End If

        Try
            Do While True
                'set event list
                EventList(0) = RBirth * CurrentN
                EventList(1) = CurrentS * RDeath
                ' Frequency-dependent transmission, where each susceptible faces force Beta*I/N.
                EventList(2) = RBeta * CurrentS * CurrentI / CurrentN
                EventList(3) = RExternalInfection
                'counter
                kCalc = 4
                'events
                For lCalc = 0 To EStages - 1
                    ' Each stage runs at EStages times the base rate, so the whole latent period
                    ' keeps mean 1/RExposure. For example, 3 stages at rate 3r take 1/(3r) each,
                    ' which sums to 1/r.
                    EventList(kCalc) = RExposure * EStages * ECurrent(lCalc)
                    kCalc += 1
                Next

                For lCalc = 0 To EStages - 1
                    EventList(kCalc) = RDeath * ECurrent(lCalc)
                    kCalc += 1
                Next

                For lCalc = 0 To IStages - 1
                    EventList(kCalc) = RInfection * IStages * ICurrent(lCalc)
                    kCalc += 1
                Next

                For lCalc = 0 To IStages - 1
                    EventList(kCalc) = RDeath * ICurrent(lCalc)
                    kCalc += 1
                Next

                'total rate
                TotalRate = 0
                For jCalc = 0 To EventCount - 1
                    TotalRate += EventList(jCalc)
                Next

                ' With no possible event, the run stops and the fadeout and extinction times keep
                ' their current values.
                If TotalRate = 0 Then Exit Do

                    'calculate relative rates
                    For jCalc = 0 To EventCount - 1
                        ' After normalizing, a uniform draw on [0,1) selects event k with
                        ' probability rate_k/TotalRate.
                        EventList(jCalc) = (EventList(jCalc) / TotalRate)
                    Next

                    'calculate cumulative relative rates
                    ReDim CumulativeEventRates(EventCount - 1)
                    CumulativeEventRates(0) = EventList(0)

                    For jCalc = 1 To EventCount - 1
                        CumulativeEventRates(jCalc) = CumulativeEventRates(jCalc - 1) + EventList(jCalc)
                    Next
                'random waiting period
                RandomDeviate = Exp1.NextValue(1 / TotalRate)
                ' As a fresh local, ETemp starts at zero on each call and accumulates simulated
                ' time.
                ETemp += RandomDeviate

                'random event
                RandomDeviate = Initialization.G_MASTER_RANDOM.NextDouble
                ' Bounds are tested in slot order. The nonzero-rate check stops a draw that lands
                ' exactly on a boundary from choosing an impossible event, such as a death from an
                ' empty compartment.
                If RandomDeviate <= CumulativeEventRates(0) AndAlso EventList(0) <> 0 Then    'movement
                    CurrentS += 1
                    CurrentN += 1
                ElseIf RandomDeviate <= CumulativeEventRates(1) AndAlso EventList(1) <> 0 Then    'death
                    CurrentS -= 1
                    CurrentN -= 1
                ElseIf RandomDeviate <= CumulativeEventRates(2) AndAlso EventList(2) <> 0 Then  'transmission
                    ' Moves a susceptible into the first latent stage, leaving N unchanged.
                    CurrentS -= 1
                    CurrentE += 1
                    ECurrent(0) += 1
                    TransCnt += 1
                ElseIf RandomDeviate <= CumulativeEventRates(3) AndAlso EventList(3) <> 0 Then    'external infection
                    ' An external case enters the first infectious stage directly, so N grows.
                    ICurrent(0) += 1
                    CurrentI += 1
                    CurrentN += 1
                    ExtInfCnt += 1
                    If CurrentI > MaxI Then
                        MaxI = CurrentI
                        TimeToMaxI = ETemp
                    End If
                Else                                'EStage changes
                    ' jCalc walks the remaining slots from 4 onward, in the same order they were
                    ' filled.
                    jCalc = 4
                    'exposure
                    For iCalc = 0 To EStages - 2
                        If RandomDeviate <= CumulativeEventRates(jCalc) AndAlso EventList(jCalc) <> 0 Then
                            ECurrent(iCalc) -= 1
                            ECurrent(iCalc + 1) += 1
                            GoTo FinEvent
                        End If
                        jCalc += 1
                    Next
                    ' jCalc now points at the final latent stage's progression slot, whose event
                    ' moves the person into I.
                    If RandomDeviate <= CumulativeEventRates(jCalc) AndAlso EventList(jCalc) <> 0 Then            'In final Estage, increase I1
                        ECurrent(EStages - 1) -= 1
                        ICurrent(0) += 1
                        CurrentE -= 1
                        CurrentI += 1
                        If CurrentI > MaxI Then
                            MaxI = CurrentI
                            TimeToMaxI = ETemp
                        End If
                    Else                                                'latent deaths
                        ' Skips to the first latent-death slot, 4+EStages.
                        jCalc += 1
                        For iCalc = 0 To EStages - 1
                            If RandomDeviate <= CumulativeEventRates(jCalc) AndAlso EventList(jCalc) <> 0 Then
                                ECurrent(iCalc) -= 1
                                CurrentE -= 1
                                CurrentN -= 1
                                GoTo FinEvent
                            End If
                            jCalc += 1
                        Next
                        'increase I
                        For iCalc = 0 To IStages - 2
                            If RandomDeviate <= CumulativeEventRates(jCalc) AndAlso EventList(jCalc) <> 0 Then
                                ICurrent(iCalc) -= 1
                                ICurrent(iCalc + 1) += 1
                                GoTo FinEvent
                            End If
                            jCalc += 1
                        Next
                        If RandomDeviate <= CumulativeEventRates(jCalc) AndAlso EventList(jCalc) <> 0 Then
                            ICurrent(IStages - 1) -= 1
                            CurrentI -= 1
                            CurrentN -= 1
                        Else        'infectious deaths
                            ' Moves to the first infectious-death slot, 4+2*EStages+IStages.
                            jCalc += 1
                            For iCalc = 0 To IStages - 1
                                If RandomDeviate <= CumulativeEventRates(jCalc) AndAlso EventList(jCalc) <> 0 Then
                                    ICurrent(iCalc) -= 1
                                    CurrentI -= 1
                                    CurrentN -= 1
                                    GoTo FinEvent
                                End If
                                jCalc += 1
                            Next
                            ' Reached when the draw exceeds every cumulative bound with a nonzero
                            ' rate. This can happen when rounding leaves the last bound slightly
                            ' below the draw.
                            MsgLog.AddMessage("Unable to resolve Event (P=" & RandomDeviate & ")", SEMessageType.mtError)
                            CloseDebug()
                            ' Writes the cumulative bounds as one comma-separated row, followed by
                            ' the draw and the array sizes. The name uses sOutFile's base name
                            ' without its directory, so the file lands in the current directory.
                            DebugFS = New FileStream(System.IO.Path.GetFileNameWithoutExtension(sOutFile) & "eventfail.csv", FileMode.Create)
                            DebugSW = New StreamWriter(DebugFS)
                            sTemp = ""
                            sTemp = CumulativeEventRates(0)
                            For kCalc = 1 To CumulativeEventRates.GetUpperBound(0)
                                sTemp = sTemp & "," & CumulativeEventRates(kCalc)
                            Next
                            DebugSW.WriteLine(sTemp)
                            DebugSW.WriteLine("")
                            DebugSW.WriteLine("UniformValue: " & RandomDeviate)
                            DebugSW.WriteLine("EventCount: " & EventCount)
                            DebugSW.WriteLine("UBound: " & CumulativeEventRates.GetUpperBound(0))


                            DebugSW.Close()
                            DebugSW = Nothing
                            DebugFS.Close()
                            DebugFS = Nothing
                            ' Raises the global error flag before returning; the debug stream was
                            ' already closed above.
                            G_ERROR = True
                            Return -1
                        End If
                    End If
                End If

FinEvent:
                ' Counts every resolved event, including moves between stages.
                iSteps = iSteps + 1
                'check for loop termination
                If TimeToFirstFadeout = -1 AndAlso CurrentE = 0 And CurrentI = 0 Then
                    TimeToFirstFadeout = ETemp
                    If CurrentN = 0 Then TimeToExtinction = ETemp
                    Exit Do
                End If
                If TimeToExtinction = -1 AndAlso CurrentN = 0 Then
                    TimeToExtinction = ETemp
                    Exit Do
                End If
                ' Stops the run if a global error flag has been set.
                If G_ERROR = True Then
                    Exit Do
                End If
            Loop
            ' On normal termination, closes the debug output and returns the event count.
            CloseDebug()
            Return iSteps
        Catch ex As Exception
            ' After the exception is reported, the function falls through and returns the Int64
            ' default of 0.
            ShowErrorMessage(ex)
        End Try

    End Function

End Class
End Namespace
