Imports System
Imports System.IO
Imports System.Windows.Forms
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Namespace RENVILIA.AOAnalysis
    ''' <summary>Combats one of the ESRI band writers ability to ONLY update to disk when a pix. blk is
    ''' written to exactly the full width of the raster. For our purposes, the RTRasterWriter wraps one of 
    ''' the ESRI band writers and is set to write exactly one row at a time and this effort, although slow in
    ''' VB 6, should be able to handle very large rasters.</summary>
    Class RTRasterWriter
        Private sDir, sName, sExt, sGDBName As String
        Private bGRID, bIMG, bTIFF, bRST, bBMP, bPGDB, bFileGDB, bRExists, bWSExists, bEditing As Boolean
        Private ErrorStatus As Integer
        Friend MsgLog As UTMessageLog

        Private bClosed As Boolean
        Private pWS As IWorkspace
        Private pRWSEx As IRasterWorkspaceEx
        Private pWSF As IWorkspaceFactory = Nothing
        Private pRWS As IRasterWorkspace2 = Nothing
        Private pPropertySet As IPropertySet
        Private pWSEdit As IWorkspaceEdit
        Private pRDS As IRasterDataset = Nothing
        Private pRBC As IRasterBandCollection = Nothing
        Private pRP As IRasterProps = Nothing
        Private pRB As IRasterBand = Nothing
        Private pRawP As IRawPixels = Nothing
        Private pPB As IPixelBlock3 = Nothing
        Private pTLC As IPnt = Nothing
        Private pSize As IPnt = Nothing
        Private pSR As ISpatialReference = Nothing
        ''' <summary>
        ''' These second position, size, raw pixel and block objects are used only by
        ''' SetCellValueByCellCoords. Single cell writes therefore never move pTLC or pSize, which
        ''' the current writer window still needs.
        ''' </summary>
        Private pTLC2 As IPnt = Nothing
        Private pSize2 As IPnt = Nothing
        Private pRawP2 As IRawPixels = Nothing
        Private pPB2 As IPixelBlock3 = Nothing
        Private lBand, lBandCnt As Integer
        Private dCellSizeX, dCellSizeY, dXMin, dXMax, dYMin, dYMax As Double
        Private pPixelType As rstPixelType
        Private lRows, lCols As Integer
        Private dNDV As Double
        ''' <summary>
        ''' lWindowRows changes when a partial last window or a row-specific window is requested.
        ''' lInitialWindowRows keeps the full height from SetWriterWindow, which window positions
        ''' are measured against.
        ''' </summary>
        Private lWindowCellCnt, lWindowCnt, lWindowRows, lWindowCols As Integer
        Private lInitialWindowRows As Integer
        Private WindowYMin, WindowYMax As Double

        Private sFormat As String
        Private ErrorCode As Integer

        Friend Sub New(ByRef MessageLog As UTMessageLog)
            ' NoData starts at Double.MinValue until SetWriterWindow reads the band's own NoData
            ' value through GetNoDataValue.
            dNDV = Double.MinValue
            ' This default window holds 5,000,000 cells. At 2,000 columns, that is Int(5000000 /
            ' 2000) = 2,500 rows per pixel block.
            lWindowCellCnt = 5000000
            MsgLog = MessageLog
        End Sub

        ''' <summary>attempts to create a new output raster or open an existing one set for writing to new output</summary>
        ''' <param name="sFullPath">this full path to the output raster mimics the ESRI raster I/O functions' path 
        ''' to output rasters</param>
        ''' <param name="PixelType">the pixel depth of the output raster</param>
        ''' <param name="BandCount">the number of bands for the output raster. setting this to more than the input
        ''' raster(s) allows for the concatenation of bands</param>
        Friend Function OpenRasterDataset(ByVal sFullPath As String, ByVal PixelType As ESRI.ArcGIS.Geodatabase.rstPixelType, ByVal BandCount As Integer, ByVal CellSizeX As Double, ByVal CellSizeY As Double, _
            ByVal Rows As Integer, ByVal Columns As Integer, ByVal LowerLeftX As Double, ByVal LowerLeftY As Double, ByVal SpatialReference As ISpatialReference) As Integer
            Try
                ParseFullPath(sFullPath)
                ' A new output is never written over an existing dataset. The caller gets status 2
                ' and the global error flag is set.
                If bRExists = True Then
                    ErrorStatus = 2
                    MsgLog.AddMessage("The specified output raster dataset already exists: " & sFullPath, SEMessageType.mtError)
                    G_ERROR = True
                    Return ErrorStatus
                End If
                If bWSExists = True Then
                    If bGRID = True Or bTIFF = True Or bIMG = True Then
                        pWSF = New RasterWorkspaceFactory
                        pWS = pWSF.OpenFromFile(sDir, 0)
                        pRWS = CType(pWS, IRasterWorkspace2)
                    ElseIf bPGDB = True Or bFileGDB = True Then
                        If bPGDB = True Then
                            pWSF = New AccessWorkspaceFactory
                            pWS = pWSF.OpenFromFile(sDir & "\" & sGDBName & ".mdb", 0)
                        Else
                            pWSF = New FileGDBWorkspaceFactory
                            pWS = pWSF.OpenFromFile(sDir & "\" & sGDBName & ".gdb", 0)
                        End If
                        pRWSEx = CType(pWS, IRasterWorkspaceEx)
                        pWSEdit = CType(pWS, IWorkspaceEdit)
                    End If
                Else
                    If bGRID = True Or bTIFF = True Or bIMG = True Then
                        ' CreateDirectory can return without making the folder, so the folder is
                        ' checked again and status 2 is returned if it is missing.
                        Directory.CreateDirectory(sDir)
                        If Directory.Exists(sDir) = False Then
                            ErrorStatus = 2
                            MsgLog.AddMessage("Could not automatically create this directory: " & sDir, SEMessageType.mtError)
                            Return ErrorStatus
                        End If
                        pWSF = New RasterWorkspaceFactory
                        pWS = pWSF.OpenFromFile(sDir, 0)
                        pRWS = CType(pWS, IRasterWorkspace2)
                    ElseIf bPGDB = True Or bFileGDB = True Then
                        If Directory.Exists(sDir) = False Then
                            Directory.CreateDirectory(sDir)

                            If Directory.Exists(sDir) = False Then
                                ErrorStatus = 2
                                MsgLog.AddMessage("Could not automatically create this directory: " & sDir, SEMessageType.mtError)
                                Return ErrorStatus
                            End If
                        End If

                        ' ParseFullPath sets bPGDB only when the .mdb file already exists, which
                        ' also sets bWSExists. So this branch only runs for a file geodatabase,
                        ' and the .gdb is created here before it is opened.
                        pPropertySet = New PropertySet
                        pWSF = New FileGDBWorkspaceFactory
                        pWSF.Create(sDir, sGDBName, pPropertySet, 0)
                        pWS = pWSF.OpenFromFile(sDir & "\" & sGDBName & ".gdb", 0)
                        pRWSEx = CType(pWS, IRasterWorkspaceEx)
                        pWSEdit = CType(pWS, IWorkspaceEdit)
                    End If
                End If
                dCellSizeX = CellSizeX
                dCellSizeY = CellSizeY
                lBandCnt = BandCount
                pSR = SpatialReference
                lCols = Columns
                lRows = Rows
                dXMin = LowerLeftX
                dYMin = LowerLeftY
                ' The extent is taken from the lower-left corner and the grid size. For example,
                ' LowerLeftX 500000 with 100 columns of 30 gives XMax 503000.
                dXMax = dXMin + lCols * dCellSizeX
                dYMax = dYMin + lRows * dCellSizeY
                pPixelType = PixelType
                ' The switch to IMG happens after ParseFullPath. sExt and sFormat are replaced
                ' here, so CreateOutput builds the dataset name with ".img".
                If pPixelType = rstPixelType.PT_UCHAR And bGRID = True Then
                    MsgLog.AddMessage("The format of the output raster has been automatically changed to IMG, which provides more robust support for the specified (input) raster data type than does the grid format. This does not affect your analysis, it is a preventative measure to avoid a known format issue.", SEMessageType.mtWarning)
                    bGRID = False
                    bIMG = True
                    sExt = ".img"
                    sFormat = "IMAGINE Image"
                End If
                CreateOutput()
                ' ErrorCode is set to 1 by CreateOutput when the dataset cannot be created. The
                ' status-2 returns above come from ErrorStatus instead.
                Return ErrorCode
            Catch ex As Exception
                G_ERROR = True
                If G_DEBUG = True Then ShowErrorMessage(ex) Else Throw
            End Try
        End Function

        ''' <summary>tests if given path to a raster dataset corresponds to a valid path and raster that can
        ''' be opened, returns False and sets an error if not. Otherwise sets up a raster to read from in this class</summary>
        ''' <param name="sFullPath">Contains the path to the input raster dataset what we want to create a
        ''' ESRI raster band of, complete with extension if this is a file-based raster, as in:
        ''' "D:\MyRasters\Test1.img". Otherwise, specify the the full path relative to
        ''' a geodatabase, as in: "C:\MyGeodatabase.gdb\Test1"</param>
        Friend Function OpenExistingRasterDataset(ByVal sFullPath As String) As Boolean
            Try
                ParseFullPath(sFullPath)
                If bRExists = False Then
                    ErrorStatus = 2
                    MsgLog.AddMessage("The specified raster dataset does not exist: " & sFullPath, SEMessageType.mtError)
                    Return False
                End If
                If bGRID = True Or bTIFF = True Or bIMG = True Then
                    pWSF = New RasterWorkspaceFactory
                    pWS = pWSF.OpenFromFile(sDir, 0)
                    pRWS = CType(pWS, IRasterWorkspace2)
                    pRDS = pRWS.OpenRasterDataset(sName & sExt)
                ElseIf bPGDB = True Or bFileGDB = True Then
                    If bPGDB = True Then
                        pWSF = New AccessWorkspaceFactory
                        pWS = pWSF.OpenFromFile(sDir & "\" & sGDBName & ".mdb", 0)
                    Else
                        pWSF = New FileGDBWorkspaceFactory
                        pWS = pWSF.OpenFromFile(sDir & "\" & sGDBName & ".gdb", 0)
                    End If
                    pRWSEx = CType(pWS, IRasterWorkspaceEx)
                    pWSEdit = CType(pWS, IWorkspaceEdit)
                    pRDS = pRWSEx.OpenRasterDataset(sName)
                End If

                If pRDS Is Nothing Then
                    MsgLog.AddMessage("Failed to open existing raster dataset.", SEMessageType.mtError)
                    Return False
                End If
                pRBC = CType(pRDS, IRasterBandCollection)
                ' Properties are read from whichever band lBand points at, which is 0 unless
                ' BandIndex was set earlier.
                pRB = pRBC.Item(lBand)
                pRP = CType(pRB, IRasterProps)
                dCellSizeX = pRP.MeanCellSize.X
                dCellSizeY = pRP.MeanCellSize.Y
                lBandCnt = pRBC.Count
                pSR = pRP.SpatialReference
                lCols = pRP.Width
                lRows = pRP.Height
                dXMin = pRP.Extent.XMin
                dYMin = pRP.Extent.YMin
                dXMax = pRP.Extent.XMax
                dYMax = pRP.Extent.YMax
                pPixelType = pRP.PixelType
                ' Window sizing needs lCols, lRows and the band, so it runs only after all the
                ' properties above are filled.
                SetWriterWindow()
            Catch ex As Exception
                G_ERROR = True
                If G_DEBUG = True Then ShowErrorMessage(ex) Else Throw
            End Try
            Return True
        End Function

        ''' <param name="sFullpath">the full path to the output, matching that of calls to the ESRI raster 
        ''' IO classes. Note that this function inits several of the globals in an effort to not have to deal
        ''' with reinitializing them before this method can be used in loops.</param>
        Private Sub ParseFullPath(ByVal sFullpath As String)
            ' Every flag and name is cleared first, so a second call in a loop does not keep the
            ' format or existence results of the previous path.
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
            Try
                ' The path must contain a backslash or "/". Without one, LastIndexOfAny returns
                ' -1, Substring throws, and the catch below sets G_ERROR.
                sDir = sFullpath.Substring(0, sFullpath.LastIndexOfAny("\/".ToCharArray))
                sName = sFullpath.Substring(sFullpath.LastIndexOfAny("\/".ToCharArray) + 1)
                ' A geodatabase raster is written as "folder\gdbname!raster". For example,
                ' "C:\Data\Work!Slope" gives sDir "C:\Data", sGDBName "Work" and sName "Slope". A
                ' "!" at position 0 is not taken as a separator.
                If sName.IndexOf("!") > 0 Then 'get the gdb name
                    sGDBName = sName.Substring(0, sName.IndexOf("!"))
                    sName = sName.Substring(sName.IndexOf("!") + 1)
                    ' The geodatabase type is decided by whether an .mdb file exists. Anything
                    ' else is treated as a file geodatabase, whether or not the .gdb folder exists
                    ' yet.
                    If File.Exists(sDir & "\" & sGDBName & ".mdb") = True Then
                        bPGDB = True
                        bWSExists = True
                    Else
                        bFileGDB = True
                        If Directory.Exists(sDir & "\" & sGDBName & ".gdb") = True Then bWSExists = True
                    End If
                    ' Returning here skips the extension tests, so a geodatabase raster never gets
                    ' sExt or sFormat set by this method.
                    Return
                End If
                If Directory.Exists(sDir) = True Then
                    bWSExists = True
                End If
                ' EndsWith here is case-sensitive. A name such as "dem.IMG" falls through to the
                ' GRID branch with no extension.
                If sName.EndsWith(".img") = True Then
                    bIMG = True
                    sExt = ".img"
                    sFormat = "IMAGINE Image"
                    sName = sName.Substring(0, sName.LastIndexOf("."))
                    If File.Exists(sDir & "\" & sName & ".img") = True Then
                        bRExists = True
                    End If
                ElseIf sName.EndsWith(".tif") = True Then
                    bTIFF = True
                    sExt = ".tif"
                    sFormat = "TIFF"
                    sName = sName.Substring(0, sName.LastIndexOf("."))
                    If File.Exists(sDir & "\" & sName & ".tif") = True Then
                        bRExists = True
                    End If
                ElseIf sName.EndsWith(".bmp") = True Then
                    bBMP = True
                    sExt = ".bmp"
                    sFormat = "BMP"
                    sName = sName.Substring(0, sName.LastIndexOf("."))
                    If File.Exists(sDir & "\" & sName & ".bmp") = True Then
                        bRExists = True
                    End If
                ElseIf sName.EndsWith(".rst") = True Then
                    bRST = True
                    sExt = ".rst"
                    sFormat = "RST"
                    sName = sName.Substring(0, sName.LastIndexOf("."))
                    If File.Exists(sDir & "\" & sName & ".rst") = True Then
                        bRExists = True
                    End If
                Else 'no extension- assume grid
                    bGRID = True
                    sFormat = "GRID"
                    sExt = ""
                    ' A GRID raster is stored as a folder named after the raster, so its existence
                    ' is a directory test.
                    If Directory.Exists(sDir & "\" & sName) = True Then bRExists = True
                End If
            Catch ex As Exception
                G_ERROR = True
                If G_DEBUG = True Then ShowErrorMessage(ex) Else Throw
            End Try
        End Sub

        Private Sub CreateOutput()
            Dim pOrigin As IPoint
            pOrigin = New Point
            ' The origin is the lower-left corner. Only the file-based CreateRasterDataset call
            ' uses it.
            pOrigin.PutCoords(dXMin, dYMin)

            If bPGDB = True Or bFileGDB = True Then
                ' The geodatabase path takes its cell size from the storage definition and its
                ' spatial reference from the raster and geometry definitions. Width and height are
                ' applied afterwards in SetWriterWindow.
                pRDS = pRWSEx.CreateRasterDataset(sName, lBandCnt, pPixelType, CreateRasterStorageDef, "DEFAULTS", CreateRasterDef, CreateGeoDef)

            Else
                pRDS = pRWS.CreateRasterDataset(sName & sExt, sFormat, pOrigin, lCols, lRows, dCellSizeX, _
                    dCellSizeY, lBandCnt, pPixelType, pSR, True)
            End If
            If pRDS Is Nothing Then
                MsgLog.AddMessage("Could not create raster output.", SEMessageType.mtError)
                G_ERROR = True
                ErrorCode = 1
            Else
                pRBC = CType(pRDS, IRasterBandCollection)
                SetWriterWindow()
            End If
        End Sub

#Region " property definitions "
        Friend ReadOnly Property RasterDataSet() As IRasterDataset
            Get
                Return pRDS
            End Get
        End Property

        Friend Property BandIndex() As Integer
            Get
                Return lBand
            End Get
            Set(ByVal Value As Integer)
                'reset internal ESRI Raster Readers, since they were attached to the old band
                If Value >= 0 And Value < lBandCnt Then
                    lBand = Value
                    ' The raw pixel reader and pixel block belong to the old band, so the window
                    ' is rebuilt on the new band.
                    SetWriterWindow()
                End If
            End Set
        End Property

        Friend ReadOnly Property BandCount() As Integer
            Get
                Return lBandCnt
            End Get
        End Property

        Friend ReadOnly Property CellSizeX() As Double
            Get
                Return dCellSizeX
            End Get
        End Property

        Friend ReadOnly Property CellSizeY() As Double
            Get
                Return dCellSizeY
            End Get
        End Property

        Friend ReadOnly Property XMin() As Double
            Get
                Return dXMin
            End Get
        End Property

        Friend ReadOnly Property XMax() As Double
            Get
                Return dXMax
            End Get
        End Property

        Friend ReadOnly Property YMin() As Double
            Get
                Return dYMin
            End Get
        End Property

        Friend ReadOnly Property YMax() As Double
            Get
                Return dYMax
            End Get
        End Property

        Friend ReadOnly Property PixelType() As ESRI.ArcGIS.Geodatabase.rstPixelType
            Get
                Return pPixelType
            End Get
        End Property

        Friend ReadOnly Property Rows() As Double
            Get
                Return lRows
            End Get
        End Property

        Friend ReadOnly Property Columns() As Double
            Get
                Return lCols
            End Get
        End Property

        Friend ReadOnly Property TotalCellCount() As Double
            Get
                Return lRows * lCols
            End Get
        End Property

        Friend WriteOnly Property SetNodataValue() As Object
            Set(ByVal Value As Object)
                ' pRP exists only after a dataset has been opened or created. The value is passed
                ' straight to the band properties, and dNDV is not updated.
                pRP.NoDataValue = Value
            End Set
        End Property

        Friend ReadOnly Property NoDataValue() As Double
            Get
                Return dNDV
            End Get
        End Property

        Friend Property WriterWindowCellCount() As Integer
            Get
                Return lWindowCellCnt
            End Get
            Set(ByVal Value As Integer)
                ' Values outside 1 to 50,000,000 are ignored without an error. A valid value
                ' resizes and resets the window at once.
                If Value > 0 And Value <= 50000000 Then
                    lWindowCellCnt = Value
                    SetWriterWindow()
                End If
            End Set
        End Property

        Friend ReadOnly Property WriterWindowCount() As Integer
            Get
                Return lWindowCnt
            End Get
        End Property

        Friend ReadOnly Property WriterWindowSizeColumns() As Integer
            Get
                Return lWindowCols
            End Get
        End Property

        Friend ReadOnly Property WriterWindowYMin() As Double
            Get
                Return WindowYMin
            End Get
        End Property

        Friend ReadOnly Property WriterWindowYMax() As Double
            Get
                Return WindowYMax
            End Get
        End Property

        Friend ReadOnly Property WriterWindowSizeRows() As Integer
            Get
                Return lWindowRows
            End Get
        End Property

        Friend ReadOnly Property Folder() As String
            Get
                Return sDir
            End Get
        End Property

        Friend ReadOnly Property Name() As String
            Get
                Return sName
            End Get
        End Property

        Friend ReadOnly Property Extension() As String
            Get
                Return sExt
            End Get
        End Property

        Friend ReadOnly Property Format() As String
            Get
                Return sFormat
            End Get
        End Property
#End Region

        ''' <returns>Returns the requested Pixel Block, beginning at cell (0,index*lWindowCellCnt) and ending 
        ''' at (0,index*lWindowCellCnt+lWindowCellCnt - 1), but with the last block ending with the last row 
        ''' in the raster. Returns Nothing if the index is out of range.</returns>
        Friend Function GetWriterWindow(ByVal index As Integer, Optional ByVal ReadValues As Boolean = False) As IPixelBlock3
            If index >= 0 And index < lWindowCnt Then
                ' Windows are full-width bands of rows taken top-down. The last window takes only
                ' the remaining rows. For example, 2,500 rows in windows of 1,000 give three
                ' windows, and the last one is 2500 - 2*1000 = 500 rows starting at row 2000.
                If index = lWindowCnt - 1 Then 'last row iteration will usually be different from others
                    'reset window/pixel block for the partial last row
                    lWindowRows = lRows - Int(index * lInitialWindowRows)
                    pSize.SetCoords(lWindowCols, lWindowRows)
                    pPB = pRawP.CreatePixelBlock(pSize)
                    pTLC.SetCoords(0, lRows - lWindowRows)
                Else
                    pTLC.SetCoords(0, index * lInitialWindowRows)
                    pSize.SetCoords(lWindowCols, lInitialWindowRows)
                    lWindowRows = lInitialWindowRows
                End If
                ' The full window height is used so that a shorter last window still lines up. For
                ' example, YMax 4000000, 1,000 rows per window and cell size 30 give window 2 a
                ' YMax of 3940000.
                WindowYMax = dYMax - index * lInitialWindowRows * dCellSizeY
                WindowYMin = WindowYMax - lWindowRows * dCellSizeY
                pPB = pRawP.CreatePixelBlock(pSize)
                If ReadValues = True Then
                    pRawP.Read(pTLC, pPB)
                End If
                Return pPB
            End If
            Return Nothing
        End Function

        ''' <param name="StartRowIndex">This is the index of the first row in the specified block. 0 is the 
        ''' index of the first row in the entire raster. This should be within the range allowed by the 
        ''' current rasterwriter.</param>
        ''' <param name="EndRowIndex">This is the index of the last row in the specified block. 0 is the 
        ''' index of the first row in the entire raster. This should be within the range allowed by the 
        ''' current rasterwriter.</param>
        Friend Function GetWriterWindowByRows(ByVal StartRowIndex As Integer, ByVal EndRowIndex As Integer, Optional ByVal ReadValues As Boolean = False) As IPixelBlock3
            'this method differs from the GetWriterWindow(Integer) method in that this method uses the base 
            'rasterwriter window sizing, which allows the RasterWriter to store more than one row of pixels.
            Try
                ' This moves the shared pTLC and pSize. The next WriteWindowPixelBlock call writes
                ' to these rows, not to the last GetWriterWindow position.
                pTLC.SetCoords(0, StartRowIndex)
                lWindowRows = (EndRowIndex - StartRowIndex) + 1
                pSize.SetCoords(lWindowCols, lWindowRows)
                pPB = pRawP.CreatePixelBlock(pSize)
                If ReadValues = True Then
                    pRawP.Read(pTLC, pPB)
                End If
                Return pPB
            Catch ex As Exception
                G_ERROR = True
                If G_DEBUG = True Then ShowErrorMessage(ex) Else Throw
            End Try
            Return Nothing
        End Function

        '''<summary>If StartRowIndex, EndRowIndex = 0, lRows -1, StartColIndex, EndColIndex = 0, lCols-1, 
        '''the returned PB is the same as the base rasterwriter settings. EndRowIndex cannot be less than
        '''StartRowIndex.</summary>
        Friend Function GetWriterWindowSpecific(ByVal StartRowIndex As Integer, ByVal EndRowIndex As Integer, _
            ByVal StartColIndex As Integer, ByVal EndColIndex As Integer, Optional ByVal ReadValues As Boolean = False) As IPixelBlock3
            Try
                pTLC.SetCoords(StartColIndex, StartRowIndex)
                lWindowRows = (EndRowIndex - StartRowIndex) + 1
                ' This narrows lWindowCols, and GetWriterWindow and GetWriterWindowByRows reuse
                ' that width. Call ResetWriterWindow to return to full-width windows.
                lWindowCols = (EndColIndex - StartColIndex) + 1
                pSize.SetCoords(lWindowCols, lWindowRows)
                pPB = pRawP.CreatePixelBlock(pSize)
                If ReadValues = True Then
                    pRawP.Read(pTLC, pPB)
                End If
                Return pPB
            Catch ex As Exception
                G_ERROR = True
                If G_DEBUG = True Then ShowErrorMessage(ex) Else Throw
            End Try
            Return Nothing
        End Function

        ''' <summary>
        ''' The block is written at pTLC, which is whatever the most recent Get call set. Each write
        ''' must follow the Get call for the same window.
        ''' </summary>
        Friend Sub WriteWindowPixelBlock(ByVal PixelBlock As IPixelBlock3)
            pPB = PixelBlock
            pRawP.Write(pTLC, pPB)
        End Sub

        ''' <param name="AllBands">If False, then only the current band is rebuilt, otehrwise, all bands are</param>
        Friend Sub ComputeStatsAndHistogram(Optional ByVal AllBands As Boolean = False)
            Dim i As Integer
            If AllBands = True Then
                For i = 0 To lBandCnt - 1
                    pRB = pRBC.Item(i)
                    pRB.ComputeStatsAndHist()
                Next i
                ' pRB is pointed back at the selected band, so single-band calls made after the
                ' loop still act on it.
                pRB = pRBC.Item(lBand)
            Else
                pRB.ComputeStatsAndHist()
            End If
        End Sub

        ''' <param name="dX">UTM Easting value in output raster coordinates</param>
        ''' <param name="dY">UTM Northing value in output raster coordinates</param>
        Friend Function SetCellValue(ByVal dX As Double, ByVal dY As Double, ByVal value As Object) As Boolean
            Dim lCol, lRow As Integer
            ' Map coordinates become cell indices, with rows counted down from YMax. For example,
            ' XMin 500000, cell 30 and X 500075 give column 2, and YMax 4000000 with Y 3999950
            ' gives row 1. Int rounds toward negative infinity, so points left of or above the
            ' extent give negative indices and are rejected.
            lCol = CType(Int((dX - dXMin) / dCellSizeX), Integer)
            lRow = CType(Int((dYMax - dY) / dCellSizeY), Integer)
            Return SetCellValueByCellCoords(lCol, lRow, value)
        End Function

        ''' <param name="Column">Index of the column corresponding to the cell to set the value of</param>
        ''' <param name="Row">Index of the row corresponding to the cell to set the value of</param>
        ''' <param name="value">New value to assign to the specified cell</param>
        Friend Function SetCellValueByCellCoords(ByVal Column As Integer, ByVal Row As Integer, ByVal value As Object) As Boolean
            ' Cells outside the grid return False, and nothing is read or written.
            If (Column >= 0 And Column < lCols) And (Row >= 0 And Row < lRows) Then
                pSize2 = New Pnt
                pTLC2 = New Pnt
                pSize2.SetCoords(1, 1)
                pTLC2.SetCoords(Column, Row)
                ' This writes to the band held in pRB, which HasRasterTable and GetRasterTable can
                ' change.
                pRawP2 = CType(pRB, IRawPixels)
                pPB2 = pRawP2.CreatePixelBlock(pSize2)
                ' The cell is read before it is changed, so the pixel block arrives in the band's
                ' own pixel type and layout. Only element (0,0) of plane 0 is replaced.
                pRawP2.Read(pTLC2, pPB2)
                Dim varTemp As Object
                varTemp = pPB2.PixelData(0)
                varTemp(0, 0) = value
                pPB2.PixelData(0) = varTemp
                ' The single cell goes to the dataset right away and does not wait for the current
                ' window to be written.
                pRawP2.Write(pTLC2, pPB2)
                Return True
            Else
                Return False
            End If
        End Function

        ''' <summary>resets the bounds of the current projected subset</summary>
        Friend Sub ResetWriterWindow()
            SetWriterWindow()
        End Sub

        '''<summary> determines the bounds of the current writer window</summary>
        Private Sub SetWriterWindow()
            Dim pExt As IEnvelope
            If pRDS Is Nothing Then Return
            If pRBC Is Nothing Then Return
            pRB = pRBC.Item(lBand)
            pRP = CType(pRB, IRasterProps)
            ' Only geodatabase bands are given their width and height here. File-based datasets
            ' get them when CreateRasterDataset is called.
            If bPGDB = True Or bFileGDB = True Then
                pRP.Width = lCols
                pRP.Height = lRows
                pExt = New Envelope
                pExt.XMin = dXMin
                pExt.XMax = dXMax

                pExt.YMin = dYMin
                pExt.YMax = dYMax
                pRP.Extent = pExt

            End If
            dNDV = GetNoDataValue(pRP)
            pRP.NoDataValue = dNDV
            pPixelType = pRP.PixelType
            ' Each window must hold at least one full row. The cell count is therefore raised to
            ' the column count, up to the same 50,000,000 limit as WriterWindowCellCount.
            If lWindowCellCnt < lCols Then
                If lCols <= 50000000 Then
                    lWindowCellCnt = lCols
                Else
                    MsgLog.AddMessage("The raster is too large to process. Rasters with more than 50 million columns cannot be processed).", SEMessageType.mtError)

                    ' Returning here leaves the earlier window sizes and pixel objects unchanged.
                    Return
                End If
            End If
            lWindowCols = lCols
            ' For example, 5,000,000 cells over 3,000 columns give Int(1666.67) = 1666 rows. With
            ' 4,000 rows, 4000 Mod 1666 is not 0, so the count is Int(2.4) + 1 = 3 windows.
            lWindowRows = Int(lWindowCellCnt / lWindowCols)
            ' A raster shorter than one window is handled as one window of exactly lRows rows.
            If lWindowRows > lRows Then
                lWindowRows = lRows
                lWindowCnt = 1
            ElseIf lRows Mod lWindowRows = 0 Then
                lWindowCnt = CType(lRows / lWindowRows, Integer)
            Else
                lWindowCnt = CType(Int(lRows / lWindowRows) + 1, Integer)
            End If
            ' This is the full window height. GetWriterWindow measures positions from it after
            ' lWindowRows shrinks for the last window.
            lInitialWindowRows = lWindowRows
            pSize = New Pnt
            pTLC = New Pnt
            pSize.SetCoords(lWindowCols, lWindowRows)
            pTLC.SetCoords(0, 0)
            pRawP = CType(pRB, IRawPixels)
            pPB = pRawP.CreatePixelBlock(pSize)
        End Sub

        ''' <returns>returns the raster storage definition for this rasterwriter output raster</returns>
        Private Function CreateRasterStorageDef() As IRasterStorageDef
            Dim pRSD As IRasterStorageDef
            Dim pOutCellSize As IPnt
            pRSD = New RasterStorageDef
            pOutCellSize = New DblPnt
            pOutCellSize.SetCoords(dCellSizeX, dCellSizeY)
            pRSD.CellSize = pOutCellSize
            ' Geodatabase output is LZ77-compressed with pyramid level 0. The resample type
            ' applies only when pyramids are built.
            pRSD.CompressionType = esriRasterCompressionType.esriRasterCompressionLZ77
            pRSD.PyramidLevel = 0
            pRSD.PyramidResampleType = rstResamplingTypes.RSP_BilinearInterpolation
            Return pRSD
        End Function

        Private Function CreateRasterDef() As IRasterDef
            Dim pRDef As IRasterDef
            pRDef = New RasterDef
            pRDef.Description = "rasterdataset"
            pRDef.SpatialReference = pSR
            Return pRDef
        End Function

        Private Function CreateGeoDef() As IGeometryDef
            Dim pGeoDef As IGeometryDef
            Dim pGeoDefEdit As IGeometryDefEdit
            pGeoDef = New GeometryDef
            pGeoDefEdit = CType(pGeoDef, IGeometryDefEdit)
            ' The dataset footprint is a polygon, usually 4 points, in the output spatial
            ' reference.
            pGeoDefEdit.GeometryType = esriGeometryType.esriGeometryPolygon
            pGeoDefEdit.AvgNumPoints = 4
            pGeoDefEdit.GridCount = 1
            pGeoDefEdit.GridSize(0) = 0
            pGeoDefEdit.SpatialReference = pSR
            Return pGeoDef
        End Function

        ''' <summary>starts an edit operation for this raster</summary>
        Friend Sub StartEditing()
            ' Edit sessions apply only to geodatabases. File-based outputs skip this.
            If bPGDB = True Or bFileGDB = True Then
                ' If the workspace is already being edited, nothing starts and bEditing stays
                ' False, so StopEditing leaves that other session alone.
                If pWSEdit.IsBeingEdited = False Then
                    pWSEdit.StartEditing(False)
                    pWSEdit.StartEditOperation()
                    bEditing = True
                End If
            End If
        End Sub

        ''' <summary>stops an edit operation for this raster</summary>
        Friend Sub StopEditing()
            Try
                If bPGDB = True Or bFileGDB = True Then
                    If bEditing = True Then
                        If pWSEdit Is Nothing = False Then
                            pWSEdit.StopEditOperation()
                            ' Passing True saves the edits when the session ends.
                            If pWSEdit.IsBeingEdited = True Then pWSEdit.StopEditing(True)
                            bEditing = False
                        End If
                    End If
                End If
            Catch ex As Exception
                G_ERROR = True
                If G_DEBUG = True Then ShowErrorMessage(ex) Else Throw
            End Try
        End Sub

        ''' <summary>Used to release the ESRI object associated with this class</summary>
        Friend Sub Close()
            ' Edits are stopped and saved before the edit interface is dropped. This call does not
            ' release COM objects, which is left to ReleaseCOMObjects.
            StopEditing()
            pWSEdit = Nothing
            If pRWS Is Nothing = False Then pRWS = Nothing
            bClosed = True
        End Sub

        ''' <summary>This function checks to see if an output raster has an attribute table, builds it if it 
        ''' doesn't if BuildIfMissing = True</summary>
        Friend Function HasRasterTable(ByVal BandIdx As Integer, Optional ByVal BuildIfMissing As Boolean = False) As Boolean
            Dim HasTable As Boolean = False
            Try
                ' pRB is left on BandIdx after this call. Later SetCellValue and single-band
                ' statistics calls act on that band until BandIndex or ResetWriterWindow reselects
                ' one.
                pRB = pRBC.Item(BandIdx)
                pRB.HasTable(HasTable)
                If HasTable = True Then
                    Return True
                End If
                If BuildIfMissing = True Then
                    Dim pRDSEdit As IRasterDatasetEdit2
                    pRDSEdit = CType(pRDS, IRasterDatasetEdit2)
                    ' The table is built on the dataset, and then the band is asked again whether
                    ' it now has one.
                    pRDSEdit.BuildAttributeTable()
                    pRDSEdit = Nothing
                    pRB.HasTable(HasTable)
                    If HasTable = True Then Return True Else Return False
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
            End Try
        End Function

        Friend Function GetRasterTable(ByVal BandIdx As Integer) As ITable
            Dim HasTable As Boolean = False
            Dim pRDSEdit As IRasterDatasetEdit2
            Try
                pRB = pRBC.Item(BandIdx)
                pRB.HasTable(HasTable)
                If HasTable = True Then
                    Return pRB.AttributeTable
                End If
                ' Unlike HasRasterTable, this always tries to build a missing table before
                ' returning.
                pRDSEdit = CType(pRDS, IRasterDatasetEdit2)
                pRDSEdit.BuildAttributeTable()
                pRDSEdit = Nothing
                pRB.HasTable(HasTable)
                If HasTable = True Then
                    Return pRB.AttributeTable
                Else
                    Return Nothing
                End If
            Catch ex As Exception
                G_ERROR = True
                If G_DEBUG = True Then ShowErrorMessage(ex) Else Throw
            End Try
            Return Nothing
        End Function

        Friend Sub ReleaseCOMObjects()
            ' Objects are released from the pixel blocks upward, through the band and dataset, and
            ' the workspace is released last.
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
            ReleaseCOMObject(pWSEdit)
            ReleaseCOMObject(pPropertySet)
            ReleaseCOMObject(pRWS)
            ReleaseCOMObject(pWSF)
            ReleaseCOMObject(pRWSEx)
            ReleaseCOMObject(pWS)

        End Sub


    End Class 'RTRasterWriter

End Namespace
