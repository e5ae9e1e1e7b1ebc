' Writes one band of a raster, read through an RTRasterReader, to a text file in the ESRI ASCII
' grid layout. The file has a six-line header, then one line of space-separated cell values for
' each raster row. Callers set OutputFile and InputRaster, and optionally InputBandIndexToWrite
' and NoDataValue, before calling Export. Export walks the reader's windows top to bottom and the
' rows within each window, and writes the no-data text for masked cells. Progress, cancellation
' and errors go through the inherited progress monitor and the shared G_ERROR and
' G_CANCEL_ALL_PROCESSING flags.
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geodatabase
Imports System.IO

Namespace RENVILIA.AOAnalysis
Friend Class RTExportAsciiGrid
    Inherits BTProgressMonitor
    Private RR As RTRasterReader
    Private sOut As String = ""
    Private BandIndex As Integer = 0
    ''' <summary>
    ''' Text written for masked cells and in the header; if left empty, Export fills it from the
    ''' reader's own no-data value.
    ''' </summary>
    Private sNoData As String = ""
    Friend WriteOnly Property OutputFile() As String
        Set(ByVal FName As String)
            sOut = FName
        End Set
    End Property
    Friend WriteOnly Property InputRaster() As RTRasterReader
        Set(ByVal RR_in As RTRasterReader)
            RR = RR_in
        End Set
    End Property
    Friend WriteOnly Property InputBandIndexToWrite() As Integer
        Set(ByVal BI As Integer)
            BandIndex = BI
        End Set
    End Property
    Friend WriteOnly Property NoDataValue() As String
        Set(ByVal Value As String)
            sNoData = Value
        End Set
    End Property
    ''' <summary>
    ''' Returns False without creating a file when G_ERROR is already set, the output path is empty
    ''' or already exists, or no reader was given. Cancellation also exits with False, and the
    ''' Finally block still closes the partly written file.
    ''' </summary>
    Friend Function Export() As Boolean
        If G_ERROR = True Then Return False
        If sOut = "" Then
            MsgLog.AddMessage("The output file has not been specified.", SEMessageType.mtError)
            G_ERROR = True
        ElseIf File.Exists(sOut) Then
            MsgLog.AddMessage("The output file already exists.", SEMessageType.mtError)
            G_ERROR = True
        ElseIf RR Is Nothing Then
            MsgLog.AddMessage("The input raster data source has not been specified.", SEMessageType.mtError)
            G_ERROR = True
        Else
            Dim pFS As FileStream = Nothing
            Dim pSW As StreamWriter = Nothing
            Dim pPB As IPixelBlock3 = Nothing
            Dim lRowCount As Integer
            Try
                pFS = New FileStream(sOut, FileMode.Create)
                pSW = New StreamWriter(pFS)
                Dim iRow, iCol, iWindow As Integer
                Dim strDataLine As String = ""
                Dim strWriteOutput As String = ""
                'write the file header
                RR.BandIndex = BandIndex
                If sNoData = "" Then sNoData = CStr(RR.NoDataValue)
                pSW.WriteLine("ncols " & CStr(RR.Columns))
                pSW.WriteLine("nrows " & CStr(RR.Rows))
                pSW.WriteLine("xllcorner " & CStr(RR.XMin))
                pSW.WriteLine("yllcorner " & CStr(RR.YMin))
                pSW.WriteLine("cellsize " & CStr(RR.CellSizeX))
                pSW.WriteLine("NODATA_value " & sNoData)
                ' The same header joined with <br> separators, used only for the information
                ' message in the log.
                strWriteOutput = "ncols " & CStr(RR.Columns) & "<br>" & "nrows " & CStr(RR.Rows) & "<br>" & "xllcorner " & CStr(RR.XMin) & "<br>" & _
                    "yllcorner " & CStr(RR.YMin) & "<br>" & "cellsize " & CStr(RR.CellSizeX) & "<br>" & "NODATA_value " & sNoData
                MsgLog.AddMessage("ASCII grid header written:<br>" & strWriteOutput, SEMessageType.mtInformation)
                MyBase.StatusMessage = "Exporting ASCII grid..."
                For iWindow = 0 To RR.ReaderWindowCount - 1
                    pPB = RR.GetReaderWindow(iWindow, False)
                    For iRow = 0 To RR.ReaderWindowSizeRows - 1
                        ' The percentage is based on rows written so far across all windows, e.g.
                        ' 250 of 1000 rows gives 25.
                        MyBase.InformProgress(Int(lRowCount * 100 / RR.Rows))
                        strDataLine = ""
                        For iCol = 0 To RR.ReaderWindowSizeColumns - 1
                            ' A mask value of 0 marks a no-data cell, so the no-data text is
                            ' written instead of the stored value.
                            If pPB.GetNoDataMaskVal(0, iCol, iRow) = 0 Then
                                strDataLine = strDataLine & " " & sNoData
                            Else
                                strDataLine = strDataLine & " " & pPB.GetVal(0, iCol, iRow)
                            End If
                        Next iCol
                        ' Trim removes the leading space added before the first value.
                        pSW.WriteLine(strDataLine.Trim)
                        lRowCount += 1
                        If G_CANCEL_ALL_PROCESSING = True Then
                            Exit Function
                        Else
                            ' DoEvents lets the UI repaint and register a cancel request between
                            ' rows.
                            System.Windows.Forms.Application.DoEvents()
                        End If
                    Next iRow
                Next iWindow
                pSW.Close()
                pFS.Close()
                pSW = Nothing
                pFS = Nothing
            Catch Ex As Exception
                G_ERROR = True
                If G_DEBUG = True Then
                    ShowErrorMessage(Ex)
                Else
                    Throw
                End If
            Finally
                ' Closes the streams when the normal path did not reach its own Close calls, as
                ' after an exception or a cancel.
                If pSW IsNot Nothing Then pSW.Close()
                If pFS IsNot Nothing Then pFS.Close()
                ReleaseCOMObject(pPB)
                StatusMessage = ""
                MyBase.InformProgress(0)
            End Try
            Return True
        End If
    End Function
End Class
End Namespace
