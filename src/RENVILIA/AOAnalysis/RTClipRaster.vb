' Clips a raster read through an RTRasterReader into new raster datasets written through an
' RTRasterWriter. It can clip to a feature class's combined extent, write one output per polygon,
' or clip to a geometry's envelope, and it can also gather the cell values inside a single
' polygon. Each clip snaps the requested bounds to the input grid, opens a writer of matching size
' and origin, and sets the reader's area of interest. It then walks the reader windows band by
' band, passing each window's pixels to the writer window with the same index. For polygon clips,
' the polygons are kept in aPolys, and CalculatePolygonOverLapWindow fills the shared bInsidePoly
' grid for each window; cells outside it or masked as NoData are written as NoData. SetInputRaster
' must come first, SetOutputRaster must precede ClipToFCI or ClipToEnvelope, and failure or
' cancellation also shows through the global G_ERROR and G_CANCEL_ALL_PROCESSING flags.
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Namespace RENVILIA.AOAnalysis
    ''' <summary>
    ''' A class for clipping rasters
    ''' </summary>
    Friend Class RTClipRaster
        Inherits BTProgressMonitor

        Private pRDS, pORDS As IRasterDataset
        Private pRBC As IRasterBandCollection
        Private pRP As IRasterProps
        Private pRB As IRasterBand

        ''' <summary>
        ''' Input raster source; every clip, the overlap calculation and GetPolygonCellValues read
        ''' grid geometry (extent, cell size, window bounds) and pixel blocks from it, and none of
        ''' them proceed while it is Nothing.
        ''' </summary>
        Private RR As RTRasterReader = Nothing
        ''' <summary>
        ''' Writer for the current output; ClipToFCI and ClipToEnvelope create one per call,
        ''' ClipByPolygons one per clipped feature, and each is released in Finally or as soon as
        ''' its feature is done.
        ''' </summary>
        Private RW As RTRasterWriter = Nothing
        ''' <summary>
        ''' Output path for ClipToFCI and ClipToEnvelope; a path containing "!" is treated as a
        ''' geodatabase target, one ending in .img or .tif as a file, and anything else as a folder.
        ''' </summary>
        Private sOut As String
        ''' <summary>
        ''' Polygons tested by CalculatePolygonOverLapWindow; entries may be Nothing or empty and
        ''' are then skipped.
        ''' </summary>
        Private aPolys() As IPolygon
        ''' <summary>
        ''' Cell-inside flags for the current reader window, indexed (column, row) to match the
        ''' pixel block calls; rebuilt for every window, so it is valid only for the window last
        ''' passed through CalculatePolygonOverLapWindow.
        ''' </summary>
        Private bInsidePoly(,) As Boolean
        Private bTestMembership As Boolean = False
        ''' <summary>
        ''' Pixel-centre coordinates gathered by the last GetPolygonCellValues call while
        ''' TestMembership is True; replaced by a new collection at the start of each such call.
        ''' </summary>
        Private TMCoords As UTCoordinateCollection
        Private bUseSel As Boolean = False

        Private sDir, sName As String

        Friend Sub New()
        End Sub

        ''' <summary>
        ''' Indicates if GetPolygonCellValues should record the pixel centres of the cells it reads
        ''' </summary>
        Friend Property TestMembership() As Boolean
            Get
                Return bTestMembership
            End Get
            Set(ByVal value As Boolean)
                bTestMembership = value
            End Set
        End Property

        ''' <summary>
        ''' When TestMembership is True, this will return a coordinate collection containing the pixel centres of all pixels inside/on the polygon in the last call to GetPolygonCellValues
        ''' </summary>
        Friend ReadOnly Property TestMembershipCoords() As UTCoordinateCollection
            Get
                ' The collection is hidden whenever the flag is off, even if an earlier call
                ' filled it.
                If bTestMembership Then
                    Return TMCoords
                Else
                    Return Nothing
                End If
            End Get
        End Property

        ''' <summary>
        ''' Sets the input raster - the raster source that will be clipped
        ''' </summary>
        ''' <param name="RasterReader">A RTRasterReader object</param>
        Friend Sub SetInputRaster(ByVal RasterReader As RTRasterReader)
            ' A Nothing argument is ignored, so a reader set earlier stays in place.
            If Not RasterReader Is Nothing Then
                RR = RasterReader
            End If
        End Sub

        ''' <summary>
        ''' Sets the output raster dataset name.  This method does not check if the file already exists!
        ''' </summary>
        ''' <param name="sFullPath">The full path of the output raster dataset</param>
        Friend Sub SetOutputRaster(ByVal sFullPath As String)
            ' The path is checked for an existing dataset only when ClipToFCI or ClipToEnvelope
            ' runs.
            sOut = sFullPath
        End Sub

        ''' <summary>
        ''' This method checks to see if the output raster datset already exists, and returns TRUE if it does
        ''' </summary>
        ''' <returns>A Boolean indicating the presence or absence of the output dataset</returns>
        Private Function DoesOutputAlreadyExist() As Boolean
            ' The test depends on the path form: a "!" marks a geodatabase path, which is never
            ' reported as existing; .img and .tif paths are checked as files; any other path is
            ' checked as a directory, the form a Grid dataset takes on disk.
            If sOut.IndexOf("!") > -1 Then
                '//GDB, don't test
            ElseIf sOut.EndsWith(".img") Or sOut.EndsWith(".tif") Then
                If System.IO.File.Exists(sOut) Then
                    Return True
                End If
            Else
                If System.IO.Directory.Exists(sOut) Then
                    Return True
                End If
            End If
            Return False
        End Function

        ''' <summary>
        ''' Clips a raster according to the extents of the specified feature class
        ''' </summary>
        ''' <param name="FCI">A UTFFeatureClassInterface object</param>
        ''' <param name="ClipToExtent">Specifies if the output raster should be clipped to just the extents of the polygon or at the polygon level (when possible).  Will be set to True whenever the feature class does not contain polygon features.</param>
        ''' <returns>A Boolean indicating success or failure</returns>
        Friend Function ClipToFCI(ByVal FCI As UTFeatureClassInterface, ByVal ClipToExtent As Boolean, Optional ByVal UseSelected As Boolean = False) As Boolean
            ' Both preconditions are checked before any writer is created, and both raise G_ERROR,
            ' so callers see the failure through the global flag as well as the result.
            If RR Is Nothing Then
                G_ERROR = True
                MsgLog.AddMessage("Could not obtain a reference to the input raster.", SEMessageType.mtError)
                Return False
            End If
            If DoesOutputAlreadyExist() Then
                G_ERROR = True
                MsgLog.AddMessage("The specified output raster dataset already exists.", SEMessageType.mtError)
                Return False
            End If
            Dim i, j, k, l, n, q As Integer
            Dim w, x, y, z As Double
            ' -999 is only a placeholder; bHasP makes the first valid feature overwrite it, so
            ' these values never enter the extent.
            w = -999.0 : x = -999.0 : y = -999.0 : z = -999.0
            Dim bHasP As Boolean = False
            Dim bIsPoly As Boolean = False
            i = 0 : j = 0 : k = 0 : l = 0
            ' For non-polygon input aPolys keeps a single Nothing entry, which the overlap step
            ' skips.
            ReDim aPolys(0)
            Dim bReturnValue As Boolean = False
            ' Only polygons can be tested cell by cell, so point or line feature classes always
            ' fall back to an extent clip.
            If FCI.FeatureClass.ShapeType <> esriGeometryType.esriGeometryPolygon Then ClipToExtent = True
            If FCI.FeatureClass.ShapeType = esriGeometryType.esriGeometryPolygon Then bIsPoly = True
            ' A new writer is made for each call and released in Finally.
            RW = New RTRasterWriter(MsgLog)
            Try
                Dim pFeat As IFeature
                Dim pFC As IFeatureCursor
                FCI.UseSelectedFeaturesOnly = UseSelected
                pFC = FCI.GetFeatureCursor(Nothing)
                ' One slot per counted feature; features whose shape is Nothing or empty still
                ' fill a slot and are skipped later.
                If bIsPoly Then ReDim aPolys(FCI.FeatureCount - 1)
                Dim iCount As Integer = 0
                pFeat = pFC.NextFeature
                While Not pFeat Is Nothing
                    ' Only features with a non-empty shape widen the union extent held in w
                    ' (xmin), x (xmax), y (ymin) and z (ymax).
                    If Not pFeat.Shape Is Nothing AndAlso Not pFeat.Shape.IsEmpty Then
                        If bHasP Then
                            If pFeat.Extent.XMin < w Then w = pFeat.Extent.XMin
                            If pFeat.Extent.XMax > x Then x = pFeat.Extent.XMax
                            If pFeat.Extent.YMin < y Then y = pFeat.Extent.YMin
                            If pFeat.Extent.YMax > z Then z = pFeat.Extent.YMax
                        Else
                            w = pFeat.Extent.XMin
                            x = pFeat.Extent.XMax
                            y = pFeat.Extent.YMin
                            z = pFeat.Extent.YMax
                            bHasP = True
                        End If
                    End If
                    If bIsPoly Then
                        ' ShapeCopy gives the array its own geometry, which matters because
                        ' CalculatePolygonOverLapWindow simplifies each polygon in place.
                        aPolys(iCount) = pFeat.ShapeCopy
                        iCount += 1
                    End If
                    ' Each feature COM object is released before the cursor moves on, and the
                    ' cursor itself once the loop ends.
                    ReleaseCOMObject(pFeat)
                    pFeat = pFC.NextFeature
                End While
                ReleaseCOMObject(pFC)

                ' With no valid shape there is no extent to clip to, so the call ends with
                ' ErrorCode 1000 and False without opening the output.
                If Not bHasP Then
                    MsgLog.AddMessage("No valid polygons were found. No extent defined.", SEMessageType.mtError)
                    ErrorCode = 1000
                    Return bReturnValue
                End If

                ' The union extent is clamped to the raster so the cell indices below cannot fall
                ' outside it.
                If w < RR.XMin Then w = RR.XMin
                If x > RR.XMax Then x = RR.XMax
                If y < RR.YMin Then y = RR.YMin
                If z > RR.YMax Then z = RR.YMax

                ' Left and top use floor, right and bottom use ceiling minus one, so every cell
                ' the extent touches is kept. Example: with XMin 100 and cell size 10, w = 123 and
                ' x = 167 give i = 2 and j = 6, which is five columns.
                i = Int((w - RR.XMin) / RR.CellSizeX) 'left
                j = System.Math.Ceiling((x - RR.XMin) / RR.CellSizeX) - 1 'right (inclusive)
                k = Int((RR.YMax - z) / RR.CellSizeY) 'top
                l = System.Math.Ceiling((RR.YMax - y) / RR.CellSizeY) - 1 'bottom (inclusive)
                ' The extent is snapped back onto cell edges so the output grid lines up with the
                ' input: w and x above become 120 and 170, and with YMax 500, z = 478 and y = 431,
                ' k = 2 and l = 6, giving z = 480, y = 430 and q = 5 rows.
                w = RR.XMin + i * RR.CellSizeX
                x = RR.XMin + (j + 1) * RR.CellSizeX
                y = RR.YMax - (l + 1) * RR.CellSizeY
                z = RR.YMax - k * RR.CellSizeY
                q = l - k + 1 'rows
                n = j - i + 1 'columns

                ' The output takes the input's pixel type, band count, cell size and spatial
                ' reference, with its lower-left corner at the snapped (w, y).
                RW.OpenRasterDataset(sOut, RR.PixelType, RR.BandCount, RR.CellSizeX, RR.CellSizeY, q, n, w, y, RR.GetSpatialReference)
                ' Opening failures show up in G_ERROR, so the flag is checked before any pixels
                ' are moved.
                If G_ERROR Then Return False
                RW.SetNodataValue = RR.NoDataValue


                ' The reader windows now cover only columns i..j and rows k..l, and the writer
                ' window with the same index matches each reader window, so blocks can be passed
                ' across directly.
                RR.SetAreaOfInterest(i, j, k, l)
                Dim pPBr As IPixelBlock3 = Nothing
                Dim pPBw As IPixelBlock3 = Nothing
                Dim pPS As Object
                ' Extent clip: whole pixel arrays are copied per window, so source NoData cells
                ' keep their values and are still marked by the writer's NoData value, which was
                ' set equal to the reader's.
                If ClipToExtent Then
                    Dim bd As Integer
                    For bd = 0 To RR.BandCount - 1
                        Me.StatusMessage = "Clipping band " & (bd + 1) & "..."
                        Me.InformProgress(0)
                        RR.BandIndex = bd
                        RW.BandIndex = bd
                        Dim m As Integer
                        For m = 0 To RR.ReaderWindowCount - 1
                            ' With several bands, progress advances per band; with one band, it
                            ' advances per window.
                            If RR.BandCount > 1 Then
                                Me.InformProgress(Int(((bd + 1) * 100) / RR.BandCount))
                            Else
                                Me.InformProgress(Int((m * 100) / RR.ReaderWindowCount))
                            End If
                            pPBr = RR.GetReaderWindow(m, False)
                            pPBw = RW.GetWriterWindow(m, False)
                            pPS = pPBr.PixelData(0)
                            pPBw.PixelData(0) = pPS
                            ' DoEvents lets the interface repaint and respond between windows
                            ' during long clips.
                            System.Windows.Forms.Application.DoEvents()
                            RW.WriteWindowPixelBlock(pPBw)
                        Next
                        ' Statistics and histogram are computed once all of a band's windows are
                        ' written.
                        RW.ComputeStatsAndHistogram(False)
                    Next
                    pPS = Nothing
                Else
                    ' Polygon clip: windows form the outer loop and bands the inner one, so the
                    ' inside grid, which does not depend on the band, is built once per window.
                    Dim cr As Integer = RR.ReaderWindowCount * RR.BandCount + 1
                    Dim crt As Integer = 0
                    Me.StatusMessage = "Clipping... "
                    Dim s, u, v, t As Integer
                    Dim bCalcPolyOverlap As Boolean
                    For v = 0 To RR.ReaderWindowCount - 1
                        crt += 1
                        Me.InformProgress(Int((crt * 100) / cr))
                        bCalcPolyOverlap = True
                        For t = 0 To RR.BandCount - 1
                            RR.BandIndex = t
                            RW.BandIndex = t
                            ' The NoData value is set again for each band before that band's
                            ' writer window is requested.
                            RW.SetNodataValue = RR.NoDataValue
                            pPBr = RR.GetReaderWindow(v, False)
                            pPBw = RW.GetWriterWindow(v, False)
                            ' The writer's own pixel array is used as the target, and every cell
                            ' of it is overwritten below.
                            pPS = pPBw.PixelData(0)
                            If bCalcPolyOverlap Then
                                ' Called after GetReaderWindow for this window because it reads
                                ' the window bounds and sizes from RR.
                                CalculatePolygonOverLapWindow()
                                ' This Exit For leaves only the band loop; the check after that
                                ' loop also stops the window loop.
                                If G_CANCEL_ALL_PROCESSING Then Exit For
                                bCalcPolyOverlap = False
                            End If
                            For u = 0 To RR.ReaderWindowSizeRows - 1
                                For s = 0 To RR.ReaderWindowSizeColumns - 1
                                    ' A cell keeps its source value only when the mask marks it as
                                    ' valid (nonzero) and its centre lies inside a polygon;
                                    ' otherwise it becomes NoData.
                                    If pPBr.GetNoDataMaskVal(0, s, u) = 0 Or bInsidePoly(s, u) = False Then
                                        pPS(s, u) = RW.NoDataValue
                                    Else 'in polygon
                                        pPS(s, u) = pPBr.GetVal(0, s, u)
                                    End If
                                Next

                                System.Windows.Forms.Application.DoEvents()
                            Next
                            pPBw.PixelData(0) = pPS
                            RW.WriteWindowPixelBlock(pPBw)
                        Next
                        If G_CANCEL_ALL_PROCESSING Then Exit For
                    Next
                    pPS = Nothing
                    ' Statistics are computed once, after all bands and windows are written.
                    RW.ComputeStatsAndHistogram(True)
                End If
                bReturnValue = True
            Catch eErr As Exception
                G_ERROR = True
                If G_DEBUG Then
                    ShowErrorMessage(eErr)
                Else
                    Throw
                End If
            Finally
                Me.StatusMessage = ""
                Me.InformProgress(0)
                ' The writer's COM objects are released on every exit path inside the Try,
                ' including the early returns.
                If Not RW Is Nothing Then
                    RW.ReleaseCOMObjects()
                End If
            End Try
            Return bReturnValue
        End Function

        ''' <summary>
        ''' Clips a raster according to the polygons within the specified feature class so that one file is created for each polygon
        ''' </summary>
        ''' <param name="FCI">The feature class used to clip the raster</param>
        ''' <param name="sUIDField">The name of the field containing a unique id for each feature</param>
        ''' <param name="sOutFolder">The folder to which the output raster datasets should be written</param>
        ''' <param name="sPrefix">A string prefix</param>
        ''' <param name="sFormat">The data format for the output raster datasets</param>
        ''' <returns>A Boolean indicating success or failure</returns>
        Friend Function ClipByPolygons(ByVal FCI As UTFeatureClassInterface, ByVal sUIDField As String, ByVal sOutFolder As String, ByVal sPrefix As String, ByVal sFormat As String) As Boolean
            ' Unlike ClipToFCI, this method needs no SetOutputRaster call, because every output
            ' name is built from sOutFolder, sPrefix and the feature's unique ID.
            If RR Is Nothing Then
                MsgLog.AddMessage("Could not obtain a reference to the input raster.", SEMessageType.mtError)
                G_ERROR = True
                Return False
            End If

            Dim i, j, k, l, m As Integer
            Dim w, x, y, z As Double
            Dim pFeat As IFeature = Nothing
            Dim pFC As IFeatureCursor = Nothing
            Dim UIDIndex As Integer
            Dim row As Integer
            Dim col As Integer
            Dim nRows As Integer
            Dim nCols As Integer
            Dim sDataFmtExt As String = ""
            Dim sOutName As String = ""
            Dim sTooLongNonGDB As String = ""
            Dim lNumFeat As Integer
            Dim lFeatCount As Integer
            w = -999 : x = -999 : y = -999 : z = -999 'extent of entire dataset
            i = 0 : j = 0 : k = 0 : l = 0 'row/col extent
            Dim pPBr As IPixelBlock3 = Nothing
            Dim pPBw As IPixelBlock3 = Nothing
            Dim pPS As Object

            ' Only TIFF and IMAGINE get an extension; any other format string leaves the name
            ' bare, and the name checks below then treat it as a Grid folder.
            Select Case sFormat.ToUpper
                Case "TIFF", "TIF" : sDataFmtExt = ".tif"
                Case "IMG", "IMAGINE" : sDataFmtExt = ".img"
                Case Else
                    sDataFmtExt = ""
            End Select


            Try
                ' RW is cleared so that Finally only releases a writer opened for a feature still
                ' in progress.
                RW = Nothing

                UIDIndex = FCI.FeatureClass.FindField(sUIDField)
                ' FindField returns -1 for a missing field, and the method then ends before any
                ' cursor is opened.
                If UIDIndex = -1 Then
                    MsgLog.AddMessage("Could not find the specified unique ID field.", SEMessageType.mtError)
                    G_ERROR = True
                    Return False
                End If

                pFC = FCI.GetFeatureCursor(Nothing)

                pFeat = pFC.NextFeature
                ' Progress is the share of features visited so far, counted whether or not they
                ' produce an output.
                lNumFeat = FCI.FeatureCount
                lFeatCount = 0
                Do While Not pFeat Is Nothing

                    lFeatCount += 1

                    Me.StatusMessage = "Clipping... "
                    Me.InformProgress(Int((lFeatCount * 100) / lNumFeat))
                    If Not pFeat.Shape Is Nothing AndAlso Not pFeat.Shape.IsEmpty Then
                        w = pFeat.Extent.XMin
                        x = pFeat.Extent.XMax
                        y = pFeat.Extent.YMin
                        z = pFeat.Extent.YMax

                        ' Features whose extent does not overlap the raster are skipped without
                        ' output or message.
                        If w < RR.XMax AndAlso x > RR.XMin AndAlso y < RR.YMax AndAlso z > RR.YMin Then
                            If w < RR.XMin Then w = RR.XMin
                            If x > RR.XMax Then x = RR.XMax
                            If y < RR.YMin Then y = RR.YMin
                            If z > RR.YMax Then z = RR.YMax

                            ' Cell bounds are worked out as in ClipToFCI, and then j and l are
                            ' held to the raster's last column and row.
                            i = Int((w - RR.XMin) / RR.CellSizeX) 'left
                            j = System.Math.Ceiling((x - RR.XMin) / RR.CellSizeX) - 1 'right (inclusive)
                            k = Int((RR.YMax - z) / RR.CellSizeY) 'top
                            l = System.Math.Ceiling((RR.YMax - y) / RR.CellSizeY) - 1 'bottom (inclusive)
                            ' A last column or row that rounding puts past the raster's edge is
                            ' stepped back.
                            If j > RR.Columns - 1 Then j = RR.Columns - 1
                            If l > RR.Rows - 1 Then l = RR.Rows - 1
                            w = RR.XMin + i * RR.CellSizeX
                            x = RR.XMin + (j + 1) * RR.CellSizeX
                            y = RR.YMax - (l + 1) * RR.CellSizeY
                            z = RR.YMax - k * RR.CellSizeY
                            nRows = l - k + 1 'rows
                            nCols = j - i + 1 'columns

                            ' A fresh writer is made for each clipped feature and released once
                            ' that feature's output is written.
                            RW = New RTRasterWriter(MsgLog)


                            'set the datafmt
                            sOutName = sOutFolder & "\" & sPrefix & pFeat.Value(UIDIndex) & sDataFmtExt
                            'handle the data format issue if not in GDB
                            Select Case sFormat.ToUpper
                                ' For file formats the built name is checked as a file; for
                                ' example, prefix r_, ID 12 and TIFF give r_12.tif in the output
                                ' folder. A repeated ID stops the whole run.
                                Case "TIFF", "TIF", "IMG", "IMAGINE"
                                    If System.IO.File.Exists(sOutName) Then
                                        MsgLog.AddMessage("name conflict detected - a raster of this name already exists (check that the unique ID field really is unique)", SEMessageType.mtError)
                                        G_ERROR = True
                                        Return False
                                    End If
                                Case Else
                                    sTooLongNonGDB = sPrefix & pFeat.Value(UIDIndex) & sDataFmtExt
                                    ' The Grid length limit counts only prefix and ID, since no
                                    ' extension is added: prefix clip_ with ID 123456789 gives 14
                                    ' characters and passes, while one more digit fails.
                                    If sTooLongNonGDB.Length > 14 Then
                                        MsgLog.AddMessage("name conflict detected - the output name is longer than 14 characters, which is not supported for the Grid format", SEMessageType.mtError)
                                        G_ERROR = True
                                        Return False
                                    End If
                                    ' Grid datasets are folders, so an existing one is detected
                                    ' with Directory.Exists.
                                    If System.IO.Directory.Exists(sOutName) Then
                                        MsgLog.AddMessage("name conflict detected - a raster of this name already exists (check that the unique ID field really is unique)", SEMessageType.mtError)
                                        G_ERROR = True
                                        Return False
                                    End If
                            End Select
                            ' Each output covers only the feature's clamped, snapped extent.
                            RW.OpenRasterDataset(sOutName, RR.PixelType, RR.BandCount, RR.CellSizeX, RR.CellSizeY, nRows, nCols, w, y, RR.GetSpatialReference)
                            If G_ERROR Then Return False
                            RW.SetNodataValue = RR.NoDataValue

                            ' The reader's area of interest is reset for every feature, so window
                            ' counts and bounds follow that feature.
                            RR.SetAreaOfInterest(i, j, k, l)

                            ' aPolys holds just the current feature, so the overlap grid tests
                            ' only this polygon.
                            ReDim aPolys(0)
                            aPolys(0) = pFeat.ShapeCopy

                            Dim cr As Integer = RR.ReaderWindowCount * RR.BandCount + 1
                            Dim bCalcPolyOverlap As Boolean
                            For m = 0 To RR.ReaderWindowCount - 1
                                bCalcPolyOverlap = True
                                ' Here the band loop runs on the variable named row; inside it,
                                ' col runs over window rows and nRows over window columns, so
                                ' nRows stops holding the output row count.
                                For row = 0 To RR.BandCount - 1
                                    RR.BandIndex = row
                                    RW.BandIndex = row
                                    RW.SetNodataValue = RR.NoDataValue
                                    pPBr = RR.GetReaderWindow(m, False)
                                    pPBw = RW.GetWriterWindow(m, False)
                                    pPS = pPBw.PixelData(0)
                                    If bCalcPolyOverlap Then
                                        CalculatePolygonOverLapWindow()
                                        If G_CANCEL_ALL_PROCESSING Then Exit For
                                        bCalcPolyOverlap = False
                                    End If
                                    For col = 0 To RR.ReaderWindowSizeRows - 1
                                        For nRows = 0 To RR.ReaderWindowSizeColumns - 1
                                            ' Same keep-or-NoData rule as in ClipToFCI, with nRows
                                            ' as the column index and col as the row index.
                                            If pPBr.GetNoDataMaskVal(0, nRows, col) = 0 Or bInsidePoly(nRows, col) = False Then
                                                pPS(nRows, col) = RW.NoDataValue
                                            Else
                                                pPS(nRows, col) = pPBr.GetVal(0, nRows, col)
                                            End If
                                        Next
                                    Next
                                    pPBw.PixelData(0) = pPS
                                    System.Windows.Forms.Application.DoEvents()
                                    RW.WriteWindowPixelBlock(pPBw)
                                Next
                                If G_CANCEL_ALL_PROCESSING Then Exit For
                            Next
                            pPS = Nothing
                            RW.ComputeStatsAndHistogram(True)

                            ' Releasing and clearing RW here means Finally only touches a writer
                            ' left open by an error or an early return.
                            RW.ReleaseCOMObjects()
                            RW = Nothing
                        End If
                    End If

                    ' An error or cancellation stops the feature loop; outputs already written
                    ' stay on disk.
                    If G_ERROR Then Exit Do
                    If G_CANCEL_ALL_PROCESSING Then Exit Do
                    ReleaseCOMObject(pFeat)
                    pFeat = pFC.NextFeature
                    System.Windows.Forms.Application.DoEvents()
                Loop
                ReleaseCOMObject(pFC)
                pFC = Nothing
            Catch eErr As Exception
                G_ERROR = True
                If G_DEBUG Then
                    ShowErrorMessage(eErr)
                Else
                    Throw
                End If
            Finally
                Me.StatusMessage = ""
                Me.InformProgress(0)
                ' The feature and cursor are released again here to cover exits from inside the
                ' loop.
                ReleaseCOMObject(pFeat)
                ReleaseCOMObject(pFC)
                If Not RW Is Nothing Then
                    RW.ReleaseCOMObjects()
                    RW = Nothing
                End If
            End Try

            ' The result is read from the global flags, so a cancellation also yields False.
            If G_ERROR Or G_CANCEL_ALL_PROCESSING Then Return False
            Return True
        End Function

        ''' <summary>
        ''' Marks in bInsidePoly every cell of the current reader window whose centre lies inside
        ''' any polygon in aPolys. For each polygon, it visits only the rows its envelope covers and
        ''' builds a horizontal polyline from the first to the last cell centre of each row. It
        ''' intersects that line with the polygon and turns each resulting segment into a range of
        ''' columns. Flags accumulate across polygons, so overlapping polygons mark the same cells.
        ''' It relies on RR's window bounds, so callers fetch the window first.
        ''' </summary>
        Private Sub CalculatePolygonOverLapWindow()
            Dim x, y, r1, r2, c1, c2 As Integer
            Dim bFullRow As Boolean
            Dim pL As IPoint
            Dim pGC As IGeometryCollection
            Dim pPL As IPolyline
            Dim pC As ICurve
            Dim r, c As Integer
            Dim pRO As IRelationalOperator
            Dim pTO As ITopologicalOperator
            Dim p2 As IPoint
            Dim minx, maxx, miny, maxy As Double

            Try

                ' Window bounds in map units: row y has its centre at maxy - (y + 0.5) *
                ' CellSizeY, and column x has its centre at minx + (x + 0.5) * CellSizeX.
                minx = RR.WindowXMin
                maxx = RR.WindowXMax
                miny = RR.WindowYMin
                maxy = RR.WindowYMax

                bFullRow = False

                ' ReDim without Preserve clears every flag to False for the new window.
                ReDim bInsidePoly(RR.ReaderWindowSizeColumns - 1, RR.ReaderWindowSizeRows - 1)
                pL = New PointClass
                p2 = New PointClass

                pPL = New Polyline

                'screen
                For c = 0 To aPolys.GetUpperBound(0)
                    If Not aPolys(c) Is Nothing Then
                        If Not aPolys(c).IsEmpty Then
                            bFullRow = False
                            ' Simplifying first gives the topological operator a well-formed
                            ' polygon to intersect with.
                            aPolys(c).SimplifyPreserveFromTo()
                            ' Row range from the envelope: the first row whose centre is at or
                            ' below YMax and the last whose centre is at or above YMin. Example:
                            ' maxy 500, cell 10 and YMax 478 give r1 = Int(2.2 + 0.5) = 2 (centre
                            ' 475); YMin 431 gives r2 = Int(6.9 + 0.5) - 1 = 6 (centre 435). The
                            ' tiny offset keeps a centre lying exactly on YMax.
                            r1 = Int((maxy - aPolys(c).Envelope.YMax) / RR.CellSizeY + 0.5 - 0.000001)
                            r2 = Int((maxy - aPolys(c).Envelope.YMin) / RR.CellSizeY + 0.5) - 1
                            ' The envelope can reach past the window, so the range is clamped; if
                            ' the polygon lies wholly above or below the window, r1 ends up past
                            ' r2 and no row is visited.
                            If r1 < 0 Then r1 = 0
                            If r2 > RR.ReaderWindowSizeRows - 1 Then r2 = RR.ReaderWindowSizeRows - 1
                            pTO = aPolys(c)
                            pL.X = minx + 0.5 * RR.CellSizeX
                            p2.X = maxx - 0.5 * RR.CellSizeX
                            ' A one-column window has equal end points and thus no line to
                            ' intersect, so that case tests the single cell centre with Contains
                            ' instead.
                            If pL.X = p2.X Then bFullRow = True
                            For y = r1 To r2
                                If bFullRow Then
                                    pL.Y = maxy - y * RR.CellSizeY - 0.5 * RR.CellSizeY
                                    pRO = aPolys(c)
                                    If pRO.Contains(pL) Then bInsidePoly(x, y) = True
                                Else
                                    pL.Y = maxy - y * RR.CellSizeY - 0.5 * RR.CellSizeY
                                    p2.Y = pL.Y
                                    pPL.FromPoint = pL
                                    pPL.ToPoint = p2
                                    ' A one-dimensional intersection returns the parts of the
                                    ' centre line inside the polygon, which are several segments
                                    ' when the polygon crosses the row more than once.
                                    pGC = pTO.Intersect(pPL, esriGeometryDimension.esriGeometry1Dimension)
                                    If pGC.GeometryCount > 0 Then
                                        For r = 0 To pGC.GeometryCount - 1
                                            If Not pGC.Geometry(r).IsEmpty Then
                                                pC = pGC.Geometry(r)
                                                If pC.Length > 0 Then
                                                    ' A segment as long as the whole line spans from the
                                                    ' first to the last centre, so every column is set.
                                                    If pC.Length = pPL.Length Then 'full row
                                                        For x = 0 To RR.ReaderWindowSizeColumns - 1
                                                            bInsidePoly(x, y) = True
                                                        Next
                                                    Else
                                                        ' Each segment end becomes a column bound covering
                                                        ' the centres inside it. Example: minx 0, cell 10
                                                        ' and a segment from 23 to 57 give c1 = Truncate(2.3
                                                        ' + 0.5) = 2 and c2 = Truncate(5.7 + 0.5) - 1 = 5,
                                                        ' so centres 25 to 55 are kept. The tiny offsets
                                                        ' keep a centre lying exactly on a segment end.
                                                        c1 = Int(Math.Truncate((pC.FromPoint.X - minx) / RR.CellSizeX + 0.5 - 0.000001))
                                                        c2 = Int(Math.Truncate((pC.ToPoint.X - minx) / RR.CellSizeX + 0.5 + 0.000001) - 1)
                                                        For x = c1 To c2
                                                            bInsidePoly(x, y) = True
                                                        Next
                                                    End If
                                                End If
                                            End If
                                        Next
                                    End If
                                End If
                                ' DoEvents after each row keeps the interface responsive while
                                ' large polygons are processed.
                                System.Windows.Forms.Application.DoEvents()
                            Next
                        End If
                    End If
                    System.Windows.Forms.Application.DoEvents()
                    ' Cancellation leaves the grid partly filled; ClipToFCI and ClipByPolygons
                    ' test the same flag straight after the call.
                    If G_CANCEL_ALL_PROCESSING Then Exit Sub
                Next
            Catch eErr As Exception
                G_ERROR = True
                If G_DEBUG Then
                    ShowErrorMessage(eErr)
                Else
                    Throw
                End If
            End Try
        End Sub

        ''' <summary>
        ''' Returns an array of type double which contains all of the cell values covered by the specified polygon in the raster.  If testmembership is used, the centres of these cells will be added to a coordinate collection (this is used as a test only).
        ''' </summary>
        ''' <param name="pPoly">The polygon to use for clipping</param>
        ''' <param name="Band">The band number to use (values above 0 set the band of the input raster)</param>
        ''' <returns>An array containing the cell values, or NULL if the input raster has not been set</returns>
        Friend Function GetPolygonCellValues(ByVal pPoly As IPolygon, Optional ByVal Band As Integer = 0) As Double()
            ' Without a reader the method returns Nothing rather than an empty array, so callers
            ' must test for Nothing.
            If RR Is Nothing Then
                MsgLog.AddMessage("Could not obtain a reference to the input raster.", SEMessageType.mtError)
                Return Nothing
            End If
            Dim i, j, m, n As Integer
            Dim pPBr As IPixelBlock3 = Nothing
            Dim d() As Double = Nothing
            ' A new collection is created on each call, so TestMembershipCoords reflects only the
            ' latest polygon.
            If bTestMembership Then TMCoords = New UTCoordinateCollection(False, 1000)
            Try
                ' Band 0, the default, leaves the reader on whatever band it was last set to.
                If Band > 0 Then
                    RR.BandIndex = Band
                End If
                ' The area of interest is set from the polygon's envelope coordinates, so the
                ' windows cover just that envelope.
                RR.SetAreaOfInterest(pPoly.Envelope.XMin, pPoly.Envelope.XMax, pPoly.Envelope.YMin, pPoly.Envelope.YMax)
                ' Values go into a buffer that starts with 10001 slots and grows by 10000 whenever
                ' it fills; n counts the values stored, and the final trim leaves an empty array
                ' when no cell qualifies.
                ReDim d(10000)
                ReDim aPolys(0)
                ' The caller's polygon itself is stored, so the simplify step in the overlap
                ' calculation acts on the caller's geometry.
                aPolys(0) = pPoly
                For m = 0 To RR.ReaderWindowCount - 1
                    pPBr = RR.GetReaderWindow(m, False)
                    CalculatePolygonOverLapWindow()

                    For j = 0 To RR.ReaderWindowSizeRows - 1
                        For i = 0 To RR.ReaderWindowSizeColumns - 1
                            ' A cell counts only when its mask marks valid data and its centre
                            ' lies inside the polygon.
                            If pPBr.GetNoDataMaskVal(0, i, j) = 0 Or bInsidePoly(i, j) = False Then
                                'Skip doing anything
                            Else 'in polygon
                                ' Growth example: after 10001 values, n is 10001, which is above
                                ' the upper bound of 10000, so the bound rises to 20000 before the
                                ' next value is stored.
                                If d.GetUpperBound(0) < n Then ReDim Preserve d(d.GetUpperBound(0) + 10000)
                                d(n) = pPBr.GetVal(0, i, j) 'Band, col, row
                                ' Each recorded coordinate is the cell centre: WindowXMin 100,
                                ' cell size 10 and column 3 give x = 135, and rows count down from
                                ' WindowYMax in the same way.
                                If bTestMembership Then TMCoords.AddCoordinate(RR.WindowXMin + (i * RR.CellSizeX) + (RR.CellSizeX / 2), RR.WindowYMax - (j * RR.CellSizeY) - (RR.CellSizeY / 2), 1)
                                n += 1
                            End If
                        Next
                    Next
                    ' Cancellation stops reading windows and keeps the values gathered so far.
                    If G_CANCEL_ALL_PROCESSING Then Exit For
                    System.Windows.Forms.Application.DoEvents()
                Next
                '//If we started with few cells and then hit huge polygons, the array will be larger than is ideal
                ReDim Preserve d(n - 1)
            Catch eErr As Exception
                ' In debug mode the error is shown and d is returned as it stood, untrimmed;
                ' otherwise the exception propagates.
                G_ERROR = True
                If G_DEBUG Then
                    ShowErrorMessage(eErr)
                Else
                    Throw
                End If
            End Try
            Return d
        End Function

        ''' <summary>
        ''' Clips a raster according to the extents of the specified geometry
        ''' </summary>
        ''' <param name="pGeom">A geometry</param>
        ''' <returns>A Boolean indicating success or failure</returns>
        Friend Function ClipToEnvelope(ByVal pGeom As IGeometry) As Boolean
            ' Same preconditions as ClipToFCI: a reader must be set, and the SetOutputRaster path
            ' must not already exist.
            If RR Is Nothing Then
                G_ERROR = True
                MsgLog.AddMessage("Could not obtain a reference to the input raster.", SEMessageType.mtError)
                Return False
            End If
            If DoesOutputAlreadyExist() Then
                G_ERROR = True
                MsgLog.AddMessage("The specified output raster dataset already exists.", SEMessageType.mtError)
                Return False
            End If
            Dim iBR, iBB, iBL, iBT, n, m As Integer
            Dim dBR, dBL, dBT, dBB As Double
            dBR = -999.0 : dBL = -999.0 : dBT = -999.0 : dBB = -999.0
            iBL = 0 : iBR = 0 : iBT = 0 : iBB = 0
            Dim bReturnValue As Boolean = False
            Dim bHasP As Boolean = False
            RW = New RTRasterWriter(MsgLog)
            ' A Nothing or empty geometry ends the call with ErrorCode 1000 and False, without
            ' setting G_ERROR.
            If pGeom Is Nothing OrElse pGeom.IsEmpty Then
                MsgLog.AddMessage("The geometry was not valid: could not clip raster.", SEMessageType.mtError)
                ErrorCode = 1000 '//Generic error
                Return bReturnValue
            End If
            Try
                ' Only the envelope of pGeom is used, so the output is always a rectangle of whole
                ' cells, whatever the geometry type.
                dBR = pGeom.Envelope.XMin '//left
                dBL = pGeom.Envelope.XMax '//right (inclusive)
                dBT = pGeom.Envelope.YMin '//bottom
                dBB = pGeom.Envelope.YMax '//top (inclusive)

                'CHECK BOUNDS AND ADJUST TO ROUT COORDINATES
                If dBR < RR.XMin Then dBR = RR.XMin
                ' After clamping, the divisions below are never negative, so Fix gives the same
                ' floor as Int does in ClipToFCI.
                If dBL > RR.XMax Then dBL = RR.XMax
                If dBT < RR.YMin Then dBT = RR.YMin
                If dBB > RR.YMax Then dBB = RR.YMax


                ' Cell bounds follow the same floor and ceiling scheme as ClipToFCI, keeping every
                ' cell the envelope touches.
                iBR = Fix((dBR - RR.XMin) / RR.CellSizeX) 'left
                iBL = System.Math.Ceiling((dBL - RR.XMin) / RR.CellSizeX) - 1 'right (inclusive)
                iBT = Fix((RR.YMax - dBB) / RR.CellSizeY) 'top
                iBB = System.Math.Ceiling((RR.YMax - dBT) / RR.CellSizeY) - 1 'bottom (inclusive)
                ' The edges are then snapped to those cells, and dBR and dBT become the output's
                ' lower-left origin.
                dBR = RR.XMin + iBR * RR.CellSizeX
                dBL = RR.XMin + (iBL + 1) * RR.CellSizeX
                dBT = RR.YMax - (iBB + 1) * RR.CellSizeY
                dBB = RR.YMax - iBT * RR.CellSizeY
                n = iBB - iBT + 1 'rows
                m = iBL - iBR + 1 'columns

                RW.OpenRasterDataset(sOut, RR.PixelType, RR.BandCount, RR.CellSizeX, RR.CellSizeY, n, m, dBR, dBT, RR.GetSpatialReference)
                If G_ERROR Then Return False
                RW.SetNodataValue = RR.NoDataValue


                ' The area of interest is given as column and row bounds, in the order left,
                ' right, top, bottom.
                RR.SetAreaOfInterest(iBR, iBL, iBT, iBB)
                Dim pPBr As IPixelBlock3 = Nothing
                Dim pPBw As IPixelBlock3 = Nothing
                Dim pPS As Object
                Dim bd As Integer
                ' Every band is copied window by window unchanged, so NoData cells keep their
                ' source values under the NoData value taken from the reader.
                For bd = 0 To RR.BandCount - 1
                    Me.StatusMessage = "Clipping band " & (bd + 1) & "..."
                    Me.InformProgress(0)
                    RR.BandIndex = bd
                    RW.BandIndex = bd
                    Dim r As Integer

                    For r = 0 To RR.ReaderWindowCount - 1
                        If RR.BandCount > 1 Then
                            Me.InformProgress(Int(((bd + 1) * 100) / RR.BandCount))
                        Else
                            Me.InformProgress(Int((r * 100) / RR.ReaderWindowCount))
                        End If
                        pPBr = RR.GetReaderWindow(r, False)
                        pPBw = RW.GetWriterWindow(r, False)
                        pPS = pPBr.PixelData(0)
                        pPBw.PixelData(0) = pPS
                        System.Windows.Forms.Application.DoEvents()
                        RW.WriteWindowPixelBlock(pPBw)
                    Next
                    ' Statistics are computed per band, as in the extent branch of ClipToFCI.
                    RW.ComputeStatsAndHistogram(False)
                Next
                pPS = Nothing
                bReturnValue = True
            Catch eErr As Exception
                G_ERROR = True
                If G_DEBUG Then
                    ShowErrorMessage(eErr)
                Else
                    Throw
                End If
            Finally
                Me.StatusMessage = ""
                Me.InformProgress(0)
                ' The writer is released on every exit from the Try, including the early return
                ' after a failed open.
                If Not RW Is Nothing Then
                    RW.ReleaseCOMObjects()
                End If
            End Try
            Return bReturnValue
        End Function
    End Class
End Namespace
