' Computes two-dimensional line-of-sight visibility polygons around observer points, with polygon
' features acting as barriers. For each observer a circle of the set radius is built, each barrier
' is clipped to that circle, and the exterior rings of the clipped barriers are passed to a
' VULineOfSight2DProcessor. The processor's result coordinates are then rebuilt into a polygon.
' Calculate depends on write-only properties that must be set first: the output and barrier
' feature classes, the radius, and either a source point feature class or source coordinates. The
' CalculateSingleLOS functions take their inputs as arguments instead and return one result as a
' polygon or as a raw coordinate array.
Imports ESRI.ArcGIS.Carto
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Imports ESRI.ArcGIS.esriSystem
Imports System.Math

Namespace RENVILIA.AOAnalysis
    ''' <summary>
    ''' Holds the configuration for Calculate in private fields set through write-only properties,
    ''' and reports progress through the inherited InformProgress and StatusMessage.
    ''' </summary>
    Friend Class VTLineOfSight2D : Inherits BTProgressMonitor
        Private pRefPoly As IPolygon
        ''' <summary>
        ''' Barrier polygon feature class that Calculate requires; the overloaded single-result
        ''' functions take their barriers as arguments instead.
        ''' </summary>
        Private FCIP As UTFeatureClassInterface
        ''' <summary>
        ''' Output polygon feature class that Calculate writes to; it must exist and have polygon
        ''' geometry.
        ''' </summary>
        Private FCIOutV As UTFeatureClassInterface
        ''' <summary>
        ''' Optional source point feature class; once it is assigned, Calculate computes one
        ''' visibility result per point feature.
        ''' </summary>
        Private FCIS As UTFeatureClassInterface
        ''' <summary>
        ''' Name of an output field that receives each source feature's FID; it is used only in
        ''' per-feature independent mode and only when it is not empty.
        ''' </summary>
        Private sUID As String
        ''' <summary>
        ''' Visibility radius; it stays 0 until SetRadius receives a positive value, and Calculate
        ''' rejects a radius of 0.
        ''' </summary>
        Private dR As Double
        ''' <summary>
        ''' Observer coordinates, used only when no source point feature class has been assigned.
        ''' </summary>
        Private SourceX As Double
        Private SourceY As Double
        ''' <summary>
        ''' These three mode flags select how per-point results are combined. Each mode setter turns
        ''' one flag on and the other two off, so exactly one flag is True, with independent mode as
        ''' the default.
        ''' </summary>
        Private bUnionVisible As Boolean = False
        Private bIntersectVisible As Boolean = False
        Private bIndependentVisible As Boolean = True
        ''' <summary>
        ''' Becomes True only when a non-null source feature class is assigned, and no member resets
        ''' it, so Calculate then always takes the per-feature path.
        ''' </summary>
        Private bSourceFCI As Boolean = False
        ''' <summary>
        ''' Filter applied to the source feature class before its cursor is opened; an empty string
        ''' leaves that class's existing filter untouched.
        ''' </summary>
        Private sWhere As String = ""

        ''' <summary>
        ''' A Nothing value is ignored, so any previously assigned output class is kept.
        ''' </summary>
        Friend WriteOnly Property OutputVisibleFeatureClassInterface() As UTFeatureClassInterface
            Set(ByVal vNewValue As UTFeatureClassInterface)
                If vNewValue Is Nothing = False Then
                    FCIOutV = vNewValue
                End If
            End Set
        End Property

        ''' <summary>
        ''' Besides storing the class, this setter switches Calculate from the single-coordinate
        ''' path to the per-feature path.
        ''' </summary>
        Friend WriteOnly Property SourcePointsVisibleFeatureClassInterface() As UTFeatureClassInterface
            Set(ByVal vNewValue As UTFeatureClassInterface)
                If vNewValue Is Nothing = False Then
                    FCIS = vNewValue
                    bSourceFCI = True
                End If
            End Set
        End Property

        Friend WriteOnly Property SourceUIDField() As String
            Set(ByVal vNewValue As String)
                sUID = vNewValue
            End Set
        End Property

        Friend WriteOnly Property WhereClause() As String
            Set(ByVal vNewValue As String)
                sWhere = vNewValue
            End Set
        End Property

        ''' <summary>
        ''' A Nothing value is ignored; Calculate reports an error if no barrier class is ever set.
        ''' </summary>
        Friend WriteOnly Property BarrierFeatureClassInterface() As UTFeatureClassInterface
            Set(ByVal vNewValue As UTFeatureClassInterface)
                If vNewValue Is Nothing = False Then
                    FCIP = vNewValue
                End If
            End Set
        End Property

        ''' <summary>
        ''' The assigned value is not read; assigning either True or False selects union mode.
        ''' </summary>
        Friend WriteOnly Property VisibilityPolygonsUnion() As Boolean
            Set(ByVal vNewValue As Boolean)
                bUnionVisible = True
                bIndependentVisible = False
                bIntersectVisible = False
            End Set
        End Property

        ''' <summary>
        ''' The assigned value is not read; any assignment selects intersect mode.
        ''' </summary>
        Friend WriteOnly Property VisibilityPolygonsIntersect() As Boolean
            Set(ByVal vNewValue As Boolean)
                bUnionVisible = False
                bIndependentVisible = False
                bIntersectVisible = True
            End Set
        End Property

        ''' <summary>
        ''' The assigned value is not read; any assignment restores the default independent mode.
        ''' </summary>
        Friend WriteOnly Property VisibilityPolygonsIndependent() As Boolean
            Set(ByVal vNewValue As Boolean)
                bUnionVisible = False
                bIndependentVisible = True
                bIntersectVisible = False
            End Set
        End Property

        ''' <summary>
        ''' These coordinates take effect only on Calculate's single-observer path, where no source
        ''' feature class has been set.
        ''' </summary>
        Friend Sub SetSourceCoorindates(ByVal X As Double, ByVal Y As Double)
            SourceX = X
            SourceY = Y
        End Sub

        ''' <summary>
        ''' Zero or negative values are ignored and the previous radius is kept, so a radius that
        ''' was never set stays at 0 and makes Calculate fail.
        ''' </summary>
        Friend WriteOnly Property SetRadius() As Double
            Set(ByVal vNewValue As Double)
                If vNewValue > 0.0# Then
                    dR = vNewValue
                End If
            End Set
        End Property

        ''' <summary>
        ''' Validates the configuration, then writes visibility polygons to the output class. It
        ''' returns the number of features written: one per valid source point in independent mode,
        ''' 1 in union or intersect mode when the combined result is not empty, and 1 in
        ''' single-coordinate mode. It returns 0 on a validation failure, after setting G_ERROR and
        ''' logging a message.
        ''' </summary>
        Friend Function Calculate() As Integer
            Dim oVG As VUGenSamplingShape
            Dim pRing As IRing
            Dim pRelOp As IRelationalOperator = Nothing
            oVG = New VUGenSamplingShape
            ' The sampling shape is set to a circle; its Dimension1 is set to the radius below,
            ' once for each observer.
            oVG.SetShape = SE_POLYGON_SHAPE.CIRCLE 'create an ellipse during analysis
            Dim pFeatureBufferCell As IFeatureBuffer = Nothing
            Dim pFeatureCursorVisibility As IFeatureCursor = Nothing
            Dim nFeatures As Integer
            Dim nk As Integer

            Dim pFeatureP As IFeature = Nothing 'Agents' point feature
            Dim pFeatureP2 As IFeature
            Dim pPolygonD As IPolygon4 = Nothing 'Shadow regions
            Dim pFeatureCursorBarriers As IFeatureCursor = Nothing 'Barrier feature cursor
            Dim pFeatureCursorS As IFeatureCursor = Nothing
            Dim pPC As IPointCollection = Nothing

            Dim pFieldManagerV As UTFieldManager
            Dim nbarriers As Integer = 0
            Dim bEditing As Boolean = False
            Dim nUIDindex As Integer
            Dim k, j, m As Integer

            nk = 0
            pFieldManagerV = New UTFieldManager(MsgLog)
            Try
                ' The radius can only be 0 here, because SetRadius rejects non-positive values.
                If dR = 0.0# Then
                    MsgLog.AddMessage("Radius parameter is not valid: " & dR, SEMessageType.mtError)
                    G_ERROR = True
                    Return 0
                End If

                If FCIOutV Is Nothing OrElse FCIOutV.FeatureClass Is Nothing Then
                    G_ERROR = True
                    MsgLog.AddMessage("The output visibility feature class has not been correctly specified.", SEMessageType.mtError)
                    Return 0
                End If
                If FCIOutV.FeatureClass.ShapeType <> esriGeometryType.esriGeometryPolygon Then
                    MsgLog.AddMessage("Output visibility feature class is not a polygon feature class.", SEMessageType.mtError)
                    G_ERROR = True
                    Return 0
                End If
                If FCIP Is Nothing OrElse FCIP.FeatureClass Is Nothing Then
                    MsgLog.AddMessage("Barrier polygon feature class is not correctly defined.", SEMessageType.mtError)
                    G_ERROR = True
                    Return 0
                End If
                ' Spatial references are compared only when a source feature class is used; the
                ' single-coordinate path has no such check.
                If bSourceFCI Then 'source point
                    If Utilities.CompareSpatialReferences(FCIS.SpatialReference, FCIP.SpatialReference) = False Then
                        MsgLog.AddMessage("The spatial reference of the input point and polygons is not the same.", SEMessageType.mtError)
                        G_ERROR = True
                        Return 0
                    End If
                End If

                StatusMessage = "Processing..."
                pFieldManagerV.FeatureClassInterface = FCIOutV
                ' Index of the VisPolyID integer field in the output. Every written feature gets
                ' nPolyID in this field, and nPolyID stays 1 throughout.
                nUIDindex = pFieldManagerV.GetFieldIndex("VisPolyID", esriFieldType.esriFieldTypeInteger, "", 30)
                If bSourceFCI And sUID <> "" Then
                    ' k is fetched only here, under the same conditions that the write at the sUID
                    ' field later relies on.
                    k = pFieldManagerV.GetFieldIndex(sUID, esriFieldType.esriFieldTypeInteger, "", 30)
                End If

                If bSourceFCI Then
                    ' m is the index of the source class's FID field; its value is copied into the
                    ' sUID output field for each point.
                    m = FCIS.FeatureClass.FindField("FID")
                End If

                Dim nPolyID As Integer = 1

                Dim pTopoOp As ITopologicalOperator2 = Nothing 'Union operator
                Dim pClipOp As ITopologicalOperator
                Dim pPE As IPolygon4

                Dim pGeomBag As IGeometry
                Dim pPV As IGeometryCollection
                Dim pCoord2(,) As Double
                Dim k2 As Integer
                Dim pAO As VULineOfSight2DProcessor
                Dim nPointFeatures As Integer

                Dim pPointOR As IPoint
                pPointOR = New ESRI.ArcGIS.Geometry.Point
                ' A buffered insert cursor and one shared feature buffer are used. The buffer is
                ' overwritten before each insert, and buffered rows reach the class only when
                ' Flush is called.
                pFeatureCursorVisibility = FCIOutV.FeatureClass.Insert(True)
                pFeatureBufferCell = FCIOutV.FeatureClass.CreateFeatureBuffer

                FCIOutV.StartEditing()
                ' bEditing is set right after StartEditing so that the Finally block knows it must
                ' end load-only mode and the edit session if an exception occurs.
                bEditing = True

                FCIOutV.StartLoadOnlyMode()

                If bSourceFCI Then

                    pGeomBag = New GeometryBag
                    pGeomBag.SpatialReference = FCIP.SpatialReference
                    pPV = pGeomBag

                    If bIndependentVisible = False Then
                        pPV = New ESRI.ArcGIS.Geometry.GeometryBag
                    End If

                    ' pPE accumulates the union or intersection across observers and stays Nothing
                    ' until the first polygon is combined.
                    pPE = Nothing

                    If sWhere <> "" Then
                        FCIS.WhereClause = sWhere
                    End If

                    pFeatureCursorS = FCIS.GetFeatureCursor(Nothing)

                    nPointFeatures = FCIS.FeatureCount
                    pFeatureP = pFeatureCursorS.NextFeature
                    ' Points with a null or empty shape are skipped: they produce no polygon and
                    ' do not advance the combination counter j.
                    Do Until pFeatureP Is Nothing
                        pPointOR = pFeatureP.Shape
                        If pPointOR Is Nothing = False AndAlso pPointOR.IsEmpty = False Then
                            ' A new processor is created for each point, so barrier rings added
                            ' for one observer never carry over to the next.
                            pAO = New VULineOfSight2DProcessor
                            pAO.Radius = dR
                            pAO.SetSourcePoint(pPointOR.X, pPointOR.Y)
                            oVG.SetReferencePoint(pPointOR)
                            oVG.Dimension1 = dR
                            pPolygonD = oVG.GetShape
                            ' The circle is given the barrier spatial reference so that the
                            ' Contains and Intersect calls below compare geometries in the same
                            ' reference.
                            pPolygonD.SpatialReference = FCIP.SpatialReference

                            ' Both interfaces stay bound to the circle, even though pPolygonD is
                            ' reassigned to each barrier inside the loop.
                            pRelOp = pPolygonD
                            pClipOp = pPolygonD

                            ' The barrier cursor is reopened for every observer, so all barriers
                            ' are read again for each point, and the work grows with points times
                            ' barriers.
                            pFeatureCursorBarriers = FCIP.GetFeatureCursor(Nothing)
                            nbarriers = FCIP.FeatureCount
                            ' nk is reset so that the progress bar restarts at 0 for each
                            ' observer.
                            nk = 0
                            pFeatureP2 = pFeatureCursorBarriers.NextFeature
                            Do Until pFeatureP2 Is Nothing

                                ' nk counts the barriers read for the current point. When nbarriers is 0, the loop body
                                ' never runs, so there is no division by zero.
                                InformProgress(Int((nk * 100) / nbarriers))

                                If pFeatureP2.Shape Is Nothing = False AndAlso _
                                    pFeatureP2.Shape.IsEmpty = False Then
                                    pPolygonD = pFeatureP2.Shape
                                    ' A barrier lying entirely inside the circle is used whole;
                                    ' otherwise it is clipped to the circle, and a barrier outside
                                    ' the circle clips to an empty geometry that is skipped below.
                                    If pRelOp.Contains(pPolygonD) = False Then
                                        pPolygonD = pClipOp.Intersect(pPolygonD, esriGeometryDimension.esriGeometry2Dimension)
                                    End If

                                    If pPolygonD Is Nothing = False Then
                                        If pPolygonD.IsEmpty = False Then
                                            pPolygonD.SimplifyPreserveFromTo()

                                            Dim pESB As IGeometryBag
                                            Dim pGC As IGeometryCollection
                                            ' Only exterior rings are taken, so holes in a barrier
                                            ' are not passed to the processor. Each ring is added
                                            ' as its own set of barrier coordinates.
                                            pESB = pPolygonD.ExteriorRingBag
                                            pGC = pESB
                                            Dim isg As Integer
                                            For isg = 0 To pGC.GeometryCount - 1
                                                pRing = pGC.Geometry(isg)
                                                pCoord2 = GetCoordinateArray(pRing)

                                                pAO.AddBarrierCoords(pCoord2)
                                            Next
                                        End If
                                    End If
                                End If
                                ReleaseCOMObject(pFeatureP2)
                                nk = nk + 1
                                pFeatureP2 = pFeatureCursorBarriers.NextFeature

                                ' Cancelling stops reading barriers, but the processor still runs
                                ' on the barriers added so far. The outer loop checks the same
                                ' flag and then stops too.
                                If G_CANCEL_ALL_PROCESSING Then Exit Do
                                System.Windows.Forms.Application.DoEvents()
                            Loop
                            ReleaseCOMObject(pFeatureCursorBarriers)

                            ' The processor must receive all barrier rings before Calculate is
                            ' called; its result is read only afterwards.
                            pAO.Calculate()

                            ' Each row of the result array is one vertex, with X in column 0 and Y
                            ' in column 1. With 3 rows, GetUpperBound(0) is 2 and the loop adds
                            ' three points.
                            pPolygonD = New ESRI.ArcGIS.Geometry.Polygon
                            pPC = pPolygonD

                            pCoord2 = pAO.ResultVisibilityCoords
                            For k2 = 0 To pCoord2.GetUpperBound(0)
                                Dim pPointV As IPoint
                                pPointV = New ESRI.ArcGIS.Geometry.Point
                                pPointV.PutCoords(pCoord2(k2, 0), pCoord2(k2, 1))
                                pPC.AddPoint(pPointV)
                            Next
                            pPolygonD = pPC
                            ' Close adds the closing vertex back to the first point; the geometry
                            ' is then simplified before it is stored or combined.
                            pPolygonD.Close()
                            pPolygonD.SimplifyPreserveFromTo()

                            pPolygonD.SpatialReference = FCIP.SpatialReference

                            ' Independent mode writes one feature per valid source point.
                            If bIndependentVisible Then
                                pFeatureBufferCell.Shape = pPolygonD
                                pFeatureBufferCell.Value(nUIDindex) = nPolyID
                                If sUID <> "" Then
                                    ' The source point's FID is written into the sUID field, whose
                                    ' index k was looked up earlier.
                                    pFeatureBufferCell.Value(k) = pFeatureP.Value(m)
                                End If

                                'Insert the new shapes into the new shape file
                                pFeatureCursorVisibility.InsertFeature(pFeatureBufferCell)
                                nFeatures = nFeatures + 1
                                ' Flushing every 500 inserts limits the size of the buffer. With
                                ' 1200 points, flushes happen at 500 and 1000, and the last 200
                                ' rows are written by the Flush after the loop.
                                If nFeatures Mod 500 = 0 Then
                                    pFeatureCursorVisibility.Flush()
                                End If
                            ElseIf bUnionVisible Then
                                ' j counts the polygons combined so far; the first one becomes the
                                ' accumulator as it is, and later ones are unioned into it.
                                If j = 0 Then
                                    pPE = pPolygonD
                                    pTopoOp = pPE
                                Else
                                    'visibility polygons union
                                    pPE = pTopoOp.Union(pPolygonD)
                                    pTopoOp = pPE
                                End If
                                ' Setting IsKnownSimple to False forces Simplify to actually
                                ' process the combined geometry instead of trusting a cached flag.
                                pTopoOp.IsKnownSimple = False
                                pTopoOp.Simplify()
                                j = j + 1
                            ElseIf bIntersectVisible Then
                                If j = 0 Then
                                    pPE = pPolygonD
                                    pTopoOp = pPE
                                Else
                                    ' When the running intersection has become empty, the current
                                    ' polygon starts it again rather than leaving it empty.
                                    If pPE Is Nothing OrElse pPE.IsEmpty = True Then
                                        pPE = pPolygonD
                                        pTopoOp = pPE
                                    Else
                                        pPE = pTopoOp.Intersect(pPolygonD, esriGeometryDimension.esriGeometry2Dimension)
                                        pTopoOp = pPE
                                    End If
                                End If
                                pTopoOp.IsKnownSimple = False
                                pTopoOp.Simplify()
                                j = j + 1
                            End If
                        End If
                        ReleaseCOMObject(pFeatureP)
                        pFeatureP = pFeatureCursorS.NextFeature
                        If G_CANCEL_ALL_PROCESSING Then Exit Do
                    Loop
                    ReleaseCOMObject(pFeatureCursorS)

                    ' Union and intersect modes write a single feature. If the combined geometry
                    ' is empty or was never set, nothing is written and the count stays 0.
                    If bUnionVisible Or bIntersectVisible Then
                        If pPE Is Nothing = False Then
                            If pPE.IsEmpty = False Then
                                pPE.SimplifyPreserveFromTo()
                                pFeatureBufferCell.Shape = pPE
                                pFeatureBufferCell.Value(nUIDindex) = nPolyID
                                'Insert the new shapes into the new shape file
                                pFeatureCursorVisibility.InsertFeature(pFeatureBufferCell)
                                nFeatures = 1
                                pFeatureCursorVisibility.Flush()
                            End If
                        End If
                    End If
                Else 'single observation point
                    ' Single-observer path: the same steps as the per-point loop, run once on
                    ' SourceX and SourceY.
                    pAO = New VULineOfSight2DProcessor
                    pAO.Radius = dR
                    pAO.SetSourcePoint(SourceX, SourceY)
                    pPointOR.PutCoords(SourceX, SourceY)
                    oVG.SetReferencePoint(pPointOR)
                    oVG.Dimension1 = dR
                    pPolygonD = oVG.GetShape

                    pRelOp = pPolygonD
                    pClipOp = pPolygonD

                    pFeatureCursorBarriers = FCIP.GetFeatureCursor(Nothing)

                    nbarriers = FCIP.FeatureCount
                    pFeatureP2 = pFeatureCursorBarriers.NextFeature
                    Do Until pFeatureP2 Is Nothing
                        ' nk starts at 0 from its initial assignment, and this path reads the
                        ' barriers only once.
                        InformProgress(Int((nk * 100) / nbarriers))

                        If pFeatureP2.Shape Is Nothing = False AndAlso _
                            pFeatureP2.Shape.IsEmpty = False Then
                            pPolygonD = pFeatureP2.Shape
                            If pRelOp.Contains(pPolygonD) = False Then
                                pPolygonD = pClipOp.Intersect(pPolygonD, esriGeometryDimension.esriGeometry2Dimension)
                            End If

                            If pPolygonD Is Nothing = False Then
                                If pPolygonD.IsEmpty = False Then
                                    pPolygonD.SimplifyPreserveFromTo()
                                    Dim pESB As IGeometryBag
                                    Dim pGC As IGeometryCollection
                                    pESB = pPolygonD.ExteriorRingBag
                                    pGC = pESB
                                    Dim isg As Integer
                                    For isg = 0 To pGC.GeometryCount - 1
                                        pRing = pGC.Geometry(isg)
                                        pCoord2 = GetCoordinateArray(pRing)

                                        pAO.AddBarrierCoords(pCoord2)
                                    Next
                                End If
                            End If
                        End If
                        ReleaseCOMObject(pFeatureP2)
                        nk = nk + 1
                        pFeatureP2 = pFeatureCursorBarriers.NextFeature
                        If G_CANCEL_ALL_PROCESSING Then Exit Do
                        System.Windows.Forms.Application.DoEvents()
                    Loop


                    ' Called after every barrier ring has been added, matching the order used in
                    ' the per-point loop.
                    pAO.Calculate()

                    pPolygonD = New ESRI.ArcGIS.Geometry.Polygon
                    pPC = pPolygonD

                    pCoord2 = pAO.ResultVisibilityCoords
                    ' The result rows are copied into a new polygon in the same way as on the
                    ' per-feature path.
                    For k2 = 0 To pCoord2.GetUpperBound(0)
                        Dim pPointV As IPoint
                        pPointV = New ESRI.ArcGIS.Geometry.Point
                        pPointV.PutCoords(pCoord2(k2, 0), pCoord2(k2, 1))
                        pPC.AddPoint(pPointV)
                    Next
                    pPolygonD = pPC
                    pPolygonD.SimplifyPreserveFromTo()
                    pFeatureBufferCell.Shape = pPolygonD
                    pFeatureBufferCell.Value(nUIDindex) = nPolyID
                    pFeatureCursorVisibility.InsertFeature(pFeatureBufferCell)
                    ' Exactly one feature is written on this path, so the count is 1.
                    nFeatures = 1
                End If
                ' Writes any rows still held in the insert cursor's buffer before load-only mode
                ' ends.
                pFeatureCursorVisibility.Flush()
                'this will rebuild all spatial indices
                FCIOutV.StopLoadOnlyMode()

                ' bEditing is cleared only after a normal stop, so the Finally block does not stop
                ' the session a second time.
                FCIOutV.StopEditing()
                bEditing = False

            Catch e As Exception
                ' In debug mode the error is shown and not rethrown, so the function returns the
                ' count reached so far. Otherwise it is rethrown after the Finally block runs.
                G_ERROR = True
                If G_DEBUG Then
                    ShowErrorMessage(e)
                Else
                    Throw
                End If
            Finally
                ' This branch runs only when an exception interrupted processing between
                ' StartEditing and the normal stop.
                If bEditing Then
                    FCIOutV.StopLoadOnlyMode()
                    FCIOutV.StopEditing()
                End If
                ' COM references are released here on every exit path, including the early
                ' validation returns.
                ReleaseCOMObject(pFeatureBufferCell)
                ReleaseCOMObject(pFeatureCursorVisibility)
                ReleaseCOMObject(pFeatureCursorBarriers)
                ReleaseCOMObject(pFeatureP)
                ReleaseCOMObject(pFeatureCursorS)
                StatusMessage = ""
                ' Clears the status text and progress so that the next run starts from an empty
                ' display.
                InformProgress(0)
            End Try
            Return nFeatures
        End Function


        ''' <summary>
        ''' Computes one visibility polygon for the point SX, SY against the barrier features of
        ''' FCIBarrier. It ignores the class's configured barrier class, radius and output; it
        ''' writes nothing and returns the polygon.
        ''' </summary>
        Friend Function CalculateSingleLOSPolygon(ByVal SX As Double, ByVal SY As Double, _
            ByVal FCIBarrier As UTFeatureClassInterface, Optional ByVal Radius As Double = -1.0#) As IPolygon4

            Dim pCoord2(,) As Double
            Dim oVG As VUGenSamplingShape
            Dim pRing As IRing
            Dim pRelOp As IRelationalOperator = Nothing
            oVG = New VUGenSamplingShape
            oVG.SetShape = SE_POLYGON_SHAPE.CIRCLE 'ellipse
            Dim pFeatureD As IFeature
            Dim pPolygonD As IPolygon4 = Nothing 'Shadow regions
            Dim pFeatureCursorBarriers As IFeatureCursor = Nothing 'Barrier feature cursor
            Dim pGeoDataset As IGeoDataset
            Dim pESB As IGeometryBag
            Dim pGC As IGeometryCollection
            Dim pPC As IPointCollection = Nothing
            Dim k As Integer

            Try

                Dim pPointOR As IPoint = New ESRI.ArcGIS.Geometry.Point
                ' A radius of -1 means no radius was given, so 1.5 times the larger side of the
                ' barrier extent is used. For example, an extent 200 wide and 120 high gives a
                ' radius of 300.
                If Radius = -1.0# Then
                    pGeoDataset = FCIBarrier.FeatureClass
                    Radius = Max(pGeoDataset.Extent.Width, pGeoDataset.Extent.Height) * 1.5
                End If

                Dim pAO As VULineOfSight2DProcessor
                Dim pTopoOp As ITopologicalOperator
                pAO = New VULineOfSight2DProcessor
                pAO.Radius = Radius
                pAO.SetSourcePoint(SX, SY)
                pPointOR.PutCoords(SX, SY)
                oVG.SetReferencePoint(pPointOR)
                oVG.Dimension1 = Radius
                pPolygonD = oVG.GetShape

                pRelOp = pPolygonD
                pTopoOp = pPolygonD

                pFeatureCursorBarriers = FCIBarrier.GetFeatureCursor(Nothing)

                pFeatureD = pFeatureCursorBarriers.NextFeature
                Do Until pFeatureD Is Nothing

                    If pFeatureD.Shape Is Nothing = False AndAlso _
                            pFeatureD.Shape.IsEmpty = False Then
                        pPolygonD = pFeatureD.Shape
                        ' Here each barrier is simplified before the Contains test, which
                        ' Calculate does not do.
                        pPolygonD.SimplifyPreserveFromTo()
                        If pRelOp.Contains(pPolygonD) = False Then
                            ' Barriers extending past the circle are clipped to it; a barrier
                            ' entirely outside yields an empty geometry and is skipped.
                            pPolygonD = pTopoOp.Intersect(pPolygonD, esriGeometryDimension.esriGeometry2Dimension)
                        End If
                        If pPolygonD Is Nothing = False Then
                            If pPolygonD.IsEmpty = False Then
                                pPolygonD.SimplifyPreserveFromTo()
                                ' Only exterior rings are passed on, so holes in a barrier do not
                                ' affect the visibility result.
                                pESB = pPolygonD.ExteriorRingBag
                                pGC = pESB
                                Dim isg As Integer
                                For isg = 0 To pGC.GeometryCount - 1
                                    pRing = pGC.Geometry(isg)
                                    pCoord2 = GetCoordinateArray(pRing)

                                    pAO.AddBarrierCoords(pCoord2)
                                Next
                            End If
                        End If
                    End If
                    ReleaseCOMObject(pFeatureD)
                    pFeatureD = pFeatureCursorBarriers.NextFeature
                    ' Cancelling ends the barrier loop early, but a result is still calculated
                    ' from the barriers already added.
                    If G_CANCEL_ALL_PROCESSING Then Exit Do
                    System.Windows.Forms.Application.DoEvents()
                Loop

                ' Must follow the barrier loop, because ResultVisibilityCoords is read only after
                ' this call.
                pAO.Calculate()

                pPolygonD = New ESRI.ArcGIS.Geometry.Polygon
                pPC = pPolygonD
                ' Each result row becomes one vertex, with X in column 0 and Y in column 1.
                pCoord2 = pAO.ResultVisibilityCoords
                For k = 0 To pCoord2.GetUpperBound(0)
                    Dim pPointV As IPoint
                    pPointV = New ESRI.ArcGIS.Geometry.Point
                    pPointV.PutCoords(pCoord2(k, 0), pCoord2(k, 1))
                    pPC.AddPoint(pPointV)
                Next
                pPolygonD = pPC

                pPolygonD.SimplifyPreserveFromTo()

            Catch e As Exception
                G_ERROR = True
                If G_DEBUG Then
                    ShowErrorMessage(e)
                Else
                    Throw
                End If
            Finally
                ReleaseCOMObject(pFeatureCursorBarriers)
            End Try
            ' The polygon is built from the processor's result without being written to any
            ' feature class.
            Return pPolygonD
        End Function

        ''' <summary>
        ''' Does the same work as CalculateSingleLOSPolygon, including the default radius of 1.5
        ''' times the larger extent side, but returns the processor's coordinate array directly,
        ''' with one row per vertex and X and Y in columns 0 and 1.
        ''' </summary>
        Friend Function CalculateSingleLOSCoords(ByVal SX As Double, ByVal SY As Double, _
            ByVal FCIBarrier As UTFeatureClassInterface, Optional ByVal Radius As Double = -1.0#) As Double(,)

            Dim pCoord2(,) As Double
            Dim oVG As VUGenSamplingShape
            Dim pRing As IRing
            Dim pRelOp As IRelationalOperator = Nothing
            oVG = New VUGenSamplingShape
            oVG.SetShape = SE_POLYGON_SHAPE.CIRCLE 'ellipse
            Dim pFeatureD As IFeature
            Dim pPolygonD As IPolygon4 = Nothing 'Shadow regions
            Dim pFeatureCursorBarriers As IFeatureCursor = Nothing 'Barrier feature cursor
            Dim pGeoDataset As IGeoDataset
            Dim pESB As IGeometryBag
            Dim pGC As IGeometryCollection

            ' Preset to a 1 by 1 array, so a caller still gets an array if an exception is
            ' swallowed in debug mode before the result is assigned.
            ReDim pCoord2(0, 0)

            Try

                Dim pPointOR As IPoint = New ESRI.ArcGIS.Geometry.Point
                If Radius = -1.0# Then
                    pGeoDataset = FCIBarrier.FeatureClass
                    Radius = Max(pGeoDataset.Extent.Width, pGeoDataset.Extent.Height) * 1.5
                End If

                Dim pAO As VULineOfSight2DProcessor
                Dim pTopoOp As ITopologicalOperator
                pAO = New VULineOfSight2DProcessor
                pAO.Radius = Radius
                pAO.SetSourcePoint(SX, SY)
                pPointOR.PutCoords(SX, SY)
                oVG.SetReferencePoint(pPointOR)
                oVG.Dimension1 = Radius
                pPolygonD = oVG.GetShape

                pRelOp = pPolygonD
                pTopoOp = pPolygonD

                pFeatureCursorBarriers = FCIBarrier.GetFeatureCursor(Nothing)

                pFeatureD = pFeatureCursorBarriers.NextFeature
                Do Until pFeatureD Is Nothing

                    If pFeatureD.Shape Is Nothing = False AndAlso _
                            pFeatureD.Shape.IsEmpty = False Then
                        pPolygonD = pFeatureD.Shape
                        pPolygonD.SimplifyPreserveFromTo()
                        If pRelOp.Contains(pPolygonD) = False Then
                            pPolygonD = pTopoOp.Intersect(pPolygonD, esriGeometryDimension.esriGeometry2Dimension)
                        End If
                        If pPolygonD Is Nothing = False Then
                            If pPolygonD.IsEmpty = False Then
                                pPolygonD.SimplifyPreserveFromTo()
                                pESB = pPolygonD.ExteriorRingBag
                                pGC = pESB
                                Dim isg As Integer
                                For isg = 0 To pGC.GeometryCount - 1
                                    pRing = pGC.Geometry(isg)
                                    ' pCoord2 briefly holds each barrier ring's coordinates; it is
                                    ' overwritten with the visibility result after Calculate.
                                    pCoord2 = GetCoordinateArray(pRing)

                                    pAO.AddBarrierCoords(pCoord2)
                                Next
                            End If
                        End If
                    End If
                    ReleaseCOMObject(pFeatureD)
                    pFeatureD = pFeatureCursorBarriers.NextFeature
                    If G_CANCEL_ALL_PROCESSING Then Exit Do
                    System.Windows.Forms.Application.DoEvents()
                Loop

                pAO.Calculate()

                pCoord2 = pAO.ResultVisibilityCoords

            Catch e As Exception
                G_ERROR = True
                If G_DEBUG Then
                    ShowErrorMessage(e)
                Else
                    Throw
                End If
            Finally
                ReleaseCOMObject(pFeatureCursorBarriers)
            End Try
            Return pCoord2
        End Function

        ''' <summary>
        ''' Overload that takes barriers as in-memory polygons instead of a feature class. The
        ''' radius is required and has no extent-based default, and no feature cursor is opened or
        ''' released.
        ''' </summary>
        Friend Function CalculateSingleLOSCoords(ByVal SX As Double, ByVal SY As Double, _
            ByRef BarrierPolys() As IPolygon4, ByVal Radius As Double) As Double(,)

            Dim pCoord2(,) As Double
            Dim oVG As VUGenSamplingShape
            Dim pRing As IRing
            Dim pRelOp As IRelationalOperator = Nothing
            oVG = New VUGenSamplingShape
            oVG.SetShape = SE_POLYGON_SHAPE.CIRCLE 'ellipse
            Dim pPolygonD As IPolygon4 = Nothing 'Shadow regions
            Dim pESB As IGeometryBag
            Dim pGC As IGeometryCollection
            Dim i As Integer

            ReDim pCoord2(0, 0)

            Try

                Dim pPointOR As IPoint = New ESRI.ArcGIS.Geometry.Point
                Dim pAO As VULineOfSight2DProcessor
                Dim pTopoOp As ITopologicalOperator
                pAO = New VULineOfSight2DProcessor
                pAO.Radius = Radius
                pAO.SetSourcePoint(SX, SY)
                pPointOR.PutCoords(SX, SY)
                oVG.SetReferencePoint(pPointOR)
                oVG.Dimension1 = Radius
                pPolygonD = oVG.GetShape

                pRelOp = pPolygonD
                pTopoOp = pPolygonD

                ' Elements that are Nothing or empty are skipped, so the array may contain gaps.
                For i = 0 To BarrierPolys.GetUpperBound(0)
                    If BarrierPolys(i) Is Nothing = False AndAlso _
                            BarrierPolys(i).IsEmpty = False Then
                        pPolygonD = BarrierPolys(i)
                        ' When a barrier lies entirely inside the circle, pPolygonD is the
                        ' caller's own polygon, so the simplification below changes that array
                        ' element in place.
                        If pRelOp.Contains(BarrierPolys(i)) = False Then
                            pPolygonD = pTopoOp.Intersect(BarrierPolys(i), esriGeometryDimension.esriGeometry2Dimension)
                        End If
                        If pPolygonD Is Nothing = False Then
                            If pPolygonD.IsEmpty = False Then
                                pPolygonD.SimplifyPreserveFromTo()
                                pESB = pPolygonD.ExteriorRingBag
                                pGC = pESB
                                Dim isg As Integer
                                For isg = 0 To pGC.GeometryCount - 1
                                    pRing = pGC.Geometry(isg)
                                    pCoord2 = GetCoordinateArray(pRing)

                                    pAO.AddBarrierCoords(pCoord2)
                                Next
                            End If
                        End If
                    End If
                    ' Cancelling stops adding barriers, but the processor still runs on those
                    ' already added.
                    If G_CANCEL_ALL_PROCESSING Then Exit For
                    System.Windows.Forms.Application.DoEvents()
                Next

                pAO.Calculate()

                pCoord2 = pAO.ResultVisibilityCoords

            Catch e As Exception
                G_ERROR = True
                If G_DEBUG Then
                    ShowErrorMessage(e)
                Else
                    Throw
                End If
            Finally
            End Try
            ' Returns the processor's coordinates, or the preset 1 by 1 array if an error was
            ' swallowed before they were assigned.
            Return pCoord2
        End Function

    End Class
End Namespace
