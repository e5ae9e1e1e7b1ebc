' Converts an integer raster band into polygon topology by scanning it row by row and passing
' cell-edge segments to a CGTopologyBuilder. SetInput and the OutputFeatureClassInterface setter
' are called before Calculate, which checks them and then walks every reader window of the
' RTRasterReader. Each cell is compared with the cell above it and the cell to its left. A
' differing value either starts a new polygon id or takes a neighbour's id, and each border
' between differing cells becomes a segment tagged with the polygon ids on both sides. Arrays of
' values and ids from the previous row carry this state from one row to the next.
Imports GardaTia.RENVILIA.CGTopology
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Namespace RENVILIA.AOAnalysis

    Friend Class RTPolygonize
        Inherits BTProgressMonitor

        Private RR As RTRasterReader
        Private FCI As UTFeatureClassInterface
        ''' <summary>
        ''' Collects polygon ids and segments across all rows; its own MsgLog is checked after each
        ''' row is processed.
        ''' </summary>
        Private TB As CGTopologyBuilder = New CGTopologyBuilder(False)
        ''' <summary>
        ''' Set when the builder reports messages, which also ends Calculate early.
        ''' </summary>
        Private bErrorCondition As Boolean = False

        ''' <summary>
        ''' Stores the reader and selects the band to polygonize. A Nothing reader only logs an
        ''' error and leaves RR unset, so Calculate stops at its RR check.
        ''' </summary>
        Friend Sub SetInput(ByVal RasterReader As RTRasterReader, ByVal Band As Integer)
            If Not RasterReader Is Nothing Then
                RR = RasterReader
                RR.BandIndex = Band
            Else
                MsgLog.AddMessage("The input raster could not be read (null RasterReader).", SEMessageType.mtError)
            End If
        End Sub

        Friend WriteOnly Property OutputFeatureClassInterface() As UTFeatureClassInterface
            Set(ByVal value As UTFeatureClassInterface)
                ' A Nothing value is ignored, so any output set earlier stays in place.
                If Not value Is Nothing Then
                    FCI = value
                End If
            End Set
        End Property

        ''' <summary>
        ''' Returns 0 on each early exit: a failed check, builder messages or cancellation.
        ''' </summary>
        Friend Function Calculate() As Integer
            Try

                ' checks
                If FCI Is Nothing OrElse FCI.FeatureClass Is Nothing Then
                    MsgLog.AddMessage("The output feature class has not been correctly specified.", SEMessageType.mtError)
                    Return 0
                End If
                If FCI.FeatureClass.ShapeType <> esriGeometryType.esriGeometryPolygon Then
                    MsgLog.AddMessage("The output feature class is not a polygon data source.", SEMessageType.mtError)
                    Return 0
                End If
                If RR Is Nothing Then
                    MsgLog.AddMessage("The input raster dataset has not been correctly specified.", SEMessageType.mtError)
                    Return 0
                End If
                ' Cells are matched by exact equality after CInt, so floating-point rasters are
                ' refused rather than grouped by rounded values.
                If RR.PixelType = rstPixelType.PT_DOUBLE OrElse RR.PixelType = rstPixelType.PT_FLOAT Then
                    ErrorCode = 1
                    MsgLog.AddMessage("The input raster dataset must be an integer (thematic/categorical) raster.", SEMessageType.mtError)
                    Return 0
                End If

                ' variables
                Dim iCol As Integer
                Dim Poly() As Integer ' ids of polygons in current row
                Dim PP() As Integer ' ids of polygons in previous row
                Dim i, i1 As Integer
                Dim CurCellVal() As Integer ' current row values
                Dim PrevCellVal() As Integer ' previous row values
                Dim iRow As Long
                Dim iY As Integer ' current row (y coordinate of segments)
                Dim PB As ESRI.ArcGIS.DataSourcesRaster.IPixelBlock3
                Dim iRowBlock, iColBlock As Integer
                Dim iWindow, iBlockRow As Integer

                ' initialize
                PB = Nothing
                iColBlock = Nothing
                iRow = 0
                iY = 0
                iRowBlock = 2

                ' reading and output arrays (columns in block)
                ReDim PP(RR.Columns - 1)
                ReDim PrevCellVal(RR.Columns - 1)
                ReDim Poly(RR.Columns - 1)
                ReDim CurCellVal(RR.Columns - 1)

                ' initialize previous array
                For iCol = 0 To RR.ReaderWindowSizeColumns - 1
                    ' Integer.MinValue stands for NoData, and id 1 is the polygon placed above the
                    ' first row. A first-row NoData cell therefore equals the value above it and
                    ' joins polygon 1, while any valid value differs and opens a new polygon.
                    PrevCellVal(iCol) = Integer.MinValue
                    PP(iCol) = 1
                Next

                ' loop through all reader windows
                For iWindow = 0 To RR.ReaderWindowCount - 1
                    PB = RR.GetReaderWindow(iWindow, False)

                    ' loop through all rows in this reader window
                    For iBlockRow = 0 To RR.ReaderWindowSizeRows - 1

                        ' set the current array
                        For iCol = 0 To RR.ReaderWindowSizeColumns - 1
                            ' A mask value of 1 marks a valid cell. Any other cell is stored as
                            ' Integer.MinValue, so NoData cells compare equal to each other and
                            ' form their own regions.
                            If PB.GetNoDataMaskVal(0, iCol, iBlockRow) = 1 Then
                                CurCellVal(iCol) = CInt(PB.GetVal(0, iCol, iBlockRow))
                            Else
                                CurCellVal(iCol) = Integer.MinValue
                            End If
                        Next

                        ' add segments for current row

                        ' treat first cell; at x:0, polygon to right
                        If CurCellVal(0) <> PrevCellVal(0) Then
                            Poly(0) = TB.AddPolygon
                            TB.AddSegment(Poly(0), 0, iY, 1, iY, PP(0), Poly(0), False)
                            TB.AddSegment(PP(0), 0, iY, 1, iY, PP(0), Poly(0), False)
                        Else
                            Poly(0) = PP(0)
                        End If

                        ' west edge
                        If CurCellVal(0) <> Integer.MinValue Then
                            TB.AddSegment(Poly(0), 0, iY, 0, iY + 1, Poly(0), 1, False)
                        End If

                        ' treat all cells in row from left to right
                        For i = 1 To RR.ReaderWindowSizeColumns - 2
                            ' no change
                            If CurCellVal(i) = PrevCellVal(i) And CurCellVal(i) = CurCellVal(i - 1) Then
                                ' no edge; the cell continues the polygon above
                                Poly(i) = PP(i)
                                ' change for both cells
                            ElseIf CurCellVal(i) <> PrevCellVal(i) And CurCellVal(i) <> CurCellVal(i - 1) Then
                                Poly(i) = TB.AddPolygon()
                                TB.AddSegment(Poly(i), i, iY, i + 1, iY, PP(i), Poly(i), False)
                                TB.AddSegment(PP(i), i, iY, i + 1, iY, PP(i), Poly(i), False)
                                TB.AddSegment(Poly(i), i, iY, i, iY + 1, Poly(i), Poly(i - 1), False)
                                TB.AddSegment(Poly(i - 1), i, iY, i, iY + 1, Poly(i), Poly(i - 1), False)
                                ' change to up, no change to left
                            ElseIf CurCellVal(i) = PrevCellVal(i) Then
                                Poly(i) = PP(i)
                                TB.AddSegment(Poly(i), i, iY, i, iY + 1, Poly(i), Poly(i - 1), False)
                                TB.AddSegment(Poly(i - 1), i, iY, i, iY + 1, Poly(i), Poly(i - 1), False)
                                ' no change to up, change to left
                            Else
                                Poly(i) = Poly(i - 1)
                                TB.AddSegment(Poly(i), i, iY, i + 1, iY, PP(i), Poly(i), False)
                                TB.AddSegment(PP(i), i, iY, i + 1, iY, PP(i), Poly(i), False)
                            End If
                        Next

                        ' end of row
                        If CurCellVal(RR.ReaderWindowSizeColumns - 1) <> PrevCellVal(RR.ReaderWindowSizeColumns - 1) Then
                            Poly(RR.ReaderWindowSizeColumns - 1) = TB.AddPolygon()
                            TB.AddSegment(Poly(RR.ReaderWindowSizeColumns - 1), RR.ReaderWindowSizeColumns - 1, iY, RR.ReaderWindowSizeColumns, iY, PP(RR.ReaderWindowSizeColumns - 1), Poly(RR.ReaderWindowSizeColumns - 1), False)
                            TB.AddSegment(PP(RR.ReaderWindowSizeColumns - 1), RR.ReaderWindowSizeColumns - 1, iY, RR.ReaderWindowSizeColumns, iY, PP(RR.ReaderWindowSizeColumns - 1), Poly(RR.ReaderWindowSizeColumns - 1), False)
                        Else
                            Poly(RR.ReaderWindowSizeColumns - 1) = PP(RR.ReaderWindowSizeColumns - 1)
                        End If

                        ' east edge
                        If CurCellVal(RR.ReaderWindowSizeColumns - 1) <> Integer.MinValue Then
                            TB.AddSegment(Poly(RR.ReaderWindowSizeColumns - 1), RR.ReaderWindowSizeColumns, iY, RR.ReaderWindowSizeColumns, iY + 1, 1, Poly(RR.ReaderWindowSizeColumns - 1), False)
                        End If
                        ' Builder messages are copied into this log and processing stops.
                        If TB.MsgLog.MessageCount > 0 Then
                            For i1 = 0 To TB.MsgLog.MessageCount - 1
                                MsgLog.AddMessage(TB.MsgLog.MessageText(i1), TB.MsgLog.MessageType(i1))
                            Next
                            bErrorCondition = True
                            Return 0
                        End If
                        ' The current row's values and ids become the previous row for the next
                        ' pass, and iY moves the segment coordinates one cell down.
                        Array.Copy(CurCellVal, PrevCellVal, CurCellVal.Length)
                        Array.Copy(Poly, PP, Poly.Length)
                        iY += 1
                        ' Keeps the interface responsive and lets a cancel request set
                        ' G_CANCEL_ALL_PROCESSING between rows.
                        Application.DoEvents()
                        If G_CANCEL_ALL_PROCESSING Then
                            Return 0
                        End If
                    Next
                Next

            Catch ex As Exception
                ' Errors set the global flag. In debug mode they are shown and the function
                ' returns; otherwise they are rethrown to the caller.
                G_ERROR = True
                If G_DEBUG Then
                    ShowErrorMessage(ex)
                Else
                    Throw
                End If
            End Try
        End Function

    End Class

End Namespace
