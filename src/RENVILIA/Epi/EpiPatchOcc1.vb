' Simulates infection spreading across a set of patches over discrete time steps, then compares
' the simulated detections with observed occupancy. SetParameters and SetOutput configure the run,
' and SetPopulationData or SetPopulationData2 load patch coordinates, sizes, trickle distances
' and, for the first, observed occupancy into fields shared by every later call. Calculate, called
' directly or through DoSimulation, fills the infection, pressure and detection arrays and their
' totals from those fields, and DoSimulation then scores the fit into FM. WriteSimulatedData and
' WriteSummaryStats write CSV files named from the output folder, the prefix and the shared
' OutputUID counter. Every caught exception sets bFatalError, after which both writers return
' without writing.
Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports System.IO
Imports System.Runtime.InteropServices

Namespace RENVILIA.Epi

    ''' <summary>
    ''' One instance holds one loaded data set. SetParameters can be called again between runs, and
    ''' each Calculate then reuses the same patch arrays with the new values.
    ''' </summary>
    Friend Class EpiPatchOcc1
        Inherits BTProgressMonitor

        ''' <summary>
        ''' PID, PName, PopLocs and DistE are indexed by patch row 0..nv-1, in the order the rows
        ''' appear in the population file.
        ''' </summary>
        Private PID() As Integer
        Private PName() As String
        ''' <summary>
        ''' Column 0 holds the x coordinate and column 1 the y coordinate, taken from fields 2 and 3
        ''' of a population row.
        ''' </summary>
        Private PopLocs(,) As Double
        ''' <summary>
        ''' Observed occupancy, 0 or 1 per patch and time step. It is only sized and filled by
        ''' SetPopulationData.
        ''' </summary>
        Private Occ(,) As Integer
        Private SimOcc(,) As Integer
        ''' <summary>
        ''' Patch size per patch and time step, read from field 7 onward of the population file.
        ''' Time steps with no column stay 0.
        ''' </summary>
        Private Size(,) As Double
        ''' <summary>
        ''' Infection pressure per patch and time step. The chance of infection is 1 - exp(-cm), and
        ''' column 0 is never computed, so it stays 0.
        ''' </summary>
        Private cm(,) As Double
        ''' <summary>
        ''' Infection state per patch and time step, 0 or 1. After Calculate, column 0 holds the
        ''' final step of the warm-up pass.
        ''' </summary>
        Private infm(,) As Double
        Private expm(,) As Double
        Private Dist(,) As Double
        ''' <summary>
        ''' Per-patch distance used by the trickle term tau * exp(-mu * DistE) in models D2 and D3,
        ''' read from field 6.
        ''' </summary>
        Private DistE() As Double
        Private dBeta As Double
        Private dDelta As Double
        Private dKappa As Double
        Private dPsi As Double
        Private dMu As Double
        Private dPhi As Double
        Private dGamma1 As Double
        Private dGamma2 As Double
        Private dGamma3 As Double
        Private dRho As Double
        Private dTau As Double
        ''' <summary>
        ''' Six fit values reported as FIT1..FIT6. DoSimulation fills the first two.
        ''' </summary>
        Private FM(5) As Double
        Private SSVals() As Double
        ''' <summary>
        ''' Number of patches, set by the count of data rows in the population file.
        ''' </summary>
        Private nv As Integer
        ''' <summary>
        ''' Number of time steps, taken from the TimeSteps argument rather than from the file.
        ''' </summary>
        Private nt As Integer
        Private nb As Integer
        Private InitInfections As Integer
        ''' <summary>
        ''' Count of occupied patch-time cells in Occ.
        ''' </summary>
        Private ObsSumOcc As Integer
        ''' <summary>
        ''' Count of detected patch-time cells in SimOcc after the last Calculate.
        ''' </summary>
        Private SimSumOcc As Integer
        Private OSumV() As Integer
        Private OSumT() As Integer
        Private MaxDistance As Double
        Private DM() As Double
        Private NNVO As Double
        Private NNTO As Double
        Private SumT() As Integer
        Private SumV() As Integer
        Private bFatalError As Boolean = False

        Private sOutFolder As String = ""
        Private sOutPrefix As String = ""
        ''' <summary>
        ''' Iteration number used in output file names and in the ITER column. Only
        ''' WriteSimulatedData advances it.
        ''' </summary>
        Private OutputUID As Integer = 1

        Private bWriteDebug As Boolean = False
        Private bWriteSummary As Boolean = False
        ''' <summary>
        ''' Class-level streams used by Close. The write methods declare local streams with the same
        ''' names, which hide these.
        ''' </summary>
        Private FSS As FileStream
        Private SWS As StreamWriter

        Friend Sub New()

        End Sub

        ''' <summary>
        ''' Values take effect on the next Calculate. WriteSummaryStats writes the eleven model
        ''' values back in the same order as its header. The burn-in value is kept in nb.
        ''' </summary>
        Friend Sub SetParameters(ByVal beta As Double, ByVal delta As Double, _
            ByVal kappa As Double, ByVal psi As Double, ByVal mu As Double, _
            ByVal phi As Double, ByVal gamma1 As Double, ByVal gamma2 As Double, _
            ByVal gamma3 As Double, ByVal rho As Double, ByVal tau As Double, ByVal burnin As Integer)

            dBeta = beta
            dDelta = delta

            dKappa = kappa
            dPsi = psi
            dMu = mu
            dPhi = phi

            dGamma1 = gamma1
            dGamma2 = gamma2
            dGamma3 = gamma3
            dRho = rho
            dTau = tau

            nb = burnin

        End Sub

        ''' <summary>
        ''' The flag is only stored and returned here.
        ''' </summary>
        Friend Property WriteDebugFile() As Boolean
            Set(ByVal iVal As Boolean)
                bWriteDebug = iVal
            End Set
            Get
                Return (bWriteDebug)
            End Get
        End Property

        ''' <summary>
        ''' The number of distinct patches Calculate infects at time 0, from 0 to the patch count.
        ''' </summary>
        Friend WriteOnly Property InitialInfections() As Integer
            Set(ByVal iVal As Integer)
                InitInfections = iVal
            End Set
        End Property

        Friend Sub SetOutput(ByVal OutputFolder As String, _
            ByVal OutputPrefix As String)

            sOutFolder = OutputFolder
            sOutPrefix = OutputPrefix

        End Sub

        ''' <summary>
        ''' Becomes True after any exception caught by a loader, Calculate or a writer. Nothing in
        ''' this class resets it.
        ''' </summary>
        Friend ReadOnly Property ErrorCondition() As Boolean
            Get
                ErrorCondition = bFatalError
            End Get
        End Property

        ''' <summary>
        ''' Returns the array reference itself, so a caller that changes its elements changes the
        ''' object's array. The same holds for the other vector properties below.
        ''' </summary>
        Friend ReadOnly Property DistanceMetricComponents() As Double()
            Get
                Return (SSVals)
            End Get
        End Property

        ''' <summary>
        ''' MetricNumber is 1-based. For example, 1 returns FM(0) and 6 returns FM(5); numbers above
        ''' 6 return -999.
        ''' </summary>
        Friend Function DistanceMetric(ByVal MetricNumber As Integer) As Double
            If (MetricNumber - 1) <= FM.GetUpperBound(0) Then
                Return (FM(MetricNumber - 1))
            Else
                Return (-999)
            End If
        End Function

        Friend ReadOnly Property SumOccupancyObserved() As Integer
            Get
                Return (ObsSumOcc)
            End Get
        End Property

        Friend ReadOnly Property SumOccupancySimulated() As Integer
            Get
                Return (SimSumOcc)
            End Get
        End Property

        Friend ReadOnly Property TrickleDistanceVector() As Double()
            Get
                Return (DistE)
            End Get
        End Property

        Friend ReadOnly Property SumTVector() As Integer()
            Get
                Return (SumT)
            End Get
        End Property

        Friend ReadOnly Property SumVVector() As Integer()
            Get
                Return (SumV)
            End Get
        End Property

        ''' <summary>
        ''' Loads the population file into the patch arrays, builds the distance matrix, then marks
        ''' observed occupancy. It must run before Calculate, because nv, nt, Size, Dist and DistE
        ''' all come from here.
        ''' </summary>
        Friend Sub SetPopulationData(ByVal FilePopulation As String, _
            ByVal FileOccupancy As String, ByVal TimeSteps As Integer)

            Try

                Dim FS As FileStream
                Dim i As Integer
                Dim sLine As String = ""
                Dim sVals() As String
                Dim t As Integer
                Dim SR As StreamReader

                ' Test for existence of files before proceeding
                nt = TimeSteps
                ' If the population file is missing, only a message box is shown. bFatalError
                ' stays False and the patch arrays keep their earlier contents.
                If File.Exists(FilePopulation) Then

                    FS = New FileStream(FilePopulation, FileMode.Open)
                    SR = New StreamReader(FS)

                    ' Discards the header line. Every following line, blank lines included, counts
                    ' as a patch row.
                    SR.ReadLine()
                    nv = 0
                    ' The buffer has indices 0..1000, so it holds at most 1001 data rows. A
                    ' further row throws, and the outer Catch sets bFatalError.
                    Dim sData(1000) As String
                    Try
                        While Not SR.EndOfStream
                            sData(nv) = SR.ReadLine
                            nv += 1
                        End While
                    Finally
                        SR.Close()
                        SR = Nothing
                        FS.Close()
                        FS = Nothing
                    End Try

                    ' With nt time steps, Size has columns 0..nt-1. A row with more than nt size
                    ' columns throws on the Size assignment, while fewer columns leave the later
                    ' steps at 0.
                    ReDim PID(nv - 1)
                    ReDim PName(nv - 1)
                    ReDim PopLocs(nv - 1, 1)
                    ReDim Size(nv - 1, nt - 1)

                    ReDim DistE(nv - 1)
                    For i = 0 To nv - 1
                        sLine = sData(i)
                        ' The split is a plain comma split, so no field, patch names included, may
                        ' contain a comma. Fields 4 and 5 are not read.
                        sVals = sLine.Split(",")
                        PID(i) = CInt(sVals(0))
                        PName(i) = sVals(1)
                        PopLocs(i, 0) = CDbl(sVals(2))
                        PopLocs(i, 1) = CDbl(sVals(3))
                        DistE(i) = CDbl(sVals(6))
                        ' Column 7 fills time index 0. Each further column moves one step
                        ' later.
                        For t = 7 To sVals.GetUpperBound(0)
                            Size(i, t - 7) = CDbl(sVals(t))
                        Next
                    Next

                    ' Calculate distance matrix
                    MaxDistance = 0
                    ' Dist is a square matrix indexed by two patch rows, built from PopLocs.
                    ' MaxDistance becomes its largest entry.
                    Dist = EpiFunctions.CalcDistanceMatrix(PopLocs, 0.001)
                    For i = 0 To Dist.GetUpperBound(0)
                        For t = 0 To Dist.GetUpperBound(1)
                            If Dist(i, t) > MaxDistance Then MaxDistance = Dist(i, t)
                        Next
                    Next

                    ' Read in occupancy information if available
                    Dim sVals2() As String, bMatchFound As Boolean
                    ' Occ is sized even when the occupancy file is absent, so it is all zeros in
                    ' that case.
                    ReDim Occ(nv - 1, nt - 1)
                    If File.Exists(FileOccupancy) Then
                        FS = New FileStream(FileOccupancy, FileMode.Open)
                        SR = New StreamReader(FS)
                        Try
                        SR.ReadLine()
                        While Not SR.EndOfStream
                            sLine = SR.ReadLine()
                            sVals2 = sLine.Split(",")
                            ' A record must have exactly two fields, a 1-based time step and a
                            ' patch name. Any other shape is logged and skipped.
                            If sVals2.GetUpperBound(0) = 1 Then
                                bMatchFound = False
                                For t = 0 To nv - 1
                                    If PName(t) = sVals2(1) Then
                                        ' The time step converts to a 0-based column. For example,
                                        ' the record "3,PondA" sets Occ(row of PondA, 2) = 1. A
                                        ' repeated record only sets the same 1 again, and a time
                                        ' step outside 1..nt throws.
                                        Occ(t, CInt(sVals2(0)) - 1) = 1
                                        bMatchFound = True
                                        Exit For
                                    End If
                                Next
                                ' Names are matched exactly against PName, and the first matching
                                ' row wins. A name with no match is logged but does not stop the
                                ' load.
                                If Not bMatchFound Then
                                    MsgLog.AddMessage("Failed to match a population name (" & sVals2(1) & "), occupancy may be incorrect", _
                                        SEMessageType.mtError)
                                End If
                            Else
                                MsgLog.AddMessage("Failed to interpret an occupancy record, occupancy may be incorrect: " & sLine, _
                                    SEMessageType.mtError)
                            End If
                        End While
                        Finally
                        SR.Close()
                        SR = Nothing
                        FS.Close()
                        FS = Nothing
                        End Try
                    End If

                    ' Counts occupied cells. For example, 3 patches occupied in 2 steps each give
                    ' 6.
                    ObsSumOcc = 0
                    For i = 0 To nv - 1
                        For t = 0 To nt - 1
                            ObsSumOcc += Occ(i, t)
                        Next
                    Next

                Else
                    MsgBox("Error: file does not exist: " & FilePopulation)
                End If

            Catch ex As Exception
                ' Any conversion or index failure in either file ends the load and sets the error
                ' flag, which leaves the arrays partly filled.
                bFatalError = True
                ShowErrorMessage(ex)
            End Try

        End Sub

        ''' <summary>
        ''' Same as SetPopulationData but reads no occupancy file. More than nt size columns raise
        ''' an exception.
        ''' </summary>
        Friend Sub SetPopulationData2(ByVal FilePopulation As String, _
            ByVal TimeSteps As Integer)

            Try

                Dim FS As FileStream
                Dim i As Integer
                Dim sLine As String = ""
                Dim sVals() As String
                Dim t As Integer
                Dim SR As StreamReader

                nt = TimeSteps
                ' Unlike SetPopulationData, this leaves Occ and ObsSumOcc as they were, so after
                ' this call alone Occ is still Nothing.
                If File.Exists(FilePopulation) Then

                    FS = New FileStream(FilePopulation, FileMode.Open)
                    SR = New StreamReader(FS)

                    SR.ReadLine()
                    nv = 0
                    Dim sData(1000) As String
                    Try
                        While Not SR.EndOfStream
                            sData(nv) = SR.ReadLine
                            nv += 1
                        End While
                    Finally
                        SR.Close()
                        SR = Nothing
                        FS.Close()
                        FS = Nothing
                    End Try

                    ReDim PID(nv - 1)
                    ReDim PName(nv - 1)
                    ReDim PopLocs(nv - 1, 1)
                    ReDim Size(nv - 1, nt - 1)
                    ReDim DistE(nv - 1)
                    For i = 0 To nv - 1
                        sLine = sData(i)
                        sVals = sLine.Split(",")
                        PID(i) = CInt(sVals(0))
                        PName(i) = sVals(1)
                        PopLocs(i, 0) = CDbl(sVals(2))
                        PopLocs(i, 1) = CDbl(sVals(3))
                        DistE(i) = CDbl(sVals(6))
                        For t = 7 To sVals.GetUpperBound(0)
                            Size(i, t - 7) = CDbl(sVals(t))
                        Next
                    Next

                    ' Calculate distance matrix
                    MaxDistance = 0
                    Dist = EpiFunctions.CalcDistanceMatrix(PopLocs, 0.001)
                    For i = 0 To Dist.GetUpperBound(0)
                        For t = 0 To Dist.GetUpperBound(1)
                            If Dist(i, t) > MaxDistance Then MaxDistance = Dist(i, t)
                        Next
                    Next

                Else
                    MsgBox("Error: file does not exist: " & FilePopulation)
                End If

            Catch ex As Exception
                bFatalError = True
                ShowErrorMessage(ex)
            End Try

        End Sub

        ''' <summary>
        ''' One run for EpiPatchOccSimController with the values of the last SetParameters. D3 is
        ''' the one model that uses every parameter the controller samples (psi and the trickle
        ''' term tau * exp(-mu * DistE)). FM(0) and FM(1) take the sums of squares between observed
        ''' and simulated occupancy summed per patch and per time step; the other four stay 0.
        ''' </summary>
        Friend Sub DoSimulation()
            Calculate("D3")
            ' The fit compares Occ with SimOcc, so Occ must already have been filled by
            ' SetPopulationData.
            Dim SS As New BinaryArrayPairSumsOfSquares2(Occ, SimOcc)
            FM(0) = SS.SumsOfSquaresRows
            FM(1) = SS.SumsOfSquaresCols
        End Sub

        ''' <summary>
        ''' Unknown model names skip the dynamics entirely, leaving only the seeded column 0 and no
        ''' pressure. Each named model runs two passes. The first uses patch sizes fixed at time
        ''' column 1, and its last step becomes the starting state for the second, which uses the
        ''' size at the previous step. nt must be at least 2, because the first pass reads Size
        ''' column 1.
        ''' </summary>
        Friend Sub Calculate(ByVal sModel As String)
            ' Simulates the spread of infection in a metapopulation
            ' subject to either reservoir dynamics or critical community size dynamics

            Try

                Dim Force As Double
                Dim ib As Integer
                Dim iSpatialV As Integer
                Dim iSpatialW As Integer
                Dim iTemporal As Integer

                ' ReDim zeroes SimOcc, cm and infm, so nothing from an earlier run carries over.
                ReDim SimOcc(nv - 1, nt - 1)

                ReDim cm(nv - 1, nt - 1)
                ReDim infm(nv - 1, nt - 1)

                ' Draws patches until InitInfections distinct ones are marked at time 0, since
                ' drawing a patch that is already marked does not count. The loop therefore ends
                ' only when InitInfections is between 0 and nv.
                Do While ib <> InitInfections
                    iSpatialV = CInt(Int(G_MASTER_RANDOM.NextDouble * nv))
                    ' Keeps the index within 0..nv-1 in case the scaled draw reaches nv.
                    If iSpatialV = nv Then iSpatialV = nv - 1
                    If infm(iSpatialV, 0) = 0 Then
                        infm(iSpatialV, 0) = 1
                        ib += 1
                    End If
                Loop

                ' R models add a constant trickle tau, and D models add tau * exp(-mu * DistE).
                ' Models ending in 3 also scale each neighbour term by 1 - exp(-psi * size of the
                ' receiving patch).
                Select Case sModel
                    Case "R2"
                        For iTemporal = 1 To nt - 1
                            For iSpatialV = 0 To nv - 1
                                Force = 0
                                For iSpatialW = 0 To nv - 1
                                    ' Sums the contributions of patches infected at the previous
                                    ' step, each decaying with distance as exp(-kappa * d). A
                                    ' patch is not kept infected on its own, so its state at each
                                    ' step is drawn afresh from this pressure.
                                    Force += infm(iSpatialW, iTemporal - 1) * _
                                        Math.Exp(-dKappa * Dist(iSpatialV, iSpatialW))
                                Next
                                ' Pressure is beta times a size factor times Force, plus the
                                ' trickle. Larger patches approach the full beta, and a size of 0
                                ' leaves only the trickle.
                                cm(iSpatialV, iTemporal) = dBeta * (1 - Math.Exp(-dDelta * Size(iSpatialV, 1))) * _
                                    Force + dTau
                                ' For example, beta = 1, a size factor near 1, one infected
                                ' neighbour at d = 2 with kappa = 0.5, and tau = 0 give cm =
                                ' exp(-1) ≈ 0.368, so the patch is infected if the draw is at most
                                ' 1 - exp(-0.368) ≈ 0.31.
                                If G_MASTER_RANDOM.NextDouble <= _
                                    (1 - Math.Exp(-cm(iSpatialV, iTemporal))) Then
                                    infm(iSpatialV, iTemporal) = 1
                                End If
                            Next
                        Next
                        ' The warm-up's final state seeds the second pass, so the random seeds
                        ' drawn above only shape the result through the warm-up.
                        For iSpatialV = 0 To nv - 1
                            infm(iSpatialV, 0) = infm(iSpatialV, nt - 1)
                        Next
                        ' Clearing cm and columns 1..nt-1 of infm makes the second pass start from
                        ' the carried-over column 0 alone.
                        ReDim cm(nv - 1, nt - 1)
                        For iTemporal = 1 To nt - 1
                            For iSpatialV = 0 To nv - 1
                                infm(iSpatialV, iTemporal) = 0
                            Next
                        Next
                        For iTemporal = 1 To nt - 1
                            For iSpatialV = 0 To nv - 1
                                Force = 0
                                For iSpatialW = 0 To nv - 1
                                    Force += infm(iSpatialW, iTemporal - 1) * _
                                        Math.Exp(-dKappa * Dist(iSpatialV, iSpatialW))
                                Next
                                ' In the second pass the size factor follows the data over time,
                                ' using the size at the step before the one being simulated.
                                cm(iSpatialV, iTemporal) = dBeta * (1 - Math.Exp(-dDelta * Size(iSpatialV, iTemporal - 1))) * _
                                    Force + dTau
                                If G_MASTER_RANDOM.NextDouble <= _
                                    (1 - Math.Exp(-cm(iSpatialV, iTemporal))) Then
                                    infm(iSpatialV, iTemporal) = 1
                                End If
                            Next
                        Next
                    Case "D2"
                        For iTemporal = 1 To nt - 1
                            For iSpatialV = 0 To nv - 1
                                Force = 0
                                For iSpatialW = 0 To nv - 1
                                    Force += infm(iSpatialW, iTemporal - 1) * _
                                        Math.Exp(-dKappa * Dist(iSpatialV, iSpatialW))
                                Next
                                ' The trickle term falls off with the patch's own DistE,
                                ' independent of other patches.
                                cm(iSpatialV, iTemporal) = dBeta * (1 - Math.Exp(-dDelta * Size(iSpatialV, 1))) * _
                                    Force + dTau * Math.Exp(-dMu * DistE(iSpatialV))
                                If G_MASTER_RANDOM.NextDouble <= _
                                    (1 - Math.Exp(-cm(iSpatialV, iTemporal))) Then
                                    infm(iSpatialV, iTemporal) = 1
                                End If
                            Next
                        Next
                        For iSpatialV = 0 To nv - 1
                            infm(iSpatialV, 0) = infm(iSpatialV, nt - 1)
                        Next
                        ReDim cm(nv - 1, nt - 1)
                        For iTemporal = 1 To nt - 1
                            For iSpatialV = 0 To nv - 1
                                infm(iSpatialV, iTemporal) = 0
                            Next
                        Next
                        For iTemporal = 1 To nt - 1
                            For iSpatialV = 0 To nv - 1
                                Force = 0
                                For iSpatialW = 0 To nv - 1
                                    Force += infm(iSpatialW, iTemporal - 1) * _
                                        Math.Exp(-dKappa * Dist(iSpatialV, iSpatialW))
                                Next
                                cm(iSpatialV, iTemporal) = dBeta * (1 - Math.Exp(-dDelta * Size(iSpatialV, iTemporal - 1))) * _
                                    Force + dTau * Math.Exp(-dMu * DistE(iSpatialV))
                                If G_MASTER_RANDOM.NextDouble <= _
                                    (1 - Math.Exp(-cm(iSpatialV, iTemporal))) Then
                                    infm(iSpatialV, iTemporal) = 1
                                End If
                            Next
                        Next
                    Case "R3"
                        For iTemporal = 1 To nt - 1
                            For iSpatialV = 0 To nv - 1
                                Force = 0
                                For iSpatialW = 0 To nv - 1
                                    ' The psi factor depends only on the receiving patch, so it
                                    ' scales the whole sum by the same amount.
                                    Force += infm(iSpatialW, iTemporal - 1) * _
                                        Math.Exp(-dKappa * Dist(iSpatialV, iSpatialW)) * _
                                        (1 - Math.Exp(-dPsi * Size(iSpatialV, 1)))
                                Next
                                cm(iSpatialV, iTemporal) = dBeta * (1 - Math.Exp(-dDelta * Size(iSpatialV, 1))) * _
                                    Force + dTau
                                If G_MASTER_RANDOM.NextDouble <= _
                                    (1 - Math.Exp(-cm(iSpatialV, iTemporal))) Then
                                    infm(iSpatialV, iTemporal) = 1
                                End If
                            Next
                        Next
                        For iSpatialV = 0 To nv - 1
                            infm(iSpatialV, 0) = infm(iSpatialV, nt - 1)
                        Next
                        ReDim cm(nv - 1, nt - 1)
                        For iTemporal = 1 To nt - 1
                            For iSpatialV = 0 To nv - 1
                                infm(iSpatialV, iTemporal) = 0
                            Next
                        Next
                        For iTemporal = 1 To nt - 1
                            For iSpatialV = 0 To nv - 1
                                Force = 0
                                For iSpatialW = 0 To nv - 1
                                    Force += infm(iSpatialW, iTemporal - 1) * _
                                        Math.Exp(-dKappa * Dist(iSpatialV, iSpatialW)) * _
                                        (1 - Math.Exp(-dPsi * Size(iSpatialV, iTemporal - 1)))
                                Next
                                cm(iSpatialV, iTemporal) = dBeta * (1 - Math.Exp(-dDelta * Size(iSpatialV, iTemporal - 1))) * _
                                    Force + dTau
                                If G_MASTER_RANDOM.NextDouble <= _
                                    (1 - Math.Exp(-cm(iSpatialV, iTemporal))) Then
                                    infm(iSpatialV, iTemporal) = 1
                                End If
                            Next
                        Next
                    ' The model used by DoSimulation, combining the psi scaling with the
                    ' distance-decaying trickle.
                    Case "D3"
                        For iTemporal = 1 To nt - 1
                            For iSpatialV = 0 To nv - 1
                                Force = 0
                                For iSpatialW = 0 To nv - 1
                                    Force += infm(iSpatialW, iTemporal - 1) * _
                                        Math.Exp(-dKappa * Dist(iSpatialV, iSpatialW)) * _
                                        (1 - Math.Exp(-dPsi * Size(iSpatialV, 1)))
                                Next
                                cm(iSpatialV, iTemporal) = dBeta * (1 - Math.Exp(-dDelta * Size(iSpatialV, 1))) * _
                                    Force + dTau * Math.Exp(-dMu * DistE(iSpatialV))
                                If G_MASTER_RANDOM.NextDouble <= _
                                    (1 - Math.Exp(-cm(iSpatialV, iTemporal))) Then
                                    infm(iSpatialV, iTemporal) = 1
                                End If
                            Next
                        Next
                        For iSpatialV = 0 To nv - 1
                            infm(iSpatialV, 0) = infm(iSpatialV, nt - 1)
                        Next
                        ReDim cm(nv - 1, nt - 1)
                        For iTemporal = 1 To nt - 1
                            For iSpatialV = 0 To nv - 1
                                infm(iSpatialV, iTemporal) = 0
                            Next
                        Next
                        For iTemporal = 1 To nt - 1
                            For iSpatialV = 0 To nv - 1
                                Force = 0
                                For iSpatialW = 0 To nv - 1
                                    Force += infm(iSpatialW, iTemporal - 1) * _
                                        Math.Exp(-dKappa * Dist(iSpatialV, iSpatialW)) * _
                                        (1 - Math.Exp(-dPsi * Size(iSpatialV, iTemporal - 1)))
                                Next
                                cm(iSpatialV, iTemporal) = dBeta * (1 - Math.Exp(-dDelta * Size(iSpatialV, iTemporal - 1))) * _
                                    Force + dTau * Math.Exp(-dMu * DistE(iSpatialV))
                                If G_MASTER_RANDOM.NextDouble <= _
                                    (1 - Math.Exp(-cm(iSpatialV, iTemporal))) Then
                                    infm(iSpatialV, iTemporal) = 1
                                End If
                            Next
                        Next
                End Select

                ' Sample simulated occupancy
                For iTemporal = 0 To nt - 1
                    For iSpatialV = 0 To nv - 1
                        ' Each infected cell is detected with probability rho. With rho = 1,
                        ' SimOcc equals infm, and with rho = 0 nothing is detected.
                        If infm(iSpatialV, iTemporal) = 1 Then
                            If G_MASTER_RANDOM.NextDouble <= dRho Then
                                SimOcc(iSpatialV, iTemporal) = 1
                            End If
                        End If
                    Next
                Next

                ' SumT totals detections per time step, SumV per patch, and SimSumOcc over all
                ' cells.
                ReDim SumT(nt - 1)
                ReDim SumV(nv - 1)

                SimSumOcc = 0
                For iTemporal = 0 To nt - 1
                    For iSpatialV = 0 To nv - 1
                        SumT(iTemporal) += SimOcc(iSpatialV, iTemporal)
                        SumV(iSpatialV) += SimOcc(iSpatialV, iTemporal)
                        SimSumOcc += SimOcc(iSpatialV, iTemporal)
                    Next
                Next

            Catch ex As Exception
                ' A failure here leaves the arrays partly filled and sets the flag that stops both
                ' writers.
                bFatalError = True
                ShowErrorMessage(ex)
            End Try

        End Sub

        ''' <summary>
        ''' Writes four CSV files named folder\prefix_iterN_&lt;kind&gt;.csv, with no header. Each
        ''' holds one row per patch and one column per time step, and an existing file of the same
        ''' name is replaced.
        ''' </summary>
        Friend Sub WriteSimulatedData()
            ' Write records to CSV file storing simulated data

            If bFatalError Then Exit Sub

            ' These locals hide the class fields of the same names, so each stream here is closed
            ' within this method.
            Dim FSS As FileStream
            Dim iTemporal As Integer
            Dim iSpatialV As Integer
            Dim sLine As String = ""
            Dim SWS As StreamWriter

            Try

                ' Write simulated occupancy
                FSS = New FileStream(sOutFolder & "\" & sOutPrefix & "_iter" & _
                    CStr(OutputUID) & "_simocc.csv", FileMode.Create)
                SWS = New StreamWriter(FSS)
                For iSpatialV = 0 To nv - 1
                    sLine = CStr(SimOcc(iSpatialV, 0))
                    For iTemporal = 1 To nt - 1
                        sLine &= "," & CStr(SimOcc(iSpatialV, iTemporal))
                    Next
                    SWS.WriteLine(sLine)
                Next
                SWS.Close()
                SWS = Nothing
                FSS.Close()
                FSS = Nothing

                ' Write simulated prevalence
                FSS = New FileStream(sOutFolder & "\" & sOutPrefix & "_iter" & _
                    CStr(OutputUID) & "_infm.csv", FileMode.Create)
                SWS = New StreamWriter(FSS)
                For iSpatialV = 0 To nv - 1
                    sLine = CStr(infm(iSpatialV, 0))
                    For iTemporal = 1 To nt - 1
                        sLine &= "," & CStr(infm(iSpatialV, iTemporal))
                    Next
                    SWS.WriteLine(sLine)
                Next
                SWS.Close()
                SWS = Nothing
                FSS.Close()
                FSS = Nothing

                ' Write simulated exposure
                If expm IsNot Nothing Then
                    ' The exposure file is written only when expm has been allocated.
                    FSS = New FileStream(sOutFolder & "\" & sOutPrefix & "_iter" & _
                        CStr(OutputUID) & "_expm.csv", FileMode.Create)
                    SWS = New StreamWriter(FSS)
                    For iSpatialV = 0 To nv - 1
                        sLine = CStr(expm(iSpatialV, 0))
                        For iTemporal = 1 To nt - 1
                            sLine &= "," & CStr(expm(iSpatialV, iTemporal))
                        Next
                        SWS.WriteLine(sLine)
                    Next
                    SWS.Close()
                    SWS = Nothing
                    FSS.Close()
                    FSS = Nothing
                End If

                'Write simulated infection probabilities
                FSS = New FileStream(sOutFolder & "\" & sOutPrefix & "_iter" & _
                    CStr(OutputUID) & "_cm.csv", FileMode.Create)
                SWS = New StreamWriter(FSS)
                For iSpatialV = 0 To nv - 1
                    ' Pressure is written as infection probability 1 - exp(-cm), so column 0,
                    ' which is never computed, always shows 0.
                    sLine = CStr(1 - Math.Exp(-cm(iSpatialV, 0)))
                    For iTemporal = 1 To nt - 1
                        sLine &= "," & CStr(1 - Math.Exp(-cm(iSpatialV, iTemporal)))
                    Next
                    SWS.WriteLine(sLine)
                Next
                SWS.Close()
                SWS = Nothing
                FSS.Close()
                FSS = Nothing

                ' Advanced only after all files are written, so a failure partway keeps the same
                ' number for the next attempt.
                OutputUID += 1

            Catch ex As Exception
                bFatalError = True
                ShowErrorMessage(ex)
            End Try

        End Sub

        ''' <summary>
        ''' Appends one row per call to prefix_ABC.csv. The header is written only when the file is
        ''' first created. ITER is the current OutputUID, which WriteSimulatedData advances, so this
        ''' must be called before WriteSimulatedData for ITER to match that iteration's file names.
        ''' </summary>
        Friend Sub WriteSummaryStats()

            If bFatalError Then Exit Sub

            Dim FSS As FileStream
            Dim sLine As String = ""
            Dim i As Integer
            Dim SWS As StreamWriter

            Try

                ' Write ABC file
                If File.Exists(sOutFolder & "\" & sOutPrefix & "_ABC.csv") Then
                    ' When the file exists, the new row is appended with no header check, so an
                    ' existing file must already have the same column layout.
                    FSS = New FileStream(sOutFolder & "\" & sOutPrefix & "_ABC.csv", FileMode.Append)
                    SWS = New StreamWriter(FSS)
                Else
                    FSS = New FileStream(sOutFolder & "\" & sOutPrefix & "_ABC.csv", FileMode.Create)
                    SWS = New StreamWriter(FSS)
                    sLine = ""
                    ' Builds FIT1..FIT6 from the size of FM. The header then has 20 columns: ITER,
                    ' eleven parameters, six fits, OBSPREV and SIMPREV.
                    For i = 0 To FM.GetUpperBound(0)
                        sLine &= ",FIT" & CStr(i + 1)
                    Next
                    SWS.WriteLine("ITER,BETA,DELTA,KAPPA,PSI,MU,PHI,GAMMA1,GAMMA2,GAMMA3,RHO,TAU" & sLine & ",OBSPREV,SIMPREV")
                End If

                ' Add iteration record to summary file
                sLine = ""
                For i = 0 To FM.GetUpperBound(0)
                    sLine &= "," & CStr(FM(i))
                Next
                ' Fields follow the header order. The last two are preceded by ", ", so those
                ' values carry a leading space. The burn-in value is not written.
                SWS.WriteLine(CStr(OutputUID) & "," & _
                    CStr(dBeta) & "," & _
                    CStr(dDelta) & "," & _
                    CStr(dKappa) & "," & _
                    CStr(dPsi) & "," & _
                    CStr(dMu) & "," & _
                    CStr(dPhi) & "," & _
                    CStr(dGamma1) & "," & _
                    CStr(dGamma2) & "," & _
                    CStr(dGamma3) & "," & _
                    CStr(dRho) & "," & _
                    CStr(dTau) & _
                    sLine & _
                    ", " & CStr(ObsSumOcc) & _
                    ", " & CStr(SimSumOcc))
                SWS.Flush()
                SWS.Close()
                SWS = Nothing
                FSS.Close()
                FSS = Nothing

            Catch ex As Exception
                bFatalError = True
                ShowErrorMessage(ex)
            End Try

        End Sub

        ''' <summary>
        ''' Acts only on the class-level FSS and SWS fields. Close errors are ignored.
        ''' </summary>
        Friend Sub Close()
            ' Closes file streams

            If Not SWS Is Nothing Then
                Try
                    SWS.Close()
                    SWS = Nothing
                    FSS.Close()
                    FSS = Nothing
                Catch ex As Exception

                End Try
            End If

        End Sub

    End Class

End Namespace
