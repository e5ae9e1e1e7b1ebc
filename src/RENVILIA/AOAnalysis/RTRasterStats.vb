' Summarises one raster band over a polygon or along a polyline using ArcObjects. SetInput must
' run first: it stores the dataset and resolves the chosen band into the shared fields pRDS, pRBC,
' pRB and pRP. Every function returns Nothing or -999 while pRDS is Nothing. The polygon functions
' turn the polygon's envelope into a window of cells whose centres fall inside it. They then read
' one raster row at a time into a one-row pixel block and keep only the columns flagged by
' GetPolyRasterArray. The polyline function reads a one-cell-wide strip along each segment. Each
' function releases its COM objects in Finally, and a caught error sets G_ERROR and is then either
' shown under G_DEBUG or rethrown.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesRaster

Namespace RENVILIA.AOAnalysis
Friend Class RTRasterStats

    ''' <summary>
    ''' Set by SetInput and cleared there when the band check fails; each function tests it before
    ''' reading anything.
    ''' </summary>
    Dim pRDS As IRasterDataset
    ''' <summary>
    ''' Band collection view of pRDS, used to look up the working band by index.
    ''' </summary>
    Dim pRBC As IRasterBandCollection
    ''' <summary>
    ''' Properties of the working band (extent, mean cell size, width, height); all
    ''' coordinate-to-cell conversions go through it. GetPlotEdgeSuitabableCount rebinds this, pRBC
    ''' and pRB to band 0.
    ''' </summary>
    Dim pRP As IRasterProps
    ''' <summary>
    ''' The working band; raw pixel reads in every function go through it.
    ''' </summary>
    Dim pRB As IRasterBand
    ''' <summary>
    ''' Band index passed to pRBC.Item.
    ''' </summary>
    Dim lBand As Integer
    Dim Recode() As Integer
    Dim sDir, sName As String

