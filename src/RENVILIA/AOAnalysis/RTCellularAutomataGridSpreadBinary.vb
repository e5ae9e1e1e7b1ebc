Imports System.Windows.Forms
Imports System.Math
Imports System.IO
Imports ESRI.ArcGIS.Geodatabase
Imports GardaTia.RENVILIA.Math

Namespace RENVILIA.AOAnalysis
''' <summary>
''' Runs the grid spread simulation over Iters runs. Each step reads neighbour counts only from the
''' current plane and writes the next plane, then the two planes swap.
''' </summary>
Friend Class RTCellularAutomataGridSpreadBinary : Inherits BTProgressMonitor
    Private RRSpread As RTRasterReader 'reference to an RTRasterReasder object
    Private RRSusceptible As RTRasterReader 'Reference to an RTRasterReader object
    Private dSusceptibility As Double = 1.0 'susceptibilty constant
    ''' <summary>
    ''' Only Doubles in (0, 1] are stored here after the default; CDbl converts the value for the
    ''' binomial setup.
    ''' </summary>
    Private dSpreadProbability As Object = 1 'raster value containing the spread probability for each cell; alternatively a constant between 0-1
    Private Iters As Integer = 1 'Number of iterations of the simulation
    Private bForce As Boolean = False
    Private EventDuration As Integer  'Duration in time steps
    Private SimulationDuration As Integer 'Duration (time steps)
    Private ERate As Double 'Event rate used when simulating random events
    Private SummaryVariables(,,) As Double
    Private dtStart As Date
    Private WritingFrequency As Integer
    Private sDir As String
    Private sPrefix As String
    Private Rows As Integer
    Private Cols As Integer
    Private ActiveRowMin As Integer = -1
    Private ActiveRowMax As Integer
    Private ActiveColMin As Integer
    Private ActiveColMax As Integer
    Private bCoreOnly As Boolean = True

    Friend WriteOnly Property InputSusceptibilityRasterReader() As RTRasterReader
        Set(ByVal Value As RTRasterReader)
            RRSusceptible = Value
        End Set
    End Property
    Friend WriteOnly Property InputSpreadProbabilityRasterReader() As RTRasterReader
        Set(ByVal Value As RTRasterReader)
            RRSpread = Value
            ' The spread reader sets the grid size used for both inputs. It must be set before
            ' Calculate, and the susceptibility window must be at least this large.
            Me.Rows = RRSpread.ReaderWindowSizeRows
            Me.Cols = RRSpread.ReaderWindowSizeColumns
        End Set
    End Property

    Friend Property Iterations() As Integer
        Get
            Iterations = Me.Iters
        End Get
        Set(ByVal Value As Integer)
            ' Zero or negative values are ignored and the previous count kept.
            If Value > 0 Then
                Iters = Value
            End If
        End Set
    End Property
    Friend WriteOnly Property SpreadConstant() As Double
        Set(ByVal Value As Double)
            ' Values outside (0, 1] are ignored and the previous value kept; the default is 1.
            If Value > 0.0 AndAlso Value <= 1.0 Then
                dSpreadProbability = Value
            End If
        End Set
    End Property
    Friend WriteOnly Property SusceptibilityConstant() As Double
        Set(ByVal Value As Double)
            ' Values outside (0, 1] are ignored and the previous value kept; the default is 1.
            If Value > 0.0 AndAlso Value <= 1.0 Then
                dSusceptibility = Value
            End If
        End Set
    End Property
    Friend WriteOnly Property ForceEventAtStart() As Boolean
        Set(ByVal Value As Boolean)
            bForce = Value
        End Set
    End Property
    Friend WriteOnly Property EventDurationTimeSteps() As Integer
        Set(ByVal Value As Integer)
            ' Values below 1 are ignored; if never set, EventDuration is 0.
            If Value >= 1 Then
                Me.EventDuration = Value
            End If
        End Set
    End Property
    Friend WriteOnly Property SimulationDurationTimeSteps() As Integer
        Set(ByVal Value As Integer)
            Me.SimulationDuration = Value
        End Set
    End Property
    Friend WriteOnly Property EventRate() As Double
        Set(ByVal Value As Double)
            Me.ERate = Value
        End Set
    End Property
    Friend WriteOnly Property RasterWritingFrequency() As Integer
        Set(ByVal Value As Integer)
            ' Negative values are ignored.
            If Value >= 0 Then
                Me.WritingFrequency = Value
            End If 'zero value will cause the output rasters to be written at the end only
        End Set
    End Property
    Friend WriteOnly Property OutputFolder() As String
        Set(ByVal Value As String)
            sDir = Value
        End Set
    End Property
    Friend WriteOnly Property OutputPrefix() As String
        Set(ByVal Value As String)
            sPrefix = Value
        End Set
    End Property
    ''' <summary>
    ''' Keeps the scan window as the bounding box of every cell that has held an event, grown by one
    ''' cell on each side and clamped to the grid, because only neighbours of active cells can catch
    ''' a spread. ActiveRowMin = -1 marks an empty box, and within an iteration the box only grows.
    ''' Example: on a 10x10 grid a first event at (5,5) gives rows 4-6 and cols 4-6.
    ''' </summary>
    Private Sub UpdateActiveLimits(ByVal r As Integer, ByVal c As Integer)
        If Me.ActiveRowMin = -1 Then
            Me.ActiveRowMin = r - 1
            If Me.ActiveRowMin < 0 Then
                Me.ActiveRowMin = 0
            End If
            Me.ActiveRowMax = r + 1
            If Me.ActiveRowMax > Me.Rows - 1 Then
                Me.ActiveRowMax = Me.Rows - 1
            End If
            Me.ActiveColMin = c - 1
            If Me.ActiveColMin < 0 Then
                Me.ActiveColMin = 0
            End If
            Me.ActiveColMax = c + 1
            If Me.ActiveColMax > Me.Cols - 1 Then
                Me.ActiveColMax = Me.Cols - 1
            End If
            ' Once the box touches any grid edge, bCoreOnly goes False and nothing here sets it
            ' back. While it is True every scanned cell has all eight neighbours inside the
            ' arrays, so the unchecked sum is in range. Example: a first event at (0,4) gives rows
            ' 0-1, which touches row 0.
            If Me.ActiveColMin = 0 OrElse Me.ActiveColMax = Me.Cols - 1 OrElse _
                Me.ActiveRowMin = 0 OrElse Me.ActiveRowMax = Me.Rows - 1 Then
                Me.bCoreOnly = False
            End If
        Else
            If r <= Me.ActiveRowMin Then
                Me.ActiveRowMin = r - 1
                If Me.ActiveRowMin < 0 Then
                    Me.ActiveRowMin = 0
                End If
            ElseIf r >= Me.ActiveRowMax Then
                Me.ActiveRowMax = r + 1
                If Me.ActiveRowMax > Me.Rows - 1 Then
                    Me.ActiveRowMax = Me.Rows - 1
                End If
            End If
            If c <= Me.ActiveColMin Then
                Me.ActiveColMin = c - 1
                If Me.ActiveColMin < 0 Then
                    Me.ActiveColMin = 0
                End If
            ElseIf c >= Me.ActiveColMax Then
                Me.ActiveColMax = c + 1
                If Me.ActiveColMax > Me.Cols - 1 Then
                    Me.ActiveColMax = Me.Cols - 1
                End If
            End If
            If Me.ActiveColMin = 0 OrElse Me.ActiveColMax = Me.Cols - 1 OrElse _
                Me.ActiveRowMin = 0 OrElse Me.ActiveRowMax = Me.Rows - 1 Then
                Me.bCoreOnly = False
            End If
        End If
    End Sub
    Friend Function Calculate() As Boolean
        Dim iterand As Integer
        Dim iMainLoopIterand As Integer
        Dim rc As Integer
        Dim TimeStep As Integer 'holds the current time step of the simulation
        ' Cell states are 0 for no event, a positive value for the time step the event began, and
        ' -1 for expired. TimeStep starts at 1, so a start time is never 0. -1 is final, because
        ' spread needs 0 and expiry needs a positive value. The last index selects one of two
        ' planes, current or next.
        Dim Events(,,) As Integer 'this array holds the state of all cells for the current time step in the process 
        ' Holds 1 for a cell that received an event and 0 once it expires, so the sum over eight
        ' neighbours is 0-8.
        Dim EventsDataBufferA(,,) As Byte 'this holds a numeric value that represents the total count of events for adjacent cells; these values are used to generate the event for all center cells for the current time step in the loop
        Dim CurrentTimeStepIndex As Integer = 0 'holds the index (0/1) for the EventsDatabuffer and Events arrays that have the most recent timestep we have finished processing
        Dim NextTimeStepIndex As Integer = 1 'holds the index (0/1) for the EventsDatabuffer and Events arrays that have the current timestep we are processing
        Dim nSpread As Integer 'holds the random event spread count for the current cell

        Dim nEvents As Double 'holds the total number of events for the current iteration
        Dim nTotalNewEvents As Double 'holds the total number of new events for the current iteration
        Dim nEventsTriggeringResponse As Double 'holds the total number of events for the current iteration that trigger a response
        Dim nTotalNewSpreads As Double 'holds the total number of new spread events that occurred during the current iteration
        Dim nNewSpreads As Integer
        Dim nExpired As Double 'holds the total number of expired events for the current iteration
        Dim nTotalNewExpires As Double
        Dim CellEventCode As Integer
        Dim ActiveCells As Double

        Dim RS(7) As RandomNumberGenerator 'array containing random number generators for the different cases of Spreads
        Dim RSEvents As New RandomNumberGenerator 'Random number generators for the events
        For iterand = 0 To 7
            RS(iterand) = New RandomNumberGenerator
        Next
        Dim rciwSpread As ESRI.ArcGIS.DataSourcesRaster.IPixelBlock3
        Dim riwSpread As ESRI.ArcGIS.DataSourcesRaster.IPixelBlock3 = Nothing
        Dim riwSusceptible As ESRI.ArcGIS.DataSourcesRaster.IPixelBlock3 = Nothing
        Dim lPtr As Object
        Dim res As Boolean
        Dim i, j As Integer
        Dim SpreadProbArray(,) As Double 'this holds the Spread probabilty values of the current reader window
        Dim SusceptibilityArray(,) As Double 'this holds the susceptibility values of the current reader window
        Dim RW As RTRasterWriter = Nothing
        Dim fs As FileStream
        Dim sw As StreamWriter
        Dim MeanSummaryVariables(,) As Double


        Try


            dtStart = Now
            ' ERate is the Poisson mean of new random ignition attempts per time step.
            RSEvents.SetDistributionPoisson(ERate)
            ' RS(k) is a binomial with k+1 trials, one spread attempt per active neighbour, each
            ' succeeding with the constant dSpreadProbability. A cell with n active neighbours
            ' draws from RS(n-1) and ignites when at least one attempt succeeds, i.e. with
            ' probability 1-(1-p)^n. For p = 0.2 and n = 3 that is 1 - 0.8^3 = 0.488.
            For iterand = 0 To 7
                Select Case iterand
                    Case 0
                        RS(iterand).SetDistributionBinomial(1, CDbl(dSpreadProbability))
                    Case 1
                        RS(iterand).SetDistributionBinomial(2, CDbl(dSpreadProbability))
                    Case 2
                        RS(iterand).SetDistributionBinomial(3, CDbl(dSpreadProbability))
                    Case 3
                        RS(iterand).SetDistributionBinomial(4, CDbl(dSpreadProbability))
                    Case 4
                        RS(iterand).SetDistributionBinomial(5, CDbl(dSpreadProbability))
                    Case 5
                        RS(iterand).SetDistributionBinomial(6, CDbl(dSpreadProbability))
                    Case 6
                        RS(iterand).SetDistributionBinomial(7, CDbl(dSpreadProbability))
                    Case 7
                        RS(iterand).SetDistributionBinomial(8, CDbl(dSpreadProbability))
                End Select
            Next
            'get the reader window for this function
            riwSusceptible = RRSusceptible.GetReaderWindow(0, False)
            riwSpread = RRSpread.GetReaderWindow(0, False)

            ' Replacing 0 with SimulationDuration makes the Mod test below true only at the last
            ' step. The model summary then shows this value as the frequency.
            If Me.WritingFrequency = 0 Then
                'set the Writing frequency for the rasters to the maximum duration 
                Me.WritingFrequency = SimulationDuration
            End If

            'Load the spread probabilities from the spread probability image
            ReDim Events(Rows - 1, Cols - 1, 1)
            ReDim EventsDataBufferA(Rows - 1, Cols - 1, 1)
            ReDim SummaryVariables(Iters - 1, SimulationDuration - 1, 7)
            ReDim SpreadProbArray(Rows - 1, Cols - 1)

            For iMainLoopIterand = 0 To Rows - 1
                For iterand = 0 To Cols - 1
                    ' GetNoDataMaskVal returns 0 for nodata cells. They are stored as -1, which
                    ' the spread test (> 0) and the placement test (<> -1) then exclude. Pixel
                    ' blocks take (column, row), while these arrays are (row, column).
                    If riwSpread.GetNoDataMaskVal(0, iterand, iMainLoopIterand) = 0 Then
                        SpreadProbArray(iMainLoopIterand, iterand) = -1
                    Else
                        SpreadProbArray(iMainLoopIterand, iterand) = CDbl(riwSpread.GetVal(0, iterand, iMainLoopIterand))
                    End If
                Next
            Next
            'Load the Initial Susceptibility from the susceptibility image
            ReDim SusceptibilityArray(Rows - 1, Cols - 1)

            For iMainLoopIterand = 0 To Rows - 1
                For iterand = 0 To Cols - 1
                    If riwSusceptible.GetNoDataMaskVal(0, iterand, iMainLoopIterand) = 0 Then
                        SusceptibilityArray(iMainLoopIterand, iterand) = -1
                    Else
                        SusceptibilityArray(iMainLoopIterand, iterand) = CDbl(riwSusceptible.GetVal(0, iterand, iMainLoopIterand))
                    End If
                Next
            Next

            For rc = 0 To Iters - 1
                Me.StatusMessage = "Simulating (iteration " & rc + 1 & " of " & Iters & ")..."

                'at the beginning of each iteration, reset the counters
                nEvents = 0
                nEventsTriggeringResponse = 0
                ActiveCells = 0
                nExpired = 0
                nTotalNewSpreads = 0
                TimeStep = 1
                CurrentTimeStepIndex = 1
                NextTimeStepIndex = 0
                ' Each iteration starts from an empty grid: no cell state, no buffer and no
                ' active window is kept from the previous run.
                ReDim Events(Rows - 1, Cols - 1, 1)
                ReDim EventsDataBufferA(Rows - 1, Cols - 1, 1)
                Me.ActiveRowMin = -1
                Me.bCoreOnly = True
                res = False
                While Not res
                    'inform progress
                    InformProgress(CInt(Int(TimeStep * 100 / SimulationDuration)))
                    nTotalNewEvents = 0
                    nTotalNewExpires = 0
                    nNewSpreads = 0
                    nSpread = CInt(RSEvents.NextValue)

                    'use FORCE event if necessary and we're at the beginning 
                    If TimeStep = 1 AndAlso nSpread = 0 AndAlso bForce = True Then
                        ' Forcing applies only to the first step of each iteration: the Poisson
                        ' draw is repeated until it is positive. With a low rate most draws are 0,
                        ' and the G_MAX_ATTEMPTS limit then returns False.
                        i = 0
                        Do While nSpread <= 0
                            nSpread = CInt(RSEvents.NextValue)
                            i = i + 1
                            If i > G_MAX_ATTEMPTS Then
                                MsgLog.AddMessage("Could not generate an event given the specified rate parameter in " & G_MAX_ATTEMPTS & " attempts. Please check your parameter values", SEMessageType.mtError)
                                Return False
                            End If
                        Loop
                    End If

                    nEvents = nEvents + nSpread
                    ' The current step is carried into the next one first, so the events placed
                    ' below stand, and expired cells stay expired once none is active.
                    If Me.ActiveRowMin >= 0 Then
                        For iMainLoopIterand = Me.ActiveRowMin To Me.ActiveRowMax
                            For iterand = Me.ActiveColMin To Me.ActiveColMax
                                Events(iMainLoopIterand, iterand, NextTimeStepIndex) = Events(iMainLoopIterand, iterand, CurrentTimeStepIndex)
                                EventsDataBufferA(iMainLoopIterand, iterand, NextTimeStepIndex) = EventsDataBufferA(iMainLoopIterand, iterand, CurrentTimeStepIndex)
                            Next
                        Next
                    End If
                    'check if we need to create any events by trying to find a random cell which isn't on the NoEvents list
                    If nSpread > 0 Then
                        'have to make sure we places as many events as we have to
                        i = 0
                        ' Here nSpread counts the ignition attempts still to place. An attempt is
                        ' used up on any cell with data, whether or not the susceptibility draw
                        ' succeeds. So nEvents counts attempts, and nEventsTriggeringResponse
                        ' counts only those that took. Nodata cells are retried without using one
                        ' up. i counts every try in this step, and more than G_MAX_ATTEMPTS tries
                        ' ends the run with False.
                        Do While nSpread <> 0
                            'get a random row/col and check it
                            iMainLoopIterand = G_MASTER_RANDOM.Next(0, Rows)
                            iterand = G_MASTER_RANDOM.Next(0, Cols)
                            If SusceptibilityArray(iMainLoopIterand, iterand) <> -1 Then

                                ' The draw succeeds with probability equal to the cell
                                ' susceptibility times the constant. For example 0.6 * 0.5 gives
                                ' 0.3, and a product of 1 or more always succeeds.
                                If G_MASTER_RANDOM.NextDouble <= SusceptibilityArray(iMainLoopIterand, iterand) * dSusceptibility Then
                                    'create a new event
                                    Events(iMainLoopIterand, iterand, NextTimeStepIndex) = TimeStep
                                    EventsDataBufferA(iMainLoopIterand, iterand, NextTimeStepIndex) = 1
                                    nEventsTriggeringResponse = nEventsTriggeringResponse + 1
                                    nTotalNewEvents = nTotalNewEvents + 1
                                    UpdateActiveLimits(iMainLoopIterand, iterand)
                                End If
                                nSpread = nSpread - 1
                            End If
                            i = i + 1
                            If i > G_MAX_ATTEMPTS Then
                                MsgLog.AddMessage("Could not place events in " & G_MAX_ATTEMPTS & " attempts. Please check the input rasters", SEMessageType.mtError)
                                Return False
                            End If
                        Loop
                    End If

                    ' ActiveCells is updated only after the scan. A step that begins with no
                    ' active cells skips the scan, even if it has just placed events.
                    If ActiveCells > 0 Then
                        'loop thorough all cells to apply the event spread rules
                        For iMainLoopIterand = Me.ActiveRowMin To Me.ActiveRowMax
                            ' Only cells in state 0 whose spread value is above 0 can ignite, so
                            ' nodata (-1) and zero-spread cells never catch a spread. The per-cell
                            ' spread value only gates the cell; the draw itself uses the constant.
                            For iterand = Me.ActiveColMin To Me.ActiveColMax
                                'let's calculate what the current state of the cell should be for the next time step based on states of cell and adjacent cells in the current time step (i.e.CurrentTimeStepIndex) 
                                'run the spreading rule only for cells which are not active
                                If Events(iMainLoopIterand, iterand, NextTimeStepIndex) = 0 AndAlso SpreadProbArray(iMainLoopIterand, iterand) > 0 Then
                                    'next, calculate the sg value for this center cell (i1,j1) by summing the values of all adjacent cells; the value of the sg or total count of events for the eight adjacent cells can be from 0-8
                                    
                                    If Me.bCoreOnly Then
                                        'we do not need the bounds checking
                                        CellEventCode = EventsDataBufferA(iMainLoopIterand - 1, iterand - 1, CurrentTimeStepIndex) + _
                                            EventsDataBufferA(iMainLoopIterand - 1, iterand, CurrentTimeStepIndex) + _
                                            EventsDataBufferA(iMainLoopIterand - 1, iterand + 1, CurrentTimeStepIndex) + _
                                            EventsDataBufferA(iMainLoopIterand, iterand - 1, CurrentTimeStepIndex) + _
                                            EventsDataBufferA(iMainLoopIterand, iterand + 1, CurrentTimeStepIndex) + _
                                            EventsDataBufferA(iMainLoopIterand + 1, iterand - 1, CurrentTimeStepIndex) + _
                                            EventsDataBufferA(iMainLoopIterand + 1, iterand, CurrentTimeStepIndex) + _
                                            EventsDataBufferA(iMainLoopIterand + 1, iterand + 1, CurrentTimeStepIndex)
                                    Else
                                        'we need to check for bounds on the loops
                                        CellEventCode = 0
                                        If iMainLoopIterand = 0 Then
                                            If iterand = 0 Then
                                                'corner cell
                                                CellEventCode = EventsDataBufferA(iMainLoopIterand, iterand + 1, CurrentTimeStepIndex) + _
                                                    EventsDataBufferA(iMainLoopIterand + 1, iterand, CurrentTimeStepIndex) + _
                                                    EventsDataBufferA(iMainLoopIterand + 1, iterand + 1, CurrentTimeStepIndex)
                                            ElseIf iterand = Cols - 1 Then
                                                'corner cell
                                                CellEventCode = EventsDataBufferA(iMainLoopIterand, iterand - 1, CurrentTimeStepIndex) + _
                                                    EventsDataBufferA(iMainLoopIterand + 1, iterand - 1, CurrentTimeStepIndex) + _
                                                    EventsDataBufferA(iMainLoopIterand + 1, iterand, CurrentTimeStepIndex)
                                            Else
                                                'other cells
                                                CellEventCode = EventsDataBufferA(iMainLoopIterand, iterand - 1, CurrentTimeStepIndex) + _
                                                    EventsDataBufferA(iMainLoopIterand, iterand + 1, CurrentTimeStepIndex) + _
                                                    EventsDataBufferA(iMainLoopIterand + 1, iterand - 1, CurrentTimeStepIndex) + _
                                                    EventsDataBufferA(iMainLoopIterand + 1, iterand, CurrentTimeStepIndex) + _
                                                    EventsDataBufferA(iMainLoopIterand + 1, iterand + 1, CurrentTimeStepIndex)
                                            End If
                                        ElseIf iMainLoopIterand = Rows - 1 Then
                                            If iterand = 0 Then
                                                'corner cell
                                                CellEventCode = EventsDataBufferA(iMainLoopIterand - 1, iterand, CurrentTimeStepIndex) + _
                                                    EventsDataBufferA(iMainLoopIterand - 1, iterand + 1, CurrentTimeStepIndex) + _
                                                    EventsDataBufferA(iMainLoopIterand, iterand + 1, CurrentTimeStepIndex)
                                            ElseIf iterand = Cols - 1 Then
                                                'corner cell
                                                CellEventCode = EventsDataBufferA(iMainLoopIterand - 1, iterand - 1, CurrentTimeStepIndex) + _
                                                    EventsDataBufferA(iMainLoopIterand - 1, iterand, CurrentTimeStepIndex) + _
                                                    EventsDataBufferA(iMainLoopIterand, iterand - 1, CurrentTimeStepIndex)
                                            Else
                                                'other cells
                                                CellEventCode = EventsDataBufferA(iMainLoopIterand - 1, iterand - 1, CurrentTimeStepIndex) + _
                                                    EventsDataBufferA(iMainLoopIterand - 1, iterand, CurrentTimeStepIndex) + _
                                                    EventsDataBufferA(iMainLoopIterand - 1, iterand + 1, CurrentTimeStepIndex) + _
                                                    EventsDataBufferA(iMainLoopIterand, iterand - 1, CurrentTimeStepIndex) + _
                                                    EventsDataBufferA(iMainLoopIterand, iterand + 1, CurrentTimeStepIndex)
                                            End If
                                        ElseIf iterand = 0 Then
                                            'edge cell
                                            CellEventCode = EventsDataBufferA(iMainLoopIterand - 1, iterand, CurrentTimeStepIndex) + _
                                                EventsDataBufferA(iMainLoopIterand - 1, iterand + 1, CurrentTimeStepIndex) + _
                                                EventsDataBufferA(iMainLoopIterand, iterand + 1, CurrentTimeStepIndex) + _
                                                EventsDataBufferA(iMainLoopIterand + 1, iterand, CurrentTimeStepIndex) + _
                                                EventsDataBufferA(iMainLoopIterand + 1, iterand + 1, CurrentTimeStepIndex)
                                        ElseIf iterand = Cols - 1 Then
                                            'edge cell
                                            CellEventCode = EventsDataBufferA(iMainLoopIterand - 1, iterand - 1, CurrentTimeStepIndex) + _
                                                EventsDataBufferA(iMainLoopIterand - 1, iterand, CurrentTimeStepIndex) + _
                                                EventsDataBufferA(iMainLoopIterand, iterand - 1, CurrentTimeStepIndex) + _
                                                EventsDataBufferA(iMainLoopIterand + 1, iterand - 1, CurrentTimeStepIndex) + _
                                                EventsDataBufferA(iMainLoopIterand + 1, iterand, CurrentTimeStepIndex)
                                        Else
                                            'normal cell(not in the outer border)
                                            CellEventCode = EventsDataBufferA(iMainLoopIterand - 1, iterand - 1, CurrentTimeStepIndex) + _
                                                EventsDataBufferA(iMainLoopIterand - 1, iterand, CurrentTimeStepIndex) + _
                                                EventsDataBufferA(iMainLoopIterand - 1, iterand + 1, CurrentTimeStepIndex) + _
                                                EventsDataBufferA(iMainLoopIterand, iterand - 1, CurrentTimeStepIndex) + _
                                                EventsDataBufferA(iMainLoopIterand, iterand + 1, CurrentTimeStepIndex) + _
                                                EventsDataBufferA(iMainLoopIterand + 1, iterand - 1, CurrentTimeStepIndex) + _
                                                EventsDataBufferA(iMainLoopIterand + 1, iterand, CurrentTimeStepIndex) + _
                                                EventsDataBufferA(iMainLoopIterand + 1, iterand + 1, CurrentTimeStepIndex)
                                        End If
                                    End If

                                    'decide whether the cell will spread in the next time step or not
                                    nSpread = 0
                                    'select case based on the CellEventCode and get the corresponding random value for the current time step
                                    Select Case CellEventCode
                                        ' A CellEventCode of 0 matches no case, so nSpread stays 0
                                        ' and a cell with no active neighbour never ignites by
                                        ' spread.
                                        Case 1
                                            nSpread = CInt(RS(0).NextValue)
                                        Case 2
                                            nSpread = CInt(RS(1).NextValue)
                                        Case 3
                                            nSpread = CInt(RS(2).NextValue)
                                        Case 4
                                            nSpread = CInt(RS(3).NextValue)
                                        Case 5
                                            nSpread = CInt(RS(4).NextValue)
                                        Case 6
                                            nSpread = CInt(RS(5).NextValue)
                                        Case 7
                                            nSpread = CInt(RS(6).NextValue)
                                        Case 8
                                            nSpread = CInt(RS(7).NextValue)
                                    End Select

                                    If nSpread > 0 Then
                                        Events(iMainLoopIterand, iterand, NextTimeStepIndex) = TimeStep
                                        EventsDataBufferA(iMainLoopIterand, iterand, NextTimeStepIndex) = 1
                                        nTotalNewSpreads = nTotalNewSpreads + 1
                                        nNewSpreads = nNewSpreads + 1
                                        nTotalNewEvents = nTotalNewEvents + 1
                                        UpdateActiveLimits(iMainLoopIterand, iterand)

                                    End If
                                ElseIf Events(iMainLoopIterand, iterand, CurrentTimeStepIndex) > 0 AndAlso (TimeStep - Events(iMainLoopIterand, iterand, CurrentTimeStepIndex)) >= Me.EventDuration Then
                                    'the event just expired from this cell; expire event on the next time step
                                    Events(iMainLoopIterand, iterand, NextTimeStepIndex) = -1
                                    ' An event that started at step 3 with EventDuration 2 is
                                    ' found expired when scanned at step 5 (5 - 3 >= 2). If
                                    ' EventDuration was never set it is 0, and an event expires on
                                    ' its first scan. Clearing the buffer stops the cell counting
                                    ' as an active neighbour.
                                    EventsDataBufferA(iMainLoopIterand, iterand, NextTimeStepIndex) = 0
                                    nExpired = nExpired + 1
                                    nTotalNewExpires = nTotalNewExpires + 1
                                End If
                            Next
                            ' DoEvents once per row keeps the form responsive and lets
                            ' G_CANCEL_ALL_PROCESSING be set mid-run.
                            System.Windows.Forms.Application.DoEvents()
                        Next

                    End If
                    'update counters
                    ActiveCells = ActiveCells + nTotalNewEvents - nTotalNewExpires

                    'swap NextTimeStep/CurrentTimeStep
                    If NextTimeStepIndex = 1 Then
                        NextTimeStepIndex = 0
                        CurrentTimeStepIndex = 1
                    Else
                        NextTimeStepIndex = 1
                        CurrentTimeStepIndex = 0
                    End If

                    ' Columns 0-7 follow the CSV headers from EVENTCOUNT to ACTIVECELLS. Columns
                    ' 0, 2, 3 and 5 accumulate over the iteration, 1 and 6 are per step, and 7 is
                    ' the running count of active cells.
                    SummaryVariables(rc, TimeStep - 1, 0) = nEvents
                    SummaryVariables(rc, TimeStep - 1, 1) = nTotalNewEvents
                    SummaryVariables(rc, TimeStep - 1, 2) = nEventsTriggeringResponse
                    SummaryVariables(rc, TimeStep - 1, 3) = nTotalNewSpreads
                    SummaryVariables(rc, TimeStep - 1, 4) = nNewSpreads
                    SummaryVariables(rc, TimeStep - 1, 5) = nExpired
                    SummaryVariables(rc, TimeStep - 1, 6) = nTotalNewExpires
                    SummaryVariables(rc, TimeStep - 1, 7) = ActiveCells

                    'check if we have to write the event raster
                    If TimeStep Mod Me.WritingFrequency = 0 OrElse TimeStep = SimulationDuration Then
                        'open the raster for this time step
                        RW = New RTRasterWriter(MsgLog)
                        ' Names are prefix, i, iteration, t, step. For example prefix run,
                        ' iteration 2, step 10 gives runi2t10.img.
                        RW.OpenRasterDataset(sDir & "\" & sPrefix & "i" & rc + 1 & "t" & TimeStep & ".img", rstPixelType.PT_CHAR, 1, RRSpread.CellSizeX, RRSpread.CellSizeY, Rows, Cols, RRSpread.XMin, RRSpread.YMin, RRSpread.SpatialReference)
                        rciwSpread = RW.GetWriterWindow(0, False)
                        If rciwSpread Is Nothing Then
                            MsgLog.AddMessage("Unable to create output raster. Raster may already exist. Please ensure the specified prefix results in a unique file naming convention.", SEMessageType.mtError)
                            G_ERROR = True
                            Return False
                        End If
                        'create the output array and write the output for this time step
                        lPtr = rciwSpread.PixelData(0)
                        ' Output codes are 1 for no event, 2 for active and 3 for expired. NoData
                        ' is written wherever susceptibility is nodata, so the output's nodata
                        ' follows the susceptibility raster, not the spread raster.
                        For iMainLoopIterand = 0 To Rows - 1
                            For iterand = 0 To Cols - 1
                                If SusceptibilityArray(iMainLoopIterand, iterand) = -1 Then
                                    lPtr(iterand, iMainLoopIterand) = RW.NoDataValue
                                Else
                                    Select Case Events(iMainLoopIterand, iterand, CurrentTimeStepIndex)
                                        Case -1 'expired
                                            lPtr(iterand, iMainLoopIterand) = 3
                                        Case 0 'no event
                                            lPtr(iterand, iMainLoopIterand) = 1
                                        Case Else
                                            lPtr(iterand, iMainLoopIterand) = 2
                                    End Select
                                End If
                            Next
                        Next
                        rciwSpread.PixelData(0) = lPtr
                        'write the data
                        RW.WriteWindowPixelBlock(rciwSpread)
                        lPtr = Nothing
                        RW.ComputeStatsAndHistogram(True)
                        RW.ReleaseCOMObjects()
                        RW = Nothing
                    End If

                    'test for condition of last iteration
                    If TimeStep = SimulationDuration Then
                        res = True
                    End If

                    'increment the time step
                    TimeStep = TimeStep + 1
                    System.Windows.Forms.Application.DoEvents()
                    ' Exit For leaves the time step loop and the iteration loop together. The
                    ' summary files are still written; steps that were not run stay at 0 but are
                    ' still averaged over all Iters.
                    If G_CANCEL_ALL_PROCESSING Then Exit For
                End While
            Next
            'write out a summary file of the overall results
            'first, write out the processed data/per iteration
            fs = New FileStream(sDir & "\" & sPrefix & "_rawdata.csv", FileMode.CreateNew)
            sw = New StreamWriter(fs)
            sw.WriteLine("ITERATION,TIMESTEP,EVENTCOUNT,NEWEVENTS,EVENTRESPONSES,SPREADCOUNT,NEWSPREADS,EXPIREDCOUNT,NEWEXPIRES,ACTIVECELLS")
            For rc = 0 To Iters - 1
                ' The TIMESTEP column is zero-based, one less than the step in the raster file
                ' names.
                For iterand = 0 To SimulationDuration - 1
                    sw.WriteLine((rc + 1) & "," & iterand & "," & SummaryVariables(rc, iterand, 0) & "," & _
                        SummaryVariables(rc, iterand, 1) & "," & SummaryVariables(rc, iterand, 2) & "," & _
                        SummaryVariables(rc, iterand, 3) & "," & SummaryVariables(rc, iterand, 4) & "," & _
                        SummaryVariables(rc, iterand, 5) & "," & SummaryVariables(rc, iterand, 6) & "," & SummaryVariables(rc, iterand, 7))
                Next
            Next
            sw.Close()
            sw = Nothing
            fs.Close()
            fs = Nothing

            'update mean values
            fs = New FileStream(sDir & "\" & sPrefix & "_meansxtime.csv", FileMode.CreateNew)
            sw = New StreamWriter(fs)
            ReDim MeanSummaryVariables(SimulationDuration - 1, 7)
            sw.WriteLine("TIMESTEP,EVENTCOUNT,NEWEVENTS,EVENTRESPONSES,SPREADCOUNT,NEWSPREADS,EXPIREDCOUNT,NEWEXPIRES,ACTIVECELLS")
            ' Each mean is the sum over iterations divided by Iters. For example, final-step
            ' EVENTCOUNT values of 10, 12, 8 and 6 give 9.
            For iterand = 0 To SimulationDuration - 1
                j = 0
                Do
                    For rc = 0 To Iters - 1
                        MeanSummaryVariables(iterand, j) = MeanSummaryVariables(iterand, j) + SummaryVariables(rc, iterand, j)
                    Next
                    j = j + 1
                Loop While j <= 7
                For j = 0 To 7
                    MeanSummaryVariables(iterand, j) = MeanSummaryVariables(iterand, j) / (Iters)
                Next
                sw.WriteLine(iterand & "," & MeanSummaryVariables(iterand, 0) & "," & MeanSummaryVariables(iterand, 1) & "," & MeanSummaryVariables(iterand, 2) & "," & _
                        MeanSummaryVariables(iterand, 3) & "," & MeanSummaryVariables(iterand, 4) & "," & _
                        MeanSummaryVariables(iterand, 5) & "," & MeanSummaryVariables(iterand, 6) & "," & MeanSummaryVariables(iterand, 7))
            Next
            sw.Close()
            sw = Nothing
            fs.Close()
            fs = Nothing

            'second, write out the model parameters
            fs = New FileStream(sDir & "\" & sPrefix & "_modelsummary.txt", FileMode.CreateNew)
            sw = New StreamWriter(fs)
            sw.WriteLine("GME CELLULAR AUTOMATA GRID SPREAD SIMULATION")
            sw.WriteLine("")
            sw.WriteLine("PARAMETERS")
            sw.WriteLine("")
            sw.WriteLine("Susceptibility raster: " & RRSusceptible.RasterDataSet.CompleteName)
            sw.WriteLine("Spread raster: " & RRSpread.RasterDataSet.CompleteName)
            sw.WriteLine("Iterations: " & Iters)
            sw.WriteLine("Simulation duration (time steps): " & SimulationDuration)
            sw.WriteLine("Susceptibility constant: " & dSusceptibility)
            sw.WriteLine("Spread probability constant: " & dSpreadProbability)
            sw.WriteLine("Event rate: " & ERate)
            sw.WriteLine("Event duration: " & EventDuration)
            sw.WriteLine("Force event at start: " & bForce)
            sw.WriteLine("Output folder: " & sDir)
            sw.WriteLine("Output prefix: " & sPrefix)
            sw.WriteLine("Output raster writing frequency (time steps): " & WritingFrequency)
            sw.WriteLine("")
            sw.WriteLine("PROCESSING SUMMARY (AMONG ALL ITERATIONS)")
            ' The last time step row holds the cumulative counts, so it gives mean totals per
            ' iteration. Column 7 is the active count at the end.
            sw.WriteLine("Mean total number of events: " & MeanSummaryVariables(SimulationDuration - 1, 0))
            sw.WriteLine("Mean total number of events that triggered a response: " & MeanSummaryVariables(SimulationDuration - 1, 2))
            sw.WriteLine("Mean total number of spread events: " & MeanSummaryVariables(SimulationDuration - 1, 3))
            sw.WriteLine("Mean total number of expired events: " & MeanSummaryVariables(SimulationDuration - 1, 5))
            sw.WriteLine("Mean total number of cells active at end of simulation: " & MeanSummaryVariables(SimulationDuration - 1, 7))
            sw.WriteLine("")
            ' DateDiff in minutes counts minute boundaries crossed, so a run of a few seconds can
            ' show 0 or 1.
            sw.WriteLine("PROCESSING TIME:" & Round(CDec(DateDiff(DateInterval.Minute, dtStart, Now))) & " minutes")

            sw.Close()
            sw = Nothing
            fs.Close()
            fs = Nothing

        Catch ex As Exception
            G_ERROR = True
            If G_DEBUG Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If
        Finally
            ReleaseCOMObject(riwSusceptible)
            ReleaseCOMObject(riwSpread)
            ReleaseCOMObject(RW)
            Me.StatusMessage = ""
            Me.InformProgress(0)
        End Try
        Return True
    End Function

End Class
End Namespace
