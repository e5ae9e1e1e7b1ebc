' Upsamples a raster dataset by a whole-number factor, copying each input cell into a square of
' Multiplier by Multiplier cells in a new dataset. SetInput stores the source dataset, its band
' collection and its first band's properties. SetOutput stores the target folder, name and format.
' Both must run before IncreaseResolution, which reads those fields. IncreaseResolution creates
' the output dataset, then walks each band one source row at a time and writes the matching strip
' of output rows.
Imports System.Runtime.InteropServices
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Namespace RENVILIA.AOAnalysis
Friend Class RTChangeResolution
    Private pRDS As IRasterDataset
    Private pORDS As IRasterDataset
    Private pRBC As IRasterBandCollection
    ''' <summary>
    ''' Set from the first band by SetInput and used to size the output, then reassigned to each
    ''' band inside IncreaseResolution, so after a run it refers to the last band.
    ''' </summary>
    Private pRP As IRasterProps
    Private pRB As IRasterBand
    Private sDir As String
    Private sName As String
    Private sFormat As String

    Friend Sub New()
    End Sub

    ''' <summary>
    ''' A Nothing argument leaves any earlier input in place rather than clearing it.
    ''' </summary>
    Friend Sub SetInput(ByVal InputRDS As IRasterDataset)
        Try
            If InputRDS IsNot Nothing Then
                pRDS = InputRDS
                pRBC = pRDS
                pRB = pRBC.Item(0)
                pRP = pRB
            End If
        Catch ex As Exception
            G_ERROR = True
            If G_DEBUG Then ShowErrorMessage(ex) Else Throw
        End Try
    End Sub

    Friend Sub SetOutput(ByVal OutputFolder As String, ByVal RasterName As String, Optional ByVal RasterFormat As String = "GRID")
        sDir = OutputFolder
        sName = RasterName
        sFormat = RasterFormat
    End Sub

    Friend Function IncreaseResolution(ByVal Multiplier As Integer) As IRasterDataset
        Dim i As Integer, j As Integer, w As Integer, q As Integer, nStep As Integer, k As Integer = 1
        Dim NoDataValue
        Dim pDS As IGeoDataset
        Dim inPB As IPixelBlock, inRP As IRawPixels
        Dim oRB As IRasterBand
        Dim oRBC As IRasterBandCollection
        Dim oRP As IRasterProps
        Dim pntR As IPnt, pntW As IPnt
        Dim outPB As IPixelBlock, outRP As IRawPixels
        Dim pRWS2 As IRasterWorkspace2
        Dim OutPA
        Dim pntBlock As IPnt, pntDataArray As IPnt
        Dim pRWSF As IWorkspaceFactory
        Try
            'Retrieve the original raster dataset
            pDS = pRDS
            'Initialize workspace
            pRWSF = New RasterWorkspaceFactory
            ' The output keeps the input's lower-left corner, band count, pixel type and spatial
            ' reference, while cell size is divided by Multiplier so the extent is unchanged; with
            ' Multiplier 3, a 100 by 50 grid of 30-unit cells becomes 300 by 150 cells of 10
            ' units.
            pRWS2 = pRWSF.OpenFromFile(sDir, 0)
            'create the out raster dataset
            pORDS = pRWS2.CreateRasterDataset(sName, sFormat, pRP.Extent.Envelope.LowerLeft, _
                            pRP.Width * Multiplier, pRP.Height * Multiplier, pRP.MeanCellSize.X / Multiplier, pRP.MeanCellSize.Y / Multiplier, _
                            pRBC.Count, pRP.PixelType, pDS.SpatialReference, True)
            oRBC = pORDS
            'for each original raster band...
            For i = 0 To pRBC.Count - 1
                'get the original band...
                pRB = pRBC.Item(i)
                pRP = pRB
                'get the corresponding new band...
                oRB = oRBC.Item(i)
                oRP = oRB
                outRP = oRB
                k = 2
                'define pixel blocks
                pntBlock = New Pnt : pntDataArray = New Pnt
                ' The input block holds exactly one full row, and pntDataArray moves it down one
                ' row per iteration.
                pntBlock.SetCoords(pRP.Width, 1) : pntDataArray.SetCoords(0, 0)
                k = 4
                inRP = pRB
                inPB = inRP.CreatePixelBlock(pntBlock)
                'define no data values
                If pRP.NoDataValue Is Nothing Then NoDataValue = GetNoDataValue(pRP) Else NoDataValue = pRP.NoDataValue
                k = 6
                'resize cells, etc.
                k = 8
                pntR = New Pnt : pntW = New Pnt
                ' Each output block spans the full output width and Multiplier rows, which is the
                ' strip one input row expands into.
                pntR.SetCoords(oRP.Width, Multiplier)
                pntW.SetCoords(0, 0)
                outPB = outRP.CreatePixelBlock(pntR)
                ' The output band takes the input band's NoData value, or the value from
                ' GetNoDataValue when the band has none, before any cells are written.
                oRP.NoDataValue = NoDataValue
                k = 10
                'for each Row in original pixel block...
                For j = 0 To pRP.Height - 1
                    'read values and assign values to specific cells
                    pntDataArray.SetCoords(0, j)
                    inRP.Read(pntDataArray, inPB)
                    pntW.SetCoords(0, j * Multiplier)
                    ' The strip is read back before filling, so cells skipped below keep what the
                    ' new dataset already holds.
                    outRP.Read(pntW, outPB)
                    OutPA = outPB.SafeArray(0)
                    k = 12
                    'for each value in original row...
                    For w = 0 To pRP.Width - 1
                        'if valid value, redistribute to output pixel block
                        If inPB.GetVal(0, w, 0) IsNot Nothing Then
                            ' Cells whose value comes back as Nothing are skipped.
                            For q = 0 To Multiplier - 1
                                ' SafeArray is indexed (column, row): for Multiplier 3 and input
                                ' column w = 2, nStep runs 6 to 8 and p runs 0 to 2, filling a 3
                                ' by 3 square.
                                nStep = w * Multiplier + q
                                For p As Integer = 0 To Multiplier - 1
                                    OutPA(nStep, p) = inPB.GetVal(0, w, 0)
                                Next
                            Next
                        End If
                    Next
                    k = 14
                    outPB.SafeArray(0) = OutPA
                    outRP.Write(pntW, outPB)
                    ' Pumps the message queue once per row so the interface keeps responding
                    ' during long runs.
                    System.Windows.Forms.Application.DoEvents()
                Next
                k = 16
                'compute statistics
                oRB.ComputeStatsAndHist()
                k = 18
            Next
            'free up memory
            outPB = Nothing : outRP = Nothing : oRB = Nothing : oRBC = Nothing
            pRWS2 = Nothing : pRWSF = Nothing : pDS = Nothing : inRP = Nothing : inPB = Nothing
            pntBlock = Nothing : pntDataArray = Nothing
        Catch ex As Exception
            G_ERROR = True
            If G_DEBUG Then ShowErrorMessage(ex) Else Throw
        Finally
            'free up memory
            outPB = Nothing : outRP = Nothing : oRB = Nothing : oRBC = Nothing
            pRWS2 = Nothing : pRWSF = Nothing : pDS = Nothing : inRP = Nothing : inPB = Nothing
            pntBlock = Nothing : pntDataArray = Nothing
        End Try
        ' When an error is shown in debug mode instead of rethrown, this still returns pORDS,
        ' which may be Nothing or only partly written.
        Return pORDS
    End Function
End Class
End Namespace
