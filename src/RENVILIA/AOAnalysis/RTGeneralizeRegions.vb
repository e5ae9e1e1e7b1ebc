' Merges small regions of a region-group raster into neighbouring larger regions, then writes each
' cell's resulting cell value to an output raster. SetInput loads the region table (ID, cell
' value, cell count) and the neighbourhood choice, SetOutput supplies the writer, and the
' minimum-count property sets the size threshold; all of these are set before Calculate. Calculate
' runs passes with a size threshold that grows by one each pass. Each pass scans the raster in
' sliding 2x2 windows so that every small region picks its largest qualifying neighbour, then
' folds the merged counts into that neighbour. A final scan maps each cell through the merge table
' and writes the result.
Namespace RENVILIA.AOAnalysis
    ''' <summary>
    ''' Holds the region tables between SetInput and Calculate. Calculate releases the writer and
    ''' sets it to Nothing when it finishes, so SetOutput must be called again before any further
    ''' Calculate run.
    ''' </summary>
    Friend Class RTGeneralizeRegions
        Inherits BTProgressMonitor

        Private RGRR As RTRasterReader = Nothing
        Private RW As RTRasterWriter = Nothing
        ''' <summary>
        ''' When True, the top-left to bottom-right pair of each 2x2 window also counts as adjacent;
        ''' otherwise only horizontal and vertical pairs are compared. It is only set when SetInput
        ''' gets past its field check.
        ''' </summary>
        Private bEight As Boolean
        ''' <summary>
        ''' Regions with more than zero and fewer than this many cells are treated as small. With 0
        ''' or 1 no region qualifies, the pass loop is skipped, and Calculate only maps each cell to
        ''' its region's value.
        ''' </summary>
        Private MinCellCnt As Integer
        Private RGA(,) As Integer '= region group attributes
        ''' <summary>
        ''' Sized and filled by Calculate and indexed directly by region ID. Column 2 always names a
        ''' root, meaning a region whose column 2 is its own ID, because the recode step repoints
        ''' earlier merges to each new target; one lookup step therefore reaches the root. Column 3
        ''' holds the count of the best neighbour found so far in a pass, and a new candidate target
        ''' must beat it.
        ''' </summary>
        Private RGT(,) As Integer '= region group table [0=>CellValue][1=>CellCount][2=>MergedRegionID][3=>MergeCellCount]
        ''' <summary>
        ''' Filled by SetInput in cursor order, one row per table row, and not indexed by ID;
        ''' Calculate copies it into RGT.
        ''' </summary>
        Private RGT2(,) As Integer '= raw region group table [0=>RegionID][1=>CellValue][2=>CellCount]
        ''' <summary>
        ''' Rebuilt each pass. It is True for roots whose cell count lies between 1 and the pass
        ''' threshold tC, and only these regions may take a new merge target in that pass.
        ''' </summary>
        Private Recode() As Boolean
        Private RGCnt As Integer
        ''' <summary>
        ''' Set by SetInput to True when every CELLVAL read is 0 or 1.
        ''' </summary>
        Private bBinary As Boolean = False
        Private sDir As String
        Private sName As String

        Friend Sub New()
        End Sub
        ''' <summary>
        ''' Copies REGIONID, CELLVAL and CELLCNT from every table row into RGT2 and records the
        ''' neighbourhood choice. If either argument is Nothing or a field is missing, nothing is
        ''' loaded; a missing field also shows a message box, and earlier state stays as it was.
        ''' </summary>
        Friend Sub SetInput(ByVal RegionGroupRR As RTRasterReader, ByVal RegionGroupTable As UTTableInterface, Optional ByVal EightCellNeighbourhood As Boolean = True)
            Dim pRGCur As ESRI.ArcGIS.Geodatabase.ICursor = Nothing
            Dim pRGRow As ESRI.ArcGIS.Geodatabase.IRow = Nothing
            Dim pRGTbl As ESRI.ArcGIS.Geodatabase.ITable
            Dim iRegId As Integer, iCellVal As Integer, iCellCnt As Integer

            pRGTbl = RegionGroupTable.Table
            Try
                If Not RegionGroupRR Is Nothing And Not RegionGroupTable Is Nothing Then
                    RGRR = RegionGroupRR

                    iRegId = pRGTbl.FindField("REGIONID")
                    iCellVal = pRGTbl.FindField("CELLVAL")
                    iCellCnt = pRGTbl.FindField("CELLCNT")
                    ' FindField returns -1 for an absent field, so if any one of the three is
                    ' missing, the load stops before RGT2 is resized.
                    If iRegId = -1 Or iCellVal = -1 Or iCellCnt = -1 Then
                        MsgBox("Error: a required field is missing from the region group table. Please provide a valid table.", MsgBoxStyle.Exclamation, "Error")
                        Exit Sub
                    End If
                    Dim i As Integer = 0
                    ' RGT2 is sized from an unfiltered RowCount, and the cursor below is also
                    ' unfiltered, so both cover the same rows.
                    RGCnt = pRGTbl.RowCount(Nothing)

                    ReDim RGT2(RGCnt - 1, 2)
                    pRGCur = pRGTbl.Search(Nothing, False)
                    pRGRow = pRGCur.NextRow
                    Do Until pRGRow Is Nothing
                        RGT2(i, 0) = CInt(pRGRow.Value(iRegId))
                        RGT2(i, 1) = CInt(pRGRow.Value(iCellVal))
                        RGT2(i, 2) = CInt(pRGRow.Value(iCellCnt))
                        i = i + 1
                        pRGRow = pRGCur.NextRow
                    Loop
                    ReleaseCOMObject(pRGCur)
                    pRGCur = Nothing

                    ' Starts True and flips to False at the first value above 1 or below 0; an
                    ' empty table leaves it True.
                    bBinary = True
                    For i = 0 To RGCnt - 1
                        If RGT2(i, 1) > 1 Or RGT2(i, 1) < 0 Then
                            bBinary = False
                            Exit For
                        End If
                    Next

                    bEight = EightCellNeighbourhood
                End If
            Catch ex As Exception
                ' With G_DEBUG set, the exception is shown and swallowed, so the caller only sees
                ' G_ERROR; otherwise it is rethrown after the flag is set.
                G_ERROR = True
                If G_DEBUG = True Then
                    ShowErrorMessage(ex)
                Else
                    Throw
                End If
            Finally
                ' Runs on every exit path, including the early Exit Sub and exceptions, so the row
                ' and cursor are always passed to ReleaseCOMObject.
                ReleaseCOMObject(pRGRow)
                ReleaseCOMObject(pRGCur)
            End Try

        End Sub
        ''' <summary>
        ''' Must be called before each Calculate, which checks the writer's size against the region
        ''' raster and clears this reference when done.
        ''' </summary>
        Friend Sub SetOutput(ByVal RasterWriter As RTRasterWriter)
            RW = RasterWriter
        End Sub
        ''' <summary>
        ''' Minimum region size in cells. Set it before Calculate, which reads it when counting
        ''' small regions at the start and at the end of each pass.
        ''' </summary>
        Friend Property SetMinimumRegionCellCount() As Integer
            Set(ByVal Value As Integer)
                MinCellCnt = Value
            End Set
            Get
                Return MinCellCnt
            End Get
        End Property
        ''' <summary>
        ''' Returns the number of non-NoData cells whose region was merged into another. It returns
        ''' 0 when the raster sizes differ, and the function default of 0 when an exception is shown
        ''' in debug mode.
        ''' </summary>
        Friend Function Calculate() As Integer
            ' Output cells are written by the same row and column as the reader's windows, so the
            ' two rasters must have identical dimensions.
            If Not RGRR.Columns = RW.Columns Or Not RGRR.Rows = RW.Rows Then
                MsgLog.AddMessage("The region group and new generalized raster are not the same size. This is not permitted.", SEMessageType.mtError)
                Return 0
            End If

            Dim c, r, i, A As Integer
            Dim q(3) As Integer '= window pixel values
            Dim RWin, RW3 As ESRI.ArcGIS.DataSourcesRaster.IPixelBlock3
            Dim pix As Object, v As Integer
            Dim tC, tR, M As Integer
            Dim pN As Integer
            Dim outband As Integer
            Dim p() As Integer
            Dim pM() As Boolean
            Dim pass As Integer = 1

            tR = 0
            ' tC is the pass threshold: regions with up to tC cells are candidates, and targets
            ' must have more than tC. Starting at 1, the first pass handles only single-cell
            ' regions.
            tC = 1

            RWin = Nothing
            RW3 = Nothing
            Try

                ' RGT is sized to the largest region ID so that raster values can index it
                ' directly; every value in the region raster must therefore be an ID between 0 and
                ' this maximum.
                Dim maxRegionID As Integer
                maxRegionID = RGT2(0, 0)
                For i = 1 To RGCnt - 1
                    If RGT2(i, 0) > maxRegionID Then maxRegionID = RGT2(i, 0)
                Next
                ReDim RGT(maxRegionID, 3)
                ReDim Recode(maxRegionID)
                ' Each region starts as its own root, with its own count as its merge count. IDs
                ' absent from the table keep a count of 0 and are never candidates.
                For i = 0 To RGCnt - 1
                    RGT(RGT2(i, 0), 0) = RGT2(i, 1)
                    RGT(RGT2(i, 0), 1) = RGT2(i, 2)
                    RGT(RGT2(i, 0), 2) = RGT2(i, 0)
                    RGT(RGT2(i, 0), 3) = RGT2(i, 2)
                    ' M counts small regions. Regions with a count of 0 are excluded here and in
                    ' the recount at the end of each pass.
                    If RGT2(i, 2) > 0 And RGT2(i, 2) < MinCellCnt Then
                        M = M + 1
                    End If
                Next

                ' Each pass flags candidates, scans the whole raster to choose targets, applies
                ' the merges and raises tC. The loop ends when no small region remains, when a
                ' pass at or above the minimum merges nothing, or on cancel.
                Do Until M = 0
                    Me.StatusMessage = "Generalizing (pass: " & pass & ", count: " & M & ")... "
                    tR = 0
                    ' Cleared so that flags from the previous pass, whose regions may now be
                    ' merged, do not carry over.
                    ReDim Recode(maxRegionID)
                    c = 0
                    For i = 0 To maxRegionID
                        ' With tC = 3, a root of 2 cells is flagged, a root of 5 is not, and a
                        ' region already merged (column 2 not its own ID) is skipped. Candidates
                        ' are chosen by tC alone, so once tC reaches the minimum, regions of
                        ' exactly that size are flagged too.
                        If RGT(i, 1) <= tC AndAlso RGT(i, 2) = i AndAlso RGT(i, 1) > 0 Then
                            Recode(i) = True
                            c = c + 1
                        End If
                    Next

                    ' Windows are read in order down the raster. p and pM carry the last row of
                    ' one window so that the seam with the next window can be compared.
                    For outband = 0 To RGRR.ReaderWindowCount - 1
                        RWin = RGRR.GetReaderWindow(outband, False)
                        ' Each step compares rows r and r+1, so r stops at the second-last row.
                        ' The last row appears only as the lower half of a pair and is kept in p
                        ' for the next window's seam.
                        For r = 0 To RGRR.ReaderWindowSizeRows - 2
                            tR = tR + 1
                            Me.InformProgress(CInt(Int((tR * 100) / RGRR.Rows)))

                            ' For every window after the first, the first step pairs the saved
                            ' last row of the previous window (top, from p and pM) with row 0 of
                            ' this window (bottom), so adjacency across the seam is kept.
                            If Not outband = 0 AndAlso r = 0 Then
                                If pM(0) = True Then
                                    ' NoData cells become Int32.MinValue, which every pair test
                                    ' rejects, so regions never merge across NoData.
                                    q(1) = Int32.MinValue
                                Else
                                    q(1) = p(0)
                                End If
                                If RWin.GetNoDataMaskVal(0, 0, r) = 0 Then
                                    q(3) = Int32.MinValue
                                Else
                                    q(3) = RWin.GetVal(0, 0, r)
                                End If
                                ' The 2x2 window slides right: the old right column (q(1), q(3))
                                ' becomes the left column (q(0), q(2)), and only the new right
                                ' column is read.
                                For c = 0 To RGRR.ReaderWindowSizeColumns - 2
                                    q(0) = q(1)
                                    q(2) = q(3)
                                    If pM(c + 1) = True Then
                                        q(1) = Int32.MinValue
                                    Else
                                        q(1) = p(c + 1)
                                    End If
                                    If RWin.GetNoDataMaskVal(0, c + 1, r) = 0 Then
                                        q(3) = Int32.MinValue
                                    Else
                                        q(3) = RWin.GetVal(0, c + 1, r)
                                    End If

                                    ' Horizontal pair. When the two cells belong to different
                                    ' regions, each side that is a candidate looks at the other
                                    ' side's root. It adopts that root if the root has more than
                                    ' tC cells and more than column 3 holds. Example: region 5 (1
                                    ' cell) meets region 9 (12 cells), so its target becomes 9 and
                                    ' column 3 becomes 12. Later it meets region 7 (40 cells); 40
                                    ' > 12, so the target becomes 7.
                                    If Not q(0) = q(1) AndAlso Not q(0) = Int32.MinValue AndAlso Not q(1) = Int32.MinValue Then
                                        If Recode(q(0)) = True Then
                                            ' If q(1) is a root it is used directly; otherwise its
                                            ' column 2 gives the root, and because column 2 always
                                            ' names a root, one step is enough.
                                            If RGT(q(1), 2) = q(1) Then
                                                If RGT(q(1), 1) > tC AndAlso RGT(q(1), 1) > RGT(q(0), 3) Then
                                                    RGT(q(0), 2) = q(1)
                                                    RGT(q(0), 3) = RGT(q(1), 1)
                                                End If
                                            Else
                                                If RGT(RGT(q(1), 2), 1) > tC AndAlso RGT(RGT(q(1), 2), 1) > RGT(q(0), 3) Then
                                                    RGT(q(0), 2) = RGT(q(1), 2)
                                                    RGT(q(0), 3) = RGT(RGT(q(1), 2), 1)
                                                End If
                                            End If
                                        End If
                                        ' The reverse direction: q(1) is the candidate and q(0)'s
                                        ' root is weighed. A target needs more than tC cells, so
                                        ' two candidates never pick each other.
                                        If Recode(q(1)) = True Then
                                            If RGT(q(0), 2) = q(0) Then
                                                If RGT(q(0), 1) > tC AndAlso RGT(q(0), 1) > RGT(q(1), 3) Then
                                                    RGT(q(1), 2) = q(0)
                                                    RGT(q(1), 3) = RGT(q(0), 1)
                                                End If
                                            Else
                                                If RGT(RGT(q(0), 2), 1) > tC AndAlso RGT(RGT(q(0), 2), 1) > RGT(q(1), 3) Then
                                                    RGT(q(1), 2) = RGT(q(0), 2)
                                                    RGT(q(1), 3) = RGT(RGT(q(0), 2), 1)
                                                End If
                                            End If
                                        End If
                                    End If
                                    ' Vertical pair between the top-left and bottom-left cells,
                                    ' under the same rules as the horizontal pair.
                                    If Not q(0) = q(2) AndAlso Not q(0) = Int32.MinValue AndAlso Not q(2) = Int32.MinValue Then
                                        If Recode(q(0)) = True Then
                                            If RGT(q(2), 2) = q(2) AndAlso RGT(q(2), 1) > RGT(q(0), 3) Then
                                                If RGT(q(2), 1) > tC Then
                                                    RGT(q(0), 2) = q(2)
                                                    RGT(q(0), 3) = RGT(q(2), 1)
                                                End If
                                            Else
                                                If RGT(RGT(q(2), 2), 1) > tC AndAlso RGT(RGT(q(2), 2), 1) > RGT(q(0), 3) Then
                                                    RGT(q(0), 2) = RGT(q(2), 2)
                                                    RGT(q(0), 3) = RGT(RGT(q(2), 2), 1)
                                                End If
                                            End If
                                        End If
                                        If Recode(q(2)) = True Then
                                            If RGT(q(0), 2) = q(0) AndAlso RGT(q(0), 1) > RGT(q(2), 3) Then
                                                If RGT(q(0), 1) > tC Then
                                                    RGT(q(2), 2) = q(0)
                                                    RGT(q(2), 3) = RGT(q(0), 1)
                                                End If
                                            Else
                                                If RGT(RGT(q(0), 2), 1) > tC AndAlso RGT(RGT(q(0), 2), 1) > RGT(q(2), 3) Then
                                                    RGT(q(2), 2) = RGT(q(0), 2)
                                                    RGT(q(2), 3) = RGT(RGT(q(0), 2), 1)
                                                End If
                                            End If
                                        End If
                                    End If
                                    ' Only the top-left to bottom-right diagonal is tested, and
                                    ' only with the eight-cell neighbourhood.
                                    If bEight = True Then
                                        If Not q(0) = q(3) AndAlso Not q(0) = Int32.MinValue AndAlso Not q(3) = Int32.MinValue Then
                                            If Recode(q(0)) = True Then
                                                If RGT(q(3), 2) = q(3) AndAlso RGT(q(3), 1) > RGT(q(0), 3) Then
                                                    If RGT(q(3), 1) > tC Then
                                                        RGT(q(0), 2) = q(3)
                                                        RGT(q(0), 3) = RGT(q(3), 1)
                                                    End If
                                                Else
                                                    If RGT(RGT(q(3), 2), 1) > tC AndAlso RGT(RGT(q(3), 2), 1) > RGT(q(0), 3) Then
                                                        RGT(q(0), 2) = RGT(q(3), 2)
                                                        RGT(q(0), 3) = RGT(RGT(q(3), 2), 1)
                                                    End If
                                                End If
                                            End If
                                            If Recode(q(3)) = True Then
                                                If RGT(q(0), 2) = q(0) AndAlso RGT(q(0), 1) > RGT(q(3), 3) Then
                                                    If RGT(q(0), 1) > tC Then
                                                        RGT(q(3), 2) = q(0)
                                                        RGT(q(3), 3) = RGT(q(0), 1)
                                                    End If
                                                Else
                                                    If RGT(RGT(q(0), 2), 1) > tC AndAlso RGT(RGT(q(0), 2), 1) > RGT(q(3), 3) Then
                                                        RGT(q(3), 2) = RGT(q(0), 2)
                                                        RGT(q(3), 3) = RGT(RGT(q(0), 2), 1)
                                                    End If
                                                End If
                                            End If
                                        End If
                                    End If
                                Next
                            End If

                            ' Ordinary pair of rows r and r+1 inside this window; the right column
                            ' at column 0 is read first so that the slide can start.
                            If RWin.GetNoDataMaskVal(0, 0, r) = 0 Then
                                q(1) = Int32.MinValue
                            Else
                                q(1) = RWin.GetVal(0, 0, r)
                            End If
                            If RWin.GetNoDataMaskVal(0, 0, r + 1) = 0 Then
                                q(3) = Int32.MinValue
                            Else
                                q(3) = RWin.GetVal(0, 0, r + 1)
                            End If
                            ' The same sliding 2x2 scan and the same three pair tests as at the
                            ' window seam, now with both rows taken from this window.
                            For c = 0 To RGRR.ReaderWindowSizeColumns - 2
                                q(0) = q(1)
                                q(2) = q(3)
                                If RWin.GetNoDataMaskVal(0, c + 1, r) = 0 Then
                                    q(1) = Int32.MinValue
                                Else
                                    q(1) = RWin.GetVal(0, c + 1, r)
                                End If
                                If RWin.GetNoDataMaskVal(0, c + 1, r + 1) = 0 Then
                                    q(3) = Int32.MinValue
                                Else
                                    q(3) = RWin.GetVal(0, c + 1, r + 1)
                                End If

                                If Not q(0) = q(1) AndAlso Not q(0) = Int32.MinValue AndAlso Not q(1) = Int32.MinValue Then
                                    If Recode(q(0)) = True Then
                                        If RGT(q(1), 2) = q(1) Then
                                            If RGT(q(1), 1) > tC AndAlso RGT(q(1), 1) > RGT(q(0), 3) Then
                                                RGT(q(0), 2) = q(1)
                                                RGT(q(0), 3) = RGT(q(1), 1)
                                            End If
                                        Else
                                            If RGT(RGT(q(1), 2), 1) > tC AndAlso RGT(RGT(q(1), 2), 1) > RGT(q(0), 3) Then
                                                RGT(q(0), 2) = RGT(q(1), 2)
                                                RGT(q(0), 3) = RGT(RGT(q(1), 2), 1)
                                            End If
                                        End If
                                    End If
                                    If Recode(q(1)) = True Then
                                        If RGT(q(0), 2) = q(0) Then
                                            If RGT(q(0), 1) > tC AndAlso RGT(q(0), 1) > RGT(q(1), 3) Then
                                                RGT(q(1), 2) = q(0)
                                                RGT(q(1), 3) = RGT(q(0), 1)
                                            End If
                                        Else
                                            If RGT(RGT(q(0), 2), 1) > tC AndAlso RGT(RGT(q(0), 2), 1) > RGT(q(1), 3) Then
                                                RGT(q(1), 2) = RGT(q(0), 2)
                                                RGT(q(1), 3) = RGT(RGT(q(0), 2), 1)
                                            End If
                                        End If
                                    End If
                                End If

                                If Not q(0) = q(2) AndAlso Not q(0) = Int32.MinValue AndAlso Not q(2) = Int32.MinValue Then
                                    If Recode(q(0)) = True Then
                                        If RGT(q(2), 2) = q(2) AndAlso RGT(q(2), 1) > RGT(q(0), 3) Then
                                            If RGT(q(2), 1) > tC Then
                                                RGT(q(0), 2) = q(2)
                                                RGT(q(0), 3) = RGT(q(2), 1)
                                            End If
                                        Else
                                            If RGT(RGT(q(2), 2), 1) > tC AndAlso RGT(RGT(q(2), 2), 1) > RGT(q(0), 3) Then
                                                RGT(q(0), 2) = RGT(q(2), 2)
                                                RGT(q(0), 3) = RGT(RGT(q(2), 2), 1)
                                            End If
                                        End If
                                    End If
                                    If Recode(q(2)) = True Then
                                        If RGT(q(0), 2) = q(0) AndAlso RGT(q(0), 1) > RGT(q(2), 3) Then
                                            If RGT(q(0), 1) > tC Then
                                                RGT(q(2), 2) = q(0)
                                                RGT(q(2), 3) = RGT(q(0), 1)
                                            End If
                                        Else
                                            If RGT(RGT(q(0), 2), 1) > tC AndAlso RGT(RGT(q(0), 2), 1) > RGT(q(2), 3) Then
                                                RGT(q(2), 2) = RGT(q(0), 2)
                                                RGT(q(2), 3) = RGT(RGT(q(0), 2), 1)
                                            End If
                                        End If
                                    End If
                                End If
                                If bEight = True Then
                                    If Not q(0) = q(3) AndAlso Not q(0) = Int32.MinValue AndAlso Not q(3) = Int32.MinValue Then
                                        If Recode(q(0)) = True Then
                                            If RGT(q(3), 2) = q(3) AndAlso RGT(q(3), 1) > RGT(q(0), 3) Then
                                                If RGT(q(3), 1) > tC Then
                                                    RGT(q(0), 2) = q(3)
                                                    RGT(q(0), 3) = RGT(q(3), 1)
                                                End If
                                            Else
                                                If RGT(RGT(q(3), 2), 1) > tC AndAlso RGT(RGT(q(3), 2), 1) > RGT(q(0), 3) Then
                                                    RGT(q(0), 2) = RGT(q(3), 2)
                                                    RGT(q(0), 3) = RGT(RGT(q(3), 2), 1)
                                                End If
                                            End If
                                        End If
                                        If Recode(q(3)) = True Then
                                            If RGT(q(0), 2) = q(0) AndAlso RGT(q(0), 1) > RGT(q(3), 3) Then
                                                If RGT(q(0), 1) > tC Then
                                                    RGT(q(3), 2) = q(0)
                                                    RGT(q(3), 3) = RGT(q(0), 1)
                                                End If
                                            Else
                                                If RGT(RGT(q(0), 2), 1) > tC AndAlso RGT(RGT(q(0), 2), 1) > RGT(q(3), 3) Then
                                                    RGT(q(3), 2) = RGT(q(0), 2)
                                                    RGT(q(3), 3) = RGT(RGT(q(0), 2), 1)
                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            Next
                        Next

                        System.Windows.Forms.Application.DoEvents() '= need to process all other windows so the app does not look jammed (windows and/or forms don't paint)
                        ' Recreated for each window, so pM starts all False and only NoData cells
                        ' get marked. Both arrays are sized by the full raster width.
                        ReDim p(RGRR.Columns - 1)
                        ReDim pM(RGRR.Columns - 1)
                        ' After the row loop, r equals ReaderWindowSizeRows - 1, so the mask test
                        ' and the value read both use the window's last row.
                        For c = 0 To RGRR.ReaderWindowSizeColumns - 1
                            If RWin.GetNoDataMaskVal(0, c, r) = 0 Then
                                pM(c) = True
                            Else
                                p(c) = RWin.GetVal(0, c, RGRR.ReaderWindowSizeRows - 1)
                            End If
                        Next
                    Next

                    '= recode for next pass
                    pN = 0
                    ' Applies this pass's choices. A candidate that found a target adds its cell
                    ' count to the target's count, so the target's larger size is used in later
                    ' passes.
                    For i = 0 To maxRegionID
                        ' Candidates that found no neighbour above tC still point at themselves;
                        ' they are not merged and are reconsidered in the next pass.
                        If Recode(i) = True AndAlso Not RGT(i, 2) = i Then
                            '= recode pixel to new value for next pass
                            RGT(RGT(i, 2), 1) = RGT(RGT(i, 2), 1) + RGT(i, 1)
                            pN = pN + 1
                            '= recode region table region ID to those merged into this one to the same new region ID
                            For tR = 0 To maxRegionID
                                ' Regions merged into i in earlier passes (which are not
                                ' candidates now) are repointed to i's target, keeping column 2
                                ' one step from a root. Example: region 3 merged into 5 earlier
                                ' and 5 now merges into 7, so 3 is repointed to 7. tR is borrowed
                                ' as the loop index and is reset before the next scan and before
                                ' writing.
                                If Recode(tR) = False AndAlso RGT(tR, 2) = i Then
                                    RGT(tR, 2) = RGT(i, 2)
                                End If
                            Next
                        End If
                    Next

                    ' A pass that merges nothing before tC reaches the minimum cell count (as when
                    ' no region has as few as tC cells) is followed by the next. Once tC has
                    ' reached it, the loop stops with small regions left, and the output is written
                    ' as it stands.
                    If pN = 0 AndAlso tC >= MinCellCnt Then
                        '= shouldn't happen - really a fail safe
                        MsgLog.AddMessage("Unable to merge further regions even though 1 or more regions below the threshold still exist. This can arise in some datasets and is probably not an indication of a problem, but it is advisable to inspect the output carefully to verify this.", SEMessageType.mtWarning)
                        Exit Do
                    End If

                    ' Recounts small roots using the updated counts; when none remain, the loop
                    ' ends after this pass.
                    M = 0
                    For i = 0 To maxRegionID
                        If RGT(i, 1) < MinCellCnt AndAlso RGT(i, 2) = i AndAlso RGT(i, 1) > 0 Then
                            M = M + 1
                        End If
                    Next

                    ' Raising tC lets regions that grew, or that found no target, be tried against
                    ' a higher bar. For example, with a minimum of 4, passes run with tC = 1, 2
                    ' and 3, and then with 4 if small regions remain.
                    tC = tC + 1
                    pass = pass + 1

                    System.Windows.Forms.Application.DoEvents()
                    ' Cancelling stops merging but still falls through to write the output with
                    ' the merges made so far.
                    If G_CANCEL_ALL_PROCESSING = True Then Exit Do
                Loop

                Me.StatusMessage = "Generalizing (writing output)... "
                tR = 0
                v = 0
                ' Each reader window is paired with the writer window of the same index.
                For outband = 0 To RGRR.ReaderWindowCount - 1
                    RWin = RGRR.GetReaderWindow(outband, False)
                    RW3 = RW.GetWriterWindow(outband, False)

                    ' pix is indexed (column, row) and is filled in place for the whole window.
                    pix = RW3.PixelData(0)
                    For r = 0 To RW.WriterWindowSizeRows - 1
                        tR = tR + 1
                        Me.InformProgress(CInt(Int((tR * 100) / RGRR.Rows)))
                        For c = 0 To RW.WriterWindowSizeColumns - 1
                            If RWin.GetNoDataMaskVal(0, c, r) = 0 Then
                                pix(c, r) = RW.NoDataValue
                            Else
                                ' A is the region ID. Column 2 gives its root, and the root's
                                ' column 0 gives the cell value. Example: a cell of region 3,
                                ' merged into region 7 whose value is 12, is written as 12, while
                                ' an unmerged cell keeps its own region's value.
                                A = RWin.GetVal(0, c, r)
                                pix(c, r) = RGT(RGT(A, 2), 0)
                                ' v counts cells, not regions, so a merged region of 3 cells adds
                                ' 3.
                                If Not RGT(A, 2) = A Then
                                    v = v + 1 'count how many cells have been merged
                                End If
                            End If
                        Next
                        ' On cancel, the remaining rows of this window are skipped, but the block
                        ' is still written and later windows are still processed.
                        If G_CANCEL_ALL_PROCESSING = True Then Exit For
                        System.Windows.Forms.Application.DoEvents()
                    Next
                    ' The filled array is assigned to the reader window's block, and that block is
                    ' what is handed to the writer.
                    RWin.PixelData(0) = pix
                    RW.WriteWindowPixelBlock(RWin)
                Next
                pix = Nothing

                ' Statistics and histogram are computed once, after all windows are written.
                RW.ComputeStatsAndHistogram(True)

                Return v

            Catch ex As Exception
                ' Same handling as in SetInput: the error is shown and swallowed in debug mode,
                ' and rethrown otherwise.
                G_ERROR = True
                If G_DEBUG = True Then
                    ShowErrorMessage(ex)
                Else
                    Throw
                End If
            Finally
                ' These hold the last windows from the loops and are released only when they are
                ' COM objects.
                If Not RW3 Is Nothing AndAlso System.Runtime.InteropServices.Marshal.IsComObject(RW3) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(RW3)
                If Not RWin Is Nothing AndAlso System.Runtime.InteropServices.Marshal.IsComObject(RWin) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(RWin)
                Me.StatusMessage = ""
                InformProgress(0)
                ' The writer is released and cleared on every exit, so a later Calculate needs
                ' SetOutput first.
                If Not RW Is Nothing Then RW.ReleaseCOMObjects()
                RW = Nothing

            End Try

        End Function

    End Class
End Namespace
