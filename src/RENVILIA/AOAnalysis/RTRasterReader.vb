' Opens one raster, either a GRID folder, an .img or .tif file, or a raster inside a personal
' (.mdb) or file (.gdb) geodatabase named as "folder\geodatabase!raster", and reads its cell
' values through ArcObjects raw pixel blocks. After opening, SetReaderWindow takes the current
' band's size, cell size, extent, NoData value and read pixel type, and cuts the whole band, or an
' area of interest, into horizontal strips that each hold about ReaderWindowCellCount cells.
' GetReaderWindow then returns one strip by index. Other methods read one cell, one full row or
' column, the sorted unique values, or the cells that a straight line crosses together with the
' length of line inside each. Changing the band, the window cell count or the area of interest
' reruns SetReaderWindow, so these must be set before strips are read. Failures set G_ERROR; they
' are shown in debug mode and rethrown otherwise.
Imports System.IO
Imports GardaTia.RENVILIA
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Namespace RENVILIA.AOAnalysis
''' <summary>
''' Keeps one open dataset and one current band. The window reads, the single-cell reads and the row
''' and column reads all use the band chosen by BandIndex. IntersectLineRaster takes its own band
''' index.
''' </summary>
Friend Class RTRasterReader
    ''' <summary>
    ''' Folder, bare raster name, extension and geodatabase name, all filled by ParseFullPath. For
    ''' GRID and geodatabase rasters sExt stays empty.
    ''' </summary>
    Private sDir As String
    Private sName As String
    Private sExt As String
    Private sGDBName As String
    ''' <summary>
    ''' ParseFullPath sets at most one of these format flags, and it sets none when the path matches
    ''' no format.
    ''' </summary>
    Private bGRID As Boolean
    Private bIMG As Boolean
    Private bTIFF As Boolean
    Private bPGDB As Boolean
    Private bFileGDB As Boolean
    ''' <summary>
    ''' Existence results from ParseFullPath. OpenRasterDataset tests bWSExists first and bRExists
    ''' second, which gives its codes 1 and 2.
    ''' </summary>
    Private bRExists As Boolean = False
    Private bWSExists As Boolean
    Private bEditing As Boolean = False
    ''' <summary>
    ''' Last failure code: 1 missing workspace, 2 missing raster, 3 open failed, 10 unsupported
    ''' pixel type (set in SetReaderWindow).
    ''' </summary>
    Private ErrorStatus As Integer
    Friend MsgLog As UTMessageLog = New UTMessageLog
    ''' <summary>
    ''' Set only by the path overload of OpenRasterDataset, from band 0. It stays False after
    ''' opening through the IRasterDataset overload, and then both IsNoData overloads always return
    ''' False.
    ''' </summary>
    Private bHasNoData As Boolean

    Private pWSF As IWorkspaceFactory
    Private pWS As IWorkspace
    Private pRWS As IRasterWorkspace
    Private pRWSEx As IRasterWorkspaceEx
    Private pRDS As IRasterDataset
    Private pRBC As IRasterBandCollection
    Private pRP As IRasterProps
    Private pRB As IRasterBand
    Private pRawP As IRawPixels
    Private pPB As IPixelBlock3
    ''' <summary>
    ''' Top-left cell and size of the current strip. They are rebuilt by SetReaderWindow and moved
    ''' by each GetReaderWindow or GetReaderWindowByRows call.
    ''' </summary>
    Private pTLC As IPnt
    Private pSize As IPnt
    Private pSR As ISpatialReference
    ''' <summary>
    ''' Pixel type that strip blocks are created with. It can differ from pPixelType because 1-, 2-
    ''' and 4-bit bands are read as bytes.
    ''' </summary>
    Private pReadRstPixelType As rstPixelType
    Private pRStats As IRasterStatistics

    ''' <summary>
    ''' A separate set of objects for the 1x1 reads in GetCellValueByCellCoords and IsNoData, so
    ''' that those reads leave the current strip block pPB and its corner untouched.
    ''' </summary>
    Private pTLC2 As IPnt
    Private pSize2 As IPnt
    Private pRawP2 As IRawPixels
    Private pPB2 As IPixelBlock3

    Private lBand As Integer = 0
    Private lBandCnt As Integer = 0
    ''' <summary>
    ''' Band geometry taken from IRasterProps in SetReaderWindow. The dW* fields hold the map extent
    ''' of the whole area of interest after SetReaderWindow, and the extent of the most recently
    ''' read strip after each read.
    ''' </summary>
    Private dCellSizeX As Double = 0
    Private dCellSizeY As Double = 0
    Private dXMin As Double
    Private dXMax As Double
    Private dYMin As Double
    Private dYMax As Double
    Private dWXMin As Double
    Private dWXMax As Double
    Private dWYMin As Double
    Private dWYMax As Double
    Private pPixelType As rstPixelType
    ''' <summary>
    ''' lRows and lCols are the full band size. lWRows and lWCols are the size of the area being cut
    ''' into strips: the area of interest when one is set, otherwise the whole band.
    ''' </summary>
    Private lRows As Integer = 0
    Private lCols As Integer = 0
    Private lWRows As Integer = 0
    Private lWCols As Integer = 0
    ''' <summary>
    ''' Stays Double.MinValue until SetReaderWindow replaces it with the band's NoData value.
    ''' </summary>
    Private dNDV As Double = Double.MinValue
    ''' <summary>
    ''' Cell budget per strip, 5,000,000 by default. SetReaderWindow raises it to the column count
    ''' when a single row would not fit.
    ''' </summary>
    Private lWindowCellCnt As Integer = 5000000
    Private lWindowCnt As Integer
    ''' <summary>
    ''' lWindowRows is the height of the strip read last, and it changes for the final strip and for
    ''' overlapping strips. lInitialWindowRows keeps the standard strip height that every strip's
    ''' top row is computed from.
    ''' </summary>
    Private lWindowRows As Integer
    Private lInitialWindowRows As Integer
    Private lWindowCols As Integer

    ''' <summary>
    ''' The AOI map bounds are snapped to cell edges. AOICMin through AOIRMax are inclusive band
    ''' cell indices, with rows counted from the top.
    ''' </summary>
    Private AOIXMin As Double
    Private AOIXMax As Double
    Private AOIYMin As Double
    Private AOIYMax As Double
    Private AOICMin As Integer
    Private AOICMax As Integer
    Private AOIRMin As Integer
    Private AOIRMax As Integer
    Private bAOI As Boolean = False

    ''' <summary>
    ''' Returns 0 on success, or 1, 2 or 3 when the workspace is missing, the raster is missing, or
    ''' no dataset comes back. When an exception is caught in debug mode it is shown and 0 is still
    ''' returned, so callers also need G_ERROR to tell a real success.
    ''' </summary>
    Friend Function OpenRasterDataset(ByVal sFullPath As String) As Integer
        Try
            ParseFullPath(sFullPath)
            If bWSExists Then
                If bRExists Then
                    ' A raster workspace is opened on the folder. The geodatabase branch below
                    ' replaces pWS with the geodatabase's own workspace.
                    pWSF = New RasterWorkspaceFactoryClass
                    pWS = pWSF.OpenFromFile(sDir, 0)
                    ' GRID names carry no extension, so sName & sExt is the folder name for a grid
                    ' and the file name for IMG or TIFF.
                    If bGRID Or bTIFF Or bIMG Then
                        pRWS = CType(pWS, IRasterWorkspace)
                        pRDS = pRWS.OpenRasterDataset(sName & sExt)
                    ElseIf bPGDB Or bFileGDB Then
                        ' A geodatabase raster lies in the geodatabase, not in the folder holding it.
                        pWS = If(bPGDB, CType(New ESRI.ArcGIS.DataSourcesGDB.AccessWorkspaceFactory, IWorkspaceFactory), New ESRI.ArcGIS.DataSourcesGDB.FileGDBWorkspaceFactory).OpenFromFile(sDir & "\" & sGDBName & If(bPGDB, ".mdb", ".gdb"), 0)
                        pRWSEx = CType(pWS, IRasterWorkspaceEx)
                        ' Inside a geodatabase the dataset is opened by its bare name, the part
                        ' after "!".
                        pRDS = pRWSEx.OpenRasterDataset(sName)
                    End If
                Else
                    ErrorStatus = 2
                    MsgLog.AddMessage("The specified raster dataset does not exist: " & sFullPath, SEMessageType.mtError)
                    Return ErrorStatus
                End If
            Else
                ErrorStatus = 1
                MsgLog.AddMessage("The specified workspace does not exist. Cannot open raster dataset: " & sFullPath, SEMessageType.mtError)
                Return ErrorStatus
            End If

            ' pRDS stays as it was if no format flag matched above. Without a dataset the code
            ' reports status 3.
            If pRDS IsNot Nothing Then
                pRBC = CType(pRDS, IRasterBandCollection)
                ' Band 0 is used here only for the NoData flag and the spatial reference.
                ' SetReaderWindow then moves pRB and pRP to band lBand.
                pRB = pRBC.Item(0)
                pRP = CType(pRB, IRasterProps)
                ' A band with no NoData value reports Nothing here. That clears bHasNoData, so
                ' later NoData tests are skipped.
                If pRP.NoDataValue Is Nothing Then
                    bHasNoData = False
                Else
                    bHasNoData = True
                End If
                pSR = pRP.SpatialReference
                AOExt.UICommandUtilities.SetGlobalSpatialReference(pSR, False)
                ' The band count must be known before SetReaderWindow, because BandIndex and
                ' GetBand check indexes against it.
                lBandCnt = pRBC.Count
                SetReaderWindow()
            Else
                ErrorStatus = 3
                MsgLog.AddMessage("The specified raster dataset could not be opened: " & sFullPath, SEMessageType.mtError)
                Return ErrorStatus
            End If
        Catch ex As Exception
            ' Shared error pattern: the global flag is set, then the exception is either shown,
            ' with execution going on to the normal return, or rethrown to the caller.
            G_ERROR = True
            If G_DEBUG Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If
        End Try
        Return 0
    End Function

    Friend ReadOnly Property SpatialReference As ISpatialReference
        Get
            Return pSR
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing before a band is open. When the current band has no statistics, they are
    ''' computed together with its histogram before returning.
    ''' </summary>
    Friend ReadOnly Property RasterStatistics As IRasterStatistics
        Get
            If pRB Is Nothing Then
                Return Nothing
            End If
            If pRB.Statistics Is Nothing Then
                pRB.ComputeStatsAndHist()
            End If
            Return pRB.Statistics
        End Get
    End Property

    ''' <summary>
    ''' Overload for a dataset that is already open. It skips path parsing, leaves bHasNoData
    ''' unchanged and does not set the global spatial reference. pSR is still set by
    ''' SetReaderWindow. Returns 1 for Nothing.
    ''' </summary>
    Friend Function OpenRasterDataset(ByVal RasterDataSet As IRasterDataset) As Integer
        If RasterDataSet IsNot Nothing Then
            pRDS = RasterDataSet
            pRBC = CType(pRDS, IRasterBandCollection)
            lBandCnt = pRBC.Count
            SetReaderWindow()
            Return 0
        End If
        Return 1
    End Function

    ''' <summary>
    ''' Splits a path and tests that it exists. "C:\d\base!elev" gives sDir "C:\d", sGDBName "base"
    ''' and sName "elev". "C:\d\dem.tif" gives sName "dem" and sExt ".tif". "C:\d\g1" becomes a GRID
    ''' only when the folder C:\d\g1 exists.
    ''' </summary>
    Private Sub ParseFullPath(ByVal sFullpath As String)
        ' Every field is cleared first, so a reader that opens a second path does not keep the
        ' format flags of the first.
        sDir = ""
        sName = ""
        sExt = ""
        sGDBName = ""
        bWSExists = False
        bRExists = False
        bGRID = False
        bIMG = False
        bTIFF = False
        bPGDB = False
        bFileGDB = False

        ' The path must contain a backslash or "/". Otherwise LastIndexOfAny gives -1 and
        ' Substring throws.
        sDir = sFullpath.Substring(0, sFullpath.LastIndexOfAny("\/".ToCharArray))
        sName = sFullpath.Substring(sFullpath.LastIndexOfAny("\/".ToCharArray) + 1)

        ' The "!" must come after at least one character. A name that starts with "!" takes the
        ' folder-raster branch.
        If sName.IndexOf("!") > 0 Then
            sGDBName = sName.Substring(0, sName.IndexOf("!"))
            sName = sName.Substring(sName.IndexOf("!") + 1)
            ' An existing .mdb file decides personal geodatabase. Any other name is taken as a
            ' file geodatabase, and its .gdb folder must exist, otherwise status 1 follows.
            If File.Exists(sDir & "\" & sGDBName & ".mdb") Then
                bPGDB = True
                bWSExists = True
            Else
                bFileGDB = True
                If Directory.Exists(sDir & "\" & sGDBName & ".gdb") Then
                    bWSExists = True
                End If
            End If
            ' A geodatabase raster is taken to be there where its geodatabase is; opening it tells.
            bRExists = bWSExists
        Else
            If Directory.Exists(sDir) Then
                bWSExists = True
            End If
            ' EndsWith here is case-sensitive. A name ending in ".TIF" or ".IMG" falls through to
            ' the GRID folder test.
            If sName.EndsWith(".img") Then
                bIMG = True
                sExt = ".img"
                ' The extension is cut off sName but kept in sExt, so OpenRasterDataset can put
                ' the file name back together.
                sName = sName.Substring(0, sName.LastIndexOf("."))
                If File.Exists(sDir & "\" & sName & ".img") Then
                    bRExists = True
                End If
            ElseIf sName.EndsWith(".tif") Then
                bTIFF = True
                sExt = ".tif"
                sName = sName.Substring(0, sName.LastIndexOf("."))
                If File.Exists(sDir & "\" & sName & ".tif") Then
                    bRExists = True
                End If
            ElseIf Directory.Exists(sDir & "\" & sName) Then
                bGRID = True
                bRExists = True
            End If
        End If

        If sExt = ".jpg" OrElse sExt = ".png" Then
            MsgLog.AddMessage("JPEG and PNG file formats are not fully supported by ArcObjects and cannot be used for analytical operations by GME. The three supported raster formats are: Grid, Imagine IMG, and TIFF (GeoTIFF).", SEMessageType.mtError)
            G_ERROR = True
            Exit Sub
        End If
    End Sub

    Friend ReadOnly Property RasterDataSet As IRasterDataset
        Get
            Return pRDS
        End Get
    End Property

    ''' <summary>
    ''' Out-of-range values are ignored without notice. A valid change reruns SetReaderWindow, so
    ''' cell size, extent, NoData value and strip layout all follow the new band.
    ''' </summary>
    Friend Property BandIndex As Integer
        Get
            Return lBand
        End Get
        Set(ByVal value As Integer)
            If value >= 0 And value < lBandCnt Then
                lBand = value
                SetReaderWindow()
            End If
        End Set
    End Property

    Friend ReadOnly Property CellSizeX As Double
        Get
            Return dCellSizeX
        End Get
    End Property

    Friend ReadOnly Property CellSizeY As Double
        Get
            Return dCellSizeY
        End Get
    End Property

    Friend ReadOnly Property XMin As Double
        Get
            Return dXMin
        End Get
    End Property

    Friend ReadOnly Property XMax As Double
        Get
            Return dXMax
        End Get
    End Property

    Friend ReadOnly Property YMin As Double
        Get
            Return dYMin
        End Get
    End Property

    Friend ReadOnly Property YMax As Double
        Get
            Return dYMax
        End Get
    End Property

    Friend ReadOnly Property WindowXMin As Double
        Get
            Return dWXMin
        End Get
    End Property

    Friend ReadOnly Property WindowXMax As Double
        Get
            Return dWXMax
        End Get
    End Property

    Friend ReadOnly Property WindowYMin As Double
        Get
            Return dWYMin
        End Get
    End Property

    Friend ReadOnly Property WindowYMax As Double
        Get
            Return dWYMax
        End Get
    End Property

    Friend ReadOnly Property PixelType As rstPixelType
        Get
            Return pPixelType
        End Get
    End Property

    Friend ReadOnly Property Rows As Integer
        Get
            Return lRows
        End Get
    End Property

    Friend ReadOnly Property Columns As Integer
        Get
            Return lCols
        End Get
    End Property

    ''' <summary>
    ''' Integer product. With default VB overflow checking, a band of more than Integer.MaxValue
    ''' cells throws OverflowException here.
    ''' </summary>
    Friend ReadOnly Property TotalCellCount As Integer
        Get
            Return lRows * lCols
        End Get
    End Property

    ''' <summary>
    ''' GetCellValue also returns this value for cells that are out of range or masked as NoData.
    ''' </summary>
    Friend ReadOnly Property NoDataValue As Double
        Get
            Return dNDV
        End Get
    End Property

    ''' <summary>
    ''' Values outside 1 to 50,000,000 are ignored. A valid value recomputes the strips, and
    ''' SetReaderWindow may raise it again to the column count.
    ''' </summary>
    Friend Property ReaderWindowCellCount As Integer
        Get
            Return lWindowCellCnt
        End Get
        Set(ByVal value As Integer)
            If value > 0 And value <= 50000000 Then
                lWindowCellCnt = value
                SetReaderWindow()
            End If
        End Set
    End Property

    Friend ReadOnly Property ReaderWindowCount As Integer
        Get
            Return lWindowCnt
        End Get
    End Property

    Friend ReadOnly Property ReaderWindowSizeColumns As Integer
        Get
            Return lWindowCols
        End Get
    End Property

    ''' <summary>
    ''' Reflects the strip read last. After the final strip or an overlapping strip it differs from
    ''' the standard strip height.
    ''' </summary>
    Friend ReadOnly Property ReaderWindowSizeRows As Integer
        Get
            Return lWindowRows
        End Get
    End Property

    Friend ReadOnly Property BandCount As Integer
        Get
            Return lBandCnt
        End Get
    End Property

    ''' <summary>
    ''' Returns Nothing for an index outside 0 to BandCount - 1.
    ''' </summary>
    Friend Function GetBand(ByVal index As Integer) As IRasterBand
        If index >= 0 And index < lBandCnt Then
            Return pRBC.Item(index)
        End If
        Return Nothing
    End Function

    Friend Function GetSpatialReference() As ISpatialReference
        Return pSR
    End Function

    ''' <summary>
    ''' Example: 1000 columns by 12,345 rows with 5,000,000 cells gives 5000-row strips and 3
    ''' windows, covering rows 0-4999, 5000-9999 and 10000-12344. With OverlapOneRow, windows 1 and
    ''' 2 start one row higher, at 4999 and 9999, and are one row taller, so neighbouring strips
    ''' share a row. The last window then covers 9999-12344, which is 2346 rows. Out-of-range
    ''' indexes return Nothing.
    ''' </summary>
    Friend Function GetReaderWindow(ByVal index As Integer, Optional ByVal OverlapOneRow As Boolean = False) As IPixelBlock3
        Try
            If index >= 0 And index < lWindowCnt Then
                ' The final strip of several takes whatever rows remain instead of the standard
                ' height. A single strip (index 0) goes through the other branch, where the
                ' standard height already equals lWRows.
                If index > 0 AndAlso index = lWindowCnt - 1 Then
                    If bAOI Then
                        If OverlapOneRow Then
                            pTLC.SetCoords(AOICMin, AOIRMin + index * lInitialWindowRows - 1)
                            ' The remaining height is counted inside the area of interest: its row
                            ' count minus the rows before this strip's nominal top, plus the one
                            ' overlap row.
                            lWindowRows = AOIRMax - AOIRMin + 1 - index * lInitialWindowRows + 1
                        Else
                            pTLC.SetCoords(AOICMin, AOIRMin + index * lInitialWindowRows)
                            lWindowRows = AOIRMax - AOIRMin + 1 - index * lInitialWindowRows
                        End If
                    ElseIf OverlapOneRow Then
                        pTLC.SetCoords(0, index * lInitialWindowRows - 1)
                        lWindowRows = lWRows - index * lInitialWindowRows + 1
                    Else
                        pTLC.SetCoords(0, index * lInitialWindowRows)
                        lWindowRows = lWRows - index * lInitialWindowRows
                    End If
                Else
                    ' Window 0 never overlaps, since it has no strip above it.
                    If index = 0 Then
                        If bAOI Then
                            pTLC.SetCoords(AOICMin, AOIRMin + index * lInitialWindowRows)
                        Else
                            pTLC.SetCoords(0, index * lInitialWindowRows)
                        End If
                    ElseIf bAOI Then
                        If OverlapOneRow Then
                            pTLC.SetCoords(AOICMin, AOIRMin + index * lInitialWindowRows - 1)
                        Else
                            pTLC.SetCoords(AOICMin, AOIRMin + index * lInitialWindowRows)
                        End If
                    ElseIf OverlapOneRow Then
                        pTLC.SetCoords(0, index * lInitialWindowRows - 1)
                    Else
                        pTLC.SetCoords(0, index * lInitialWindowRows)
                    End If
                    lWindowRows = lInitialWindowRows
                    ' Overlapping middle strips gain one row to make up for starting one row
                    ' higher.
                    If OverlapOneRow AndAlso index > 0 Then
                        lWindowRows = lInitialWindowRows + 1
                    End If
                End If

                pSize.SetCoords(lWindowCols, lWindowRows)
                ' Each call creates a new block. It is set to the read pixel type, so sub-byte
                ' bands come back as bytes.
                pPB = CType(pRawP.CreatePixelBlock(pSize), IPixelBlock3)
                pPB.PixelType(0) = pReadRstPixelType
                ' Map extent of this strip, from its top-left cell. The width is always the full
                ' area width lWCols.
                dWYMax = dYMax - pTLC.Y * dCellSizeY
                dWYMin = dWYMax - lWindowRows * dCellSizeY
                dWXMin = dXMin + pTLC.X * dCellSizeX
                dWXMax = dWXMin + lWCols * dCellSizeX
                ' The read uses pRawP, which SetReaderWindow bound to the current band.
                pRawP.Read(pTLC, CType(pPB, IPixelBlock))
                Return pPB
            End If
            Return Nothing
        Catch ex As Exception
            G_ERROR = True
            If G_DEBUG Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' StartRowIndex and EndRowIndex are inclusive band rows, not offsets into the area of
    ''' interest. Only the column start follows the AOI. For example, 10 and 19 read 10 rows. The
    ''' caller must keep 0 &lt;= StartRowIndex &lt;= EndRowIndex &lt; Rows, because nothing is
    ''' checked here.
    ''' </summary>
    Friend Function GetReaderWindowByRows(ByVal StartRowIndex As Integer, ByVal EndRowIndex As Integer) As IPixelBlock3
        Try
            If bAOI Then
                pTLC.SetCoords(AOICMin, StartRowIndex)
            Else
                pTLC.SetCoords(0, StartRowIndex)
            End If
            ' This overwrites lWindowRows, so ReaderWindowSizeRows reports this block's height
            ' until the next read.
            lWindowRows = EndRowIndex - StartRowIndex + 1
            pSize.SetCoords(lWindowCols, lWindowRows)
            pPB = CType(pRawP.CreatePixelBlock(pSize), IPixelBlock3)
            pPB.PixelType(0) = pReadRstPixelType
            dWYMax = dYMax - pTLC.Y * dCellSizeY
            dWYMin = dWYMax - lWindowRows * dCellSizeY
            dWXMin = dXMin + pTLC.X * dCellSizeX
            dWXMax = dWXMin + lWCols * dCellSizeX
            pRawP.Read(pTLC, CType(pPB, IPixelBlock))
            Return pPB
        Catch ex As Exception
            G_ERROR = True
            If G_DEBUG Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Clamps the map bounds to the band extent, snaps each edge to the nearest cell boundary and
    ''' turns the result into inclusive cell indices. The band must already be open, since a cell
    ''' size of zero would divide by zero. Example with XMin 0, XMax 1000 and cell size 10: AOIXMin
    ''' 23 snaps to 20 and 27 to 30. AOIXMax 977 snaps to 980, giving AOICMin 2 and AOICMax 97.
    ''' </summary>
    Friend Sub SetAreaOfInterest(ByVal XMin As Double, ByVal XMax As Double, ByVal YMin As Double, ByVal YMax As Double)
        Try
            AOIXMin = XMin
            AOIXMax = XMax
            AOIYMin = YMin
            AOIYMax = YMax
            If AOIXMin < dXMin Then
                AOIXMin = dXMin
            End If
            If AOIXMax > dXMax Then
                AOIXMax = dXMax
            End If
            If AOIYMin < dYMin Then
                AOIYMin = dYMin
            End If
            If AOIYMax > dYMax Then
                AOIYMax = dYMax
            End If

            ' dFrac is the part of a cell between the edge and the boundary on its low side. Below
            ' or at one half the edge moves back to that boundary, above one half it moves on to
            ' the next one. Clamping keeps the numerator at zero or above.
            Dim dFrac As Double = (AOIXMin - dXMin) / dCellSizeX - Int((AOIXMin - dXMin) / dCellSizeX)
            If dFrac > 0.5 Then
                AOIXMin += (1 - dFrac) * dCellSizeX
            Else
                AOIXMin -= dFrac * dCellSizeX
            End If
            ' For the right and top edges the distance is measured from dXMax or dYMax, so the
            ' same rounding moves these edges the other way.
            dFrac = (dXMax - AOIXMax) / dCellSizeX - Int((dXMax - AOIXMax) / dCellSizeX)
            If dFrac > 0.5 Then
                AOIXMax -= (1 - dFrac) * dCellSizeX
            Else
                AOIXMax += dFrac * dCellSizeX
            End If
            dFrac = (AOIYMin - dYMin) / dCellSizeY - Int((AOIYMin - dYMin) / dCellSizeY)
            If dFrac > 0.5 Then
                AOIYMin += (1 - dFrac) * dCellSizeY
            Else
                AOIYMin -= dFrac * dCellSizeY
            End If
            dFrac = (dYMax - AOIYMax) / dCellSizeY - Int((dYMax - AOIYMax) / dCellSizeY)
            If dFrac > 0.5 Then
                AOIYMax -= (1 - dFrac) * dCellSizeY
            Else
                AOIYMax += dFrac * dCellSizeY
            End If

            AOICMin = CInt(Math.Round((AOIXMin - dXMin) / dCellSizeX))
            AOICMax = CInt(Math.Round((AOIXMax - dXMin) / dCellSizeX) - 1)
            ' Rows are counted down from YMax, so the AOI top gives the first row and the AOI
            ' bottom gives the last row.
            AOIRMin = CInt(Math.Round((dYMax - AOIYMax) / dCellSizeY))
            AOIRMax = CInt(Math.Round((dYMax - AOIYMin) / dCellSizeY) - 1)
            ' An area narrower than half a cell can snap to zero width. For example 23 to 24 both
            ' snap to 20, which gives AOICMin 2 and AOICMax 1, and this forces one column.
            If AOICMin > AOICMax Then
                AOICMax = AOICMin
            End If
            If AOIRMin > AOIRMax Then
                AOIRMax = AOIRMin
            End If
            ' No method of this class clears bAOI, so once an area of interest is set, every later
            ' strip layout uses it.
            bAOI = True
            SetReaderWindow()
        Catch ex As Exception
            G_ERROR = True
            If G_DEBUG Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Inclusive cell indices, clamped to the band. An inverted range collapses to the single row
    ''' or column at its minimum, then the strips are recomputed over the area.
    ''' </summary>
    Friend Sub SetAreaOfInterest(ByVal CMin As Integer, ByVal CMax As Integer, ByVal RMin As Integer, ByVal RMax As Integer)
        AOICMin = CMin
        AOICMax = CMax
        AOIRMin = RMin
        AOIRMax = RMax
        If AOICMin < 0 Then
            AOICMin = 0
        End If
        If AOICMax > lCols - 1 Then
            AOICMax = lCols - 1
        End If
        If AOIRMin < 0 Then
            AOIRMin = 0
        End If
        If AOIRMax > lRows - 1 Then
            AOIRMax = lRows - 1
        End If
        If AOICMin > AOICMax Then
            AOICMax = AOICMin
        End If
        If AOIRMin > AOIRMax Then
            AOIRMax = AOIRMin
        End If
        bAOI = True
        SetReaderWindow()
    End Sub

    ''' <summary>
    ''' Floors the offsets from the top-left corner. With XMin 0, YMax 1000 and cell size 10, the
    ''' point (25, 968) maps to column 2, row 3. A point exactly on XMax or YMin maps one cell past
    ''' the band and returns the NoData value.
    ''' </summary>
    Friend Function GetCellValue(ByVal dX As Double, ByVal dY As Double) As Object
        Dim lCol As Integer = CInt(Int((dX - dXMin) / dCellSizeX))
        Dim lRow As Integer = CInt(Int((dYMax - dY) / dCellSizeY))
        Return GetCellValueByCellCoords(lCol, lRow)
    End Function

    ''' <summary>
    ''' Reads a 1x1 block from the current band. A mask value of 1 marks a valid cell, and the raw
    ''' pixel value is returned. Out-of-range or masked cells return dNDV as a Double, hence the
    ''' Object return type.
    ''' </summary>
    Friend Function GetCellValueByCellCoords(ByVal Column As Integer, ByVal Row As Integer) As Object
        If (Column >= 0 And Column < lCols) AndAlso (Row >= 0 And Row < lRows) Then
            pSize2 = New PntClass
            pTLC2 = New PntClass
            pSize2.SetCoords(1, 1)
            pTLC2.SetCoords(Column, Row)
            pRawP2 = CType(pRB, IRawPixels)
            pPB2 = CType(pRawP2.CreatePixelBlock(pSize2), IPixelBlock3)
            pRawP2.Read(pTLC2, CType(pPB2, IPixelBlock))
            If pPB2.GetNoDataMaskVal(0, 0, 0) = 1 Then
                Return pPB2.GetVal(0, 0, 0)
            End If
            Return dNDV
        End If
        Return dNDV
    End Function

    ''' <summary>
    ''' Returns False at once for a dataset without NoData, before any coordinate conversion.
    ''' Otherwise it uses the same floor mapping as GetCellValue.
    ''' </summary>
    Friend Function IsNoData(ByVal dX As Double, ByVal dY As Double) As Boolean
        If Not bHasNoData Then
            Return False
        End If
        Dim lCol As Integer = CInt(Int((dX - dXMin) / dCellSizeX))
        Dim lRow As Integer = CInt(Int((dYMax - dY) / dCellSizeY))
        Return IsNoData(lCol, lRow)
    End Function

    ''' <summary>
    ''' When the band has NoData, cells outside the band count as NoData. The cell itself is checked
    ''' through a 1x1 read and its mask.
    ''' </summary>
    Friend Function IsNoData(ByVal Column As Integer, ByVal Row As Integer) As Boolean
        If Not bHasNoData Then
            Return False
        End If
        If (Column >= 0 And Column < lCols) AndAlso (Row >= 0 And Row < lRows) Then
            pSize2 = New PntClass
            pTLC2 = New PntClass
            pSize2.SetCoords(1, 1)
            pTLC2.SetCoords(Column, Row)
            pRawP2 = CType(pRB, IRawPixels)
            pPB2 = CType(pRawP2.CreatePixelBlock(pSize2), IPixelBlock3)
            pRawP2.Read(pTLC2, CType(pPB2, IPixelBlock))
            If pPB2.GetNoDataMaskVal(0, 0, 0) = 1 Then
                Return False
            End If
            Return True
        End If
        Return True
    End Function

    ''' <summary>
    ''' Only pixel types ordered up to PT_LONG in rstPixelType are accepted, and the test uses the
    ''' current band's type. The values come from a default raster over the whole dataset, so the
    ''' area of interest plays no part. They are cast to Integer and sorted ascending.
    ''' </summary>
    Friend Function GetUniqueValues(Optional ByVal BandIndex As Integer = 0) As Integer()
        If pRP.PixelType > rstPixelType.PT_LONG Then
            Return Nothing
        End If
        ' Only the upper bound of BandIndex is checked here.
        If BandIndex > pRBC.Count - 1 Then
            Return Nothing
        End If
        Dim i As Integer
        Dim pRaster As IRaster = pRDS.CreateDefaultRaster()
        Dim pCalcUV As IRasterCalcUniqueValues = New RasterCalcUniqueValuesClass
        Dim pUV As IUniqueValues = New UniqueValuesClass
        pCalcUV.AddFromRaster(pRaster, BandIndex, pUV)
        ' When no values are found, pUV.Count is 0 and this declares an empty array, so an empty
        ' array is returned rather than Nothing.
        Dim lValues(pUV.Count - 1) As Integer
        For i = 0 To pUV.Count - 1
            lValues(i) = CInt(pUV.UniqueValue(i))
        Next
        pUV = Nothing
        pCalcUV = Nothing
        Array.Sort(lValues)
        Return lValues
    End Function

    ''' <summary>
    ''' Single place that rebuilds all band and strip state. It is called by both OpenRasterDataset
    ''' overloads, BandIndex, ReaderWindowCellCount and both SetAreaOfInterest overloads. Strip
    ''' reads use the fields it sets: pRawP, pSize, pTLC, lWindowCnt and lInitialWindowRows.
    ''' </summary>
    Private Sub SetReaderWindow()
        Try
            pRB = pRBC.Item(lBand)
            pRP = CType(pRB, IRasterProps)
            pSR = pRP.SpatialReference
            lCols = pRP.Width
            lRows = pRP.Height

            Select Case pRP.PixelType
                ' Bands of 1, 2 or 4 bits per cell are read into unsigned-byte blocks.
                Case rstPixelType.PT_U1, rstPixelType.PT_U2, rstPixelType.PT_U4
                    pReadRstPixelType = rstPixelType.PT_UCHAR
                ' Unsupported types only log a message and set ErrorStatus 10. Processing goes on
                ' with pReadRstPixelType left at its earlier value.
                Case rstPixelType.PT_UNKNOWN, rstPixelType.PT_COMPLEX, rstPixelType.PT_DCOMPLEX
                    MsgLog.AddMessage("This raster pixel type is not supported. This raster must be converted to a supported pixel type.", SEMessageType.mtError)
                    ErrorStatus = 10
                Case rstPixelType.PT_UCHAR, rstPixelType.PT_USHORT, rstPixelType.PT_SHORT, rstPixelType.PT_ULONG, rstPixelType.PT_LONG, rstPixelType.PT_FLOAT, rstPixelType.PT_DOUBLE
                    pReadRstPixelType = pRP.PixelType
                Case Else
                    pReadRstPixelType = pRP.PixelType
            End Select

            dNDV = CDbl(Utilities.GetNoDataValue(pRP))
            dCellSizeX = pRP.MeanCellSize.X
            dCellSizeY = pRP.MeanCellSize.Y
            dXMin = pRP.Extent.XMin
            dXMax = pRP.Extent.XMax
            dYMin = pRP.Extent.YMin
            dYMax = pRP.Extent.YMax
            pPixelType = pRP.PixelType

            If bAOI Then
                lWCols = AOICMax - AOICMin + 1
                lWRows = AOIRMax - AOIRMin + 1
            Else
                lWCols = pRP.Width
                lWRows = pRP.Height
            End If

            ' A strip must hold at least one full row. With 4000 columns and a budget of 1000
            ' cells, the budget becomes 4000 and each strip is one row. The raised value stays in
            ' lWindowCellCnt.
            If lWindowCellCnt < lWCols Then
                If lWCols <= 50000000 Then
                    lWindowCellCnt = lWCols
                Else
                    MsgLog.AddMessage("The raster is too large to process or the window cell count is too small. Rasters with more than 50 million columns cannot be processed).", SEMessageType.mtError)
                    ' Leaving here keeps the strip fields from the previous call.
                    Exit Sub
                End If
            End If

            lWindowCols = lWCols
            ' Example: 5,000,000 / 3000 columns gives 1666 rows per strip. For 10,000 rows, 10000
            ' mod 1666 = 4, so there are 7 strips and the last one is 4 rows high.
            lWindowRows = CInt(Int(lWindowCellCnt / lWindowCols))
            ' When the whole area fits, there is one strip, as tall as the area.
            If lWindowRows > lWRows Then
                lWindowRows = lWRows
                lWindowCnt = 1
            ElseIf lWRows Mod lWindowRows = 0 Then
                lWindowCnt = CInt(lWRows / lWindowRows)
            Else
                lWindowCnt = CInt(Int(lWRows / lWindowRows) + 1)
            End If
            ' The standard height is kept separately because GetReaderWindow overwrites
            ' lWindowRows.
            lInitialWindowRows = lWindowRows

            ' New corner and size objects point at the first strip. The dW* extent is set to the
            ' whole area, not only to the first strip.
            pSize = New PntClass
            pTLC = New PntClass
            pSize.SetCoords(lWindowCols, lWindowRows)
            If bAOI Then
                pTLC.SetCoords(AOICMin, AOIRMin)
                dWXMin = dXMin + AOICMin * dCellSizeX
                dWXMax = dXMin + (AOICMax + 1) * dCellSizeX
                dWYMax = dYMax - AOIRMin * dCellSizeY
                dWYMin = dYMax - (AOIRMax + 1) * dCellSizeY
            Else
                pTLC.SetCoords(0, 0)
                dWXMin = dXMin
                dWXMax = dXMax
                dWYMax = dYMax
                dWYMin = dYMin
            End If
            ' All strip, row and column reads go through this interface, so it must follow the
            ' current band.
            pRawP = CType(pRB, IRawPixels)
        Catch ex As Exception
            G_ERROR = True
            If G_DEBUG Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Reads band row RowIndex across all columns as doubles, without regard to the area of
    ''' interest. Both arrays are reallocated. NoData cells get IsNoData True and keep Data 0, and
    ''' valid cells keep IsNoData False. Returns True on success, and False when an exception is
    ''' caught in debug mode.
    ''' </summary>
    Friend Function ReadOneRow(ByRef Data() As Double, ByRef IsNoData() As Boolean, ByVal RowIndex As Integer) As Boolean
        Dim lCol As Integer
        Dim pBlock As IPixelBlock3
        Dim pBlockSize, pBlockTLC As IPnt
        Dim lRow As Integer
        Try
            ReDim Data(lCols - 1)
            ReDim IsNoData(lCols - 1)
            pBlockSize = New PntClass
            pBlockTLC = New PntClass
            pBlockSize.SetCoords(lCols, 1)
            pBlockTLC.SetCoords(0, RowIndex)
            pBlock = CType(pRawP.CreatePixelBlock(pBlockSize), IPixelBlock3)
            pBlock.PixelType(0) = rstPixelType.PT_DOUBLE
            pRawP.Read(pBlockTLC, CType(pBlock, IPixelBlock))
            lRow = 0
            For lCol = 0 To lCols - 1
                If pBlock.GetNoDataMaskVal(0, lCol, lRow) = 0 Then
                    IsNoData(lCol) = True
                Else
                    Data(lCol) = CDbl(pBlock.GetVal(0, lCol, lRow))
                End If
            Next
            ReleaseCOMObject(pBlock)
            ReadOneRow = True
        Catch ex As Exception
            G_ERROR = True
            If G_DEBUG Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If
        End Try
    End Function

    ''' <summary>
    ''' Column counterpart of ReadOneRow: it reads all band rows of ColumnIndex as doubles with the
    ''' same NoData handling, ignoring the area of interest.
    ''' </summary>
    Friend Function ReadOneColumn(ByRef Data() As Double, ByRef IsNoData() As Boolean, ByVal ColumnIndex As Integer) As Boolean
        Dim lCol As Integer
        Dim pBlock As IPixelBlock3
        Dim pBlockSize, pBlockTLC As IPnt
        Dim lRow As Integer
        Try
            ReDim Data(lRows - 1)
            ReDim IsNoData(lRows - 1)
            pBlockSize = New PntClass
            pBlockTLC = New PntClass
            pBlockSize.SetCoords(1, lRows)
            pBlockTLC.SetCoords(ColumnIndex, 0)
            pBlock = CType(pRawP.CreatePixelBlock(pBlockSize), IPixelBlock3)
            pBlock.PixelType(0) = rstPixelType.PT_DOUBLE
            pRawP.Read(pBlockTLC, CType(pBlock, IPixelBlock))
            lCol = 0
            For lRow = 0 To lRows - 1
                If pBlock.GetNoDataMaskVal(0, lCol, lRow) = 0 Then
                    IsNoData(lRow) = True
                Else
                    Data(lRow) = CDbl(pBlock.GetVal(0, lCol, lRow))
                End If
            Next
            ReleaseCOMObject(pBlock)
            ReadOneColumn = True
        Catch ex As Exception
            G_ERROR = True
            If G_DEBUG Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If
        End Try
    End Function

    ''' <summary>
    ''' Returns an n x 2 array in which column 0 is the line length inside a cell and column 1 is
    ''' that cell's value, ordered from pFPnt to pTPnt. It returns Nothing when either end lies
    ''' outside the extent, when the two ends are equal, or when nothing is recorded. Only the block
    ''' of cells under the line's bounding box is read from the given band.
    ''' </summary>
    Friend Function IntersectLineRaster(ByVal pFPnt As IPoint, ByVal pTPnt As IPoint, ByVal Band As Integer) As Double(,)
        Dim bReverse As Boolean
        Dim lCnt As Integer
        Dim dDist As Double
        Dim dLengths() As Double
        Dim i As Integer
        Dim pBlock As IPixelBlock3
        Dim pBlockSize, pBlockTLC As IPnt
        Dim dLineXMax, dLineXMin, dLineYMax, dLineYMin As Double
        Dim dValues() As Double
        Dim lColCnt, lMaxCol, lMinCol, lRowCnt, lMaxRow, lMinRow As Integer
        Dim dAngle As Double
        Dim lCol, lRow As Integer
        Dim dX1, dY1, dDX, dDY, dSegment, dSegmentRow, dOffX, dOffY, dEdgeY As Double
        Dim lEndCol, lEndRow As Integer
        Dim dX2, dY2, dNewX, dNewY, dEdgeX As Double
        Dim dResults(,) As Double
        Try
            If pFPnt.X < dXMin OrElse pFPnt.X > dXMax OrElse pFPnt.Y < dYMin OrElse pFPnt.Y > dYMax OrElse _
               pTPnt.X < dXMin OrElse pTPnt.X > dXMax OrElse pTPnt.Y < dYMin OrElse pTPnt.Y > dYMax Then
                Return Nothing
            End If
            If pFPnt.X = pTPnt.X AndAlso pFPnt.Y = pTPnt.Y Then
                Return Nothing
            End If

            bReverse = False
            lCnt = 0
            ' Both lists start with room for 101 entries and grow by 100 whenever lCnt passes the
            ' upper bound.
            ReDim dLengths(100)
            ReDim dValues(100)
            ' All walking goes from the left end to the right end, and down a vertical line.
            ' bReverse makes the final copy restore the order from pFPnt to pTPnt.
            If pTPnt.X < pFPnt.X OrElse (pTPnt.X = pFPnt.X AndAlso pTPnt.Y > pFPnt.Y) Then
                bReverse = True
            End If

            dLineXMin = Math.Min(pFPnt.X, pTPnt.X)
            dLineXMax = Math.Max(pFPnt.X, pTPnt.X)
            dLineYMin = Math.Min(pFPnt.Y, pTPnt.Y)
            dLineYMax = Math.Max(pFPnt.Y, pTPnt.Y)

            ' Top-left cell of the bounding box, found by flooring. A line touching only the right
            ' edge or the bottom edge would land one past the band, so it is moved back one cell.
            lMinCol = CInt(Int((dLineXMin - dXMin) / dCellSizeX))
            lMinRow = CInt(Int((dYMax - dLineYMax) / dCellSizeY))
            If dLineXMin = dXMax Then
                lMinCol = lMinCol - 1
            End If
            If dLineYMax = dYMin Then
                lMinRow = lMinRow - 1
            End If

            ' An end lying exactly on a cell boundary belongs to the cell before it. With XMin 0
            ' and cell size 10, a right end at 30 gives lMaxCol 2, while 31 gives 3. A vertical
            ' line keeps lMaxCol equal to lMinCol.
            dDist = (dLineXMax - dXMin) / dCellSizeX
            If dDist - Int(dDist) = 0 Then
                If dLineXMin = dLineXMax Then
                    lMaxCol = lMinCol
                Else
                    lMaxCol = CInt(Int(dDist) - 1)
                End If
            Else
                lMaxCol = CInt(Int(dDist))
            End If

            ' Same rule for rows: a bottom end exactly on a row boundary belongs to the row above.
            dDist = (dYMax - dLineYMin) / dCellSizeY
            If dDist - Int(dDist) = 0 Then
                If dLineYMin = dLineYMax Then
                    lMaxRow = lMinRow
                Else
                    lMaxRow = CInt(Int(dDist) - 1)
                End If
            Else
                lMaxRow = CInt(Int(dDist))
            End If

            lRowCnt = lMaxRow - lMinRow + 1
            lColCnt = lMaxCol - lMinCol + 1

            pBlockSize = New PntClass
            pBlockTLC = New PntClass
            ' Block indexes below are local, so band cell (c, r) is read at (c - lMinCol, r -
            ' lMinRow).
            pBlockSize.SetCoords(lColCnt, lRowCnt)
            pBlockTLC.SetCoords(lMinCol, lMinRow)
            Dim pBandRawP As IRawPixels = CType(pRBC.Item(Band), IRawPixels)
            pBlock = CType(pBandRawP.CreatePixelBlock(pBlockSize), IPixelBlock3)
            pBlock.PixelType(0) = pReadRstPixelType
            pBandRawP.Read(pBlockTLC, CType(pBlock, IPixelBlock))

            ' Vertical line case. The entries are stored as the top partial cell, then each full
            ' cell between with length dCellSizeY, then the bottom partial cell. No NoData mask is
            ' consulted in this case.
            If dLineXMax = dLineXMin Then
                ' A vertical line within one cell gets a single entry covering its whole length.
                If lRowCnt = 1 Then
                    dDist = dLineYMax - dLineYMin
                    If lCnt > dLengths.GetUpperBound(0) Then
                        ReDim Preserve dLengths(dLengths.GetUpperBound(0) + 100)
                        ReDim Preserve dValues(dValues.GetUpperBound(0) + 100)
                    End If
                    dLengths(lCnt) = dDist
                    dValues(lCnt) = CDbl(pBlock.GetVal(0, 0, 0))
                    lCnt += 1
                Else
                    ' Top piece, from the line's top down to the bottom edge of lMinRow. Example
                    ' with YMax 1000, cell size 10 and a line from 975 down to 942: the top piece
                    ' is 975-970 = 5, rows 3 and 4 add 10 each, and the bottom piece is 950-942 =
                    ' 8, for a total of 33. A negative piece logs an error and returns Nothing.
                    dDist = dLineYMax - (dYMax - (lMinRow + 1) * dCellSizeY)
                    If dDist < 0 Then
                        MsgLog.AddMessage("An unexpected degeneracy has been encountered when intersecting a line with a raster. Please email me (support@raster-tools.example) with a small sample of data I can use to replicate this problem and I will resolve it.", SEMessageType.mtError)
                        G_ERROR = True
                        Return Nothing
                    End If
                    If lCnt > dLengths.GetUpperBound(0) Then
                        ReDim Preserve dLengths(dLengths.GetUpperBound(0) + 100)
                        ReDim Preserve dValues(dValues.GetUpperBound(0) + 100)
                    End If
                    dLengths(lCnt) = dDist
                    dValues(lCnt) = CDbl(pBlock.GetVal(0, 0, 0))
                    lCnt += 1

                    If lMaxRow - lMinRow > 1 Then
                        For i = 1 To lMaxRow - lMinRow - 1
                            If lCnt > dLengths.GetUpperBound(0) Then
                                ReDim Preserve dLengths(dLengths.GetUpperBound(0) + 100)
                                ReDim Preserve dValues(dValues.GetUpperBound(0) + 100)
                            End If
                            dLengths(lCnt) = dCellSizeY
                            dValues(lCnt) = CDbl(pBlock.GetVal(0, 0, i))
                            lCnt += 1
                        Next
                    End If

                    ' Bottom piece, from the top edge of lMaxRow down to the line's lower end.
                    dDist = dYMax - lMaxRow * dCellSizeY - dLineYMin
                    If dDist < 0 Then
                        MsgLog.AddMessage("An unexpected degeneracy has been encountered when intersecting a line with a raster. Please email me (support@raster-tools.example) with a small sample of data I can use to replicate this problem and I will resolve it.", SEMessageType.mtError)
                        G_ERROR = True
                        Return Nothing
                    End If
                    If lCnt > dLengths.GetUpperBound(0) Then
                        ReDim Preserve dLengths(dLengths.GetUpperBound(0) + 100)
                        ReDim Preserve dValues(dValues.GetUpperBound(0) + 100)
                    End If
                    dLengths(lCnt) = dDist
                    dValues(lCnt) = CDbl(pBlock.GetVal(0, 0, lMaxRow - lMinRow))
                    lCnt += 1
                End If
            ElseIf dLineYMin = dLineYMax Then
                If lColCnt = 1 Then
                    dDist = dLineXMax - dLineXMin
                    If lCnt > dLengths.GetUpperBound(0) Then
                        ReDim Preserve dLengths(dLengths.GetUpperBound(0) + 100)
                        ReDim Preserve dValues(dValues.GetUpperBound(0) + 100)
                    End If
                    dLengths(lCnt) = dDist
                    dValues(lCnt) = CDbl(pBlock.GetVal(0, 0, 0))
                    lCnt += 1
                Else
                    ' Left piece, up to the right edge of lMinCol. Example with XMin 0 and cell
                    ' size 10 for a line from 12 to 37: 8 in column 1, 10 in column 2 and 7 in
                    ' column 3, for a total of 25.
                    dDist = dXMin + (lMinCol + 1) * dCellSizeX - dLineXMin
                    If dDist < 0 Then
                        MsgLog.AddMessage("An unexpected degeneracy has been encountered when intersecting a line with a raster. Please email me (support@raster-tools.example) with a small sample of data I can use to replicate this problem and I will resolve it.", SEMessageType.mtError)
                        G_ERROR = True
                        Return Nothing
                    End If
                    If lCnt > dLengths.GetUpperBound(0) Then
                        ReDim Preserve dLengths(dLengths.GetUpperBound(0) + 100)
                        ReDim Preserve dValues(dValues.GetUpperBound(0) + 100)
                    End If
                    dLengths(lCnt) = dDist
                    dValues(lCnt) = CDbl(pBlock.GetVal(0, 0, 0))
                    lCnt += 1

                    If lMaxCol - lMinCol > 1 Then
                        For i = 1 To lMaxCol - lMinCol - 1
                            If lCnt > dLengths.GetUpperBound(0) Then
                                ReDim Preserve dLengths(dLengths.GetUpperBound(0) + 100)
                                ReDim Preserve dValues(dValues.GetUpperBound(0) + 100)
                            End If
                            dLengths(lCnt) = dCellSizeX
                            dValues(lCnt) = CDbl(pBlock.GetVal(0, i, 0))
                            lCnt += 1
                        Next
                    End If

                    dDist = dLineXMax - (dXMin + lMaxCol * dCellSizeX)
                    If dDist < 0 Then
                        MsgLog.AddMessage("An unexpected degeneracy has been encountered when intersecting a line with a raster. Please email me (support@raster-tools.example) with a small sample of data I can use to replicate this problem and I will resolve it.", SEMessageType.mtError)
                        G_ERROR = True
                        Return Nothing
                    End If
                    If lCnt > dLengths.GetUpperBound(0) Then
                        ReDim Preserve dLengths(dLengths.GetUpperBound(0) + 100)
                        ReDim Preserve dValues(dValues.GetUpperBound(0) + 100)
                    End If
                    dLengths(lCnt) = dDist
                    dValues(lCnt) = CDbl(pBlock.GetVal(0, lMaxCol - lMinCol, 0))
                    lCnt += 1
                End If
            Else
                ' The sloped case always walks from the left end to the right end. dAngle lies
                ' strictly between -90 and 90 degrees, and a negative angle means the line falls
                ' toward the right.
                If pTPnt.X < pFPnt.X Then
                    dAngle = Math.Atan((pFPnt.Y - pTPnt.Y) / (pFPnt.X - pTPnt.X))
                    dX1 = pTPnt.X
                    dY1 = pTPnt.Y
                    dX2 = pFPnt.X
                    dY2 = pFPnt.Y
                Else
                    dAngle = Math.Atan((pTPnt.Y - pFPnt.Y) / (pTPnt.X - pFPnt.X))
                    dX1 = pFPnt.X
                    dY1 = pFPnt.Y
                    dX2 = pTPnt.X
                    dY2 = pTPnt.Y
                End If

                ' A falling line starts in the top-left cell of the box and ends in the
                ' bottom-right one, so rows increase as the walk goes on.
                If dAngle < 0 Then
                    lCol = lMinCol
                    lRow = lMinRow
                    lEndCol = lMaxCol
                    lEndRow = lMaxRow
                    Do
                        ' dSegment is the distance left to the right end. When it is zero the walk
                        ' has reached the end.
                        dSegment = ModVectorTools.DistanceBetweenCoords(dX1, dY1, dX2, dY2)
                        If dSegment = 0 Then
                            Exit Do
                        End If
                        ' In the end cell the whole remaining distance is recorded, and the walk
                        ' stops.
                        If lRow = lEndRow AndAlso lCol = lEndCol Then
                            If Not pBlock.HasNoData(0) OrElse (pBlock.HasNoData(0) And pBlock.GetNoDataMaskVal(0, lCol - lMinCol, lRow - lMinRow) = 1) Then
                                If lCnt > dLengths.GetUpperBound(0) Then
                                    ReDim Preserve dLengths(dLengths.GetUpperBound(0) + 100)
                                    ReDim Preserve dValues(dValues.GetUpperBound(0) + 100)
                                End If
                                dLengths(lCnt) = dSegment
                                dValues(lCnt) = CDbl(pBlock.GetVal(0, lCol - lMinCol, lRow - lMinRow))
                                lCnt += 1
                            End If
                            Exit Do
                        End If

                        ' Distances along the line to the cell's right edge (dSegment) and to its
                        ' bottom edge (dSegmentRow) are both positive here. Whichever is shorter
                        ' is the edge crossed first. On a tie the column branch runs, and it also
                        ' steps the row when it comes out exactly at the corner.
                        dEdgeY = dYMax - (lRow + 1) * dCellSizeY
                        dEdgeX = dXMin + (lCol + 1) * dCellSizeX
                        dDX = dEdgeX - dX1
                        dDY = dY1 - dEdgeY
                        dSegment = dDX / Math.Cos(dAngle)
                        dSegmentRow = -dDY / Math.Sin(dAngle)
                        ' Example from (5,95) to (25,85) with cell size 10 and YMax 100: the line
                        ' crosses x=10 first (5.59 in cell 0,0), then y=90 (5.59 in cell 1,0),
                        ' then x=20 (5.59 in cell 1,1). The last 5.59 falls in end cell (2,1), and
                        ' the four pieces add up to the full length of 22.36.
                        If dSegmentRow < dSegment Then
                            dOffX = -dDY / Math.Tan(dAngle)
                            dNewX = dX1 + dOffX
                            dNewY = dEdgeY
                            ' NoData cells add no entry, but the walk still moves past them, so
                            ' the recorded lengths can add up to less than the line.
                            If Not pBlock.HasNoData(0) OrElse (pBlock.HasNoData(0) And pBlock.GetNoDataMaskVal(0, lCol - lMinCol, lRow - lMinRow) = 1) Then
                                If lCnt > dLengths.GetUpperBound(0) Then
                                    ReDim Preserve dLengths(dLengths.GetUpperBound(0) + 100)
                                    ReDim Preserve dValues(dValues.GetUpperBound(0) + 100)
                                End If
                                dLengths(lCnt) = dSegmentRow
                                dValues(lCnt) = CDbl(pBlock.GetVal(0, lCol - lMinCol, lRow - lMinRow))
                                lCnt += 1
                            End If
                            lRow += 1
                            If dNewX = dEdgeX Then
                                lCol += 1
                            End If
                            dX1 = dNewX
                            dY1 = dNewY
                        Else
                            dOffY = dDX * Math.Tan(dAngle)
                            dNewX = dEdgeX
                            dNewY = dY1 + dOffY
                            If Not pBlock.HasNoData(0) OrElse (pBlock.HasNoData(0) And pBlock.GetNoDataMaskVal(0, lCol - lMinCol, lRow - lMinRow) = 1) Then
                                If lCnt > dLengths.GetUpperBound(0) Then
                                    ReDim Preserve dLengths(dLengths.GetUpperBound(0) + 100)
                                    ReDim Preserve dValues(dValues.GetUpperBound(0) + 100)
                                End If
                                dLengths(lCnt) = dSegment
                                dValues(lCnt) = CDbl(pBlock.GetVal(0, lCol - lMinCol, lRow - lMinRow))
                                lCnt += 1
                            End If
                            lCol += 1
                            If dNewY = dEdgeY Then
                                lRow += 1
                            End If
                            dX1 = dNewX
                            dY1 = dNewY
                        End If
                    Loop
                Else
                    ' A rising line starts at the bottom-left cell (lMaxRow) and ends at the
                    ' top-right cell (lMinRow). The horizontal edge tested is the top of the
                    ' current row, and rows decrease as the walk goes on.
                    lCol = lMinCol
                    lRow = lMaxRow
                    lEndCol = lMaxCol
                    lEndRow = lMinRow
                    Do
                        dSegment = ModVectorTools.DistanceBetweenCoords(dX1, dY1, dX2, dY2)
                        If dSegment = 0 Then
                            Exit Do
                        End If
                        If lRow = lEndRow AndAlso lCol = lEndCol Then
                            If Not pBlock.HasNoData(0) OrElse (pBlock.HasNoData(0) And pBlock.GetNoDataMaskVal(0, lCol - lMinCol, lRow - lMinRow) = 1) Then
                                If lCnt > dLengths.GetUpperBound(0) Then
                                    ReDim Preserve dLengths(dLengths.GetUpperBound(0) + 100)
                                    ReDim Preserve dValues(dValues.GetUpperBound(0) + 100)
                                End If
                                dLengths(lCnt) = dSegment
                                dValues(lCnt) = CDbl(pBlock.GetVal(0, lCol - lMinCol, lRow - lMinRow))
                                lCnt += 1
                            End If
                            Exit Do
                        End If

                        dEdgeY = dYMax - lRow * dCellSizeY
                        dEdgeX = dXMin + (lCol + 1) * dCellSizeX
                        dDX = dEdgeX - dX1
                        dDY = dEdgeY - dY1
                        ' With a positive angle and the edge above the current point, both
                        ' distances are positive.
                        dSegment = dDX / Math.Cos(dAngle)
                        dSegmentRow = dDY / Math.Sin(dAngle)
                        If dSegmentRow < dSegment Then
                            dOffX = dDY / Math.Tan(dAngle)
                            dNewX = dX1 + dOffX
                            dNewY = dEdgeY
                            If Not pBlock.HasNoData(0) OrElse (pBlock.HasNoData(0) And pBlock.GetNoDataMaskVal(0, lCol - lMinCol, lRow - lMinRow) = 1) Then
                                If lCnt > dLengths.GetUpperBound(0) Then
                                    ReDim Preserve dLengths(dLengths.GetUpperBound(0) + 100)
                                    ReDim Preserve dValues(dValues.GetUpperBound(0) + 100)
                                End If
                                dLengths(lCnt) = dSegmentRow
                                dValues(lCnt) = CDbl(pBlock.GetVal(0, lCol - lMinCol, lRow - lMinRow))
                                lCnt += 1
                            End If
                            lRow -= 1
                            If dNewX = dEdgeX Then
                                lCol += 1
                            End If
                            dX1 = dNewX
                            dY1 = dNewY
                        Else
                            dOffY = dDX * Math.Tan(dAngle)
                            dNewX = dEdgeX
                            dNewY = dY1 + dOffY
                            If Not pBlock.HasNoData(0) OrElse (pBlock.HasNoData(0) And pBlock.GetNoDataMaskVal(0, lCol - lMinCol, lRow - lMinRow) = 1) Then
                                If lCnt > dLengths.GetUpperBound(0) Then
                                    ReDim Preserve dLengths(dLengths.GetUpperBound(0) + 100)
                                    ReDim Preserve dValues(dValues.GetUpperBound(0) + 100)
                                End If
                                dLengths(lCnt) = dSegment
                                dValues(lCnt) = CDbl(pBlock.GetVal(0, lCol - lMinCol, lRow - lMinRow))
                                lCnt += 1
                            End If
                            lCol += 1
                            If dNewY = dEdgeY Then
                                lRow -= 1
                            End If
                            dX1 = dNewX
                            dY1 = dNewY
                        End If
                    Loop
                End If
            End If

            ' Occurs when every crossed cell of a sloped line is NoData.
            If lCnt = 0 Then
                Return Nothing
            End If

            ' Row i holds one cell crossing. When the input ran right to left, or up a vertical
            ' line, the rows are written backwards so that row 0 is always at pFPnt.
            ReDim dResults(lCnt - 1, 1)
            If bReverse Then
                For i = 0 To lCnt - 1
                    dResults(lCnt - i - 1, 0) = dLengths(i)
                    dResults(lCnt - i - 1, 1) = dValues(i)
                Next
            Else
                For i = 0 To lCnt - 1
                    dResults(i, 0) = dLengths(i)
                    dResults(i, 1) = dValues(i)
                Next
            End If
            Return dResults
        Catch ex As Exception
            G_ERROR = True
            If G_DEBUG Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Releases the per-cell objects, the strip objects, the band, the dataset and the workspaces,
    ''' in that order. Call it only after the last read. It does not release pSR or pRStats.
    ''' </summary>
    Friend Sub ReleaseCOMObjects()
        ReleaseCOMObject(pPB2)
        ReleaseCOMObject(pRawP2)
        ReleaseCOMObject(pSize2)
        ReleaseCOMObject(pTLC2)
        ReleaseCOMObject(pSize)
        ReleaseCOMObject(pTLC)
        ReleaseCOMObject(pPB)
        ReleaseCOMObject(pRawP)
        ReleaseCOMObject(pRB)
        ReleaseCOMObject(pRP)
        ReleaseCOMObject(pRBC)
        ReleaseCOMObject(pRDS)
        ReleaseCOMObject(pRWS)
        ReleaseCOMObject(pWSF)
        ReleaseCOMObject(pRWSEx)
        ReleaseCOMObject(pWS)
    End Sub
End Class
End Namespace
