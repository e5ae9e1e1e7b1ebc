' Writes one polyline for each pair of neighbouring polygons, tracing where the second polygon's
' boundary lies within a tolerance buffer of the first. Each output line gets its length and the
' unique IDs of both polygons. Calculate walks the input with one cursor and runs a spatial search
' against the same input for each polygon. A UID tracker shared across the walk skips the polygon
' itself and any pair already recorded from the other side. Callers set the input, output,
' tolerance and UID field through the write-only properties before calling Calculate.
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Namespace RENVILIA.AOAnalysis
Friend Class VTCalcSharedBorders
    Inherits BTProgressMonitor

    Private FCI As UTFeatureClassInterface
    Private FCIOut As UTFeatureClassInterface
    ''' <summary>
    ''' Buffer distance around each source polygon. With 0, only boundary parts that actually touch
    ''' the source are captured; a larger value also catches neighbours separated by small gaps.
    ''' </summary>
    Private dTol As Double = 0
    ''' <summary>
    ''' Must name a field in the input. Its values are read as Integer and written to the integer
    ''' SRCUID and NEIGHUID fields.
    ''' </summary>
    Private sFld As String = ""
    Private bOutputLines As Boolean = False


    Friend WriteOnly Property InputFeatureClassInterface() As UTFeatureClassInterface
        Set(ByVal Value As UTFeatureClassInterface)
            If Value Is Nothing Then Exit Property
            FCI = Value
        End Set
    End Property

    Friend WriteOnly Property OutputFeatureClassInterface() As UTFeatureClassInterface
        Set(ByVal Value As UTFeatureClassInterface)
            If Value Is Nothing Then Exit Property
            FCIOut = Value
        End Set
    End Property

    Friend WriteOnly Property ToleranceDistance() As Double
        Set(ByVal Value As Double)
            dTol = Value
        End Set
    End Property

    Friend WriteOnly Property UIDField() As String
        Set(ByVal Value As String)
            sFld = Value
        End Set
    End Property

    Friend Function Calculate() As Integer
        ' lIndex is the UID field in the input; lLenCode, lSrcUIDCode and lNeighUIDCode are output
        ' field indexes obtained from the field manager.
        Dim lIndex As Long, lCnt As Integer, lLenCode As Integer, lSrcUIDCode As Integer, lNeighUIDCode As Integer
        If FCIOut Is Nothing OrElse FCIOut.FeatureClass Is Nothing Then
            ErrorCode = 1
            MsgLog.AddMessage("The output feature data source has not been correctly specified.", SEMessageType.mtError)
            Return 0
        End If

        If FCI Is Nothing OrElse FCI.FeatureClass Is Nothing Then
            ErrorCode = 1
            MsgLog.AddMessage("The input feature data source has not been correctly specified.", SEMessageType.mtError)
            Return 0
        End If
        If FCIOut.FeatureClass.ShapeType <> esriGeometryType.esriGeometryPolyline Then
            MsgLog.AddMessage("Output feature class is not a polyline feature class.", SEMessageType.mtError)
            Return -1
        End If

        ' The UID field is always required here, unlike the optional distance field of the buffer
        ' tool; without it, pairs could not be labelled or de-duplicated.
        lIndex = FCI.FeatureClass.FindField(sFld)
        If lIndex = -1 Then
            MsgLog.AddMessage("The specified unique ID field could not be found: " & sFld, SEMessageType.mtError)
            ErrorCode = 3
            Return -1
        End If

        Dim pFeatCur As IFeatureCursor = Nothing
        Dim pInCur As IFeatureCursor = Nothing
        Dim nUIDpoly As Integer, nUIDpoly2 As Integer, nCnt As Integer
        Dim pFBuf As IFeatureBuffer = Nothing
        Dim pFeat As IFeature, pFeat2 As IFeature
        Dim pGeom As IGeometry
        Dim pTopoOp As ITopologicalOperator
        Dim pPolyTmp As IPolygon4
        Dim pNeighPoly As IPolygon4
        Dim pGeom3 As IGeometry
        Dim pLine As IPolyline
        Dim pBndryLine As IPolyline
        Dim pTmp2 As IPolygon4
        Dim pSpFilt As ISpatialFilter
        Dim pFCurTmp As IFeatureCursor

        Dim pUIDs As UTUIDTracker
        Dim pFldMgr As UTFieldManager
        Dim nCount As Integer
        Dim lInd As Integer

        ' The field manager works on the output class, and the output field indexes are obtained
        ' through it by name and type.
        pFldMgr = New UTFieldManager(MsgLog)
        pFldMgr.FeatureClassInterface = FCIOut
        Try
            pInCur = FCI.GetFeatureCursor(Nothing)
            lCnt = FCI.FeatureCount
            If lCnt = 0 Then Return 0

            ' The tracker is sized to the input feature count, one UID per source polygon.
            pUIDs = New UTUIDTracker(lCnt)
            lLenCode = pFldMgr.GetFieldIndex("LENGTH", esriFieldType.esriFieldTypeDouble, "", 30)
            lSrcUIDCode = pFldMgr.GetFieldIndex("SRCUID", esriFieldType.esriFieldTypeInteger, "", 30)
            lNeighUIDCode = pFldMgr.GetFieldIndex("NEIGHUID", esriFieldType.esriFieldTypeInteger, "", 30)


            lLenCode = pFldMgr.GetFieldIndex("LENGTH", esriFieldType.esriFieldTypeDouble, "", 30)
            lSrcUIDCode = pFldMgr.GetFieldIndex("SRCUID", esriFieldType.esriFieldTypeInteger, "", 30)
            lNeighUIDCode = pFldMgr.GetFieldIndex("NEIGHUID", esriFieldType.esriFieldTypeInteger, "", 30)

            pFeatCur = FCIOut.FeatureClass.Insert(True)
            pFBuf = FCIOut.FeatureClass.CreateFeatureBuffer
            pFeat = pInCur.NextFeature
            StatusMessage = "Calculating..."
            nCnt = 0
            lInd = 1
            nCount = 0
            While Not pFeat Is Nothing
                InformProgress(CInt(lInd * 100 / lCnt))
                ' ShapeCopy is used so that simplifying and buffering do not alter the stored
                ' feature geometry.
                pGeom = pFeat.ShapeCopy
                nUIDpoly = pFeat.Value(lIndex)
                ' The UID is added before the search, so the polygon finds itself and skips
                ' itself. Later polygons also skip this one, so each pair is written from the side
                ' processed first.
                pUIDs.Add(nUIDpoly)
                If Not pGeom Is Nothing Then
                    If pGeom.IsEmpty = False Then
                        pPolyTmp = pGeom
                        pPolyTmp.SimplifyPreserveFromTo()
                        Application.DoEvents()
                        pTopoOp = pPolyTmp
                        pTmp2 = pTopoOp.Buffer(dTol)
                        Application.DoEvents()
                        pTmp2.SimplifyPreserveFromTo()
                        Application.DoEvents()
                        If pTmp2.IsEmpty = False Then
                            pSpFilt = New SpatialFilter
                            pSpFilt.Geometry = pTmp2
                            pSpFilt.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
                            ' The search runs against the whole input class, so neighbours include
                            ' features the main cursor has not reached yet.
                            pFCurTmp = FCI.FeatureClass.Search(pSpFilt, False)
                            pFeat2 = pFCurTmp.NextFeature
                            While pFeat2 Is Nothing = False
                                nUIDpoly2 = pFeat2.Value(lIndex)
                                If Not pUIDs.IsUIDListed(nUIDpoly2) Then
                                    pNeighPoly = pFeat2.ShapeCopy
                                    pTopoOp = pNeighPoly
                                    pBndryLine = pTopoOp.Boundary
                                    pTopoOp = pTmp2
                                    ' Dimension 1 requests a line result: the part of the
                                    ' neighbour's outline that falls inside the buffered source.
                                    ' For example, with dTol = 0 and two squares sharing one edge,
                                    ' that shared edge is returned.
                                    pGeom3 = pTopoOp.Intersect(pBndryLine, esriGeometryDimension.esriGeometry1Dimension)
                                    If pGeom3.IsEmpty = False Then
                                    pLine = pGeom3
                                    pFBuf.Shape = pLine
                                    ' LENGTH holds the length of the shared line as returned by
                                    ' the geometry, in the output's units.
                                    pFBuf.Value(lLenCode) = pLine.Length
                                    pFBuf.Value(lSrcUIDCode) = nUIDpoly
                                    pFBuf.Value(lNeighUIDCode) = nUIDpoly2
                                    pFeatCur.InsertFeature(pFBuf)
                                    ' Every insert is flushed at once, with no batching and no
                                    ' edit session around the inserts.
                                    pFeatCur.Flush()
                                    ' nCnt and nCount are both incremented; only nCount is
                                    ' returned.
                                    nCnt += 1
                                    nCount += 1
                                    End If
                                End If
                                pFeat2 = pFCurTmp.NextFeature
                                Application.DoEvents()
                            End While
                            ReleaseCOMObject(pFCurTmp)
                            Application.DoEvents()
                            ReleaseCOMObject(pSpFilt)
                        End If
                        pTmp2 = Nothing
                        pGeom = Nothing
                        pTopoOp = Nothing
                    End If
                End If
                pFeat = pInCur.NextFeature
                lInd += 1
                ' The walk stops once lCnt - 1 features have served as sources; for example, with
                ' lCnt = 4 it stops after the third. By then every neighbour of the last feature
                ' is already in the tracker, so it would add no lines.
                If lInd = lCnt Then Exit While
                Application.DoEvents()
                If G_CANCEL_ALL_PROCESSING = True Then Exit While
            End While
            pFeatCur.Flush()
            Return nCount
        Catch ex As System.Exception
            G_ERROR = True
            ' In debug mode the error is shown and the function returns the default 0 after
            ' Finally runs.
            If G_DEBUG Then ShowErrorMessage(ex) Else Throw
        Finally
            ReleaseCOMObject(pFeatCur)
            ReleaseCOMObject(pFBuf)
            ReleaseCOMObject(pInCur)
            StatusMessage = ""
            InformProgress(0)
        End Try
    End Function

End Class
End Namespace
