' Runs repeated stochastic, event-by-event simulations of a set of spatially linked populations
' read from point features, then plots the results through R and writes them to comma-separated
' text files. Callers set the feature class, field names, rates, duration, interval and iteration
' count through the write-only properties, then call Calculate. Calculate checks the inputs, reads
' per-feature values, builds a distance-based dispersal table and fills PopData, TotalPopData and
' ExtinctionT. Plot, WriteDataPopulation and WriteDataExtinction read those arrays, and each
' returns False until a Calculate run has completed and set bHasData. Each rate may be one value
' shared by all populations or a per-feature field, and setting a carrying capacity or its field
' switches the run to the logistic death rate.
Imports GardaTia.RENVILIA.AOAnalysis
Imports GardaTia.RENVILIA.Epi
Imports GardaTia.RENVILIA.Math
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports System.IO

Namespace RENVILIA.Simulation
''' <summary>
''' Progress and status reporting go through the inherited StatusMessage and InformProgress members,
''' and all four public methods reset both in their Finally blocks.
''' </summary>
Friend Class SimMetaPopDy
    Inherits BTProgressMonitor

    'INPUT/OUTPUT PARAMETERS
    '=======================
    'INPUT FEATURE CLASS INTERFACE
    Private FCI As UTFeatureClassInterface

    'VECTORS OF LOCATION/RATE/SIZE DATA
    Private Vb As Double()
    Private Vd As Double()
    ''' <summary>
    ''' Allocated only when bLogistic is set, because the exponential branch never reads it.
    ''' </summary>
    Private VK As Double()
    ''' <summary>
    ''' Each iteration restarts every population from these sizes.
    ''' </summary>
    Private VN0 As Integer()
    Private VEm As Double()
    Private VIm As Double()

    'GENERAL CONTROL PARAMETERS
    Private Alpha As Double 'DISPERSAL KERNEL SCALING

    'FIELD NAMES
    Private FIN0 As Integer, FIB As Integer
    ''' <summary>
    ''' Column indexes found with FindField in Calculate. A result of -1 stops the run before any
    ''' data are read.
    ''' </summary>
    Private FID As Integer, FIK As Integer
    Private FIEm As Integer, FIIm As Integer
    Private FIUID As Integer

    ''' <summary>
    ''' An empty field name means the single value set through the matching rate property is used
    ''' for every population instead.
    ''' </summary>
    Private sFN0 As String = "", sFB As String = "", sFD As String = ""
    Private sFK As String = ""
    Private sFEm As String = "", sFIm As String = ""
    Private sFUID As String = ""

    'LOCATIONS/POPULATION UNIQUE ID
    Private Coords As Double(,)
    ''' <summary>
    ''' Unique ID of each population as text, in cursor order, written beside every row of the
    ''' population file.
    ''' </summary>
    Private PUID As String()

    'POPULATION GROWTH PARAMETERS
    Private b As Double 'BIRTH RATE
    Private d As Double 'DEATH RATE
    ''' <summary>
    ''' Setting it switches Calculate to the logistic branch, where per-capita death rises with
    ''' population size until it reaches the birth rate at K.
    ''' </summary>
    Private K As Double 'CARRYING CAPACITY
    Private Em As Double
    Private Im As Double
    Private N0 As Integer 'INITIAL POPULATION SIZE
    ''' <summary>
    ''' These flags record that a single value was set, so a value of zero still counts as
    ''' specified.
    ''' </summary>
    Private bHasB As Boolean = False
    Private bHasD As Boolean = False
    Private bHasN0 As Boolean = False
    Private bHasEm As Boolean = False
    Private bHasIm As Boolean = False
    Private bHasAlpha As Boolean = False

    'SIMULATION PARAMETERS
    Private duration As Double
    ''' <summary>
    ''' Length of one output slot. Calculate rounds duration down to a whole number of these.
    ''' </summary>
    Private intvl As Double
    Private Iters As Integer
    ''' <summary>
    ''' Set to True once a carrying capacity or its field is given, and never switched back to
    ''' False.
    ''' </summary>
    Private bLogistic As Boolean = False
    Private bHasData As Boolean = False
    ''' <summary>
    ''' Counts applied events across all iterations. It is not reset in Calculate, so repeated runs
    ''' on one instance add to it.
    ''' </summary>
    Private SimulatedEventCnt As Long = 0
    ''' <summary>
    ''' PopData is indexed (time slot, iteration, population) and TotalPopData is indexed (time
    ''' slot, iteration). Iteration index 0 holds the slot times rather than counts.
    ''' </summary>
    Private PopData As Double(,,), TotalPopData As Double(,)
    ''' <summary>
    ''' Holds one entry per iteration, which stays 0 for an iteration that did not go extinct within
    ''' the duration.
    ''' </summary>
    Private ExtinctionT As Double()
    ''' <summary>
    ''' Not reset in Calculate. It is compared with Iters to decide whether trailing all-zero slots
    ''' are trimmed.
    ''' </summary>
    Private ExtinctionCnt As Integer
    Private PopCnt As Integer



    Friend WriteOnly Property BirthRate() As Double
        Set(ByVal Value As Double)
            b = Value
            bHasB = True
        End Set
    End Property

    Friend WriteOnly Property DeathRate() As Double
        Set(ByVal Value As Double)
            d = Value
            bHasD = True
        End Set
    End Property

    ''' <summary>
    ''' Besides storing K, this selects the logistic model, and the same instance has no way to
    ''' deselect it.
    ''' </summary>
    Friend WriteOnly Property CarryingCapacity() As Double
        Set(ByVal Value As Double)
            K = Value
            bLogistic = True
        End Set
    End Property

    Friend WriteOnly Property EmigrationRate() As Double
        Set(ByVal Value As Double)
            Em = Value
            bHasEm = True
        End Set
    End Property

    ''' <summary>
    ''' Alpha scales distance in the exp(-Alpha*distance) dispersal weights, so larger values keep
    ''' emigrants closer to their source. Calculate refuses to run without it.
    ''' </summary>
    Friend WriteOnly Property AlphaRate() As Double
        Set(ByVal Value As Double)
            Alpha = Value
            bHasAlpha = True
        End Set
    End Property

    ''' <summary>
    ''' Must be nonzero. Calculate truncates it to a multiple of SummaryInterval.
    ''' </summary>
    Friend WriteOnly Property SimulationDuration() As Double
        Set(ByVal Value As Double)
            duration = Value
        End Set
    End Property

    Friend WriteOnly Property SummaryInterval() As Double
        Set(ByVal Value As Double)
            intvl = Value
        End Set
    End Property

    Friend WriteOnly Property InitialPopulationSize() As Integer
        Set(ByVal Value As Integer)
            N0 = Value
            bHasN0 = True
        End Set
    End Property

    ''' <summary>
    ''' Number of independent runs, which sizes ExtinctionT and the iteration dimension of the
    ''' output arrays.
    ''' </summary>
    Friend WriteOnly Property Iterations() As Integer
        Set(ByVal Value As Integer)
            Iters = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns Nothing until Calculate has completed once. After that it returns the array
    ''' Calculate filled, trimmed when every iteration went extinct.
    ''' </summary>
    Friend ReadOnly Property SimulatedData() As Double(,,)
        Get
            If (bHasData) Then
                Return PopData
            Else
                Return Nothing
            End If
        End Get
    End Property

    Friend ReadOnly Property SimulatedEventCount() As Long
        Get
            Return SimulatedEventCnt
        End Get
    End Property

    ''' <summary>
    ''' Returns the field as is, which is Nothing before Calculate has allocated it. Zero entries
    ''' mark iterations with no extinction.
    ''' </summary>
    Friend ReadOnly Property ExtinctionTimes() As Double()
        Get
            Return ExtinctionT
        End Get
    End Property

    Friend WriteOnly Property FieldN0() As String
        Set(ByVal Value As String)
            sFN0 = Value
        End Set
    End Property

    Friend WriteOnly Property FieldBirthRate() As String
        Set(ByVal Value As String)
            sFB = Value
        End Set
    End Property

    Friend WriteOnly Property FieldDeathRate() As String
        Set(ByVal Value As String)
            sFD = Value
        End Set
    End Property

    ''' <summary>
    ''' Naming a K field also switches the run to the logistic model.
    ''' </summary>
    Friend WriteOnly Property FieldK() As String
        Set(ByVal Value As String)
            sFK = Value
            bLogistic = True
        End Set
    End Property

    Friend WriteOnly Property FieldEmigrationRate() As String
        Set(ByVal Value As String)
            sFEm = Value
        End Set
    End Property

    Friend WriteOnly Property InputFeatureClassInterface() As UTFeatureClassInterface
        Set(ByVal Value As UTFeatureClassInterface)
            FCI = Value
        End Set
    End Property

    Friend WriteOnly Property FieldUID() As String
        Set(ByVal Value As String)
            sFUID = Value
        End Set
    End Property

    ''' <summary>
    ''' Checks the inputs and loads per-population values. For each iteration it then simulates one
    ''' event at a time, with the waiting time and the choice of event following from the current
    ''' rates, and records sizes per summary interval. Returns False on a failed check or a
    ''' cancellation, and True after storing results and setting bHasData.
    ''' </summary>
    Friend Function Calculate() As Boolean

        'PURPOSE: PERFROM STOCHASTIC SIMULATIONS OF A META-POPULATION 
        '         DYNAMICS MODEL


        Dim ExpDist As Exponential = New Exponential(1)
        ' CurrN holds each population's current size, and TotalCurrN is kept equal to its sum.
        ' Birth and death change both, while emigration only moves one individual between entries.
        Dim TotalCurrN As Integer, CurrN As Integer()
        Dim CurrT As Double
        ' CurrLocalT is reused: during an event it briefly holds the event type (RI Mod 3) before
        ' becoming the output slot again.
        Dim CurrLocalT As Integer, prevLocalT As Integer
        Dim IntervalCnt As Integer, EventCnt As Integer
        ' RI and idx are reused in turn as loop counter, event slot, source population and
        ' destination population, and each use overwrites the last.
        Dim skr As Integer, RI As Integer
        Dim TotalR As Double, Rates As Double(), CumulativeRates As Double()
        Dim p As Double
        Dim IR As Integer
        Dim T As Double
        Dim Dist As Double(,)
        Dim ZDist As Double(,)
        'CATALOG CLASS FOR USE AND SUBSEQUENT
        Dim pFCurs As IFeatureCursor = Nothing 'RELEASE FROM MEMORY

        ' Each check logs its problem and sets the global G_ERROR flag instead of returning at
        ' once, so all missing inputs are reported together. The single return after the checks
        ' then stops the run.
        Try
            'DATA CHECKS
            '===========
            If sFB = "" And Not bHasB Then
                MsgLog.AddMessage("The birth rate parameter has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If sFD = "" And Not bHasD Then
                MsgLog.AddMessage("The death rate parameter has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If sFEm = "" And Not bHasEm Then
                MsgLog.AddMessage("The emigration rate parameter has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If sFN0 = "" And Not bHasN0 Then
                MsgLog.AddMessage("The initial population sizes have not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If Not bHasAlpha Then
                MsgLog.AddMessage("The alpha (distance scaling) parameter has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            ' Zero serves as the unset value for duration and interval, since neither has a flag.
            If duration = 0 Then
                MsgLog.AddMessage("The duration parameter has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            If intvl = 0 Then
                MsgLog.AddMessage("The interval parameter has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If
            ' A field name takes precedence over a single value: when both are given, only the
            ' field is looked up and read.
            If sFB <> "" Then
                FIB = FCI.FeatureClass.FindField(sFB)
                If FIB = -1 Then
                    MsgLog.AddMessage("The specified birth rate field could not be located.", SEMessageType.mtError)
                    G_ERROR = True
                End If
            End If
            If sFD <> "" Then
                FID = FCI.FeatureClass.FindField(sFD)
                If FID = -1 Then
                    MsgLog.AddMessage("The specified death rate field could not be located.", SEMessageType.mtError)
                    G_ERROR = True
                End If
            End If
            If sFK <> "" Then
                FIK = FCI.FeatureClass.FindField(sFK)
                If FIK = -1 Then
                    MsgLog.AddMessage("The specified carrying capacity (K) field could not be located.", SEMessageType.mtError)
                    G_ERROR = True
                End If
            End If
            If sFN0 <> "" Then
                FIN0 = FCI.FeatureClass.FindField(sFN0)
                If FIN0 = -1 Then
                    MsgLog.AddMessage("The specified initial population size field could not be located.", SEMessageType.mtError)
                    G_ERROR = True
                End If
            End If
            If sFEm <> "" Then
                FIEm = FCI.FeatureClass.FindField(sFEm)
                If FIEm = -1 Then
                    MsgLog.AddMessage("The specified emigration rate field could not be located.", SEMessageType.mtError)
                    G_ERROR = True
                End If
            End If
            ' The unique ID field is always required and has no single-value fallback.
            If sFUID = "" Then
                MsgLog.AddMessage("The unique ID field has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            Else
                FIUID = FCI.FeatureClass.FindField(sFUID)
                If FIUID = -1 Then
                    MsgLog.AddMessage("The specified unique ID field could not be located.", SEMessageType.mtError)
                    G_ERROR = True
                End If
            End If
            ' G_ERROR is global, so a flag already set by earlier code also stops this run here.
            If G_ERROR Then Return False


            'GATHER DATA
            '===========
            PopCnt = FCI.FeatureCount

            ' All per-population arrays are sized from FeatureCount and filled by position in
            ' cursor order, so indexing relies on the cursor returning that many features.
            ReDim Coords(PopCnt - 1, 1)
            ReDim CurrN(PopCnt - 1)
            Dim NextEvent As Double()
            Dim idx As Integer
            Dim pf As IFeature = Nothing 'CREATE LOCAL OBJECT COPY OF FEATURE
            Dim pPoint As IPoint
            ReDim PUID(PopCnt - 1)
            ReDim Vb(PopCnt - 1)
            ReDim Vd(PopCnt - 1)
            ReDim VN0(PopCnt - 1)
            If bLogistic Then ReDim VK(PopCnt - 1)
            ReDim VEm(PopCnt - 1)
            ReDim VIm(PopCnt - 1)
            ReDim Rates(PopCnt - 1)
            Dim CumR(PopCnt - 1) As Double
            idx = 0
            pFCurs = FCI.GetFeatureCursor(Nothing)
            pf = pFCurs.NextFeature

            While Not pf Is Nothing
                ' The shape is used as an IPoint, which requires point features. Its X and Y feed
                ' the distance matrix.
                pPoint = pf.Shape
                Coords(idx, 0) = pPoint.X
                Coords(idx, 1) = pPoint.Y

                PUID(idx) = pf.Value(FIUID)

                If sFB = "" Then
                    Vb(idx) = b
                Else
                    Vb(idx) = pf.Value(FIB)
                End If
                If sFD = "" Then
                    Vd(idx) = d
                Else
                    Vd(idx) = pf.Value(FID)
                End If
                If sFN0 = "" Then
                    VN0(idx) = N0
                Else
                    ' CType to Integer rounds a fractional size to the nearest integer, sending
                    ' halves to the even neighbour, so 2.5 becomes 2.
                    VN0(idx) = CType(pf.Value(FIN0), Integer)
                End If
                If sFEm = "" Then
                    VEm(idx) = Em
                Else
                    VEm(idx) = pf.Value(FIEm)
                End If
                If sFIm = "" Then
                    VIm(idx) = Im
                Else
                    VIm(idx) = pf.Value(FIIm)
                End If
                ' VK is filled, and exists, only in logistic mode.
                If bLogistic Then
                    If sFK = "" Then
                        VK(idx) = K
                    Else
                        VK(idx) = pf.Value(FIK)
                    End If
                End If
                idx += 1
                pf = pFCurs.NextFeature()
            End While

            pf = Nothing
            ' The array returned by CalcDistanceMatrix replaces the one allocated here.
            ReDim Dist(PopCnt - 1, PopCnt - 1)
            Dist = EpiFunctions.CalcDistanceMatrix(Coords, 1)

            ReDim ZDist(PopCnt - 1, PopCnt - 1)
            ' Turns distances into dispersal weights exp(-Alpha*distance), which are 1 at distance
            ' 0 and fall toward 0 as distance grows.
            For idx = 0 To PopCnt - 1
                For RI = 0 To PopCnt - 1
                    ZDist(idx, RI) = System.Math.Exp(-Alpha * Dist(idx, RI))
                Next RI
            Next idx
            ' Divides each row by its sum and accumulates it in place, turning row idx into a
            ' cumulative distribution over destinations that ends at 1. Example: two patches 10
            ' apart with Alpha 0.1 give weights 1 and 0.368, summing to 1.368. Row 0 then becomes
            ' 0.731 followed by 1.0, so if the diagonal distance is zero an emigrant from patch 0
            ' lands back in patch 0 with probability 0.731.
            For idx = 0 To PopCnt - 1
                p = 0
                For RI = 0 To PopCnt - 1
                    p += ZDist(idx, RI)
                Next RI
                ZDist(idx, 0) = ZDist(idx, 0) / p
                For RI = 1 To PopCnt - 1
                    ZDist(idx, RI) = ZDist(idx, RI - 1) + ZDist(idx, RI) / p
                Next RI
            Next idx

            'SIMULATE
            'CREATE MASTER VARIABLES
            EventCnt = 4 * PopCnt
            ' Event slot 3*i is a birth, 3*i+1 a death and 3*i+2 an emigration in population i.
            ' Only the first 3*PopCnt of the 4*PopCnt slots are written. The rest stay 0 and
            ' repeat the final cumulative sum, so they cannot be chosen ahead of a real event.
            ReDim NextEvent(EventCnt - 1), CumulativeRates(EventCnt - 1)

            'GET NUMBER OF INTERVALS
            IntervalCnt = CInt(System.Math.Truncate(duration / intvl))
            ' Rounds duration down to whole intervals. For example, a duration of 10 with an
            ' interval of 3 gives 3 intervals and a duration of 9, so no event after time 9 is
            ' applied.
            duration = IntervalCnt * intvl

            ' ExtinctionT is reallocated on each run, so an iteration that never goes extinct
            ' keeps 0.
            ExtinctionT = New Double(Iters - 1) {}
            ' Time slot 0 holds the initial sizes and slots 1..IntervalCnt the recorded sizes.
            ' Iteration index 0 is a time column, so iterations use indexes 1..Iters.
            PopData = New Double(IntervalCnt, Iters, PopCnt - 1) {}
            TotalPopData = New Double(IntervalCnt, Iters) {}

            ' Fills the time column by stamping slot RI with intvl*RI, while slot 0 keeps its
            ' default of 0.
            For RI = 1 To IntervalCnt
                For skr = 0 To PopCnt - 1
                    PopData(RI, 0, skr) = intvl * RI
                Next skr
                TotalPopData(RI, 0) = intvl * RI
            Next RI

            'IF LOGISTIC MODEL
            '=================
            'SIMULATE: OUTER LOOP ITERATIONS
            If bLogistic Then
                ' Each iteration restarts every population from its initial size at clock 0. Only
                ' the random generators and the counters carry over between iterations.
                For IR = 1 To Iters
                    TotalCurrN = 0
                    For skr = 0 To PopCnt - 1
                        CurrN(skr) = VN0(skr)
                        TotalCurrN += VN0(skr)
                    Next skr
                    CurrT = 0
                    CurrLocalT = 0
                    prevLocalT = 0 'OUTPUT ARRAY
                    For skr = 0 To PopCnt - 1
                        PopData(0, IR, skr) = VN0(skr)
                    Next skr
                    TotalPopData(0, IR) = TotalCurrN
                    StatusMessage = "Simulating (iteration " + CStr(IR) + " of " + CStr(Iters) + ")"

                    ' Each pass handles one event: compute the rates, draw the waiting time, stop
                    ' at the duration, pick and apply an event, record output, then check for
                    ' extinction or cancellation.
                    Do
                        'MONITOR PROGRESS AND UPDATE INTERFACE
                        InformProgress(CType(Int(CurrT * 100 / duration), Integer))

                        'CALCULATE TOTAL RATE
                        TotalR = 0
                        ' Logistic rates for population RI are birth b*N, emigration Em*N and
                        ' death (d + max(0,(b-d)*N/K))*N. Example: b 0.5, d 0.1, K 100 and N 50
                        ' give a per-capita death rate of 0.1+0.4*0.5 = 0.3 and a total of 15. At
                        ' N = K per-capita death equals b, and Max keeps death at d when b < d.
                        For RI = 0 To PopCnt - 1
                            NextEvent(RI * 3) = Vb(RI) * CurrN(RI)
                            NextEvent(RI * 3 + 1) = (Vd(RI) + System.Math.Max(0, (Vb(RI) - Vd(RI)) * CurrN(RI) / VK(RI))) * CurrN(RI)
                            NextEvent(RI * 3 + 2) = VEm(RI) * CurrN(RI)
                            TotalR += (NextEvent(RI * 3) + NextEvent(RI * 3 + 1) + NextEvent(RI * 3 + 2))
                        Next RI
                        ' With every rate at zero no further event can happen. The run then ends
                        ' without padding later slots, which keep 0.
                        If TotalR = 0 Then Exit Do

                        'GET TIME OF NEW EVENT
                        T = ExpDist.NextValue(1 / TotalR)

                        'UPDATE TIME
                        CurrT += T
                        ' An event that would fall past the end is not applied. Instead, the slots
                        ' after the last recorded one receive the current sizes, so the trajectory
                        ' runs flat to the final slot.
                        If CurrT > duration Then
                            'PAD REMAINING YEARS
                            If prevLocalT >= IntervalCnt Then Exit Do
                            For CurrLocalT = prevLocalT + 1 To IntervalCnt
                                For idx = 0 To PopCnt - 1
                                    PopData(CurrLocalT, IR, idx) = CurrN(idx)
                                Next idx
                                TotalPopData(CurrLocalT, IR) = TotalCurrN
                            Next CurrLocalT
                            Exit Do
                        End If

                        'GET CUMULATIVE PROBABILITIES FOR ACCESS FUNCTION
                        CumulativeRates(0) = NextEvent(0) / TotalR
                        ' Running sum of each event's share of TotalR, so the last real slot
                        ' reaches 1 and slot j covers the probability band just above slot j-1.
                        For RI = 1 To EventCnt - 1
                            CumulativeRates(RI) = CumulativeRates(RI - 1) + NextEvent(RI) / TotalR
                        Next RI

                        'DECIDE WHAT HAPPENS AT THE NEXT EVENT
                        p = G_MASTER_RANDOM.NextDouble
                        ' Takes the first slot whose cumulative share is at least the uniform draw
                        ' p, which picks each event with probability rate/TotalR. Example: rates
                        ' 2, 1 and 1 give cumulative shares 0.5, 0.75 and 1.0, so p = 0.6 selects
                        ' slot 1.
                        For RI = 0 To EventCnt - 1
                            If p <= CumulativeRates(RI) Then Exit For
                        Next RI

                        'BIRTH, DEATH OR EMIGRATION EVENT
                        idx = Int(RI / 3)
                        ' The population index is Int(RI/3) and the event type is RI Mod 3. For
                        ' example, slot 4 is a death (type 1) in population 1.
                        CurrLocalT = RI Mod 3
                        If CurrLocalT = 0 Then 'BIRTH EVENT
                            CurrN(idx) += 1
                            TotalCurrN += 1
                        ElseIf CurrLocalT = 1 Then 'DEATH EVENT
                            CurrN(idx) -= 1
                            TotalCurrN -= 1
                        Else 'EMIGRATION EVENT
                            ' An emigrant leaves its source and joins a destination drawn from the
                            ' source's cumulative dispersal row, which can be the source itself.
                            ' The total size is unchanged.
                            CurrN(idx) -= 1
                            p = G_MASTER_RANDOM.NextDouble
                            For RI = 0 To PopCnt - 1
                                If p <= ZDist(idx, RI) Then Exit For
                            Next RI
                            ' RI now holds the destination population, overwriting the event slot
                            ' index.
                            CurrN(RI) += 1
                        End If
                        'INCREMENT EVENT COUNTER
                        SimulatedEventCnt += 1

                        'SORT OUT OUTPUT
                        CurrLocalT = CInt(System.Math.Truncate(CurrT / intvl) + 1)
                        ' The output slot Int(CurrT/intvl)+1 is the interval the event falls in,
                        ' so an interval of 1 and a time of 2.3 give slot 3. On entering a new
                        ' slot, every slot from prevLocalT+1 up to it receives the post-event
                        ' sizes. Within the same slot later events overwrite it, so each slot ends
                        ' with the sizes after its last event.
                        If CurrLocalT > prevLocalT Then
                            For RI = prevLocalT + 1 To CurrLocalT
                                For skr = 0 To PopCnt - 1
                                    PopData(RI, IR, skr) = CurrN(skr)
                                Next skr
                                TotalPopData(RI, IR) = TotalCurrN
                            Next RI
                            prevLocalT = CurrLocalT
                        Else
                            For skr = 0 To PopCnt - 1
                                PopData(CurrLocalT, IR, skr) = CurrN(skr)
                            Next skr
                            TotalPopData(CurrLocalT, IR) = TotalCurrN
                        End If

                        'IF POPULATION EXTINCT
                        If TotalCurrN = 0 Then
                            ' Extinction is checked after output is recorded, so the zero sizes
                            ' are stored in the current slot, while later slots keep their default
                            ' of 0.
                            ExtinctionCnt += 1
                            ExtinctionT(IR - 1) = CurrT
                            Exit Do
                        End If

                        'MICROCHALLENGE TO ALLOW UI OPERABILITY
                        Application.DoEvents()
                        ' DoEvents lets the interface process a cancel request. Cancelling returns
                        ' False, leaves bHasData unchanged and still runs the Finally block that
                        ' releases the cursor.
                        If G_CANCEL_ALL_PROCESSING Then Return False

                    Loop
                Next IR
            Else
                'IF EXPONENTIAL MODEL
                '====================
                'SIMULATE: OUTER LOOP ITERATIONS
                For IR = 1 To Iters
                    ' The exponential branch matches the logistic loop except that per-capita
                    ' death is the constant d. Populations whose birth rate exceeds d can
                    ' therefore grow without bound until the duration ends.
                    TotalCurrN = 0
                    For skr = 0 To PopCnt - 1
                        CurrN(skr) = VN0(skr)
                        TotalCurrN += VN0(skr)
                    Next skr
                    CurrT = 0
                    CurrLocalT = 0
                    prevLocalT = 0 'OUTPUT ARRAY
                    For skr = 0 To PopCnt - 1
                        PopData(0, IR, skr) = VN0(skr)
                    Next skr
                    TotalPopData(0, IR) = TotalCurrN
                    StatusMessage = "Simulating (iteration " + CStr(IR) + " of " + CStr(Iters) + ")"

                    Do
                        'MONITOR PROGRESS AND UPDATE INTERFACE
                        InformProgress(CType(Int(CurrT * 100 / duration), Integer))

                        'CALCULATE TOTAL RATE
                        TotalR = 0
                        For RI = 0 To PopCnt - 1
                            NextEvent(RI * 3) = Vb(RI) * CurrN(RI)
                            ' Death here does not depend on density, and no carrying capacity is
                            ' read, so VK is not needed.
                            NextEvent(RI * 3 + 1) = Vd(RI) * CurrN(RI)
                            NextEvent(RI * 3 + 2) = VEm(RI) * CurrN(RI)
                            TotalR += (NextEvent(RI * 3) + NextEvent(RI * 3 + 1) + NextEvent(RI * 3 + 2))
                        Next RI
                        If TotalR = 0 Then Exit Do

                        'GET TIME OF NEW EVENT
                        T = ExpDist.NextValue(1 / TotalR)

                        'UPDATE TIME
                        CurrT += T
                        ' Padding works as in the logistic branch: the overshooting event is
                        ' discarded and the remaining slots repeat the current sizes.
                        If CurrT > duration Then
                            'PAD REMAINING YEARS
                            If prevLocalT >= IntervalCnt Then Exit Do
                            For CurrLocalT = prevLocalT + 1 To IntervalCnt
                                For idx = 0 To PopCnt - 1
                                    PopData(CurrLocalT, IR, idx) = CurrN(idx)
                                Next idx
                                TotalPopData(CurrLocalT, IR) = TotalCurrN
                            Next CurrLocalT
                            Exit Do
                        End If

                        'GET CUMULATIVE PROBABILITIES FOR ACCESS FUNCTION
                        CumulativeRates(0) = NextEvent(0) / TotalR
                        For RI = 1 To EventCnt - 1
                            CumulativeRates(RI) = CumulativeRates(RI - 1) + NextEvent(RI) / TotalR
                        Next RI

                        'DECIDE WHAT HAPPENS AT THE NEXT EVENT
                        p = G_MASTER_RANDOM.NextDouble
                        For RI = 0 To EventCnt - 1
                            If p <= CumulativeRates(RI) Then Exit For
                        Next RI

                        'BIRTH, DEATH OR EMIGRATION EVENT
                        idx = Int(RI / 3)
                        CurrLocalT = RI Mod 3
                        If CurrLocalT = 0 Then 'BIRTH EVENT
                            CurrN(idx) += 1
                            TotalCurrN += 1
                        ElseIf CurrLocalT = 1 Then 'DEATH EVENT
                            CurrN(idx) -= 1
                            TotalCurrN -= 1
                        Else 'EMIGRATION EVENT
                            CurrN(idx) -= 1
                            p = G_MASTER_RANDOM.NextDouble
                            For RI = 0 To PopCnt - 1
                                If p <= ZDist(idx, RI) Then Exit For
                            Next RI
                            ' Uses the same destination draw as the logistic branch, and RI
                            ' becomes the receiving population.
                            CurrN(RI) += 1
                        End If
                        'INCREMENT EVENT COUNTER
                        SimulatedEventCnt += 1

                        'SORT OUT OUTPUT
                        CurrLocalT = CInt(System.Math.Truncate(CurrT / intvl) + 1)
                        If CurrLocalT > prevLocalT Then
                            For RI = prevLocalT + 1 To CurrLocalT
                                For skr = 0 To PopCnt - 1
                                    PopData(RI, IR, skr) = CurrN(skr)
                                Next skr
                                TotalPopData(RI, IR) = TotalCurrN
                            Next RI
                            prevLocalT = CurrLocalT
                        Else
                            For skr = 0 To PopCnt - 1
                                PopData(CurrLocalT, IR, skr) = CurrN(skr)
                            Next skr
                            TotalPopData(CurrLocalT, IR) = TotalCurrN
                        End If
                        'IF POPULATION EXTINCT
                        If TotalCurrN = 0 Then
                            ExtinctionCnt += 1
                            ExtinctionT(IR - 1) = CurrT
                            Exit Do
                        End If

                        'MICROCHALLENGE TO ALLOW UI OPERABILITY
                        Application.DoEvents()
                        If G_CANCEL_ALL_PROCESSING Then Return False

                    Loop
                Next IR
            End If

            ' When every iteration went extinct, trailing time slots that are zero in all
            ' iterations are cut off, so the results end just after the last extinction.
            If ExtinctionCnt = Iters Then
                Dim LastLocalT As Integer = IntervalCnt
                Dim sum As Double
                ' Scans backward from the last slot, summing sizes over all iterations and
                ' populations but leaving out the time column at iteration 0, until it finds a
                ' slot with any population. LastLocalT is the slot after that one. Example: with
                ' 10 intervals and the last nonzero sum at slot 6, the scan stops at CurrLocalT 4
                ' and LastLocalT becomes 7.
                For CurrLocalT = 0 To IntervalCnt
                    sum = 0
                    For IR = 1 To Iters
                        For skr = 0 To PopCnt - 1
                            sum += PopData(IntervalCnt - CurrLocalT, IR, skr)
                        Next skr
                    Next IR
                    If sum > 0 Then
                        LastLocalT = IntervalCnt - CurrLocalT + 1
                        Exit For
                    End If
                Next CurrLocalT

                ' Copies slots 0..LastLocalT, including the time column and one all-zero slot,
                ' into smaller arrays that replace PopData and TotalPopData.
                If LastLocalT < IntervalCnt Then
                    Dim TempData(LastLocalT, Iters, PopCnt - 1) As Double
                    Dim TempTData(LastLocalT, Iters) As Double
                    For CurrLocalT = 0 To LastLocalT
                        For IR = 0 To Iters
                            For skr = 0 To PopCnt - 1
                                TempData(CurrLocalT, IR, skr) = PopData(CurrLocalT, IR, skr)
                            Next skr
                            TempTData(CurrLocalT, IR) = TotalPopData(CurrLocalT, IR)
                        Next IR
                    Next CurrLocalT
                    PopData = TempData
                    TotalPopData = TempTData
                End If
            End If

            MsgLog.AddMessage("Number of metapopulation extinctions: " + CStr(ExtinctionCnt) +
                       " among " + CStr(Iters) + " iterations", SEMessageType.mtInformation)

            ' bHasData is set only after a complete run, which unlocks SimulatedData, Plot and
            ' both writers.
            bHasData = True
            Calculate = True
        Catch ex As Exception
            ' In debug mode the error is shown and the function returns its default of False.
            ' Otherwise it is rethrown to the caller after the Finally block runs.
            G_ERROR = True
            If G_DEBUG Then
                Initialization.ShowErrorMessage(ex)
            Else
                Throw
            End If
        Finally
            ' The cursor is released here whether the run completes, is cancelled or fails.
            If Not pFCurs Is Nothing Then ReleaseCOMObject(pFCurs)
            StatusMessage = ""
            InformProgress(0)
        End Try

    End Function

    ''' <summary>
    ''' Sends the total-population matrix to R through G_RI, along with the extinction times when
    ''' any iteration went extinct. It draws PNG images into the output folder and registers each
    ''' one with the output writer. Returns False before Calculate has succeeded or if a transfer to
    ''' R fails.
    ''' </summary>
    Friend Function Plot() As Boolean

        Try
            If bHasData Then
                StatusMessage = "Plotting data..."
                InformProgress(10)

                'RADAPTER ACTIVATION ESSENTIAL
                If Not G_RI.SetSymbol("popdata", TotalPopData, "") Then
                    Return False
                End If

                'PRODUCE GRAPHIC FILE TO THE OUTPUT DIRECTORY 
                'SIMULATION RESULTS GRAPH
                '========================
                Dim gname As String = G_GUI_CMDFRM.OutputWriter.GetTempImageNameRoot + ".png"
                ' Backslashes are doubled because the folder path is placed inside an R string
                ' literal, where a single backslash starts an escape.
                Dim strOutDir As String = G_GUI_CMDFRM.OutputWriter.OutputFolder.Replace("\", "\\")

                G_RI.EvaluateNoReturn("setwd(""" + strOutDir + """)", _
                                    "png(filename = """ + gname + """, width = 600, height = 400)", _
                                    "par(mar = c(4.2, 4.2, 1, 0.5))", _
                                    "plot(popdata[,1],popdata[,2],type=""n"",main="""",xlab=""time"",ylab=""total population"",ylim=range(popdata[,-1]))", _
           "for (i in 2:length(popdata[1,])) { lines(popdata[,1],popdata[,i],col=""blue"") }", _
                                    "dev.off()")
                G_GUI_CMDFRM.OutputWriter.WriteImage(gname, "Stochastic simulation of population dynamics model")

                'EXTINCTION TIME PLOT
                '====================
                If ExtinctionCnt > 0 Then
                    ' The R code drops the zero entries of iterations that did not go extinct
                    ' before drawing the density histogram and the dashed line at the mean.
                    InformProgress(50)

                    'TRANSFER EXTINCTION TIME DATA
                    If Not G_RI.SetSymbol("extinctiontimes", ExtinctionT, "") Then
                        Return False
                    End If

                    gname = G_GUI_CMDFRM.OutputWriter.GetTempImageNameRoot + ".png"

                    G_RI.EvaluateNoReturn("extt <- extinctiontimes[which(extinctiontimes>0)]", _
                                        "setwd(""" + strOutDir + """)", _
                                        "png(filename = """ + gname + """, width = 300, height = 300)", _
                                        "par(mar = c(4.2, 4.2, 1, 0.5))", _
                                        "hist(extt, col=""grey50"", main="""", xlab=""extinction time"", ylab=""density"", freq=F)", _
                                        "abline(v=mean(extt), lty=2)", _
                                        "dev.off()")
                    G_GUI_CMDFRM.OutputWriter.WriteImage(gname, "Distribution of extinction times (dashed vertical line: mean extinction time)")
                End If
                Plot = True
            Else
                Return False
            End If

        Catch ex As Exception
            G_ERROR = True
            If G_DEBUG Then
                Initialization.ShowErrorMessage(ex)
            Else
                Throw
            End If
        Finally
            StatusMessage = ""
            InformProgress(0)
        End Try

    End Function

    ''' <summary>
    ''' Writes PopData as comma-separated text: a header with one ITER column per iteration, then
    ''' one row per population per time slot, grouped by population. Each row starts with the slot
    ''' time and the population ID. FileMode.CreateNew makes the call fail with an IOException if
    ''' the file already exists.
    ''' </summary>
    Friend Function WriteDataPopulation(ByVal sFullPath As String) As Boolean

        'PURPOSE: OUTPUT SIMULATION RESULTS TO FILE

        Dim fs As FileStream = Nothing, sw As StreamWriter = Nothing

        Try
            Dim CurrRow As String
            Dim i As Integer, X As Integer, C As Integer

            'CHECK WHETHER DATA EXIST FOR EXPORT
            If bHasData Then
                StatusMessage = "Writing data..."
                InformProgress(50)

                CurrRow = ""
                fs = New FileStream(sFullPath, FileMode.CreateNew)
                sw = New StreamWriter(fs)

                CurrRow = "TIMESTEP,POPUID"
                ' GetUpperBound(1) equals Iters, so iterations 1..Iters become ITER1..ITERn and
                ' the time column at index 0 is skipped.
                For i = 1 To PopData.GetUpperBound(1)
                    CurrRow += ",ITER" + CStr(i)
                Next i
                sw.WriteLine(CurrRow)

                For i = 0 To PopCnt - 1
                    For X = 0 To PopData.GetUpperBound(0)
                        ' The first value is PopData(X,0,i), the slot time stored in the iteration
                        ' 0 column. With an interval of 2, slot 3 writes 6, then the ID, then one
                        ' size per iteration.
                        CurrRow = PopData(X, 0, i) & "," & PUID(i)
                        For C = 1 To PopData.GetUpperBound(1)
                            CurrRow += "," & PopData(X, C, i)
                        Next
                        sw.WriteLine(CurrRow)
                    Next X
                Next i

                ' Closing the writer flushes the buffered text. Both variables are set to Nothing
                ' so the Finally block does not close them again.
                sw.Close()
                sw = Nothing
                fs.Close()
                fs = Nothing
                WriteDataPopulation = True
            Else
                Return False
            End If

        Catch ex As Exception
            G_ERROR = True
            If G_DEBUG Then
                Initialization.ShowErrorMessage(ex)
            Else
                Throw
            End If
        Finally
            ' Also runs after an exception, closing whatever was opened before it.
            If Not sw Is Nothing Then
                sw.Close()
                sw = Nothing
            End If
            If Not fs Is Nothing Then
                fs.Close()
                fs = Nothing
            End If
            StatusMessage = ""
            InformProgress(0)
        End Try

    End Function

    ''' <summary>
    ''' Writes one row per iteration with its extinction time, or 0 for an iteration that did not go
    ''' extinct. Like the population writer, it fails on an existing file and returns False before
    ''' Calculate has succeeded.
    ''' </summary>
    Friend Function WriteDataExtinction(ByVal sFullPath As String) As Boolean

        'PURPOSE: OUTPUT SIMULATION RESULTS TO FILE

        Dim fs As FileStream = Nothing, sw As StreamWriter = Nothing

        Try
            Dim CurrRow As String
            Dim X As Integer

            'CHECK WHETHER DATA EXIST FOR EXPORT
            If bHasData Then
                StatusMessage = "Writing data..."
                InformProgress(50)

                CurrRow = ""
                fs = New FileStream(sFullPath, FileMode.CreateNew)
                sw = New StreamWriter(fs)

                CurrRow = "ITER,EXTINCTIONTIME"
                sw.WriteLine(CurrRow)

                ' Iterations are numbered from 1 to match the ITER columns of the population file.
                For X = 0 To ExtinctionT.GetUpperBound(0)
                    sw.WriteLine(CStr(X + 1) + "," + CStr(ExtinctionT(X)))
                Next X

                sw.Close()
                sw = Nothing
                fs.Close()
                fs = Nothing
                WriteDataExtinction = True
            Else
                Return False
            End If

        Catch ex As Exception
            G_ERROR = True
            If G_DEBUG Then
                Initialization.ShowErrorMessage(ex)
            Else
                Throw
            End If
        Finally
            If Not sw Is Nothing Then
                sw.Close()
                sw = Nothing
            End If
            If Not fs Is Nothing Then
                fs.Close()
                fs = Nothing
            End If
            StatusMessage = ""
            InformProgress(0)
        End Try

    End Function

End Class
End Namespace
