' Runs a stochastic epidemic simulation many times and gathers the results, for two simulator
' types. Every runner reads the shared class fields Iters, EStages, IStages, sOutFolder and
' sSuffix. Each iteration builds a fresh simulator from the same inputs, runs it, and stores its
' per-run summaries in class arrays such as FadeOutTime, ExtinctionTime and MaxI. For the Valvatec
' model, RunValvatec4B streams each run's S, E, I, N and persistence series to raw CSV files,
' while RunValvatec4 keeps them in the Sims arrays for CalculateStatistics. RunSEIIVHI keeps only
' per-run summaries, and RunSEIIVHI_R0Grid sweeps a grid of kappa and Beta values and writes the
' mean CalculateR0 results as an R script. Every runner copies simulator messages into MsgLog,
' returns early when G_CANCEL_ALL_PROCESSING is set, and resets progress to 0 in its Finally
' block.
Namespace RENVILIA.Epi

    Partial Class EpiSimController
        Inherits BTProgressMonitor

#Region "Valvatec"

        'array of extinction time for cleveland
        'end array
        'array of proportion of extinction time for valvatec
        'end array
        'proportion time

        'Cleveland parameters

        ' Output variables

        '############# Arrays *PLUS* cleveland outputs

        'Flags for extended array outputs

        ' Method begins looping for multiple iterations series.
        ' Redirect non-debug output to file
        Friend Function RunValvatec4B(ByVal dDur As Double, _
                                       ByVal dStep As Double, _
                                       ByVal Birth As Double, _
                                       ByVal Death As Double, _
                                       ByVal Expos As Double, _
                                       ByVal ProportionImmune As Double, _
                                       ByVal Infec As Double, _
                                       ByVal Beta As Double, _
                                       ByVal nS As Integer, _
                                       ByVal nE As Integer, _
                                       ByVal nI As Integer, _
                                       ByVal ExternalInfection As Double, Optional ByVal sDebug As String = "") As Integer

            ' Each run's series go to the raw CSV files as soon as that run ends instead of being
            ' kept, so series memory does not grow with Iters; SimsS and the other Sims arrays are
            ' not assigned by this method.
            Dim i As Integer
            Dim j As Integer
            Dim nEvents As Long
            Dim nNormalI() As Integer
            Dim nImmuneI() As Integer
            Dim sHdr As String = ""
            ' Five file streams, each with a writer, one per output series; each file gets a
            ' header row of time points and then one row per completed run.
            Dim SusStreamB As System.IO.FileStream
            Dim ExpStreamB As System.IO.FileStream
            Dim InfStreamB As System.IO.FileStream
            Dim NtotalStreamB As System.IO.FileStream
            Dim PersStreamB As System.IO.FileStream
            Dim SusWriterB As System.IO.StreamWriter
            Dim ExpWriterB As System.IO.StreamWriter
            Dim InfWriterB As System.IO.StreamWriter
            Dim NtotalWriterB As System.IO.StreamWriter
            Dim PersWriterB As System.IO.StreamWriter
            Dim vSusArray() As Integer
            Dim vPersArray() As Byte
            Dim ValvatecB As EpiStochSimValvatec4

            ' ReDim without Preserve sizes these class arrays to Iters and discards values from
            ' any earlier call, so slot i holds run i's value and any slot a run never reaches
            ' stays 0.
            ReDim FadeOutTime(Iters - 1)
            ReDim ExtinctionTime(Iters - 1)
            ReDim ExtInf(Iters - 1)
            ReDim TransCnt(Iters - 1)
            ReDim MaxI(Iters - 1)
            ReDim TimeToMaxI(Iters - 1)

            ' Per-run counts that are kept only for the ninfectious table written after the loop.
            ReDim nNormalI(Iters - 1)
            ReDim nImmuneI(Iters - 1)

            ' FileMode.Create overwrites files from an earlier call. The folder is sOutFolder with
            ' _raw appended, not a subfolder: an sOutFolder of out puts these files in out_raw,
            ' which must already exist or FileStream throws.
            SusStreamB = New System.IO.FileStream(sOutFolder & "_raw\rawsuscb" & sSuffix & ".csv", System.IO.FileMode.Create)
            SusWriterB = New System.IO.StreamWriter(SusStreamB)
            ExpStreamB = New System.IO.FileStream(sOutFolder & "_raw\rawexpb" & sSuffix & ".csv", System.IO.FileMode.Create)
            ExpWriterB = New System.IO.StreamWriter(ExpStreamB)
            InfStreamB = New System.IO.FileStream(sOutFolder & "_raw\rawinfb" & sSuffix & ".csv", System.IO.FileMode.Create)
            InfWriterB = New System.IO.StreamWriter(InfStreamB)
            NtotalStreamB = New System.IO.FileStream(sOutFolder & "_raw\rawnb" & sSuffix & ".csv", System.IO.FileMode.Create)
            NtotalWriterB = New System.IO.StreamWriter(NtotalStreamB)
            PersStreamB = New System.IO.FileStream(sOutFolder & "_raw\rawpersb" & sSuffix & ".csv", System.IO.FileMode.Create)
            PersWriterB = New System.IO.StreamWriter(PersStreamB)

            ' These flags decide which of the StatsS/E/I/N tables CalculateStatistics builds. Both
            ' Valvatec runs turn all four on.
            bS = True
            bE = True
            bI = True
            bN = True

            Try
                StatusMessage = "Simulating..."
                For i = 0 To Iters - 1
                    ' The division here is Double and CType rounds to the nearest whole number:
                    ' with Iters = 3, the three runs report 33, 67 and 100.
                    InformProgress(CType(((i + 1) * 100) / Iters, Integer))
                    'Create a new stochastic simulation
                    ValvatecB = New EpiStochSimValvatec4(dDur, dStep)

                    ' perhaps initialize the debug stream for this iteration
                    If sDebug <> "" Then
                        ValvatecB.InitializeDebug(sDebug)
                    End If

                    ' Initialize the population and infection rates
                    ValvatecB.InitializePopulation(nS, nE, nI)
                    ' Every iteration gives a newly built simulator identical population, rates
                    ' and stage counts, so no simulator state carries from one run into the next.
                    ValvatecB.InitializeRates(Birth, Death, Expos, Infec, Beta, ProportionImmune, ExternalInfection)
                    ValvatecB.SetNStages(EStages, IStages)
                    ' Calculate2's return is summed over all runs and reported in MsgLog as the
                    ' events-simulated count once the loop ends.
                    nEvents += ValvatecB.Calculate2()

                    'Only get simulated times needed to generate graph iter 1 only
                    If i = 0 Then
                        ' Only the first run's time points are read. Every run is built with the
                        ' same dDur and dStep, and these points become both SimTime and the header
                        ' row shared by all five files, so later rows line up column for column:
                        ' points 0, 0.5 and 1 give the header T0,T0.5,T1.
                        SimTime = ValvatecB.SimulationTimeSeriesT
                        sHdr = "T" & SimTime(0)
                        For j = 1 To SimTime.GetUpperBound(0)
                            sHdr &= ",T" & SimTime(j)
                        Next 'j
                        SusWriterB.WriteLine(sHdr)
                        ExpWriterB.WriteLine(sHdr)
                        InfWriterB.WriteLine(sHdr)
                        NtotalWriterB.WriteLine(sHdr)
                        PersWriterB.WriteLine(sHdr)
                    End If

                    ' This run's summaries go into slot i of the shared class arrays, which stay
                    ' filled for the output step after the loop.
                    FadeOutTime(i) = ValvatecB.SimulationTimeToFirstFadeout
                    ExtinctionTime(i) = ValvatecB.SimulationTimeToExtinction
                    ExtInf(i) = ValvatecB.SimulationExternalInfectionCount
                    TransCnt(i) = ValvatecB.SimulationTransmissionCount
                    MaxI(i) = ValvatecB.SimulationMaximumInfectious
                    TimeToMaxI(i) = ValvatecB.SimulationTimeToMaxInfectious

                    nNormalI(i) = ValvatecB.NumberNormalInfectious
                    nImmuneI(i) = ValvatecB.NumberImmune

                    ' Each series is joined with commas and written as one row, so the row's
                    ' columns match the header's time points in order.
                    vSusArray = ValvatecB.SimulationTimeSeriesS()
                    'Write line to file from array
                    sHdr = CStr(vSusArray(0))
                    For j = 1 To vSusArray.GetUpperBound(0)
                        sHdr &= "," & CStr(vSusArray(j))
                    Next 'j
                    SusWriterB.WriteLine(sHdr)
                    vSusArray = ValvatecB.SimulationTimeSeriesE()
                    'Write line for E
                    sHdr = CStr(vSusArray(0))
                    For j = 1 To vSusArray.GetUpperBound(0)
                        sHdr &= "," & CStr(vSusArray(j))
                    Next 'j
                    ExpWriterB.WriteLine(sHdr)
                    vSusArray = ValvatecB.SimulationTimeSeriesI()
                    'Write line for I
                    sHdr = CStr(vSusArray(0))
                    For j = 1 To vSusArray.GetUpperBound(0)
                        sHdr &= "," & CStr(vSusArray(j))
                    Next 'j
                    InfWriterB.WriteLine(sHdr)
                    vSusArray = ValvatecB.SimulationTimeSeriesN()
                    'Write line for N
                    sHdr = CStr(vSusArray(0))
                    For j = 1 To vSusArray.GetUpperBound(0)
                        sHdr &= "," & CStr(vSusArray(j))
                    Next 'j
                    NtotalWriterB.WriteLine(sHdr)
                    vPersArray = ValvatecB.SimulationTimeSeriesPersistence()
                    'Write line for P
                    sHdr = CStr(vPersArray(0))
                    For j = 1 To vPersArray.GetUpperBound(0)
                        sHdr &= "," & CStr(vPersArray(j))
                    Next 'j
                    PersWriterB.WriteLine(sHdr)

                    ' Transcribe (and check for errors)
                    For j = 0 To ValvatecB.MsgLog.MessageCount - 1
                        ' Every message from this run is copied into the controller's MsgLog; an
                        ' error message sets bErrorCondition, and the Exit For below then stops
                        ' further runs.
                        MsgLog.AddMessage(ValvatecB.MsgLog.MessageText(j), ValvatecB.MsgLog.MessageType(j))
                        If ValvatecB.MsgLog.MessageType(j) = SEMessageType.mtError Then bErrorCondition = True
                    Next j
                    If bErrorCondition Then Exit For

                    ' DoEvents lets pending window messages run so the form stays responsive, and
                    ' the cancel flag is tested right after. Return False converts to 0 for this
                    ' Integer function, and the statistics, output and ninfectious steps are
                    ' skipped.
                    System.Windows.Forms.Application.DoEvents()
                    If G_CANCEL_ALL_PROCESSING Then Return False
                    ValvatecB = Nothing

                Next i

                'Close Sus writer and stream
                SusWriterB.Close()
                ' Setting each writer and stream to Nothing after closing it makes the Finally
                ' block skip it, so Finally only closes writers still open after an early exit.
                SusWriterB = Nothing
                SusStreamB.Close()
                SusStreamB = Nothing
                'Close associated opened vars
                ExpWriterB.Close()
                ExpWriterB = Nothing
                ExpStreamB.Close()
                ExpStreamB = Nothing
                InfWriterB.Close()
                InfWriterB = Nothing
                InfStreamB.Close()
                InfStreamB = Nothing
                NtotalWriterB.Close()
                NtotalWriterB = Nothing
                NtotalStreamB.Close()
                NtotalStreamB = Nothing
                PersWriterB.Close()
                PersWriterB = Nothing
                PersStreamB.Close()
                PersStreamB = Nothing
                ' The raw files are closed, and so flushed, before CalculateStatisticsB and
                ' WriteOutputB are called.
                CalculateStatisticsB()
                WriteOutputB()

                ' ninfectious goes inside sOutFolder itself, unlike the raw files, with one row
                ' per run. PROPIMMUNE is NIMMUNE divided by the sum in Double arithmetic: 3 immune
                ' and 9 normal give 0.25, while 0 and 0 give NaN rather than an exception.
                Dim InfectiousStream As New System.IO.FileStream(sOutFolder & "\ninfectious" & sSuffix & ".csv", IO.FileMode.Create)
                Dim InfectiousWriter As New System.IO.StreamWriter(InfectiousStream)
                InfectiousWriter.WriteLine("ITER,NNORMAL,NIMMUNE,PROPIMMUNE")
                For i = 0 To Iters - 1
                    InfectiousWriter.WriteLine(CStr(i + 1) & "," & CStr(nNormalI(i)) & "," & CStr(nImmuneI(i)) & "," & CStr(nImmuneI(i) / (nImmuneI(i) + nNormalI(i))))
                Next i
                InfectiousWriter.Close()
                InfectiousWriter = Nothing
                InfectiousStream.Close()
                InfectiousStream = Nothing

                MsgLog.AddMessage(nEvents & " events simulated", SEMessageType.mtMessage)
                ValvatecB = Nothing
                ' The ninfectious loop leaves i at Iters, so a normal finish returns Iters.
                Return i
            Catch ex As System.Exception
                ' Throw rethrows the exception with its original stack trace. Finally resets
                ' progress to 0 on every exit, including a cancel return, and closes the raw
                ' files still open, so their rows are kept and a later run can write them again.
                Throw
            Finally
                InformProgress(0)
                If Not SusWriterB Is Nothing Then SusWriterB.Close()
                If Not ExpWriterB Is Nothing Then ExpWriterB.Close()
                If Not InfWriterB Is Nothing Then InfWriterB.Close()
                If Not NtotalWriterB Is Nothing Then NtotalWriterB.Close()
                If Not PersWriterB Is Nothing Then PersWriterB.Close()
            End Try
        End Function


        ''' <summary>
        ''' Unlike RunValvatec4B, this method keeps every run's full S, E, I, N and persistence
        ''' series in memory, because CalculateStatistics reads them by run and time point.
        ''' </summary>
        Friend Function RunValvatec4(ByVal dDur As Double, ByVal dStep As Double, ByVal Birth As Double, ByVal Death As Double, ByVal Expos As Double, ByVal ProportionImmune As Double, ByVal Infec As Double, ByVal Beta As Double, ByVal nS As Integer, ByVal nE As Integer, ByVal nI As Integer, ByVal ExternalInfection As Double, Optional ByVal sDebug As String = "") As Integer

            Dim i As Integer
            Dim j As Integer
            Dim nEvents As Long
            Dim Valvatec4 As EpiStochSimValvatec4
            Dim nNormalI() As Integer
            Dim nImmuneI() As Integer

            ' Each Sims array holds one series array per run, indexed by run first and time point
            ' second, the layout CalculateStatistics reads as SimsS(iIter)(i).
            ReDim SimsS(Iters - 1)
            ReDim SimsE(Iters - 1)
            ReDim SimsI(Iters - 1)
            ReDim SimsN(Iters - 1)
            ReDim SimsP(Iters - 1) '### # of persistent infections
            ReDim FadeOutTime(Iters - 1)
            ReDim ExtinctionTime(Iters - 1)
            ReDim ExtInf(Iters - 1)
            ReDim TransCnt(Iters - 1)
            ReDim MaxI(Iters - 1)
            ReDim TimeToMaxI(Iters - 1)

            ReDim nNormalI(Iters - 1)
            ReDim nImmuneI(Iters - 1)

            bS = True
            bE = True
            bI = True
            bN = True

            Try
                StatusMessage = "Simulating..."
                For i = 0 To Iters - 1
                    InformProgress(CType(((i + 1) * 100) / Iters, Integer))
                    'Create a new stochastic simulation
                    Valvatec4 = New EpiStochSimValvatec4(dDur, dStep)

                    ' perhaps initialize the debug stream for this iteration
                    If sDebug <> "" Then
                        Valvatec4.InitializeDebug(sDebug)
                    End If

                    ' Initialize the population and infection rates
                    Valvatec4.InitializePopulation(nS, nE, nI)
                    Valvatec4.InitializeRates(Birth, Death, Expos, Infec, Beta, ProportionImmune, ExternalInfection)
                    Valvatec4.SetNStages(EStages, IStages)
                    nEvents += Valvatec4.Calculate2()

                    'Only get simulated times needed to generate graph iter 1 only
                    If i = 0 Then
                        ' Only the first run's time points are kept. They set how many time points
                        ' CalculateStatistics walks, so every run's series must be at least this
                        ' long.
                        SimTime = Valvatec4.SimulationTimeSeriesT
                    End If

                    ' The returned series arrays are stored one per run rather than written to
                    ' files, and are summarised across runs only after the loop.
                    SimsS(i) = Valvatec4.SimulationTimeSeriesS()
                    SimsE(i) = Valvatec4.SimulationTimeSeriesE
                    SimsI(i) = Valvatec4.SimulationTimeSeriesI
                    SimsN(i) = Valvatec4.SimulationTimeSeriesN
                    SimsP(i) = Valvatec4.SimulationTimeSeriesPersistence

                    FadeOutTime(i) = Valvatec4.SimulationTimeToFirstFadeout
                    ExtinctionTime(i) = Valvatec4.SimulationTimeToExtinction

                    nNormalI(i) = Valvatec4.NumberNormalInfectious
                    nImmuneI(i) = Valvatec4.NumberImmune

                    ExtInf(i) = Valvatec4.SimulationExternalInfectionCount
                    TransCnt(i) = Valvatec4.SimulationTransmissionCount
                    MaxI(i) = Valvatec4.SimulationMaximumInfectious
                    TimeToMaxI(i) = Valvatec4.SimulationTimeToMaxInfectious

                    ' Transcribe (and check for errors)
                    For j = 0 To Valvatec4.MsgLog.MessageCount - 1
                        MsgLog.AddMessage(Valvatec4.MsgLog.MessageText(j), Valvatec4.MsgLog.MessageType(j))
                        If Valvatec4.MsgLog.MessageType(j) = SEMessageType.mtError Then bErrorCondition = True
                    Next j
                    If bErrorCondition Then Exit For

                    System.Windows.Forms.Application.DoEvents()
                    ' A cancel returns 0 before CalculateStatistics and WriteOutput, so the Stats
                    ' tables and the proportion arrays from any earlier call are left as they
                    ' were.
                    If G_CANCEL_ALL_PROCESSING Then Return False

                Next i


                ' CalculateStatistics fills StatsS, StatsE, StatsI, StatsN, FadeOutProp and
                ' ExtinctionProp from the Sims arrays before WriteOutput is called.
                CalculateStatistics()
                WriteOutput()


                ' This is the same per-run table and file name as in RunValvatec4B, so for a given
                ' sOutFolder and sSuffix either runner overwrites the other's ninfectious file.
                Dim InfectiousStream As New System.IO.FileStream(sOutFolder & "\ninfectious" & sSuffix & ".csv", IO.FileMode.Create)
                Dim InfectiousWriter As New System.IO.StreamWriter(InfectiousStream)
                InfectiousWriter.WriteLine("ITER,NNORMAL,NIMMUNE,PROPIMMUNE")
                For i = 0 To Iters - 1
                    InfectiousWriter.WriteLine(CStr(i + 1) & "," & CStr(nNormalI(i)) & "," & CStr(nImmuneI(i)) & "," & CStr(nImmuneI(i) / (nImmuneI(i) + nNormalI(i))))
                Next i
                InfectiousWriter.Close()
                InfectiousWriter = Nothing
                InfectiousStream.Close()
                InfectiousStream = Nothing

                MsgLog.AddMessage(nEvents & " events simulated", SEMessageType.mtMessage)
                Valvatec4 = Nothing
                ' As in RunValvatec4B, the ninfectious loop leaves i at Iters, and that is the
                ' return value.
                Return i
            Catch ex As System.Exception
                Throw
            Finally
                ' No files stay open across the loop here, so Finally only resets progress.
                InformProgress(0)
            End Try
        End Function

        ' Calculate the proportion of simulations that extinguished or faded out -
        ' these are essentially the long-run probabilities (conditional). Once
        ' that's done, perform the statistical analyses on each of the output series.
        Private Sub CalculateStatistics()
            ' The outer loop runs over time points and the inner loops over runs: at each time
            ' point, every run's value is gathered into Values and summarised across runs.
            Dim iIter As Integer, i As Integer
            Dim nPers As Integer, [nExt] As Integer

            StatusMessage = "Calculating statistics"
            InformProgress(10)

            ' One MAStatistics object serves all four series, so each series' results are copied
            ' into its table right after its InputData call and before the next call.
            Dim MA As New GardaTia.RENVILIA.Math.MAStatistics
            Dim Values(Iters - 1) As Integer


            ' Each table has one row per SimTime point and eight columns: 0 mean, 1 standard
            ' deviation, 2 minimum, 3 maximum, 4 lower quantile, 5 upper quantile, 6 median, 7
            ' standard error. A table whose flag is off is not resized and keeps what it held.
            If bS Then ReDim StatsS(SimTime.GetUpperBound(0), 7)
            If bE Then ReDim StatsE(SimTime.GetUpperBound(0), 7)
            If bI Then ReDim StatsI(SimTime.GetUpperBound(0), 7)
            If bN Then ReDim StatsN(SimTime.GetUpperBound(0), 7)

            ReDim FadeOutProp(SimTime.GetUpperBound(0))
            ReDim ExtinctionProp(SimTime.GetUpperBound(0))  '### extinction


            For i = 0 To SimTime.GetUpperBound(0)
                ' Max(..., 1) keeps the divisor above 0 when SimTime has a single point; with an
                ' upper bound of 50, i = 25 reports 50 percent. This replaces the 10 reported just
                ' above.
                InformProgress(Int(i * 100 / System.Math.Max(SimTime.GetUpperBound(0), 1)))

                If bS Then
                    ' ReDim gives a fresh array for each series, so the array handed to the
                    ' previous InputData call is not overwritten.
                    ReDim Values(Iters - 1)
                    For iIter = 0 To Iters - 1
                        Values(iIter) = SimsS(iIter)(i)
                    Next iIter
                    ' The same arguments, True and 0.025, are passed for all four series, so the
                    ' four tables are computed with identical settings.
                    MA.InputData(Values, True, 0.025)

                    StatsS(i, 0) = MA.Mean
                    StatsS(i, 1) = MA.StdDev
                    StatsS(i, 2) = MA.Minimum
                    StatsS(i, 3) = MA.Maximum
                    StatsS(i, 4) = MA.QuantileLower
                    StatsS(i, 5) = MA.QuantileUpper
                    StatsS(i, 6) = MA.Median
                    StatsS(i, 7) = MA.StdErr
                End If

                If bE Then
                    ReDim Values(Iters - 1)
                    For iIter = 0 To Iters - 1
                        Values(iIter) = SimsE(iIter)(i)
                    Next iIter
                    MA.InputData(Values, True, 0.025)

                    StatsE(i, 0) = MA.Mean
                    StatsE(i, 1) = MA.StdDev
                    StatsE(i, 2) = MA.Minimum
                    StatsE(i, 3) = MA.Maximum
                    StatsE(i, 4) = MA.QuantileLower
                    StatsE(i, 5) = MA.QuantileUpper
                    StatsE(i, 6) = MA.Median
                    StatsE(i, 7) = MA.StdErr
                End If

                If bI Then
                    ReDim Values(Iters - 1)
                    For iIter = 0 To Iters - 1
                        Values(iIter) = SimsI(iIter)(i)
                    Next iIter
                    MA.InputData(Values, True, 0.025)

                    StatsI(i, 0) = MA.Mean
                    StatsI(i, 1) = MA.StdDev
                    StatsI(i, 2) = MA.Minimum
                    StatsI(i, 3) = MA.Maximum
                    StatsI(i, 4) = MA.QuantileLower
                    StatsI(i, 5) = MA.QuantileUpper
                    StatsI(i, 6) = MA.Median
                    StatsI(i, 7) = MA.StdErr
                End If

                If bN Then
                    ReDim Values(Iters - 1)
                    For iIter = 0 To Iters - 1
                        Values(iIter) = SimsN(iIter)(i)
                    Next iIter
                    MA.InputData(Values, True, 0.025)

                    StatsN(i, 0) = MA.Mean
                    StatsN(i, 1) = MA.StdDev
                    StatsN(i, 2) = MA.Minimum
                    StatsN(i, 3) = MA.Maximum
                    StatsN(i, 4) = MA.QuantileLower
                    StatsN(i, 5) = MA.QuantileUpper
                    StatsN(i, 6) = MA.Median
                    StatsN(i, 7) = MA.StdErr
                End If

                'calculate number persistent infections - fade-out
                '###################
                nPers = 0
                ' nPers sums every run's persistence value at this time point, and nExt counts the
                ' runs whose total N is exactly 0 there.
                [nExt] = 0
                For iIter = 0 To Iters - 1
                    ' Worked case: with Iters = 100, persistence values summing to 80 give
                    ' FadeOutProp = (100 - 80) / 100 = 0.2, and 5 runs with N = 0 give
                    ' ExtinctionProp = 0.05. Both divisions are Double.
                    nPers += SimsP(iIter)(i)

                    'find # extinctions
                    If SimsN(iIter)(i) = 0 Then [nExt] = [nExt] + 1
                Next
                ' Calculate proportion of simulations still extant
                FadeOutProp(i) = (Iters - nPers) / Iters '### fade-out

                ' Calculate Proportion of extinctions
                ExtinctionProp(i) = ([nExt]) / Iters
                '###################


                System.Windows.Forms.Application.DoEvents()
            Next i



        End Sub

