Imports System.Data.OleDb
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geoprocessing
Namespace RENVILIA.AOAnalysis
''' <summary>
''' Call SetInput, then SetRecodeValues, then SetOutput, then Calculate. SetOutput reads the pixel
''' type that SetRecodeValues picks, so calling them the other way round leaves PT_SHORT.
''' </summary>
Friend Class RTReclassify
    Inherits BTProgressMonitor
    Private RR As RTRasterReader 'input raster
    Private RW As RTRasterWriter  'output raster
    Private lBand As Integer '# of bands
    Private PRowCnt As Integer 'progress report row count
    Private RFrom() As Double
    Private RTo() As Double
    Private RNew() As Double
    Private RCnt As Integer
    Private bRealOutput As Boolean = False 'true if user requested that the raster be output as an IMG
    Private dMaxNewValue As Double = System.Double.MinValue 'used to determine what pixeltype to use
    Private rstPT As rstPixelType = rstPixelType.PT_SHORT 'the output raster's pixel type
    Friend Sub New()
    End Sub
    Friend Sub SetInput(ByVal RasterReader As RTRasterReader, ByVal Band As Integer)
        If RasterReader Is Nothing = False Then
            'assign reader
            RR = RasterReader
            'assign band
            lBand = Band 'not used at the moment
        Else
            MsgLog.AddMessage("The input raster could not be read (null RasterReader).", SEMessageType.mtError)
        End If
    End Sub
    Friend Sub SetOutput(ByVal sFullPath As String, Optional ByVal RealOutput As Boolean = False)
        If RR Is Nothing Then Exit Sub
        Try
            'writer, output path includes the file name
            RW = New RTRasterWriter(MsgLog)
            'set the number of cells to report progress on
            RW.WriterWindowCellCount = RR.ReaderWindowCellCount
            'set real output
            bRealOutput = RealOutput
            'output image
            If bRealOutput Then
                ' Only an all-lower or all-upper extension gets double cells; a mixed-case name
                ' like ".Img" falls through to float.
                If sFullPath.EndsWith(".img") Or sFullPath.EndsWith(".IMG") Then
                    'open raster and get band #1
                    RW.OpenRasterDataset(sFullPath, rstPixelType.PT_DOUBLE, 1, RR.CellSizeX, RR.CellSizeY, RR.Rows, RR.Columns, RR.XMin, RR.YMin, RR.GetSpatialReference)
                Else
                    'open raster and get band #1
                    RW.OpenRasterDataset(sFullPath, rstPixelType.PT_FLOAT, 1, RR.CellSizeX, RR.CellSizeY, RR.Rows, RR.Columns, RR.XMin, RR.YMin, RR.GetSpatialReference)
                End If
            Else
                'open raster and get band #1
                RW.OpenRasterDataset(sFullPath, rstPT, 1, RR.CellSizeX, RR.CellSizeY, RR.Rows, RR.Columns, RR.XMin, RR.YMin, RR.GetSpatialReference)
            End If
            'check error status
            If G_ERROR Then Exit Sub
            'if there are any messages, add them to the current msglog
            For i As Integer = 0 To RW.MsgLog.MessageCount - 1 Step 1
                MsgLog.AddMessage(RW.MsgLog.MessageText(i), RW.MsgLog.MessageType(i))
            Next i
        Catch ex As Exception
            G_ERROR = True
            If G_DEBUG = True Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If
        End Try
    End Sub
    Friend Sub SetRecodeValues(ByVal RecodeFrom As Double(), ByVal RecodeTo() As Double, ByVal NewValue() As Double)
        RFrom = RecodeFrom
        RTo = RecodeTo
        RNew = NewValue 
        ' This holds the upper bound, not the length, so GetRecodeValue loops 0 To RCnt inclusive.
        ' An empty array gives -1, and every cell becomes NoData.
        RCnt = RFrom.GetUpperBound(0)
        'find the highest new value
        For i As Integer = 0 To RNew.GetUpperBound(0) Step 1
            ' Any new value outside the 16-bit range drives the pixel type. For example, a maximum
            ' of 40000 or a minimum of -50000 gives PT_LONG; Double.MinValue (NoData) is ignored.
            If RNew(i) > dMaxNewValue Then dMaxNewValue = RNew(i)
            If RNew(i) < -32768 AndAlso RNew(i) <> Double.MinValue Then rstPT = rstPixelType.PT_LONG
        Next
        'if the max value > 32K, then use 32 bit integer
        If dMaxNewValue > 32767 Then rstPT = rstPixelType.PT_LONG
    End Sub
    Friend Function Calculate() As Boolean
        If G_ERROR = True Then Return False
        'check input
        If RR Is Nothing Then
            MsgLog.AddMessage("The input raster has not been correctly defined, or could not be read.", SEMessageType.mtError)
            Return False 'bad
        End If
        'check output
        If RW Is Nothing Then
            MsgLog.AddMessage("The output raster has not been correctly defined, or could not be created.", SEMessageType.mtError)
            Return False 'bad
        End If
        'check the recode arrays
        If RFrom.GetUpperBound(0) <> RTo.GetUpperBound(0) OrElse _
           RFrom.GetUpperBound(0) <> RNew.GetUpperBound(0) Then
            ' Equal upper bounds are required because GetRecodeValue indexes all three arrays with
            ' the same i, up to RCnt.
            MsgLog.AddMessage("The recode values have not been appropriately specifed, or the recode file format is incorrect.", SEMessageType.mtError)
            Return False 'bad
        End If
        Dim RW_PB As IPixelBlock3 = Nothing
        Dim RR_PB As IPixelBlock3 = Nothing

        Try
            Dim vWriterArray As Object
            StatusMessage = "Reclassifying..."
            InformProgress(0)
            'loop all blocks
            For i As Integer = 0 To RR.ReaderWindowCount - 1 Step 1
                'get reader and writer pixel blocks
                RR_PB = RR.GetReaderWindow(i, False)
                RW_PB = RW.GetWriterWindow(i, False)
                vWriterArray = RW_PB.PixelData(0)
                'loop all pixels in pixel block 
                For y As Integer = 0 To RR.ReaderWindowSizeRows - 1 Step 1
                    'progress report
                    PRowCnt += 1
                    ' PRowCnt counts rows across all windows, so the percentage spans the whole
                    ' raster. For example, 250 rows done of 1000 gives 25.
                    InformProgress(CInt(Int((PRowCnt * 100) / RR.Rows)))
                    'loop columns
                    For x As Integer = 0 To RR.ReaderWindowSizeColumns - 1 Step 1
                        ' A mask value of 0 marks a NoData input cell. Passing Double.MinValue
                        ' keeps it NoData unless some range covers that value.
                        If RR_PB.GetNoDataMaskVal(0, x, y) = 0 Then
                            'set to nodata
                            vWriterArray(x, y) = GetRecodeValue(Double.MinValue)
                        Else
                            'process
                            'make sure only values are from the 1st band
                            vWriterArray(x, y) = GetRecodeValue(RR_PB.GetVal(0, x, y))
                        End If
                    Next
                    ' On cancel the current block is not written, but statistics are still
                    ' computed over the blocks already written.
                    If G_CANCEL_ALL_PROCESSING Then Exit For
                Next
                If G_CANCEL_ALL_PROCESSING Then Exit For
                'allow user to cancel
                System.Windows.Forms.Application.DoEvents()
                'update the writer block with the new values
                RW_PB.PixelData(0) = vWriterArray
                'save to disk
                RW.WriteWindowPixelBlock(RW_PB)
            Next i
            'compute stats and histo
            RW.ComputeStatsAndHistogram(False) 'IComputeStats = not release lock t/f
            'release memory
            vWriterArray = Nothing
        Catch ex As Exception
            G_ERROR = True
            If G_DEBUG = True Then
                ShowErrorMessage(ex)
            Else
                Throw
            End If
        Finally
            ' This runs on success, error and cancel, so the COM objects are released in every
            ' case.
            If RW Is Nothing = False Then RW.ReleaseCOMObjects()
            ReleaseCOMObject(RR_PB)
            ReleaseCOMObject(RW_PB)
            StatusMessage = ""
            InformProgress(0)
        End Try
        Return Not (G_ERROR OrElse G_CANCEL_ALL_PROCESSING)
    End Function
    ''' <summary>
    ''' Ranges are checked in order with inclusive ends, and the first match wins. For example,
    ''' 0-10→1 followed by 10-20→2 maps 10 to 1. A new value of Double.MinValue means NoData, and
    ''' values outside every range also become NoData.
    ''' </summary>
    Private Function GetRecodeValue(ByVal D As Double) As Double
        For i As Integer = 0 To RCnt Step 1
            'straight line
            If D = RFrom(i) AndAlso RFrom(i) = RTo(i) Then
                'return
                If RNew(i) = Double.MinValue Then
                    Return RW.NoDataValue
                Else
                    Return RNew(i)
                End If
            ElseIf D >= RFrom(i) AndAlso D <= RTo(i) Then
                'return
                If RNew(i) = Double.MinValue Then
                    Return RW.NoDataValue
                Else
                    Return RNew(i)
                End If
            End If
        Next
        'this is not true nodata because if we are computing stats
        'then we should include all pixel values
        Return RW.NoDataValue
    End Function
End Class
End Namespace
