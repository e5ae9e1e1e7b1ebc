' Runs repeated stochastic simulations of rabies spreading among villages, with susceptible,
' exposed and infectious counts per village. Each step sums the rates of every possible event,
' draws an exponential waiting time from that total, and picks one event at random in proportion
' to its rate. SetPopulationData must run first: it sizes every per-village array and builds Beta.
' The sampling methods then step ExtInf and the transmission constants over a grid and, for each
' point, call a simulation method and then WriteSimulatedData and WriteSummaryStats. These read
' the ELog, DELog, SummaryStats2 and EventCounts arrays that the latest simulation call filled,
' and Close releases the shared summary file.
Namespace RENVILIA.Epi
    Friend Class EpiStochSimRabies1
        Inherits BTProgressMonitor

        'General instance variables...
        Private VID() As Integer
        ''' <summary>
        ''' Village locations: columns 0 and 1 hold CSV columns 1 and 2, and this matrix is what
        ''' CalcBetaMatrix1 receives; it is sized VlgCnt by VlgCnt, but only those two columns are
        ''' filled.
        ''' </summary>
        Private PopLocs(,) As Double
        ''' <summary>
        ''' Starting susceptible counts per village, copied into nS at the start of every replicate.
        ''' </summary>
        Private initnS() As Integer             'NB, initpS is twice the dogs crn.
        Private initnI() As Integer
        Private initnE() As Integer
        Private initnV() As Integer
        Private initN() As Integer
        ''' <summary>
        ''' Per-village values read from CSV column 7.
        ''' </summary>
        Private rExtInf() As Double             '=K
        ''' <summary>
        ''' Read from CSV column 8; DoSimulation compares each replicate's binary infected array
        ''' against these counts.
        ''' </summary>
        Private IncidenceCount() As Integer     'Known proven cases of rabies for each admin region 
        Private SummaryStats() As Double    '! Actually half of sum of squared differences (i.e. 1 dimensional for data only)
        Private SummaryStats2(,) As Double  '! Actually half sum of squared differences for rows (dimension 0) and cols (dimension 1)
        ''' <summary>
        ''' Set by any exception caught while loading, simulating or writing; the sampling loops
        ''' test it after each step and stop, and nothing resets it.
        ''' </summary>
        Private bFatalError As Boolean = False
        Private rB As Double                        'Per village birth rate
        Private rD As Double                        'Per capita natural death rate
        Private rDD As Double                       'Per capita disease deatn rate
        Private rEI As Double                       'Per capita progression rate from exposed to infectious
        Private rTC1 As Double                      'TC before infection established
        Private rTC2 As Double                      'TC after infection established
        Private TCTime As Double                'Time infection before infection becomes firmly established
        ''' <summary>
        ''' Set by SetPopulationData to the number of data rows; every per-village array is indexed
        ''' 0 to VlgCnt - 1.
        ''' </summary>
        Private VlgCnt As Integer               'Number of populated locations (villages)
        ''' <summary>
        ''' Replicates per simulation call, each with its own event log, binned log, counts and
        ''' statistics.
        ''' </summary>
        Private Iters As Integer                'Number of iterations
        Private sOutFolder As String            'Output folder
        Private sOutPrefix As String           'Output file prefix
        ''' <summary>
        ''' Passed with TT to DiscretisedLogMultisiteSEIRV to turn an event log into per-time-step
        ''' arrays, and also used by the early-stop test in DoSimulation.
        ''' </summary>
        Private SummaryTimeInterval As Double
        Private KMin As Double                  'Min assumed external infection rate/village
        Private KMax As Double                  'Max assumed External infection rate/village
        Private rTC1Min As Double               'Min value of transmission constant 1 under parameter space sampling methods
        Private rTC1Max As Double
        Private rTCProp As Double               'Proportion of rTC1 (range) that rTC2 is
        ''' <summary>
        ''' Per-susceptible rate of infection from outside, used by both simulation methods; the
        ''' sampling methods overwrite it from the K range.
        ''' </summary>
        Private ExtInf As Double                'External Force of Infection
        ''' <summary>
        ''' Each sampling method tries Divs + 1 equally spaced values per range, both ends included.
        ''' </summary>
        Private Divs As Integer                 'Number of equally spaced divisions to make out of a range
        Private bWriteDebug As Boolean = False
        Private bWriteSummary As Boolean = False
        ''' <summary>
        ''' Incremented at the start of every simulation call; it numbers the debug file, the "Sim"
        ''' prefix of the time series files and the SimulationID column.
        ''' </summary>
        Private SimCnt As Integer = 0
        ''' <summary>
        ''' Observed occupancy: rows are villages in file order, and the column count comes from the
        ''' first data line of the second CSV.
        ''' </summary>
        Private ObsOcc(,) As Integer
        'Simulation run specific instance variables...
        Private nS() As Integer                'The current number of susceptible for locn()
        Private nI() As Integer                 'The current number of infecteds for locn()
        Private nR() As Integer                 'The current number of recovereds for locn()
        Private nE() As Integer                 'The current number of exposed for locn()
        Private nV() As Integer
        Private N As Integer                    'The current total number of individuals in the population
        Private DstMat(,) As Double
        ''' <summary>
        ''' Beta(i, j) scales how much the infectious animals in village j add to the infection rate
        ''' of susceptibles in village i; it is built once in SetPopulationData.
        ''' </summary>
        Private Beta(,) As Double
        Private currTime As Double
        ''' <summary>
        ''' Waiting time of the latest event.
        ''' </summary>
        Private t As Double
        ''' <summary>
        ''' Simulated duration; a replicate ends once currTime exceeds it.
        ''' </summary>
        Private TT As Double
        Private b As Double
        ''' <summary>
        ''' One event log per replicate of the latest simulation call, replaced by the next call.
        ''' </summary>
        Private ELog() As EventLogMultisiteSEIRV
        ''' <summary>
        ''' Binned logs read by WriteSimulatedData; an entry left as Nothing marks a replicate that
        ''' DoSimulation2 stopped early.
        ''' </summary>
        Private DELog() As DiscretisedLogMultisiteSEIRV
        Private EventCnt As Integer = 0
        ''' <summary>
        ''' Per event: time since the previous event of the same type. EventLog holds the type. Both
        ''' start with 10001 slots and grow in blocks.
        ''' </summary>
        Private TimeLog() As Double
        Private EventLog() As Integer
        ''' <summary>
        ''' EventCounts(replicate, type): 7 types in DoSimulation, 4 in DoSimulation2;
        ''' WriteSummaryStats writes one column per type.
        ''' </summary>
        Private EventCounts(,) As Integer
        ''' <summary>
        ''' The summary file is opened by the first WriteSummaryStats call and kept open, so rows
        ''' from every parameter set land in one file until Close.
        ''' </summary>
        Private FSS As System.IO.FileStream
        Private SWS As System.IO.StreamWriter


        ''' <summary>
        ''' Only duration and replicate count are set here; rates, output paths, ranges and
        ''' population data must be set before a run.
        ''' </summary>
        Friend Sub New(ByVal SimulationDuration As Double, ByVal Iterations As Integer)
            TT = SimulationDuration
            Iters = Iterations
        End Sub

        'Property - Boolean, write detailed simulation files if true
        'For each individual simulation, two output files will be written:
        '   sOutPrefix_SimCnt1_debug.csv - full simulated data, with rows for day and cols for village
        '   sOutPrefix_SimCnt1_summary.csv - summary data for simulation
        Friend Property WriteDebugFile() As Boolean
            Get
                WriteDebugFile = bWriteDebug
            End Get
            Set(ByVal Value As Boolean)
                bWriteDebug = Value
            End Set
        End Property

        ''' <summary>
        ''' Files are built as folder &amp; "\" &amp; prefix &amp; suffix, so both values are needed
        ''' before any run that writes output.
        ''' </summary>
        Friend Sub SetOutput(ByVal OutputFolder As String, ByVal OutputPrefix As String)
            sOutFolder = OutputFolder
            sOutPrefix = OutputPrefix
        End Sub

        Friend Property NaturalDeathRate() As Double
            Get
                NaturalDeathRate = rD
            End Get
            Set(ByVal Value As Double)
                rD = Value
            End Set
        End Property

        Friend Property DiseaseDeathRate() As Double
            Get
                DiseaseDeathRate = rDD
            End Get
            Set(ByVal Value As Double)
                rDD = Value
            End Set
        End Property

        Friend Property ExternalInfectionRateConstant() As Double
            Get
                ExternalInfectionRateConstant = ExtInf
            End Get
            Set(ByVal Value As Double)
                ExtInf = Value
            End Set
        End Property

        Friend Property ExposedToInfectiousRate() As Double
            Get
                ExposedToInfectiousRate = rEI
            End Get
            Set(ByVal Value As Double)
                rEI = Value
            End Set
        End Property

        Friend Property SummaryTimeIntervalDuration() As Double
            Get
                SummaryTimeIntervalDuration = SummaryTimeInterval
            End Get
            Set(ByVal Value As Double)
                SummaryTimeInterval = Value
            End Set
        End Property

        ''' <summary>
        ''' The sampling methods recompute rTC1 and rTC2 from the range given to
        ''' SetTransmissionConstantsB, so in those runs only TCTime from here is kept, unless
        ''' SetTransmissionConstantsB sets it again.
        ''' </summary>
        Friend Sub SetTransmissionConstants(ByVal InitialValue As Double, ByVal PostInfectionValue As Double, _
                ByVal InitialDuration As Double)
            rTC1 = InitialValue
            rTC2 = PostInfectionValue
            TCTime = InitialDuration
        End Sub

        ''' <summary>
        ''' Bounds of the ExtInf grid; RunSamplingParameterSpaceWithConstantK uses KMin alone.
        ''' </summary>
        Friend Sub SetKRange(ByVal min As Double, ByVal max As Double)
            KMin = min
            KMax = max
        End Sub

        ''' <summary>
        ''' At each grid point rTC2 = rTC1 * proportion2of1; e.g. with a proportion of 0.2, a grid
        ''' value rTC1 = 0.3 gives rTC2 = 0.06.
        ''' </summary>
        Friend Sub SetTransmissionConstantsB(ByVal min As Double, ByVal max As Double, _
                ByVal proportion2of1 As Double, ByVal initialduration As Double)
            rTC1Min = min
            rTC1Max = max
            rTCProp = proportion2of1
            TCTime = initialduration
        End Sub

        Friend Sub SetDivisions(ByVal divisions As Integer)
            Divs = divisions
        End Sub

        ''' <summary>
        ''' Reads the village CSV after skipping its header: column 0 ID, 1 and 2 location, 3 to 5
        ''' initial S, E and I, 7 external rate, 8 incidence; column 6 is not read. An optional
        ''' second CSV fills ObsOcc, and Beta is then built from the locations. Any exception sets
        ''' bFatalError and shows the error.
        ''' </summary>
        Friend Sub SetPopulationData(ByVal CSVFileName As String, Optional ByVal CSVObservedOccupancy As String = "")
            Try
                If System.IO.File.Exists(CSVFileName) = True Then
                    Dim fs As New System.IO.FileStream(CSVFileName, System.IO.FileMode.Open)
                    Dim rs As New System.IO.StreamReader(fs)
                    Dim bInitialized As Boolean = False

                    rs.ReadLine()        'Throw away the header row

                    VlgCnt = 0
                    ' Rows go into a fixed buffer of 1001 entries; a longer file raises an index
                    ' error that ends in the Catch below.
                    Dim VillageData(0 To 1000) As String
                    Do While Not rs.EndOfStream
                        VillageData(VlgCnt) = rs.ReadLine()
                        VlgCnt += 1
                    Loop
                    rs.Close() : rs = Nothing : fs.Close() : fs = Nothing

                    ReDim VID(0 To VlgCnt - 1)
                    ReDim PopLocs(0 To VlgCnt - 1, 0 To VlgCnt - 1)
                    ReDim initnS(0 To VlgCnt - 1)
                    ReDim initnE(0 To VlgCnt - 1)
                    ReDim initnI(0 To VlgCnt - 1)
                    ReDim initN(0 To VlgCnt - 1)
                    ReDim rExtInf(0 To VlgCnt - 1)
                    ReDim IncidenceCount(0 To VlgCnt - 1)
                    Dim row() As String

                    For i As Integer = 0 To VlgCnt - 1
                        ' Fields are split at every comma, and CInt and CDbl convert with the
                        ' current culture; a non-numeric field throws and ends in the Catch.
                        row = VillageData(i).Split(",")
                        VID(i) = CInt(row(0))
                        PopLocs(i, 0) = CDbl(row(1))
                        PopLocs(i, 1) = CDbl(row(2))
                        initnS(i) = CInt(row(3))
                        initnE(i) = CInt(row(4))
                        initnI(i) = CInt(row(5))
                        rExtInf(i) = CDbl(row(7))
                        IncidenceCount(i) = CInt(row(8))
                        initN(i) = initnS(i) + initnE(i) + initnI(i)
                    Next

                    If CSVObservedOccupancy <> "" Then
                        fs = New System.IO.FileStream(CSVObservedOccupancy, IO.FileMode.Open)
                        rs = New System.IO.StreamReader(fs)
                        rs.ReadLine()       'Throw away header

                        Dim rw As Integer = 0
                        Dim line() As String
                        Do While Not rs.EndOfStream
                            line = Split(rs.ReadLine(), ",")
                            ' The first data line fixes the column count of ObsOcc; a later line
                            ' with more fields, or more data rows than VlgCnt, throws.
                            If bInitialized = False Then
                                ReDim ObsOcc(0 To VlgCnt - 1, 0 To line.GetUpperBound(0))
                                bInitialized = True
                            End If
                            For c As Integer = 0 To line.GetUpperBound(0)
                                ObsOcc(rw, c) = CInt(line(c))
                            Next c
                            rw += 1
                        Loop

                        rs.Close() : rs = Nothing : fs.Close() : fs = Nothing
                    End If
                Else
                    ' A missing file shows a message and returns without building Beta or setting
                    ' bFatalError.
                    MsgBox("Error: file does not exist: " & CSVFileName, MsgBoxStyle.OkOnly)
                    Exit Sub
                End If

                'Do the beta matrix next
                Beta = EpiFunctions.CalcBetaMatrix1(PopLocs, 0.05, 0.001)


            Catch ex As Exception
                bFatalError = True
                Initialization.ShowErrorMessage(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Runs Iters replicates of a seven-event model starting from the CSV counts. Each
        ''' replicate loops: compute rates, draw a waiting time, pick and apply one event, log it.
        ''' It stops after TT, when no event can happen, or at the early-stop test. Each event log
        ''' is then binned and compared with IncidenceCount, and the results are left in the
        ''' instance arrays for the writers.
        ''' </summary>
        Private Sub DoSimulation()
            ' Incremented before the Try, so a call that fails still uses up a number.
            SimCnt += 1

            Try
                Dim ExpProg As New Math.Exponential(b)
                Dim cs As String = ""
                Dim bExitLoops As Boolean = False
                Dim rVal As Double
                Dim i As Integer
                Dim MMOIInf As Double
                Dim TTEs(,) As Double
                Dim InfBool() As Boolean
                Dim tInf() As Double

                Dim fs As System.IO.FileStream = Nothing
                Dim sw As System.IO.StreamWriter = Nothing

                ' These arrays are replaced on every call, so the writers only ever see the latest
                ' call's results.
                ELog = New EventLogMultisiteSEIRV(Iters - 1) {}
                DELog = New DiscretisedLogMultisiteSEIRV(Iters - 1) {}
                SummaryStats = New Double(Iters - 1) {}
                SummaryStats2 = New Double(Iters - 1, 1) {}

                ReDim EventCounts(0 To Iters - 1, 0 To 6)

                ' One debug file per call covers all replicates; the ITER column tells them apart.
                If bWriteDebug = True Then
                    fs = New System.IO.FileStream(sOutFolder & "\" & sOutPrefix & "_SimCnt" & SimCnt & "_debug.csv", System.IO.FileMode.Create)
                    sw = New System.IO.StreamWriter(fs)
                    sw.WriteLine("ITER,VILLAGEINDEX,TIME,S,E,I,NTotal,Event")
                End If

                '------------------------------------------------------------------------------------------------------------
                'Simulation wrapper loop
                For RepCnt As Integer = 0 To Iters - 1

                    ' Event buffers, rates and counts are rebuilt per replicate so nothing carries
                    ' over between replicates.
                    ReDim TimeLog(0 To 10000)
                    ReDim EventLog(0 To 10000)
                    ReDim TTEs(0 To VlgCnt - 1, 0 To 6)
                    ReDim nS(0 To VlgCnt - 1)
                    ReDim nE(0 To VlgCnt - 1)
                    ReDim nI(0 To VlgCnt - 1)
                    ReDim tInf(0 To VlgCnt - 1)                    'The time at which infection first arrived for a village. Only relevant for those that are currently infected
                    ReDim InfBool(0 To VlgCnt - 1)
                    Dim cell(0 To 1) As Integer
                    ' Last time each event type happened, used to log intervals between events of
                    ' the same type.
                    Dim TimeLast(0 To 6) As Double
                    Dim Diff As Double
                    Dim NTotal As Double
                    EventCnt = 0

                    'Initialise state...
                    For i = 0 To VlgCnt - 1
                        nS(i) = initnS(i)
                        nE(i) = initnE(i)
                        nI(i) = initnI(i)
                    Next
                    Dim state(0 To 2) As Integer
                    For i = 0 To VlgCnt - 1
                        state(0) += nS(i)
                        state(1) += nE(i)
                        state(2) += nI(i)
                        ' Villages infectious at the start keep tInf = 0, so their TCTime period
                        ' counts from time 0.
                        InfBool(i) = nI(i) > 0
                    Next i

                    'Initialize the output event log
                    ELog(RepCnt) = New EventLogMultisiteSEIRV(VlgCnt, initnS, initnE, initnI, Nothing, Nothing, initN)
                    bExitLoops = False
                    currTime = 0

                    ' Each pass of this loop produces at most one event.
                    Do Until currTime > TT
                        For i = 0 To VlgCnt - 1

                            ' Columns 0 to 6 are the event types that the Select Case below
                            ' applies, and each rate is a count times a per-capita rate.
                            TTEs(i, 0) = nI(i) * rDD + (nS(i) + nE(i) + nI(i)) * rD       'Death rate for all compartments
                            TTEs(i, 1) = nS(i) * rD                                       'Susceptible only entering the population
                            TTEs(i, 2) = nS(i) * ExtInf                                   'Susceptible->Exposed due to external infection
                            MMOIInf = 0                                                   'Susceptible->Exposed due to internal sources
                            ' Example: rTC1 = 0.5, Beta(i, j) = 0.1, nS(i) = 20 and nI(j) = 2 add
                            ' 0.5 * 0.1 * 20 * 2 = 2.0 to village i's internal infection rate.
                            For j As Integer = 0 To VlgCnt - 1
                                If InfBool(j) = True Then
                                    ' Only villages j flagged in InfBool contribute. The constant
                                    ' switches from rTC1 to rTC2 once TCTime has passed since
                                    ' tInf(j), the time recorded for the source village j.
                                    If currTime - tInf(j) >= TCTime Then
                                        MMOIInf += (rTC2 * Beta(i, j) * nS(i) * nI(j))
                                    Else
                                        MMOIInf += (rTC1 * Beta(i, j) * nS(i) * nI(j))
                                    End If
                                End If
                            Next
                            TTEs(i, 3) = MMOIInf
                            TTEs(i, 4) = nE(i) * rEI
                            TTEs(i, 5) = nE(i) * rD
                            TTEs(i, 6) = nI(i) * (rD + rDD)

                        Next

                        ' Diff becomes the total rate of all events in all villages.
                        Diff = 0
                        For i = 0 To VlgCnt - 1
                            For j As Integer = 0 To TTEs.GetUpperBound(1)
                                Diff += TTEs(i, j)

                            Next
                        Next
                        ' A total of 0 means no event can happen, e.g. with rD and rDD 0 once no
                        ' susceptible or exposed animal is left.
                        If Diff = 0 Then Exit Do
                        ' After dividing by the total the entries sum to 1 and serve as the
                        ' probability table for picking the event.
                        For i = 0 To VlgCnt - 1
                            For j As Integer = 0 To TTEs.GetUpperBound(1)
                                TTEs(i, j) = TTEs(i, j) / Diff
                            Next
                        Next

                        ' Built with 1/Diff, the mean waiting time when events occur at total rate
                        ' Diff; e.g. Diff = 4 gives a mean of 0.25 time units.
                        ExpProg = New Math.Exponential(1 / Diff)
                        t = ExpProg.NextValue
                        currTime += t

                        Dim bResolved As Boolean = False
                        ' Cumulative search: with normalised rates 0.2, 0.5 and 0.3 and rVal =
                        ' 0.6, the bands are [0, 0.2), [0.2, 0.7) and [0.7, 1), so the second
                        ' entry is chosen. If rounding leaves the sum just under 1 and rVal falls
                        ' past the last band, nothing matches and a new rVal is drawn.
                        Do Until bResolved = True
                            rVal = Initialization.G_MASTER_RANDOM.NextDouble
                            Diff = 0
                            NTotal = 0
                            cell(0) = 0 : cell(1) = 0

                            'Deduce the type of event and set cell(0) to the location and cell(1) to the event number...
                            For i = 0 To VlgCnt - 1
                                For j As Integer = 0 To TTEs.GetUpperBound(1)
                                    Diff = NTotal
                                    NTotal += TTEs(i, j)

                                    ' After a match, cell holds the chosen village and type, and
                                    ' the early Exit For leaves i equal to cell(0) as well.
                                    cell(0) = i : cell(1) = j
                                    If (rVal >= Diff And rVal < NTotal) Then
                                        bResolved = True
                                        Exit For
                                    End If
                                Next
                                If bResolved Then Exit For
                            Next

                        Loop

                        ' Each case changes the village counts and the matching state totals by
                        ' the same amounts.
                        Select Case cell(1)
                            Case 0      'Death and subsequent replacement by a newly born susceptible
                                nS(cell(0)) += 1
                                state(0) += 1
                            Case 1      'Death of a newborn before effectively being added to the population
                                nS(cell(0)) -= 1
                                state(0) -= 1
                            Case 2      'Infection of susceptible by external infection
                                nS(cell(0)) -= 1
                                nE(cell(0)) += 1
                                state(0) -= 1
                                state(1) += 1
                            Case 3      'Infection of susceptible from inside pop...
                                nS(cell(0)) -= 1
                                nE(cell(0)) += 1
                                state(0) -= 1
                                state(1) += 1
                            Case 4      'Infectiousness onset from pre-infectious state
                                nE(cell(0)) -= 1
                                nI(cell(0)) += 1
                                state(1) -= 1
                                state(2) += 1

                                ' i still equals cell(0) here. tInf is set only when the count
                                ' goes from 0 to 1, so later arrivals keep the first time.
                                If nI(cell(0)) = 1 Then             'Potentially, new infection in the population
                                    InfBool(i) = True
                                    tInf(i) = currTime
                                End If
                            Case 5      'Death of an exposed individual
                                nE(cell(0)) -= 1
                                state(1) -= 1
                            Case 6      'Death of an infectious individual
                                nI(cell(0)) -= 1
                                state(2) -= 1

                                ' Clearing the flag and tInf means a later reinfection of this
                                ' village starts a fresh TCTime period.
                                If nI(cell(0)) = 0 Then             'Potentially, disease resolution in the population
                                    InfBool(i) = False
                                    tInf(i) = 0
                                End If
                        End Select

                        ' Grows the buffers in blocks once EventCnt passes the end of TimeLog.
                        If EventCnt > TimeLog.GetUpperBound(0) Then
                            ReDim Preserve TimeLog(0 To TimeLog.GetUpperBound(0) + 1000)
                            ReDim Preserve EventLog(0 To TimeLog.GetUpperBound(0) + 1000)
                        End If

                        ' Example: type 4 events at 3.0 and then 5.5 log 2.5 for the second; the
                        ' first event of a type is measured from time 0.
                        TimeLog(EventCnt) = currTime - TimeLast(cell(1))
                        EventLog(EventCnt) = cell(1)
                        EventCnt += 1
                        EventCounts(RepCnt, cell(1)) += 1

                        TimeLast(cell(1)) = currTime
                        i = cell(0)
                        ' Each event is logged with the affected village's counts and the
                        ' whole-population total.
                        ELog(RepCnt).AddValues(i, currTime, nS(i), nE(i), nI(i), Nothing, Nothing, state(0) + state(1) + state(2))
                        'Calculate summary statistic separately. If only interested in summary statistic rather than actual data, no need to
                        'maintain an array of EventLog objects, can just maintain a running summary statistic.
                        If bWriteDebug = True Then
                            sw.WriteLine(RepCnt & "," & i & "," & currTime & "," & nS(i) & "," & nE(i) & "," & nI(i) & "," & (state(0) + state(1) + state(2)) & "," & cell(1))
                        End If

                        ' Int(currTime / SummaryTimeInterval) is 1 only during the second
                        ' interval, e.g. currTime in [7, 14) with an interval of 7. More than 3000
                        ' infectious then ends the replicate, but it is still binned and scored
                        ' below.
                        If Int(currTime / SummaryTimeInterval) = 1 Then
                            If state(2) > 3000 Then
                                bExitLoops = True
                                Exit Do
                            End If
                        End If

                    Loop

                    'Standardize the event to give CI (credible interval)
                    DELog(RepCnt) = New DiscretisedLogMultisiteSEIRV(ELog(RepCnt), SummaryTimeInterval, TT, False)
                    ' The comparison below reads the binary infected array that this call fills.
                    DELog(RepCnt).CalculateBinaryArrays()
                    Dim BracketOutput As BinaryArrayPairSumsOfSquares = _
                        New BinaryArrayPairSumsOfSquares(IncidenceCount, DELog(RepCnt).BinaryInfected)
                    SummaryStats(RepCnt) = BracketOutput.SumsOfSquares
                    ' The statistic compares village (row) totals, so the summary file shows it as
                    ' SSR. This model has no column statistic, and SSC stays 0.
                    SummaryStats2(RepCnt, 0) = SummaryStats(RepCnt)

                Next    'Next RepCnt iteration

                ' The debug file stays open across all replicates and is closed once here.
                If bWriteDebug = True Then      'Tidy up the debug files
                    sw.Close() : sw = Nothing
                    fs.Close() : fs = Nothing
                End If


            Catch ex As Exception
                bFatalError = True
                Initialization.ShowErrorMessage(ex)
            End Try
        End Sub

        Private Sub WriteSimulatedData(ByVal sPrefix As String, Optional ByVal max As Integer = 100)

            Try
                Dim fs As System.IO.FileStream
                Dim sw As System.IO.StreamWriter = Nothing

                'max prevents needlessly large numbers of files been written if there are more iterations than is reasonable
                If max > Iters Then max = Iters
                ' Example: Iters = 250 and max = 100 write 100 replicates (200 files); Iters = 20
                ' writes all 20.
                For RepCnt As Integer = 0 To max - 1

                    fs = New System.IO.FileStream(sOutFolder & "\" & sPrefix & "_iter" & RepCnt + 1 & "_timeseries.csv", System.IO.FileMode.Create)
                    sw = New System.IO.StreamWriter(fs)
                    sw.WriteLine("SITE,TIMESTEP,S,E,I,NTOTAL")

                    ' A replicate that DoSimulation2 stopped early has no binned log and gets a
                    ' header-only time series file.
                    If Not DELog(RepCnt) Is Nothing Then
                        For site As Integer = 0 To DELog(RepCnt).SiteCount - 1
                            For tStep As Integer = 0 To DELog(RepCnt).TimeStepCount - 1
                                sw.WriteLine((site + 1) & "," & (tStep + 1) & "," & DELog(RepCnt).NSusceptible(site, tStep) _
                                    & "," & DELog(RepCnt).NExposed(site, tStep) _
                                    & "," & DELog(RepCnt).NInfected(site, tStep) _
                                    & "," & DELog(RepCnt).NTotal(site, tStep))
                            Next tStep
                        Next site
                        sw.Close() : sw = Nothing
                        fs.Close() : fs = Nothing

                        fs = New System.IO.FileStream(sOutFolder & "\" & sPrefix & "_iter" & RepCnt + 1 & "_timeseriesbinary.csv", System.IO.FileMode.Create)
                        sw = New System.IO.StreamWriter(fs)
                        sw.WriteLine("SITE,TIMESTEP,S,E,I,NTOTAL")
                        For site As Integer = 0 To DELog(RepCnt).SiteCount - 1
                            For tStep As Integer = 0 To DELog(RepCnt).TimeStepCount - 1
                                sw.WriteLine((site + 1) & "," & (tStep + 1) & "," & DELog(RepCnt).BinarySusceptible(site, tStep) _
                                    & "," & DELog(RepCnt).BinaryExposed(site, tStep) _
                                    & "," & DELog(RepCnt).BinaryInfected(site, tStep) _
                                    & "," & DELog(RepCnt).BinaryTotal(site, tStep))
                            Next tStep
                        Next site
                        sw.Close() : sw = Nothing
                        fs.Close() : fs = Nothing
                    Else
                        sw.Close() : sw = Nothing
                        fs.Close() : fs = Nothing
                    End If
                Next RepCnt
            Catch ex As Exception
                bFatalError = True
                Initialization.ShowErrorMessage(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Appends one row per replicate of the latest simulation call: SimCnt, replicate number,
        ''' the rate parameters, the two statistic columns and the per-type event counts. The E
        ''' columns in the header come from EventCounts' width at the first call.
        ''' </summary>
        Private Sub WriteSummaryStats()
            Try
                Dim s As String = ""
                For i As Integer = 0 To EventCounts.GetUpperBound(1)
                    s &= ",E" & CStr(i)
                Next i
                ' The header is written only when the file is not yet open, so later calls append
                ' to the same file.
                If SWS Is Nothing Then
                    FSS = New System.IO.FileStream(sOutFolder & "\" & sOutPrefix & "_summary.csv", System.IO.FileMode.Create)
                    SWS = New System.IO.StreamWriter(FSS)
                    SWS.WriteLine("SimulationID,Iter,rDD,rD,rEI,K,RTC1,RTC2,RTCPROP,TCTime,SSR,SSC" & s)
                End If
                For c As Integer = 0 To Iters - 1
                    s = ""
                    For i As Integer = 0 To EventCounts.GetUpperBound(1)
                        s &= "," & EventCounts(c, i)
                    Next i
                    SWS.WriteLine(SimCnt & "," & (c + 1) & "," & rDD & "," & rD & "," & rEI & "," & ExtInf & "," & _
                            rTC1 & "," & rTC2 & "," & rTCProp & "," & TCTime & "," & SummaryStats2(c, 0) & "," & SummaryStats2(c, 1) & s)
                Next c

                ' Flushing after each parameter set gets its rows to disk while the file stays
                ' open.
                SWS.Flush()
            Catch ex As Exception
                bFatalError = True
                Initialization.ShowErrorMessage(ex)
            End Try
        End Sub

        ''' <summary>
        ''' Releases the summary file; a later WriteSummaryStats would create it again, replacing
        ''' its contents. Errors while closing are ignored.
        ''' </summary>
        Friend Sub Close()
            If Not SWS Is Nothing Then
                Try
                    SWS.Close() : SWS = Nothing
                    FSS.Close() : FSS = Nothing
                Catch ex As Exception
                    'Do nothing
                End Try
            End If
        End Sub

        ''' <summary>
        ''' Runs DoSimulation2 over a (Divs + 1) by (Divs + 1) grid of ExtInf and rTC1 values,
        ''' writing output after each point. Example: KMin = 0, KMax = 1 and Divs = 4 give ExtInf =
        ''' 0, 0.25, 0.5, 0.75 and 1, so 25 parameter sets in all.
        ''' </summary>
        Friend Sub RunSamplingParameterSpace()

            Try
                Dim rTC1Step As Double = (rTC1Max - rTC1Min) / Divs
                Dim ExtInfStep As Double = (KMax - KMin) / Divs

                For k As Integer = 0 To Divs
                    ' bFatalError is checked before and after each step, so the first failure
                    ' stops the whole grid.
                    If bFatalError Then Exit Sub
                    ExtInf = KMin + (k * ExtInfStep)

                    ' This loop variable t is local and hides the field t inside this method.
                    For t As Integer = 0 To Divs
                        If bFatalError Then Exit Sub
                        rTC1 = rTC1Min + (t * rTC1Step)
                        rTC2 = rTC1 * rTCProp
                        DoSimulation2()
                        If bFatalError Then Exit Sub

                        WriteSimulatedData("Sim" & SimCnt, 100)
                        If bFatalError Then Exit Sub

                        WriteSummaryStats()
                        If bFatalError Then Exit Sub
                    Next
                Next

            Catch ex As Exception
                ' Exceptions that reach here show a message but do not set bFatalError.
                Initialization.ShowErrorMessage(ex)
            End Try

        End Sub

        ''' <summary>
        ''' Holds ExtInf at KMin and runs DoSimulation for each of the Divs + 1 rTC1 values, writing
        ''' output after each.
        ''' </summary>
        Friend Sub RunSamplingParameterSpaceWithConstantK()
            ExtInf = KMin
            Try
                Dim rTC1Step As Double = (rTC1Max - rTC1Min) / Divs

                For t As Integer = 0 To Divs
                    If bFatalError Then Exit Sub
                    rTC1 = rTC1Min + (t * rTC1Step)
                    rTC2 = rTC1 * rTCProp
                    DoSimulation()
                    If bFatalError Then Exit Sub

                    WriteSimulatedData("Sim" & SimCnt, 100)
                    If bFatalError Then Exit Sub

                    WriteSummaryStats()
                    If bFatalError Then Exit Sub
                Next

            Catch ex As Exception
                Initialization.ShowErrorMessage(ex)
            End Try
        End Sub

        ''' <summary>
        ''' A four-event model per village: external infection, internal infection, progression to
        ''' infectious, and infectious death replaced by a susceptible, so village sizes stay fixed.
        ''' Each replicate adds two infectious and two exposed animals to random villages first.
        ''' Replicates with no possible event jump to the end, and those with more than 100
        ''' infectious stop early and are scored -999. The rest are compared with ObsOcc, giving row
        ''' and column statistics.
        ''' </summary>
        Private Sub DoSimulation2()
            SimCnt += 1

            Try
                Dim ExpProg As New Math.Exponential(b)
                Dim cs As String = ""
                Dim bExitLoops As Boolean = False
                Dim rVal As Double
                Dim i As Integer
                Dim MMOIInf As Double
                Dim TTEs(,) As Double
                Dim InfBool() As Boolean
                Dim tInf() As Double
                Dim SeedCnt As Integer

                Dim fs As System.IO.FileStream = Nothing
                Dim sw As System.IO.StreamWriter = Nothing

                ELog = New EventLogMultisiteSEIRV(Iters - 1) {}
                DELog = New DiscretisedLogMultisiteSEIRV(Iters - 1) {}
                SummaryStats = New Double(Iters - 1) {}
                SummaryStats2 = New Double(Iters - 1, 1) {}

                ' Four event types, matching the TTEs columns below.
                ReDim EventCounts(0 To Iters - 1, 0 To 3)

                If bWriteDebug = True Then
                    fs = New System.IO.FileStream(sOutFolder & "\" & sOutPrefix & "_SimCnt" & SimCnt & "_debug.csv", System.IO.FileMode.Create)
                    sw = New System.IO.StreamWriter(fs)
                    sw.WriteLine("ITER,VILLAGEINDEX,TIME,S,E,I,NTotal,Event")
                End If


                'Simulation wrapper loop
                For RepCnt As Integer = 0 To Iters - 1

                    ReDim TimeLog(0 To 10000)
                    ReDim EventLog(0 To 10000)
                    ReDim TTEs(0 To VlgCnt - 1, 0 To 3)
                    ReDim nS(0 To VlgCnt - 1)
                    ReDim nE(0 To VlgCnt - 1)
                    ReDim nI(0 To VlgCnt - 1)
                    ReDim tInf(0 To VlgCnt - 1)                    'The time at which infection first arrived for a village. Only relevant for those that are currently infected
                    ReDim InfBool(0 To VlgCnt - 1)
                    Dim cell(0 To 1) As Integer
                    Dim TimeLast(0 To 3) As Double
                    Dim Diff As Double
                    Dim NTotal As Double
                    EventCnt = 0

                    'Initialise state...
                    For i = 0 To VlgCnt - 1
                        nS(i) = initnS(i)
                        nE(i) = initnE(i)
                        nI(i) = initnI(i)
                    Next
                    SeedCnt = 0
                    ' Draws villages until two distinct ones with no infectious get one each; a
                    ' village already infectious is skipped. This needs at least two such
                    ' villages, and a draw equal to VlgCnt is thrown away.
                    Do Until SeedCnt = 2
                        i = CInt(Int(Initialization.G_MASTER_RANDOM.NextDouble * VlgCnt))
                        If i = VlgCnt Then
                            Continue Do
                        Else
                            If nI(i) = 0 Then
                                nI(i) = 1
                                SeedCnt += 1
                            End If
                        End If
                    Loop
                    SeedCnt = 0
                    ' Exposed seeds are drawn independently and may fall in a village that just
                    ' got an infectious seed.
                    Do Until SeedCnt = 2
                        i = CInt(Int(Initialization.G_MASTER_RANDOM.NextDouble * VlgCnt))
                        If i = VlgCnt Then
                            Continue Do
                        Else
                            If nE(i) = 0 Then
                                nE(i) = 1
                                SeedCnt += 1
                            End If
                        End If
                    Loop

                    ' Totals and infected flags are taken after seeding, so both include the
                    ' seeded animals.
                    Dim state(0 To 2) As Integer
                    For i = 0 To VlgCnt - 1
                        state(0) += nS(i)
                        state(1) += nE(i)
                        state(2) += nI(i)
                        InfBool(i) = nI(i) > 0
                    Next i

                    'Initialize the output event log with the seeded state, as copies because the log keeps the arrays it is given
                    ELog(RepCnt) = New EventLogMultisiteSEIRV(VlgCnt, CType(nS.Clone(), Integer()), CType(nE.Clone(), Integer()), CType(nI.Clone(), Integer()), Nothing, Nothing, initN)
                    bExitLoops = False
                    currTime = 0

                    Do Until currTime > TT

                        For i = 0 To VlgCnt - 1
                            ' Columns 0 to 3 are the event types applied by the Select Case below.
                            TTEs(i, 0) = nS(i) * ExtInf                                   'Susceptible->Exposed due to external infection
                            MMOIInf = 0                                                   'Susceptible->Exposed due to internal sources
                            For j As Integer = 0 To VlgCnt - 1
                                If InfBool(j) = True Then
                                    ' Example: TCTime = 10 and tInf(j) = 4 give rTC1 at currTime
                                    ' 13 and rTC2 from currTime 14. Seeded villages have tInf = 0.
                                    If currTime - tInf(j) >= TCTime Then
                                        MMOIInf += (rTC2 * Beta(i, j) * nS(i) * nI(j))
                                    Else
                                        MMOIInf += (rTC1 * Beta(i, j) * nS(i) * nI(j))
                                    End If
                                End If
                            Next
                            TTEs(i, 1) = MMOIInf
                            TTEs(i, 2) = nE(i) * rEI
                            TTEs(i, 3) = nI(i) * rDD

                        Next

                        Diff = 0
                        For i = 0 To VlgCnt - 1
                            For j As Integer = 0 To TTEs.GetUpperBound(1)
                                Diff += TTEs(i, j)

                            Next
                        Next

                        ' With no event possible the run must end, and dividing by a zero total
                        ' would fill TTEs with NaN. Adding TT ends the loop within two passes:
                        ' from currTime = 0 the first pass gives exactly TT, which does not yet
                        ' exceed TT. No event happened, so such a pass logs nothing.
                        If Diff = 0 Then        'Rates of all events have reached 0. An alternative is to sample individuals in other non-infected sites
                            currTime += TT : Continue Do
                        Else
                            For i = 0 To VlgCnt - 1
                                For j As Integer = 0 To TTEs.GetUpperBound(1)
                                    TTEs(i, j) = TTEs(i, j) / Diff
                                Next
                            Next

                            ' Same waiting time and cumulative selection as in DoSimulation, over
                            ' four types per village.
                            ExpProg = New Math.Exponential(1 / Diff)
                            t = ExpProg.NextValue
                            currTime += t

                            Dim bResolved As Boolean = False
                            Do Until bResolved = True
                                rVal = Initialization.G_MASTER_RANDOM.NextDouble
                                Diff = 0
                                NTotal = 0
                                cell(0) = 0 : cell(1) = 0

                                'Deduce the type of event and set cell(0) to the location and cell(1) to the event number...
                                For i = 0 To VlgCnt - 1
                                    For j As Integer = 0 To TTEs.GetUpperBound(1)
                                        Diff = NTotal
                                        NTotal += TTEs(i, j)

                                        ' Unlike DoSimulation, cell is set only on a match.
                                        If (rVal >= Diff And rVal < NTotal) Then
                                            cell(0) = i : cell(1) = j
                                            bResolved = True
                                            Exit For
                                        End If

                                    Next
                                    If bResolved Then Exit For
                                Next

                            Loop

                            Select Case cell(1)
                                Case 0      'Infection of susceptible by external infection
                                    If bResolved = False Then
                                        MsgBox("Failed to resolve, rval: " & rVal & ", simcnt: " & SimCnt)
                                        Exit Sub
                                    End If

                                    nS(cell(0)) -= 1
                                    nE(cell(0)) += 1
                                    state(0) -= 1
                                    state(1) += 1
                                Case 1      'Infection of susceptible from inside pop...
                                    nS(cell(0)) -= 1
                                    nE(cell(0)) += 1
                                    state(0) -= 1
                                    state(1) += 1
                                Case 2      'Infectiousness onset from pre-infectious state
                                    nE(cell(0)) -= 1
                                    nI(cell(0)) += 1
                                    state(1) -= 1
                                    state(2) += 1

                                    If nI(cell(0)) = 1 Then
                                        ' i equals cell(0) here because the selection loop left it
                                        ' on the chosen village.
                                        InfBool(i) = True
                                        tInf(i) = currTime
                                    End If
                                ' The village size stays constant because each death adds a
                                ' susceptible.
                                Case 3      'Death of an infectious individual and replacement by a susceptible
                                    nI(cell(0)) -= 1
                                    nS(cell(0)) += 1
                                    state(0) += 1
                                    state(2) -= 1

                                    If nI(cell(0)) = 0 Then             'Potentially, disease resolution in the population
                                        InfBool(i) = False
                                        tInf(i) = 0
                                    End If
                            End Select

                            If EventCnt > TimeLog.GetUpperBound(0) Then
                                ReDim Preserve TimeLog(0 To TimeLog.GetUpperBound(0) + 1000)
                                ReDim Preserve EventLog(0 To TimeLog.GetUpperBound(0) + 1000)
                            End If

                            TimeLog(EventCnt) = currTime - TimeLast(cell(1))
                            EventLog(EventCnt) = cell(1)
                            EventCnt += 1
                            EventCounts(RepCnt, cell(1)) += 1

                            TimeLast(cell(1)) = currTime
                            i = cell(0)
                        End If
                        ' After an event, i is the village it changed, and its counts are logged
                        ' with the population total.
                        ELog(RepCnt).AddValues(i, currTime, nS(i), nE(i), nI(i), Nothing, Nothing, state(0) + state(1) + state(2))
                        'Calculate summary statistic separately. If only interested in summary statistic rather than actual data, no need to
                        'maintain an array of EventLog objects, can just maintain a running summary statistic.
                        If bWriteDebug = True Then
                            sw.WriteLine(RepCnt & "," & i & "," & currTime & "," & nS(i) & "," & nE(i) & "," & nI(i) & "," & (state(0) + state(1) + state(2)) & "," & cell(1))
                        End If

                        ' Checked after every event: more than 100 infectious across all villages
                        ' ends the replicate.
                        If state(2) > 100 Then
                            bExitLoops = True
                            Exit Do
                        End If

                    Loop

                    ' Stopped replicates get no binned log and -999 in both statistic columns,
                    ' which the summary file shows.
                    If Not bExitLoops Then
                        'Standardize the event to give CI (credible interval)
                        DELog(RepCnt) = New DiscretisedLogMultisiteSEIRV(ELog(RepCnt), SummaryTimeInterval, TT, False)
                        DELog(RepCnt).CalculateBinaryArrays()
                        ' Compares ObsOcc with the binary infected array, giving separate row and
                        ' column values.
                        Dim BracketOutput As BinaryArrayPairSumsOfSquares2 = _
                            New BinaryArrayPairSumsOfSquares2(ObsOcc, DELog(RepCnt).BinaryInfected)
                        SummaryStats2(RepCnt, 0) = BracketOutput.SumsOfSquaresRows
                        SummaryStats2(RepCnt, 1) = BracketOutput.SumsOfSquaresCols
                    Else
                        DELog(RepCnt) = Nothing
                        SummaryStats2(RepCnt, 0) = -999
                        SummaryStats2(RepCnt, 1) = -999
                    End If
                Next    'Next RepCnt iteration

                If bWriteDebug = True Then      'Tidy up the debug files
                    sw.Close() : sw = Nothing
                    fs.Close() : fs = Nothing
                End If


            Catch ex As Exception
                bFatalError = True
                Initialization.ShowErrorMessage(ex)
            End Try
        End Sub

    End Class

End Namespace
