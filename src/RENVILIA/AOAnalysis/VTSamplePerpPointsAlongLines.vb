' Generates perpendicular transect points along each input line. It steps along the line at a
' fixed or per-feature interval, and at each step it drops a pair of points, one on each side of
' the line, for every offset distance given. Callers set the input, output and optional exclusion
' feature classes and the sampling settings through the write-only properties and
' LineSamplingDistance, then call Calculate. Calculate validates those settings, walks every input
' feature inside one edit session on the output, and returns how many points it wrote. A candidate
' set is written only when none of its points hits an exclusion feature and, with screening on,
' none lies within the last offset distance of earlier written points or of other input lines.
' Each written set gets a running SETID, each point a running PNTID, and every offset point is
' tagged with STRATUM and INSETID.
Option Explicit On
Imports System.Windows.Forms
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry
Namespace RENVILIA.AOAnalysis

Friend Class VTSamplePerpPointsAlongLines
    Inherits BTProgressMonitor
    Private FCI As UTFeatureClassInterface
    Private FCIO As UTFeatureClassInterface
    Private FCIE As UTFeatureClassInterface
    Private IntervalDist As Double
    ''' <summary>
    ''' Offset distances from the line, in the order given; entry j produces the points with STRATUM
    ''' j+1, and the last entry is also the screening radius.
    ''' </summary>
    Private LineDist() As Double
    ''' <summary>
    ''' Length of LineDist, set only by LineSamplingDistance; while it is zero, Calculate refuses to
    ''' run.
    ''' </summary>
    Private LineDistCnt As Integer
    Private sLineUIDFld As String = ""
    Private bIncludeLinePoint As Boolean = False
    ''' <summary>
    ''' Set only when a non-null exclusion source is assigned, so leaving that property unset or
    ''' passing Nothing disables the exclusion test.
    ''' </summary>
    Private bExcl As Boolean
    Private bScreen As Boolean = False
    Private sIntDistFld As String = ""
    ''' <summary>
    ''' When true, each feature's value in sIntDistFld replaces IntervalDist before that line is
    ''' sampled.
    ''' </summary>
    Private bIntDistFld As Boolean = False
    Private StartDist As Double = 0
    ''' <summary>
    ''' Cleared by StartDistance; while true, the first point on every line falls at a random
    ''' distance in [0, interval) from the line's start.
    ''' </summary>
    Private bRandomStart As Boolean = True
    Friend WriteOnly Property InputFeatureClassInterface() As UTFeatureClassInterface
        Set(ByVal Value As UTFeatureClassInterface)
            If Value Is Nothing = False Then
                FCI = Value
            End If
        End Set
    End Property
    Friend WriteOnly Property OutputFeatureClassInterface() As UTFeatureClassInterface
        Set(ByVal Value As UTFeatureClassInterface)
            If Value Is Nothing = False Then
                FCIO = Value
            End If
        End Set
    End Property
    Friend WriteOnly Property ExclusionFeatureClassInterface() As UTFeatureClassInterface
        Set(ByVal Value As UTFeatureClassInterface)
            If Value Is Nothing = False Then
                FCIE = Value
                bExcl = True
            End If
        End Set
    End Property
    Friend WriteOnly Property LineUIDField() As String
        Set(ByVal Value As String)
            sLineUIDFld = Value
        End Set
    End Property
    Friend WriteOnly Property IntervalDistanceField() As String
        Set(ByVal Value As String)
            sIntDistFld = Value
            bIntDistFld = True
        End Set
    End Property
    ''' <summary>
    ''' Stores the caller's array itself, not a copy, so later changes to that array show up in the
    ''' next Calculate.
    ''' </summary>
    Friend Sub LineSamplingDistance(ByRef Dist() As Double)
        LineDist = Dist
        LineDistCnt = LineDist.Length
    End Sub
    Friend WriteOnly Property IntervalDistance() As Double
        Set(ByVal Value As Double)
            IntervalDist = Value
        End Set
    End Property
    Friend WriteOnly Property StartDistance() As Double
        Set(ByVal Value As Double)
            StartDist = Value
            bRandomStart = False
        End Set
    End Property
    Friend WriteOnly Property OutputLinePoint() As Boolean
        Set(ByVal Value As Boolean)
            bIncludeLinePoint = Value
        End Set
    End Property
    Friend WriteOnly Property ScreenPointsForMinDistances() As Boolean
        Set(ByVal Value As Boolean)
            bScreen = Value
        End Set
    End Property
    ''' <summary>
    ''' Returns the number of points inserted, or 0 when a setting is missing or invalid; on an
    ''' exception it sets G_ERROR and either rethrows or, with G_DEBUG, shows the error and returns
    ''' 0.
    ''' </summary>
    Friend Function Calculate() As Integer
        If FCI Is Nothing OrElse FCI.FeatureClass Is Nothing Then
            MsgLog.AddMessage("The input feature class has not been correctly specified.", SEMessageType.mtError)
            G_ERROR = True
            Return 0
        End If
        If FCIO Is Nothing OrElse FCIO.FeatureClass Is Nothing Then
            MsgLog.AddMessage("The output feature class has not been correctly specified.", SEMessageType.mtError)
            G_ERROR = True
            Return 0
        End If
        ' Checked even when an interval field is used, so IntervalDistance must still be set to a
        ' non-zero value.
        If (IntervalDist = 0) Or (LineDistCnt = 0) Then
            MsgLog.AddMessage("The sampling distances have not been correctly specified.", SEMessageType.mtError)
            G_ERROR = True
            Return 0
        End If
        If sLineUIDFld = "" Then
            MsgLog.AddMessage("The line unique ID field has not been correctly specified.", SEMessageType.mtError)
            G_ERROR = True
            Return 0
        End If
        Dim lLineUIDFldPos As Integer = FCI.FeatureClass.FindField(sLineUIDFld)
        If lLineUIDFldPos = -1 Then
            MsgLog.AddMessage("Could not find the specified line unique ID field.", SEMessageType.mtError)
            Return 0
        End If
        Dim lLinesIntDistFldPos As Integer
        Dim lPointFld As Integer
        Dim lSetFld As Integer
        Dim lStratumFld As Integer
        Dim lInSetFld As Integer
        Dim FieldMgr As UTFieldManager
        Dim i, j, k As Integer
        Dim NewLineUIDFld As Integer
        Dim LinesD(,) As Double = Nothing
        Dim LineNodes As Integer
        Dim LineFID() As Integer
        Dim LinesX(), LinesY() As Double
        Dim LineNodesIntCount As Integer
        Dim LineBearing() As Double
        Dim LineDistPoints() As IPoint
        Dim LineDistPointsIdx As Integer
        Dim LineGeometry As IPolygon
        Dim SourceFeat As IFeature
        Dim FeatureBuffer As IFeatureBuffer
        Dim SourceFeatCursor As IFeatureCursor = Nothing
        Dim FeatureCursorOut As IFeatureCursor = Nothing
        SourceFeat = Nothing
        FeatureCursorOut = Nothing
        Dim LineFeat As IFeature = Nothing
        Dim FeatLayer As IGeoDataset
        Dim RouteGeometry As IPolyline
        Dim PointGeom As IPoint
        Dim ptCol As IPointCollection
        Dim qFilt As ISpatialFilter = Nothing
        Dim TopOp As ITopologicalOperator
        Dim Random As New Random
        Dim bPassMinDist As Boolean
        Dim LineDPD As UTCoordinateDistanceLookup = Nothing
        Dim lCounter As Integer
        Dim lCounterLines As Integer
        Dim bContinue As Boolean
        Dim dRemainDist As Double
        Dim dLineDistTmp As Double
        Dim iPID As Integer
        Dim lOutFCT As Integer
        Dim bEditing As Boolean = False
        Dim bLoadOnly As Boolean = False
        Try
            StatusMessage = "Sampling..."

            If bIntDistFld Then
                lLinesIntDistFldPos = FCI.FeatureClass.FindField(sIntDistFld)
                If lLinesIntDistFldPos = -1 Then
                    MsgLog.AddMessage("The specified interval distance field could not be found.", SEMessageType.mtError)
                    G_ERROR = True
                    Return 0
                End If
            End If

            ' The lookup spans the input extent and collects every written offset point, so
            ' screening compares against points from all lines written so far in this run.
            If bScreen = True Then
                FeatLayer = FCI.FeatureClass
                LineDPD = New UTCoordinateDistanceLookup(FeatLayer.Extent.XMin, FeatLayer.Extent.XMax, FeatLayer.Extent.YMin, FeatLayer.Extent.YMax)
            End If
            FieldMgr = New UTFieldManager(MsgLog)
            FieldMgr.FeatureClassInterface = FCIO
            ' The output UID field keeps the source type; string fields keep the source width, and
            ' other types use 30.
            If FCI.FeatureClass.Fields.Field(lLineUIDFldPos).Type = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString Then
                NewLineUIDFld = FieldMgr.GetFieldIndex(sLineUIDFld, FCI.FeatureClass.Fields.Field(lLineUIDFldPos).Type, "", FCI.FeatureClass.Fields.Field(lLineUIDFldPos).Length)
            Else
                NewLineUIDFld = FieldMgr.GetFieldIndex(sLineUIDFld, FCI.FeatureClass.Fields.Field(lLineUIDFldPos).Type, "", 30)
            End If
            lPointFld = FieldMgr.GetFieldIndex("PNTID", esriFieldType.esriFieldTypeInteger, "", 30)
            lSetFld = FieldMgr.GetFieldIndex("SETID", esriFieldType.esriFieldTypeInteger, "", 30)
            lStratumFld = FieldMgr.GetFieldIndex("STRATUM", esriFieldType.esriFieldTypeInteger, "", 30)
            lInSetFld = FieldMgr.GetFieldIndex("INSETID", esriFieldType.esriFieldTypeInteger, "", 30)

            If FCI.FeatureClass.Fields.Field(lLineUIDFldPos).Type = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString Then
                NewLineUIDFld = FieldMgr.GetFieldIndex(sLineUIDFld, FCI.FeatureClass.Fields.Field(lLineUIDFldPos).Type, "", FCI.FeatureClass.Fields.Field(lLineUIDFldPos).Length)
            Else
                NewLineUIDFld = FieldMgr.GetFieldIndex(sLineUIDFld, FCI.FeatureClass.Fields.Field(lLineUIDFldPos).Type, "", 30)
            End If
            lPointFld = FieldMgr.GetFieldIndex("PNTID", esriFieldType.esriFieldTypeInteger, "", 30)
            lSetFld = FieldMgr.GetFieldIndex("SETID", esriFieldType.esriFieldTypeInteger, "", 30)
            lStratumFld = FieldMgr.GetFieldIndex("STRATUM", esriFieldType.esriFieldTypeInteger, "", 30)
            lInSetFld = FieldMgr.GetFieldIndex("INSETID", esriFieldType.esriFieldTypeInteger, "", 30)

            ' Load-only mode is started inside the edit session and stopped before the session
            ' ends; the flags let Finally undo only what was begun if anything fails.
            SourceFeatCursor = FCI.GetFeatureCursor(Nothing)
            Dim FeatCount As Integer = FCI.FeatureCount
            FCIO.StartEditing()
            bEditing = True
            FCIO.StartLoadOnlyMode()
            bLoadOnly = True
            ' Insert(True) opens a buffered insert cursor, and one feature buffer is reused for
            ' every point written.
            FeatureCursorOut = FCIO.FeatureClass.Insert(True)
            FeatureBuffer = FCIO.FeatureClass.CreateFeatureBuffer()
            lCounter = 1
            lCounterLines = 1
            SourceFeat = SourceFeatCursor.NextFeature
            Do Until SourceFeat Is Nothing
                ' i counts input features visited, including skipped ones, so progress reaches 100
                ' only at the last feature.
                InformProgress(Int(i * 100 / FeatCount))
                If SourceFeat.Shape Is Nothing = False AndAlso SourceFeat.Shape.IsEmpty = False Then
                    If bIntDistFld Then
                        ' If the per-feature interval is zero or less, or longer than the line,
                        ' the check below skips that line.
                        IntervalDist = CDbl(SourceFeat.Value(lLinesIntDistFldPos))
                    End If
                    RouteGeometry = SourceFeat.Shape
                    If RouteGeometry.Length >= IntervalDist And IntervalDist > 0 Then
                        ptCol = RouteGeometry
                        If ptCol Is Nothing = False Then
                            ' At least two vertices are needed to form a segment to step along.
                            If ptCol.PointCount > 1 Then
                                ReDim LinesD(ptCol.PointCount - 1, 1)
                                For j = 0 To ptCol.PointCount - 1
                                    PointGeom = ptCol.Point(j)
                                    LinesD(j, 0) = PointGeom.X
                                    LinesD(j, 1) = PointGeom.Y
                                Next j
                                ' Bearings are taken per segment from the original vertices,
                                ' before the stepping loop starts moving segment starts in LinesD;
                                ' moving a start along its own segment leaves its bearing
                                ' unchanged.
                                ReDim LineBearing(ptCol.PointCount - 2)
                                For j = 0 To ptCol.PointCount - 2
                                    LineBearing(j) = Bearing(LinesD(j, 0), LinesD(j, 1), LinesD(j + 1, 0), LinesD(j + 1, 1), False)
                                Next j
                                ' Sizes the sample arrays: with a start offset in [0, interval), a
                                ' line of length L holds at most Int(L/interval)+1 points, and
                                ' this leaves room for one more.
                                j = CInt(Int(RouteGeometry.Length / IntervalDist) + 2)
                                ReDim LinesX(j), LinesY(j), LineFID(j)
                                LineNodes = 0
                                If bRandomStart = True Then
                                    dRemainDist = Random.NextDouble * IntervalDist
                                Else
                                    dRemainDist = StartDist
                                End If
                                LineNodesIntCount = 0
                                dLineDistTmp = DistanceBetweenCoords(LinesD(LineNodesIntCount, 0), LinesD(LineNodesIntCount, 1), LinesD(LineNodesIntCount + 1, 0), LinesD(LineNodesIntCount + 1, 1))
                                bContinue = False
                                ' dRemainDist is the distance still to cover before the next
                                ' point, and dLineDistTmp is what is left of the current segment.
                                ' For segments of 30 and 50, an interval of 20 and a start of 5,
                                ' points fall at 5, 25, 45 and 65 along the line; after 65, the 15
                                ' left on the last segment is less than 20, so the loop ends.
                                Do
                                    ' Only a strictly longer distance carries over to the next
                                    ' segment, so a point landing exactly on a vertex is placed at
                                    ' the end of the current segment.
                                    If dRemainDist > dLineDistTmp Then
                                        dRemainDist = dRemainDist - dLineDistTmp
                                        LineNodesIntCount = LineNodesIntCount + 1
                                        ' The upper bound of LinesD is the last vertex index,
                                        ' which equals the segment count, so reaching it means no
                                        ' segment is left.
                                        If LineNodesIntCount >= LinesD.GetUpperBound(0) Then
                                            bContinue = True
                                        Else
                                            dLineDistTmp = DistanceBetweenCoords(LinesD(LineNodesIntCount, 0), LinesD(LineNodesIntCount, 1), LinesD(LineNodesIntCount + 1, 0), LinesD(LineNodesIntCount + 1, 1))
                                            Continue Do
                                        End If
                                    End If
                                    If bContinue = True Then
                                        Exit Do
                                    End If
                                    ' The point is placed dRemainDist along the current segment,
                                    ' measured from its current start.
                                    PointGeom = GetPointFromRadians(LinesD(LineNodesIntCount, 0), LinesD(LineNodesIntCount, 1), LineBearing(LineNodesIntCount), dRemainDist)
                                    LinesX(LineNodes) = PointGeom.X
                                    LinesY(LineNodes) = PointGeom.Y
                                    LineFID(LineNodes) = LineNodesIntCount
                                    LineNodes = LineNodes + 1
                                    ' The new point becomes the start of the rest of the segment,
                                    ' so the next step measures from here, while LineFID keeps the
                                    ' segment index for the perpendicular bearing.
                                    LinesD(LineNodesIntCount, 0) = PointGeom.X
                                    LinesD(LineNodesIntCount, 1) = PointGeom.Y
                                    dLineDistTmp = dLineDistTmp - dRemainDist
                                    dRemainDist = IntervalDist
                                Loop
                                ' Two slots per offset distance, filled left then right; the same
                                ' array is reused for each sample position.
                                ReDim LineDistPoints(LineDist.Length * 2 - 1)
                                For k = 0 To LineNodes - 1
                                    LineDistPointsIdx = 0
                                    For j = 0 To LineDistCnt - 1
                                        ' Subtracting a quarter turn from the segment bearing
                                        ' gives one side and adding it gives the other; both
                                        ' points use the same offset distance.
                                        LineDistPoints(LineDistPointsIdx) = GetPointFromRadians(LinesX(k), LinesY(k), LineBearing(LineFID(k)) - (Math.PI / 2), LineDist(j))
                                        LineDistPointsIdx = LineDistPointsIdx + 1
                                        LineDistPoints(LineDistPointsIdx) = GetPointFromRadians(LinesX(k), LinesY(k), LineBearing(LineFID(k)) + (Math.PI / 2), LineDist(j))
                                        LineDistPointsIdx = LineDistPointsIdx + 1
                                    Next j
                                    bPassMinDist = True
                                    ' One intersecting point is enough to drop the whole set for
                                    ' this position.
                                    If bExcl = True Then
                                        qFilt = New SpatialFilterClass
                                        qFilt.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
                                        For j = 0 To LineDistPoints.GetUpperBound(0)
                                            qFilt.Geometry = LineDistPoints(j)
                                            If FCIE.FeatureClass.FeatureCount(qFilt) > 0 Then
                                                bPassMinDist = False
                                                Exit For
                                            End If
                                        Next j
                                    End If
                                    If bPassMinDist = True Then
                                        If bScreen = True Then
                                            ' Screening runs only when the last offset distance is
                                            ' positive, and that distance is the radius for both
                                            ' tests.
                                            If LineDist(LineDistCnt - 1) > 0 Then
                                                For j = 0 To LineDistPoints.GetUpperBound(0)
                                                    ' The first test compares against offset points
                                                    ' already written; only if it passes does the slower
                                                    ' spatial query against other input lines run.
                                                    If LineDPD.IsCoordinateWithinDistance(LineDistPoints(j).X, LineDistPoints(j).Y, LineDist(LineDistCnt - 1)) = True Then
                                                        bPassMinDist = False
                                                        Exit For
                                                    Else
                                                        qFilt = New SpatialFilterClass
                                                        qFilt.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
                                                        If FCI.FeatureClass.Fields.Field(lLineUIDFldPos).Type = ESRI.ArcGIS.Geodatabase.esriFieldType.esriFieldTypeString Then
                                                            ' String UIDs are quoted, with embedded single
                                                            ' quotes doubled; the clause excludes the line being
                                                            ' sampled so that it cannot reject its own points.
                                                            qFilt.WhereClause = sLineUIDFld & " <> '" & Replace("" & SourceFeat.Value(lLineUIDFldPos), "'", "''") & "'"
                                                        Else
                                                            qFilt.WhereClause = sLineUIDFld & " <> " & SourceFeat.Value(lLineUIDFldPos)
                                                        End If
                                                        TopOp = LineDistPoints(j)
                                                        ' A buffer of the screening radius around the
                                                        ' candidate point catches any other input line
                                                        ' within that distance.
                                                        LineGeometry = CType(TopOp.Buffer(LineDist(LineDistCnt - 1)), IPolygon)
                                                        qFilt.Geometry = LineGeometry
                                                        If FCI.FeatureClass.FeatureCount(qFilt) > 0 Then
                                                            bPassMinDist = False
                                                            Exit For
                                                        End If
                                                    End If
                                                Next j
                                            End If
                                        End If
                                    End If
                                    If bPassMinDist = True Then
                                        ' The on-line point shares the set's SETID, takes a PNTID
                                        ' ahead of its offset points, and is tagged 0 for both
                                        ' STRATUM and INSETID.
                                        If bIncludeLinePoint = True Then
                                            'write the point on the line
                                            PointGeom = New PointClass
                                            PointGeom.X = LinesX(k)
                                            PointGeom.Y = LinesY(k)
                                            FeatureBuffer.Shape = PointGeom
                                            FeatureBuffer.Value(lPointFld) = lCounter
                                            FeatureBuffer.Value(lSetFld) = lCounterLines
                                            FeatureBuffer.Value(NewLineUIDFld) = SourceFeat.Value(lLineUIDFldPos)
                                            FeatureBuffer.Value(lStratumFld) = 0
                                            FeatureBuffer.Value(lInSetFld) = 0
                                            FeatureCursorOut.InsertFeature(FeatureBuffer)
                                            lCounter = lCounter + 1
                                        End If
                                        ' INSETID runs from 1 to 2n within a set, and STRATUM
                                        ' pairs the points by offset: for example, j = 3 gives
                                        ' Int(1.5)+1 = 2, the right-hand point of the second
                                        ' distance.
                                        iPID = 1
                                        For j = 0 To LineDistPoints.GetUpperBound(0)
                                            FeatureBuffer.Shape = LineDistPoints(j)
                                            FeatureBuffer.Value(lPointFld) = lCounter
                                            FeatureBuffer.Value(lSetFld) = lCounterLines
                                            FeatureBuffer.Value(NewLineUIDFld) = SourceFeat.Value(lLineUIDFldPos)
                                            FeatureBuffer.Value(lStratumFld) = Int(j / 2) + 1
                                            FeatureBuffer.Value(lInSetFld) = iPID
                                            FeatureCursorOut.InsertFeature(FeatureBuffer)
                                            lCounter = lCounter + 1
                                            iPID = iPID + 1
                                            ' Only written points are added to the lookup, so
                                            ' rejected sets never block later ones.
                                            If bScreen = True Then
                                                LineDPD.AddPoint(LineDistPoints(j).X, LineDistPoints(j).Y)
                                            End If
                                        Next j
                                        lCounterLines = lCounterLines + 1
                                        ' The insert buffer is flushed about every 500 written
                                        ' points rather than once per feature.
                                        lOutFCT = lOutFCT + LineDistPoints.GetUpperBound(0)
                                        If lOutFCT >= 500 Then
                                            FeatureCursorOut.Flush()
                                            lOutFCT = 0
                                        End If
                                    End If
                                    ' Keeps the UI responsive between sample positions.
                                    Application.DoEvents()
                                Next k
                            End If
                        End If
                        ptCol = Nothing
                    End If
                End If
                i = i + 1
                ' The feature is released before the next one is fetched. A cancel is honoured
                ' only here, after a whole feature, and the points already inserted are still
                ' flushed and counted.
                ReleaseCOMObject(SourceFeat)
                SourceFeat = SourceFeatCursor.NextFeature
                If G_CANCEL_ALL_PROCESSING Then Exit Do
            Loop
            ' On a normal finish, load-only mode and the edit session are stopped and the flags
            ' cleared, so Finally does not stop them again.
            FeatureCursorOut.Flush()
            FCIO.StopLoadOnlyMode()
            bLoadOnly = False
            FCIO.StopEditing()
            bEditing = False
            ' lCounter starts at 1 and advances once per inserted point, so this is the number of
            ' points written, on-line points included.
            Return lCounter - 1
        Catch e As Exception
            G_ERROR = True
            If G_DEBUG = True Then
                ShowErrorMessage(e)
            Else
                Throw
            End If
        Finally
            ' Runs on every exit from the Try, including the early return for a missing interval
            ' field, which happens before any edit session starts.
            ReleaseCOMObject(SourceFeatCursor)
            ReleaseCOMObject(FeatureCursorOut)
            ReleaseCOMObject(SourceFeat)
            If bLoadOnly Then FCIO.StopLoadOnlyMode()
            If bEditing Then FCIO.StopEditing()
            StatusMessage = ""
            InformProgress(0)
        End Try
    End Function
End Class
End Namespace
