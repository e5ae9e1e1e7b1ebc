Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geodatabase

Namespace RENVILIA.AOAnalysis
''' <summary>
''' Reprojects the raster held by RR into the coordinate system read from the PRJ file at sPrj, and
''' saves it at sOut in a format chosen from the file extension.
''' </summary>
Friend Class RTReprojectRaster
  Inherits BTProgressMonitor

  Private RR As RTRasterReader = Nothing
  Private sOut As String
  Private sPrj As String = ""

#Region "Input/Output Properties"
  Friend WriteOnly Property InputRaster() As RTRasterReader
    Set(ByVal Value As RTRasterReader)
      RR = Value
    End Set
  End Property

  Friend WriteOnly Property OutputRasterPath() As String
    Set(ByVal Value As String)
      sOut = Value
    End Set
  End Property

  Friend WriteOnly Property OutputProjection() As String
    Set(ByVal Value As String)
      sPrj = Value
    End Set
  End Property
#End Region

  Friend Function Calculate() As Boolean
    If RR Is Nothing Then
      MsgLog.AddMessage("The input raster has not been correctly specified.", SEMessageType.mtError)
      Return False
    End If
    If sPrj = "" Then
      MsgLog.AddMessage("The output projection has not been correctly specified.", SEMessageType.mtError)
      Return False
    End If
    If RR.SpatialReference Is Nothing Then
      MsgLog.AddMessage("The spatial reference (projection) of the input raster has not been specified.", SEMessageType.mtError)
      Return False
    End If

    ' Declare a raster properties interface (IRaster...) to be used within the 
    ' subsequent processing section.  This reference needs to be Nothing'ed in 
    ' the Finally block below or a fantom ArcMap process remains alive.
    ' Also use raster band and raster band collection interfaces.
    Dim RasterProperties As IRasterProps = Nothing, RasterBandCollection As IRasterBandCollection = Nothing, RasterBand As IRasterBand = Nothing
    Try
      StatusMessage = "Reprojecting raster..."
      InformProgress(10)

      Dim SpatialReferenceFactory As ISpatialReferenceFactory
      Dim OutSpatialReference As ISpatialReference
      Dim OutWorkspace As IWorkspace, RasterWorkspaceFactory As IWorkspaceFactory = Nothing, RasterWorkspace As IRasterWorkspace2 = Nothing

      ' Define valid output raster directory path which already exists.
      Dim sRasterPath As String = sOut.Substring(0, sOut.LastIndexOf("\"))
      Dim bPath_OK As Boolean = False
      If System.IO.Directory.Exists(sRasterPath) Then
        bPath_OK = True
      End If

      ' Define output raster dataset name, based on the suffix.
      Dim sSuffix As String
      Dim sGRIDFormat As String
      Dim sRasterName As String = sOut.Substring(sOut.LastIndexOf("\") + 1)
      Dim bRasterName_OK As Boolean = False
      ' Extension matching is case sensitive, so "out.TIF" falls through to GRID; "out.tif" gives
      ' name "out", suffix ".tif", format "TIFF".
      If sRasterName.EndsWith(".img") Then
        sSuffix = ".img"
        sGRIDFormat = "IMAGINE Image"
        sRasterName = sRasterName.Substring(0, sRasterName.LastIndexOf("."))
        If System.IO.File.Exists(sRasterPath & "\" & sRasterName & ".img") Then
          bRasterName_OK = True
        End If
      ElseIf sRasterName.EndsWith(".tif") Then
        sSuffix = ".tif"
        sGRIDFormat = "TIFF"
        sRasterName = sRasterName.Substring(0, sRasterName.LastIndexOf("."))
        If System.IO.File.Exists(sRasterPath & "\" & sRasterName & ".tif") Then
          bRasterName_OK = True
        End If
      ElseIf sRasterName.EndsWith(".bmp") Then
        sSuffix = ".bmp"
        sGRIDFormat = "BMP"
        sRasterName = sRasterName.Substring(0, sRasterName.LastIndexOf("."))
        If System.IO.File.Exists(sRasterPath & "\" & sRasterName & ".bmp") Then
          bRasterName_OK = True
        End If
      ElseIf sRasterName.EndsWith(".rst") Then
        sSuffix = ".rst"
        sGRIDFormat = "RST"
        sRasterName = sRasterName.Substring(0, sRasterName.LastIndexOf("."))
        If System.IO.File.Exists(sRasterPath & "\" & sRasterName & ".rst") Then
          bRasterName_OK = True
        End If
      Else
        ' A GRID is stored as a folder named after the raster, so its existence is tested as a
        ' directory.
        sGRIDFormat = "GRID"
        sSuffix = ""
        If System.IO.Directory.Exists(sRasterPath & "\" & sRasterName) Then
          bRasterName_OK = True
        End If
      End If

      ' An existing output is never overwritten; this sets G_ERROR and returns False.
      If bRasterName_OK Then
        MsgLog.AddMessage("The specified output raster dataset already exists: " & sOut, SEMessageType.mtError)
        G_ERROR = True
        Return False
      End If

      ' Using a spatial reference factory, open a spatial reference from a PRJ file. 
      SpatialReferenceFactory = New SpatialReferenceEnvironment
      OutSpatialReference = SpatialReferenceFactory.CreateESRISpatialReferenceFromPRJFile(sPrj)

      ' Open the raster workspace: create an instance of a folder workspace factory. 
      RasterWorkspaceFactory = New RasterWorkspaceFactory

      ' Use IWorkspace Factory's OpenFromFile to open a folder workspace on disk. 
      OutWorkspace = RasterWorkspaceFactory.OpenFromFile(sRasterPath, 0)

      Dim RasterDataset2 As IRasterDataset2 = CType(RR.RasterDataSet, IRasterDataset2)
      Dim RasterToProject As IRaster = RasterDataset2.CreateFullRaster
      RasterProperties = RasterToProject
      ' Giving the full raster the output spatial reference is what makes the SaveAs below write
      ' reprojected cells.
      RasterProperties.SpatialReference = OutSpatialReference

      InformProgress(20)

      ' Get the raster to project, which needs its defined spatial reference to be "UNKNOWN.   
      ' To get this condition, open the original raster, create a raster (IRaster) from it,  
      ' and use that raster with your own specified spatial reference in this project 
      ' function to project the original raster.
      Dim RasterDataSetSaveAs As ISaveAs = CType(RasterToProject, ISaveAs)
      RasterDataSetSaveAs.SaveAs(sRasterName & sSuffix, OutWorkspace, sGRIDFormat)

      InformProgress(50)

      ' From here RR reads the new output, so statistics are computed on it and the Finally block
      ' releases this reader; an earlier exception releases the input reader instead.
      RR = New RTRasterReader
      RR.OpenRasterDataset(sOut)
      RasterBandCollection = CType(RR.RasterDataSet, IRasterBandCollection)
      For i As Integer = 0 To RasterBandCollection.Count - 1
        RasterBand = RasterBandCollection.Item(i)
        RasterBand.ComputeStatsAndHist()
      Next

    Catch e_err As Exception
      G_ERROR = True
      ' Without G_DEBUG the error is rethrown after the Finally cleanup; with it the error is only
      ' shown and G_ERROR records the failure.
      If G_DEBUG Then ShowErrorMessage(e_err) Else Throw
    Finally
      ' RR is always cleared, so InputRaster must be set again before another Calculate.
      If Not (RR Is Nothing) Then RR.ReleaseCOMObjects()
      RR = Nothing

      ReleaseCOMObject(RasterProperties)
      ReleaseCOMObject(RasterBand)
      ReleaseCOMObject(RasterBandCollection)
      RasterBand = Nothing
      RasterBandCollection = Nothing
      RasterProperties = Nothing

      StatusMessage = ""
      InformProgress(0)
    End Try

    Return True
  End Function

End Class
End Namespace
