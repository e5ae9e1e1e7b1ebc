Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase

Namespace RENVILIA.AOAnalysis
''' <summary>
''' Writes a copy of the input raster whose origin is moved by dX and dY; cell values, cell size,
''' rows and columns stay the same.
''' </summary>
Friend Class RTShift
  Inherits BTProgressMonitor

  Private RR As RTRasterReader
  Private RW As RTRasterWriter

  Private dX As Double
  Private dY As Double
  Private sFullPath As String = ""

  Friend Sub New()
  End Sub

#Region "Initialization"
  Friend WriteOnly Property ShiftXDistance() As Double
    Set(ByVal Value As Double)
      dX = Value
    End Set
  End Property

  Friend WriteOnly Property ShiftYDistance() As Double
    Set(ByVal Value As Double)
      dY = Value
    End Set
  End Property

  Friend Sub SetInput(ByVal RasterReader As RTRasterReader)
    If Not (RasterReader Is Nothing) Then
      RR = RasterReader
    Else
      MsgLog.AddMessage("The input raster could not be read (null RasterReader).", SEMessageType.mtError)
    End If
  End Sub

  Friend Sub SetOutput(ByVal FullPath As String)
    sFullPath = FullPath
  End Sub
#End Region

  Friend Function Calculate() As Boolean
    If G_ERROR Then Return False
    ' Exit Function here returns False, the Boolean default.
    If RR Is Nothing Then Exit Function

    ' Declare pixel block interfaces (IPixelBlock...) to be used within the 
    ' subsequent processing section.  These references need to be Nothing'ed in 
    ' the Finally block below or a fantom ArcMap process remains alive.
    Dim PixelBlockReader As IPixelBlock3 = Nothing
    Dim PixelBlockWriter As IPixelBlock3 = Nothing
    Try
      Dim i As Integer
      Dim j As Integer
      RW = New RTRasterWriter(MsgLog)
      ' Equal window sizes make window i cover the same cells in reader and writer, which the
      ' index-matched copy below relies on.
      RW.WriterWindowCellCount = RR.ReaderWindowCellCount
      ' Only the origin moves: XMin 500000 with dX 30 gives 500030.
      RW.OpenRasterDataset(sFullPath, RR.PixelType, RR.BandCount, RR.CellSizeX, RR.CellSizeY, RR.Rows, RR.Columns, _
                           RR.XMin + dX, RR.YMin + dY, RR.GetSpatialReference)
      If G_ERROR Then Return False

      ' Messages from the writer are copied into this tool's log.
      For i = 0 To RW.MsgLog.MessageCount - 1
        MsgLog.AddMessage(RW.MsgLog.MessageText(i), RW.MsgLog.MessageType(i))
      Next

      If RR Is Nothing Then
        MsgLog.AddMessage("The input raster has not been correctly defined, or could not be read.", SEMessageType.mtError)
        Return False
      End If
      If RW Is Nothing Then
        MsgLog.AddMessage("The output raster has not been correctly defined, or could not be created.", SEMessageType.mtError)
        Return False
      End If

      StatusMessage = "Shifting..."
      InformProgress(0)
      For j = 0 To RR.BandCount - 1
        RR.BandIndex = j
        RW.BandIndex = j
        RW.SetNodataValue = RR.NoDataValue
        For i = 0 To RR.ReaderWindowCount - 1
          PixelBlockReader = RR.GetReaderWindow(i, False)
          PixelBlockWriter = RW.GetWriterWindow(i, False)

          ' This PixelBlock method does not require a cast of the pixel block returned
          ' by GetPixelData, an array, to a double in order to compile.
          PixelBlockWriter.PixelData(0) = PixelBlockReader.PixelData(0)

          ' The only differences between the general scheme of this PixelBlock approach in
          ' most functions in this software, and a much slower GetPixels approach is the
          ' following writer statement:
          RW.WriteWindowPixelBlock(PixelBlockWriter)

          ' This stops all bands and reports the output as incomplete.
          If G_CANCEL_ALL_PROCESSING Then Return False
          ' DoEvents keeps the form responsive and lets the cancel flag be set during the loop.
          System.Windows.Forms.Application.DoEvents()
        Next i
      Next j
      RW.ComputeStatsAndHistogram(False)

    Catch e_err As Exception
      G_ERROR = True
      If G_DEBUG Then ShowErrorMessage(e_err) Else Throw
      Return False
    Finally
      ' Only the writer is released here; the input reader stays with the caller.
      If Not (RW Is Nothing) Then RW.ReleaseCOMObjects()
      ReleaseCOMObject(PixelBlockReader)
      ReleaseCOMObject(PixelBlockWriter)

      StatusMessage = ""
      InformProgress(0)
    End Try

    Return True
  End Function

End Class
End Namespace
