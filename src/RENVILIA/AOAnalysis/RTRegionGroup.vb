' Labels connected regions of equal cell value in a raster and writes each cell's region ID to a
' new single-band 32-bit integer raster, working one reader window at a time. SetInput and then
' SetOutput must run before Calculate, because the writer is built from the reader's geometry.
' Calc gives each cell a provisional ID from neighbours that already carry one, and passes new
' IDs, cell counts and ID pairs that belong together to the nested RegionGroupIDTracker. The last
' row of each window reaches the next window through the Cnt array. A second pass rewrites merged
' IDs, and a summary table of ID, value, count and optional area is then built.
Namespace RENVILIA.AOAnalysis
    ''' <summary>
    ''' Used in a fixed order: SetInput, SetOutput, optionally the SetCellArea setter, then
    ''' Calculate. Afterwards the output dataset, the summary table and the per-ID cell counts can
    ''' be read through the Get properties. Progress is reported through InformProgress and
    ''' StatusMessage, and messages go to MsgLog.
    ''' </summary>
    Friend Class RTRegionGroup
        Inherits BTProgressMonitor

        ''' <summary>
        ''' Source raster. Its window layout (ReaderWindowCount and the window rows and columns)
        ''' drives both passes in Calc. Its size, cell size, origin and spatial reference are copied
        ''' to the output by SetRasterWriter.
        ''' </summary>
        Private RR As RTRasterReader
        ''' <summary>
        ''' Writer for the region-ID raster, created only by SetRasterWriter. While it is Nothing,
        ''' Calculate refuses to run and GetSummaryTable returns Nothing. Calc releases its COM
        ''' objects in its Finally block.
        ''' </summary>
        Private RW As RTRasterWriter

        ''' <summary>
        ''' Summary table with one row per ID that still holds cells. It stays Nothing until Calc
        ''' reaches the table stage, and also stays Nothing when Utilities.CreateDBF returns
        ''' Nothing.
        ''' </summary>
        Private pT As ESRI.ArcGIS.Geodatabase.ITable

        ''' <summary>
        ''' Full path of the output raster, passed unchanged to RW.OpenRasterDataset.
        ''' </summary>
        Private sOutput As String = ""
        Private lBand As Integer
        ''' <summary>
        ''' Selects which labelling branch Calc runs. True links cells that touch diagonally as well
        ''' as along an edge; False links cells that share an edge only.
        ''' </summary>
        Private bEight As Boolean
        ''' <summary>
        ''' Cell area used for the optional AREA column. The value -1 means not set and leaves the
        ''' column out. Any other value, 0 included, adds the column, filled with cell count times
        ''' this value; e.g. 40 cells at 0.25 give 10.
        ''' </summary>
        Private dArea As Double = -1
        ''' <summary>
        ''' Per-ID cell counts taken from the tracker at the end of Calc, indexed by region ID.
        ''' Index 0 is never counted because Calc never issues ID 0. An ID that has been merged into
        ''' another holds 0.
        ''' </summary>
        Private aCellCnts() As Integer
        Private sDir As String
        Private sName As String

        ''' <summary>
        ''' Takes no arguments and sets nothing; every setting arrives through SetInput, SetOutput
        ''' and SetCellArea.
        ''' </summary>
        Friend Sub New()
            ' Set default parameters
        End Sub

        ''' <summary>
        ''' Stores the reader, band and neighbourhood rule together. With a Nothing reader only an
        ''' error is logged and earlier settings stay in place, so a later SetOutput creates no
        ''' writer unless a reader was set before.
        ''' </summary>
        Friend Sub SetInput(ByVal RasterReader As RTRasterReader, ByVal Band As Integer, Optional ByVal EightCellNeighbourhood As Boolean = True)

            If RasterReader Is Nothing = False Then
                RR = RasterReader
                lBand = Band
                bEight = EightCellNeighbourhood
            Else
                MsgLog.AddMessage("The input raster could not be read (null RasterReader).", SEMessageType.mtError)
            End If

        End Sub

        ''' <summary>
        ''' Must follow SetInput. SetRasterWriter returns at once when RR is Nothing, which leaves
        ''' RW Nothing, and Calculate then fails with its output error. Calling it again builds a
        ''' new writer for the new path.
        ''' </summary>
        Friend Sub SetOutput(ByVal sFullPath As String)
            sOutput = sFullPath
            SetRasterWriter()
        End Sub

        ''' <summary>
        ''' Builds RW as a one-band PT_LONG raster with the reader's cell size, row and column
        ''' counts, XMin/YMin origin and spatial reference, so that each output cell lines up with
        ''' the input cell in the same position.
        ''' </summary>
        Private Sub SetRasterWriter()

            ' function to create and set the writer object for the raster analysis.

            If RR Is Nothing Then Exit Sub

            ' The writer's window cell count is copied from the reader before the dataset is
            ' opened, so writer window N covers the same cells as reader window N. Calc depends on
            ' this when it copies the Out array of a reader window into the writer window with the
            ' same index.
            Try

                ' ~~~~~~~~~~~~~~~~~~~~~~~~~~~~~
                ' assign the raster data writer
                ' ~~~~~~~~~~~~~~~~~~~~~~~~~~~~~

                RW = New RTRasterWriter(MsgLog)

                ' ~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~
                ' set the window size specified for the reader
                ' ~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~

                RW.WriterWindowCellCount = RR.ReaderWindowCellCount

                ' ~~~~~~~~~~~~~~~~~~~~
                ' create an output file
                ' ~~~~~~~~~~~~~~~~~~~~

                RW.OpenRasterDataset(sOutput, ESRI.ArcGIS.Geodatabase.rstPixelType.PT_LONG, 1, RR.CellSizeX, RR.CellSizeY, RR.Rows, RR.Columns, RR.XMin, RR.YMin, RR.GetSpatialReference)

                ' Messages the writer logged, such as those raised while opening the dataset, are
                ' copied into this object's MsgLog, so a caller reading one log sees both.
                For a As Integer = 0 To RW.MsgLog.MessageCount - 1
                    MsgLog.AddMessage(RW.MsgLog.MessageText(a), RW.MsgLog.MessageType(a))
                Next

            Catch ex As Exception
                ' Error pattern shared by this class: G_ERROR is set. In debug mode the exception
                ' is only shown and execution carries on after the Try block; otherwise it is
                ' rethrown to the caller. Here a debug-mode failure in OpenRasterDataset can leave
                ' RW created without an open dataset.
                G_ERROR = True
                If G_DEBUG Then ShowErrorMessage(ex) Else Throw
            End Try

        End Sub

        ''' <summary>
        ''' Despite the Set prefix, this is a read-write property over dArea. Set it before
        ''' Calculate, because the AREA field and its values are decided during Calc.
        ''' </summary>
        Friend Property SetCellArea() As Double
            Get
                Return dArea
            End Get
            Set(ByVal Value As Double)
                dArea = Value
            End Set
        End Property

        ''' <summary>
        ''' Returns Nothing until a Calc run reaches the summary stage. After that it returns the
        ''' tracker's own count array, which can be longer than the highest region ID because the
        ''' array grows in steps of ARRAY_SIZE.
        ''' </summary>
        Friend ReadOnly Property GetCellCounts() As System.Array
            Get
                Return aCellCnts
            End Get
        End Property

        ''' <summary>
        ''' Gives Nothing while no writer exists, and otherwise pT, which is itself Nothing until
        ''' Calc builds the table.
        ''' </summary>
        Friend ReadOnly Property GetSummaryTable() As ESRI.ArcGIS.Geodatabase.ITable
            Get
                If RW Is Nothing Then Return Nothing Else Return pT
            End Get
        End Property

        ''' <summary>
        ''' Reads RW directly, so SetOutput must have created the writer before this property is
        ''' read.
        ''' </summary>
        Friend ReadOnly Property GetOutputRasterDataSet() As ESRI.ArcGIS.Geodatabase.IRasterDataset
            Get
                Return RW.RasterDataSet
            End Get
        End Property

        ''' <summary>
        ''' Returns False with a logged error when no reader or no writer exists. Otherwise it runs
        ''' Calc and returns True when Calc finishes, which includes an early stop through the
        ''' cancel flag. Outside debug mode any exception from Calc is rethrown, so beyond the two
        ''' checks False only arises after a debug-mode error was shown.
        ''' </summary>
        Friend Function Calculate() As Boolean

            If RR Is Nothing Then
                MsgLog.AddMessage("The input raster has not been correctly defined, or could not be read.", SEMessageType.mtError)
                Return False
            End If

            If RW Is Nothing Then
                MsgLog.AddMessage("The output raster has not been correctly defined, or could not be created.", SEMessageType.mtError)
                Return False
            End If

            Try
                Calc()
                Return True
            Catch ex As Exception
                G_ERROR = True
                If G_DEBUG Then ShowErrorMessage(ex) Else Throw
            End Try

            Return False

        End Function

        ''' <summary>
        ''' Works in two passes over the reader windows. Pass one scans each window row by row, left
        ''' to right. It gives every data cell a provisional ID and pushes that ID ahead to
        ''' equal-valued right, lower and (in eight-neighbour mode) lower-right cells that have no
        ''' label yet. It records in RidT every pair of different IDs found touching, then writes
        ''' the window. Pass two runs only when pairs were recorded: it reads the IDs back and
        ''' replaces each with its mapped ID. Statistics and the summary table come last.
        ''' </summary>
        Private Sub Calc()

            Dim x As Integer, y As Integer
            Dim lNoDataVal As Integer
            Dim lCellVal As Integer
            Dim lCellCnt As Integer
            ' Carry-over row between windows: Cnt(x, 0) is the ID and Cnt(x, 1) the input value of
            ' column x in the last row of the previous window. Cells in row 0 of the next window
            ' read it in place of a row above. It starts at all zero, so nothing links in the
            ' first window, and a nodata cell carries a negative ID, so the > 0 tests reject it.
            Dim Cnt(,) As Integer
            ' Labels for the current window, indexed (column, row). A value of 0 means not yet
            ' labelled, a positive value is a provisional region ID, and lNoDataVal marks a nodata
            ' cell. Cells ahead of the scan may already hold an ID that an earlier neighbour
            ' pushed to them.
            Dim Out(,) As Integer
            Dim iPBr As ESRI.ArcGIS.DataSourcesRaster.IPixelBlock3 = Nothing
            Dim iPBw As ESRI.ArcGIS.DataSourcesRaster.IPixelBlock3 = Nothing
            Dim ProcCount As Integer
            Dim PixelValue As Object

            ' Issues IDs, keeps each ID's cell count and input value, and records ID pairs that
            ' belong to one region. It lives for one Calc call only.
            Dim RidT As New RegionGroupIDTracker
            ' Collects the candidate IDs for one cell: Reset clears it and Add appends, while
            ' Count, GetValue and GetMinValue drive the choice of ID and the merges.
            Dim IDC As UTUIDTracker
            ' Cells credited by the current visit: 1 for the cell itself plus one for each
            ' neighbour it labels ahead. When the cell had no label, the whole lInc is added to
            ' its ID. When it was already labelled, lInc - 1 is added, because the neighbour that
            ' labelled it already counted it. E.g. a new cell that labels its right and lower
            ' neighbours adds 3.
            Dim lInc As Integer
            Dim lCBlocks As Integer
            Dim lRBlocks As Integer

            ProcCount = 0

            ' - - - - - - - - - - - - - - - - - - - - - - - 
            ' get a uid tracker for the cell blocks remaped
            ' from the previous block.
            ' - - - - - - - - - - - - - - - - - - - - - - -

            IDC = New UTUIDTracker(3)

            lInc = 1

            Try

                StatusMessage = "Grouping..."

                ' Nodata cells get Int16.MinValue (-32768). The marker must differ from 0, which
                ' means unlabelled, and because it is negative it fails every Out(...) > 0 and
                ' Cnt(...) > 0 test, so nodata cells never join a region.
                lNoDataVal = Int16.MinValue
                RW.SetNodataValue = lNoDataVal

                ' The column count is taken once and used for Cnt and for every window, so all
                ' windows are treated as equally wide. The per-row code reads column x + 1 while
                ' working on column 0, so a window needs at least two columns.
                lCBlocks = RR.ReaderWindowSizeColumns

                ' - - - - - - - - - - - - - - - - - - - -
                ' array to track remapped cells from the
                ' previous cell block, the array therefore
                ' keeps track of the previous column only.
                ' - - - - - - - - - - - - - - - - - - - -

                ReDim Cnt(RR.ReaderWindowSizeColumns, 1)

                ' Windows are processed in index order. The Cnt hand-over treats row 0 of each
                ' window as lying directly below the last row of the previous window, with the
                ' columns aligned.
                For BlockCount As Integer = 0 To RR.ReaderWindowCount - 1

                    iPBr = RR.GetReaderWindow(BlockCount, False)

                    iPBw = RW.GetWriterWindow(BlockCount, False)

                    ' The row count is read again for every window; it sizes Out, the row loop and
                    ' the Cnt hand-over row.
                    lRBlocks = RR.ReaderWindowSizeRows

                    ' ReDim without Preserve gives a fresh zero-filled array, so every cell of the
                    ' new window starts unlabelled.
                    ReDim Out(lCBlocks - 1, lRBlocks - 1)

                    ' Eight-neighbour branch. Each row is split into column 0, the middle columns
                    ' and the last column, because the edge columns lack a left or a right
                    ' neighbour. The last row is handled after the loop because it has no row
                    ' below to label ahead. A cell may link to an equal-valued labelled cell
                    ' above-left, above, above-right, to the right or below-left.
                    If (bEight) Then

                        ' - - - - - - - - - - - - - - - - -
                        ' evaluate each of the block scans
                        ' - - - - - - - - - - - - - - - - -

                        For y = 0 To lRBlocks - 2

                            ' ProcCount grows by one for each processed row in both passes and is
                            ' divided by twice RR.Rows, so each pass can fill about half of the
                            ' range. E.g. with RR.Rows = 500 and ProcCount = 250, 25000 / 1000
                            ' gives 25.
                            ProcCount += 1
                            InformProgress(CInt(Int(ProcCount * 100 / (RR.Rows * 2))))
                            ' DoEvents lets pending window messages run once per row, before the
                            ' cancel flag is checked at the end of the row.
                            Application.DoEvents()

                            ' - - - - - - - - - - - - - - - - -
                            ' process the top block pixel rows
                            ' - - - - - - - - - - - - - - - - -

                            x = 0

                            ' Column 0 has no left neighbour, so only the cells above and
                            ' above-right are consulted. They come from Cnt when y = 0 and from
                            ' Out and the input values otherwise.
                            lInc = 1

                            ' GetNoDataMaskVal returns 1 for a valid cell and 0 for nodata. Only
                            ' valid cells are labelled; a nodata cell gets lNoDataVal in Out.
                            If iPBr.GetNoDataMaskVal(0, x, y) = 1 Then

                                ' ~~~~~~~~~~~~~~~~~~~~~~
                                ' west cell is not null
                                ' ~~~~~~~~~~~~~~~~~~~~~~

                                lCellVal = iPBr.GetVal(0, x, y)

                                ' Out still being 0 means no earlier cell pushed a label here, so
                                ' the ID must come from the matching labelled neighbours gathered
                                ' below, or be newly issued.
                                If Out(x, y) = 0 Then

                                    ' ~~~~~~~~~~~~~~~~~~~~~
                                    ' west not yet in group
                                    ' ~~~~~~~~~~~~~~~~~~~~~

                                    IDC.Reset()

                                    ' The row above row 0 lies in the previous window, whose IDs
                                    ' and values sit in Cnt. For the first window Cnt is all zero,
                                    ' so nothing is added.
                                    If y = 0 Then

                                        ' - - - - - - - - - -
                                        ' top of block frame
                                        ' - - - - - - - - - -

                                        If Cnt(x, 0) > 0 AndAlso lCellVal = Cnt(x, 1) Then

                                            ' - - - - - - - - - -
                                            ' west(NW) in group
                                            ' - - - - - - - - - -

                                            IDC.Add(Cnt(x, 0))

                                        End If

                                        If Cnt(x + 1, 0) > 0 AndAlso lCellVal = Cnt(x + 1, 1) Then

                                            ' - - - - - - - - - - 
                                            ' Northwest in group
                                            ' - - - - - - - - - - 

                                            IDC.Add(Cnt(x + 1, 0))

                                        End If

                                    Else

                                        ' From row 1 on, a neighbour counts only when it is
                                        ' labelled (> 0, which also excludes nodata) and its input
                                        ' value equals this cell's value. The value test matters
                                        ' because a labelled neighbour may belong to a region of
                                        ' another value.
                                        If Out(x, y - 1) > 0 AndAlso lCellVal = iPBr.GetVal(0, x, y - 1) Then

                                            ' - - - - - - - - - - 
                                            ' West(N) in group
                                            ' - - - - - - - - - - 

                                            IDC.Add(Out(x, y - 1))

                                        End If

                                        ' The above-right cell is a diagonal neighbour, so it is
                                        ' consulted only in this eight-neighbour branch.
                                        If Out(x + 1, y - 1) > 0 AndAlso lCellVal = iPBr.GetVal(0, x + 1, y - 1) Then

                                            ' - - - - - - - - - - 
                                            ' Northwest(NE) in group
                                            ' - - - - - - - - - - 

                                            IDC.Add(Out(x + 1, y - 1))

                                        End If

                                    End If

                                    ' How the ID is chosen. With no candidate, a new ID is issued
                                    ' for this cell's value. One candidate is adopted. With two,
                                    ' the smaller is kept and the pair is recorded. With more,
                                    ' GetMinValue is kept and every other candidate is paired with
                                    ' it. E.g. value 7 with no labelled match calls
                                    ' RidT.GetNextID(7), which returns 1 for the first region of a
                                    ' run.
                                    If IDC.Count = 0 Then

                                        Out(x, y) = RidT.GetNextID(lCellVal)

                                    ElseIf IDC.Count = 1 Then

                                        Out(x, y) = IDC.GetValue(0)

                                    ElseIf IDC.Count = 2 Then

                                        ' With candidates 9 and 4, the cell takes 4 and RidT
                                        ' records (4, 9), so pass two maps 9 to 4 or to a lower ID
                                        ' that 4 is later tied to. Equal candidates also reach
                                        ' RecordMergeIDs, which returns at once when both IDs
                                        ' match.
                                        If IDC.GetValue(0) < IDC.GetValue(1) Then

                                            RidT.RecordMergeIDs(IDC.GetValue(0), IDC.GetValue(1))

                                            Out(x, y) = IDC.GetValue(0)

                                        Else

                                            RidT.RecordMergeIDs(IDC.GetValue(1), IDC.GetValue(0))

                                            Out(x, y) = IDC.GetValue(1)

                                        End If

                                    Else

                                        ' With three or more candidates, each one that differs
                                        ' from GetMinValue is paired with it and the cell takes
                                        ' GetMinValue, so every candidate is recorded against the
                                        ' same ID.
                                        For i As Integer = 0 To IDC.Count - 1

                                            If IDC.GetValue(i) <> IDC.GetMinValue Then

                                                RidT.RecordMergeIDs(IDC.GetMinValue, IDC.GetValue(i))

                                            End If

                                        Next i

                                        Out(x, y) = IDC.GetMinValue

                                    End If

                                    ' Labelling ahead: an unlabelled right neighbour with the same
                                    ' input value takes this cell's ID now, and lInc counts it.
                                    ' When its own turn comes it takes the already-labelled path.
                                    If Out(x + 1, y) = 0 AndAlso iPBr.GetVal(0, x + 1, y) = lCellVal Then

                                        ' - - - - - - - - - - - - - - - - - - - - - - - - -
                                        ' set the east cell in row y to the same region id
                                        ' - - - - - - - - - - - - - - - - - - - - - - - - -

                                        Out(x + 1, y) = Out(x, y)
                                        lInc += 1

                                    End If

                                    ' Same for the cell below, in row y + 1 of the same window;
                                    ' this is why the row loop stops one row short and the last
                                    ' row is handled separately.
                                    If Out(x, y + 1) = 0 AndAlso iPBr.GetVal(0, x, y + 1) = lCellVal Then

                                        ' - - - - - - - - - - - - - - - - - - - - - - - - - - -
                                        ' set the south cell in the next row to the same region id
                                        ' - - - - - - - - - - - - - - - - - - - - - - - - - - -

                                        Out(x, y + 1) = Out(x, y)
                                        lInc += 1

                                    End If

                                    ' The lower-right diagonal is labelled ahead only in the
                                    ' eight-neighbour branch.
                                    If Out(x + 1, y + 1) = 0 AndAlso iPBr.GetVal(0, x + 1, y + 1) = lCellVal Then

                                        ' - - - - - - - - - - - - - - - - - - - - - - - - - - -
                                        ' set the southeast cell in the next row to the same region id
                                        ' - - - - - - - - - - - - - - - - - - - - - - - - - - -

                                        Out(x + 1, y + 1) = Out(x, y)
                                        lInc += 1

                                    End If

                                    ' ~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~
                                    ' increment the cell count value
                                    ' ~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~

                                    RidT.IncrementCellCount(Out(x, y), lInc)

                                Else

                                    ' - - - - - - - - - - - - - - - - - - - - - - - - - - -
                                    ' west cell is in a group, because it is > zero
                                    ' - - - - - - - - - - - - - - - - - - - - - - - - - - -

                                    IDC.Reset()

                                    ' The cell already holds an ID pushed to it earlier. That ID
                                    ' goes into IDC first, so any different ID on a matching
                                    ' neighbour is recorded as a merge with it. Out(x, y) keeps
                                    ' its ID here, and pass two resolves the difference.
                                    IDC.Add(Out(x, y)) ' add this cell to the list

                                    ' Row 0 again reads the previous window's last row from Cnt,
                                    ' here columns x and x + 1.
                                    If y = 0 Then

                                        ' - - - - - - - - - - 
                                        ' check west block(NW) 
                                        ' - - - - - - - - - - 

                                        If Cnt(x, 0) > 0 AndAlso lCellVal = Cnt(x, 1) Then

                                            ' - - - - - - - - - -
                                            ' west is in group
                                            ' - - - - - - - - - -

                                            IDC.Add(Cnt(x, 0))

                                        End If

                                        ' - - - - - - - - - - 
                                        ' Northwest in group
                                        ' - - - - - - - - - - 

                                        If Cnt(x + 1, 0) > 0 AndAlso lCellVal = Cnt(x + 1, 1) Then

                                            IDC.Add(Cnt(x + 1, 0))

                                        End If

                                    Else ' y > 0

                                        ' Besides the row above, the right cell is checked. A cell
                                        ' in the row above can already have pushed a label to it,
                                        ' downward or diagonally, and if that label differs the
                                        ' two IDs must be merged.
                                        If Out(x, y - 1) > 0 AndAlso lCellVal = iPBr.GetVal(0, x, y - 1) Then

                                            ' - - - - - - - - - - 
                                            ' North in group
                                            ' - - - - - - - - - - 

                                            IDC.Add(Out(x, y - 1))

                                        End If

                                        If Out(x + 1, y - 1) > 0 AndAlso lCellVal = iPBr.GetVal(0, x + 1, y - 1) Then

                                            ' - - - - - - - - - - - 
                                            ' Northeast (NE) in group
                                            ' - - - - - - - - - - -

                                            IDC.Add(Out(x + 1, y - 1))

                                        End If

                                        If Out(x + 1, y) > 0 AndAlso lCellVal = iPBr.GetVal(0, x + 1, y) Then

                                            ' - - - - - - - - - - - 
                                            ' East cell in group
                                            ' - - - - - - - - - - -

                                            IDC.Add(Out(x + 1, y))

                                        End If

                                    End If

                                    ' Only merges are recorded here. Unlike the unlabelled case,
                                    ' Out(x, y) is not changed.
                                    If IDC.Count = 2 Then

                                        ' - - - - - - - - - - - - - 
                                        ' two values with set IDs
                                        ' - - - - - - - - - - - - - 

                                        If IDC.GetValue(0) < IDC.GetValue(1) Then

                                            RidT.RecordMergeIDs(IDC.GetValue(0), IDC.GetValue(1))

                                        Else

                                            RidT.RecordMergeIDs(IDC.GetValue(1), IDC.GetValue(0))

                                        End If

                                    Else

                                        For i As Integer = 0 To IDC.Count - 1

                                            If IDC.GetValue(i) <> IDC.GetMinValue() Then

                                                RidT.RecordMergeIDs(IDC.GetMinValue(), IDC.GetValue(i))

                                            End If

                                        Next i

                                    End If

                                    ' Labels ahead as in the unlabelled case, but the count step
                                    ' at the end adds lInc - 1, because this cell was already
                                    ' counted when its label was pushed to it. E.g. labelling the
                                    ' right and lower cells gives lInc = 3 and adds 2.
                                    If Out(x + 1, y) = 0 AndAlso iPBr.GetVal(0, x + 1, y) = lCellVal Then

                                        ' - - - - - - - - - - - - - - - - - - - - - - 
                                        ' set the value of the east cell in row y to the same region id
                                        ' - - - - - - - - - - - - - - - - - - - - - - 

                                        Out(x + 1, y) = Out(x, y)
                                        lInc += 1

                                    End If

                                    If Out(x, y + 1) = 0 AndAlso iPBr.GetVal(0, x, y + 1) = lCellVal Then

                                        ' - - - - - - - - - - - - - - - - - - - - - - - - - - 
                                        ' set the value of the south cell in the next row to the same region id
                                        ' - - - - - - - - - - - - - - - - - - - - - - - - - - 

                                        Out(x, y + 1) = Out(x, y)
                                        lInc += 1

                                    End If

                                    If Out(x + 1, y + 1) = 0 AndAlso iPBr.GetVal(0, x + 1, y + 1) = lCellVal Then

                                        ' - - - - - - - - - - - - - - - - - - - - - - - - - - 
                                        ' set the value of the southeast cell in the next row to the same region id
                                        ' - - - - - - - - - - - - - - - - - - - - - - - - - - 

                                        Out(x + 1, y + 1) = Out(x, y)
                                        lInc += 1

                                    End If

                                    ' ~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~
                                    ' increment the cell count value
                                    ' ~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~

                                    RidT.IncrementCellCount(Out(x, y), lInc - 1)

                                End If

                            Else

                                ' Nodata: Out gets the negative marker and no count is added for
                                ' this cell.
                                Out(x, y) = lNoDataVal

                            End If

                            ' Middle columns have a neighbour on both sides, so the above-left and
                            ' below-left cells are consulted in addition to those used for column
                            ' 0.
                            For x = 1 To lCBlocks - 2

                                ' - - - - - - - - - - - - - - - - - - -
                                ' evaluate the left(North) block frame
                                ' cells from col 1 to lCBlocks -1.
                                ' - - - - - - - - - - - - - - - - - - -

                                lInc = 1

                                If iPBr.GetNoDataMaskVal(0, x, y) = 1 Then

                                    ' ~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~
                                    ' perform if the cell is not no data
                                    ' ~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~

                                    lCellVal = iPBr.GetVal(0, x, y)

                                    ' For an unlabelled middle cell the candidates are the three
                                    ' cells above (from Cnt in row 0), the right cell when y > 0,
                                    ' and the below-left cell.
                                    If Out(x, y) = 0 Then

                                        ' - - - - - - - - - - - - - - - - - - - -
                                        ' west cell has not been assigned an ID,
                                        ' and check the northern cells that
                                        ' have already been evaluated.
                                        ' - - - - - - - - - - - - - - - - - - - -

                                        IDC.Reset()

                                        ' Row 0 uses Cnt columns x - 1, x and x + 1 as the three
                                        ' cells above. The right cell is not checked in row 0,
                                        ' because no cell in this window could have labelled it
                                        ' yet.
                                        If y = 0 Then

                                            ' ~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~
                                            ' top of block frame, check west
                                            ' ~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~

                                            If Cnt(x, 0) > 0 AndAlso lCellVal = Cnt(x, 1) Then

                                                IDC.Add(Cnt(x, 0)) ' west cell in group

                                            End If

                                            ' - - - - - - - - - - 
                                            ' Northwest cell group
                                            ' - - - - - - - - - - 

                                            If Cnt(x + 1, 0) > 0 AndAlso lCellVal = Cnt(x + 1, 1) Then

                                                IDC.Add(Cnt(x + 1, 0))

                                            End If

                                            ' - - - - - - - - - - 
                                            ' North cell in group
                                            ' - - - - - - - - - - 

                                            If Cnt(x - 1, 0) > 0 AndAlso lCellVal = Cnt(x - 1, 1) Then

                                                IDC.Add(Cnt(x - 1, 0))

                                            End If

                                        Else

                                            ' Rows after the first use Out and the same window's
                                            ' input values for the row above, plus the right cell,
                                            ' which a cell of the row above may already have
                                            ' labelled.
                                            If Out(x, y - 1) > 0 AndAlso lCellVal = iPBr.GetVal(0, x, y - 1) Then

                                                ' - - - - - - - - - - 
                                                ' West cell in group
                                                ' - - - - - - - - - - 

                                                IDC.Add(Out(x, y - 1))

                                            End If

                                            If Out(x + 1, y - 1) > 0 AndAlso lCellVal = iPBr.GetVal(0, x + 1, y - 1) Then

                                                ' - - - - - - - - - - 
                                                ' Northwest (NE) cell in group
                                                ' - - - - - - - - - - 

                                                IDC.Add(Out(x + 1, y - 1))

                                            End If

                                            If Out(x - 1, y - 1) > 0 AndAlso lCellVal = iPBr.GetVal(0, x - 1, y - 1) Then

                                                ' - - - - - - - - - - 
                                                ' North(NW) cell in group
                                                ' - - - - - - - - - - 

                                                IDC.Add(Out(x - 1, y - 1))

                                            End If

                                            If Out(x + 1, y) > 0 AndAlso lCellVal = iPBr.GetVal(0, x + 1, y) Then

                                                ' - - - - - - - - - - 
                                                ' Northeast cell in group
                                                ' - - - - - - - - - - 

                                                IDC.Add(Out(x + 1, y))

                                            End If

                                        End If

                                        ' The below-left cell can already carry an ID pushed to it
                                        ' from (x - 1, y) or (x - 2, y). Since it touches this
                                        ' cell diagonally, a matching value links the two IDs now
                                        ' rather than when row y + 1 is scanned.
                                        If Out(x - 1, y + 1) > 0 AndAlso lCellVal = iPBr.GetVal(0, x - 1, y + 1) Then
                                            IDC.Add(Out(x - 1, y + 1))
                                        End If

                                        ' Same ID choice as in column 0. E.g. with candidates 6, 3
                                        ' and 8, and GetMinValue giving 3, the pairs (3, 6) and
                                        ' (3, 8) are recorded and the cell takes 3.
                                        If IDC.Count = 0 Then

                                            ' - - - - - - - - - - - -
                                            ' cell has a new value,
                                            ' assign and then reset
                                            ' - - - - - - - - - - - -

                                            Out(x, y) = RidT.GetNextID(lCellVal)

                                        ElseIf IDC.Count = 1 Then

                                            ' - - - - - - - - - - - - 
                                            ' use the one existing ID
                                            ' - - - - - - - - - - - - 

                                            Out(x, y) = IDC.GetValue(0)

                                        ElseIf IDC.Count = 2 Then

                                            ' - - - - - - - - - - - - - - - - 
                                            ' two neighbouring IDs, use the
                                            ' smaller of the two values only.
                                            ' - - - - - - - - - - - - - - - - 

                                            If IDC.GetValue(0) < IDC.GetValue(1) Then

                                                RidT.RecordMergeIDs(IDC.GetValue(0), IDC.GetValue(1))

                                                Out(x, y) = IDC.GetValue(0)

                                            Else

                                                RidT.RecordMergeIDs(IDC.GetValue(1), IDC.GetValue(0))

                                                Out(x, y) = IDC.GetValue(1)

                                            End If

                                        Else

                                            For i As Integer = 0 To IDC.Count - 1
                                                If IDC.GetValue(i) <> IDC.GetMinValue() Then
                                                    RidT.RecordMergeIDs(IDC.GetMinValue(), IDC.GetValue(i))
                                                End If
                                            Next i
                                            Out(x, y) = IDC.GetMinValue()

                                        End If

                                        ' A middle cell labels ahead the right, lower and
                                        ' lower-right cells, so lInc ends between 1 and 4.
                                        If Out(x + 1, y) = 0 AndAlso iPBr.GetVal(0, x + 1, y) = lCellVal Then

                                            ' - - - - - - - - - - - - - - - - - - - - - - - - -
                                            ' set the value of the south cell in the next row to the same region id
                                            ' - - - - - - - - - - - - - - - - - - - - - - - - -

                                            Out(x + 1, y) = Out(x, y)
                                            lInc += 1

                                        End If

                                        If Out(x, y + 1) = 0 AndAlso iPBr.GetVal(0, x, y + 1) = lCellVal Then

                                            ' - - - - - - - - - - - - - - - - - - - - - - - - - - -
                                            ' set the value of the east cell in row y to the same region id
                                            ' - - - - - - - - - - - - - - - - - - - - - - - - - - -

                                            Out(x, y + 1) = Out(x, y)
                                            lInc += 1

                                        End If

                                        If Out(x + 1, y + 1) = 0 AndAlso iPBr.GetVal(0, x + 1, y + 1) = lCellVal Then

                                            ' - - - - - - - - - - - - - - - - - - - - - - - - - - -
                                            ' set the value of the southeast cell in the next row to the same region id
                                            ' - - - - - - - - - - - - - - - - - - - - - - - - - - -

                                            Out(x + 1, y + 1) = Out(x, y)
                                            lInc += 1

                                        End If

                                        ' ~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~
                                        ' increment the cell count value
                                        ' ~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~

                                        RidT.IncrementCellCount(Out(x, y), lInc)

                                    Else

                                        ' ~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~
                                        ' cell in group, check left(W/NW/N/NE) and top frame
                                        ' ~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~

                                        IDC.Reset()
                                        ' Already-labelled middle cell: its own ID and each
                                        ' matching labelled neighbour go into IDC. When y > 0 that
                                        ' is up to six entries: the cell itself, the three cells
                                        ' above, the right cell and the below-left cell.
                                        IDC.Add(Out(x, y))

                                        If y = 0 Then

                                            If Cnt(x, 0) > 0 AndAlso lCellVal = Cnt(x, 1) Then

                                                ' - - - - - - - - - - 
                                                ' Int West(NW) cell in group
                                                ' - - - - - - - - - - 

                                                IDC.Add(Cnt(x, 0))

                                            End If

                                            If Cnt(x + 1, 0) > 0 AndAlso lCellVal = Cnt(x + 1, 1) Then

                                                ' - - - - - - - - - - 
                                                ' Northwest cell in group
                                                ' - - - - - - - - - - 

                                                IDC.Add(Cnt(x + 1, 0))

                                            End If

                                            If Cnt(x - 1, 0) > 0 AndAlso lCellVal = Cnt(x - 1, 1) Then

                                                ' - - - - - - - - - - 
                                                ' North cell in group
                                                ' - - - - - - - - - - 

                                                IDC.Add(Cnt(x - 1, 0))

                                            End If

                                        Else

                                            If Out(x, y - 1) > 0 AndAlso lCellVal = iPBr.GetVal(0, x, y - 1) Then

                                                ' - - - - - - - - - - 
                                                ' West cell in group
                                                ' - - - - - - - - - - 

                                                IDC.Add(Out(x, y - 1))

                                            End If

                                            If Out(x + 1, y - 1) > 0 AndAlso lCellVal = iPBr.GetVal(0, x + 1, y - 1) Then

                                                ' - - - - - - - - - - 
                                                ' North(NE) cell in group
                                                ' - - - - - - - - - - 

                                                IDC.Add(Out(x + 1, y - 1))

                                            End If

                                            If Out(x - 1, y - 1) > 0 AndAlso lCellVal = iPBr.GetVal(0, x - 1, y - 1) Then

                                                ' - - - - - - - - - - 
                                                ' Northwest cell in group
                                                ' - - - - - - - - - - 

                                                IDC.Add(Out(x - 1, y - 1))

                                            End If

                                            If Out(x + 1, y) > 0 AndAlso lCellVal = iPBr.GetVal(0, x + 1, y) Then

                                                ' - - - - - - - - - - - 
                                                ' East cell in group
                                                ' - - - - - - - - - - - 

                                                IDC.Add(Out(x + 1, y))

                                            End If

                                        End If

                                        ' The below-left link is recorded here as well, as in the
                                        ' unlabelled case.
                                        If Out(x - 1, y + 1) > 0 AndAlso lCellVal = iPBr.GetVal(0, x - 1, y + 1) Then

                                            ' - - - - - - - - - - - 
                                            ' Southwest(NW) cell in group
                                            ' - - - - - - - - - - -

                                            IDC.Add(Out(x - 1, y + 1))

                                        End If

                                        ' With exactly two entries, the cell's own ID and the one
                                        ' neighbour ID are recorded smaller first. RecordMergeIDs
                                        ' reorders the pair anyway and ignores identical IDs.
                                        If IDC.Count = 2 Then

                                            ' - - - - - - - - - - - - - 
                                            ' two values with set IDs
                                            ' - - - - - - - - - - - - - 

                                            If IDC.GetValue(0) < IDC.GetValue(1) Then

                                                RidT.RecordMergeIDs(IDC.GetValue(0), IDC.GetValue(1))

                                            Else

                                                RidT.RecordMergeIDs(IDC.GetValue(1), IDC.GetValue(0))

                                            End If

                                        Else

                                            For i As Integer = 0 To IDC.Count - 1

                                                If IDC.GetValue(i) <> IDC.GetMinValue Then

                                                    RidT.RecordMergeIDs(IDC.GetMinValue, IDC.GetValue(i))

                                                End If

                                            Next i

                                        End If

                                        ' Labels ahead and then adds lInc - 1. A middle cell can
                                        ' push its ID to at most three cells, so at most 3 is
                                        ' added.
                                        If Out(x + 1, y) = 0 AndAlso iPBr.GetVal(0, x + 1, y) = lCellVal Then

                                            ' - - - - - - - - - - - - - - - - - - - - - - 
                                            ' set the value of the south cell in the next row to the same region id
                                            ' - - - - - - - - - - - - - - - - - - - - - - 

                                            Out(x + 1, y) = Out(x, y)
                                            lInc = lInc + 1

                                        End If

                                        If Out(x, y + 1) = 0 AndAlso iPBr.GetVal(0, x, y + 1) = lCellVal Then

                                            ' - - - - - - - - - - - - - - - - - - - - - - 
                                            ' set the value of the east cell in row y to the same region id
                                            ' - - - - - - - - - - - - - - - - - - - - - - 

                                            Out(x, y + 1) = Out(x, y)
                                            lInc += 1

                                        End If

                                        If Out(x + 1, y + 1) = 0 AndAlso iPBr.GetVal(0, x + 1, y + 1) = lCellVal Then

                                            ' - - - - - - - - - - - - - - - - - - - - - - - - - - 
                                            ' set the value of the southeast cell in the next row to the same region id
                                            ' - - - - - - - - - - - - - - - - - - - - - - - - - - 

                                            Out(x + 1, y + 1) = Out(x, y)
                                            lInc = lInc + 1

                                        End If

                                        ' ~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~
                                        ' increment the cell count value
                                        ' ~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~

                                        RidT.IncrementCellCount(Out(x, y), lInc - 1)

                                    End If

                                Else ' no data in this cell

                                    ' A nodata middle cell keeps lNoDataVal, so the > 0 tests of
                                    ' its neighbours skip it.
                                    Out(x, y) = lNoDataVal

                                End If

                            Next x

                            ' - - - - - - - - - - - - - - - - - -
                            ' evaluate the east(south) block frame
                            ' cell at x = iBlockCount -1
                            ' - - - - - - - - - - - - - - - - - -

                            x = lCBlocks - 1

                            ' Last column: there is no right neighbour, so the candidates are the
                            ' cell above, the cell above-left and the cell below-left, and only
                            ' the cell below can be labelled ahead.
                            lInc = 1

                            If iPBr.GetNoDataMaskVal(0, x, y) = 1 Then

                                ' ~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~
                                ' perform if the cell is not no data
                                ' ~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~

                                lCellVal = iPBr.GetVal(0, x, y)

                                If Out(x, y) = 0 Then

                                    ' - - - - - - - - - -
                                    ' west cell has not been assigned an ID,
                                    ' and check the northern cells that
                                    ' have already been evaluated. Get remapped
                                    ' ID's from the cell count block of values
                                    ' - - - - - - - - - -

                                    IDC.Reset()

                                    ' Row 0 reads the cells above and above-left from Cnt columns
                                    ' x and x - 1.
                                    If y = 0 Then

                                        If Cnt(x, 0) > 0 AndAlso lCellVal = Cnt(x, 1) Then

                                            ' - - - - - - - - - - 
                                            ' East(NE) cell in group
                                            ' - - - - - - - - - - 

                                            IDC.Add(Cnt(x, 0))

                                        End If

                                        If Cnt(x - 1, 0) > 0 AndAlso lCellVal = Cnt(x - 1, 1) Then

                                            ' - - - - - - - - - - 
                                            ' North(NW) cell in group
                                            ' - - - - - - - - - - 

                                            IDC.Add(Cnt(x - 1, 0))

                                        End If

                                    Else

                                        ' Rows after the first use the same window's cell above
                                        ' and cell above-left.
                                        If Out(x, y - 1) > 0 AndAlso lCellVal = iPBr.GetVal(0, x, y - 1) Then

                                            ' - - - - - - - - - - 
                                            ' West cell in group
                                            ' - - - - - - - - - - 

                                            IDC.Add(Out(x, y - 1))

                                        End If

                                        If Out(x - 1, y - 1) > 0 AndAlso lCellVal = iPBr.GetVal(0, x - 1, y - 1) Then

                                            ' - - - - - - - - - - 
                                            ' Northeast cell in group
                                            ' - - - - - - - - - - 

                                            IDC.Add(Out(x - 1, y - 1))

                                        End If

                                    End If

                                    ' Below-left link, as in the middle columns.
                                    If Out(x - 1, y + 1) > 0 AndAlso lCellVal = iPBr.GetVal(0, x - 1, y + 1) Then

                                        ' - - - - - - - - - - 
                                        ' North cell in group
                                        ' - - - - - - - - - - 

                                        IDC.Add(Out(x - 1, y + 1))

                                    End If

                                    ' E.g. if the cell above has ID 5 and the below-left cell has
                                    ' ID 2, both with this cell's value, Count is 2: the cell
                                    ' takes 2 and (2, 5) is recorded.
                                    If IDC.Count = 0 Then

                                        ' - - - - - - - - - - -
                                        ' west cell has a new ID
                                        ' - - - - - - - - - - -

                                        Out(x, y) = RidT.GetNextID(lCellVal)

                                    ElseIf IDC.Count = 1 Then

                                        ' - - - - - - - - - - - - - - -
                                        ' one exising ID value
                                        ' - - - - - - - - - - - - - - -

                                        Out(x, y) = IDC.GetValue(0)

                                    ElseIf IDC.Count = 2 Then

                                        ' - - - - - - - - - - - - - - - - 
                                        ' two neighbouring IDs, use the
                                        ' smaller of the two values only.
                                        ' - - - - - - - - - - - - - - - - 

                                        If IDC.GetValue(0) < IDC.GetValue(1) Then

                                            RidT.RecordMergeIDs(IDC.GetValue(0), IDC.GetValue(1))

                                            Out(x, y) = IDC.GetValue(0)

                                        Else

                                            RidT.RecordMergeIDs(IDC.GetValue(1), IDC.GetValue(0))

                                            Out(x, y) = IDC.GetValue(1)

                                        End If

                                    Else

                                        For i As Integer = 0 To IDC.Count - 1

                                            If IDC.GetValue(i) <> IDC.GetMinValue() Then

                                                RidT.RecordMergeIDs(IDC.GetMinValue(), IDC.GetValue(i))

                                            End If

                                        Next

                                        Out(x, y) = IDC.GetMinValue()

                                    End If

                                    ' From the last column only the cell below can be labelled
                                    ' ahead, so lInc ends at 1 or 2.
                                    If Out(x, y + 1) = 0 AndAlso iPBr.GetVal(0, x, y + 1) = lCellVal Then

                                        ' - - - - - - - - - - - - - - - - - - - - - - - - - - 
                                        ' set the value of the east cell in row y to the same region id
                                        ' - - - - - - - - - - - - - - - - - - - - - - - - - - 

                                        Out(x, y + 1) = Out(x, y)
                                        lInc = lInc + 1

                                    End If

                                    ' ~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~
                                    ' increment the cell count value
                                    ' ~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~

                                    RidT.IncrementCellCount(Out(x, y), lInc)

                                Else

                                    ' ~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~
                                    ' cell in group, check left(W/NW/N/NE) and top frame
                                    ' ~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~

                                    IDC.Reset()

                                    ' Already-labelled last-column cell: its own ID plus at most
                                    ' three neighbour IDs go into IDC.
                                    IDC.Add(Out(x, y))

                                    If y = 0 Then

                                        If Cnt(x, 0) > 0 AndAlso lCellVal = Cnt(x, 1) Then

                                            IDC.Add(Cnt(x, 0))

                                        End If

                                        If Cnt(x - 1, 0) > 0 AndAlso lCellVal = Cnt(x - 1, 1) Then

                                            IDC.Add(Cnt(x - 1, 0))

                                        End If

                                    Else

                                        If Out(x, y - 1) > 0 AndAlso lCellVal = iPBr.GetVal(0, x, y - 1) Then

                                            ' - - - - - - - - - - - 
                                            ' West cell in group
                                            ' - - - - - - - - - - - 

                                            IDC.Add(Out(x, y - 1))

                                        End If

                                        If Out(x - 1, y - 1) > 0 AndAlso lCellVal = iPBr.GetVal(0, x - 1, y - 1) Then

                                            ' - - - - - - - - - - - 
                                            ' Northwest cell in group
                                            ' - - - - - - - - - - -

                                            IDC.Add(Out(x - 1, y - 1))
                                        End If

                                    End If

                                    If Out(x - 1, y + 1) > 0 AndAlso lCellVal = iPBr.GetVal(0, x - 1, y + 1) Then

                                        ' - - - - - - - - - - - 
                                        ' North cell in group
                                        ' - - - - - - - - - - -

                                        IDC.Add(Out(x - 1, y + 1))

                                    End If

                                    ' Merges only; the cell's ID stays as it is.
                                    If IDC.Count = 2 Then

                                        ' - - - - - - - - - - - - - 
                                        ' two values with set IDs
                                        ' - - - - - - - - - - - - - 

                                        If IDC.GetValue(0) < IDC.GetValue(1) Then

                                            RidT.RecordMergeIDs(IDC.GetValue(0), IDC.GetValue(1))

                                        Else

                                            RidT.RecordMergeIDs(IDC.GetValue(1), IDC.GetValue(0))

                                        End If

                                    Else

                                        For i As Integer = 0 To IDC.Count - 1

                                            If IDC.GetValue(i) <> IDC.GetMinValue Then

                                                RidT.RecordMergeIDs(IDC.GetMinValue, IDC.GetValue(i))

                                            End If

                                        Next i

                                    End If

                                    ' Labels the cell below when it is unlabelled and has the same
                                    ' value, then adds lInc - 1, that is 0 or 1.
                                    If Out(x, y + 1) = 0 AndAlso iPBr.GetVal(0, x, y + 1) = lCellVal Then

                                        ' - - - - - - - - - - - - - - - - - - - - - - 
                                        ' set the value of the east cell in row y to the same region id
                                        ' - - - - - - - - - - - - - - - - - - - - - - 

                                        Out(x, y + 1) = Out(x, y)
                                        lInc = lInc + 1

                                    End If

                                    ' ~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~
                                    ' increment the cell count value
                                    ' ~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~

                                    RidT.IncrementCellCount(Out(x, y), lInc - 1)

                                End If

                            Else

                                ' A nodata cell in the last column keeps the negative marker and
                                ' adds no count.
                                Out(x, y) = lNoDataVal

                            End If

                            ' Cancelling stops the row loop here. The window is then never
                            ' written, because the check after the branch leaves the window loop
                            ' before the write.
                            If G_CANCEL_ALL_PROCESSING Then Exit For

                        Next y

                        ' Leaves the window loop before the last row, the Cnt hand-over and the
                        ' write.
                        If G_CANCEL_ALL_PROCESSING Then Exit For

                        ' - - - - - - - - - - - - - - - - - - -
                        ' process the last block pixel row
                        ' - - - - - - - - - - - - - - - - - - -

                        ProcCount += 1
                        ' The last row is processed with the y left by the For loop. VB leaves the
                        ' loop variable one past the end, so after rows 0 to lRBlocks - 2 it holds
                        ' lRBlocks - 1; e.g. 3 for a four-row window. For a one-row window the
                        ' loop body never runs and y stays 0.
                        InformProgress(CInt(Int(ProcCount * 100 / (RR.Rows * 2))))

                        x = 0

                        lInc = 1

                        ' Last row, column 0: nothing lies below, so only the right cell can be
                        ' labelled ahead.
                        If iPBr.GetNoDataMaskVal(0, x, y) = 1 Then

                            lCellVal = iPBr.GetVal(0, x, y)

                            If Out(x, y) = 0 Then

                                IDC.Reset()

                                ' In a one-row window the last row is also row 0, so its row above
                                ' comes from Cnt.
                                If y = 0 Then

                                    If Cnt(x, 0) > 0 AndAlso lCellVal = Cnt(x, 1) Then
                                        IDC.Add(Cnt(x, 0))
                                    End If

                                    If Cnt(x + 1, 0) > 0 AndAlso lCellVal = Cnt(x + 1, 1) Then
                                        IDC.Add(Cnt(x + 1, 0))
                                    End If

                                Else

                                    If Out(x, y - 1) > 0 AndAlso lCellVal = iPBr.GetVal(0, x, y - 1) Then
                                        IDC.Add(Out(x, y - 1))
                                    End If

                                    If Out(x + 1, y - 1) > 0 AndAlso lCellVal = iPBr.GetVal(0, x + 1, y - 1) Then
                                        IDC.Add(Out(x + 1, y - 1))
                                    End If

                                End If

                                If IDC.Count = 0 Then

                                    Out(x, y) = RidT.GetNextID(lCellVal)

                                ElseIf IDC.Count = 1 Then

                                    Out(x, y) = IDC.GetValue(0)

                                ElseIf IDC.Count = 2 Then

                                    If IDC.GetValue(0) < IDC.GetValue(1) Then
                                        RidT.RecordMergeIDs(IDC.GetValue(0), IDC.GetValue(1))
                                        Out(x, y) = IDC.GetValue(0)
                                    Else
                                        RidT.RecordMergeIDs(IDC.GetValue(1), IDC.GetValue(0))
                                        Out(x, y) = IDC.GetValue(1)
                                    End If

                                Else

                                    For i As Integer = 0 To IDC.Count - 1
                                        If IDC.GetValue(i) <> IDC.GetMinValue Then
                                            RidT.RecordMergeIDs(IDC.GetMinValue, IDC.GetValue(i))
                                        End If
                                    Next i

                                    Out(x, y) = IDC.GetMinValue

                                End If

                                ' Labels the right cell ahead. lInc is 1 or 2 and is added whole,
                                ' because this cell was new.
                                If Out(x + 1, y) = 0 AndAlso iPBr.GetVal(0, x + 1, y) = lCellVal Then
                                    Out(x + 1, y) = Out(x, y)
                                    lInc += 1
                                End If

                                RidT.IncrementCellCount(Out(x, y), lInc)

                            Else

                                ' Already-labelled cell: its own ID, the matching cells above and
                                ' above-right and, when y > 0, the right cell feed the merge
                                ' records.
                                IDC.Reset()
                                IDC.Add(Out(x, y))

                                If y = 0 Then

                                    If Cnt(x, 0) > 0 AndAlso lCellVal = Cnt(x, 1) Then
                                        IDC.Add(Cnt(x, 0))
                                    End If

                                    If Cnt(x + 1, 0) > 0 AndAlso lCellVal = Cnt(x + 1, 1) Then
                                        IDC.Add(Cnt(x + 1, 0))
                                    End If

                                Else

                                    If Out(x, y - 1) > 0 AndAlso lCellVal = iPBr.GetVal(0, x, y - 1) Then
                                        IDC.Add(Out(x, y - 1))
                                    End If

                                    If Out(x + 1, y - 1) > 0 AndAlso lCellVal = iPBr.GetVal(0, x + 1, y - 1) Then
                                        IDC.Add(Out(x + 1, y - 1))
                                    End If

                                    If Out(x + 1, y) > 0 AndAlso lCellVal = iPBr.GetVal(0, x + 1, y) Then
                                        IDC.Add(Out(x + 1, y))
                                    End If

                                End If

                                If IDC.Count = 2 Then

                                    If IDC.GetValue(0) < IDC.GetValue(1) Then
                                        RidT.RecordMergeIDs(IDC.GetValue(0), IDC.GetValue(1))
                                    Else
                                        RidT.RecordMergeIDs(IDC.GetValue(1), IDC.GetValue(0))
                                    End If

                                Else

                                    For i As Integer = 0 To IDC.Count - 1
                                        If IDC.GetValue(i) <> IDC.GetMinValue Then
                                            RidT.RecordMergeIDs(IDC.GetMinValue, IDC.GetValue(i))
                                        End If
                                    Next i

                                End If

                                If Out(x + 1, y) = 0 AndAlso iPBr.GetVal(0, x + 1, y) = lCellVal Then
                                    Out(x + 1, y) = Out(x, y)
                                    lInc += 1
                                End If

                                RidT.IncrementCellCount(Out(x, y), lInc - 1)

                            End If

                        Else

                            Out(x, y) = lNoDataVal

                        End If

                        ' Middle columns of the last row. An unlabelled cell takes candidates from
                        ' the row above only, and a labelled cell also checks the right cell.
                        ' There is no below-left check, because no row lies below.
                        For x = 1 To lCBlocks - 2

                            lInc = 1

                            If iPBr.GetNoDataMaskVal(0, x, y) = 1 Then

                                lCellVal = iPBr.GetVal(0, x, y)

                                If Out(x, y) = 0 Then

                                    IDC.Reset()

                                    If y = 0 Then

                                        If Cnt(x, 0) > 0 AndAlso lCellVal = Cnt(x, 1) Then
                                            IDC.Add(Cnt(x, 0))
                                        End If

                                        If Cnt(x + 1, 0) > 0 AndAlso lCellVal = Cnt(x + 1, 1) Then
                                            IDC.Add(Cnt(x + 1, 0))
                                        End If

                                        If Cnt(x - 1, 0) > 0 AndAlso lCellVal = Cnt(x - 1, 1) Then
                                            IDC.Add(Cnt(x - 1, 0))
                                        End If

                                    Else

                                        If Out(x, y - 1) > 0 AndAlso lCellVal = iPBr.GetVal(0, x, y - 1) Then
                                            IDC.Add(Out(x, y - 1))
                                        End If

                                        If Out(x + 1, y - 1) > 0 AndAlso lCellVal = iPBr.GetVal(0, x + 1, y - 1) Then
                                            IDC.Add(Out(x + 1, y - 1))
                                        End If

                                        If Out(x - 1, y - 1) > 0 AndAlso lCellVal = iPBr.GetVal(0, x - 1, y - 1) Then
                                            IDC.Add(Out(x - 1, y - 1))
                                        End If

                                    End If

                                    If IDC.Count = 0 Then

                                        Out(x, y) = RidT.GetNextID(lCellVal)

                                    ElseIf IDC.Count = 1 Then

                                        Out(x, y) = IDC.GetValue(0)

                                    ElseIf IDC.Count = 2 Then

                                        If IDC.GetValue(0) < IDC.GetValue(1) Then
                                            RidT.RecordMergeIDs(IDC.GetValue(0), IDC.GetValue(1))
                                            Out(x, y) = IDC.GetValue(0)
                                        Else
                                            RidT.RecordMergeIDs(IDC.GetValue(1), IDC.GetValue(0))
                                            Out(x, y) = IDC.GetValue(1)
                                        End If

                                    Else

                                        For i As Integer = 0 To IDC.Count - 1
                                            If IDC.GetValue(i) <> IDC.GetMinValue Then
                                                RidT.RecordMergeIDs(IDC.GetMinValue, IDC.GetValue(i))
                                            End If
                                        Next i

                                        Out(x, y) = IDC.GetMinValue

                                    End If

                                    ' In the last row, only the right cell can be labelled ahead.
                                    If Out(x + 1, y) = 0 AndAlso iPBr.GetVal(0, x + 1, y) = lCellVal Then
                                        Out(x + 1, y) = Out(x, y)
                                        lInc += 1
                                    End If

                                    RidT.IncrementCellCount(Out(x, y), lInc)

                                Else

                                    ' Labelled cell in the last row: merges with up to four
                                    ' neighbour IDs, then labels the right cell ahead and adds
                                    ' lInc - 1.
                                    IDC.Reset()
                                    IDC.Add(Out(x, y))

                                    If y = 0 Then

                                        If Cnt(x, 0) > 0 AndAlso lCellVal = Cnt(x, 1) Then
                                            IDC.Add(Cnt(x, 0))
                                        End If

                                        If Cnt(x + 1, 0) > 0 AndAlso lCellVal = Cnt(x + 1, 1) Then
                                            IDC.Add(Cnt(x + 1, 0))
                                        End If

                                        If Cnt(x - 1, 0) > 0 AndAlso lCellVal = Cnt(x - 1, 1) Then
                                            IDC.Add(Cnt(x - 1, 0))
                                        End If

                                    Else

                                        If Out(x, y - 1) > 0 AndAlso lCellVal = iPBr.GetVal(0, x, y - 1) Then
                                            IDC.Add(Out(x, y - 1))
                                        End If

                                        If Out(x + 1, y - 1) > 0 AndAlso lCellVal = iPBr.GetVal(0, x + 1, y - 1) Then
                                            IDC.Add(Out(x + 1, y - 1))
                                        End If

                                        If Out(x - 1, y - 1) > 0 AndAlso lCellVal = iPBr.GetVal(0, x - 1, y - 1) Then
                                            IDC.Add(Out(x - 1, y - 1))
                                        End If

                                        If Out(x + 1, y) > 0 AndAlso lCellVal = iPBr.GetVal(0, x + 1, y) Then
                                            IDC.Add(Out(x + 1, y))
                                        End If

                                    End If

                                    If IDC.Count = 2 Then

                                        If IDC.GetValue(0) < IDC.GetValue(1) Then
                                            RidT.RecordMergeIDs(IDC.GetValue(0), IDC.GetValue(1))
                                        Else
                                            RidT.RecordMergeIDs(IDC.GetValue(1), IDC.GetValue(0))
                                        End If

                                    Else

                                        For i As Integer = 0 To IDC.Count - 1
                                            If IDC.GetValue(i) <> IDC.GetMinValue Then
                                                RidT.RecordMergeIDs(IDC.GetMinValue, IDC.GetValue(i))
                                            End If
                                        Next i

                                    End If

                                    If Out(x + 1, y) = 0 AndAlso iPBr.GetVal(0, x + 1, y) = lCellVal Then
                                        Out(x + 1, y) = Out(x, y)
                                        lInc += 1
                                    End If

                                    RidT.IncrementCellCount(Out(x, y), lInc - 1)

                                End If

                            Else

                                Out(x, y) = lNoDataVal

                            End If

                        Next x

                        ' Last cell of the window: with no cell to the right or below, nothing is
                        ' labelled ahead.
                        x = lCBlocks - 1

                        lInc = 1

                        If iPBr.GetNoDataMaskVal(0, x, y) = 1 Then

                            lCellVal = iPBr.GetVal(0, x, y)

                            If Out(x, y) = 0 Then

                                IDC.Reset()

                                If y = 0 Then

                                    If Cnt(x, 0) > 0 AndAlso lCellVal = Cnt(x, 1) Then
                                        IDC.Add(Cnt(x, 0))
                                    End If

                                    If Cnt(x - 1, 0) > 0 AndAlso lCellVal = Cnt(x - 1, 1) Then
                                        IDC.Add(Cnt(x - 1, 0))
                                    End If

                                Else

                                    If Out(x, y - 1) > 0 AndAlso lCellVal = iPBr.GetVal(0, x, y - 1) Then
                                        IDC.Add(Out(x, y - 1))
                                    End If

                                    If Out(x - 1, y - 1) > 0 AndAlso lCellVal = iPBr.GetVal(0, x - 1, y - 1) Then
                                        IDC.Add(Out(x - 1, y - 1))
                                    End If

                                End If

                                If IDC.Count = 0 Then

                                    Out(x, y) = RidT.GetNextID(lCellVal)

                                ElseIf IDC.Count = 1 Then

                                    Out(x, y) = IDC.GetValue(0)

                                ElseIf IDC.Count = 2 Then

                                    If IDC.GetValue(0) < IDC.GetValue(1) Then
                                        RidT.RecordMergeIDs(IDC.GetValue(0), IDC.GetValue(1))
                                        Out(x, y) = IDC.GetValue(0)
                                    Else
                                        RidT.RecordMergeIDs(IDC.GetValue(1), IDC.GetValue(0))
                                        Out(x, y) = IDC.GetValue(1)
                                    End If

                                Else

                                    For i As Integer = 0 To IDC.Count - 1
                                        If IDC.GetValue(i) <> IDC.GetMinValue Then
                                            RidT.RecordMergeIDs(IDC.GetMinValue, IDC.GetValue(i))
                                        End If
                                    Next i

                                    Out(x, y) = IDC.GetMinValue

                                End If

                                ' lInc is still 1 here, so a new or adopted ID gains exactly this
                                ' one cell.
                                RidT.IncrementCellCount(Out(x, y), lInc)

                            Else

                                ' An already-labelled last cell was counted when it was labelled,
                                ' so only merges are recorded and no count is added.
                                IDC.Reset()
                                IDC.Add(Out(x, y))

                                If y = 0 Then

                                    If Cnt(x, 0) > 0 AndAlso lCellVal = Cnt(x, 1) Then
                                        IDC.Add(Cnt(x, 0))
                                    End If

                                    If Cnt(x - 1, 0) > 0 AndAlso lCellVal = Cnt(x - 1, 1) Then
                                        IDC.Add(Cnt(x - 1, 0))
                                    End If

                                Else

                                    If Out(x, y - 1) > 0 AndAlso lCellVal = iPBr.GetVal(0, x, y - 1) Then
                                        IDC.Add(Out(x, y - 1))
                                    End If

                                    If Out(x - 1, y - 1) > 0 AndAlso lCellVal = iPBr.GetVal(0, x - 1, y - 1) Then
                                        IDC.Add(Out(x - 1, y - 1))
                                    End If

                                End If

                                If IDC.Count = 2 Then

                                    If IDC.GetValue(0) < IDC.GetValue(1) Then
                                        RidT.RecordMergeIDs(IDC.GetValue(0), IDC.GetValue(1))
                                    Else
                                        RidT.RecordMergeIDs(IDC.GetValue(1), IDC.GetValue(0))
                                    End If

                                Else

                                    For i As Integer = 0 To IDC.Count - 1
                                        If IDC.GetValue(i) <> IDC.GetMinValue Then
                                            RidT.RecordMergeIDs(IDC.GetMinValue, IDC.GetValue(i))
                                        End If
                                    Next i

                                End If

                            End If

                        Else

                            ' The nodata marker for the window's last cell.
                            Out(x, y) = lNoDataVal

                        End If

                    Else ' use a four cell neighbourhood, 1/2/4/6

                        ' Four-neighbour branch, with the same row and column split as above. A
                        ' cell links only to an equal-valued labelled cell directly above or
                        ' directly to its right, and labels ahead only its right and lower cells,
                        ' so cells that touch only at a corner are not joined.
                        For y = 0 To lRBlocks - 2

                            ProcCount += 1
                            InformProgress(CInt(Int(ProcCount * 100 / (RR.Rows * 2))))
                            Application.DoEvents()

                            ' - - - - - - - - - - - - - - - 
                            ' process the top pixel rows
                            ' - - - - - - - - - - - - - - - 

                            x = 0

                            lInc = 1

                            If iPBr.GetNoDataMaskVal(0, x, y) = 1 Then

                                lCellVal = iPBr.GetVal(0, x, y)

                                ' For an unlabelled cell in column 0 the candidates are the cell
                                ' above (from Cnt in row 0, from Out after that) and, when y > 0,
                                ' the right cell.
                                If Out(x, y) = 0 Then

                                    ' - - - - - - - - - - 
                                    ' west cell has not been assigned an ID, 
                                    ' and check the northern cells that have 
                                    ' already been evaluated
                                    ' - - - - - - - - - - 

                                    IDC.Reset()

                                    If y = 0 Then

                                        If Cnt(x, 0) > 0 AndAlso lCellVal = Cnt(x, 1) Then

                                            ' - - - - - - - - - - 
                                            ' North cell in group
                                            ' - - - - - - - - - - 

                                            IDC.Add(Cnt(x, 0))

                                        End If

                                        If bEight AndAlso Cnt(x + 1, 0) > 0 AndAlso lCellVal = Cnt(x + 1, 1) Then

                                            ' - - - - - - - - - - 
                                            ' Northwest cell in group
                                            ' - - - - - - - - - - 

                                            IDC.Add(Cnt(x + 1, 0))

                                        End If

                                    Else

                                        If Out(x, y - 1) > 0 AndAlso lCellVal = iPBr.GetVal(0, x, y - 1) Then

                                            ' - - - - - - - - - - 
                                            ' West cell in group
                                            ' - - - - - - - - - - 

                                            IDC.Add(Out(x, y - 1))

                                        End If

                                        ' The right cell can already hold the ID pushed down from
                                        ' the cell above it; an equal value links the two IDs
                                        ' here.
                                        If Out(x + 1, y) > 0 AndAlso lCellVal = iPBr.GetVal(0, x + 1, y) Then
                                            IDC.Add(Out(x + 1, y))
                                        End If

                                    End If

                                    ' E.g. the cell above holds 12 and the right cell 7, both with
                                    ' this cell's value: the cell takes 7 and (7, 12) is recorded.
                                    If IDC.Count = 0 Then

                                        ' - - - - - - - - - - -
                                        ' cell has a new value,
                                        ' assign and then reset
                                        ' - - - - - - - - - - -

                                        Out(x, y) = RidT.GetNextID(lCellVal)

                                    ElseIf IDC.Count = 1 Then

                                        ' - - - - - - - - - - - 
                                        ' use the one existing ID
                                        ' - - - - - - - - - - - 

                                        Out(x, y) = IDC.GetValue(0)

                                    ElseIf IDC.Count = 2 Then

                                        ' - - - - - - - - - - - - - - - - 
                                        ' two neighbouring IDs, use the
                                        ' smaller of the two ID values
                                        ' only.
                                        ' - - - - - - - - - - - - - - - - 

                                        If IDC.GetValue(0) < IDC.GetValue(1) Then

                                            RidT.RecordMergeIDs(IDC.GetValue(0), IDC.GetValue(1))

                                            Out(x, y) = IDC.GetValue(0)

                                        Else

                                            RidT.RecordMergeIDs(IDC.GetValue(1), IDC.GetValue(0))

                                            Out(x, y) = IDC.GetValue(1)

                                        End If

                                    Else

                                        For i As Integer = 0 To IDC.Count - 1

                                            If IDC.GetValue(i) <> IDC.GetMinValue() Then

                                                RidT.RecordMergeIDs(IDC.GetMinValue(), IDC.GetValue(i))

                                            End If

                                        Next i

                                        Out(x, y) = IDC.GetMinValue()

                                    End If

                                    ' Pushes this ID to equal-valued unlabelled right and lower
                                    ' cells; this branch has no diagonal push.
                                    If Out(x + 1, y) = 0 AndAlso iPBr.GetVal(0, x + 1, y) = lCellVal Then

                                        ' - - - - - - - - - - - - - - - - - - - - - - - - -
                                        ' set the value of the south cell in the next row to the same region id
                                        ' - - - - - - - - - - - - - - - - - - - - - - - - -
                                        Out(x + 1, y) = Out(x, y)
                                        lInc = lInc + 1

                                    End If

                                    If Out(x, y + 1) = 0 AndAlso iPBr.GetVal(0, x, y + 1) = lCellVal Then

                                        ' - - - - - - - - - - - - - - - - - - - - - - - - -
                                        ' set the value of the east cell in row y to the same region id
                                        ' - - - - - - - - - - - - - - - - - - - - - - - - -
                                        Out(x, y + 1) = Out(x, y)
                                        lInc = lInc + 1

                                    End If

                                    RidT.IncrementCellCount(Out(x, y), lInc)

                                Else

                                    ' - - - - - - - - - - - - - - - - - - - - - - - - - - - 
                                    ' cell has an existing ID, 
                                    ' check left(W/NW) and top(N/NE/N) frame cell
                                    ' - - - - - - - - - - - - - - - - - - - - - - - - - - - 

                                    IDC.Reset()
                                    ' Already-labelled cell in column 0: its own ID, then the cell
                                    ' above and the right cell when they match.
                                    IDC.Add(Out(x, y))

                                    If y = 0 Then

                                        If Cnt(x, 0) > 0 AndAlso lCellVal = Cnt(x, 1) Then

                                            ' - - - - - - - - - - 
                                            ' West(NW) cell in group
                                            ' - - - - - - - - - - 

                                            IDC.Add(Cnt(x, 0))

                                        End If

                                        If bEight AndAlso Cnt(x + 1, 0) > 0 AndAlso lCellVal = Cnt(x + 1, 1) Then

                                            ' - - - - - - - - - - 
                                            ' Northwest cell in group
                                            ' - - - - - - - - - - 

                                            IDC.Add(Cnt(x + 1, 0))

                                        End If

                                    Else

                                        If Out(x, y - 1) > 0 AndAlso lCellVal = iPBr.GetVal(0, x, y - 1) Then

                                            ' - - - - - - - - - - 
                                            ' West cell in group
                                            ' - - - - - - - - - - 

                                            IDC.Add(Out(x, y - 1))

                                        End If

                                        If Out(x + 1, y) > 0 AndAlso lCellVal = iPBr.GetVal(0, x + 1, y) Then

                                            ' - - - - - - - - - - 
                                            ' East cell in group
                                            ' - - - - - - - - - - 

                                            IDC.Add(Out(x + 1, y))

                                        End If

                                    End If

                                    ' Two entries form one ordered pair; otherwise each entry
                                    ' differing from GetMinValue is paired with it.
                                    If IDC.Count = 2 Then

                                        ' - - - - - - - - - - - - - 
                                        ' two values with set IDs
                                        ' - - - - - - - - - - - - - 

                                        If IDC.GetValue(0) < IDC.GetValue(1) Then

                                            RidT.RecordMergeIDs(IDC.GetValue(0), IDC.GetValue(1))

                                        Else

                                            RidT.RecordMergeIDs(IDC.GetValue(1), IDC.GetValue(0))

                                        End If

                                    Else

                                        For i As Integer = 0 To IDC.Count - 1

                                            If IDC.GetValue(i) <> IDC.GetMinValue Then

                                                RidT.RecordMergeIDs(IDC.GetMinValue, IDC.GetValue(i))

                                            End If

                                        Next

                                    End If

                                    ' Labels ahead to the right and below, then adds lInc - 1,
                                    ' that is 0 to 2.
                                    If Out(x + 1, y) = 0 AndAlso iPBr.GetVal(0, x + 1, y) = lCellVal Then

                                        ' - - - - - - - - - - - - - - - - - - - - - - 
                                        ' set the value of the south cell in the next row to the same region id
                                        ' - - - - - - - - - - - - - - - - - - - - - - 

                                        Out(x + 1, y) = Out(x, y)
                                        lInc = lInc + 1

                                    End If

                                    If Out(x, y + 1) = 0 AndAlso iPBr.GetVal(0, x, y + 1) = lCellVal Then

                                        ' - - - - - - - - - - - - - - - - - - - - - - 
                                        ' set the value of the east cell in row y to the same region id
                                        ' - - - - - - - - - - - - - - - - - - - - - - 

                                        Out(x, y + 1) = Out(x, y)
                                        lInc = lInc + 1

                                    End If

                                    RidT.IncrementCellCount(Out(x, y), lInc - 1)

                                End If

                            Else

                                Out(x, y) = lNoDataVal

                            End If

                            ' Middle columns in four-neighbour mode. The candidates are the cell
                            ' above and the right cell, and the right and lower cells can be
                            ' labelled ahead.
                            For x = 1 To lCBlocks - 2

                                ' - - - - - - - - - - - - - - - - - - 
                                ' evaluate the left(North) block frame
                                ' cells from col 1 to lCBlocks -1.
                                ' - - - - - - - - - - - - - - - - - - 

                                lInc = 1

                                ' - - - - - - - - - - 
                                ' perform if the cell is not no data
                                ' - - - - - - - - - - 

                                If iPBr.GetNoDataMaskVal(0, x, y) = 1 Then

                                    lCellVal = iPBr.GetVal(0, x, y)

                                    If Out(x, y) = 0 Then

                                        ' - - - - - - - - - -
                                        ' west cell has not been assigned an ID,
                                        ' and check the northern cells that
                                        ' have already been evaluated. Get remapped
                                        ' ID's from the cell count block of values
                                        ' - - - - - - - - - -

                                        IDC.Reset()

                                        ' Row 0 in four-neighbour mode links only through Cnt(x),
                                        ' the cell directly above it in the previous window's last
                                        ' row.
                                        If y = 0 Then

                                            ' - - - - - - - - - - 
                                            ' Northwest cell in group
                                            ' - - - - - - - - - - 

                                            If Cnt(x, 0) > 0 AndAlso lCellVal = Cnt(x, 1) Then

                                                IDC.Add(Cnt(x, 0))

                                            End If

                                            If bEight AndAlso Cnt(x + 1, 0) > 0 AndAlso lCellVal = Cnt(x + 1, 1) Then

                                                IDC.Add(Cnt(x + 1, 0))

                                            End If

                                            If bEight AndAlso Cnt(x - 1, 0) > 0 AndAlso lCellVal = Cnt(x - 1, 1) Then

                                                IDC.Add(Cnt(x - 1, 0))

                                            End If

                                        Else

                                            ' - - - - - - - - - - 
                                            ' West cell in group
                                            ' - - - - - - - - - - 

                                            If Out(x, y - 1) > 0 AndAlso lCellVal = iPBr.GetVal(0, x, y - 1) Then

                                                IDC.Add(Out(x, y - 1))

                                            End If

                                            ' The right cell may already hold an ID pushed down
                                            ' from the row above; linking here joins the two IDs.
                                            If Out(x + 1, y) > 0 AndAlso lCellVal = iPBr.GetVal(0, x + 1, y) Then

                                                ' - - - - - - - - - - 
                                                ' East cell in group
                                                ' - - - - - - - - - - 

                                                IDC.Add(Out(x + 1, y))

                                            End If

                                        End If

                                        ' With only the cell above and the right cell as
                                        ' candidates, at most two IDs arrive here. E.g. 4 above
                                        ' and 9 on the right give 4 and the pair (4, 9).
                                        If IDC.Count = 0 Then

                                            ' - - - - - - - - - -
                                            ' cell has a new value,
                                            ' assign and then reset
                                            ' - - - - - - - - - -

                                            Out(x, y) = RidT.GetNextID(lCellVal)

                                        ElseIf IDC.Count = 1 Then

                                            ' - - - - - - - - - -
                                            ' use the one existing ID
                                            ' - - - - - - - - - -

                                            Out(x, y) = IDC.GetValue(0)

                                        ElseIf IDC.Count = 2 Then

                                            ' - - - - - - - - - - - - - - - - 
                                            ' two neighbouring IDs, use the
                                            ' smaller of the two ID values
                                            ' only.
                                            ' - - - - - - - - - - - - - - - - 

                                            If IDC.GetValue(0) < IDC.GetValue(1) Then

                                                RidT.RecordMergeIDs(IDC.GetValue(0), IDC.GetValue(1))

                                                Out(x, y) = IDC.GetValue(0)

                                            Else

                                                RidT.RecordMergeIDs(IDC.GetValue(1), IDC.GetValue(0))

                                                Out(x, y) = IDC.GetValue(1)

                                            End If

                                        Else

                                            For i As Integer = 0 To IDC.Count - 1

                                                If IDC.GetValue(i) <> IDC.GetMinValue() Then

                                                    RidT.RecordMergeIDs(IDC.GetMinValue(), IDC.GetValue(i))

                                                End If

                                            Next i

                                            Out(x, y) = IDC.GetMinValue()

                                        End If

                                        ' Pushes the ID to the right cell when it is unlabelled
                                        ' and has an equal value.
                                        If Out(x + 1, y) = 0 AndAlso iPBr.GetVal(0, x + 1, y) = lCellVal Then

                                            ' - - - - - - - - - - - - - - - - - - - - - - - - -
                                            ' set the value of the south cell in the next row to the same region id
                                            ' - - - - - - - - - - - - - - - - - - - - - - - - -

                                            Out(x + 1, y) = Out(x, y)
                                            lInc = lInc + 1

                                        End If

                                        If Out(x, y + 1) = 0 AndAlso iPBr.GetVal(0, x, y + 1) = lCellVal Then

                                            ' - - - - - - - - - - - - - - - - - - - - - - - - - - -
                                            ' set the value of the east cell in row y to the same region id
                                            ' - - - - - - - - - - - - - - - - - - - - - - - - - - -

                                            Out(x, y + 1) = Out(x, y)
                                            lInc = lInc + 1

                                        End If

                                        ' lInc counts this cell plus up to two cells labelled
                                        ' ahead, so 1 to 3 is added.
                                        RidT.IncrementCellCount(Out(x, y), lInc)


                                    Else

                                        ' - - - - - - - - - - - - - - - - - - - - - - - - - - - 
                                        ' cell has an existing ID, check left and top frame cell
                                        ' - - - - - - - - - - - - - - - - - - - - - - - - - - - 

                                        IDC.Reset()
                                        ' Already-labelled middle cell: its own ID plus the
                                        ' matching cell above and right cell go into IDC.
                                        IDC.Add(Out(x, y))

                                        If y = 0 Then

                                            If Cnt(x, 0) > 0 AndAlso lCellVal = Cnt(x, 1) Then

                                                ' - - - - - - - - - - 
                                                ' Southwest cell in group
                                                ' - - - - - - - - - - 

                                                IDC.Add(Cnt(x, 0))

                                            End If

                                            If bEight AndAlso Cnt(x + 1, 0) > 0 AndAlso lCellVal = Cnt(x + 1, 1) Then

                                                ' - - - - - - - - - - 
                                                ' Northwest cell in group
                                                ' - - - - - - - - - - 

                                                IDC.Add(Cnt(x + 1, 0))

                                            End If

                                            If bEight AndAlso Cnt(x - 1, 0) > 0 AndAlso lCellVal = Cnt(x - 1, 1) Then

                                                ' - - - - - - - - - - 
                                                ' North cell in group
                                                ' - - - - - - - - - - 

                                                IDC.Add(Cnt(x - 1, 0))

                                            End If

                                        Else

                                            If Out(x, y - 1) > 0 AndAlso lCellVal = iPBr.GetVal(0, x, y - 1) Then

                                                ' - - - - - - - - - - 
                                                ' West cell in group
                                                ' - - - - - - - - - - 

                                                IDC.Add(Out(x, y - 1))

                                            End If

                                            If Out(x + 1, y) > 0 AndAlso lCellVal = iPBr.GetVal(0, x + 1, y) Then

                                                ' - - - - - - - - - - 
                                                ' East cell in group
                                                ' - - - - - - - - - - 

                                                IDC.Add(Out(x + 1, y))

                                            End If

                                        End If

                                        ' Merges only; the cell keeps the ID it was given earlier.
                                        If IDC.Count = 2 Then

                                            ' - - - - - - - - - - - - - 
                                            ' two values with set IDs
                                            ' - - - - - - - - - - - - - 

                                            If IDC.GetValue(0) < IDC.GetValue(1) Then
                                                RidT.RecordMergeIDs(IDC.GetValue(0), IDC.GetValue(1))
                                            Else
                                                RidT.RecordMergeIDs(IDC.GetValue(1), IDC.GetValue(0))
                                            End If

                                        Else

                                            For i As Integer = 0 To IDC.Count - 1

                                                If IDC.GetValue(i) <> IDC.GetMinValue Then
                                                    RidT.RecordMergeIDs(IDC.GetMinValue, IDC.GetValue(i))
                                                End If

                                            Next

                                        End If

                                        ' The lower push is next, and the count then adds lInc -
                                        ' 1.
                                        If Out(x + 1, y) = 0 AndAlso iPBr.GetVal(0, x + 1, y) = lCellVal Then

                                            ' - - - - - - - - - - - - - - - - - - - - - - 
                                            ' set the value of the south cell in the next row to the same region id
                                            ' - - - - - - - - - - - - - - - - - - - - - - 

                                            Out(x + 1, y) = Out(x, y)
                                            lInc = lInc + 1

                                        End If

                                        If Out(x, y + 1) = 0 AndAlso iPBr.GetVal(0, x, y + 1) = lCellVal Then

                                            ' - - - - - - - - - - - - - - - - - - - - - - 
                                            ' set the value of the east cell in row y to the same region id
                                            ' - - - - - - - - - - - - - - - - - - - - - - 

                                            Out(x, y + 1) = Out(x, y)
                                            lInc = lInc + 1

                                        End If

                                        RidT.IncrementCellCount(Out(x, y), lInc - 1)

                                    End If

                                Else

                                    Out(x, y) = lNoDataVal

                                End If

                            Next x

                            ' - - - - - - - - - - - - - - - - - - - - - - - - - - - -
                            ' evaluate the east(south) block frame cell at x = iBlockCount -1
                            ' - - - - - - - - - - - - - - - - - - - - - - - - - - - -

                            x = lCBlocks - 1

                            ' Last column in four-neighbour mode: only the cell above is a
                            ' candidate, and only the cell below can be labelled ahead.
                            lInc = 1

                            If iPBr.GetNoDataMaskVal(0, x, y) = 1 Then

                                lCellVal = iPBr.GetVal(0, x, y)

                                If Out(x, y) = 0 Then

                                    ' - - - - - - - - - -
                                    ' west cell has not been assigned an ID,
                                    ' and check the northern cells that
                                    ' have already been evaluated. Get remapped
                                    ' ID's from the cell count block of values
                                    ' - - - - - - - - - -

                                    IDC.Reset()

                                    If y = 0 Then

                                        If Cnt(x, 0) > 0 AndAlso lCellVal = Cnt(x, 1) Then

                                            ' - - - - - - - - - - 
                                            ' East(NE) cell in group
                                            ' - - - - - - - - - - 

                                            IDC.Add(Cnt(x, 0))

                                        End If

                                        If bEight AndAlso Cnt(x - 1, 0) > 0 AndAlso lCellVal = Cnt(x - 1, 1) Then

                                            ' - - - - - - - - - - 
                                            ' North(NW) cell in group
                                            ' - - - - - - - - - - 

                                            IDC.Add(Cnt(x - 1, 0))

                                        End If

                                    Else

                                        ' When y > 0 the cell above in the same window is the only
                                        ' candidate.
                                        If Out(x, y - 1) > 0 AndAlso lCellVal = iPBr.GetVal(0, x, y - 1) Then

                                            ' - - - - - - - - - - 
                                            ' West cell in group
                                            ' - - - - - - - - - - 

                                            IDC.Add(Out(x, y - 1))

                                        End If

                                    End If

                                    ' With the cell above as the only candidate, the cell either
                                    ' adopts that ID or gets a new one.
                                    If IDC.Count = 0 Then

                                        ' - - - - - - - - - - -
                                        ' west cell has a new ID
                                        ' - - - - - - - - - - -

                                        Out(x, y) = RidT.GetNextID(lCellVal)

                                    ElseIf IDC.Count = 1 Then

                                        ' - - - - - - - - - - - - - -
                                        ' one exising ID value
                                        ' - - - - - - - - - - - - - -

                                        Out(x, y) = IDC.GetValue(0)

                                    ElseIf IDC.Count = 2 Then

                                        ' - - - - - - - - - - - - - - - - 
                                        ' two neighbouring IDs, use the
                                        ' smaller of the two values only.
                                        ' - - - - - - - - - - - - - - - - 

                                        If IDC.GetValue(0) < IDC.GetValue(1) Then

                                            RidT.RecordMergeIDs(IDC.GetValue(0), IDC.GetValue(1))

                                            Out(x, y) = IDC.GetValue(0)

                                        Else

                                            RidT.RecordMergeIDs(IDC.GetValue(1), IDC.GetValue(0))

                                            Out(x, y) = IDC.GetValue(1)

                                        End If

                                    Else

                                        For i As Integer = 0 To IDC.Count - 1

                                            If IDC.GetValue(i) <> IDC.GetMinValue() Then

                                                RidT.RecordMergeIDs(IDC.GetMinValue(), IDC.GetValue(i))

                                            End If

                                        Next

                                        Out(x, y) = IDC.GetMinValue()

                                    End If

                                    ' Pushes the ID downward, the only direction left in the last
                                    ' column.
                                    If Out(x, y + 1) = 0 AndAlso iPBr.GetVal(0, x, y + 1) = lCellVal Then

                                        ' - - - - - - - - - - - - - - - - - - - - - - - - - - 
                                        ' set the value of the east cell in row y to the same region id
                                        ' - - - - - - - - - - - - - - - - - - - - - - - - - - 

                                        Out(x, y + 1) = Out(x, y)
                                        lInc = lInc + 1

                                    End If

                                    RidT.IncrementCellCount(Out(x, y), lInc)

                                Else

                                    ' - - - - - - - - - - - - - - - - - - - - - - - - - - - 
                                    ' cell has an existing ID, check left and top frame cell
                                    ' - - - - - - - - - - - - - - - - - - - - - - - - - - - 

                                    IDC.Reset()
                                    ' Already-labelled last-column cell: a merge with the cell
                                    ' above is the only link possible.
                                    IDC.Add(Out(x, y))

                                    If y = 0 Then

                                        If Cnt(x, 0) > 0 AndAlso lCellVal = Cnt(x, 1) Then

                                            ' - - - - - - - - - - 
                                            ' North cell in group
                                            ' - - - - - - - - - - 

                                            IDC.Add(Cnt(x, 0))

                                        End If

                                        If bEight AndAlso Cnt(x - 1, 0) > 0 AndAlso lCellVal = Cnt(x - 1, 1) Then

                                            ' - - - - - - - - - - 
                                            ' Northwest cell in group
                                            ' - - - - - - - - - - 

                                            IDC.Add(Cnt(x - 1, 0))

                                        End If

                                    Else

                                        If Out(x, y - 1) > 0 AndAlso lCellVal = iPBr.GetVal(0, x, y - 1) Then

                                            ' - - - - - - - - - - 
                                            ' West cell in group
                                            ' - - - - - - - - - - 

                                            IDC.Add(Out(x, y - 1))

                                        End If

                                    End If

                                    ' The cell's own ID and the cell above's ID form the pair when
                                    ' they differ.
                                    If IDC.Count = 2 Then

                                        ' - - - - - - - - - - - - - 
                                        ' two values with set IDs
                                        ' - - - - - - - - - - - - - 

                                        If IDC.GetValue(0) < IDC.GetValue(1) Then

                                            RidT.RecordMergeIDs(IDC.GetValue(0), IDC.GetValue(1))

                                        Else

                                            RidT.RecordMergeIDs(IDC.GetValue(1), IDC.GetValue(0))

                                        End If

                                    Else

                                        For i As Integer = 0 To IDC.Count - 1

                                            If IDC.GetValue(i) <> IDC.GetMinValue() Then

                                                RidT.RecordMergeIDs(IDC.GetMinValue(), IDC.GetValue(i))

                                            End If

                                        Next i

                                    End If

                                    ' Labels the cell below ahead, then adds 1 if it did and 0
                                    ' otherwise.
                                    If Out(x, y + 1) = 0 AndAlso iPBr.GetVal(0, x, y + 1) = lCellVal Then

                                        ' - - - - - - - - - - - - - - - - - - - - - - 
                                        ' set the value of the east cell in row y to the same region id
                                        ' - - - - - - - - - - - - - - - - - - - - - - 

                                        Out(x, y + 1) = Out(x, y)
                                        lInc = lInc + 1

                                    End If

                                    RidT.IncrementCellCount(Out(x, y), lInc - 1)

                                End If

                            Else

                                Out(x, y) = lNoDataVal

                            End If

                            ' Row-end cancel check, as in the eight-neighbour branch.
                            If G_CANCEL_ALL_PROCESSING Then Exit For

                        Next y

                        ' Leaves the window loop before the last row is labelled and before the
                        ' window is written.
                        If G_CANCEL_ALL_PROCESSING Then Exit For

                        ' - - - - - - - - - - - - - - - 
                        ' process the last pixel row
                        ' - - - - - - - - - - - - - - - 

                        ProcCount += 1
                        ' Last row in four-neighbour mode; y holds lRBlocks - 1 here, as left by
                        ' the row loop.
                        InformProgress(CInt(Int(ProcCount * 100 / (RR.Rows * 2))))

                        x = 0

                        lInc = 1

                        If iPBr.GetNoDataMaskVal(0, x, y) = 1 Then

                            lCellVal = iPBr.GetVal(0, x, y)

                            If Out(x, y) = 0 Then

                                IDC.Reset()

                                ' The If/ElseIf reads the cell above from Cnt when the window has
                                ' a single row, and from this window otherwise.
                                If y = 0 Then

                                    If Cnt(x, 0) > 0 AndAlso lCellVal = Cnt(x, 1) Then
                                        IDC.Add(Cnt(x, 0))
                                    End If

                                    If bEight AndAlso Cnt(x + 1, 0) > 0 AndAlso lCellVal = Cnt(x + 1, 1) Then
                                        IDC.Add(Cnt(x + 1, 0))
                                    End If

                                ElseIf Out(x, y - 1) > 0 AndAlso lCellVal = iPBr.GetVal(0, x, y - 1) Then

                                    IDC.Add(Out(x, y - 1))

                                End If

                                ' The right cell is tested in every row position; it may already
                                ' be labelled from the cell above it.
                                If Out(x + 1, y) > 0 AndAlso lCellVal = iPBr.GetVal(0, x + 1, y) Then
                                    IDC.Add(Out(x + 1, y))
                                End If

                                If IDC.Count = 0 Then

                                    Out(x, y) = RidT.GetNextID(lCellVal)

                                ElseIf IDC.Count = 1 Then

                                    Out(x, y) = IDC.GetValue(0)

                                ElseIf IDC.Count = 2 Then

                                    If IDC.GetValue(0) < IDC.GetValue(1) Then
                                        RidT.RecordMergeIDs(IDC.GetValue(0), IDC.GetValue(1))
                                        Out(x, y) = IDC.GetValue(0)
                                    Else
                                        RidT.RecordMergeIDs(IDC.GetValue(1), IDC.GetValue(0))
                                        Out(x, y) = IDC.GetValue(1)
                                    End If

                                Else

                                    For i As Integer = 0 To IDC.Count - 1
                                        If IDC.GetValue(i) <> IDC.GetMinValue Then
                                            RidT.RecordMergeIDs(IDC.GetMinValue, IDC.GetValue(i))
                                        End If
                                    Next i

                                    Out(x, y) = IDC.GetMinValue

                                End If

                                ' Only the right cell can be labelled ahead in the last row.
                                If Out(x + 1, y) = 0 AndAlso iPBr.GetVal(0, x + 1, y) = lCellVal Then
                                    Out(x + 1, y) = Out(x, y)
                                    lInc = lInc + 1
                                End If

                                RidT.IncrementCellCount(Out(x, y), lInc)

                            Else

                                ' Already-labelled first cell of the last row: merges with the
                                ' cell above and the right cell, then labels the right cell ahead
                                ' and adds lInc - 1.
                                IDC.Reset()
                                IDC.Add(Out(x, y))

                                If y = 0 Then

                                    If Cnt(x, 0) > 0 AndAlso lCellVal = Cnt(x, 1) Then
                                        IDC.Add(Cnt(x, 0))
                                    End If

                                    If bEight AndAlso Cnt(x + 1, 0) > 0 AndAlso lCellVal = Cnt(x + 1, 1) Then
                                        IDC.Add(Cnt(x + 1, 0))
                                    End If

                                Else

                                    If Out(x, y - 1) > 0 AndAlso lCellVal = iPBr.GetVal(0, x, y - 1) Then
                                        IDC.Add(Out(x, y - 1))
                                    End If

                                    If Out(x + 1, y) > 0 AndAlso lCellVal = iPBr.GetVal(0, x + 1, y) Then
                                        IDC.Add(Out(x + 1, y))
                                    End If

                                End If

                                If IDC.Count = 2 Then

                                    If IDC.GetValue(0) < IDC.GetValue(1) Then
                                        RidT.RecordMergeIDs(IDC.GetValue(0), IDC.GetValue(1))
                                    Else
                                        RidT.RecordMergeIDs(IDC.GetValue(1), IDC.GetValue(0))
                                    End If

                                Else

                                    For i As Integer = 0 To IDC.Count - 1
                                        If IDC.GetValue(i) <> IDC.GetMinValue Then
                                            RidT.RecordMergeIDs(IDC.GetMinValue, IDC.GetValue(i))
                                        End If
                                    Next i

                                End If

                                If Out(x + 1, y) = 0 AndAlso iPBr.GetVal(0, x + 1, y) = lCellVal Then
                                    Out(x + 1, y) = Out(x, y)
                                    lInc = lInc + 1
                                End If

                                RidT.IncrementCellCount(Out(x, y), lInc - 1)

                            End If

                        Else

                            Out(x, y) = lNoDataVal

                        End If

                        ' Middle columns of the last row in four-neighbour mode: the cell above
                        ' and the right cell are the only links.
                        For x = 1 To lCBlocks - 2

                            lInc = 1

                            If iPBr.GetNoDataMaskVal(0, x, y) = 1 Then

                                lCellVal = iPBr.GetVal(0, x, y)

                                If Out(x, y) = 0 Then

                                    IDC.Reset()

                                    If y = 0 Then

                                        If Cnt(x, 0) > 0 AndAlso lCellVal = Cnt(x, 1) Then
                                            IDC.Add(Cnt(x, 0))
                                        End If

                                        If bEight AndAlso Cnt(x + 1, 0) > 0 AndAlso lCellVal = Cnt(x + 1, 1) Then
                                            IDC.Add(Cnt(x + 1, 0))
                                        End If

                                        If bEight AndAlso Cnt(x - 1, 0) > 0 AndAlso lCellVal = Cnt(x - 1, 1) Then
                                            IDC.Add(Cnt(x - 1, 0))
                                        End If

                                    ElseIf Out(x, y - 1) > 0 AndAlso lCellVal = iPBr.GetVal(0, x, y - 1) Then

                                        IDC.Add(Out(x, y - 1))

                                    End If

                                    ' The right cell is checked after the cell above in every row,
                                    ' including a one-row window.
                                    If Out(x + 1, y) > 0 AndAlso lCellVal = iPBr.GetVal(0, x + 1, y) Then
                                        IDC.Add(Out(x + 1, y))
                                    End If

                                    If IDC.Count = 0 Then

                                        Out(x, y) = RidT.GetNextID(lCellVal)

                                    ElseIf IDC.Count = 1 Then

                                        Out(x, y) = IDC.GetValue(0)

                                    ElseIf IDC.Count = 2 Then

                                        If IDC.GetValue(0) < IDC.GetValue(1) Then
                                            RidT.RecordMergeIDs(IDC.GetValue(0), IDC.GetValue(1))
                                            Out(x, y) = IDC.GetValue(0)
                                        Else
                                            RidT.RecordMergeIDs(IDC.GetValue(1), IDC.GetValue(0))
                                            Out(x, y) = IDC.GetValue(1)
                                        End If

                                    Else

                                        For i As Integer = 0 To IDC.Count - 1
                                            If IDC.GetValue(i) <> IDC.GetMinValue Then
                                                RidT.RecordMergeIDs(IDC.GetMinValue, IDC.GetValue(i))
                                            End If
                                        Next i

                                        Out(x, y) = IDC.GetMinValue

                                    End If

                                    ' Labels the right cell ahead and counts this cell plus that
                                    ' one.
                                    If Out(x + 1, y) = 0 AndAlso iPBr.GetVal(0, x + 1, y) = lCellVal Then
                                        Out(x + 1, y) = Out(x, y)
                                        lInc = lInc + 1
                                    End If

                                    RidT.IncrementCellCount(Out(x, y), lInc)

                                Else

                                    ' Already-labelled middle cell of the last row: only merges
                                    ' and a possible right push.
                                    IDC.Reset()
                                    IDC.Add(Out(x, y))

                                    If y = 0 Then

                                        If Cnt(x, 0) > 0 AndAlso lCellVal = Cnt(x, 1) Then
                                            IDC.Add(Cnt(x, 0))
                                        End If

                                        If bEight AndAlso Cnt(x + 1, 0) > 0 AndAlso lCellVal = Cnt(x + 1, 1) Then
                                            IDC.Add(Cnt(x + 1, 0))
                                        End If

                                        If bEight AndAlso Cnt(x - 1, 0) > 0 AndAlso lCellVal = Cnt(x - 1, 1) Then
                                            IDC.Add(Cnt(x - 1, 0))
                                        End If

                                    Else

                                        If Out(x, y - 1) > 0 AndAlso lCellVal = iPBr.GetVal(0, x, y - 1) Then
                                            IDC.Add(Out(x, y - 1))
                                        End If

                                        If Out(x + 1, y) > 0 AndAlso lCellVal = iPBr.GetVal(0, x + 1, y) Then
                                            IDC.Add(Out(x + 1, y))
                                        End If

                                    End If

                                    If IDC.Count = 2 Then

                                        If IDC.GetValue(0) < IDC.GetValue(1) Then
                                            RidT.RecordMergeIDs(IDC.GetValue(0), IDC.GetValue(1))
                                        Else
                                            RidT.RecordMergeIDs(IDC.GetValue(1), IDC.GetValue(0))
                                        End If

                                    Else

                                        For i As Integer = 0 To IDC.Count - 1
                                            If IDC.GetValue(i) <> IDC.GetMinValue Then
                                                RidT.RecordMergeIDs(IDC.GetMinValue, IDC.GetValue(i))
                                            End If
                                        Next i

                                    End If

                                    If Out(x + 1, y) = 0 AndAlso iPBr.GetVal(0, x + 1, y) = lCellVal Then
                                        Out(x + 1, y) = Out(x, y)
                                        lInc = lInc + 1
                                    End If

                                    RidT.IncrementCellCount(Out(x, y), lInc - 1)

                                End If

                            Else

                                Out(x, y) = lNoDataVal

                            End If

                        Next x

                        ' The window's last cell in four-neighbour mode: only the cell above can
                        ' link, and nothing lies ahead.
                        x = lCBlocks - 1

                        lInc = 1

                        If iPBr.GetNoDataMaskVal(0, x, y) = 1 Then

                            lCellVal = iPBr.GetVal(0, x, y)

                            If Out(x, y) = 0 Then

                                IDC.Reset()

                                If y = 0 Then

                                    If Cnt(x, 0) > 0 AndAlso lCellVal = Cnt(x, 1) Then
                                        IDC.Add(Cnt(x, 0))
                                    End If

                                    If bEight AndAlso Cnt(x - 1, 0) > 0 AndAlso lCellVal = Cnt(x - 1, 1) Then
                                        IDC.Add(Cnt(x - 1, 0))
                                    End If

                                ElseIf Out(x, y - 1) > 0 AndAlso lCellVal = iPBr.GetVal(0, x, y - 1) Then

                                    IDC.Add(Out(x, y - 1))

                                End If

                                If IDC.Count = 0 Then

                                    Out(x, y) = RidT.GetNextID(lCellVal)

                                ElseIf IDC.Count = 1 Then

                                    Out(x, y) = IDC.GetValue(0)

                                ElseIf IDC.Count = 2 Then

                                    If IDC.GetValue(0) < IDC.GetValue(1) Then
                                        RidT.RecordMergeIDs(IDC.GetValue(0), IDC.GetValue(1))
                                        Out(x, y) = IDC.GetValue(0)
                                    Else
                                        RidT.RecordMergeIDs(IDC.GetValue(1), IDC.GetValue(0))
                                        Out(x, y) = IDC.GetValue(1)
                                    End If

                                Else

                                    For i As Integer = 0 To IDC.Count - 1
                                        If IDC.GetValue(i) <> IDC.GetMinValue Then
                                            RidT.RecordMergeIDs(IDC.GetMinValue, IDC.GetValue(i))
                                        End If
                                    Next i

                                    Out(x, y) = IDC.GetMinValue

                                End If

                                ' Adds exactly 1, this cell alone.
                                RidT.IncrementCellCount(Out(x, y), lInc)

                            Else

                                ' An already-labelled last cell only records a merge with the cell
                                ' above and adds no count.
                                IDC.Reset()
                                IDC.Add(Out(x, y))

                                If y = 0 Then

                                    If Cnt(x, 0) > 0 AndAlso lCellVal = Cnt(x, 1) Then
                                        IDC.Add(Cnt(x, 0))
                                    End If

                                    If bEight AndAlso Cnt(x - 1, 0) > 0 AndAlso lCellVal = Cnt(x - 1, 1) Then
                                        IDC.Add(Cnt(x - 1, 0))
                                    End If

                                ElseIf Out(x, y - 1) > 0 AndAlso lCellVal = iPBr.GetVal(0, x, y - 1) Then

                                    IDC.Add(Out(x, y - 1))

                                End If

                                If IDC.Count = 2 Then

                                    If IDC.GetValue(0) < IDC.GetValue(1) Then
                                        RidT.RecordMergeIDs(IDC.GetValue(0), IDC.GetValue(1))
                                    Else
                                        RidT.RecordMergeIDs(IDC.GetValue(1), IDC.GetValue(0))
                                    End If

                                Else

                                    For i As Integer = 0 To IDC.Count - 1
                                        If IDC.GetValue(i) <> IDC.GetMinValue Then
                                            RidT.RecordMergeIDs(IDC.GetMinValue, IDC.GetValue(i))
                                        End If
                                    Next i

                                End If

                            End If

                        Else

                            ' The nodata marker for the window's last cell.
                            Out(x, y) = lNoDataVal

                        End If

                    End If

                    ' Checked again after either branch, so a cancelled window is neither handed
                    ' over through Cnt nor written.
                    If G_CANCEL_ALL_PROCESSING Then Exit For

                    ' - - - - - - - - - - - - - - - - - - -
                    ' fill in the cnt array for the next set
                    ' - - - - - - - - - - - - - - - - - - -

                    If BlockCount <> RR.ReaderWindowCount - 1 Then

                        ' Hand-over for the next window: y equals lRBlocks - 1 here, so Out(x, y)
                        ' is the last row's ID and GetVal reads that row's value. This is skipped
                        ' after the final window, which has no successor.
                        For x = 0 To lCBlocks - 1

                            Cnt(x, 0) = Out(x, y)
                            Cnt(x, 1) = iPBr.GetVal(0, x, lRBlocks - 1)

                        Next x

                    End If

                    ' - - - - - - - - - - - - - - - -
                    ' Fill the output window with the
                    ' remapped region IDs. The remapping
                    ' of ids is performed after the
                    ' image has been read and S.A. processed
                    ' - - - - - - - - - - - - - - - -

                    PixelValue = iPBw.PixelData(0)

                    ' PixelValue and Out share (column, row) order, so every cell is copied,
                    ' nodata markers included.
                    For i As Integer = 0 To lCBlocks - 1

                        For j As Integer = 0 To lRBlocks - 1

                            PixelValue(i, j) = Out(i, j)

                        Next j

                    Next i

                    ' The filled array is handed back to the pixel block before the block is
                    ' written.
                    iPBw.PixelData(0) = PixelValue

                    ' - - - - - - - - - - - - - - - - - -
                    ' flush the old block and start a new
                    ' - - - - - - - - - - - - - - - - - -

                    RW.StartEditing()
                    ' Each window is written inside its own edit session.
                    RW.WriteWindowPixelBlock(iPBw)
                    RW.StopEditing()

                Next BlockCount

                Application.DoEvents()

                ' Pass two runs only when RidT recorded at least one pair; with no merges the
                ' first-pass IDs are already final.
                If RidT.GetMergedIDCount > 0 Then

                    ' - - - - - - - - - - - - - - - - - - - - - -
                    ' get the back table and use it to update the
                    ' merged id's in the raster file.
                    ' - - - - - - - - - - - - - - - - - - - - - -
                    Dim RC() As Integer = RidT.ReturnRasterMergeList

                    For BlockCount As Integer = 0 To RR.ReaderWindowCount - 1

                        ' ~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~
                        ' read and write the values in each block
                        ' ~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~

                        iPBr = RR.GetReaderWindow(BlockCount, False)
                        ' The writer window is fetched with True, and the values read from it are
                        ' used as first-pass IDs to index RC.
                        iPBw = RW.GetWriterWindow(BlockCount, True)

                        ' - - - - - - - - - - - - - - - -
                        ' Reset the values in the output 
                        ' ArcGIS raster window to those
                        ' read from the RT raster in the
                        ' previous block operation.
                        ' - - - - - - - - - - - - - - - -

                        PixelValue = iPBw.PixelData(0)

                        ' Each row of this pass adds to ProcCount, which lets progress reach about
                        ' 100%.
                        For y = 0 To RR.ReaderWindowSizeRows - 1

                            ProcCount += 1
                            InformProgress(CInt(Int(ProcCount * 100 / (RR.Rows * 2))))

                            For x = 0 To RR.ReaderWindowSizeColumns - 1

                                ' Cells masked as nodata in the written window get lNoDataVal; all
                                ' others are replaced through RC.
                                If iPBw.GetNoDataMaskVal(0, x, y) = 0 Then

                                    PixelValue(x, y) = lNoDataVal

                                Else

                                    ' RC maps each ID to itself unless the ID was recorded as the
                                    ' higher member of a pair. E.g. with pairs (2, 5) and (2, 7),
                                    ' cells holding 5 or 7 become 2 and all other cells keep their
                                    ' IDs.
                                    PixelValue(x, y) = RC(iPBw.GetVal(0, x, y))

                                End If

                            Next

                            If G_CANCEL_ALL_PROCESSING Then Exit For

                        Next y

                        Application.DoEvents()
                        ' A cancel during this pass leaves the current window unwritten; earlier
                        ' windows already hold mapped IDs.
                        If G_CANCEL_ALL_PROCESSING Then Exit For

                        iPBw.PixelData(0) = PixelValue

                        RW.StartEditing()
                        RW.WriteWindowPixelBlock(iPBw)
                        RW.StopEditing()

                    Next BlockCount

                End If

                PixelValue = Nothing

                ' A cancel ends Calc here without statistics or a summary table, and Calculate
                ' still returns True.
                If G_CANCEL_ALL_PROCESSING Then Exit Sub

                ' ~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~
                ' compute statistics and histogram for the output raster dataset
                ' ~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~~
                RW.ComputeStatsAndHistogram(False)
                Application.DoEvents()

                ' - - - - - - - - - - - - - - - - - - - - - - - - - - 
                ' Build the field for the cell count summary table.
                ' - - - - - - - - - - - - - - - - - - - - - - - - - -

                Dim pFs As New ESRI.ArcGIS.Geodatabase.Fields
                Dim pFsEd As ESRI.ArcGIS.Geodatabase.IFieldsEdit = pFs

                ' Three integer fields are always built; AREA becomes the fourth only when
                ' SetCellArea was given a value other than -1.
                If dArea = -1 Then
                    pFsEd.FieldCount = 3
                Else
                    pFsEd.FieldCount = 4
                End If

                ' Taken after ReturnRasterMergeList when pass two ran, so the counts of merged IDs
                ' have already been moved onto their partner IDs.
                aCellCnts = RidT.GetCellCountArray

                Dim pF As ESRI.ArcGIS.Geodatabase.IField
                Dim pFEd As ESRI.ArcGIS.Geodatabase.IFieldEdit

                pF = New ESRI.ArcGIS.Geodatabase.Field
                pFEd = pF
                pFEd.Name = "REGIONID"
                pFEd.Type = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger
                pFsEd.Field(0) = pF

                pF = New ESRI.ArcGIS.Geodatabase.Field
                pFEd = pF
                pFEd.Name = "CELLVAL"
                pFEd.Type = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger
                pFsEd.Field(1) = pF

                pF = New ESRI.ArcGIS.Geodatabase.Field
                pFEd = pF
                pFEd.Name = "CELLCNT"
                pFEd.Type = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger
                pFsEd.Field(2) = pF

                If dArea <> -1 Then

                    pF = New ESRI.ArcGIS.Geodatabase.Field
                    pFEd = pF
                    pFEd.Name = "AREA"
                    pFEd.Type = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeDouble
                    pFsEd.Field(3) = pF

                End If

                ' CreateDBF receives the writer's Name and Folder and the field set built above. A
                ' Nothing result skips the row filling, and GetSummaryTable then returns Nothing.
                pT = Utilities.CreateDBF(RW.Name, RW.Folder, True, pFs)
                Application.DoEvents()

                If pT IsNot Nothing Then

                    Dim Fr As Integer = pT.FindField("REGIONID")
                    Dim Fv As Integer = pT.FindField("CELLVAL")
                    Dim Fc As Integer = pT.FindField("CELLCNT")
                    Dim Fa As Integer = -1

                    If dArea <> -1 Then Fa = pT.FindField("AREA")

                    ' Insert(True) opens a buffered insert cursor, so rows reach the table on
                    ' Flush; the one row buffer is reused for every row.
                    Dim Ic As ESRI.ArcGIS.Geodatabase.ICursor = pT.Insert(True)
                    Dim Rb As ESRI.ArcGIS.Geodatabase.IRowBuffer = pT.CreateRowBuffer()

                    lCellCnt = 0 ' reset this value

                    ' IDs run from 1 to MaximumValue. An ID whose count was moved away by the
                    ' merge step holds 0 and gets no row. With no regions at all, MaximumValue is
                    ' 0 and the table stays empty.
                    For i As Integer = 1 To RidT.MaximumValue

                        lCellVal = RidT.GetCellCount(i)

                        If lCellVal > 0 Then

                            Rb.Value(Fr) = i
                            Rb.Value(Fv) = RidT.GetCellValue(i)
                            Rb.Value(Fc) = lCellVal

                            If dArea <> -1 Then

                                ' AREA is the count times dArea; e.g. 12 cells with dArea 25 give
                                ' 300.
                                Rb.Value(Fa) = lCellVal * dArea

                            End If

                            Ic.InsertRow(Rb)
                            ' lCellCnt is reused here as a counter of buffered rows.
                            lCellCnt += 1

                            ' Flushes every 500 rows, and once more after the loop for the
                            ' remainder.
                            If lCellCnt = 500 Then

                                Ic.Flush()
                                lCellCnt = 0

                            End If

                        End If

                    Next i

                    Ic.Flush()

                    ReleaseCOMObject(Rb)
                    ReleaseCOMObject(Ic)

                End If

                ' Releases the field-building COM objects whether or not the table was created.
                ReleaseCOMObject(pFs)
                ReleaseCOMObject(pF)
                ReleaseCOMObject(pFsEd)
                ReleaseCOMObject(pFEd)

            Catch ex As Exception
                G_ERROR = True
                If G_DEBUG Then ShowErrorMessage(ex) Else Throw
            Finally
                ' Runs on success, error and cancel alike: it releases the writer's COM objects,
                ' drops the tracker, clears the status text and resets progress to 0.
                If RW IsNot Nothing Then RW.ReleaseCOMObjects()
                RidT = Nothing
                StatusMessage = ""
                InformProgress(0)
            End Try

        End Sub

        ''' <summary>
        ''' Book-keeping for one labelling run. GetNextID issues IDs upward from 1, each with the
        ''' input value it was created for and a running cell count. RecordMergeIDs collects pairs
        ''' of IDs that belong to one region, and ReturnRasterMergeList turns them into a lookup
        ''' array and moves counts onto the lower IDs.
        ''' </summary>
        Friend Class RegionGroupIDTracker

            Private aRCnt() As Integer                      ' tracks each region's cell count
            Private aRVal() As Integer                      ' this array stores the region value for the specified ID
            Private aRecycledID() As Integer                ' stores the integer ID's (Array index) that have been recycled
            ''' <summary>
            ''' One more than the highest ID issued. It starts at 1 and GetNextID increments it
            ''' before returning lRValue - 1, so the first ID is 1 and 0 stays free to mean
            ''' unlabelled.
            ''' </summary>
            Private lRValue As Integer = 1                  ' tracks the current number of regions, initialized at 1 to avoid zeros
            ''' <summary>
            ''' Number of entries in aRecycledID, which is also the next free slot.
            ''' </summary>
            Private lRecycledID As Integer = 0              ' a pointer to the next recycled ID
            ''' <summary>
            ''' Step by which aRCnt and aRVal grow when IDs outrun them.
            ''' </summary>
            Private ARRAY_SIZE As Integer = 10000           ' the array growth increment

            ''' <summary>
            ''' In each pair (aMerge1(i), aMerge2(i)) the smaller ID comes first, and an ID appears
            ''' as aMerge2 in at most one pair, so ReturnRasterMergeList gives each such ID exactly
            ''' one target.
            ''' </summary>
            Private aMerge1() As Integer ' store the ID of a region to be merged with an existing ID listed in aMerge2
            Private aMerge2() As Integer ' store the ID of a region to be merged into an existing ID listed in aMerge1
            ''' <summary>
            ''' Number of pairs stored, which is also the next free slot in both merge arrays.
            ''' </summary>
            Private lMerge As Integer = 0 ' stores the number of regions that will be merged, i.e. prior to exporting the new raster
            Private COUNTTEST As Integer = 0

            ''' <summary>
            ''' ReDim (n) creates n + 1 elements, so the ID arrays start with indexes 0 to 10000 and
            ''' the pair and recycled arrays with indexes 0 to 100.
            ''' </summary>
            Friend Sub New()
                ReDim aRCnt(ARRAY_SIZE)
                ReDim aRVal(ARRAY_SIZE)
                ReDim aRecycledID(100)
                ReDim aMerge1(100)
                ReDim aMerge2(100)
            End Sub

            ''' <summary>
            ''' Issues the next ID and stores the cell value it stands for. E.g. the first call,
            ''' with lRValue at 1, raises it to 2, stores the value at index 1 and returns 1.
            ''' </summary>
            Friend Function GetNextID(ByVal CellValue As Integer) As Integer

                ' called to add a new region, the total regions are incremented by one, the correct ID assigned, and an array is
                ' redimensioned if required.

                lRValue += 1

                ' Grows the count and value arrays in ARRAY_SIZE steps once lRValue passes aRCnt's
                ' upper bound, so index lRValue - 1 and the next IDs stay in range.
                If lRValue > aRCnt.GetUpperBound(0) Then

                    ReDim Preserve aRCnt(aRCnt.GetUpperBound(0) + ARRAY_SIZE)
                    ReDim Preserve aRVal(aRCnt.GetUpperBound(0) + ARRAY_SIZE)

                End If

                ' - - - - - - - - - - - - - - - - - - - - - - - - - - 
                ' store the grid value in the analysis matrix,
                ' this allows a summarisation table of the resulting
                ' grid to be created showing region()s and their values
                ' - - - - - - - - - - - - - - - - - - - - - - - - - - 

                aRVal(lRValue - 1) = CellValue

                Return lRValue - 1

            End Function

            ''' <summary>
            ''' Adds Increment to the count of an issued ID. IDs not yet issued (&gt;= lRValue) and
            ''' negative IDs, such as the nodata marker, are ignored.
            ''' </summary>
            Friend Sub IncrementCellCount(ByVal ID As Integer, ByVal Increment As Integer)

                Try

                    If ID >= lRValue Or ID < 0 Then Exit Sub
                    aRCnt(ID) += Increment
                    COUNTTEST += Increment

                Catch ex As Exception
                    G_ERROR = True
                    If G_DEBUG Then ShowErrorMessage(ex) Else Throw
                End Try

            End Sub

            ''' <summary>
            ''' Records that ID1 and ID2 belong to one region, keeping the stored pairs pointing at
            ''' the lowest known ID. When ID1 or ID2 is already paired, the new link is joined to
            ''' the existing pair, re-pointing pairs and recursing where needed, instead of simply
            ''' being added.
            ''' </summary>
            Friend Sub RecordMergeIDs(ByVal ID1 As Integer, ByVal ID2 As Integer)

                Dim lTmp As Integer
                Dim ln As Integer
                Dim lTest As Integer

                Dim bFlag As Boolean

                Try
                    bFlag = False

                    ' Equal IDs carry no merge information and are dropped, which also makes
                    ' duplicate candidates from Calc harmless.
                    If ID1 = ID2 Then
                        ' ~~~~~~~~~~~~~~~~~~~~~~~~~~~
                        ' this shouldn't ever happen
                        ' ~~~~~~~~~~~~~~~~~~~~~~~~~~~
                        Exit Sub
                    End If

                    ' Orders the pair so that ID1 is the smaller ID.
                    If ID2 < ID1 Then
                        lTmp = ID1
                        ID1 = ID2
                        ID2 = lTmp
                    End If

                    ' The first pair is stored as it is.
                    If lMerge = 0 Then
                        ' - - - - - - - - - - - - -
                        ' first merge encountered
                        ' - - - - - - - - - - - - -
                        aMerge1(lMerge) = ID1
                        aMerge2(lMerge) = ID2
                        lMerge += 1
                        Exit Sub
                    End If

                    ' - - - - - - - - - - - - - - - - - - - - - - - - - - -
                    ' test if the ID pair is already in the merge arrays
                    ' - - - - - - - - - - - - - - - - - - - - - - - - - - -
                    For i As Integer = 0 To lMerge - 1
                        ' An identical pair is already known, so there is nothing to add.
                        If aMerge1(i) = ID1 And aMerge2(i) = ID2 Then
                            ' combination already recorded, no new info.
                            Exit Sub
                        End If
                    Next

                    ' - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - -
                    ' test if the ID2 value is in the merge arrays, if so, lo = smaller of the 2
                    ' - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - -
                    lTest = ID1
                    ' If ID1 is itself the higher member of a pair, lTest becomes that pair's
                    ' lower ID, so the new link attaches to the lower end. Since each ID is
                    ' aMerge2 at most once, at most one entry matches.
                    For i As Integer = 0 To lMerge - 1
                        If ID1 = aMerge2(i) Then lTest = aMerge1(i)
                    Next
                    bFlag = False

                    ' Looks for a pair whose higher member is already ID2. If that pair's lower ID
                    ' equals lTest, the link is already known and the method returns after the
                    ' loop.
                    For i As Integer = 0 To lMerge - 1
                        If ID2 = aMerge2(i) Then
                            bFlag = True

                            ' ID2's existing partner is lower than lTest: every pair led by lTest
                            ' moves onto that partner, and the link between partner and lTest is
                            ' recorded by recursion. E.g. with (1, 5) stored, a call (3, 5) moves
                            ' pairs led by 3 to 1 and then records (1, 3).
                            If aMerge1(i) < lTest Then

                                ' change the old ID to the new lower value of the two here.

                                For j As Integer = 0 To lMerge - 1
                                    If aMerge1(j) = lTest Then aMerge1(j) = aMerge1(i)
                                Next

                                ' record the updated association in the merge arrays.

                                RecordMergeIDs(aMerge1(i), lTest)

                                Exit Sub

                            ElseIf aMerge1(i) > lTest Then

                                ' lTest is lower than ID2's existing partner: the pair is
                                ' re-pointed to lTest, and the old partner is linked under lTest
                                ' by recursion. E.g. with (3, 5) and (3, 7) stored, (2, 5) turns
                                ' the first pair into (2, 5), and the recursive call (2, 3) turns
                                ' (3, 7) into (2, 7) and appends (2, 3).
                                ln = aMerge1(i) ' the ID of the old smaller region ID
                                aMerge1(i) = lTest ' this would then hold the new smaller ID value

                                RecordMergeIDs(lTest, ln)

                                Exit Sub

                            End If
                        End If

                    Next

                    ' ID2 already had a partner, and that case has been handled in full above.
                    If bFlag Then Exit Sub

                    ' - - - - - - - - - - - - - - - - - - - - - - - - - - - - - -
                    ' search for included ID2's and replace with the ID1 value
                    ' - - - - - - - - - - - - - - - - - - - - - - - - - - - - - -
                    For i As Integer = 0 To lMerge - 1
                        ' ID2 is new as a higher member, so pairs it led now lead from lTest
                        ' instead. E.g. with (3, 5) stored, a call (5, 7) finds lTest 3 and
                        ' appends (3, 7), which maps 7 straight to 3.
                        If aMerge1(i) = ID2 Then aMerge1(i) = lTest
                    Next

                    ' - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - -
                    ' if ID's are not in the array, place them at the end of the merge arrays
                    ' - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - - -

                    If lMerge > aMerge1.GetUpperBound(0) Then

                        ' Both merge arrays grow by 100 together, which keeps their indexes in
                        ' step.
                        ReDim Preserve aMerge1(aMerge1.GetUpperBound(0) + 100)
                        ReDim Preserve aMerge2(aMerge2.GetUpperBound(0) + 100)

                    End If

                    ' Appends the new pair; lTest is below ID2, so the smaller-first order holds.
                    aMerge1(lMerge) = lTest
                    aMerge2(lMerge) = ID2
                    lMerge += 1

                Catch ex As Exception
                    G_ERROR = True
                    If G_DEBUG Then ShowErrorMessage(ex) Else Throw
                End Try

            End Sub

            ''' <summary>
            ''' Appends an ID to aRecycledID, growing the array by 100 when lRecycledID passes its
            ''' upper bound; ReturnRasterMergeList records each mapped-away ID here.
            ''' </summary>
            Private Sub AddRecycledID(ByVal ID As Integer)

                ' called to add an ID to the recyledID array, the pointer is then advanced by 1

                If lRecycledID > aRecycledID.GetUpperBound(0) Then

                    ReDim Preserve aRecycledID(aRecycledID.GetUpperBound(0) + 100)

                End If

                aRecycledID(lRecycledID) = ID
                lRecycledID += 1

            End Sub

            ''' <summary>
            ''' Highest ID issued so far, or 0 when none was issued; Calc's summary loop runs from 1
            ''' to this value.
            ''' </summary>
            Friend ReadOnly Property MaximumValue() As Integer
                Get
                    Return lRValue - 1 ' as lRvalue increments automatically
                End Get
            End Property

            ''' <summary>
            ''' An ID not yet issued reports 0 instead of reading beyond the issued range.
            ''' </summary>
            Friend Function GetCellCount(ByVal ID As Integer) As Integer
                If ID >= lRValue Then Return 0
                Return aRCnt(ID)
            End Function

            ''' <summary>
            ''' Returns aRCnt itself, so after ReturnRasterMergeList it holds the merged counts. It
            ''' can be longer than MaximumValue + 1.
            ''' </summary>
            Friend ReadOnly Property GetCellCountArray() As System.Array
                Get
                    GetCellCountArray = aRCnt
                End Get
            End Property

            ''' <summary>
            ''' Input value that GetNextID stored for the ID, or 0 for an ID not yet issued.
            ''' </summary>
            Friend Function GetCellValue(ByVal ID As Integer) As Integer
                If ID >= lRValue Then Return 0
                Return aRVal(ID)
            End Function

            ''' <summary>
            ''' The whole value array, indexed by ID.
            ''' </summary>
            Friend ReadOnly Property GetCellValueArray() As System.Array
                Get
                    Return aRVal
                End Get
            End Property

            ''' <summary>
            ''' Number of stored pairs; Calc runs pass two only when it is above 0.
            ''' </summary>
            Friend ReadOnly Property GetMergedIDCount() As Integer
                Get
                    Return lMerge
                End Get
            End Property

            ''' <summary>
            ''' Builds the lookup that pass two indexes with first-pass IDs. It is sized lRValue, so
            ''' indexes 0 to MaximumValue exist. Each pair maps its higher ID to its lower ID, adds
            ''' the higher ID's count to the lower ID and sets the higher ID's count to 0. Counts
            ''' move in the order the pairs are stored.
            ''' </summary>
            Friend Function ReturnRasterMergeList() As System.Array
                ' This function uses the two merge() arrays to create a lookup table
                ' of the regions that are merged in the raster. It also adds the cell
                ' count of the merged regions
                ' to the associated region ID. IDs that are vacated are noted as
                ' recycled IDs.

                Dim i As Integer

                ' - - - - - - - - - - - - - - 
                ' set up raster IDs
                ' - - - - - - - - - - - - - - 

                Dim ra(lRValue - 1) As Integer

                Try

                    ' Every ID starts mapped to itself, so IDs that appear in no pair, and index
                    ' 0, keep their value.
                    For i = 0 To lRValue - 1
                        ra(i) = i
                    Next i

                    ' - - - - - - - - - - - - - - 
                    ' update raster IDs
                    ' - - - - - - - - - - - - - - 

                    For i = 0 To lMerge - 1

                        ' One mapping step per pair: ra(higher) = lower. E.g. pairs (2, 3), (2, 5)
                        ' and (2, 7), with counts 4, 1, 6 and 2 for IDs 2, 3, 5 and 7, give ra(3)
                        ' = ra(5) = ra(7) = 2 and a count of 13 for ID 2.
                        ra(aMerge2(i)) = aMerge1(i)
                        aRCnt(aMerge1(i)) += aRCnt(aMerge2(i))
                        aRCnt(aMerge2(i)) = 0
                        AddRecycledID(aMerge2(i))

                    Next i

                Catch ex As Exception
                    G_ERROR = True
                    If G_DEBUG Then ShowErrorMessage(ex) Else Throw
                End Try

                Return ra

            End Function

        End Class

    End Class

End Namespace
