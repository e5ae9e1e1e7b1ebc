' Imports a nine-band image from two text listings of ASTER HDF data into an unsigned 16-bit
' raster, then warps and rectifies it onto a WGS 84 UTM grid. SetInput and SetOutput store the
' paths in fields, and Import reads them. Import takes the grid size, four corner coordinates and
' UTM zone from the first file. It then writes bands 1, 2 and 3N from that file at full size, and
' bands 4 to 9 from the second file at half size, doubling each value into a 2×2 block. Parse
' failures set G_ERROR and are shown or rethrown, and the Finally block closes the readers and
' releases the writer.
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase

Imports System.IO


Namespace RENVILIA.AOAnalysis
    'Be aware of .oOo.this class uses the new caching aproach. Any change in the code affect the mosaic
    ''' <summary>
    ''' Class used to import ASTER HDF files into GRID format
    ''' </summary>
    ''' <remarks></remarks>
    Friend Class RTImportHDFAster
        Inherits BTProgressMonitor

        ''' <summary>
        ''' Created fresh inside Import and released in its Finally block, so it is only meaningful
        ''' during a call to Import.
        ''' </summary>
        Private RW As RTRasterWriter
        ''' <summary>
        ''' sFile1 supplies the header, corners, zone and bands 1, 2 and 3N; sFile2 supplies bands 4
        ''' to 9 at half resolution; sOut is the dataset path given to the writer.
        ''' </summary>
        Private sFile1, sFile2, sOut As String

#Region "Constructor"
        ''' <summary>
        ''' Class constructor
        ''' </summary>
        ''' <remarks></remarks>
        Friend Sub New()
        End Sub

#End Region

#Region "Set properties"
        ''' <summary>
        ''' Sets the input HDF file path
        ''' </summary>
        ''' <param name="sFilePath1">Input HDF file path</param>
        ''' <remarks></remarks>
        Friend Sub SetInput(ByVal sFilePath1 As String, ByVal sFilePath2 As String)
            ' No checks happen here; Import tests both paths with File.Exists before opening them.
            sFile1 = sFilePath1
            sFile2 = sFilePath2
        End Sub

        ''' <summary>
        ''' Sets the output HDF file path
        ''' </summary>
        ''' <param name="sFullPath">Output raster file path</param>
        ''' <remarks></remarks>
        Friend Sub SetOutput(ByVal sFullPath As String)
            ' The rectified result is written beside this dataset, using its name with "r"
            ' appended before the extension.
            sOut = sFullPath
        End Sub

#End Region

