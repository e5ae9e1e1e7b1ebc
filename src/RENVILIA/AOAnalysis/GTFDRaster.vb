Option Strict Off
Option Explicit On

Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Catalog
Imports ESRI.ArcGIS.CatalogUI
Imports ESRI.ArcGIS.DataSourcesFile
Imports ESRI.ArcGIS.DataSourcesGDB
Imports ESRI.ArcGIS.DataSourcesOleDB
Imports ESRI.ArcGIS.DataSourcesRaster
Imports ESRI.ArcGIS.Framework
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.Geoprocessing
Imports ESRI.ArcGIS.NetworkAnalyst
Imports ESRI.ArcGIS.SpatialAnalyst
Imports ESRI.ArcGIS.Version

Imports GardaTia.RENVILIA

Namespace RENVILIA.AOAnalysis
    ''' <summary>
    ''' Calculate functional distance raster for a fixed kernel estimator source.
    ''' </summary>
    ''' <remarks></remarks>
    Friend Class GTFDRaster
        Inherits BTProgressMonitor

        Private RW As RTRasterWriter
        Private GD As Graphs.GTGraphData
        Private SourceX As Double   'the X & Y coordinates of the source point
        Private SourceY As Double
        Private FCIP As UTFeatureClassInterface     'the feature class interface for the polygons
        Private sOutpath As String = ""

        Private sDir As String = ""
        Private sPrefix As String = ""
        Private bHasExtent As Boolean = False
        Private EXMin As Double
        Private EXMax As Double
        Private EYMin As Double
        Private EYMax As Double
        Private CellX As Double
        Private CellY As Double
        Private pSR As ISpatialReference = Nothing
        Private EdgeInflation As Double = 0 'ability to calculate at larger extent
        'i.e. CSTM in raster will go beyond geo-statistical dataset extent
        'specified by the extent rectangle. This allows calculation of FD 
        'beyond edge of study window (useful for CSTM and cost surfaces).

        'Internal write access to the graph data object
        Friend WriteOnly Property GraphData() As Graphs.GTGraphData
            Set(ByVal Value As Graphs.GTGraphData)
                GD = Value
            End Set
        End Property

        'Internal write access to the graph edge inflation distance
        Friend WriteOnly Property EdgeInflationDistance() As Double
            Set(ByVal Value As Double)
                EdgeInflation = Value
            End Set
        End Property

        ''' <summary>
        ''' Sets the source coordinates as X,Y Cartesian coordinate pair.
        ''' </summary>
        ''' <param name="X"></param>
        ''' <param name="Y"></param>
        ''' <remarks></remarks>
        Friend Sub SetSourceCoordinates(ByVal X As Double, ByVal Y As Double)
            SourceX = X
            SourceY = Y
        End Sub

        Friend WriteOnly Property BarrierFeatureClassInterface() As UTFeatureClassInterface
            Set(ByVal Value As UTFeatureClassInterface)
                'Set barrier polygons feature class
                If Value Is Nothing = False Then
                    FCIP = Value
                End If
            End Set
        End Property

        Friend Sub SetOutput(ByVal sFullPath As String)
            Me.sOutpath = sFullPath
        End Sub

        Friend Sub SetOutput(ByVal FolderPath As String, ByVal Prefix As String)
            sDir = FolderPath
            sPrefix = Prefix
        End Sub

        Friend Sub SetExplicitOutputExtent(ByVal XMinimim As Double, ByVal XMaximum As Double, ByVal YMinimum As Double, ByVal YMaximum As Double)
            'Sets the geographic extent of the output raster using explicit coordinates

            EXMin = XMinimim
            EXMax = XMaximum
            EYMin = YMinimum
            EYMax = YMaximum
            bHasExtent = True
        End Sub

        Friend Sub SetCellSize(ByVal CellSize As Double)
            Me.CellX = CellSize
            Me.CellY = CellSize

        End Sub

        ''' <summary>
        ''' Writes a one-band raster of distances from the source that go around the barrier
        ''' polygons, with NoData inside barriers.
        ''' </summary>
        Friend Function Calculate() As Boolean

            Dim aryPolygons() As IPolygon4
            Dim f, h, i, s, j, g, t, k As Integer
            Dim dX, dY, DIST As Double

            ' An unset cell size would make the row and column counts below divide by zero.
            If CellX = 0 Or CellY = 0 Then
                MsgLog.AddMessage("Cell size has not been set in kernel density estimator", SEMessageType.mtError)
                Exit Function
            End If

            Try
                If bHasExtent = False Then
                    'use the graph extent
                    EXMin = GD.ExtentMinX
                    EXMax = GD.ExtentMaxX
                    EYMin = GD.ExtentMinY
                    EYMax = GD.ExtentMaxY
                End If
                ' The stored extent fields are widened, so the inflation remains in them after
                ' this call. Example: X 0 to 1000 with inflation 50 becomes -50 to 1050.
                EXMin = EXMin - EdgeInflation
                EXMax = EXMax + EdgeInflation
                EYMin = EYMin - EdgeInflation
                EYMax = EYMax + EdgeInflation


                Me.StatusMessage = "Initializing FD calculation..."
                Me.InformProgress(5)

                'Initialize the raster writer
                Dim PT As rstPixelType = Nothing

                PT = rstPixelType.PT_FLOAT

                ' EndsWith is case-sensitive here, so a path ending in IMG stays 32-bit float.
                If Me.sOutpath.EndsWith("img") Then PT = rstPixelType.PT_DOUBLE
                ' Whole cells plus one, so the grid reaches at least EXMax. Example: width 1000
                ' and cell 30 give Int(33.3) + 1 = 34 columns; width 900 gives 31.
                Dim OutputRasterColumnCount As Integer = CInt(Int((EXMax - EXMin) / CellX) + 1)
                Dim OutputRasterRowCount As Integer = CInt(Int((EYMax - EYMin) / CellY) + 1)

                If pSR Is Nothing = True Then
                    pSR = New UnknownCoordinateSystem
                End If
                RW = New RTRasterWriter(Me.MsgLog)
                RW.OpenRasterDataset(sOutpath, PT, 1, CellX, CellY, OutputRasterRowCount, OutputRasterColumnCount, EXMin, EYMin, pSR)

                If G_ERROR Then Return False


                Me.InformProgress(10)

                'Get barrier polygons from feature class interface
                aryPolygons = ModVectorTools.GetPolygonArrayFromFCI(FCIP)

                Me.InformProgress(15)


                Dim NID As Integer
                ' One above the largest external node ID, so the source cannot collide with an
                ' existing node. The node and its edges go into the graph object passed in, and
                ' this method does not remove them.
                NID = GD.MaximumExternalNodeUID + 1
                GD.AddNode(NID, SourceX, SourceY, 0)


                'Calculate a view polygon for the barrier objects
                'using the view tool
                Dim LOSTool As New VTLineOfSight2D
                Dim pGDB As IGeoDataset = DirectCast(FCIP.FeatureClass, IGeoDataset)
                ' For a source inside the barrier extent this exceeds the extent diagonal, which
                ' is at most 1.41 times the longer side, so sight lines can cross it. Example:
                ' 2000 by 1200 gives 3000.
                Dim ViewDistance As Double = Math.Max(pGDB.Extent.Width, pGDB.Extent.Height) * 1.5
                Dim LOSCoords(,) As Double = LOSTool.CalculateSingleLOSCoords(SourceX, SourceY, aryPolygons, ViewDistance)
                ' Without the source's visibility polygon no cell can be classified, so the run
                ' stops with G_ERROR set.
                If LOSCoords Is Nothing OrElse LOSCoords.Length = 0 Then
                    MsgLog.AddMessage("Could not calculate line of sight polygon for specified source point, therefore no functional distance calculations possible. Please check your source point and barrier polygons.", SEMessageType.mtError)
                    G_ERROR = True
                    Exit Function
                End If


                Dim LOSnodeID As Integer

                Dim CoordLUT As UTCoordinateUIDLookup = GD.BuildCoordinateUIDLookupInterface
                Dim nEID As Integer
                nEID = GD.MaximumExternalEdgeUID + 1
                For t = 0 To LOSCoords.GetUpperBound(0)
                    LOSnodeID = CoordLUT.GetID(LOSCoords(t, 0), LOSCoords(t, 1))
                    ' GetID is negative when no node lies at the vertex. The lookup is built after
                    ' the source node is added, so the NID test keeps the source from being linked
                    ' to itself.
                    If LOSnodeID >= 0 AndAlso Not NID = LOSnodeID Then
                        GD.AddEdge(GD.MaximumExternalEdgeUID + 1, NID, LOSnodeID, 1, True, True)
                    End If
                Next t

                Me.InformProgress(25)
                GD.PerformEdgeTableOptimization()
                Me.InformProgress(50)

                Dim Dijkstra As New Graphs.GTDijkstra
                Dijkstra.GraphData = GD
                Dijkstra.SourceNodeID = NID
                Dijkstra.InitializeNetwork()

                Me.InformProgress(80)

                Dim pPGT As New Geometry.CGPointInPolygonTest
                Dim CGX As Double
                Dim CGY As Double
                Dim DISTFD As Double
                Dim FDISTMIN As Double
                Dim VerticalCellsPerWriteWindow As Integer

                Me.StatusMessage = "Calculating FD raster..."

                'Begin writing the functional distances to the output raster
                Dim pixTL As Double = (EYMin + OutputRasterRowCount * CellY)
                Dim vBlock As Object
                For h = 0 To RW.WriterWindowCount - 1

                    Dim pPB As IPixelBlock3 = RW.GetWriterWindow(h, False)
                    vBlock = pPB.PixelData(0)

                    ' Row offsets of later windows assume every earlier window has this height.
                    ' Example: with 512-row windows, window 2 starts 1024 rows below the top.
                    If h = 0 Then VerticalCellsPerWriteWindow = RW.WriterWindowSizeRows 'First window is largest (except when nrows is exactly a multiple of 512); get general size of row vector this way for all smaller windows

                    For i = 0 To RW.WriterWindowSizeRows - 1

                        'Report progress
                        s = s + 1
                        Me.InformProgress(Int((s * 100) / OutputRasterRowCount))

                        'Calculate the y coordinate of the current row (working from the top down)
                        CGY = pixTL - (h * VerticalCellsPerWriteWindow) * CellY - i * Me.CellY - CellY / 2
                        ' Cell centres start half a cell in from the top edge EYMin + rows * CellY
                        ' and from EXMin. Example: EYMin 0 and 34 rows of 30 give a top edge of
                        ' 1020 and a first row centre at 1005.
                        CGX = EXMin + CellX / 2

                        For j = 0 To RW.WriterWindowSizeColumns - 1

                            ' Tested first, so a cell visible from the source takes the
                            ' straight-line distance without the barrier test.
                            If pPGT.IsPointInPolygon(CGX, CGY, LOSCoords, False) = True Then
                                'Step: calculate FD is inside edited VP
                                DISTFD = ModVectorTools.DistanceBetweenCoords(CGX, CGY, Me.SourceX, Me.SourceY)
                            ElseIf ModVectorTools.IsPointInPolygonArray(CGX, CGY, aryPolygons) = True Then
                                'Step: calculate NODATA if inside a barrier polygon
                                DISTFD = RW.NoDataValue
                            Else
                                'Step: calculate connecting path if outside LOS polygon but inside study area

                                FDISTMIN = Double.MaxValue
                                Dim VertexDistance As Double

                                ' Only cells neither visible from the source nor inside a barrier
                                ' reach this per-cell line-of-sight step. Each visible graph
                                ' vertex offers its network cost plus the straight distance to the
                                ' cell; the smallest is kept.
                                Dim LOSLinkCoords(,) As Double = LOSTool.CalculateSingleLOSCoords(CGX, CGY, aryPolygons, ViewDistance)
                                If LOSLinkCoords Is Nothing OrElse LOSLinkCoords.Length = 0 Then
                                    DISTFD = RW.NoDataValue
                                Else
                                    For t = 0 To LOSLinkCoords.GetUpperBound(0)
                                        LOSnodeID = CoordLUT.GetID(LOSLinkCoords(t, 0), LOSLinkCoords(t, 1))
                                        If LOSnodeID >= 0 Then
                                            VertexDistance = Dijkstra.Cost(LOSnodeID) + ModVectorTools.DistanceBetweenCoords(CGX, CGY, GD.NodeX(LOSnodeID), GD.NodeY(LOSnodeID))
                                            If VertexDistance < FDISTMIN Then
                                                FDISTMIN = VertexDistance
                                            End If
                                        End If
                                    Next t

                                    ' If no visible vertex matches a graph node, this stays
                                    ' Double.MaxValue and the cell takes NoData.
                                    If FDISTMIN = Double.MaxValue Then
                                        DISTFD = RW.NoDataValue
                                    Else
                                        DISTFD = FDISTMIN
                                    End If
                                End If
                            End If


                            ' The pixel block is indexed column first, then row.
                            vBlock(j, i) = DISTFD

                            CGX = CGX + CellX

                            If G_CANCEL_ALL_PROCESSING Then Exit For
                        Next

                        If G_CANCEL_ALL_PROCESSING Then Exit For
                        System.Windows.Forms.Application.DoEvents()

                    Next

                    'Set value from working vector value to pb
                    If G_CANCEL_ALL_PROCESSING Then Exit For
                    ' Skipped after a cancel, so a partly filled window is never written; windows
                    ' written before it remain.
                    pPB.PixelData(0) = vBlock

                    'write back to dataset
                    RW.WriteWindowPixelBlock(pPB)

                Next h

                'Finished
                vBlock = Nothing
                If G_CANCEL_ALL_PROCESSING Then Return False
                RW.ComputeStatsAndHistogram(True)
                Return True

            Catch ex As Exception
                G_ERROR = True
                If G_DEBUG Then
                    ShowErrorMessage(ex)
                Else
                    Throw
                End If
            Finally
                Me.StatusMessage = ""
                Me.InformProgress(0)
            End Try

        End Function

    End Class
End Namespace
