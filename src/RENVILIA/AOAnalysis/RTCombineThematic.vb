'*******************************************************************************************
'** 
'** Filename: CombineThematic.vb
'** RT version: 1
'** Date modified: 28.4.2003
'**
'*******************************************************************************************
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geodatabase
Namespace RENVILIA.AOAnalysis
    ''' <summary>
    ''' Combines two integer thematic rasters into one output raster in which each cell holds a code
    ''' for the pair of input classes found at that location. It then adds RASTER1 and RASTER2
    ''' attribute fields that map each code back to the two input values. The caller sets both
    ''' readers and the output path, optionally calls SetExtent and sets a cell size, then calls
    ''' Calculate. Calculate picks the extent and cell size, creates the output through
    ''' RTRasterWriter, and fills it one row at a time from the top by sampling each input at output
    ''' cell centres. Progress goes through the inherited StatusMessage and InformProgress, and
    ''' failures are signalled through G_ERROR.
    ''' </summary>
    Friend Class RTCombineThematic
        Inherits BTProgressMonitor

        ''' <summary>
        ''' Calculate reads both readers directly, so both must be set before it is called.
        ''' </summary>
        Private RR1 As RTRasterReader
        Private RR2 As RTRasterReader
        Private RW As RTRasterWriter
        Private sRR1Fld As String
        Private sRR2Fld As String
        Private sOut As String
        Private sDir As String
        Private sName As String
        ''' <summary>
        ''' The extent is either supplied through SetExtent or overwritten inside Calculate with the
        ''' intersection of the two inputs.
        ''' </summary>
        Private XMin As Double
        Private XMax As Double
        Private YMin As Double
        Private YMax As Double
        ''' <summary>
        ''' A value of zero means the finer input cell size is used; Calculate stores the size it
        ''' chose back into this field.
        ''' </summary>
        Private CellSizeNew As Double

        ''' <summary>
        ''' This is set only by SetExtent, and it turns off both the intersection of the input
        ''' extents and the snapping of the lower-left corner to the input grid.
        ''' </summary>
        Private bExtent As Boolean

        ''' <summary>
        ''' The extent and cell size are not reset here, so they start at zero until SetExtent,
        ''' OutputCellsize or Calculate assigns them.
        ''' </summary>
        Friend Sub New()

            RR1 = Nothing
            RR2 = Nothing
            RW = Nothing
            sRR1Fld = ""
            sRR2Fld = ""
            sOut = ""
            bExtent = False

        End Sub

        Friend WriteOnly Property RasterReader1() As RTRasterReader
            Set(ByVal Value As RTRasterReader)
                RR1 = Value
            End Set
        End Property

        Friend WriteOnly Property RasterReader2() As RTRasterReader
            Set(ByVal Value As RTRasterReader)
                RR2 = Value
            End Set
        End Property

        Friend WriteOnly Property RasterReader1Field() As String
            Set(ByVal Value As String)
                sRR1Fld = Value
            End Set
        End Property

        Friend WriteOnly Property RasterReader2Field() As String
            Set(ByVal Value As String)
                sRR2Fld = Value
            End Set
        End Property

        Friend WriteOnly Property OutputRaster() As String
            Set(ByVal Value As String)
                sOut = Value
            End Set
        End Property

        ''' <summary>
        ''' These coordinates are used exactly as given; they are not aligned to either input's cell
        ''' grid.
        ''' </summary>
        Friend Sub SetExtent(ByVal X_Min As Double, ByVal X_Max As Double, ByVal Y_Min As Double, ByVal Y_Max As Double)

            XMin = X_Min
            XMax = X_Max
            YMin = Y_Min
            YMax = Y_Max

            bExtent = True

        End Sub

        ''' <summary>
        ''' Leaving this at zero makes Calculate use the smaller of the two input cell sizes.
        ''' </summary>
        Friend WriteOnly Property OutputCellsize() As Double
            Set(ByVal Value As Double)
                CellSizeNew = Value
            End Set
        End Property

        ''' <summary>
        ''' Returns True after the raster and its attribute table are written. It returns False on a
        ''' floating-point input, a failed output creation or a table problem. Exceptions are
        ''' rethrown unless G_DEBUG is set; in that case they are shown and the final Return False
        ''' is reached.
        ''' </summary>
        Friend Function Calculate() As Boolean

            Dim nCols As Integer
            Dim nRows As Integer
            Dim CellSizeRR1 As Double, CellSizeRR2 As Double

            Dim col As Integer, row As Integer
            Dim valuePB As Object
            Dim pt As ESRI.ArcGIS.Geodatabase.rstPixelType

            Dim PB1 As ESRI.ArcGIS.DataSourcesRaster.IPixelBlock3 = Nothing
            Dim PB2 As ESRI.ArcGIS.DataSourcesRaster.IPixelBlock3 = Nothing
            Dim PBW As ESRI.ArcGIS.DataSourcesRaster.IPixelBlock3 = Nothing
            Dim sRRval1() As Integer, sRRval2() As Integer
            Dim Val1 As Integer, Val2 As Integer
            Dim x1coord As Double, y2coord As Double
            Dim MaxVal As Integer, iX1, iY1, iX2, iY2 As Integer
            Dim pfad As ESRI.ArcGIS.Geodatabase.IFieldEdit
            Dim pRow As ESRI.ArcGIS.Geodatabase.IRow
            Dim pTable As ESRI.ArcGIS.Geodatabase.ITable
            Dim pCursor As ESRI.ArcGIS.Geodatabase.ICursor = Nothing

            Try

                ' Class values are read into Integer and matched exactly against the unique-value
                ' lists, so only integer pixel types are accepted.
                If (RR1.PixelType = rstPixelType.PT_FLOAT) OrElse (RR1.PixelType = rstPixelType.PT_DOUBLE) OrElse (RR2.PixelType = rstPixelType.PT_FLOAT) OrElse (RR2.PixelType = rstPixelType.PT_DOUBLE) Then
                    MsgLog.AddMessage("A raster containing real numbers has been specified (as opposed to an integer raster). This command is intended for thematic integer-type rasters only. You will need to convert the raster to an integer pixel type to proceed.", SEMessageType.mtError)
                    G_ERROR = True
                    Return False
                End If

                'Obtains number and values of raycodes and calculates number and value of combination codes
                sRRval1 = Utilities.RasterUniqueValues(RR1, 0)
                sRRval2 = Utilities.RasterUniqueValues(RR2, 0)
                ' The number of possible codes is the product of the two class counts. For
                ' example, 5 and 7 classes give 35 codes, which fits PT_SHORT; above 32765 codes,
                ' PT_LONG is used.
                MaxVal = (sRRval1.GetUpperBound(0) + 1) * (sRRval2.GetUpperBound(0) + 1)
                If MaxVal > 32765 Then
                    pt = rstPixelType.PT_LONG
                Else
                    pt = rstPixelType.PT_SHORT
                End If

                ' The default extent is the overlap of the inputs. For example, X ranges 0–1000
                ' and 200–1200 give 200–1000.
                If Not (bExtent) Then
                    XMin = RR1.XMin
                    XMax = RR1.XMax
                    YMin = RR1.YMin
                    YMax = RR1.YMax
                    If RR2.XMin > XMin Then XMin = RR2.XMin
                    If RR2.XMax < XMax Then XMax = RR2.XMax
                    If RR2.YMin > YMin Then YMin = RR2.YMin
                    If RR2.YMax < YMax Then YMax = RR2.YMax
                End If

                CellSizeRR1 = RR1.CellSizeX
                CellSizeRR2 = RR2.CellSizeX
                ' The finer input decides the default cell size. Snapping only happens when the
                ' output uses that input's cell size and no extent was given. For example, with
                ' RR1.XMin 0, cell 30 and XMin 200, Int(6.67) gives 6 and XMin becomes 180, so
                ' output cells line up with RR1's grid.
                If CellSizeRR1 <= CellSizeRR2 Then
                    If CellSizeNew = 0 Then CellSizeNew = CellSizeRR1
                    If CellSizeNew = CellSizeRR1 And Not (bExtent) Then
                        ' Converts XMIN to the cell boundry
                        iX1 = Int((XMin - RR1.XMin) / CellSizeRR1)
                        XMin = RR1.XMin + iX1 * CellSizeRR1
                        ' Converts YMIN to the cell boundry
                        iY1 = Int((YMin - RR1.YMin) / CellSizeRR1)
                        YMin = RR1.YMin + iY1 * CellSizeRR1
                    End If
                Else
                    If CellSizeNew = 0 Then CellSizeNew = CellSizeRR2
                    If CellSizeNew = CellSizeRR2 And Not (bExtent) Then
                        ' Converts XMIN to the cell boundry
                        iX1 = Int((XMin - RR2.XMin) / CellSizeRR2)
                        XMin = RR2.XMin + iX1 * CellSizeRR2
                        ' Converts YMIN to the cell boundry
                        iY1 = Int((YMin - RR2.YMin) / CellSizeRR2)
                        YMin = RR2.YMin + iY1 * CellSizeRR2
                    End If
                End If

                ' XMax and YMax are not snapped, so the counts are rounded. For example,
                ' (1000-180)/30 = 27.33 gives 27 columns, and the written extent then ends at XMin
                ' + nCols * cell size.
                nCols = Math.Round((XMax - XMin) / CellSizeNew)
                nRows = Math.Round((YMax - YMin) / CellSizeNew)

                ' OpenRasterDataset reports failure by setting G_ERROR, which is why the flag is
                ' checked right after the call.
                RW = New RTRasterWriter(MsgLog)

                'Creates a raster dataset according to stated parameters
                RW.OpenRasterDataset(sOut, pt, 1, CellSizeNew, CellSizeNew, nRows, nCols, XMin, YMin, RR1.SpatialReference)

                If G_ERROR Then
                    MsgLog.AddMessage("The output raster could not be created. Please check the output raster has been specified correctly.", SEMessageType.mtMessage)
                    Return False
                End If

                'Obtains p_y2coord
                y2coord = YMin + nRows * CellSizeNew - (CellSizeNew / 2)

                StatusMessage = "Processing rasters..."
                For row = 0 To nRows - 1
                    'reports progress
                    InformProgress(Int((row * 100) / nRows))

                    ' Each output row is written through its own one-row window. Cells skipped by
                    ' the checks below keep whatever value the window supplied.
                    PBW = RW.GetWriterWindowByRows(row, row, False)
                    valuePB = PBW.PixelData(0)

                    'Obtains row parameters in input raycode layer 1
                    iY1 = Int((RR1.YMax - y2coord) / CellSizeRR1)
                    'Obtains row parameters in input raycode layer 2
                    iY2 = Int((RR2.YMax - y2coord) / CellSizeRR2)

                    'Reads row from input raycode layers

                    PB1 = RR1.GetReaderWindowByRows(iY1, iY1)
                    PB2 = RR2.GetReaderWindowByRows(iY2, iY2)
                    ' Sampling starts at the centre of the first output column and moves one
                    ' output cell to the right per column.
                    x1coord = XMin + (CellSizeNew / 2)

                    For col = 0 To nCols - 1
                        'Obtains column parameters in input raycode layers
                        iX1 = Int((x1coord - RR1.XMin) / CellSizeRR1)
                        iX2 = Int((x1coord - RR2.XMin) / CellSizeRR2)
                        'Ignores NODATA entries
                        If iX1 >= 0 And iX2 >= 0 Then
                            If PB1.GetNoDataMaskVal(0, iX1, 0) <> 0 Then
                                If PB2.GetNoDataMaskVal(0, iX2, 0) <> 0 Then
                                    'CC1 is raycode1 value, CC2 is raycode2 value
                                    'IX1 and IX2 are the index positions for each of these values in the 
                                    'Atttable "Value" field. Note that IX1 may not necessarilly be the same
                                    'as CC1 Value, e.g. CC1 may be 1,3,5,7,9 whereas IX1 will be 0,1,2,3,4.
                                    'In CC32, it is assumed that both layers are consistently sequential,
                                    'e.g. R1 = 1,2,3,4,5 and R2 = 1,2,3,4,5 so there is only a single set
                                    'of index counters.
                                    Val1 = PB1.GetVal(0, iX1, 0)
                                    Val2 = PB2.GetVal(0, iX2, 0)
                                    'Searches for the index positions in the RRVals arrays
                                    For iX1 = 0 To sRRval1.GetUpperBound(0)
                                        If sRRval1(iX1) = Val1 Then Exit For
                                    Next
                                    For iX2 = 0 To sRRval2.GetUpperBound(0)
                                        If sRRval2(iX2) = Val2 Then Exit For
                                    Next
                                    'The Combination Code is calculated as = iX2 + iX1 * length(RRVals2)
                                    valuePB(col, 0) = iX1 * (sRRval2.GetUpperBound(0) + 1) + (iX2 + 1)
                                End If
                            End If
                        End If
                        x1coord = x1coord + CellSizeNew
                    Next
                    ' The filled row is written, and its pixel blocks are released before the next
                    ' row is processed.
                    PBW.PixelData(0) = valuePB
                    RW.WriteWindowPixelBlock(PBW)
                    ReleaseCOMObject(PBW)
                    PBW = Nothing
                    ReleaseCOMObject(PB1)
                    PB1 = Nothing
                    ReleaseCOMObject(PB2)
                    PB2 = Nothing

                    y2coord = y2coord - CellSizeNew

                    ' Cancelling stops the row loop only. The statistics and attribute table are
                    ' still built for the rows already written.
                    If G_CANCEL_ALL_PROCESSING Then Exit For
                    Application.DoEvents()
                Next

                ' Close off the valuePB
                valuePB = Nothing

                'Updates pyramids, histogram and statistics of output
                RW.ComputeStatsAndHistogram(True)

                'Adds Value, RASTER1 and RASTER2 fields to raster attribute table
                pTable = RW.GetRasterTable(0)
                ' The table comes from the written raster, so its rows hold only codes that
                ' actually occur in the output.
                If pTable Is Nothing Then
                    MsgLog.AddMessage("An error was encountered while trying to build the output raster table.", SEMessageType.mtError)
                    Return False
                End If

                ' One IFieldEdit object is configured for RASTER1, added, and then reconfigured
                ' for RASTER2.
                pfad = New ESRI.ArcGIS.Geodatabase.FieldClass
                With pfad
                    .Name = "RASTER1"
                    .Type = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger
                    .AliasName = "RASTER1"
                    .IsNullable = False
                End With
                pTable.AddField(CType(pfad, ESRI.ArcGIS.Geodatabase.IField))
                With pfad
                    .Name = "RASTER2"
                    .Type = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeInteger
                    .AliasName = "RASTER2"
                    .IsNullable = False
                End With
                pTable.AddField(CType(pfad, ESRI.ArcGIS.Geodatabase.IField))
                ' iX1, iX2 and iY1 are reused as field indexes. Only the two new fields are
                ' checked for -1.
                iX1 = pTable.FindField("RASTER1")
                iX2 = pTable.FindField("RASTER2")
                iY1 = pTable.FindField("Value")
                If iX1 = -1 OrElse iX2 = -1 Then
                    MsgLog.AddMessage("An error was encountered while trying to add fields to the output raster table.", SEMessageType.mtError)
                    Return False
                End If

                'Writes RASTER1 and RASTER2 values
                pCursor = pTable.Search(Nothing, False)
                pRow = pCursor.NextRow
                ' Each Value code is decoded back to its two class values, reversing the encoding
                ' used in the row loop. For example, with 4 classes in raster 2, code 10 gives
                ' Int(9/4) = 2 for raster 1 and 10 - 8 - 1 = 1 for raster 2.
                Do Until pRow Is Nothing
                    row = pRow.Value(iY1)
                    col = Int((row - 1) / (sRRval2.GetUpperBound(0) + 1))
                    pRow.Value(iX1) = sRRval1(col)
                    'Returns to index position in RRVals2
                    col = row - (col * (sRRval2.GetUpperBound(0) + 1)) - 1
                    pRow.Value(iX2) = sRRval2(col)
                    ' Each row is stored as soon as it is edited.
                    pRow.Store()
                    pRow = pCursor.NextRow
                Loop
                pRow = Nothing

                Return True

            Catch ex As Exception
                ' The error flag is set before rethrowing, so callers that check G_ERROR see the
                ' failure either way.
                G_ERROR = True
                If G_DEBUG Then
                    ShowErrorMessage(ex)
                Else
                    Throw
                End If
            Finally
                ' Blocks left over when an exception leaves the row loop early are released here,
                ' and the progress display is cleared on every exit path.
                If PBW IsNot Nothing Then ReleaseCOMObject(PBW)
                If PB1 IsNot Nothing Then ReleaseCOMObject(PB1)
                If PB2 IsNot Nothing Then ReleaseCOMObject(PB2)
                If pCursor IsNot Nothing Then ReleaseCOMObject(pCursor)
                StatusMessage = ""
                InformProgress(0)

                If RW IsNot Nothing Then RW.ReleaseCOMObjects()
                RW = Nothing
            End Try

            ' This line is reached only when an exception was caught and shown in debug mode.
            Return False

        End Function

    End Class

End Namespace
