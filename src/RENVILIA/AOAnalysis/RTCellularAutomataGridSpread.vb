Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geodatabase
Imports GardaTia.RENVILIA.Math

Namespace RENVILIA.AOAnalysis
''' <summary>
''' Runs Iters independent simulations on one grid. Each step places random events, spreads them to
''' neighbours and expires old ones, while recording summaries and writing state rasters.
''' </summary>
Friend Class RTCellularAutomataGridSpread
    Inherits BTProgressMonitor

    'reader objects
    Private RRSpread As RTRasterReader
    Private RRSusceptible As RTRasterReader

    'simulation parameters
    Private dSusceptibility As Double = 1 'Raster or constant value

    Private dSpreadProbability As Object = 1 'Raster or constant value

    Private Iters As Integer = 1
    Private bForce As Boolean = False
    Private EventDuration As Integer 'number of time steps to expire events
    Private SimulationDuration As Integer 'Number of time steps to run.
    Private ERate As Double

    'summary variables
    Private SummaryVariables(,,) As Double 'iteration, timestep, variable

    Private dtStart As Date

    'raster output
    Private WritingFrequency As Integer
    Private sDir As String
    Private sPrefix As String

    'spatial limits
    Private Rows As Integer
    Private Cols As Integer
    Private ActiveRowMin As Integer = -1
    Private ActiveRowMax As Integer
    Private ActiveColMin As Integer
    Private ActiveColMax As Integer
    Private bCoreOnly As Boolean = True

#Region "Interface"

    ''' <summary>
    '''  Sets IRasterReader object for input susceptibility raster
    ''' </summary>
    ''' <remarks></remarks>
    Friend WriteOnly Property InputSusceptibilityRasterReader() As RTRasterReader
        Set(ByVal value As RTRasterReader)
            RRSusceptible = value
        End Set
    End Property

    ''' <summary>
    '''  Sets IRasterReader object for input spread raster
    ''' </summary>
    ''' <remarks></remarks>
    Friend WriteOnly Property InputSpreadProbabilityRasterReader() As RTRasterReader
        Set(ByVal value As RTRasterReader)
            RRSpread = value
            ' All grids are sized from the spread reader, so the susceptibility reader must expose
            ' the same window size.
            Rows = RRSpread.ReaderWindowSizeRows
            Cols = RRSpread.ReaderWindowSizeColumns
        End Set
    End Property

    ''' <summary>
    '''  Sets or gets number of iterations to run
    ''' </summary>
    ''' <remarks></remarks>
    Friend Property Iterations() As Integer
        Get
            Return Iters
        End Get
        Set(ByVal value As Integer)
            ' Values of zero or below are ignored, and the previous count is kept.
            If value > 0 Then Iters = value
        End Set
    End Property

    ''' <summary>
    '''  Sets value for spread probability constant to use in participating rasters
    ''' </summary>
    ''' <remarks></remarks>
    Friend WriteOnly Property SpreadConstant() As Double
        Set(ByVal value As Double)
            ' Values outside (0, 1] are ignored, and the previous constant is kept.
            If value > 0 AndAlso value <= 1 Then
                dSpreadProbability = value
            End If
        End Set
    End Property

    ''' <summary>
    '''  Sets value for susceptibility constant to use in participating rasters
    ''' </summary>
    ''' <remarks></remarks>
    Friend WriteOnly Property SusceptibilityConstant() As Double
        Set(ByVal value As Double)
            ' Values outside (0, 1] are ignored, and the previous constant is kept.
            If value > 0 AndAlso value <= 1 Then
                dSusceptibility = value
            End If
        End Set
    End Property

    ''' <summary>
    '''  Sets flag to force a first event when no events are triggered at time 0
    ''' </summary>
    ''' <remarks></remarks>
    Friend WriteOnly Property ForceEventAtStart() As Boolean
        Set(ByVal value As Boolean)
            bForce = value
        End Set
    End Property

    ''' <summary>
    '''  Sets event duration(number of time steps to expire events)
    ''' </summary>
    ''' <remarks></remarks>
    Friend WriteOnly Property EventDurationTimeSteps() As Integer
        Set(ByVal value As Integer)
            ' Values below 1 are ignored.
            If value >= 1 Then EventDuration = value
        End Set
    End Property

    ''' <summary>
    '''  Sets simulation duration. Executes until there are no more events or until reaching this number of time steps
    ''' </summary>
    ''' <remarks></remarks>
    Friend WriteOnly Property SimulationDurationTimeSteps() As Integer
        Set(ByVal value As Integer)
            SimulationDuration = value
        End Set
    End Property

    ''' <summary>
    '''  Sets value for event rate to pass on to random number generator that generates new events
    ''' </summary>
    ''' <remarks></remarks>
    Friend WriteOnly Property EventRate() As Double
        Set(ByVal value As Double)
            ERate = value
        End Set
    End Property

    ''' <summary>
    '''  Sets number of time steps in between raster writing
    ''' </summary>
    ''' <remarks></remarks>
    Friend WriteOnly Property RasterWritingFrequency() As Integer
        Set(ByVal value As Integer)
            ' Negative values are ignored. 0 means write only at the final step.
            If value >= 0 Then WritingFrequency = value
        End Set
    End Property

    ''' <summary>
    '''  Sets output directory
    ''' </summary>
    ''' <remarks></remarks>
    Friend WriteOnly Property OutputFolder() As String
        Set(ByVal value As String)
            sDir = value
        End Set
    End Property

    ''' <summary>
    '''  Sets output prefix
    ''' </summary>
    ''' <remarks></remarks>
    Friend WriteOnly Property OutputPrefix() As String
        Set(ByVal value As String)
            sPrefix = value
        End Set
    End Property
