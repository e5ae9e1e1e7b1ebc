' Converts folders of fixed-width text grids into one-band 16-bit signed integer rasters on a WGS
' 1984 geographic grid with 1.0 cell size, dimension arguments 180 and 360, and origin -180, -90.
' ImportHDF reads every file in an input folder, and each header line in a file starts a new
' output raster that is filled from the data lines that follow it. SetOutput opens a single raster
' of the same layout at a given path and copies the writer's messages into this monitor's MsgLog.
' OutputFolder must be set before ImportHDF is called. Errors and cancellation are handled through
' the shared Initialization flags.
Option Explicit On

Imports System.IO

Namespace RENVILIA.AOAnalysis
    Friend Class UTImportMETHadiSST
        Inherits BTProgressMonitor
        ''' <summary>
        ''' Holds the writer that is currently open; SetOutput replaces it, and ImportHDF replaces
        ''' it on every header line.
        ''' </summary>
        Private RW As RTRasterWriter
        ''' <summary>
        ''' An empty value means no output folder is set, and ImportHDF refuses to run until one is.
        ''' </summary>
        Private sDir As String = ""
        Friend Property OutputFolder() As String
            Get
                Return sDir
            End Get
            Set(ByVal value As String)
                sDir = value
            End Set
        End Property

        Friend Sub SetOutput(ByVal sFullPath As String)
            RW = New RTRasterWriter(MsgLog)
            ' The window cell count is set before the dataset is opened.
            RW.WriterWindowCellCount = 1
            Dim i As Integer
            Dim SpatialRefFactory As ESRI.ArcGIS.Geometry.ISpatialReferenceFactory = New ESRI.ArcGIS.Geometry.SpatialReferenceEnvironmentClass
            Dim SpatRef As ESRI.ArcGIS.Geometry.ISpatialReference = SpatialRefFactory.CreateGeographicCoordinateSystem(ESRI.ArcGIS.Geometry.esriSRGeoCSType.esriSRGeoCS_WGS1984)
            RW.OpenRasterDataset(sFullPath, ESRI.ArcGIS.Geodatabase.rstPixelType.PT_SHORT, 1, 1.0, 1.0, 180, 360, -180, -90, SpatRef)
            ' The writer keeps its own log, so its messages are copied here with their original
            ' types.
            For i = 0 To RW.MsgLog.MessageCount - 1
                MsgLog.AddMessage(RW.MsgLog.MessageText(i), RW.MsgLog.MessageType(i))
            Next
        End Sub

        Friend Function ImportHDF(ByVal sInDir As String) As Integer
            ' Returns -1 when an earlier step has already raised the shared error flag.
            If Initialization.G_ERROR Then Return -1
            ' Exit Function in an Integer function returns 0, so these validation failures return
            ' 0 rather than -1.
            If sDir = "" Then MsgLog.AddMessage("The output directory has not been specified.", SEMessageType.mtError) : Exit Function
            If Not Directory.Exists(sInDir) Then MsgLog.AddMessage("The input folder does not exist.", SEMessageType.mtError) : Exit Function
            ' Creates the folder, then checks again so that a failed creation is reported.
            If Not Directory.Exists(sDir) Then Directory.CreateDirectory(sDir)
            If Not Directory.Exists(sDir) Then MsgLog.AddMessage("The output directory does not exist and could not be created.", SEMessageType.mtError) : Exit Function

            Dim strmIn As FileStream = Nothing
            Dim strmRead As StreamReader = Nothing
            Dim sLine As String = ""

            Dim PB As ESRI.ArcGIS.DataSourcesRaster.IPixelBlock3 = Nothing
            Try
                ' Every file in the folder is read as text, whatever its extension.
                Dim sFiles() As String = Directory.GetFiles(sInDir)
                Dim i As Integer
                For i = 0 To sFiles.GetUpperBound(0)
                    strmIn = New FileStream(sFiles(i), FileMode.Open, FileAccess.Read)
                    strmRead = New StreamReader(strmIn)

                    While Not strmRead.EndOfStream
                        ' Normalizes the header into the raster name: spaces are removed, a
                        ' 5-character header gets a leading zero, and the last four characters are
                        ' moved in front of the first two. For example, "1 1870" becomes "11870",
                        ' then "011870", then "187001", which gives the output name SST187001.
                        sLine = strmRead.ReadLine.Trim
                        sLine = sLine.Replace(" ", "")
                        If sLine.Length = 5 Then sLine = "0" & sLine
                        sLine = Right(sLine, 4) & Left(sLine, 2)
                        ' ---------- Open a new output file ----------
                        RW = New RTRasterWriter(MsgLog)
                        Dim SpatialRefFactory As ESRI.ArcGIS.Geometry.ISpatialReferenceFactory = New ESRI.ArcGIS.Geometry.SpatialReferenceEnvironmentClass
                        Dim SpatRef As ESRI.ArcGIS.Geometry.ISpatialReference = SpatialRefFactory.CreateGeographicCoordinateSystem(ESRI.ArcGIS.Geometry.esriSRGeoCSType.esriSRGeoCS_WGS1984)
                        RW.OpenRasterDataset(sDir & "\SST" & sLine, ESRI.ArcGIS.Geodatabase.rstPixelType.PT_SHORT, 1, 1.0, 1.0, 180, 360, -180, -90, SpatRef)
                        ' Aborts with -1 if opening the writer set the error flag; the Finally
                        ' block still closes the streams.
                        If Initialization.G_ERROR Then Return -1

                        ' ---------- Read info into buffer ----------
                        RW.SetNodataValue = -32768
                        PB = RW.GetWriterWindow(0, False)
                        Dim vPixels As Object = PB.PixelData(0)
                        For y As Integer = 0 To RW.WriterWindowSizeRows - 1
                            ' Each raster row is taken from the next line. A missing line or a
                            ' line that is too short throws and is handled by the Catch block.
                            sLine = strmRead.ReadLine()
                            For x As Integer = 0 To RW.WriterWindowSizeColumns - 1
                                ' Column x reads the six characters starting at x*6. CShort throws
                                ' on text that is not numeric or is outside the Short range.
                                Dim iVal As Short = CShort(sLine.Substring(x * 6, 6))
                                vPixels(x, y) = iVal
                            Next
                        Next
                        PB.PixelData(0) = vPixels

                        ' ---------- Write window ----------
                        RW.WriteWindowPixelBlock(PB)
                        RW.ComputeStatsAndHistogram(False)
                        vPixels = Nothing

                        ' Cancellation is checked after each raster is finished; it ends the line
                        ' loop here and the file loop below.
                        If Initialization.G_CANCEL_ALL_PROCESSING Then Exit While
                    End While
                    strmRead.Close() : strmIn.Close()
                    If Initialization.G_CANCEL_ALL_PROCESSING Then Exit For
                Next
                ' After a full loop, i equals the number of files (0 for an empty folder). After a
                ' cancel, i is the index of the file that was being processed.
                strmRead = Nothing : strmIn = Nothing : Return i
            Catch ex As Exception
                ' The Catch block raises the shared error flag. In debug mode the error is shown
                ' and the function returns 0; otherwise the exception is rethrown.
                Initialization.G_ERROR = True
                If Initialization.G_DEBUG Then
                    Initialization.ShowErrorMessage(ex)
                Else
                    Throw
                End If
            Finally
                ' The streams are closed here only when an exception or an early return left them
                ' set; the normal path clears them before returning.
                If strmRead IsNot Nothing Then strmRead.Close()
                If strmIn IsNot Nothing Then strmIn.Close()
                Initialization.ReleaseCOMObject(PB)
            End Try
        End Function
    End Class
End Namespace