#Region "Class management"

    Friend Sub New()
        'Class constructor
    End Sub

    ''' <summary>
    ''' Sets the working raster dataset
    ''' </summary>
    ''' <param name="RasterDataSet">The raster data set</param>
    ''' <param name="Band">The working band</param>
    Friend Sub SetInput(ByVal RasterDataSet As IRasterDataset, Optional ByVal Band As Integer = 0)

        ' A Nothing dataset leaves every field unchanged, so the previous input stays in effect.
        If RasterDataSet Is Nothing Then
            'nothing to do
        Else
            pRDS = RasterDataSet
            lBand = Band

            ' Assigning the dataset to an IRasterBandCollection variable queries the same COM
            ' object for that interface, which supplies the band count.
            pRBC = pRDS
            ' On failure pRDS and pRBC are cleared so later calls stop at their pRDS check, while
            ' pRB and pRP keep whatever an earlier call assigned.
            If pRBC.Count < lBand Then
                MsgBox("Error: band does not exist in specified raster dataset.", MsgBoxStyle.Exclamation, "Error")
                pRBC = Nothing : pRDS = Nothing
                Exit Sub
            End If

            ' pRB and pRP both refer to the selected band; pRB serves pixel reads and pRP serves
            ' the geometry.
            pRB = pRBC.Item(lBand)

            pRP = pRB
        End If

    End Sub

#End Region

#Region "Data extraction functions"

    ''' <summary>
    ''' Tallies the integer values of habitat cells inside pPoly into UVT and returns
    ''' UVT.GetOrderedList. When SuitabilityRDS is given, only cells where its band 0 equals 1 are
    ''' tallied. Returns Nothing when no input is set, the rasters disagree, the polygon misses the
    ''' raster, or the window is a single cell.
    ''' </summary>
    Friend Function GetThematicRasterSummary(ByVal pPoly As IPolygon, Optional ByVal SuitabilityRDS As IRasterDataset = Nothing) As Integer(,)

        If pRDS Is Nothing Then Return Nothing

        Dim lSuitabilityRaster As Boolean
        ' Marks the mismatch exit so Finally releases only the two suitability objects created by
        ' then.
        Dim EndError As Boolean = False
        Dim PolyArray() As Boolean

        Dim pEnv As IEnvelope = Nothing
        Dim lXMin, lYMin, lXMax, lYMax, lXPos, lYPos As Integer
        Dim dYCrd As Double
        Dim dXMin As Double

        Dim pRawPixels As IRawPixels = Nothing
        Dim pPixelBlock As IPixelBlock = Nothing
        Dim pUpperLeft As IPnt = Nothing
        Dim pSuitabilityPixels As IRawPixels = Nothing
        Dim pSuitabilityPixelBlock As IPixelBlock = Nothing
        Dim pSuitabilityBand As IRasterBand = Nothing
        Dim pSuitabilitybc As IRasterBandCollection = Nothing
        Dim pSuitabilityRP As IRasterProps = Nothing
        Dim pCursorPoint As IPnt = Nothing

        Dim dXMax As Double
        ' Each qualifying cell's floored value is passed to UVT.Add.
        Dim UVT As New UTValueCountTracker

        Try

            If SuitabilityRDS Is Nothing Then
                lSuitabilityRaster = False
            Else
                lSuitabilityRaster = True
                pSuitabilitybc = SuitabilityRDS
                pSuitabilityBand = pSuitabilitybc.Item(0)

                ' Width, height and mean X cell size are compared so that one upper-left point and
                ' one block size serve reads from both rasters. A suitability cell size larger
                ' than the habitat's is rejected; the Y cell size is not compared.
                pSuitabilityRP = pSuitabilityBand
                'check that they agree in dimensions
                If pSuitabilityRP.Width <> pRP.Width Or pSuitabilityRP.Height <> pRP.Height Or (pSuitabilityRP.MeanCellSize.X - pRP.MeanCellSize.X) > 0 Then
                    MsgBox("Error: the suitability raster does not match the dimensions of the habitat raster. This is not permitted.", MsgBoxStyle.Exclamation, "Error")
                    EndError = True
                    Return Nothing
                End If
            End If

            pEnv = pPoly.Envelope
            'set up row and column boundary, accounting for edge error

            lXMin = Int((pEnv.XMin - pRP.Extent.XMin + (pRP.MeanCellSize.X / 2 - 0.000001)) / pRP.MeanCellSize.X)
            ' The half-cell offsets select only cells whose centres lie within the envelope. With
            ' extent XMin 0, cell size 10 and an envelope from X 6 to 38, lXMin =
            ' Int(10.999999/10) = 1, because column 0's centre at 5 lies outside. lXMax =
            ' Int(33.000001/10) = 3, giving centres 15, 25 and 35. The 0.000001 keeps a centre
            ' lying exactly on the edge, as with XMin 5, which gives column 0.
            lXMax = Int((pEnv.XMax - pRP.Extent.XMin - (pRP.MeanCellSize.X / 2 - 0.000001)) / pRP.MeanCellSize.X)
            ' Rows count down from Extent.YMax. With YMax 100, cell 10 and an envelope from Y 52
            ' to 87, lYMin = Int(17.999999/10) = 1 (centre 85) and lYMax = Int(43.000001/10) = 4
            ' (centre 55).
            lYMin = Int((pRP.Extent.YMax - pEnv.YMax + (pRP.MeanCellSize.Y / 2 - 0.000001)) / pRP.MeanCellSize.Y)
            lYMax = Int((pRP.Extent.YMax - pEnv.YMin - (pRP.MeanCellSize.Y / 2 - 0.000001)) / pRP.MeanCellSize.Y)

            dXMin = pRP.Extent.XMin + (lXMin * pRP.MeanCellSize.X)
            dXMax = pRP.Extent.XMin + (lXMax * pRP.MeanCellSize.X) + pRP.MeanCellSize.X

            ' Clamping starts the window at row or column zero when the polygon extends past the
            ' top or left edge; the far ends are capped at Height and Width.
            If lXMin < 0 Then lXMin = 0
            If lYMin < 0 Then lYMin = 0
            If lYMax > pRP.Height Then lYMax = pRP.Height
            If lXMax > pRP.Width Then lXMax = pRP.Width

            ' Rejects envelopes that lie wholly beyond the outermost cell on any side. For
            ' example, with extent XMax 100 and cell 10, an envelope starting at X 95 exceeds 90
            ' and returns Nothing.
            If pEnv.XMin > pRP.Extent.XMax - pRP.MeanCellSize.X Or _
                pEnv.YMin > pRP.Extent.YMax - pRP.MeanCellSize.Y Or _
                pEnv.XMax < pRP.Extent.XMin + pRP.MeanCellSize.X Or _
                pEnv.YMax < pRP.Extent.YMin + pRP.MeanCellSize.Y Then
                Return Nothing
            End If

            ' A window of one row and one column also returns Nothing, so a polygon covering at
            ' most one cell centre gets no summary.
            If lYMin = lYMax And lXMin = lXMax Then
                Return Nothing
            End If

            'Set up pixel utilities
            pCursorPoint = New Pnt : pUpperLeft = New Pnt
            ' The block is one row high and exactly as wide as the column window, so it is reused
            ' for every row; pUpperLeft moves to (lXMin, row) before each read.
            pCursorPoint.SetCoords(lXMax - lXMin + 1, 1)
            pRawPixels = pRB
            pPixelBlock = pRawPixels.CreatePixelBlock(pCursorPoint)
            Dim plNoDataHabitat As Integer = GetNoDataValue(pRP)

            If lSuitabilityRaster = True Then
                pSuitabilityPixels = pSuitabilityBand
                pSuitabilityPixelBlock = pSuitabilityPixels.CreatePixelBlock(pCursorPoint)
                ' Both rasters are read at the same cell position, which depends on the dimension
                ' check above for alignment.
                For lYPos = lYMin To lYMax
                    'assign pixel block location to pixel block start point
                    pUpperLeft.SetCoords(lXMin, lYPos)
                    'read into pixelblock
                    pRawPixels.Read(pUpperLeft, pPixelBlock)
                    'and the same for the suitability raster data
                    pSuitabilityPixels.Read(pUpperLeft, pSuitabilityPixelBlock)

                    dYCrd = pRP.Extent.YMax - (lYPos * pRP.MeanCellSize.Y) - (pRP.MeanCellSize.Y / 2)

                    ' PolyArray is indexed from 0 at column lXMin, matching the pixel block's X
                    ' offsets.
                    PolyArray = GetPolyRasterArray(pPoly, pRP, lXMin, lXMax, lYPos)
                    'read values out of pixelblock, assigning them to the count
                    For lXPos = 0 To (lXMax - lXMin)
                        ' A cell counts only when both rasters give a value, its column is flagged
                        ' in PolyArray, and its suitability value is 1. Int floors, so a habitat
                        ' value of 3.7 is tallied as 3 and -0.5 as -1.
                        If (pPixelBlock.GetVal(0, lXPos, 0) Is Nothing) = False AndAlso (pSuitabilityPixelBlock.GetVal(0, lXPos, 0) Is Nothing) = False Then
                            If PolyArray(lXPos) = True Then
                                If pSuitabilityPixelBlock.GetVal(0, lXPos, 0) = 1 Then
                                    UVT.Add(Int(pPixelBlock.GetVal(0, lXPos, 0)))
                                End If
                            End If
                        End If
                    Next lXPos
                Next lYPos
            Else 'no suitability raster
                For lYPos = lYMin To lYMax
                    'assign pixel block location to pixel block start point
                    pUpperLeft.SetCoords(lXMin, lYPos)
                    'read into pixelblock
                    pRawPixels.Read(pUpperLeft, pPixelBlock)

                    dYCrd = pRP.Extent.YMax - (lYPos * pRP.MeanCellSize.Y) - (pRP.MeanCellSize.Y / 2)

                    PolyArray = GetPolyRasterArray(pPoly, pRP, lXMin, lXMax, lYPos)
                    'read values out of pixelblock, assigning them to the count
                    For lXPos = 0 To (lXMax - lXMin)
                        ' Without a suitability raster every valued, flagged cell is tallied.
                        If (pPixelBlock.GetVal(0, lXPos, 0) Is Nothing) = False AndAlso PolyArray(lXPos) = True Then
                            UVT.Add(Int(pPixelBlock.GetVal(0, lXPos, 0)))
                        End If
                    Next lXPos
                Next lYPos
            End If

            Return UVT.GetOrderedList

        Catch ex As Exception
            G_ERROR = True
            ' Under G_DEBUG the error is shown and control reaches the Return Nothing after the
            ' Try; otherwise the exception propagates once Finally has run.
            If G_DEBUG = True Then ShowErrorMessage(ex) Else Throw
        Finally
            ' pRawPixels is never released here because it refers to the shared pRB that later
            ' calls read through.
            If lSuitabilityRaster = True Then
                If EndError = True Then
                    If pSuitabilityRP Is Nothing = False Then
                        If System.Runtime.InteropServices.Marshal.IsComObject(pSuitabilityRP) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(pSuitabilityRP)
                        pSuitabilityRP = Nothing
                    End If
                    If pSuitabilityBand Is Nothing = False Then
                        If System.Runtime.InteropServices.Marshal.IsComObject(pSuitabilityBand) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(pSuitabilityBand)
                        pSuitabilityBand = Nothing
                    End If
                Else
                    If pPixelBlock Is Nothing = False Then
                        If System.Runtime.InteropServices.Marshal.IsComObject(pPixelBlock) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(pPixelBlock)
                        pPixelBlock = Nothing
                    End If
                    If pEnv Is Nothing = False Then
                        If System.Runtime.InteropServices.Marshal.IsComObject(pEnv) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(pEnv)
                        pEnv = Nothing
                    End If
                    If pSuitabilityPixelBlock Is Nothing = False Then
                        If System.Runtime.InteropServices.Marshal.IsComObject(pSuitabilityPixelBlock) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(pSuitabilityPixelBlock)
                        pSuitabilityPixelBlock = Nothing
                    End If
                    If pSuitabilityPixels Is Nothing = False Then
                        If System.Runtime.InteropServices.Marshal.IsComObject(pSuitabilityPixels) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(pSuitabilityPixels)
                        pSuitabilityPixels = Nothing
                    End If
                    If pCursorPoint Is Nothing = False Then
                        If System.Runtime.InteropServices.Marshal.IsComObject(pCursorPoint) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursorPoint)
                        pCursorPoint = Nothing
                    End If
                    If pUpperLeft Is Nothing = False Then
                        If System.Runtime.InteropServices.Marshal.IsComObject(pUpperLeft) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(pUpperLeft)
                        pUpperLeft = Nothing
                    End If
                    If pSuitabilityRP Is Nothing = False Then
                        If System.Runtime.InteropServices.Marshal.IsComObject(pSuitabilityRP) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(pSuitabilityRP)
                        pSuitabilityRP = Nothing
                    End If
                    If pSuitabilityBand Is Nothing = False Then
                        If System.Runtime.InteropServices.Marshal.IsComObject(pSuitabilityBand) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(pSuitabilityBand)
                        pSuitabilityBand = Nothing
                    End If
                End If

            Else
                If pPixelBlock Is Nothing = False Then
                    If System.Runtime.InteropServices.Marshal.IsComObject(pPixelBlock) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(pPixelBlock)
                    pPixelBlock = Nothing
                End If
                If pEnv Is Nothing = False Then
                    If System.Runtime.InteropServices.Marshal.IsComObject(pEnv) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(pEnv)
                    pEnv = Nothing
                End If
                If pCursorPoint Is Nothing = False Then
                    If System.Runtime.InteropServices.Marshal.IsComObject(pCursorPoint) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursorPoint)
                    pCursorPoint = Nothing
                End If
                If pUpperLeft Is Nothing = False Then
                    If System.Runtime.InteropServices.Marshal.IsComObject(pUpperLeft) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(pUpperLeft)
                    pUpperLeft = Nothing
                End If
            End If
        End Try

        ' Reached only after an exception is caught under G_DEBUG.
        Return Nothing
    End Function

    ''' <summary>
    ''' Gets the proportion of a polygon Feature that is suitable habitat.
    ''' </summary>
    ''' <param name="pPoly">The polygon feature</param>
    ''' <returns>The proportion</returns>
    Friend Function GetProportionSuitableHabitat(ByVal pPoly As IPolygon, Optional ByVal ExcludeNoData As Boolean = True) As Double

        ' The -999 sentinel also marks no overlap and single-cell windows, so callers must test
        ' for it before treating the result as a proportion.
        If pRDS Is Nothing Then
            Return -999
        End If

        Dim lXPos, lYPos As Integer
        Dim dXMin, dXMax, dYMin, dYMax As Double
        Dim lLeft, lRight, lBottom, lTop As Integer
        Dim dReturn As Double
        ' Counts flagged cells whose floored value is 1, the numerator.
        Dim dCount As Integer
        Dim pPixelBlock As IPixelBlock = Nothing
        Dim pRawPixels As IRawPixels = Nothing
        Dim pUpperLeft As IPnt = Nothing
        Dim pCursorPoint As IPnt = Nothing
        ' lNoData, despite its name, counts flagged cells that hold a value and is the default
        ' denominator.
        Dim lNoData, plNoDataHabitat As Integer
        Dim PolyArray() As Boolean
        ' Counts every flagged cell, valued or not, for the ExcludeNoData = False denominator.
        Dim lInside As Integer = 0

        Try

            dCount = 0 : lNoData = 0 : dXMax = 0 : dXMin = 0 : dYMax = 0 : dYMin = 0

            dXMin = pPoly.Envelope.XMin
            dXMax = pPoly.Envelope.XMax
            dYMin = pPoly.Envelope.YMin
            dYMax = pPoly.Envelope.YMax 'get the extent of the polygon

            ' Uses the same centre-based window rule as GetThematicRasterSummary, here read
            ' through Extent.Envelope.
            lLeft = Int((dXMin - pRP.Extent.Envelope.XMin + (pRP.MeanCellSize.X / 2 - 0.000001)) / pRP.MeanCellSize.X)
            lRight = Int((dXMax - pRP.Extent.Envelope.XMin - (pRP.MeanCellSize.X / 2 - 0.000001)) / pRP.MeanCellSize.X)
            lTop = Int((pRP.Extent.Envelope.YMax - dYMax + (pRP.MeanCellSize.Y / 2 - 0.000001)) / pRP.MeanCellSize.Y)
            lBottom = Int((pRP.Extent.Envelope.YMax - dYMin - (pRP.MeanCellSize.Y / 2 - 0.000001)) / pRP.MeanCellSize.Y)

            'make sure we're within the valid cell area
            If lLeft < 0 Then lLeft = 0
            ' The window is clamped to the raster as in GetThematicRasterSummary.
            If lTop < 0 Then lTop = 0
            If lBottom > pRP.Height Then lBottom = pRP.Height
            If lRight > pRP.Width Then lRight = pRP.Width

            'Check that we're overlapping the raster
            If dXMin > pRP.Extent.XMax - pRP.MeanCellSize.X Or _
                dYMin > pRP.Extent.YMax - pRP.MeanCellSize.Y Or _
                dXMax < pRP.Extent.XMin + pRP.MeanCellSize.X Or _
                dYMax < pRP.Extent.YMin + pRP.MeanCellSize.Y Then
                ' Reached when the envelope lies beyond the outermost cell on some side.
                dReturn = -999 : Return dReturn
            End If

            If lTop = lBottom And lLeft = lRight Then
                dReturn = -999
                Return dReturn
            End If

            'set up some pixel utitlities
            pCursorPoint = New Pnt : pUpperLeft = New Pnt
            ' A single one-row block as wide as the window is reused for each row.
            pCursorPoint.SetCoords(lRight - lLeft + 1, 1)
            pRawPixels = pRB
            pPixelBlock = pRawPixels.CreatePixelBlock(pCursorPoint)
            plNoDataHabitat = GetNoDataValue(pRP)
            For lYPos = lTop To lBottom
                'assign pixel block location to pixel block start point
                pUpperLeft.SetCoords(lLeft, lYPos)
                'read into pixelblock
                pRawPixels.Read(pUpperLeft, pPixelBlock)
                ' Only cells whose centre lies inside the polygon count, as in GetThematicRasterSummary.
                PolyArray = GetPolyRasterArray(pPoly, pRP, lLeft, lRight, lYPos)
                'read values out of pixelblock, assigning them to the count
                For lXPos = 0 To (lRight - lLeft)
                    ' Counted before the value test so that cells without a value still enter
                    ' lInside.
                    If PolyArray(lXPos) Then lInside += 1
                    If (pPixelBlock.GetVal(0, lXPos, 0) Is Nothing) = False AndAlso PolyArray(lXPos) Then
                        lNoData = lNoData + 1
                        ' Int floors, so 1.9 counts as 1 while 0.99 does not.
                        If Int(pPixelBlock.GetVal(0, lXPos, 0)) = 1 Then dCount = dCount + 1
                    End If
                Next lXPos
            Next lYPos

            If ExcludeNoData = False Then
                ' When NoData cells are kept, the denominator is every cell inside the polygon.
                ' For example, with 12 cells inside, 9 valued cells and 6 ones, the result is
                ' 6/9 = 0.667 when excluding and 6/12 = 0.5 when keeping.
                lNoData = lInside
            End If

            ' "/" on two Integers gives a Double. If the denominator is 0, dCount is also 0 and
            ' the result is NaN, not -999.
            dReturn = dCount / lNoData

            Return dReturn

        Catch ex As Exception
            G_ERROR = True
            If G_DEBUG = True Then ShowErrorMessage(ex) Else Throw
        Finally
            If pPixelBlock Is Nothing = False Then
                If System.Runtime.InteropServices.Marshal.IsComObject(pPixelBlock) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(pPixelBlock)
                pPixelBlock = Nothing
            End If
            If pCursorPoint Is Nothing = False Then
                If System.Runtime.InteropServices.Marshal.IsComObject(pCursorPoint) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursorPoint)
                pCursorPoint = Nothing
            End If
            If pUpperLeft Is Nothing = False Then
                If System.Runtime.InteropServices.Marshal.IsComObject(pUpperLeft) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(pUpperLeft)
                pUpperLeft = Nothing
            End If
        End Try
        ' Reached only after a caught exception under G_DEBUG; Nothing converts to 0 for a Double.
        Return Nothing
    End Function

    ''' <summary>
    ''' Gets a count of the number of cells with value 1 that a plot set has intersected.
    ''' </summary>
    ''' <param name="pPLine">The polyline</param>
    ''' <returns>An integer</returns>
    Friend Function GetPlotEdgeSuitabableCount(ByVal pPLine As IPolyline) As Integer

        ' A polyline with fewer than two vertices skips the loop and returns 0.
        If pRDS Is Nothing Or pPLine Is Nothing Then
            Return -999
        End If

        Dim lXPos, lYPos, lSuiteCount As Integer
        Dim dXMin, dXMax, dYMin, dYMax, dtemp As Double
        Dim lLeft, lRight, lBottom, lTop As Integer
        Dim lReturn As Integer
        Dim pPixelBlock As IPixelBlock = Nothing
        Dim pPointCollection As IPointCollection = Nothing
        Dim pRawPixels As IRawPixels = Nothing
        Dim pCursorPoint As IPnt = Nothing
        Dim pUpperLeft As IPnt = Nothing

        Try

            pCursorPoint = New Pnt : pUpperLeft = New Pnt

            ' Each consecutive vertex pair forms one segment and is counted separately, with no
            ' tracking of cells already seen. A cell reached by two segments, such as at a shared
            ' corner, therefore adds twice.
            pPointCollection = pPLine

            lReturn = 0
            For lXPos = 0 To (pPointCollection.PointCount - 2)

                ' Rebinds the shared fields to band 0 on every segment, so after this call the
                ' other functions read band 0 even if SetInput chose another.
                pRBC = pRDS
                pRB = pRBC.Item(0)
                pRP = pRB

                ' Segments with |dx| < |dy| are read as a one-column strip and all others as a
                ' one-row strip; a segment at exactly 45 degrees takes the row branch.
                If Math.Abs(pPointCollection.Point(lXPos).X - pPointCollection.Point(lXPos + 1).X) < Math.Abs(pPointCollection.Point(lXPos).Y - pPointCollection.Point(lXPos + 1).Y) Then

                    'this is handling a vertical line
                    If pPointCollection.Point(lXPos).Y < pPointCollection.Point(lXPos + 1).Y Then
                        ' lTop holds the larger row index, from the lower vertex, and lBottom the
                        ' smaller, from the upper. With YMax 100, cell 10 and Y from 32 to 71,
                        ' lTop = Int(63.000001/10) = 6 and lBottom = Int(33.999999/10) = 3. Rows 3
                        ' to 6 have centres 65 down to 35, all within the segment.
                        lTop = Int((pRP.Extent.Envelope.YMax - (pPointCollection.Point(lXPos).Y) - (pRP.MeanCellSize.Y / 2 - 0.000001)) / pRP.MeanCellSize.Y)
                        lBottom = Int((pRP.Extent.Envelope.YMax - (pPointCollection.Point(lXPos + 1).Y) + (pRP.MeanCellSize.Y / 2 - 0.000001)) / pRP.MeanCellSize.Y)
                        ' The column is the one containing the first vertex's X, found by plain
                        ' truncation; the whole strip is read in that column.
                        lLeft = Int(((pPointCollection.Point(lXPos).X) - pRP.Extent.Envelope.XMin) / pRP.MeanCellSize.X)
                    Else
                        lTop = Int((pRP.Extent.Envelope.YMax - (pPointCollection.Point(lXPos + 1).Y) - (pRP.MeanCellSize.Y / 2 - 0.000001)) / pRP.MeanCellSize.Y)
                        lBottom = Int((pRP.Extent.Envelope.YMax - (pPointCollection.Point(lXPos).Y) + (pRP.MeanCellSize.Y / 2 - 0.000001)) / pRP.MeanCellSize.Y)
                        lLeft = Int(((pPointCollection.Point(lXPos).X) - pRP.Extent.Envelope.XMin) / pRP.MeanCellSize.X)
                    End If
                    ' A short segment that passes no cell centre reads no cells.
                    If lTop < lBottom Then Continue For

                    ' The block is one column wide and lTop - lBottom + 1 rows tall, read from row
                    ' lBottom, so GetVal steps down the strip by its Y offset.
                    pCursorPoint.SetCoords(1, lTop - lBottom + 1)
                    pUpperLeft.SetCoords(lLeft, lBottom)
                    pRawPixels = pRB

                    pPixelBlock = pRawPixels.CreatePixelBlock(pCursorPoint)

                    pRawPixels.Read(pUpperLeft, pPixelBlock)

                    For lYPos = 0 To (lTop - lBottom)

                        ' A cell adds to the count when it holds a value that floors to 1.
                        If (pPixelBlock.GetVal(0, 0, lYPos) Is Nothing) = False AndAlso Int(pPixelBlock.GetVal(0, 0, lYPos)) = 1 Then
                            lReturn = lReturn + 1
                        End If

                    Next lYPos
                Else

                    'this is handling a sloping or horizontal line
                    If pPointCollection.Point(lXPos).X < pPointCollection.Point(lXPos + 1).X Then
                        ' Columns whose centres lie between the two X values are read. With XMin
                        ' 0, cell 10 and X from 12 to 48, lLeft = Int(16.999999/10) = 1 and lRight
                        ' = Int(43.000001/10) = 4, giving centres 15 to 45.
                        lRight = Int((pPointCollection.Point(lXPos + 1).X - pRP.Extent.Envelope.XMin - (pRP.MeanCellSize.X / 2 - 0.000001)) / pRP.MeanCellSize.X)
                        lLeft = Int((pPointCollection.Point(lXPos).X - pRP.Extent.Envelope.XMin + (pRP.MeanCellSize.X / 2 - 0.000001)) / pRP.MeanCellSize.X)
                        ' Only the row containing the first vertex is read, so every cell of a
                        ' sloping segment comes from that single row.
                        lBottom = Int((pRP.Extent.Envelope.YMax - (pPointCollection.Point(lXPos).Y)) / pRP.MeanCellSize.Y)
                    Else
                        lRight = Int((pPointCollection.Point(lXPos).X - pRP.Extent.Envelope.XMin - (pRP.MeanCellSize.X / 2 - 0.000001)) / pRP.MeanCellSize.X)
                        lLeft = Int((pPointCollection.Point(lXPos + 1).X - pRP.Extent.Envelope.XMin + (pRP.MeanCellSize.X / 2 - 0.000001)) / pRP.MeanCellSize.X)
                        lBottom = Int((pRP.Extent.Envelope.YMax - (pPointCollection.Point(lXPos).Y)) / pRP.MeanCellSize.Y)
                    End If

                    ' A segment too short to span any column centre reads nothing.
                    If lRight < lLeft Then Continue For
                    pCursorPoint = New Pnt : pUpperLeft = New Pnt
                    pCursorPoint.SetCoords(lRight - lLeft + 1, 1)
                    pUpperLeft.SetCoords(lLeft, lBottom) 'upper left corner point
                    'grab a pixel block that's the desired size
                    pRawPixels = pRB

                    pPixelBlock = pRawPixels.CreatePixelBlock(pCursorPoint)
                    'read into pixelblock
                    pRawPixels.Read(pUpperLeft, pPixelBlock)

                    ' lYPos steps along the X offset of the one-row block here.
                    For lYPos = 0 To (lRight - lLeft)
                        If (pPixelBlock.GetVal(0, lYPos, 0) Is Nothing) = False AndAlso Int(pPixelBlock.GetVal(0, lYPos, 0)) = 1 Then
                            lReturn = lReturn + 1
                        End If
                    Next lYPos
                End If

            Next lXPos

            ' The sum over all segments of cells whose floored value is 1.
            Return lReturn

        Catch ex As Exception
            G_ERROR = True
            If G_DEBUG = True Then ShowErrorMessage(ex) Else Throw
        Finally
            If pPointCollection Is Nothing = False Then
                If System.Runtime.InteropServices.Marshal.IsComObject(pPointCollection) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(pPointCollection)
                pPointCollection = Nothing
            End If
            If pRawPixels Is Nothing = False Then
                If System.Runtime.InteropServices.Marshal.IsComObject(pRawPixels) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(pRawPixels)
                pRawPixels = Nothing
            End If
            If pPixelBlock Is Nothing = False Then
                If System.Runtime.InteropServices.Marshal.IsComObject(pPixelBlock) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(pPixelBlock)
                pPixelBlock = Nothing
            End If
            If pCursorPoint Is Nothing = False Then
                If System.Runtime.InteropServices.Marshal.IsComObject(pCursorPoint) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(pCursorPoint)
                pCursorPoint = Nothing
            End If
            If pUpperLeft Is Nothing = False Then
                If System.Runtime.InteropServices.Marshal.IsComObject(pUpperLeft) Then System.Runtime.InteropServices.Marshal.ReleaseComObject(pUpperLeft)
                pUpperLeft = Nothing
            End If
        End Try

        ' Reached only after a caught exception under G_DEBUG, returning 0.
        Return Nothing

    End Function

#End Region

End Class
End Namespace
