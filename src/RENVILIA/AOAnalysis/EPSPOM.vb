' Runs a continuous-time random simulation of which point patches are occupied. Each occupied
' patch goes extinct at a rate set by its size. Each empty patch is colonized at a rate summed
' over occupied patches, weighted by their size and an exponential distance decay. A constant
' external rate occupies a random patch. Callers set the input layer and field names, the duration
' and iteration count, the model parameters and OutputFolder, then call Calculate. Calculate reads
' the patches and caches their distances. For each iteration it draws events one at a time,
' writing each post-event state to occupancy.csv and each step's rates to debug.csv, and keeps a
' per-time-unit occupancy grid.
Imports System.IO
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports GardaTia.RENVILIA.Math

Namespace RENVILIA.AOAnalysis
Friend Class EPSPOM
    Inherits BTProgressMonitor

    'simulation parameters
    Private TT As Double
    ''' <summary>
    ''' Number of independent runs, each starting from the same initial occupancy.
    ''' </summary>
    Private Iters As Integer

    'model parameters
    Private FCI As UTFeatureClassInterface
    Private N As Integer
    ''' <summary>
    ''' Exponents applied to patch size for emigration from occupied sources, immigration into empty
    ''' targets, and extinction.
    ''' </summary>
    Private zeta_em As Double = 1, zeta_im As Double = 1, zeta_ex As Double = 1
    Private erate As Double = 1, crate As Double = 1, alpha As Double = 0.00002
    ''' <summary>
    ''' Rate added to every step's total; its share of the total is the chance that the next event
    ''' is an external colonization.
    ''' </summary>
    Private dExternalPatchRate As Double = 2
    Private currTime, t, b As Double
    Private sUIDField As String = ""
    Private sSizeField As String = ""
    Private sInitialOccupancyField As String = ""

    'output logs
    Private EventCnt As Integer = 0
    ''' <summary>
    ''' Event time and chosen patch index for every event. These fields are never reset, so they
    ''' accumulate across iterations and across repeated Calculate calls; an index equal to the
    ''' patch count marks an external event.
    ''' </summary>
    Private TimeLog() As Double
    Private EventLog() As Integer
    Private sDir As String = ""


    Friend Sub New()
    End Sub

    Friend Sub SetInputFeatureClassInterface(ByVal PatchFCI As UTFeatureClassInterface, ByVal UIDField As String, ByVal SizeField As String, ByVal InitialOccupancyField As String)
        FCI = PatchFCI
        sUIDField = UIDField
        sSizeField = SizeField
        sInitialOccupancyField = InitialOccupancyField
    End Sub

    Friend Sub SetSimulationParameters(ByVal SimulationDuration As Double, ByVal Iterations As Integer)
        TT = SimulationDuration
        Iters = Iterations
    End Sub

    ''' <summary>
    ''' Stores the distance argument as its reciprocal, so AlphaDistance is the distance over which
    ''' colonization influence falls by a factor of e; a zero argument would make alpha infinite.
    ''' </summary>
    Friend Sub SetModelParameters(ByVal ZetaEmmigration As Double, ByVal ZetaImmigration As Double, ByVal ZetaExtinction As Double, ByVal ExtinctionRate As Double, ByVal ColonizationRate As Double, ByVal ExternalPatchInfectionRate As Double, ByVal AlphaDistance As Double)
        zeta_em = ZetaEmmigration
        zeta_im = ZetaImmigration
        zeta_ex = ZetaExtinction
        erate = ExtinctionRate
        crate = ColonizationRate
        alpha = 1 / AlphaDistance
        dExternalPatchRate = ExternalPatchInfectionRate
    End Sub

    Friend Property OutputFolder() As String
        Get
            Return sDir
        End Get
        Set(ByVal Value As String)
            sDir = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns the total number of events drawn over all iterations, or 0 when validation fails or
    ''' an exception is shown.
    ''' </summary>
    Friend Function Calculate() As Integer

        If FCI Is Nothing OrElse FCI.FeatureClass Is Nothing Then
            ErrorCode = 1
            MsgLog.AddMessage("The input feature class has not been correctly specified.", SEMessageType.mtError)
            Return 0
        End If
        If sDir = "" Then
            MsgLog.AddMessage("The output folder has not been specified.", SEMessageType.mtError)
            Return 0
        End If

        Dim iUIDFld, iSizeFld, iIniPopFld As Integer
        iUIDFld = FCI.FeatureClass.FindField(sUIDField)
        iSizeFld = FCI.FeatureClass.FindField(sSizeField)
        iIniPopFld = FCI.FeatureClass.FindField(sInitialOccupancyField)
        If iUIDFld = -1 Then
            MsgLog.AddMessage("Could not locate specified UID field: " & sUIDField, SEMessageType.mtError)
            Return 0
        End If
        If iSizeFld = -1 Then
            MsgLog.AddMessage("Could not locate specified size field: " & sSizeField, SEMessageType.mtError)
            Return 0
        End If
        If iIniPopFld = -1 Then
            MsgLog.AddMessage("Could not locate specified initial occupancy field: " & sInitialOccupancyField, SEMessageType.mtError)
            Return 0
        End If

        Try

            Dim EventOccurred, bOccupied As Boolean
            Dim i, j, Iter, sf, st, N As Integer
            Dim lAfterEvent, lInitial As Boolean()
            Dim lSum, lTotal, lTmp As Integer
            Dim fs1, fs2 As FileStream
            Dim RxP(,), Y As Double
            Dim X(,), Z() As Short
            Dim PatchUIDs() As Integer
            Dim sTime() As Integer

            Dim myE As Exponential, xid As Integer
            myE = New Exponential(b)
            Dim myR As New RandomNumberGenerator(0, 1)

            Dim sTxt As String, myRate As Double
            sTxt = ""
            lTmp = 0
            lTotal = 0

            '***  initialize output files
            fs1 = New FileStream(sDir & "\occupancy.csv", FileMode.Create)
            Dim fsOutTXT As New StreamWriter(fs1)
            fs2 = New FileStream(sDir & "\debug.csv", FileMode.Create)
            Dim fsDebug As New StreamWriter(fs2)

            Dim fc As IFeatureCursor = FCI.GetFeatureCursor(Nothing)
            N = FCI.FeatureCount
            If N = 0 Then
                MsgLog.AddMessage("The patch feature source contains no patches.", SEMessageType.mtError)
                Initialization.ReleaseCOMObject(fc)     'cleanup
                Return 0
            End If

            ' X has one row per patch and one column per whole time unit from 0 to Int(TT); it is
            ' sized from FeatureCount, so slots beyond the patches actually read stay unused.
            ReDim RxP(N - 1, 2), lAfterEvent(N - 1), PatchUIDs(N - 1), X(N - 1, CInt(Int(TT))), Z(CInt(Int(TT)))
            i = 0
            Dim fp As IFeature = fc.NextFeature
            While Not fp Is Nothing
                ' Features without a shape are skipped. The shape is cast to IPoint, so the layer
                ' must hold points, and the size field feeds the rate formulas.
                If Not fp.Shape Is Nothing Then
                    Dim pFPoint As IPoint = fp.Shape
                    RxP(i, 0) = pFPoint.X
                    RxP(i, 1) = pFPoint.Y
                    RxP(i, 2) = fp.Value(iSizeFld)
                    PatchUIDs(i) = fp.Value(iUIDFld)
                    ' Any initial occupancy value above zero counts as occupied.
                    If fp.Value(iIniPopFld) > 0 Then lAfterEvent(i) = True Else lAfterEvent(i) = False
                    i += 1
                End If
                fp = fc.NextFeature
            End While
            N = i
            ' Keeps the starting state so each iteration restarts from it.
            lInitial = CType(lAfterEvent.Clone(), Boolean())

            sTxt = "TIME"
            For i = 0 To N - 1
                sTxt = sTxt & ",P" & PatchUIDs(i)
            Next i
            ' The header is written once, so rows from all iterations follow one another and the
            ' TIME column restarts at each iteration.
            fsOutTXT.WriteLine(sTxt & ",GLOBAL")

            'cache distances
            Dim distances(,) As Double
            ReDim distances(N - 1, N - 1)
            For i = 0 To N - 1
                For j = 0 To N - 1
                    If i = j Then
                        distances(i, j) = 0
                    Else
                        ' Euclidean distance, symmetric; for patches at (0,0) and (3,4) it is 5.
                        distances(i, j) = ((RxP(j, 0) - RxP(i, 0)) ^ 2 + (RxP(j, 1) - RxP(i, 1)) ^ 2) ^ 0.5
                    End If
                Next
            Next

            ReDim TimeLog(10000), EventLog(10000)

            Dim uri As Double, sourceRates() As Double
            For Iter = 0 To Iters - 1
                ' currTime and lTmp, the last grid column written, restart at zero for each run.
                currTime = 0 : lTmp = 0 : lAfterEvent = CType(lInitial.Clone(), Boolean())
                ' Column 0 starts with the initial occupancy; the events then update it.
                For i = 0 To N - 1
                    If lAfterEvent(i) Then X(i, 0) = 1
                Next i
                ' The event that first passes TT is still applied and logged, with its grid column
                ' capped at Int(TT).
                Do Until currTime > TT
                    uri = dExternalPatchRate
                    ReDim sourceRates(N - 1)
                    sTxt = currTime & "," & dExternalPatchRate
                    For i = 0 To N - 1
                        If lAfterEvent(i) Then
                            'potential
                            sourceRates(i) = erate / (RxP(i, 2) ^ zeta_ex)
                            sTxt = sTxt & ",e," & sourceRates(i)
                        Else
                            'source
                            myRate = 0
                            For j = 0 To N - 1
                                If i <> j AndAlso lAfterEvent(j) Then
                                    ' Each occupied source contributes its size to the power
                                    ' zeta_em, damped by exp(-alpha * distance).
                                    myRate += (RxP(j, 2) ^ zeta_em) * DistanceFunction(distances(i, j))
                                End If
                            Next j
                            sourceRates(i) = (crate * (RxP(i, 2) ^ zeta_im)) * myRate
                            sTxt = sTxt & ",c," & sourceRates(i)
                        End If
                        uri = uri + sourceRates(i)
                    Next i
                    ' Debug row: time, external rate, then per patch "e" or "c" with its raw rate,
                    ' written before normalization.
                    fsDebug.WriteLine(sTxt)

                    'Determine which event occurs
                    For i = 0 To N - 1
                        ' After this, each patch's entry is its probability of being the next
                        ' event, and the external rate's share is the remainder up to 1.
                        sourceRates(i) = sourceRates(i) / uri
                    Next
                    ' The waiting time to the next event is drawn from an exponential built from
                    ' the total rate uri.
                    myE = New Exponential(1 / uri)

                    currTime = currTime + myE.NextValue

                    If EventCnt > UBound(TimeLog) Then
                        ReDim Preserve TimeLog(UBound(TimeLog) + 10000)
                        ReDim Preserve EventLog(UBound(EventLog) + 10000)
                    End If
                    TimeLog(EventCnt) = currTime
                    EventOccurred = False

                    Y = myR.NextValue

                    uri = 0
                    xid = -1
                    For i = 0 To N - 1
                        uri = uri + sourceRates(i)
                        ' Cumulative selection. With raw rates external 2, patch0 1 and patch1 1,
                        ' uri is 4 and the shares are 0.25 and 0.25. Y = 0.3 passes 0.25 but not
                        ' 0.5, so patch1 flips. Y = 0.7 selects no patch, so the event is
                        ' external.
                        If uri > Y Then
                            xid = i
                            EventOccurred = True
                            Exit For
                        End If
                    Next i

                    ' When the loop ends without a match, i is N, so the external branch below
                    ' picks its own index; otherwise i is still the selected patch.
                    If Not EventOccurred Then
                        xid = N
                    End If


                    EventLog(EventCnt) = xid
                    EventCnt += 1

                    ' External colonization picks a uniform random patch and sets it occupied; if
                    ' it is already occupied, nothing changes.
                    If xid = N Then
                        i = -1
                        Do Until i >= 0 And i < N
                            i = Int(myR.NextValue * N)
                        Loop
                        lAfterEvent(i) = True
                    Else
                        lAfterEvent(i) = Not (lAfterEvent(i))
                    End If

                    ' Grid column of this event: the whole part of the event time.
                    sf = CInt(Int(currTime))
                    If sf > UBound(X, 2) Then sf = UBound(X, 2)
                    ' Within the same time unit only patch i has changed, so updating its cell
                    ' keeps the column current.
                    If sf = lTmp Then
                        If lAfterEvent(i) Then
                            X(i, sf) = 1
                        Else
                            X(i, sf) = 0
                        End If
                    Else
                        'Syncronize the occupancy data
                        For j = 1 To sf - lTmp - 1
                            ' Carries the last recorded column forward over skipped time units.
                            ' For example, with lTmp 2 and sf 5, columns 3 and 4 copy column 2,
                            ' and column 5 is then filled from the current state.
                            For i = 0 To N - 1
                                X(i, lTmp + j) = X(i, lTmp)
                            Next i
                        Next j
                        'Set the occupancy for the current event
                        For i = 0 To N - 1
                            If lAfterEvent(i) Then
                                X(i, sf) = 1
                            Else
                                X(i, sf) = 0
                            End If
                        Next i
                    End If


                    'GLOBAL INCIDENCE LOG
                    'create a log of events with all known sources and potential targets
                    lTmp = sf

                    EventOccurred = False

                    ' Occupancy row: event time, 0/1 per patch, then a global flag that is 1 when
                    ' any patch is occupied.
                    sTxt = currTime
                    For i = 0 To N - 1
                        If lAfterEvent(i) Then
                            sTxt = sTxt & ",1"
                            EventOccurred = True
                        Else
                            sTxt = sTxt & ",0"
                        End If
                    Next i

                    'Write current event to log file
                    If EventOccurred Then
                        fsOutTXT.WriteLine(sTxt & ",1")
                    Else
                        fsOutTXT.WriteLine(sTxt & ",0")
                    End If
                Loop

                ' Z(i) counts occupied patches at each whole time unit of this iteration.
                For i = 0 To Int(TT)
                    lSum = 0
                    For j = 0 To N - 1
                        lSum = lSum + X(j, i)
                    Next j
                    Z(i) = lSum

                Next i


                ' sTime collects, for each patch, lengths of occupied spells in time units,
                ' growing by 1000 when full.
                ReDim sTime(1000)
                lTotal = 0
                For j = 0 To N - 1
                    bOccupied = False : st = 0
                    For i = 0 To Int(TT) - 1
                        ' A spell starts at a 0-to-1 step and ends at the next 1-to-0 step. For
                        ' the row 0,1,1,0 the spell starts at i=0 and ends at i=2, giving length
                        ' 2. Spells open at time 0 or still open at Int(TT) are not counted.
                        If X(j, i) = 0 And X(j, i + 1) = 1 Then
                            'CASE 1: PATCH i CHANGES FROM STATE 0 TO STATE 1
                            bOccupied = True
                            st = i

                        ElseIf X(j, i) = 1 And X(j, i + 1) = 0 Then
                            'CASE 2: PATCH i CHANGES FROM STATE 1 TO STATE 0
                            If bOccupied Then
                                If lTotal > UBound(sTime) Then
                                    ReDim Preserve sTime(UBound(sTime) + 1000)
                                End If
                                sTime(lTotal) = i - st
                                lTotal = lTotal + 1
                            End If
                        End If
                    Next i
                Next j
                ' Trims sTime to the spells recorded; with none, lTotal - 1 is -1 and the array
                ' becomes empty.
                ReDim Preserve sTime(lTotal - 1)
                For i = 0 To Int(TT)
                    For j = 0 To N - 1
                        ' Clears the occupancy grid before the next iteration writes its initial
                        ' occupancy into column 0.
                        X(j, i) = 0
                    Next j
                Next i
            Next Iter
            ' Each writer is closed before its stream so buffered rows are flushed.
            fsOutTXT.Close()
            fs1.Close()
            fsDebug.Close()
            fs2.Close()
            Return EventCnt
        Catch ex As Exception
            ' After the error is shown, the function falls through and returns 0, Integer's
            ' default.
            Initialization.ShowErrorMessage(ex)
        End Try

    End Function

    ''' <summary>
    ''' Weight exp(-alpha * dist): 1 at distance 0. With AlphaDistance 1000, a distance of 1000
    ''' gives about 0.368.
    ''' </summary>
    Private Function DistanceFunction(ByVal dist As Double) As Double
        Return System.Math.Exp(-alpha * dist)
    End Function


End Class
End Namespace