#End Region

#Region "Well-Connected"

        ' Method begins looping for multiple iterations series
        Friend Function RunSEIIVHI(ByVal Birth As Double, _
                                   ByVal Death As Double, _
                                   ByVal Expos As Double, _
                                   ByVal Infec As Double, _
                                   ByVal InfecHI As Double, _
                                   ByVal Beta As Double, _
                                   ByVal nS As Integer, _
                                   ByVal nE As Integer, _
                                   ByVal nI As Integer, _
                                   ByVal ExternalInfection As Double, _
                                   ByVal RPhi As Double, _
                                   ByVal RRho As Double, _
                                   ByVal HIModel As Integer, _
                                   Optional ByVal bR0 As Boolean = False) As Integer

            ' Only per-run summaries are kept here: there are no series arrays and no raw files,
            ' and the output step is WriteOutputC.
            Dim i As Integer
            Dim j As Integer
            Dim nEvents As Long
            Dim nNormalI() As Integer
            Dim nHII() As Integer
            Dim Sim As EpiStochSimSEIIVHI

            ReDim FadeOutTime(Iters - 1)
            ReDim ExtinctionTime(Iters - 1)
            ReDim ExtInf(Iters - 1)
            ReDim TransCnt(Iters - 1)
            ReDim MaxI(Iters - 1)
            ReDim TimeToMaxI(Iters - 1)


            ReDim nNormalI(Iters - 1)
            ReDim nHII(Iters - 1)

            ' All four flags are cleared, and no statistics routine is called here, so the Stats
            ' tables are not rebuilt for this model.
            bS = False
            bE = False
            bI = False
            bN = False

            Try
                StatusMessage = "Simulating..."
                For i = 0 To Iters - 1
                    InformProgress(CType(((i + 1) * 100) / Iters, Integer))
                    'Create a new stochastic simulation
                    Sim = New EpiStochSimSEIIVHI
                    ' Initialize the population and infection rates
                    Sim.InitializePopulation(nS, nE, nI)
                    ' Unlike the Valvatec simulator, this one is built without a duration or step,
                    ' and its rates add InfecHI, RPhi and RRho.
                    Sim.InitializeRates(Birth, Death, Expos, Infec, InfecHI, Beta, RPhi, RRho, ExternalInfection)

                    Sim.SetNStages(EStages, IStages)
                    ' bR0 chooses CalculateR0 over Calculate. Both get HIModel and 1, and either
                    ' return is summed into nEvents.
                    If bR0 Then
                        nEvents += Sim.CalculateR0(HIModel, 1)
                    Else
                        nEvents += Sim.Calculate(HIModel, 1)
                    End If

                    FadeOutTime(i) = Sim.SimulationTimeToFirstFadeout
                    ExtinctionTime(i) = Sim.SimulationTimeToExtinction
                    ExtInf(i) = Sim.SimulationExternalInfectionCount
                    TransCnt(i) = Sim.SimulationTransmissionCount
                    MaxI(i) = Sim.SimulationMaximumInfectious
                    TimeToMaxI(i) = Sim.SimulationTimeToMaxInfectious

                    ' NumberHIInfectious takes the place of the Valvatec immune count and feeds
                    ' the NHI column below.
                    nNormalI(i) = Sim.NumberNormalInfectious
                    nHII(i) = Sim.NumberHIInfectious

                    ' Transcribe (and check for errors)
                    For j = 0 To Sim.MsgLog.MessageCount - 1
                        MsgLog.AddMessage(Sim.MsgLog.MessageText(j), Sim.MsgLog.MessageType(j))
                        If Sim.MsgLog.MessageType(j) = SEMessageType.mtError Then bErrorCondition = True
                    Next j
                    If bErrorCondition Then Exit For

                    System.Windows.Forms.Application.DoEvents()
                    ' A cancel returns 0, which skips WriteOutputC and the ninfectious file.
                    If G_CANCEL_ALL_PROCESSING Then Return False
                    Sim = Nothing
                Next i

                ' WriteOutputC is called once, after the per-run arrays are filled for all
                ' completed runs.
                WriteOutputC()

                ' This uses the same file name as the Valvatec runners but with NHI and PROPHI
                ' columns; PROPHI is NHI / (NHI + NNORMAL) as a Double, and NaN when both are 0.
                Dim InfectiousStream As New System.IO.FileStream(sOutFolder & "\ninfectious" & sSuffix & ".csv", IO.FileMode.Create)
                Dim InfectiousWriter As New System.IO.StreamWriter(InfectiousStream)
                InfectiousWriter.WriteLine("ITER,NNORMAL,NHI,PROPHI")
                For i = 0 To Iters - 1
                    InfectiousWriter.WriteLine(CStr(i + 1) & "," & CStr(nNormalI(i)) & "," & CStr(nHII(i)) & "," & CStr(nHII(i) / (nHII(i) + nNormalI(i))))
                Next i
                InfectiousWriter.Close()
                InfectiousWriter = Nothing
                InfectiousStream.Close()
                InfectiousStream = Nothing

                MsgLog.AddMessage(nEvents & " events simulated", SEMessageType.mtMessage)
                Sim = Nothing
                ' The ninfectious loop leaves i at Iters, so that is returned.
                Return i
            Catch ex As System.Exception
                Throw
            Finally
                InformProgress(0)
            End Try

        End Function


        ''' <summary>
        ''' Runs Iters CalculateR0 simulations for each pair of a kappa value and a Beta value, and
        ''' stores the mean of their returns in R0Values(kappa index, Beta index). The whole grid is
        ''' then written as an R script.
        ''' </summary>
        Friend Function RunSEIIVHI_R0Grid(ByVal Birth As Double, _
                                          ByVal Death As Double, _
                                          ByVal Expos As Double, _
                                          ByVal Infec As Double, _
                                          ByVal InfecHI As Double, _
                                          ByVal Beta As Double, _
                                          ByVal nS As Integer, _
                                          ByVal nE As Integer, _
                                          ByVal nI As Integer, _
                                          ByVal ExternalInfection As Double, _
                                          ByVal RPhi As Double, _
                                          ByVal RRho As Double, _
                                          ByVal HIModel As Integer, _
                                          ByVal KappaIntvl As Double, _
                                          ByVal BetaIntvl As Double, _
                                          ByVal MinBeta As Double, _
                                          ByVal MaxBeta As Double, _
                                          ByVal MinKappa As Double, _
                                          ByVal MaxKappa As Double, _
                                          ByVal r0limit As Double) As Integer

            Dim i As Integer
            Dim j As Integer
            Dim k As Integer
            Dim m As Integer
            Dim Sim As EpiStochSimSEIIVHI

            ' The grid has Int((Max - Min) / Intvl) + 1 points. Min 1, Max 3 and step 0.5 give 5
            ' values: 1, 1.5, 2, 2.5 and 3. Int truncates, so Max is included only when the range
            ' divides evenly by the step; the quotient is rounded to 9 decimals first, so that
            ' (0.6 - 0.2) / 0.2 = 1.9999... still counts as 2.
            Dim Beta_tmp(Int(System.Math.Round((MaxBeta - MinBeta) / BetaIntvl, 9))) As Double
            Dim Kappa_tmp(Int(System.Math.Round((MaxKappa - MinKappa) / KappaIntvl, 9))) As Double

            ' Each grid value is Min plus a whole multiple of the step rather than a running sum,
            ' so rounding error does not build up along the grid.
            For j = 0 To Beta_tmp.GetUpperBound(0)
                Beta_tmp(j) = MinBeta + (j * BetaIntvl)
            Next
            For j = 0 To Kappa_tmp.GetUpperBound(0)
                Kappa_tmp(j) = MinKappa + (j * KappaIntvl)
            Next

            ' Rows are kappa indices and columns are Beta indices; any cell the loops never reach
            ' stays 0.
            Dim R0Values(Kappa_tmp.GetUpperBound(0), Beta_tmp.GetUpperBound(0)) As Double

            bS = False
            bE = False
            bI = False
            bN = False

            Try
                StatusMessage = "Simulating grid..."
                For k = 0 To Kappa_tmp.GetUpperBound(0)
                    ' Progress moves once per kappa value: with 4 kappa values it reports 25, 50,
                    ' 75 and 100.
                    InformProgress(CType((((k + 1) * 100) / (Kappa_tmp.GetUpperBound(0) + 1)), Integer))
                    For i = 0 To Beta_tmp.GetUpperBound(0)
                        ' nEvents is reset for each grid cell, so it sums only that cell's Iters
                        ' runs.
                        Dim nEvents As Long = 0
                        ReDim TransCnt(Iters - 1)
                        For j = 0 To Iters - 1
                            Sim = New EpiStochSimSEIIVHI

                            ' Initialize the population and infection rates
                            Sim.InitializePopulation(nS, nE, nI)
                            ' Beta_tmp(i) fills the Beta slot, and the kappa value fills the slot
                            ' that RunSEIIVHI fills with RRho, so the RRho argument itself is not
                            ' used by this method.
                            Sim.InitializeRates(Birth, Death, Expos, Infec, InfecHI, Beta_tmp(i), RPhi, Kappa_tmp(k), ExternalInfection)

                            Sim.SetNStages(EStages, IStages)
                            nEvents += Sim.CalculateR0(HIModel, 1)

                            'Insert error check code
                            For m = 0 To Sim.MsgLog.MessageCount - 1
                                MsgLog.AddMessage(Sim.MsgLog.MessageText(m), Sim.MsgLog.MessageType(m))
                                If Sim.MsgLog.MessageType(m) = SEMessageType.mtError Then bErrorCondition = True
                            Next m
                            If bErrorCondition Then Exit For

                            System.Windows.Forms.Application.DoEvents()
                            If G_CANCEL_ALL_PROCESSING Then Return False

                            Sim = Nothing
                        Next j
                        ' The cell holds the mean of CalculateR0's returns over the cell's runs: a
                        ' total of 200 from 100 runs gives 2.
                        R0Values(k, i) = nEvents / Iters
                        ' Once a cell exceeds r0limit, the remaining Beta values for this kappa
                        ' are skipped and left at 0, and the next kappa starts again from MinBeta.
                        If R0Values(k, i) > r0limit Then
                            Exit For
                        End If
                    Next i
                Next k

                ' Write R0 output
                Dim R0Stream As New System.IO.FileStream(sOutFolder & "\r0matrix.r", IO.FileMode.Create)
                Dim R0BinWriter As New System.IO.StreamWriter(R0Stream)
                Dim s As String = ""
                ' The values are joined with a comma and space inside R c() calls, giving a line
                ' such as kappa <- c(0.1, 0.2).
                s = "kappa <- c(" & Kappa_tmp(0)
                For j = 1 To Kappa_tmp.GetUpperBound(0)
                    s &= ", " & Kappa_tmp(j)
                Next
                R0BinWriter.WriteLine(s & ")")
                s = "beta <- c(" & Beta_tmp(0)
                For j = 1 To Beta_tmp.GetUpperBound(0)
                    s &= ", " & Beta_tmp(j)
                Next
                R0BinWriter.WriteLine(s & ")")

                s = "r0v <- c("
                For k = 0 To Kappa_tmp.GetUpperBound(0)
                    ' r0v is written with kappa in the outer loop and Beta varying fastest; the
                    ' trailing comma and space are cut off before the closing parenthesis.
                    For i = 0 To Beta_tmp.GetUpperBound(0)
                        s &= CStr(R0Values(k, i)) & ", "
                    Next
                Next
                R0BinWriter.WriteLine(s.Substring(0, s.Length - 2) & ")")

                ' With byrow = F, R fills r0v column by column into as many rows as there are Beta
                ' values, so each column is one kappa value and each row one Beta value. With 2
                ' kappa and 3 Beta values, r0v runs k0b0, k0b1, k0b2, k1b0, k1b1, k1b2, and column
                ' 1 of r0 holds k0b0 to k0b2.
                R0BinWriter.WriteLine("r0 <- matrix(r0v, nrow = " & Beta_tmp.GetUpperBound(0) + 1 & ", ncol = " & Kappa_tmp.GetUpperBound(0) + 1 & ", byrow = F)")
                R0BinWriter.Close()
                R0BinWriter = Nothing
                R0Stream.Close()
                R0Stream = Nothing
                MsgLog.AddMessage("R0 grid calculated", SEMessageType.mtMessage)
                Sim = Nothing
                ' The last loop over j, the one writing beta, leaves j equal to the number of Beta
                ' values, so that count is the return value.
                Return j
            Catch ex As System.Exception
                Throw
            Finally
                InformProgress(0)
            End Try
        End Function


#End Region

    End Class

End Namespace
