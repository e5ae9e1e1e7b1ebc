' Runs repeated stochastic simulations of a disease in animals spread over several villages:
' susceptible, three exposed stages, infectious and vaccinated counts change through births,
' deaths, waning vaccination, infection from wildlife and transmission between villages weighted
' by a matrix computed from village locations. Callers set the initial per-village counts and the
' rates, call SetPopulationLocations to fix the village count, and then call Calc. Calc runs Iters
' independent event-by-event (Gillespie-style) realizations, records totals after every event in
' one EventLogSimpleSEIRV per iteration, and summarises them in StatsPLog.
' WriteEventFrequencyDistributions then writes the inter-event intervals and that summary to CSV
' files.
Imports GardaTia.RENVILIA.Math

Namespace RENVILIA.Epi

Friend Class EpiSEIVSpatial
    Private nS() As Integer
    Private nI() As Integer
    Private nR() As Integer
    Private nE1() As Integer
    Private nE2() As Integer
    Private nE3() As Integer
    Private nV() As Integer
    Private initnS() As Integer
    Private initnI() As Integer
    Private initnE() As Integer
    Private initnV() As Integer
    Private N As Integer
    Private rB, rD, rDD, rEI As Double
    Private rTC1, rTC2 As Double
    Private TCTime As Double
    Private rWIC As Double = 0
    Private rWV As Double = 0
    Private R0I As Double
    Private R0PI As Double
    Private R0ID As Double
    Private PopLocs(,) As Double
    Private Beta(,) As Double
    Private rWI() As Double
    Private currTime As Double
    Private t As Double
    Private TT As Double
    Private b As Double
    Private VlgCnt As Integer
    Private Iters As Integer
    Private aPLog() As EventLogSimpleSEIRV
    Private StatsPLog As StatsEventLogSimpleSEIRV
    Private EventCnt As Integer = 0
    Private TimeLog() As Double
    Private EventLog() As Double

    ''' <summary>
    ''' Leaves the duration and the iteration count at 0 and aPLog unallocated, so Calc would run no
    ''' iterations.
    ''' </summary>
    Friend Sub New()

    End Sub

    ''' <summary>
    ''' aPLog gets one slot per iteration, and Calc fills each slot with a new log.
    ''' </summary>
    Friend Sub New(ByVal SimulationDuration As Double, ByVal Iterations As Integer)
        TT = SimulationDuration
        Iters = Iterations
        ReDim aPLog(Iters - 1)
    End Sub

    ''' <summary>
    ''' Initial per-village arrays. A class left as Nothing starts at zero in every village, because
    ''' Calc keeps the zeroed array it has just allocated.
    ''' </summary>
    Friend Property NSusceptible() As Integer()
        Get
            Return initnS
        End Get
        Set(ByVal Value As Integer())
            initnS = Value
        End Set
    End Property

    ''' <summary>
    ''' Every initial exposed animal is placed in the first of the three exposed stages.
    ''' </summary>
    Friend Property NExposed() As Integer()
        Get
            Return initnE
        End Get
        Set(ByVal Value As Integer())
            initnE = Value
        End Set
    End Property

    ''' <summary>
    ''' Villages with a nonzero initial count transmit from time 0 and use rTC1 until TCTime has
    ''' passed.
    ''' </summary>
    Friend Property NInfected() As Integer()
        Get
            Return initnI
        End Get
        Set(ByVal Value As Integer())
            initnI = Value
        End Set
    End Property

    Friend Property NVaccinated() As Integer()
        Get
            Return initnV
        End Get
        Set(ByVal Value As Integer())
            initnV = Value
        End Set
    End Property

    ''' <summary>
    ''' Per-capita natural death rate; it also scales births, which depend on the non-infectious
    ''' classes.
    ''' </summary>
    Friend Property DeathRate() As Double
        Get
            Return rD
        End Get
        Set(ByVal Value As Double)
            rD = Value
        End Set
    End Property

    ''' <summary>
    ''' Extra per-capita death rate for infectious animals, added to DeathRate for them and counted
    ''' in the birth rate.
    ''' </summary>
    Friend Property DiseaseDeathRate() As Double
        Get
            Return rDD
        End Get
        Set(ByVal Value As Double)
            rDD = Value
        End Set
    End Property

    ''' <summary>
    ''' Each of the three exposed stages advances at three times this rate, so the mean total time
    ''' spent exposed is 1 / rEI.
    ''' </summary>
    Friend Property ExposedToInfectiousRate() As Double
        Get
            Return rEI
        End Get
        Set(ByVal Value As Double)
            rEI = Value
        End Set
    End Property

    ''' <summary>
    ''' Per-capita rate at which vaccinated animals return to susceptible (event 1).
    ''' </summary>
    Friend Property WaningVaccinationRate() As Double
        Get
            Return rWV
        End Get
        Set(ByVal Value As Double)
            rWV = Value
        End Set
    End Property

    Friend Sub SetTwoPhaseR0(ByVal R0_Initial As Double, ByVal R0_PostInfection As Double, ByVal R0_Initial_Duration As Double)
        R0I = R0_Initial
        R0PI = R0_PostInfection
        R0ID = R0_Initial_Duration
    End Sub

    ''' <summary>
    ''' rTC1 scales transmission from a village until InitialDuration has passed since that village
    ''' last went from no infectious animals to some, and rTC2 scales it after that.
    ''' </summary>
    Friend Sub SetTransmissionConstants(ByVal InitialValue As Double, ByVal PostInfectionValue As Double, ByVal InitialDuration As Double)
        rTC1 = InitialValue
        rTC2 = PostInfectionValue
        TCTime = InitialDuration
    End Sub

    ''' <summary>
    ''' Must be called before Calc: the first dimension of Locations sets VlgCnt, which sizes every
    ''' per-village array. Beta(j, r) weights transmission from village r into village j.
    ''' </summary>
    Friend Sub SetPopulationLocations(ByVal Locations(,) As Double)
        PopLocs = Locations
        Beta = EpiFunctions.CalcBetaMatrix1(PopLocs, 0.2, 0.001)
        VlgCnt = Locations.GetUpperBound(0) + 1
    End Sub

    ''' <summary>
    ''' Per-susceptible rate of infection from wildlife, which drives event 3 in every village.
    ''' </summary>
    Friend Sub SetWildlifeInfectionRateConstant(ByVal rate As Double)
        rWIC = rate
    End Sub

    Friend Sub SetWildlifeInfectionRateMatrix(ByVal rate() As Double)
        rWI = rate
    End Sub

    Friend Sub Calc()
        Try

            Dim expd As New Exponential(b)
            Dim rng As New RandomNumberGenerator(0, 1)
            Dim rng2 As New RandomNumberGenerator
            Dim sInf As String = ""
            ' debug.csv in the temporary folder is overwritten on each Calc and gets one row per
            ' event from all iterations, with the time restarting at 0 in each iteration.
            Dim debugF As New System.IO.FileStream(AOAnalysis.ModVectorTools.GetTemporaryPath() & "\debug.csv", IO.FileMode.Create)
            Dim debug As New System.IO.StreamWriter(debugF)
            debug.WriteLine("TIME,S,E,I,V,Event")
            ReDim TimeLog(10000)
            ReDim EventLog(10000)
            EventCnt = 0

            Dim rates(,) As Double
            ' One row per village and 13 columns, where column index 0 to 12 is the event code
            ' used by the Select Case below.
            ReDim rates(VlgCnt - 1, 3 * 4)
            ReDim nS(VlgCnt - 1)
            ReDim nI(VlgCnt - 1)
            ReDim nR(VlgCnt - 1)
            ReDim nE1(VlgCnt - 1)
            ReDim nE2(VlgCnt - 1)
            ReDim nE3(VlgCnt - 1)
            ReDim nV(VlgCnt - 1)
            ' tcVal(k) is True while village k has infectious animals, and tcStartTime(k) is when
            ' that last began.
            Dim tcVal(VlgCnt - 1) As Boolean
            Dim tcStartTime(VlgCnt - 1) As Double

            Dim RandValue As Double
            Dim CumRate, Rate As Double
            Dim RowCol(1) As Integer
            Dim i, j, r As Integer
            Dim k As Integer
            Dim TotN As Double
            Dim Found As Boolean

            ' Time of the previous event of each of the 13 types, reset for each iteration.
            Dim LastEventTime(12) As Double
            Dim cnts(3) As Integer

            ' The random generators are shared across iterations, so each iteration produces a
            ' different realization.
            For i = 0 To Iters - 1
                ' Each initial array must have VlgCnt elements. Every iteration starts again from
                ' copies of the arrays set through the properties, so events leave those unchanged.
                ReDim nS(VlgCnt - 1), nI(VlgCnt - 1), nE1(VlgCnt - 1), nE2(VlgCnt - 1), nE3(VlgCnt - 1), nV(VlgCnt - 1)
                ReDim tcVal(VlgCnt - 1), tcStartTime(VlgCnt - 1), LastEventTime(12)
                If Not initnS Is Nothing Then nS = CType(initnS.Clone(), Integer())
                ' Initial exposed animals all go into stage E1, and E2 and E3 start at zero.
                If Not initnE Is Nothing Then nE1 = CType(initnE.Clone(), Integer())
                If Not initnI Is Nothing Then nI = CType(initnI.Clone(), Integer())
                If Not initnV Is Nothing Then nV = CType(initnV.Clone(), Integer())

                ' cnts holds totals over all villages: 0 is susceptible, 1 is exposed (all
                ' stages), 2 is infectious and 3 is vaccinated. Villages that start with infectious
                ' animals transmit from time 0.
                cnts = New Integer(3) {}
                For k = 0 To VlgCnt - 1
                    cnts(0) += nS(k)
                    cnts(1) += nE1(k) + nE2(k) + nE3(k)
                    cnts(2) += nI(k)
                    tcVal(k) = nI(k) > 0
                    cnts(3) += nV(k)
                Next

                aPLog(i) = New EventLogSimpleSEIRV
                ' The first log entry is the starting totals at time 0.
                aPLog(i).AddValues(0, cnts(0), cnts(1), cnts(2), 0, cnts(3))

                currTime = 0
                ' The event that first passes TT is still applied and logged, so a log can end
                ' just beyond TT.
                Do While currTime <= TT
                    For j = 0 To VlgCnt - 1

                        ' Birth rate: the disease death rate times the infectious count plus the
                        ' natural death rate times the susceptible, vaccinated and exposed counts.
                        rates(j, 0) = nI(j) * rDD + (nS(j) + nV(j) + nE1(j) + nE2(j) + nE3(j)) * rD
                        rates(j, 1) = nV(j) * rWV
                        rates(j, 2) = nS(j) * rD

                        rates(j, 3) = nS(j) * rWIC

                        ' Transmission into village j sums over every village r that currently has
                        ' infectious animals, weighted by Beta(j, r). From each village r, rTC1
                        ' applies until TCTime has passed since tcStartTime(r), then rTC2.
                        TotN = 0
                        For r = 0 To VlgCnt - 1
                            If tcVal(r) Then
                                ' Example: with TCTime = 10 and tcStartTime(r) = 5, rTC1 applies
                                ' at currTime 12 (elapsed 7) and rTC2 from currTime 15 onwards.
                                If currTime - tcStartTime(r) >= TCTime Then
                                    TotN += rTC2 * Beta(j, r) * nS(j) * nI(r)
                                Else
                                    TotN += rTC1 * Beta(j, r) * nS(j) * nI(r)
                                End If
                            End If
                        Next
                        rates(j, 4) = TotN

                        ' Three stages at rate 3 × rEI each give an Erlang-distributed exposed
                        ' period with mean 1 / rEI.
                        rates(j, 5) = nE1(j) * (rEI * 3)
                        rates(j, 6) = nE2(j) * (rEI * 3)
                        rates(j, 7) = nE3(j) * (rEI * 3)
                        rates(j, 8) = nE1(j) * rD
                        rates(j, 9) = nE2(j) * rD
                        rates(j, 10) = nE3(j) * rD
                        rates(j, 11) = nI(j) * (rD + rDD)
                        rates(j, 12) = nV(j) * rD

                    Next
                    Rate = 0
                    For j = 0 To VlgCnt - 1
                        ' Rate becomes the total of all 13 event rates over all villages, before
                        ' normalisation.
                        For r = 0 To rates.GetUpperBound(1)
                            Rate += rates(j, r)
                        Next
                    Next
                    ' A total of 0 means no event can happen, e.g. with no deaths, waning or
                    ' wildlife infection once no exposed or infectious animal is left.
                    If Rate = 0 Then Exit Do
                    ' After this loop the rates sum to 1 and act as event probabilities.
                    For j = 0 To VlgCnt - 1
                        For r = 0 To rates.GetUpperBound(1)
                            rates(j, r) = rates(j, r) / Rate
                        Next
                    Next

                    ' Rate still holds the unnormalised total here, because normalisation changed
                    ' only the rates array.
                    expd = New Exponential(1 / Rate)
                    t = expd.NextValue
                    currTime += t

                    Found = False
                    ' Picks the cell whose cumulative interval [Rate, CumRate) contains a fresh
                    ' draw. For example, with probabilities 0.25 and 0.75, a draw of 0.6 misses
                    ' [0, 0.25) and lands in [0.25, 1.0). If rounding leaves the sum just below 1
                    ' and the draw falls past it, nothing is found and the loop draws again.
                    Do While Not Found
                        RandValue = rng.NextValue
                        Rate = 0
                        CumRate = 0
                        RowCol(0) = 0
                        RowCol(1) = 0
                        For j = 0 To VlgCnt - 1
                            For r = 0 To rates.GetUpperBound(1)
                                Rate = CumRate
                                CumRate = CumRate + rates(j, r)
                                ' RowCol is overwritten at every cell, so after the early exits it
                                ' holds the chosen village and event.
                                RowCol(0) = j
                                RowCol(1) = r
                                If RandValue >= Rate And RandValue < CumRate Then
                                    Found = True
                                    Exit For
                                End If
                            Next
                            If Found Then Exit For
                        Next
                    Loop

                    ' Events 5 and 6 leave cnts unchanged because cnts(1) counts all exposed
                    ' stages together.
                    Select Case RowCol(1)
                        Case 0          'Natural birth into Susceptible stage
                            nS(RowCol(0)) += 1
                            cnts(0) += 1
                        Case 1          'Loss of immunity
                            nS(RowCol(0)) += 1
                            nV(RowCol(0)) -= 1
                            cnts(0) += 1
                            cnts(3) -= 1
                        Case 2          'natural death of Susceptible stage
                            nS(RowCol(0)) -= 1
                            cnts(0) -= 1
                        Case 3          'infection, from Susceptible to Exposed
                            nS(RowCol(0)) -= 1
                            nE1(RowCol(0)) += 1
                            cnts(0) -= 1
                            cnts(1) += 1
                        Case 4          'infection, from Susceptible to Exposed
                            nS(RowCol(0)) -= 1
                            nE1(RowCol(0)) += 1
                            cnts(0) -= 1
                            cnts(1) += 1
                        Case 5          'progression, from E1 to E2
                            nE1(RowCol(0)) -= 1
                            nE2(RowCol(0)) += 1
                        Case 6          'progression, from E2 to E3
                            nE2(RowCol(0)) -= 1
                            nE3(RowCol(0)) += 1
                        Case 7          'progression, from E3 to Infectious
                            nE3(RowCol(0)) -= 1
                            nI(RowCol(0)) += 1
                            cnts(1) -= 1
                            cnts(2) += 1
                            ' Both selection loops exit early, so j still equals RowCol(0) here. A
                            ' village whose infectious count rises from 0 to 1 starts its
                            ' transmission clock, beginning with rTC1.
                            If nI(RowCol(0)) = 1 Then
                                tcVal(j) = True
                                tcStartTime(j) = currTime
                            End If
                        Case 8          'death from E1 stage
                            nE1(RowCol(0)) -= 1
                            cnts(1) -= 1
                        Case 9          'death from E2 stage
                            nE2(RowCol(0)) -= 1
                            cnts(1) -= 1
                        Case 10         'death from E3 stage
                            nE3(RowCol(0)) -= 1
                            cnts(1) -= 1
                        Case 11         'disease death from Infectious stage
                            nI(RowCol(0)) -= 1
                            cnts(2) -= 1
                            ' When a village's infectious count falls back to 0 its clock clears,
                            ' so a later reintroduction starts again with rTC1.
                            If nI(RowCol(0)) = 0 Then
                                tcVal(j) = False
                                tcStartTime(j) = 0
                            End If
                        Case 12         'natural death from Vaccinated stage
                            nV(RowCol(0)) -= 1
                            cnts(3) -= 1
                    End Select

                    ' The logs start with 10001 slots and grow when full. EventCnt runs across all
                    ' iterations of this Calc.
                    If EventCnt > TimeLog.GetUpperBound(0) Then
                        ReDim Preserve TimeLog(TimeLog.GetUpperBound(0) + 1000)
                        ReDim Preserve EventLog(TimeLog.GetUpperBound(0) + 1000)
                    End If
                    ' Interval since the previous event of the same type in this iteration,
                    ' measured from 0 for that type's first event. For example, two type 2 events
                    ' at times 3.0 and 4.5 log 3.0 and then 1.5.
                    TimeLog(EventCnt) = currTime - LastEventTime(RowCol(1))
                    EventLog(EventCnt) = RowCol(1)
                    EventCnt += 1

                    LastEventTime(RowCol(1)) = currTime
                    ' The fifth value passed to AddValues is always 0 in this class.
                    aPLog(i).AddValues(currTime, cnts(0), cnts(1), cnts(2), 0, cnts(3))
                    debug.WriteLine(currTime & "," & cnts(0) & "," & cnts(1) & "," & cnts(2) & "," & cnts(3) & "," & RowCol(1))
                Loop

            Next
            debug.Close()
            debugF.Close()

            ' Summarises the logs of every iteration; the further arguments are TT / 100 and TT.
            StatsPLog = New StatsEventLogSimpleSEIRV(aPLog, TT / 100, TT)

        Catch ex As Exception
            ' Any failure is only shown in a message box, and StatsPLog then keeps whatever it
            ' held before this Calc.
            MsgBox("Error: " & ex.Message, MsgBoxStyle.Critical, "Error")
        End Try
    End Sub

    ''' <summary>
    ''' Nothing until a Calc has reached its end without an error.
    ''' </summary>
    Friend ReadOnly Property StatsPopLog() As StatsEventLogSimpleSEIRV
        Get
            Return StatsPLog
        End Get
    End Property

    ''' <summary>
    ''' Needs a finished Calc: StatsPLog must be set, and EventLog and TimeLog must hold EventCnt
    ''' entries.
    ''' </summary>
    Friend Sub WriteEventFrequencyDistributions(ByVal sDir As String)
        Dim iEvnt As Integer = 0
        Dim i As Integer
        Dim fs As IO.FileStream
        Dim sw As IO.StreamWriter

        ' Writes 13 files, EventFreqDistr0 to EventFreqDistr12, one per event code, overwriting
        ' any existing ones.
        Do
            fs = New IO.FileStream(sDir & "\EventFreqDistr" & iEvnt & ".csv", IO.FileMode.Create)
            sw = New IO.StreamWriter(fs)
            sw.WriteLine("INTVL")

            ' Lists intervals from every iteration of the last Calc whose event code equals iEvnt.
            For i = 0 To EventCnt - 1
                If EventLog(i) = iEvnt Then
                    sw.WriteLine(TimeLog(i))
                End If
            Next

            sw.Close()
            fs.Close()
            iEvnt += 1
        Loop While iEvnt <= 12

        fs = New IO.FileStream(sDir & "\timeseries.csv", IO.FileMode.Create)
        sw = New IO.StreamWriter(fs)
        sw.WriteLine("TIME,MeanN,MeanS,MeanE,MeanI,MeanV,MedN,MedS,MedE,MedI,MedV,StdErrN,StdErrS,StdErrE,StdErrI,StdErrV")

        ' One CSV row per entry of StatsPLog.TimeSeries, with mean, median and standard error
        ' columns in the header's order.
        For iEvnt = 0 To StatsPLog.TimeSeries.GetUpperBound(0)
            sw.WriteLine(StatsPLog.TimeSeries(iEvnt) & "," & StatsPLog.MeanNTotal(iEvnt) & "," & StatsPLog.MeanNSusceptible(iEvnt) & "," & StatsPLog.MeanNExposed(iEvnt) & "," & StatsPLog.MeanNInfected(iEvnt) & "," & StatsPLog.MeanNVaccinated(iEvnt) & "," & StatsPLog.MedianNTotal(iEvnt) & "," & StatsPLog.MedianNSusceptible(iEvnt) & "," & StatsPLog.MedianNExposed(iEvnt) & "," & StatsPLog.MedianNInfected(iEvnt) & "," & StatsPLog.MedianNVaccinated(iEvnt) & "," & StatsPLog.SErrNTotal(iEvnt) & "," & StatsPLog.SErrNSusceptible(iEvnt) & "," & StatsPLog.SErrNExposed(iEvnt) & "," & StatsPLog.SErrNInfected(iEvnt) & "," & StatsPLog.SErrNVaccinated(iEvnt))
        Next
        sw.Close()
        fs.Close()
        sw = Nothing
        fs = Nothing
    End Sub

End Class

End Namespace
