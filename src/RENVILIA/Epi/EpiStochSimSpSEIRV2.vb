Imports GardaTia.RENVILIA.Math
Imports GardaTia.RENVILIA.IO.BT

Namespace RENVILIA.Epi
    ''' <summary>
    ''' Runs an event-by-event stochastic simulation of susceptible, exposed and infectious counts
    ''' across several linked populations, each held in an EpiPopulation. Set it up with New, then
    ''' SetOutputFolder, SetPopulationData (which builds each population and the distance matrix)
    ''' and InitializeRates. Then call Calculate, and afterwards the properties, WriteOutput or
    ''' WriteData for results. Calculate and SetPopulationData both write files into the output
    ''' folder, so it must be set before either runs.
    ''' </summary>
    Friend Class EpiStochSimSpSEIRV2
        Inherits BTProgressMonitor
        ''' <summary>
        ''' Running totals over all populations. InitializePopulation sets them from the starting
        ''' counts and Calculate updates them at each event. Calculate uses them for the peak,
        ''' fade-out and extinction checks rather than re-summing the populations.
        ''' </summary>
        Private CurrentE As Integer
        Private CurrentI As Integer
        Private CurrentN As Integer

        ''' <summary>
        ''' Indexed 0 to PopCnt-1; each slot stays Nothing until InitializePopulation fills it, and
        ''' Calculate reads every slot.
        ''' </summary>
        Private Pops() As EpiPopulation 'the populations
        Private PopCnt As Integer       'the number of populations

        ''' <summary>
        ''' Filled by SetPopulationData; Calculate reads DM(k, j) in the kernel Exp(-RKappa * d), so
        ''' it must exist before Calculate runs.
        ''' </summary>
        Private DM(,) As Double         'Distance matrix
        ''' <summary>
        ''' Only computed and written to torrbndcrossmat.csv; the simulation does not read it.
        ''' </summary>
        Private BC(,) As Integer        'Boundary cross matrix 
        ''' <summary>
        ''' Column 0 holds x and column 1 holds y, taken from fields 1 and 2 of each population file
        ''' row.
        ''' </summary>
        Private Coords(,) As Double     'Coordinate matrix

        ''' <summary>
        ''' Each E stage progresses at RExposure times EStages, so with exponential stage times the
        ''' mean total time in E stays 1/RExposure for any stage count; IStages works the same with
        ''' RInfection.
        ''' </summary>
        Private EStages As Integer = 1  'the number of E substates
        Private IStages As Integer = 1  'the number of I substates
        ''' <summary>
        ''' Only passed on to each EpiPopulation; Calculate has no V events of its own.
        ''' </summary>
        Private VStages As Integer = 1  'the number of V substates

        ''' <summary>
        ''' Passed to each EpiPopulation when it is built; Calculate's own clock does not use it.
        ''' </summary>
        Private StepIntvl As Double

        Private RBirth As Double        'birth rate
        Private RDeath As Double        'death rate
        Private RExposure As Double     'rate of exposure
        Private RInfection As Double    'rate of infectiousness
        Private RBeta As Double         'base transmission rate
        Private RRho As Double          'coefficient of transmission between populations
        Private RExternalInfection As Double    'net immigration rate

        ''' <summary>
        ''' With eps = 0 the contact rate grows linearly in N/Nt, and with eps = 1 it is flat at 1;
        ''' values in between blend the two (see ContactRate).
        ''' </summary>
        Private eps As Double = 0.0     'shape parameter of the contact rate
        Private Nt As Double = 1.0      'the shape parameter of the contact rate
        Private RKappa As Double        'shape parameter of transmission kernal

        ''' <summary>
        ''' Counts only completions of the last E stage; external infections raise CurrentI but are
        ''' counted in ExtInfCnt instead.
        ''' </summary>
        Private CountInf As Integer     'number of individuals that became infectious
        Private ExtInfCnt As Integer    'the number of external infection events
        Private TransCntWithin As Integer   'the number of transmission events within a population
        Private TransCntBetw As Integer     'the number of transmission events between populations
        Private TimeToMaxI As Double    'Time when the maximum total number of I ...
        Private MaxI As Integer         ' occurs and MaxI is the maximum total number of I.

        ''' <summary>
        ''' These three are reset and recomputed from the populations' outbreak lists at the end of
        ''' each Calculate.
        ''' </summary>
        Private OBCnt As Integer        'total outbreak count
        Private OBPopCnt As Integer     'total number of populations with at least one outbreak
        Private OBMeanDur As Double     'mean outbreak duration

        Private DebugFS As System.IO.FileStream     'for debugging only
        Private DebugSW As System.IO.StreamWriter   'for debugging only
        Private bWriteDebug As Boolean = False      'for debugging only

        ''' <summary>
        ''' -1 means "not reached"; Calculate tests for exactly -1 before recording a time, so only
        ''' the first occurrence is kept.
        ''' </summary>
        Private TimeToFirstFadeout As Double = -1   'Time of first fadeout
        Private TimeToExtinction As Double = -1     'Time to first extinction
        Private sOutFolder As String = ""           'An output folder for additional data files (if required)

        ''' <summary>
        ''' Five parallel arrays sharing one index 0 to TransCntBetw-1; Calculate grows all five
        ''' together by 100 slots so they keep the same length. Population indices stored here are
        ''' zero-based.
        ''' </summary>
        Private PopTransFrom() As Integer   'An array of indices indicating the source of inter-population transmission events
        Private PopTransTo() As Integer     'An array of indices indicating the receiver of inter-population transmission events
        ''' <summary>
        ''' Stores CInt(TotTime), so event times are rounded to a whole number (CInt rounds halves
        ''' to even).
        ''' </summary>
        Private PopTransTime() As Integer   'An array of times indicating the time of inter-population transmission events
        ''' <summary>
        ''' Holds the source's infectious count summed over stages, read after the transmission
        ''' event has been applied.
        ''' </summary>
        Private PopTransFromNI() As Integer 'An array of values for the number infected at the source of inter-populationtransmission events
        Private PopTransToNS() As Integer   'An array of values for the number of susceptibles at the receiver of inter-population transmission events


        ''' <summary>
        ''' ReDim(100) gives 101 slots (indices 0 to 100) to each transmission log before the first
        ''' growth step.
        ''' </summary>
        Friend Sub New(ByVal PopulationCount As Integer, ByVal StagesE As Integer, ByVal StagesI As Integer, ByVal StagesV As Integer, ByVal StepInterval As Double)
            EStages = StagesE
            IStages = StagesI
            VStages = StagesV
            StepIntvl = StepInterval
            Me.PopCnt = PopulationCount
            ReDim Me.Pops(Me.PopCnt - 1)

            ReDim PopTransFrom(100)
            ReDim PopTransTo(100)
            ReDim PopTransTime(100)
            ReDim PopTransFromNI(100)
            ReDim PopTransToNS(100)

        End Sub
        'initializes a population object
        Friend Sub InitializePopulation(ByVal Index As Integer, ByVal NS As Integer, ByVal NE As Integer, ByVal NI As Integer, ByVal NR As Integer, ByVal NV As Integer)
            ' Index must lie in 0 to PopCnt-1. The totals below are only ever added to, so
            ' initialising the same index twice counts its individuals twice in CurrentE/I/N.
            Me.Pops(Index) = New EpiPopulation(NS, NE, NI, NR, NV, Me.EStages, Me.IStages, Me.VStages, Me.StepIntvl)
            Me.CurrentI += NI
            Me.CurrentE += NE
            Me.CurrentN += (NS + NE + NI + NR + NV)
        End Sub
        'initializes the rate parameters
        Friend Sub InitializeRates(ByVal Birth As Double, ByVal Death As Double, ByVal Exposure As Double, ByVal Infectious As Double, ByVal beta As Double, ByVal Epsilon As Double, ByVal NTarget As Double, ByVal Rho As Double, ByVal Kappa As Double, Optional ByVal ExternalInfection As Double = 0.0R)
            ' Stores the rates as given; nothing is checked. Zero or negative values flow straight
            ' into the event weights in Calculate.
            Me.RBirth = Birth
            Me.RDeath = Death
            Me.RExposure = Exposure
            Me.RInfection = Infectious
            Me.RBeta = beta
            Me.RRho = Rho
            Me.RKappa = Kappa
            Me.RExternalInfection = ExternalInfection
            Me.Nt = NTarget
            Me.eps = Epsilon
        End Sub
        'initializes the message log file
        Friend Sub InitializeDebug(ByVal DebugFile As String)
            ' Calculate closes any stream opened here before it writes its own debug files.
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
                Return Me.CountInf
            End Get
        End Property

        Friend ReadOnly Property SimulationExternalInfectionCount() As Integer
            Get
                Return Me.ExtInfCnt
            End Get
        End Property
        Friend ReadOnly Property SimulationTransmissionCountWithinPop() As Integer
            Get
                Return Me.TransCntWithin
            End Get
        End Property
        Friend ReadOnly Property SimulationTransmissionCountBetween() As Integer
            Get
                Return Me.TransCntBetw
            End Get
        End Property
        Friend ReadOnly Property SimulationTimeToMaxInfectious() As Double
            Get
                Return Me.TimeToMaxI
            End Get
        End Property

        Friend ReadOnly Property SimulationMaximumInfectious() As Integer
            Get
                Return Me.MaxI
            End Get
        End Property
        ''' <summary>
        ''' Returns a TransCntBetw-by-2 array: column 0 is the zero-based source population and
        ''' column 1 the receiver. With no events the first dimension is empty (upper bound -1).
        ''' </summary>
        Friend ReadOnly Property InterVillageTransmissionEvents() As Integer(,)
            Get
                Dim vals(Me.TransCntBetw - 1, 1) As Integer
                Dim i As Integer
                For i = 0 To Me.TransCntBetw - 1
                    vals(i, 0) = PopTransFrom(i)
                    vals(i, 1) = PopTransTo(i)
                Next
                Return vals
            End Get
        End Property

        Friend ReadOnly Property SimulationOutbreakCount() As Integer
            Get
                Return Me.OBCnt
            End Get
        End Property
        Friend ReadOnly Property SimulationOutbreakPopulationCount() As Integer
            Get
                Return Me.OBPopCnt
            End Get
        End Property
        Friend ReadOnly Property SimulationOutbreakMeanDuration()
            Get
                Return Me.OBMeanDur
            End Get
        End Property
        '********************************************************************************
        '
        '   Description:
        '   ------------
        '   Computes the contact rate for N individuals.  Per capita contact rate as a 
        '   function of N individuals.
        '
        '   Parameters
        '   Explanation (Data Type, Input/Output, IN/OUT)
        '
        '   N       Number of individuals (Integer, Input)
        '
        '   Return Value
        '   ------------
        '   Contact rate (Double)
        '
        '   Created:      November 7, 2014
        '   Last Revised: November 7, 2014
        '
        '********************************************************************************

        Private Function ContactRate(ByVal N As Integer) As Double
            ' Computes (N/Nt) / (1 - eps + eps*N/Nt). For example, N = 200, Nt = 100 and eps = 0.5
            ' give 2 / (0.5 + 1) ≈ 1.33, while eps = 0 gives 2 and eps = 1 gives 1. Calculate
            ' never calls it with N = 0.
            Return N / Me.Nt / (1 - Me.eps + Me.eps * N / Me.Nt)
        End Function


        '********************************************************************************
        '
        '   Description:
        '   ------------
        '   Calculates the dynamics of the epidemic by stochastic simulation of
        ' individual events
        '
        '   Parameters:
        ' Explanation (Data Type, Input/Output, IN/OUT)
        '
        '   None.
        '
        '   Return Value:
        ' Explanation (Return Data Type)
        '   number of simulation steps (Long).
        '
        '   Created:      July 17, 2009
        ' Migrated: July 24, 2011
        '********************************************************************************

        Friend Function Calculate() As Long
            ' Calculate repeats one step per pass: build the rate of every event in every
            ' population, stop if the total is zero, pick one event in proportion to its rate,
            ' apply it and advance the clock. It returns the number of events applied.
            Dim tau As Double                       'time increment within a simulation step
            Dim bePopWithin(,) As Double       'probability of each event for all populations
            Dim TotTime As Double                   'total time accumulated during the iterations
            Dim Iter As Long                        'the number of iterations for one simulation
            Dim tstOpt As Double
            Dim Event_Mortality_Offset As Integer
            Dim exp As New Exponential(1.0R)
            Dim sDebugString As String = ""

            Iter = 0
            Me.TimeToFirstFadeout = -1.0R
            Me.TimeToExtinction = -1.0R
            Me.MaxI = Me.CurrentI
            Me.TimeToMaxI = 0.0R

            Event_Mortality_Offset = 4 + PopCnt + EStages * 2 + IStages * 2
            ReDim bePopWithin(PopCnt - 1, Event_Mortality_Offset - 1)

            ' Closes any stream left open by InitializeDebug so these fields can be reused for the
            ' parameter dump below.
            If Me.DebugSW IsNot Nothing Then Me.DebugSW.Close()
            If Me.DebugFS IsNot Nothing Then Me.DebugFS.Close()
            ' Writes the parameters and starting totals to debugparams.csv in sOutFolder; the path
            ' is built with a backslash separator.
            Me.DebugFS = New System.IO.FileStream(Me.sOutFolder & "\debugparams.csv", System.IO.FileMode.Create)
            Me.DebugSW = New System.IO.StreamWriter(Me.DebugFS)
            Me.DebugSW.WriteLine("PARAMETERS AND INITIAL CONDITIONS")
            Me.DebugSW.WriteLine("")
            Me.DebugSW.WriteLine("Birth rate: " & Me.RBirth)
            Me.DebugSW.WriteLine("Death rate: " & Me.RDeath)
            Me.DebugSW.WriteLine("Beta: " & Me.RBeta)
            Me.DebugSW.WriteLine("Rho: " & Me.RRho)
            Me.DebugSW.WriteLine("eps: " & Me.eps)
            Me.DebugSW.WriteLine("Nt: " & Me.Nt)
            Me.DebugSW.WriteLine("Kappa: " & Me.RKappa)
            Me.DebugSW.WriteLine("Exp rate: " & Me.RExposure)
            Me.DebugSW.WriteLine("Inf rate: " & Me.RInfection)
            Me.DebugSW.WriteLine("E Stages: " & Me.EStages)
            Me.DebugSW.WriteLine("I Stages: " & Me.IStages)
            Me.DebugSW.WriteLine("V Stages: " & Me.VStages)
            Me.DebugSW.WriteLine("External infection: " & Me.RExternalInfection)
            Me.DebugSW.WriteLine("PopCnt: " & CStr(Me.PopCnt))
            Me.DebugSW.WriteLine("currentE: " & CStr(Me.CurrentE))
            Me.DebugSW.WriteLine("currentI: " & CStr(Me.CurrentI))
            Me.DebugSW.WriteLine("currentN: " & CStr(Me.CurrentN))
            Me.DebugSW.Close()
            Me.DebugSW = Nothing
            Me.DebugFS.Close()
            Me.DebugFS = Nothing

            Try
                ' breakpoint starts at 0 and counts the per-step rate dumps written below.
                Dim k, j, i As Integer
                Dim itot As Double
                Dim breakpoint As Integer
                ' Each pass applies exactly one event; the loop ends only through the Exit While
                ' statements on zero total rate, fade-out or extinction.
                While True


                    For k = 0 To Me.PopCnt - 1
                        i = 0
                        ' The column order filled here must match, one for one, the order the
                        ' selection loop below walks with i. Adding an event type means changing
                        ' both places and Event_Mortality_Offset.
                        bePopWithin(k, i) = Me.RBirth * Me.Pops(k).CurrentN : i += 1
                        bePopWithin(k, i) = Me.RDeath * Me.Pops(k).CurrentS : i += 1
                        bePopWithin(k, i) = If(Me.Pops(k).CurrentN = 0, 0.0R, Me.ContactRate(Me.Pops(k).CurrentN) * (Me.RBeta * Me.Pops(k).CurrentS * Me.Pops(k).CurrentI(-1)) / Me.Pops(k).CurrentN) : i += 1
                        ' Slot j holds infection of population k's susceptibles by population j's
                        ' infectious, scaled by RRho and the kernel Exp(-RKappa * DM(k, j)). The
                        ' diagonal slot is 0, so it can never be selected.
                        For j = 0 To PopCnt - 1
                            If j = k Then
                                bePopWithin(k, i) = 0
                            Else
                                bePopWithin(k, i) = If(Me.Pops(k).CurrentN = 0, 0.0R, Me.RRho * System.Math.Exp(-Me.RKappa * Me.DM(k, j)) * Me.ContactRate(Me.Pops(k).CurrentN) * (Me.RBeta * Me.Pops(k).CurrentS * Me.Pops(j).CurrentI(-1)) / Me.Pops(k).CurrentN)
                            End If
                            i = i + 1
                        Next
                        ' A constant rate per population, not scaled by S or N, so it stays
                        ' positive even in an empty population.
                        bePopWithin(k, i) = Me.RExternalInfection : i += 1
                        For j = 1 To Me.EStages
                            ' Stage j moves at RExposure * EStages per exposed individual in that
                            ' stage; CurrentE(j) uses 1-based stage numbers, while -1 elsewhere
                            ' asks for the sum over stages.
                            bePopWithin(k, i) = Me.RExposure * Me.EStages * Me.Pops(k).CurrentE(j) : i += 1
                        Next
                        For j = 1 To Me.EStages
                            bePopWithin(k, i) = Me.RDeath * Me.Pops(k).CurrentE(j) : i += 1
                        Next
                        For j = 1 To Me.IStages
                            bePopWithin(k, i) = Me.RInfection * Me.IStages * Me.Pops(k).CurrentI(j) : i += 1
                        Next
                        For j = 1 To Me.IStages
                            bePopWithin(k, i) = Me.RDeath * Me.Pops(k).CurrentI(j) : i += 1
                        Next
                    Next

                    ' For the first 30 passes the rate table is also written to
                    ' debugprobs_<n>.csv, one row per population followed by its current counts.
                    ' Both branches compute itot, the raw sum of all rates.
                    If breakpoint < 30 Then
                        Me.DebugFS = New System.IO.FileStream(Me.sOutFolder & "\debugprobs_" & CStr(breakpoint) & ".csv", System.IO.FileMode.Create)
                        Me.DebugSW = New System.IO.StreamWriter(Me.DebugFS)
                        sDebugString = ""
                        sDebugString = "BIRTH,SDEATH,TRANSW"
                        For k = 0 To Me.PopCnt - 1
                            sDebugString &= ",TRANSX" & (k + 1)
                        Next
                        sDebugString &= ",EXTINF,E1,EDEATH,I1,I2,I3,IDEATH1,IDEATH3,IDEATH3,S,E,I,N,E1,I1,I2,I3"

                        Me.DebugSW.WriteLine(sDebugString)
                        itot = 0
                        For k = 0 To Me.PopCnt - 1
                            sDebugString = ""
                            For i = 0 To Event_Mortality_Offset - 1
                                sDebugString &= CStr(bePopWithin(k, i)) & ", "
                                itot += bePopWithin(k, i)
                            Next
                            sDebugString &= Me.Pops(k).CurrentS & ", " & Me.Pops(k).CurrentE(-1) & ", " & Me.Pops(k).CurrentI(-1) & ", " & Me.Pops(k).CurrentN & ", " & Me.Pops(k).CurrentE(1) & ", " & Me.Pops(k).CurrentI(1)
                            Me.DebugSW.WriteLine(sDebugString)
                        Next
                        ' tstOpt here is the random draw from the previous pass (0 on the first
                        ' pass), because the new draw is taken later in the step.
                        Me.DebugSW.WriteLine(tstOpt)
                        Me.DebugSW.Close()
                        Me.DebugSW = Nothing
                        Me.DebugFS.Close()
                        Me.DebugFS = Nothing
                        breakpoint += 1
                    Else
                        itot = 0
                        For k = 0 To Me.PopCnt - 1
                            For i = 0 To Event_Mortality_Offset - 1
                                itot += bePopWithin(k, i)
                            Next
                        Next
                    End If

                    ' A zero total means no event can occur (for example all counts and the
                    ' external rate are 0), so the run stops here without the fade-out checks
                    ' below.
                    If itot = 0 Then
                        Exit While
                    End If


                    'This is normalizing the probabilities among PopCnt populations and Event_Mortality_Offset events
                    For k = 0 To PopCnt - 1
                        ' After this division the weights sum to 1, but itot keeps the raw total
                        ' that the time step below needs.
                        For i = 0 To Event_Mortality_Offset - 1
                            bePopWithin(k, i) /= itot
                        Next
                    Next

                    'Accumulate probabilities
                    Dim bePopWithinCum(,) As Double = New Double(PopCnt - 1, Event_Mortality_Offset - 1) {}
                    ' The cumulative sum runs through population 0's columns, then continues into
                    ' population 1's, and so on, so the last cell is about 1. For example, rows
                    ' [0.1, 0.2] and [0.3, 0.4] give 0.1, 0.3, 0.6, 1.0.
                    bePopWithinCum(0, 0) = bePopWithin(0, 0)
                    For k = 0 To PopCnt - 1
                        For i = 1 To Event_Mortality_Offset - 1
                            bePopWithinCum(k, i) = bePopWithinCum(k, i - 1) + bePopWithin(k, i)
                        Next
                        If k < (PopCnt - 1) Then
                            ' Carries the running total from the end of row k into the first cell
                            ' of row k+1.
                            bePopWithinCum(k + 1, 0) = bePopWithinCum((k), Event_Mortality_Offset - 1) + bePopWithin(k + 1, 0)
                        End If
                    Next

                    ' The waiting time comes from the Exponential helper given 1/itot, the
                    ' reciprocal of the summed rate. The clock is advanced before the event is
                    ' applied, so each event is stamped with the new time.
                    tau = exp.NextValue(1 / itot)
                    TotTime += tau
                    ' Uniform draw from the shared master generator; the event chosen is the first
                    ' column whose cumulative value reaches it.
                    tstOpt = Initialization.G_MASTER_RANDOM.NextDouble()

                    ' Walks the columns in the same order they were filled. The check that a
                    ' column's own weight is non-zero stops a zero-rate event from being picked
                    ' when its cumulative value equals the previous one. Exit While leaves only
                    ' this inner loop.
                    While True
                        For k = 0 To Me.PopCnt - 1
                            i = 0
                            If tstOpt <= bePopWithinCum(k, i) AndAlso bePopWithin(k, i) <> 0 Then     'births
                                Me.Pops(k).EventBirth(TotTime)
                                Me.CurrentN += 1
                                Exit While
                            End If
                            i = i + 1
                            If tstOpt <= bePopWithinCum(k, i) AndAlso bePopWithin(k, i) <> 0 Then     'deaths S 
                                Me.Pops(k).EventDeathS(TotTime)
                                Me.CurrentN -= 1
                                Exit While
                            End If
                            i = i + 1
                            If tstOpt <= bePopWithinCum(k, i) AndAlso bePopWithin(k, i) <> 0 Then     'transmission within population
                                Me.Pops(k).EventTransWithinPop(TotTime)
                                Me.TransCntWithin += 1
                                ' Within-population transmission moves one individual from S into
                                ' E, so N is unchanged and only E rises.
                                Me.CurrentE += 1
                                Exit While
                            End If
                            i = i + 1
                            ' Here j is the source population; the value its
                            ' EventTransToOtherPopulation returns is handed to the receiving
                            ' population k.
                            For j = 0 To Me.PopCnt - 1
                                If tstOpt <= bePopWithinCum(k, i) AndAlso bePopWithin(k, i) <> 0 Then     'transmission to another population
                                    Dim j2 As Integer = Me.Pops(j).EventTransToOtherPopulation(TotTime)
                                    Me.Pops(k).EventTransFromOtherPopulation(TotTime, j2)

                                    ' When the logs are full, all five arrays grow by 100 slots
                                    ' together so the shared index stays valid in each.
                                    If TransCntBetw > PopTransFrom.GetUpperBound(0) Then
                                        ReDim Preserve PopTransFrom(PopTransFrom.GetUpperBound(0) + 100)
                                        ReDim Preserve PopTransTo(PopTransTo.GetUpperBound(0) + 100)
                                        ReDim Preserve PopTransTime(PopTransTime.GetUpperBound(0) + 100)
                                        ReDim Preserve PopTransFromNI(PopTransFromNI.GetUpperBound(0) + 100)
                                        ReDim Preserve PopTransToNS(PopTransToNS.GetUpperBound(0) + 100)
                                    End If
                                    ' Source and receiver are stored zero-based, and both counts
                                    ' below are read after the two event calls have run.
                                    PopTransFrom(TransCntBetw) = j
                                    PopTransTo(TransCntBetw) = k
                                    PopTransTime(TransCntBetw) = CInt(TotTime)
                                    PopTransFromNI(TransCntBetw) = Me.Pops(j).CurrentI(-1)
                                    PopTransToNS(TransCntBetw) = Me.Pops(k).CurrentS

                                    Me.TransCntBetw += 1
                                    Me.CurrentE += 1

                                    Exit While
                                End If
                                i = i + 1
                            Next
                            If tstOpt <= bePopWithinCum(k, i) AndAlso bePopWithin(k, i) <> 0 Then     'external infection event
                                Me.Pops(k).EventTransExternal(TotTime)
                                Me.ExtInfCnt += 1
                                Me.CurrentI += 1
                                Me.CurrentN += 1
                                If CurrentI > Me.MaxI Then
                                    Me.MaxI = CurrentI
                                    Me.TimeToMaxI = TotTime
                                End If
                                Exit While
                            End If
                            i = i + 1
                            ' Only completing the last E stage moves an individual into I; earlier
                            ' stage changes leave all running totals unchanged.
                            For j = 1 To Me.EStages
                                If tstOpt <= bePopWithinCum(k, i) AndAlso bePopWithin(k, i) <> 0 Then
                                    Me.Pops(k).EventEStateTransission(TotTime, j)
                                    If j = Me.EStages Then
                                        Me.CurrentE -= 1
                                        Me.CurrentI += 1
                                        If Me.CurrentI > Me.MaxI Then
                                            Me.MaxI = CurrentI
                                            Me.TimeToMaxI = TotTime
                                        End If
                                        Me.CountInf += 1
                                    End If
                                    Exit While
                                End If
                                i = i + 1
                            Next
                            For j = 1 To Me.EStages
                                ' An E death removes the individual from both E and N.
                                If tstOpt <= bePopWithinCum(k, i) AndAlso bePopWithin(k, i) <> 0 Then     'E death
                                    Me.Pops(k).EventDeathE(TotTime, j)
                                    Me.CurrentE -= 1
                                    Me.CurrentN -= 1
                                    Exit While
                                End If
                                i = i + 1
                            Next
                            For j = 1 To Me.IStages
                                If tstOpt <= bePopWithinCum(k, i) AndAlso bePopWithin(k, i) <> 0 Then
                                    Me.Pops(k).EventIStateTransission(TotTime, j, True)
                                    If j = Me.IStages Then
                                        Me.CurrentI -= 1
                                        Me.CurrentN -= 1
                                    End If
                                    Exit While
                                End If
                                i = i + 1
                            Next
                            For j = 1 To Me.IStages
                                If tstOpt <= bePopWithinCum(k, i) AndAlso bePopWithin(k, i) <> 0 Then     'I death
                                    Me.Pops(k).EventDeathI(TotTime, j)
                                    Me.CurrentI -= 1
                                    Me.CurrentN -= 1
                                    Exit While
                                End If
                                i = i + 1
                            Next
                        Next
                    End While
                    ' Iter counts applied events, which is what Calculate returns.
                    Iter += 1
                    ' Fade-out is the first moment no population has anyone in E or I; the run
                    ' ends there, recording extinction as well if N is also 0.
                    If Me.TimeToFirstFadeout = -1 AndAlso Me.CurrentE = 0 And Me.CurrentI = 0 Then
                        Me.TimeToFirstFadeout = TotTime
                        If Me.TimeToExtinction = -1 AndAlso Me.CurrentN = 0 Then
                            Me.TimeToExtinction = TotTime
                        End If
                        Exit While
                    End If
                    ' Extinction (N = 0 overall) also ends the run if it was not already caught by
                    ' the fade-out test.
                    If Me.TimeToExtinction = -1 AndAlso Me.CurrentN = 0 Then
                        Me.TimeToExtinction = TotTime
                        Exit While
                    End If
                    ' Lets the UI process pending messages during a long run, since this loop runs
                    ' on the calling thread.
                    Application.DoEvents()
                End While
                ' Each population closes its records at the final clock time before outbreak
                ' statistics are read.
                For i = 0 To Me.PopCnt - 1
                    Me.Pops(i).EndSimulation(TotTime)
                Next
                Me.OBCnt = 0
                Me.OBMeanDur = 0.0R
                Me.OBPopCnt = 0
                ' Pops(i)(j) is the value this class reports as outbreak j's duration (the DUR
                ' column). Mean duration is the sum over all outbreaks divided by their count:
                ' durations 10 and 30 in one population and 20 in another give OBCnt = 3, OBPopCnt
                ' = 2 and a mean of 20.
                For i = 0 To Me.PopCnt - 1
                    If Me.Pops(i).OutbreakCount > 0 Then
                        Me.OBPopCnt += 1
                        Me.OBCnt += Me.Pops(i).OutbreakCount
                        For j = 0 To Me.Pops(i).OutbreakCount - 1
                            Me.OBMeanDur += Me.Pops(i)(j)
                        Next
                    End If
                Next
                Me.OBMeanDur /= Me.OBCnt
                Return Iter
            Catch ex As Exception
                ' After the message is shown, the function ends without a Return, so Calculate
                ' yields 0.
                Initialization.ShowErrorMessage(ex)
            Finally

            End Try
        End Function

        '********************************************************************************
        '
        '   Description:
        '   ------------
        '   Compute the coordinates and distance matrix for a toroidal landscape
        '
        '   Parameters
        ' Explanation (Data Type, Input/Output, IN/OUT)
        '   FilePopulation Input Name of a file containing populations (a CSV file), string, IN
        '   dMinX the lest coordinate for the landscape, double
        '   dMaxX the right coordinate for the landscape, double
        '   dMinY the top coordinate for the landscape, double
        '   dMaxY the bottom coordinate for the landscape, double
        '
        '   Return Value:
        ' Explanation (Return Data Type)
        '   N/A.
        '
        '   Created:      November 20, 2009
        ' Migrated: August 4, 2011
        '********************************************************************************

        Friend Sub SetPopulationData(ByVal FilePopulation As String, ByVal dMinX As Double, ByVal dMaxX As Double, ByVal dMinY As Double, ByVal dMaxY As Double)
            ' Expects a header row, then one row per population in index order with at least 8
            ' fields: field 0 is ignored, fields 1 and 2 are x and y, and fields 3 to 7 are the S,
            ' E, I, R and V starting counts. The file must supply PopCnt rows, because Calculate
            ' reads every population.
            Try
                ReDim Me.Coords(Me.PopCnt - 1, 1)
                Dim sData As String = ""
                If System.IO.File.Exists(FilePopulation) Then
                    Dim fs As New System.IO.FileStream(FilePopulation, System.IO.FileMode.Open)
                    Dim sr As New System.IO.StreamReader(fs)
                    Dim sw As System.IO.StreamWriter
                    Dim sLine As String()
                    sr.ReadLine() 'this reads the header line
                    Dim iIndex As Integer = 0
                    Try
                    While Not sr.EndOfStream
                        sLine = Split(sr.ReadLine, ",")
                        If sLine.GetUpperBound(0) >= 7 Then
                            Me.Coords(iIndex, 0) = CDbl(sLine(1))
                            Me.Coords(iIndex, 1) = CDbl(sLine(2))
                            Me.InitializePopulation(iIndex, CInt(sLine(3)), CInt(sLine(4)), CInt(sLine(5)), CInt(sLine(6)), CInt(sLine(7)))
                            iIndex += 1
                        Else
                            ' A short row logs an error and returns, so neither the later
                            ' populations nor DM are set up.
                            MsgLog.AddMessage("Input population file does not contain the minimum number of fields", SEMessageType.mtError)
                            Exit Sub
                        End If
                    End While
                    Finally
                        sr.Close()
                        fs.Close()
                    End Try
                    sr.Close()
                    sr = Nothing
                    fs.Close()
                    fs = Nothing

                    ' Distances and boundary crossings are computed on a torus bounded by the
                    ' given x and y limits.
                    DM = MathFunctions.CalculateToroidalDistanceMatrix(Coords, dMinX, dMaxX, dMinY, dMaxY, 0.001)
                    BC = MathFunctions.CalculateToroidalBoundaryCrossMatrix(Coords, dMinX, dMaxX, dMinY, dMaxY)

                    ' Both matrices are written as plain comma-separated rows into sOutFolder,
                    ' which therefore must be set before this method runs.
                    fs = New System.IO.FileStream(sOutFolder & "\torrdistmat.csv", System.IO.FileMode.Create)
                    sw = New System.IO.StreamWriter(fs)
                    For i As Integer = 0 To Me.PopCnt - 1
                        sData = CStr(DM(i, 0))
                        For j As Integer = 1 To Me.PopCnt - 1
                            sData = sData & ", " & CStr(DM(i, j))
                        Next
                        sw.WriteLine(sData)
                    Next
                    sw.Close()
                    sw = Nothing
                    fs.Close()
                    fs = Nothing

                    fs = New System.IO.FileStream(sOutFolder & "\torrbndcrossmat.csv", System.IO.FileMode.Create)
                    sw = New System.IO.StreamWriter(fs)
                    For i As Integer = 0 To Me.PopCnt - 1
                        sData = CStr(BC(i, 0))
                        For j As Integer = 1 To Me.PopCnt - 1
                            sData = sData & ", " & CStr(BC(i, j))
                        Next
                        sw.WriteLine(sData)
                    Next
                    sw.Close()
                    sw = Nothing
                    fs.Close()
                    fs = Nothing
                Else
                    ' A missing file shows a message box and leaves Coords empty and DM unset.
                    MsgBox("Error: file does not exist: " & FilePopulation)
                End If
            Catch ex As Exception
                Initialization.ShowErrorMessage(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Appends one run's outbreak list and transmission log to the multi-run files. The header
        ''' is written only when a file is first created, so repeated calls build one table, with
        ''' Iter in the first column to tell runs apart.
        ''' </summary>
        Friend Sub WriteData(ByVal Iter As Integer)
            Try
                Dim io As Integer
                Dim ii As Integer
                Dim sData As String = ""
                Dim fs As System.IO.FileStream
                Dim sr As System.IO.StreamWriter

                If System.IO.File.Exists(Me.sOutFolder & "\mpoutbreaks.csv") Then
                    fs = New System.IO.FileStream(Me.sOutFolder & "\mpoutbreaks.csv", System.IO.FileMode.Append)
                    sr = New System.IO.StreamWriter(fs)
                Else
                    fs = New System.IO.FileStream(Me.sOutFolder & "\mpoutbreaks.csv", System.IO.FileMode.Create)
                    sr = New System.IO.StreamWriter(fs)
                    sr.WriteLine("ITER, POPID, OBNUM, NS, DUR")
                End If
                For ip As Integer = 0 To Me.PopCnt - 1
                    For io = 0 To Me.Pops(ip).OutbreakCount - 1
                        ' Population and outbreak numbers are written 1-based, unlike the
                        ' zero-based indices in the transmission log.
                        sData = CStr(Iter) & ", " & CStr(ip + 1) & ", " & CStr(io + 1) & ", " & CStr(Me.Pops(ip).OutbreakNS(io)) & ", " & CStr(Me.Pops(ip)(io))
                        sr.WriteLine(sData)
                    Next
                Next
                sr.Flush()
                sr.Close()
                sr = Nothing
                fs.Close()
                fs = Nothing
                If System.IO.File.Exists(Me.sOutFolder & "\mpinterpoptrans.csv") Then
                    fs = New System.IO.FileStream(Me.sOutFolder & "\mpinterpoptrans.csv", System.IO.FileMode.Append)
                    sr = New System.IO.StreamWriter(fs)
                Else
                    fs = New System.IO.FileStream(Me.sOutFolder & "\mpinterpoptrans.csv", System.IO.FileMode.Create)
                    sr = New System.IO.StreamWriter(fs)
                    sr.WriteLine("ITER, TIME, FROMID, FROMNS, TOID, TONS, DIST")
                End If
                For ii = 0 To TransCntBetw - 1
                    ' Each row gives the stored time, the source index and its infectious count,
                    ' the receiver index and its susceptible count, and the distance DM(source,
                    ' receiver).
                    sr.WriteLine(CStr(Iter) & ", " & CStr(PopTransTime(ii)) & ", " & CStr(PopTransFrom(ii)) & ", " & CStr(PopTransFromNI(ii)) & ", " & CStr(PopTransTo(ii)) & ", " & CStr(PopTransToNS(ii)) & ", " & CStr(DM(PopTransFrom(ii), PopTransTo(ii))))
                Next ii
                sr.Flush()
                sr.Close()
                sr = Nothing
                fs.Close()
                fs = Nothing

            Catch ex As Exception
                Initialization.ShowErrorMessage(ex)
            End Try

        End Sub


        '********************************************************************************
        '
        '   Description:
        '   ------------
        '   Write model output to CSV files
        '
        '   Parameters:
        ' Explanation (Data Type, Input/Output, IN/OUT)
        '
        '   None.
        '
        '   Return Value:
        ' Explanation (Return Data Type)
        '   N/A.
        '
        '   Created:      November 28, 2011
        '
        '********************************************************************************

        Friend Sub WriteOutput()
            ' Writes one run's results to fixed file names in sOutFolder. FileMode.Create replaces
            ' each file, so a second call overwrites the first run's output.
            Dim sData As String = ""
            'This is the first output.
            Dim fs As New System.IO.FileStream(Me.sOutFolder & "\outbreaks.csv", System.IO.FileMode.Create)
            Dim sr As New System.IO.StreamWriter(fs)
            sr.WriteLine("POPID, OBNUM, NS, DUR")
            For i As Integer = 0 To Me.PopCnt - 1
                For j As Integer = 0 To Me.Pops(i).OutbreakCount - 1
                    sData = CStr(i + 1) & ", " & CStr(j + 1) & ", " & CStr(Me.Pops(i).OutbreakNS(j)) & ", " & CStr(Me.Pops(i)(j))
                    sr.WriteLine(sData)
                Next
            Next
            sr.Close()
            sr = Nothing
            fs.Close()
            fs = Nothing

            ' SIR: Output external transitions E, I, N, S

            Dim s, r As Integer
            Dim ary() As Integer

            fs = New System.IO.FileStream(Me.sOutFolder & "\Ematrix.csv", System.IO.FileMode.Create)
            sr = New System.IO.StreamWriter(fs)
            For s = 0 To Me.PopCnt - 1
                ' Each row is the 1-based population id followed by that population's E time
                ' series.
                ary = Me.Pops(s).TimeSeriesCountsE
                sData = (s + 1).ToString
                For r = 0 To ary.GetUpperBound(0)
                    sData &= ", " & ary(r)
                Next
                sr.WriteLine(sData)
            Next
            sr.Close()
            sr = Nothing
            fs.Close()
            fs = Nothing

            fs = New System.IO.FileStream(Me.sOutFolder & "\Imatrix.csv", System.IO.FileMode.Create)
            sr = New System.IO.StreamWriter(fs)
            For s = 0 To Me.PopCnt - 1
                ary = Me.Pops(s).TimeSeriesCountsI
                sData = (s + 1).ToString
                For r = 0 To ary.GetUpperBound(0)
                    sData &= ", " & ary(r)
                Next
                sr.WriteLine(sData)
            Next
            sr.Close()
            sr = Nothing
            fs.Close()
            fs = Nothing

            fs = New System.IO.FileStream(Me.sOutFolder & "\ICntmatrix.csv", System.IO.FileMode.Create)
            sr = New System.IO.StreamWriter(fs)
            For s = 0 To Me.PopCnt - 1
                ary = Me.Pops(s).TimeSeriesCountsICnt
                sData = (s + 1).ToString
                For r = 0 To ary.GetUpperBound(0)
                    sData &= ", " & ary(r)
                Next
                sr.WriteLine(sData)
            Next
            sr.Close()
            sr = Nothing
            fs.Close()
            fs = Nothing

            ' A presence/absence view of the same ICnt series: 1 wherever the count is non-zero,
            ' otherwise 0.
            fs = New System.IO.FileStream(Me.sOutFolder & "\occ.csv", System.IO.FileMode.Create)
            sr = New System.IO.StreamWriter(fs)
            For s = 0 To Me.PopCnt - 1
                ary = Me.Pops(s).TimeSeriesCountsICnt
                sData = (s + 1).ToString
                For r = 0 To ary.GetUpperBound(0)
                    If ary(r) = 0 Then
                        sData &= ", 0"
                    Else
                        sData &= ", 1"
                    End If
                Next
                sr.WriteLine(sData)
            Next
            sr.Close()
            sr = Nothing
            fs.Close()
            fs = Nothing

            fs = New System.IO.FileStream(Me.sOutFolder & "\Smatrix.csv", System.IO.FileMode.Create)
            sr = New System.IO.StreamWriter(fs)
            For s = 0 To Me.PopCnt - 1
                ary = Me.Pops(s).TimeSeriesCountsS
                sData = (s + 1).ToString
                For r = 0 To ary.GetUpperBound(0)
                    sData &= ", " & ary(r)
                Next
                sr.WriteLine(sData)
            Next
            sr.Close()
            sr = Nothing
            fs.Close()
            fs = Nothing

            fs = New System.IO.FileStream(Me.sOutFolder & "\Nmatrix.csv", System.IO.FileMode.Create)
            sr = New System.IO.StreamWriter(fs)
            For s = 0 To Me.PopCnt - 1
                ary = Me.Pops(s).TimeSeriesCountsN
                sData = (s + 1).ToString
                For r = 0 To ary.GetUpperBound(0)
                    sData &= ", " & ary(r)
                Next
                sr.WriteLine(sData)
            Next
            sr.Close()
            sr = Nothing
            fs.Close()
            fs = Nothing

            fs = New System.IO.FileStream(Me.sOutFolder & "\interpoptrans.csv", System.IO.FileMode.Create)
            sr = New System.IO.StreamWriter(fs)
            ' Indices here are zero-based, as stored during Calculate.
            sr.WriteLine("FROM,TO")
            For ii As Integer = 0 To TransCntBetw - 1
                sr.WriteLine(CStr(PopTransFrom(ii)) & ", " & CStr(PopTransTo(ii)))
            Next
            sr.Close()
            sr = Nothing
            fs.Close()
            fs = Nothing


            ' Summary File

            fs = New System.IO.FileStream(Me.sOutFolder & "\summary.csv", System.IO.FileMode.Create)
            ' Holds the run-level counters and times from the last Calculate, where -1 marks a
            ' fade-out or extinction that never happened.
            sr = New System.IO.StreamWriter(fs)
            sr.WriteLine("METRIC, VALUE")
            sr.WriteLine("ExtInfCnt, " & CStr(Me.ExtInfCnt))
            sr.WriteLine("TransCntWithin, " & CStr(Me.TransCntWithin))
            sr.WriteLine("TransCntBetw, " & CStr(Me.TransCntBetw))
            sr.WriteLine("TimeToMaxI, " & CStr(Me.TimeToMaxI))
            sr.WriteLine("MaxI, " & CStr(Me.MaxI))
            sr.WriteLine("TimeToFirstFadeout, " & CStr(Me.TimeToFirstFadeout))
            sr.WriteLine("TimeToExtinction, " & CStr(Me.TimeToExtinction))
            sr.WriteLine("CountInf, " & CStr(Me.CountInf))
            sr.Close()
            sr = Nothing
            fs.Close()
            fs = Nothing

        End Sub


    End Class
End Namespace