#Region "Import the file"
        ''' <summary>
        ''' Imports the file
        ''' </summary>
        ''' <remarks></remarks>
        Friend Sub Import()
            'Check the input file
            If Not File.Exists(sFile1) Then
                ' Returns without setting G_ERROR, so callers only see the logged message.
                MsgLog.AddMessage("Input file 1 does not exist.", SEMessageType.mtError)
                Exit Sub
            End If
            If Not File.Exists(sFile2) Then
                MsgLog.AddMessage("Input file 2 does not exist.", SEMessageType.mtError)
                Exit Sub
            End If

            ' Declared outside the Try block so the Finally block can close whichever readers were
            ' opened, even after an early Exit Sub or an exception.
            Dim FStreamReader11 As FileStream = Nothing
            Dim FStreamReader12 As FileStream = Nothing
            Dim StrmReader1 As StreamReader = Nothing
            Dim StrmReader2 As StreamReader = Nothing
            Dim sLine As String = ""
            Dim i As Integer
            Try
                FStreamReader11 = New FileStream(sFile1, FileMode.Open, FileAccess.Read)
                StrmReader1 = New StreamReader(FStreamReader11)
                FStreamReader12 = New FileStream(sFile2, FileMode.Open, FileAccess.Read)
                StrmReader2 = New StreamReader(FStreamReader12)

                Dim sSubStr As String = ""
                Dim sTemp As String = ""
                Dim dX, dY, dArea As Double

                Dim Cols, Rows As Integer
                Dim oSpatioRef As ISpatialReference = New UnknownCoordinateSystemClass
                Dim p2HelperCornerCoords(3, 1) As Double

                Dim oPixelBlock As IPixelBlock3 = Nothing

                'Get Dimensions
                While Not sLine = "dimensions:"
                    ' Each scan loop reads until its marker appears. If the marker is missing,
                    ' ReadLine returns Nothing at end of stream and Trim throws, which lands in
                    ' the Catch block.
                    sLine = StrmReader1.ReadLine.Trim
                End While
                While Not sLine.StartsWith("ImageLine:")
                    sLine = StrmReader1.ReadLine.Trim
                End While
                ' Takes the text after "=" and drops the final character. For example, "ImageLine
                ' = 4200 ;" gives Substring(11, 6) = " 4200 ", which trims to "4200".
                sTemp = sLine.Substring(sLine.IndexOf("=") + 1, sLine.Length - sLine.IndexOf("=") - 2).Trim
                Rows = CInt(sTemp)

                ' The line straight after ImageLine is taken as the column count without checking
                ' its label, so the two dimension lines must be adjacent in this order.
                sLine = StrmReader1.ReadLine.Trim
                sTemp = sLine.Substring(sLine.IndexOf("=") + 1, sLine.Length - sLine.IndexOf("=") - 2).Trim
                Cols = CInt(sTemp)

                'found number of pixels in the image
                Dim pixels As Integer = Rows * Cols

                'Look up the corner point coordinates
                While sLine.IndexOf("SCENEFOURCORNERS") <= 0
                    ' The condition needs an index greater than zero, so a trimmed line that
                    ' begins with the keyword does not count as a match.
                    sLine = StrmReader1.ReadLine.Trim
                End While

                ' Each corner is the next line containing VALUE after the previous one. The text
                ' between the parentheses is split on commas as latitude, longitude and stored
                ' with longitude in column 0. For example, "(35.2, 139.7)" gives lon 139.7 and lat
                ' 35.2.
                For i = 0 To 3
                    While sLine.IndexOf("VALUE") <= 0
                        sLine = StrmReader1.ReadLine.Trim
                    End While
                    sLine = sLine.Substring(sLine.IndexOf("(") + 1)
                    sLine = sLine.Substring(0, sLine.IndexOf(")"))
                    Dim cornercoord() As String = Split(sLine, ",")
                    p2HelperCornerCoords(i, 0) = CDbl(cornercoord(1)) 'lon
                    p2HelperCornerCoords(i, 1) = CDbl(cornercoord(0)) 'lat
                Next i
                'find utm zone
                While sLine.IndexOf("UTMZONECODE1") <= 0
                    sLine = StrmReader1.ReadLine.Trim
                End While
                While sLine.IndexOf("VALUE") <= 0
                    sLine = StrmReader1.ReadLine.Trim
                End While
                ' The zone number is the text after "=" up to the first backslash, and it must
                ' parse as an integer for CInt.
                sLine = sLine.Substring(sLine.IndexOf("=") + 1).Trim
                sLine = sLine.Substring(0, sLine.IndexOf("\"))
                Dim zone As Integer = CInt(sLine)

                'project the corners into meters to match results.
                Dim spatRefFactory As ISpatialReferenceFactory = New SpatialReferenceEnvironmentClass
                ' orig_pointcollection holds the local grid corners used as warp sources;
                ' new_pointcollection holds the projected corners used as targets.
                Dim orig_pointcollection As IPointCollection = New MultipointClass
                Dim new_pointcollection As IPointCollection = New MultipointClass
                Dim geo_coord_sys As IGeographicCoordinateSystem = New GeographicCoordinateSystemClass
                ' The corner values are treated as WGS 1984 geographic coordinates before
                ' projection.
                geo_coord_sys = spatRefFactory.CreateGeographicCoordinateSystem( _
                                                            esriSRGeoCSType.esriSRGeoCS_WGS1984)
                'this defines the "projected coordinate system" information for projecting the coordinates to meters
                Dim proj_coord_system As IProjectedCoordinateSystem = New ProjectedCoordinateSystemClass
                'the northern zones are ?326 WGS 1984 ; the Southern zones are ?327
                If p2HelperCornerCoords(0, 1) > 0 Then 'the northern zones are ?326 WGS 1984
                    ' The hemisphere depends only on the first corner's latitude, and zero counts
                    ' as south. For zone 54, a latitude of 35.2 gives 32654 and -10 gives 32754.
                    proj_coord_system = spatRefFactory.CreateProjectedCoordinateSystem( _
                                        32600 + zone)
                Else   ' the Southern zones are ?327
                    proj_coord_system = spatRefFactory.CreateProjectedCoordinateSystem _
                                        (32700 + zone)
                End If

                For i = 0 To 3
                    Dim orig_point As IPoint = New PointClass
                    orig_point.SpatialReference = geo_coord_sys
                    orig_point.PutCoords(p2HelperCornerCoords(i, 0), p2HelperCornerCoords(i, 1))
                    ' Project converts each point to metres in the chosen UTM system before it is
                    ' added to the target list.
                    orig_point.Project(proj_coord_system)
                    'Add the point to our new list of points
                    new_pointcollection.AddPoint(orig_point)
                Next i

                'create a list to warp originals corner to new corners with
                Dim org_corner As IPoint = New PointClass
                ' The local grid starts at 100000,100000 with 15 m cells, and the 7.5 offsets
                ' place the control points at cell centres. With Rows=4200 and Cols=4980, the
                ' top-left is (100007.5, 162992.5) and the top-right is (174707.5, 162992.5). The
                ' warp pairs points by position, so these four must follow the order in which the
                ' corners appear in file 1.
                org_corner.PutCoords(100000 + 7.5, 100000 + 15 * Rows - 7.5)
                orig_pointcollection.AddPoint(org_corner)
                org_corner = New PointClass
                org_corner.PutCoords(100000 + 15 * Cols + 7.5, 100000 + 15 * Rows - 7.5)
                orig_pointcollection.AddPoint(org_corner)
                org_corner = New PointClass
                ' 99992.5 is 100000 - 7.5, the centre of the bottom row measured from the same
                ' origin.
                org_corner.PutCoords(100000 + 7.5, 99992.5)
                orig_pointcollection.AddPoint(org_corner)
                org_corner = New PointClass
                org_corner.PutCoords(100000 + 15 * Cols + 7.5, 99992.5)
                orig_pointcollection.AddPoint(org_corner)

                'Get input raster properties
                RW = New RTRasterWriter(MsgLog)
                'The outputs will be 16bit unsigned integer grids
                RW.OpenRasterDataset(sOut, rstPixelType.PT_USHORT, 9, 15, 15, Rows, Cols, 100000, 100000, proj_coord_system)
                ' The dataset is opened with nine bands, which matches the BandIndex values 0 to 8
                ' written below. G_ERROR is checked right after opening, and the Finally block
                ' still closes the streams if this exits.
                If G_ERROR = True Then Exit Sub
                ' The writer keeps its own message log, which is copied into this monitor's log.
                For i = 0 To RW.MsgLog.MessageCount - 1
                    MsgLog.AddMessage(RW.MsgLog.MessageText(i), RW.MsgLog.MessageType(i))
                Next i

                StatusMessage = "Importing..."
                InformProgress(10)

                'Open the band 1
                While sLine <> "Band1 ="
                    ' Bands are read forward from the current stream position, so Band1, Band2 and
                    ' Band3N must follow the header in that order in file 1.
                    sLine = StrmReader1.ReadLine.Trim
                End While
                Dim i_current_pixel, k, j, cell_count As Integer
                Dim aCharValues(,) As Short
                ' The array is indexed (column, row) to match the pixel block. It is filled row by
                ' row: j advances across columns and k moves down one row after every Cols values.
                ReDim aCharValues(Cols - 1, Rows - 1)

                Dim sTempArray() As String
                Dim done As Boolean = False
                Do While done = False
                    sLine = StrmReader1.ReadLine.Trim
                    ' One band's values can span many lines. A trailing ";" is stripped, and empty
                    ' tokens from trailing commas are skipped. Each token must convert with
                    ' CShort, or the Catch block takes over. Reading stops once Rows*Cols values
                    ' have been stored.
                    If sLine.EndsWith(";") Then sLine = sLine.Substring(0, sLine.Length - 1)
                    sTempArray = sLine.Split(",")
                    For i_current_pixel = 0 To sTempArray.GetUpperBound(0)
                        If Not sTempArray(i_current_pixel) = "" Then
                            aCharValues(j, k) = CShort(sTempArray(i_current_pixel).Trim)
                            j += 1
                            cell_count += 1
                            If j = Cols Then
                                j = 0
                                k += 1
                            End If
                            If cell_count = pixels Then done = True
                        End If
                    Next
                Loop

                ' DoEvents lets the user interface repaint between the long parse and write steps.
                System.Windows.Forms.Application.DoEvents()
                RW.BandIndex = 0
                RW.WriterWindowCellCount = 25000000
                RW.SetNodataValue = 0
                ' A single window from offset 0 receives the whole band through the copy loops
                ' that follow.
                oPixelBlock = RW.GetWriterWindow(0, False)
                Dim current_pixel As Object
                ' The late-bound array is filled cell by cell and then assigned back through
                ' PixelData before WriteWindowPixelBlock writes it.
                current_pixel = oPixelBlock.PixelData(0)
                For j = 0 To Cols - 1
                    For k = 0 To Rows - 1
                        current_pixel(j, k) = aCharValues(j, k)
                    Next k
                Next j
                oPixelBlock.PixelData(0) = current_pixel
                RW.WriteWindowPixelBlock(oPixelBlock)
                ' Statistics are computed per band right after writing, before BandIndex changes.
                RW.ComputeStatsAndHistogram(False)
                System.Windows.Forms.Application.DoEvents()
                InformProgress(20)

                'Open the band 2
                cell_count = 0
                ' The counters are shared between bands, so they must be reset before each band is
                ' parsed.
                j = 0
                k = 0
                While sLine <> "Band2 ="
                    sLine = StrmReader1.ReadLine.Trim
                End While
                ReDim aCharValues(Cols - 1, Rows - 1)
                done = False
                Do While done = False
                    sLine = StrmReader1.ReadLine.Trim
                    If sLine.EndsWith(";") Then sLine = sLine.Substring(0, sLine.Length - 1)
                    sTempArray = sLine.Split(",")
                    For i_current_pixel = 0 To sTempArray.GetUpperBound(0)
                        If Not sTempArray(i_current_pixel) = "" Then
                            aCharValues(j, k) = CShort(sTempArray(i_current_pixel).Trim)
                            j += 1
                            cell_count += 1
                            If j = Cols Then
                                j = 0
                                k += 1
                            End If
                            If cell_count = pixels Then done = True
                        End If
                    Next
                Loop

                System.Windows.Forms.Application.DoEvents()
                ' Band 2 goes to index 1; the writer uses zero-based band indexes.
                RW.BandIndex = 1
                RW.WriterWindowCellCount = 25000000
                RW.SetNodataValue = 0
                oPixelBlock = RW.GetWriterWindow(0, False)
                current_pixel = oPixelBlock.PixelData(0)
                For j = 0 To Cols - 1
                    For k = 0 To Rows - 1
                        current_pixel(j, k) = aCharValues(j, k)
                    Next k
                Next j
                oPixelBlock.PixelData(0) = current_pixel
                RW.WriteWindowPixelBlock(oPixelBlock)
                RW.ComputeStatsAndHistogram(False)
                System.Windows.Forms.Application.DoEvents()
                InformProgress(30)

                'Open the band 3n
                cell_count = 0
                j = 0
                k = 0
                While sLine <> "Band3N ="
                    sLine = StrmReader1.ReadLine.Trim
                End While
                ReDim aCharValues(Cols - 1, Rows - 1)
                done = False
                Do While done = False
                    sLine = StrmReader1.ReadLine.Trim
                    If sLine.EndsWith(";") Then sLine = sLine.Substring(0, sLine.Length - 1)
                    sTempArray = sLine.Split(",")
                    For i_current_pixel = 0 To sTempArray.GetUpperBound(0)
                        If Not sTempArray(i_current_pixel) = "" Then
                            aCharValues(j, k) = CShort(sTempArray(i_current_pixel).Trim)
                            j += 1
                            cell_count += 1
                            If j = Cols Then
                                j = 0
                                k += 1
                            End If
                            If cell_count = pixels Then done = True
                        End If
                    Next
                Loop

                System.Windows.Forms.Application.DoEvents()
                ' Band 3N is stored at index 2, so bands 4 to 9 follow at indexes 3 to 8.
                RW.BandIndex = 2
                RW.WriterWindowCellCount = 25000000
                RW.SetNodataValue = 0
                oPixelBlock = RW.GetWriterWindow(0, False)
                current_pixel = oPixelBlock.PixelData(0)
                For j = 0 To Cols - 1
                    For k = 0 To Rows - 1
                        current_pixel(j, k) = aCharValues(j, k)
                    Next k
                Next j
                oPixelBlock.PixelData(0) = current_pixel
                RW.WriteWindowPixelBlock(oPixelBlock)
                RW.ComputeStatsAndHistogram(False)
                System.Windows.Forms.Application.DoEvents()
                InformProgress(40)

                'this file has 2 complete sets of band images. the first has the served data and the second the thumbnail image
                'Both band 3N and 3B are in the first dataset.  Resample the data in the second dataset for bands 4-9 this is
                'all that is needed since reducing the resolution to 30 meters from 15 meters conveniently cuts the number of
                'pixels in half.
                'read in the images and process and write them out
                For dataset_band = 4 To 9
                    ' File 2 holds these bands at half resolution: Cols/2 by Rows/2 values, which
                    ' is pixels/4 in all. For example, 4980×4200 gives 2490×2100 = 5,229,000
                    ' values per band.
                    cell_count = 0
                    j = 0
                    k = 0
                    While sLine <> "Band" & dataset_band & " ="
                        sLine = StrmReader2.ReadLine.Trim
                    End While
                    ' The array is sized to half resolution, so each stored value later covers
                    ' four full-resolution cells.
                    ReDim aCharValues(Cols / 2 - 1, Rows / 2 - 1)
                    done = False
                    Do While done = False
                        sLine = StrmReader2.ReadLine.Trim
                        If sLine.EndsWith(";") Then sLine = sLine.Substring(0, sLine.Length - 1)
                        sTempArray = sLine.Split(",")
                        For i_current_pixel = 0 To sTempArray.GetUpperBound(0)
                            If Not sTempArray(i_current_pixel) = "" Then
                                aCharValues(j, k) = CShort(sTempArray(i_current_pixel).Trim)
                                j += 1
                                cell_count += 1
                                ' Rows wrap at half the full column count because these bands are
                                ' half-width.
                                If j = Cols / 2 Then
                                    j = 0
                                    k += 1
                                End If
                                If cell_count = pixels / 4 Then done = True
                            End If
                        Next
                    Loop

                    System.Windows.Forms.Application.DoEvents()
                    ' Band n is written to index n - 1, so band 4 goes to index 3 and band 9 to
                    ' index 8.
                    RW.BandIndex = dataset_band - 1
                    RW.WriterWindowCellCount = 25000000
                    RW.SetNodataValue = 0
                    oPixelBlock = RW.GetWriterWindow(0, False)
                    current_pixel = oPixelBlock.PixelData(0)
                    For j = 0 To Cols / 2 - 1
                        For k = 0 To Rows / 2 - 1
                            ' Each half-resolution value fills a 2×2 block. For example,
                            ' aCharValues(10,5) is written to (20,10), (21,10), (20,11) and
                            ' (21,11).
                            current_pixel(j * 2, k * 2) = aCharValues(j, k)
                            current_pixel(j * 2 + 1, k * 2) = aCharValues(j, k)
                            current_pixel(j * 2, k * 2 + 1) = aCharValues(j, k)
                            current_pixel(j * 2 + 1, k * 2 + 1) = aCharValues(j, k)
                        Next k
                    Next j
                    oPixelBlock.PixelData(0) = current_pixel
                    RW.WriteWindowPixelBlock(oPixelBlock)
                    RW.ComputeStatsAndHistogram(False)
                    System.Windows.Forms.Application.DoEvents()
                    ' Progress moves from 50 for band 4 to 100 for band 9.
                    InformProgress(dataset_band * 10 + 10)
                Next dataset_band

                Dim Raster_Geom_proc As IRasterGeometryProc = New RasterGeometryProcClass
                'Does the warping
                Dim inputSR As IRaster = RW.RasterDataSet.CreateDefaultRaster
                ' A first-order polynomial is fitted from the four local-to-UTM point pairs and
                ' applied to the dataset's default raster. Rectify then resamples it into a new
                ' raster named after the output with "r" added, in the same format.
                Raster_Geom_proc.Warp(orig_pointcollection, new_pointcollection, esriGeoTransTypeEnum.esriGeoTransPolyOrder1, inputSR)
                'Rectifies the image
                Raster_Geom_proc.Rectify(RW.Folder & "\" & RW.Name & "r" & RW.Extension, RW.Format, inputSR)
                'Release the objects
                Raster_Geom_proc = Nothing
                inputSR = Nothing

            Catch ex As Exception
                ' G_ERROR stays set for the caller. In debug mode the error is shown and
                ' swallowed; otherwise it is rethrown after the Finally block runs.
                G_ERROR = True
                If G_DEBUG Then
                    ShowErrorMessage(ex)
                Else
                    Throw
                End If
            Finally
                ' Each StreamReader is closed before its FileStream, and each one only if it was
                ' created.
                If StrmReader1 IsNot Nothing Then StrmReader1.Close()
                StrmReader1 = Nothing
                If FStreamReader11 IsNot Nothing Then FStreamReader11.Close()
                FStreamReader11 = Nothing
                If StrmReader2 IsNot Nothing Then StrmReader2.Close()
                StrmReader2 = Nothing
                If FStreamReader12 IsNot Nothing Then FStreamReader12.Close()
                FStreamReader12 = Nothing
                If RW IsNot Nothing Then
                    ' The writer's COM objects are released whether the import finished, exited
                    ' early or failed.
                    RW.ReleaseCOMObjects()
                End If
                ' Progress is reset to zero after every run, successful or not.
                InformProgress(0)
            End Try
        End Sub

#End Region

    End Class
End Namespace
