' Runs repeated continuous-time stochastic simulations of patch occupancy over point features,
' where empty patches become occupied and occupied patches become empty, and writes the results as
' CSV files. The write-only properties and the feature class interface must be set first.
' Calculate then reads coordinates, IDs and patch sizes, builds distance-based weights, and runs a
' burn-in followed by a recorded run sampled at fixed intervals for each iteration. Results are
' held in PopData, ExtinctionT, BurninExtinction and MeanOcc. bHasData gates the three Write
' methods, so they produce files only after a successful Calculate.
Imports GardaTia.RENVILIA.AOAnalysis
Imports GardaTia.RENVILIA.Math
Imports GardaTia.RENVILIA.Epi

Namespace RENVILIA.Simulation
Friend Class SimLevinsSpatial
    Inherits BTProgressMonitor

    Private FCI As UTFeatureClassInterface
    Private Zem As Double
    Private Zim As Double
    Private Zex As Double
    Private Kappa As Double
    Private erate As Double
    Private crate As Double
    Private InitOcc As Integer
    Private BurninDuration As Double
    Private BurninExtCnt As Integer
    ''' <summary>
    ''' Patch size per feature, read from the FieldPatchSize column when one is set, otherwise N0
    ''' for every patch.
    ''' </summary>
    Private VN0() As Integer
    Private FIN0 As Integer
    Private FIUID As Integer
    Private sFN0 As String = ""
    Private sFUID As String = ""
    ''' <summary>
    ''' Point coordinates per feature, with column 0 for X and column 1 for Y, in cursor order. The
    ''' same order indexes PUID, VN0 and the patch axis of PopData.
    ''' </summary>
    Private Coords(,) As Double
    Private PUID() As String
    Private N0 As Integer
    Private bHasN0 As Boolean = False
    Private duration As Double
    Private intvl As Double
    Private Iters As Integer
    Private bHasData As Boolean = False
    Private SimulatedEventCnt As Long = 0

    ''' <summary>
    ''' Indexed by time slot 0..M, iteration and patch. Iteration 0 holds only the time labels, and
    ''' iterations 1..Iters hold occupancy as 0 or 1. Slot 0 is the state at the end of burn-in.
    ''' </summary>
    Private PopData(,,) As Integer
    ''' <summary>
    ''' Time of the extinction event in the recorded run, per iteration (0-based). It stays 0 when
    ''' no extinction occurs or when burn-in already went extinct.
    ''' </summary>
    Private ExtinctionT() As Double
    ''' <summary>
    ''' True for iterations whose burn-in ended with no occupied patch. Those iterations are skipped
    ''' by the recorded run and by all three writers.
    ''' </summary>
    Private BurninExtinction() As Boolean
    ''' <summary>
    ''' Mean 0/1 occupancy per iteration, taken over patches and recorded slots.
    ''' </summary>
    Private MeanOcc() As Double
    Private ExtinctionCnt As Integer
    Private PopCnt As Integer

    Friend WriteOnly Property ZetaEm() As Double
        Set(ByVal Value As Double)
            Zem = Value
        End Set
    End Property

    Friend WriteOnly Property ZetaIm() As Double
        Set(ByVal Value As Double)
            Zim = Value
        End Set
    End Property

    Friend WriteOnly Property ZetaEx() As Double
        Set(ByVal Value As Double)
            Zex = Value
        End Set
    End Property

    Friend WriteOnly Property DistanceFunctionKappa() As Double
        Set(ByVal Value As Double)
            Kappa = Value
        End Set
    End Property

    Friend WriteOnly Property ExtinctionRate() As Double
        Set(ByVal Value As Double)
            erate = Value
        End Set
    End Property

    Friend WriteOnly Property ColonisationRate() As Double
        Set(ByVal Value As Double)
            crate = Value
        End Set
    End Property

    Friend WriteOnly Property InitialOccupancyCount() As Integer
        Set(ByVal Value As Integer)
            InitOcc = Value
        End Set
    End Property

    Friend WriteOnly Property BurninDurationTime() As Double
        Set(ByVal Value As Double)
            BurninDuration = Value
        End Set
    End Property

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

    ''' <summary>
    ''' This value is used for every patch only when FieldPatchSize is left empty.
    ''' </summary>
    Friend WriteOnly Property PatchSize() As Integer
        Set(ByVal Value As Integer)
            N0 = Value
            bHasN0 = True
        End Set
    End Property

    Friend WriteOnly Property Iterations() As Integer
        Set(ByVal Value As Integer)
            Iters = Value
        End Set
    End Property

    ''' <summary>
    ''' Calculate clears bHasData once its input checks pass and sets it only at the very end, so a
    ''' cancelled or failed run leaves this property returning Nothing.
    ''' </summary>
    Friend ReadOnly Property SimulatedData() As Integer(,,)
        Get

            If bHasData = True Then
                Return PopData
            Else
                Return Nothing
            End If

        End Get
    End Property

    ''' <summary>
    ''' Counts events across the burn-in and recorded runs of every iteration in the last Calculate.
    ''' </summary>
    Friend ReadOnly Property SimulatedEventCount() As Long
        Get
            Return SimulatedEventCnt
        End Get
    End Property

    Friend ReadOnly Property ExtinctionTimes() As Double()
        Get
            Return ExtinctionT
        End Get
    End Property

    Friend ReadOnly Property BurninExtinctions() As Boolean()
        Get
            Return BurninExtinction
        End Get
    End Property

    Friend WriteOnly Property FieldPatchSize() As String
        Set(ByVal Value As String)
            sFN0 = Value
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

    Friend ReadOnly Property BurninExtinctionCount() As Integer
        Get
            Return BurninExtCnt
        End Get
    End Property

    ''' <summary>
    ''' Returns True after all iterations finish. It returns False when input checks fail, on
    ''' cancel, or when an error is caught in debug mode. G_ERROR is set here but never cleared, so
    ''' a True value left by earlier code also makes the check below return False.
    ''' </summary>
    Friend Function Calculate() As Boolean

        Dim pF As ESRI.ArcGIS.Geodatabase.IFeature
        Dim pFCur As ESRI.ArcGIS.Geodatabase.IFeatureCursor = Nothing
        Dim pPt As ESRI.ArcGIS.Geometry.IPoint
        Dim pExp As New Exponential(1.0)

        Dim dTime As Double
        Dim VN() As Double
        Dim r As Double
        Dim rs As Double
        Dim DD(,) As Double
        Dim VX(,) As Double
        Dim VP() As Double
        Dim VPC() As Integer
        Dim vSample() As Integer
        Dim i As Integer
        Dim j As Integer
        Dim K As Integer
        Dim p As Integer
        Dim pc As Integer
        Dim pTime As Integer
        Dim pPrev As Integer
        Dim dWait As Double
        Dim uniqID As Integer
        Dim M As Integer

        Try

            'check the user input

            If duration = 0.0 Then
                MsgLog.AddMessage("The duration parameter has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If

            If intvl = 0.0 Then
                MsgLog.AddMessage("The interval parameter has not been specified.", SEMessageType.mtError)
                G_ERROR = True
            End If

            ' FindField gives -1 for a missing name, and that case is reported instead of being
            ' used as an index.
            If sFN0 <> "" Then
                FIN0 = FCI.FeatureClass.FindField(sFN0)
                If FIN0 = -1 Then
                    MsgLog.AddMessage("The specified initial population size field could not be located.", SEMessageType.mtError)
                    G_ERROR = True
                End If
            End If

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


            ' Every check runs before this return, so all input problems are logged together.
            If G_ERROR = True Then
                Return False
            End If

            'initialize data for simulation

            bHasData = False
            ExtinctionCnt = 0
            BurninExtCnt = 0
            SimulatedEventCnt = 0

            ' Arrays are sized by FeatureCount, and the cursor must yield that many features. Each
            ' shape is assigned to an IPoint, so the features must be points.
            PopCnt = FCI.FeatureCount
            ReDim Coords(PopCnt - 1, 1)
            ReDim PUID(PopCnt - 1)
            ReDim VN0(PopCnt - 1)
            pc = 0

            i = 0
            pFCur = FCI.GetFeatureCursor(Nothing)
            pF = pFCur.NextFeature


            Do Until pF Is Nothing

                pPt = pF.Shape
                Coords(i, 0) = pPt.X
                Coords(i, 1) = pPt.Y
                PUID(i) = pF.Value(FIUID)

                If sFN0 = "" Then
                    VN0(i) = N0
                Else
                    VN0(i) = pF.Value(FIN0)
                End If

                i += 1
                pF = pFCur.NextFeature

            Loop

            pF = Nothing

            'calculate distance matrix

            ReDim DD(PopCnt - 1, PopCnt - 1)
            ' DD(i, j) is used as the distance between patches i and j.
            DD = EpiFunctions.CalcDistanceMatrix(Coords, 1.0)

            'calculate cumulative distribution of probabilities
            'from i to j

            ReDim VX(PopCnt - 1, PopCnt - 1)

            For i = 0 To PopCnt - 1

                For j = 0 To PopCnt - 1

                    ' The diagonal stays 0, so a patch gives itself no weight.
                    If i <> j Then
                        VX(i, j) = System.Math.Exp(-Kappa * DD(i, j))
                    End If

                Next j

            Next i

            ' Each row is divided by its sum and turned into a running total, so the last column
            ' becomes 1. For example, weights 0, 0.6 and 0.2 give sum 0.8 and stored values 0,
            ' 0.75 and 1.0. The rate loops below multiply by these stored values.
            For i = 0 To PopCnt - 1

                rs = 0.0
                For j = 0 To PopCnt - 1
                    rs = rs + VX(i, j)
                Next j

                VX(i, 0) = VX(i, 0) / rs

                For j = 1 To PopCnt - 1
                    VX(i, j) = VX(i, j - 1) + VX(i, j) / rs
                Next j

            Next i


            'initialize data for simulation

            K = PopCnt
            ReDim VP(K - 1)
            ReDim VN(K - 1)


            ' Duration is cut to a whole number of intervals: duration 105 with intvl 10 gives M =
            ' 10 and duration 100, so slots 0..10 are recorded.
            M = System.Math.Truncate(duration / intvl)
            duration = M * intvl

            ReDim ExtinctionT(Iters - 1)
            ReDim BurninExtinction(Iters - 1)
            ReDim MeanOcc(Iters - 1)
            ' ReDim without Preserve gives new zero-filled arrays, so the results of an earlier
            ' Calculate are replaced.
            ReDim PopData(M, Iters, PopCnt - 1)

            ' These labels hold each step's time as a whole number. Row 0 stays 0.
            For i = 1 To M
                For j = 0 To PopCnt - 1
                    PopData(i, 0, j) = intvl * i
                Next j
            Next i


            '************************************
            'Start the main simulation loop here
            '************************************

            For uniqID = 1 To Iters

                ' initialize data for iteration
                ReDim VPC(PopCnt - 1)

                ' VPC is the working 0/1 occupancy during burn-in and is reset every iteration.
                ' The string is an R sample() call over 1..PopCnt. The numbers it returns are
                ' treated as 1-based patch indexes, hence the -1, and pc assumes InitOcc distinct
                ' ones.
                vSample = G_RI.Evaluate_VectorInt32("sample(seq(1, " & PopCnt & ", 1), " & InitOcc & ")")
                For i = 0 To vSample.GetUpperBound(0)

                    VPC(vSample(i) - 1) = 1

                Next i


                'do burn-in
                dTime = 0.0
                ' The burn-in clock starts at 0 for every iteration and is compared with
                ' BurninDuration.
                pTime = 0
                pPrev = 0
                pc = InitOcc
                StatusMessage = "Performing burnin..."

                Do


                    ' An empty patch i gets rate crate * VN0(i)^Zim times the sum over occupied j
                    ' of VN0(j)^Zem * VX(i, j). An occupied patch gets erate * VN0(i)^-Zex. r
                    ' totals all the rates.
                    r = 0.0

                    For i = 0 To PopCnt - 1

                        If VPC(i) = 0 Then

                            rs = 0.0
                            For j = 0 To PopCnt - 1

                                If i <> j Then
                                    rs = rs + VPC(j) * (VN0(j) ^ Zem) * VX(i, j)
                                End If

                            Next j

                            VP(i) = crate * (VN0(i) ^ Zim) * rs

                        Else

                            VP(i) = erate * (VN0(i) ^ -Zex)

                        End If

                        r = r + VP(i)

                    Next i

                    ' With a total rate of 0 no event can happen, so burn-in stops with the
                    ' current state.
                    If r = 0.0 Then
                        Exit Do
                    End If

                    ' The wait is drawn from pExp with argument 1/r and added to the clock. An
                    ' event that lands past BurninDuration is discarded.
                    dWait = pExp.NextValue(1.0 / r)

                    dTime = dTime + dWait

                    If dTime > BurninDuration Then
                        Exit Do
                    End If


                    ' VN is the running total of rates divided by r, so a uniform draw picks patch
                    ' i with chance VP(i)/r. For example, rates 1 and 3 give VN values 0.25 and
                    ' 1.0, and a draw of 0.6 picks patch 1.
                    VN(0) = VP(0) / r
                    For i = 1 To K - 1
                        VN(i) = VN(i - 1) + VP(i) / r
                    Next i

                    rs = G_MASTER_RANDOM.NextDouble()

                    For i = 0 To K - 1
                        If rs <= VN(i) Then
                            Exit For
                        End If
                    Next i

                    ' The chosen patch flips: empty becomes occupied, and occupied becomes empty.
                    If VPC(i) = 0 Then
                        VPC(i) = 1
                        pc = pc + 1
                    Else
                        VPC(i) = 0
                        pc = pc - 1
                    End If

                    SimulatedEventCnt = SimulatedEventCnt + 1

                    ' No occupied patch left means burn-in extinction, so the iteration is flagged
                    ' and its recorded run is skipped.
                    If pc = 0 Then
                        BurninExtCnt = BurninExtCnt + 1
                        BurninExtinction(uniqID - 1) = True
                        Exit Do
                    End If

                    ' This keeps the form responsive and lets the cancel flag be seen. A cancel
                    ' returns False, and bHasData stays False.
                    System.Windows.Forms.Application.DoEvents()

                    If G_CANCEL_ALL_PROCESSING = True Then
                        Return False
                    End If


                Loop

                ' Iterations flagged in burn-in keep all-zero occupancy rows in PopData.
                If BurninExtinction(uniqID - 1) = False Then

                    'Main simulation loop

                    StatusMessage = "Simulating (iteration " & uniqID & " of " & Iters & ")"

                    'populate the first state from the final state after burnin

                    pc = 0
                    ' Slot 0 takes the state at the end of burn-in, and pc is recounted from it.
                    For i = 0 To PopCnt - 1
                        PopData(0, uniqID, i) = VPC(i)
                        pc = pc + VPC(i)
                    Next i

                    dTime = 0.0
                    pTime = 0
                    pPrev = 0

                    Do


                        ' Progress is the elapsed share of duration, as a percentage.
                        InformProgress(Int(dTime * 100 / duration))

                        r = 0.0
                        For i = 0 To PopCnt - 1

                            ' At this point pTime equals pPrev, the slot holding the current
                            ' state, so the rates come from the latest occupancy using the same
                            ' formula as burn-in.
                            If PopData(pTime, uniqID, i) = 0 Then

                                rs = 0.0
                                For j = 0 To PopCnt - 1
                                    If i <> j Then
                                        rs = rs + PopData(pTime, uniqID, j) * (VN0(j) ^ Zem) * VX(i, j)
                                    End If
                                Next j

                                VP(i) = crate * (VN0(i) ^ Zim) * rs

                            Else
                                VP(i) = erate * (VN0(i) ^ -Zex)
                            End If

                            r = r + VP(i)

                        Next i

                        ' No event is possible, so the last recorded state is copied into every
                        ' remaining slot up to M.
                        If r = 0.0 Then
                            For i = pPrev + 1 To M
                                For p = 0 To PopCnt - 1
                                    PopData(i, uniqID, p) = PopData(pPrev, uniqID, p)
                                Next p
                            Next i
                            Exit Do
                        End If

                        dWait = pExp.NextValue(1.0 / r)

                        dTime = dTime + dWait

                        ' An event past duration is dropped. Any slots not yet filled repeat the
                        ' last state.
                        If dTime > duration Then
                            If pPrev >= M Then
                                Exit Do
                            Else

                                For i = pPrev + 1 To M
                                    For p = 0 To PopCnt - 1
                                        PopData(i, uniqID, p) = PopData(pPrev, uniqID, p)
                                    Next p
                                Next i

                                Exit Do

                            End If
                        End If

                        VN(0) = VP(0) / r
                        For i = 1 To K - 1
                            VN(i) = VN(i - 1) + VP(i) / r
                        Next i

                        rs = G_MASTER_RANDOM.NextDouble()

                        ' j becomes the patch picked by the uniform draw.
                        For j = 0 To K - 1
                            If rs <= VN(j) Then
                                Exit For
                            End If
                        Next j

                        SimulatedEventCnt = SimulatedEventCnt + 1

                        'update time

                        pTime = System.Math.Truncate(dTime / intvl) + 1

                        'update population array if the integer time changes
                        If pTime > pPrev Then
                            ' pTime is Truncate(dTime / intvl) + 1, so with intvl 10 an event at
                            ' time 23.4 goes to slot 3. Moving from slot 1 to slot 3 first copies
                            ' slot 1 into slots 2 and 3.
                            For i = pPrev + 1 To pTime
                                For p = 0 To PopCnt - 1
                                    PopData(i, uniqID, p) = PopData(pPrev, uniqID, p)
                                Next p
                            Next i
                        End If

                        'apply the event

                        If PopData(pPrev, uniqID, j) = 0 Then
                            ' The check above reads slot pPrev, which matches slot pTime after the
                            ' copy, and the flip is written to slot pTime.
                            PopData(pTime, uniqID, j) = 1
                            pc = pc + 1
                        Else
                            PopData(pTime, uniqID, j) = 0
                            pc = pc - 1
                        End If

                        pPrev = pTime

                        ' Extinction ends the run with ExtinctionT holding the event time. Slots
                        ' after pTime stay 0 from the ReDim.
                        If pc = 0 Then
                            ExtinctionCnt = ExtinctionCnt + 1
                            ExtinctionT(uniqID - 1) = dTime
                            Exit Do
                        End If

                        System.Windows.Forms.Application.DoEvents()

                        If G_CANCEL_ALL_PROCESSING = True Then
                            Return False
                        End If

                    Loop

                End If

                ' Without a stored extinction time, the mean runs over slots 0..M; otherwise it
                ' covers only the slots before the extinction slot. For example, 4 patches with
                ' counts 3, 2 and 1 in slots 0..2 give 6 / (4 * 3) = 0.5. Burn-in extinctions have
                ' all-zero rows and get 0.
                If ExtinctionT(uniqID - 1) = 0.0 Then
                    pTime = M
                Else
                    pTime = pTime - 1
                End If

                pc = 0
                For i = 0 To PopCnt - 1
                    For j = 0 To pTime
                        pc = pc + PopData(j, uniqID, i)
                    Next j
                Next i

                MeanOcc(uniqID - 1) = pc / (PopCnt * (pTime + 1))

            Next uniqID   'iters

            MsgLog.AddMessage("Number of metapopulation extinctions: " & ExtinctionCnt & " among " & Iters & " iterations", SEMessageType.mtInformation)

            bHasData = True
            Return True


        Catch ex As Exception

            G_ERROR = True
            If G_DEBUG = True Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If


        Finally
            ' The cursor is released on every exit that follows its creation, including cancel.
            If pFCur IsNot Nothing Then ReleaseCOMObject(pFCur)
            StatusMessage = ""
            InformProgress(0)
        End Try

    End Function

    'writes the time-step data
    Friend Function WriteDataPopulation(ByVal sFullPath As String) As Boolean

        ' Writes one CSV row per iteration and time slot: ITER (1-based), TIMESTEP as intvl *
        ' slot, then each patch's 0/1 state under a P-prefixed unique ID column. Returns False
        ' without writing when there is no data. FileMode.CreateNew throws if the file already
        ' exists.
        Dim myFS As System.IO.FileStream = Nothing
        Dim mySW As System.IO.StreamWriter = Nothing
        Dim s As String
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer

        Try

            If bHasData = True Then

                StatusMessage = "Writing data..."
                InformProgress(50)

                s = ""
                myFS = New System.IO.FileStream(sFullPath, System.IO.FileMode.CreateNew)
                mySW = New System.IO.StreamWriter(myFS)

                'write field names

                s = "ITER,TIMESTEP"
                For i = 0 To PopCnt - 1
                    s = s & ",P" & PUID(i)
                Next i

                mySW.WriteLine(s)


                For i = 1 To Iters
                    ' Burn-in extinctions are left out, so ITER numbers can have gaps.
                    If BurninExtinction(i - 1) = False Then
                        For j = 0 To PopData.GetUpperBound(0)    'iterate through time-steps
                            s = i & "," & (intvl * j)
                            For k = 0 To PopCnt - 1  'iterate through patches
                                s = s & "," & PopData(j, i, k)
                            Next k
                            mySW.WriteLine(s)    'write each row
                        Next j
                    End If
                Next i

                ' Closing here and setting both to Nothing keeps the Finally block from closing
                ' them twice. On an error, the Finally closes whatever was opened.
                mySW.Close()
                mySW = Nothing
                myFS.Close()
                myFS = Nothing

                Return True

            Else
                Return False
            End If

        Catch ex As Exception

            ' In debug mode the error is shown and the function returns False; otherwise it is
            ' rethrown.
            G_ERROR = True

            If G_DEBUG = True Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If

        Finally

            If mySW Is Nothing = False Then
                mySW.Close()
                mySW = Nothing
            End If

            If myFS Is Nothing = False Then
                myFS.Close()
                myFS = Nothing
            End If

            StatusMessage = ""
            InformProgress(0)

        End Try

    End Function

    'writes extinction data 
    Friend Function WriteDataExtinction(ByVal sFullPath As String) As Boolean

        ' Writes ITER and EXTINCTIONTIME for each iteration that survived burn-in, where 0 means
        ' no extinction within the duration. Follows the same file rules as WriteDataPopulation.
        Dim myFS As System.IO.FileStream = Nothing
        Dim mySW As System.IO.StreamWriter = Nothing
        Dim s As String
        Dim j As Integer

        Try

            If bHasData = True Then

                StatusMessage = "Writing data..."
                InformProgress(50)

                s = ""
                myFS = New System.IO.FileStream(sFullPath, System.IO.FileMode.CreateNew)
                mySW = New System.IO.StreamWriter(myFS)

                'write field names

                s = "ITER,EXTINCTIONTIME"
                mySW.WriteLine(s)

                ' ITER is j + 1 to match the 1-based numbering in the population file.
                For j = 0 To ExtinctionT.GetUpperBound(0)
                    If BurninExtinction(j) = False Then
                        mySW.WriteLine(j + 1 & "," & ExtinctionT(j))
                    End If
                Next

                mySW.Close()
                mySW = Nothing
                myFS.Close()
                myFS = Nothing

                Return True

            Else
                Return False
            End If

        Catch ex As Exception

            G_ERROR = True

            If G_DEBUG = True Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If

        Finally

            If mySW Is Nothing = False Then
                mySW.Close()
                mySW = Nothing
            End If

            If myFS Is Nothing = False Then
                myFS.Close()
                myFS = Nothing
            End If

            StatusMessage = ""
            InformProgress(0)

        End Try

    End Function

    'writes occupancy data 
    Friend Function WriteDataMeanOccupancy(ByVal sFullPath As String) As Boolean

        ' Writes ITER and MEANOCC for the same iterations as WriteDataExtinction, under the same
        ' file rules. The loop bound comes from ExtinctionT, which has the same length as MeanOcc.
        Dim myFS As System.IO.FileStream = Nothing
        Dim mySW As System.IO.StreamWriter = Nothing
        Dim s As String
        Dim j As Integer

        Try

            If bHasData = True Then

                StatusMessage = "Writing data..."
                InformProgress(50)

                s = ""
                myFS = New System.IO.FileStream(sFullPath, System.IO.FileMode.CreateNew)
                mySW = New System.IO.StreamWriter(myFS)

                'write field names

                s = "ITER,MEANOCC"
                mySW.WriteLine(s)

                For j = 0 To ExtinctionT.GetUpperBound(0)
                    If BurninExtinction(j) = False Then
                        mySW.WriteLine(j + 1 & "," & MeanOcc(j))
                    End If
                Next

                mySW.Close()
                mySW = Nothing
                myFS.Close()
                myFS = Nothing

                Return True

            Else
                Return False
            End If

        Catch ex As Exception

            G_ERROR = True

            If G_DEBUG = True Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If

        Finally

            If mySW Is Nothing = False Then
                mySW.Close()
                mySW = Nothing
            End If

            If myFS Is Nothing = False Then
                myFS.Close()
                myFS = Nothing
            End If

            StatusMessage = ""
            InformProgress(0)

        End Try

    End Function

End Class
End Namespace
