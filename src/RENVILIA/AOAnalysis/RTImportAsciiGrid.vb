' Imports an ASCII grid text file into a new single-band raster whose spatial reference comes from
' a projection file. The caller sets paths, pixel type and delimiter through the write-only
' properties and then calls Import. Import reads the header lines in a fixed order, opens the
' output through RTRasterWriter, and then walks the writer's windows, filling each pixel block one
' text line per row. Failures are logged to MsgLog and raise the shared G_ERROR flag, which also
' makes later calls return False at once. Progress and cancel go through InformProgress,
' StatusMessage and G_CANCEL_ALL_PROCESSING.
Option Explicit On

Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.DataSourcesRaster
Imports GardaTia.RENVILIA.AOAnalysis

Namespace RENVILIA.AOAnalysis
Friend Class RTImportAsciiGrid
    Inherits BTProgressMonitor

    ''' <summary>
    ''' Created inside Import and released in its Finally block, so it only holds a live writer
    ''' while an import is running.
    ''' </summary>
    Private RW As RTRasterWriter
    Private sOut As String = ""
    Private sIn As String = ""
    ''' <summary>
    ''' Default pixel type when OutptRasterDataType is never set.
    ''' </summary>
    Private sDataType As String = "DOUBLE"
    Private sPrj As String = ""
    ''' <summary>
    ''' Only the first character is used, because Import converts this string with CChar before
    ''' splitting each data line.
    ''' </summary>
    Private sDelim As String = " "

#Region "Properties"

    Friend WriteOnly Property OutputRasterPath() As String
        Set(ByVal Value As String)
            sOut = Value
        End Set
    End Property

    Friend WriteOnly Property InputRasterPath() As String
        Set(ByVal Value As String)
            sIn = Value
        End Set
    End Property

    ''' <summary>
    ''' Accepted values are DOUBLE, LONG, SHORT, FLOAT and CHAR in any case; any other value is
    ''' rejected only after the header has been read.
    ''' </summary>
    Friend WriteOnly Property OutptRasterDataType() As String
        Set(ByVal Value As String)
            sDataType = Value
        End Set
    End Property

    ''' <summary>
    ''' Path to the projection file that gives the output's spatial reference. It is required: an
    ''' empty path fails File.Exists, so Import stops with an error.
    ''' </summary>
    Friend WriteOnly Property InputProjection() As String
        Set(ByVal Value As String)
            sPrj = Value
        End Set
    End Property

    Friend WriteOnly Property SetDelimitingCharacter() As String
        Set(ByVal Value As String)
            sDelim = Value
        End Set
    End Property

#End Region

    Friend Function Import() As Boolean

        ' An error left over from an earlier step stops this import before anything is opened or
        ' logged.
        If G_ERROR Then Return False

        ' Checks run in this order and only the first failing one is reported.
        If sOut = "" Then
            MsgLog.AddMessage("The output raster path has not been specified.", SEMessageType.mtError)
            G_ERROR = True : Return False
        ElseIf sIn = "" Then
            MsgLog.AddMessage("The input ASCII grid file has not been specified.", SEMessageType.mtError)
            G_ERROR = True : Return False
        ElseIf Not System.IO.File.Exists(sIn) Then
            MsgLog.AddMessage("The input file does not exist.", SEMessageType.mtError)
            G_ERROR = True : Return False
        ElseIf Not System.IO.File.Exists(sPrj) Then
            MsgLog.AddMessage("The input projection file does not exist.", SEMessageType.mtError)
            G_ERROR = True : Return False
        End If

        Dim dLocalGridRes As Double
        Dim bNoData As Boolean = False
        Dim pxPixelBlock As IPixelBlock3 = Nothing
        Dim iProgressCount As Integer
        Dim fs As System.IO.FileStream = Nothing
        Dim chlin As System.IO.StreamReader = Nothing

        Try

            ' FileShare.ReadWrite lets the grid be opened even while another process holds it open
            ' for writing.
            fs = New System.IO.FileStream(sIn, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.ReadWrite)
            chlin = New System.IO.StreamReader(fs)
            Dim sLookAheadLine As String = ""
            Dim sHeaderParameters As String = ""

            Dim iNCols As Integer
            ' Each header key is accepted either as "ncols 250" or as "<ncols 250>". Substring(6)
            ' skips the five-letter key and one separator; for the bracket form, "<ncols 250>" has
            ' length 11, so Substring(7, 3) gives "250".
            sLookAheadLine = chlin.ReadLine().Trim()
            If sLookAheadLine.ToLower.StartsWith("ncols") Then
                iNCols = CInt(sLookAheadLine.Substring(6).Trim())
            ElseIf sLookAheadLine.ToLower.StartsWith("<ncols") Then
                iNCols = CInt(sLookAheadLine.Substring(7, sLookAheadLine.Length - 8).Trim())
            Else
                MsgLog.AddMessage("The input file does not appear to be correctly formatted. " & _
                "It is suggested you use the file.readlines() command to inspect the first 6 lines of the input file, " & _
                "and review the help documentation for the import.asciigrid command to evaluate the format.", SEMessageType.mtError)
                G_ERROR = True : Return False
            End If
            ' This summary is only logged later as information; it does not drive the import.
            sHeaderParameters = "ncols=" & CStr(iNCols)

            Dim iNRows As Integer
            sLookAheadLine = chlin.ReadLine().Trim()
            If sLookAheadLine.ToLower.StartsWith("nrows") Then
                iNRows = CInt(sLookAheadLine.Substring(6).Trim())
            ElseIf sLookAheadLine.ToLower.StartsWith("<nrows") Then
                iNRows = CInt(sLookAheadLine.Substring(7, sLookAheadLine.Length - 8).Trim())
            Else
                MsgLog.AddMessage("The input file does not appear to be correctly formatted. " & _
                "It is suggested you use the file.readlines() command to inspect the first 6 lines of the input file, " & _
                "and review the help documentation for the import.asciigrid command to evaluate the format.", SEMessageType.mtError)
                G_ERROR = True : Return False
            End If
            sHeaderParameters &= ", nrows=" & CStr(iNRows)

            ' The x origin may be given as a corner or as a cell centre. Only one of the two
            ' variables is filled and the other stays 0.
            Dim dXll As Double : Dim dXllcenter As Double
            sLookAheadLine = chlin.ReadLine().Trim()
            If sLookAheadLine.ToLower.StartsWith("xllcorner") Then
                dXll = CDbl(sLookAheadLine.Substring(10).Trim())
            ElseIf sLookAheadLine.ToLower.StartsWith("<xllcorner") Then
                dXll = CDbl(sLookAheadLine.Substring(11, sLookAheadLine.Length - 12).Trim())
            ElseIf sLookAheadLine.ToLower.StartsWith("xllcenter") Then
                dXllcenter = CDbl(sLookAheadLine.Substring(10).Trim())
            ElseIf sLookAheadLine.ToLower.StartsWith("<xllcenter") Then
                dXllcenter = CDbl(sLookAheadLine.Substring(11, sLookAheadLine.Length - 12).Trim())
            Else
                MsgLog.AddMessage("The input file does not appear to be correctly formatted. " & _
                "It is suggested you use the file.readlines() command to inspect the first 6 lines of the input file, " & _
                "and review the help documentation for the import.asciigrid command to evaluate the format.", SEMessageType.mtError)
                G_ERROR = True : Return False
            End If

            Dim dYll As Double : Dim dYllcenter As Double
            sLookAheadLine = chlin.ReadLine().Trim()
            If sLookAheadLine.ToLower.StartsWith("yllcorner") Then
                dYll = CDbl(sLookAheadLine.Substring(10).Trim())
            ElseIf sLookAheadLine.ToLower.StartsWith("<yllcorner") Then
                dYll = CDbl(sLookAheadLine.Substring(11, sLookAheadLine.Length - 12).Trim())
            ElseIf sLookAheadLine.ToLower.StartsWith("yllcenter") Then
                dYllcenter = CDbl(sLookAheadLine.Substring(10).Trim())
            ElseIf sLookAheadLine.ToLower.StartsWith("<yllcenter") Then
                dYllcenter = CDbl(sLookAheadLine.Substring(11, sLookAheadLine.Length - 12).Trim())
            Else
                MsgLog.AddMessage("The input file does not appear to be correctly formatted. " & _
                "It is suggested you use the file.readlines() command to inspect the first 6 lines of the input file, " & _
                "and review the help documentation for the import.asciigrid command to evaluate the format.", SEMessageType.mtError)
                G_ERROR = True : Return False
            End If

            ' "cellsize" has eight letters, so Substring(9) skips the key and one separator. The
            ' same value is used for both cell width and height.
            sLookAheadLine = chlin.ReadLine().Trim()
            If sLookAheadLine.ToLower.StartsWith("cellsize") Then
                dLocalGridRes = CDbl(sLookAheadLine.Substring(9).Trim())
            ElseIf (sLookAheadLine.ToLower.StartsWith("<cellsize")) Then
                dLocalGridRes = CDbl(sLookAheadLine.Substring(10, sLookAheadLine.Length - 11).Trim())
            Else
                MsgLog.AddMessage("The input file does not appear to be correctly formatted. " & _
                "It is suggested you use the file.readlines() command to inspect the first 6 lines of the input file, " & _
                "and review the help documentation for the import.asciigrid command to evaluate the format.", SEMessageType.mtError)
                G_ERROR = True : Return False
            End If

            ' A centre is moved to the corner by half a cell; xllcenter 100.5 with cellsize 1
            ' gives xll 100. Zero counts as "not given", so a centre of exactly 0 is left
            ' unshifted.
            If dXll = 0 And dXllcenter <> 0 Then
                dXll = dXllcenter - (dLocalGridRes / 2.0)
            End If
            If dYll = 0 And dYllcenter <> 0 Then
                dYll = dYllcenter - (dLocalGridRes / 2.0)
            End If
            sHeaderParameters &= ", xll=" & CStr(dXll) & ", yll=" & CStr(dYll) & ", cellsize=" & CStr(dLocalGridRes)

            ' The nodata line is optional. If this sixth line is not a nodata key, it is already
            ' the first data row and is kept in sLookAheadLine.
            Dim dNodataValue As Double
            sLookAheadLine = chlin.ReadLine().Trim()
            If sLookAheadLine.ToLower.StartsWith("nodata_value") Then
                dNodataValue = CDbl(sLookAheadLine.Substring(13).Trim())
                bNoData = True
            ElseIf sLookAheadLine.ToLower.StartsWith("<nodata_value") Then
                dNodataValue = CDbl(sLookAheadLine.Substring(14, sLookAheadLine.Length - 15).Trim())
                bNoData = True
            ElseIf sLookAheadLine.ToLower.StartsWith("{nodata_value") Then
                dNodataValue = CDbl(sLookAheadLine.Substring(14, sLookAheadLine.Length - 15).Trim())
                bNoData = True
            End If
            If bNoData Then sHeaderParameters &= ", nodata=" & CStr(dNodataValue)

            ' Messages the writer records in RW.MsgLog are copied into this object's MsgLog after
            ' the dataset is opened.
            RW = New RTRasterWriter(MsgLog)

            Dim SREnv As ESRI.ArcGIS.Geometry.ISpatialReferenceFactory = _
                New ESRI.ArcGIS.Geometry.SpatialReferenceEnvironmentClass

            ' The spatial reference is built straight from the projection file, so the output
            ' carries that file's coordinate system.
            Dim SpRefPrj As ESRI.ArcGIS.Geometry.ISpatialReference = _
            SREnv.CreateESRISpatialReferenceFromPRJFile(sPrj)

            Dim pxPixelType As rstPixelType
            Select Case sDataType.ToUpper
                Case "DOUBLE"
                    pxPixelType = rstPixelType.PT_DOUBLE
                Case "LONG"
                    pxPixelType = rstPixelType.PT_LONG
                Case "SHORT"
                    pxPixelType = rstPixelType.PT_SHORT
                Case "FLOAT"
                    pxPixelType = rstPixelType.PT_FLOAT
                Case "CHAR"
                    pxPixelType = rstPixelType.PT_CHAR
                Case Else
                    MsgLog.AddMessage("The output raster data type is not supported.", SEMessageType.mtError)
                    G_ERROR = True : Return False
            End Select

            ' One band with square cells of cellsize, placed with its lower-left origin at (dXll,
            ' dYll).
            RW.OpenRasterDataset(sOut, pxPixelType, 1, dLocalGridRes, dLocalGridRes, iNRows, iNCols, dXll, dYll, SpRefPrj)

            ' The nodata value is converted to the output pixel type. CInt, CShort and CByte round
            ' it and throw an OverflowException when it is out of range (for example -9999 as
            ' CHAR); the Catch block then handles that exception.
            If bNoData And Not G_ERROR Then
                Select Case sDataType.ToUpper
                    Case "DOUBLE"
                        RW.SetNodataValue = dNodataValue
                    Case "LONG"
                        RW.SetNodataValue = CInt(dNodataValue)
                    Case "SHORT"
                        RW.SetNodataValue = CShort(dNodataValue)
                    Case "FLOAT"
                        RW.SetNodataValue = CSng(dNodataValue)
                    Case "CHAR"
                        RW.SetNodataValue = CByte(dNodataValue)
                End Select
            End If

            ' Writer messages are forwarded before G_ERROR is tested, so the reason for a failed
            ' open still reaches the caller's log.
            For i As Integer = 0 To RW.MsgLog.MessageCount - 1
                MsgLog.AddMessage(RW.MsgLog.MessageText(i), RW.MsgLog.MessageType(i))
            Next
            If G_ERROR Then Return False

            MsgLog.AddMessage("ASCII grid header data: " & sHeaderParameters, SEMessageType.mtInformation)

            ' The window sequence is restarted so that GetWriterWindow(0) is the first block
            ' filled.
            RW.ResetWriterWindow()
            'read next line = first data line
            If bNoData Then sLookAheadLine = chlin.ReadLine().Trim()

            StatusMessage = "Importing ASCII grid..."
            ' Declared as Object so the same late-bound (col, row) indexing works for the array of
            ' whichever pixel type the block holds.
            Dim bPixelDataArray As Object = Nothing 'holds a temporary 2D array with pixel data

            ' All five branches run the same loop and differ only in the conversion applied to
            ' each field. Each text line fills one window row, from field 0 up to the window
            ' width, and the next line goes to the next row or the first row of the next window.
            Select Case sDataType.ToUpper
                Case "DOUBLE"
                    Dim dDataArr() As String
                    Dim row, col As Integer
                    Dim i As Integer = 0
                    For i = 0 To RW.WriterWindowCount - 1
                        pxPixelBlock = RW.GetWriterWindow(i, False)
                        bPixelDataArray = pxPixelBlock.PixelData(0) 'get the handle to pixel data array
                        For row = 0 To RW.WriterWindowSizeRows - 1
                            ' The percentage counts rows converted so far against the header row
                            ' count; 50 rows of 200 reports 25.
                            InformProgress(CInt(Int((iProgressCount * 100) / iNRows)))
                            dDataArr = sLookAheadLine.Split(CChar(sDelim))
                            'dDataArr holds an entire row of data. Start filling pixel block array.
                            For col = 0 To RW.WriterWindowSizeColumns - 1
                                ' CDbl throws on a field that is not a number, including an empty
                                ' field between two adjacent delimiters; the Catch block handles
                                ' the exception.
                                bPixelDataArray(col, row) = CDbl(dDataArr(col))
                            Next col
                            iProgressCount += 1
                            ' The end-of-stream test comes before the next ReadLine, so the last
                            ' line is converted once and nothing is read past the end of the file.
                            If chlin.EndOfStream Then Exit For
                            sLookAheadLine = chlin.ReadLine().Trim
                            ' A cancel returns at once, but the Finally block still closes the
                            ' file and releases the writer.
                            If G_CANCEL_ALL_PROCESSING Then Return False
                            ' Lets the UI process pending events, such as a cancel request,
                            ' between rows.
                            Application.DoEvents()
                        Next row
                        ' The filled array is assigned back to band 0 before the block is handed
                        ' to the writer.
                        pxPixelBlock.PixelData(0) = bPixelDataArray
                        RW.WriteWindowPixelBlock(pxPixelBlock)
                    Next i
                Case "LONG"
                    Dim dDataArr() As String
                    Dim row, col As Integer
                    Dim i As Integer = 0
                    For i = 0 To RW.WriterWindowCount - 1
                        pxPixelBlock = RW.GetWriterWindow(i, False)
                        bPixelDataArray = pxPixelBlock.PixelData(0) 'get the handle to pixel data array
                        For row = 0 To RW.WriterWindowSizeRows - 1
                            InformProgress(CInt(Int((iProgressCount * 100) / iNRows)))
                            dDataArr = sLookAheadLine.Split(CChar(sDelim))
                            'dDataArr holds an entire row of data. Start filling pixel block array.
                            For col = 0 To RW.WriterWindowSizeColumns - 1
                                ' CInt parses the field and rounds half to even, so "2.5" becomes
                                ' 2. Values outside the Integer range throw.
                                bPixelDataArray(col, row) = CInt(dDataArr(col))
                            Next col
                            iProgressCount += 1
                            If chlin.EndOfStream Then Exit For
                            sLookAheadLine = chlin.ReadLine().Trim()
                            ' A cancel returns False straight away, so no further windows are
                            ' written.
                            If G_CANCEL_ALL_PROCESSING Then Return False
                            Application.DoEvents()
                        Next row
                        pxPixelBlock.PixelData(0) = bPixelDataArray
                        RW.WriteWindowPixelBlock(pxPixelBlock)
                    Next i
                Case "SHORT"
                    Dim dDataArr() As String
                    Dim row, col As Integer
                    Dim i As Integer = 0
                    For i = 0 To RW.WriterWindowCount - 1
                        pxPixelBlock = RW.GetWriterWindow(i, False)
                        bPixelDataArray = pxPixelBlock.PixelData(0) 'get the handle to pixel data array
                        For row = 0 To RW.WriterWindowSizeRows - 1
                            InformProgress(CInt(Int((iProgressCount * 100) / iNRows)))
                            dDataArr = sLookAheadLine.Split(CChar(sDelim))
                            'dDataArr holds an entire row of data. Start filling pixel block array.
                            For col = 0 To RW.WriterWindowSizeColumns - 1
                                ' Fields outside -32768 to 32767 throw an OverflowException.
                                bPixelDataArray(col, row) = CShort(dDataArr(col))
                            Next col
                            iProgressCount += 1
                            If chlin.EndOfStream Then Exit For
                            sLookAheadLine = chlin.ReadLine().Trim()
                            If G_CANCEL_ALL_PROCESSING Then Return False
                            Application.DoEvents()
                        Next row
                        pxPixelBlock.PixelData(0) = bPixelDataArray
                        RW.WriteWindowPixelBlock(pxPixelBlock)
                    Next i
                Case "FLOAT"
                    Dim dDataArr() As String
                    Dim row, col As Integer
                    Dim i As Integer = 0
                    For i = 0 To RW.WriterWindowCount - 1
                        pxPixelBlock = RW.GetWriterWindow(i, False)
                        bPixelDataArray = pxPixelBlock.PixelData(0) 'get the handle to pixel data array
                        For row = 0 To RW.WriterWindowSizeRows - 1
                            InformProgress(CInt(Int((iProgressCount * 100) / iNRows)))
                            dDataArr = sLookAheadLine.Split(CChar(sDelim))
                            'dDataArr holds an entire row of data. Start filling pixel block array.
                            For col = 0 To RW.WriterWindowSizeColumns - 1
                                ' The text is parsed as Single, so precision beyond that type is
                                ' lost.
                                bPixelDataArray(col, row) = CSng(dDataArr(col))
                            Next col
                            iProgressCount += 1
                            If chlin.EndOfStream Then Exit For
                            sLookAheadLine = chlin.ReadLine().Trim()
                            If G_CANCEL_ALL_PROCESSING Then Return False
                            Application.DoEvents()
                        Next row
                        pxPixelBlock.PixelData(0) = bPixelDataArray
                        RW.WriteWindowPixelBlock(pxPixelBlock)
                    Next i
                Case "CHAR"
                    Dim dDataArr() As String
                    Dim row, col As Integer
                    Dim i As Integer = 0
                    For i = 0 To RW.WriterWindowCount - 1
                        pxPixelBlock = RW.GetWriterWindow(i, False)
                        bPixelDataArray = pxPixelBlock.PixelData(0) 'get the handle to pixel data array
                        For row = 0 To RW.WriterWindowSizeRows - 1
                            InformProgress(CInt(Int((iProgressCount * 100) / iNRows)))
                            dDataArr = sLookAheadLine.Split(CChar(sDelim))
                            'dDataArr holds an entire row of data. Start filling pixel block array.
                            For col = 0 To RW.WriterWindowSizeColumns - 1
                                ' Fields must lie from 0 to 255 after rounding; a negative value
                                ' throws.
                                bPixelDataArray(col, row) = CByte(dDataArr(col))
                            Next col
                            iProgressCount += 1
                            If chlin.EndOfStream Then Exit For
                            sLookAheadLine = chlin.ReadLine().Trim()
                            If G_CANCEL_ALL_PROCESSING Then Return False
                            Application.DoEvents()
                        Next row
                        pxPixelBlock.PixelData(0) = bPixelDataArray
                        RW.WriteWindowPixelBlock(pxPixelBlock)
                    Next i
            End Select

            ' Statistics and a histogram are computed only after every window has been written.
            RW.ComputeStatsAndHistogram(True)

            bPixelDataArray = Nothing
            chlin.Close()
            ' The references are cleared after closing, so the Finally block does not close these
            ' streams a second time.
            fs.Close()
            chlin = Nothing
            fs = Nothing

        Catch err As Exception
            ' In debug mode the error is shown and False is returned; otherwise the exception is
            ' rethrown to the caller with G_ERROR already set.
            G_ERROR = True
            If G_DEBUG Then
                ShowErrorMessage(err)
                Return False
            Else : Throw
            End If
        Finally
            ' Runs on every exit, including the early Return False calls for header errors and
            ' cancellation, so the stream is closed whichever path is taken.
            If Not chlin Is Nothing Then chlin.Close()
            If Not fs Is Nothing Then fs.Close()
            'Free writer COM interface
            If Not RW Is Nothing Then RW.ReleaseCOMObjects()
            ReleaseCOMObject(pxPixelBlock)
            ' Clears the status text and progress bar whether the import succeeded or not.
            StatusMessage = "" : InformProgress(0)
        End Try

        ' Reached only when the Try block finishes without returning or throwing.
        Return True

    End Function

End Class
End Namespace
