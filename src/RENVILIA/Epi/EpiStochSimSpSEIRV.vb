' Runs a stochastic, event-by-event simulation of an SEIR-type epidemic across several spatially
' placed populations and writes the results to CSV files. Callers create it with the population
' and stage counts, set the output folder and rates, then load the populations through
' SetPopulationData, which also builds the distance matrix that couples them. Calculate repeatedly
' turns each population's state into a row of event rates, picks one event in proportion to its
' rate, advances time by an exponential draw and applies the event to the chosen EpiPopulation,
' while keeping running totals across all populations. The run stops when no event has a nonzero
' rate, when the exposed and infectious totals first both reach zero, or when the overall total
' reaches zero. WriteData appends one run's outbreaks and between-population transmissions to
' shared files, and WriteOutput writes per-population time series and a summary.
Option Strict Off
Option Explicit On
Imports System.IO
Imports GardaTia.RENVILIA.Math
Namespace RENVILIA.Epi
Friend Class EpiStochSimSpSEIRV
    Inherits BTProgressMonitor
    ''' <summary>
    ''' Totals of exposed, infectious and all individuals summed over every population.
    ''' InitializePopulation adds to them and Calculate moves them with each event, so fade-out and
    ''' extinction can be tested without summing the populations.
    ''' </summary>
    Private CurrentE As Integer
    Private CurrentI As Integer
    Private CurrentN As Integer
    ''' <summary>
    ''' One EpiPopulation per index 0 to PopCnt-1. The same index is the row and column used in DM
    ''' and in the transmission log.
    ''' </summary>
    Private Pops() As EpiPopulation
    Private PopCnt As Integer
    ''' <summary>
    ''' Pairwise distances between population coordinates, filled by SetPopulationData. Calculate
    ''' scales between-population transmission by exp(-RKappa * distance), so this matrix must exist
    ''' before Calculate runs.
    ''' </summary>
    Private DM(,) As Double
    ''' <summary>
    ''' Filled alongside DM; in the shown code it is only written out to torrbndcrossmat.csv.
    ''' </summary>
    Private BC(,) As Integer
    Private Coords(,) As Double
    Private EStages As Integer = 1
    Private IStages As Integer = 1
    Private VStages As Integer = 1
    Private StepIntvl As Double
    Private RBirth As Double
    Private RDeath As Double
    Private RExposure As Double
    Private RInfection As Double
    Private RBeta As Double
    Private RRho As Double
    Private RExternalInfection As Double
    ''' <summary>
    ''' Parameters of ContactRate. With eps = 0 the contact rate is N/Nt, and with eps = 1 it is
    ''' constant at 1.
    ''' </summary>
    Private eps As Double = 0.0#
    Private Nt As Double = 1.0#
    Private RKappa As Double
    ''' <summary>
    ''' Calculate does not reset these counters, so they keep growing if Calculate is called again
    ''' on the same instance.
    ''' </summary>
    Private CountInf As Integer
    Private ExtInfCnt As Integer
    Private TransCntWithin As Integer
    Private TransCntBetw As Integer
    Private TimeToMaxI As Double
    Private MaxI As Integer
    Private OBCnt As Integer
    Private OBPopCnt As Integer
    Private OBMeanDur As Double

    Private DebugFS As FileStream
    Private DebugSW As StreamWriter
    Private bWriteDebug As Boolean = False

    ''' <summary>
    ''' -1 means the event has not happened yet; Calculate resets both to -1 at the start of each
    ''' run.
    ''' </summary>
    Private TimeToFirstFadeout As Double = -1
    Private TimeToExtinction As Double = -1
    Private sOutFolder As String = ""

    ''' <summary>
    ''' Parallel log of between-population transmissions, with entries 0 to TransCntBetw-1 in use.
    ''' All five arrays start with 101 slots and grow together.
    ''' </summary>
    Private PopTransFrom(100) As Integer
    Private PopTransTo(100) As Integer
    Private PopTransTime(100) As Integer
    Private PopTransFromNI(100) As Integer
    Private PopTransToNS(100) As Integer

    Friend Sub New(ByVal PopulationCount As Integer, ByVal StagesE As Integer, ByVal StagesI As Integer, ByVal StagesV As Integer, ByVal StepInterval As Double)

        EStages = StagesE
        IStages = StagesI
        VStages = StagesV
        StepIntvl = StepInterval
        PopCnt = PopulationCount
        ' Only allocates the slots. Each one must be filled by InitializePopulation, directly or
        ' through SetPopulationData, before Calculate reads it.
        ReDim Pops(PopCnt - 1)

    End Sub

    Friend Sub InitializePopulation(Index As Integer, NS As Integer, NE As Integer, NI As Integer, NR As Integer, NV As Integer)

        ' The totals assume each index is initialized once, because a second call replaces the
        ' population but adds its counts to the totals again.
        Pops(Index) = New EpiPopulation(NS, NE, NI, NR, NV, EStages, IStages, VStages, StepIntvl)
        CurrentI += NI
        CurrentE += NE
        CurrentN += (NS + NE + NI + NR + NV)

    End Sub

    ''' <summary>
    ''' Must run before Calculate. ExternalInfection is a constant rate per population, so when it
    ''' is above zero the total rate can never fall to zero.
    ''' </summary>
    Friend Sub InitializeRates(Birth As Double, Death As Double, Exposure As Double, Infectious As Double, beta As Double, Epsilon As Double, _
                               NTarget As Double, Rho As Double, Kappa As Double, Optional ExternalInfection As Double = 0.0#)
        RBirth = Birth
        RDeath = Death
        RExposure = Exposure
        RInfection = Infectious
        RBeta = beta
        RRho = Rho
        RKappa = Kappa
        RExternalInfection = ExternalInfection
        Nt = NTarget
        eps = Epsilon
    End Sub

    ''' <summary>
    ''' Sets bWriteDebug and opens DebugFS and DebugSW on the given file. Calculate reuses these two
    ''' fields for its own debug files in the output folder.
    ''' </summary>
    Friend Sub InitializeDebug(DebugFile As String)
        bWriteDebug = True
        DebugFS = New FileStream(DebugFile, FileMode.Create)
        DebugSW = New StreamWriter(DebugFS)
    End Sub

    ''' <summary>
    ''' Every file is written to this path plus a backslash and a file name, so it must be set
    ''' before SetPopulationData, Calculate, WriteData or WriteOutput.
    ''' </summary>
    Friend Sub SetOutputFolder(Path As String)
        sOutFolder = Path
    End Sub

    Friend ReadOnly Property SimulationTimeToFirstFadeout() As Double
        Get
            SimulationTimeToFirstFadeout = TimeToFirstFadeout
        End Get
    End Property

    Friend ReadOnly Property SimulationTimeToExtinction() As Double
        Get
            SimulationTimeToExtinction = TimeToExtinction
        End Get
    End Property

    Friend ReadOnly Property NumberInfectious() As Integer
        Get
            NumberInfectious = CountInf
        End Get
    End Property

    Friend ReadOnly Property SimulationExternalInfectionCount() As Integer
        Get
            SimulationExternalInfectionCount = ExtInfCnt
        End Get
    End Property

    Friend ReadOnly Property SimulationTransmissionCountWithinPop() As Integer
        Get
            SimulationTransmissionCountWithinPop = TransCntWithin
        End Get
    End Property

    Friend ReadOnly Property SimulationTransmissionCountBetween() As Integer
        Get
            SimulationTransmissionCountBetween = TransCntBetw
        End Get
    End Property

    Friend ReadOnly Property SimulationTimeToMaxInfectious() As Double
        Get
            SimulationTimeToMaxInfectious = TimeToMaxI
        End Get
    End Property

    Friend ReadOnly Property SimulationMaximumInfectious() As Integer
        Get
            SimulationMaximumInfectious = MaxI
        End Get
    End Property

    ''' <summary>
    ''' Copies the first TransCntBetw log entries into a two-column array of 0-based indices, with
    ''' the source in column 0 and the target in column 1. With no events the array has zero rows.
    ''' </summary>
    Friend ReadOnly Property InterVillageTransmissionEvents() As Integer(,)
        Get
            Dim TIV(TransCntBetw - 1, 1) As Integer
            Dim i As Integer
            For i = 0 To TransCntBetw - 1
                TIV(i, 0) = PopTransFrom(i)
                TIV(i, 1) = PopTransTo(i)
            Next i
            InterVillageTransmissionEvents = TIV
        End Get
    End Property

    Friend ReadOnly Property SimulationOutbreakCount() As Integer
        Get
            SimulationOutbreakCount = OBCnt
        End Get
    End Property

    Friend ReadOnly Property SimulationOutbreakPopulationCount() As Integer
        Get
            SimulationOutbreakPopulationCount = OBPopCnt
        End Get
    End Property

    ''' <summary>
    ''' Declared without a type, so under Option Strict Off it returns the Double boxed as Object.
    ''' </summary>
    Friend ReadOnly Property SimulationOutbreakMeanDuration()
        Get
            SimulationOutbreakMeanDuration = OBMeanDur
        End Get
    End Property

    ''' <summary>
    ''' With Nt = 100 and eps = 0.5, N = 50 gives 0.5 / (0.5 + 0.25) = 0.667. N = Nt always gives 1,
    ''' whatever eps is.
    ''' </summary>
    Private Function ContactRate(N As Integer) As Double
        ContactRate = (N / Nt) / ((1 - eps) + (eps * N / Nt))
    End Function

    ''' <summary>
    ''' Returns the number of events applied, or 0 if an exception is caught and shown. Each pass
    ''' rebuilds every rate from current state, selects one event, applies it, then runs the
    ''' stopping tests. Population outbreak statistics are gathered only after the loop ends.
    ''' </summary>
    Friend Function Calculate() As Long

        Dim e As New Math.Exponential(1)

        Dim rSum As Double
        Dim rEventProb As Double
        Dim iEvent As Integer
        Dim RAMatrix(,) As Double
        Dim rTmp As Double
        Dim Selpop As Integer
        Dim VSum As String = ""
        Dim p As Integer
        Dim iEventIter As Long = 0
        Dim iDebugIter As Integer = 0
        TimeToFirstFadeout = -1
        TimeToExtinction = -1
        ' The peak starts at the initial infectious total and time 0, so a run whose infectious
        ' count never rises reports exactly that.
        MaxI = CurrentI
        TimeToMaxI = 0
        Dim iEvents = 4 + PopCnt + (EStages * 2) + (IStages * 2)
        Dim k As Double
        ReDim RAMatrix(PopCnt - 1, iEvents - 1)

        ' Writes the parameters and starting totals to debugparams.csv in the output folder on
        ' every call, replacing the previous file.
        DebugFS = New FileStream(sOutFolder + "\debugparams.csv", FileMode.Create)
        DebugSW = New StreamWriter(DebugFS)
        DebugSW.WriteLine("PARAMETERS AND INITIAL CONDITIONS")
        DebugSW.WriteLine("")
        DebugSW.WriteLine("Birth rate: " + CStr(RBirth))
        DebugSW.WriteLine("Death rate: " + CStr(RDeath))
        DebugSW.WriteLine("Beta: " + CStr(RBeta))
        DebugSW.WriteLine("Rho: " + CStr(RRho))
        DebugSW.WriteLine("eps: " + CStr(eps))
        DebugSW.WriteLine("Nt: " + CStr(Nt))
        DebugSW.WriteLine("Kappa: " + CStr(RKappa))
        DebugSW.WriteLine("Exp rate: " + CStr(RExposure))
        DebugSW.WriteLine("Inf rate: " + CStr(RInfection))
        DebugSW.WriteLine("E Stages: " + CStr(EStages))
        DebugSW.WriteLine("I Stages: " + CStr(IStages))
        DebugSW.WriteLine("V Stages: " + CStr(VStages))
        DebugSW.WriteLine("External infection: " + CStr(RExternalInfection))
        DebugSW.WriteLine("PopCnt: " + CStr(PopCnt))
        DebugSW.WriteLine("currentE: " + CStr(CurrentE))
        DebugSW.WriteLine("currentI: " + CStr(CurrentI))
        DebugSW.WriteLine("currentN: " + CStr(CurrentN))

        DebugSW.Close()

        DebugSW = Nothing
        DebugFS.Close()
        DebugFS = Nothing

        Try
            Do
                For Selpop = 0 To PopCnt - 1
                    iEvent = 0
                    RAMatrix(Selpop, iEvent) = RBirth * Pops(Selpop).CurrentN
                    iEvent = iEvent + 1
                    RAMatrix(Selpop, iEvent) = RDeath * Pops(Selpop).CurrentS
                    iEvent = iEvent + 1

                    ' Within-population force of infection is contact rate times beta times S
                    ' times I, divided by N. With no susceptibles it is 0, which also keeps an
                    ' emptied population (N = 0, so 0/0) from turning every rate into NaN.
                    RAMatrix(Selpop, iEvent) = If(Pops(Selpop).CurrentS = 0, 0, ContactRate(Pops(Selpop).CurrentN) * (RBeta * Pops(Selpop).CurrentS * Pops(Selpop).CurrentI(-1)) / Pops(Selpop).CurrentN)
                    iEvent = iEvent + 1

                    ' Column 3 + p is infection of Selpop's susceptibles by population p's
                    ' infectious, scaled by RRho and damped by exp(-RKappa * distance). With
                    ' RKappa = 0.1 and distance 10 the damping factor is exp(-1), about 0.37. The
                    ' diagonal stays 0 because within-population spread is column 2.
                    For p = 0 To PopCnt - 1

                        If p = Selpop Then
                            RAMatrix(Selpop, iEvent) = 0
                        Else
                            RAMatrix(Selpop, iEvent) = If(Pops(Selpop).CurrentS = 0, 0, RRho * System.Math.Exp(-RKappa * DM(Selpop, p)) * ContactRate(Pops(Selpop).CurrentN) * (RBeta * Pops(Selpop).CurrentS * Pops(p).CurrentI(-1)) / Pops(Selpop).CurrentN)
                        End If

                        iEvent = iEvent + 1
                    Next p
                    ' Same constant in every population, independent of its state.
                    RAMatrix(Selpop, iEvent) = RExternalInfection
                    iEvent = iEvent + 1

                    ' Multiplying by EStages gives each stage a mean duration of 1/(EStages *
                    ' RExposure), so the whole E period still averages 1/RExposure. With 2 stages
                    ' and RExposure = 0.5, each stage has a rate of 1 per individual, and the
                    ' period averages 2.
                    For p = 1 To EStages
                        RAMatrix(Selpop, iEvent) = RExposure * EStages * Pops(Selpop).CurrentE(p)
                        iEvent = iEvent + 1
                    Next p

                    For p = 1 To EStages
                        RAMatrix(Selpop, iEvent) = RDeath * Pops(Selpop).CurrentE(p)
                        iEvent = iEvent + 1
                    Next p

                    ' Same stage scaling for I, so the whole infectious period averages
                    ' 1/RInfection.
                    For p = 1 To IStages
                        RAMatrix(Selpop, iEvent) = RInfection * IStages * Pops(Selpop).CurrentI(p)
                        iEvent = iEvent + 1
                    Next p

                    For p = 1 To IStages
                        RAMatrix(Selpop, iEvent) = RDeath * Pops(Selpop).CurrentI(p)
                        iEvent = iEvent + 1
                    Next p

                Next Selpop

                ' The first 30 iterations of each run write the raw, unnormalized rates and each
                ' population's state to debugprobs_N.csv while summing rSum; later iterations only
                ' sum. The last line holds the previous iteration's uniform draw, which is 0 on
                ' the first iteration.
                If iDebugIter < 30 Then
                    DebugFS = New FileStream(sOutFolder + "\debugprobs_" + CStr(iDebugIter) + ".csv", FileMode.Create)
                    DebugSW = New StreamWriter(DebugFS)

                    VSum = ""
                    VSum = "BIRTH,SDEATH,TRANSW"
                    For Selpop = 0 To PopCnt - 1
                        VSum = VSum + ",TRANSX" + CStr(Selpop + 1)
                    Next Selpop
                    VSum = VSum + ",EXTINF,E1,EDEATH,I1,I2,I3,IDEATH1,IDEATH3,IDEATH3"
                    VSum = VSum + ",S,E,I,N,E1,I1,I2,I3"
                    DebugSW.WriteLine(VSum)

                    rSum = 0
                    For Selpop = 0 To PopCnt - 1
                        VSum = ""
                        For p = 0 To iEvents - 1
                            VSum = VSum + CStr(RAMatrix(Selpop, p)) + ", "
                            rSum = rSum + RAMatrix(Selpop, p)
                        Next p
                        VSum = VSum + CStr(Pops(Selpop).CurrentS) + ", " + CStr(Pops(Selpop).CurrentE(-1)) + ", " + CStr(Pops(Selpop).CurrentI(-1)) + ", " + CStr(Pops(Selpop).CurrentN) + ", " + CStr(Pops(Selpop).CurrentE(1)) + ", " + CStr(Pops(Selpop).CurrentI(1))
                        DebugSW.WriteLine(VSum)

                    Next Selpop

                    DebugSW.WriteLine(rEventProb)

                    DebugSW.Close()
                    DebugSW = Nothing
                    DebugFS.Close()
                    DebugFS = Nothing
                    iDebugIter = iDebugIter + 1
                Else
                    rSum = 0
                    For Selpop = 0 To PopCnt - 1
                        For p = 0 To iEvents - 1
                            rSum = rSum + RAMatrix(Selpop, p)
                        Next p
                    Next Selpop

                End If

                ' No event can happen, so the run stops here and the fade-out and extinction times
                ' keep their current values.
                If rSum = 0 Then
                    Exit Do
                End If

                ' After dividing by rSum, the rates become event probabilities that sum to 1.
                For Selpop = 0 To PopCnt - 1
                    For p = 0 To iEvents - 1
                        RAMatrix(Selpop, p) = RAMatrix(Selpop, p) / rSum
                    Next p
                Next Selpop
                Dim cRAMatrix(,) As Double
                ReDim cRAMatrix(PopCnt - 1, iEvents - 1)

                ' The running sum is read row by row, and each row carries on from the end of the
                ' previous one, so the last cell is 1 up to rounding. For example, rows [0.1, 0.2]
                ' and [0.3, 0.4] become [0.1, 0.3] and [0.6, 1.0].
                cRAMatrix(0, 0) = RAMatrix(0, 0)
                For Selpop = 0 To PopCnt - 1
                    For p = 1 To iEvents - 1
                        cRAMatrix(Selpop, p) = cRAMatrix(Selpop, p - 1) + RAMatrix(Selpop, p)
                    Next p
                    If Selpop < PopCnt - 1 Then
                        cRAMatrix(Selpop + 1, 0) = cRAMatrix(Selpop, iEvents - 1) + RAMatrix(Selpop + 1, 0)
                    End If
                Next Selpop

                ' Waiting time to the next event, drawn from Exponential with 1/rSum. k
                ' accumulates these draws as simulation time, starts at 0 on each call, and is the
                ' time stamp passed to every event method.
                rTmp = e.NextValue(1 / rSum)
                k = k + rTmp
                rEventProb = G_MASTER_RANDOM.NextDouble
                Dim ToPop As Integer

                ' The scan walks the columns in exactly the order the rates were built, so iEvent
                ' stays aligned with the column index; a new event column must be added in the
                ' same place in both blocks. Each test also needs the column's own rate to be
                ' nonzero, since a nonzero Double counts as True under Option Strict Off. This
                ' stops a draw on a boundary from picking a zero-rate column that shares the
                ' previous cumulative value. Every match leaves both loops through GoTo cleanup.
                Do
                    For Selpop = 0 To PopCnt - 1

                        iEvent = 0

                        If rEventProb <= cRAMatrix(Selpop, iEvent) AndAlso RAMatrix(Selpop, iEvent) Then
                            ' Births and S deaths change only the overall total.
                            Pops(Selpop).EventBirth(k)
                            CurrentN = CurrentN + 1
                            GoTo cleanup
                        Else
                            iEvent = iEvent + 1
                            If (rEventProb <= cRAMatrix(Selpop, iEvent)) AndAlso RAMatrix(Selpop, iEvent) Then
                                Pops(Selpop).EventDeathS(k)
                                CurrentN = CurrentN - 1
                                GoTo cleanup
                            Else
                                iEvent = iEvent + 1
                                If (rEventProb <= cRAMatrix(Selpop, iEvent)) AndAlso (RAMatrix(Selpop, iEvent)) Then
                                    ' Moves one S to E, so only the exposed total rises.
                                    Pops(Selpop).EventTransWithinPop(k)
                                    TransCntWithin = TransCntWithin + 1
                                    CurrentE = CurrentE + 1
                                    GoTo cleanup
                                Else
                                    iEvent = iEvent + 1
                                    For p = 0 To PopCnt - 1
                                        If (rEventProb <= cRAMatrix(Selpop, iEvent)) AndAlso RAMatrix(Selpop, iEvent) Then
                                            ' The target is Selpop, the row, and the source is p,
                                            ' the column. EventTransToOtherPopulation is called on
                                            ' the source, and its result is handed to the target's
                                            ' EventTransFromOtherPopulation.
                                            ToPop = Pops(p).EventTransToOtherPopulation(k)
                                            Pops(Selpop).EventTransFromOtherPopulation(k, ToPop)
                                            ' TransCntBetw is the next free slot. When it passes
                                            ' the upper bound, at the 102nd event the first time,
                                            ' all five arrays grow by 100 together so they stay
                                            ' parallel.
                                            If TransCntBetw > PopTransFrom.GetUpperBound(0) Then
                                                ReDim Preserve PopTransFrom(PopTransFrom.GetUpperBound(0) + 100)
                                                ReDim Preserve PopTransTo(PopTransTo.GetUpperBound(0) + 100)
                                                ReDim Preserve PopTransTime(PopTransTime.GetUpperBound(0) + 100)
                                                ReDim Preserve PopTransFromNI(PopTransFromNI.GetUpperBound(0) + 100)
                                                ReDim Preserve PopTransToNS(PopTransToNS.GetUpperBound(0) + 100)
                                            End If
                                            ' The time array holds Integers, so k is rounded to a
                                            ' whole number under Option Strict Off. The two counts
                                            ' are read after the event has been applied.
                                            PopTransFrom(TransCntBetw) = p
                                            PopTransTo(TransCntBetw) = Selpop
                                            PopTransTime(TransCntBetw) = k
                                            PopTransFromNI(TransCntBetw) = Pops(p).CurrentI(-1)
                                            PopTransToNS(TransCntBetw) = Pops(Selpop).CurrentS
                                            TransCntBetw = TransCntBetw + 1
                                            CurrentE = CurrentE + 1
                                            GoTo cleanup
                                        End If
                                        iEvent = iEvent + 1
                                    Next p
                                    If rEventProb <= cRAMatrix(Selpop, iEvent) AndAlso RAMatrix(Selpop, iEvent) Then
                                        ' Adds an infectious individual, so both the infectious
                                        ' total and N rise, and the peak is checked again.
                                        Pops(Selpop).EventTransExternal(k)
                                        ExtInfCnt = ExtInfCnt + 1
                                        CurrentI = CurrentI + 1
                                        CurrentN = CurrentN + 1
                                        If CurrentI > MaxI Then
                                            MaxI = CurrentI
                                            TimeToMaxI = k
                                        End If

                                        GoTo cleanup
                                    End If
                                End If
                                ' Reached only after every transmission column in this row has
                                ' failed to match; iEvent now points at the first E-stage column.
                                iEvent = iEvent + 1
                                For p = 1 To EStages
                                    If (rEventProb <= cRAMatrix(Selpop, iEvent)) AndAlso RAMatrix(Selpop, iEvent) Then
                                        Pops(Selpop).EventEStateTransission(k, p)
                                        ' Only leaving the last E stage makes an individual
                                        ' infectious; earlier stages leave the totals unchanged.
                                        ' CountInf counts these arrivals in I, but not external
                                        ' infections.
                                        If p = EStages Then
                                            CurrentE = CurrentE - 1
                                            CurrentI = CurrentI + 1
                                            If CurrentI > MaxI Then
                                                MaxI = CurrentI
                                                TimeToMaxI = k
                                            End If
                                            CountInf = CountInf + 1
                                        End If
                                        GoTo cleanup
                                    End If
                                    iEvent = iEvent + 1
                                Next p
                                For p = 1 To EStages
                                    If (rEventProb <= cRAMatrix(Selpop, iEvent)) AndAlso RAMatrix(Selpop, iEvent) Then
                                        Pops(Selpop).EventDeathE(k, p)
                                        CurrentE = CurrentE - 1
                                        CurrentN = CurrentN - 1
                                        GoTo cleanup
                                    End If
                                    iEvent = iEvent + 1
                                Next p
                                For p = 1 To IStages
                                    If (rEventProb <= cRAMatrix(Selpop, iEvent)) AndAlso RAMatrix(Selpop, iEvent) Then
                                        Pops(Selpop).EventIStateTransission(k, p, True)
                                        If p = IStages Then
                                            CurrentI = CurrentI - 1
                                            CurrentN = CurrentN - 1
                                        End If
                                        GoTo cleanup
                                    End If
                                    iEvent = iEvent + 1
                                Next p
                                For p = 1 To IStages
                                    If (rEventProb <= cRAMatrix(Selpop, iEvent)) AndAlso RAMatrix(Selpop, iEvent) Then
                                        Pops(Selpop).EventDeathI(k, p)
                                        CurrentI = CurrentI - 1
                                        CurrentN = CurrentN - 1
                                        GoTo cleanup
                                    End If
                                    iEvent = iEvent + 1
                                Next p
                            End If
                        End If
                    Next Selpop
                Loop
cleanup:
                iEventIter = iEventIter + 1
                If TimeToFirstFadeout = -1 AndAlso CurrentE = 0 And CurrentI = 0 Then
                    TimeToFirstFadeout = k
                    If CurrentN = 0 Then TimeToExtinction = k
                    Exit Do
                End If

                If TimeToExtinction = -1 AndAlso CurrentN = 0 Then
                    TimeToExtinction = k
                    Exit Do
                End If

                ' Lets the UI process messages between events, because the whole run executes on
                ' the calling thread.
                Application.DoEvents()

            Loop

            Dim i As Integer
            ' Each population receives the final time to close its records before its outbreak
            ' counts and durations are read.
            For i = 0 To PopCnt - 1
                Pops(i).EndSimulation(k)
            Next i

            ' OBPopCnt counts populations with at least one outbreak, and OBCnt counts all
            ' outbreaks. OBMeanDur averages the values from each population's default indexer, the
            ' same values written under DUR. With no outbreaks it divides 0.0 by 0, which gives
            ' NaN for a Double.
            OBCnt = 0
            OBMeanDur = 0.0#
            OBPopCnt = 0
            For Selpop = 0 To PopCnt - 1
                If Pops(Selpop).OutbreakCount > 0 Then
                    OBPopCnt = OBPopCnt + 1
                    OBCnt = OBCnt + Pops(Selpop).OutbreakCount
                    For p = 0 To Pops(Selpop).OutbreakCount - 1
                        OBMeanDur = OBMeanDur + Pops(Selpop)(p)
                    Next p
                End If
            Next Selpop
            OBMeanDur = OBMeanDur / OBCnt
            Calculate = iEventIter

        Catch ex As Exception

            ShowErrorMessage(ex)

        Finally

        End Try

    End Function

    ''' <summary>
    ''' Reads a CSV with one header line and one row per population: column 1 is X, column 2 is Y,
    ''' and columns 3 to 7 are the S, E, I, R and V counts, converted implicitly. A row with fewer
    ''' than eight fields logs an error and stops reading, leaving earlier rows initialized and no
    ''' DM built. More rows than PopCnt overflow Coords and end in the catch handler.
    ''' </summary>
    Friend Sub SetPopulationData(FilePopulation As String, dMinX As Double, dMaxX As Double, dMinY As Double, dMaxY As Double)

        Dim fs As FileStream
        Dim i As Integer
        Dim j As Integer
        Dim VSum As String
        Dim vCSV() As String
        Dim sr As StreamReader
        Dim sw As StreamWriter

        Try

            ReDim Coords(PopCnt - 1, 1)

            VSum = ""

            If File.Exists(FilePopulation) = True Then
                fs = New FileStream(FilePopulation, FileMode.Open)
                sr = New StreamReader(fs)
                sr.ReadLine()

                i = 0
                Do While sr.EndOfStream = False
                    vCSV = Split(sr.ReadLine(), ",")
                    If vCSV.GetUpperBound(0) >= 7 Then
                        Coords(i, 0) = CDbl(vCSV(1))
                        Coords(i, 1) = CDbl(vCSV(2))
                        InitializePopulation(i, vCSV(3), vCSV(4), vCSV(5), vCSV(6), vCSV(7))
                        i = i + 1
                    Else
                        MsgLog.AddMessage("Input population file does not contain the minimum number of fields", SEMessageType.mtError)
                        Exit Sub
                    End If
                Loop

                sr.Close()
                sr = Nothing
                fs.Close()
                fs = Nothing

                ' Row i and column j of both matrices refer to data rows i and j in file order,
                ' which are the population indices used everywhere else.
                DM = MathFunctions.CalculateToroidalDistanceMatrix(Coords, dMinX, dMaxX, dMinY, dMaxY, 0.001)
                BC = MathFunctions.CalculateToroidalBoundaryCrossMatrix(Coords, dMinX, dMaxX, dMinY, dMaxY)

                fs = New FileStream(sOutFolder + "\torrdistmat.csv", FileMode.Create)
                sw = New StreamWriter(fs)

                ' One comma-separated line per population, with no header.
                For i = 0 To PopCnt - 1
                    VSum = CStr(DM(i, 0))
                    For j = 1 To PopCnt - 1
                        VSum = VSum + ", " + CStr(DM(i, j))
                    Next j
                    sw.WriteLine(VSum)
                Next i

                sw.Close()
                sw = Nothing
                fs.Close()
                fs = Nothing

                fs = New FileStream(sOutFolder + "\torrbndcrossmat.csv", FileMode.Create)
                sw = New StreamWriter(fs)

                For i = 0 To PopCnt - 1
                    VSum = CStr(BC(i, 0))
                    For j = 1 To PopCnt - 1
                        VSum = VSum + ", " + CStr(BC(i, j))
                    Next j
                    sw.WriteLine(VSum)
                Next i

                sw.Close()
                sw = Nothing
                fs.Close()
                fs = Nothing

            Else
                MsgBox("Error: file does not exist: " & FilePopulation)
            End If

        Catch ex As Exception

            ShowErrorMessage(ex)

        Finally

        End Try

    End Sub

    ''' <summary>
    ''' Appends one run's results, tagged with Iter, to files shared by many runs, and writes a
    ''' header only when a file is first created. Outbreak rows use 1-based population ids, but
    ''' transmission rows keep the 0-based indices from the log. DIST is looked up in DM for each
    ''' pair.
    ''' </summary>
    Friend Sub WriteData(Iter As Integer)

        Dim fs As FileStream
        Dim i As Integer
        Dim j As Integer

        Dim VSum As String = ""
        Dim sw As StreamWriter

        Try

            If File.Exists(sOutFolder + "\mpoutbreaks.csv") Then
                fs = New FileStream(sOutFolder + "\mpoutbreaks.csv", FileMode.Append)
                sw = New StreamWriter(fs)
            Else
                fs = New FileStream(sOutFolder + "\mpoutbreaks.csv", FileMode.Create)
                sw = New StreamWriter(fs)
                sw.WriteLine("ITER, POPID, OBNUM, NS, DUR")
            End If

            For i = 0 To PopCnt - 1
                For j = 0 To Pops(i).OutbreakCount - 1
                    ' OutbreakNS and the default indexer are read for each outbreak j to fill the
                    ' NS and DUR columns.
                    VSum = CStr(Iter) + ", " + CStr(i + 1) + ", " + CStr(j + 1) + ", " + CStr(Pops(i).OutbreakNS(j)) + ", " + CStr(Pops(i)(j))
                    sw.WriteLine(VSum)
                Next j
            Next i

            sw.Flush()
            sw.Close()
            sw = Nothing
            fs.Close()
            fs = Nothing

            If File.Exists(sOutFolder + "\mpinterpoptrans.csv") Then
                fs = New FileStream(sOutFolder + "\mpinterpoptrans.csv", FileMode.Append)
                sw = New StreamWriter(fs)
            Else
                fs = New FileStream(sOutFolder + "\mpinterpoptrans.csv", FileMode.Create)
                sw = New StreamWriter(fs)
                sw.WriteLine("ITER, TIME, FROMID, FROMNS, TOID, TONS, DIST")
            End If

            For i = 0 To TransCntBetw - 1
                ' The FROMNS column is filled from PopTransFromNI, the source's CurrentI(-1) value
                ' logged at the event.
                sw.WriteLine(CStr(Iter) + ", " + CStr(PopTransTime(i)) + ", " + CStr(PopTransFrom(i)) + ", " + CStr(PopTransFromNI(i)) + ", " + CStr(PopTransTo(i)) + _
                             ", " + CStr(PopTransToNS(i)) + ", " + CStr(DM(PopTransFrom(i), PopTransTo(i))))
            Next i

            sw.Flush()
            sw.Close()
            sw = Nothing
            fs.Close()
            fs = Nothing

        Catch ex As Exception

            ShowErrorMessage(ex)

        Finally

        End Try

    End Sub

    ''' <summary>
    ''' Replaces the per-run files in the output folder: outbreaks, one time-series matrix per state
    ''' with a row per population that starts with its 1-based id, an occupancy matrix, the
    ''' transmission log and a summary. It has no exception handler, so a file error reaches the
    ''' caller.
    ''' </summary>
    Friend Sub WriteOutput()

        Dim fs As FileStream
        Dim i As Integer
        Dim j As Integer

        Dim VSum As String = ""
        Dim sw As StreamWriter
        Dim v As Integer()

        fs = New FileStream(sOutFolder + "\outbreaks.csv", FileMode.Create)
        sw = New StreamWriter(fs)
        sw.WriteLine("POPID, OBNUM, NS, DUR")
        For i = 0 To PopCnt - 1
            For j = 0 To Pops(i).OutbreakCount - 1
                VSum = CStr(i + 1) + ", " + CStr(j + 1) + ", " + CStr(Pops(i).OutbreakNS(j)) + ", " + CStr(Pops(i)(j))
                sw.WriteLine(VSum)
            Next j
        Next i

        sw.Close()
        sw = Nothing
        fs.Close()
        fs = Nothing

        fs = New FileStream(sOutFolder + "\Ematrix.csv", FileMode.Create)
        sw = New StreamWriter(fs)
        For i = 0 To PopCnt - 1
            v = Pops(i).TimeSeriesCountsE
            VSum = CStr(i + 1)
            For j = 0 To v.GetUpperBound(0)
                VSum = VSum + ", " + CStr(v(j))
            Next j
            sw.WriteLine(VSum)
        Next i

        sw.Close()
        sw = Nothing
        fs.Close()
        fs = Nothing

        fs = New FileStream(sOutFolder + "\Imatrix.csv", FileMode.Create)
        sw = New StreamWriter(fs)
        For i = 0 To PopCnt - 1
            v = Pops(i).TimeSeriesCountsI
            VSum = CStr(i + 1)
            For j = 0 To v.GetUpperBound(0)
                VSum = VSum + ", " + CStr(v(j))
            Next j
            sw.WriteLine(VSum)
        Next i

        sw.Close()
        sw = Nothing
        fs.Close()
        fs = Nothing

        fs = New FileStream(sOutFolder + "\ICntmatrix.csv", FileMode.Create)
        sw = New StreamWriter(fs)
        For i = 0 To PopCnt - 1
            v = Pops(i).TimeSeriesCountsICnt
            VSum = CStr(i + 1)
            For j = 0 To v.GetUpperBound(0)
                VSum = VSum + ", " + CStr(v(j))
            Next j
            sw.WriteLine(VSum)
        Next i

        sw.Close()
        sw = Nothing
        fs.Close()
        fs = Nothing

        ' Occupancy comes from the ICnt series: 1 where the count is nonzero and 0 otherwise, so
        ' counts 0, 3, 0 become 0, 1, 0.
        fs = New FileStream(sOutFolder + "\occ.csv", FileMode.Create)
        sw = New StreamWriter(fs)
        For i = 0 To PopCnt - 1
            v = Pops(i).TimeSeriesCountsICnt
            VSum = CStr(i + 1)
            For j = 0 To v.GetUpperBound(0)
                If v(j) = 0 Then
                    VSum = VSum + ", 0"
                Else
                    VSum = VSum + ", 1"
                End If
            Next j
            sw.WriteLine(VSum)
        Next i

        sw.Close()
        sw = Nothing
        fs.Close()
        fs = Nothing

        fs = New FileStream(sOutFolder + "\Smatrix.csv", FileMode.Create)
        sw = New StreamWriter(fs)
        For i = 0 To PopCnt - 1
            v = Pops(i).TimeSeriesCountsS
            VSum = CStr(i + 1)
            For j = 0 To v.GetUpperBound(0)
                VSum = VSum + ", " + CStr(v(j))
            Next j
            sw.WriteLine(VSum)
        Next i

        sw.Close()
        sw = Nothing
        fs.Close()
        fs = Nothing

        fs = New FileStream(sOutFolder + "\Nmatrix.csv", FileMode.Create)
        sw = New StreamWriter(fs)
        For i = 0 To PopCnt - 1
            v = Pops(i).TimeSeriesCountsN
            VSum = CStr(i + 1)
            For j = 0 To v.GetUpperBound(0)
                VSum = VSum + ", " + CStr(v(j))
            Next j
            sw.WriteLine(VSum)
        Next i

        sw.Close()
        sw = Nothing
        fs.Close()
        fs = Nothing

        ' Written with 0-based indices, unlike the 1-based ids in the matrices above.
        fs = New FileStream(sOutFolder + "\interpoptrans.csv", FileMode.Create)
        sw = New StreamWriter(fs)
        sw.WriteLine("FROM,TO")
        For i = 0 To TransCntBetw - 1
            sw.WriteLine(CStr(PopTransFrom(i)) + ", " + CStr(PopTransTo(i)))
        Next i

        sw.Close()
        sw = Nothing
        fs.Close()
        fs = Nothing

        fs = New FileStream(sOutFolder + "\summary.csv", FileMode.Create)
        sw = New StreamWriter(fs)
        ' Fade-out and extinction times stay at -1 if the run stopped before reaching them.
        sw.WriteLine("METRIC, VALUE")
        sw.WriteLine("ExtInfCnt, " + CStr(ExtInfCnt))
        sw.WriteLine("TransCntWithin, " + CStr(TransCntWithin))
        sw.WriteLine("TransCntBetw, " + CStr(TransCntBetw))
        sw.WriteLine("TimeToMaxI, " + CStr(TimeToMaxI))
        sw.WriteLine("MaxI, " + CStr(MaxI))
        sw.WriteLine("TimeToFirstFadeout, " + CStr(TimeToFirstFadeout))
        sw.WriteLine("TimeToExtinction, " + CStr(TimeToExtinction))
        sw.WriteLine("CountInf, " + CStr(CountInf))

        sw.Close()
        sw = Nothing
        fs.Close()
        fs = Nothing

    End Sub

End Class
End Namespace
