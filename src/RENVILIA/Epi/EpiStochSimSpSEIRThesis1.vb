' Runs an event-by-event stochastic simulation of an infection that spreads within and between a
' fixed set of linked populations, and writes the results to CSV files. Each population is an
' EpiPopulation with susceptible, staged exposed and staged infectious classes. A caller
' constructs the object with the population count, stage counts and step interval, then sets rates
' with InitializeRates and fills each population through SetPopulationData or
' InitializePopulation. It also sets the output folder before calling Calculate or CalculateR0.
' Each step rebuilds a per-population table of event rates, picks one event by a uniform draw
' against the cumulative table, and applies it to that population and to class-wide totals.
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.esriSystem

Namespace RENVILIA.Epi
Friend Class EpiStochSimSpSEIRThesis1
    Inherits BTProgressMonitor

    ''' <summary>
    ''' Class-wide totals of exposed, infectious and all individuals. InitializePopulation sums them
    ''' over the populations, and every applied event moves them. The stopping checks read these
    ''' totals, not per-population counts, and no method resets them, so a second run on one
    ''' instance starts from the first run's end state.
    ''' </summary>
    Private CurrentE As Integer
    Private CurrentI As Integer
    Private CurrentN As Integer
    ''' <summary>
    ''' One EpiPopulation per index 0 to PopCnt - 1, sized in the constructor. Row RowIdx of the
    ''' event tables always refers to Pops(RowIdx).
    ''' </summary>
    Private Pops() As EpiPopulation
    Private PopCnt As Integer
    Private DM(,) As Double
    Private BC(,) As Integer
    Private Coords(,) As Double
    Private EStages As Integer = 1
    Private IStages As Integer = 1
    Private VStages As Integer = 1
    ''' <summary>
    ''' Passed unchanged into each EpiPopulation; the event loops here never read it.
    ''' </summary>
    Private StepIntvl As Double
    Private RBirth As Double
    Private RDeath As Double
    Private RExposure As Double
    Private RInfection As Double
    Private RBeta As Double
    Private RRho As Double
    ''' <summary>
    ''' Added as the same constant rate to every population's row, whatever its state. With a
    ''' positive value the total rate can't reach zero, so a run then ends only by fadeout or
    ''' extinction.
    ''' </summary>
    Private RExternalInfection As Double
    ''' <summary>
    ''' Read only by ContactRate; the defaults 0 and 1 hold until InitializeRates replaces them.
    ''' </summary>
    Private eps As Double = 0.0#
    Private Nt As Double = 1
    Private RKappa As Double
    Private r0 As Double
    Private RMu As Double
    Private CountInf As Integer

    ''' <summary>
    ''' Event tallies that both run methods add to without clearing first, so they accumulate across
    ''' repeated runs on one instance.
    ''' </summary>
    Private ExtInfCnt As Integer
    Private TransCntWithin As Integer
    Private TransCntBetw As Integer
    ''' <summary>
    ''' Peak of the class-wide infectious total and the time it was reached. It is raised only when
    ''' CurrentI goes strictly above the old peak, so a later tie keeps the earlier time.
    ''' </summary>
    Private TimeToMaxI As Double
    Private MaxI As Integer
    ''' <summary>
    ''' Outbreak summary rebuilt from each EpiPopulation after the event loop of a run that
    ''' completes. It holds total outbreaks, the number of populations with at least one, and the
    ''' mean of their indexed values.
    ''' </summary>
    Private OBCnt As Integer
    Private OBPopCnt As Integer
    Private OBMeanDur As Double

    Private bWriteDebug As Boolean = False
    Private DebugFS As System.IO.FileStream
    Private DebugSW As System.IO.StreamWriter

    ''' <summary>
    ''' -1 means not reached. Both run methods reset these to -1 before looping and set them to the
    ''' clock value at the event that brings E and I, or N, to zero.
    ''' </summary>
    Private TimeToFirstFadeout As Double = -1
    Private TimeToExtinction As Double = -1
    Private sOutFolder As String = ""

    'for tracking interpopulation transmission events
    Private PopTransFrom() As Integer
    ''' <summary>
    ''' Parallel logs with one entry per between-population transmission, in the order drawn, valid
    ''' for indices 0 to TransCntBetw - 1. They hold source index, destination index, time, source
    ''' infectious count and destination susceptible count; all start with upper bound 100 and grow
    ''' together.
    ''' </summary>
    Private PopTransTo() As Integer
    ''' <summary>
    ''' Declared Integer, so the Double simulation time is rounded to a whole number when stored.
    ''' </summary>
    Private PopTransTime() As Integer
    Private PopTransFromNI() As Integer  'number infectious in originating population at time of transmission
    Private PopTransToNS() As Integer    'number susceptibles in destination population at time of transmission
    ''' <summary>
    ''' Built by SetContactMatrix at the start of each run. CM(d, s) = 1 lets population s infect
    ''' population d, and a 0 entry gives that pair a zero between-population rate.
    ''' </summary>
    Private CM(,) As Integer

    ''' <summary>
    ''' Sizes Pops for PopulationCount populations, each left as Nothing until InitializePopulation
    ''' builds it, and gives each transmission log upper bound 100. Stage counts and the step
    ''' interval are stored first because InitializePopulation passes them to every new population.
    ''' </summary>
    Friend Sub New(ByVal PopulationCount As Integer, ByVal StagesE As Integer, _
            ByVal StagesI As Integer, ByVal StagesV As Integer, ByVal StepInterval As Double)
        EStages = StagesE
        IStages = StagesI
        VStages = StagesV
        StepIntvl = StepInterval
        PopCnt = PopulationCount
        ReDim Pops(PopCnt - 1)
        ReDim PopTransFrom(100)
        ReDim PopTransTo(100)
        ReDim PopTransTime(100)
        ReDim PopTransFromNI(100)
        ReDim PopTransToNS(100)
    End Sub
    Friend Sub InitializePopulation(ByVal Index As Integer, ByVal NS As Integer, ByVal NE As Integer, _
                    ByVal NI As Integer, ByVal NR As Integer, ByVal NV As Integer)
        Pops(Index) = New EpiPopulation(NS, NE, NI, NR, NV, EStages, IStages, VStages, StepIntvl)
        CurrentI += NI
        CurrentE += NE
        CurrentN += NS + NE + NI + NR + NV
    End Sub
    ''' <summary>
    ''' Only stores values and derives nothing, so it can be called any time before a run. If
    ''' ExternalInfection is left at its default of 0, every external-infection column gets zero
    ''' weight and is never chosen.
    ''' </summary>
    Friend Sub InitializeRates(ByVal Birth As Double, ByVal Death As Double, ByVal Exposure As Double, _
                    ByVal Infectious As Double, ByVal beta As Double, ByVal Epsilon As Double, ByVal NTarget As Double, _
                    ByVal Rho As Double, ByVal Kappa As Double, ByVal Mu As Double, _
                    Optional ByVal ExternalInfection As Double = 0)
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
        RMu = Mu
    End Sub
    ''' <summary>
    ''' Opens DebugFile with FileMode.Create, replacing any existing file, and keeps the streams in
    ''' the shared debug fields.
    ''' </summary>
    Friend Sub InitializeDebug(ByVal DebugFile As String)
        bWriteDebug = True
        DebugFS = New System.IO.FileStream(DebugFile, System.IO.FileMode.Create)
        DebugSW = New System.IO.StreamWriter(DebugFS)
    End Sub
    Friend Sub SetOutputFolder(ByVal Path As String)
        sOutFolder = Path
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
    Friend ReadOnly Property NumberInfectious() As Integer
        Get
            Return CountInf
        End Get
    End Property
    Friend ReadOnly Property SimulationExternalInfectionCount() As Integer
        Get
            Return ExtInfCnt
        End Get
    End Property
    Friend ReadOnly Property SimulationTransmissionCountWithinPop() As Integer
        Get
            Return TransCntWithin
        End Get
    End Property
    Friend ReadOnly Property SimulationTransmissionCountBetween() As Integer
        Get
            Return TransCntBetw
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
    ''' <summary>
    ''' Copies the first TransCntBetw source and destination pairs into an N by 2 array: column 0 is
    ''' the source index and column 1 the destination, both 0-based. With no such events the bounds
    ''' are (-1, 1), which gives an empty array.
    ''' </summary>
    Friend ReadOnly Property InterVillageTransmissionEvents() As Integer(,)
        Get
            Dim Ret(TransCntBetw - 1, 1) As Integer
            Dim j As Integer

            For j = 0 To TransCntBetw - 1
                Ret(j, 0) = PopTransFrom(j)
                Ret(j, 1) = PopTransTo(j)
            Next
            Return Ret
        End Get
    End Property
    Friend ReadOnly Property SimulationOutbreakCount() As Integer
        Get
            Return OBCnt
        End Get
    End Property
    Friend ReadOnly Property SimulationOutbreakPopulationCount() As Integer
        Get
            Return OBPopCnt
        End Get
    End Property
    ''' <summary>
    ''' Declared without a type, so callers receive the Double boxed in an Object.
    ''' </summary>
    Friend ReadOnly Property SimulationOutbreakMeanDuration()
        Get
            Return OBMeanDur
        End Get
    End Property

    ''' <summary>
    ''' Interpolates by eps between N / Nt at eps = 0 and 1 at eps = 1 for any nonzero N. Example: N
    ''' = 50, Nt = 100 and eps = 0.5 give 0.5 / (0.5 + 0.25), about 0.667.
    ''' </summary>
    Private Function ContactRate(ByVal N As Integer) As Double
        Return N / Nt / (1 - eps + eps * N / Nt)
    End Function
    Friend Function Calculate() As Long
        Dim CurrentTime As Double
        Dim e As New GardaTia.RENVILIA.Math.Exponential(1)
        Dim T As Double, ZZ As Double
        Dim MaxIdx As Integer, PreviousCount As Integer
        Dim R As Double, KK As Integer
        Dim EventThresh(,) As Double
        Dim CumThresh(,) As Double
        Dim RowIdx As Integer, ColIdx As Integer
        Dim Debug As String = ""
        Dim Iters As Long = 0

        'State variables
        'S = 0, anytype + otherpop
        '-----------------
        'E = EStage
        'I = IStage

        TimeToFirstFadeout = -1
        TimeToExtinction = -1
        ' The peak starts from the infectious total present before any event, at time 0.
        MaxI = CurrentI
        TimeToMaxI = 0

        KK = 4 + PopCnt + EStages * 2 + IStages * 2
        ReDim EventThresh(PopCnt - 1, KK - 1)

        Try
            ' CM is rebuilt from PopCnt here, before the first rate pass, because the
            ' between-population columns are multiplied by it.
            Call SetContactMatrix()
            Do While True
                'calculate event rates and sum
                For RowIdx = 0 To PopCnt - 1
                    ColIdx = 0 'birth
                    ' Birth uses the population's whole size, while each death column uses only
                    ' the class it removes from.
                    EventThresh(RowIdx, ColIdx) = RBirth * Pops(RowIdx).CurrentN
                    ColIdx += 1 'death S
                    EventThresh(RowIdx, ColIdx) = RDeath * Pops(RowIdx).CurrentS
                    ColIdx += 1 'infection within population
                    EventThresh(RowIdx, ColIdx) = RBeta * Pops(RowIdx).CurrentS * Pops(RowIdx).CurrentI
                    ColIdx += 1 'convienence way to add 0 for trans from same population
                    ' Column 3 + i holds infection of this row's population from population i. The
                    ' self column is set to 0 so that this index arithmetic stays fixed. Example:
                    ' row 2 with source 4 uses column 7, weighted by CM(2, 4), RMu and RBeta.
                    For i As Integer = 0 To PopCnt - 1
                        If i = RowIdx Then
                            EventThresh(RowIdx, ColIdx) = 0
                        Else
                            EventThresh(RowIdx, ColIdx) = CM(RowIdx, i) * (RMu * RBeta * Pops(RowIdx).CurrentS * Pops(i).CurrentI)
                        End If
                        ColIdx += 1 'infection from other populations
                    Next
                    ' Every row gets the same constant, so the total external rate is PopCnt times
                    ' RExternalInfection.
                    EventThresh(RowIdx, ColIdx) = RExternalInfection  'external infection
                    ColIdx += 1
                    ' Each E stage is left at RExposure times the stage count, so apart from
                    ' deaths the mean time through all stages stays 1 / RExposure. Example:
                    ' EStages = 3 and RExposure = 0.5 give 1.5 per stage, about 0.667 each, 2 in
                    ' total.
                    For i As Integer = 1 To EStages 'for the E-state progression index
                        EventThresh(RowIdx, ColIdx) = RExposure * EStages * Pops(RowIdx).CurrentE(i) 'changed to become frequency standardized
                        ColIdx += 1
                    Next
                    For i As Integer = 1 To EStages 'for the E-state mortahlity index
                        EventThresh(RowIdx, ColIdx) = RDeath * Pops(RowIdx).CurrentE(i)
                        ColIdx += 1
                    Next
                    ' Infectious stages use the same scaling: RInfection times IStages per
                    ' individual in each stage.
                    For i As Integer = 1 To IStages 'for the ishedding index
                        EventThresh(RowIdx, ColIdx) = RInfection * IStages * Pops(RowIdx).CurrentI(i)
                        ColIdx += 1
                    Next
                    For i As Integer = 1 To IStages 'for the ishedding index
                        EventThresh(RowIdx, ColIdx) = RDeath * Pops(RowIdx).CurrentI(i) 'shedding
                        ColIdx += 1
                    Next
                Next
                'calculate sum over all rates
                T = 0
                For RowIdx = 0 To PopCnt - 1
                    For ColIdx = 0 To KK - 1
                        T += EventThresh(RowIdx, ColIdx)
                    Next
                Next

                ' With a zero total no event is possible. The loop ends and the end-of-run steps
                ' below still run.
                If T = 0 Then Exit Do 'no change
                'normalize relative occurance of events
                For RowIdx = 0 To PopCnt - 1
                    For ColIdx = 0 To KK - 1
                        EventThresh(RowIdx, ColIdx) /= T
                    Next
                Next
                'convert normalized rates to cummulative space
                ReDim CumThresh(PopCnt - 1, KK - 1)
                CumThresh(0, 0) = EventThresh(0, 0)
                For RowIdx = 0 To PopCnt - 1
                    For ColIdx = 1 To KK - 1
                        CumThresh(RowIdx, ColIdx) = CumThresh(RowIdx, ColIdx - 1) + _
                            EventThresh(RowIdx, ColIdx)
                    Next
                    If RowIdx < PopCnt - 1 Then
                        CumThresh(RowIdx + 1, 0) = CumThresh(RowIdx, KK - 1) + EventThresh(RowIdx + 1, 0)
                    End If
                Next
                'advance time
                R = (e.NextValue(1.0# / T))
                CurrentTime += R
                'choose an event
                'roll dice
                ZZ = G_MASTER_RANDOM.NextDouble
                'find event in E[], don't allow zero's to be an event
                For RowIdx = 0 To PopCnt - 1
                    ColIdx = 0
                    If ZZ <= CumThresh(RowIdx, ColIdx) AndAlso EventThresh(RowIdx, ColIdx) <> 0 Then
                        Pops(RowIdx).EventBirth(CurrentTime)
                        CurrentN = CurrentN + 1
                        GoTo EventFound
                    End If
                    ColIdx = ColIdx + 1
                    If ZZ <= CumThresh(RowIdx, ColIdx) AndAlso EventThresh(RowIdx, ColIdx) <> 0 Then
                        Pops(RowIdx).EventDeathS(CurrentTime)
                        CurrentN = CurrentN - 1
                        GoTo EventFound
                    End If
                    ColIdx = ColIdx + 1
                    ' Within-population infection adds one to the class-wide E and leaves N
                    ' unchanged.
                    If ZZ <= CumThresh(RowIdx, ColIdx) AndAlso EventThresh(RowIdx, ColIdx) <> 0 Then
                        Pops(RowIdx).EventTransWithinPop(CurrentTime)
                        TransCntWithin += 1
                        CurrentE += 1
                        GoTo EventFound
                    End If
                    ColIdx = ColIdx + 1
                    'for intervillage event, interate over all other populations
                    For i As Integer = 0 To PopCnt - 1
                        If ZZ <= CumThresh(RowIdx, ColIdx) AndAlso EventThresh(RowIdx, ColIdx) <> 0 Then
                            Pops(RowIdx).EventTransFromOtherPopulation(CurrentTime)
                            ' TransCntBetw is the next free index, so growth happens once it
                            ' passes the upper bound. At the 102nd event all five arrays grow from
                            ' upper bound 100 to 200, together, because they share one index.
                            If TransCntBetw > PopTransFrom.GetUpperBound(0) Then
                                ReDim Preserve PopTransFrom(PopTransFrom.GetUpperBound(0) + 100)
                                ReDim Preserve PopTransTo(PopTransTo.GetUpperBound(0) + 100)
                                ReDim Preserve PopTransTime(PopTransTime.GetUpperBound(0) + 100)
                                ReDim Preserve PopTransFromNI(PopTransFromNI.GetUpperBound(0) + 100)
                                ReDim Preserve PopTransToNS(PopTransToNS.GetUpperBound(0) + 100)
                            End If
                            PopTransFrom(TransCntBetw) = i
                            PopTransTo(TransCntBetw) = RowIdx
                            PopTransTime(TransCntBetw) = CurrentTime
                            ' Both counts are read after the destination's event call, at the
                            ' moment this transmission is logged.
                            PopTransFromNI(TransCntBetw) = Pops(i).CurrentI
                            PopTransToNS(TransCntBetw) = Pops(RowIdx).CurrentS
                            TransCntBetw += 1
                            CurrentE += 1
                            GoTo EventFound
                        End If
                        ColIdx = ColIdx + 1
                    Next
                    If ZZ <= CumThresh(RowIdx, ColIdx) AndAlso EventThresh(RowIdx, ColIdx) <> 0 Then
                        Pops(RowIdx).EventTransExternal(CurrentTime)
                        ExtInfCnt += 1
                        CurrentI += 1
                        CurrentN += 1
                        If CurrentI > MaxI Then MaxI = CurrentI : TimeToMaxI = CurrentTime
                        GoTo EventFound
                    End If
                    ColIdx = ColIdx + 1
                    ' Only a move out of the last E stage changes the class-wide totals, taking
                    ' one from E and adding one to I. Moves between earlier stages stay inside E.
                    ' CountInf and the peak update follow that same move.
                    For i As Integer = 1 To EStages
                        If ZZ <= CumThresh(RowIdx, ColIdx) AndAlso EventThresh(RowIdx, ColIdx) <> 0 Then
                            Pops(RowIdx).EventEStateTransission(CurrentTime, i)
                            If i = EStages Then
                                CurrentE -= 1 : CurrentI += 1
                                If CurrentI > MaxI Then MaxI = CurrentI : TimeToMaxI = CurrentTime
                                CountInf += 1
                            End If
                            GoTo EventFound
                        End If
                        ColIdx = ColIdx + 1
                    Next
                    For i As Integer = 1 To EStages
                        If ZZ <= CumThresh(RowIdx, ColIdx) AndAlso EventThresh(RowIdx, ColIdx) <> 0 Then
                            Pops(RowIdx).EventDeathE(CurrentTime, i)
                            CurrentE -= 1
                            CurrentN -= 1
                            GoTo EventFound
                        End If
                        ColIdx = ColIdx + 1
                    Next
                    For i As Integer = 1 To IStages
                        If ZZ <= CumThresh(RowIdx, ColIdx) AndAlso EventThresh(RowIdx, ColIdx) <> 0 Then
                            Pops(RowIdx).EventIStateTransission(CurrentTime, i, True) 'false indicates transition within I-state, for updating MaxI
                            If i = IStages Then
                                CurrentI -= 1
                                CurrentN -= 1
                            End If
                            GoTo EventFound
                        End If
                        ColIdx = ColIdx + 1
                    Next
                    For i As Integer = 1 To IStages
                        If ZZ <= CumThresh(RowIdx, ColIdx) AndAlso EventThresh(RowIdx, ColIdx) <> 0 Then
                            Pops(RowIdx).EventDeathI(CurrentTime, i)
                            CurrentI -= 1
                            CurrentN -= 1
                            GoTo EventFound
                        End If
                        ColIdx = ColIdx + 1
                    Next
                Next

                'If no event found, then we have a problem, write to debug
                'currently, just write messages.
                MsgLog.AddMessage("Unable to resolve Event (P=" & ZZ & ")", SEMessageType.mtError)
                ' Reached only when ZZ exceeds every cumulative value it was tested against, for
                ' example when rounding leaves the final cumulative sum just under ZZ. The dump
                ' overwrites eventfail.csv in the output folder through the shared debug stream
                ' fields.
                DebugFS = New System.IO.FileStream(sOutFolder & "\eventfail.csv", System.IO.FileMode.Create)
                DebugSW = New System.IO.StreamWriter(DebugFS)
                Debug = ""
                For RowIdx = 0 To PopCnt - 1
                    ' Each line starts from the first cumulative cell, and the remaining cells are
                    ' appended comma-separated.
                    Debug = CumThresh(RowIdx, 0)
                    For ColIdx = 1 To CumThresh.GetUpperBound(1)
                        Debug = Debug & "," & CumThresh(RowIdx, ColIdx)
                    Next
                    DebugSW.WriteLine(Debug)
                Next
                Debug = "BIRTH,SDEATH,TRANSW"
                For RowIdx = 0 To PopCnt - 1
                    Debug = Debug & ",TRANSX" & (RowIdx + 1)
                Next
                Debug = Debug & ",EXTINF,E1,EDEATH,I1,I2,I3,IDEATH1,IDEATH3,IDEATH3,S,E,I,N,E1,I1,I2,I3"
                DebugSW.WriteLine(Debug)
                DebugSW.WriteLine("")
                ' Each row lists that population's normalized rates, then CurrentS, CurrentE,
                ' CurrentI, CurrentN, CurrentE(1) and CurrentI(1).
                For RowIdx = 0 To PopCnt - 1
                    Debug = ""
                    For ColIdx = 0 To KK - 1
                        Debug = Debug & EventThresh(RowIdx, ColIdx) & ", "
                    Next
                    Debug = Debug & (Pops(RowIdx).CurrentS) & ", " & Pops(RowIdx).CurrentE & ", " & Pops(RowIdx).CurrentI & ", " & Pops(RowIdx).CurrentN & ", " & _
                        Pops(RowIdx).CurrentE(1) & ", " & Pops(RowIdx).CurrentI(1)
                    DebugSW.WriteLine(Debug)
                Next

                DebugSW.WriteLine("")
                DebugSW.WriteLine("UniformValue: " & ZZ)
                DebugSW.WriteLine("EventCount: " & KK)
                DebugSW.WriteLine("UBound: " & CumThresh.GetUpperBound(1))

                DebugSW.Close()
                DebugSW = Nothing
                DebugFS.Close()
                DebugFS = Nothing

                ' -1 tells the caller the draw failed. It is distinct from the event count
                ' returned on success and the 0 returned after an exception.
                MaxIdx += 1
                G_ERROR = True
                Return -1

EventFound:
                ' Every applied event jumps here, and the checks below read the class-wide totals
                ' it has just updated.
                Iters += 1

                ' The loop exits as soon as the fadeout time is set, so this block runs after
                ' every event. A run that starts with E = I = 0 still applies one event and stops
                ' here, unless that event adds to E or I.
                If TimeToFirstFadeout = -1 Then
                    If CurrentN = 0 Then TimeToExtinction = CurrentTime
                    If CurrentE = 0 And CurrentI = 0 Then TimeToFirstFadeout = CurrentTime : Exit Do
                End If
                If TimeToExtinction = -1 Then
                    ' A run that reaches N = 0 also has E = I = 0, so the fadeout check above takes it
                    ' and sets this value first.
                    If CurrentN = 0 Then TimeToExtinction = CurrentTime : Exit Do
                End If

                ' Lets the Windows Forms message loop handle pending messages between events,
                ' keeping the UI responsive during long runs. Any handler it triggers runs while
                ' the simulation is mid-loop.
                System.Windows.Forms.Application.DoEvents()
            Loop
            'end simulation
            For RowIdx = 0 To PopCnt - 1
                ' Each population receives the final clock value before its outbreak counts are
                ' read.
                Pops(RowIdx).EndSimulation(CurrentTime)
            Next
            'Report outbreaks
            OBCnt = 0
            OBMeanDur = 0
            OBPopCnt = 0
            ' OBCnt sums outbreak counts and OBPopCnt counts the populations that have any.
            ' OBMeanDur first sums each population's indexed values, the ones WriteData writes as
            ' DUR.
            For i As Integer = 0 To PopCnt - 1
                If Pops(i).OutbreakCount > 0 Then
                    OBPopCnt += 1
                    OBCnt += Pops(i).OutbreakCount
                    For j As Integer = 0 To Pops(i).OutbreakCount - 1
                        OBMeanDur += Pops(i)(j)
                    Next
                End If
            Next
            ' With no outbreaks this is 0 / 0 in Double arithmetic, which gives NaN instead of
            ' raising an error.
            OBMeanDur = OBMeanDur / Me.OBCnt

            Return Iters

        Catch ex As Exception
            ShowErrorMessage(ex)
            G_ERROR = True
        Finally
        End Try

    End Function
    Friend Function CalculateR0() As Integer
        Dim CurrentTime As Double
        Dim e As New GardaTia.RENVILIA.Math.Exponential(1)
        Dim T As Double, ZZ As Double
        Dim MaxIdx As Integer, PreviousCount As Integer
        Dim R As Double, KK As Integer
        Dim EventThresh(,) As Double
        Dim CumThresh(,) As Double
        Dim RowIdx As Integer, ColIdx As Integer
        Dim Debug As String = ""
        Dim Iters As Long = 0
        Dim TotalTrans As Integer

        'State variables
        'S = 0, anytype + otherpop
        '-----------------
        'E = EStage
        'I = IStage

        TimeToFirstFadeout = -1
        TimeToExtinction = -1
        MaxI = CurrentI
        TimeToMaxI = 0

        ' Same column layout as Calculate, and the event search below relies on it.
        KK = 4 + PopCnt + EStages * 2 + IStages * 2
        ReDim EventThresh(PopCnt - 1, KK - 1)

        Try
            Call SetContactMatrix()
            Do While True
                'calculate event rates and sum
                For RowIdx = 0 To PopCnt - 1
                    ColIdx = 0 'birth
                    EventThresh(RowIdx, ColIdx) = RBirth * Pops(RowIdx).CurrentN
                    ColIdx += 1 'death S
                    EventThresh(RowIdx, ColIdx) = RDeath * Pops(RowIdx).CurrentS
                    ColIdx += 1 'infection within population
                    EventThresh(RowIdx, ColIdx) = RBeta * Pops(RowIdx).CurrentS * Pops(RowIdx).CurrentI
                    ColIdx += 1 'convienence way to add 0 for trans from same population
                    For i As Integer = 0 To PopCnt - 1
                        If i = RowIdx Then
                            EventThresh(RowIdx, ColIdx) = 0
                        Else
                            EventThresh(RowIdx, ColIdx) = CM(RowIdx, i) * (RMu * RBeta * Pops(RowIdx).CurrentS * Pops(i).CurrentI)
                        End If
                        ColIdx += 1 'infection from other populations
                    Next
                    EventThresh(RowIdx, ColIdx) = RExternalInfection  'external infection
                    ColIdx += 1
                    For i As Integer = 1 To EStages 'for the E-state progression index
                        EventThresh(RowIdx, ColIdx) = RExposure * EStages * Pops(RowIdx).CurrentE(i) 'changed to become frequency standardized
                        ColIdx += 1
                    Next
                    For i As Integer = 1 To EStages 'for the E-state mortahlity index
                        EventThresh(RowIdx, ColIdx) = RDeath * Pops(RowIdx).CurrentE(i)
                        ColIdx += 1
                    Next
                    For i As Integer = 1 To IStages 'for the ishedding index
                        EventThresh(RowIdx, ColIdx) = RInfection * IStages * Pops(RowIdx).CurrentI(i)
                        ColIdx += 1
                    Next
                    For i As Integer = 1 To IStages 'for the ishedding index
                        EventThresh(RowIdx, ColIdx) = RDeath * Pops(RowIdx).CurrentI(i) 'shedding
                        ColIdx += 1
                    Next
                Next
                'calculate sum over all rates
                T = 0
                For RowIdx = 0 To PopCnt - 1
                    For ColIdx = 0 To KK - 1
                        T += EventThresh(RowIdx, ColIdx)
                    Next
                Next

                If T = 0 Then Exit Do 'no change
                'normalize relative occurance of events
                For RowIdx = 0 To PopCnt - 1
                    For ColIdx = 0 To KK - 1
                        EventThresh(RowIdx, ColIdx) /= T
                    Next
                Next
                'convert normalized rates to cummulative space
                ReDim CumThresh(PopCnt - 1, KK - 1)
                CumThresh(0, 0) = EventThresh(0, 0)
                For RowIdx = 0 To PopCnt - 1
                    For ColIdx = 1 To KK - 1
                        CumThresh(RowIdx, ColIdx) = CumThresh(RowIdx, ColIdx - 1) + _
                            EventThresh(RowIdx, ColIdx)
                    Next
                    If RowIdx < PopCnt - 1 Then
                        CumThresh(RowIdx + 1, 0) = CumThresh(RowIdx, KK - 1) + EventThresh(RowIdx + 1, 0)
                    End If
                Next
                'advance time
                R = (e.NextValue(1.0# / T))
                CurrentTime += R
                'choose an event
                'roll dice
                ZZ = G_MASTER_RANDOM.NextDouble
                'find event in E[], don't allow zero's to be an event
                For RowIdx = 0 To PopCnt - 1
                    ColIdx = 0
                    If ZZ <= CumThresh(RowIdx, ColIdx) AndAlso EventThresh(RowIdx, ColIdx) <> 0 Then
                        Pops(RowIdx).EventBirth(CurrentTime)
                        CurrentN = CurrentN + 1
                        GoTo EventFound
                    End If
                    ColIdx = ColIdx + 1
                    If ZZ <= CumThresh(RowIdx, ColIdx) AndAlso EventThresh(RowIdx, ColIdx) <> 0 Then
                        Pops(RowIdx).EventDeathS(CurrentTime)
                        CurrentN = CurrentN - 1
                        GoTo EventFound
                    End If
                    ColIdx = ColIdx + 1
                    If ZZ <= CumThresh(RowIdx, ColIdx) AndAlso EventThresh(RowIdx, ColIdx) <> 0 Then
                        Pops(RowIdx).EventTransWithinPop(CurrentTime)
                        TransCntWithin += 1
                        CurrentE += 1
                        GoTo EventFound
                    End If
                    ColIdx = ColIdx + 1
                    'for intervillage event, interate over all other populations
                    For i As Integer = 0 To PopCnt - 1
                        If ZZ <= CumThresh(RowIdx, ColIdx) AndAlso EventThresh(RowIdx, ColIdx) <> 0 Then
                            Pops(RowIdx).EventTransFromOtherPopulation(CurrentTime)
                            If TransCntBetw > PopTransFrom.GetUpperBound(0) Then
                                ReDim Preserve PopTransFrom(PopTransFrom.GetUpperBound(0) + 100)
                                ReDim Preserve PopTransTo(PopTransTo.GetUpperBound(0) + 100)
                                ReDim Preserve PopTransTime(PopTransTime.GetUpperBound(0) + 100)
                                ReDim Preserve PopTransFromNI(PopTransFromNI.GetUpperBound(0) + 100)
                                ReDim Preserve PopTransToNS(PopTransToNS.GetUpperBound(0) + 100)
                            End If
                            PopTransFrom(TransCntBetw) = i
                            PopTransTo(TransCntBetw) = RowIdx
                            PopTransTime(TransCntBetw) = CurrentTime
                            PopTransFromNI(TransCntBetw) = Pops(i).CurrentI
                            PopTransToNS(TransCntBetw) = Pops(RowIdx).CurrentS
                            TransCntBetw += 1
                            CurrentE += 1
                            GoTo EventFound
                        End If
                        ColIdx = ColIdx + 1
                    Next
                    If ZZ <= CumThresh(RowIdx, ColIdx) AndAlso EventThresh(RowIdx, ColIdx) <> 0 Then
                        Pops(RowIdx).EventTransExternal(CurrentTime)
                        ExtInfCnt += 1
                        CurrentI += 1
                        CurrentN += 1
                        If CurrentI > MaxI Then MaxI = CurrentI : TimeToMaxI = CurrentTime
                        GoTo EventFound
                    End If
                    ColIdx = ColIdx + 1
                    For i As Integer = 1 To EStages
                        If ZZ <= CumThresh(RowIdx, ColIdx) AndAlso EventThresh(RowIdx, ColIdx) <> 0 Then
                            Pops(RowIdx).EventEStateTransission(CurrentTime, i)
                            If i = EStages Then
                                CurrentE -= 1 : CurrentI += 1
                                If CurrentI > MaxI Then MaxI = CurrentI : TimeToMaxI = CurrentTime
                                CountInf += 1
                            End If
                            GoTo EventFound
                        End If
                        ColIdx = ColIdx + 1
                    Next
                    For i As Integer = 1 To EStages
                        If ZZ <= CumThresh(RowIdx, ColIdx) AndAlso EventThresh(RowIdx, ColIdx) <> 0 Then
                            Pops(RowIdx).EventDeathE(CurrentTime, i)
                            CurrentE -= 1
                            CurrentN -= 1
                            GoTo EventFound
                        End If
                        ColIdx = ColIdx + 1
                    Next
                    For i As Integer = 1 To IStages
                        If ZZ <= CumThresh(RowIdx, ColIdx) AndAlso EventThresh(RowIdx, ColIdx) <> 0 Then
                            Pops(RowIdx).EventIStateTransission(CurrentTime, i, True) 'false indicates transition within I-state, for updating MaxI
                            If i = IStages Then
                                CurrentI -= 1
                                CurrentN -= 1
                                ' This return skips EndSimulation and the outbreak summary, so the
                                ' outbreak properties keep whatever an earlier run left.
                                TotalTrans = TransCntWithin + TransCntBetw
                                Return TotalTrans
                            End If
                            GoTo EventFound
                        End If
                        ColIdx = ColIdx + 1
                    Next
                    For i As Integer = 1 To IStages
                        If ZZ <= CumThresh(RowIdx, ColIdx) AndAlso EventThresh(RowIdx, ColIdx) <> 0 Then
                            Pops(RowIdx).EventDeathI(CurrentTime, i)
                            CurrentI -= 1
                            CurrentN -= 1
                            TotalTrans = TransCntWithin + TransCntBetw
                            Return TotalTrans
                        End If
                        ColIdx = ColIdx + 1
                    Next
                Next

                'If no event found, then we have a problem, write to debug
                'currently, just write messages.
                MsgLog.AddMessage("Unable to resolve Event (P=" & ZZ & ")", SEMessageType.mtError)
                DebugFS = New System.IO.FileStream(sOutFolder & "\eventfail.csv", System.IO.FileMode.Create)
                DebugSW = New System.IO.StreamWriter(DebugFS)
                Debug = ""
                For RowIdx = 0 To PopCnt - 1
                    Debug = CumThresh(RowIdx, 0)
                    For ColIdx = 1 To CumThresh.GetUpperBound(1)
                        Debug = Debug & "," & CumThresh(RowIdx, ColIdx)
                    Next
                    DebugSW.WriteLine(Debug)
                Next
                Debug = "BIRTH,SDEATH,TRANSW"
                For RowIdx = 0 To PopCnt - 1
                    Debug = Debug & ",TRANSX" & (RowIdx + 1)
                Next
                Debug = Debug & ",EXTINF,E1,EDEATH,I1,I2,I3,IDEATH1,IDEATH3,IDEATH3,S,E,I,N,E1,I1,I2,I3"
                DebugSW.WriteLine(Debug)
                DebugSW.WriteLine("")
                For RowIdx = 0 To PopCnt - 1
                    Debug = ""
                    For ColIdx = 0 To KK - 1
                        Debug = Debug & EventThresh(RowIdx, ColIdx) & ", "
                    Next
                    Debug = Debug & (Pops(RowIdx).CurrentS) & ", " & Pops(RowIdx).CurrentE & ", " & Pops(RowIdx).CurrentI & ", " & Pops(RowIdx).CurrentN & ", " & _
                        Pops(RowIdx).CurrentE(1) & ", " & Pops(RowIdx).CurrentI(1)
                    DebugSW.WriteLine(Debug)
                Next

                DebugSW.WriteLine("")
                DebugSW.WriteLine("UniformValue: " & ZZ)
                DebugSW.WriteLine("EventCount: " & KK)
                DebugSW.WriteLine("UBound: " & CumThresh.GetUpperBound(1))

                DebugSW.Close()
                DebugSW = Nothing
                DebugFS.Close()
                DebugFS = Nothing

                MaxIdx += 1
                G_ERROR = True
                ' -999 marks a failed draw here, apart from any transmission or event count.
                Return -999

EventFound:
                Iters += 1

                If TimeToFirstFadeout = -1 Then
                    If CurrentN = 0 Then TimeToExtinction = CurrentTime
                    If CurrentE = 0 And CurrentI = 0 Then TimeToFirstFadeout = CurrentTime : Exit Do
                End If
                If TimeToExtinction = -1 Then
                    If CurrentN = 0 Then TimeToExtinction = CurrentTime : Exit Do
                End If

                System.Windows.Forms.Application.DoEvents()
            Loop
            'end simulation
            For RowIdx = 0 To PopCnt - 1
                Pops(RowIdx).EndSimulation(CurrentTime)
            Next
            'Report outbreaks
            OBCnt = 0
            OBMeanDur = 0
            OBPopCnt = 0
            For i As Integer = 0 To PopCnt - 1
                If Pops(i).OutbreakCount > 0 Then
                    OBPopCnt += 1
                    OBCnt += Pops(i).OutbreakCount
                    For j As Integer = 0 To Pops(i).OutbreakCount - 1
                        OBMeanDur += Pops(i)(j)
                    Next
                End If
            Next
            OBMeanDur = OBMeanDur / Me.OBCnt


            ' Iters is Long while this function returns Integer, so the count is narrowed on
            ' return.
            Return Iters

        Catch ex As Exception
            ShowErrorMessage(ex)
            ' As in Calculate, an exception here also sets G_ERROR. The return value is then 0.
            G_ERROR = True
        Finally
        End Try

    End Function

    ''' <summary>
    ''' Seeds one infectious individual, taken from that group's susceptibles, in a fixed population
    ''' for each layout: index 3 of 6, 11 of 12, 12 of 24 and 47 of 48. Every other group starts
    ''' fully susceptible, and any other PopCnt initializes nothing. GroupSizes needs one entry per
    ''' population; an extra entry throws inside the loop, the Catch reports it, and populations
    ''' added before it stay added.
    ''' </summary>
    Friend Sub SetPopulationData(ByVal GroupSizes() As Integer)
        Try
            Select Case PopCnt
                Case 6  'populations
                    For j As Integer = 0 To GroupSizes.GetUpperBound(0)
                        If j = 3 Then
                            InitializePopulation(j, GroupSizes(j) - 1, 0, 1, 0, 0)
                        Else
                            InitializePopulation(j, GroupSizes(j), 0, 0, 0, 0)
                        End If
                    Next j
                Case 12  'populations
                    For j As Integer = 0 To GroupSizes.GetUpperBound(0)
                        If j = 11 Then
                            InitializePopulation(j, GroupSizes(j) - 1, 0, 1, 0, 0)
                        Else
                            InitializePopulation(j, GroupSizes(j), 0, 0, 0, 0)
                        End If
                    Next j
                Case 24  'populations
                    For j As Integer = 0 To GroupSizes.GetUpperBound(0)
                        If j = 12 Then
                            InitializePopulation(j, GroupSizes(j) - 1, 0, 1, 0, 0)
                        Else
                            InitializePopulation(j, GroupSizes(j), 0, 0, 0, 0)
                        End If
                    Next j

                Case 48  'populations
                    For j As Integer = 0 To GroupSizes.GetUpperBound(0)
                        If j = 47 Then
                            InitializePopulation(j, GroupSizes(j) - 1, 0, 1, 0, 0)
                        Else
                            InitializePopulation(j, GroupSizes(j), 0, 0, 0, 0)
                        End If
                    Next j
            End Select
        Catch ex As Exception
            ShowErrorMessage(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Appends this run's results to two CSV files in the output folder and writes a header only
    ''' when it creates a file. Iter is put on every row so that many runs can share the files.
    ''' Outbreak rows number populations and outbreaks from 1, while transmission rows keep the
    ''' 0-based population indices.
    ''' </summary>
    Friend Sub WriteData(ByVal Iter As Integer)

        Try
            Dim strOut As String = ""
            Dim FS As System.IO.FileStream
            Dim SW As System.IO.StreamWriter
            Dim i, j As Integer

            If IO.File.Exists(sOutFolder & "\gsoutbreaks.csv") Then
                FS = New System.IO.FileStream(sOutFolder & "\gsoutbreaks.csv", System.IO.FileMode.Append)
                SW = New System.IO.StreamWriter(FS)
            Else
                FS = New System.IO.FileStream(sOutFolder & "\gsoutbreaks.csv", System.IO.FileMode.Create)
                SW = New System.IO.StreamWriter(FS)
                SW.WriteLine("ITER, POPID, OBNUM, NS, DUR")
            End If
            For j = 0 To PopCnt - 1
                For i = 0 To Pops(j).OutbreakCount - 1
                    strOut = Iter & ", " & (j + 1) & ", " & (i + 1) & ", " & Pops(j).OutbreakNS(i) & ", " & Pops(j)(i)
                    SW.WriteLine(strOut)
                Next
            Next
            SW.Flush()
            SW.Close()
            SW = Nothing
            FS.Close()
            FS = Nothing

            If IO.File.Exists(sOutFolder & "\gsinterpoptrans.csv") Then
                FS = New System.IO.FileStream(sOutFolder & "\gsinterpoptrans.csv", System.IO.FileMode.Append)
                SW = New System.IO.StreamWriter(FS)
            Else
                FS = New System.IO.FileStream(sOutFolder & "\gsinterpoptrans.csv", System.IO.FileMode.Create)
                SW = New System.IO.StreamWriter(FS)
                SW.WriteLine("ITER, TIME, FROMID, FROMNS, TOID, TONS")
            End If
            ' Rows follow the logged order. The columns are PopTransTime, PopTransFrom,
            ' PopTransFromNI, PopTransTo and PopTransToNS, in that order.
            For j = 0 To TransCntBetw - 1
                SW.WriteLine(Iter & ", " & PopTransTime(j) & ", " & PopTransFrom(j) & ", " & PopTransFromNI(j) & ", " & PopTransTo(j) & ", " & PopTransToNS(j))
            Next
            SW.Flush()
            SW.Close()
            SW = Nothing
            FS.Close()
            FS = Nothing
        Catch ex As Exception
            ShowErrorMessage(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Overwrites a fixed set of CSV files in the output folder with the last run's outbreaks,
    ''' per-population time series, transmission pairs and summary metrics. It has no Try block, so
    ''' an I/O error reaches the caller.
    ''' </summary>
    Friend Sub WriteOutput()
        Dim i As Integer, j As Integer
        Dim Ar() As Integer
        Dim FS As System.IO.FileStream
        Dim SW As IO.StreamWriter
        Dim strOut As String = ""


        'write outbreaks
        FS = New System.IO.FileStream(sOutFolder & "\outbreaks.csv", System.IO.FileMode.Create)
        SW = New System.IO.StreamWriter(FS)
        SW.WriteLine("POPID, OBNUM, NS, DUR")
        For j = 0 To PopCnt - 1
            For i = 0 To Pops(j).OutbreakCount - 1
                strOut = (j + 1) & ", " & (i + 1) & ", " & Pops(j).OutbreakNS(i) & ", " & Pops(j)(i)
                SW.WriteLine(strOut)
            Next
        Next
        SW.Close()
        SW = Nothing
        FS.Close()
        FS = Nothing

        'write historgrams
        FS = New System.IO.FileStream(sOutFolder & "\Ematrix.csv", System.IO.FileMode.Create)
        SW = New System.IO.StreamWriter(FS)
        For i = 0 To PopCnt - 1
            Ar = Pops(i).TimeSeriesCountsE
            strOut = (i + 1).ToString
            For j = 0 To Ar.GetUpperBound(0)
                strOut = strOut & ", " & Ar(j)
            Next
            SW.WriteLine(strOut)
        Next
        SW.Close()
        SW = Nothing
        FS.Close()
        FS = Nothing

        FS = New System.IO.FileStream(sOutFolder & "\Imatrix.csv", System.IO.FileMode.Create)
        SW = New System.IO.StreamWriter(FS)
        For i = 0 To PopCnt - 1
            Ar = Pops(i).TimeSeriesCountsI
            strOut = (i + 1).ToString
            For j = 0 To Ar.GetUpperBound(0)
                strOut = strOut & ", " & Ar(j)
            Next
            SW.WriteLine(strOut)
        Next
        SW.Close()
        SW = Nothing
        FS.Close()
        FS = Nothing

        'cummulative infected counts
        FS = New System.IO.FileStream(sOutFolder & "\ICntmatrix.csv", System.IO.FileMode.Create)
        SW = New System.IO.StreamWriter(FS)
        For i = 0 To PopCnt - 1
            Ar = Pops(i).TimeSeriesCountsICnt
            strOut = (i + 1).ToString
            For j = 0 To Ar.GetUpperBound(0)
                strOut = strOut & ", " & Ar(j)
            Next
            SW.WriteLine(strOut)
        Next
        SW.Close()
        SW = Nothing
        FS.Close()
        FS = Nothing

        'occupied history
        FS = New System.IO.FileStream(sOutFolder & "\occ.csv", System.IO.FileMode.Create)
        SW = New System.IO.StreamWriter(FS)
        For i = 0 To PopCnt - 1
            Ar = Pops(i).TimeSeriesCountsICnt
            strOut = (i + 1).ToString
            For j = 0 To Ar.GetUpperBound(0)
                If Ar(j) = 0 Then strOut = strOut & ", 0" Else strOut = strOut & ", 1"
            Next
            SW.WriteLine(strOut)
        Next
        SW.Close()
        SW = Nothing
        FS.Close()
        FS = Nothing

        FS = New System.IO.FileStream(sOutFolder & "\Smatrix.csv", System.IO.FileMode.Create)
        SW = New System.IO.StreamWriter(FS)
        For i = 0 To PopCnt - 1
            Ar = Pops(i).TimeSeriesCountsS
            strOut = (i + 1).ToString
            For j = 0 To Ar.GetUpperBound(0)
                strOut = strOut & ", " & Ar(j)
            Next
            SW.WriteLine(strOut)
        Next
        SW.Close()
        SW = Nothing
        FS.Close()
        FS = Nothing

        FS = New System.IO.FileStream(sOutFolder & "\Nmatrix.csv", System.IO.FileMode.Create)
        SW = New System.IO.StreamWriter(FS)
        For i = 0 To PopCnt - 1
            Ar = Pops(i).TimeSeriesCountsN
            strOut = (i + 1).ToString
            For j = 0 To Ar.GetUpperBound(0)
                strOut = strOut & ", " & Ar(j)
            Next
            SW.WriteLine(strOut)
        Next
        SW.Close()
        SW = Nothing
        FS.Close()
        FS = Nothing

        'write interpop trans event data
        FS = New System.IO.FileStream(sOutFolder & "\interpoptrans.csv", System.IO.FileMode.Create)
        SW = New System.IO.StreamWriter(FS)
        SW.WriteLine("FROM,TO")
        For i = 0 To TransCntBetw - 1
            SW.WriteLine(PopTransFrom(i) & ", " & PopTransTo(i))
        Next
        SW.Close()
        SW = Nothing
        FS.Close()
        FS = Nothing

        'simulation summary
        FS = New System.IO.FileStream(sOutFolder & "\summary.csv", System.IO.FileMode.Create)
        SW = New System.IO.StreamWriter(FS)
        SW.WriteLine("METRIC, VALUE")
        SW.WriteLine("ExtInfCnt, " & ExtInfCnt)
        SW.WriteLine("TransCntWithin, " & TransCntWithin)
        SW.WriteLine("TransCntBetw, " & TransCntBetw)
        SW.WriteLine("TimeToMaxI, " & TimeToMaxI)
        SW.WriteLine("MaxI, " & MaxI)
        SW.WriteLine("TimeToFirstFadeout, " & TimeToFirstFadeout)
        SW.WriteLine("TimeToExtinction, " & TimeToExtinction)
        SW.WriteLine("CountInf, " & CountInf)
        SW.Close()
        SW = Nothing
        FS.Close()
        FS = Nothing

    End Sub

    ''' <summary>
    ''' ReDim clears CM to zeros, then each listed pair is set to 1 for the 6, 12, 24 and 48
    ''' population layouts. Any other count leaves every entry 0, so every between-population column
    ''' gets zero rate. Population 0 links to populations 1 to 5 in the 6-population layout and to 1
    ''' to 6 in the others. The diagonal is never set, and the rate builder ignores it anyway.
    ''' </summary>
    Private Sub SetContactMatrix()
        'populate the contact matrix
        ReDim CM(PopCnt - 1, PopCnt - 1)

        Select Case PopCnt
            ' Apart from their links to population 0, populations 1 to 5 form a chain. Every pair
            ' set here is also set in reverse, so linked populations can infect each other.
            Case 6  'populations
                CM(0, 1) = 1 : CM(0, 2) = 1 : CM(0, 3) = 1 : CM(0, 4) = 1 : CM(0, 5) = 1
                CM(1, 0) = 1 : CM(1, 2) = 1
                CM(2, 0) = 1 : CM(2, 1) = 1 : CM(2, 3) = 1
                CM(3, 0) = 1 : CM(3, 2) = 1 : CM(3, 4) = 1
                CM(4, 0) = 1 : CM(4, 3) = 1 : CM(4, 5) = 1
                CM(5, 0) = 1 : CM(5, 4) = 1
            ' Every pair set in this layout is also set in reverse. Population 0 sits at the
            ' centre of a ring of 1 to 6, and 7 to 11 link to neighbours in that ring and to each
            ' other in a chain.
            Case 12  'populations
                CM(0, 1) = 1 : CM(0, 2) = 1 : CM(0, 3) = 1 : CM(0, 4) = 1 : CM(0, 5) = 1 : CM(0, 6) = 1
                CM(1, 0) = 1 : CM(1, 2) = 1 : CM(1, 6) = 1 : CM(1, 7) = 1 : CM(1, 8) = 1 : CM(1, 9) = 1
                CM(2, 0) = 1 : CM(2, 1) = 1 : CM(2, 3) = 1 : CM(2, 9) = 1 : CM(2, 10) = 1 : CM(2, 11) = 1
                CM(3, 0) = 1 : CM(3, 2) = 1 : CM(3, 4) = 1 : CM(3, 11) = 1
                CM(4, 0) = 1 : CM(4, 3) = 1 : CM(4, 5) = 1
                CM(5, 0) = 1 : CM(5, 4) = 1 : CM(5, 6) = 1
                CM(6, 0) = 1 : CM(6, 1) = 1 : CM(6, 5) = 1 : CM(6, 7) = 1
                CM(7, 1) = 1 : CM(7, 6) = 1 : CM(7, 8) = 1
                CM(8, 1) = 1 : CM(8, 7) = 1 : CM(8, 9) = 1
                CM(9, 1) = 1 : CM(9, 2) = 1 : CM(9, 8) = 1 : CM(9, 10) = 1
                CM(10, 2) = 1 : CM(10, 9) = 1 : CM(10, 11) = 1
                CM(11, 2) = 1 : CM(11, 3) = 1 : CM(11, 10) = 1
            Case 24  'populations
                CM(0, 1) = 1 : CM(0, 2) = 1 : CM(0, 3) = 1 : CM(0, 4) = 1 : CM(0, 5) = 1 : CM(0, 6) = 1
                CM(1, 0) = 1 : CM(1, 2) = 1 : CM(1, 6) = 1 : CM(1, 7) = 1 : CM(1, 8) = 1 : CM(1, 9) = 1
                CM(2, 0) = 1 : CM(2, 1) = 1 : CM(2, 3) = 1 : CM(2, 9) = 1 : CM(2, 10) = 1 : CM(2, 11) = 1
                CM(3, 0) = 1 : CM(3, 2) = 1 : CM(3, 4) = 1 : CM(3, 11) = 1 : CM(3, 12) = 1 : CM(3, 13) = 1
                CM(4, 0) = 1 : CM(4, 3) = 1 : CM(4, 5) = 1 : CM(4, 13) = 1 : CM(4, 14) = 1 : CM(4, 15) = 1
                CM(5, 0) = 1 : CM(5, 4) = 1 : CM(5, 6) = 1 : CM(5, 15) = 1 : CM(5, 16) = 1 : CM(5, 17) = 1
                CM(6, 0) = 1 : CM(6, 1) = 1 : CM(6, 5) = 1 : CM(6, 7) = 1 : CM(6, 17) = 1 : CM(6, 18) = 1
                CM(7, 1) = 1 : CM(7, 6) = 1 : CM(7, 8) = 1 : CM(7, 18) = 1 : CM(7, 19) = 1 : CM(7, 20) = 1
                CM(8, 1) = 1 : CM(8, 7) = 1 : CM(8, 9) = 1 : CM(8, 20) = 1 : CM(8, 21) = 1 : CM(8, 22) = 1
                CM(9, 1) = 1 : CM(9, 2) = 1 : CM(9, 8) = 1 : CM(9, 10) = 1 : CM(9, 22) = 1 : CM(9, 23) = 1
                CM(10, 2) = 1 : CM(10, 9) = 1 : CM(10, 11) = 1 : CM(10, 23) = 1
                CM(11, 2) = 1 : CM(11, 3) = 1 : CM(11, 10) = 1 : CM(11, 12) = 1
                CM(12, 3) = 1 : CM(12, 11) = 1 : CM(12, 13) = 1
                CM(13, 3) = 1 : CM(13, 4) = 1 : CM(13, 12) = 1 : CM(13, 14) = 1
                CM(14, 4) = 1 : CM(14, 13) = 1 : CM(14, 15) = 1
                CM(15, 4) = 1 : CM(15, 5) = 1 : CM(15, 14) = 1 : CM(15, 16) = 1
                CM(16, 5) = 1 : CM(16, 15) = 1 : CM(16, 17) = 1
                CM(17, 5) = 1 : CM(17, 6) = 1 : CM(17, 16) = 1 : CM(17, 18) = 1
                CM(18, 6) = 1 : CM(18, 7) = 1 : CM(18, 17) = 1 : CM(18, 19) = 1
                CM(19, 7) = 1 : CM(19, 18) = 1 : CM(19, 20) = 1
                CM(20, 7) = 1 : CM(20, 8) = 1 : CM(20, 19) = 1 : CM(20, 21) = 1
                CM(21, 8) = 1 : CM(21, 20) = 1 : CM(21, 22) = 1
                CM(22, 8) = 1 : CM(22, 9) = 1 : CM(22, 21) = 1 : CM(22, 23) = 1
                CM(23, 9) = 1 : CM(23, 10) = 1 : CM(23, 22) = 1

            Case 48  '48 populations
                CM(0, 1) = 1 : CM(0, 2) = 1 : CM(0, 3) = 1 : CM(0, 4) = 1 : CM(0, 5) = 1 : CM(0, 6) = 1
                CM(1, 0) = 1 : CM(1, 2) = 1 : CM(1, 6) = 1 : CM(1, 7) = 1 : CM(1, 8) = 1 : CM(1, 9) = 1
                CM(2, 0) = 1 : CM(2, 1) = 1 : CM(2, 3) = 1 : CM(2, 9) = 1 : CM(2, 10) = 1 : CM(2, 11) = 1
                CM(3, 0) = 1 : CM(3, 2) = 1 : CM(3, 4) = 1 : CM(3, 11) = 1 : CM(3, 12) = 1 : CM(3, 13) = 1
                CM(4, 0) = 1 : CM(4, 3) = 1 : CM(4, 5) = 1 : CM(4, 13) = 1 : CM(4, 14) = 1 : CM(4, 15) = 1
                CM(5, 0) = 1 : CM(5, 4) = 1 : CM(5, 6) = 1 : CM(5, 15) = 1 : CM(5, 16) = 1 : CM(5, 17) = 1
                CM(6, 0) = 1 : CM(6, 1) = 1 : CM(6, 5) = 1 : CM(6, 7) = 1 : CM(6, 17) = 1 : CM(6, 18) = 1
                CM(7, 1) = 1 : CM(7, 6) = 1 : CM(7, 8) = 1 : CM(7, 18) = 1 : CM(7, 19) = 1 : CM(7, 20) = 1
                CM(8, 1) = 1 : CM(8, 7) = 1 : CM(8, 9) = 1 : CM(8, 20) = 1 : CM(8, 21) = 1 : CM(8, 22) = 1
                CM(9, 1) = 1 : CM(9, 2) = 1 : CM(9, 8) = 1 : CM(9, 10) = 1 : CM(9, 22) = 1 : CM(9, 23) = 1
                CM(10, 2) = 1 : CM(10, 9) = 1 : CM(10, 11) = 1 : CM(10, 23) = 1 : CM(10, 24) = 1 : CM(10, 25) = 1
                CM(11, 2) = 1 : CM(11, 3) = 1 : CM(11, 10) = 1 : CM(11, 12) = 1 : CM(11, 25) = 1 : CM(11, 26) = 1
                CM(12, 3) = 1 : CM(12, 11) = 1 : CM(12, 13) = 1 : CM(12, 26) = 1 : CM(12, 27) = 1 : CM(12, 28) = 1
                CM(13, 3) = 1 : CM(13, 4) = 1 : CM(13, 12) = 1 : CM(13, 14) = 1 : CM(13, 28) = 1 : CM(13, 29) = 1
                CM(14, 4) = 1 : CM(14, 13) = 1 : CM(14, 15) = 1 : CM(14, 29) = 1 : CM(14, 30) = 1 : CM(14, 31) = 1
                CM(15, 4) = 1 : CM(15, 5) = 1 : CM(15, 14) = 1 : CM(15, 16) = 1 : CM(15, 31) = 1 : CM(15, 32) = 1
                CM(16, 5) = 1 : CM(16, 15) = 1 : CM(16, 17) = 1 : CM(16, 32) = 1 : CM(16, 33) = 1 : CM(16, 34) = 1
                CM(17, 5) = 1 : CM(17, 6) = 1 : CM(17, 16) = 1 : CM(17, 18) = 1 : CM(17, 34) = 1 : CM(17, 35) = 1
                CM(18, 6) = 1 : CM(18, 7) = 1 : CM(18, 17) = 1 : CM(18, 19) = 1 : CM(18, 35) = 1 : CM(18, 36) = 1
                CM(19, 7) = 1 : CM(19, 18) = 1 : CM(19, 20) = 1 : CM(19, 36) = 1 : CM(19, 37) = 1 : CM(19, 38) = 1
                CM(20, 7) = 1 : CM(20, 8) = 1 : CM(20, 19) = 1 : CM(20, 21) = 1 : CM(20, 38) = 1 : CM(20, 39) = 1
                CM(21, 8) = 1 : CM(21, 20) = 1 : CM(21, 22) = 1 : CM(21, 39) = 1 : CM(21, 40) = 1 : CM(21, 41) = 1
                CM(22, 8) = 1 : CM(22, 9) = 1 : CM(22, 21) = 1 : CM(22, 23) = 1 : CM(22, 41) = 1 : CM(22, 42) = 1
                CM(23, 9) = 1 : CM(23, 10) = 1 : CM(23, 22) = 1 : CM(23, 24) = 1 : CM(23, 42) = 1 : CM(23, 43) = 1
                CM(24, 10) = 1 : CM(24, 23) = 1 : CM(24, 25) = 1 : CM(24, 43) = 1 : CM(24, 44) = 1 : CM(24, 45) = 1
                CM(25, 10) = 1 : CM(25, 11) = 1 : CM(25, 24) = 1 : CM(25, 26) = 1 : CM(25, 45) = 1 : CM(25, 46) = 1
                CM(26, 11) = 1 : CM(26, 12) = 1 : CM(26, 25) = 1 : CM(26, 27) = 1 : CM(26, 46) = 1 : CM(26, 47) = 1
                CM(27, 12) = 1 : CM(27, 26) = 1 : CM(27, 28) = 1 : CM(27, 47) = 1
                CM(28, 12) = 1 : CM(28, 13) = 1 : CM(28, 27) = 1 : CM(28, 29) = 1
                CM(29, 13) = 1 : CM(29, 14) = 1 : CM(29, 28) = 1 : CM(29, 30) = 1
                CM(30, 14) = 1 : CM(30, 29) = 1 : CM(30, 31) = 1
                CM(31, 14) = 1 : CM(31, 15) = 1 : CM(31, 30) = 1 : CM(31, 32) = 1
                CM(32, 15) = 1 : CM(32, 16) = 1 : CM(32, 31) = 1 : CM(32, 33) = 1
                CM(33, 16) = 1 : CM(33, 32) = 1 : CM(33, 34) = 1
                CM(34, 16) = 1 : CM(34, 17) = 1 : CM(34, 33) = 1 : CM(34, 35) = 1
                CM(35, 17) = 1 : CM(35, 18) = 1 : CM(35, 34) = 1 : CM(35, 36) = 1
                CM(36, 18) = 1 : CM(36, 19) = 1 : CM(36, 35) = 1 : CM(36, 37) = 1
                CM(37, 19) = 1 : CM(37, 36) = 1 : CM(37, 38) = 1
                CM(38, 19) = 1 : CM(38, 20) = 1 : CM(38, 37) = 1 : CM(38, 39) = 1
                CM(39, 20) = 1 : CM(39, 21) = 1 : CM(39, 38) = 1 : CM(39, 40) = 1
                CM(40, 21) = 1 : CM(40, 39) = 1 : CM(40, 41) = 1
                CM(41, 21) = 1 : CM(41, 22) = 1 : CM(41, 40) = 1 : CM(41, 42) = 1
                CM(42, 22) = 1 : CM(42, 23) = 1 : CM(42, 41) = 1 : CM(42, 43) = 1
                CM(43, 23) = 1 : CM(43, 24) = 1 : CM(43, 42) = 1 : CM(43, 44) = 1
                CM(44, 24) = 1 : CM(44, 43) = 1 : CM(44, 45) = 1
                CM(45, 24) = 1 : CM(45, 25) = 1 : CM(45, 44) = 1 : CM(45, 46) = 1
                CM(46, 25) = 1 : CM(46, 26) = 1 : CM(46, 45) = 1 : CM(46, 47) = 1
                CM(47, 26) = 1 : CM(47, 27) = 1 : CM(47, 46) = 1
        End Select
    End Sub
End Class
End Namespace
