' Clips a single raster dataset to a geometry and saves the clipped cells as a new raster. One
' constructor takes the dataset directly, and the other gets it from a raster layer. SetOutput
' then has to supply the folder, name and format, because ClipToGeometry builds the output path
' from sDir and sName and passes sRF as the format. ClipToGeometry can widen the geometry by a
' buffer. It then sets up an extraction operator with the source raster's cell size, spatial
' reference and snapped extent, extracts by rectangle or polygon, and saves the result. The source
' reference is released after one clip, so each instance serves one call.
Namespace RENVILIA.AOAnalysis
Friend Class SAClipRaster

    ''' <summary>
    ''' Source raster. It stays Nothing when a constructor receives Nothing, and ClipToGeometry then
    ''' returns Nothing without doing anything.
    ''' </summary>
    Private pRDS As ESRI.ArcGIS.Geodatabase.IRasterDataset
    Private sDir As String
    Private sName As String
    Private sRF As String


    Friend Sub New(ByVal RasterDataSet As ESRI.ArcGIS.Geodatabase.IRasterDataset)

        If RasterDataSet Is Nothing Then
            Exit Sub
        Else
            pRDS = RasterDataSet
        End If

    End Sub

    Friend Sub New(ByVal RasterLayer As ESRI.ArcGIS.Carto.IRasterLayer)

        If RasterLayer Is Nothing Then
            Exit Sub
        Else
            pRDS = GetRDSFromRL(RasterLayer)
        End If

    End Sub

    ''' <summary>
    ''' Each argument is stored only when it passes its check. A missing OutputFolder leaves sDir as
    ''' it was. sName is set only if no folder of that name already exists inside OutputFolder;
    ''' otherwise it keeps its earlier value, which is Nothing on a new instance.
    ''' </summary>
    Friend Sub SetOutput(ByVal OutputFolder As String, ByVal RasterName As String, ByVal sFormat As String)

        If System.IO.Directory.Exists(OutputFolder) = True Then
            sDir = OutputFolder
        End If

        ' The name is cut to its first 14 characters before the existence check, so
        ' "ElevationModelClip" (18 characters) becomes "ElevationModel", and both the check and
        ' the saved raster use the cut name.
        If RasterName.Length > 14 Then
            RasterName = Microsoft.VisualBasic.Left(RasterName, 14)
        End If

        If System.IO.Directory.Exists(OutputFolder & "\" & RasterName) = True Then
        Else
            sName = RasterName
        End If

        sRF = sFormat

    End Sub

    ''' <summary>
    ''' Returns the saved dataset. It returns Nothing when either input is Nothing or when an error
    ''' is caught in debug mode. A BufferDist of 0 or less uses pGeom unchanged.
    ''' </summary>
    Friend Function ClipToGeometry(ByVal pGeom As ESRI.ArcGIS.Geometry.IGeometry, Optional ByVal BufferDist As Double = 0.0) As ESRI.ArcGIS.Geodatabase.IRasterDataset

        Dim pNewRD As ESRI.ArcGIS.Geodatabase.IRasterDataset
        Dim pBuffGeom As ESRI.ArcGIS.Geometry.IGeometry
        Dim pEnv As ESRI.ArcGIS.Geometry.IEnvelope
        Dim pPolyLine As ESRI.ArcGIS.Geometry.IPolyline
        Dim pPoint As ESRI.ArcGIS.Geometry.IPoint
        Dim pPoly As ESRI.ArcGIS.Geometry.IPolygon
        Dim pTopo As ESRI.ArcGIS.Geometry.ITopologicalOperator
        Dim pF As ESRI.ArcGIS.Geodatabase.IWorkspaceFactory
        Dim pRWS As ESRI.ArcGIS.DataSourcesRaster.IRasterWorkspace
        Dim pRProps As ESRI.ArcGIS.DataSourcesRaster.IRasterProps
        Dim pRExtractOp As ESRI.ArcGIS.SpatialAnalyst.IExtractionOp
        Dim pRasAnalysEnv As ESRI.ArcGIS.GeoAnalyst.IRasterAnalysisEnvironment
        Dim pRasBands As ESRI.ArcGIS.DataSourcesRaster.IRasterBandCollection
        Dim pR As ESRI.ArcGIS.Geodatabase.IRaster
        Dim iStageReached As Integer = 1

        If pRDS Is Nothing Or pGeom Is Nothing Then
            Exit Function
        End If

        Try
            'buffer the feature if requested
            If BufferDist > 0.0 Then
                ' Envelopes are widened by hand on each side instead of buffered, so the result
                ' stays a rectangle: XMin 100 with BufferDist 10 gives 90, and XMax 200 gives 210.
                If TypeOf pGeom Is ESRI.ArcGIS.Geometry.IEnvelope Then
                    iStageReached = 2
                    pEnv = New ESRI.ArcGIS.Geometry.Envelope
                    pEnv.XMin = pGeom.Envelope.XMin - BufferDist
                    pEnv.XMax = pGeom.Envelope.XMax + BufferDist
                    pEnv.YMin = pGeom.Envelope.YMin - BufferDist
                    pEnv.YMax = pGeom.Envelope.YMax + BufferDist
                    iStageReached = 4
                    pBuffGeom = pEnv
                ElseIf TypeOf pGeom Is ESRI.ArcGIS.Geometry.IPolygon Then
                    iStageReached = 6
                    pPoly = pGeom
                    iStageReached = 7
                    pTopo = pPoly
                    iStageReached = 8
                    pBuffGeom = pTopo.Buffer(BufferDist)
                ElseIf TypeOf pGeom Is ESRI.ArcGIS.Geometry.IPolyline Then
                    iStageReached = 9
                    pPolyLine = pGeom
                    iStageReached = 10
                    pTopo = pPolyLine
                    iStageReached = 11
                    pBuffGeom = pTopo.Buffer(BufferDist)
                ElseIf TypeOf pGeom Is ESRI.ArcGIS.Geometry.IPoint Then
                    iStageReached = 12
                    pPoint = pGeom
                    iStageReached = 13
                    pTopo = pPoint
                    iStageReached = 14
                    pBuffGeom = pTopo.Buffer(BufferDist)
                Else
                    ' Geometry types not matched above are used without a buffer.
                    pBuffGeom = pGeom
                End If
            Else
                pBuffGeom = pGeom
            End If

            iStageReached = 20

            ' The default raster supplies the cell size and spatial reference that the extraction
            ' environment copies, so the output keeps the source's resolution and projection.
            pR = pRDS.CreateDefaultRaster
            pRProps = pR

            'clip the raster
            pRExtractOp = New ESRI.ArcGIS.SpatialAnalyst.RasterExtractionOp
            pRasAnalysEnv = pRExtractOp
            pRasAnalysEnv.SetCellSize(ESRI.ArcGIS.GeoAnalyst.esriRasterEnvSettingEnum.esriRasterEnvValue, pRProps.MeanCellSize.X)
            pRasAnalysEnv.OutSpatialReference = pRProps.SpatialReference
            ' The extent is the envelope of the buffered shape after SnapEnvToRast has handled it
            ' together with the source's raster properties.
            pRasAnalysEnv.SetExtent(ESRI.ArcGIS.GeoAnalyst.esriRasterEnvSettingEnum.esriRasterEnvValue, SnapEnvToRast(pRProps, pBuffGeom.Envelope))

            iStageReached = 22

            pF = New ESRI.ArcGIS.DataSourcesRaster.RasterWorkspaceFactory
            pRWS = pF.OpenFromFile(sDir, 0)

            iStageReached = 24

            ' Envelopes use rectangle extraction, and polygons, such as buffer results, use
            ' polygon extraction. Anything else is reduced to its envelope. True selects the cells
            ' inside the shape.
            If TypeOf pBuffGeom Is ESRI.ArcGIS.Geometry.IEnvelope Then
                pR = pRExtractOp.Rectangle(pRDS, pBuffGeom, True)
            ElseIf TypeOf pBuffGeom Is ESRI.ArcGIS.Geometry.IPolygon Then
                pR = pRExtractOp.Polygon(pRDS, pBuffGeom, True)
            Else
                pR = pRExtractOp.Rectangle(pRDS, pBuffGeom.Envelope, True)
            End If

            iStageReached = 26

            pRasBands = pR
            ' The result is written as sDir\sName in format sRF.
            pNewRD = pRasBands.SaveAs(sDir & "\" & sName, Nothing, sRF)

            Return pNewRD

        Catch ex As Exception
            ' In debug mode the error is shown and the function returns Nothing; otherwise it is
            ' rethrown after G_ERROR is set.
            G_ERROR = True
            If G_DEBUG = True Then
                ShowErrorMessage(ex)
                Exit Function
            Else
                Throw
            End If
        Finally
            ' pRDS is cleared here on every path, so a second ClipToGeometry on the same instance
            ' stops at the Nothing check and returns Nothing.
            pRasBands = Nothing
            pR = Nothing
            pRProps = Nothing
            pRDS = Nothing
            pRDS = Nothing
            pRWS = Nothing
            pF = Nothing
        End Try

        Return Nothing

    End Function

End Class
End Namespace
