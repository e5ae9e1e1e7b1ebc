' Sets up a stochastic event-driven model of several populations, each with susceptible, staged
' exposed and staged infectious counts, and holds per-population time series. Callers construct it
' with duration, step and population count, then call InitializePopulation and InitializeRates,
' and optionally SetNStages, InitializeDebug and SetOutputFile, before Calculate2, which reads all
' of them. Calculate2 seeds column 0 of the series from the current counts, then repeatedly
' rebuilds one rate per possible event, normalizes them, draws an exponential wait and advances
' the clock until the end time or until every rate is zero. The read-only properties expose the
' resulting arrays and summary fields.
Imports System.IO

Namespace RENVILIA.Epi
    Friend Class EpiMetaPopPersist1
        Inherits BTProgressMonitor
        Private NP As Integer
        Private SimEndTime, SimStepTime As Double
        Private TimeSeriesSteps As Integer
        Private CurrentS(), CurrentE(), CurrentI(), CurrentN() As Integer
        Private TimeSeriesS(,), TimeSeriesE(,), TimeSeriesI(,), TimeSeriesN(,) As Integer
        Private TimeSeriesP(,) As Byte
        Private TimeSeriesT() As Double
        ''' <summary>
        ''' One stage each by default, so without SetNStages the exposed and infectious periods are
        ''' single exponential waits.
        ''' </summary>
        Private EStages As Integer = 1
        Private IStages As Integer = 1
        Private r0, RBirth(), RDeath, RExposure, RInfection, RBeta, CCK, Kappa As Double
        Private ExtInfCnt, TransCnt As Integer
        Private TimeToMaxI As Double
        Private MaxI As Integer
        Private DebugFS As FileStream
        Private DebugSW As StreamWriter
        Private bWriteDebug As Boolean = False
        Private TimeToFirstFadeout As Double = -1
        Private TimeToExtinction As Double = -1
        Private sOutFile As String = ""

        Friend Sub New(ByVal SimulationDuration As Double, ByVal SimulationStepTime As Double, ByVal NumberPopulations As Integer)
            NP = NumberPopulations
            SimEndTime = SimulationDuration
            SimStepTime = SimulationStepTime
            ' Int truncates, so a duration that is not a whole number of steps drops the
            ' remainder: 10.3 over 0.5 gives 20 steps. The arrays get TimeSeriesSteps + 1 columns
            ' so that column 0 can hold the starting state.
            TimeSeriesSteps = Int(SimulationDuration / SimulationStepTime)
            ReDim TimeSeriesS(NP - 1, TimeSeriesSteps)
            ReDim TimeSeriesE(NP - 1, TimeSeriesSteps)
            ReDim TimeSeriesI(NP - 1, TimeSeriesSteps)
            ReDim TimeSeriesN(NP - 1, TimeSeriesSteps)
            ReDim TimeSeriesP(NP - 1, TimeSeriesSteps)
            ReDim TimeSeriesT(TimeSeriesSteps)
            ReDim RBirth(NP - 1)
            ' Column 0 keeps its default 0, so TimeSeriesT(k) equals k steps; a step of 0.5 with
            ' 20 steps gives 0, 0.5, ..., 10.
            For i As Integer = 1 To TimeSeriesSteps
                TimeSeriesT(i) = i * SimStepTime
            Next
        End Sub

        Friend Sub InitializePopulation(ByVal NS() As Integer, ByVal NE() As Integer, ByVal NI() As Integer)
            ' The caller's arrays are held by reference, and each must have at least NP entries;
            ' each population's size is the sum of its three counts at this moment.
            CurrentS = NS
            CurrentE = NE
            CurrentI = NI
            ReDim CurrentN(NP - 1)
            For i As Integer = 0 To NP - 1
                CurrentN(i) = CurrentS(i) + CurrentE(i) + CurrentI(i)
            Next
        End Sub
        Friend Sub InitializeRates(ByVal Death As Double, ByVal Exposure As Double, ByVal Infectious As Double, ByVal Beta As Double, ByVal CarryingCapacity As Double, ByVal GrowthRate As Double, ByVal DistanceKappa As Double)
            RDeath = Death
            RExposure = Exposure
            RInfection = Infectious
            RBeta = Beta
            CCK = CarryingCapacity
            r0 = GrowthRate
            Kappa = DistanceKappa
        End Sub
        Friend Sub SetNStages(ByVal StagesE As Integer, ByVal StagesI As Integer)
            EStages = StagesE
            IStages = StagesI
        End Sub
        ''' <summary>
        ''' FileMode.Create overwrites any existing file; Calculate2 writes the parameters here and
        ''' closes the writer after its loop.
        ''' </summary>
        Friend Sub InitializeDebug(ByVal DebugFile As String)
            bWriteDebug = True
            DebugFS = New FileStream(DebugFile, FileMode.Create)
            DebugSW = New StreamWriter(DebugFS)
        End Sub
        Friend Sub SetOutputFile(ByVal FilePath As String)
            sOutFile = FilePath
        End Sub
        ''' <summary>
        ''' These properties return the class's own arrays rather than copies, so a caller sees
        ''' later writes by Calculate2.
        ''' </summary>
        Friend ReadOnly Property SimulationTimeSeriesS() As Integer(,)
            Get
                Return TimeSeriesS
            End Get
        End Property
        Friend ReadOnly Property SimulationTimeSeriesE() As Integer(,)
            Get
                Return TimeSeriesE
            End Get
        End Property
        Friend ReadOnly Property SimulationTimeSeriesI() As Integer(,)
            Get
                Return TimeSeriesI
            End Get
        End Property
        Friend ReadOnly Property SimulationTimeSeriesN() As Integer(,)
            Get
                Return TimeSeriesN
            End Get
        End Property
        Friend ReadOnly Property SimulationTimeSeriesT() As Double()
            Get
                Return TimeSeriesT
            End Get
        End Property
        Friend ReadOnly Property SimulationTimeSeriesPersistence() As Byte(,)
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
        Friend Function Calculate2() As Long
            Dim k As Integer = 0
            Dim currTime As Double
            Dim r As Math.Exponential = New Math.Exponential(1)
            Dim Cum() As Double
            Dim tElapsed As Double
            Dim i As Integer = 0, j As Integer, m As Integer = 0, n As Integer
            Dim SI, ID As Double
            Dim rTot As Double
            Dim cnt As Long
            Dim sTemp As String = ""
            Dim nextEvent As Double
            Dim ESTO(,) As Integer
            Dim ISTO(,) As Integer
            cnt = 0
            ' All starting exposed and infectious individuals go into stage 0, so each begins its
            ' whole staged period.
            ReDim ESTO(NP - 1, EStages - 1)
            ReDim ISTO(NP - 1, IStages - 1)
            For n = 0 To NP - 1
                TimeSeriesS(n, 0) = CurrentS(n)
                TimeSeriesE(n, 0) = CurrentE(n)
                TimeSeriesI(n, 0) = CurrentI(n)
                TimeSeriesN(n, 0) = CurrentS(n) + CurrentE(n) + CurrentI(n)
                ESTO(n, 0) = CurrentE(n)
                ISTO(n, 0) = CurrentI(n)
            Next
            TimeToFirstFadeout = -1
            TimeToExtinction = -1
            MaxI = 0
            TimeToMaxI = 0
            ' n equals NP here, left over from the loop above, so lEvents is 5*NP + 2*EStages*NP +
            ' 2*IStages*NP; NP 2, EStages 3 and IStages 1 give 10 + 12 + 4 = 26.
            Dim lEvents As Integer = 5 * n + EStages * 2 * n + IStages * 2 * n
            Dim Rates() As Double
            ReDim Rates(lEvents - 1)
            If bWriteDebug Then
                DebugSW.WriteLine("PARAMETERS AND INITIAL CONDITIONS")
                DebugSW.WriteLine("")
                DebugSW.WriteLine("R0: " & r0)
                DebugSW.WriteLine("Death rate: " & RDeath)
                DebugSW.WriteLine("Beta rate: " & RBeta)
                DebugSW.WriteLine("Exp rate: " & RExposure)
                DebugSW.WriteLine("Inf rate: " & RInfection)
                sTemp = CurrentS(0)
                For n = 1 To NP - 1
                    sTemp = sTemp & ", " & CurrentS(n)
                Next
                DebugSW.WriteLine("Start S: " & sTemp)
                sTemp = CurrentE(0)
                For n = 1 To NP - 1
                    sTemp = sTemp & ", " & CurrentE(n)
                Next
                DebugSW.WriteLine("Start E: " & sTemp)
                sTemp = CurrentI(0)
                For n = 1 To NP - 1
                    sTemp = sTemp & ", " & CurrentI(n)
                Next
                DebugSW.WriteLine("Start I: " & sTemp)
                DebugSW.WriteLine("K: " & CCK)
                DebugSW.WriteLine("Kappa: " & Kappa)
                DebugSW.WriteLine("Sim duration: " & SimEndTime)
                DebugSW.WriteLine("Sim time step duration: " & SimStepTime)
                DebugSW.WriteLine("Sim time steps: " & TimeSeriesSteps)
                DebugSW.WriteLine("E Stages: " & EStages)
                DebugSW.WriteLine("I Stages: " & IStages)
                DebugSW.WriteLine("")
                DebugSW.Flush()
            End If
            Try
                Do While currTime <= SimEndTime
                    '  Calculate demographic rates for all N populations
                    For n = 0 To NP - 1
                        RBirth(n) = CalculateBirthRate(CurrentN(n), CCK)
                    Next
                    ' Birth events
                    i = 0
                    For n = 0 To NP - 1
                        Rates(i) = RBirth(n) * CurrentN(n)
                        i += 1
                    Next
                    ' Susceptible death events
                    For n = 0 To NP - 1
                        Rates(i) = CurrentS(n) * RDeath
                        i += 1
                    Next
                    ' Susceptible infection events
                    For n = 0 To NP - 1
                        Rates(i) = RBeta * CurrentS(n) * CurrentI(n)
                        i += 1
                    Next
                    ' E to +1 state in local population n
                    For n = 0 To NP - 1
                        For m = 0 To EStages - 1
                            ' Each stage runs at EStages times the base rate, so the whole exposed
                            ' period, a sum of EStages exponential waits, keeps mean 1/RExposure:
                            ' RExposure 0.2 with 4 stages gives 1.25 per stage and 5 in total.
                            Rates(i) = RExposure * EStages * ESTO(n, m)
                            i += 1
                        Next
                    Next
                    ' E death events
                    For n = 0 To NP - 1
                        For m = 0 To EStages - 1
                            Rates(i) = RDeath * ESTO(n, m)
                            i += 1
                        Next
                    Next
                    ' I to +1 state in local population n
                    For n = 0 To NP - 1
                        For m = 0 To IStages - 1
                            ' Same scaling for infectious stages, keeping the mean infectious
                            ' period at 1/RInfection for any IStages.
                            Rates(i) = RInfection * IStages * ISTO(n, m)
                            i += 1
                        Next
                    Next
                    ' I death events
                    For n = 0 To NP - 1
                        For m = 0 To IStages - 1
                            Rates(i) = RDeath * ISTO(n, m)
                            i += 1
                        Next
                    Next
                    ' Summarize reaction rates
                    rTot = 0
                    For j = 0 To lEvents - 1
                        rTot += Rates(j)
                    Next
                    ' A zero total means no event can happen, e.g. every population is empty, and
                    ' the normalizing division below would give NaN, so the run ends here.
                    If rTot = 0 Then
                        Exit Do
                    End If
                    ' Calculate normalized reaction rate probabilities
                    For j = 0 To lEvents - 1
                        Rates(j) /= rTot
                    Next

                    ' Calculate cumulative reaction intervals
                    ReDim Cum(lEvents - 1)
                    ' Cum(j) is the upper edge of event j's slice of [0,1]; rates 2, 1 and 1 give
                    ' edges 0.5, 0.75 and 1.
                    Cum(0) = Rates(0)
                    For j = 1 To lEvents - 1
                        Cum(j) = Cum(j - 1) + Rates(j)
                    Next

                    ' Calculate the next event time from an exponential distribution with a mean value of 1/rTot
                    nextEvent = r.NextValue(1 / rTot)

                    ' Advance to the next event
                    currTime += nextEvent
                    ' Int(currTime / SimStepTime) is the series column for the current time;
                    ' stopping once it passes TimeSeriesSteps keeps it inside the arrays, e.g.
                    ' step 0.5 with 20 steps stops at currTime 10.5 or later.
                    If Int(currTime / SimStepTime) > TimeSeriesSteps Then
                        Exit Do
                    End If
                Loop
                If bWriteDebug Then
                    DebugSW.WriteLine("")
                    DebugSW.WriteLine("Time,S,E,I,N")
                    For i = 0 To TimeSeriesSteps
                    Next
                    DebugSW.Flush()
                    DebugSW.Close()
                    DebugSW = Nothing
                    DebugFS.Close()
                    DebugFS = Nothing
                End If

                If sOutFile <> "" Then
                    'Write to CSV
                    Dim fs As New FileStream(sOutFile, FileMode.Create)
                    Dim sw As New StreamWriter(fs)
                    sw.WriteLine("Time,S,E,I,N")
                    For i = 0 To TimeSeriesSteps
                    Next
                    sw.Flush()
                    sw.Close()
                    sw = Nothing
                    fs.Close()
                    fs = Nothing
                End If
                Calculate2 = cnt
            Catch ex As Exception
                ' An exception skips all later steps, including the return assignment, so the
                ' function then returns 0.
                Initialization.ShowErrorMessage(ex)
            End Try
        End Function
        ''' <summary>
        ''' Per-capita birth rate chosen so births minus RDeath give logistic growth r0*(1 - N/K);
        ''' at N = K births equal deaths. r0 0.5, K 100, N 50 and RDeath 0.1 give 0.35, and above K
        ''' the rate drops below RDeath.
        ''' </summary>
        Private Function CalculateBirthRate(ByVal N As Double, ByVal K As Double) As Double
            CalculateBirthRate = r0 * (1 - (N / K)) + RDeath
        End Function
    End Class
End Namespace
