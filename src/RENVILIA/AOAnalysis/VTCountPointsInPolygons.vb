' Adds a new numeric field to a polygon feature class and fills it, for each polygon, with either
' the number of point features that intersect it or the sum of a chosen weight attribute over
' those points. The caller sets both feature class interfaces, the output field name and,
' optionally, the weight field through write-only properties, then calls Calculate. Calculate
' checks these settings and creates the field. It then walks the polygons with an update cursor
' inside an edit session in load-only mode, running one spatial query against the points for each
' polygon and reporting progress through the inherited monitor.
Imports System.Windows.Forms

Imports ESRI.ArcGIS.esriSystem
Imports ESRI.ArcGIS.Geodatabase
Imports ESRI.ArcGIS.Geometry

Namespace RENVILIA.AOAnalysis
    Friend Class VTCountPointsInPolygons
        Inherits BTProgressMonitor

#Region "Member Variables"
        Private FCIP As UTFeatureClassInterface
        Private FCIPnt As UTFeatureClassInterface
        ''' <summary>
        ''' An empty weight field name means plain counting; a non-empty name switches Calculate to
        ''' summing that attribute.
        ''' </summary>
        Private sWeightFld As String = ""
        ''' <summary>
        ''' Name of the field to create on the polygons; Calculate refuses a name that already
        ''' exists there.
        ''' </summary>
        Private sFld As String = ""
#End Region

#Region "Properties"
        Friend WriteOnly Property PolygonFeatureClassInterface() As UTFeatureClassInterface
            Set(ByVal Value As UTFeatureClassInterface)
                ' Nothing is ignored, so an earlier valid source is kept rather than cleared.
                If Not Value Is Nothing Then
                    FCIP = Value
                End If
            End Set
        End Property
        Friend WriteOnly Property PointFeatureClassInterface() As UTFeatureClassInterface
            Set(ByVal Value As UTFeatureClassInterface)
                If Not Value Is Nothing Then
                    FCIPnt = Value
                End If
            End Set
        End Property
        Friend WriteOnly Property WeightField() As String
            Set(ByVal Value As String)
                sWeightFld = Value
            End Set
        End Property
        Friend WriteOnly Property OutputField() As String
            Set(ByVal value As String)
                sFld = value
            End Set
        End Property
#End Region

