' Runs repeated stochastic simulations of a population of susceptible, exposed and infectious
' animals with births and deaths, then writes CSV results for each run and across runs. Callers
' set the rates, starting counts, output folder and prefix and the summary interval through the
' properties and setters, then call Calculate. Calculate simulates each iteration one event at a
' time, logs every state, turns that log into fixed time steps, and notes when the population and
' the disease die out. It then writes the persistence, summary and time-series files, which read
' only arrays that Calculate has just filled.
Option Strict Off
Option Explicit On

Imports GardaTia.RENVILIA.Math
Imports GardaTia.RENVILIA

Namespace RENVILIA.Epi
''' <summary>
''' Progress and status are reported through the inherited StatusMessage and InformProgress while
''' Calculate runs.
''' </summary>
Friend Class EpiStochSimRabies2
    Inherits BTProgressMonitor

#Region "Members..."

    'Declare outputs (ie. return values)...
    Dim SummaryStats() As Double

    Dim SummaryStats2(,) As Double  'stores N,S,I,R pops for each iteration

    ''' <summary>
    ''' Set to True by Calculate or any writer that catches an exception; nothing in this class
    ''' resets it.
    ''' </summary>
    Dim bFatalError As Boolean = False

    'Declare input local variables...
    Private initnS, initnI, initnE, initnV, initN As Integer
    ''' <summary>
    ''' rB is applied per animal to the whole of N, rD to each of S, E and I, rBeta to the product
    ''' nS*nI (mass action, not divided by N), rSigma moves E to I, and rGamma removes I.
    ''' </summary>
    Private rB, rD, rSigma, rGamma, rBeta As Double
    Private Iters As Integer

    Private sOutFolder, sOutPrefix As String
    Private SummaryTimeInterval As Double
    Private bWriteDebug, bWriteSummary As Boolean      'Flag to indicate whether to output the simulated data...

    'Declare internal subroutine variables
    Private SimCnt As Integer = 0
    ''' <summary>
    ''' Working counts for the iteration being simulated; N is kept as nS+nE+nI and excludes nV.
    ''' </summary>
    Private nS, nI, nR, nE, nV, N As Integer
    Private currTime As Double
    ''' <summary>
    ''' t is the last drawn waiting time between events; TT is the end time of every iteration.
    ''' </summary>
    Private t, TT As Double
    Private b As Double
    ''' <summary>
    ''' One continuous event log and one discretised log per iteration, indexed 0 to Iters-1 and
    ''' rebuilt by each Calculate call.
    ''' </summary>
    Private ELog() As EventLogSimpleSEIRV
    ''' <summary>
    ''' A zero means "not yet reached"; Calculate overwrites it with the extinction time, or with
    ''' the final time if extinction never happens.
    ''' </summary>
    Private PopPersistTime() As Double
    Private DiseasePersistTime() As Double
    Private DELog() As DiscretisedLogSimpleSEIRV

    'the following dataset will take time, event type (0=disease/inf, 1=popn), and mean number infected/extant (?)
    Private EventCnt As Integer = 0
    Private TimeLog() As Double
    Private EventLog() As Integer
    ''' <summary>
    ''' Indexed by iteration and event type 0–6, counting how often each event fired.
    ''' </summary>
    Private EventCounts(,) As Integer
    Private FSS As System.IO.FileStream
    Private SWS As System.IO.StreamWriter

#End Region

    ''' <summary>
    ''' Only the duration and iteration count are fixed here; rates, counts and output paths must be
    ''' set before Calculate.
    ''' </summary>
    Friend Sub New(ByVal SimulationDuration As Double, ByVal Iterations As Integer)
        MyBase.new()
        TT = SimulationDuration
        Iters = Iterations
    End Sub

    Friend Property WriteDebugFile() As Boolean
        Get
            Return bWriteDebug
        End Get
        Set(ByVal Value As Boolean)
            bWriteDebug = Value
        End Set
    End Property

    Friend Sub SetOutput(ByVal OutputFolder As String, ByVal OutputPrefix As String)
        sOutFolder = OutputFolder
        sOutPrefix = OutputPrefix
    End Sub

    Friend Property NaturalDeathRate() As Double
        Get
            Return rD
        End Get
        Set(ByVal Value As Double)
            rD = Value
        End Set
    End Property

    Friend Property BirthRate() As Double
        Get
            Return rB
        End Get
        Set(ByVal Value As Double)
            rB = Value
        End Set
    End Property

    Friend Property DiseaseDeathRate() As Double
        Get
            Return rGamma
        End Get
        Set(ByVal Value As Double)
            rGamma = Value
        End Set
    End Property

    Friend Property ExposedToInfectiousRate() As Double
        Get
            Return rSigma
        End Get
        Set(ByVal Value As Double)
            rSigma = Value
        End Set
    End Property

    Friend Property TransmissionRate() As Double
        Get
            Return rBeta
        End Get
        Set(ByVal Value As Double)
            rBeta = Value
        End Set
    End Property

    Friend Property SummaryTimeIntervalDuration() As Double
        Get
            Return SummaryTimeInterval
        End Get
        Set(ByVal Value As Double)
            SummaryTimeInterval = Value
        End Set
    End Property

    ''' <summary>
    ''' Calculate starts every iteration from initnS, initnE and initnI; initN also adds initnV.
    ''' </summary>
    Friend Sub SetPopulationData(ByVal initialS As Integer, ByVal initialE As Integer, ByVal initialI As Integer, ByVal initialV As Integer)
        initnS = initialS
        initnE = initialE
        initnI = initialI
        initnV = initialV
        initN = initnS + initnE + initnI + initnV
    End Sub

    Private Sub WriteSimulatedData(ByVal sPrefix As String, Optional ByVal max As Integer = 100)
        Dim FS As System.IO.FileStream
        Dim SW As System.IO.StreamWriter
        Dim iter, n As Integer

        Try
            ' Capping at Iters keeps the loop inside DELog, e.g. max 10 with Iters 4 writes 4
            ' files.
            If max > Iters Then max = Iters
            For iter = 0 To max - 1
                FS = New System.IO.FileStream(sOutFolder & "\" & sPrefix & "_iter" & iter + 1 & "_timeseries.csv", System.IO.FileMode.Create)
                SW = New System.IO.StreamWriter(FS)
                SW.WriteLine("TIMESTEP,S,E,I,N")
                ' An iteration with no discretised log gets a file containing only the header.
                If DELog(iter) Is Nothing Then Continue For
                For n = 0 To DELog(iter).TimeStepCount - 1
                    SW.WriteLine(n + 1 & "," & DELog(iter).NSusceptible(n) & "," & DELog(iter).NExposed(n) & "," & DELog(iter).NInfected(n) & "," & DELog(iter).NTotal(n))
                Next n
                SW.Close()
                SW = Nothing
                FS.Close()
                FS = Nothing
            Next iter
        Catch ex As System.Exception
            bFatalError = True
            ShowErrorMessage(ex)
        End Try
    End Sub

    Private Sub WriteSummaryStats(ByVal sPrefix As String)
        Dim FS As System.IO.FileStream
        Dim SW As System.IO.StreamWriter
        Dim day, iter As Integer
        Dim s, s2 As String
        Dim da() As Double
        Dim msta As New GardaTia.RENVILIA.Math.MAStatistics
        s = ""
        Try
            'now we send in means and std devs for each simulated time period for each pop estimates 
            'ie summary stats for popn estimates (s,e,i,n) in first iteration for each day in timeseries, progressing in subsequent lines thru iterations...
            FS = New System.IO.FileStream(sOutFolder & "\" & sPrefix & "_summary.csv", System.IO.FileMode.Create)
            SW = New System.IO.StreamWriter(FS)
            SW.WriteLine("TIMESTEP,ITERS,MEANS,SDS,MINS,MAXS,MEANE,SDE,MINE,MAXE,MEANI,SDI,MINI,MAXI,MEANN,SDN,MINN,MAXN")
            ' The row count comes from the first iteration's log, so every iteration is expected
            ' to have at least that many time steps; rows are numbered from 0 here, unlike the
            ' time-series files.
            For day = 0 To DELog(0).TimeStepCount - 1
                s = day & "," & Iters
                'get the S vals for all iters for this particular day 
                ReDim da(0 To Iters - 1)
                For iter = 0 To Iters - 1
                    da(iter) = DELog(iter).NSusceptible(day)
                Next iter
                'get the ave and stderr for this day's S vals across all iters
                msta.InputData(da, False, 0.025)
                s = s & "," & msta.Mean & "," & msta.StdDev & "," & msta.Minimum & "," & msta.Maximum
                For iter = 0 To Iters - 1
                    da(iter) = DELog(iter).NExposed(day)
                Next iter
                'get the ave and stderr for this day's E vals across all iters
                msta.InputData(da, False, 0.025)
                s = s & "," & msta.Mean & "," & msta.StdDev & "," & msta.Minimum & "," & msta.Maximum
                For iter = 0 To Iters - 1
                    da(iter) = DELog(iter).NInfected(day)
                Next iter
                'get the ave and stderr for this day's I vals across all iters
                msta.InputData(da, False, 0.025)
                s = s & "," & msta.Mean & "," & msta.StdDev & "," & msta.Minimum & "," & msta.Maximum
                For iter = 0 To Iters - 1
                    da(iter) = DELog(iter).NTotal(day)
                Next iter
                'get the ave and stderr for this day's N (total) vals across all iters
                msta.InputData(da, False, 0.025)
                s = s & "," & msta.Mean & "," & msta.StdDev & "," & msta.Minimum & "," & msta.Maximum
                'write away the average and stderr vals for this day into the file
                SW.WriteLine(s)
            Next day
            SW.Close()
            SW = Nothing
            FS.Close()
            FS = Nothing
        Catch ex As System.Exception
            bFatalError = True
            ShowErrorMessage(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Writes one row per iteration with the time the population reached zero and the time exposed
    ''' plus infectious reached zero.
    ''' </summary>
    Private Sub WritePersistenceData(ByVal sPrefix As String)
        Dim FS As System.IO.FileStream
        Dim SW As System.IO.StreamWriter
        Dim iter As Integer
        Dim s, s2 As String
        Try
            FS = New System.IO.FileStream(sOutFolder & "\" & sPrefix & "_persistence.csv", System.IO.FileMode.Create)
            SW = New System.IO.StreamWriter(FS)
            SW.WriteLine("ITERATION,POPN,DISEASE")
            For iter = 0 To Iters - 1
                SW.WriteLine((iter + 1) & "," & PopPersistTime(iter) & "," & DiseasePersistTime(iter))
            Next iter
            SW.Close()
            SW = Nothing
            FS.Close()
            FS = Nothing
        Catch ex As System.Exception
            bFatalError = True
            ShowErrorMessage(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Does nothing when SWS is not set; errors while closing are discarded.
    ''' </summary>
    Friend Sub Close()
        If SWS IsNot Nothing Then
            Try
                SWS.Close()
                SWS = Nothing
                FSS.Close()
                FSS = Nothing
            Catch ex As System.Exception

            End Try
        End If
    End Sub

    ''' <summary>
    ''' Returns Iters after a full run, -1 when an event cannot be resolved, and the loop counter
    ''' reached so far when an exception is caught.
    ''' </summary>
    Friend Function Calculate()

        '--Local Variables----------------------
        Dim i, j As Integer
        Dim d, dd As Double
        Dim nexte As Double
        Dim rnd As Double
        Dim dblAccum() As Double
        Dim dblLastTime() As Double
        Dim EventIndx As Integer
        Dim report As String
        Dim Infected As Boolean
        Dim FS As System.IO.FileStream
        Dim SW As System.IO.StreamWriter

        ' Counts calls so each debug file gets a distinct name.
        SimCnt = SimCnt + 1

        Try
            Dim ex As Exponential
            ex = New Exponential(b)
            report = ""
            Infected = False
            FS = Nothing
            SW = Nothing
            ' All result arrays are reallocated, so results of an earlier call are lost.
            ReDim ELog(0 To Iters - 1)
            ReDim DELog(0 To Iters - 1)
            ReDim SummaryStats(0 To Iters - 1)
            ReDim SummaryStats2(0 To Iters - 1, 0 To 1)
            ReDim EventCounts(0 To Iters - 1, 0 To 6)
            ReDim PopPersistTime(0 To Iters - 1)
            ReDim DiseasePersistTime(0 To Iters - 1)

            ' The debug file gets one row per loop pass with the state and the index of the last
            ' chosen event.
            If bWriteDebug = True Then
                FS = New System.IO.FileStream(sOutFolder & "\" & sOutPrefix & "_SimCnt" & SimCnt & "_debug" & ".csv", System.IO.FileMode.Create)
                SW = New System.IO.StreamWriter(FS)
                SW.WriteLine("ITER,TIME,S,E,I,NTotal,Event")
            End If
            StatusMessage = "Simulating..."
            For i = 0 To Iters - 1 'so now do the sim from t=0 to t=TT for each i
                ' Progress is truncated to a whole percent, e.g. Iters 8 gives 12 after the first
                ' iteration.
                InformProgress(CInt(Int(((i + 1) * 100) / Iters)))

                '... Reset/reinitialise the host and vector population numbers
                ReDim TimeLog(0 To 10000)
                ReDim EventLog(0 To 10000)
                ReDim dblAccum(0 To 6)
                ReDim dblLastTime(0 To 6)
                EventCnt = 0
                ' Each iteration restarts from the initial counts and time zero.
                nS = initnS
                nE = initnE
                nI = initnI
                N = nS + nE + nI

                ELog(i) = New EventLogSimpleSEIRV()
                ELog(i).AddValues(0, nS, nE, nI, 0, nV)
                Infected = False
                currTime = 0
                Do Until currTime > TT
                    ' Rates of the seven events: birth, death of S, infection, death of E, E
                    ' becoming I, natural death of I, and disease death of I.
                    dblAccum(0) = rB * N
                    dblAccum(1) = rD * nS
                    dblAccum(2) = rBeta * nS * nI
                    dblAccum(3) = rD * nE
                    dblAccum(4) = rSigma * nE
                    dblAccum(5) = rD * nI
                    dblAccum(6) = rGamma * nI

                    d = 0
                    For j = 0 To dblAccum.GetUpperBound(0)
                        d += dblAccum(j)
                    Next j
                    ' With no event possible, the clock jumps by TT so the loop ends: from 0 it
                    ' reaches TT, then 2·TT, which exceeds TT.
                    If d = 0 Then
                        currTime += TT
                    Else
                        'normalise the dblAccum array into probabilities for each event
                        For j = 0 To dblAccum.GetUpperBound(0)
                            dblAccum(j) = dblAccum(j) / d
                        Next j
                        ' The waiting time to the next event is drawn from an Exponential built
                        ' from the inverse of the total rate d.
                        ex = New Exponential(1 / d)
                        t = ex.NextValue()
                        currTime += t
                        rnd = G_MASTER_RANDOM.NextDouble
                        'this is an annoying method of calculating which event val corresponds to the random val
                        d = 0 : dd = 0 : EventIndx = -1
                        For j = 0 To dblAccum.GetUpperBound(0)
                            d = dd
                            dd += dblAccum(j)
                            If (rnd > d And rnd <= dd) Then
                                EventIndx = j
                                Exit For
                            End If
                        Next j
                        Select Case EventIndx
                            ' No event found stops the whole run with -1, skipping the output
                            ' files.
                            Case -1
                                MsgLog.AddMessage("Failed to resolve, rval: " & rnd & ", simcnt: " & SimCnt, SEMessageType.mtError)
                                Return -1
                            ' Infection moves one animal from S to E without changing N; births
                            ' add to S, and every death removes one animal from its class and from
                            ' N.
                            Case 0 : nS = nS + 1 : N = N + 1
                            Case 1 : nS = nS - 1 : N = N - 1
                            Case 2 : nS = nS - 1 : nE = nE + 1
                            Case 3 : nE = nE - 1 : N = N - 1
                            Case 4 : nE = nE - 1 : nI = nI + 1
                            Case 5 : nI = nI - 1 : N = N - 1
                            Case 6 : nI = nI - 1 : N = N - 1
                        End Select

                        'do persistence tests
                        If PopPersistTime(i) = 0 AndAlso N = 0 Then PopPersistTime(i) = currTime
                        ' Zero is the "not yet set" marker, so only the first time exposed plus
                        ' infectious reaches zero is kept.
                        If DiseasePersistTime(i) = 0 AndAlso (nE + nI) = 0 Then DiseasePersistTime(i) = currTime

                        'Record the time since the last event of the same type...
                        If EventCnt > TimeLog.GetUpperBound(0) Then
                            ReDim Preserve TimeLog(0 To TimeLog.GetUpperBound(0) + 1000)
                            ReDim Preserve EventLog(0 To TimeLog.GetUpperBound(0) + 1000)
                        End If
                        ' The gap is measured from the last time the same event type fired, which
                        ' starts at zero for each iteration.
                        TimeLog(EventCnt) = currTime - dblLastTime(EventIndx)
                        EventLog(EventCnt) = EventIndx
                        EventCnt = EventCnt + 1

                        ' dblLastTime is updated only after the gap is logged, so the gap covers
                        ' the previous occurrence.
                        EventCounts(i, EventIndx) = EventCounts(i, EventIndx) + 1
                        dblLastTime(EventIndx) = currTime
                        EventCnt = EventCnt + 1
                    End If

                    ELog(i).AddValues(currTime, nS, nE, nI, 0, nV)

                    If bWriteDebug = True Then
                        SW.WriteLine(i & "," & currTime & "," & nS & "," & nE & "," & nI & "," & N & "," & EventIndx)
                    End If
                    ' Once the disease is gone the iteration stops, even if the population
                    ' survives.
                    If DiseasePersistTime(i) > 0 Then Exit Do
                Loop
                ' A count still above zero at the end is given the final clock time, which has
                ' passed TT.
                If PopPersistTime(i) = 0 Then PopPersistTime(i) = currTime
                If DiseasePersistTime(i) = 0 Then DiseasePersistTime(i) = currTime
                ' The continuous log is resampled at SummaryTimeInterval up to TT so that all
                ' iterations share the same time steps.
                DELog(i) = New DiscretisedLogSimpleSEIRV(ELog(i), SummaryTimeInterval, TT, False)
            Next i
            'need to output the day data for each iteration as requested 

            If bWriteDebug = True Then
                SW.Close()
                SW = Nothing
                FS.Close()
                FS = Nothing
            End If
            ' The writers run only after every iteration has filled the persistence arrays and
            ' DELog; the time series is limited to 10 iterations.
            WritePersistenceData(sOutPrefix)
            WriteSummaryStats(sOutPrefix)
            WriteSimulatedData(sOutPrefix, 10)
            Return i
        Catch ex As System.Exception
            bFatalError = True
            ShowErrorMessage(ex)
        Finally
            ' Status and progress are cleared whether the run finished, returned early or failed.
            StatusMessage = ""
            InformProgress(0)
        End Try
        ' Reached only after an exception, returning how far the iteration loop got.
        Return i

    End Function


End Class
End Namespace
