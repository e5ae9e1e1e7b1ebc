' Traces the boundaries between cells of different value in an integer raster. Each shared cell
' side becomes a two-point line feature in an output feature class, tagged with the two values it
' separates. SetInput and OutputFeatureClassInterface are called before Calculate. For each
' window, Calculate first emits vertical edges between horizontally adjacent cells, then edges
' along the seam with the previous window, then horizontal edges between vertically adjacent
' cells. It then keeps the window's bottom row for the next seam. Features go through a buffered
' insert cursor inside an edit session in load-only mode.
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesRaster

Namespace RENVILIA.AOAnalysis
Friend Class RTExtractEdge
    Inherits BTProgressMonitor
    Private lBand As Integer
    Private RR As RTRasterReader
    Private FCIOut As UTFeatureClassInterface
    Friend Sub New()
    End Sub
    ''' <summary>
    ''' A null reader is only logged, and any reader and band set earlier stay in place.
    ''' </summary>
    Friend Sub SetInput(ByVal RasterReader As RTRasterReader, ByVal Band As Integer)
        If IsNothing(RasterReader) = False Then
            RR = RasterReader
            lBand = band
            RR.BandIndex = band
        Else
            MsgLog.AddMessage("The input raster could not be read (null RasterReader).", SEMessageType.mtError)
        End If
    End Sub
    ''' <summary>
    ''' A null value is ignored, so any interface set before is kept.
    ''' </summary>
    Friend WriteOnly Property OutputFeatureClassInterface() As UTFeatureClassInterface
        Set(ByVal FeatureClassInterface As UTFeatureClassInterface)
            If Not FeatureClassInterface Is Nothing Then
                FCIOut = FeatureClassInterface
            End If
        End Set
    End Property
    ''' <summary>
    ''' Returns the number of edge features inserted. It returns 0 with ErrorCode 1 when the output
    ''' feature class or the reader is missing, or when the pixel type is floating point.
    ''' </summary>
    Friend Function Calculate() As Long
        If (FCIOut Is Nothing) OrElse (FCIOut.FeatureClass Is Nothing) Then
            MyBase.ErrorCode = 1
            MsgLog.AddMessage("The output feature class has not been correctly specified.", SEMessageType.mtError)
            Return 0
        End If
        If RR Is Nothing Then
            MyBase.ErrorCode = 1
            MsgLog.AddMessage("The input raster dataset has not been correctly specified.", SEMessageType.mtError)
            Return 0
        End If
        ' Cells are compared by exact inequality and stored in integer fields, so floating-point
        ' rasters are refused.
        If (RR.PixelType = rstPixelType.PT_DOUBLE) OrElse (RR.PixelType = rstPixelType.PT_FLOAT) Then
            MyBase.ErrorCode = 1
            MsgLog.AddMessage("The input raster dataset must be an integer (thematic/categorical) raster.", SEMessageType.mtError)
            Return 0
        End If
        Dim pPB As IPixelBlock3 = Nothing
        Dim FC, FCOut As Integer
        Dim iProgress As Integer = 0
        Dim lCount As Long = 0
        Dim pFC As IFeatureCursor = Nothing
        Dim pFB As IFeatureBuffer = Nothing
        Dim bEditing As Boolean = False
        Dim bLoadOnly As Boolean = False
        Try
            MyBase.StatusMessage = "Extracting edge..."
            MyBase.InformProgress(0)
            Dim pPl As IPolyline = Nothing
            Dim pP1 As IPoint = Nothing, pP2 As IPoint = Nothing
            Dim bLine As Boolean = False
            ' Per column, aFC holds the previous window's bottom-row value and abEval whether that
            ' cell had data; together they link edges across window seams.
            Dim aFC() As Integer = New Integer(RR.Columns - 1) {}
            Dim abEval() As Boolean = New Boolean(RR.Columns - 1) {}
            pP1 = New ESRI.ArcGIS.Geometry.Point
            pP2 = New ESRI.ArcGIS.Geometry.Point
            pPl = New Polyline
            'create insert cursor
            FCOut = FCIOut.FeatureClass.FindField("EDGE1")
            FC = FCIOut.FeatureClass.FindField("EDGE2")
            Dim iEDGE As Integer = FCIOut.FeatureClass.FindField("EDGE")
            If FCOut = -1 Then
                FCOut = AddNewField("EDGE1", FCIOut, esriFieldType.esriFieldTypeInteger, 0, 0)
            End If
            If FC = -1 Then
                FC = AddNewField("EDGE2", FCIOut, esriFieldType.esriFieldTypeInteger, 0, 0)
            End If
            If iEDGE = -1 Then
                iEDGE = AddNewField("EDGE", FCIOut, esriFieldType.esriFieldTypeString, 20, 0)
            End If

            ' These flags record which modes were entered, so the Catch block undoes only those.
            FCIOut.StartEditing()
            bEditing = True
            FCIOut.StartLoadOnlyMode()
            bLoadOnly = True
            ' Insert(True) gives a buffered cursor, so inserted features may stay in memory until
            ' Flush; Flush is therefore called after each pass.
            pFC = FCIOut.FeatureClass.Insert(True)
            ' One feature buffer, one polyline and two points are reused for every insert, with
            ' shape and values overwritten each time.
            pFB = FCIOut.FeatureClass.CreateFeatureBuffer()
            Dim f As Integer
            Dim c As Integer
            Dim j, jeval, jeval2 As Integer
            Dim j1, j2 As Double
            Dim y2 As Double
            For j = 0 To RR.ReaderWindowCount - 1
                'read the next raster window
                pPB = RR.GetReaderWindow(j, False)
                For f = 0 To RR.ReaderWindowSizeRows - 1
                    iProgress += 1
                    ' Progress counts one step per row here and one per column in the
                    ' horizontal-edge pass, scaled against twice the raster's row count.
                    MyBase.InformProgress(Int(iProgress * 100 / (RR.Rows * 2)))
                    ' y2 is the top and j2 the bottom of row f in map units, counted down from the
                    ' window's top edge.
                    y2 = RR.WindowYMax - f * RR.CellSizeY
                    j2 = y2 - RR.CellSizeY
                    ' Stops one column short because each cell is paired with its right neighbour;
                    ' a pair is skipped when either cell is no-data.
                    For c = 0 To RR.ReaderWindowSizeColumns - 2
                        If Not (pPB.GetNoDataMaskVal(0, c, f) = 0 Or pPB.GetNoDataMaskVal(0, c + 1, f) = 0) Then
                            jeval = pPB.GetVal(0, c, f)
                            jeval2 = pPB.GetVal(0, c + 1, f)
                            If (jeval <> jeval2) Then
                                'generate a feature and add it to the feature class
                                j1 = RR.WindowXMin + (c + 1) * RR.CellSizeX
                                pP1.PutCoords(j1, y2)
                                pP2.PutCoords(j1, j2)
                                pPl.FromPoint = pP1
                                pPl.ToPoint = pP2
                                pFB.Shape = pPl
                                ' The smaller value goes to EDGE1 and the larger to EDGE2, so
                                ' values 7 and 3 give EDGE1 3, EDGE2 7 and EDGE 3_7, whichever
                                ' side each lies on.
                                If jeval < jeval2 Then
                                    pFB.Value(FCOut) = jeval
                                    pFB.Value(FC) = jeval2
                                    pFB.Value(iEDGE) = CStr(jeval) & "_" & CStr(jeval2)
                                Else
                                    pFB.Value(FCOut) = jeval2
                                    pFB.Value(FC) = jeval
                                    pFB.Value(iEDGE) = CStr(jeval2) & "_" & CStr(jeval)
                                End If
                                pFC.InsertFeature(pFB)
                                lCount += 1
                            End If
                        End If
                    Next c
                    If G_CANCEL_ALL_PROCESSING = True Then
                        Exit For
                    End If
                Next f
                pFC.Flush()
                If G_CANCEL_ALL_PROCESSING = True Then
                    Exit For
                End If
                System.Windows.Forms.Application.DoEvents()

                ' Skipped for the first window. For later windows, row 0 is compared with the
                ' stored bottom row of the previous window, and any difference is drawn along this
                ' window's top edge.
                If bLine = True Then
                    y2 = RR.WindowYMax
                    For c = 0 To RR.ReaderWindowSizeColumns - 1
                        j1 = RR.WindowXMin + c * RR.CellSizeX
                        j2 = j1 + RR.CellSizeX
                        ' Skipped when either the current cell or the stored cell above it had no
                        ' data.
                        If Not (pPB.GetNoDataMaskVal(0, c, 0) = 0 Or abEval(c) = False) Then
                            jeval = pPB.GetVal(0, c, 0)
                            jeval2 = aFC(c)
                            If jeval <> jeval2 Then
                                pP1.PutCoords(j1, y2)
                                pP2.PutCoords(j2, y2)
                                pPl.FromPoint = pP1
                                pPl.ToPoint = pP2
                                pFB.Shape = pPl
                                If jeval < jeval2 Then
                                    pFB.Value(FCOut) = jeval
                                    pFB.Value(FC) = jeval2
                                    pFB.Value(iEDGE) = CStr(jeval) & "_" & CStr(jeval2)
                                Else
                                    pFB.Value(FCOut) = jeval2
                                    pFB.Value(FC) = jeval
                                    pFB.Value(iEDGE) = CStr(jeval2) & "_" & CStr(jeval)
                                End If
                                pFC.InsertFeature(pFB)
                                lCount += 1
                            End If
                        End If
                    Next c
                End If
                If G_CANCEL_ALL_PROCESSING = True Then
                    Exit For
                End If
                Dim c3 As Integer
                ' The second pass walks each column downward, pairing each cell with the one below
                ' it.
                For c = 0 To RR.ReaderWindowSizeColumns - 1
                    iProgress += 1
                    MyBase.InformProgress(Int(iProgress * 100 / (RR.Rows * 2)))
                    j1 = RR.WindowXMin + c * RR.CellSizeX
                    j2 = j1 + RR.CellSizeX
                    For c3 = 0 To RR.ReaderWindowSizeRows - 2
                        If Not (pPB.GetNoDataMaskVal(0, c, c3) = 0 Or pPB.GetNoDataMaskVal(0, c, c3 + 1) = 0) Then
                            jeval = pPB.GetVal(0, c, c3)
                            jeval2 = pPB.GetVal(0, c, c3 + 1)

                            If jeval <> jeval2 Then
                                'extract the edge.
                                y2 = RR.WindowYMax - (c3 + 1) * RR.CellSizeY
                                pP1.PutCoords(j1, y2)
                                pP2.PutCoords(j2, y2)
                                pPl.FromPoint = pP1
                                pPl.ToPoint = pP2
                                pFB.Shape = pPl
                                If jeval < jeval2 Then
                                    pFB.Value(FCOut) = jeval
                                    pFB.Value(FC) = jeval2
                                    pFB.Value(iEDGE) = CStr(jeval) & "_" & CStr(jeval2)
                                Else
                                    pFB.Value(FCOut) = jeval2
                                    pFB.Value(FC) = jeval
                                    pFB.Value(iEDGE) = CStr(jeval2) & "_" & CStr(jeval)
                                End If
                                pFC.InsertFeature(pFB)
                                lCount += 1
                            End If
                        End If
                    Next c3
                    If G_CANCEL_ALL_PROCESSING = True Then
                        Exit For
                    End If
                Next c
                pFC.Flush()
                If G_CANCEL_ALL_PROCESSING = True Then
                    Exit For
                End If
                System.Windows.Forms.Application.DoEvents()
                ' Fresh arrays are filled with this window's bottom row, so the next window's seam
                ' check has values to compare against. Cells without data are flagged False and
                ' are never compared.
                aFC = New Integer(RR.Columns - 1) {}
                abEval = New Boolean(RR.Columns - 1) {}
                For c = 0 To RR.ReaderWindowSizeColumns - 1
                    If pPB.GetNoDataMaskVal(0, c, c3) = 0 Then
                        abEval(c) = False
                    Else
                        abEval(c) = True
                        aFC(c) = pPB.GetVal(0, c, RR.ReaderWindowSizeRows - 1)
                    End If
                Next c
                bLine = True
            Next j
            ' The final flush runs, then load-only mode and the edit session are left in the
            ' reverse of the order they were started.
            pFC.Flush()
            FCIOut.StopLoadOnlyMode()
            bLoadOnly = False
            FCIOut.StopEditing()
            bEditing = False
        Catch Ex As Exception
            G_ERROR = True
            If bLoadOnly = True Then
                FCIOut.StopLoadOnlyMode()
            End If
            If bEditing = True Then
                FCIOut.StopEditing()
            End If
            If G_DEBUG = True Then
                ShowErrorMessage(Ex)
            Else
                Throw
            End If
        Finally
            ReleaseCOMObject(pFB)
            ReleaseCOMObject(pFC)
            ReleaseCOMObject(pPB)
            StatusMessage = ""
            MyBase.InformProgress(0)
        End Try
        ' After a cancel, the loops exit early but the flush and edit stop still run, so the count
        ' covers the features written before the stop.
        Return lCount
    End Function
End Class
End Namespace