#End Region

#Region "Private methods"

    Private Sub UpdateActiveLimits(ByVal r As Integer, ByVal c As Integer)

        ' ActiveRowMin = -1 means nothing has become active yet in this iteration. It is reset to
        ' -1 at the start of each iteration.
        If ActiveRowMin = -1 Then
            'set value that started process in the center of a 3x3 window. 
            'Note, window may be smaller than 3x3 if on the edge of the raster
            'active window is 1 left, 1 right,1 up and 1 down 
            ActiveRowMin = r - 1
            If ActiveRowMin < 0 Then ActiveRowMin = 0

            ActiveRowMax = r + 1
            If ActiveRowMax > Rows - 1 Then ActiveRowMax = Rows - 1

            ActiveColMin = c - 1
            If ActiveColMin < 0 Then ActiveColMin = 0

            ActiveColMax = c + 1
            If ActiveColMax > Cols - 1 Then ActiveColMax = Cols - 1
        Else
            ' The window only grows, to one cell beyond each newly active cell, so that cell's
            ' neighbours get scanned next step. It never shrinks during an iteration.
            If r <= ActiveRowMin Then
                ActiveRowMin = r - 1
                If ActiveRowMin < 0 Then ActiveRowMin = 0
            ElseIf r >= ActiveRowMax Then
                ActiveRowMax = r + 1
                If ActiveRowMax > Rows - 1 Then ActiveRowMax = Rows - 1
            End If

            If c <= ActiveColMin Then
                ActiveColMin = c - 1
                If ActiveColMin < 0 Then ActiveColMin = 0
            ElseIf c >= ActiveColMax Then
                ActiveColMax = c + 1
                If ActiveColMax > Cols - 1 Then ActiveColMax = Cols - 1
            End If
        End If

        ' Once the window touches any raster border, bCoreOnly stays False for the rest of the
        ' iteration. The core formula reads i-1..i+1 and j-1..j+1 unchecked, which is only in
        ' range while every scanned cell has a margin around it.
        If ActiveColMin = 0 OrElse ActiveColMax = Cols - 1 OrElse ActiveRowMin = 0 _
        OrElse ActiveRowMax = Rows - 1 Then
            bCoreOnly = False
        End If

    End Sub

    ''' <summary>
    ''' Draws Binomial(cells, prob) in R and reports whether at least one neighbour transmitted.
    ''' This equals 1-(1-prob)^cells: for example, 2 active neighbours at 0.3 give 1-0.49 = 0.51.
    ''' With cells = 0 the draw is always 0, so a cell with no active neighbour never catches.
    ''' </summary>
    Private Function EvaluateSpread(ByVal cells As Integer, ByVal prob As Double) As Boolean
        'call R to evaluate the spread
        Dim i As Integer
        Initialization.G_RI.EvaluateNoReturn("tmp <- rbinom(1, size=" & cells & ", prob=" & prob.ToString(System.Globalization.CultureInfo.InvariantCulture) & ")")
        Initialization.G_RI.GetSymbol("tmp", i, False)
        If i >= 1 Then
            Return True
        Else
            Return False
        End If
    End Function

#End Region


    Friend Function Calculate() As Boolean

        'this routine does 2 things: calculates spread and writes output rasters based on given frequency


        Dim RNG As RandomNumberGenerator = New RandomNumberGenerator()

        Dim PBSusceptible As IPixelBlock3 = Nothing
        Dim PBSpread As IPixelBlock3 = Nothing

        'these ones contain data
        Dim PBOutput As IPixelBlock3

        Dim i As Integer, j As Integer, aCurr As Integer, aPrev As Integer

        aPrev = 0 : aCurr = 1

        Dim RW As RTRasterWriter = Nothing

        Try

            dtStart = Now

            'set the RNG in poisson mode
            RNG.SetDistributionPoisson(1.0 / ERate)

            PBSusceptible = RRSusceptible.GetReaderWindow(0, False)
            PBSpread = RRSpread.GetReaderWindow(0, False)

            If WritingFrequency = 0 Then WritingFrequency = SimulationDuration

            ' The third index holds two time steps. aCurr and aPrev pick the slot, and they swap
            ' roles after every step, so no array copy is needed.
            Dim aBornTimes(Rows - 1, Cols - 1, 1) As Integer
            Dim aAlive(Rows - 1, Cols - 1, 1) As Byte
            ReDim SummaryVariables(Iters - 1, SimulationDuration - 1, 7)

            'get spread values into an array
            Dim dSpread(Rows - 1, Cols - 1) As Double
            'read the PBM into an array for quick reference
            For i = 0 To Rows - 1
                For j = 0 To Cols - 1
                    ' A NoData mask value of 0 marks NoData. It is stored as -1, and later code
                    ' tests for that sentinel. The pixel block is addressed (plane, column, row),
                    ' while the arrays are (row, column).
                    If PBSpread.GetNoDataMaskVal(0, j, i) = 0 Then
                        dSpread(i, j) = -1
                    Else
                        dSpread(i, j) = PBSpread.GetVal(0, j, i)
                    End If
                Next j
            Next i

            Dim dProbabilities(Rows - 1, Cols - 1) As Double
            'get susceptibility values into an array
            'read the PBM into an array for quick reference
            For i = 0 To Rows - 1
                For j = 0 To Cols - 1
                    If PBSusceptible.GetNoDataMaskVal(0, j, i) = 0 Then
                        dProbabilities(i, j) = -1
                    Else
                        dProbabilities(i, j) = PBSusceptible.GetVal(0, j, i)
                    End If
                Next j
            Next i

            Dim iActivePeriod As Integer
            Dim iNewCells As Integer
            Dim iGrowingCells As Integer
            Dim iTotalEvents As Integer
            Dim iEventResponses As Integer
            Dim lSpreadCount As Long
            Dim iNewSpreads As Integer
            Dim iExpiredCount As Integer
            Dim iNewExpired As Integer
            Dim iactiveneighbors As Integer
            Dim j2 As Object 'pix block3 pixel data
            Dim iCells As Integer

            'for every model run
            For iIter As Integer = 0 To Iters - 1
                StatusMessage = "Simulating (iteration " & iIter + 1 & " of " & Iters & ")..."
                iTotalEvents = 0
                iEventResponses = 0
                iGrowingCells = 0
                iExpiredCount = 0
                lSpreadCount = 0
                iActivePeriod = 1
                ' The iteration starts with aCurr = 0. A fresh ReDim clears all born times and
                ' alive flags from the previous run.
                aPrev = 1
                aCurr = 0
                ReDim aBornTimes(Rows - 1, Cols - 1, 1)
                ReDim aAlive(Rows - 1, Cols - 1, 1)
                ActiveRowMin = -1
                bCoreOnly = True
                'each time step...
                Dim bDone As Boolean = False
                While Not bDone

                    ' The percentage of the run completed. For example, step 5 of 20 gives 25.
                    InformProgress(Int((iActivePeriod * 100) / SimulationDuration))

                    '================================
                    'determine the number of new events 
                    iNewCells = 0
                    iNewExpired = 0
                    iNewSpreads = 0
                    iCells = RNG.NextValue()

                    ' Forcing applies only to the first step, and only when its first draw is
                    ' zero. Draws repeat until one is positive or the attempt limit is hit, in
                    ' which case the function returns False.
                    If iActivePeriod = 1 AndAlso iCells = 0 AndAlso bForce Then
                        'if at event start no cells generated, force one until we get one to start things
                        Dim iInt As Integer = 0
                        Do While iCells <= 0

                            iCells = RNG.NextValue()
                            iInt += 1
                            If iInt > Initialization.G_MAX_ATTEMPTS Then
                                MsgLog.AddMessage("Could not generate an event given the specified rate parameter in " & _
                                                  G_MAX_ATTEMPTS & " attempts. Please check your parameter values", SEMessageType.mtError)
                                Exit Function
                            End If
                        Loop
                    End If

                    iTotalEvents += iCells 'record this total because we need this info for end summary

                    ' The previous step is carried into the current one first, so the events
                    ' placed below stand, and expired cells stay expired once none is growing.
                    If ActiveRowMin >= 0 Then
                        For i = ActiveRowMin To ActiveRowMax
                            For j = ActiveColMin To ActiveColMax
                                aBornTimes(i, j, aCurr) = aBornTimes(i, j, aPrev)
                                aAlive(i, j, aCurr) = aAlive(i, j, aPrev)
                            Next j
                        Next i
                    End If

                    'if no new events, no need to loop to find them
                    If iCells > 0 Then
                        'we found at least one new event at this time step
                        Dim iInt As Integer = 0
                        While iCells <> 0

                            ' Next's upper bound is exclusive, giving 0..Rows-1 and 0..Cols-1.
                            i = Initialization.G_MASTER_RANDOM.Next(0, Rows)
                            j = Initialization.G_MASTER_RANDOM.Next(0, Cols)

                            ' Draws landing on NoData are redrawn. A draw landing on valid data
                            ' uses up one event whether or not the cell responds.
                            If dProbabilities(i, j) <> -1 Then 'not a nodata site

                                'get a random number between zero and one. If it is less than susceptibility, cell becomes
                                'active in the current time step and subsequent ones. 
                                If Initialization.G_MASTER_RANDOM.NextDouble() <= (dProbabilities(i, j) * dSusceptibility) Then
                                    aBornTimes(i, j, aCurr) = iActivePeriod
                                    aAlive(i, j, aCurr) = 1

                                    iEventResponses += 1
                                    iNewCells += 1

                                    UpdateActiveLimits(i, j)

                                End If

                                'decrement the number of events to go in, one way or another
                                iCells -= 1
                            End If

                            ' Every draw counts toward the limit, including successful placements,
                            ' so G_MAX_ATTEMPTS caps the total draws per step. Exit Function
                            ' returns False, and Finally still runs.
                            iInt += 1
                            If iInt > Initialization.G_MAX_ATTEMPTS Then
                                MsgLog.AddMessage("Could not place events in " & Initialization.G_MAX_ATTEMPTS & " attempts. Please check the input rasters", _
                                                  SEMessageType.mtError)
                                Exit Function
                            End If
                        End While
                    End If 'end if (cells to generate is > 0)

                    '========================
                    'determine the number of cells expiring
                    'only do this if iGrowingCells > 0, of course
                    If iGrowingCells > 0 Then
                        For i = ActiveRowMin To ActiveRowMax
                            For j = ActiveColMin To ActiveColMax
                                ' Born time 0 means never active, -1 means expired, and a positive
                                ' value is the step of activation. Only never-active cells can
                                ' catch, so expired cells never reactivate. dSpread > 0 also
                                ' excludes NoData (-1) and zero-spread cells.
                                If aBornTimes(i, j, aCurr) = 0 AndAlso dSpread(i, j) > 0 Then 'cell has been dead 
                                    'Decide if a dead cell should become active, based on spreading
                                    'now, changed, decide whether the cell becomes active based on probablity. maybe subject to contagion rules.
                                    'but there may be no cells before the event even starts.
                                    'determine how many of the neighbors are active in the current time step
                                    '==================
                                    'this currently depends on the value of bCoreOnly. Once bCoreOnly = false, then we
                                    'need to determine which cells (edge, or corner) we are sitting in.
                                    If bCoreOnly Then
                                        iactiveneighbors = aAlive(i - 1, j - 1, aPrev) + aAlive(i - 1, j, aPrev) + aAlive(i - 1, j + 1, aPrev) + _
                                        aAlive(i, j - 1, aPrev) + aAlive(i, j + 1, aPrev) + aAlive(i + 1, j - 1, aPrev) + _
                                        aAlive(i + 1, j, aPrev) + aAlive(i + 1, j + 1, aPrev)
                                    Else
                                        iactiveneighbors = 0
                                        If (i = 0) Then 'top row
                                            If (j = 0) Then 'left
                                                iactiveneighbors = aAlive(i, j + 1, aPrev) + _
                                                    aAlive(i + 1, j, aPrev) + aAlive(i + 1, j + 1, aPrev)
                                            ElseIf (j = Cols - 1) Then 'right
                                                iactiveneighbors = aAlive(i, j - 1, aPrev) + _
                                                    aAlive(i + 1, j - 1, aPrev) + aAlive(i + 1, j, aPrev)
                                            Else 'middle
                                                iactiveneighbors = aAlive(i, j - 1, aPrev) + _
                                                    aAlive(i, j + 1, aPrev) + aAlive(i + 1, j - 1, aPrev) + aAlive(i + 1, j, aPrev) + aAlive(i + 1, j + 1, aPrev)
                                            End If 'end if left, right, middle
                                        ElseIf (i = Rows - 1) Then 'bottom row
                                            If (j = 0) Then 'left
                                                iactiveneighbors = aAlive(i - 1, j, aPrev) + aAlive(i - 1, j + 1, aPrev) + _
                                                        aAlive(i, j + 1, aPrev)
                                            ElseIf (j = Cols - 1) Then 'right
                                                iactiveneighbors = aAlive(i - 1, j - 1, aPrev) + aAlive(i - 1, j, aPrev) + _
                                                        aAlive(i, j - 1, aPrev)
                                            Else 'middle
                                                iactiveneighbors = aAlive(i - 1, j - 1, aPrev) + aAlive(i - 1, j, aPrev) + aAlive(i - 1, j + 1, aPrev) + _
                                                        aAlive(i, j - 1, aPrev) + aAlive(i, j + 1, aPrev)
                                            End If
                                        Else 'middle row
                                            If (j = 0) Then 'left
                                                iactiveneighbors = aAlive(i - 1, j, aPrev) + aAlive(i - 1, j + 1, aPrev) + _
                                                        aAlive(i, j + 1, aPrev) + aAlive(i + 1, j, aPrev) + aAlive(i + 1, j + 1, aPrev)
                                            ElseIf (j = Cols - 1) Then 'right
                                                iactiveneighbors = aAlive(i - 1, j - 1, aPrev) + aAlive(i - 1, j, aPrev) + _
                                                        aAlive(i, j - 1, aPrev) + aAlive(i + 1, j - 1, aPrev) + aAlive(i + 1, j, aPrev)
                                            Else 'middle
                                                iactiveneighbors = aAlive(i - 1, j - 1, aPrev) + aAlive(i - 1, j, aPrev) + aAlive(i - 1, j + 1, aPrev) + _
                                                        aAlive(i, j - 1, aPrev) + aAlive(i, j + 1, aPrev) + aAlive(i + 1, j - 1, aPrev) + _
                                                        aAlive(i + 1, j, aPrev) + aAlive(i + 1, j + 1, aPrev)
                                            End If
                                        End If
                                    End If
                                    ' end if bCoreOnly
                                    'there has to be at least 1 alive neighbor from the previous time step
                                    'to be able to run. Then evaluate the spread event
                                    If EvaluateSpread(iactiveneighbors, dSpread(i, j) * dSpreadProbability) Then
                                        'new spread
                                        aBornTimes(i, j, aCurr) = iActivePeriod
                                        aAlive(i, j, aCurr) = 1
                                        lSpreadCount += 1
                                        iNewSpreads += 1
                                        iNewCells += 1

                                        UpdateActiveLimits(i, j)

                                    End If
                                ElseIf aBornTimes(i, j, aPrev) > 0 AndAlso iActivePeriod - aBornTimes(i, j, aPrev) >= EventDuration Then
                                    'cell was alive in previous time period but has reached the end of its event duration
                                    'no need to reset the aBornTimes raster since these are checked for previously expired events
                                    'just set an end time step on this raster.
                                    aBornTimes(i, j, aCurr) = -1
                                    aAlive(i, j, aCurr) = 0
                                    iExpiredCount += 1
                                    iNewExpired += 1
                                End If
                            Next j
                            System.Windows.Forms.Application.DoEvents()
                        Next i
                    End If

                    ' The net count of active cells. The spread scan is skipped entirely while it
                    ' is zero.
                    iGrowingCells += iNewCells - iNewExpired

                    'switch the values of aCurr and aPrev
                    If aCurr = 1 Then
                        aCurr = 0
                        aPrev = 1
                    Else
                        aCurr = 1
                        aPrev = 0
                    End If

                    'save summaries
                    SummaryVariables(iIter, iActivePeriod - 1, 0) = iTotalEvents
                    SummaryVariables(iIter, iActivePeriod - 1, 1) = iNewCells
                    SummaryVariables(iIter, iActivePeriod - 1, 2) = iEventResponses
                    SummaryVariables(iIter, iActivePeriod - 1, 3) = lSpreadCount
                    SummaryVariables(iIter, iActivePeriod - 1, 4) = iNewSpreads
                    SummaryVariables(iIter, iActivePeriod - 1, 5) = iExpiredCount
                    SummaryVariables(iIter, iActivePeriod - 1, 6) = iNewExpired
                    SummaryVariables(iIter, iActivePeriod - 1, 7) = iGrowingCells

                    ' This runs after the buffer swap, so aPrev now holds the state just computed
                    ' for this step, and that is what gets written.
                    If iActivePeriod Mod WritingFrequency = 0 OrElse iActivePeriod = SimulationDuration Then
                        'create the raster having values
                        'create the output cache raster
                        RW = New RTRasterWriter(MsgLog)
                        ' The name is prefix + "i" + iteration + "t" + step. For example, prefix
                        ' "run", iteration 2 and step 10 give "runi2t10.img".
                        RW.OpenRasterDataset(sDir & "\" & sPrefix & "i" & iIter + 1 & "t" & iActivePeriod & ".img", _
                                             rstPixelType.PT_CHAR, 1, RRSpread.CellSizeX, RRSpread.CellSizeY, _
                                             Rows, Cols, RRSpread.XMin, RRSpread.YMin, RRSpread.SpatialReference)

                        'read a pixel block back into this raster
                        PBOutput = RW.GetWriterWindow(0, False)
                        'check for null here. If null, print error message and exit - possibly file has already been created and GMEs
                        'is not set to overwrite existing files
                        If PBOutput Is Nothing Then
                            MsgLog.AddMessage("Unable to create output raster. Raster may already exist. Please ensure the specified prefix results in a unique file naming convention.", _
                                              SEMessageType.mtError)
                            G_ERROR = True
                            Return False
                        End If

                        ' PixelData is indexed (column, row), hence j2(j, i).
                        j2 = PBOutput.PixelData(0)

                        For i = 0 To Rows - 1
                            For j = 0 To Cols - 1
                                If dProbabilities(i, j) = -1 Then
                                    j2(j, i) = RW.NoDataValue
                                Else
                                    Select Case aBornTimes(i, j, aPrev)
                                        ' Output codes: 1 for never active, 2 for active, 3 for
                                        ' expired. NoData follows the susceptibility raster.
                                        Case -1 : j2(j, i) = 3 'previously expired
                                        Case 0 : j2(j, i) = 1 'never been active
                                        Case Else : j2(j, i) = 2 'currently active
                                    End Select
                                End If
                            Next j
                        Next i

                        PBOutput.PixelData(0) = j2
                        RW.WriteWindowPixelBlock(PBOutput)

                        'clean up
                        j2 = Nothing

                        RW.ComputeStatsAndHistogram(True)
                        RW.ReleaseCOMObjects() : RW = Nothing

                    End If


                    ' The loop always runs exactly SimulationDuration steps. The flag is set only
                    ' after the final step is recorded and written.
                    If iActivePeriod = SimulationDuration Then bDone = True
                    iActivePeriod += 1
                    System.Windows.Forms.Application.DoEvents()
                    ' Exit For skips the remaining iterations. Their summary rows stay zero but
                    ' are still written and averaged over Iters.
                    If G_CANCEL_ALL_PROCESSING Then Exit For
                End While

            Next iIter

            'build up some strings to use in the metrics output and log
            'write out some overall summaries

            Dim strmWrite As System.IO.StreamWriter
            Dim fstream As System.IO.FileStream

            ' CreateNew throws if the file already exists. The Catch block then sets G_ERROR.
            fstream = New System.IO.FileStream(sDir & "\" & sPrefix & "_rawdata.csv", io.FileMode.CreateNew)
            strmWrite = New System.IO.StreamWriter(fstream)

            strmWrite.WriteLine("ITERATION,TIMESTEP,EVENTCOUNT,NEWEVENTS,EVENTRESPONSES,SPREADCOUNT,NEWSPREADS,EXPIREDCOUNT,NEWEXPIRES,ACTIVECELLS")

            For i = 0 To Iters - 1
                For j = 0 To SimulationDuration - 1
                    ' TIMESTEP here is zero-based, while raster file names use the one-based step.
                    strmWrite.WriteLine(i + 1 & "," & j & "," & SummaryVariables(i, j, 0) & _
                           "," & SummaryVariables(i, j, 1) & "," & SummaryVariables(i, j, 2) & "," & _
                           SummaryVariables(i, j, 3) & "," & SummaryVariables(i, j, 4) & "," & _
                           SummaryVariables(i, j, 5) & "," & SummaryVariables(i, j, 6) & "," & _
                           SummaryVariables(i, j, 7))
                Next j
            Next i

            strmWrite.Close()
            strmWrite = Nothing
            fstream.Close()
            fstream = Nothing

            fstream = New System.IO.FileStream(sDir & "\" & sPrefix & "_meansxtime.csv", io.FileMode.CreateNew)
            strmWrite = New System.IO.StreamWriter(fstream)

            'write the means by run time step to a separate file for easy plotting
            Dim dMeans(SimulationDuration - 1, 7) As Double
            strmWrite.WriteLine("TIMESTEP,EVENTCOUNT,NEWEVENTS,EVENTRESPONSES,SPREADCOUNT,NEWSPREADS,EXPIREDCOUNT,NEWEXPIRES,ACTIVECELLS")
            For i = 0 To SimulationDuration - 1
                'do the means by time step here...
                For j = 0 To 7
                    For h As Integer = 0 To Iters - 1
                        dMeans(i, j) += SummaryVariables(h, i, j)
                    Next h
                Next j
                For j = 0 To 7
                    ' Divides by Iters even when cancellation left later iterations unfilled.
                    dMeans(i, j) = dMeans(i, j) / Iters
                Next j

                strmWrite.WriteLine(i & "," & dMeans(i, 0) & "," & dMeans(i, 1) & "," & dMeans(i, 2) & _
                "," & dMeans(i, 3) & "," & dMeans(i, 4) & "," & dMeans(i, 5) & _
               "," & dMeans(i, 6) & "," & dMeans(i, 7))
            Next i

            strmWrite.Close()
            strmWrite = Nothing
            fstream.Close()
            fstream = Nothing

            'write a summary model log

            fstream = New System.IO.FileStream(sDir & "\" & sPrefix & "_modelsummary.txt", io.FileMode.CreateNew)
            strmWrite = New System.IO.StreamWriter(fstream)

            strmWrite.WriteLine("GME CELLULAR AUTOMATA GRID SPREAD SIMULATION")
            strmWrite.WriteLine("")
            strmWrite.WriteLine("PARAMETERS")
            strmWrite.WriteLine("")

            strmWrite.WriteLine("Susceptibility raster: " & RRSusceptible.RasterDataSet.CompleteName)
            strmWrite.WriteLine("Spread raster: " & RRSpread.RasterDataSet.CompleteName)

            strmWrite.WriteLine("Iterations: " & Iters)
            strmWrite.WriteLine("Simulation duration (time steps): " & SimulationDuration)
            strmWrite.WriteLine("Susceptibility constant: " & dSusceptibility)
            strmWrite.WriteLine("Spread probability constant: " & dSpreadProbability)
            strmWrite.WriteLine("Event rate: " & ERate)
            strmWrite.WriteLine("Event duration: " & EventDuration)
            strmWrite.WriteLine("Force event at start: " & bForce)
            strmWrite.WriteLine("Output folder: " & sDir)
            strmWrite.WriteLine("Output prefix: " & sPrefix)
            strmWrite.WriteLine("Output raster writing frequency (time steps): " & WritingFrequency)
            strmWrite.WriteLine("")
            strmWrite.WriteLine("PROCESSING SUMMARY (AMONG ALL ITERATIONS)")
            ' The last time-step row holds the running totals, so its means are per-iteration
            ' means of the totals.
            strmWrite.WriteLine("Mean total number of events: " & dMeans(SimulationDuration - 1, 0))
            strmWrite.WriteLine("Mean total number of events that triggered a response: " & dMeans(SimulationDuration - 1, 2))
            strmWrite.WriteLine("Mean total number of spread events: " & dMeans(SimulationDuration - 1, 3))
            strmWrite.WriteLine("Mean total number of expired events: " & dMeans(SimulationDuration - 1, 5))
            strmWrite.WriteLine("Mean total number of cells active at end of simulation: " & dMeans(SimulationDuration - 1, 7))
            strmWrite.WriteLine("")
            'processing time
            strmWrite.WriteLine("PROCESSING TIME:" & System.Math.Round(DateDiff(DateInterval.Minute, dtStart, Now)) & " minutes")
            strmWrite.Close()
            strmWrite = Nothing
            fstream.Close()
            fstream = Nothing

        Catch ex As Exception
            G_ERROR = True
            If G_DEBUG Then
                ShowErrorMessage(ex)
                Return False
            Else
                Throw
            End If
        Finally
            ReleaseCOMObject(PBSusceptible)
            ReleaseCOMObject(PBSpread)
            ReleaseCOMObject(RW)
            StatusMessage = ""
            InformProgress(0)
        End Try

        Return True

    End Function

End Class
End Namespace
