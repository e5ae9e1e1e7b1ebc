' Computes a slope raster from an elevation raster, writing the slope in degrees (or in radians)
' to a new dataset with the input's cell size, extent and spatial reference. The caller sets
' InputRaster and OutFile, and optionally OutputAsRadians, before calling Calculate. Calculate
' walks the reader's windows in order and fills a matching writer window from a 3x3 weighted
' difference of each cell's neighbours. A one-row buffer (pxUp with its nodata flags bNoDat)
' carries the row just outside the window. For a window's first row it holds the row above, and
' for its last row it holds the row below, so cells on window seams still see their real
' neighbours. At the raster's outer edges, the missing neighbours are replaced by the edge row or
' column itself, and a cell becomes the writer's nodata value when it or any neighbour it reads is
' nodata.
Option Strict Off
Option Explicit On

Imports System.Math
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geodatabase

Namespace RENVILIA.AOAnalysis
''' <summary>
''' Reports status text and percentage progress through StatusMessage and InformProgress while
''' Calculate runs.
''' </summary>
Friend Class RTTopoSlope
    Inherits BTProgressMonitor

    ''' <summary>
    ''' Supplies geometry, window layout, cell values and the nodata mask; Calculate logs an error
    ''' and returns False if it was never set.
    ''' </summary>
    Private RR As RTRasterReader
    ''' <summary>
    ''' Created anew inside each Calculate call.
    ''' </summary>
    Private RW As RTRasterWriter
    ''' <summary>
    ''' An empty path means not set, and Calculate rejects it.
    ''' </summary>
    Private sOut As String = ""
    ''' <summary>
    ''' When True, Calculate sets the conversion factor to 1, so the arctangent result stays in
    ''' radians.
    ''' </summary>
    Private bRadians As Boolean = False

    Friend Sub New()
    End Sub

    Friend WriteOnly Property InputRaster() As RTRasterReader
        Set(ByVal value As RTRasterReader)
            RR = value
        End Set
    End Property
    Friend WriteOnly Property OutFile() As String
        Set(ByVal Value As String)
            sOut = Value
        End Set
    End Property
    Friend WriteOnly Property OutputAsRadians() As Boolean
        Set(ByVal Value As Boolean)
            bRadians = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns False when an input is missing, when processing is cancelled, or when an exception
    ''' is caught with G_DEBUG on; with G_DEBUG off the exception is rethrown instead.
    ''' </summary>
    Friend Function Calculate() As Boolean
        If RR Is Nothing Then
            MsgLog.AddMessage("The input raster has not been correctly defined.", SEMessageType.mtError)
            Return False
        End If
        If sOut = "" Then
            MsgLog.AddMessage("The output raster has not been correctly defined.", SEMessageType.mtError)
            Return False
        End If

        Dim bReg As IPixelBlock3 = Nothing
        Dim bRow As IPixelBlock3 = Nothing
        ' Declared as Object so that, with Option Strict Off, the array from PixelData can be
        ' indexed late-bound as pxRow(column, row).
        Dim pxRow As Object
        ' Holds one full row of elevations lying outside the current window; cells flagged in
        ' bNoDat keep the 0 left by ReDim.
        Dim pxUp() As Double
        ' Parallel to pxUp; True marks a nodata cell in that buffered row.
        Dim bNoDat() As Boolean
        ' Counts processed rows for the progress percentage; it starts at 1 and grows only in the
        ' window's middle-row loop.
        Dim iInDat As Integer
        ' The writer's nodata value rounded to an Integer by CInt; it is stored wherever no slope
        ' can be computed.
        Dim iOut As Integer
        Dim iRun1 As Integer
        Dim iRun2 As Integer
        Dim iRow, iRunRows, iRunCols As Integer
        ' Equals 180 / PI, about 57.2958; for example, a gradient magnitude of 1 gives Atan(1) =
        ' 0.7854 rad, which is 45 degrees.
        Dim dRadToDeg As Double = 1 / System.Math.PI * 180
        Dim dCellX As Double, dCellY As Double
        Dim dCellX2 As Double, dCellY2 As Double

        Try
            iInDat = 0
            dRadToDeg = 1 / PI * 180
            pxUp = Nothing
            bNoDat = Nothing

            StatusMessage = "Topo.Slope..."

            'Open the writer dataset
            RW = New RTRasterWriter(MsgLog)
            ' Output paths ending in .img get double-precision pixels; any other path gets
            ' single-precision float.
            If sOut.ToLower.EndsWith(".img") Then
                RW.OpenRasterDataset(sOut, rstPixelType.PT_DOUBLE, 1, RR.CellSizeX, RR.CellSizeY, RR.Rows, RR.Columns, RR.XMin, RR.YMin, RR.GetSpatialReference)
            Else
                RW.OpenRasterDataset(sOut, rstPixelType.PT_FLOAT, 1, RR.CellSizeX, RR.CellSizeY, RR.Rows, RR.Columns, RR.XMin, RR.YMin, RR.GetSpatialReference)
            End If

            'Read the Output windows by rows. 
            RW.WriterWindowCellCount = RR.ReaderWindowCellCount
            ' Read only after the dataset is opened, since the nodata value comes from the writer.
            iOut = CInt(RW.NoDataValue)

            dCellX2 = RR.CellSizeX * 2 'Cell size X
            dCellY2 = RR.CellSizeY * 2 'Cell Size Y
            ' The 1-2-1 weights on each side sum to 4 and the two sides are two cells apart, so 8
            ' times the cell size turns the weighted difference into rise over run; both gradient
            ' terms below are divided by this X-based value.
            dCellX = RR.CellSizeX * 8 'Cell size X
            dCellY = RR.CellSizeY * 8 'Cell Size Y

            ' Must come after the earlier assignments, which would otherwise restore the degree
            ' factor.
            If bRadians Then dRadToDeg = 1

            iInDat = 1
            For iRow = 0 To RR.ReaderWindowCount - 1

                'Read the rows
                bReg = RR.GetReaderWindow(iRow, False)

                ' Same index as the reader window; the writer's window cell count was set equal to
                ' the reader's, so the two blocks have the same shape.
                bRow = RW.GetWriterWindow(iRow, False)

                pxRow = bRow.PixelData(0)

                iRunRows = RR.ReaderWindowSizeRows

                iRunCols = RR.ReaderWindowSizeColumns

                ' In the first window there is no row above, so the buffer is filled from the
                ' window's own first row, which makes the top edge use itself as its upper
                ' neighbour.
                If iRow = 0 Then
                    'Init
                    ReDim pxUp(iRunCols - 1)
                    ReDim bNoDat(iRunCols - 1)

                    For iRun1 = 0 To iRunCols - 1
                        iRun2 = 0
                        ' A mask value of 0 means nodata; these cells are flagged and their
                        ' elevation is left at 0.
                        If bReg.GetNoDataMaskVal(0, iRun1, iRun2) = 0 Then
                            bNoDat(iRun1) = True
                        Else
                            pxUp(iRun1) = bReg.GetVal(0, iRun1, iRun2)
                        End If
                    Next
                End If

                'First Row
                iRun2 = 0
                ' The window's first row uses pxUp as its upper neighbour row and window row 1 as
                ' its lower one.
                iRun1 = 0
                If bReg.GetNoDataMaskVal(0, iRun1, iRun2) = 1 Then
                    If bNoDat(iRun1 + 1) = False Then
                        ' At column 0 the left neighbours are replaced by the cell's own column:
                        ' pxUp(0), row 0 and row 1 of column 0 stand in for the missing column -1.
                        If bReg.GetNoDataMaskVal(0, iRun1 + 1, iRun2) = 0 OrElse _
                            bReg.GetNoDataMaskVal(0, iRun1 + 1, iRun2 + 1) = 0 OrElse _
                            bReg.GetNoDataMaskVal(0, iRun1, iRun2 + 1) = 0 OrElse _
                            bNoDat(iRun1) = True Then
                            pxRow(iRun1, iRun2) = iOut
                        Else
                            'Calculate
                            'square root(((((f+2d+c)-(a+2e+h))/8)^2 + (((a+2b+c)-(f+2g+i))/8)^2)
                            pxRow(iRun1, iRun2) = System.Math.Atan(((((pxUp(iRun1 + 1) + (2 * bReg.GetVal(0, iRun1 + 1, iRun2)) + bReg.GetVal(0, iRun1 + 1, iRun2 + 1)) - (pxUp(iRun1) + (2 * bReg.GetVal(0, iRun1, iRun2)) + bReg.GetVal(0, iRun1, iRun2 + 1))) / dCellX) ^ 2 + (((pxUp(iRun1) + (2 * pxUp(iRun1)) + pxUp(iRun1 + 1)) - (bReg.GetVal(0, iRun1, iRun2 + 1) + (2 * bReg.GetVal(0, iRun1, iRun2 + 1)) + bReg.GetVal(0, iRun1 + 1, iRun2 + 1))) / dCellX) ^ 2) ^ 0.5) * dRadToDeg
                        End If
                    Else
                        pxRow(iRun1, iRun2) = iOut
                    End If
                Else
                    pxRow(iRun1, iRun2) = iOut
                End If

                ' Interior cells of the first row take all three upper neighbours from pxUp and
                ' the rest from window rows 0 and 1.
                For iRun1 = 1 To iRunCols - 2
                    If bReg.GetNoDataMaskVal(0, iRun1, iRun2) = 1 Then
                        If bNoDat(iRun1 + 1) = False Then
                            If bReg.GetNoDataMaskVal(0, iRun1 + 1, iRun2) = 0 OrElse _
                                bReg.GetNoDataMaskVal(0, iRun1 + 1, iRun2 + 1) = 0 OrElse _
                                bReg.GetNoDataMaskVal(0, iRun1, iRun2 + 1) = 0 OrElse _
                                bReg.GetNoDataMaskVal(0, iRun1 - 1, iRun2 + 1) = 0 OrElse _
                                bReg.GetNoDataMaskVal(0, iRun1 - 1, iRun2) = 0 OrElse _
                                bNoDat(iRun1 - 1) = True OrElse bNoDat(iRun1) = True Then
                                pxRow(iRun1, iRun2) = iOut
                            Else
                                'Calculate
                                pxRow(iRun1, iRun2) = System.Math.Atan(((((pxUp(iRun1 + 1) + (2 * bReg.GetVal(0, iRun1 + 1, iRun2)) + bReg.GetVal(0, iRun1 + 1, iRun2 + 1)) - (pxUp(iRun1 - 1) + (2 * bReg.GetVal(0, iRun1 - 1, iRun2)) + bReg.GetVal(0, iRun1 - 1, iRun2 + 1))) / dCellX) ^ 2 + (((pxUp(iRun1 - 1) + (2 * pxUp(iRun1)) + pxUp(iRun1 + 1)) - (bReg.GetVal(0, iRun1 - 1, iRun2 + 1) + (2 * bReg.GetVal(0, iRun1, iRun2 + 1)) + bReg.GetVal(0, iRun1 + 1, iRun2 + 1))) / dCellX) ^ 2) ^ 0.5) * dRadToDeg
                            End If
                        Else
                            pxRow(iRun1, iRun2) = iOut
                        End If
                    Else
                        pxRow(iRun1, iRun2) = iOut
                    End If
                Next
                ' At the last column the right neighbours are replaced by the cell's own column,
                ' so no check is made beyond it.
                iRun1 = iRunCols - 1
                If bReg.GetNoDataMaskVal(0, iRun1, iRun2) = 1 Then
                    If bReg.GetNoDataMaskVal(0, iRun1, iRun2 + 1) = 0 OrElse _
                        bReg.GetNoDataMaskVal(0, iRun1 - 1, iRun2 + 1) = 0 OrElse _
                        bReg.GetNoDataMaskVal(0, iRun1 - 1, iRun2) = 0 OrElse _
                        bNoDat(iRun1 - 1) = True OrElse _
                        bNoDat(iRun1) = True Then
                        pxRow(iRun1, iRun2) = iOut
                    Else
                        'Calculate
                        pxRow(iRun1, iRun2) = System.Math.Atan(((((pxUp(iRun1) + (2 * bReg.GetVal(0, iRun1, iRun2)) + bReg.GetVal(0, iRun1, iRun2 + 1)) - (pxUp(iRun1 - 1) + (2 * bReg.GetVal(0, iRun1 - 1, iRun2)) + bReg.GetVal(0, iRun1 - 1, iRun2 + 1))) / dCellX) ^ 2 + (((pxUp(iRun1 - 1) + (2 * pxUp(iRun1)) + pxUp(iRun1)) - (bReg.GetVal(0, iRun1 - 1, iRun2 + 1) + (2 * bReg.GetVal(0, iRun1, iRun2 + 1)) + bReg.GetVal(0, iRun1, iRun2 + 1))) / dCellX) ^ 2) ^ 0.5) * dRadToDeg
                    End If
                Else
                    pxRow(iRun1, iRun2) = iOut
                End If


                ' Rows 1 to iRunRows - 2 have all their upper and lower neighbours inside the
                ' current window; for a two-row window this loop does not run.
                For iRun2 = 1 To iRunRows - 2
                    iInDat = iInDat + 1
                    ' Progress is the processed row count over the raster's total rows; for
                    ' example, iInDat = 250 with 1000 rows reports 25.
                    InformProgress(Int(iInDat * 100 / RR.Rows))


                    'First Col
                    iRun1 = 0
                    If bReg.GetNoDataMaskVal(0, iRun1, iRun2) = 1 Then
                        ' At column 0 the cell's own column (rows r - 1, r and r + 1) stands in
                        ' for the missing left column.
                        If bReg.GetNoDataMaskVal(0, iRun1 + 1, iRun2 - 1) <> 0 Then
                            If bReg.GetNoDataMaskVal(0, iRun1 + 1, iRun2) = 0 OrElse _
                                bReg.GetNoDataMaskVal(0, iRun1 + 1, iRun2 + 1) = 0 OrElse _
                                bReg.GetNoDataMaskVal(0, iRun1, iRun2 + 1) = 0 OrElse _
                                bReg.GetNoDataMaskVal(0, iRun1, iRun2 - 1) = 0 Then
                                pxRow(iRun1, iRun2) = iOut
                            Else
                                'Calculate
                                pxRow(iRun1, iRun2) = System.Math.Atan(((((bReg.GetVal(0, iRun1 + 1, iRun2 - 1) + (2 * bReg.GetVal(0, iRun1 + 1, iRun2)) + bReg.GetVal(0, iRun1 + 1, iRun2 + 1)) - (bReg.GetVal(0, iRun1, iRun2 - 1) + (2 * bReg.GetVal(0, iRun1, iRun2)) + bReg.GetVal(0, iRun1, iRun2 + 1))) / dCellX) ^ 2 + (((bReg.GetVal(0, iRun1, iRun2 - 1) + (2 * bReg.GetVal(0, iRun1, iRun2 - 1)) + bReg.GetVal(0, iRun1 + 1, iRun2 - 1)) - (bReg.GetVal(0, iRun1, iRun2 + 1) + (2 * bReg.GetVal(0, iRun1, iRun2 + 1)) + bReg.GetVal(0, iRun1 + 1, iRun2 + 1))) / dCellX) ^ 2) ^ 0.5) * dRadToDeg
                            End If
                        Else
                            pxRow(iRun1, iRun2) = iOut
                        End If
                    Else
                        pxRow(iRun1, iRun2) = iOut
                    End If

                    ' Full 3x3 case: on a plane rising 1 unit per metre eastward with 10 m cells,
                    ' the right column sum minus the left is 20 + 40 + 20 = 80; 80 / 80 = 1, the
                    ' north-south term is 0, and Atan(1) gives 45 degrees.
                    For iRun1 = 1 To iRunCols - 2
                        If bReg.GetNoDataMaskVal(0, iRun1, iRun2) = 1 Then
                            If bReg.GetNoDataMaskVal(0, iRun1 + 1, iRun2 - 1) = 0 OrElse _
                                bReg.GetNoDataMaskVal(0, iRun1 + 1, iRun2) = 0 OrElse _
                                bReg.GetNoDataMaskVal(0, iRun1 + 1, iRun2 + 1) = 0 OrElse _
                                bReg.GetNoDataMaskVal(0, iRun1, iRun2 + 1) = 0 OrElse _
                                bReg.GetNoDataMaskVal(0, iRun1 - 1, iRun2 + 1) = 0 OrElse _
                                bReg.GetNoDataMaskVal(0, iRun1 - 1, iRun2) = 0 OrElse _
                                bReg.GetNoDataMaskVal(0, iRun1 - 1, iRun2 - 1) = 0 OrElse _
                                bReg.GetNoDataMaskVal(0, iRun1, iRun2 - 1) = 0 Then
                                pxRow(iRun1, iRun2) = iOut
                            Else
                                'Calculate
                                pxRow(iRun1, iRun2) = System.Math.Atan(((((bReg.GetVal(0, iRun1 + 1, iRun2 - 1) + (2 * bReg.GetVal(0, iRun1 + 1, iRun2)) + bReg.GetVal(0, iRun1 + 1, iRun2 + 1)) - (bReg.GetVal(0, iRun1 - 1, iRun2 - 1) + (2 * bReg.GetVal(0, iRun1 - 1, iRun2)) + bReg.GetVal(0, iRun1 - 1, iRun2 + 1))) / dCellX) ^ 2 + (((bReg.GetVal(0, iRun1 - 1, iRun2 - 1) + (2 * bReg.GetVal(0, iRun1, iRun2 - 1)) + bReg.GetVal(0, iRun1 + 1, iRun2 - 1)) - (bReg.GetVal(0, iRun1 - 1, iRun2 + 1) + (2 * bReg.GetVal(0, iRun1, iRun2 + 1)) + bReg.GetVal(0, iRun1 + 1, iRun2 + 1))) / dCellX) ^ 2) ^ 0.5) * dRadToDeg
                            End If
                        Else
                            pxRow(iRun1, iRun2) = iOut
                        End If
                    Next

                    'Last Col
                    iRun1 = iRunCols - 1
                    ' At the last column the cell's own column stands in for the missing right
                    ' column.
                    If bReg.GetNoDataMaskVal(0, iRun1, iRun2) = 1 Then
                        If bReg.GetNoDataMaskVal(0, iRun1, iRun2 + 1) <> 0 Then
                            If bReg.GetNoDataMaskVal(0, iRun1 - 1, iRun2 + 1) = 0 OrElse _
                                bReg.GetNoDataMaskVal(0, iRun1 - 1, iRun2) = 0 OrElse _
                                bReg.GetNoDataMaskVal(0, iRun1 - 1, iRun2 - 1) = 0 OrElse _
                                bReg.GetNoDataMaskVal(0, iRun1, iRun2 - 1) = 0 Then
                                pxRow(iRun1, iRun2) = iOut
                            Else
                                'Calculate
                                pxRow(iRun1, iRun2) = System.Math.Atan(((((bReg.GetVal(0, iRun1, iRun2 - 1) + (2 * bReg.GetVal(0, iRun1, iRun2)) + bReg.GetVal(0, iRun1, iRun2 + 1)) - (bReg.GetVal(0, iRun1 - 1, iRun2 - 1) + (2 * bReg.GetVal(0, iRun1 - 1, iRun2)) + bReg.GetVal(0, iRun1 - 1, iRun2 + 1))) / dCellX) ^ 2 + (((bReg.GetVal(0, iRun1 - 1, iRun2 - 1) + (2 * bReg.GetVal(0, iRun1, iRun2 - 1)) + bReg.GetVal(0, iRun1, iRun2 - 1)) - (bReg.GetVal(0, iRun1 - 1, iRun2 + 1) + (2 * bReg.GetVal(0, iRun1, iRun2 + 1)) + bReg.GetVal(0, iRun1, iRun2 + 1))) / dCellX) ^ 2) ^ 0.5) * dRadToDeg
                            End If
                        Else
                            pxRow(iRun1, iRun2) = iOut
                        End If
                    Else
                        pxRow(iRun1, iRun2) = iOut
                    End If

                    ' Lets the UI process pending messages once per row during the long loop.
                    System.Windows.Forms.Application.DoEvents()
                Next

                'Last Row
                If iRow = RR.ReaderWindowCount - 1 Then
                    'Init
                    ReDim pxUp(iRunCols - 1)
                    ' For the last window the row below the window's last row is that row itself,
                    ' rebuilt from the block after ReDim clears the old values; for other windows
                    ' the Else branch instead calls RR.ReadOneRow with pxUp, bNoDat and the
                    ' absolute index (iRow + 1) * iRunRows, for example 256 for window 0 of
                    ' 256-row windows.
                    ReDim bNoDat(iRunCols - 1)

                    For iRun1 = 0 To iRunCols - 1
                        iRun2 = iRunRows - 1
                        If bReg.GetNoDataMaskVal(0, iRun1, iRun2) = 0 Then
                            bNoDat(iRun1) = True
                        Else
                            pxUp(iRun1) = bReg.GetVal(0, iRun1, iRun2)
                        End If
                    Next
                Else
                    'Read one more row
                    RR.ReadOneRow(pxUp, bNoDat, (iRow + 1) * iRunRows)
                End If

                'First Col
                iRun1 = 0
                ' iRun2 here is iRunRows - 1, either set by the loop just above or left by the
                ' middle-row For loop, which exits one past its limit; this last row takes its
                ' lower neighbours from pxUp.
                If bReg.GetNoDataMaskVal(0, iRun1, iRun2) = 1 Then
                    If bReg.GetNoDataMaskVal(0, iRun1 + 1, iRun2 - 1) <> 0 Then
                        If bReg.GetNoDataMaskVal(0, iRun1 + 1, iRun2) = 0 OrElse _
                            bNoDat(iRun1 + 1) = True OrElse _
                            bNoDat(iRun1) = True OrElse _
                            bReg.GetNoDataMaskVal(0, iRun1, iRun2 - 1) = 0 Then
                            pxRow(iRun1, iRun2) = iOut
                        Else
                            'Calculate
                            pxRow(iRun1, iRun2) = System.Math.Atan(((((bReg.GetVal(0, iRun1 + 1, iRun2 - 1) + (2 * bReg.GetVal(0, iRun1 + 1, iRun2)) + pxUp(iRun1 + 1)) - (bReg.GetVal(0, iRun1, iRun2 - 1) + (2 * bReg.GetVal(0, iRun1, iRun2)) + pxUp(iRun1))) / dCellX) ^ 2 + (((bReg.GetVal(0, iRun1, iRun2 - 1) + (2 * bReg.GetVal(0, iRun1, iRun2 - 1)) + bReg.GetVal(0, iRun1 + 1, iRun2 - 1)) - (pxUp(iRun1) + (2 * pxUp(iRun1)) + pxUp(iRun1 + 1))) / dCellX) ^ 2) ^ 0.5) * dRadToDeg
                        End If
                    Else
                        pxRow(iRun1, iRun2) = iOut
                    End If
                Else
                    pxRow(iRun1, iRun2) = iOut
                End If

                ' Interior cells of the last row take their upper neighbours from window row r - 1
                ' and their lower ones from pxUp.
                For iRun1 = 1 To iRunCols - 2
                    If bReg.GetNoDataMaskVal(0, iRun1, iRun2) = 1 Then
                        If bReg.GetNoDataMaskVal(0, iRun1 + 1, iRun2 - 1) = 0 OrElse _
                            bReg.GetNoDataMaskVal(0, iRun1 + 1, iRun2) = 0 OrElse _
                            bNoDat(iRun1 + 1) = True OrElse _
                            bNoDat(iRun1) = True OrElse _
                            bNoDat(iRun1 - 1) = True OrElse _
                            bReg.GetNoDataMaskVal(0, iRun1 - 1, iRun2) = 0 OrElse _
                            bReg.GetNoDataMaskVal(0, iRun1 - 1, iRun2 - 1) = 0 OrElse _
                            bReg.GetNoDataMaskVal(0, iRun1, iRun2 - 1) = 0 Then
                            pxRow(iRun1, iRun2) = iOut
                        Else
                            'Calculate
                            pxRow(iRun1, iRun2) = System.Math.Atan(((((bReg.GetVal(0, iRun1 + 1, iRun2 - 1) + (2 * bReg.GetVal(0, iRun1 + 1, iRun2)) + pxUp(iRun1 + 1)) - (bReg.GetVal(0, iRun1 - 1, iRun2 - 1) + (2 * bReg.GetVal(0, iRun1 - 1, iRun2)) + pxUp(iRun1 - 1))) / dCellX) ^ 2 + (((bReg.GetVal(0, iRun1 - 1, iRun2 - 1) + (2 * bReg.GetVal(0, iRun1, iRun2 - 1)) + bReg.GetVal(0, iRun1 + 1, iRun2 - 1)) - (pxUp(iRun1 - 1) + (2 * pxUp(iRun1)) + pxUp(iRun1 + 1))) / dCellX) ^ 2) ^ 0.5) * dRadToDeg
                        End If
                    Else
                        pxRow(iRun1, iRun2) = iOut
                    End If
                Next

                'Last Col
                iRun1 = iRunCols - 1
                ' At the last column the cell's own column stands in for the missing right column,
                ' with pxUp giving its lower neighbours.
                If bReg.GetNoDataMaskVal(0, iRun1, iRun2) = 1 Then
                    If bNoDat(iRun1) = False Then
                        If bNoDat(iRun1 - 1) = True OrElse _
                            bReg.GetNoDataMaskVal(0, iRun1 - 1, iRun2) = 0 OrElse _
                            bReg.GetNoDataMaskVal(0, iRun1 - 1, iRun2 - 1) = 0 OrElse _
                            bReg.GetNoDataMaskVal(0, iRun1, iRun2 - 1) = 0 Then
                            pxRow(iRun1, iRun2) = iOut
                        Else
                            'Calculate
                            pxRow(iRun1, iRun2) = System.Math.Atan(((((bReg.GetVal(0, iRun1, iRun2 - 1) + (2 * bReg.GetVal(0, iRun1, iRun2)) + pxUp(iRun1)) - (bReg.GetVal(0, iRun1 - 1, iRun2 - 1) + (2 * bReg.GetVal(0, iRun1 - 1, iRun2)) + pxUp(iRun1 - 1))) / dCellX) ^ 2 + (((bReg.GetVal(0, iRun1 - 1, iRun2 - 1) + (2 * bReg.GetVal(0, iRun1, iRun2 - 1)) + bReg.GetVal(0, iRun1, iRun2 - 1)) - (pxUp(iRun1 - 1) + (2 * pxUp(iRun1)) + pxUp(iRun1))) / dCellX) ^ 2) ^ 0.5) * dRadToDeg
                        End If
                    Else
                        pxRow(iRun1, iRun2) = iOut
                    End If
                Else
                    pxRow(iRun1, iRun2) = iOut
                End If

                ' The buffer is refilled with this window's last row so that it becomes the upper
                ' neighbour row for the next window's first row; this must run after the last row
                ' is computed, because until now the buffer held the row below.
                If iRow <> RR.ReaderWindowCount - 1 Then
                    ReDim pxUp(iRunCols - 1)
                    ReDim bNoDat(iRunCols - 1)

                    For iRun1 = 0 To iRunCols - 1
                        iRun2 = iRunRows - 1
                        If bReg.GetNoDataMaskVal(0, iRun1, iRun2) = 0 Then
                            bNoDat(iRun1) = True
                        Else
                            pxUp(iRun1) = bReg.GetVal(0, iRun1, iRun2)
                        End If
                    Next
                End If

                ' Copies the filled array back into the block before it is written, since pxRow
                ' was taken from the block as a separate object.
                bRow.PixelData(0) = pxRow
                ' Each window is written within its own StartEditing/StopEditing pair.
                RW.StartEditing()
                RW.WriteWindowPixelBlock(bRow)
                RW.StopEditing()

            Next
            pxRow = Nothing

            ' The cancel flag is only checked after every window has been written; on cancel,
            ' statistics are skipped and the Finally block still runs.
            If G_CANCEL_ALL_PROCESSING Then GoTo CancelError

            ' Statistics and histogram are computed once, over the complete output.
            RW.ComputeStatsAndHistogram(False)

        Catch ex As System.Exception
            ' G_ERROR is a global flag that this method sets but never clears, so the return value
            ' also reflects failures already recorded in it.
            G_ERROR = True
            ' In debug mode the error is shown and the method then returns False; otherwise it is
            ' rethrown to the caller.
            If G_DEBUG Then
                ShowErrorMessage(ex)
            Else : Throw
            End If
        Finally
            pxRow = Nothing
            ' Only the blocks from the last window still referenced are released here.
            ReleaseCOMObject(bRow)
            ReleaseCOMObject(bReg)
            StatusMessage = ""
            ' Resets the progress display whether the run succeeded, failed or was cancelled.
            InformProgress(0)
        End Try

        ' Reached after a normal run or after a shown debug error.
        Return Not G_ERROR
' The cancel jump lands here and leaves without a Return, so the function yields the Boolean
' default, False.
CancelError:
        Exit Function
    End Function

End Class
End Namespace
