' Computes focal statistics (sum, minimum, maximum, mean, standard deviation and median) over a
' circular neighbourhood of each raster cell, and writes each requested statistic to its own
' raster writer. Callers set the reader with SetInput and assign one writer per wanted statistic;
' each assignment also switches that statistic on. They then set the radius in ground units,
' optionally turn edge processing off, and call Calculate. Calculate turns the radius into a table
' of row and column offsets and copies the reader's pixels and no-data mask into arrays. For each
' cell with data it gathers the valid neighbours into an array, passes that array to a new
' MAStatistics object, and stores the results in the writers' pixel blocks. A reader with one
' window is processed in a single pass; otherwise rows are read in blocks padded with halo rows,
' so that windows near block boundaries stay complete.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.ADF
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports System.Windows.Forms
Imports System.Math

Namespace RENVILIA.AOAnalysis
    ''' -----------------------------------------------------------------------------
    ''' Summary:	Implements the neighbourhood statistics commands sum, min, max,
    '''             mean, standard deviation and median over a circular window
    '''             of analysis.
    ''' -----------------------------------------------------------------------------
    Friend Class RTNeighbourhoodStatistics
        Inherits BTProgressMonitor

        ''Local access to the raster object references
        Private RR As RTRasterReader
        ''' <summary>
        ''' Six output writers, one slot per statistic: 0 sum, 1 minimum, 2 maximum, 3 mean, 4
        ''' standard deviation, 5 median. Calculate reads a slot only when the matching flag below
        ''' is True, so slots left empty are never touched.
        ''' </summary>
        Private RW() As RTRasterWriter
        Private lBand As Integer = 1

        ''Local access to the radius of the circular neighbourhoods if applicable
        Private dRadius As Double
        Private WindowCellCount As Integer

        ''Local booleans for the thematic commands to implement
        Private bSum As Boolean
        ''' <summary>
        ''' Each flag is turned on only by its writer setter and is never turned off. A writer
        ''' assigned once therefore stays active for every later Calculate call on this instance.
        ''' </summary>
        Private bMin As Boolean
        Private bMax As Boolean
        Private bMean As Boolean
        Private bSD As Boolean
        Private bMedian As Boolean

        ''process edges ?
        Private bProcessEdges As Boolean = True


        ''----------------------------------------------------------------------------------------------------
        ''Sub new instance - object initialisation
        ''----------------------------------------------------------------------------------------------------
        Friend Sub New()
            ' Sizes the writer array to indices 0 to 5, matching the six statistic slots used by
            ' the setters and by Calculate.
            ReDim RW(5)
        End Sub


        ''----------------------------------------------------------------------------------------------------
        ''Initialisation routine for the raster reader
        ''----------------------------------------------------------------------------------------------------
        Friend Sub SetInput(ByVal RasterReader As RTRasterReader, ByVal Band As Integer)
            ' A Nothing reader is reported and ignored. Any reader set by an earlier call stays in
            ' place, and Calculate's own Nothing check decides whether processing can run.
            If Not (RasterReader Is Nothing) Then
                RR = RasterReader
                lBand = Band
            Else
                MsgLog.AddMessage("The input raster could not be read (null RasterReader).", SEMessageType.mtError)
            End If
        End Sub

        ''----------------------------------------------------------------------------------------------------
        ''Initialisation routine for the raster writers
        ''----------------------------------------------------------------------------------------------------
        Friend WriteOnly Property SetRasterWriterSum() As RTRasterWriter
            Set(ByVal Value As RTRasterWriter)
                ' Assigning a writer also enables its statistic. Calculate fetches a window, fills
                ' cells and computes statistics and a histogram only for slots whose flag is on.
                RW(0) = Value
                bSum = True
            End Set
        End Property
        Friend WriteOnly Property SetRasterWriterMin() As RTRasterWriter
            Set(ByVal Value As RTRasterWriter)
                RW(1) = Value
                bMin = True
            End Set
        End Property
        Friend WriteOnly Property SetRasterWriterMax() As RTRasterWriter
            Set(ByVal Value As RTRasterWriter)
                RW(2) = Value
                bMax = True
            End Set
        End Property
        Friend WriteOnly Property SetRasterWriterMean() As RTRasterWriter
            Set(ByVal Value As RTRasterWriter)
                RW(3) = Value
                bMean = True
            End Set
        End Property
        Friend WriteOnly Property SetRasterWriterStdDev() As RTRasterWriter
            Set(ByVal Value As RTRasterWriter)
                RW(4) = Value
                bSD = True
            End Set
        End Property
        Friend WriteOnly Property SetRasterWriterMedian() As RTRasterWriter
            Set(ByVal Value As RTRasterWriter)
                ' Enabling the median output also makes every InputData call in Calculate receive
                ' True as its second argument.
                RW(5) = Value
                bMedian = True
            End Set
        End Property

        ''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''''
        '' process edges ?
        Friend WriteOnly Property ProcessEdges() As Boolean
            Set(ByVal value As Boolean)
                ' When False, cells whose circular window would reach past the data are skipped
                ' and their output cells keep whatever the writer window already held. In the
                ' single-window path the top and bottom bands of rows are then not visited at all.
                ' No-data cells are still written as no data wherever they are visited.
                bProcessEdges = value
            End Set
        End Property

        ''----------------------------------------------------------------------------------------------------
        ''Initialisation routine for the radius
        ''----------------------------------------------------------------------------------------------------
        Friend Property SetRadius() As Double
            Get
                Return dRadius
            End Get
            Set(ByVal Value As Double)
                ' The radius is in the same ground units as the reader's CellSizeX, and Calculate
                ' divides it by that cell size to get the radius in cells. For example, 25 with
                ' 10-unit cells gives 2.5 cells.
                dRadius = Value
            End Set
        End Property

        ''----------------------------------------------------------------------------------------------------
        ''Execution of the neighbourhood statistics commands
        ''----------------------------------------------------------------------------------------------------
        Friend Function Calculate() As Boolean

            ''Check whether the raster reader and writer(s) have been initialised
            If (RR Is Nothing) Then
                ' These checks run before the Try block, so a False return here leaves the status
                ' text and progress indicator untouched.
                MsgLog.AddMessage("The input raster has not been correctly defined, or could not be read.", SEMessageType.mtError)
                Return False
            End If

            ''Check the validity of the window radius
            If dRadius = 0 Then
                ' A zero radius is rejected first. A negative radius falls into the next test,
                ' since it is below any positive cell size.
                MsgLog.AddMessage("The analysis window radius has not been correctly defined.", SEMessageType.mtError)
                Return False
            ElseIf dRadius < RR.CellSizeX Then
                ' At least one full cell of radius is required, so the offset table holds the
                ' centre and its four direct neighbours at minimum. Only the X cell size is
                ' compared, and that same size scales the offsets in both directions.
                MsgLog.AddMessage("The analysis window radius is less than the raster cell dimension (no neighbourhood calculation possible).", SEMessageType.mtError)
                Return False
            End If

            ''Reader pixel block and writer pixel blocks with their pixel arrays
            Dim iPB3Reader As IPixelBlock3 = Nothing
            ' One pixel block and one pixel array per statistic slot, using the same 0 to 5
            ' indices as RW. Slots of disabled statistics stay Nothing throughout.
            Dim NDTest() As IPixelBlock3 = New IPixelBlock3() {Nothing, Nothing, Nothing, Nothing, Nothing, Nothing}
            Dim viewpixels() As Object = New Object() {Nothing, Nothing, Nothing, Nothing, Nothing, Nothing}

            ''Perform the calculations of the neighbourhood statistics
            Try
                ' The Finally block clears this text and resets progress however the Try block is
                ' left, including the early False return for a row block that is too small.
                Me.StatusMessage = "Processing..."

                ''Build the array of cell possible offsets from the center of the circular window given the specified radius
                Dim dNoDataValue As Double
                Dim lCellCount As Integer
                Dim lRowsProcessed As Integer
                Dim RWindowData(,) As Double
                Dim bMaskData(,) As Boolean
                Dim pixels As Array
                ' dTempRad is the radius in cells, kept fractional for the distance test, and
                ' iSearchRadius is its floor. For radius 25 and cell size 10, dTempRad is 2.5,
                ' iSearchRadius 2 and the square window 5 by 5 cells.
                Dim dTempRad As Double = dRadius / RR.CellSizeX
                Dim iSearchRadius As Integer = Int(dTempRad)
                Dim iTempRad As Integer = iSearchRadius * 2
                Dim iWindowDimension As Integer = iSearchRadius * 2 + 1
                Dim iArrayDimension As Integer = iWindowDimension
                ' The offset table has one row per cell of the square window, plus one spare row,
                ' and two columns. It can therefore hold the full square even if every cell passed
                ' the distance test.
                Dim iSearchOffsets(Pow(CDbl(iWindowDimension), 2), 1) As Integer
                Dim lColumns As Integer, lRows As Integer, lwinCols As Integer, lwinRows As Integer
                ' Keeps each square-window cell whose centre lies within dTempRad of the centre
                ' cell. With dTempRad 2.5 the four corners (distance about 2.83) drop out while
                ' cells such as offset (2,1) at about 2.24 stay, so lCellCount ends at 21. The
                ' centre offset (0,0) is always kept, which later guarantees at least one value
                ' for any cell that has data.
                For lWinR As Integer = 0 To iWindowDimension - 1
                    For lWinC As Integer = 0 To iArrayDimension - 1
                        If Pow(Pow((lWinR - iSearchRadius), 2) + Pow((lWinC - iSearchRadius), 2), 0.5) <= dTempRad Then
                            ' Column 0 holds the row offset and column 1 the column offset. The
                            ' loops below add column 0 to the column index and column 1 to the row
                            ' index; this gives the same neighbourhood because the set of offsets
                            ' is symmetric under swapping the two axes.
                            iSearchOffsets(lCellCount, 0) = lWinR - iSearchRadius
                            iSearchOffsets(lCellCount, 1) = lWinC - iSearchRadius
                            lCellCount += 1
                        End If
                    Next
                Next

                ''Set up the raster reader and writers
                lwinCols = RR.ReaderWindowSizeColumns
                lwinRows = RR.ReaderWindowSizeRows

                ''Simple processing of single segment raster datasets (e.g. images - no segmentation information implied)
                ''For single segment datasets, the neighbourhood statistics are computed and returned using the raster
                ''reader window functionality, rather than the iterative segment read per row block used for
                ''segmented datasets.
                If RR.ReaderWindowCount = 1 Then

                    ''Retrieve the current row-block of image data
                    RWindowData = New Double(lwinCols - 1, lwinRows - 1) {}
                    bMaskData = New Boolean(lwinCols - 1, lwinRows - 1) {}
                    iPB3Reader = RR.GetReaderWindow(0, False)
                    pixels = iPB3Reader.PixelData(0)

                    ''Loop through the pixel values in the current row-block and place in data array
                    ''Track no data cells and pad a boolean value into a compatible array as appropriate
                    For j As Integer = 0 To lwinRows - 1
                        For i As Integer = 0 To lwinCols - 1                       'i --> columns, j --> rows
                            ''Copy pixel values from current row block into temporary data array
                            If iPB3Reader.GetNoDataMaskVal(0, i, j) = 1 Then       'Set data flag to indicate actual data value
                                RWindowData(i, j) = CDbl(pixels.GetValue(i, j))
                                bMaskData(i, j) = True                                 'Set analysis flag for current processing segment
                            Else
                                bMaskData(i, j) = False                                'Flag as no data for analysis
                            End If
                        Next
                    Next
                    ' The source array is released once copied; all later reads use RWindowData.
                    pixels = Nothing

                    ''Set no-data values and raster writer window(s) - if applicable
                    If (bSum) Then
                        NDTest(0) = RW(0).GetWriterWindow(0, False)
                        viewpixels(0) = NDTest(0).PixelData(0)
                        dNoDataValue = RW(0).NoDataValue
                    End If
                    If (bMin) Then
                        NDTest(1) = RW(1).GetWriterWindow(0, False)
                        viewpixels(1) = NDTest(1).PixelData(0)
                        dNoDataValue = RW(1).NoDataValue
                    End If
                    If (bMax) Then
                        NDTest(2) = RW(2).GetWriterWindow(0, False)
                        viewpixels(2) = NDTest(2).PixelData(0)
                        dNoDataValue = RW(2).NoDataValue
                    End If
                    If (bMean) Then
                        NDTest(3) = RW(3).GetWriterWindow(0, False)
                        viewpixels(3) = NDTest(3).PixelData(0)
                        dNoDataValue = RW(3).NoDataValue
                    End If
                    If (bSD) Then
                        NDTest(4) = RW(4).GetWriterWindow(0, False)
                        viewpixels(4) = NDTest(4).PixelData(0)
                        dNoDataValue = RW(4).NoDataValue
                    End If
                    If (bMedian) Then
                        NDTest(5) = RW(5).GetWriterWindow(0, False)
                        viewpixels(5) = NDTest(5).PixelData(0)
                        dNoDataValue = RW(5).NoDataValue
                    End If

                    ''Loop through the data array values, and process ignoring edge cells (where specified)
                    If bProcessEdges = True Then
                        ' Top band: rows 0 to iSearchRadius - 1 across every column, with each
                        ' neighbour bounds-checked against the window.
                        For j As Integer = 0 To iSearchRadius - 1
                            For i As Integer = 0 To lwinCols - 1
                                If bMaskData(i, j) = True Then
                                    Dim VIndex As Integer = 0
                                    ' V starts at the full window size and is trimmed afterwards
                                    ' to the number of valid neighbours actually found.
                                    Dim V(lCellCount - 1) As Double
                                    For k As Integer = 0 To lCellCount - 1                   'Loop through the circular window
                                        lColumns = i + iSearchOffsets(k, 0)                      'Set the index number for the current column
                                        lRows = j + iSearchOffsets(k, 1)                         'Set the index number for the current row
                                        ' Offsets can reach outside the window near its edges.
                                        ' Those neighbours are dropped rather than clamped or
                                        ' mirrored, which shrinks the sample.
                                        If (lColumns >= 0 AndAlso lColumns < lwinCols AndAlso lRows >= 0 AndAlso lRows < lwinRows) Then
                                            If bMaskData(lColumns, lRows) Then
                                                V(VIndex) = RWindowData(lColumns, lRows)
                                                VIndex += 1
                                            End If
                                        End If
                                    Next
                                    ' The centre cell has data and offset (0,0) is in the table,
                                    ' so VIndex is at least 1 here. The trimmed upper bound is
                                    ' therefore never negative, and the division in the sum below
                                    ' never divides by zero.
                                    If VIndex < lCellCount Then
                                        ReDim Preserve V(VIndex - 1)
                                    End If

                                    ''Instantiate the MAStatistics class to derive the neighbourhood statistics
                                    Dim STstats As New RENVILIA.Math.MAStatistics
                                    ' A fresh statistics object is made per cell and receives only
                                    ' valid neighbour values. No-data and out-of-window cells are
                                    ' therefore excluded from every statistic.
                                    STstats.InputData(V, bMedian, 0.025)

                                    ''Assign the summary statistics to the output window array
                                    If (bSum) Then
                                        ' The sum is scaled up to the full window size, as if
                                        ' missing neighbours had the mean of the valid ones. For
                                        ' example, 14 valid cells summing to 70 in a 21-cell
                                        ' window give 70 * 21 / 14 = 105. The other statistics are
                                        ' not rescaled.
                                        viewpixels(0)(i, j) = STstats.Sum * (CDbl(lCellCount) / VIndex)
                                    End If
                                    If (bMin) Then
                                        viewpixels(1)(i, j) = STstats.Minimum
                                    End If
                                    If (bMax) Then
                                        viewpixels(2)(i, j) = STstats.Maximum
                                    End If
                                    If (bMean) Then
                                        viewpixels(3)(i, j) = STstats.Mean
                                    End If
                                    If (bSD) Then
                                        viewpixels(4)(i, j) = STstats.StdDev
                                    End If
                                    If bMedian Then
                                        viewpixels(5)(i, j) = STstats.Median
                                    End If
                                Else                                                     'No data cells are left untouched (i.e. set to no data value)
                                    ' A centre cell without data writes dNoDataValue to every
                                    ' enabled output, and its neighbours are not examined.
                                    If (bSum) Then
                                        viewpixels(0)(i, j) = dNoDataValue
                                    End If
                                    If (bMin) Then
                                        viewpixels(1)(i, j) = dNoDataValue
                                    End If
                                    If (bMax) Then
                                        viewpixels(2)(i, j) = dNoDataValue
                                    End If
                                    If (bMean) Then
                                        viewpixels(3)(i, j) = dNoDataValue
                                    End If
                                    If (bSD) Then
                                        viewpixels(4)(i, j) = dNoDataValue
                                    End If
                                    If bMedian Then
                                        viewpixels(5)(i, j) = dNoDataValue
                                    End If
                                End If
                            Next

                            ''Check status to determine whether user has requested that processing should be cancelled
                            If G_CANCEL_ALL_PROCESSING = True Then Exit For
                        Next
                        ' Bottom band: the last iSearchRadius rows, processed the same way as the
                        ' top band. If the window is shorter than 2 * iSearchRadius rows the bands
                        ' overlap, and the shared rows are computed twice with the same result.
                        For j As Integer = lwinRows - iSearchRadius To lwinRows - 1
                            For i As Integer = 0 To lwinCols - 1
                                If bMaskData(i, j) = True Then
                                    Dim VIndex As Integer = 0
                                    Dim V(lCellCount - 1) As Double
                                    For k As Integer = 0 To lCellCount - 1                   'Loop through the circular window
                                        lColumns = i + iSearchOffsets(k, 0)                      'Set the index number for the current column
                                        lRows = j + iSearchOffsets(k, 1)                         'Set the index number for the current row
                                        If (lColumns >= 0 AndAlso lColumns < lwinCols AndAlso lRows >= 0 AndAlso lRows < lwinRows) Then
                                            If bMaskData(lColumns, lRows) Then
                                                V(VIndex) = RWindowData(lColumns, lRows)
                                                VIndex += 1
                                            End If
                                        End If
                                    Next
                                    If VIndex < lCellCount Then
                                        ReDim Preserve V(VIndex - 1)
                                    End If

                                    ''Instantiate the MAStatistics class to derive the neighbourhood statistics
                                    Dim STstats As New RENVILIA.Math.MAStatistics
                                    STstats.InputData(V, bMedian, 0.025)

                                    ''Assign the summary statistics to the output window array
                                    If (bSum) Then
                                        viewpixels(0)(i, j) = STstats.Sum * (CDbl(lCellCount) / VIndex)
                                    End If
                                    If (bMin) Then
                                        viewpixels(1)(i, j) = STstats.Minimum
                                    End If
                                    If (bMax) Then
                                        viewpixels(2)(i, j) = STstats.Maximum
                                    End If
                                    If (bMean) Then
                                        viewpixels(3)(i, j) = STstats.Mean
                                    End If
                                    If (bSD) Then
                                        viewpixels(4)(i, j) = STstats.StdDev
                                    End If
                                    If bMedian Then
                                        viewpixels(5)(i, j) = STstats.Median
                                    End If
                                Else                                                     'No data cells are left untouched (i.e. set to no data value)
                                    If (bSum) Then
                                        viewpixels(0)(i, j) = dNoDataValue
                                    End If
                                    If (bMin) Then
                                        viewpixels(1)(i, j) = dNoDataValue
                                    End If
                                    If (bMax) Then
                                        viewpixels(2)(i, j) = dNoDataValue
                                    End If
                                    If (bMean) Then
                                        viewpixels(3)(i, j) = dNoDataValue
                                    End If
                                    If (bSD) Then
                                        viewpixels(4)(i, j) = dNoDataValue
                                    End If
                                    If bMedian Then
                                        viewpixels(5)(i, j) = dNoDataValue
                                    End If
                                End If
                            Next

                            ''Check status to determine whether user has requested that processing should be cancelled
                            If G_CANCEL_ALL_PROCESSING = True Then Exit For
                        Next
                    End If

                    ''Main processing loop
                    For j As Integer = iSearchRadius To lwinRows - iSearchRadius - 1
                        lRowsProcessed += 1
                        InformProgress(Int(lRowsProcessed * 100 / RR.Rows))
                        ' DoEvents lets the form repaint and lets a cancel request set
                        ' G_CANCEL_ALL_PROCESSING, which is checked after each row.
                        Application.DoEvents()

                        For i As Integer = 0 To lwinCols - 1
                            If bMaskData(i, j) = True Then
                                ' Interior columns: no offset exceeds iSearchRadius in either
                                ' direction, so every lookup lands inside the window and the
                                ' bounds test can be skipped.
                                If i >= iSearchRadius AndAlso i <= lwinCols - iSearchRadius - 1 Then
                                    Dim VIndex As Integer = 0
                                    Dim V(lCellCount - 1) As Double
                                    For k As Integer = 0 To lCellCount - 1                   'Loop through the circular window
                                        lColumns = i + iSearchOffsets(k, 0)                      'Set the index number for the current column
                                        lRows = j + iSearchOffsets(k, 1)                         'Set the index number for the current row
                                        If bMaskData(lColumns, lRows) Then
                                            V(VIndex) = RWindowData(lColumns, lRows)
                                            VIndex += 1
                                        End If
                                    Next
                                    If VIndex < lCellCount Then
                                        ReDim Preserve V(VIndex - 1)
                                    End If

                                    ''Instantiate the MAStatistics class to derive the neighbourhood statistics
                                    Dim STstats As New RENVILIA.Math.MAStatistics
                                    STstats.InputData(V, bMedian, 0.025)

                                    ''Assign the summary statistics to the output window array
                                    If (bSum) Then
                                        viewpixels(0)(i, j) = STstats.Sum * (CDbl(lCellCount) / VIndex)
                                    End If
                                    If (bMin) Then
                                        viewpixels(1)(i, j) = STstats.Minimum
                                    End If
                                    If (bMax) Then
                                        viewpixels(2)(i, j) = STstats.Maximum
                                    End If
                                    If (bMean) Then
                                        viewpixels(3)(i, j) = STstats.Mean
                                    End If
                                    If (bSD) Then
                                        viewpixels(4)(i, j) = STstats.StdDev
                                    End If
                                    If bMedian Then
                                        viewpixels(5)(i, j) = STstats.Median
                                    End If
                                Else
                                    ' Left and right edge columns within the middle rows are
                                    ' computed, with bounds checks, only when edges are processed.
                                    ' Otherwise those output cells are left as the writer window
                                    ' supplied them.
                                    If bProcessEdges = True Then
                                        Dim VIndex As Integer = 0
                                        Dim V(lCellCount - 1) As Double
                                        For k As Integer = 0 To lCellCount - 1                   'Loop through the circular window
                                            lColumns = i + iSearchOffsets(k, 0)                      'Set the index number for the current column
                                            lRows = j + iSearchOffsets(k, 1)                         'Set the index number for the current row
                                            If (lColumns >= 0 AndAlso lColumns < lwinCols AndAlso lRows >= 0 AndAlso lRows < lwinRows) Then
                                                If bMaskData(lColumns, lRows) Then
                                                    V(VIndex) = RWindowData(lColumns, lRows)
                                                    VIndex += 1
                                                End If
                                            End If
                                        Next
                                        If VIndex < lCellCount Then
                                            ReDim Preserve V(VIndex - 1)
                                        End If

                                        ''Instantiate the MAStatistics class to derive the neighbourhood statistics
                                        Dim STstats As New RENVILIA.Math.MAStatistics
                                        STstats.InputData(V, bMedian, 0.025)

                                        ''Assign the summary statistics to the output window array
                                        If (bSum) Then
                                            viewpixels(0)(i, j) = STstats.Sum * (CDbl(lCellCount) / VIndex)
                                        End If
                                        If (bMin) Then
                                            viewpixels(1)(i, j) = STstats.Minimum
                                        End If
                                        If (bMax) Then
                                            viewpixels(2)(i, j) = STstats.Maximum
                                        End If
                                        If (bMean) Then
                                            viewpixels(3)(i, j) = STstats.Mean
                                        End If
                                        If (bSD) Then
                                            viewpixels(4)(i, j) = STstats.StdDev
                                        End If
                                        If bMedian Then
                                            viewpixels(5)(i, j) = STstats.Median
                                        End If
                                    End If
                                End If
                            Else                                                     'No data cells are left untouched (i.e. set to no data value)
                                ' No-data centre cells in the middle rows are written as no data
                                ' for every enabled output, in both interior and edge columns,
                                ' whatever bProcessEdges says.
                                If (bSum) Then
                                    viewpixels(0)(i, j) = dNoDataValue
                                End If
                                If (bMin) Then
                                    viewpixels(1)(i, j) = dNoDataValue
                                End If
                                If (bMax) Then
                                    viewpixels(2)(i, j) = dNoDataValue
                                End If
                                If (bMean) Then
                                    viewpixels(3)(i, j) = dNoDataValue
                                End If
                                If (bSD) Then
                                    viewpixels(4)(i, j) = dNoDataValue
                                End If
                                If bMedian Then
                                    viewpixels(5)(i, j) = dNoDataValue
                                End If
                            End If
                        Next

                        ''Check status to determine whether user has requested that processing should be cancelled
                        If G_CANCEL_ALL_PROCESSING = True Then Exit For
                    Next

                    ''Write the window output data
                    If (bSum) Then
                        ' Each enabled output's filled array is assigned back to its pixel block
                        ' and written within one edit session per writer. This runs even after a
                        ' cancel stops the row loop early.
                        NDTest(0).PixelData(0) = viewpixels(0)
                        RW(0).StartEditing()
                        RW(0).WriteWindowPixelBlock(NDTest(0))
                        RW(0).StopEditing()
                    End If
                    If (bMin) Then
                        NDTest(1).PixelData(0) = viewpixels(1)
                        RW(1).StartEditing()
                        RW(1).WriteWindowPixelBlock(NDTest(1))
                        RW(1).StopEditing()
                    End If
                    If (bMax) Then
                        NDTest(2).PixelData(0) = viewpixels(2)
                        RW(2).StartEditing()
                        RW(2).WriteWindowPixelBlock(NDTest(2))
                        RW(2).StopEditing()
                    End If
                    If (bMean) Then
                        NDTest(3).PixelData(0) = viewpixels(3)
                        RW(3).StartEditing()
                        RW(3).WriteWindowPixelBlock(NDTest(3))
                        RW(3).StopEditing()
                    End If
                    If (bSD) Then
                        NDTest(4).PixelData(0) = viewpixels(4)
                        RW(4).StartEditing()
                        RW(4).WriteWindowPixelBlock(NDTest(4))
                        RW(4).StopEditing()
                    End If
                    If (bMedian) Then
                        NDTest(5).PixelData(0) = viewpixels(5)
                        RW(5).StartEditing()
                        RW(5).WriteWindowPixelBlock(NDTest(5))
                        RW(5).StopEditing()
                    End If

                Else
                    ''SEGMENTED PROCESSING ROUTINE

                    Dim iBottomRaster As Integer, iRightRaster As Integer
                    Dim iWinTop As Integer, iWinBottom As Integer, iWinHeight As Integer
                    Dim iWinStartRow As Integer, iWinEndRow As Integer
                    Dim iWinStartCellRowIndex As Integer
                    Dim iWinRowCount As Integer, iWinCount As Integer

                    ''------------ Window iterations ---------------
                    iBottomRaster = RR.Rows - iSearchRadius - 1                 'Calculate the bottom valid row and column of the input raster dataset
                    iRightRaster = lwinCols - iSearchRadius - 1

                    ' Rows per block: the whole raster rows the reader window can hold, less 2 *
                    ' iSearchRadius for the halo rows above and below. A reader window of
                    ' 1,000,000 cells over 1,000 columns with radius 2 cells gives 1000 - 4 = 996.
                    iWinRowCount = Int(RR.ReaderWindowCellCount / RR.Columns) - iTempRad 'Work out how many rows each row-block can process

                    ' Fewer than 2 rows per block means the radius is too large for the reader
                    ' window. The error flag is set and False returned, and the Finally block
                    ' still clears status and progress.
                    If iWinRowCount < 2 Then
                        MsgLog.AddMessage("The parameters specified for the neighbourhoodstatistics command cannot be processed. Please check those parameters again (possible problem: analysis window radius mis-specified)", SEMessageType.mtError)
                        G_ERROR = True : Return False
                    ElseIf iWinRowCount Mod RR.Rows = 0 Then
                        iWinCount = Int(RR.Rows / iWinRowCount)        'Calculate number of window iterations at runtime, from the reader window cell count
                    Else
                        iWinCount = Int(RR.Rows / iWinRowCount) + 1
                    End If

                    ' Starting at -1 makes the first block begin at row 0. Each later block starts
                    ' on the row after the previous block's last output row, so output rows never
                    ' overlap between blocks.
                    iWinEndRow = -1                                           'Initialise an iterator's last cell index
                    ' At most RR.ReaderWindowCount blocks are read, and the loop stops early once
                    ' the next start row passes the last raster row.
                    For oReaderLoop As Integer = 0 To RR.ReaderWindowCount - 1              'Loop through raster window(s)

                        iWinStartRow = iWinEndRow + 1                      'Set first cell row number of the window
                        If iWinStartRow >= RR.Rows Then Exit For

                        ' This block's output rows run from iWinStartRow to iWinEndRow inclusive,
                        ' i.e. iWinRowCount + 1 rows, clamped to the last raster row.
                        iWinEndRow = iWinStartRow + iWinRowCount         'Loop translation index through current search window
                        If iWinEndRow > RR.Rows - 1 Then iWinEndRow = RR.Rows - 1

                        ' The read adds up to iSearchRadius halo rows above and below the output
                        ' rows so that interior windows are complete. The halo is clamped at the
                        ' raster's top and bottom.
                        iWinTop = iWinStartRow - iSearchRadius
                        If iWinTop < 0 Then iWinTop = 0

                        iWinBottom = iWinEndRow + iSearchRadius
                        If iWinBottom > RR.Rows - 1 Then iWinBottom = RR.Rows - 1

                        ' Index of the first output row inside the read block: 0 for the first
                        ' block, whose halo is clamped away, and iSearchRadius afterwards. With
                        ' 996 rows per block and radius 2, block one outputs rows 0 to 996 and
                        ' reads 0 to 998. Block two outputs rows 997 to 1993, reads 995 to 1995,
                        ' and starts at index 2.
                        iWinStartCellRowIndex = iWinStartRow - iWinTop

                        iWinHeight = iWinBottom - iWinTop + 1

                        ''Set pixel block for reading
                        iPB3Reader = RR.GetReaderWindowByRows(iWinTop, iWinBottom)
                        pixels = iPB3Reader.PixelData(0)

                        ' ReDim without Preserve gives fresh, cleared arrays for each block, sized
                        ' to the halo-extended height.
                        ReDim RWindowData(lwinCols - 1, iWinHeight - 1)  'Re-dim current processing data arrays per segment
                        ReDim bMaskData(lwinCols - 1, iWinHeight - 1)

                        ''Loop through the pixel values in the current row-block and place in data array
                        ''Track no data cells and pad a boolean value into a compatible array as appropriate
                        For j As Integer = 0 To iWinHeight - 1
                            For i As Integer = 0 To lwinCols - 1                       'i --> columns, j --> rows
                                ''Copy pixel values from current row block into temporary data array
                                If iPB3Reader.GetNoDataMaskVal(0, i, j) = 1 Then       'Set data flag to indicate actual data value
                                    RWindowData(i, j) = CDbl(pixels.GetValue(i, j))
                                    bMaskData(i, j) = True                                 'Set analysis flag for current processing segment
                                Else
                                    bMaskData(i, j) = False                                'Flag as no data for analysis
                                End If
                            Next
                        Next
                        pixels = Nothing

                        ''Set no-data values and raster writer window(s) - if applicable
                        If (bSum) Then
                            ' Writer windows cover only the output rows, without the halo, so
                            ' block-local row j is written at j - iWinStartCellRowIndex. The
                            ' no-data value follows the same last-enabled-writer rule as the
                            ' single-window path.
                            NDTest(0) = RW(0).GetWriterWindowByRows(iWinStartRow, iWinEndRow, False)
                            viewpixels(0) = NDTest(0).PixelData(0)
                            dNoDataValue = RW(0).NoDataValue
                        End If
                        If (bMin) Then
                            NDTest(1) = RW(1).GetWriterWindowByRows(iWinStartRow, iWinEndRow, False)
                            viewpixels(1) = NDTest(1).PixelData(0)
                            dNoDataValue = RW(1).NoDataValue
                        End If
                        If (bMax) Then
                            NDTest(2) = RW(2).GetWriterWindowByRows(iWinStartRow, iWinEndRow, False)
                            viewpixels(2) = NDTest(2).PixelData(0)
                            dNoDataValue = RW(2).NoDataValue
                        End If
                        If (bMean) Then
                            NDTest(3) = RW(3).GetWriterWindowByRows(iWinStartRow, iWinEndRow, False)
                            viewpixels(3) = NDTest(3).PixelData(0)
                            dNoDataValue = RW(3).NoDataValue
                        End If
                        If (bSD) Then
                            NDTest(4) = RW(4).GetWriterWindowByRows(iWinStartRow, iWinEndRow, False)
                            viewpixels(4) = NDTest(4).PixelData(0)
                            dNoDataValue = RW(4).NoDataValue
                        End If
                        If (bMedian) Then
                            NDTest(5) = RW(5).GetWriterWindowByRows(iWinStartRow, iWinEndRow, False)
                            viewpixels(5) = NDTest(5).PixelData(0)
                            dNoDataValue = RW(5).NoDataValue
                        End If


                        Dim iWinSegStartRow As Integer
                        iWinSegStartRow = iWinStartRow
                        ' Loops over the block-local rows that carry output. iWinSegStartRow
                        ' tracks the matching absolute raster row for the edge test.
                        For j As Integer = iWinStartCellRowIndex To iWinStartCellRowIndex + iWinEndRow - iWinStartRow
                            lRowsProcessed += 1
                            ' Here every output row is counted once, so progress reaches 100
                            ' percent when all blocks have been processed.
                            InformProgress(Int(lRowsProcessed * 100 / RR.Rows))
                            Application.DoEvents()

                            For i As Integer = 0 To lwinCols - 1
                                If bMaskData(i, j) = True Then
                                    ' The edge test uses the absolute raster row and column, not
                                    ' block-local positions. Cells near a block boundary but away
                                    ' from the raster edge are therefore computed as interior
                                    ' cells, relying on the halo rows.
                                    If iWinSegStartRow < iSearchRadius OrElse _
                                    iWinSegStartRow > iBottomRaster OrElse _
                                    i < iSearchRadius OrElse i > iRightRaster Then
                                        If bProcessEdges = True Then
                                            Dim VIndex As Integer = 0
                                            Dim V(lCellCount - 1) As Double
                                            For k As Integer = 0 To lCellCount - 1           'Loop through the circular window
                                                lColumns = i + iSearchOffsets(k, 0)                      'Set the index number for the current column
                                                lRows = j + iSearchOffsets(k, 1)                         'Set the index number for the current row
                                                ' Edge neighbours are bounds-checked against the
                                                ' block height. At the raster's top and bottom the
                                                ' halo is clamped, so these limits coincide with the
                                                ' raster's own rows there.
                                                If (lColumns >= 0 AndAlso lColumns < lwinCols AndAlso lRows >= 0 AndAlso lRows < iWinHeight) Then
                                                    If bMaskData(lColumns, lRows) Then
                                                        V(VIndex) = RWindowData(lColumns, lRows)
                                                        VIndex += 1
                                                    End If
                                                End If
                                            Next
                                            If VIndex < lCellCount Then
                                                ReDim Preserve V(VIndex - 1)
                                            End If

                                            ''Instantiate the MAStatistics class to derive the neighbourhood statistics
                                            Dim STstats As New RENVILIA.Math.MAStatistics
                                            STstats.InputData(V, bMedian, 0.025)

                                            ''Assign the summary statistics to the output window array
                                            If (bSum) Then
                                                viewpixels(0)(i, j - iWinStartCellRowIndex) = _
                                                STstats.Sum * (CDbl(lCellCount) / VIndex)
                                            End If
                                            If (bMin) Then
                                                viewpixels(1)(i, j - iWinStartCellRowIndex) = STstats.Minimum
                                            End If
                                            If (bMax) Then
                                                viewpixels(2)(i, j - iWinStartCellRowIndex) = STstats.Maximum
                                            End If
                                            If (bMean) Then
                                                viewpixels(3)(i, j - iWinStartCellRowIndex) = STstats.Mean
                                            End If
                                            If (bSD) Then
                                                viewpixels(4)(i, j - iWinStartCellRowIndex) = STstats.StdDev
                                            End If
                                            If (bMedian) Then
                                                viewpixels(5)(i, j - iWinStartCellRowIndex) = STstats.Median
                                            End If
                                            ' This DoEvents runs once per computed cell, in
                                            ' addition to the once-per-row call above.
                                            Application.DoEvents()
                                        End If
                                    Else
                                        ' Interior cell: the halo rows and the column limits
                                        ' guarantee every offset falls inside the block, so no
                                        ' bounds test is needed.
                                        Dim VIndex As Integer = 0
                                        Dim V(lCellCount - 1) As Double
                                        For k As Integer = 0 To lCellCount - 1           'Loop through the circular window
                                            lColumns = i + iSearchOffsets(k, 0)                      'Set the index number for the current column
                                            lRows = j + iSearchOffsets(k, 1)                         'Set the index number for the current row
                                            If bMaskData(lColumns, lRows) Then
                                                V(VIndex) = RWindowData(lColumns, lRows)
                                                VIndex += 1
                                            End If
                                        Next
                                        If VIndex < lCellCount Then
                                            ReDim Preserve V(VIndex - 1)
                                        End If

                                        ''Instantiate the MAStatistics class to derive the neighbourhood statistics
                                        Dim STstats As New RENVILIA.Math.MAStatistics
                                        STstats.InputData(V, bMedian, 0.025)

                                        ''Assign the summary statistics to the output window array
                                        If (bSum) Then
                                            viewpixels(0)(i, j - iWinStartCellRowIndex) = _
                                            STstats.Sum * (CDbl(lCellCount) / VIndex)
                                        End If
                                        If (bMin) Then
                                            viewpixels(1)(i, j - iWinStartCellRowIndex) = STstats.Minimum
                                        End If
                                        If (bMax) Then
                                            viewpixels(2)(i, j - iWinStartCellRowIndex) = STstats.Maximum
                                        End If
                                        If (bMean) Then
                                            viewpixels(3)(i, j - iWinStartCellRowIndex) = STstats.Mean
                                        End If
                                        If (bSD) Then
                                            viewpixels(4)(i, j - iWinStartCellRowIndex) = STstats.StdDev
                                        End If
                                        If (bMedian) Then
                                            viewpixels(5)(i, j - iWinStartCellRowIndex) = STstats.Median
                                        End If
                                        Application.DoEvents()
                                    End If
                                Else                                                     'No data cells are left untouched (i.e. set to no data value)
                                    ' This no-data branch runs regardless of bProcessEdges, so
                                    ' no-data cells on the raster edge still receive dNoDataValue.
                                    If (bSum) Then
                                        viewpixels(0)(i, j - iWinStartCellRowIndex) = dNoDataValue
                                    End If
                                    If (bMin) Then
                                        viewpixels(1)(i, j - iWinStartCellRowIndex) = dNoDataValue
                                    End If
                                    If (bMax) Then
                                        viewpixels(2)(i, j - iWinStartCellRowIndex) = dNoDataValue
                                    End If
                                    If (bMean) Then
                                        viewpixels(3)(i, j - iWinStartCellRowIndex) = dNoDataValue
                                    End If
                                    If (bSD) Then
                                        viewpixels(4)(i, j - iWinStartCellRowIndex) = dNoDataValue
                                    End If
                                    If (bMedian) Then
                                        viewpixels(5)(i, j - iWinStartCellRowIndex) = dNoDataValue
                                    End If
                                End If
                            Next
                            ' Advances the absolute row in step with j, keeping the edge test
                            ' aligned with the raster.
                            iWinSegStartRow = iWinSegStartRow + 1
                        Next

                        ''Write the window output data
                        If (bSum) Then
                            ' Writes this block's output rows for each enabled statistic before
                            ' the next block is read. The pixel arrays are replaced on the next
                            ' iteration.
                            NDTest(0).PixelData(0) = viewpixels(0)
                            RW(0).StartEditing()
                            RW(0).WriteWindowPixelBlock(NDTest(0))
                            RW(0).StopEditing()
                        End If
                        If (bMin) Then
                            NDTest(1).PixelData(0) = viewpixels(1)
                            RW(1).StartEditing()
                            RW(1).WriteWindowPixelBlock(NDTest(1))
                            RW(1).StopEditing()
                        End If
                        If (bMax) Then
                            NDTest(2).PixelData(0) = viewpixels(2)
                            RW(2).StartEditing()
                            RW(2).WriteWindowPixelBlock(NDTest(2))
                            RW(2).StopEditing()
                        End If
                        If (bMean) Then
                            NDTest(3).PixelData(0) = viewpixels(3)
                            RW(3).StartEditing()
                            RW(3).WriteWindowPixelBlock(NDTest(3))
                            RW(3).StopEditing()
                        End If
                        If (bSD) Then
                            NDTest(4).PixelData(0) = viewpixels(4)
                            RW(4).StartEditing()
                            RW(4).WriteWindowPixelBlock(NDTest(4))
                            RW(4).StopEditing()
                        End If
                        If (bMedian) Then
                            NDTest(5).PixelData(0) = viewpixels(5)
                            RW(5).StartEditing()
                            RW(5).WriteWindowPixelBlock(NDTest(5))
                            RW(5).StopEditing()
                        End If
                    Next
                End If

                ''Calculate the summary statistics and histograms for output raster dataset
                Application.DoEvents()
                ' After all output has been written, the statistics and histogram are computed for
                ' each enabled output raster.
                If bSum = True Then RW(0).ComputeStatsAndHistogram(False)
                If bMin = True Then RW(1).ComputeStatsAndHistogram(False)
                If bMax = True Then RW(2).ComputeStatsAndHistogram(False)
                If bMean = True Then RW(3).ComputeStatsAndHistogram(False)
                If bSD = True Then RW(4).ComputeStatsAndHistogram(False)
                If bMedian = True Then RW(5).ComputeStatsAndHistogram(False)
                Application.DoEvents()

                Return True

            Catch ex As Exception
                ' Any exception sets G_ERROR. With G_DEBUG the error is shown and the function
                ' ends without a Return, so it yields the Boolean default False; otherwise the
                ' exception is rethrown after the Finally block runs.
                G_ERROR = True                                      'Set the global error indicator to True
                If G_DEBUG = True Then ShowErrorMessage(ex) Else Throw
            Finally
                ' Runs on success, on failure and on the early return inside the Try, resetting
                ' the status text and progress indicator.
                Me.StatusMessage = ""                               'Clear any text string in the status bar
                InformProgress(0)                                   'Clear the progress indicator
            End Try
        End Function

    End Class


End Namespace