#Region "Public Methods"
        ''' <summary>
        ''' Returns the number of polygons visited by the cursor, including ones skipped for a null
        ''' or empty shape, or 0 when validation fails.
        ''' </summary>
        Friend Function Calculate() As Integer
            Dim lCounter As Integer
            Dim pFtrCur As IFeatureCursor = Nothing
            Dim pFtrCurPnt As IFeatureCursor = Nothing
            Try
                If FCIP Is Nothing Then
                    ErrorCode = 1
                    MsgLog.AddMessage("The input polygon feature source has not been correctly specified.", SEMessageType.mtError)
                    Return 0
                End If
                ' The shape-type checks run before anything is created, so a wrong input leaves
                ' the polygon table untouched.
                If FCIP.FeatureClass.ShapeType <> esriGeometryType.esriGeometryPolygon Then
                    MsgLog.AddMessage("Input feature class is not a polygon feature class.", SEMessageType.mtError)
                    Return 0
                End If
                If FCIPnt Is Nothing Then
                    ErrorCode = 1
                    MsgLog.AddMessage("The input line feature source has not been correctly specified.", SEMessageType.mtError)
                    Return 0
                End If
                If FCIPnt.FeatureClass.ShapeType <> esriGeometryType.esriGeometryPoint Then
                    MsgLog.AddMessage("Input feature class is not a point feature class.", SEMessageType.mtError)
                    Return 0
                End If
                If sFld = "" Then
                    MsgLog.AddMessage("The output field has not been defined.", SEMessageType.mtError)
                    Return 0
                End If

                Dim bWeight As Boolean = False
                Dim dWeight As Double = 1
                Dim lWeightFldIndex As Integer

                If Not sWeightFld = "" Then
                    ' FindField returns -1 for an unknown name, which aborts here before the
                    ' output field is added.
                    lWeightFldIndex = FCIPnt.FeatureClass.FindField(sWeightFld)
                    If lWeightFldIndex = -1 Then
                        MsgLog.AddMessage("The specified weight field could not be found in the point attribute table.", SEMessageType.mtError)
                        Return 0
                    End If
                    bWeight = True
                End If

                ' The output field must not exist yet; it is created as Double when summing
                ' weights, which can be fractional, and as Integer for plain counts.
                Dim lFld As Integer = FCIP.FeatureClass.FindField(sFld)
                If lFld = -1 Then
                    If bWeight Then
                        lFld = AddNewField(sFld, FCIP, esriFieldType.esriFieldTypeDouble, 0, 0)
                    Else
                        lFld = AddNewField(sFld, FCIP, esriFieldType.esriFieldTypeInteger, 0, 0)
                    End If
                    If lFld = -1 Then
                        MsgLog.AddMessage("The specified output field could not be created.", SEMessageType.mtError)
                        Return 0
                    End If
                Else
                    MsgLog.AddMessage("The specified output field already exists. Please specify a new field.", SEMessageType.mtError)
                    Return 0
                End If

                Dim dWTotal As Double = 0
                Dim pFtr As IFeature
                pFtrCur = FCIP.GetUpdateCursor(Nothing)
                ' The total is read once and used only as the divisor for progress percentages.
                Dim lFeatureCount As Integer = FCIP.FeatureCount

                FCIP.StartEditing()
                FCIP.StartLoadOnlyMode()

                pFtr = pFtrCur.NextFeature
                ' Starts at 1 so the first progress report already counts the feature being
                ' processed.
                lCounter = 1
                StatusMessage = "Processing..."

                Dim pFtrP As IFeature
                Dim lCount As Integer
                Dim pPolygon As IPolygon
                Dim pSFilter As ISpatialFilter
                pSFilter = New SpatialFilter
                ' Intersects also matches points lying exactly on a polygon boundary, so such a
                ' point is counted for every polygon that touches it.
                pSFilter.SpatialRel = esriSpatialRelEnum.esriSpatialRelIntersects
                Do Until pFtr Is Nothing
                    ' Example: the 2nd of 8 polygons reports Int(2 * 100 / 8) = 25 percent.
                    InformProgress(Int(lCounter * 100 / lFeatureCount))
                    If Not pFtr.Shape Is Nothing Then
                        If Not pFtr.Shape.IsEmpty Then
                            pPolygon = pFtr.Shape
                            dWTotal = 0
                            pSFilter.Geometry = pPolygon
                            ' This count is needed in both modes; in weighted mode it only decides
                            ' whether the search below is worth running.
                            lCount = FCIPnt.FeatureClass.FeatureCount(pSFilter)
                            If bWeight And lCount > 0 Then
                                pFtrCurPnt = FCIPnt.FeatureClass.Search(pSFilter, False)
                                pFtrP = pFtrCurPnt.NextFeature
                                dWTotal = 0
                                Do Until pFtrP Is Nothing
                                    If Not pFtrP.Shape Is Nothing Then
                                        If Not pFtrP.Shape.IsEmpty Then
                                            ' Points whose weight is null add nothing, but they
                                            ' are still included in lCount.
                                            If Not IsDBNull(pFtrP.Value(lWeightFldIndex)) Then
                                                dWTotal += pFtrP.Value(lWeightFldIndex)
                                            End If
                                        End If
                                    End If
                                    ReleaseCOMObject(pFtrP)
                                    pFtrP = pFtrCurPnt.NextFeature
                                Loop
                                ReleaseCOMObject(pFtrCurPnt)
                                pFtrCurPnt = Nothing
                                pFtr.Value(lFld) = dWTotal
                                pFtrCur.UpdateFeature(pFtr)
                            Else
                                ' Reached for unweighted runs and for weighted runs where no point
                                ' intersects, so a polygon with no points gets 0 in either field
                                ' type.
                                pFtr.Value(lFld) = lCount
                                pFtrCur.UpdateFeature(pFtr)
                            End If
                        End If
                    End If
                    ReleaseCOMObject(pFtr)
                    pFtr = pFtrCur.NextFeature
                    lCounter += 1
                    Application.DoEvents()
                    ' Cancelling stops after the current polygon, leaving the rows already updated
                    ' in place.
                    If G_CANCEL_ALL_PROCESSING Then Exit Do
                Loop

                FCIP.StopLoadOnlyMode()
                FCIP.StopEditing()
            Catch ex As Exception
                G_ERROR = True
                ' In debug mode the error is shown and the method still returns a count; otherwise
                ' it is rethrown after Finally releases the cursors.
                If G_DEBUG Then
                    ShowErrorMessage(ex)
                Else
                    Throw
                End If
            Finally
                InformProgress(0)
                StatusMessage = ""
                ReleaseCOMObject(pFtrCurPnt)
                ReleaseCOMObject(pFtrCur)
            End Try
            ' lCounter was incremented once past the last feature, so with 3 polygons it holds 4
            ' and 3 is returned.
            lCounter -= 1
            Return lCounter
        End Function
#End Region

    End Class
End Namespace
